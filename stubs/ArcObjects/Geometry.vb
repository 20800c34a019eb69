' Stand-in for part of ESRI ArcObjects (see README.md): geometry.
' Declares only what the project's code calls, written from its callers. The shapes keep their own
' vertices and spatial reference; the topology work (overlay, simplify, buffer, relations,
' distances) is handed to NetTopologySuite.

Imports System.Runtime.InteropServices
Imports NG = NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Overlay
Imports NetTopologySuite.Operation.OverlayNG

Namespace Geometry

    ''' <summary>
    ''' Shape classes that keep their vertices as lists of NetTopologySuite coordinates, along with
    ''' a spatial reference and a known-simple flag, and answer the ArcObjects geometry interfaces
    ''' from them. A point holds one coordinate and an envelope four bounds. Multipoints and single
    ''' parts hold one list, and polylines and polygons hold a list of parts that Runs exposes in
    ''' order. The topological, relational and proximity operators first convert the shape through
    ''' GeometryBridge and check it against the spatial reference grid in GeometryOps. They then run
    ''' the NetTopologySuite step, turning its failures into COMException texts from GeoErr, and
    ''' build the result back into a shape, mostly through FromNtsAs. Nearest points, positions
    ''' along a line and ring areas are computed directly in LineMath.
    ''' </summary>
    Public Enum esriGeometryDimension
        esriGeometryNoDimension = -1
        esriGeometry0Dimension = 1
        esriGeometry1Dimension = 2
        esriGeometry2Dimension = 4
    End Enum

    ' The numbers end up in logs and in shape type fields.
    Public Enum esriGeometryType
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryAny = 7
        esriGeometryRing = 11
        esriGeometryLine = 13
        esriGeometryBag = 17
    End Enum

    Public Enum esriGeometryHitPartType
        esriGeometryPartBoundary = 4
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
        esriExtendTangents = 3
    End Enum

    Public Interface IGeometry
        Property SpatialReference As ISpatialReference
        ReadOnly Property IsEmpty As Boolean
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property Dimension As esriGeometryDimension
        ReadOnly Property Envelope As IEnvelope
        Sub SnapToSpatialReference()
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length As Double
        ReadOnly Property FromPoint As IPoint
        ReadOnly Property ToPoint As IPoint
        ReadOnly Property IsClosed As Boolean
        Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, _
                       ByVal asRatio As Boolean, ByVal outPoint As IPoint)
        Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, _
                                  ByVal asRatio As Boolean, ByVal outPoint As IPoint, _
                                  ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, _
                                  ByRef bRightSide As Boolean)
    End Interface

    Public Interface ISegment
        Inherits ICurve
    End Interface

    Public Interface IPath
        Inherits ICurve
    End Interface

    Public Interface IRing
        Inherits ICurve
        ReadOnly Property IsExterior As Boolean
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
        Sub Generalize(ByVal maxAllowableOffset As Double)
        Sub Weed(ByVal maxAllowableOffsetFactor As Double)
        Sub SplitAtPoint(ByVal splitPoint As IPoint, ByVal projectOnto As Boolean, ByVal createPart As Boolean, _
                         ByRef SplitHappened As Boolean, ByRef newPartIndex As Integer, ByRef newSegmentIndex As Integer)
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
        Sub Close()
    End Interface

    Public Interface IPolygon2
        Inherits IPolygon
        ReadOnly Property ExteriorRingCount As Integer
        Sub GetConnectedComponents(ByVal Count As Integer, ByVal connectedComponents() As IPolygon)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        ReadOnly Property XMin As Double
        ReadOnly Property YMin As Double
        ReadOnly Property XMax As Double
        ReadOnly Property YMax As Double
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        Property LowerLeft As IPoint
        ReadOnly Property UpperLeft As IPoint
        Property UpperRight As IPoint
        ReadOnly Property LowerRight As IPoint
        Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
    End Interface

    Public Interface IArea
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IPoint
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub AddPointCollection(ByVal newPoints As IPointCollection)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal i As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub AddGeometries(ByVal Count As Integer, ByRef newGeometries As IGeometry)
        Sub RemoveGeometries(ByVal index As Integer, ByVal Count As Integer)
    End Interface

    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount As Integer
        ReadOnly Property Segment(ByVal i As Integer) As ISegment
        Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IEnumGeometry
        Function [Next]() As IGeometry
        Sub Reset()
    End Interface

    Public Interface ITopologicalOperator
        ReadOnly Property IsKnownSimple As Boolean
        ReadOnly Property Boundary As IGeometry
        Function Buffer(ByVal distance As Double) As IGeometry
        Sub ConstructUnion(ByVal geometries As IEnumGeometry)
        Function ConvexHull() As IGeometry
        Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry)
        Function Difference(ByVal other As IGeometry) As IGeometry
        Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry
        Sub Simplify()
        Function SymmetricDifference(ByVal other As IGeometry) As IGeometry
        Function Union(ByVal other As IGeometry) As IGeometry
    End Interface

    ' The code sets IsKnownSimple through this interface, so here it is writable.
    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
        Shadows Property IsKnownSimple As Boolean
        ReadOnly Property IsSimple As Boolean
    End Interface

    Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
        Function Crosses(ByVal other As IGeometry) As Boolean
        Function Disjoint(ByVal other As IGeometry) As Boolean
        Shadows Function Equals(ByVal other As IGeometry) As Boolean
        Function Overlaps(ByVal other As IGeometry) As Boolean
        Function Touches(ByVal other As IGeometry) As Boolean
        Function Within(ByVal other As IGeometry) As Boolean
    End Interface

    Public Interface IProximityOperator
        Function ReturnDistance(ByVal other As IGeometry) As Double
    End Interface

    Public Interface IHitTest
        Function HitTest(ByVal QueryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, _
                         ByVal hitPoint As IPoint, ByRef hitDistance As Double, ByRef hitPartIndex As Integer, _
                         ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean
    End Interface

    Public Interface ITransform2D
        Sub Rotate(ByVal Origin As IPoint, ByVal rotationAngle As Double)
    End Interface

    Public Interface IZAware
        Property ZAware As Boolean
    End Interface

    ''' <summary>
    ''' What every shape shares: its spatial reference, the known-simple flag, cloning, and the
    ''' relational, topological and proximity operators, all run over NetTopologySuite.
    ''' </summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry, esriSystem.IClone, IRelationalOperator, ITopologicalOperator2, IProximityOperator, IZAware

        Protected m_sr As ISpatialReference
        Protected m_knownSimple As Boolean

        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        ''' <summary>This shape as a NetTopologySuite geometry.</summary>
        Friend MustOverride Function ToNtsGeometry() As NG.Geometry
        ''' <summary>Every vertex, live, for snapping and projecting.</summary>
        Friend MustOverride Function Coordinates() As IEnumerable(Of NG.Coordinate)
        ''' <summary>On a fresh memberwise clone: swaps the lists it shares with the original for copies.</summary>
        Protected Overridable Sub CopyVertices()
        End Sub
        ''' <summary>Takes over the shape of a NetTopologySuite result (Simplify, ConstructUnion).</summary>
        Friend Overridable Sub SetFromNts(ByVal g As NG.Geometry)
            Throw New COMException(GeoErr.Unknown)
        End Sub

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return m_sr
            End Get
            Set(ByVal value As ISpatialReference)
                m_sr = value
            End Set
        End Property

        Public ReadOnly Property Dimension As esriGeometryDimension Implements IGeometry.Dimension
            Get
                Select Case GeometryType
                    Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                        Return esriGeometryDimension.esriGeometry0Dimension
                    Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryEnvelope
                        Return esriGeometryDimension.esriGeometry2Dimension
                    Case esriGeometryType.esriGeometryBag
                        Return esriGeometryDimension.esriGeometryNoDimension
                    Case Else
                        Return esriGeometryDimension.esriGeometry1Dimension
                End Select
            End Get
        End Property

        Public Overridable ReadOnly Property EnvelopeOf As IEnvelope Implements IGeometry.Envelope
            Get
                Dim env As New Envelope
                env.SpatialReference = m_sr
                For Each c As NG.Coordinate In Coordinates()
                    env.Expand(c.X, c.Y)
                Next
                Return env
            End Get
        End Property

        ''' <summary>Rounds every vertex to the grid of the spatial reference (false origin and units).</summary>
        Public Sub SnapToSpatialReference() Implements IGeometry.SnapToSpatialReference
            Dim x0, y0, units As Double
            units = SrGrid.Units(m_sr, x0, y0)
            If units <= 0 Then Exit Sub
            For Each c As NG.Coordinate In Coordinates()
                c.X = x0 + Math.Round((c.X - x0) * units) / units
                c.Y = y0 + Math.Round((c.Y - y0) * units) / units
            Next
        End Sub

        ''' <summary>Moves the vertices from the current spatial reference into the new one.</summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            If newReferenceSystem Is Nothing Then Exit Sub
            If Not m_sr Is Nothing AndAlso Not m_sr Is newReferenceSystem Then
                SpatialReferenceBridge.TransformCoordinates(m_sr, newReferenceSystem, Coordinates())
            End If
            m_sr = newReferenceSystem
        End Sub

        Public Function Clone() As esriSystem.IClone Implements esriSystem.IClone.Clone
            Dim g As GeometryBase = CType(MemberwiseClone(), GeometryBase)
            g.CopyVertices()
            Return g
        End Function

        ''' <summary>
        ''' In this stub ZAware is only a stored flag: vertices are created from X and Y alone, so
        ''' no Z values are kept, unlike ArcObjects, where a z-aware geometry carries a Z for each
        ''' vertex.
        ''' </summary>
        Public Property ZAware As Boolean Implements IZAware.ZAware

        ' ---- topological operator ----

        Public ReadOnly Property IsKnownSimple As Boolean Implements ITopologicalOperator.IsKnownSimple
            Get
                Return m_knownSimple
            End Get
        End Property

        Public Property IsKnownSimple2 As Boolean Implements ITopologicalOperator2.IsKnownSimple
            Get
                Return m_knownSimple
            End Get
            Set(ByVal value As Boolean)
                m_knownSimple = value
            End Set
        End Property

        Public ReadOnly Property IsSimple As Boolean Implements ITopologicalOperator2.IsSimple
            Get
                Dim g As NG.Geometry = ToNtsGeometry()
                If TypeOf g Is NG.IPolygonal Then Return g.IsValid
                Return g.IsSimple
            End Get
        End Property

        Public Overridable Sub Simplify() Implements ITopologicalOperator.Simplify
            m_knownSimple = True
        End Sub

        Public ReadOnly Property Boundary As IGeometry Implements ITopologicalOperator.Boundary
            Get
                Return GeometryBridge.FromNts(GeometryOps.Operand(Me).Boundary, m_sr)
            End Get
        End Property

        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Dim g As NG.Geometry = GeometryOps.Run(Function() GeometryOps.Operand(Me).Buffer(distance))
            Return GeometryBridge.FromNtsAs(g, esriGeometryDimension.esriGeometry2Dimension, m_sr)
        End Function

        Public Sub ConstructUnion(ByVal geometries As IEnumGeometry) Implements ITopologicalOperator.ConstructUnion
            Dim parts As New List(Of NG.Geometry)
            geometries.Reset()
            Dim g As IGeometry = geometries.Next()
            Do While Not g Is Nothing
                If Not g.IsEmpty Then parts.Add(GeometryOps.Operand(g, Me))
                g = geometries.Next()
            Loop
            If parts.Count = 0 Then Exit Sub
            Dim u As NG.Geometry = GeometryOps.Run(Function() NetTopologySuite.Operation.Union.UnaryUnionOp.Union(parts))
            SetFromNts(u)
            m_knownSimple = True
        End Sub

        ''' <summary>The hull of a straight line or a single point is not an area, so it comes back as an empty polygon.</summary>
        Public Function ConvexHull() As IGeometry Implements ITopologicalOperator.ConvexHull
            Dim h As NG.Geometry = GeometryOps.Run(Function() GeometryOps.Operand(Me).ConvexHull())
            If TypeOf h Is NG.Polygon Then Return GeometryBridge.FromNts(h, m_sr)
            Dim p As New Polygon
            p.SpatialReference = m_sr
            Return p
        End Function

        Public Sub Cut(ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry) Implements ITopologicalOperator.Cut
            GeometryOps.Cut(Me, cutter, leftGeom, rightGeom)
        End Sub

        Public Function Difference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Difference
            Return GeometryOps.Overlay(Me, other, SpatialFunction.Difference, Dimension)
        End Function

        ''' <summary>Always a geometry of the asked dimension, empty where the shapes do not share one.</summary>
        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Return GeometryOps.Intersect(Me, other, resultDimension)
        End Function

        Public Function SymmetricDifference(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.SymmetricDifference
            Return GeometryOps.Overlay(Me, other, SpatialFunction.SymDifference, Dimension)
        End Function

        Public Function Union(ByVal other As IGeometry) As IGeometry Implements ITopologicalOperator.Union
            Return GeometryOps.Overlay(Me, other, SpatialFunction.Union, Dimension)
        End Function

        ' ---- relational operator (a point counts as touching within the XY tolerance) ----

        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return GeometryOps.Relate(Me, other, "CONTAINS")
        End Function

        Public Function Crosses(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Crosses
            Return GeometryOps.Relate(Me, other, "CROSSES")
        End Function

        Public Function Disjoint(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return GeometryOps.Relate(Me, other, "DISJOINT")
        End Function

        Public Function RelEquals(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Equals
            Return GeometryOps.Relate(Me, other, "EQUALS")
        End Function

        Public Function Overlaps(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Overlaps
            Return GeometryOps.Relate(Me, other, "OVERLAPS")
        End Function

        Public Function Touches(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Touches
            Return GeometryOps.Relate(Me, other, "TOUCHES")
        End Function

        Public Function Within(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Within
            Return GeometryOps.Relate(Me, other, "WITHIN")
        End Function

        Public Function ReturnDistance(ByVal other As IGeometry) As Double Implements IProximityOperator.ReturnDistance
            Return GeometryOps.Run(Function() GeometryOps.Operand(Me).Distance(GeometryOps.Operand(other, Me)))
        End Function
    End Class

    ''' <summary>The texts of the geometry errors, as the code compares them.</summary>
    Friend Module GeoErr
        Public Const NonSimple As String = "The operation cannot be performed on a non-simple geometry."
        Public Const Internal As String = "An internal error has occurred in the geometry system."
        Public Const Unknown As String = "An unknown error has occurred in the geometry system."
    End Module

    Public Class Point
        Inherits GeometryBase
        Implements IPoint

        Friend m_c As New NG.Coordinate(Double.NaN, Double.NaN)

        Public Property X As Double Implements IPoint.X
            Get
                Return m_c.X
            End Get
            Set(ByVal value As Double)
                m_c.X = value
            End Set
        End Property

        Public Property Y As Double Implements IPoint.Y
            Get
                Return m_c.Y
            End Get
            Set(ByVal value As Double)
                m_c.Y = value
            End Set
        End Property

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(m_c.X) OrElse Double.IsNaN(m_c.Y)
            End Get
        End Property

        Friend Overrides Function ToNtsGeometry() As NG.Geometry
            If IsEmpty Then Return GeometryBridge.Factory.CreatePoint()
            Return GeometryBridge.Factory.CreatePoint(New NG.Coordinate(m_c.X, m_c.Y))
        End Function

        Friend Overrides Function Coordinates() As IEnumerable(Of NG.Coordinate)
            If IsEmpty Then Return New NG.Coordinate() {}
            Return New NG.Coordinate() {m_c}
        End Function

        Protected Overrides Sub CopyVertices()
            m_c = New NG.Coordinate(m_c.X, m_c.Y)
        End Sub

        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            If g.IsEmpty Then
                m_c = New NG.Coordinate(Double.NaN, Double.NaN)
            ElseIf g.NumPoints = 1 Then
                m_c = New NG.Coordinate(g.Coordinate.X, g.Coordinate.Y)
            Else
                Throw New COMException(GeoErr.Unknown)
            End If
        End Sub
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    ''' <summary>
    ''' Shapes made of runs of vertices (multipoints, paths, rings, polylines, polygons): their
    ''' point collection, over all runs in order; added points go to the last run.
    ''' </summary>
    Public MustInherit Class VertexBase
        Inherits GeometryBase
        Implements IPointCollection

        ''' <summary>The live vertex runs in order, one per part.</summary>
        Friend MustOverride Function Runs() As List(Of List(Of NG.Coordinate))
        ''' <summary>The run that added points go to.</summary>
        Friend MustOverride Function LastRun() As List(Of NG.Coordinate)

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Runs().All(Function(r) r.Count = 0)
            End Get
        End Property

        Friend Overrides Function Coordinates() As IEnumerable(Of NG.Coordinate)
            Return Runs().SelectMany(Function(r) r)
        End Function

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Runs().Sum(Function(r) r.Count)
            End Get
        End Property

        Public ReadOnly Property PointAt(ByVal i As Integer) As IPoint Implements IPointCollection.Point
            Get
                For Each r As List(Of NG.Coordinate) In Runs()
                    If i < r.Count Then Return GeometryBridge.MakePoint(r(i), m_sr)
                    i -= r.Count
                Next
                Throw New ArgumentOutOfRangeException("i")
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored in this stub, and the point always goes to
        ''' the end of the last run, unlike ArcObjects, which inserts it at the position those
        ''' arguments give.
        ''' </summary>
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            LastRun().Add(New NG.Coordinate(inPoint.X, inPoint.Y))
            m_knownSimple = False
        End Sub

        Public Sub AddPointCollection(ByVal newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            For i As Integer = 0 To newPoints.PointCount - 1
                AddPoint(newPoints.Point(i))
            Next
        End Sub
    End Class

    Public Class Multipoint
        Inherits VertexBase
        Implements IMultipoint, IGeometryCollection

        Friend m_pts As New List(Of NG.Coordinate)

        Friend Overrides Function Runs() As List(Of List(Of NG.Coordinate))
            Return New List(Of List(Of NG.Coordinate)) From {m_pts}
        End Function

        Friend Overrides Function LastRun() As List(Of NG.Coordinate)
            Return m_pts
        End Function

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property

        Friend Overrides Function ToNtsGeometry() As NG.Geometry
            Return GeometryBridge.Factory.CreateMultiPointFromCoords(LineMath.CopyRun(m_pts).ToArray())
        End Function

        Protected Overrides Sub CopyVertices()
            m_pts = LineMath.CopyRun(m_pts)
        End Sub

        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            m_pts = LineMath.CopyRun(g.Coordinates)
        End Sub

        Public Overrides Sub Simplify()
            ' Repeated points are dropped.
            Dim seen As New HashSet(Of String)
            m_pts = m_pts.Where(Function(c) seen.Add(c.X.ToString("R") & " " & c.Y.ToString("R"))).ToList()
            m_knownSimple = True
        End Sub

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_pts.Count
            End Get
        End Property

        Public ReadOnly Property GeometryAt(ByVal i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return PointAt(i)
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored here, so points are always appended, unlike
        ''' ArcObjects, which can insert at a given index.
        ''' </summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            If TypeOf inGeometry Is IPoint Then
                AddPoint(CType(inGeometry, IPoint))
            Else
                AddPointCollection(CType(inGeometry, IPointCollection))
            End If
        End Sub

        ''' <summary>
        ''' Count is ignored in this stub and only the single geometry passed is added, unlike
        ''' ArcObjects, which reads Count geometries from an array starting at newGeometries.
        ''' </summary>
        Public Sub AddGeometries(ByVal Count As Integer, ByRef newGeometries As IGeometry) Implements IGeometryCollection.AddGeometries
            AddGeometry(newGeometries)
        End Sub

        Public Sub RemoveGeometries(ByVal index As Integer, ByVal Count As Integer) Implements IGeometryCollection.RemoveGeometries
            m_pts.RemoveRange(index, Count)
        End Sub
    End Class

    ''' <summary>Paths, rings, lines, polylines and polygons: the curve and its segments, over the vertex runs.</summary>
    Public MustInherit Class CurveBase
        Inherits VertexBase
        Implements ICurve, ISegmentCollection

        ''' <summary>The run a segment that does not join the last vertex goes to: a single run carries on.</summary>
        Friend Overridable Function StartRun() As List(Of NG.Coordinate)
            Return LastRun()
        End Function

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return Runs().Sum(Function(r) LineMath.RunLength(r))
            End Get
        End Property

        Public ReadOnly Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return GeometryBridge.MakePoint(Coordinates().FirstOrDefault(), m_sr)
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return GeometryBridge.MakePoint(Coordinates().LastOrDefault(), m_sr)
            End Get
        End Property

        ''' <summary>Every run closed (more than two vertices, the last on the first).</summary>
        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Dim rs As List(Of List(Of NG.Coordinate)) = Runs()
                Return rs.Count > 0 AndAlso rs.All(Function(r) r.Count > 2 AndAlso r(0).Equals2D(r(r.Count - 1)))
            End Get
        End Property

        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal distanceAlongCurve As Double, _
                              ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            Dim c As NG.Coordinate = LineMath.PointAlong(Runs(), If(asRatio, distanceAlongCurve * Length, distanceAlongCurve), _
                                                         extension = esriSegmentExtension.esriExtendTangents)
            PutPoint(outPoint, c)
        End Sub

        ''' <summary>
        ''' The extension argument is ignored in this stub: the nearest point is searched only on
        ''' the existing segments, unlike ArcObjects, which can extend the curve's ends for this
        ''' query.
        ''' </summary>
        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, _
                                         ByVal asRatio As Boolean, ByVal outPoint As IPoint, _
                                         ByRef distanceAlongCurve As Double, ByRef distanceFromCurve As Double, _
                                         ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            Dim hit As LineMath.Nearest = LineMath.NearestOn(Runs(), New NG.Coordinate(inPoint.X, inPoint.Y))
            If hit Is Nothing Then Throw New COMException(GeoErr.Unknown)
            PutPoint(outPoint, hit.Point)
            distanceAlongCurve = If(asRatio AndAlso Length > 0, hit.Along / Length, hit.Along)
            distanceFromCurve = hit.Distance
            bRightSide = hit.RightSide
        End Sub

        ''' <summary>Writes a found point into the caller's point, which the caller must have created.</summary>
        Protected Sub PutPoint(ByVal target As IPoint, ByVal c As NG.Coordinate)
            If target Is Nothing Then Throw New ArgumentNullException("outPoint")
            target.X = c.X
            target.Y = c.Y
            target.SpatialReference = m_sr
        End Sub

        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return Runs().Sum(Function(r) Math.Max(0, r.Count - 1))
            End Get
        End Property

        Public ReadOnly Property Segment(ByVal i As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                For Each r As List(Of NG.Coordinate) In Runs()
                    Dim n As Integer = Math.Max(0, r.Count - 1)
                    If i < n Then Return LineClass.Between(r(i), r(i + 1), m_sr)
                    i -= n
                Next
                Throw New ArgumentOutOfRangeException("i")
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored in this stub: the segment is always joined
        ''' to, or started after, the last run, unlike ArcObjects, which can insert it at a given
        ''' index.
        ''' </summary>
        Public Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements ISegmentCollection.AddSegment
            Dim f As IPoint = inSegment.FromPoint
            Dim t As IPoint = inSegment.ToPoint
            Dim pts As List(Of NG.Coordinate) = LastRun()
            If pts.Count = 0 OrElse pts(pts.Count - 1).X <> f.X OrElse pts(pts.Count - 1).Y <> f.Y Then
                If pts.Count > 0 Then pts = StartRun()
                pts.Add(New NG.Coordinate(f.X, f.Y))
            End If
            pts.Add(New NG.Coordinate(t.X, t.Y))
            m_knownSimple = False
        End Sub
    End Class

    ''' <summary>One run of vertices: a Path, a Ring, or a two-point Line segment.</summary>
    Public MustInherit Class PartBase
        Inherits CurveBase

        Friend m_pts As New List(Of NG.Coordinate)

        Friend Overrides Function Runs() As List(Of List(Of NG.Coordinate))
            Return New List(Of List(Of NG.Coordinate)) From {m_pts}
        End Function

        Friend Overrides Function LastRun() As List(Of NG.Coordinate)
            Return m_pts
        End Function

        Friend Overrides Function ToNtsGeometry() As NG.Geometry
            Return GeometryBridge.MakeLine(m_pts)
        End Function

        Protected Overrides Sub CopyVertices()
            m_pts = LineMath.CopyRun(m_pts)
        End Sub
    End Class

    Public Class PathClass
        Inherits PartBase
        Implements IPath

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPath
            End Get
        End Property
    End Class

    Public Class Ring
        Inherits PartBase
        Implements IRing

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryRing
            End Get
        End Property

        ''' <summary>Exterior rings run clockwise.</summary>
        Public ReadOnly Property IsExterior As Boolean Implements IRing.IsExterior
            Get
                Return LineMath.SignedArea(m_pts) < 0
            End Get
        End Property
    End Class

    Public Class LineClass
        Inherits PartBase
        Implements ISegment

        Friend Shared Function Between(ByVal a As NG.Coordinate, ByVal b As NG.Coordinate, ByVal sr As ISpatialReference) As LineClass
            Dim l As New LineClass
            l.m_pts.Add(New NG.Coordinate(a.X, a.Y))
            l.m_pts.Add(New NG.Coordinate(b.X, b.Y))
            l.m_sr = sr
            Return l
        End Function

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryLine
            End Get
        End Property
    End Class

    ''' <summary>Polylines and polygons: a list of live parts (paths or rings).</summary>
    Public MustInherit Class PolycurveBase
        Inherits CurveBase
        Implements IPolycurve, IGeometryCollection, IHitTest

        Friend m_parts As New List(Of PartBase)

        Friend MustOverride Function NewPart() As PartBase

        Friend Overrides Function Runs() As List(Of List(Of NG.Coordinate))
            Return m_parts.Select(Function(p) p.m_pts).ToList()
        End Function

        Friend Overrides Function LastRun() As List(Of NG.Coordinate)
            If m_parts.Count = 0 Then Return StartRun()
            Return m_parts(m_parts.Count - 1).m_pts
        End Function

        ''' <summary>A new, empty last part.</summary>
        Friend Overrides Function StartRun() As List(Of NG.Coordinate)
            AddRun(New NG.Coordinate() {})
            Return m_parts(m_parts.Count - 1).m_pts
        End Function

        Protected Overrides Sub CopyVertices()
            m_parts = m_parts.Select(Function(p) CType(p.Clone(), PartBase)).ToList()
        End Sub

        ''' <summary>Adds a part of the right kind holding a copy of the given vertices, last or at the index.</summary>
        Friend Sub AddRun(ByVal pts As IEnumerable(Of NG.Coordinate), Optional ByVal index As Integer = -1)
            Dim p As PartBase = NewPart()
            p.m_pts = LineMath.CopyRun(pts)
            p.SpatialReference = m_sr
            m_parts.Insert(If(index < 0, m_parts.Count, index), p)
        End Sub

        ' ---- IPolycurve ----

        Public Sub Generalize(ByVal maxAllowableOffset As Double) Implements IPolycurve.Generalize
            For Each p As PartBase In m_parts
                If p.m_pts.Count > 2 Then
                    p.m_pts = NetTopologySuite.Simplify.DouglasPeuckerLineSimplifier.Simplify(p.m_pts.ToArray(), maxAllowableOffset).ToList()
                End If
            Next
            m_knownSimple = False
        End Sub

        ''' <summary>Generalizes with the factor times the XY tolerance of the spatial reference.</summary>
        Public Sub Weed(ByVal maxAllowableOffsetFactor As Double) Implements IPolycurve.Weed
            Generalize(maxAllowableOffsetFactor * SrGrid.Tolerance(m_sr))
        End Sub

        Public Sub SplitAtPoint(ByVal splitPoint As IPoint, ByVal projectOnto As Boolean, ByVal createPart As Boolean, _
                                ByRef SplitHappened As Boolean, ByRef newPartIndex As Integer, ByRef newSegmentIndex As Integer) Implements IPolycurve.SplitAtPoint
            SplitHappened = False
            Dim hit As LineMath.Nearest = LineMath.NearestOn(Runs(), New NG.Coordinate(splitPoint.X, splitPoint.Y))
            If hit Is Nothing Then Exit Sub
            If Not projectOnto AndAlso hit.Distance > SrGrid.Tolerance(m_sr) Then Exit Sub
            Dim pts As List(Of NG.Coordinate) = m_parts(hit.Part).m_pts
            Dim c As NG.Coordinate = If(projectOnto, hit.Point, New NG.Coordinate(splitPoint.X, splitPoint.Y))
            Dim idx As Integer = hit.Segment + 1
            If pts(hit.Segment).Equals2D(c) Then
                idx = hit.Segment
            ElseIf pts(hit.Segment + 1).Equals2D(c) Then
                idx = hit.Segment + 1
            Else
                pts.Insert(idx, c)
                SplitHappened = True
            End If
            newPartIndex = hit.Part
            newSegmentIndex = idx
            If createPart AndAlso idx > 0 AndAlso idx < pts.Count - 1 Then
                AddRun(pts.Skip(idx), hit.Part + 1)
                pts.RemoveRange(idx + 1, pts.Count - idx - 1)
                newPartIndex = hit.Part + 1
                newSegmentIndex = 0
                SplitHappened = True
            End If
            m_knownSimple = False
        End Sub

        ' ---- IGeometryCollection: the parts themselves ----

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_parts.Count
            End Get
        End Property

        Public ReadOnly Property GeometryAt(ByVal i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                m_parts(i).SpatialReference = m_sr
                Return m_parts(i)
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored here, so new parts always go at the end,
        ''' unlike ArcObjects, which can insert at a given index.
        ''' </summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            If TypeOf inGeometry Is CurveBase Then
                For Each run As List(Of NG.Coordinate) In CType(inGeometry, CurveBase).Runs()
                    AddRun(run)
                Next
            Else
                Throw New COMException(GeoErr.Unknown)
            End If
            m_knownSimple = False
        End Sub

        ''' <summary>
        ''' As with the multipoint, Count is ignored and only the one geometry passed is added,
        ''' where ArcObjects reads Count geometries from an array.
        ''' </summary>
        Public Sub AddGeometries(ByVal Count As Integer, ByRef newGeometries As IGeometry) Implements IGeometryCollection.AddGeometries
            AddGeometry(newGeometries)
        End Sub

        Public Sub RemoveGeometries(ByVal index As Integer, ByVal Count As Integer) Implements IGeometryCollection.RemoveGeometries
            m_parts.RemoveRange(index, Count)
        End Sub

        ''' <summary>Finds the nearest point of the boundary; a negative search radius sets no limit.</summary>
        Public Function HitTest(ByVal QueryPoint As IPoint, ByVal searchRadius As Double, ByVal geometryPart As esriGeometryHitPartType, _
                                ByVal hitPoint As IPoint, ByRef hitDistance As Double, ByRef hitPartIndex As Integer, _
                                ByRef hitSegmentIndex As Integer, ByRef bRightSide As Boolean) As Boolean Implements IHitTest.HitTest
            ' The geometryPart argument is ignored in this stub, and the search always runs over
            ' the segments (the boundary), unlike ArcObjects, which also tests vertices, midpoints
            ' or other parts depending on it.
            Dim hit As LineMath.Nearest = LineMath.NearestOn(Runs(), New NG.Coordinate(QueryPoint.X, QueryPoint.Y))
            If hit Is Nothing Then Return False
            If searchRadius >= 0 AndAlso hit.Distance > searchRadius Then Return False
            PutPoint(hitPoint, hit.Point)
            hitDistance = hit.Distance
            hitPartIndex = hit.Part
            hitSegmentIndex = hit.Segment
            bRightSide = hit.RightSide
            Return True
        End Function
    End Class

    Public Class Polyline
        Inherits PolycurveBase
        Implements IPolyline

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property

        Friend Overrides Function NewPart() As PartBase
            Return New PathClass
        End Function

        Friend Overrides Function ToNtsGeometry() As NG.Geometry
            Dim lines As NG.LineString() = m_parts.Where(Function(p) p.m_pts.Count > 1).Select(Function(p) GeometryBridge.MakeLine(p.m_pts)).ToArray()
            Return GeometryBridge.Factory.CreateMultiLineString(lines)
        End Function

        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            m_parts.Clear()
            For i As Integer = 0 To g.NumGeometries - 1
                Dim part As NG.Geometry = g.GetGeometryN(i)
                If TypeOf part Is NG.LineString AndAlso Not part.IsEmpty Then AddRun(part.Coordinates)
            Next
        End Sub

        ''' <summary>
        ''' Drops zero-length segments and parts; a line that crosses or overlaps itself is split
        ''' where it does, and overlapping pieces are kept once.
        ''' </summary>
        Public Overrides Sub Simplify()
            GeometryOps.GridCheck(Me, m_sr)
            For Each p As PartBase In m_parts
                p.m_pts = LineMath.WithoutRepeats(p.m_pts)
            Next
            m_parts.RemoveAll(Function(p) p.m_pts.Count < 2)
            Dim g As NG.Geometry = ToNtsGeometry()
            If Not g.IsEmpty AndAlso Not g.IsSimple Then
                Dim noded As NG.Geometry = GeometryOps.Run(Function() NetTopologySuite.Operation.Union.UnaryUnionOp.Union(g))
                Dim merger As New NetTopologySuite.Operation.Linemerge.LineMerger
                merger.Add(noded)
                SetFromNts(GeometryBridge.Factory.BuildGeometry(merger.GetMergedLineStrings()))
            End If
            m_knownSimple = True
        End Sub
    End Class

    Public Class Polygon
        Inherits PolycurveBase
        Implements IPolygon2, IArea

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Friend Overrides Function NewPart() As PartBase
            Return New Ring
        End Function

        Friend Overrides Function ToNtsGeometry() As NG.Geometry
            Return GeometryBridge.RingsToNts(m_parts.Select(Function(p) p.m_pts))
        End Function

        ''' <summary>Takes the polygons of a result: each exterior ring clockwise, followed by its holes counter-clockwise.</summary>
        Friend Overrides Sub SetFromNts(ByVal g As NG.Geometry)
            m_parts.Clear()
            For i As Integer = 0 To g.NumGeometries - 1
                Dim poly As NG.Polygon = TryCast(g.GetGeometryN(i), NG.Polygon)
                If poly Is Nothing OrElse poly.IsEmpty Then Continue For
                AddRun(LineMath.Oriented(poly.ExteriorRing.Coordinates, True))
                For Each hole As NG.LineString In poly.InteriorRings
                    AddRun(LineMath.Oriented(hole.Coordinates, False))
                Next
            Next
        End Sub

        Public Sub Close() Implements IPolygon.Close
            For Each p As PartBase In m_parts
                If p.m_pts.Count > 1 AndAlso Not p.m_pts(0).Equals2D(p.m_pts(p.m_pts.Count - 1)) Then
                    p.m_pts.Add(New NG.Coordinate(p.m_pts(0).X, p.m_pts(0).Y))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Makes the polygon valid: rings closed and oriented, self-crossings and overlapping
        ''' rings resolved, zero-area rings removed.
        ''' </summary>
        Public Overrides Sub Simplify()
            GeometryOps.GridCheck(Me, m_sr)
            Dim g As NG.Geometry = ToNtsGeometry()
            If Not g.IsValid Then g = GeometryOps.Run(Function() NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(g))
            SetFromNts(g)
            m_knownSimple = True
        End Sub

        ''' <summary>Exterior rings count positive and holes negative.</summary>
        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return -m_parts.Sum(Function(p) LineMath.SignedArea(p.m_pts))
            End Get
        End Property

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return GeometryBridge.MakePoint(GeometryOps.Operand(Me).Centroid.Coordinate, m_sr)
            End Get
        End Property

        Public ReadOnly Property ExteriorRingCount As Integer Implements IPolygon2.ExteriorRingCount
            Get
                Return m_parts.Where(Function(p) CType(p, Ring).IsExterior).Count()
            End Get
        End Property

        ''' <summary>One polygon per exterior ring, holding its holes, into the first Count slots.</summary>
        Public Sub GetConnectedComponents(ByVal Count As Integer, ByVal connectedComponents() As IPolygon) Implements IPolygon2.GetConnectedComponents
            Dim g As NG.Geometry = GeometryOps.Operand(Me)
            For i As Integer = 0 To Math.Min(Count, Math.Min(g.NumGeometries, connectedComponents.Length)) - 1
                connectedComponents(i) = CType(GeometryBridge.FromNtsAs(g.GetGeometryN(i), esriGeometryDimension.esriGeometry2Dimension, m_sr), IPolygon)
            Next
        End Sub
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope, IArea

        Public Property XMin As Double = Double.NaN Implements IEnvelope.XMin
        Public Property YMin As Double = Double.NaN Implements IEnvelope.YMin
        Public Property XMax As Double = Double.NaN Implements IEnvelope.XMax
        Public Property YMax As Double = Double.NaN Implements IEnvelope.YMax

        Friend Sub Expand(ByVal x As Double, ByVal y As Double)
            If IsEmpty Then
                PutCoords(x, y, x, y)
            Else
                PutCoords(Math.Min(XMin, x), Math.Min(YMin, y), Math.Max(XMax, x), Math.Max(YMax, y))
            End If
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(XMin) OrElse Double.IsNaN(YMin) OrElse Double.IsNaN(XMax) OrElse Double.IsNaN(YMax)
            End Get
        End Property

        Friend Overrides Function ToNtsGeometry() As NG.Geometry
            If IsEmpty Then Return GeometryBridge.Factory.CreatePolygon()
            Return GeometryBridge.Factory.ToGeometry(New NG.Envelope(XMin, XMax, YMin, YMax))
        End Function

        ''' <summary>The two corners as live coordinates: what snapping and projecting do to them is written back at the end.</summary>
        Friend Overrides Iterator Function Coordinates() As IEnumerable(Of NG.Coordinate)
            If IsEmpty Then Return
            Dim ll As New NG.Coordinate(XMin, YMin)
            Dim ur As New NG.Coordinate(XMax, YMax)
            Yield ll
            Yield ur
            PutCoords(ll.X, ll.Y, ur.X, ur.Y)
        End Function

        Public Overrides ReadOnly Property EnvelopeOf As IEnvelope
            Get
                Return CType(Clone(), IEnvelope)
            End Get
        End Property

        Public ReadOnly Property Width As Double Implements IEnvelope.Width
            Get
                If IsEmpty Then Return 0
                Return XMax - XMin
            End Get
        End Property

        Public ReadOnly Property Height As Double Implements IEnvelope.Height
            Get
                If IsEmpty Then Return 0
                Return YMax - YMin
            End Get
        End Property

        Private Function Corner(ByVal x As Double, ByVal y As Double) As IPoint
            Return GeometryBridge.MakePoint(New NG.Coordinate(x, y), m_sr)
        End Function

        Public Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
            Get
                Return Corner(XMin, YMin)
            End Get
            Set(ByVal value As IPoint)
                XMin = value.X : YMin = value.Y
            End Set
        End Property

        Public ReadOnly Property UpperLeft As IPoint Implements IEnvelope.UpperLeft
            Get
                Return Corner(XMin, YMax)
            End Get
        End Property

        Public Property UpperRight As IPoint Implements IEnvelope.UpperRight
            Get
                Return Corner(XMax, YMax)
            End Get
            Set(ByVal value As IPoint)
                XMax = value.X : YMax = value.Y
            End Set
        End Property

        Public ReadOnly Property LowerRight As IPoint Implements IEnvelope.LowerRight
            Get
                Return Corner(XMax, YMin)
            End Get
        End Property

        Public Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double) Implements IEnvelope.PutCoords
            Me.XMin = Math.Min(XMin, XMax) : Me.XMax = Math.Max(XMin, XMax)
            Me.YMin = Math.Min(YMin, YMax) : Me.YMax = Math.Max(YMin, YMax)
        End Sub

        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return Width * Height
            End Get
        End Property

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return Corner((XMin + XMax) / 2, (YMin + YMax) / 2)
            End Get
        End Property
    End Class

    Public Class EnvelopeClass
        Inherits Envelope
    End Class

    Public Class GeometryBag
        Inherits GeometryBase
        Implements IGeometryCollection, IEnumGeometry

        Private m_items As New List(Of IGeometry)
        Private m_next As Integer

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryBag
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return m_items.All(Function(g) g.IsEmpty)
            End Get
        End Property

        Friend Overrides Function ToNtsGeometry() As NG.Geometry
            Return GeometryBridge.Factory.CreateGeometryCollection(m_items.Select(Function(g) GeometryBridge.ToNts(g)).ToArray())
        End Function

        Friend Overrides Function Coordinates() As IEnumerable(Of NG.Coordinate)
            Return m_items.OfType(Of GeometryBase)().SelectMany(Function(g) g.Coordinates())
        End Function

        Protected Overrides Sub CopyVertices()
            m_items = m_items.Select(Function(g) CType(CType(g, esriSystem.IClone).Clone(), IGeometry)).ToList()
            m_next = 0
        End Sub

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_items.Count
            End Get
        End Property

        Public ReadOnly Property GeometryAt(ByVal i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return m_items(i)
            End Get
        End Property

        ''' <summary>
        ''' The before and after arguments are ignored in this stub, and the geometry always goes to
        ''' the end of the bag.
        ''' </summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            m_items.Add(inGeometry)
        End Sub

        ''' <summary>
        ''' Count is ignored in this stub and only the single geometry passed is added, unlike
        ''' ArcObjects, which takes Count geometries from an array.
        ''' </summary>
        Public Sub AddGeometries(ByVal Count As Integer, ByRef newGeometries As IGeometry) Implements IGeometryCollection.AddGeometries
            m_items.Add(newGeometries)
        End Sub

        Public Sub RemoveGeometries(ByVal index As Integer, ByVal Count As Integer) Implements IGeometryCollection.RemoveGeometries
            m_items.RemoveRange(index, Count)
        End Sub

        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            If m_next >= m_items.Count Then Return Nothing
            m_next += 1
            Return m_items(m_next - 1)
        End Function

        Public Sub Reset() Implements IEnumGeometry.Reset
            m_next = 0
        End Sub
    End Class

End Namespace

Namespace esriSystem

    Public Interface IClone
        Function Clone() As IClone
    End Interface

End Namespace
Namespace Geometry

    ''' <summary>
    ''' Converts between the stand-in geometries and NetTopologySuite geometries; the other
    ''' stand-in files (shapefiles, layers, tools) go through it.
    ''' </summary>
    Public Module GeometryBridge
        Friend ReadOnly Factory As New NG.GeometryFactory()

        Public Function ToNts(ByVal pGeometry As IGeometry) As NG.Geometry
            If pGeometry Is Nothing Then Return Nothing
            Dim g As GeometryBase = TryCast(pGeometry, GeometryBase)
            If g Is Nothing Then Throw New COMException(GeoErr.Unknown)
            Return g.ToNtsGeometry()
        End Function

        ''' <summary>A shape of the matching kind: point, multipoint, polyline, polygon, or a bag for mixed collections.</summary>
        Public Function FromNts(ByVal geom As NG.Geometry, _
                                ByVal pSpatialReference As ISpatialReference) As IGeometry
            If geom Is Nothing Then Return Nothing
            Dim parts As List(Of NG.Geometry) = Flatten(geom)
            Dim result As IGeometry
            If TypeOf geom Is NG.Point Then
                result = New Point
                CType(result, Point).SetFromNts(geom)
            ElseIf TypeOf geom Is NG.IPolygonal OrElse (parts.Count > 0 AndAlso parts.All(Function(p) TypeOf p Is NG.Polygon)) Then
                Return FromNtsAs(geom, esriGeometryDimension.esriGeometry2Dimension, pSpatialReference)
            ElseIf TypeOf geom Is NG.ILineal OrElse (parts.Count > 0 AndAlso parts.All(Function(p) TypeOf p Is NG.LineString)) Then
                Return FromNtsAs(geom, esriGeometryDimension.esriGeometry1Dimension, pSpatialReference)
            ElseIf TypeOf geom Is NG.IPuntal OrElse (parts.Count > 0 AndAlso parts.All(Function(p) TypeOf p Is NG.Point)) Then
                Return FromNtsAs(geom, esriGeometryDimension.esriGeometry0Dimension, pSpatialReference)
            ElseIf parts.Count = 0 Then
                result = New Polygon
            Else
                Dim bag As New GeometryBag
                For Each p As NG.Geometry In parts
                    bag.AddGeometry(FromNts(p, pSpatialReference))
                Next
                result = bag
            End If
            result.SpatialReference = pSpatialReference
            Return result
        End Function

        ''' <summary>The components of the given dimension as one shape: multipoint, polyline or polygon (possibly empty).</summary>
        Friend Function FromNtsAs(ByVal geom As NG.Geometry, ByVal dimension As esriGeometryDimension, _
                                  ByVal sr As ISpatialReference) As IGeometry
            Dim parts As List(Of NG.Geometry) = Flatten(geom)
            Dim result As GeometryBase
            Dim shape As NG.Geometry
            Select Case dimension
                Case esriGeometryDimension.esriGeometry2Dimension
                    result = New Polygon
                    shape = Factory.CreateMultiPolygon(parts.OfType(Of NG.Polygon)().ToArray())
                Case esriGeometryDimension.esriGeometry1Dimension
                    result = New Polyline
                    shape = Factory.CreateMultiLineString(parts.OfType(Of NG.LineString)().ToArray())
                Case Else
                    result = New Multipoint
                    shape = Factory.CreateMultiPoint(parts.OfType(Of NG.Point)().ToArray())
            End Select
            result.SpatialReference = sr
            result.SetFromNts(shape)
            result.IsKnownSimple2 = True
            Return result
        End Function

        Friend Function Flatten(ByVal geom As NG.Geometry) As List(Of NG.Geometry)
            Dim list As New List(Of NG.Geometry)
            If geom Is Nothing OrElse geom.IsEmpty Then Return list
            If TypeOf geom Is NG.GeometryCollection Then
                For i As Integer = 0 To geom.NumGeometries - 1
                    list.AddRange(Flatten(geom.GetGeometryN(i)))
                Next
            Else
                list.Add(geom)
            End If
            Return list
        End Function

        ''' <summary>A point at the coordinate; an empty point for Nothing.</summary>
        Friend Function MakePoint(ByVal c As NG.Coordinate, ByVal sr As ISpatialReference) As IPoint
            Dim p As New Point With {.SpatialReference = sr}
            If Not c Is Nothing Then p.m_c = New NG.Coordinate(c.X, c.Y)
            Return p
        End Function

        Friend Function MakeLine(ByVal pts As IEnumerable(Of NG.Coordinate)) As NG.LineString
            Dim c As NG.Coordinate() = LineMath.CopyRun(pts).ToArray()
            If c.Length < 2 Then Return Factory.CreateLineString()
            Return Factory.CreateLineString(c)
        End Function

        ''' <summary>
        ''' Rings to polygons: clockwise rings are exterior and counter-clockwise ones are holes of
        ''' the smallest exterior ring that covers them; with no clockwise ring, or no cover, a
        ''' ring stands as an exterior ring.
        ''' </summary>
        Friend Function RingsToNts(ByVal runs As IEnumerable(Of List(Of NG.Coordinate))) As NG.Geometry
            Dim shells As New List(Of NG.LinearRing)
            Dim holes As New List(Of NG.LinearRing)
            For Each run As List(Of NG.Coordinate) In runs
                Dim pts As List(Of NG.Coordinate) = LineMath.WithoutRepeats(run)
                If pts.Count > 1 AndAlso pts(0).Equals2D(pts(pts.Count - 1)) Then pts.RemoveAt(pts.Count - 1)
                If pts.Count < 3 Then Continue For
                pts.Add(New NG.Coordinate(pts(0).X, pts(0).Y))
                Dim ring As NG.LinearRing = Factory.CreateLinearRing(pts.ToArray())
                If LineMath.SignedArea(pts) < 0 Then shells.Add(ring) Else holes.Add(ring)
            Next
            If shells.Count = 0 Then
                shells.AddRange(holes)
                holes.Clear()
            End If
            Dim shellPolys As List(Of NG.Polygon) = shells.Select(Function(s) Factory.CreatePolygon(s)).ToList()
            Dim owned As New List(Of List(Of NG.LinearRing))
            For Each s As NG.LinearRing In shells
                owned.Add(New List(Of NG.LinearRing))
            Next
            For Each h As NG.LinearRing In holes
                Dim best As Integer = -1
                For i As Integer = 0 To shellPolys.Count - 1
                    If shellPolys(i).Covers(h) AndAlso (best < 0 OrElse shellPolys(i).Area < shellPolys(best).Area) Then best = i
                Next
                If best < 0 Then
                    shells.Add(h)
                    shellPolys.Add(Factory.CreatePolygon(h))
                    owned.Add(New List(Of NG.LinearRing))
                Else
                    owned(best).Add(h)
                End If
            Next
            Dim polys As New List(Of NG.Polygon)
            For i As Integer = 0 To shells.Count - 1
                polys.Add(Factory.CreatePolygon(shells(i), owned(i).ToArray()))
            Next
            If polys.Count = 0 Then Return Factory.CreatePolygon()
            If polys.Count = 1 Then Return polys(0)
            Return Factory.CreateMultiPolygon(polys.ToArray())
        End Function
    End Module

    ''' <summary>The overlay, cut and relational work behind the operators, over NetTopologySuite.</summary>
    Friend Module GeometryOps

        ''' <summary>
        ''' A shape handed to an operation, on the grid of the operator (gridOf, else itself). An
        ''' area that is not valid raises the non-simple error, and vertices that do not fit the
        ''' integer grid (2^53 cells from the false origin) raise the internal error, as the
        ''' precision retries expect.
        ''' </summary>
        Function Operand(ByVal g As IGeometry, Optional ByVal gridOf As IGeometry = Nothing) As NG.Geometry
            Dim n As NG.Geometry = GeometryBridge.ToNts(g)
            GridCheck(CType(g, GeometryBase), If(gridOf Is Nothing, g, gridOf).SpatialReference)
            If TypeOf n Is NG.IPolygonal AndAlso Not n.IsValid Then Throw New COMException(GeoErr.NonSimple)
            Return n
        End Function

        ''' <summary>Raises the internal error when a vertex lies beyond the 2^53 cells of the grid.</summary>
        Sub GridCheck(ByVal g As GeometryBase, ByVal sr As ISpatialReference)
            Dim x0, y0 As Double
            Dim units As Double = SrGrid.Units(sr, x0, y0)
            If units <= 0 Then Exit Sub
            Const cells As Double = 9007199254740992.0R * 1.000001 ' 2^53, with room for rounding at the domain edge
            For Each c As NG.Coordinate In g.Coordinates()
                If Math.Abs(c.X - x0) * units > cells OrElse Math.Abs(c.Y - y0) * units > cells Then
                    Throw New COMException(GeoErr.Internal)
                End If
            Next
        End Sub

        ''' <summary>Runs a NetTopologySuite step; its failures come out as the geometry system's internal error.</summary>
        Function Run(Of T)(ByVal f As Func(Of T)) As T
            Try
                Return f()
            Catch ex As COMException
                Throw
            Catch ex As Exception
                Throw New COMException(GeoErr.Internal)
            End Try
        End Function

        ''' <summary>The grid of the operator's spatial reference, on which the overlay rounds its result.</summary>
        Function Grid(ByVal g As IGeometry) As NG.PrecisionModel
            Dim x0, y0 As Double
            Dim units As Double = SrGrid.Units(g.SpatialReference, x0, y0)
            If units > 0 Then Return New NG.PrecisionModel(units)
            Return New NG.PrecisionModel()
        End Function

        Function Overlay(ByVal a As GeometryBase, ByVal other As IGeometry, ByVal fn As SpatialFunction, _
                         ByVal dimension As esriGeometryDimension) As IGeometry
            Dim na As NG.Geometry = Operand(a)
            Dim nb As NG.Geometry = Operand(other, a)
            Dim r As NG.Geometry = Run(Function() OverlayNG.Overlay(na, nb, fn, Grid(a)))
            If a.GeometryType = esriGeometryType.esriGeometryPoint AndAlso r.NumPoints <= 1 Then
                Dim p As New Point
                p.SpatialReference = a.SpatialReference
                p.SetFromNts(r)
                Return p
            End If
            Return GeometryBridge.FromNtsAs(r, dimension, a.SpatialReference)
        End Function

        ''' <summary>Lines of a shape: the shape itself for lines, the boundary for areas.</summary>
        Private Function Linework(ByVal g As NG.Geometry) As NG.Geometry
            If TypeOf g Is NG.IPolygonal Then Return g.Boundary
            Return g
        End Function

        Function Intersect(ByVal a As GeometryBase, ByVal other As IGeometry, ByVal dimension As esriGeometryDimension) As IGeometry
            Dim na As NG.Geometry = Operand(a)
            Dim nb As NG.Geometry = Operand(other, a)
            Dim pm As NG.PrecisionModel = Grid(a)
            If dimension = esriGeometryDimension.esriGeometryNoDimension Then
                dimension = CType(Math.Min(CInt(a.Dimension), CInt(other.Dimension)), esriGeometryDimension)
            End If
            Dim r As NG.Geometry
            Select Case dimension
                Case esriGeometryDimension.esriGeometry2Dimension, esriGeometryDimension.esriGeometry1Dimension
                    r = Run(Function() OverlayNG.Overlay(na, nb, SpatialFunction.Intersection, pm))
                    If dimension = esriGeometryDimension.esriGeometry1Dimension AndAlso _
                       TypeOf na Is NG.IPolygonal AndAlso TypeOf nb Is NG.IPolygonal Then
                        Dim sharedLines As NG.Geometry = Run(Function() OverlayNG.Overlay(na.Boundary, nb.Boundary, SpatialFunction.Intersection, pm))
                        r = GeometryBridge.Factory.CreateMultiLineString( _
                            GeometryBridge.Flatten(r).Concat(GeometryBridge.Flatten(sharedLines)).OfType(Of NG.LineString)().ToArray())
                    End If
                Case Else
                    If a.Dimension = esriGeometryDimension.esriGeometry0Dimension OrElse other.Dimension = esriGeometryDimension.esriGeometry0Dimension Then
                        r = Run(Function() OverlayNG.Overlay(na, nb, SpatialFunction.Intersection, pm))
                    Else
                        r = Run(Function() OverlayNG.Overlay(Linework(na), Linework(nb), SpatialFunction.Intersection, pm))
                    End If
                    ' Where lines overlap, their ends count as the crossing points.
                    Dim pts As New List(Of NG.Point)
                    For Each part As NG.Geometry In GeometryBridge.Flatten(r)
                        If TypeOf part Is NG.Point Then
                            pts.Add(CType(part, NG.Point))
                        ElseIf TypeOf part Is NG.LineString Then
                            pts.Add(CType(part, NG.LineString).StartPoint)
                            pts.Add(CType(part, NG.LineString).EndPoint)
                        End If
                    Next
                    r = GeometryBridge.Factory.CreateMultiPoint(pts.ToArray())
            End Select
            Return GeometryBridge.FromNtsAs(r, dimension, a.SpatialReference)
        End Function

        ''' <summary>A point counts as on a shape within the XY tolerance of the spatial reference.</summary>
        Function Relate(ByVal a As GeometryBase, ByVal other As IGeometry, ByVal op As String) As Boolean
            Dim na As NG.Geometry = Operand(a)
            Dim nb As NG.Geometry = Operand(other, a)
            If na.IsEmpty OrElse nb.IsEmpty Then Return op = "DISJOINT"
            Return Run(Function()
                           Dim tol As Double = SrGrid.Tolerance(a.SpatialReference)
                           Dim pointA As Boolean = na.Dimension = NG.Dimension.Point
                           Dim pointB As Boolean = nb.Dimension = NG.Dimension.Point
                           If pointA OrElse pointB Then
                               Dim near As Boolean = na.Distance(nb) <= tol
                               Select Case op
                                   Case "DISJOINT"
                                       Return Not near
                                   Case "CONTAINS"
                                       If pointB AndAlso Not pointA Then Return near AndAlso Not Touching(na, nb, tol)
                                   Case "WITHIN"
                                       If pointA AndAlso Not pointB Then Return near AndAlso Not Touching(nb, na, tol)
                               End Select
                           End If
                           Select Case op
                               Case "CONTAINS" : Return na.Contains(nb)
                               Case "CROSSES" : Return na.Crosses(nb)
                               Case "DISJOINT" : Return na.Disjoint(nb)
                               Case "EQUALS" : Return na.EqualsTopologically(nb)
                               Case "OVERLAPS" : Return na.Overlaps(nb)
                               Case "TOUCHES" : Return na.Touches(nb)
                               Case Else : Return na.Within(nb)
                           End Select
                       End Function)
        End Function

        ''' <summary>True when the points lie on the boundary (a line's ends, a polygon's rings), within the tolerance.</summary>
        Private Function Touching(ByVal shape As NG.Geometry, ByVal pts As NG.Geometry, ByVal tol As Double) As Boolean
            Dim b As NG.Geometry = shape.Boundary
            Return Not b.IsEmpty AndAlso b.Distance(pts) <= tol
        End Function

        ''' <summary>
        ''' Splits a polygon or polyline by the cutter: pieces left of the cutter's direction go to
        ''' leftGeom, the others to rightGeom. A cutter that does not split the shape leaves both empty.
        ''' </summary>
        Sub Cut(ByVal a As GeometryBase, ByVal cutter As IPolyline, ByRef leftGeom As IGeometry, ByRef rightGeom As IGeometry)
            Dim na As NG.Geometry = Operand(a)
            Dim nc As NG.Geometry = Operand(cutter, a)
            Dim cutRuns As List(Of List(Of NG.Coordinate)) = CType(cutter, CurveBase).Runs()
            Dim lefts As New List(Of NG.Geometry)
            Dim rights As New List(Of NG.Geometry)
            Dim isArea As Boolean = TypeOf na Is NG.IPolygonal
            Run(Function()
                    Dim pieces As New List(Of NG.Geometry)
                    If isArea Then
                        Dim noded As NG.Geometry = NetTopologySuite.Operation.Union.UnaryUnionOp.Union( _
                            CType(GeometryBridge.Factory.CreateGeometryCollection(New NG.Geometry() {na.Boundary, nc}), NG.Geometry))
                        Dim pz As New NetTopologySuite.Operation.Polygonize.Polygonizer()
                        pz.Add(noded)
                        For Each p As NG.Geometry In pz.GetPolygons()
                            If na.Covers(p.InteriorPoint) Then pieces.Add(p)
                        Next
                    Else
                        Dim noded As NG.Geometry = NetTopologySuite.Operation.Union.UnaryUnionOp.Union( _
                            CType(GeometryBridge.Factory.CreateGeometryCollection(New NG.Geometry() {na, nc}), NG.Geometry))
                        For Each p As NG.Geometry In GeometryBridge.Flatten(noded)
                            Dim pm As NG.Point = GeometryBridge.Factory.CreatePoint(MidPoint(p))
                            If na.Distance(pm) < 0.000000001 AndAlso nc.Distance(pm) > 0.000000001 Then pieces.Add(p)
                        Next
                    End If
                    If pieces.Count < 2 Then Return False
                    For Each p As NG.Geometry In pieces
                        Dim probe As NG.Coordinate = If(isArea, p.InteriorPoint.Coordinate, MidPoint(p))
                        Dim hit As LineMath.Nearest = LineMath.NearestOn(cutRuns, probe)
                        If hit.RightSide Then rights.Add(p) Else lefts.Add(p)
                    Next
                    Return True
                End Function)
            Dim dimension As esriGeometryDimension = If(isArea, esriGeometryDimension.esriGeometry2Dimension, esriGeometryDimension.esriGeometry1Dimension)
            Dim merge As Func(Of List(Of NG.Geometry), NG.Geometry) = _
                Function(list) If(isArea, NetTopologySuite.Operation.Union.UnaryUnionOp.Union(list, GeometryBridge.Factory), _
                                  GeometryBridge.Factory.BuildGeometry(list))
            leftGeom = GeometryBridge.FromNtsAs(Run(Function() merge(lefts)), dimension, a.SpatialReference)
            rightGeom = GeometryBridge.FromNtsAs(Run(Function() merge(rights)), dimension, a.SpatialReference)
        End Sub

        ''' <summary>The point halfway along a line.</summary>
        Private Function MidPoint(ByVal line As NG.Geometry) As NG.Coordinate
            Return LineMath.PointAlong(New List(Of List(Of NG.Coordinate)) From {line.Coordinates.ToList()}, line.Length / 2, False)
        End Function
    End Module

    ''' <summary>Plain vertex arithmetic: ring areas, lengths, positions along a line.</summary>
    Friend Module LineMath

        ''' <summary>Shoelace area of a ring, positive when it runs counter-clockwise.</summary>
        Function SignedArea(ByVal pts As IList(Of NG.Coordinate)) As Double
            Dim s As Double = 0
            For i As Integer = 0 To pts.Count - 1
                Dim a As NG.Coordinate = pts(i)
                Dim b As NG.Coordinate = pts((i + 1) Mod pts.Count)
                s += a.X * b.Y - b.X * a.Y
            Next
            Return s / 2
        End Function

        Function RunLength(ByVal pts As IList(Of NG.Coordinate)) As Double
            Dim s As Double = 0
            For i As Integer = 1 To pts.Count - 1
                s += pts(i - 1).Distance(pts(i))
            Next
            Return s
        End Function

        Function CopyRun(ByVal pts As IEnumerable(Of NG.Coordinate)) As List(Of NG.Coordinate)
            Return pts.Select(Function(c) New NG.Coordinate(c.X, c.Y)).ToList()
        End Function

        Function WithoutRepeats(ByVal pts As IEnumerable(Of NG.Coordinate)) As List(Of NG.Coordinate)
            Dim list As New List(Of NG.Coordinate)
            For Each c As NG.Coordinate In pts
                If list.Count = 0 OrElse Not list(list.Count - 1).Equals2D(c) Then list.Add(New NG.Coordinate(c.X, c.Y))
            Next
            Return list
        End Function

        Function Oriented(ByVal pts As IEnumerable(Of NG.Coordinate), ByVal clockwise As Boolean) As List(Of NG.Coordinate)
            Dim list As List(Of NG.Coordinate) = CopyRun(pts)
            If (SignedArea(list) < 0) <> clockwise Then list.Reverse()
            Return list
        End Function

        ''' <summary>The nearest point on a line: where, how far, how far along, and on which side.</summary>
        Friend Class Nearest
            Public Point As NG.Coordinate
            Public Distance As Double = Double.MaxValue
            Public Along As Double
            Public Part As Integer
            Public Segment As Integer
            Public RightSide As Boolean
        End Class

        Function NearestOn(ByVal runs As List(Of List(Of NG.Coordinate)), ByVal c As NG.Coordinate) As Nearest
            Dim best As Nearest = Nothing
            Dim walked As Double = 0
            For p As Integer = 0 To runs.Count - 1
                Dim pts As List(Of NG.Coordinate) = runs(p)
                For s As Integer = 0 To pts.Count - 2
                    Dim a As NG.Coordinate = pts(s)
                    Dim b As NG.Coordinate = pts(s + 1)
                    Dim dx As Double = b.X - a.X
                    Dim dy As Double = b.Y - a.Y
                    Dim len2 As Double = dx * dx + dy * dy
                    Dim t As Double = 0
                    If len2 > 0 Then t = Math.Max(0, Math.Min(1, ((c.X - a.X) * dx + (c.Y - a.Y) * dy) / len2))
                    Dim f As New NG.Coordinate(a.X + t * dx, a.Y + t * dy)
                    Dim d As Double = f.Distance(c)
                    If best Is Nothing OrElse d < best.Distance Then
                        best = New Nearest With {.Point = f, .Distance = d, .Along = walked + t * Math.Sqrt(len2), _
                                                 .Part = p, .Segment = s, _
                                                 .RightSide = dx * (c.Y - a.Y) - dy * (c.X - a.X) < 0}
                    End If
                    walked += Math.Sqrt(len2)
                Next
            Next
            Return best
        End Function

        ''' <summary>The point at a distance along the line; beyond the ends it follows the end tangents when asked to.</summary>
        Function PointAlong(ByVal runs As List(Of List(Of NG.Coordinate)), ByVal d As Double, ByVal extend As Boolean) As NG.Coordinate
            Dim segs As New List(Of NG.Coordinate())
            For Each pts As List(Of NG.Coordinate) In runs
                For s As Integer = 0 To pts.Count - 2
                    If pts(s).Distance(pts(s + 1)) > 0 Then segs.Add(New NG.Coordinate() {pts(s), pts(s + 1)})
                Next
            Next
            If segs.Count = 0 Then
                Dim only As NG.Coordinate = runs.SelectMany(Function(r) r).FirstOrDefault()
                If only Is Nothing Then Throw New COMException(GeoErr.Unknown)
                Return New NG.Coordinate(only.X, only.Y)
            End If
            Dim walked As Double = 0
            For i As Integer = 0 To segs.Count - 1
                Dim a As NG.Coordinate = segs(i)(0)
                Dim b As NG.Coordinate = segs(i)(1)
                Dim len As Double = a.Distance(b)
                If d <= walked + len OrElse i = segs.Count - 1 Then
                    ' Only the first segment can be passed a negative t, and only the last one a t above 1.
                    Dim t As Double = (d - walked) / len
                    If t < 0 AndAlso Not (extend AndAlso i = 0) Then t = 0
                    If t > 1 AndAlso Not extend Then t = 1
                    Return New NG.Coordinate(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y))
                End If
                walked += len
            Next
            Return Nothing
        End Function
    End Module

    ''' <summary>The precision grid and XY tolerance of a spatial reference, as the geometry needs them.</summary>
    Friend Module SrGrid

        ''' <summary>XY units (cells per map unit) and false origin; 0 when there is no precision.</summary>
        Function Units(ByVal sr As ISpatialReference, ByRef x0 As Double, ByRef y0 As Double) As Double
            If sr Is Nothing OrElse Not sr.HasXYPrecision() Then Return 0
            Dim u As Double
            sr.GetFalseOriginAndUnits(x0, y0, u)
            Return u
        End Function

        ''' <summary>The XY tolerance of the reference, else a hair.</summary>
        Function Tolerance(ByVal sr As ISpatialReference) As Double
            Dim t As Double = SpatialReferenceBridge.XYTolerance(sr)
            If t > 0 Then Return t
            Return 0.000000001
        End Function
    End Module

End Namespace
