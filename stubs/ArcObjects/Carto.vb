' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H5 map application stand-in.
' Declares only what the project's code calls, written from its callers.

Namespace Carto

    Public Interface IActiveView
    End Interface

    Public Interface ICompositeGraphicsLayer
    End Interface

    Public Interface ICompositeLayer
    End Interface

    Public Interface IDataLayer2
    End Interface

    Public Interface IElement
    End Interface

    Public Interface IEnumLayer
    End Interface

    Public Interface IFeatureLayer
    End Interface

    Public Interface IFeatureRenderer
    End Interface

    Public Interface IFeatureSelection
    End Interface

    Public Interface IFillShapeElement
    End Interface

    Public Interface IGeoFeatureLayer
    End Interface

    Public Interface IGraphicsContainer
    End Interface

    Public Interface IGraphicsLayer
    End Interface

    Public Interface ILayer
    End Interface

    Public Interface ILayerEffects
    End Interface

    Public Interface ILineElement
    End Interface

    Public Interface IMap
    End Interface

    Public Interface IMaps
    End Interface

    Public Interface IMarkerElement
    End Interface

    Public Interface IRasterLayer
    End Interface

    Public Interface IRasterRenderer
    End Interface

    Public Interface IRasterStretchColorRampRenderer
    End Interface

    Public Interface ISimpleRenderer
    End Interface

    Public Interface ITextElement
    End Interface

    Public Interface ITinLayer
    End Interface

    Public Interface IUniqueValueRenderer
    End Interface

    Public Interface ISelectionEnvironment
    End Interface

    Public Class FeatureLayer
    End Class

    Public Class RasterLayer
    End Class

    Public Class LineElement
    End Class

    Public Class MarkerElement
    End Class

    Public Class PolygonElement
    End Class

    Public Class TextElement
    End Class

    Public Class SimpleRenderer
    End Class

    Public Class UniqueValueRenderer
    End Class

    Public Class RasterStretchColorRampRenderer
    End Class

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

End Namespace

Namespace Display

    Public Interface IColor
    End Interface

    Public Interface IColorRamp
    End Interface

    Public Interface IColorRampSymbol
    End Interface

    Public Interface IEnumColors
    End Interface

    Public Interface IFillSymbol
    End Interface

    Public Interface ILineSymbol
    End Interface

    Public Interface IRandomColorRamp
    End Interface

    Public Interface IRgbColor
    End Interface

    Public Interface IScreenDisplay
    End Interface

    Public Interface ISimpleFillSymbol
    End Interface

    Public Interface ISimpleLineSymbol
    End Interface

    Public Interface ISimpleMarkerSymbol
    End Interface

    Public Interface IStyleGallery
    End Interface

    Public Interface IStyleGalleryItem
    End Interface

    Public Interface IEnumStyleGalleryItem
    End Interface

    Public Interface ISymbol
    End Interface

    Public Interface ITextSymbol
    End Interface

    Public Class RgbColor
    End Class

    Public Class SimpleFillSymbol
    End Class

    Public Class SimpleLineSymbol
    End Class

    Public Class SimpleMarkerSymbol
    End Class

    Public Class TextSymbol
    End Class

    Public Class ColorRampSymbol
    End Class

    Public Enum esriSimpleFillStyle
        esriSFSSolid
        esriSFSHollow
        esriSFSBackwardDiagonal
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid
    End Enum

End Namespace

Namespace ArcMapUI

    Public Interface IMxApplication
    End Interface

    Public Interface IMxDocument
    End Interface

End Namespace

Namespace Framework

    Public Interface IApplication
    End Interface

    Public Interface IDocument
    End Interface

    Public Interface ICommandBar
    End Interface

    Public Interface ICommandItem
    End Interface

    Public Interface ITemplates
    End Interface

    Public Interface IAppROT
    End Interface

    Public Class AppROT
    End Class

    Public Class AppRef
    End Class

    Public Enum esriCommandTypes
        None
    End Enum

End Namespace

Namespace esriSystem

    Public Interface IStatusBar
    End Interface

    Public Interface IStepProgressor
    End Interface

    Public Interface IArray
    End Interface

End Namespace

Namespace Editor

    Public Interface IEditor
    End Interface

End Namespace
