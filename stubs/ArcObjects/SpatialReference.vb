' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H2 spatial references.
' Declares only what the project's code calls, written from its callers.

Namespace Geometry

    Public Interface IAngularUnit
    End Interface

    Public Interface IDatum
    End Interface

    Public Interface IGeographicCoordinateSystem
    End Interface

    Public Interface ILinearUnit
    End Interface

    Public Interface IProjectedCoordinateSystem
    End Interface

    Public Interface IProjectedCoordinateSystem2
    End Interface

    Public Interface ISpatialReference
    End Interface

    Public Interface ISpatialReference2
    End Interface

    Public Interface ISpatialReferenceFactory
    End Interface

    Public Class SpatialReferenceEnvironmentClass
    End Class

    Public Class UnknownCoordinateSystemClass
    End Class

End Namespace

Namespace esriSystem

    Public Enum esriUnitType
        None
    End Enum

End Namespace
Namespace Geometry

    ''' <summary>
    ''' Reads and writes spatial references as .prj WKT for the shapefile, geodatabase and raster
    ''' stand-ins.
    ''' </summary>
    Public Module SpatialReferenceBridge
        ''' <summary>The reference in a .prj file; one with a name even where the file is missing.</summary>
        Public Function FromPrjFile(ByVal strPrjPath As String) As ISpatialReference
            Throw New NotImplementedException()
        End Function

        ''' <summary>The WKT to write into a .prj file, or "" for an unknown reference.</summary>
        Public Function ToWkt(ByVal pSpatialReference As ISpatialReference) As String
            Throw New NotImplementedException()
        End Function
    End Module

End Namespace
