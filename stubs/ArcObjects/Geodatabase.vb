' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H3 shapefiles and tables.
' Declares only what the project's code calls, written from its callers.

Namespace Geodatabase

    Public Interface ICursor
    End Interface

    Public Interface IDataset
    End Interface

    Public Interface IDatasetName
    End Interface

    Public Interface IEnumDatasetName
    End Interface

    Public Interface IFeature
    End Interface

    Public Interface IFeatureBuffer
    End Interface

    Public Interface IFeatureClass
    End Interface

    Public Interface IFeatureCursor
    End Interface

    Public Interface IFeatureDataset
    End Interface

    Public Interface IFeatureWorkspace
    End Interface

    Public Interface IFeatureWorkspaceManage
    End Interface

    Public Interface IField
    End Interface

    Public Interface IFieldEdit
    End Interface

    Public Interface IFields
    End Interface

    Public Interface IFieldsEdit
    End Interface

    Public Interface IGeoDataset
    End Interface

    Public Interface IGeometryDef
    End Interface

    Public Interface IGeometryDefEdit
    End Interface

    Public Interface IQueryFilter
    End Interface

    Public Interface IRow
    End Interface

    Public Interface IRowBuffer
    End Interface

    Public Interface ISelectionSet
    End Interface

    Public Interface ISpatialFilter
    End Interface

    Public Interface ITable
    End Interface

    Public Interface IWorkspace
    End Interface

    Public Interface IWorkspaceFactory
    End Interface

    Public Class Field
    End Class

    Public Class FieldClass
    End Class

    Public Class Fields
    End Class

    Public Class FieldsClass
    End Class

    Public Class GeometryDef
    End Class

    Public Class GeometryDefClass
    End Class

    Public Class QueryFilter
    End Class

    Public Class SpatialFilter
    End Class

    Public Class SpatialFilterClass
    End Class

    Public Enum esriDatasetType
        esriDTFeatureDataset
        esriDTFeatureClass
        esriDTTable
    End Enum

    Public Enum esriFieldType
        esriFieldTypeSmallInteger
        esriFieldTypeInteger
        esriFieldTypeSingle
        esriFieldTypeDouble
        esriFieldTypeString
        esriFieldTypeDate
        esriFieldTypeOID
        esriFieldTypeGeometry
    End Enum

    Public Enum esriFeatureType
        esriFTSimple
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects
        esriSpatialRelWithin
        esriSpatialRelContains
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace
    End Enum

    Public Enum esriSelectionType
        esriSelectionTypeHybrid
    End Enum

    Public Enum esriSelectionOption
        esriSelectionOptionNormal
    End Enum

End Namespace

Namespace DataSourcesFile

    Public Class ShapefileWorkspaceFactory
    End Class

    Public Class ShapefileWorkspaceFactoryClass
    End Class

End Namespace
