Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports solbeZa
Imports Xunit

''' <summary>
''' CGraphics and CLayer on the stand-in map application: the layers, graphics, names, symbols and
''' counts they leave in the document.
''' </summary>
Public Class LayerGraphicsTests

    Private Shared ReadOnly s_LogFile As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(CLayer).Assembly.Location), _
                                                                               "..", "Data", "Log", "Hydraulics.txt"))

    Private Shared Function NewGraphics() As CGraphics
        Return New CGraphics("LayerGraphicsTests", norbelorLogCategory.norbelorHydraulics, norbelorLogPath.norbelorLogPath)
    End Function

    Private Shared Function NewLayer() As CLayer
        Return New CLayer("LayerGraphicsTests", norbelorLogCategory.norbelorHydraulics, norbelorLogPath.norbelorLogPath)
    End Function

    ''' <summary>The log entries ("function: message", first line only) written from now on, read
    ''' when the returned function is called.</summary>
    Private Shared Function LogFromNow() As Func(Of String())
        Dim n As Integer = If(File.Exists(s_LogFile), File.ReadAllLines(s_LogFile).Length, 0)
        Return Function() If(File.Exists(s_LogFile), File.ReadAllLines(s_LogFile).Skip(n), New String() {}) _
            .Where(Function(l) l.Contains("  solbeZa.")).Select(Function(l) l.Substring(l.IndexOf("  solbeZa.") + 2)).ToArray()
    End Function

    Private Shared Function Pt(ByVal x As Double, ByVal y As Double) As IPoint
        Dim p As IPoint = New ESRI.ArcGIS.Geometry.Point
        p.X = x
        p.Y = y
        Return p
    End Function

    Private Shared Function Line(ByVal ParamArray xy As Double()) As IPolyline
        Dim pColl As IPointCollection = New Polyline
        For i As Integer = 0 To xy.Length - 1 Step 2
            pColl.AddPoint(Pt(xy(i), xy(i + 1)))
        Next
        Return CType(pColl, IPolyline)
    End Function

    Private Shared Function Square(ByVal x As Double, ByVal y As Double, ByVal size As Double) As IPolygon
        Dim pColl As IPointCollection = New Polygon
        For Each c As Double() In {New Double() {x, y}, New Double() {x, y + size}, New Double() {x + size, y + size}, New Double() {x + size, y}, New Double() {x, y}}
            pColl.AddPoint(Pt(c(0), c(1)))
        Next
        Return CType(pColl, IPolygon)
    End Function

    Private Shared Function Elements(ByVal doc As IMxDocument, ByVal name As String) As List(Of IElement)
        Dim pLayer As IGraphicsContainer = CType(NewGraphics().GetExistingGraphicsLayer(doc, name), IGraphicsContainer)
        Dim all As New List(Of IElement)
        pLayer.Reset()
        Dim pElement As IElement = pLayer.Next
        Do Until pElement Is Nothing
            all.Add(pElement)
            pElement = pLayer.Next
        Loop
        Return all
    End Function

    Private Shared Function SubLayerNames(ByVal doc As IMxDocument) As String()
        Dim pComposite As ICompositeLayer = CType(doc.FocusMap.BasicGraphicsLayer, ICompositeLayer)
        Return Enumerable.Range(0, pComposite.Count).Select(Function(i) pComposite.Layer(i).Name).ToArray()
    End Function

    Private Shared Function Rgb(ByVal pColor As IColor) As String
        Dim c As IRgbColor = CType(pColor, IRgbColor)
        Return c.Red & "," & c.Green & "," & c.Blue
    End Function

    <Fact>
    Public Sub AddCreateLinePointPolygonMakeNamedHiddenGraphics()
        Dim doc As IMxDocument = CType(New MxApplication().Document, IMxDocument)
        Dim g As CGraphics = NewGraphics()
        g.AddCreateLine(Line(0, 0, 10, 10), doc, "Selection")
        g.AddCreateLine(Line(0, 0, 5, 0), doc, "Selection")
        g.AddCreateLine(Line(1, 1, 2, 2), doc, "EndLines")
        g.AddCreateLine(Line(1, 1, 3, 3), doc, "NewTransect")
        g.AddCreatePoint(Pt(4, 5), doc, "OnTheFlyPointUp")
        g.AddCreatePoint(Pt(6, 7), doc, "Point")
        g.AddCreatePolygon(Square(0, 0, 10), doc, "OnTheFlyPolygon")
        g.AddCreatePolygon(Square(5, 5, 1), doc, "Polygon")

        Assert.Equal({"Selection", "EndLines", "NewTransect", "OnTheFlyPointUp", "Point", "OnTheFlyPolygon", "Polygon"}, SubLayerNames(doc))
        For Each strName As String In SubLayerNames(doc)
            Assert.False(CType(g.GetExistingGraphicsLayer(doc, strName), ILayer).Visible)
        Next

        Dim sel = Elements(doc, "Selection")
        Assert.Equal(2, sel.Count)
        Assert.True(sel.All(Function(e) e.Locked))
        Dim pSelSym As ISimpleLineSymbol = CType(CType(sel(1), ILineElement).Symbol, ISimpleLineSymbol)
        Assert.Equal("0,255,255", Rgb(pSelSym.Color))
        Assert.Equal(4.0, pSelSym.Width)
        Assert.Equal(5.0, CType(sel(1).Geometry, IPolyline).Length)

        Dim pArrow As ILineSymbol = CType(Elements(doc, "EndLines")(0), ILineElement).Symbol
        Assert.Equal(2.0, pArrow.Width)
        Assert.Equal("0,0,0", Rgb(pArrow.Color))
        Dim pTransect As IElement = Elements(doc, "NewTransect").Single()
        Assert.False(pTransect.Locked)
        Assert.Equal(1.0, CType(pTransect, ILineElement).Symbol.Width)

        Assert.Equal("0,200,0", Rgb(CType(Elements(doc, "OnTheFlyPointUp")(0), IMarkerElement).Symbol.Color))
        Assert.Equal("0,0,0", Rgb(CType(Elements(doc, "Point")(0), IMarkerElement).Symbol.Color))
        Assert.Equal(6.0, CType(Elements(doc, "Point")(0).Geometry, IPoint).X)

        Dim pFly As ISimpleFillSymbol = CType(CType(Elements(doc, "OnTheFlyPolygon")(0), IFillShapeElement).Symbol, ISimpleFillSymbol)
        Assert.Equal(esriSimpleFillStyle.esriSFSSolid, pFly.Style)
        Assert.Equal("143,188,143", Rgb(pFly.Color))
        Assert.Equal("0,0,0", Rgb(pFly.Outline.Color))
        Dim pOther As ISimpleFillSymbol = CType(CType(Elements(doc, "Polygon")(0), IFillShapeElement).Symbol, ISimpleFillSymbol)
        Assert.Equal(esriSimpleFillStyle.esriSFSHollow, pOther.Style)
        Assert.Equal("255,0,0", Rgb(pOther.Outline.Color))
        Assert.Equal(2.0, pOther.Outline.Width)
    End Sub

    <Fact>
    Public Sub AddCreateTextKeepsOneLabelExceptOnAxisLabels()
        Dim doc As IMxDocument = CType(New MxApplication().Document, IMxDocument)
        Dim g As CGraphics = NewGraphics()
        g.AddCreateText(Pt(0, 0), "depth", doc, "Y-Axis Label")
        g.AddCreateText(Pt(1, 2), "depth (ft)", doc, "Y-Axis Label")
        g.AddCreateText(Pt(0, 0), "0", doc, "Axis Labels")
        g.AddCreateText(Pt(10, 0), "10", doc, "Axis Labels")

        Dim pLabel As ITextElement = CType(Elements(doc, "Y-Axis Label").Single(), ITextElement)
        Assert.Equal("depth (ft)", pLabel.Text)
        Assert.False(pLabel.ScaleText)
        Assert.Equal(16.0, pLabel.Symbol.Size)
        Assert.Equal(90.0, pLabel.Symbol.Angle)
        Assert.Equal(2.0, CType(CType(pLabel, IElement).Geometry, IPoint).Y)
        Assert.Equal({"0", "10"}, Elements(doc, "Axis Labels").Select(Function(e) CType(e, ITextElement).Text).ToArray())
        Assert.True(CType(NewGraphics().GetExistingGraphicsLayer(doc, "Axis Labels"), ILayer).Visible)
    End Sub

    <Fact>
    Public Sub ToggleGraphicsVisibilityShowsTheLayerAndRedrawsGraphics()
        Dim doc As IMxDocument = CType(New MxApplication().Document, IMxDocument)
        Dim g As CGraphics = NewGraphics()
        g.AddCreatePoint(Pt(1, 1), doc, "Point")
        g.ToggleGraphicsVisibility(doc, "Point", True)
        Assert.True(CType(g.GetExistingGraphicsLayer(doc, "Point"), ILayer).Visible)
        Assert.Equal({"esriViewGraphics"}, CType(doc.FocusMap, Map).Refreshes)
    End Sub

    <Fact>
    Public Sub QueriesFindTheLayerCountItsElementsAndCloneTheirGeometry()
        Dim doc As IMxDocument = CType(New MxApplication().Document, IMxDocument)
        Dim g As CGraphics = NewGraphics()
        g.AddCreateLine(Line(0, 0, 3, 4), doc, "Shoreline")
        g.AddCreateLine(Line(0, 0, 6, 8), doc, "Shoreline")
        Assert.Equal("Shoreline", CType(g.GetExistingGraphicsLayer(doc, "Shoreline"), ILayer).Name)
        Assert.Equal(2, g.GraphicsLayerElementCount(doc, "Shoreline"))

        Dim pCopy As IPolyline = CType(g.GetGraphicsGeometry(doc, "Shoreline", 1), IPolyline)
        Assert.Equal(10.0, pCopy.Length)
        Assert.NotSame(Elements(doc, "Shoreline")(1).Geometry, pCopy)
    End Sub

    <Fact>
    Public Sub RemovingGraphicsClearsElementsAndLayers()
        Dim doc As IMxDocument = CType(New MxApplication().Document, IMxDocument)
        Dim g As CGraphics = NewGraphics()
        For Each strName As String In {"Shoreline", "EndLines", "Segments", "Point"}
            g.AddCreateLine(Line(0, 0, 1, 1), doc, strName)
            g.AddCreateLine(Line(0, 0, 2, 2), doc, strName)
            g.AddCreateLine(Line(0, 0, 3, 3), doc, strName)
        Next

        g.DeleteGraphicsElement(doc, "Segments", 1)
        Assert.Equal({Math.Sqrt(2), Math.Sqrt(18)}, Elements(doc, "Segments").Select(Function(e) CType(e.Geometry, IPolyline).Length).ToArray())
        g.ClearGraphicsLayer(doc, "Point")
        Assert.Equal(0, g.GraphicsLayerElementCount(doc, "Point"))
        Assert.NotNull(g.GetExistingGraphicsLayer(doc, "Point"))
        g.DeleteGraphicsLayer(doc, "Shoreline", CType(doc.FocusMap.BasicGraphicsLayer, ICompositeGraphicsLayer))
        Assert.Equal({"EndLines", "Segments", "Point"}, SubLayerNames(doc))

        g.DeleteAllGraphics(doc, "Coastal")
        Assert.Equal({"Point"}, SubLayerNames(doc))
        Assert.Equal({"Refresh"}, CType(doc.FocusMap, Map).Refreshes)
    End Sub

    <Fact>
    Public Sub BuildRGBMakesADitheredColour()
        Dim c As IRgbColor = NewGraphics().BuildRGB(12, 34, 56)
        Assert.Equal("12,34,56", Rgb(c))
        Assert.True(c.UseWindowsDithering)
    End Sub

    ''' <summary>Missing layers and bad values: each call logs its error and leaves the map as it was.</summary>
    <Fact>
    Public Sub GraphicsErrorsAreLoggedAndChangeNothing()
        Dim doc As IMxDocument = CType(New MxApplication().Document, IMxDocument)
        Dim g As CGraphics = NewGraphics()
        g.AddCreateLine(Line(0, 0, 1, 1), doc, "Shoreline")
        Dim log = LogFromNow()

        g.ToggleGraphicsVisibility(doc, "Missing", True)
        g.DeleteGraphicsElement(doc, "Missing", 0)
        g.DeleteGraphicsElement(doc, "Shoreline", 1)
        g.DeleteAllGraphics(doc, "Riverine")
        Assert.Null(g.GetGraphicsGeometry(doc, "Shoreline", 1))
        Assert.Null(g.GetGraphicsGeometry(doc, "Missing", 0))
        Assert.Equal(0, g.GraphicsLayerElementCount(doc, "Missing"))
        Assert.Null(g.GetExistingGraphicsLayer(doc, "shoreline"))
        Assert.Null(g.BuildRGB(0, 256, 0))

        Assert.Equal(1, g.GraphicsLayerElementCount(doc, "Shoreline"))
        Assert.Equal({"Shoreline"}, SubLayerNames(doc))
        Assert.Equal({"Refresh"}, CType(doc.FocusMap, Map).Refreshes)
        Dim lines = log()
        Assert.Equal(3, lines.Length)
        Assert.StartsWith("solbeZa.ToggleGraphicsVisibility: Error: ", lines(0))
        Assert.StartsWith("solbeZa.DeleteGraphicsElement: Error: ", lines(1))
        Assert.StartsWith("solbeZa.BuildRGB: Error: ", lines(2))
    End Sub

End Class
