' Stand-in for part of ESRI ArcObjects (see README.md): licences (always refused), extensions,
' UIDs, catalog objects and filters, and the Windows Script Host shell.
' Declares only what the project's code calls, written from its callers.

Namespace esriSystem

    ' The product licence: there is no licence server here, so nothing is ever available.
    Public Interface IAoInitialize
        Function IsProductCodeAvailable(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus
        Function Initialize(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus
    End Interface

    Public Interface IExtension
    End Interface

    Public Interface IExtensionConfig
        Property State() As esriExtensionState
    End Interface

    Public Interface IExtensionManager
        Function FindExtension(ByVal nameOrID As Object) As IExtension
    End Interface

    Public Interface IExtensionManagerAdmin
        Sub AddExtension(ByVal extensionCLSID As UID, ByRef initializationData As Object)
    End Interface

    Public Interface IUID
        Property Value() As Object
    End Interface

    ' Refuses every product: no product is available and none is ever checked out.
    Public Class AoInitializeClass
        Implements IAoInitialize

        Public Function IsProductCodeAvailable(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.IsProductCodeAvailable
            Return esriLicenseStatus.esriLicenseUnavailable
        End Function

        Public Function Initialize(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.Initialize
            Return esriLicenseStatus.esriLicenseUnavailable
        End Function
    End Class

    ' No extension licence is to be had here, so the manager refuses every extension: none is
    ' loaded by AddExtension, and FindExtension finds none. It refuses by answering, never by
    ' throwing.
    Public Class ExtensionManagerClass
        Implements IExtensionManager, IExtensionManagerAdmin

        Public Sub AddExtension(ByVal extensionCLSID As UID, ByRef initializationData As Object) Implements IExtensionManagerAdmin.AddExtension
        End Sub

        Public Function FindExtension(ByVal nameOrID As Object) As IExtension Implements IExtensionManager.FindExtension
            Return Nothing
        End Function
    End Class

    ' A class or ProgID identifier, as text.
    Public Class UID
        Implements IUID

        Private m_value As Object

        Public Property Value() As Object Implements IUID.Value
            Get
                Return m_value
            End Get
            Set(ByVal value As Object)
                m_value = value
            End Set
        End Property
    End Class

    Public Class UIDClass
        Inherits UID
    End Class

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeBasic
    End Enum

    Public Enum esriLicenseStatus
        esriLicenseAvailable = 10
        esriLicenseNotLicensed = 20
        esriLicenseUnavailable = 30
        esriLicenseFailure = 40
        esriLicenseAlreadyInitialized = 50
        esriLicenseCheckedOut = 70
    End Enum

    Public Enum esriExtensionState
        esriESEnabled
    End Enum

End Namespace

Namespace Catalog

    ' An item shown in a catalog tree: a folder, a geodatabase, a dataset. Category names its kind
    ' ("Folder", "Personal Geodatabase", "Shapefile", ...).
    Public Interface IGxObject
        ReadOnly Property IsValid() As Boolean
        ReadOnly Property Category() As String
        ReadOnly Property FullName() As String
        ReadOnly Property Parent() As IGxObject
    End Interface

    Public Interface IGxObjectFilter
        Function CanChooseObject(ByVal [object] As IGxObject, ByRef result As esriDoubleClickResult) As Boolean
        Function CanDisplayObject(ByVal [object] As IGxObject) As Boolean
        Function CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean
        ReadOnly Property Description() As String
        ReadOnly Property Name() As String
    End Interface

    Public Interface IGxSelection
        Sub [Select](ByVal unk As IGxObject, ByVal addToSelection As Boolean, ByVal initiator As Object)
    End Interface

    ' What a double click on an object does in a catalog dialog.
    Public Enum esriDoubleClickResult
        esriDCRDefault
        esriDCRChooseAndDismiss
        esriDCRShowChildren
    End Enum

    ' A catalog filter judges an object by its category: the containers it may be browsed through
    ' are shown (double click opens them), and only objects of the wanted categories are chosen
    ' (double click chooses and closes the dialog).
    Public MustInherit Class GxCategoryFilter
        Implements IGxObjectFilter

        Private ReadOnly m_containers As String()
        Private ReadOnly m_wanted As String()
        Private ReadOnly m_name As String
        Private ReadOnly m_description As String

        Protected Sub New(ByVal name As String, ByVal description As String, ByVal containers As String(), ByVal wanted As String())
            m_name = name
            m_description = description
            m_containers = containers
            m_wanted = wanted
        End Sub

        Private Shared Function IsOneOf(ByVal obj As IGxObject, ByVal categories As String()) As Boolean
            If obj Is Nothing OrElse obj.Category Is Nothing Then Return False
            Return categories.Contains(obj.Category, StringComparer.OrdinalIgnoreCase)
        End Function

        Public Function CanChooseObject(ByVal [object] As IGxObject, ByRef result As esriDoubleClickResult) As Boolean Implements IGxObjectFilter.CanChooseObject
            If IsOneOf([object], m_wanted) Then
                result = esriDoubleClickResult.esriDCRChooseAndDismiss
                Return True
            End If
            If IsOneOf([object], m_containers) Then result = esriDoubleClickResult.esriDCRShowChildren
            Return False
        End Function

        Public Function CanDisplayObject(ByVal [object] As IGxObject) As Boolean Implements IGxObjectFilter.CanDisplayObject
            Return IsOneOf([object], m_containers) OrElse IsOneOf([object], m_wanted)
        End Function

        ' A new object may be saved only into a container this filter browses.
        Public Function CanSaveObject(ByVal Location As IGxObject, ByVal newObjectName As String, ByRef objectAlreadyExists As Boolean) As Boolean Implements IGxObjectFilter.CanSaveObject
            Return IsOneOf(Location, m_containers) AndAlso Not String.IsNullOrEmpty(newObjectName)
        End Function

        Public ReadOnly Property Description() As String Implements IGxObjectFilter.Description
            Get
                Return m_description
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements IGxObjectFilter.Name
            Get
                Return m_name
            End Get
        End Property
    End Class

    Public Class GxFilterPGDBFeatureClassesClass
        Inherits GxCategoryFilter
        Public Sub New()
            MyBase.New("PGDBFeatureClasses", "Personal Geodatabase Feature Classes",
                       {"Folder", "Folder Connection", "Personal Geodatabase", "Personal Geodatabase Feature Dataset"},
                       {"Personal Geodatabase Feature Class"})
        End Sub
    End Class

    Public Class GxFilterPersonalGeodatabasesClass
        Inherits GxCategoryFilter
        Public Sub New()
            MyBase.New("PersonalGeodatabases", "Personal Geodatabases", {"Folder", "Folder Connection"}, {"Personal Geodatabase"})
        End Sub
    End Class

    Public Class GxFilterShapefilesClass
        Inherits GxCategoryFilter
        Public Sub New()
            MyBase.New("Shapefiles", "Shapefiles", {"Folder", "Folder Connection"}, {"Shapefile"})
        End Sub
    End Class

End Namespace

Namespace CatalogUI

    Public Interface IGxApplication
        ReadOnly Property SelectedObject() As Catalog.IGxObject
        ReadOnly Property Selection() As Catalog.IGxSelection
        Sub Refresh(ByVal Name As String)
    End Interface

End Namespace

Namespace Global.IWshRuntimeLibrary

    ' The Windows Script Host shell: the code only creates it and lets it go.
    Public Interface IWshShell
    End Interface

    Public Class IWshShell_Class
        Implements IWshShell
    End Class

End Namespace
