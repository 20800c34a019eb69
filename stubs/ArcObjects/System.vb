' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H7 system, licences, catalog.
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
    End Interface

    Public Interface IExtensionManager
    End Interface

    Public Interface IExtensionManagerAdmin
    End Interface

    Public Interface IUID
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

    Public Class ExtensionManagerClass
    End Class

    Public Class UID
    End Class

    Public Class UIDClass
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
        esriLicenseNotInitialized = 60
        esriLicenseCheckedOut = 70
        esriLicenseCheckedIn = 80
    End Enum

    Public Enum esriExtensionState
        esriESEnabled
    End Enum

End Namespace

Namespace Catalog

    Public Interface IGxObject
    End Interface

    Public Interface IGxObjectFilter
    End Interface

    Public Interface IGxSelection
    End Interface

    Public Enum esriDoubleClickResult
        None
    End Enum

End Namespace

Namespace CatalogUI

    Public Interface IGxApplication
    End Interface

    Public Class GxFilterPGDBFeatureClassesClass
    End Class

    Public Class GxFilterPersonalGeodatabasesClass
    End Class

    Public Class GxFilterShapefilesClass
    End Class

End Namespace

Namespace Global.IWshRuntimeLibrary

    Public Interface IWshShell
    End Interface

    Public Class IWshShell_Class
    End Class

End Namespace
