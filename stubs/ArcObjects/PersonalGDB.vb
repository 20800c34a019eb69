' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H4 personal geodatabase, names, converters.
' Declares only what the project's code calls, written from its callers.

Namespace DataSourcesGDB

    Public Class AccessWorkspaceFactory
    End Class

    Public Class AccessWorkspaceFactoryClass
    End Class

End Namespace

Namespace Geodatabase

    Public Interface IDatabaseCompact
    End Interface

    Public Interface IWorkspaceName
    End Interface

    Public Interface IFeatureClassName
    End Interface

    Public Interface IFeatureDatasetName
    End Interface

    Public Interface IFieldChecker
    End Interface

    Public Interface IEnumFieldError
    End Interface

    Public Interface IFieldError
    End Interface

    Public Interface IFeatureDataConverter
    End Interface

    Public Class WorkspaceName
    End Class

    Public Class FeatureClassName
    End Class

    Public Class FeatureDatasetName
    End Class

    Public Class FieldChecker
    End Class

    Public Class FeatureDataConverter
    End Class

    Public Enum esriFieldNameErrorType
        esriNoFieldError
        esriSQLReservedWord
        esriDuplicatedWord
        esriInvalidCharacter
        esriInvalidFieldNameLength
    End Enum

End Namespace

Namespace esriSystem

    Public Interface IName
    End Interface

End Namespace

Namespace GeoDatabaseUI

    Public Interface IExportOperation
    End Interface

    Public Class ExportOperation
    End Class

End Namespace

Namespace Carto

    Public Interface ICadDrawingLayers
    End Interface

    Public Interface ICadLayer
    End Interface

End Namespace
