Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports solbeZa
Imports Xunit

''' <summary>
''' CGraphics and CLayer on the stand-in map application: the layers, graphics, names, symbols and
''' counts they leave in the document.
''' </summary>
Public Class LayerGraphicsTests

    ''' <summary>
    ''' Full path of the log file that LogFromNow reads back, found from the folder of the assembly
    ''' that holds CLayer, one level up and then into Data\Log; GetFullPath resolves the ".." so the
    ''' same path is compared on every read.
    ''' </summary>
    Private Shared ReadOnly s_LogFile As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(CLayer).Assembly.Location), _
                                                                               "..", "Data", "Log", "Hydraulics.txt"))

    ''' <summary>
    ''' xUnit builds a new instance of this class for each Fact, so every test starts with its own
    ''' application, document and helpers; the initializers run in order, and m_Doc needs m_App to
    ''' exist first.
    ''' </summary>
    Private ReadOnly m_App As IApplication = New MxApplication()
    Private ReadOnly m_Doc As IMxDocument = CType(m_App.Document, IMxDocument)
    Private ReadOnly m_Graphics As CGraphics = NewGraphics()
    Private ReadOnly m_Layer As New CLayer("LayerGraphicsTests", norbelorLogCategory.norbelorHydraulics, norbelorLogPath.norbelorLogPath)

    ''' <summary>
    ''' Gives a CGraphics with the same log settings as m_Graphics, for lookups and calls that
    ''' should not go through the shared field.
    ''' </summary>
    Private Shared Function NewGraphics() As CGraphics
        Return New CGraphics("LayerGraphicsTests", norbelorLogCategory.norbelorHydraulics, norbelorLogPath.norbelorLogPath)
    End Function

    ''' <summary>The log entries ("function: message", first line only) written from now on, read
    ''' when the returned function is called.</summary>
    Private Shared Function LogFromNow() As Func(Of String())
        ' Counts the lines already in the log, or 0 if the file does not exist yet; the returned
        ' function skips that many lines, so if 120 lines were there and three entries follow, it
        ' returns just those three.
        Dim n As Integer = If(File.Exists(s_LogFile), File.ReadAllLines(s_LogFile).Length, 0)
        ' Only lines holding two spaces and then "solbeZa." are kept, which drops continuation
        ' lines of a multi-line message; the substring starts after the two spaces, giving
        ' "solbeZa.Member: message".
        Return Function() If(File.Exists(s_LogFile), File.ReadAllLines(s_LogFile).Skip(n), New String() {}) _
            .Where(Function(l) l.Contains("  solbeZa.")).Select(Function(l) l.Substring(l.IndexOf("  solbeZa.") + 2)).ToArray()
    End Function

    ''' <summary>
    ''' Reads the arguments as x,y pairs in order, so it expects an even count; Line(0, 0, 3, 4)
    ''' makes one segment of length 5.
    ''' </summary>
    Private Shared Function Line(ByVal ParamArray xy As Double()) As IPolyline
        Dim pColl As IPointCollection = New Polyline
        For i As Integer = 0 To xy.Length - 1 Step 2
            pColl.AddPoint(MapPoint(xy(i), xy(i + 1)))
        Next
        Return CType(pColl, IPolyline)
    End Function

    ''' <summary>
    ''' Walks the corners lower-left, upper-left, upper-right, lower-right and back to the start,
    ''' giving five points and a closed ring; Square(5, 5, 1) covers x and y from 5 to 6.
    ''' </summary>
    Private Shared Function Square(ByVal x As Double, ByVal y As Double, ByVal size As Double) As IPolygon
        Dim pColl As IPointCollection = New Polygon
        For Each c As Double() In {New Double() {x, y}, New Double() {x, y + size}, New Double() {x + size, y + size}, New Double() {x + size, y}, New Double() {x, y}}
            pColl.AddPoint(MapPoint(c(0), c(1)))
        Next
        Return CType(pColl, IPolygon)
    End Function

    ''' <summary>
    ''' Gets the named graphics layer and walks it with Reset and then Next until Nothing, keeping
    ''' the container order; the name must exist, because a missing layer leaves pLayer as Nothing
    ''' and Reset then fails.
    ''' </summary>
    Private Function Elements(ByVal name As String) As List(Of IElement)
        Dim pLayer As IGraphicsContainer = CType(NewGraphics().GetExistingGraphicsLayer(m_Doc, name), IGraphicsContainer)
        Dim all As New List(Of IElement)
        pLayer.Reset()
        Dim pElement As IElement = pLayer.Next
        Do Until pElement Is Nothing
            all.Add(pElement)
            pElement = pLayer.Next
        Loop
        Return all
    End Function

    ''' <summary>
    ''' Sublayers of the map's basic graphics layer, read by index so the names keep their order of
    ''' creation.
    ''' </summary>
    Private Function SubLayerNames() As String()
        Dim pComposite As ICompositeLayer = CType(m_Doc.FocusMap.BasicGraphicsLayer, ICompositeLayer)
        Return Enumerable.Range(0, pComposite.Count).Select(Function(i) pComposite.Layer(i).Name).ToArray()
    End Function

    ''' <summary>
    ''' Formats a colour as "red,green,blue" for string comparison; the CType fails for a colour
    ''' object that is not an IRgbColor.
    ''' </summary>
    Private Shared Function Rgb(ByVal pColor As IColor) As String
        Dim c As IRgbColor = CType(pColor, IRgbColor)
        Return c.Red & "," & c.Green & "," & c.Blue
    End Function

    <Fact>
    Public Sub AddCreateLinePointPolygonMakeNamedHiddenGraphics()
        m_Graphics.AddCreateLine(Line(0, 0, 10, 10), m_Doc, "Selection")
        m_Graphics.AddCreateLine(Line(0, 0, 5, 0), m_Doc, "Selection")
        m_Graphics.AddCreateLine(Line(1, 1, 2, 2), m_Doc, "EndLines")
        m_Graphics.AddCreateLine(Line(1, 1, 3, 3), m_Doc, "NewTransect")
        m_Graphics.AddCreatePoint(MapPoint(4, 5), m_Doc, "OnTheFlyPointUp")
        m_Graphics.AddCreatePoint(MapPoint(6, 7), m_Doc, "Point")
        m_Graphics.AddCreatePolygon(Square(0, 0, 10), m_Doc, "OnTheFlyPolygon")
        m_Graphics.AddCreatePolygon(Square(5, 5, 1), m_Doc, "Polygon")

        ' Each distinct name gets one sublayer, in order of first use; the second "Selection" line
        ' reuses the layer rather than making another.
        Assert.Equal({"Selection", "EndLines", "NewTransect", "OnTheFlyPointUp", "Point", "OnTheFlyPolygon", "Polygon"}, SubLayerNames())
        ' Every graphics layer made by these calls is expected to start hidden.
        For Each strName As String In SubLayerNames()
            Assert.False(CType(m_Graphics.GetExistingGraphicsLayer(m_Doc, strName), ILayer).Visible)
        Next

        ' Both "Selection" lines sit in one layer and are locked; sel(1) is the second one added,
        ' Line(0, 0, 5, 0), hence the length of 5.
        Dim sel = Elements("Selection")
        Assert.Equal(2, sel.Count)
        Assert.True(sel.All(Function(e) e.Locked))
        Dim pSelSym As ISimpleLineSymbol = CType(CType(sel(1), ILineElement).Symbol, ISimpleLineSymbol)
        Assert.Equal("0,255,255", Rgb(pSelSym.Color))
        Assert.Equal(4.0, pSelSym.Width)
        Assert.Equal(5.0, CType(sel(1).Geometry, IPolyline).Length)

        Dim pArrow As ILineSymbol = CType(Elements("EndLines")(0), ILineElement).Symbol
        Assert.Equal(2.0, pArrow.Width)
        Assert.Equal("0,0,0", Rgb(pArrow.Color))
        ' Single also checks that "NewTransect" holds exactly one element, and this element is
        ' unlocked, unlike the selection lines.
        Dim pTransect As IElement = Elements("NewTransect").Single()
        Assert.False(pTransect.Locked)
        Assert.Equal(1.0, CType(pTransect, ILineElement).Symbol.Width)

        Assert.Equal("0,200,0", Rgb(CType(Elements("OnTheFlyPointUp")(0), IMarkerElement).Symbol.Color))
        Assert.Equal("0,0,0", Rgb(CType(Elements("Point")(0), IMarkerElement).Symbol.Color))
        Assert.Equal(6.0, CType(Elements("Point")(0).Geometry, IPoint).X)

        ' The "OnTheFlyPolygon" name gets a solid fill, while "Polygon" gets a hollow fill with a
        ' width-2 outline, so the symbol depends on the layer name.
        Dim pFly As ISimpleFillSymbol = CType(CType(Elements("OnTheFlyPolygon")(0), IFillShapeElement).Symbol, ISimpleFillSymbol)
        Assert.Equal(esriSimpleFillStyle.esriSFSSolid, pFly.Style)
        Assert.Equal("143,188,143", Rgb(pFly.Color))
        Assert.Equal("0,0,0", Rgb(pFly.Outline.Color))
        Dim pOther As ISimpleFillSymbol = CType(CType(Elements("Polygon")(0), IFillShapeElement).Symbol, ISimpleFillSymbol)
        Assert.Equal(esriSimpleFillStyle.esriSFSHollow, pOther.Style)
        Assert.Equal("255,0,0", Rgb(pOther.Outline.Color))
        Assert.Equal(2.0, pOther.Outline.Width)
    End Sub

    <Fact>
    Public Sub AddCreateTextKeepsOneLabelExceptOnAxisLabels()
        ' Two texts go to "Y-Axis Label" and two to "Axis Labels"; only the second label is
        ' expected to survive on the first layer, while both survive on the second.
        m_Graphics.AddCreateText(MapPoint(0, 0), "depth", m_Doc, "Y-Axis Label")
        m_Graphics.AddCreateText(MapPoint(1, 2), "depth (ft)", m_Doc, "Y-Axis Label")
        m_Graphics.AddCreateText(MapPoint(0, 0), "0", m_Doc, "Axis Labels")
        m_Graphics.AddCreateText(MapPoint(10, 0), "10", m_Doc, "Axis Labels")

        ' Single fails unless the first "Y-Axis Label" text was replaced; the survivor has the
        ' second text and its point at y = 2, is drawn at size 16, turned 90 degrees and not
        ' scaled.
        Dim pLabel As ITextElement = CType(Elements("Y-Axis Label").Single(), ITextElement)
        Assert.Equal("depth (ft)", pLabel.Text)
        Assert.False(pLabel.ScaleText)
        Assert.Equal(16.0, pLabel.Symbol.Size)
        Assert.Equal(90.0, pLabel.Symbol.Angle)
        Assert.Equal(2.0, CType(CType(pLabel, IElement).Geometry, IPoint).Y)
        Assert.Equal({"0", "10"}, Elements("Axis Labels").Select(Function(e) CType(e, ITextElement).Text).ToArray())
        ' Unlike the layers in the first test, "Axis Labels" is expected to be visible once
        ' created.
        Assert.True(CType(NewGraphics().GetExistingGraphicsLayer(m_Doc, "Axis Labels"), ILayer).Visible)
    End Sub

    <Fact>
    Public Sub ToggleGraphicsVisibilityShowsTheLayerAndRedrawsGraphics()
        m_Graphics.AddCreatePoint(MapPoint(1, 1), m_Doc, "Point")
        m_Graphics.ToggleGraphicsVisibility(m_Doc, "Point", True)
        Assert.True(CType(m_Graphics.GetExistingGraphicsLayer(m_Doc, "Point"), ILayer).Visible)
        ' The map's record of refreshes must hold exactly one partial refresh of the view
        ' graphics, and no full refresh.
        Assert.Equal({"esriViewGraphics"}, CType(m_Doc.FocusMap, Map).Refreshes)
    End Sub

    <Fact>
    Public Sub QueriesFindTheLayerCountItsElementsAndCloneTheirGeometry()
        ' The lines measure 5 and 10; index 1 is zero-based, so GetGraphicsGeometry picks the
        ' second, with length 10.
        m_Graphics.AddCreateLine(Line(0, 0, 3, 4), m_Doc, "Shoreline")
        m_Graphics.AddCreateLine(Line(0, 0, 6, 8), m_Doc, "Shoreline")
        Assert.Equal("Shoreline", CType(m_Graphics.GetExistingGraphicsLayer(m_Doc, "Shoreline"), ILayer).Name)
        Assert.Equal(2, m_Graphics.GraphicsLayerElementCount(m_Doc, "Shoreline"))

        Dim pCopy As IPolyline = CType(m_Graphics.GetGraphicsGeometry(m_Doc, "Shoreline", 1), IPolyline)
        Assert.Equal(10.0, pCopy.Length)
        ' The returned geometry must be a separate object from the element's own geometry, so
        ' changing it leaves the drawn graphic as it is.
        Assert.NotSame(Elements("Shoreline")(1).Geometry, pCopy)
    End Sub

    <Fact>
    Public Sub RemovingGraphicsClearsElementsAndLayers()
        ' Four layers each get three lines, of lengths √2, √8 and √18, in that order.
        For Each strName As String In {"Shoreline", "EndLines", "Segments", "Point"}
            m_Graphics.AddCreateLine(Line(0, 0, 1, 1), m_Doc, strName)
            m_Graphics.AddCreateLine(Line(0, 0, 2, 2), m_Doc, strName)
            m_Graphics.AddCreateLine(Line(0, 0, 3, 3), m_Doc, strName)
        Next

        ' Index 1 removes the middle line, √8, and leaves √2 and √18 in their order.
        m_Graphics.DeleteGraphicsElement(m_Doc, "Segments", 1)
        Assert.Equal({Math.Sqrt(2), Math.Sqrt(18)}, Elements("Segments").Select(Function(e) CType(e.Geometry, IPolyline).Length).ToArray())
        ' Clearing empties the layer but keeps it; DeleteGraphicsLayer then removes "Shoreline"
        ' itself from the composite layer.
        m_Graphics.ClearGraphicsLayer(m_Doc, "Point")
        Assert.Equal(0, m_Graphics.GraphicsLayerElementCount(m_Doc, "Point"))
        Assert.NotNull(m_Graphics.GetExistingGraphicsLayer(m_Doc, "Point"))
        m_Graphics.DeleteGraphicsLayer(m_Doc, "Shoreline", CType(m_Doc.FocusMap.BasicGraphicsLayer, ICompositeGraphicsLayer))
        Assert.Equal({"EndLines", "Segments", "Point"}, SubLayerNames())

        ' With "Coastal", DeleteAllGraphics removes "EndLines" and "Segments" but leaves "Point",
        ' and only one full refresh of the map is recorded.
        m_Graphics.DeleteAllGraphics(m_Doc, "Coastal")
        Assert.Equal({"Point"}, SubLayerNames())
        Assert.Equal({"Refresh"}, CType(m_Doc.FocusMap, Map).Refreshes)
    End Sub

    <Fact>
    Public Sub BuildRGBMakesADitheredColour()
        ' BuildRGB keeps the three components as given and turns on Windows dithering.
        Dim c As IRgbColor = NewGraphics().BuildRGB(12, 34, 56)
        Assert.Equal("12,34,56", Rgb(c))
        Assert.True(c.UseWindowsDithering)
    End Sub

    ''' <summary>Missing layers and bad values: each call logs its error and leaves the map as it was.</summary>
    <Fact>
    Public Sub GraphicsErrorsAreLoggedAndChangeNothing()
        ' The "Shoreline" line is drawn before the log mark, so any entry it writes is not counted
        ' below.
        m_Graphics.AddCreateLine(Line(0, 0, 1, 1), m_Doc, "Shoreline")
        Dim log = LogFromNow()

        ' Of these calls, only three log an entry: the toggle, one of the two element deletions,
        ' and BuildRGB; the rest return Nothing or 0 without logging.
        m_Graphics.ToggleGraphicsVisibility(m_Doc, "Missing", True)
        m_Graphics.DeleteGraphicsElement(m_Doc, "Missing", 0)
        m_Graphics.DeleteGraphicsElement(m_Doc, "Shoreline", 1)
        m_Graphics.DeleteAllGraphics(m_Doc, "Riverine")
        Assert.Null(m_Graphics.GetGraphicsGeometry(m_Doc, "Shoreline", 1))
        Assert.Null(m_Graphics.GetGraphicsGeometry(m_Doc, "Missing", 0))
        Assert.Equal(0, m_Graphics.GraphicsLayerElementCount(m_Doc, "Missing"))
        ' The lookup compares names with case, so "shoreline" does not find "Shoreline".
        Assert.Null(m_Graphics.GetExistingGraphicsLayer(m_Doc, "shoreline"))
        ' A component of 256 is outside 0 to 255, so BuildRGB returns Nothing and logs an error.
        Assert.Null(m_Graphics.BuildRGB(0, 256, 0))

        ' After every failed call the single line, the single layer and a single full refresh are
        ' all that remain.
        Assert.Equal(1, m_Graphics.GraphicsLayerElementCount(m_Doc, "Shoreline"))
        Assert.Equal({"Shoreline"}, SubLayerNames())
        Assert.Equal({"Refresh"}, CType(m_Doc.FocusMap, Map).Refreshes)
        Dim lines = log()
        Assert.Equal(3, lines.Length)
        Assert.StartsWith("solbeZa.ToggleGraphicsVisibility: Error: ", lines(0))
        Assert.StartsWith("solbeZa.DeleteGraphicsElement: Error: ", lines(1))
        Assert.StartsWith("solbeZa.BuildRGB: Error: ", lines(2))
    End Sub

    '---------------------------------------------------------------- CLayer

    ''' <summary>A folder with basins.shp (polygons, GRIDCODE 1, 2, 1), streams.shp (two lines),
    ''' wells.shp (a point) and the one-band grid dem, as the project's data would come.</summary>
    Private Shared Function DataFolder() As String
        ' Builds the data under a new temporary folder: three 10-unit squares whose GRIDCODE
        ' values 1, 2, 1 give two distinct values, two streams crossing at (5, 5), one well at (3,
        ' 3), and a grid folder dem.
        Dim strFolder As String = NewTempFolder()
        WriteShapefile(Path.Combine(strFolder, "basins.shp"), {Rect(0, 0, 10, 10), Rect(10, 0, 20, 10), Rect(0, 10, 10, 20)},
                       {"GRIDCODE:I"}, {New Object() {1}, New Object() {2}, New Object() {1}})
        WriteShapefile(Path.Combine(strFolder, "streams.shp"), {TestData.Line(0, 5, 20, 5), TestData.Line(5, 0, 5, 20)},
                       {"NAME:C10"}, {New Object() {"main"}, New Object() {"fork"}})
        WriteShapefile(Path.Combine(strFolder, "wells.shp"), {New NetTopologySuite.Geometries.Point(3, 3)}, {"ID:I"}, {New Object() {7}})
        Directory.CreateDirectory(Path.Combine(strFolder, "dem"))
        ' An ASCII grid of 2 by 2 cells of size 10 with its lower-left corner at the origin,
        ' covering 0 to 20 on both axes, with cell values 1 to 4.
        File.WriteAllText(Path.Combine(strFolder, "dem", "dem.asc"),
                          "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 10" & vbLf &
                          "NODATA_value -9999" & vbLf & "1 2" & vbLf & "3 4" & vbLf)
        Return strFolder
    End Function

    ''' <summary>
    ''' Opens a shapefile of the folder by name through CGDB, with the same log settings as the
    ''' other helpers.
    ''' </summary>
    Private Shared Function FClass(ByVal strFolder As String, ByVal strName As String) As IFeatureClass
        Return New CGDB("LayerGraphicsTests", norbelorLogCategory.norbelorHydraulics, norbelorLogPath.norbelorLogPath).OpenFClassFromShapefile(strFolder, strName)
    End Function

    ''' <summary>
    ''' Opens the grid dataset through CRaster and returns its default raster, as AddRasterLayer
    ''' expects.
    ''' </summary>
    Private Shared Function Grid(ByVal strFolder As String, ByVal strName As String) As IRaster
        Return New CRaster("LayerGraphicsTests", norbelorLogCategory.norbelorHydraulics, norbelorLogPath.norbelorLogPath).OpenRasterDataset(strFolder, strName).CreateDefaultRaster
    End Function

    ''' <summary>The names of all layers of the focus map, groups before their children.</summary>
    Private Function Names() As String()
        ' Layers(Nothing, True) takes every layer type and recurses into groups; the top level
        ' follows map index order, in which the tests expect the layer added last at index 0.
        Dim pEnum As IEnumLayer = m_Doc.FocusMap.Layers(Nothing, True)
        Dim all As New List(Of String)
        Dim pLayer As ILayer = pEnum.Next
        Do Until pLayer Is Nothing
            all.Add(pLayer.Name)
            pLayer = pEnum.Next
        Loop
        Return all.ToArray()
    End Function

    ''' <summary>
    ''' Returns the first layer whose name equals strName in the same order as Names, or Nothing
    ''' when none does.
    ''' </summary>
    Private Function Named(ByVal strName As String) As ILayer
        Dim pEnum As IEnumLayer = m_Doc.FocusMap.Layers(Nothing, True)
        Dim pLayer As ILayer = pEnum.Next
        Do Until pLayer Is Nothing OrElse pLayer.Name = strName
            pLayer = pEnum.Next
        Loop
        Return pLayer
    End Function

    ''' <summary>
    ''' A feature layer named freely, so tests can place names that differ only in case from the
    ''' dataset name.
    ''' </summary>
    Private Shared Function NewFeatureLayer(ByVal pClass As IFeatureClass, ByVal strName As String) As FeatureLayer
        Dim pLayer As New FeatureLayer
        pLayer.FeatureClass = pClass
        pLayer.Name = strName
        Return pLayer
    End Function

    ''' <summary>
    ''' Adds the given layers to a new group in argument order.
    ''' </summary>
    Private Shared Function NewGroup(ByVal strName As String, ByVal ParamArray layers As ILayer()) As GroupLayer
        Dim pGroup As New GroupLayer
        pGroup.Name = strName
        For Each pLayer As ILayer In layers
            pGroup.Add(pLayer)
        Next
        Return pGroup
    End Function

    <Fact>
    Public Sub AddFeatureLayerReplacesSameNamedLayersAndAddRasterLayerAddsAGrid()
        Dim strFolder As String = DataFolder()
        Dim pBasins As IFeatureClass = FClass(strFolder, "basins")
        m_Doc.FocusMap.AddLayer(NewGroup("Hydro", NewFeatureLayer(pBasins, "BASINS"), NewFeatureLayer(FClass(strFolder, "wells"), "wells")))

        ' Adding the same class twice leaves one "basins" layer on top; the group's "BASINS" layer
        ' is also gone, so the replacement ignores case and reaches into groups.
        m_Layer.AddFeatureLayer(m_App, pBasins)
        Dim pLayer As IFeatureLayer = m_Layer.AddFeatureLayer(m_App, pBasins)
        Assert.Same(m_Doc.FocusMap.Layer(0), pLayer)
        Assert.Same(pBasins, pLayer.FeatureClass)
        Assert.Equal({"basins", "Hydro", "wells"}, Names())

        ' The grid goes on top under the given name, with its file path the grid folder inside the
        ' data folder.
        m_Layer.AddRasterLayer(m_App, Grid(strFolder, "dem"), "Elevation")
        Dim pGrid As IRasterLayer = CType(m_Doc.FocusMap.Layer(0), IRasterLayer)
        Assert.Equal("Elevation", pGrid.Name)
        Assert.Equal(strFolder & "\dem", pGrid.FilePath)
        ' Three adding calls give three table-of-contents updates and three geography refreshes,
        ' one of each per call.
        Assert.Equal(3, CType(m_Doc, MxDocument).ContentsUpdates)
        Assert.Equal({"esriViewGeography", "esriViewGeography", "esriViewGeography"}, CType(m_Doc.FocusMap, Map).Refreshes)
    End Sub

    ''' <summary>
    ''' Fill symbols report their fill colour; any other symbol is read as a line symbol, so a
    ''' marker symbol would fail the CType.
    ''' </summary>
    Private Shared Function Rgb(ByVal pSymbol As ISymbol) As String
        If TypeOf pSymbol Is IFillSymbol Then Return Rgb(CType(pSymbol, IFillSymbol).Color)
        Return Rgb(CType(pSymbol, ILineSymbol).Color)
    End Function

    ''' <summary>
    ''' Assumes the layer draws with a simple renderer; a unique-value renderer would fail this
    ''' cast.
    ''' </summary>
    Private Shared Function RendererSymbol(ByVal pLayer As ILayer) As ISymbol
        Return CType(CType(pLayer, IGeoFeatureLayer).Renderer, ISimpleRenderer).Symbol
    End Function

    <Fact>
    Public Sub DisplayFeatureLayersGiveEachItsNameAndRenderer()
        Dim strFolder As String = DataFolder()
        Dim pStreams As IFeatureClass = FClass(strFolder, "streams")

        m_Layer.DisplayBasins(m_App, FClass(strFolder, "basins"), "Basins")
        m_Layer.DisplayBasins(m_App, FClass(strFolder, "basins"), "Basins")
        m_Layer.DisplayFITLayer(m_App, FClass(strFolder, "basins"), "FIT")
        m_Layer.DisplaySelectedFLayer(m_App, pStreams, "ChosenReaches")
        m_Layer.DisplaySelectedFLayer(m_App, pStreams, "FITRiv")
        m_Layer.DisplayShorelines(m_App, pStreams, "Shore")
        m_Layer.DisplayShorelines(m_App, pStreams, "Shore")
        m_Layer.DisplayStreamNetwork(m_App, pStreams, "Net")
        Dim pGdb As New CGDB("LayerGraphicsTests", norbelorLogCategory.norbelorHydraulics, norbelorLogPath.norbelorLogPath)
        pGdb.CreateGeodatabase(m_App, strFolder, "flood")
        pGdb.ShapefileToGDBFClass(m_App, strFolder, "basins", strFolder & "\flood", "")
        m_Layer.DisplayFloodplain(m_App, "basins", strFolder & "\flood")
        m_Layer.DisplayFloodplain(m_App, "basins", strFolder & "\flood")
        ' Repeated calls with the same name leave one layer ("Basins", "Shore",
        ' "BoundaryPolygon"), while both DisplaySelectedFLayer calls yield layers named "streams"
        ' whatever name was passed.
        Assert.Equal({"BoundaryPolygon", "Net", "Shore", "streams", "streams", "FIT", "Basins"}, Names())

        ' GRIDCODE values 1, 2, 1 give two unique values, "1" and "2", each with its own colour
        ' from the named scheme.
        Dim pUnique As UniqueValueRenderer = CType(CType(Named("Basins"), IGeoFeatureLayer).Renderer, UniqueValueRenderer)
        Assert.Equal("GRIDCODE", pUnique.Field(0))
        Assert.Equal("Muted Pastels", pUnique.ColorScheme)
        Assert.Equal({"1", "2"}, Enumerable.Range(0, pUnique.ValueCount).Select(Function(i) pUnique.Value(i)).ToArray())
        Assert.NotEqual(Rgb(pUnique.Symbol("1")), Rgb(pUnique.Symbol("2")))

        Dim pFit As ISimpleFillSymbol = CType(RendererSymbol(Named("FIT")), ISimpleFillSymbol)
        Assert.Equal("225,0,255", Rgb(pFit.Color))
        Assert.Equal(1.0, pFit.Outline.Width)
        ' Both stream layers share a name, so they are taken by index: from the top, 3 is the
        ' "FITRiv" call and 4 the "ChosenReaches" call.
        Dim pReach As ILineSymbol = CType(RendererSymbol(m_Doc.FocusMap.Layer(4)), ILineSymbol)
        Assert.Equal("255,0,0", Rgb(pReach.Color))
        Dim pRiv As ISimpleFillSymbol = CType(RendererSymbol(m_Doc.FocusMap.Layer(3)), ISimpleFillSymbol)
        Assert.Equal(esriSimpleFillStyle.esriSFSBackwardDiagonal, pRiv.Style)
        Assert.Equal("255,255,0", Rgb(pRiv.Color))
        Dim pShore As ILineSymbol = CType(RendererSymbol(Named("Shore")), ILineSymbol)
        Assert.Equal("0,0,0", Rgb(pShore.Color))
        Assert.Equal(2.0, pShore.Width)
        Assert.Equal("0,0,205", Rgb(RendererSymbol(Named("Net"))))
        Dim pFlood As ISimpleFillSymbol = CType(RendererSymbol(Named("BoundaryPolygon")), ISimpleFillSymbol)
        Assert.Equal(esriSimpleFillStyle.esriSFSBackwardDiagonal, pFlood.Style)
        Assert.Equal("255,128,0", Rgb(pFlood.Color))
        Assert.Equal(2.0, pFlood.Outline.Width)
        ' All three basin polygons were copied into the geodatabase class that the floodplain
        ' layer shows.
        Assert.Equal(3, CType(Named("BoundaryPolygon"), IFeatureLayer).FeatureClass.FeatureCount(Nothing))
    End Sub

    <Fact>
    Public Sub DisplayDEMAndDepthGridAddStretchedGrids()
        Dim strFolder As String = DataFolder()
        m_Layer.DisplayDEM(m_Doc, strFolder, "dem")
        m_Layer.DisplayDepthGrid(m_Doc, strFolder, "dem")
        ' The depth grid, added second, lies above the DEM layer, which is renamed "RegionDEM".
        Assert.Equal({"dem", "RegionDEM"}, Names())

        Dim pDem As RasterLayer = CType(Named("RegionDEM"), RasterLayer)
        ' The DEM is half transparent with the elevation ramp on band 0; the depth grid below is
        ' opaque with a blue ramp and keeps the grid folder as its path.
        Assert.Equal(50S, pDem.Transparency)
        Dim pStretch As IRasterStretchColorRampRenderer = CType(pDem.Renderer, IRasterStretchColorRampRenderer)
        Assert.Equal(0, pStretch.BandIndex)
        Assert.Equal("Elevation #1", CType(pStretch.ColorRamp, MultiPartColorRamp).Name)
        Dim pDepth As RasterLayer = CType(Named("dem"), RasterLayer)
        Assert.Equal(0S, pDepth.Transparency)
        Assert.Equal("Cyan-Light to Blue-Dark", CType(CType(pDepth.Renderer, IRasterStretchColorRampRenderer).ColorRamp, MultiPartColorRamp).Name)
        Assert.Equal(strFolder & "\dem", pDepth.FilePath)
    End Sub

    <Fact>
    Public Sub DeleteLayersByNamePathAndPrefix()
        Dim strFolder As String = DataFolder()
        Dim pBasins As IFeatureClass = FClass(strFolder, "basins")
        Dim pInGroup As FeatureLayer = NewFeatureLayer(pBasins, "Basins")
        m_Doc.FocusMap.AddLayer(NewGroup("Group", pInGroup, NewFeatureLayer(FClass(strFolder, "wells"), "FLOOD_2")))
        m_Doc.FocusMap.AddLayer(NewFeatureLayer(pBasins, "basins"))
        m_Doc.FocusMap.AddLayer(NewFeatureLayer(pBasins, "FloodPlain"))
        m_Doc.FocusMap.AddLayer(NewFeatureLayer(pBasins, "Flo"))
        m_Layer.AddRasterLayer(m_App, Grid(strFolder, "dem"), "Depth")

        ' From the top the map holds Depth, Flo, FloodPlain, basins and Group (Basins, FLOOD_2);
        ' deleting "BASINS" removes both same-named layers, the one in the group too, which is
        ' then no longer connected.
        m_Layer.DeleteLayer(m_App, "BASINS", "")
        Assert.False(pInGroup.Connected)
        ' Deleting by path matches the grid folder despite the different case of "DEM", removing
        ' the Depth layer.
        m_Layer.DeleteLayer(m_App, "", strFolder & "\DEM")
        Assert.Equal({"Flo", "FloodPlain", "Group", "FLOOD_2"}, Names())
        ' Both names that begin with "flood" in any case are removed, while "Flo", only three
        ' characters long, and "Group" stay.
        m_Layer.DeleteLayerByWildCard(m_App, "flood", 5)
        Assert.Equal({"Flo", "Group"}, Names())

        m_Layer.DisplayShorelines(m_App, FClass(strFolder, "streams"), "Shore")
        m_Layer.AddRasterLayer(m_App, Grid(strFolder, "dem"), "Depth")
        ' Runs on a worker task so that a call which never returns fails the test after 20 seconds
        ' rather than hanging the run.
        Dim t As Task = Task.Run(Sub() m_Layer.DeleteLayerByPath(m_App, strFolder))
        Assert.True(t.Wait(20000))
        ' Every layer with data in the folder is gone, Flo, Shore and Depth alike, leaving only
        ' the now empty group.
        Assert.Equal({"Group"}, Names())
    End Sub

    <Fact>
    Public Sub FindLayersAndListTheirNames()
        Dim strFolder As String = DataFolder()
        Dim pWells As FeatureLayer = NewFeatureLayer(FClass(strFolder, "wells"), "Wells")
        Dim pInner As GroupLayer = NewGroup("Inner", pWells)
        m_Doc.FocusMap.AddLayer(NewGroup("Outer", NewFeatureLayer(FClass(strFolder, "streams"), "Streams"), pInner))
        m_Layer.AddFeatureLayer(m_App, FClass(strFolder, "basins"))
        m_Layer.AddRasterLayer(m_App, Grid(strFolder, "dem"), "dem")

        ' From the top the map holds dem, basins and Outer (Streams, Inner (Wells)); the name
        ' search ignores case and goes through nested groups to the same layer object.
        Assert.Same(pWells, m_Layer.FindLayerByName(m_App, "WELLS"))
        ' Group layers themselves are not returned by name.
        Assert.Null(m_Layer.FindLayerByName(m_App, "Inner"))
        Dim pFound As ILayer = Nothing
        ' Index 2 is the "Outer" group; the search fills pFound through the ByRef argument.
        m_Layer.FindLayerInGroup(CType(m_Doc.FocusMap.Layer(2), ICompositeLayer), "wells", pFound)
        Assert.Same(pWells, pFound)
        ' The first layer from the top with data in the folder is the dem grid at index 0.
        Assert.Same(m_Doc.FocusMap.Layer(0), m_Layer.FindLayerByPath(m_App, strFolder))
        Dim blnOpened As Boolean = False
        ' SelectionLayerByName finds "dem" despite the case and sets the flag, but it does not
        ' find "Wells" inside the groups, leaving the flag False.
        Assert.Same(m_Doc.FocusMap.Layer(0), m_Layer.SelectionLayerByName(m_App, "DEM", blnOpened))
        Assert.True(blnOpened)
        blnOpened = False
        Assert.Null(m_Layer.SelectionLayerByName(m_App, "Wells", blnOpened))
        Assert.False(blnOpened)

        Dim sc As New System.Collections.Specialized.StringCollection()
        ' The names come from the top down and skip group layers; with no filter all four data
        ' layers appear.
        m_Layer.LayerNames(m_App, sc, CLayer.LayerType.All, CLayer.FeatureGeometry.All)
        Assert.Equal({"dem", "basins", "Streams", "Wells"}, sc.Cast(Of String)().ToArray())
        sc.Clear()
        ' Both calls add to the same collection, so the polyline filter's "Streams" comes before
        ' the raster filter's "dem".
        m_Layer.LayerNames(m_App, sc, CLayer.LayerType.FeatureLayer, CLayer.FeatureGeometry.Polyline)
        m_Layer.LayerNames(m_App, sc, CLayer.LayerType.RasterLayer, CLayer.FeatureGeometry.All)
        Assert.Equal({"Streams", "dem"}, sc.Cast(Of String)().ToArray())
        sc.Clear()
        ' The group variant lists only the point layers inside the given group.
        m_Layer.GroupLayerNames(sc, pInner, CLayer.LayerType.FeatureLayer, esriGeometryType.esriGeometryPoint)
        Assert.Equal({"Wells"}, sc.Cast(Of String)().ToArray())
    End Sub

    <Fact>
    Public Sub SelectabilityAndSelectedFeatures()
        Dim strFolder As String = DataFolder()
        Dim pWells As FeatureLayer = NewFeatureLayer(FClass(strFolder, "wells"), "wells")
        m_Doc.FocusMap.AddLayer(NewGroup("Group", pWells))
        Dim pBasins As IFeatureLayer = m_Layer.AddFeatureLayer(m_App, FClass(strFolder, "basins"))
        Dim pStreams As IFeatureLayer = m_Layer.AddFeatureLayer(m_App, FClass(strFolder, "streams"))

        ' From the top the map holds streams, basins and Group (wells); only the named layer stays
        ' selectable, found despite the case, and all others are made unselectable.
        m_Layer.SetSelectableFeatureLayer(m_App, "Basins", False)
        Assert.Equal({False, True, False}, {pStreams.Selectable, pBasins.Selectable, pWells.Selectable})
        ' The box from 1 to 3 falls inside the first basin only, whose GRIDCODE is 1; streams and
        ' wells cannot be selected at this point.
        m_Doc.FocusMap.SelectByShape(Square(1, 1, 2), CType(m_App, IMxApplication).SelectionEnvironment, False)
        Dim intCount As Integer = -1
        Dim pCursor As IFeatureCursor = m_Layer.SelectedFCursor(pBasins, intCount)
        Assert.Equal(1, intCount)
        Assert.Equal(1, pCursor.NextFeature().Value(pBasins.FeatureClass.FindField("GRIDCODE")))
        Assert.Null(pCursor.NextFeature())
        ' A layer with no selected features gives Nothing and a count of 0.
        Assert.Null(m_Layer.SelectedFCursor(pStreams, intCount))
        Assert.Equal(0, intCount)

        m_Layer.MakeAllSelectable(m_App)
        Assert.True(pStreams.Selectable AndAlso pBasins.Selectable AndAlso pWells.Selectable)
        CType(m_App, IMxApplication).SelectionEnvironment.CombinationMethod = esriSelectionResultEnum.esriSelectionResultAdd
        ' In add mode the box from 2 to 12 reaches all three basins, both streams and the well;
        ' the expected result is 6.0.
        m_Doc.FocusMap.SelectByShape(Square(2, 2, 10), CType(m_App, IMxApplication).SelectionEnvironment, False)
        Assert.Equal(6.0, m_Layer.SelectedFeaturesCount(m_App, "basins"))
    End Sub

    ''' <summary>Faults the layer jobs rest on: a class without GRIDCODE, a missing grid or
    ''' geodatabase, a raster named as the exempt layer are logged (or end the job early) and leave
    ''' the map as it was; a group layer on top of the map stops neither a search by path nor a
    ''' deletion by name.</summary>
    <Fact>
    Public Sub LayerErrorsLeaveTheMapAndGroupsDoNotStopSweeps()
        Dim strFolder As String = DataFolder()
        ' DisplayBasins and then the grid put dem at index 0 above Basins; pDem keeps that layer
        ' for the later path search.
        m_Layer.DisplayBasins(m_App, FClass(strFolder, "basins"), "Basins")
        m_Layer.AddRasterLayer(m_App, Grid(strFolder, "dem"), "dem")
        Dim pDem As ILayer = m_Doc.FocusMap.Layer(0)
        Dim log = LogFromNow()

        ' The wells class lacks GRIDCODE, so DisplayBasins logs an error and the "Basins" layer
        ' keeps the basins class, as asserted below.
        m_Layer.DisplayBasins(m_App, FClass(strFolder, "wells"), "Basins")
        m_Layer.DisplayDEM(m_Doc, strFolder, "nogrid")
        ' A floodplain in a missing geodatabase adds nothing and logs nothing, and a path search
        ' for it returns Nothing.
        m_Layer.DisplayFloodplain(m_App, "Floodplain", Path.Combine(strFolder, "none"))
        Assert.Null(m_Layer.FindLayerByPath(m_App, Path.Combine(strFolder, "none")))
        ' Naming the grid as the layer to keep selectable logs an error, yet the Basins layer ends
        ' up unselectable, as asserted below.
        m_Layer.SetSelectableFeatureLayer(m_App, "DEM", False)
        ' Of these two SelectedFCursor calls, the log must hold exactly one entry.
        Assert.Null(m_Layer.SelectedFCursor(CType(Named("Basins"), IFeatureLayer), 0))
        Assert.Null(m_Layer.SelectedFCursor(Nothing, 0))
        Assert.Equal({"dem", "Basins"}, Names())
        Assert.Equal("basins", CType(CType(Named("Basins"), IFeatureLayer).FeatureClass, IDataset).Name)
        Assert.False(CType(Named("Basins"), IFeatureLayer).Selectable)

        ' A group now lies at index 0, above dem and Basins.
        m_Doc.FocusMap.AddLayer(NewGroup("Group", NewFeatureLayer(FClass(strFolder, "basins"), "basins"), NewFeatureLayer(FClass(strFolder, "wells"), "wells")))
        ' The path search passes over the group and still returns the dem grid.
        Assert.Same(pDem, m_Layer.FindLayerByPath(m_App, strFolder))
        ' Both "Basins" and the group's "basins" go, leaving the group with only "wells".
        m_Layer.DeleteLayer(m_App, "BASINS", "")
        Assert.Equal({"Group", "wells", "dem"}, Names())

        Dim lines = log()
        ' Six entries are expected in this order: entering DisplayBasins, its exception with
        ' tracker 7, entering DisplayDEM, its exception naming the grid, SetSelectableFeatureLayer
        ' with tracker 9, and SelectedFCursor.
        Assert.Equal(6, lines.Length)
        Assert.Equal("solbeZa.CLayer.DisplayBasins: Entering", lines(0))
        Assert.Matches("^solbeZa\.CLayer\.DisplayBasins: System exception: .*: intErrTracker = 7$", lines(1))
        Assert.Equal("solbeZa.CLayer.DisplayDEM: Entering", lines(2))
        Assert.Matches("^solbeZa\.CLayer\.DisplayDEM: System exception: .* DepthGRID Name : nogrid, ", lines(3))
        Assert.Matches("^solbeZa\.CLayer\.SetSelectableFeatureLayer: System exception: .*: intErrTracker = 9$", lines(4))
        Assert.StartsWith("solbeZa.CLayer.SelectedFCursor: System exception: ", lines(5))
    End Sub

End Class
