' Stand-in for part of ESRI ArcObjects (see README.md): map application stand-in.
' Declares only what the project's code calls, written from its callers.
' The map application is not rebuilt: it is a plain in-memory stand-in that keeps the state the code
' reads back; nothing is drawn, refreshes only count. To start one: New ESRI.ArcGIS.Framework.MxApplication
' (an IApplication and IMxApplication whose Document is an MxDocument with one empty focus map); it becomes
' the running application that New AppRef and New AppROT reach.

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace Carto

    Public Interface IActiveView
        Sub Refresh()
        Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope)
        ReadOnly Property ScreenDisplay() As IScreenDisplay
    End Interface

    Public Interface ILayer
        Property Name() As String
        Property Visible() As Boolean
        ReadOnly Property Valid() As Boolean
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count() As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
    End Interface

    Public Interface IGraphicsLayer
    End Interface

    Public Interface ICompositeGraphicsLayer
        Function AddLayer(ByVal name As String, ByVal pFeatureLayer As IFeatureLayer) As IGraphicsLayer
        Sub DeleteLayer(ByVal name As String)
    End Interface

    Public Interface IGraphicsContainer
        Sub AddElement(ByVal pElement As IElement, ByVal zorder As Integer)
        Sub DeleteElement(ByVal pElement As IElement)
        Sub DeleteAllElements()
        Sub Reset()
        Function [Next]() As IElement
    End Interface

    Public Interface IDataLayer2
        Sub Disconnect()
    End Interface

    Public Interface IElement
        Property Geometry() As IGeometry
        Property Locked() As Boolean
    End Interface

    Public Interface ILineElement
        Property Symbol() As ILineSymbol
    End Interface

    Public Interface IMarkerElement
        Property Symbol() As IMarkerSymbol
    End Interface

    Public Interface IFillShapeElement
        Property Symbol() As IFillSymbol
    End Interface

    Public Interface ITextElement
        Property ScaleText() As Boolean
        Property Text() As String
        Property Symbol() As ITextSymbol
    End Interface

    Public Interface IEnumLayer
        Inherits IEnumItems(Of ILayer)
    End Interface

    Public Interface IMap
        ReadOnly Property LayerCount() As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        ReadOnly Property Layers(Optional ByVal uid As IUID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer
        Sub AddLayer(ByVal pLayer As ILayer)
        Sub DeleteLayer(ByVal pLayer As ILayer)
        ReadOnly Property BasicGraphicsLayer() As IGraphicsLayer
        ReadOnly Property SelectionCount() As Integer
        Property SpatialReference() As ISpatialReference
        Sub SelectByShape(ByVal pShape As IGeometry, ByVal pEnv As ISelectionEnvironment, ByVal justOne As Boolean)
    End Interface

    Public Interface IMaps
        Inherits IItems(Of IMap)
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass() As IFeatureClass
        Property Selectable() As Boolean
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer() As IFeatureRenderer
    End Interface

    Public Interface IFeatureRenderer
    End Interface

    Public Interface IFeatureSelection
        Property SelectionSet() As ISelectionSet
        Sub SelectionChanged()
    End Interface

    Public Interface ILayerEffects
        Property Transparency() As Short
    End Interface

    Public Interface IRasterLayer
        Inherits ILayer
        Sub CreateFromRaster(ByVal pRaster As IRaster)
        Property Renderer() As IRasterRenderer
        ReadOnly Property FilePath() As String
    End Interface

    Public Interface IRasterRenderer
        Property Raster() As IRaster
        Sub Update()
    End Interface

    Public Interface IRasterStretchColorRampRenderer
        Property BandIndex() As Integer
        Property ColorRamp() As IColorRamp
    End Interface

    Public Interface ISimpleRenderer
        Property Symbol() As ISymbol
    End Interface

    Public Interface IUniqueValueRenderer
        Property ColorScheme() As String
        Property FieldCount() As Integer
        Property Field(ByVal index As Integer) As String
        Property FieldType(ByVal index As Integer) As Boolean
        Sub AddValue(ByVal value As String, ByVal heading As String, ByVal pSymbol As ISymbol)
    End Interface

    Public Interface ITinLayer
    End Interface

    Public Interface ISelectionEnvironment
        Property CombinationMethod() As esriSelectionResultEnum
    End Interface

    Public Enum esriViewDrawPhase
        esriViewGeography
        esriViewGeoSelection
        esriViewGraphics
    End Enum

    Public Enum esriSelectionResultEnum
        esriSelectionResultNew
        esriSelectionResultAdd
        esriSelectionResultXOR
    End Enum

    ''' <summary>A map: an ordered list of layers (index 0 on top), one basic graphics layer, a
    ''' spatial reference; it is also its own active view, which counts refreshes.</summary>
    Public Class Map
        Implements IMap, IActiveView

        Private ReadOnly m_Layers As New List(Of ILayer)
        Private ReadOnly m_Graphics As New CompositeGraphicsLayer()
        Private ReadOnly m_Display As New ScreenDisplay()

        ''' <summary>Refresh and PartialRefresh calls, in order ("Refresh" or the phase name).</summary>
        Public ReadOnly Refreshes As New List(Of String)

        Public ReadOnly Property LayerCount() As Integer Implements IMap.LayerCount
            Get
                Return m_Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_Layers(index)
            End Get
        End Property

        ''' <summary>A snapshot, group layers before their children when recursive, so callers may
        ''' change the map while they walk it.</summary>
        Public ReadOnly Property Layers(Optional ByVal uid As IUID = Nothing, Optional ByVal recursive As Boolean = False) As IEnumLayer Implements IMap.Layers
            Get
                ' The uid argument is ignored in this stub, so every layer comes back; in
                ' ArcObjects a UID given here limits the result to layers that implement the
                ' interface it names.
                Return New EnumLayer(If(recursive, AllLayers(), New List(Of ILayer)(m_Layers)))
            End Get
        End Property

        ''' <summary>Every layer, group layers before their children.</summary>
        Private Function AllLayers() As List(Of ILayer)
            Dim all As New List(Of ILayer)
            GroupLayer.AddTree(m_Layers, all)
            Return all
        End Function

        Public Sub AddLayer(ByVal pLayer As ILayer) Implements IMap.AddLayer
            If pLayer Is Nothing Then Throw New ArgumentNullException("pLayer")
            m_Layers.Insert(0, pLayer)
        End Sub

        ''' <summary>Removes the layer wherever it is, inside group layers too; a layer that is not
        ''' in the map is ignored.</summary>
        Public Sub DeleteLayer(ByVal pLayer As ILayer) Implements IMap.DeleteLayer
            GroupLayer.RemoveFromTree(m_Layers, pLayer)
        End Sub

        Public ReadOnly Property BasicGraphicsLayer() As IGraphicsLayer Implements IMap.BasicGraphicsLayer
            Get
                Return m_Graphics
            End Get
        End Property

        ''' <summary>The number of selected features over all feature layers of the map.</summary>
        Public ReadOnly Property SelectionCount() As Integer Implements IMap.SelectionCount
            Get
                Dim n As Integer = 0
                For Each pFLayer As FeatureLayer In AllLayers().OfType(Of FeatureLayer)()
                    If pFLayer.SelectionSet IsNot Nothing Then n += pFLayer.SelectionSet.Count
                Next
                Return n
            End Get
        End Property

        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference

        ''' <summary>Selects in every valid, selectable feature layer the features the shape
        ''' intersects (only the first with justOne), combined with the layer's selection by the
        ''' environment's combination method. A shape in another known reference than the layer's
        ''' is projected (as a copy) first.</summary>
        Public Sub SelectByShape(ByVal pShape As IGeometry, ByVal pEnv As ISelectionEnvironment, ByVal justOne As Boolean) Implements IMap.SelectByShape
            For Each pFLayer As FeatureLayer In AllLayers().OfType(Of FeatureLayer)()
                If pFLayer.Valid AndAlso pFLayer.Selectable Then
                    Dim pFilter As ISpatialFilter = New SpatialFilter
                    pFilter.Geometry = pShape
                    Dim pLayerSR As ISpatialReference = CType(pFLayer.FeatureClass, IGeoDataset).SpatialReference
                    Dim strLayerWkt As String = SpatialReferenceBridge.ToWkt(pLayerSR)
                    Dim strShapeWkt As String = SpatialReferenceBridge.ToWkt(pShape.SpatialReference)
                    If strLayerWkt <> "" AndAlso strShapeWkt <> "" AndAlso strLayerWkt <> strShapeWkt Then
                        pFilter.Geometry = CType(CType(pShape, IClone).Clone(), IGeometry)
                        pFilter.Geometry.Project(pLayerSR)
                    End If
                    pFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    Dim pHits As SelectionSet = CType(pFLayer.FeatureClass.Select(pFilter, esriSelectionType.esriSelectionTypeHybrid, _
                                                                             esriSelectionOption.esriSelectionOptionNormal, Nothing), SelectionSet)
                    Dim hits As List(Of Integer) = pHits.IDs.Take(If(justOne, 1, Integer.MaxValue)).ToList()
                    Dim old As List(Of Integer) = CType(pFLayer.SelectionSet, SelectionSet).IDs
                    Dim result As IEnumerable(Of Integer)
                    Select Case If(pEnv Is Nothing, esriSelectionResultEnum.esriSelectionResultNew, pEnv.CombinationMethod)
                        Case esriSelectionResultEnum.esriSelectionResultAdd
                            result = old.Union(hits)
                        Case esriSelectionResultEnum.esriSelectionResultXOR
                            result = old.Except(hits).Union(hits.Except(old))
                        Case Else
                            result = hits
                    End Select
                    Dim pNew As New SelectionSet(pFLayer.FeatureClass)
                    For Each id As Integer In result.ToList()
                        pNew.Add(id)
                    Next
                    pFLayer.SelectionSet = pNew
                End If
            Next
        End Sub

        Public Sub Refresh() Implements IActiveView.Refresh
            ' In this stub, Refresh redraws nothing and only appends "Refresh" to Refreshes. In
            ' ArcObjects it redraws the whole view.
            Refreshes.Add("Refresh")
        End Sub

        Public Sub PartialRefresh(ByVal phase As esriViewDrawPhase, ByVal data As Object, ByVal envelope As IEnvelope) Implements IActiveView.PartialRefresh
            ' In this stub, PartialRefresh ignores data and envelope and only records the phase
            ' name, such as "esriViewGraphics". In ArcObjects it redraws that phase, limited to
            ' the data and envelope given.
            Refreshes.Add(phase.ToString())
        End Sub

        Public ReadOnly Property ScreenDisplay() As IScreenDisplay Implements IActiveView.ScreenDisplay
            Get
                Return m_Display
            End Get
        End Property
    End Class

    Public Class Maps
        Inherits ItemList(Of IMap)
        Implements IMaps
    End Class

    Public Class EnumLayer
        Inherits EnumItems(Of ILayer)
        Implements IEnumLayer

        Public Sub New(ByVal layers As List(Of ILayer))
            MyBase.New(layers)
        End Sub
    End Class

    ''' <summary>What every layer shares: a name, visibility, and validity (always valid
    ''' unless a subclass says otherwise).</summary>
    Public MustInherit Class LayerBase
        Implements ILayer

        Public Property Name As String = "" Implements ILayer.Name

        Public Property Visible As Boolean = True Implements ILayer.Visible

        Public Overridable ReadOnly Property Valid() As Boolean Implements ILayer.Valid
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>A group layer: child layers in order, index 0 on top.</summary>
    Public Class GroupLayer
        Inherits LayerBase
        Implements ICompositeLayer

        Private ReadOnly m_Layers As New List(Of ILayer)

        Public Sub New()
            Name = "New Group Layer"
        End Sub

        Public Sub Add(ByVal pLayer As ILayer)
            m_Layers.Add(pLayer)
        End Sub

        ''' <summary>Adds the layers to all, each group layer followed by its descendants.</summary>
        Friend Shared Sub AddTree(ByVal layers As List(Of ILayer), ByVal all As List(Of ILayer))
            For Each pLayer As ILayer In layers
                all.Add(pLayer)
                If TypeOf pLayer Is GroupLayer Then AddTree(CType(pLayer, GroupLayer).m_Layers, all)
            Next
        End Sub

        ''' <summary>Removes the layer from the list, or else from the first group layer below
        ''' it that holds it; False if none does.</summary>
        Friend Shared Function RemoveFromTree(ByVal layers As List(Of ILayer), ByVal pLayer As ILayer) As Boolean
            If layers.Remove(pLayer) Then Return True
            Return layers.OfType(Of GroupLayer)().Any(Function(g) RemoveFromTree(g.m_Layers, pLayer))
        End Function

        Public ReadOnly Property Count() As Integer Implements ICompositeLayer.Count
            Get
                Return m_Layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return m_Layers(index)
            End Get
        End Property
    End Class

    ''' <summary>The map's basic graphics layer: a graphics container of its own plus named graphics
    ''' sub-layers, which are the only layers it lists.</summary>
    Public Class CompositeGraphicsLayer
        Inherits GraphicsSubLayer
        Implements ICompositeGraphicsLayer, ICompositeLayer

        Private ReadOnly m_SubLayers As New List(Of GraphicsSubLayer)

        Public Sub New()
            MyBase.New("<Default>")
        End Sub

        Public Function AddLayer(ByVal name As String, ByVal pFeatureLayer As IFeatureLayer) As IGraphicsLayer Implements ICompositeGraphicsLayer.AddLayer
            Dim pNew As New GraphicsSubLayer(name)
            m_SubLayers.Add(pNew)
            Return pNew
        End Function

        Public Sub DeleteLayer(ByVal name As String) Implements ICompositeGraphicsLayer.DeleteLayer
            Dim pFound As GraphicsSubLayer = m_SubLayers.FirstOrDefault(Function(l) l.Name = name)
            If pFound Is Nothing Then Throw New ArgumentException("No graphics layer named " & name)
            m_SubLayers.Remove(pFound)
        End Sub

        Public ReadOnly Property Count() As Integer Implements ICompositeLayer.Count
            Get
                Return m_SubLayers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return m_SubLayers(index)
            End Get
        End Property
    End Class

    ''' <summary>A named graphics layer holding elements in the order they were added; Reset and
    ''' Next walk the live list, so deleting an element does not skip the one after it.</summary>
    Public Class GraphicsSubLayer
        Inherits LayerBase
        Implements IGraphicsLayer, IGraphicsContainer

        Private ReadOnly m_Elements As New List(Of IElement)
        Private m_Index As Integer

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public Sub AddElement(ByVal pElement As IElement, ByVal zorder As Integer) Implements IGraphicsContainer.AddElement
            If pElement Is Nothing Then Throw New ArgumentNullException("pElement")
            m_Elements.Add(pElement)
        End Sub

        Public Sub DeleteElement(ByVal pElement As IElement) Implements IGraphicsContainer.DeleteElement
            Dim i As Integer = m_Elements.IndexOf(pElement)
            If i < 0 Then Throw New ArgumentException("The element is not in this graphics layer")
            m_Elements.RemoveAt(i)
            If i < m_Index Then m_Index -= 1
        End Sub

        Public Sub DeleteAllElements() Implements IGraphicsContainer.DeleteAllElements
            m_Elements.Clear()
            m_Index = 0
        End Sub

        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_Index = 0
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If m_Index >= m_Elements.Count Then Return Nothing
            m_Index += 1
            Return m_Elements(m_Index - 1)
        End Function
    End Class

    Public MustInherit Class ElementBase
        Implements IElement

        Public Property Geometry As IGeometry Implements IElement.Geometry

        Public Property Locked As Boolean Implements IElement.Locked
    End Class

    Public Class LineElement
        Inherits ElementBase
        Implements ILineElement

        Public Property Symbol As ILineSymbol = New SimpleLineSymbol() Implements ILineElement.Symbol
    End Class

    Public Class MarkerElement
        Inherits ElementBase
        Implements IMarkerElement

        Public Property Symbol As IMarkerSymbol = New SimpleMarkerSymbol() Implements IMarkerElement.Symbol
    End Class

    Public Class PolygonElement
        Inherits ElementBase
        Implements IFillShapeElement

        Public Property Symbol As IFillSymbol = New SimpleFillSymbol() Implements IFillShapeElement.Symbol
    End Class

    Public Class TextElement
        Inherits ElementBase
        Implements ITextElement, ITransform2D

        ''' <summary>Turns the element's point about the origin by the angle (radians).</summary>
        Public Sub Rotate(ByVal Origin As IPoint, ByVal rotationAngle As Double) Implements ITransform2D.Rotate
            If rotationAngle = 0 Then Return
            Dim p As IPoint = CType(Geometry, IPoint)
            Dim dx As Double = p.X - Origin.X, dy As Double = p.Y - Origin.Y
            p.X = Origin.X + dx * Math.Cos(rotationAngle) - dy * Math.Sin(rotationAngle)
            p.Y = Origin.Y + dx * Math.Sin(rotationAngle) + dy * Math.Cos(rotationAngle)
        End Sub

        Public Property ScaleText As Boolean = True Implements ITextElement.ScaleText

        Public Property Text As String = "" Implements ITextElement.Text

        Public Property Symbol As ITextSymbol = New TextSymbol() Implements ITextElement.Symbol
    End Class

    ''' <summary>What the feature and raster layers share: valid while the layer has its data and
    ''' its data source is connected; as a dataset it stands for its data (with the data's reference
    ''' and extent) and is not deleted.</summary>
    Public MustInherit Class DataLayer
        Inherits LayerBase
        Implements IDataLayer2, IDataset, IGeoDataset

        Private m_Connected As Boolean = True

        ''' <summary>The feature class or raster shown, Nothing until there is one.</summary>
        Protected MustOverride ReadOnly Property Data() As Object

        Public Overrides ReadOnly Property Valid() As Boolean
            Get
                Return Data IsNot Nothing AndAlso m_Connected
            End Get
        End Property

        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return CType(Data, IGeoDataset).SpatialReference
            End Get
        End Property

        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Return CType(Data, IGeoDataset).Extent
            End Get
        End Property

        Public Sub Disconnect() Implements IDataLayer2.Disconnect
            m_Connected = False
        End Sub

        ''' <summary>False once the data source was disconnected.</summary>
        Public ReadOnly Property Connected() As Boolean
            Get
                Return m_Connected
            End Get
        End Property

        Public MustOverride ReadOnly Property DatasetName() As String Implements IDataset.Name

        Public MustOverride ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace

        Public MustOverride ReadOnly Property FullName() As IName Implements IDataset.FullName

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return False
        End Function

        Public Sub Delete() Implements IDataset.Delete
            Throw New NotSupportedException("A layer is not deleted through its dataset")
        End Sub
    End Class

    ''' <summary>A layer over a feature class, with its renderer, selectability and selection;
    ''' its dataset is the feature class.</summary>
    Public Class FeatureLayer
        Inherits DataLayer
        Implements IGeoFeatureLayer, IFeatureSelection

        Private m_FeatureClass As IFeatureClass
        Private m_SelectionSet As ISelectionSet

        Protected Overrides ReadOnly Property Data() As Object
            Get
                Return m_FeatureClass
            End Get
        End Property

        Public Property FeatureClass() As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return m_FeatureClass
            End Get
            Set(ByVal value As IFeatureClass)
                m_FeatureClass = value
                m_SelectionSet = Nothing
            End Set
        End Property

        Public Property Selectable As Boolean = True Implements IFeatureLayer.Selectable

        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer

        ''' <summary>An empty selection until one is set.</summary>
        Public Property SelectionSet() As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                If m_SelectionSet Is Nothing AndAlso m_FeatureClass IsNot Nothing Then m_SelectionSet = New SelectionSet(m_FeatureClass)
                Return m_SelectionSet
            End Get
            Set(ByVal value As ISelectionSet)
                m_SelectionSet = value
            End Set
        End Property

        ''' <summary>
        ''' In this stub, SelectionChanged does nothing, so no listener hears of a new selection. In
        ''' ArcObjects this call raises the layer's selection-changed event.
        ''' </summary>
        Public Sub SelectionChanged() Implements IFeatureSelection.SelectionChanged
        End Sub

        Public Overrides ReadOnly Property DatasetName() As String
            Get
                Return CType(m_FeatureClass, IDataset).Name
            End Get
        End Property

        Public Overrides ReadOnly Property Workspace() As IWorkspace
            Get
                Return CType(m_FeatureClass, IDataset).Workspace
            End Get
        End Property

        Public Overrides ReadOnly Property FullName() As IName
            Get
                Return CType(m_FeatureClass, IDataset).FullName
            End Get
        End Property
    End Class

    ''' <summary>A layer over a raster, with its renderer and transparency; its dataset is the
    ''' raster file at FilePath ("folder\name").</summary>
    Public Class RasterLayer
        Inherits DataLayer
        Implements IRasterLayer, ILayerEffects, IIdentify

        Private m_Raster As IRaster
        Private m_FilePath As String = ""

        Protected Overrides ReadOnly Property Data() As Object
            Get
                Return m_Raster
            End Get
        End Property

        Public Sub CreateFromRaster(ByVal pRaster As IRaster) Implements IRasterLayer.CreateFromRaster
            If pRaster Is Nothing Then Throw New ArgumentNullException("pRaster")
            m_Raster = pRaster
            m_FilePath = RasterBridge.FilePathOf(pRaster)
            Name = DatasetName
        End Sub

        Public Overrides ReadOnly Property DatasetName() As String
            Get
                Return m_FilePath.Substring(m_FilePath.LastIndexOf("\"c) + 1)
            End Get
        End Property

        Public Overrides ReadOnly Property Workspace() As IWorkspace
            Get
                If m_FilePath.LastIndexOf("\"c) < 0 Then Return Nothing
                Dim pFactory As IWorkspaceFactory = New RasterWorkspaceFactory()
                Return pFactory.OpenFromFile(m_FilePath.Substring(0, m_FilePath.LastIndexOf("\"c)), 0)
            End Get
        End Property

        Public Overrides ReadOnly Property FullName() As IName
            Get
                Throw New NotSupportedException("A raster layer has no name object")
            End Get
        End Property

        ''' <summary>The cell value under a point, as one RasterIdentifyObj; Nothing outside the raster.</summary>
        Public Function Identify(ByVal pGeom As IGeometry) As IArray Implements IIdentify.Identify
            Dim pPoint As IPoint = CType(pGeom, IPoint)
            Dim strValue As String = RasterBridge.ValueText(m_Raster, pPoint.X, pPoint.Y)
            If strValue Is Nothing Then Return Nothing
            Dim pArray As New ArrayClass()
            pArray.Add(New RasterIdentifyObj(strValue))
            Return pArray
        End Function

        Public Property Renderer As IRasterRenderer Implements IRasterLayer.Renderer

        Public ReadOnly Property FilePath() As String Implements IRasterLayer.FilePath
            Get
                Return m_FilePath
            End Get
        End Property

        Public Property Transparency As Short Implements ILayerEffects.Transparency
    End Class

    Public Class SimpleRenderer
        Implements ISimpleRenderer, IFeatureRenderer

        Public Property Symbol As ISymbol Implements ISimpleRenderer.Symbol
    End Class

    ''' <summary>Keeps its fields and one symbol per value; a value added again keeps its first symbol.</summary>
    Public Class UniqueValueRenderer
        Implements IUniqueValueRenderer, IFeatureRenderer

        Private m_Fields As String() = New String(0) {}
        Private m_FieldTypes As Boolean() = New Boolean(0) {}
        Private ReadOnly m_Values As New List(Of String)
        Private ReadOnly m_Symbols As New Dictionary(Of String, ISymbol)

        Public Property ColorScheme As String = "" Implements IUniqueValueRenderer.ColorScheme

        Public Property FieldCount() As Integer Implements IUniqueValueRenderer.FieldCount
            Get
                Return m_Fields.Length
            End Get
            Set(ByVal value As Integer)
                ReDim Preserve m_Fields(value - 1)
                ReDim Preserve m_FieldTypes(value - 1)
            End Set
        End Property

        Public Property Field(ByVal index As Integer) As String Implements IUniqueValueRenderer.Field
            Get
                Return m_Fields(index)
            End Get
            Set(ByVal value As String)
                m_Fields(index) = value
            End Set
        End Property

        Public Property FieldType(ByVal index As Integer) As Boolean Implements IUniqueValueRenderer.FieldType
            Get
                Return m_FieldTypes(index)
            End Get
            Set(ByVal value As Boolean)
                m_FieldTypes(index) = value
            End Set
        End Property

        Public Sub AddValue(ByVal value As String, ByVal heading As String, ByVal pSymbol As ISymbol) Implements IUniqueValueRenderer.AddValue
            If m_Symbols.ContainsKey(value) Then Return
            m_Values.Add(value)
            m_Symbols(value) = pSymbol
        End Sub

        Public ReadOnly Property ValueCount() As Integer
            Get
                Return m_Values.Count
            End Get
        End Property

        Public ReadOnly Property Value(ByVal index As Integer) As String
            Get
                Return m_Values(index)
            End Get
        End Property

        Public ReadOnly Property Symbol(ByVal strValue As String) As ISymbol
            Get
                Dim pSymbol As ISymbol = Nothing
                m_Symbols.TryGetValue(strValue, pSymbol)
                Return pSymbol
            End Get
        End Property
    End Class

    Public Class RasterStretchColorRampRenderer
        Implements IRasterStretchColorRampRenderer, IRasterRenderer

        Public Property BandIndex As Integer Implements IRasterStretchColorRampRenderer.BandIndex

        Public Property ColorRamp As IColorRamp Implements IRasterStretchColorRampRenderer.ColorRamp

        Public Property Raster As IRaster Implements IRasterRenderer.Raster

        Public Sub Update() Implements IRasterRenderer.Update
            If Raster Is Nothing Then Throw New InvalidOperationException("The renderer has no raster")
        End Sub
    End Class

    Public Class SelectionEnvironment
        Implements ISelectionEnvironment

        Public Property CombinationMethod As esriSelectionResultEnum = esriSelectionResultEnum.esriSelectionResultNew Implements ISelectionEnvironment.CombinationMethod
    End Class

End Namespace

Namespace Display

    Public Interface IColor
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red() As Integer
        Property Green() As Integer
        Property Blue() As Integer
        Property UseWindowsDithering() As Boolean
    End Interface

    Public Interface ISymbol
    End Interface

    Public Interface ILineSymbol
        Inherits ISymbol
        Property Color() As IColor
        Property Width() As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style() As esriSimpleLineStyle
    End Interface

    Public Interface IMarkerSymbol
        Inherits ISymbol
        Property Color() As IColor
    End Interface

    Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
    End Interface

    Public Interface IFillSymbol
        Inherits ISymbol
        Property Color() As IColor
        Property Outline() As ILineSymbol
    End Interface

    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
        Property Style() As esriSimpleFillStyle
    End Interface

    Public Interface ITextSymbol
        Inherits ISymbol
        Property Size() As Double
        Property Angle() As Double
    End Interface

    Public Interface IEnumColors
        Inherits IEnumItems(Of IColor)
    End Interface

    Public Interface IColorRamp
        Property Size() As Integer
        Sub CreateRamp(ByRef ok As Boolean)
        ReadOnly Property Colors() As IEnumColors
    End Interface

    Public Interface IRandomColorRamp
        Inherits IColorRamp
    End Interface

    Public Interface IColorRampSymbol
        Inherits ISymbol
        Property ColorRamp() As IColorRamp
    End Interface

    Public Interface IStyleGallery
        ReadOnly Property Items(ByVal className As String, ByVal styleSet As Object, ByVal category As String) As IEnumStyleGalleryItem
    End Interface

    Public Interface IStyleGalleryItem
        Property Name() As String
        Property Item() As Object
    End Interface

    Public Interface IEnumStyleGalleryItem
        Inherits IEnumItems(Of IStyleGalleryItem)
    End Interface

    Public Interface IScreenDisplay
    End Interface

    Public Enum esriSimpleFillStyle
        esriSFSSolid
        esriSFSHollow
        esriSFSBackwardDiagonal
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid
    End Enum

    Public Class RgbColor
        Implements IRgbColor

        Private m_Red, m_Green, m_Blue As Integer

        Public Property Red() As Integer Implements IRgbColor.Red
            Get
                Return m_Red
            End Get
            Set(ByVal value As Integer)
                m_Red = CheckComponent(value)
            End Set
        End Property

        Public Property Green() As Integer Implements IRgbColor.Green
            Get
                Return m_Green
            End Get
            Set(ByVal value As Integer)
                m_Green = CheckComponent(value)
            End Set
        End Property

        Public Property Blue() As Integer Implements IRgbColor.Blue
            Get
                Return m_Blue
            End Get
            Set(ByVal value As Integer)
                m_Blue = CheckComponent(value)
            End Set
        End Property

        Public Property UseWindowsDithering As Boolean Implements IRgbColor.UseWindowsDithering

        Private Shared Function CheckComponent(ByVal value As Integer) As Integer
            If value < 0 OrElse value > 255 Then Throw New ArgumentOutOfRangeException("value", "A colour component lies between 0 and 255")
            Return value
        End Function
    End Class

    Public Class SimpleLineSymbol
        Implements ISimpleLineSymbol

        Public Property Color As IColor Implements ILineSymbol.Color

        Public Property Width As Double = 1 Implements ILineSymbol.Width

        Public Property Style As esriSimpleLineStyle = esriSimpleLineStyle.esriSLSSolid Implements ISimpleLineSymbol.Style
    End Class

    Public Class SimpleMarkerSymbol
        Implements ISimpleMarkerSymbol

        Public Property Color As IColor Implements IMarkerSymbol.Color
    End Class

    Public Class SimpleFillSymbol
        Implements ISimpleFillSymbol

        Public Property Color As IColor Implements IFillSymbol.Color

        Public Property Outline As ILineSymbol = New SimpleLineSymbol() Implements IFillSymbol.Outline

        Public Property Style As esriSimpleFillStyle = esriSimpleFillStyle.esriSFSSolid Implements ISimpleFillSymbol.Style
    End Class

    Public Class TextSymbol
        Implements ITextSymbol

        Public Property Size As Double = 8 Implements ITextSymbol.Size

        Public Property Angle As Double Implements ITextSymbol.Angle
    End Class

    Public Class ColorRampSymbol
        Implements IColorRampSymbol

        Public Property ColorRamp As IColorRamp Implements IColorRampSymbol.ColorRamp
    End Class

    Public Class EnumColors
        Inherits EnumItems(Of IColor)
        Implements IEnumColors

        Public Sub New(ByVal colors As List(Of IColor))
            MyBase.New(colors)
        End Sub
    End Class

    Public Class ScreenDisplay
        Implements IScreenDisplay
    End Class

    ''' <summary>What the colour ramps share: a name, and CreateRamp making the Size colours
    ''' (ok when Size > 0) that Colors hands out.</summary>
    Public MustInherit Class ColorRampBase
        Implements IColorRamp

        Private m_Colors As New List(Of IColor)

        Public Property Name As String = ""

        Public Property Size As Integer Implements IColorRamp.Size

        Public Sub CreateRamp(ByRef ok As Boolean) Implements IColorRamp.CreateRamp
            ok = Size > 0
            m_Colors = NewColors().ToList()
        End Sub

        ''' <summary>The ramp's Size colours, in order.</summary>
        Protected MustOverride Function NewColors() As IEnumerable(Of IColor)

        Public ReadOnly Property Colors() As IEnumColors Implements IColorRamp.Colors
            Get
                Return New EnumColors(New List(Of IColor)(m_Colors))
            End Get
        End Property

        Protected Shared Function NewRgb(ByVal red As Integer, ByVal green As Integer, ByVal blue As Integer) As IColor
            Dim pColor As New RgbColor()
            pColor.Red = red
            pColor.Green = green
            pColor.Blue = blue
            Return pColor
        End Function
    End Class

    ''' <summary>A ramp of colours picked at random, seeded by Size, in a pastel range.</summary>
    Public Class RandomColorRamp
        Inherits ColorRampBase
        Implements IRandomColorRamp

        Protected Overrides Iterator Function NewColors() As IEnumerable(Of IColor)
            Dim rnd As New Random(Size)
            For i As Integer = 1 To Size
                Yield NewRgb(rnd.Next(150, 236), rnd.Next(150, 236), rnd.Next(150, 236))
            Next
        End Function
    End Class

    ''' <summary>A ramp running through fixed colour stops; CreateRamp spreads Size colours along it.</summary>
    Public Class MultiPartColorRamp
        Inherits ColorRampBase

        Private ReadOnly m_Stops As Integer()()

        Public Sub New(ByVal name As String, ByVal ParamArray stops As Integer()())
            Me.Name = name
            m_Stops = stops
        End Sub

        Protected Overrides Iterator Function NewColors() As IEnumerable(Of IColor)
            For i As Integer = 0 To Size - 1
                Dim t As Double = If(Size = 1, 0, i / (Size - 1)) * (m_Stops.Length - 1)
                Dim k As Integer = Math.Min(CInt(Math.Floor(t)), m_Stops.Length - 2)
                Dim f As Double = t - k
                Yield NewRgb(CInt(m_Stops(k)(0) + f * (m_Stops(k + 1)(0) - m_Stops(k)(0))), _
                             CInt(m_Stops(k)(1) + f * (m_Stops(k + 1)(1) - m_Stops(k)(1))), _
                             CInt(m_Stops(k)(2) + f * (m_Stops(k + 1)(2) - m_Stops(k)(2))))
            Next
        End Function
    End Class

    Public Class StyleGalleryItem
        Implements IStyleGalleryItem

        ''' <summary>The style class the item belongs to, e.g. "Color Ramps".</summary>
        Public ClassName As String = ""

        Public Category As String = ""

        Public Property Name As String = "" Implements IStyleGalleryItem.Name

        Public Property Item As Object Implements IStyleGalleryItem.Item
    End Class

    Public Class EnumStyleGalleryItem
        Inherits EnumItems(Of IStyleGalleryItem)
        Implements IEnumStyleGalleryItem

        Public Sub New(ByVal items As List(Of IStyleGalleryItem))
            MyBase.New(items)
        End Sub
    End Class

    ''' <summary>The style gallery of the stand-in: a few named symbols and colour ramps of the
    ''' standard style. Each call hands out new copies. Categories are compared without surrounding
    ''' blanks; an empty category lists the whole class.</summary>
    Public Class StyleGallery
        Implements IStyleGallery

        Public ReadOnly Property Items(ByVal className As String, ByVal styleSet As Object, ByVal category As String) As IEnumStyleGalleryItem Implements IStyleGallery.Items
            Get
                ' In this stub the gallery holds only the fixed items below, and the styleSet
                ' argument is ignored. In ArcMap, Items lists the items of the loaded style files,
                ' and styleSet can narrow them to one style.
                Dim all As New List(Of StyleGalleryItem)
                all.Add(NewItem("Line Symbols", "ArrowEnd", "Arrow at End", New SimpleLineSymbol()))
                Dim pPastels As New RandomColorRamp()
                pPastels.Name = "Muted Pastels"
                all.Add(NewItem("Color Ramps", "Default Schemes", pPastels.Name, pPastels))
                all.Add(NewItem("Color Ramps", "Default Ramps", "Elevation #1", New MultiPartColorRamp("Elevation #1", _
                    New Integer() {56, 168, 0}, New Integer() {255, 255, 0}, New Integer() {168, 112, 0}, New Integer() {255, 255, 255})))
                all.Add(NewItem("Color Ramps", "Default Ramps", "Cyan-Light to Blue-Dark", New MultiPartColorRamp("Cyan-Light to Blue-Dark", _
                    New Integer() {190, 255, 255}, New Integer() {0, 38, 115})))
                Dim strCategory As String = Trim(category)
                Return New EnumStyleGalleryItem(all.Where(Function(i) i.ClassName = className AndAlso (strCategory = "" OrElse i.Category = strCategory)) _
                                                   .Cast(Of IStyleGalleryItem)().ToList())
            End Get
        End Property

        Private Shared Function NewItem(ByVal className As String, ByVal category As String, ByVal name As String, ByVal item As Object) As StyleGalleryItem
            Dim pItem As New StyleGalleryItem()
            pItem.ClassName = className
            pItem.Category = category
            pItem.Name = name
            pItem.Item = item
            Return pItem
        End Function
    End Class

End Namespace

Namespace ArcMapUI

    Public Interface IMxApplication
        ReadOnly Property SelectionEnvironment() As Carto.ISelectionEnvironment
    End Interface

    Public Interface IMxDocument
        Property FocusMap() As Carto.IMap
        ReadOnly Property Maps() As Carto.IMaps
        ReadOnly Property ActiveView() As Carto.IActiveView
        ReadOnly Property StyleGallery() As IStyleGallery
        Sub UpdateContents()
        ''' <summary>The mouse position in map units; a test driver sets it before each mouse event.</summary>
        Property CurrentLocation() As IPoint
    End Interface

    ''' <summary>The map document: its maps (the first is the focus map at start), style gallery and
    ''' the mouse location.</summary>
    Public Class MxDocument
        Implements IMxDocument, Framework.IDocument

        Private ReadOnly m_Maps As New Carto.Maps()
        Private ReadOnly m_CommandBars As New Framework.CommandBars()
        Private ReadOnly m_StyleGallery As New StyleGallery()
        Private m_CurrentLocation As IPoint

        ''' <summary>How many times UpdateContents ran.</summary>
        Public ContentsUpdates As Integer

        Public Sub New()
            Dim pMap As New Carto.Map()
            m_Maps.Add(pMap)
            FocusMap = pMap
        End Sub

        Public Property FocusMap As Carto.IMap Implements IMxDocument.FocusMap

        Public ReadOnly Property Maps() As Carto.IMaps Implements IMxDocument.Maps
            Get
                Return m_Maps
            End Get
        End Property

        Public ReadOnly Property ActiveView() As Carto.IActiveView Implements IMxDocument.ActiveView
            Get
                Return CType(FocusMap, Carto.IActiveView)
            End Get
        End Property

        Public ReadOnly Property StyleGallery() As IStyleGallery Implements IMxDocument.StyleGallery
            Get
                Return m_StyleGallery
            End Get
        End Property

        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
            ' In this stub, UpdateContents only counts the call in ContentsUpdates. In ArcMap it
            ' refreshes the table of contents.
            ContentsUpdates += 1
        End Sub

        ''' <summary>Each read gives a new copy of the point last set, as the mouse position is.</summary>
        Public Property CurrentLocation() As IPoint Implements IMxDocument.CurrentLocation
            Get
                If m_CurrentLocation Is Nothing Then Return Nothing
                Return CType(CType(m_CurrentLocation, IClone).Clone(), IPoint)
            End Get
            Set(ByVal value As IPoint)
                m_CurrentLocation = value
            End Set
        End Property

        Public ReadOnly Property CommandBars() As Framework.ICommandBars Implements Framework.IDocument.CommandBars
            Get
                Return m_CommandBars
            End Get
        End Property
    End Class

End Namespace

Namespace Framework

    Public Interface IApplication
        ReadOnly Property Document() As IDocument
        ReadOnly Property StatusBar() As IStatusBar
        ReadOnly Property Templates() As ITemplates
        Property CurrentTool() As ICommandItem
        Function FindExtensionByCLSID(ByVal extensionCLSID As IUID) As Object
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars() As ICommandBars
    End Interface

    Public Interface ICommandBars
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface ICommandBar
    End Interface

    Public Interface ICommandItem
        Property Action() As String
        ReadOnly Property BuiltIn() As Boolean
        Property Caption() As String
        ReadOnly Property Category() As String
        ReadOnly Property Command() As SystemUI.ICommand
        Sub Delete()
        Sub Execute()
        Property FaceID() As Object
        Property Group() As Boolean
        Property HelpContextID() As Integer
        Property HelpFile() As String
        ReadOnly Property ID() As UID
        ReadOnly Property Index() As Integer
        Property Message() As String
        Property Name() As String
        ReadOnly Property Parent() As ICommandBar
        Sub Refresh()
        Sub Reset()
        Property Style() As SystemUI.esriCommandStyles
        Property Tag() As String
        Property Tooltip() As String
        ReadOnly Property Type() As esriCommandTypes
    End Interface

    Public Interface ITemplates
        Inherits IItems(Of String)
    End Interface

    Public Interface IAppROT
        ReadOnly Property Count() As Integer
        ReadOnly Property Item(ByVal index As Integer) As IApplication
    End Interface

    Public Enum esriCommandTypes
        esriCmdTypeCommand
    End Enum

    ''' <summary>What the application and a reference to it share: every member works on the
    ''' state of App.</summary>
    Public MustInherit Class ApplicationBase
        Implements IApplication, ArcMapUI.IMxApplication

        ''' <summary>The application whose state the members read and change.</summary>
        Protected MustOverride ReadOnly Property App() As MxApplication

        Public ReadOnly Property Document() As IDocument Implements IApplication.Document
            Get
                Return App.m_Document
            End Get
        End Property

        Public ReadOnly Property StatusBar() As IStatusBar Implements IApplication.StatusBar
            Get
                Return App.m_StatusBar
            End Get
        End Property

        Public ReadOnly Property Templates() As ITemplates Implements IApplication.Templates
            Get
                Return App.m_Templates
            End Get
        End Property

        Public Property CurrentTool() As ICommandItem Implements IApplication.CurrentTool
            Get
                Return App.m_CurrentTool
            End Get
            Set(ByVal value As ICommandItem)
                App.m_CurrentTool = value
            End Set
        End Property

        ''' <summary>The editor extension is loaded; no other extension is.</summary>
        Public Function FindExtensionByCLSID(ByVal extensionCLSID As IUID) As Object Implements IApplication.FindExtensionByCLSID
            ' In this stub, a UID finds something only when its value, in any case, is the
            ' editor's ProgID, and then it gets the editor object. Every other UID gives Nothing.
            ' ArcMap returns whichever loaded extension the UID names.
            If extensionCLSID IsNot Nothing AndAlso UCase(CStr(extensionCLSID.Value)) = "ESRIEDITOR.EDITOR" Then Return App.m_Editor
            Return Nothing
        End Function

        Public ReadOnly Property SelectionEnvironment() As Carto.ISelectionEnvironment Implements ArcMapUI.IMxApplication.SelectionEnvironment
            Get
                Return App.m_SelectionEnvironment
            End Get
        End Property
    End Class

    ''' <summary>The stand-in map application. Each New one becomes the running application.</summary>
    Public Class MxApplication
        Inherits ApplicationBase

        Private Shared s_Running As MxApplication

        Friend ReadOnly m_Document As New ArcMapUI.MxDocument()
        Friend ReadOnly m_StatusBar As New AppStatusBar()
        Friend ReadOnly m_Templates As New Templates()
        Friend ReadOnly m_SelectionEnvironment As New Carto.SelectionEnvironment()
        Friend ReadOnly m_Editor As New Editor.Editor()
        Friend m_CurrentTool As ICommandItem

        ''' <summary>Starts an application with an empty document; mxdPath, if given, is the open
        ''' document's file, listed last in Templates.</summary>
        Public Sub New(Optional ByVal mxdPath As String = "")
            If mxdPath <> "" Then m_Templates.Add(mxdPath)
            s_Running = Me
        End Sub

        ''' <summary>The running application, Nothing before the first is started.</summary>
        Public Shared ReadOnly Property Running() As MxApplication
            Get
                Return s_Running
            End Get
        End Property

        Protected Overrides ReadOnly Property App() As MxApplication
            Get
                Return Me
            End Get
        End Property
    End Class

    ''' <summary>A reference to the running application (one is started if none runs).</summary>
    Public Class AppRef
        Inherits ApplicationBase

        Private ReadOnly m_App As MxApplication = If(MxApplication.Running, New MxApplication())

        Protected Overrides ReadOnly Property App() As MxApplication
            Get
                Return m_App
            End Get
        End Property
    End Class

    ''' <summary>The running applications: the running map application, if any. No catalog
    ''' application runs.</summary>
    Public Class AppROT
        Implements IAppROT

        Public ReadOnly Property Count() As Integer Implements IAppROT.Count
            Get
                Return If(MxApplication.Running Is Nothing, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Item(ByVal index As Integer) As IApplication Implements IAppROT.Item
            Get
                If index <> 0 OrElse MxApplication.Running Is Nothing Then Throw New ArgumentOutOfRangeException("index")
                Return MxApplication.Running
            End Get
        End Property
    End Class

    Public Class Templates
        Inherits ItemList(Of String)
        Implements ITemplates
    End Class

    ''' <summary>The document's command bars; the stand-in has no commands on them.</summary>
    Public Class CommandBars
        Implements ICommandBars

        Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
            ' In this stub, Find always gives Nothing, whatever the identifier and flags. In
            ' ArcMap it returns the command item found on the document's command bars.
            Return Nothing
        End Function
    End Class

    Public Class AppStatusBar
        Implements IStatusBar

        Private ReadOnly m_ProgressBar As New AppStepProgressor()

        Public ReadOnly Property ProgressBar() As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Return m_ProgressBar
            End Get
        End Property

        Public Sub ShowProgressBar(ByVal message As String, ByVal min As Integer, ByVal max As Integer, ByVal stepValue As Integer, ByVal onePanel As Boolean) Implements IStatusBar.ShowProgressBar
            With m_ProgressBar
                .Message = message
                .MinRange = min
                .MaxRange = max
                .StepValue = stepValue
                .Visible = True
            End With
        End Sub
    End Class

    Public Class AppStepProgressor
        Implements IStepProgressor

        Public Message As String = ""
        Public MinRange As Integer
        Public MaxRange As Integer = 100
        Public StepValue As Integer = 1
        Public Visible As Boolean

        Public Property Position As Integer Implements IStepProgressor.Position
    End Class

End Namespace

Namespace esriSystem

    Public Interface IStatusBar
        ReadOnly Property ProgressBar() As IStepProgressor
        Sub ShowProgressBar(ByVal message As String, ByVal min As Integer, ByVal max As Integer, ByVal stepValue As Integer, ByVal onePanel As Boolean)
    End Interface

    Public Interface IStepProgressor
        Property Position() As Integer
    End Interface

    Public Interface IArray
        ReadOnly Property Element(ByVal index As Integer) As Object
    End Interface

    Public Class ArrayClass
        Implements IArray

        Private ReadOnly m_Items As New List(Of Object)

        Public ReadOnly Property Element(ByVal index As Integer) As Object Implements IArray.Element
            Get
                Return m_Items(index)
            End Get
        End Property

        Public Sub Add(ByVal unk As Object)
            m_Items.Add(unk)
        End Sub
    End Class

    ''' <summary>What the enumerators share: Next gives the items in order, then Nothing; Reset
    ''' starts again.</summary>
    Public Interface IEnumItems(Of T)
        Sub Reset()
        Function [Next]() As T
    End Interface

    ''' <summary>The enumerator over a list; the layer, colour, style item, dataset name and field
    ''' error enumerators are subclasses of it.</summary>
    Public Class EnumItems(Of T)
        Implements IEnumItems(Of T)

        Private ReadOnly m_Items As List(Of T)
        Private m_Index As Integer

        Public Sub New(ByVal items As List(Of T))
            m_Items = items
        End Sub

        Public Sub Reset() Implements IEnumItems(Of T).Reset
            m_Index = 0
        End Sub

        Public Function [Next]() As T Implements IEnumItems(Of T).Next
            If m_Index >= m_Items.Count Then Return Nothing
            m_Index += 1
            Return m_Items(m_Index - 1)
        End Function
    End Class

    ''' <summary>What the numbered lists share: Count and Item(index).</summary>
    Public Interface IItems(Of T)
        ReadOnly Property Count() As Integer
        ReadOnly Property Item(ByVal index As Integer) As T
    End Interface

    ''' <summary>A list filled with Add; IMaps and ITemplates are served by subclasses of it.</summary>
    Public Class ItemList(Of T)
        Implements IItems(Of T)

        Private ReadOnly m_Items As New List(Of T)

        Public Sub Add(ByVal item As T)
            m_Items.Add(item)
        End Sub

        Public ReadOnly Property Count() As Integer Implements IItems(Of T).Count
            Get
                Return m_Items.Count
            End Get
        End Property

        Public ReadOnly Property Item(ByVal index As Integer) As T Implements IItems(Of T).Item
            Get
                Return m_Items(index)
            End Get
        End Property
    End Class

End Namespace

Namespace Editor

    Public Interface IEditor
    End Interface

    ''' <summary>The editor extension of the stand-in application; it keeps no edit session.</summary>
    Public Class Editor
        Implements IEditor
    End Class

End Namespace
