' Draws lines, points, polygons and text as graphic elements in named sublayers of the focus map's
' basic graphics layer, and later reads, counts, clears, hides or removes those sublayers by name.
' Every method finds its sublayer through GetExistingGraphicsLayer, which scans the composite
' graphics layer for the first sublayer whose name matches. The Add methods create the sublayer
' when that lookup returns Nothing, so repeated calls with one name reuse one sublayer. The name
' passed to an Add method both picks the symbol colour and names the sublayer, so elements of one
' kind collect together. The line, point and polygon methods leave their sublayer hidden, so a
' caller shows it afterwards with ToggleGraphicsVisibility, while text sublayers are made visible
' at once. Each method catches its own errors and writes them through the shared log object
' instead of raising them.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' Holds no state besides the logger, so one instance can serve any map document passed in; every
''' public method takes the IMxDocument and works on its FocusMap at call time.
''' </summary>
<Guid("a5c2cbc1-7192-485a-bdcd-7d55877e6938")> Public Class CGraphics
#Region " Class Member Variables "
    ''' <summary>
    ''' Used by every method's error handler; each catch block sets CallingFunction to its own
    ''' routine name before logging.
    ''' </summary>
    Private m_CLogMessage As CLogMessage
    'Constants used as a lookup value for graphic color and symbol 
    Private Const m_strOnTheFlyPointUp As String = "OnTheFlyPointUp"
    Private Const m_strOnTheFlyPointDown As String = "OnTheFlyPointDown"
    Private Const m_strSelection As String = "Selection"
    Private Const m_strOnTheFlyPolygon As String = "OnTheFlyPolygon"
#End Region

#Region "Class Construction"
    ''' <summary>
    ''' The three arguments pass straight to CLogMessage; there is no other setup, so the object can
    ''' be used as soon as it is built.
    ''' </summary>
    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As norbelorLogCategory, ByVal logPath As norbelorLogPath)
        '-------------------------------------------------------------------------------------------------
        'm_CLogMessage is initiated with the calling function, log category, and log path information 
        '-------------------------------------------------------------------------------------------------
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath) 'New instance of Log Functions
    End Sub

#End Region


#Region "Class Implementation"


#Region "Public Methods"


    ''' <summary>
    ''' Builds a LineElement from the polyline, picks a symbol from strName, then adds it to the
    ''' sublayer named strName. Three names change behaviour: "Selection" gives a wider coloured
    ''' line, "EndLines" uses the gallery arrow symbol, and every other name gets a one-unit black
    ''' solid line. "NewTransect" is the only name left unlocked. The ByRef parameters are never
    ''' reassigned, so the caller's variables keep their values.
    ''' </summary>
    Public Sub AddCreateLine(ByRef pPolyline As ESRI.ArcGIS.Geometry.IPolyline, ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strName As String)
        '-------------------------------------------------------------------------------------------------
        'Overview: Draws the line on the screen, by adding it to the graphics container
        'Inputs: pPolyline; Polyline (geometry)  
        '        pMxDoc: Current map   
        '        strName: line name, [on the fly envelope, on the fly current point, selection]                     
        'Outputs: none
        '-------------------------------------------------------------------------------------------------
        Try
            Dim pLineElement As ILineElement
            Dim pElement As IElement 'Geometry
            Dim pLineSymbol As ILineSymbol
            Dim pSimpleLineSymbol As ISimpleLineSymbol
            Dim pRGBColor As IRgbColor
            Dim pStyleGallery As IStyleGallery
            Dim pEnumStyleGalleryItem As IEnumStyleGalleryItem
            Dim pStyleGalleryItem As IStyleGalleryItem

            'add the graphic
            pElement = New LineElement
            pElement.Geometry = pPolyline
            ' pLineElement is the same COM object as pElement seen through another interface, so
            ' the symbol set through one and the Locked flag set through the other both land on
            ' the one element that gets added.
            pLineElement = CType(pElement, ILineElement)
            '-----------------------------------------------------------------
            Select Case strName
                Case m_strSelection
                    ' Only "Selection" gets this colour; every other name, "EndLines" included,
                    ' draws black.
                    pRGBColor = BuildRGB(0, 255, 255) 'Selection 1
                Case Else
                    pRGBColor = BuildRGB(0, 0, 0) 'black
            End Select
            ' Built for every name but attached only when strName is not "EndLines"; the arrow
            ' branch reuses pRGBColor, not this symbol.
            pSimpleLineSymbol = New SimpleLineSymbol
            With pSimpleLineSymbol
                .Color = pRGBColor
                .Width = 1 'pixel 3; 1
                .Style = esriSimpleLineStyle.esriSLSSolid
                Select Case strName
                    Case m_strSelection
                        ' Overrides the width of 1 set above, so a selection line draws four units
                        ' wide while keeping the same colour and solid style.
                        .Width = 4 'selection pixel width
                End Select
            End With
            'line secific symbol
            If strName = "EndLines" Then
                pStyleGallery = pMxDoc.StyleGallery
                pEnumStyleGalleryItem = pStyleGallery.Items("Line Symbols", _
                                                            "ESRI.Style", "ArrowEnd")
                ' Reset puts the enumerator before its first item so that Next walks the matching
                ' items from the start.
                pEnumStyleGalleryItem.Reset()
                pStyleGalleryItem = pEnumStyleGalleryItem.Next
                ' Linear search that stops on the first item whose Name matches, leaving
                ' pStyleGalleryItem pointing at it.
                Do Until pStyleGalleryItem Is Nothing
                    If pStyleGalleryItem.Name = "Arrow at End" Then
                        Exit Do
                    End If
                    pStyleGalleryItem = pEnumStyleGalleryItem.Next
                Loop
                pLineSymbol = CType(pStyleGalleryItem.Item, ILineSymbol)
                ' The arrow symbol is drawn two units wide in the colour chosen above.
                pLineSymbol.Width = 2
                pLineSymbol.Color = pRGBColor
                pLineElement.Symbol = pLineSymbol
            End If
            ' Exactly one of the two branches assigns the symbol, so every element reaching this
            ' point has a symbol set.
            If strName <> "EndLines" Then
                pLineElement.Symbol = pSimpleLineSymbol
            End If
            '---------------------------------------------------------------------------
            Dim pMap As IMap = pMxDoc.FocusMap
            ' The map's basic graphics layer is cast to ICompositeGraphicsLayer so that named
            ' sublayers can be found and added under it.
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)
            Dim pCompositeLayer As ICompositeLayer = CType(pCompositeGraphicsLayer, ICompositeLayer)

            Dim pTempGraphicLayer As IGraphicsLayer = Me.GetExistingGraphicsLayer(pMxDoc, strName)
            ' Creates a sublayer named strName only on first use; later calls with the same name
            ' find it through GetExistingGraphicsLayer instead of adding another.
            If pTempGraphicLayer Is Nothing Then pTempGraphicLayer = pCompositeGraphicsLayer.AddLayer(strName, Nothing)
            Dim pGraphicsContainer As IGraphicsContainer = CType(pTempGraphicLayer, IGraphicsContainer)
            With pGraphicsContainer
                ' Every branch of this Select is empty, so all names reach AddElement the same way
                ' and nothing already in the sublayer is removed; repeated calls with one name
                ' accumulate lines.
                Select Case strName
                    Case "Left Buffer Boundary", "Right Buffer Boundary"
                    Case "EndLines", "Segments", "NewTransect"
                    Case Else
                End Select
                .AddElement(CType(pLineElement, IElement), 0)
            End With

            ' Locking is applied after the element is already in the container, which works
            ' because pElement is the added object; "NewTransect" stays unlocked and every other
            ' name is locked.
            Select Case strName
                Case "NewTransect"
                    pElement.Locked = False
                Case Else
                    pElement.Locked = True
            End Select
            ' Hidden on every call, even if a caller showed the sublayer earlier;
            ' ToggleGraphicsVisibility with True is needed to see it, and that call also redraws
            ' the view, which this method does not.
            With CType(pTempGraphicLayer, ILayer)
                .Visible = False
            End With
        Catch ex As Exception
            ' Errors are logged and swallowed, so the caller gets no signal that the line was not
            ' added.
            m_CLogMessage.CallingFunction = "solbeZa.AddCreateLine"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Follows the same flow as AddCreateLine for a MarkerElement: a colour from strPointName, a
    ''' sublayer named strPointName created if missing, the element appended and locked, and the
    ''' sublayer hidden.
    ''' </summary>
    Public Sub AddCreatePoint(ByRef pGeomPoint As ESRI.ArcGIS.Geometry.IGeometry, ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strPointName As String)
        '-------------------------------------------------------------------------------------------------
        'Overview: Draws the point on the screen, by adding it to the graphics container.
        'Inputs: pGeomPoint; Point (geometry)  
        '        pMxDoc: Current map 
        '        strPointName: point name, [on the fly point up, on the fly point down]
        'Outputs: none
        'Notes: 
        '   Point, Point Name constants
        '-------------------------------------------------------------------------------------------------
        Try
            'add the graphic
            Dim pElement As IElement
            Dim pMarkerElement As IMarkerElement
            pElement = New MarkerElement
            pElement.Geometry = pGeomPoint
            pMarkerElement = CType(pElement, IMarkerElement)

            'add the point symbol
            Dim pRGBColor As IRgbColor
            ' The up constant gives a green marker, the down constant a red one, and any other
            ' name black.
            Select Case strPointName
                Case m_strOnTheFlyPointUp
                    pRGBColor = BuildRGB(0, 200, 0) '124, 252, 0
                Case m_strOnTheFlyPointDown
                    pRGBColor = BuildRGB(255, 0, 0)
                Case Else
                    pRGBColor = BuildRGB(0, 0, 0)
            End Select

            Dim pSimpleMarkerSymbol As ISimpleMarkerSymbol
            ' Only Color is set; size and style stay at whatever a new SimpleMarkerSymbol starts
            ' with.
            pSimpleMarkerSymbol = New SimpleMarkerSymbol
            With pSimpleMarkerSymbol
                .Color = pRGBColor
            End With
            pMarkerElement.Symbol = pSimpleMarkerSymbol

            Dim pMap As IMap = pMxDoc.FocusMap
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)
            Dim pCompositeLayer As ICompositeLayer = CType(pCompositeGraphicsLayer, ICompositeLayer)

            Dim pTempGraphicLayer As IGraphicsLayer = GetExistingGraphicsLayer(pMxDoc, strPointName)
            If pTempGraphicLayer Is Nothing Then pTempGraphicLayer = pCompositeGraphicsLayer.AddLayer(strPointName, Nothing)
            Dim pGraphicsContainer As IGraphicsContainer = CType(pTempGraphicLayer, IGraphicsContainer)
            With pGraphicsContainer
                ' Nothing is cleared before the add, so each call appends another marker to the
                ' named sublayer.
                .AddElement(CType(pMarkerElement, IElement), 0)
            End With

            ' pElement and pMarkerElement are one object, so this locks the marker already in the
            ' container.
            pElement.Locked = True

            With CType(pTempGraphicLayer, ILayer)
                .Visible = False
            End With
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.AddCreatePoint"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Draws a PolygonElement whose look depends on whether strPolygonType equals the on-the-fly
    ''' constant. That name gets a solid fill with a black two-unit outline, and every other name
    ''' gets a hollow fill with a red outline, so only its boundary shows. The sublayer is named
    ''' after strPolygonType, created on first use, and left hidden.
    ''' </summary>
    Public Sub AddCreatePolygon(ByRef pPolygon As ESRI.ArcGIS.Geometry.IPolygon, ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strPolygonType As String)
        '-------------------------------------------------------------------------------------------------
        'Overview: Draws the polygon on the screen, by adding it to the graphics container
        'Inputs: pPolygon; Polygon (geometry)  
        '        pMxDoc: Current map 
        '        strPolygonType: polygon type, [on the fly selected polygon, on the fly current polygon]                     
        'Outputs: none
        'Notes: 
        '   On The Fly Polygon constants
        '-------------------------------------------------------------------------------------------------
        Try
            'add the graphic
            Dim pElement As IElement
            Dim pFillShapeElement As IFillShapeElement
            Dim pLineSymbol As ISimpleLineSymbol
            Dim pFillSymbol As ISimpleFillSymbol
            Dim pRGBColor As IRgbColor

            pElement = New PolygonElement
            pElement.Geometry = pPolygon
            pFillShapeElement = CType(pElement, IFillShapeElement)

            ' This colour is used only for the outline; the fill colour is chosen separately
            ' below.
            Select Case strPolygonType
                Case m_strOnTheFlyPolygon
                    pRGBColor = BuildRGB(0, 0, 0)
                Case Else
                    pRGBColor = BuildRGB(255, 0, 0)
            End Select
            'draw the outlinie
            pLineSymbol = New SimpleLineSymbol
            With pLineSymbol
                .Color = pRGBColor
                .Width = 2
                .Style = esriSimpleLineStyle.esriSLSSolid
            End With
            'create a symbol for the polygon
            pFillSymbol = New SimpleFillSymbol
            Select Case strPolygonType
                Case m_strOnTheFlyPolygon
                    With pFillSymbol
                        .Color = BuildRGB(143, 188, 143)
                        .Outline = pLineSymbol
                        .Style = esriSimpleFillStyle.esriSFSSolid
                    End With
                Case Else
                    With pFillSymbol
                        .Color = BuildRGB(255, 0, 0)
                        .Outline = pLineSymbol
                        ' With the hollow style the fill colour does not show, and the red outline
                        ' chosen above is what appears.
                        .Style = esriSimpleFillStyle.esriSFSHollow
                    End With
            End Select
            'set the symbol into the fill shape
            pFillShapeElement.Symbol = pFillSymbol

            Dim pMap As IMap = pMxDoc.FocusMap
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)
            ' This container on the composite itself is replaced below by the sublayer's container
            ' before any element is added, so nothing goes into the top-level graphics layer.
            Dim pGraphicsContainer As IGraphicsContainer = CType(pCompositeGraphicsLayer, IGraphicsContainer)
            Dim pCompositeLayer As ICompositeLayer = CType(pCompositeGraphicsLayer, ICompositeLayer)


            Dim pTempGraphicLayer As IGraphicsLayer = Me.GetExistingGraphicsLayer(pMxDoc, strPolygonType)
            If pTempGraphicLayer Is Nothing Then pTempGraphicLayer = pCompositeGraphicsLayer.AddLayer(strPolygonType, Nothing)
            pGraphicsContainer = CType(pTempGraphicLayer, IGraphicsContainer)
            With pGraphicsContainer
                ' Appends to the sublayer without removing earlier polygons.
                .AddElement(CType(pFillShapeElement, IElement), 0)
            End With

            pElement.Locked = True

            ' Hidden like the line and point sublayers; ToggleGraphicsVisibility shows it later.
            With CType(pTempGraphicLayer, ILayer)
                .Visible = False
            End With
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.AddCreatePolygon"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Draws a TextElement at pPoint in the sublayer named strGraphicsLayerName. Unlike the other
    ''' Add methods, it first removes the sublayer's previous elements unless the name is "Axis
    ''' Labels", so such a sublayer holds a single label. It also leaves the sublayer visible.
    ''' </summary>
    Public Sub AddCreateText(ByRef pPoint As ESRI.ArcGIS.Geometry.IPoint, ByRef strText As String, ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strGraphicsLayerName As String)
        '-------------------------------------------------------------------------------------------------
        'Overview: Draws the text on the screen, by adding it to the graphics container.
        'Existing text in the layer is removed, except for the axis labels layer.
        'Inputs: pPoint; Point (geometry)  
        '        strText: text to draw
        '        pMxDoc: Current map 
        '        strGraphicsLayerName: graphics layer name
        'Outputs: none
        '-------------------------------------------------------------------------------------------------
        Try
            'add the graphic
            Dim pElement As IElement
            Dim pTextElement As ITextElement
            pElement = New TextElement
            pElement.Geometry = pPoint
            Dim pTextSymbol As ITextSymbol = New TextSymbol
            'if it is an axis label 
            If strGraphicsLayerName = "X-Axis Label" Then
                pTextSymbol.Size = 16
            End If
            If strGraphicsLayerName = "Y-Axis Label" Then
                pTextSymbol.Angle = 90
                pTextSymbol.Size = 16
            End If
            pTextElement = CType(pElement, ITextElement)
            With pTextElement
                ' ScaleText False keeps the text at its symbol size instead of scaling it with the
                ' map.
                .ScaleText = False
                .Text = strText
                .Symbol = pTextSymbol
            End With
            ' The Rotate call turns the element by 0 around its own anchor point, which leaves it
            ' as placed; the upright turn comes from the symbol Angle of 90 set above.
            If strGraphicsLayerName = "Y-Axis Label" Then
                Dim pRotateTransform As ITransform2D = CType(pElement, ITransform2D)
                pRotateTransform.Rotate(CType(pElement.Geometry, IPoint), 0)
            End If

            Dim pMap As IMap = pMxDoc.FocusMap
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)
            Dim pCompositeLayer As ICompositeLayer = CType(pCompositeGraphicsLayer, ICompositeLayer)

            Dim pTempGraphicLayer As IGraphicsLayer = GetExistingGraphicsLayer(pMxDoc, strGraphicsLayerName)
            If pTempGraphicLayer Is Nothing Then pTempGraphicLayer = pCompositeGraphicsLayer.AddLayer(strGraphicsLayerName, Nothing)
            Dim pGraphicsContainer As IGraphicsContainer = CType(pTempGraphicLayer, IGraphicsContainer)
            With pGraphicsContainer
                ' "Axis Labels" is the one name that keeps its earlier elements; "X-Axis Label"
                ' and "Y-Axis Label" fall to Case Else and are cleared, so each of those keeps
                ' only the latest text.
                Select Case strGraphicsLayerName
                    Case "Axis Labels"
                    Case Else
                        .DeleteAllElements()
                End Select
                .AddElement(CType(pTextElement, IElement), 0)
            End With

            pElement.Locked = True

            With CType(pTempGraphicLayer, ILayer)
                ' Text is shown at once, unlike the hidden line, point and polygon sublayers; the
                ' view is not redrawn here, so the caller decides when that happens.
                .Visible = True
            End With
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.AddCreateText"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the three channels from the arguments, which RgbColor takes in the range 0 to 255, and
    ''' turns on Windows dithering. If setting a value throws, the error is logged and, because the
    ''' catch has no Return, the function gives back Nothing, which the Add methods would then use
    ''' as a symbol colour.
    ''' </summary>
    Public Function BuildRGB(ByRef intRed As Integer, ByRef intGreen As Integer, ByRef intBlue As Integer) As ESRI.ArcGIS.Display.IRgbColor
        'Routine to return an rgbcolor
        'Also allows calling code t avoid the common errors assoc. with creating these
        Try
            Dim pColor As IRgbColor = Nothing
            pColor = New RgbColor
            With pColor
                .Red = intRed
                .Green = intGreen
                .Blue = intBlue
                .UseWindowsDithering = True
            End With
            Return pColor
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.BuildRGB"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Empties the named sublayer but keeps it in the composite, so later Add calls reuse it with
    ''' its name and visibility. A name that is not found does nothing, and no redraw is made here.
    ''' </summary>
    Public Sub ClearGraphicsLayer(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strGraphicsLayerName As String)
        '-------------------------------------------------------------------------------------------------
        'Overview: Clear the graphics layer
        'Inputs: pMxDoc: Current Map 
        '        strGraphicsLayerName: Layer name
        'Outputs: none
        '-------------------------------------------------------------------------------------------------
        Try
            Dim pCompositeLayer As ICompositeLayer
            Dim pGraphicsLayer As IGraphicsLayer
            Dim pMap As IMap = pMxDoc.FocusMap
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)
            ' This container is replaced by the sublayer's before anything is deleted, so the
            ' top-level graphics layer itself is never cleared.
            Dim pGraphicsContainer As IGraphicsContainer = CType(pCompositeGraphicsLayer, IGraphicsContainer)
            pCompositeLayer = CType(pCompositeGraphicsLayer, ICompositeLayer)

            pGraphicsLayer = Nothing
            pGraphicsLayer = GetExistingGraphicsLayer(pMxDoc, strGraphicsLayerName)

            If pGraphicsLayer IsNot Nothing Then
                pGraphicsContainer = CType(pGraphicsLayer, IGraphicsContainer)
                pGraphicsContainer.DeleteAllElements()
            End If
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.ClearGraphicsLayer"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Removes a fixed list of sublayers chosen by the exact hazard type "Riverine" or "Coastal".
    ''' Each name goes through DeleteGraphicsLayer, which skips names that are not present, so the
    ''' method can be called when only some of them exist. Any other hazard type removes nothing but
    ''' still redraws the view.
    ''' </summary>
    Public Sub DeleteAllGraphics(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strHazardType As String)
        '-------------------------------------------------------------------------------------------------
        'Overview: Deletes all graphics layers for a given hazard type
        'Inputs: pMxDoc: Current Map 
        '        strHazardType: Hazard Type
        'Outputs: none
        'Notes: 
        '   Hazard Type constants
        '   Transect constants
        '   Riverine Graphic Layer Name constants
        '   Coastal Graphic Layer Name constants
        '-------------------------------------------------------------------------------------------------
        Try
            Dim pMap As IMap = pMxDoc.FocusMap
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)

            ' The names listed must match the ones given to the Add methods exactly, since the
            ' lookup compares names with =.
            Select Case strHazardType
                Case "Riverine"
                    'Input Data
                    DeleteGraphicsLayer(pMxDoc, "Upstream Limit", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Downstream Limit", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Clipped UpLimit", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Clipped DownLimit", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Extended Upstream Limit", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Extended Downstream Limit", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Left Floodplain Boundary", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Right Floodplain Boundary", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Centerline", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Clipped Buffer", pCompositeGraphicsLayer)
                    'Transect
                    DeleteGraphicsLayer(pMxDoc, "Outer Buffer Polygon", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Outer Buffer Polyline", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Clipped Floodplain Boundary", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Backwater Polygon", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Backlines", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Backwater Intersection", pCompositeGraphicsLayer)
                Case "Coastal"
                    DeleteGraphicsLayer(pMxDoc, "Shoreline", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "EndLines", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Segments", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "X-Axis", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Y-Axis", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Scaled Transect", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Dune Toe", pCompositeGraphicsLayer)
                    DeleteGraphicsLayer(pMxDoc, "Dune Peak", pCompositeGraphicsLayer)
                Case Else

            End Select
            ' A full redraw of the active view, so the removed graphics leave the display.
            pMxDoc.ActiveView.Refresh()

        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.DeleteAllGraphics"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Walks the named sublayer's elements in container order and deletes the one at zero-based
    ''' intElementIndex. For example, index 2 skips the first two elements and deletes the third. An
    ''' index that is negative or past the last element matches nothing, so nothing is deleted. If
    ''' the name is not found, the container is Nothing, Reset throws, and the error is logged.
    ''' </summary>
    Public Sub DeleteGraphicsElement(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strLayerName As String, ByRef intElementIndex As Integer)
        '-------------------------------------------------------------------------------------------------
        'Overview: Removes a graphic from the graphics container.
        'Inputs: pMxdoc: Current Map 
        '        strLayerName: layer name  (upstream limit, downstream limit)  
        '        intElementIndex: feature index
        'Outputs: none
        '-------------------------------------------------------------------------------------------------
        Try
            Dim intElementCount As Integer
            Dim pMap As IMap = pMxDoc.FocusMap
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)
            Dim pCompositeLayer As ICompositeLayer = CType(pCompositeGraphicsLayer, ICompositeLayer)
            Dim pGraphicsLayer As IGraphicsLayer = GetExistingGraphicsLayer(pMxDoc, strLayerName)
            Dim pGraphicsContainer As IGraphicsContainer = CType(pGraphicsLayer, IGraphicsContainer)
            'get the element
            pGraphicsContainer.Reset()
            Dim pElement As IElement = pGraphicsContainer.Next
            intElementCount = 0
            'loop through elements within the layer
            Do While pElement IsNot Nothing
                If intElementCount = intElementIndex Then
                    pGraphicsContainer.DeleteElement(pElement)
                    ' Returning right after the delete means Next is never called on a container
                    ' that has just changed.
                    Exit Sub
                End If
                pElement = pGraphicsContainer.Next
                intElementCount += 1
            Loop
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.DeleteGraphicsElement"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Checks that a sublayer named strName exists, then removes it from the composite by name,
    ''' elements and all; a missing name does nothing. The lookup always searches the focus map's
    ''' basic graphics layer, so the pCompositeLayer passed in is expected to be that layer, as
    ''' DeleteAllGraphics passes it.
    ''' </summary>
    Public Sub DeleteGraphicsLayer(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strName As String, ByRef pCompositeLayer As ICompositeGraphicsLayer)
        '-------------------------------------------------------------------------------------------------
        'Overview: Completely deletes the graphics layer
        'Inputs: pMxDoc: Current Map 
        '        strName: Layer name        
        '        pCompositelayer: ICompositeGraphicsLayer      
        'Outputs: none
        '-------------------------------------------------------------------------------------------------
        Try
            'delete the specified graphics layer
            Dim pGraphicsLayer As IGraphicsLayer = GetExistingGraphicsLayer(pMxDoc, strName)
            If pGraphicsLayer IsNot Nothing Then pCompositeLayer.DeleteLayer(strName)
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.DeleteGraphicsLayer"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The lookup every other method relies on. It scans the composite's sublayers from index 0 up
    ''' and returns the first whose Name equals GraphicsLayerName, so if two sublayers share a name,
    ''' the later one is never returned. Returns Nothing when no name matches, when there are no
    ''' sublayers, or after a logged error.
    ''' </summary>
    Public Function GetExistingGraphicsLayer(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef GraphicsLayerName As String) As ESRI.ArcGIS.Carto.IGraphicsLayer
        Dim pGraphicsLayer As IGraphicsLayer = Nothing
        Try
            'Looks throuhg graphoic layer composite for an existing graphics layer with the name provided in the string            passed into teh function. Returns that graphics layer if found, otherwise returns nothing.
            Dim pMap As IMap = pMxDoc.FocusMap
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)
            Dim pCompositeLayers As ICompositeLayer = CType(pCompositeGraphicsLayer, ICompositeLayer)
            Dim pLayer As ILayer
            Dim n As Integer
            pGraphicsLayer = Nothing
            ' With Count 0, the range 0 To -1 is empty and the loop body never runs.
            For n = 0 To pCompositeLayers.Count - 1
                pLayer = pCompositeLayers.Layer(n)
                If pLayer.Name = GraphicsLayerName Then
                    pGraphicsLayer = CType(pLayer, IGraphicsLayer)
                    Exit For
                End If
            Next
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.GetExistingGraphicsLayer"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
        ' Returned outside the Try, so the Nothing set above still comes back after an error.
        Return pGraphicsLayer
    End Function
    ''' <summary>
    ''' Returns a clone of the geometry of the element at zero-based intIndex in the named sublayer,
    ''' so the caller can change it without moving the drawn graphic. For example, intIndex 2 calls
    ''' Next three times in all and returns the third element's geometry. A missing layer, an index
    ''' past the end, or an error all give Nothing.
    ''' </summary>
    Public Function GetGraphicsGeometry(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strGraphicsLayerName As String, ByRef intIndex As Integer) As ESRI.ArcGIS.Geometry.IGeometry
        '-------------------------------------------------------------------------------------------------
        'Overview: Returns a clone of the element geometry 
        'Inputs: pMxDoc: Current map 
        '        strGraphicsLayerName: Graphics layer name
        '        intIndex: Feature index number within the graphics layer
        'Outputs: pGeometry
        '-------------------------------------------------------------------------------------------------
        Try
            Dim pGeometry As ESRI.ArcGIS.Geometry.IGeometry = Nothing
            Dim pMap As IMap = pMxDoc.FocusMap
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)
            Dim pGraphicsContainer As IGraphicsContainer = CType(pCompositeGraphicsLayer, IGraphicsContainer)
            Dim pCompositeLayer As ICompositeLayer = CType(pCompositeGraphicsLayer, ICompositeLayer)
            Dim pGraphicsLayer As IGraphicsLayer = Nothing
            pGraphicsLayer = GetExistingGraphicsLayer(pMxDoc, strGraphicsLayerName)
            If pGraphicsLayer Is Nothing Then Return Nothing

            pGraphicsContainer = CType(pGraphicsLayer, IGraphicsContainer)
            Dim pElement As IElement
            pGraphicsContainer.Reset()
            pElement = pGraphicsContainer.Next
            Dim n As Integer
            ' A zero or negative index skips this loop and uses the first element; for example,
            ' intIndex -1 returns the first element's geometry.
            If intIndex > 0 Then
                For n = 1 To intIndex
                    pElement = pGraphicsContainer.Next
                Next
            End If
            ' If the loop passed the last element, pElement is Nothing here and no geometry is
            ' returned.
            If pElement Is Nothing Then Return Nothing
            pGeometry = pElement.Geometry
            Dim vClone As IClone = CType(pGeometry, IClone)
            Return CType(vClone.Clone, IGeometry)
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.GetGraphicsGeometry"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Counts the elements of the named sublayer by walking its enumerator from Reset to the first
    ''' Nothing. A missing layer returns Nothing, which as an Integer is 0, so a missing layer and
    ''' an empty one look the same. An error also gives 0, because the function then ends without a
    ''' Return.
    ''' </summary>
    Public Function GraphicsLayerElementCount(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strLayerName As String) As Integer
        '-------------------------------------------------------------------------------------------------
        'Overview: Returns the number of features in the graphics layer container.
        'Inputs: pMxdoc: Current Map 
        '        strLayerName: layer name (Upstream, downstream limit)                     
        'Outputs: intElementCount
        '-------------------------------------------------------------------------------------------------
        Try
            Dim intElementCount As Integer
            Dim pMap As IMap = pMxDoc.FocusMap
            Dim pCompositeGraphicsLayer As ICompositeGraphicsLayer = CType(pMap.BasicGraphicsLayer, ICompositeGraphicsLayer)
            Dim pCompositeLayer As ICompositeLayer = CType(pCompositeGraphicsLayer, ICompositeLayer)
            Dim pGraphicsLayer As IGraphicsLayer = GetExistingGraphicsLayer(pMxDoc, strLayerName)
            If pGraphicsLayer Is Nothing Then Return Nothing
            Dim pGraphicsContainer As IGraphicsContainer = CType(pGraphicsLayer, IGraphicsContainer)
            'get the element
            pGraphicsContainer.Reset()
            Dim pElement As IElement = pGraphicsContainer.Next
            intElementCount = 0
            'loop through elements within the layer
            Do While pElement IsNot Nothing
                intElementCount += 1
                pElement = pGraphicsContainer.Next
            Loop
            Return intElementCount
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.GraphicsLayerElementCount"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Sets the named sublayer's Visible flag and redraws only the graphics phase of the active
    ''' view instead of the whole map. This is how the hidden sublayers left by AddCreateLine,
    ''' AddCreatePoint and AddCreatePolygon are shown. If no sublayer has that name, pLayer is
    ''' Nothing, setting Visible throws, and the error is logged without any redraw.
    ''' </summary>
    Public Sub ToggleGraphicsVisibility(ByRef pMxDoc As ESRI.ArcGIS.ArcMapUI.IMxDocument, ByRef strName As String, ByRef blnVisible As Boolean)
        '-------------------------------------------------------------------------------------------------
        'Overview: Makes the graphic visible/not visible.
        'Inputs: pMxDoc: Current Map 
        '        strName: graphics layer name  
        '        blnVisible: visible = True, not visible = false
        'Outputs: none
        '-------------------------------------------------------------------------------------------------
        Try
            Dim pTempGraphicLayer As IGraphicsLayer = GetExistingGraphicsLayer(pMxDoc, strName)
            Dim pLayer As ILayer
            pLayer = CType(pTempGraphicLayer, ILayer)
            pLayer.Visible = blnVisible
            pMxDoc.ActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.ToggleGraphicsVisibility"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try
    End Sub


#End Region 'Public Sub Routines

#End Region 'Class Implementation

End Class
