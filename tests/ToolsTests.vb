Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports solbeZa
Imports Xunit

''' <summary>
''' The five map tools driven as the map application drives them: OnCreate with the application,
''' OnClick, then the mouse events with the document's CurrentLocation set before each one, on the
''' plain map stand-in holding a shapefile layer of three 10 x 10 squares A (0..10), B (20..30) and
''' C (40..50), all at y 0..10.
''' </summary>
Public Class ToolsTests

    Private Const Cat As norbelorLogCategory = norbelorLogCategory.norbelorHydrology
    Private Const LogPath As norbelorLogPath = norbelorLogPath.norbelorLogPath

    Private ReadOnly m_App As MxApplication
    Private ReadOnly m_Doc As IMxDocument
    Private ReadOnly m_Layer As IFeatureLayer
    Private ReadOnly m_SR As ISpatialReference
    Private ReadOnly m_Graphics As New CGraphics("ToolsTests", Cat, LogPath)

    Public Sub New()
        Dim strFolder As String = TestData.NewTempFolder()
        TestData.WriteShapefile(Path.Combine(strFolder, "squares.shp"),
            {TestData.Rect(0, 0, 10, 10), TestData.Rect(20, 0, 30, 10), TestData.Rect(40, 0, 50, 10)},
            {"NAME:C10"}, {New Object() {"A"}, New Object() {"B"}, New Object() {"C"}}, TestData.PrjFeet)
        m_App = New MxApplication()
        m_Doc = CType(m_App.Document, IMxDocument)
        Dim pFClass As IFeatureClass = New CGDB("ToolsTests", Cat, LogPath).OpenFClassFromShapefile(strFolder, "squares")
        m_SR = CType(pFClass, IGeoDataset).SpatialReference
        m_Doc.FocusMap.SpatialReference = m_SR
        m_Layer = New CLayer("ToolsTests", Cat, LogPath).AddFeatureLayer(m_App, pFClass)
    End Sub

    ''' <summary>A map point as the document's CurrentLocation gives it (in the map's reference).</summary>
    Private Function Pt(ByVal x As Double, ByVal y As Double) As IPoint
        Return MapPoint(x, y, m_SR)
    End Function

    ''' <summary>The host's part: create the tool with the application, click it, make it current.</summary>
    Private Sub Load(ByVal tool As ICommand)
        tool.OnCreate(m_App)
        tool.OnClick()
        If TypeOf tool Is ICommandItem Then m_App.CurrentTool = CType(tool, ICommandItem)
    End Sub

    ''' <summary>Mouse downs at the given x, y pairs, each with a move to the point first.</summary>
    Private Sub Clicks(ByVal tool As ITool, ParamArray xy As Double())
        For i As Integer = 0 To xy.Length - 2 Step 2
            m_Doc.CurrentLocation = Pt(xy(i), xy(i + 1))
            tool.OnMouseMove(0, 0, 0, 0)
            m_Doc.CurrentLocation = Pt(xy(i), xy(i + 1))
            tool.OnMouseDown(1, 0, 0, 0)
            tool.OnMouseUp(1, 0, 0, 0)
        Next
    End Sub

    ''' <summary>The NAME values of the features selected in the layer, sorted.</summary>
    Private Function Selected(ByVal pLayer As IFeatureLayer) As String
        Dim pSet As ISelectionSet = CType(pLayer, IFeatureSelection).SelectionSet
        If pSet Is Nothing Then Return ""
        Dim names As New List(Of String)
        Dim pCursor As ICursor = Nothing
        pSet.Search(Nothing, False, pCursor)
        Dim pRow As IRow = pCursor.NextRow
        Do Until pRow Is Nothing
            names.Add(CStr(pRow.Value(pRow.Fields.FindField("NAME"))).Trim())
            pRow = pCursor.NextRow
        Loop
        names.Sort()
        Return String.Join(",", names)
    End Function

    Private Function Refreshes() As List(Of String)
        Return CType(m_Doc.FocusMap, Map).Refreshes
    End Function

    ''' <summary>
    ''' Select features: a drag box replaces the selection with what it touches, a shift-click
    ''' toggles the feature under it, a plain click replaces the selection again.
    ''' </summary>
    <Fact>
    Public Sub SelectFeaturesByBoxAndClick()
        Dim tool As New CSelectFeatures("ToolsTests", Cat, LogPath, m_SR)
        Dim cmd As ICommand = tool
        Assert.Equal("Select polygon feature(s)", cmd.Caption)
        Assert.Equal("SelectFeature", cmd.Name)
        Assert.True(cmd.Enabled)
        Assert.NotEqual(0, CType(tool, ITool).Cursor)
        Assert.Same(tool, CType(tool, ICommandItem).Command)
        Assert.Equal("{a5cf3511-d77c-455c-bd82-bda09ff9cb53}", CType(tool, ICommandItem).ID.Value)
        Load(tool)
        Dim pTool As ITool = tool
        Dim pEnv As ISelectionEnvironment = CType(m_App, IMxApplication).SelectionEnvironment

        ' Box from (-1, -1) to (25, 11): A and B.
        m_Doc.CurrentLocation = Pt(-1, -1)
        pTool.OnMouseDown(1, 0, 0, 0)
        m_Doc.CurrentLocation = Pt(12, 5)
        pTool.OnMouseMove(1, 0, 0, 0)
        m_Doc.CurrentLocation = Pt(25, 11)
        pTool.OnMouseMove(1, 0, 0, 0)
        pTool.OnMouseUp(1, 0, 0, 0)
        Assert.Equal("A,B", Selected(m_Layer))
        Assert.Equal(esriSelectionResultEnum.esriSelectionResultNew, pEnv.CombinationMethod)
        Assert.Equal(1, Refreshes().Where(Function(s) s = "esriViewGeoSelection").Count())

        ' Shift-click in B takes it out; shift-click in C puts C in.
        m_Doc.CurrentLocation = Pt(25, 5)
        pTool.OnMouseDown(1, 1, 0, 0)
        pTool.OnMouseUp(1, 1, 0, 0)
        Assert.Equal("A", Selected(m_Layer))
        m_Doc.CurrentLocation = Pt(45, 5)
        pTool.OnMouseDown(1, 1, 0, 0)
        pTool.OnMouseUp(1, 1, 0, 0)
        Assert.Equal("A,C", Selected(m_Layer))
        Assert.Equal(esriSelectionResultEnum.esriSelectionResultXOR, pEnv.CombinationMethod)

        ' A plain click in B (Shift+Ctrl counts as plain) replaces the selection.
        m_Doc.CurrentLocation = Pt(22, 2)
        pTool.OnMouseDown(1, 3, 0, 0)
        pTool.OnMouseUp(1, 3, 0, 0)
        Assert.Equal("B", Selected(m_Layer))
        Assert.Equal(esriSelectionResultEnum.esriSelectionResultNew, pEnv.CombinationMethod)
        Assert.True(pTool.Deactivate())
    End Sub

    ''' <summary>
    ''' The selection tool projects the click and the box into the reference it was made with
    ''' (here geographic, the layer being in state plane feet) before it selects, so the shape
    ''' reaches the map in another reference than the layer's and must still find its squares.
    ''' </summary>
    <Fact>
    Public Sub SelectFeaturesInAnotherReference()
        Dim tool As New CSelectFeatures("ToolsTests", Cat, LogPath, New CSpatialRef("ToolsTests", Cat, LogPath).GeographicProjection())
        Load(tool)
        m_Doc.CurrentLocation = Pt(45, 5)
        CType(tool, ITool).OnMouseDown(1, 0, 0, 0)
        CType(tool, ITool).OnMouseUp(1, 0, 0, 0)
        Assert.Equal("C", Selected(m_Layer))
        m_Doc.CurrentLocation = Pt(5, 5)
        CType(tool, ITool).OnMouseDown(1, 0, 0, 0)
        m_Doc.CurrentLocation = Pt(25, 8)
        CType(tool, ITool).OnMouseMove(1, 0, 0, 0)
        CType(tool, ITool).OnMouseUp(1, 0, 0, 0)
        Assert.Equal("A,B", Selected(m_Layer))

        ' On a geographic map a click at the south pole cannot go into the conic feet reference:
        ' the failure leaves no press behind, so a move without a press draws no box and the next
        ' click selects at its point.
        Dim pGeo As ISpatialReference = New CSpatialRef("ToolsTests", Cat, LogPath).GeographicProjection()
        Dim feetTool As New CSelectFeatures("ToolsTests", Cat, LogPath, m_SR)
        Load(feetTool)
        m_Doc.FocusMap.SpatialReference = pGeo
        m_Doc.CurrentLocation = MapPoint(-100, -90, pGeo)
        CType(feetTool, ITool).OnMouseDown(1, 0, 0, 0)
        CType(feetTool, ITool).OnMouseUp(1, 0, 0, 0)
        Dim lines As String() = File.ReadAllLines(New CLogMessage("ToolsTests", Cat, LogPath).LogFolderPath().Replace("\", "/") & "/Hydrology.txt")
        Assert.EndsWith("  solbeZa.CSelectFeatures.OnMouseUp: System exception: intErrTracker =  5", lines.Last())
        Dim pC As IPoint = Pt(45, 5)
        pC.Project(pGeo)
        Clicks(feetTool, pC.X, pC.Y)
        Assert.Equal("C", Selected(m_Layer))
    End Sub

    ''' <summary>
    ''' Sketch a polygon: four clicks and a double-click leave one polygon graphic "Polygon", shown,
    ''' and release the tool; a sketch of one point only shows its message and adds nothing.
    ''' </summary>
    <Fact>
    Public Sub DrawPolygonKeepsTheSketchAsGraphic()
        Dim tool As New CToolDrawPolygon("ToolsTests", Cat, LogPath)
        Dim cmd As ICommand = tool
        Assert.Equal("Draw polygon", cmd.Caption)
        Assert.Equal("DrawPolygon", cmd.Name)
        Assert.NotEqual(0, CType(tool, ITool).Cursor)
        Assert.Null(CType(tool, ICommandItem).Command)
        Load(tool)
        Clicks(tool, 0, 0, 30, 0, 30, 20, 0, 20)
        CType(tool, ITool).OnDblClick()

        Dim pPolygon As IPolygon = m_Graphics.GetGraphicsGeometry(m_Doc, "Polygon", 0)
        Assert.Equal(600.0, CType(pPolygon, IArea).Area, 6)
        Assert.Same(m_SR, pPolygon.SpatialReference)
        Assert.True(CType(m_Graphics.GetExistingGraphicsLayer(m_Doc, "Polygon"), ILayer).Visible)
        Assert.Null(m_App.CurrentTool)
        Assert.Equal("esriViewGraphics", Refreshes().Last())

        ' One point is no polygon.
        Load(tool)
        Using box As New MsgBoxAnswer()
            Clicks(tool, 5, 5)
            CType(tool, ITool).OnDblClick()
            Assert.Equal({"The shape drawn is not a polygon." & vbCrLf & "Please try again."}, box.Texts)
        End Using
        Assert.Equal(1, m_Graphics.GraphicsLayerElementCount(m_Doc, "Polygon"))
        Assert.Null(m_App.CurrentTool)

        ' Switching tools in the middle of a sketch drops it; the next sketch starts anew.
        Load(tool)
        Clicks(tool, 100, 100, 130, 100)
        CType(tool, ITool).Deactivate()
        Load(tool)
        Clicks(tool, 0, 0, 10, 0, 10, 10)
        CType(tool, ITool).OnDblClick()
        Assert.Equal(50.0, CType(m_Graphics.GetGraphicsGeometry(m_Doc, "Polygon", 1), IArea).Area, 6)
    End Sub

    ''' <summary>
    ''' Select inside a sketch: only the features of the tool's layer lying wholly inside the sketch
    ''' are selected (A inside, B crossed, C outside), replacing the earlier selection.
    ''' </summary>
    <Fact>
    Public Sub DrawSelectionPolygonSelectsWhatItContains()
        CType(m_Layer, IFeatureSelection).SelectionSet = Nothing
        Dim pLayer As ILayer = m_Layer
        Dim tool As New CToolDrawSelectionPolygon(New CLogMessage("ToolsTests", Cat, LogPath), pLayer)
        Assert.Equal("Draw polygon", CType(tool, ICommand).Caption)
        Assert.NotEqual(0, CType(tool, ITool).Cursor)
        Load(tool)
        Clicks(tool, -5, -5, 25, -5, 25, 15, -5, 15)
        CType(tool, ITool).OnDblClick()
        Assert.Equal("A", Selected(m_Layer))
        Assert.Null(m_App.CurrentTool)
        Assert.Contains("esriViewGeoSelection", Refreshes())

        ' A two-point sketch is no polygon: the message, and the selection stays.
        Load(tool)
        Using box As New MsgBoxAnswer()
            Clicks(tool, 35, -5, 55, 15)
            CType(tool, ITool).OnDblClick()
            Assert.Equal({"The shape drawn is not a polygon." & vbNewLine & "Please try again."}, box.Texts)
        End Using
        Assert.Equal("A", Selected(m_Layer))

        ' A layer that is no feature layer: the failure is logged under this tool's name.
        Dim pLog As New CLogMessage("ToolsTests", Cat, LogPath)
        Dim pRaster As ILayer = New RasterLayer
        Dim rasterTool As New CToolDrawSelectionPolygon(pLog, pRaster)
        Load(rasterTool)
        Clicks(rasterTool, -5, -5, 25, -5, 25, 15)
        CType(rasterTool, ITool).OnDblClick()
        Dim lines As String() = File.ReadAllLines(pLog.LogFolderPath().Replace("\", "/") & "/Hydrology.txt")
        Assert.Matches("  solbeZa\.CToolDrawSelectionPolygon\.OnDblClick: System exception: .*: intErrTracker = 6$", lines.Last())
        Assert.Equal("A", Selected(m_Layer))
        ' The failure ends the wait cursor and drops the stopped sketch: the next clicks start anew.
        Assert.Same(System.Windows.Forms.Cursors.Default, System.Windows.Forms.Cursor.Current)
        Clicks(rasterTool, -5, -5, 25, -5)

        ' Switching tools in the middle of a sketch drops it; the next sketch starts anew.
        Load(tool)
        Clicks(tool, 100, 100, 130, 100)
        CType(tool, ITool).Deactivate()
        Load(tool)
        Clicks(tool, 35, -5, 55, -5, 55, 15, 35, 15)
        CType(tool, ITool).OnDblClick()
        Assert.Equal("C", Selected(m_Layer))
    End Sub

    ''' <summary>Place a point: one click leaves a marker graphic "Point" there and releases the tool.</summary>
    <Fact>
    Public Sub DrawPointPlacesAMarker()
        Dim tool As New CToolDrawPoint("ToolsTests", Cat, LogPath)
        Assert.Equal("Draw point", CType(tool, ICommand).Caption)
        Assert.Equal(0, CType(tool, ITool).Cursor)
        Load(tool)
        m_App.CurrentTool = New CToolDrawPolygon("ToolsTests", Cat, LogPath)
        Clicks(tool, 12.5, 7.25)

        Dim pPoint As IPoint = m_Graphics.GetGraphicsGeometry(m_Doc, "Point", 0)
        Assert.Equal(12.5, pPoint.X)
        Assert.Equal(7.25, pPoint.Y)
        Assert.Equal(1, m_Graphics.GraphicsLayerElementCount(m_Doc, "Point"))
        Assert.True(CType(m_Graphics.GetExistingGraphicsLayer(m_Doc, "Point"), ILayer).Visible)
        Assert.Null(m_App.CurrentTool)
    End Sub

    ''' <summary>
    ''' Sketch a line: a line that does not cross itself becomes the graphic "Shoreline"; a
    ''' self-crossing line and a one-point line take their messages and add nothing.
    ''' </summary>
    <Fact>
    Public Sub DrawLineKeepsASimpleLine()
        Dim tool As New CToolDrawLine("ToolsTests", Cat, LogPath)
        Assert.Equal("DrawLine", CType(tool, ICommand).Name)
        Load(tool)
        m_App.CurrentTool = New CToolDrawPolygon("ToolsTests", Cat, LogPath)
        Clicks(tool, 0, 0, 30, 0, 30, 40)
        CType(tool, ITool).OnDblClick()

        Dim pLine As IPolyline = m_Graphics.GetGraphicsGeometry(m_Doc, "Shoreline", 0)
        Assert.Equal(70.0, pLine.Length, 6)
        Assert.Same(m_SR, pLine.SpatialReference)
        Assert.True(CType(m_Graphics.GetExistingGraphicsLayer(m_Doc, "Shoreline"), ILayer).Visible)
        Assert.Null(m_App.CurrentTool)
        Assert.Equal("Refresh", Refreshes().Last())

        Using box As New MsgBoxAnswer()
            Clicks(tool, 0, 0, 10, 10, 10, 0, 0, 10)
            CType(tool, ITool).OnDblClick()
            Clicks(tool, 5, 5)
            CType(tool, ITool).OnDblClick()
            Assert.Equal({"The line should not intersect itself." & vbNewLine & "Please try again",
                          "The shape drawn is not a line." & vbNewLine & "Please try again."}, box.Texts)
        End Using
        Assert.Equal(1, m_Graphics.GraphicsLayerElementCount(m_Doc, "Shoreline"))

        ' Switching tools in the middle of a line drops it; the next line starts anew.
        Load(tool)
        Clicks(tool, 100, 100, 100, 130)
        CType(tool, ITool).Deactivate()
        Load(tool)
        Clicks(tool, 0, 0, 30, 0)
        CType(tool, ITool).OnDblClick()
        Assert.Equal(30.0, CType(m_Graphics.GetGraphicsGeometry(m_Doc, "Shoreline", 1), IPolyline).Length, 6)
    End Sub

End Class
