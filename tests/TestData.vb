Imports System.IO
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers

''' <summary>
''' Test data for every test file: a fresh temp folder, map points, shapefiles written with
''' NetTopologySuite.IO.Esri.Shapefile (with an optional .prj), and .dbf files read back.
''' </summary>
Public Module TestData

    ''' <summary>A projected reference in US feet.</summary>
    Public Const PrjFeet As String = "PROJCS[""NAD_1983_StatePlane_Texas_Central_FIPS_4203_Feet"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Lambert_Conformal_Conic""],PARAMETER[""False_Easting"",2296583.333333333],PARAMETER[""False_Northing"",9842500.0],PARAMETER[""Central_Meridian"",-100.3333333333333],PARAMETER[""Standard_Parallel_1"",30.11666666666667],PARAMETER[""Standard_Parallel_2"",31.88333333333333],PARAMETER[""Latitude_Of_Origin"",29.66666666666667],UNIT[""Foot_US"",0.3048006096012192]]"

    ''' <summary>A geographic reference, different from PrjFeet.</summary>
    Public Const PrjWgs84 As String = "GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"

    ''' <summary>A new empty folder under the temp folder.</summary>
    Public Function NewTempFolder() As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "hydro_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        Return strFolder
    End Function

    ''' <summary>An axis-aligned rectangle polygon.</summary>
    Public Function Rect(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As Polygon
        Return GeometryFactory.Default.CreatePolygon(New Coordinate() {
            New Coordinate(x0, y0), New Coordinate(x0, y1), New Coordinate(x1, y1), New Coordinate(x1, y0), New Coordinate(x0, y0)})
    End Function

    ''' <summary>A polyline through the points x0, y0, x1, y1, ...</summary>
    Public Function Line(ParamArray xy As Double()) As LineString
        Dim coords As New List(Of Coordinate)
        For i As Integer = 0 To xy.Length - 2 Step 2
            coords.Add(New Coordinate(xy(i), xy(i + 1)))
        Next
        Return GeometryFactory.Default.CreateLineString(coords.ToArray())
    End Function

    ''' <summary>A point of the ArcObjects stand-in at x, y in the given reference (none if left out).</summary>
    Public Function MapPoint(ByVal x As Double, ByVal y As Double, Optional ByVal pSR As ESRI.ArcGIS.Geometry.ISpatialReference = Nothing) _
        As ESRI.ArcGIS.Geometry.IPoint
        Dim p As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.Point
        p.X = x
        p.Y = y
        p.SpatialReference = pSR
        Return p
    End Function

    ''' <summary>
    ''' Writes a shapefile (path with .shp). Fields are "Name:C10" (text of width 10), "Name:D"
    ''' (double, N(19,11)), "Name:I" (integer, N(9,0)) or "Name:S" (small integer, N(4,0)); rows
    ''' hold one value per field for each geometry. A .prj is written when prjWkt is given.
    ''' </summary>
    Public Sub WriteShapefile(ByVal strShpPath As String, ByVal geoms As Geometry(), ByVal fieldSpecs As String(),
            ByVal rows As Object()(), Optional ByVal prjWkt As String = Nothing)
        Dim shpType As ShapeType
        Select Case geoms(0).OgcGeometryType
            Case OgcGeometryType.Polygon, OgcGeometryType.MultiPolygon
                shpType = ShapeType.Polygon
            Case OgcGeometryType.LineString, OgcGeometryType.MultiLineString
                shpType = ShapeType.PolyLine
            Case Else
                shpType = ShapeType.Point
        End Select
        Dim options As New ShapefileWriterOptions(shpType, DbfFields(fieldSpecs))
        If prjWkt IsNot Nothing Then options.Projection = prjWkt
        Using writer = Shapefile.OpenWrite(strShpPath, options)
            For i As Integer = 0 To geoms.Length - 1
                writer.Geometry = geoms(i)
                For j As Integer = 0 To fieldSpecs.Length - 1
                    writer.Fields(j).Value = rows(i)(j)
                Next
                writer.Write()
            Next
        End Using
    End Sub

    Private Function DbfFields(ByVal fieldSpecs As String()) As DbfField()
        Dim list As New List(Of DbfField)
        For Each spec In fieldSpecs
            Dim parts As String() = spec.Split(":"c)
            Select Case parts(1).Substring(0, 1)
                Case "C"
                    list.Add(New DbfCharacterField(parts(0), CInt(parts(1).Substring(1))))
                Case "D"
                    list.Add(New DbfNumericDoubleField(parts(0), 19, 11))
                Case "I"
                    list.Add(New DbfNumericInt32Field(parts(0), 9))
                Case Else
                    list.Add(New DbfNumericInt32Field(parts(0), 4))
            End Select
        Next
        Return list.ToArray()
    End Function

    ''' <summary>The records of a .dbf file (a table or a shapefile's own), each field name to value
    ''' (text trimmed).</summary>
    Public Function ReadDbf(ByVal strDbfPath As String) As List(Of Dictionary(Of String, Object))
        Dim result As New List(Of Dictionary(Of String, Object))
        Using reader As New DbfReader(strDbfPath, Nothing)
            Dim deleted As Boolean
            While reader.Read(deleted)
                If deleted Then Continue While
                Dim rec As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To reader.Fields.Count - 1
                    Dim v As Object = reader.Fields(i).Value
                    If TypeOf v Is String Then v = CStr(v).Trim()
                    rec(reader.Fields(i).Name) = v
                Next
                result.Add(rec)
            End While
        End Using
        Return result
    End Function

    ''' <summary>The geometries of a shapefile, in record order.</summary>
    Public Function ReadGeometries(ByVal strShpPath As String) As List(Of Geometry)
        Return Shapefile.ReadAllGeometries(strShpPath).ToList()
    End Function
End Module
