Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' Tool for sketching a polygon by clicking vertices. A double-click ends the sketch, simplifies
''' it, stores it as the graphic named "Polygon", redraws the graphics and releases the tool.
''' </summary>
<Guid("ce676109-2916-4bb1-a364-144897593636")>
Public Class CToolDrawPolygon
    Implements ESRI.ArcGIS.SystemUI.ICommand
    Implements ESRI.ArcGIS.SystemUI.ITool
    Implements ESRI.ArcGIS.Framework.ICommandItem

    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    Private m_pActiveView As IActiveView
    Private m_pScreenDisplay As IScreenDisplay
    Private m_pNewPolygonFeedback As INewPolygonFeedback
    Private m_CLogMessage As CLogMessage

    ''' <summary>
    ''' Field initializers run before the constructor body, so New can already read this cursor's
    ''' handle.
    ''' </summary>
    Private m_Cursor As New System.Windows.Forms.Cursor(Me.GetType().Assembly.GetManifestResourceStream("solbeZa.cross.cur"))
    Private m_hCursor As IntPtr
    Private Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM interop, with the registry key of this class.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        'Register the class with the Mxcommands category.
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        'Unregister the class with the Mxcommands category.
        MxCommands.Unregister(regKey)
    End Sub

#End Region

    ''' <summary>
    ''' The logging context given here is passed on to the CGeometry and CGraphics helpers created
    ''' on each double-click.
    ''' </summary>
    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As norbelorLogCategory, ByVal logPath As norbelorLogPath)
        If Not m_Cursor Is Nothing Then
            ' The handle is taken only when the cursor loaded; otherwise m_hCursor stays
            ' IntPtr.Zero and the Cursor property reports 0.
            m_hCursor = m_Cursor.Handle
        End If
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub

    ' Bitmap resource name.
    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
        End Get
    End Property

    ' Text shown in the command's tooltip.
    Private ReadOnly Property ICommand_Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Draw polygon"
        End Get
    End Property

    ' Text that identifies the category of this command.
    Private ReadOnly Property ICommand_Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
        End Get
    End Property

    ' Returns a value indicating whether or not the command should appear checked (line below) or the command's enabled state. In the Enabled property below you can also specify whether the command's image is in the Hot (Active) or Cold state (Disabled) to show the home by executing the command.
    Private ReadOnly Property ICommand_Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
        End Get
    End Property

    ' Returns a value indicating whether or not the command should be enabled.  The Enabled property below defaults to the Hot state. If you want your command disabled or in the Cold state by default add the following code to the Enabled section:  If Not pApp Is Nothing Then ICommand_Enabled = False If hook is a toolbar then, ICommand_Enabled = False End if.
    Private ReadOnly Property ICommand_Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Return True
        End Get
    End Property

    ' Help file context ID.
    Private ReadOnly Property ICommand_HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
        End Get
    End Property

    ' Help file  
    Private ReadOnly Property ICommand_HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
        End Get
    End Property

    ' Command message.
    Private ReadOnly Property ICommand_Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Return "Draw a polygon."
        End Get
    End Property

    ' Command name.
    Private ReadOnly Property ICommand_Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "DrawPolygon"
        End Get
    End Property

    ' Command tooltip.
    Private ReadOnly Property ICommand_Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Draw a polygon"
        End Get
    End Property

    Public ReadOnly Property Cursor() As Integer Implements ESRI.ArcGIS.SystemUI.ITool.Cursor
        Get
            ' ArcMap takes the tool cursor as an integer handle value.
            Return m_hCursor.ToInt32
        End Get
    End Property

    ' Execute, the command was clicked.
    Private Sub ICommand_OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        ' Get the active view and screen display
        m_pMxDoc = m_pApp.Document
        ' OnMouseDown, OnMouseMove and OnDblClick use the document, view and display cached here,
        ' so the tool must be clicked before it is used on the map.
        m_pActiveView = m_pMxDoc.ActiveView
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub

    ' Called when the command is created.
    Private Sub ICommand_OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        ' The hook is kept only when it is ArcMap; for any other host m_pApp stays Nothing.
        If TypeOf hook Is IMxApplication Then
            m_pApp = hook
        End If
    End Sub

    ' Returns functionality to ArcMap when the framework releases the tool during the deactivate method.
    Private Function ITool_Deactivate() As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.Deactivate
        ' Returning True lets the framework switch away from this tool at any time, including in
        ' the middle of a sketch. An unfinished sketch is stopped and cleared, as OnDblClick does,
        ' so the next mouse down after reactivation starts a new sketch.
        If Not m_pNewPolygonFeedback Is Nothing Then m_pNewPolygonFeedback.Stop()
        m_pNewPolygonFeedback = Nothing
        ITool_Deactivate = True
    End Function

    ' Called when the user clicks with the right mouse button.
    Private Function ITool_OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.OnContextMenu

    End Function

    ' Called when the user double-clicks with the tool.
    Private Sub ITool_OnDblClick() Implements ESRI.ArcGIS.SystemUI.ITool.OnDblClick
        Dim pPolyCurveGeom As IGeometry
        Dim pPolygon As IPolygon


        ' Wait cursor for the simplify and graphic steps; it is reset further down on both the
        ' valid and the invalid branch.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' Stop ends the rubber band and returns the sketched shape; the check below treats Nothing
        ' as an invalid drawing.
        pPolyCurveGeom = m_pNewPolygonFeedback.Stop

        Dim CGeometry As New CGeometry(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
        Dim CGraphics As New CGraphics(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

        'Check pPolyCurveGeom to make sure it is polygon
        If pPolyCurveGeom Is Nothing Then
            MsgBox("The shape drawn is not a polygon." & vbCrLf & "Please try again.", MsgBoxStyle.Critical, "Invalid Polygon")
        Else
            ' The vertices came from CurrentLocation in map coordinates, so the map's spatial
            ' reference is stamped on the sketch before it is simplified and stored.
            pPolyCurveGeom.SpatialReference = m_pMxDoc.FocusMap.SpatialReference

            Call CGeometry.SimplifyNorbelor(pPolyCurveGeom, False, False, False)

            ' The cast relies on the feedback geometry being a polygon; it runs only after the
            ' Nothing check.
            pPolygon = pPolyCurveGeom
            ' Both of these calls find the graphic by the name "Polygon", so the two strings must
            ' match.
            Call CGraphics.AddCreatePolygon(pPolygon, m_pMxDoc, "Polygon")
            Call CGraphics.ToggleGraphicsVisibility(m_pMxDoc, "Polygon", True)
        End If

        ' Clearing the feedback makes the next mouse down start a new sketch. Clearing CurrentTool
        ' releases the tool, so each activation draws one polygon.
        m_pNewPolygonFeedback = Nothing
        m_pApp.CurrentTool = Nothing

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

        'Redraw the updated map display with the new AOI.
        m_pActiveView.PartialRefresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)

    End Sub

    ' Called when the user presses a key.
    Private Sub ITool_OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyDown

    End Sub

    ' Called when the user releases a key.
    Private Sub ITool_OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyUp

    End Sub

    ' Called when the user presses a mouse button.
    Private Sub ITool_OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseDown
        Dim pPoint As IPoint

        ' CurrentLocation is already in map units, so the pixel x and y arguments are not needed.
        pPoint = m_pMxDoc.CurrentLocation

        ' The first press starts the sketch at that point, and every later press adds a vertex.
        If m_pNewPolygonFeedback Is Nothing Then
            m_pNewPolygonFeedback = New NewPolygonFeedback
            Dim SimpLineSym As ISimpleLineSymbol
            ' The feedback draws its outline with a line symbol; only the style is set, and colour
            ' and width keep their defaults.
            SimpLineSym = m_pNewPolygonFeedback.Symbol
            With SimpLineSym
                .Style = esriSimpleLineStyle.esriSLSSolid
            End With
            ' The display is assigned before Start so that the feedback has a surface to draw on.
            m_pNewPolygonFeedback.Display = m_pScreenDisplay
            m_pNewPolygonFeedback.Start(pPoint)
        Else
            m_pNewPolygonFeedback.AddPoint(pPoint)
        End If

    End Sub

    ' Called when the user moves the mouse.
    Private Sub ITool_OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseMove
        ' Before the first press there is no sketch, so mouse moves are ignored.
        If Not m_pNewPolygonFeedback Is Nothing Then
            m_pNewPolygonFeedback.MoveTo(m_pMxDoc.CurrentLocation)
        End If

    End Sub

    ' Called when the user releases a mouse button.
    Private Sub ITool_OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseUp
    End Sub

    ' Handle commands requiring keyboard/mouse input from the user (such as rubber-band functionality from IRubberband).
    Public Sub Refresh(ByVal hdc As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.Refresh
    End Sub

#Region "ICommandItem"

    ''' <summary>
    ''' The ICommandItem members below are placeholders. Returning Nothing yields the default of
    ''' each type (Nothing, False or 0), and the setters discard their value.
    ''' </summary>
    Public Property Action() As String Implements ICommandItem.Action
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public ReadOnly Property BuiltIn() As Boolean Implements ICommandItem.BuiltIn
        Get
            Return Nothing
        End Get
    End Property

    Public Property Caption() As String Implements ICommandItem.Caption
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public ReadOnly Property Category() As String Implements ICommandItem.Category
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Command() As ICommand Implements ICommandItem.Command
        Get
            Return Nothing
        End Get
    End Property

    Public Sub Delete() Implements ICommandItem.Delete
    End Sub

    Public Sub Execute() Implements ICommandItem.Execute
    End Sub

    Public Property FaceID() As Object Implements ICommandItem.FaceID
        Get
            Return Nothing
        End Get
        Set(ByVal value As Object)
        End Set
    End Property

    Public Property Group() As Boolean Implements ICommandItem.Group
        Get
            Return Nothing
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Public Property HelpContextID() As Integer Implements ICommandItem.HelpContextID
        Get
            Return Nothing
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property

    Public Property HelpFile() As String Implements ICommandItem.HelpFile
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public ReadOnly Property ID() As UID Implements ICommandItem.ID
        Get
            Return New UIDClass() With {.Value = "{5a281e2b-0aa6-413d-b8a8-6bb2e65c4556}"}
        End Get
    End Property

    Public ReadOnly Property Index() As Integer Implements ICommandItem.Index
        Get
            Return Nothing
        End Get
    End Property

    Public Property Message() As String Implements ICommandItem.Message
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property Name() As String Implements ICommandItem.Name
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public ReadOnly Property Parent() As ICommandBar Implements ICommandItem.Parent
        Get
            Return Nothing
        End Get
    End Property

    Public Sub Refresh() Implements ICommandItem.Refresh
    End Sub

    Public Sub Reset() Implements ICommandItem.Reset
    End Sub

    Public Property Style() As esriCommandStyles Implements ICommandItem.Style
        Get
            Return Nothing
        End Get
        Set(ByVal value As esriCommandStyles)
        End Set
    End Property

    Public Property Tag() As String Implements ICommandItem.Tag
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public Property Tooltip() As String Implements ICommandItem.Tooltip
        Get
            Return Nothing
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    Public ReadOnly Property Type() As ESRI.ArcGIS.Framework.esriCommandTypes Implements ICommandItem.Type
        Get
            Return Nothing
        End Get
    End Property

#End Region

End Class
