' An ArcMap tool that selects features in the focus map, either by a single click or by dragging a
' rubber-band box. The constructor takes the spatial reference that the click point or box is
' projected into before selecting, plus the logging settings. OnCreate stores the application and
' OnClick caches the document and active view, which the mouse handlers then rely on. OnMouseDown
' records the press point and sets a pressed flag, OnMouseMove starts and extends an envelope
' feedback while the button is held, and OnMouseUp picks point or box selection depending on
' whether that feedback exists, then clears the shared drag state. Holding Shift on release
' toggles features in or out of the selection; otherwise the selection is replaced.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI

Imports System.Runtime.InteropServices
<GuidAttribute("a73a41a9-1bf5-4e8c-ae57-1e517183f0b8")> _
Public Class CSelectFeatures : Implements ESRI.ArcGIS.SystemUI.ICommand, ESRI.ArcGIS.Framework.ICommandItem, ESRI.ArcGIS.SystemUI.ITool

#Region "Class level variables and constructor"

    ''' <summary>
    ''' Logger shared by the mouse handlers; its CallingFunction is set again before each log entry.
    ''' </summary>
    Private m_CLogMessage As CLogMessage

#Region "Class Level Variables"

    ''' <summary>
    ''' Hook stored in OnCreate; OnClick reads the document through it, and OnMouseUp casts it to
    ''' IMxApplication to reach the selection environment.
    ''' </summary>
    Private m_pApp As IApplication
    ''' <summary>
    ''' Set in OnClick; the mouse handlers read this and the active view without a null check, so
    ''' OnClick must run first.
    ''' </summary>
    Private m_pMxDoc As IMxDocument
    Private m_pActiveView As IActiveView
    ''' <summary>
    ''' Rubber-band box; Nothing means the mouse has not moved since the press, which OnMouseUp
    ''' treats as a single click.
    ''' </summary>
    Private m_pNewEnvelopeFeedback As INewEnvelopeFeedback
    ''' <summary>
    ''' Holds the press location in map units, then the latest location while dragging.
    ''' </summary>
    Private m_pPoint As IPoint
    ''' <summary>
    ''' Target spatial reference from the constructor; both the click point and the box are
    ''' projected into it before selecting.
    ''' </summary>
    Private m_pSpatialRef As ISpatialReference
    ''' <summary>
    ''' True from mouse down until the Finally block of OnMouseUp; it keeps OnMouseMove from drawing
    ''' a box while the mouse only hovers.
    ''' </summary>
    Private m_blnMouseDown As Boolean

#Region "Cursors"

    ''' <summary>
    ''' Cursor built from an embedded resource stream when the instance is created; its handle is
    ''' given to ArcMap through the ITool Cursor property.
    ''' </summary>
    Private m_Cursor As New System.Windows.Forms.Cursor(Me.GetType().Assembly.GetManifestResourceStream("solbeZa.SelectFeatures.cur"))
    ''' <summary>
    ''' Read from m_Cursor in the constructor; stays IntPtr.Zero if m_Cursor is Nothing.
    ''' </summary>
    Private m_hCursor As IntPtr
    Private Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean

#End Region

#End Region

    ''' <summary>
    ''' The spatial reference passed here sets the coordinate system of every selection shape, and
    ''' the three logging values go straight into CLogMessage.
    ''' </summary>
    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As norbelorLogCategory, ByVal logPath As norbelorLogPath, ByRef pPolygonSpatialRef As ISpatialReference)
        ' Field initializers run before this body, so m_Cursor already exists here.
        If Not m_Cursor Is Nothing Then
            m_hCursor = m_Cursor.Handle
        End If
        m_pSpatialRef = pPolygonSpatialRef
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub

#End Region

#Region "ICommand"

    ' Bitmap resource name.
    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get

        End Get
    End Property

    ' Text shown in the command's tooltip.
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Select polygon feature(s)"
        End Get
    End Property

    ' Text that identifies the category of this command.
    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get

        End Get
    End Property

    ' Returns a value indicating whether or not the command should appear checked (line below) or the command's enabled state. In the Enabled property below you can also specify whether the command's image is in the Hot (Active) or Cold state (Disabled) to show the home by executing the command.
    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get

        End Get
    End Property

    ' Returns a value indicating whether or not the command should be enabled.  The Enabled property below defaults to the Hot state. If you want your command disabled or in the Cold state by default add the following code to the Enabled section:  If Not pApp Is Nothing Then ICommand_Enabled = False If hook is a toolbar then, ICommand_Enabled = False End if.
    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Enabled = True
        End Get
    End Property

    ' Help file context ID.
    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get

        End Get
    End Property

    ' Help file  
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get

        End Get
    End Property

    ' Command message.
    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Message = "Select polygon features."
        End Get
    End Property

    ' Command name.
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Name = "SelectFeature"
        End Get
    End Property

    ' Execute, the command was clicked.
    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        ' Re-read on every click so the mouse handlers work against the view that is current when
        ' the tool is chosen.
        m_pMxDoc = m_pApp.Document
        ' Get the active view
        m_pActiveView = m_pMxDoc.ActiveView
    End Sub

    ' Called when the command is created.
    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        ' Get the IApplication interface
        m_pApp = CType(hook, ESRI.ArcGIS.Framework.IApplication)

    End Sub

    ' Command tooltip.
    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Tooltip = "Select from added transects"
        End Get
    End Property

#End Region

#Region "ICommandItem"

    Public Property Action() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Action
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public ReadOnly Property BuiltIn() As Boolean Implements ESRI.ArcGIS.Framework.ICommandItem.BuiltIn
        Get

        End Get
    End Property

    Private Property ICommandItem_Caption() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Caption
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Private ReadOnly Property ICommandItem_Category() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Category
        Get

        End Get
    End Property

    Public ReadOnly Property Command() As ICommand Implements ESRI.ArcGIS.Framework.ICommandItem.Command
        Get
            ' Returns this same instance, so the command item and the command are one object.
            Command = Me
        End Get
    End Property

    Public Sub Delete() Implements ESRI.ArcGIS.Framework.ICommandItem.Delete

    End Sub

    Public Sub Execute() Implements ESRI.ArcGIS.Framework.ICommandItem.Execute

    End Sub

    Public Property FaceID() As Object Implements ESRI.ArcGIS.Framework.ICommandItem.FaceID
        Get

        End Get
        Set(ByVal value As Object)

        End Set
    End Property

    Public Property Group() As Boolean Implements ESRI.ArcGIS.Framework.ICommandItem.Group
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Private Property ICommandItem_HelpContextID() As Integer Implements ESRI.ArcGIS.Framework.ICommandItem.HelpContextID
        Get

        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    Private Property ICommandItem_HelpFile() As String Implements ESRI.ArcGIS.Framework.ICommandItem.HelpFile
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public ReadOnly Property ID() As UID Implements ESRI.ArcGIS.Framework.ICommandItem.ID
        Get
            ' A new UID object with the fixed class ID string is built on every read.
            ID = New UIDClass
            ID.Value = "{a5cf3511-d77c-455c-bd82-bda09ff9cb53}"
        End Get
    End Property

    Public ReadOnly Property Index() As Integer Implements ESRI.ArcGIS.Framework.ICommandItem.Index
        Get

        End Get
    End Property

    Private Property ICommandItem_Message() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Message
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Private Property ICommandItem_Name() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Name
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public ReadOnly Property Parent() As ICommandBar Implements ESRI.ArcGIS.Framework.ICommandItem.Parent
        Get

        End Get
    End Property

    Public Sub Refresh() Implements ESRI.ArcGIS.Framework.ICommandItem.Refresh

    End Sub

    Public Sub Reset() Implements ESRI.ArcGIS.Framework.ICommandItem.Reset

    End Sub

    Public Property Style() As esriCommandStyles Implements ESRI.ArcGIS.Framework.ICommandItem.Style
        Get

        End Get
        Set(ByVal value As esriCommandStyles)

        End Set
    End Property

    Public Property Tag() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Tag
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Private Property ICommandItem_Tooltip() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Tooltip
        Get

        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public ReadOnly Property Type() As esriCommandTypes Implements ESRI.ArcGIS.Framework.ICommandItem.Type
        Get

        End Get
    End Property

#End Region

#Region "Events"

#Region "ITool"

    Public ReadOnly Property Cursor() As Integer Implements ITool.Cursor
        Get
            ' Gives ArcMap the handle loaded in the constructor as a 32-bit integer; zero if no
            ' cursor was loaded.
            Return m_hCursor.ToInt32
        End Get
    End Property

    Public Function Deactivate() As Boolean Implements ITool.Deactivate
        ' Returning True always lets ArcMap switch to another tool.
        Return True
    End Function

    ''' <summary>
    ''' Returns False by default, so the tool does not claim the right-click and ArcMap's own
    ''' context menu is used.
    ''' </summary>
    Public Function OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean Implements ITool.OnContextMenu
    End Function

    Public Sub OnDblClick() Implements ITool.OnDblClick

    End Sub

    Public Sub OnKeyDown(ByVal keyCode As Integer, ByVal shift As Integer) Implements ITool.OnKeyDown

    End Sub

    Public Sub OnKeyUp(ByVal keyCode As Integer, ByVal shift As Integer) Implements ITool.OnKeyUp
    End Sub

    Public Sub OnMouseDown(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseDown

        ' Only the press point is recorded; no feedback is created yet, so a press without
        ' movement stays a click.
        m_pPoint = m_pMxDoc.CurrentLocation
        m_blnMouseDown = True

    End Sub

    Public Sub OnMouseMove(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseMove

        Try
            ' Movement without a pressed button draws nothing.
            If Not m_blnMouseDown Then Exit Sub

            ' The first move after a press creates the feedback anchored at the point saved by
            ' OnMouseDown; later moves only extend it.
            If m_pNewEnvelopeFeedback Is Nothing Then
                'Initialize the rubberband envelope. Start the rubberband envelope.
                m_pNewEnvelopeFeedback = New NewEnvelopeFeedback

                ' The display must be set before Start so the feedback has a surface to draw on.
                m_pNewEnvelopeFeedback.Display = m_pActiveView.ScreenDisplay

                m_pNewEnvelopeFeedback.Start(m_pPoint)
            End If

            ' Each move overwrites m_pPoint, so after a drag it no longer holds the press point;
            ' OnMouseUp uses the box instead.
            m_pPoint = m_pMxDoc.CurrentLocation
            m_pNewEnvelopeFeedback.MoveTo(m_pPoint)

        Catch err As COMException
            ' Errors are logged, not rethrown, so a failed move leaves the pressed flag set and
            ' the next move tries again.
            m_CLogMessage.CallingFunction = "solbeZa.CSelectFeatures.OnMouseUp"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString() & ", " & err.Message)
        Catch err As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSelectFeatures.OnMouseUp"
            m_CLogMessage.LogMessageNew("System exception: " & err.Message)
        End Try

    End Sub

    Public Sub OnMouseUp(ByVal button As Integer, ByVal shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ITool.OnMouseUp

        ' Records the last stage reached so the log shows where a failure happened; for example, a
        ' failure while projecting the box logs 7.
        Dim intStep As Integer

        Try

            intStep = 1
            Dim pApplication As IMxApplication
            pApplication = CType(m_pApp, ESRI.ArcGIS.ArcMapUI.IMxApplication)
            Dim pSelectEnv As ISelectionEnvironment
            pSelectEnv = pApplication.SelectionEnvironment
            ' Step 3 below then sets CombinationMethod on pSelectEnv to XOR or New.
            pApplication.SelectionEnvironment.CombinationMethod = esriSelectionResultEnum.esriSelectionResultAdd


            intStep = 2
            Dim pActiveViewSpatialRef As ISpatialReference
            ' The click point and the box are in the focus map's coordinates, so they are tagged
            ' with its spatial reference before being projected.
            pActiveViewSpatialRef = m_pMxDoc.FocusMap.SpatialReference

            intStep = 3

            ' Shift is a bit mask (Shift 1, Ctrl 2, Alt 4), so only Shift alone gives XOR;
            ' Shift+Ctrl gives 3 and falls to New.
            If shift = 1 Then
                pSelectEnv.CombinationMethod = esriSelectionResultEnum.esriSelectionResultXOR
            Else
                pSelectEnv.CombinationMethod = esriSelectionResultEnum.esriSelectionResultNew
            End If


            intStep = 4
            ' No feedback means the mouse never moved while pressed, so the selection uses the
            ' press point.
            If m_pNewEnvelopeFeedback Is Nothing Then
                intStep = 5
                m_pPoint.SpatialReference = pActiveViewSpatialRef
                ' Project changes m_pPoint itself, so the stored point is left in the target
                ' spatial reference.
                m_pPoint.Project(m_pSpatialRef)

                ' False asks for every feature that matches the shape, not just one.
                m_pMxDoc.FocusMap.SelectByShape(m_pPoint, pSelectEnv, False)
            Else
                Dim pEnv As IEnvelope
                intStep = 6
                ' Stop ends the rubber band and returns the envelope the user drew.
                pEnv = m_pNewEnvelopeFeedback.Stop
                intStep = 7
                pEnv.SpatialReference = pActiveViewSpatialRef
                pEnv.Project(m_pSpatialRef)

                m_pMxDoc.FocusMap.SelectByShape(pEnv, pSelectEnv, False)
            End If
            intStep = 8
            ' Only the selection draw phase is refreshed, so the map layers are not redrawn.
            m_pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)

        Catch err As COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSelectFeatures.OnMouseUp"
            m_CLogMessage.LogMessageNew("COM exception: " & err.ErrorCode.ToString() & ", " & err.Message & ": intErrTracker = " & intStep)
        Catch err As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSelectFeatures.OnMouseUp"
            m_CLogMessage.LogMessageNew("System exception: intErrTracker =  " & intStep)
        Finally
            ' These resets let the next press start a new click or box, after a failure too.
            m_pNewEnvelopeFeedback = Nothing
            ' Clearing the feedback here lets the next press start a fresh click or box, including
            ' after a logged error.
            m_blnMouseDown = False
        End Try

    End Sub

    Public Sub Refresh(ByVal hdc As Integer) Implements ITool.Refresh
    End Sub

#End Region

#End Region

    Public Enum SPHorizontalUnits As Integer
        NotStatePlane = 0
        Feet = 1
        Meters = 2
    End Enum

End Class
