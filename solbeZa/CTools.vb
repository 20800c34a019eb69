' Two ArcMap command-and-tool classes sketch graphics: one places a single point, the other a
' polyline. Each keeps the application in OnCreate only for an ArcMap hook and reads the document
' in OnClick; its mouse handlers rely on both, so both must run before any mouse event. The point
' tool adds a "Point" graphic on the first click and drops itself. The line tool grows a
' rubber-band line over several clicks, and a double-click validates and simplifies it and adds it
' as a "Shoreline" graphic. Option Strict Off lets the hook and geometry assignments cast at run
' time.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Utility.CATIDs
Imports System.Runtime.InteropServices

' **********************************************************************************************
' CToolDrawPoint - Draw points command and tool
<Guid("f27fb98f-a9a6-4160-950f-3e4316022200")> _
Public Class CToolDrawPoint
    Implements ESRI.ArcGIS.SystemUI.ICommand
    Implements ESRI.ArcGIS.SystemUI.ITool
    ''' <summary>
    ''' m_pApp is set in OnCreate. The document, active view and screen display are cached in
    ''' OnClick; OnMouseDown uses the document.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMxDoc As IMxDocument
    Private m_pActiveView As IActiveView
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' Holds the calling function, log category and log path. Each helper the tool creates is given
    ''' these three values, so it logs under the same settings as the tool.
    ''' </summary>
    Private m_CLogMessage As CLogMessage

#Region "Class constructors and destructors"
    ' *************************************************************************************
    ' Sub: Class constructors and destructors
    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As norbelorLogCategory, ByVal logPath As norbelorLogPath)
        ' Set module level log category and path
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub
#End Region

#Region "Overriden Class Methods"
    ' *************************************************************************************
    ' Name: COM Registration Function

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)

        'Register and unregister the Function
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Runs during COM unregistration and removes the key that Reg added to the ArcMap commands
    ''' category.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)

        MxCommands.Unregister(regKey)

    End Sub
    ' *************************************************************************************
    ' Name: ICommand.Bitmap
    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Caption
    Private ReadOnly Property ICommand_Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            ' Caption is the button or menu text. The empty Bitmap, Category, Checked and Cursor
            ' getters return 0, Nothing or False.
            ICommand_Caption = "Draw point"
        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Category
    Private ReadOnly Property ICommand_Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Checked
    Private ReadOnly Property ICommand_Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Enabled
    Private ReadOnly Property ICommand_Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            ' The command reports itself enabled in every state; nothing here checks for an open
            ' document or map.
            ICommand_Enabled = True
        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.HelpContextID
    Private ReadOnly Property ICommand_HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.HelpFile
    Private ReadOnly Property ICommand_HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Message
    Private ReadOnly Property ICommand_Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            ICommand_Message = "Draw a point"
        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Name
    Private ReadOnly Property ICommand_Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            ' Fixed command name, distinct from the line tool's "DrawLine".
            ICommand_Name = "DrawPoint"
        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Tooltip
    Private ReadOnly Property ICommand_Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            ICommand_Tooltip = "Point Draw Tool"
        End Get
    End Property
    ' *************************************************************************************
    ' Name: ITool.Cursor
    Public ReadOnly Property Cursor() As Integer Implements ESRI.ArcGIS.SystemUI.ITool.Cursor
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.OnClick
    Private Sub ICommand_OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        ' Get the Current Map Document
        m_pMxDoc = m_pApp.Document
        ' The view and display are taken from the document at click time; clicking the command
        ' again re-reads them.
        m_pActiveView = m_pMxDoc.ActiveView
        m_pScreenDisplay = m_pActiveView.ScreenDisplay

    End Sub
    ' *************************************************************************************
    ' Name: ICommand.OnCreate
    Private Sub ICommand_OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        ' Set module level application variable
        If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
            ' Any other hook leaves m_pApp as Nothing. The assignment compiles without a cast
            ' because Option Strict is off.
            m_pApp = hook
        End If
    End Sub
    ' *************************************************************************************
    ' Name: ITool.Deactivate
    Private Function ITool_Deactivate() As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.Deactivate
        ' Returning True lets ArcMap switch tools at any time; the point tool keeps no
        ' half-finished state that would need clearing.
        ITool_Deactivate = True
    End Function
    ' *************************************************************************************
    ' Name: ITool.OnContextMenu
    Private Function ITool_OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.OnContextMenu
    End Function
    ' *************************************************************************************
    ' Name: ITool.OnDblClick
    Private Sub ITool_OnDblClick() Implements ESRI.ArcGIS.SystemUI.ITool.OnDblClick
    End Sub
    ' *************************************************************************************
    ' Name: ITool.OnKeyDown
    Private Sub ITool_OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyDown
    End Sub
    ' *************************************************************************************
    ' Name: ITool.OnKeyUp
    Private Sub ITool_OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyUp

    End Sub
    ' *************************************************************************************
    ' Name: ITool.OnMouseDown
    Private Sub ITool_OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseDown
        ' The x and y pixel arguments are not used. The point comes from the document's
        ' CurrentLocation, which is in map units, so OnClick must already have set m_pMxDoc.
        Dim pCurrentPoint As IPoint
        Dim CGraphics As CGraphics

        ' Get the current location of the pointer 
        pCurrentPoint = m_pMxDoc.CurrentLocation

        ' Add a graphic and highlight a point at this location
        CGraphics = New CGraphics(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
        ' A new CGraphics is built on each click with the tool's log settings. The "Point" tag
        ' given here is the one the next call toggles, so the two strings must stay equal.
        CGraphics.AddCreatePoint(pCurrentPoint, m_pMxDoc, "Point")
        ' The point graphics are made visible and CurrentTool is then cleared, so each activation
        ' of the tool places exactly one point.
        CGraphics.ToggleGraphicsVisibility(m_pMxDoc, "Point", True)

        ' Disable tool
        m_pApp.CurrentTool = Nothing

    End Sub
    ' *************************************************************************************
    ' Name: ITool.OnMouseMove
    Private Sub ITool_OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseMove
    End Sub
    ' *************************************************************************************
    ' Name: ITool.OnMouseUp
    Private Sub ITool_OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseUp
    End Sub
    ' *************************************************************************************
    ' Name: ITool.Refresh
    Public Sub Refresh(ByVal hdc As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.Refresh
    End Sub
#End Region

End Class


' **********************************************************************************************
' CToolDrawLine - Draw line command and tool
<Guid("97a9a4ea-9d9f-487c-978d-317037da804d")> _
Public Class CToolDrawLine
    Implements ESRI.ArcGIS.SystemUI.ICommand
    Implements ESRI.ArcGIS.SystemUI.ITool
    ''' <summary>
    ''' Set in OnCreate. Used to read the document, and in DisableDrawTool to drop the current tool.
    ''' </summary>
    Private m_pApp As ESRI.ArcGIS.Framework.IApplication
    Private m_pMxDoc As IMxDocument
    ''' <summary>
    ''' Screen display handed to the line feedback when a line starts; OnClick and Refresh keep it
    ''' current.
    ''' </summary>
    Private m_pScreenDisplay As IScreenDisplay
    ''' <summary>
    ''' The line in progress; Nothing means no line has been started. The first OnMouseDown creates
    ''' it and later clicks add vertices. OnDblClick and Deactivate stop it and set it back to
    ''' Nothing.
    ''' </summary>
    Private m_pNewLineFeedback As INewLineFeedback
    Private m_pStatusBar As IStatusBar
    Private m_CLogMessage As CLogMessage

#Region "Class constructors and destructors"
    ' *************************************************************************************
    ' Sub: Class constructors and destructors
    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As norbelorLogCategory, ByVal logPath As norbelorLogPath)
        ' Set module level log category and path
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)
    End Sub
#End Region

#Region "Classes Overriden Methods"
    ' *************************************************************************************
    ' Name: COM Registration Function

    <ComRegisterFunction()> Public Shared Sub Reg(ByVal regKey As String)

        'Register and unregister the Function
        MxCommands.Register(regKey)

    End Sub

    ''' <summary>
    ''' Unregistration counterpart of Reg for the line tool, run when the assembly is unregistered
    ''' for COM.
    ''' </summary>
    <ComUnregisterFunction()> Public Shared Sub Unreg(ByVal regKey As String)

        MxCommands.Unregister(regKey)

    End Sub
    ' *************************************************************************************
    ' Name: ICommand.Bitmap
    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Caption
    Private ReadOnly Property ICommand_Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            ICommand_Caption = "Draw line"
        End Get

    End Property
    ' *************************************************************************************
    ' Name: ICommand.Category
    Private ReadOnly Property ICommand_Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Checked
    Private ReadOnly Property ICommand_Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Enabled
    Private ReadOnly Property ICommand_Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            ICommand_Enabled = True
        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.HelpContextID
    Private ReadOnly Property ICommand_HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.HelpFile
    Private ReadOnly Property ICommand_HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Message
    Private ReadOnly Property ICommand_Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            ' Message is the longer status text; the caption, name and tooltip stay short.
            ICommand_Message = "Draw a polyline"
        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Name
    Private ReadOnly Property ICommand_Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            ICommand_Name = "DrawLine"
        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.Tooltip
    Private ReadOnly Property ICommand_Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            ICommand_Tooltip = "Line Draw Tool"
        End Get
    End Property
    ' *************************************************************************************
    ' Name: ICommand.OnClick
    Private Sub ICommand_OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        ' Get the Current Map Document
        m_pMxDoc = m_pApp.Document
        ' The display is read here, before any mouse event, because OnMouseDown hands it to the
        ' new line feedback.
        m_pScreenDisplay = m_pMxDoc.ActiveView.ScreenDisplay

    End Sub
    ' *************************************************************************************
    ' Name: ICommand.OnCreate
    Private Sub ICommand_OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate

        If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
            ' As in the point tool, only an ArcMap application is kept; otherwise m_pApp stays
            ' Nothing and later document reads have nothing to work from.
            m_pApp = hook
        End If


    End Sub
    ' *************************************************************************************
    ' Name: ITool.Deactivate
    Private Function ITool_Deactivate() As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.Deactivate
        ' Returning True lets ArcMap switch to another tool at any time. An unfinished line is
        ' stopped and cleared, as OnDblClick does, so the next OnMouseDown starts a fresh line.
        If Not m_pNewLineFeedback Is Nothing Then m_pNewLineFeedback.Stop()
        m_pNewLineFeedback = Nothing
        ITool_Deactivate = True
    End Function
    ' *************************************************************************************
    ' Name: ITool.OnContextMenu
    Private Function ITool_OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.OnContextMenu
    End Function
    ' *************************************************************************************
    ' Name: ITool.OnDblClick
    Private Sub ITool_OnDblClick() Implements ESRI.ArcGIS.SystemUI.ITool.OnDblClick
        ' pCGeometry and pCGraphics are only created on the success path, after the line has
        ' passed both checks.
        Dim pGeom As IGeometry, pCGeometry As CGeometry, pCGraphics As CGraphics
        Dim pMap As IMap, pMouseCursor As IMouseCursor

        ' Stop drawing line
        pGeom = m_pNewLineFeedback.Stop
        ' The feedback is cleared before any check, so every exit from this handler, including the
        ' error paths, leaves no line in progress. A reactivated tool therefore starts a fresh
        ' line on its next click.
        m_pNewLineFeedback = Nothing

        ' Show hourglass cursor
        pMouseCursor = New MouseCursor
        ' DisableDrawTool resets the pointer to the default cursor. All three exits from this
        ' handler call it, so the busy cursor never outlives the handler.
        pMouseCursor.SetCursor(2)

        Dim pTopoOp2 As ITopologicalOperator2

        ' A Nothing geometry is reported to the user and the tool is dropped; the user must pick
        ' the tool again to retry.
        If (pGeom Is Nothing) Then
            MsgBox("The shape drawn is not a line." & vbNewLine & "Please try again.", MsgBoxStyle.Critical, "Stream Limit")
            ' DisableDrawTool refreshes the view, clears the current tool and restores the cursor,
            ' so the failed sketch disappears from the screen.
            DisableDrawTool()
            Exit Sub
        Else

            ' Check if the input polyline is simple
            Dim pPolyLine As IPolyline

            ' Get a line shape and create a polyline object
            pPolyLine = pGeom
            ' Both assignments are run-time casts allowed by Option Strict Off. The feedback
            ' geometry is treated as a polyline and then queried for its topological operator.
            pTopoOp2 = pPolyLine

            ' Check is polyline is simple
            If Not pTopoOp2.IsSimple Then
                ' IsSimple is tested on the raw sketch, before the spatial reference is set and
                ' before simplification. A failing line is discarded, not repaired.
                MsgBox("The line should not intersect itself." & vbNewLine & "Please try again", MsgBoxStyle.Critical, "Invalid Line")
                ' Same exit as the Nothing case; no graphic is created for the rejected line.
                DisableDrawTool()
                Exit Sub
            Else
                ' Simplify the polyline
                pCGeometry = New CGeometry(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

                ' Set the spatial reference of polyline to match current map
                pMap = m_pMxDoc.FocusMap
                ' The sketch vertices came from CurrentLocation in map units, so the geometry is
                ' tagged with the focus map's spatial reference before it is simplified and drawn.
                pGeom.SpatialReference = pMap.SpatialReference

                ' Simplify the polyline
                pCGeometry.SimplifyNorbelor(pGeom)

                ' Draw the line as a graphic object
                pCGraphics = New CGraphics(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
                ' The "Shoreline" tag passed here is the one toggled visible on the next line, so
                ' both strings must change together.
                pCGraphics.AddCreateLine(pGeom, m_pMxDoc, "Shoreline")
                pCGraphics.ToggleGraphicsVisibility(m_pMxDoc, "Shoreline", True)

                ' Disable tool
                DisableDrawTool()
            End If
        End If


    End Sub
    ' *************************************************************************************
    ' -> Called by: OnDblClick
    ' Name: DisableDrawTool
    Private Sub DisableDrawTool()

        ' Refresh the map
        m_pMxDoc.ActiveView.Refresh()

        ' Disable tool
        m_pApp.CurrentTool = Nothing

        ' Set the pointer back to the default cursor
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

    End Sub

    ' *************************************************************************************
    ' Name: ITool.OnKeyDown
    Private Sub ITool_OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyDown
    End Sub
    ' *************************************************************************************
    ' Name: ITool.OnKeyUp
    Private Sub ITool_OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyUp

    End Sub
    ' *************************************************************************************
    ' Name: ITool.OnMouseDown
    Private Sub ITool_OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseDown
        ' The x and y arguments are ignored; each vertex is the document's CurrentLocation in map
        ' units.
        Dim pCurrentPoint As IPoint

        ' Get the current location of the pointer 
        pCurrentPoint = m_pMxDoc.CurrentLocation

        ' If first time a click is recorded, create new instance and start a new line.
        ' Other wise, just add point to the m_pnewlinefeedback
        If m_pNewLineFeedback Is Nothing Then
            ' First click: a new feedback is created and started at this point. Every later click
            ' reaches the Else branch until a double-click or Deactivate resets the field.
            m_pNewLineFeedback = New NewLineFeedback

            ' The feedback's default symbol is cast to a simple line symbol so that its style can
            ' be set to solid.
            With CType(m_pNewLineFeedback.Symbol, ISimpleLineSymbol)
                .Style = esriSimpleLineStyle.esriSLSSolid
            End With

            ' Display must be set before Start so that the rubber band draws on the current screen
            ' display, which comes from OnClick or Refresh.
            m_pNewLineFeedback.Display = m_pScreenDisplay
            ' Start anchors the first vertex at the click. From here on, OnMouseMove draws the
            ' moving segment from the last vertex to the pointer.
            m_pNewLineFeedback.Start(pCurrentPoint)

        Else
            ' Each later click adds a vertex at the pointer's map location.
            m_pNewLineFeedback.AddPoint(pCurrentPoint)
        End If

    End Sub
    ' *************************************************************************************
    ' Name: ITool.OnMouseMove
    Private Sub ITool_OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseMove
        ' There is no feedback before the first click, so pointer moves are ignored until a line
        ' has been started.
        If (Not m_pNewLineFeedback Is Nothing) Then
            m_pNewLineFeedback.MoveTo(m_pMxDoc.CurrentLocation)
        End If

    End Sub
    ' *************************************************************************************
    ' Name: ITool.OnMouseUp
    Private Sub ITool_OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseUp

    End Sub
    ' *************************************************************************************
    ' Name: ITool.Cursor
    Public ReadOnly Property Cursor() As Integer Implements ESRI.ArcGIS.SystemUI.ITool.Cursor
        Get

        End Get
    End Property
    ' *************************************************************************************
    ' Name: ITool.Refresh
    Public Sub Refresh(ByVal hdc As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.Refresh
        ' Runs on each tool refresh and re-reads the document and display, which keeps
        ' m_pScreenDisplay current for the next line. A feedback already started keeps the display
        ' it was given at Start. The hdc argument is not used.
        m_pMxDoc = m_pApp.Document
        m_pScreenDisplay = m_pMxDoc.ActiveView.ScreenDisplay
    End Sub
#End Region

End Class
