Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports solbeZa

''' <summary>
''' Does the map application's part and no more: starts the plain map stand-in, opens a polygon
''' shapefile (the one named on the command line, or two squares it writes), calls a few library
''' jobs on it, then sketches a polygon with CToolDrawPolygon and prints what came out.
''' Run under Xvfb: the tools load WinForms cursors.
''' </summary>
Module Example

    ''' <summary>
    ''' Every library object below gets these two values, so all of them log under the same category
    ''' and to the same path.
    ''' </summary>
    Private Const Cat As norbelorLogCategory = norbelorLogCategory.norbelorHydrology
    Private Const LogDir As norbelorLogPath = norbelorLogPath.norbelorTempPath

    ''' <summary>
    ''' The return value is the exit code: 1 when the shapefile cannot be opened, 0 when the run
    ''' reaches the end.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        ' GetFullPath makes a bare or relative argument absolute, so GetDirectoryName gives a real
        ' folder. For example, "a.shp" resolves to the current folder.
        Dim strShp As String = If(args.Length > 0, Path.GetFullPath(args(0)), WriteSample())
        Dim strFolder As String = Path.GetDirectoryName(strShp)
        ' The name has no extension because OpenFClassFromShapefile matches the name without
        ' ".shp" and appends the extension itself.
        Dim strName As String = Path.GetFileNameWithoutExtension(strShp)

        ' The application: an empty document with one focus map.
        Dim pApp As New MxApplication()
        Dim pDoc As IMxDocument = CType(pApp.Document, IMxDocument)

        ' The result is Nothing for a missing folder or an unmatched name. That case ends the run
        ' with exit code 1.
        Dim pFClass As IFeatureClass = New CGDB("Example", Cat, LogDir).OpenFClassFromShapefile(strFolder, strName)
        If pFClass Is Nothing Then
            Console.Error.WriteLine("Cannot open " & strShp)
            Return 1
        End If
        Dim pGeoDataset As IGeoDataset = CType(pFClass, IGeoDataset)
        pDoc.FocusMap.SpatialReference = pGeoDataset.SpatialReference
        Console.WriteLine("{0}: {1} features", strShp, pFClass.FeatureCount(Nothing))

        Dim pLayer = New CLayer("Example", Cat, LogDir).AddFeatureLayer(pApp, pFClass)
        Console.WriteLine("Layer ""{0}"" added; the map holds {1} layer(s)", pLayer.Name, pDoc.FocusMap.LayerCount)

        Dim pGeometry As New CGeometry("Example", Cat, LogDir)
        ' ShapeCopy is used, so the buffer and intersect below work on a copy and never on the
        ' stored shape.
        Dim pShape As IGeometry = pFClass.Search(Nothing, False).NextFeature.ShapeCopy
        ' With the sample squares, a 100 by 100 square prints an area of 10000.00.
        Console.WriteLine("First feature: area {0:F2}", CType(pShape, IArea).Area)
        Dim pBuffer As IGeometry = pGeometry.BufferNorbelor(pShape, 5.0)
        Console.WriteLine("Buffered by 5: area {0:F2}", CType(pBuffer, IArea).Area)

        ' The tool, loaded and clicked as the application does, then four mouse downs on the lower
        ' left quarter of the first feature's extent and a double-click.
        Dim tool As New CToolDrawPolygon("Example", Cat, LogDir)
        ' One object is used through two interfaces: ICommand for loading and clicking, ITool for
        ' the mouse events.
        Dim pCommand As ICommand = tool
        Dim pTool As ITool = tool
        pCommand.OnCreate(pApp)
        pCommand.OnClick()
        pApp.CurrentTool = tool
        Console.WriteLine("Tool ""{0}"" ({1}) is current", pCommand.Caption, pCommand.Name)
        Dim pExtent As IEnvelope = pShape.Envelope
        ' With a 0 to 100 square, xMid and yMid are both 50. The four points are then (0, 0), (50,
        ' 0), (50, 50) and (0, 50), a 50 by 50 square with an area of 2500.
        Dim xMid As Double = (pExtent.XMin + pExtent.XMax) / 2, yMid As Double = (pExtent.YMin + pExtent.YMax) / 2
        For Each xy As Double() In {New Double() {pExtent.XMin, pExtent.YMin}, New Double() {xMid, pExtent.YMin},
                                    New Double() {xMid, yMid}, New Double() {pExtent.XMin, yMid}}
            Dim pPoint As IPoint = New PointClass
            pPoint.X = xy(0)
            pPoint.Y = xy(1)
            pPoint.SpatialReference = pDoc.FocusMap.SpatialReference
            ' The mouse-down arguments pass x and y as 0, so each position is given through the
            ' document's CurrentLocation before the call.
            pDoc.CurrentLocation = pPoint
            ' Button 1 is the left mouse button.
            pTool.OnMouseDown(1, 0, 0, 0)
            Console.WriteLine("  mouse down at ({0:F2}, {1:F2})", xy(0), xy(1))
        Next
        pTool.OnDblClick()
        Console.WriteLine("Double-click: current tool released: {0}", pApp.CurrentTool Is Nothing)

        ' This reads back the graphic named "Polygon" from the document after the double-click.
        Dim pSketch As IGeometry = New CGraphics("Example", Cat, LogDir).GetGraphicsGeometry(pDoc, "Polygon", 0)
        Dim pSketchExtent As IEnvelope = pSketch.Envelope
        Console.WriteLine("Graphic ""Polygon"": area {0:F2}, from ({1:F2}, {2:F2}) to ({3:F2}, {4:F2})",
                          CType(pSketch, IArea).Area, pSketchExtent.XMin, pSketchExtent.YMin, pSketchExtent.XMax, pSketchExtent.YMax)
        Dim pPart As IGeometry = pGeometry.IntersectNorbelor(pShape, pSketch, esriGeometryDimension.esriGeometry2Dimension)
        ' A Nothing result prints an area of 0 instead of failing on the cast.
        Console.WriteLine("First feature inside the sketch: area {0:F2}", If(pPart Is Nothing, 0, CType(pPart, IArea).Area))
        Return 0
    End Function

    ''' <summary>Two 100 x 100 squares side by side, in a projected reference (feet), in a temp folder.</summary>
    Private Function WriteSample() As String
        ' The "N" format gives 32 hex digits with no hyphens, so each run writes into a folder of
        ' its own.
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "example_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        Dim strShp As String = Path.Combine(strFolder, "squares.shp")
        Dim options As New NetTopologySuite.IO.Esri.Shapefiles.Writers.ShapefileWriterOptions(
            NetTopologySuite.IO.Esri.ShapeType.Polygon,
            New NetTopologySuite.IO.Esri.Dbf.Fields.DbfCharacterField("NAME", 10))
        ' The WKT is written as the shapefile's projection. The opened class then has a projected
        ' reference, and the areas print in square feet.
        options.Projection = "PROJCS[""NAD_1983_StatePlane_Texas_Central_FIPS_4203_Feet"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Lambert_Conformal_Conic""],PARAMETER[""False_Easting"",2296583.333333333],PARAMETER[""False_Northing"",9842500.0],PARAMETER[""Central_Meridian"",-100.3333333333333],PARAMETER[""Standard_Parallel_1"",30.11666666666667],PARAMETER[""Standard_Parallel_2"",31.88333333333333],PARAMETER[""Latitude_Of_Origin"",29.66666666666667],UNIT[""Foot_US"",0.3048006096012192]]"
        Dim factory = NetTopologySuite.Geometries.GeometryFactory.Default
        Using writer = NetTopologySuite.IO.Esri.Shapefile.OpenWrite(strShp, options)
            For Each x0 As Double In {0.0, 100.0}
                ' The Envelope arguments are x1, x2, y1 and y2. For x0 = 0 this gives the square
                ' from (0, 0) to (100, 100), and for x0 = 100 the square from (100, 0) to (200,
                ' 100).
                writer.Geometry = factory.ToGeometry(New NetTopologySuite.Geometries.Envelope(x0, x0 + 100, 0, 100))
                writer.Fields(0).Value = If(x0 = 0, "West", "East")
                ' Write stores the current geometry and field value as one record, so both must be
                ' set before it is called.
                writer.Write()
            Next
        End Using
        Return strShp
    End Function

End Module
