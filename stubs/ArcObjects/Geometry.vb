' Stand-in for part of ESRI ArcObjects (see stubs/README.md): H1 geometry.
' Declares only what the project's code calls, written from its callers.

Namespace Geometry

    Public Interface IArea
    End Interface

    Public Interface IEnvelope
    End Interface

    Public Interface IGeometry
    End Interface

    Public Interface IGeometryCollection
    End Interface

    Public Interface IHitTest
    End Interface

    Public Interface IMultipoint
    End Interface

    Public Interface IPath
    End Interface

    Public Interface IPoint
    End Interface

    Public Interface IPointCollection
    End Interface

    Public Interface IPolygon
    End Interface

    Public Interface IPolygon2
    End Interface

    Public Interface IPolyline
    End Interface

    Public Interface IProximityOperator
    End Interface

    Public Interface IRelationalOperator
    End Interface

    Public Interface IRing
    End Interface

    Public Interface ISegment
    End Interface

    Public Interface ISegmentCollection
    End Interface

    Public Interface ITopologicalOperator
    End Interface

    Public Interface ITopologicalOperator2
    End Interface

    Public Interface ITransform2D
    End Interface

    Public Interface IZAware
    End Interface

    Public Class Point
    End Class

    Public Class PointClass
    End Class

    Public Class Polygon
    End Class

    Public Class Polyline
    End Class

    Public Class Ring
    End Class

    Public Class Multipoint
    End Class

    Public Class GeometryBag
    End Class

    Public Class EnvelopeClass
    End Class

    Public Enum esriGeometryDimension
        esriGeometryNoDimension
        esriGeometry0Dimension
        esriGeometry1Dimension
        esriGeometry2Dimension
    End Enum

    Public Enum esriGeometryType
        esriGeometryAny
        esriGeometryPoint
        esriGeometryMultipoint
        esriGeometryPolyline
        esriGeometryPolygon
        esriGeometryPath
    End Enum

    Public Enum esriGeometryHitPartType
        esriGeometryPartBoundary
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension
        esriExtendTangents
    End Enum

End Namespace

Namespace esriSystem

    Public Interface IClone
    End Interface

End Namespace
Namespace Geometry

    ''' <summary>
    ''' Converts between the stand-in geometries and NetTopologySuite geometries; the other
    ''' stand-in files (shapefiles, layers, tools) go through it.
    ''' </summary>
    Public Module GeometryBridge
        Public Function ToNts(ByVal pGeometry As IGeometry) As NetTopologySuite.Geometries.Geometry
            Throw New NotImplementedException()
        End Function

        Public Function FromNts(ByVal geom As NetTopologySuite.Geometries.Geometry, _
                                ByVal pSpatialReference As ISpatialReference) As IGeometry
            Throw New NotImplementedException()
        End Function
    End Module

End Namespace
