' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H4 personal geodatabase, names, converters.
' Declares only what the project's code calls, written from its callers.

Namespace DataSourcesGDB

    Public Class AccessWorkspaceFactory
        Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As Geodatabase.IWorkspace
            Throw New NotImplementedException()
        End Function

        Public Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As Object, ByVal hWnd As Integer) As Geodatabase.IWorkspaceName
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class AccessWorkspaceFactoryClass
        Inherits AccessWorkspaceFactory
    End Class

End Namespace

Namespace Geodatabase

    Public Interface IDatabaseCompact
        Function CanCompact() As Boolean
        Sub Compact()
    End Interface

    Public Interface IWorkspaceName
        Property PathName As String
        Property WorkspaceFactoryProgID As String
    End Interface

    Public Interface IFeatureClassName
        Property FeatureDatasetName As IDatasetName
        Property FeatureType As esriFeatureType
        Property ShapeType As ESRI.ArcGIS.Geometry.esriGeometryType
        Property ShapeFieldName As String
    End Interface

    Public Interface IFeatureDatasetName
        ReadOnly Property FeatureClassNames As IEnumDatasetName
    End Interface

    Public Interface IFieldChecker
        Sub Validate(ByVal fields As IFields, ByRef fieldErrors As IEnumFieldError, ByRef fixedFields As IFields)
    End Interface

    Public Interface IEnumFieldError
        Sub Reset()
        Function [Next]() As IFieldError
    End Interface

    Public Interface IFieldError
        ReadOnly Property FieldError As esriFieldNameErrorType
        ReadOnly Property FieldIndex As Integer
    End Interface

    Public Interface IFeatureDataConverter
        Sub ConvertFeatureClass(ByVal inputClassName As IFeatureClassName, ByVal inputQueryFilter As IQueryFilter, _
                                ByVal outputDatasetName As IFeatureDatasetName, ByVal outputClassName As IFeatureClassName, _
                                ByVal outputGeometryDef As IGeometryDef, ByVal outputFields As IFields, _
                                ByVal configKey As String, ByVal flushInterval As Integer, ByVal parentHWnd As Integer)
    End Interface

    Public Class WorkspaceName
        Implements IWorkspaceName, esriSystem.IName

        Public Property PathName As String Implements IWorkspaceName.PathName
        Public Property WorkspaceFactoryProgID As String Implements IWorkspaceName.WorkspaceFactoryProgID

        Public Function Open() As Object Implements esriSystem.IName.Open
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class FeatureClassName
        Implements IFeatureClassName, esriSystem.IName

        Public Property FeatureDatasetName As IDatasetName Implements IFeatureClassName.FeatureDatasetName
        Public Property FeatureType As esriFeatureType Implements IFeatureClassName.FeatureType
        Public Property ShapeType As ESRI.ArcGIS.Geometry.esriGeometryType Implements IFeatureClassName.ShapeType
        Public Property ShapeFieldName As String Implements IFeatureClassName.ShapeFieldName

        Public Function Open() As Object Implements esriSystem.IName.Open
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class FeatureDatasetName
        Implements IFeatureDatasetName, esriSystem.IName

        Public ReadOnly Property FeatureClassNames As IEnumDatasetName Implements IFeatureDatasetName.FeatureClassNames
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function Open() As Object Implements esriSystem.IName.Open
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class FieldChecker
        Implements IFieldChecker

        Public Sub Validate(ByVal fields As IFields, ByRef fieldErrors As IEnumFieldError, ByRef fixedFields As IFields) Implements IFieldChecker.Validate
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class FeatureDataConverter
        Implements IFeatureDataConverter

        Public Sub ConvertFeatureClass(ByVal inputClassName As IFeatureClassName, ByVal inputQueryFilter As IQueryFilter, _
                                       ByVal outputDatasetName As IFeatureDatasetName, ByVal outputClassName As IFeatureClassName, _
                                       ByVal outputGeometryDef As IGeometryDef, ByVal outputFields As IFields, _
                                       ByVal configKey As String, ByVal flushInterval As Integer, ByVal parentHWnd As Integer) _
                                       Implements IFeatureDataConverter.ConvertFeatureClass
            Throw New NotImplementedException()
        End Sub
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
        Function Open() As Object
    End Interface

End Namespace

Namespace GeoDatabaseUI

    Public Interface IExportOperation
        Sub ExportFeatureClass(ByVal inputDatasetName As Geodatabase.IDatasetName, ByVal inputQueryFilter As Geodatabase.IQueryFilter, _
                               ByVal inputSelectionSet As Geodatabase.ISelectionSet, ByVal outputGeometryDef As Geodatabase.IGeometryDef, _
                               ByVal outputClassName As Geodatabase.IFeatureClassName, ByVal parentHWnd As Integer)
    End Interface

    Public Class ExportOperation
        Implements IExportOperation

        Public Sub ExportFeatureClass(ByVal inputDatasetName As Geodatabase.IDatasetName, ByVal inputQueryFilter As Geodatabase.IQueryFilter, _
                                      ByVal inputSelectionSet As Geodatabase.ISelectionSet, ByVal outputGeometryDef As Geodatabase.IGeometryDef, _
                                      ByVal outputClassName As Geodatabase.IFeatureClassName, ByVal parentHWnd As Integer) _
                                      Implements IExportOperation.ExportFeatureClass
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace

Namespace Carto

    Public Interface ICadDrawingLayers
    End Interface

    Public Interface ICadLayer
    End Interface

End Namespace
