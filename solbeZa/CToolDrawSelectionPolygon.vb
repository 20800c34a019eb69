Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Utility.CATIDs

Imports System.Runtime.InteropServices

''' <summary>
''' COM class id used when the tool is registered; changing it makes ArcMap treat this as a
''' different command.
''' </summary>
<Guid("d6f386fa-1bc9-4c91-8fe1-5d0606eb4161")> _
Public Class CToolDrawSelectionPolygon
    Implements ICommand
    Implements ITool
    Implements ICommandItem

#Region "Win32"
    Private Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean
#End Region

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class in the ArcMap commands category, so it can be added to a toolbar.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Class Instance Declarations"
    Private m_pApp As IApplication
    Private m_pMxDoc As IMxDocument
    Private m_pActiveView As IActiveView
    Private m_pScreenDisplay As IScreenDisplay
    Private m_pNewPolygonFeedback As INewPolygonFeedback
    Private m_CLogMessage As CLogMessage
    Private m_pLayer As ILayer
#End Region


    ''' <summary>
    ''' Loaded from a resource embedded in this assembly under the name solbeZa.cross.cur. Field
    ''' initializers run before the constructor body.
    ''' </summary>
    Private m_Cursor As New System.Windows.Forms.Cursor(Me.GetType().Assembly.GetManifestResourceStream("solbeZa.cross.cur"))
    Private m_hCursor As IntPtr

    ''' <summary>
    ''' The cursor handle is taken once here; the Cursor property returns it for as long as the tool
    ''' exists.
    ''' </summary>
    Public Sub New(ByVal CLogMessage As CLogMessage, ByRef pLayer As ILayer)
        'Cursor
        If Not (m_Cursor Is Nothing) Then m_hCursor = m_Cursor.Handle
        m_pLayer = pLayer
        m_CLogMessage = CLogMessage
    End Sub

#Region "ICommand Implementations"
    ''' <summary>
    ''' Getters left empty return the type's default: 0, False or Nothing.
    ''' </summary>
    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get

        End Get
    End Property

    Private ReadOnly Property ICommand_Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Draw polygon"
        End Get
    End Property

    Private ReadOnly Property ICommand_Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get

        End Get
    End Property

    Private ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get

        End Get
    End Property

    Public ReadOnly Property Cursor() As Integer Implements ESRI.ArcGIS.SystemUI.ITool.Cursor
        Get
            Return m_hCursor.ToInt32
        End Get
    End Property

    Private ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Return True
        End Get
    End Property

    Private ReadOnly Property ICommand_HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get

        End Get
    End Property

    Private ReadOnly Property ICommand_HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get

        End Get
    End Property

    Private ReadOnly Property ICommand_Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Return "Draw a polygon."
        End Get
    End Property

    Private ReadOnly Property ICommand_Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "DrawPolygon"
        End Get
    End Property

    ''' <summary>
    ''' OnMouseDown uses m_pMxDoc and m_pScreenDisplay, so this must run before the first click. It
    ''' relies on OnCreate having received an IMxApplication hook; otherwise m_pApp is Nothing and
    ''' this fails.
    ''' </summary>
    Private Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        'Application reference has been set in the OnCreate method and 
        'it is now safe to access the IDocument interface of the application
        m_pMxDoc = CType(m_pApp.Document, IMxDocument)
        'Document active view
        m_pActiveView = m_pMxDoc.ActiveView
        'Display screen
        m_pScreenDisplay = m_pActiveView.ScreenDisplay
    End Sub

    Private Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        'It is assumed the hook object represents the application object
        If TypeOf hook Is IMxApplication Then
            m_pApp = CType(hook, IApplication)
        End If
    End Sub


    Private ReadOnly Property ICommand_Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Draw a polygon"
        End Get
    End Property

#End Region

#Region "ITool Implementations"
    ''' <summary>
    ''' Returning True lets ArcMap switch to another tool at any time, even while a sketch is in
    ''' progress; an unfinished sketch is stopped and cleared, so the next click starts a new one.
    ''' </summary>
    Private Function Deactivate() As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.Deactivate
        If Not m_pNewPolygonFeedback Is Nothing Then m_pNewPolygonFeedback.Stop()
        m_pNewPolygonFeedback = Nothing
        Return True
    End Function

    Private Function OnContextMenu(ByVal x As Integer, ByVal y As Integer) As Boolean Implements ESRI.ArcGIS.SystemUI.ITool.OnContextMenu

    End Function

    Private Sub OnDblClick() Implements ESRI.ArcGIS.SystemUI.ITool.OnDblClick
        ' Holds the last step reached; both handlers write it to the log, so a logged value tells
        ' which step failed.
        Dim intErrTracker As Integer
        Try
            intErrTracker = 1

            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor

            intErrTracker = 2
            'if drawing the polygon is done then execute code
            Dim pGeom As IGeometry = m_pNewPolygonFeedback.Stop 'cache the final geometry
            intErrTracker = 3
            Dim norbelorGeom As New CGeometry(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)
            Dim norbelorGraphics As New CGraphics(m_CLogMessage.CallingFunction, m_CLogMessage.LogCategory, m_CLogMessage.LogPath)

            intErrTracker = 4

            If pGeom Is Nothing Then     'only continue if the geometry is valid
                intErrTracker = 5
                MsgBox("The shape drawn is not a polygon." & vbNewLine & "Please try again.", MsgBoxStyle.Critical, "Invalid Polygon")
            Else
                intErrTracker = 6

                ' m_pLayer must be a feature layer; any other layer fails this cast and the
                ' exception is only logged.
                Dim pFLayer As IFeatureLayer = CType(m_pLayer, IFeatureLayer)
                Dim pFClass As IFeatureClass = pFLayer.FeatureClass
                Dim pGeoDataset As IGeoDataset = CType(pFClass, IGeoDataset)
                ' Project changes pGeom in place into the layer's spatial reference, so the filter
                ' geometry and the stored shapes share one coordinate system.
                pGeom.Project(pGeoDataset.SpatialReference)
                intErrTracker = 7

                Dim pSpatialFilter As ISpatialFilter = New SpatialFilterClass
                With pSpatialFilter
                    ' The layer's shape field must be named SHAPE for this filter to run.
                    .GeometryField = "SHAPE"
                    ' Contains selects only features lying wholly inside the sketch; features that
                    ' cross its boundary are left out.
                    .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                    .Geometry = pGeom
                End With

                intErrTracker = 8
                ' The result replaces the layer's current selection; nothing is added to an
                ' earlier one.
                Dim pSelectionSet As ISelectionSet = pFClass.Select(pSpatialFilter, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, Nothing)

                Dim pFeatureSelection As IFeatureSelection = CType(pFLayer, IFeatureSelection)
                ' Assign the new set before calling SelectionChanged, so listeners read the
                ' updated selection.
                pFeatureSelection.SelectionSet = pSelectionSet
                pFeatureSelection.SelectionChanged()
                intErrTracker = 9
                ' Only the selection phase is redrawn, not the whole map.
                m_pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            End If
            intErrTracker = 10
            'reset the feedback so a new polygon can be constructed
            m_pNewPolygonFeedback = Nothing
            intErrTracker = 11
            'since the sketch is complete, set it back to the arrow
            m_pApp.CurrentTool = Nothing
            ' Redraw the graphics phase so what the sketch drew on screen is removed.
            m_pActiveView.PartialRefresh(esriViewDrawPhase.esriViewGraphics, Nothing, Nothing)
        Catch exc As COMException
            ' This sets CallingFunction on the CLogMessage object passed to the constructor, so
            ' the caller sees the new value on later logging too.
            m_CLogMessage.CallingFunction = "solbeZa.CToolDrawSelectionPolygon.OnDblClick"
            m_CLogMessage.LogMessageNew("COM exception: " & exc.ErrorCode.ToString & ", " & exc.Message & ": intErrTracker = " & intErrTracker)
        Catch exc As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CToolDrawSelectionPolygon.OnDblClick"
            m_CLogMessage.LogMessageNew("System exception: " & exc.Message & ": intErrTracker = " & intErrTracker)
        Finally
            ' After a failure too, the stopped sketch is dropped and the wait cursor ends, so the
            ' next click starts a new polygon.
            m_pNewPolygonFeedback = Nothing
            System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
        End Try
    End Sub

    Private Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyDown
    End Sub

    Private Sub OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnKeyUp
    End Sub

    'The code below constructs a new feedback object when the user clicks on the 
    'Map control or adds a vertex to an existing NewPolygonFeedback object.
    Private Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseDown
        ' The map location of the pointer is used; the pixel arguments x and y are ignored.
        Dim pClickPoint As IPoint = m_pMxDoc.CurrentLocation

        'if the feedback object has not yet been defined, define it and place the 
        'first vertex on the feedback object
        If m_pNewPolygonFeedback Is Nothing Then
            ' The first click creates the feedback and starts the polygon; every later click until
            ' the double-click adds a vertex.
            m_pNewPolygonFeedback = New NewPolygonFeedback
            Dim pSimpleLineSym As ISimpleLineSymbol = CType(m_pNewPolygonFeedback.Symbol, ISimpleLineSymbol)
            With pSimpleLineSym
                .Style = esriSimpleLineStyle.esriSLSSolid
            End With
            ' Draws on the display cached in OnClick.
            m_pNewPolygonFeedback.Display = m_pScreenDisplay

            'Initially place the polygon feedback at the location where the user clicked
            m_pNewPolygonFeedback.Start(pClickPoint)
        Else
            'Add a vertex to the existing feedback polygon at the location where the
            'user clicked
            m_pNewPolygonFeedback.AddPoint(pClickPoint)
        End If
    End Sub

    'Within the MouseMove event of the tool the feedback object is updated with 
    'the location of the mouse to dynamically display the polygon.
    Private Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseMove
        'Make sure NewPolygonFeedback object has been defined
        If (Not m_pNewPolygonFeedback Is Nothing) Then
            ' Before the first click there is no feedback, so mouse moves are ignored.
            'Move the polygon feedback as the mouse moves
            m_pNewPolygonFeedback.MoveTo(m_pMxDoc.CurrentLocation)
        End If
    End Sub

    Private Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.OnMouseUp
    End Sub

    Public Sub Refresh(ByVal hdc As Integer) Implements ESRI.ArcGIS.SystemUI.ITool.Refresh
    End Sub

#End Region

#Region "ICommandItem Implementations"
    Public Property Action() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Action
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public ReadOnly Property BuiltIn() As Boolean Implements ESRI.ArcGIS.Framework.ICommandItem.BuiltIn
        Get
        End Get
    End Property

    Public Property Caption() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Caption
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Category
        Get
        End Get
    End Property

    Public ReadOnly Property Command() As ESRI.ArcGIS.SystemUI.ICommand Implements ESRI.ArcGIS.Framework.ICommandItem.Command
        Get
        End Get
    End Property

    Public Sub Delete() Implements ESRI.ArcGIS.Framework.ICommandItem.Delete
    End Sub

    Public Sub Execute() Implements ESRI.ArcGIS.Framework.ICommandItem.Execute
    End Sub

    Public Property FaceID() As Object Implements ESRI.ArcGIS.Framework.ICommandItem.FaceID
        Get
        End Get
        Set(ByVal Value As Object)
        End Set
    End Property

    Public Property Group() As Boolean Implements ESRI.ArcGIS.Framework.ICommandItem.Group
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Public Property HelpContextID() As Integer Implements ESRI.ArcGIS.Framework.ICommandItem.HelpContextID
        Get
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Property HelpFile() As String Implements ESRI.ArcGIS.Framework.ICommandItem.HelpFile
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public ReadOnly Property ID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.Framework.ICommandItem.ID
        Get
            ' A new UID object is created on every call, with the same fixed value each time.
            Dim pid As UID = New UIDClass
            pid.Value = "{b0ded3a6-8c13-40b5-916e-da706f827dcf}"
            Return pid
        End Get
    End Property

    Public ReadOnly Property Index() As Integer Implements ESRI.ArcGIS.Framework.ICommandItem.Index
        Get
        End Get
    End Property

    Public Property Message() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Message
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property Name() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Name
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public ReadOnly Property Parent() As ESRI.ArcGIS.Framework.ICommandBar Implements ESRI.ArcGIS.Framework.ICommandItem.Parent
        Get
        End Get
    End Property

    Public Sub Refresh() Implements ESRI.ArcGIS.Framework.ICommandItem.Refresh
    End Sub

    Public Sub Reset() Implements ESRI.ArcGIS.Framework.ICommandItem.Reset
    End Sub

    Public Property Style() As ESRI.ArcGIS.SystemUI.esriCommandStyles Implements ESRI.ArcGIS.Framework.ICommandItem.Style
        Get
        End Get
        Set(ByVal Value As ESRI.ArcGIS.SystemUI.esriCommandStyles)
        End Set
    End Property

    Public Property Tag() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Tag
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property Tooltip() As String Implements ESRI.ArcGIS.Framework.ICommandItem.Tooltip
        Get
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public ReadOnly Property Type() As ESRI.ArcGIS.Framework.esriCommandTypes Implements ESRI.ArcGIS.Framework.ICommandItem.Type
        Get
        End Get
    End Property

#End Region
End Class
