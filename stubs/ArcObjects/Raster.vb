' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H2 rasters.
' Declares only what the project's code calls, written from its callers.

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

    Public Class RasterClass
        Implements Geodatabase.IRaster, IRasterProps, IRasterBandCollection

        Public Property ResampleMethod As Integer Implements Geodatabase.IRaster.ResampleMethod

        Public Function MeanCellSize() As Geodatabase.IPnt Implements IRasterProps.MeanCellSize
            Throw New NotImplementedException()
        End Function

        Public Property Extent As Geometry.IEnvelope Implements IRasterProps.Extent
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Geometry.IEnvelope)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property SpatialReference As Geometry.ISpatialReference Implements IRasterProps.SpatialReference
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Geometry.ISpatialReference)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Height As Integer Implements IRasterProps.Height
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Property Width As Integer Implements IRasterProps.Width
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Sub AppendBands(ByVal bands As IRasterBandCollection) Implements IRasterBandCollection.AppendBands
            Throw New NotImplementedException()
        End Sub

        Public Function SaveAs(ByVal newName As String, ByVal location As Geodatabase.IWorkspace, ByVal format As String) As Geodatabase.IDataset _
            Implements IRasterBandCollection.SaveAs
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class RasterWorkspaceFactory
    End Class

End Namespace

Namespace Carto

    Public Interface IIdentify
        Function Identify(ByVal pGeom As Geometry.IGeometry) As esriSystem.IArray
    End Interface

    Public Interface IRasterIdentifyObj
        ReadOnly Property Name As String
    End Interface

End Namespace
