' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H2 rasters.
' Declares only what the project's code calls, written from its callers.

Namespace Geodatabase

    Public Interface IPnt
    End Interface

    Public Interface IRaster
    End Interface

    Public Interface IRasterDataset
    End Interface

End Namespace

Namespace DataSourcesRaster

    Public Interface IRasterBandCollection
    End Interface

    Public Interface IRasterProps
    End Interface

    Public Interface IRasterWorkspace
    End Interface

    Public Class RasterClass
    End Class

    Public Class RasterWorkspaceFactory
    End Class

End Namespace

Namespace Carto

    Public Interface IIdentify
    End Interface

    Public Interface IRasterIdentifyObj
    End Interface

End Namespace
