' Stand-in for part of ESRI ArcObjects (see README.md): tool hosting.
' Declares only what the project's code calls, written from its callers.
' The feedbacks draw nothing: they collect the map points given and Stop builds the shape from them.

Imports ESRI.ArcGIS.Geometry
Imports NTS = NetTopologySuite.Geometries

Namespace SystemUI

    ''' <summary>What the map application reads from and calls on a command.</summary>
    Public Interface ICommand
        ReadOnly Property Bitmap() As Integer
        ReadOnly Property Caption() As String
        ReadOnly Property Category() As String
        ReadOnly Property Checked() As Boolean
        ReadOnly Property Enabled() As Boolean
        ReadOnly Property HelpContextID() As Integer
        ReadOnly Property HelpFile() As String
        ReadOnly Property Message() As String
        ReadOnly Property Name() As String
        ReadOnly Property Tooltip() As String
        Sub OnClick()
        Sub OnCreate(ByVal hook As Object)
    End Interface

    ''' <summary>The events the map application passes to the current tool.</summary>
    Public Interface ITool
        ReadOnly Property Cursor() As Integer
        Function Deactivate() As Boolean
        Function OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean
        Sub OnDblClick()
        Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer)
        Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer)
        Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer)
        Sub Refresh(ByVal hdc As Integer)
    End Interface

    Public Enum esriCommandStyles
        None
    End Enum

End Namespace

Namespace Display

    ''' <summary>What the three feedbacks share.</summary>
    Public Interface ISketchFeedback
        Property Display() As IScreenDisplay
        Sub Start(ByVal pPoint As IPoint)
        Sub MoveTo(ByVal pPoint As IPoint)
    End Interface

    ''' <summary>What the line and polygon feedbacks add.</summary>
    Public Interface IVertexFeedback
        Inherits ISketchFeedback
        ReadOnly Property Symbol() As ISymbol
        Sub AddPoint(ByVal pPoint As IPoint)
    End Interface

    Public Interface INewEnvelopeFeedback
        Inherits ISketchFeedback
        Function [Stop]() As IEnvelope
    End Interface

    Public Interface INewLineFeedback
        Inherits IVertexFeedback
        Function [Stop]() As IPolyline
    End Interface

    Public Interface INewPolygonFeedback
        Inherits IVertexFeedback
        Function [Stop]() As IPolygon
    End Interface

    ''' <summary>
    ''' What the three feedbacks keep: the display they were given, the vertices (Start's point and,
    ''' for lines and polygons, each AddPoint; copied, so later changes to the caller's point do not
    ''' move them), the last MoveTo position and the spatial reference of Start's point.
    ''' </summary>
    Public MustInherit Class SketchFeedback
        Implements ISketchFeedback

        Protected m_Vertices As New List(Of NTS.Coordinate)
        Protected m_Tracking As NTS.Coordinate
        Protected m_pSpatialReference As ISpatialReference
        Protected m_blnStarted As Boolean

        Public Property Display As IScreenDisplay Implements ISketchFeedback.Display

        Public Sub Start(ByVal pPoint As IPoint) Implements ISketchFeedback.Start
            m_Vertices.Clear()
            m_pSpatialReference = pPoint.SpatialReference
            m_Vertices.Add(New NTS.Coordinate(pPoint.X, pPoint.Y))
            m_Tracking = Nothing
            m_blnStarted = True
        End Sub

        Public Sub MoveTo(ByVal pPoint As IPoint) Implements ISketchFeedback.MoveTo
            If Not m_blnStarted Then Throw New InvalidOperationException("MoveTo before Start")
            m_Tracking = New NTS.Coordinate(pPoint.X, pPoint.Y)
        End Sub

        ''' <summary>Ends the sketch; the vertices stay readable for Stop's shape.</summary>
        Protected Function Finish() As List(Of NTS.Coordinate)
            If Not m_blnStarted Then Throw New InvalidOperationException("Stop before Start")
            m_blnStarted = False
            ' Repeated clicks at one place (the double-click's own press) give one vertex.
            Dim result As New List(Of NTS.Coordinate)
            For Each c As NTS.Coordinate In m_Vertices
                If result.Count = 0 OrElse Not result(result.Count - 1).Equals2D(c) Then result.Add(c)
            Next
            Return result
        End Function
    End Class

    ''' <summary>A sketch that also takes vertices with AddPoint (copied as Start's point is).</summary>
    Public MustInherit Class VertexFeedback
        Inherits SketchFeedback
        Implements IVertexFeedback

        Public ReadOnly Property Symbol As ISymbol = New SimpleLineSymbol Implements IVertexFeedback.Symbol

        Public Sub AddPoint(ByVal pPoint As IPoint) Implements IVertexFeedback.AddPoint
            If Not m_blnStarted Then Throw New InvalidOperationException("AddPoint before Start")
            m_Vertices.Add(New NTS.Coordinate(pPoint.X, pPoint.Y))
        End Sub
    End Class

    ''' <summary>A box from the Start point to the last MoveTo point.</summary>
    Public Class NewEnvelopeFeedback
        Inherits SketchFeedback
        Implements INewEnvelopeFeedback

        ''' <summary>The box from Start to the last MoveTo (a point-sized box if it never moved).</summary>
        Public Function [Stop]() As IEnvelope Implements INewEnvelopeFeedback.Stop
            Dim a As NTS.Coordinate = Finish()(0)
            Dim b As NTS.Coordinate = If(m_Tracking, a)
            Dim pEnvelope As IEnvelope = New EnvelopeClass
            pEnvelope.PutCoords(a.X, a.Y, b.X, b.Y)
            pEnvelope.SpatialReference = m_pSpatialReference
            Return pEnvelope
        End Function
    End Class

    ''' <summary>A polyline through the vertices; Nothing with fewer than 2 distinct vertices.</summary>
    Public Class NewLineFeedback
        Inherits VertexFeedback
        Implements INewLineFeedback

        Public Function [Stop]() As IPolyline Implements INewLineFeedback.Stop
            Dim vertices As List(Of NTS.Coordinate) = Finish()
            If vertices.Count < 2 Then Return Nothing
            Dim line As New NTS.LineString(vertices.ToArray())
            Return GeometryBridge.FromNts(line, m_pSpatialReference)
        End Function
    End Class

    ''' <summary>A closed polygon through the vertices; Nothing with fewer than 3 distinct vertices.</summary>
    Public Class NewPolygonFeedback
        Inherits VertexFeedback
        Implements INewPolygonFeedback

        Public Function [Stop]() As IPolygon Implements INewPolygonFeedback.Stop
            Dim vertices As List(Of NTS.Coordinate) = Finish()
            If vertices.Count > 1 AndAlso vertices(0).Equals2D(vertices(vertices.Count - 1)) Then
                vertices.RemoveAt(vertices.Count - 1)
            End If
            If vertices.Count < 3 Then Return Nothing
            vertices.Add(vertices(0).Copy())
            Dim polygon As New NTS.Polygon(New NTS.LinearRing(vertices.ToArray()))
            Return GeometryBridge.FromNts(polygon, m_pSpatialReference)
        End Function
    End Class

End Namespace

Namespace esriSystem

    Public Interface IMouseCursor
        Sub SetCursor(ByVal cursorID As Object)
    End Interface

    ''' <summary>No cursor is shown, so SetCursor does nothing.</summary>
    Public Class MouseCursor
        Implements IMouseCursor

        Public Sub SetCursor(ByVal cursorID As Object) Implements IMouseCursor.SetCursor
        End Sub
    End Class

End Namespace

Namespace Utility.CATIDs

    ''' <summary>The map application's command category. Registration runs only under regasm, so
    ''' here nothing is registered.</summary>
    Public Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
        End Sub

        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

End Namespace
