' Stand-in for part of ESRI ArcObjects (see README.md): rasters.
' Declares only what the project's code calls, written from its callers.
' File format (the GRID format cannot be had here): in a workspace folder, a raster named without
' an extension ("dem") is the folder dem/ holding dem.asc and dem.prj; a name with an extension
' ("dem.asc") is that single file with dem.prj beside it. The .asc is an ASCII grid (header lines
' ncols, nrows, xllcorner, yllcorner, cellsize or dx and dy, NODATA_value, then the rows from the
' top, values separated by spaces); the .prj holds the WKT of the spatial reference (none: unknown).
' One band. A raster whose spatial reference, extent or size is changed keeps its source cells and
' samples them through the inverse projection (ResampleMethod 0 nearest, 1 bilinear, 2 cubic).
Imports System.Globalization
Imports System.IO

Namespace Geodatabase

    Public Interface IPnt
        ReadOnly Property X As Double
        ReadOnly Property Y As Double
    End Interface

    Public Interface IRaster
        Property ResampleMethod As Integer
    End Interface

    Public Interface IRasterDataset
        Function CreateDefaultRaster() As IRaster
    End Interface

End Namespace

Namespace DataSourcesRaster

    Public Interface IRasterBandCollection
        Sub AppendBands(ByVal bands As IRasterBandCollection)
        Function SaveAs(ByVal newName As String, ByVal location As Geodatabase.IWorkspace, ByVal format As String) As Geodatabase.IDataset
    End Interface

    Public Interface IRasterProps
        Function MeanCellSize() As Geodatabase.IPnt
        Property Extent As Geometry.IEnvelope
        Property SpatialReference As Geometry.ISpatialReference
        Property Height As Integer
        Property Width As Integer
    End Interface

    Public Interface IRasterWorkspace
        Function OpenRasterDataset(ByVal name As String) As Geodatabase.IRasterDataset
    End Interface

    ''' <summary>Cells read from a stand-in raster file: grid, values (top row first) and reference.</summary>
    Friend Class RasterGrid
        Public Columns As Integer
        Public Rows As Integer
        Public XMin As Double
        Public YMin As Double
        Public CellX As Double
        Public CellY As Double
        Public NoData As Double = -9999
        Public Values As Double()
        Public SpatialReference As Geometry.ISpatialReference

        Public ReadOnly Property XMax As Double
            Get
                Return XMin + Columns * CellX
            End Get
        End Property

        Public ReadOnly Property YMax As Double
            Get
                Return YMin + Rows * CellY
            End Get
        End Property

        ''' <summary>The .asc file and the .prj file of a raster named strName in strFolder.</summary>
        Public Shared Sub FilesOf(ByVal strFolder As String, ByVal strName As String, ByRef strAsc As String, ByRef strPrj As String)
            Dim strDir As String = Geodatabase.ShapefileWorkspace.LocalPath(strFolder)
            If Path.GetExtension(strName) = "" Then
                strAsc = Path.Combine(strDir, strName, strName & ".asc")
                strPrj = Path.Combine(strDir, strName, strName & ".prj")
            Else
                strAsc = Path.Combine(strDir, strName)
                strPrj = Path.Combine(strDir, Path.GetFileNameWithoutExtension(strName) & ".prj")
            End If
        End Sub

        Public Shared Function Read(ByVal strAsc As String, ByVal strPrj As String) As RasterGrid
            Dim g As New RasterGrid()
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            Dim pValues As New List(Of Double)
            For Each strLine As String In File.ReadAllLines(strAsc)
                Dim parts As String() = strLine.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then Continue For
                If Char.IsLetter(parts(0)(0)) Then
                    Dim v As Double = Double.Parse(parts(1), ci)
                    Select Case parts(0).ToLowerInvariant()
                        Case "ncols" : g.Columns = CInt(v)
                        Case "nrows" : g.Rows = CInt(v)
                        Case "xllcorner" : g.XMin = v
                        Case "yllcorner" : g.YMin = v
                        Case "cellsize" : g.CellX = v : g.CellY = v
                        Case "dx" : g.CellX = v
                        Case "dy" : g.CellY = v
                        Case "nodata_value" : g.NoData = v
                        Case Else : Throw New InvalidDataException("Unknown header line in " & strAsc & ": " & strLine)
                    End Select
                Else
                    For Each s As String In parts
                        pValues.Add(Double.Parse(s, ci))
                    Next
                End If
            Next
            If g.Columns <= 0 OrElse g.Rows <= 0 OrElse g.CellX <= 0 OrElse g.CellY <= 0 OrElse _
               pValues.Count <> g.Columns * g.Rows Then
                Throw New InvalidDataException("Not a raster: " & strAsc)
            End If
            g.Values = pValues.ToArray()
            g.SpatialReference = Geometry.SpatialReferenceBridge.FromPrjFile(strPrj)
            Return g
        End Function

        Public Sub Write(ByVal strAsc As String, ByVal strPrj As String)
            Dim ci As CultureInfo = CultureInfo.InvariantCulture
            Dim sb As New Text.StringBuilder()
            sb.Append("ncols ").Append(Columns.ToString(ci)).Append(ControlChars.Lf)
            sb.Append("nrows ").Append(Rows.ToString(ci)).Append(ControlChars.Lf)
            sb.Append("xllcorner ").Append(XMin.ToString("R", ci)).Append(ControlChars.Lf)
            sb.Append("yllcorner ").Append(YMin.ToString("R", ci)).Append(ControlChars.Lf)
            sb.Append("dx ").Append(CellX.ToString("R", ci)).Append(ControlChars.Lf)
            sb.Append("dy ").Append(CellY.ToString("R", ci)).Append(ControlChars.Lf)
            sb.Append("NODATA_value ").Append(NoData.ToString("R", ci)).Append(ControlChars.Lf)
            For r As Integer = 0 To Rows - 1
                For c As Integer = 0 To Columns - 1
                    If c > 0 Then sb.Append(" "c)
                    sb.Append(Values(r * Columns + c).ToString("R", ci))
                Next
                sb.Append(ControlChars.Lf)
            Next
            Directory.CreateDirectory(Path.GetDirectoryName(strAsc))
            File.WriteAllText(strAsc, sb.ToString())
            Dim strWkt As String = Geometry.SpatialReferenceBridge.ToWkt(SpatialReference)
            If strWkt <> "" Then File.WriteAllText(strPrj, strWkt)
        End Sub

        ''' <summary>The value at (x, y) in the grid's own reference, or NaN outside it or on NoData.</summary>
        Public Function Sample(ByVal x As Double, ByVal y As Double, ByVal intMethod As Integer) As Double
            ' Continuous column and row of the point, measured between cell centres.
            Dim fc As Double = (x - XMin) / CellX - 0.5
            Dim fr As Double = (YMax - y) / CellY - 0.5
            If x < XMin OrElse x > XMax OrElse y < YMin OrElse y > YMax Then Return Double.NaN
            If intMethod = 1 OrElse intMethod = 2 Then
                Dim c0 As Integer = CInt(Math.Floor(fc)), r0 As Integer = CInt(Math.Floor(fr))
                Dim tc As Double = fc - c0, tr As Double = fr - r0
                Dim n As Integer = If(intMethod = 1, 1, 2)
                Dim dblSum As Double = 0, dblWeights As Double = 0
                For r As Integer = r0 - n + 1 To r0 + n
                    For c As Integer = c0 - n + 1 To c0 + n
                        Dim w As Double = Kernel(c - c0 - tc, intMethod) * Kernel(r - r0 - tr, intMethod)
                        If w = 0 Then Continue For
                        Dim v As Double = Cell(Math.Min(Math.Max(c, 0), Columns - 1), Math.Min(Math.Max(r, 0), Rows - 1))
                        If Double.IsNaN(v) Then Return Cell(Nearest(fc, Columns), Nearest(fr, Rows))
                        dblSum += w * v
                        dblWeights += w
                    Next
                Next
                Return dblSum / dblWeights
            End If
            Return Cell(Nearest(fc, Columns), Nearest(fr, Rows))
        End Function

        Private Shared Function Nearest(ByVal f As Double, ByVal intCount As Integer) As Integer
            Return Math.Min(Math.Max(CInt(Math.Floor(f + 0.5)), 0), intCount - 1)
        End Function

        ''' <summary>Linear weight (method 1) or the cubic convolution kernel with a = -0.5 (method 2).</summary>
        Private Shared Function Kernel(ByVal d As Double, ByVal intMethod As Integer) As Double
            d = Math.Abs(d)
            If intMethod = 1 Then Return Math.Max(0, 1 - d)
            If d <= 1 Then Return 1.5 * d * d * d - 2.5 * d * d + 1
            If d < 2 Then Return -0.5 * d * d * d + 2.5 * d * d - 4 * d + 2
            Return 0
        End Function

        Private Function Cell(ByVal c As Integer, ByVal r As Integer) As Double
            Dim v As Double = Values(r * Columns + c)
            If v = NoData Then Return Double.NaN
            Return v
        End Function
    End Class

    Friend Class Pnt
        Implements Geodatabase.IPnt

        Private ReadOnly m_x, m_y As Double

        Public Sub New(ByVal x As Double, ByVal y As Double)
            m_x = x
            m_y = y
        End Sub

        Public ReadOnly Property X As Double Implements Geodatabase.IPnt.X
            Get
                Return m_x
            End Get
        End Property

        Public ReadOnly Property Y As Double Implements Geodatabase.IPnt.Y
            Get
                Return m_y
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A raster: a grid definition (reference, extent, size) over the cells of a source grid. New
    ''' and empty until AppendBands gives it a source; CreateDefaultRaster makes one over a file.
    ''' </summary>
    Public Class RasterClass
        Implements Geodatabase.IRaster, IRasterProps, IRasterBandCollection, Geodatabase.IGeoDataset

        Friend m_pSource As RasterGrid
        Friend m_strFilePath As String = ""
        Private m_pSR As Geometry.ISpatialReference
        Private m_dblXMin, m_dblYMin, m_dblXMax, m_dblYMax As Double
        Private m_intWidth, m_intHeight As Integer

        ''' <summary>
        ''' This is a plain Integer here, while ArcObjects types this property as the
        ''' rstResamplingTypes enumeration; in this stub any value other than 1 or 2 is sampled as
        ''' nearest neighbour.
        ''' </summary>
        Public Property ResampleMethod As Integer Implements Geodatabase.IRaster.ResampleMethod

        Friend Sub New(ByVal pSource As RasterGrid, ByVal strFilePath As String)
            SetSource(pSource)
            m_strFilePath = strFilePath
        End Sub

        Public Sub New()
        End Sub

        Private Sub SetSource(ByVal pSource As RasterGrid)
            m_pSource = pSource
            m_pSR = pSource.SpatialReference
            m_dblXMin = pSource.XMin
            m_dblYMin = pSource.YMin
            m_dblXMax = pSource.XMax
            m_dblYMax = pSource.YMax
            m_intWidth = pSource.Columns
            m_intHeight = pSource.Rows
        End Sub

        Private Sub CheckSource()
            If m_pSource Is Nothing Then Throw New InvalidOperationException("The raster has no bands")
        End Sub

        Public Function MeanCellSize() As Geodatabase.IPnt Implements IRasterProps.MeanCellSize
            CheckSource()
            Return New Pnt((m_dblXMax - m_dblXMin) / m_intWidth, (m_dblYMax - m_dblYMin) / m_intHeight)
        End Function

        Public Property Extent As Geometry.IEnvelope Implements IRasterProps.Extent, Geodatabase.IGeoDataset.Extent
            Get
                CheckSource()
                Return RasterBridge.MakeEnvelope(m_dblXMin, m_dblYMin, m_dblXMax, m_dblYMax, m_pSR)
            End Get
            Set(value As Geometry.IEnvelope)
                CheckSource()
                RasterBridge.ReadEnvelope(value, m_dblXMin, m_dblYMin, m_dblXMax, m_dblYMax)
            End Set
        End Property

        ''' <summary>Setting a new reference moves the extent into it (edges densified); the size stays.</summary>
        Public Property SpatialReference As Geometry.ISpatialReference Implements IRasterProps.SpatialReference, Geodatabase.IGeoDataset.SpatialReference
            Get
                Return m_pSR
            End Get
            Set(value As Geometry.ISpatialReference)
                CheckSource()
                If value Is m_pSR Then Exit Property
                RasterBridge.ProjectBounds(m_dblXMin, m_dblYMin, m_dblXMax, m_dblYMax, m_pSR, value)
                m_pSR = value
            End Set
        End Property

        Public Property Height As Integer Implements IRasterProps.Height
            Get
                Return m_intHeight
            End Get
            Set(value As Integer)
                m_intHeight = Positive(value, "Height")
            End Set
        End Property

        Public Property Width As Integer Implements IRasterProps.Width
            Get
                Return m_intWidth
            End Get
            Set(value As Integer)
                m_intWidth = Positive(value, "Width")
            End Set
        End Property

        Private Shared Function Positive(ByVal value As Integer, ByVal strName As String) As Integer
            If value <= 0 Then Throw New ArgumentException(strName & " must be greater than zero")
            Return value
        End Function

        ''' <summary>The one band of the given raster becomes this raster's band, with its grid.</summary>
        Public Sub AppendBands(ByVal bands As IRasterBandCollection) Implements IRasterBandCollection.AppendBands
            Dim pOther As RasterClass = TryCast(bands, RasterClass)
            If pOther Is Nothing OrElse pOther.m_pSource Is Nothing Then Throw New ArgumentException("No bands to append")
            ' A second call throws here, while an ArcObjects raster's AppendBands keeps adding
            ' bands, so a multiband raster cannot be built with this stub.
            If m_pSource IsNot Nothing Then Throw New NotSupportedException("The stand-in raster holds one band")
            m_pSource = pOther.Materialize()
            m_pSR = pOther.m_pSR
            m_dblXMin = pOther.m_dblXMin : m_dblYMin = pOther.m_dblYMin
            m_dblXMax = pOther.m_dblXMax : m_dblYMax = pOther.m_dblYMax
            m_intWidth = pOther.m_intWidth : m_intHeight = pOther.m_intHeight
            ResampleMethod = pOther.ResampleMethod
        End Sub

        ''' <summary>
        ''' The cells of this raster's grid: each cell centre is taken back into the source's
        ''' reference and sampled there; NoData outside the source.
        ''' </summary>
        Friend Function Materialize() As RasterGrid
            CheckSource()
            Dim s As RasterGrid = m_pSource
            If m_pSR Is s.SpatialReference AndAlso m_intWidth = s.Columns AndAlso m_intHeight = s.Rows AndAlso _
               m_dblXMin = s.XMin AndAlso m_dblYMin = s.YMin AndAlso m_dblXMax = s.XMax AndAlso m_dblYMax = s.YMax Then
                Return s
            End If
            Dim g As New RasterGrid With {.Columns = m_intWidth, .Rows = m_intHeight, .XMin = m_dblXMin, .YMin = m_dblYMin, _
                .CellX = (m_dblXMax - m_dblXMin) / m_intWidth, .CellY = (m_dblYMax - m_dblYMin) / m_intHeight, _
                .NoData = s.NoData, .SpatialReference = m_pSR}
            ReDim g.Values(m_intWidth * m_intHeight - 1)
            Dim pTransform As ProjNet.CoordinateSystems.Transformations.MathTransform = _
                Geometry.SpatialReferenceBridge.TransformBetween(m_pSR, s.SpatialReference)
            For r As Integer = 0 To m_intHeight - 1
                For c As Integer = 0 To m_intWidth - 1
                    Dim xy As Double() = {g.XMin + (c + 0.5) * g.CellX, g.YMax - (r + 0.5) * g.CellY}
                    If pTransform IsNot Nothing Then xy = pTransform.Transform(xy)
                    Dim v As Double = s.Sample(xy(0), xy(1), ResampleMethod)
                    g.Values(r * m_intWidth + c) = If(Double.IsNaN(v), s.NoData, v)
                Next
            Next
            Return g
        End Function

        ''' <summary>Writes the raster's cells as a new stand-in raster named newName in the workspace.</summary>
        Public Function SaveAs(ByVal newName As String, ByVal location As Geodatabase.IWorkspace, ByVal format As String) As Geodatabase.IDataset _
            Implements IRasterBandCollection.SaveAs
            ' Only the format name "GRID" is accepted, while ArcObjects' SaveAs also takes other
            ' raster format names such as "TIFF"; any other name throws here.
            If Not String.Equals(format, "GRID", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("The stand-in writes only the GRID format, not " & format)
            End If
            Dim pWorkspace As RasterWorkspace = TryCast(location, RasterWorkspace)
            If pWorkspace Is Nothing Then Throw New ArgumentException("Not a raster workspace")
            Dim strAsc As String = Nothing, strPrj As String = Nothing
            RasterGrid.FilesOf(pWorkspace.m_strFolder, newName, strAsc, strPrj)
            If File.Exists(strAsc) OrElse Directory.Exists(Path.Combine(Geodatabase.ShapefileWorkspace.LocalPath(pWorkspace.m_strFolder), newName)) Then
                Throw New IOException("A raster named " & newName & " already exists")
            End If
            Materialize().Write(strAsc, strPrj)
            Return pWorkspace.OpenRasterDataset(newName)
        End Function
    End Class

    ''' <summary>A raster in a workspace folder; opening reads it whole, so no file stays open.</summary>
    Public Class RasterDataset
        Implements Geodatabase.IRasterDataset, Geodatabase.IGeoDataset, Geodatabase.IDataset

        Friend ReadOnly m_strFolder As String
        Friend ReadOnly m_strName As String
        Private m_pGrid As RasterGrid

        Friend Sub New(ByVal strFolder As String, ByVal strName As String)
            Dim strAsc As String = Nothing, strPrj As String = Nothing
            RasterGrid.FilesOf(strFolder, strName, strAsc, strPrj)
            If Not File.Exists(strAsc) Then Throw New FileNotFoundException("No raster named " & strName & " in " & strFolder, strAsc)
            m_strFolder = strFolder
            m_strName = strName
            m_pGrid = RasterGrid.Read(strAsc, strPrj)
        End Sub

        Public Function CreateDefaultRaster() As Geodatabase.IRaster Implements Geodatabase.IRasterDataset.CreateDefaultRaster
            Return New RasterClass(m_pGrid, RasterBridge.FilePathOf(m_strFolder, m_strName))
        End Function

        Public ReadOnly Property SpatialReference As Geometry.ISpatialReference Implements Geodatabase.IGeoDataset.SpatialReference
            Get
                Return m_pGrid.SpatialReference
            End Get
        End Property

        Public ReadOnly Property Extent As Geometry.IEnvelope Implements Geodatabase.IGeoDataset.Extent
            Get
                Return RasterBridge.MakeEnvelope(m_pGrid.XMin, m_pGrid.YMin, m_pGrid.XMax, m_pGrid.YMax, m_pGrid.SpatialReference)
            End Get
        End Property

        Public ReadOnly Property Name As String Implements Geodatabase.IDataset.Name
            Get
                Return m_strName
            End Get
        End Property

        Public ReadOnly Property Workspace As Geodatabase.IWorkspace Implements Geodatabase.IDataset.Workspace
            Get
                Return New RasterWorkspace(m_strFolder)
            End Get
        End Property

        Public ReadOnly Property FullName As esriSystem.IName Implements Geodatabase.IDataset.FullName
            Get
                ' ArcObjects returns the dataset's name object here, while this stub always
                ' throws, so callers cannot reopen a dataset through its name.
                Throw New NotSupportedException("The stand-in raster has no name object")
            End Get
        End Property

        Public Function CanDelete() As Boolean Implements Geodatabase.IDataset.CanDelete
            Return True
        End Function

        ''' <summary>Removes the raster's files (and its folder, for a folder raster).</summary>
        Public Sub Delete() Implements Geodatabase.IDataset.Delete
            Dim strAsc As String = Nothing, strPrj As String = Nothing
            RasterGrid.FilesOf(m_strFolder, m_strName, strAsc, strPrj)
            If Path.GetExtension(m_strName) = "" Then
                Dim strDir As String = Path.GetDirectoryName(strAsc)
                If Directory.Exists(strDir) Then Directory.Delete(strDir, True)
            Else
                If File.Exists(strAsc) Then File.Delete(strAsc)
                If File.Exists(strPrj) Then File.Delete(strPrj)
            End If
        End Sub
    End Class

    Public Class RasterWorkspace
        Implements IRasterWorkspace, Geodatabase.IWorkspace

        Friend ReadOnly m_strFolder As String

        Friend Sub New(ByVal strFolder As String)
            If Not Directory.Exists(Geodatabase.ShapefileWorkspace.LocalPath(strFolder)) Then
                Throw New DirectoryNotFoundException("No folder " & strFolder)
            End If
            m_strFolder = strFolder
        End Sub

        Public Function OpenRasterDataset(ByVal name As String) As Geodatabase.IRasterDataset Implements IRasterWorkspace.OpenRasterDataset
            Return New RasterDataset(m_strFolder, name)
        End Function

        Public ReadOnly Property PathName As String Implements Geodatabase.IWorkspace.PathName
            Get
                Return m_strFolder
            End Get
        End Property

        Public ReadOnly Property Type As Geodatabase.esriWorkspaceType Implements Geodatabase.IWorkspace.Type
            Get
                Return Geodatabase.esriWorkspaceType.esriFileSystemWorkspace
            End Get
        End Property

        Public ReadOnly Property DatasetNames(ByVal DatasetType As Geodatabase.esriDatasetType) As Geodatabase.IEnumDatasetName _
            Implements Geodatabase.IWorkspace.DatasetNames
            Get
                ' ArcObjects returns an enumeration of the workspace's dataset names of the
                ' requested type, while this stub throws for every type.
                Throw New NotSupportedException("The stand-in raster workspace lists no dataset names")
            End Get
        End Property
    End Class

    ''' <summary>Opens a folder of stand-in rasters; a missing folder raises.</summary>
    Public Class RasterWorkspaceFactory
        Implements Geodatabase.IWorkspaceFactory

        Public Function OpenFromFile(ByVal FileName As String, ByVal hWnd As Integer) As Geodatabase.IWorkspace _
            Implements Geodatabase.IWorkspaceFactory.OpenFromFile
            Return New RasterWorkspace(FileName)
        End Function

        Public Function Create(ByVal WorkspaceDirectory As String, ByVal Name As String, ByVal ConnectionProperties As Object, _
                               ByVal hWnd As Integer) As Geodatabase.IWorkspaceName Implements Geodatabase.IWorkspaceFactory.Create
            Throw New NotSupportedException("A raster workspace is a plain folder")
        End Function
    End Class

    ''' <summary>
    ''' What the other stand-ins need of rasters: paths, envelopes, extents moved between
    ''' references and the value under a point (for a raster layer's Identify).
    ''' </summary>
    Public Module RasterBridge

        Friend Function FilePathOf(ByVal strFolder As String, ByVal strName As String) As String
            Return strFolder.TrimEnd("\"c, "/"c) & "\" & strName
        End Function

        ''' <summary>The file path of a raster opened from disk ("folder\name"), or "" for one in memory.</summary>
        Public Function FilePathOf(ByVal pRaster As Geodatabase.IRaster) As String
            Dim p As RasterClass = TryCast(pRaster, RasterClass)
            If p Is Nothing Then Return ""
            Return p.m_strFilePath
        End Function

        ''' <summary>
        ''' The cell value under (x, y) given in the raster's reference as text in the current
        ''' culture, "NoData" on a NoData cell, or Nothing outside the raster.
        ''' </summary>
        Public Function ValueText(ByVal pRaster As Geodatabase.IRaster, ByVal x As Double, ByVal y As Double) As String
            Dim p As RasterClass = DirectCast(pRaster, RasterClass)
            Dim g As RasterGrid = p.Materialize()
            If x < g.XMin OrElse x > g.XMax OrElse y < g.YMin OrElse y > g.YMax Then Return Nothing
            Dim v As Double = g.Sample(x, y, 0)
            If Double.IsNaN(v) Then Return "NoData"
            Return v.ToString(CultureInfo.CurrentCulture)
        End Function

        Friend Function MakeEnvelope(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double, _
                                     ByVal pSR As Geometry.ISpatialReference) As Geometry.IEnvelope
            Dim pEnvelope As Geometry.IEnvelope = New Geometry.EnvelopeClass()
            pEnvelope.PutCoords(xMin, yMin, xMax, yMax)
            pEnvelope.SpatialReference = pSR
            Return pEnvelope
        End Function

        Friend Sub ReadEnvelope(ByVal pEnvelope As Geometry.IEnvelope, ByRef xMin As Double, ByRef yMin As Double, _
                                ByRef xMax As Double, ByRef yMax As Double)
            If pEnvelope Is Nothing OrElse pEnvelope.IsEmpty OrElse Not pEnvelope.XMax > pEnvelope.XMin OrElse _
               Not pEnvelope.YMax > pEnvelope.YMin Then
                Throw New ArgumentException("The extent is empty")
            End If
            xMin = pEnvelope.XMin : yMin = pEnvelope.YMin
            xMax = pEnvelope.XMax : yMax = pEnvelope.YMax
        End Sub

        ''' <summary>The bounds of a box moved from one reference into another, its edges densified.</summary>
        Friend Sub ProjectBounds(ByRef xMin As Double, ByRef yMin As Double, ByRef xMax As Double, ByRef yMax As Double, _
                                 ByVal pFrom As Geometry.ISpatialReference, ByVal pTo As Geometry.ISpatialReference)
            Dim pTransform As ProjNet.CoordinateSystems.Transformations.MathTransform = _
                Geometry.SpatialReferenceBridge.TransformBetween(pFrom, pTo)
            If pTransform Is Nothing Then Exit Sub
            Const Steps As Integer = 32
            Dim x0 As Double = Double.MaxValue, y0 As Double = Double.MaxValue
            Dim x1 As Double = Double.MinValue, y1 As Double = Double.MinValue
            For i As Integer = 0 To Steps
                Dim t As Double = i / Steps
                For Each xy As Double() In {New Double() {xMin + t * (xMax - xMin), yMin}, New Double() {xMin + t * (xMax - xMin), yMax}, _
                                            New Double() {xMin, yMin + t * (yMax - yMin)}, New Double() {xMax, yMin + t * (yMax - yMin)}}
                    Dim p As Double() = pTransform.Transform(xy)
                    x0 = Math.Min(x0, p(0)) : y0 = Math.Min(y0, p(1))
                    x1 = Math.Max(x1, p(0)) : y1 = Math.Max(y1, p(1))
                Next
            Next
            xMin = x0 : yMin = y0 : xMax = x1 : yMax = y1
        End Sub
    End Module

End Namespace

Namespace Carto

    Public Interface IIdentify
        Function Identify(ByVal pGeom As Geometry.IGeometry) As esriSystem.IArray
    End Interface

    Public Interface IRasterIdentifyObj
        ReadOnly Property Name As String
    End Interface

    ''' <summary>One identified raster cell: Name is the cell value as text, or "NoData".</summary>
    Public Class RasterIdentifyObj
        Implements IRasterIdentifyObj

        Private ReadOnly m_strName As String

        Public Sub New(ByVal strName As String)
            m_strName = strName
        End Sub

        Public ReadOnly Property Name As String Implements IRasterIdentifyObj.Name
            Get
                Return m_strName
            End Get
        End Property
    End Class

End Namespace
