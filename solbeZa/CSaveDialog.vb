' Three COM-visible classes each implement the ArcGIS Catalog IGxObjectFilter by wrapping one
' built-in filter: shapefiles, personal geodatabases, or personal geodatabase feature classes. The
' constructor creates the wrapped filter. The choose and display checks are handed to that filter,
' and its answer becomes True or the Boolean default False. Every save check returns True without
' looking at its arguments, and the description and name are fixed strings. A dialog using one of
' these classes therefore differs from the wrapped filter only in those texts and in accepting any
' save target.
Imports ESRI.ArcGIS.Catalog
Imports System.Runtime.InteropServices

''**********************************************************************************************
'' Object filters for save dialogs not available in the ArcGIS system dialogs

<Guid("b0f8757e-a64c-48eb-a1be-d25c924b0e1d")> _
Public Class CSSaveShapeDialog
    Implements IGxObjectFilter
    ''' <summary>
    ''' Built once per instance in the constructor and never replaced, so every choose and display
    ''' check for this object goes through the same shapefile filter.
    ''' </summary>
    Private pShapefileFilter As IGxObjectFilter

    Public Sub New()
        'Setup the object filters
        pShapefileFilter = New GxFilterShapefilesClass

    End Sub

    ' *************************************************************************************
    Private Function IGxObjectFilter_CanChooseObject(ByVal pObject As IGxObject, ByRef result As ESRI.ArcGIS.Catalog.esriDoubleClickResult) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanChooseObject


        ' result is passed ByRef to the wrapped filter, so the double-click behaviour it reports
        ' reaches the dialog unchanged. When the filter answers False, no assignment happens and
        ' the function returns False.
        If pShapefileFilter.CanChooseObject(pObject, result) Then
            IGxObjectFilter_CanChooseObject = True
        End If
        Exit Function
    End Function

    Private Function IGxObjectFilter_CanDisplayObject(ByVal pObject As IGxObject) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanDisplayObject

        ' The rejecting path has no explicit Return, so the function yields False and objects the
        ' shapefile filter would hide are hidden here too.
        If pShapefileFilter.CanDisplayObject(pObject) Then
            Return True
        End If
    End Function
    Private Function IGxObjectFilter_CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject
        ' Any location and name is accepted, and objectAlreadyExists is left as the caller passed
        ' it.
        Return True
    End Function
    Private ReadOnly Property IGxObjectFilter_Description() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Description
        Get
            ' Text the dialog shows for this filter in its list of types.
            Return "Shapefiles (*.shp)"
        End Get
    End Property
    Private ReadOnly Property IGxObjectFilter_Name() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Name
        Get
            Return "ShapefileSaveDialog"
        End Get
    End Property
End Class

''' <summary>
''' The fixed GUID gives the class a stable COM identity across registrations, as with the other two
''' filters.
''' </summary>
<Guid("2bc34298-594b-4dd0-9ab6-ab22ab7b0f60")> _
Public Class CSaveGDBDialog
    Implements IGxObjectFilter
    ''' <summary>
    ''' Same role as the shapefile field, but it holds a personal geodatabase filter.
    ''' </summary>
    Private pGDBFilter As IGxObjectFilter

    Public Sub New()
        'Setup the object filters
        pGDBFilter = New GxFilterPersonalGeodatabasesClass
    End Sub

    ' *************************************************************************************
    Private Function IGxObjectFilter_CanChooseObject(ByVal pObject As IGxObject, ByRef result As ESRI.ArcGIS.Catalog.esriDoubleClickResult) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanChooseObject


        ' Same delegation as the shapefile class: the inner filter's double-click result flows
        ' back through the ByRef argument, and a refusal leaves the return value False.
        If pGDBFilter.CanChooseObject(pObject, result) Then
            IGxObjectFilter_CanChooseObject = True
        End If
        Exit Function
    End Function

    Private Function IGxObjectFilter_CanDisplayObject(ByVal pObject As IGxObject) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanDisplayObject

        If pGDBFilter.CanDisplayObject(pObject) Then
            Return True
        End If
    End Function
    Private Function IGxObjectFilter_CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject
        ' Accepts every save target, like the other two classes.
        Return True
    End Function
    Private ReadOnly Property IGxObjectFilter_Description() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Description
        Get
            Return "Geodatabases (*.gdb)"
        End Get
    End Property
    Private ReadOnly Property IGxObjectFilter_Name() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Name
        Get
            Return "GDBSaveDialog"
        End Get
    End Property
End Class

<Guid("f0c7d870-8554-4509-9298-5d189550c121")> _
Public Class CSaveFClassDialog
    Implements IGxObjectFilter
    ''' <summary>
    ''' Holds the personal geodatabase feature class filter that decides what this dialog shows and
    ''' lets the user choose.
    ''' </summary>
    Private pFClassFilter As IGxObjectFilter

    Public Sub New()
        'Setup the object filters
        pFClassFilter = New GxFilterPGDBFeatureClassesClass
    End Sub

    ' *************************************************************************************
    Private Function IGxObjectFilter_CanChooseObject(ByVal pObject As IGxObject, ByRef result As ESRI.ArcGIS.Catalog.esriDoubleClickResult) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanChooseObject


        If pFClassFilter.CanChooseObject(pObject, result) Then
            IGxObjectFilter_CanChooseObject = True
        End If
        Exit Function
    End Function

    Private Function IGxObjectFilter_CanDisplayObject(ByVal pObject As IGxObject) As Boolean Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.CanDisplayObject

        ' Objects the feature class filter rejects fall through to the default False and stay
        ' hidden.
        If pFClassFilter.CanDisplayObject(pObject) Then
            Return True
        End If
    End Function
    Private Function IGxObjectFilter_CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject
        Return True
    End Function
    Private ReadOnly Property IGxObjectFilter_Description() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Description
        Get
            Return "Geodatabase Feature Classes"
        End Get
    End Property
    Private ReadOnly Property IGxObjectFilter_Name() As String Implements ESRI.ArcGIS.Catalog.IGxObjectFilter.Name
        Get
            Return "FClassSaveDialog"
        End Get
    End Property
End Class
