''' <summary>
''' Fixed COM GUID; changing it changes the class identity that COM clients see.
''' </summary>
<System.Runtime.InteropServices.Guid("789b3d4b-3254-42a6-84eb-9c856daddbf8")> _
Public Class CSystem
    'solbeZa CSystem class
    'Miscellaneous system functions

#Region " Class Data "

    'Log file message
    Private m_CLogMessage As CLogMessage

    ''' <summary>
    ''' Compared against UCase of the GxObject Category, so these constants must stay uppercase.
    ''' </summary>
    Private Const m_strFolder As String = "FOLDER"
    Private Const m_strPersonalGDB As String = "PERSONAL GEODATABASE"

#End Region

#Region " Class Constructor "

    ''' <summary>
    ''' The logger created here is used by every Catch in the class. Most methods log and swallow
    ''' exceptions and return a default (False, Nothing or ""), so callers should check results.
    ''' </summary>
    Public Sub New(ByVal strCallingFunction As String, _
                   ByVal logCategory As norbelorLogCategory, _
                   ByVal logPath As norbelorLogPath)

        'Instantiate the log file and write a file
        '  for starting
        m_CLogMessage = New CLogMessage(strCallingFunction, logCategory, logPath)

    End Sub

#End Region

#Region " Class Functions "

    Public Sub ClearCollection(ByRef InCollection As Collection)

        ' Clears a Collection
        Dim i As Integer
        Try
            i = 1
            ' Collection indexes are 1-based and shift down after each Remove, so index 1 is
            ' removed until the collection is empty.
            Do While InCollection.Count > 0
                InCollection.Remove(1)
                i = i + 1
            Loop
            ' InCollection is ByRef, so the caller's variable becomes Nothing. Other references to
            ' the same Collection see it empty.
            InCollection = Nothing
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.ClearCollection"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try

    End Sub

    Public Sub DisableControls(ByRef theForm As Form, ByRef blnDisable As Boolean)
        'Enable or Disable the controls of a form passed in
        'If blnDisable = True then disable
        'If blnDisable = False, then enable the controls
        Dim ctl As Control

        ' Only direct children of the form are set. Controls inside a disabled container are
        ' disabled along with it by Windows Forms.
        For Each ctl In theForm.Controls
            ctl.Enabled = Not blnDisable
        Next ctl
        ' Processes pending messages so the new enabled state is painted before the caller carries
        ' on.
        Application.DoEvents()
    End Sub

    Public Function Enable3DAnalyst() As Boolean

        Dim missing As Object
        Dim aoUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass()
        Try
            ' True is set first. Any exception while adding or enabling the extension is treated
            ' as no licence: it is logged, the user is warned, and False is returned.
            Enable3DAnalyst = True
            Dim extensionManager As ESRI.ArcGIS.esriSystem.IExtensionManager
            Dim extensionAdmin As ESRI.ArcGIS.esriSystem.IExtensionManagerAdmin
            Dim pExtension As ESRI.ArcGIS.esriSystem.IExtension
            Dim pExtConfig As ESRI.ArcGIS.esriSystem.IExtensionConfig

            extensionManager = New ESRI.ArcGIS.esriSystem.ExtensionManagerClass()
            extensionAdmin = extensionManager
            aoUID.Value = "esri3DAnalystUI.DddEnvironment"
            extensionAdmin.AddExtension(aoUID, missing)

            pExtension = extensionManager.FindExtension(aoUID)
            pExtConfig = pExtension
            pExtConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled
        Catch ex As Exception
            Enable3DAnalyst = False
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.Enable3DAnalyst"
            m_CLogMessage.LogMessageNew("Failed in 3D Analyst License Checking, Error: " & ex.Message)
            MsgBox("Use of this functionality requires a license for the 3D Analyst extension.", MsgBoxStyle.Exclamation, "3D Analyst License")
        End Try

    End Function

    Public Function EnableSpatialAnalyst() As Boolean

        Dim missing As Object
        Dim aoUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass()
        Try
            ' Same as Enable3DAnalyst: any exception means False, a log entry and a warning.
            EnableSpatialAnalyst = True
            Dim extensionManager As ESRI.ArcGIS.esriSystem.IExtensionManager
            Dim extensionAdmin As ESRI.ArcGIS.esriSystem.IExtensionManagerAdmin
            Dim pExtension As ESRI.ArcGIS.esriSystem.IExtension
            Dim pExtConfig As ESRI.ArcGIS.esriSystem.IExtensionConfig

            extensionManager = New ESRI.ArcGIS.esriSystem.ExtensionManagerClass()
            extensionAdmin = extensionManager
            aoUID.Value = "esriSpatialAnalystUI.SAExtension"
            extensionAdmin.AddExtension(aoUID, missing)

            pExtension = extensionManager.FindExtension(aoUID)
            pExtConfig = pExtension
            pExtConfig.State = ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled
        Catch ex As Exception
            EnableSpatialAnalyst = False
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.EnableSpatialAnalyst"
            m_CLogMessage.LogMessageNew("Failed in Spatial Analyst License Checking, Error: " & ex.Message)
            MsgBox("Use of this functionality requires a license for the Spatial Analyst extension.", MsgBoxStyle.Exclamation, "Spatial Analyst License")
        End Try

    End Function

    Private Sub ExecuteMoveUp(ByRef pApp As ESRI.ArcGIS.Framework.IApplication)

        'Make a UID for MoveUp
        Dim pUID As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass()
        pUID.Value = "esriCatalogUI.MoveUp"

        'Find  the command in the tools menu
        Dim pCommandItem As ESRI.ArcGIS.Framework.ICommandItem = pApp.Document.CommandBars.Find(pUID)
        ' No Try here, so a failure reaches the caller; ReleaseCatalogLock logs it.
        pCommandItem.Execute()
    End Sub

    ''' <summary>
    ''' Returns the chosen folder, "" on cancel, and Nothing if an exception occurs.
    ''' </summary>
    Public Function FClassSaveDialog(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, _
                                     ByVal savePath As SaveDialogPath, _
                                     ByVal strStartPath As String) As String

        Dim intErrTracker As Integer
        Dim fbdFolder As FolderBrowserDialog

        Try
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.FClassSaveDialog"
            m_CLogMessage.LogMessageNew("Entering")

            ' intErrTracker records the last step reached, so the log shows where a failure
            ' happened.
            intErrTracker = 1
            fbdFolder = New FolderBrowserDialog

            intErrTracker = 2
            With fbdFolder
                .Description = "Select the directory to save the feature class"
                .ShowNewFolderButton = True
                If savePath = SaveDialogPath.MxDPath Then
                    .SelectedPath = MxdPath(pApp)
                ElseIf savePath = SaveDialogPath.UserDefined Then
                    .SelectedPath = strStartPath
                End If
            End With

            intErrTracker = 3
            Dim diaResult As System.Windows.Forms.DialogResult
            diaResult = fbdFolder.ShowDialog()
            If diaResult = System.Windows.Forms.DialogResult.OK Then
                FClassSaveDialog = fbdFolder.SelectedPath
            Else
                FClassSaveDialog = ""
            End If

        Catch ex As System.Exception
            m_CLogMessage.CallingFunction = "norbelorCreateAdd.modCreateAdd.FClassSaveDialog"
            m_CLogMessage.LogMessageNew("System exception: " & ex.Message & ": intErrTracker = " & intErrTracker)
        End Try
        Return FClassSaveDialog

    End Function

    Public Function FindComboBoxIndex(ByRef strName As String, _
                                      ByRef cboComboBox As System.Windows.Forms.ComboBox) As Integer

        Dim intJ As Integer
        Dim strItem As String

        ' Exact, case-sensitive match against each item converted to String; -1 when there is no
        ' match. There is no Try, so errors reach the caller.
        FindComboBoxIndex = -1
        For intJ = 0 To cboComboBox.Items.Count - 1
            strItem = cboComboBox.Items(intJ)
            If strName = strItem Then
                FindComboBoxIndex = intJ
                Exit For
            End If
        Next intJ

        Return FindComboBoxIndex

    End Function

    Public Function FindIntegerInCollection(ByVal colInput As Collection, _
                                            ByVal intSearchInteger As Integer, _
                                            Optional ByRef intIndex As Integer = -1, _
                                            Optional ByRef intNumTimesFound As Integer = 0) As Boolean

        ' Looks to see if input value in collection
        Dim i As Integer
        Dim intValue As Integer
        Try
            FindIntegerInCollection = False

            If colInput.Count = 0 Then
                Exit Function
            Else
                ' Scanning from last to first leaves intIndex at the lowest matching index.
                ' intNumTimesFound grows by one for every match. Example: 3,5,3 searched for 3
                ' gives intIndex 1 and adds 2 to the counter. With no match, intIndex keeps
                ' whatever the caller passed. Items must convert to Integer; errors are logged.
                For i = colInput.Count To 1 Step -1
                    intValue = colInput.Item(i)
                    If intValue = intSearchInteger Then
                        FindIntegerInCollection = True
                        intIndex = i    'This is the last one found
                        intNumTimesFound = intNumTimesFound + 1
                    End If
                Next i
            End If
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.FindIntegerInCollection"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try


    End Function

    Public Function FindStringInCollection(ByVal colInput As Collection, _
                                           ByVal strSearchString As String, _
                                           Optional ByRef intIndex As Integer = -1, _
                                           Optional ByRef intNumTimesFound As Integer = 0) As Boolean

        ' Looks to see if input value in collection
        Dim i As Integer
        Dim strValue As String
        Try
            FindStringInCollection = False

            If colInput.Count = 0 Then
                Exit Function
            Else
                ' Same backward scan as FindIntegerInCollection, but the comparison ignores case
                ' through UCase. The counter is only added to, so callers reset it first.
                For i = colInput.Count To 1 Step -1
                    strValue = colInput.Item(i)
                    If UCase(strValue) = UCase(strSearchString) Then
                        FindStringInCollection = True
                        intIndex = i    'This is the last one found
                        intNumTimesFound = intNumTimesFound + 1
                    End If
                Next i
            End If
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.FindStringInCollection"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Case-sensitive forward scan that stops at the first match. intIndex is set to -1 before the
    ''' search, so it is -1 whenever nothing matches.
    ''' </summary>
    Public Function FindStringInStringCollection(ByVal scInput As System.Collections.Specialized.StringCollection, _
                                                 ByVal strSearchString As String, _
                                                 ByRef intIndex As Integer) As Boolean

        ' Looks to see if input value in String Collection
        Dim i As Integer
        Dim strValue As String
        Try
            FindStringInStringCollection = False
            intIndex = -1

            If scInput.Count = 0 Then
                Exit Function
            Else
                For i = 0 To scInput.Count - 1
                    strValue = scInput.Item(i)
                    If strValue = strSearchString Then
                        FindStringInStringCollection = True
                        intIndex = i
                        Exit For
                    End If
                Next i
            End If
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.FindStringInStringCollection"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Builds a new collection; the input is unchanged and keys are not copied. The result exists
    ''' before the loop starts, so a failure returns an empty or partly filled collection.
    ''' </summary>
    Public Function FlipCollection(ByRef colInput As Collection) As Collection
        ' Flips a collection
        Dim i As Integer
        Try

            FlipCollection = New Collection

            For i = colInput.Count To 1 Step -1
                FlipCollection.Add(colInput(i))
            Next i

        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.FlipCollection"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Directory.Exists returns False for an empty, Nothing or invalid path, and when the caller
    ''' lacks permission; it does not throw.
    ''' </summary>
    Public Function FolderExists(ByRef strPath As String) As Boolean
        'Tells if path given is a directory
        Return System.IO.Directory.Exists(strPath)
    End Function

    Public Function GetEditor(ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As ESRI.ArcGIS.Editor.IEditor

        Dim pEdit As ESRI.ArcGIS.Editor.IEditor
        Dim pUID As ESRI.ArcGIS.esriSystem.IUID

        Try
            pUID = New ESRI.ArcGIS.esriSystem.UIDClass
            pUID.Value = "esriEditor.Editor"
            pEdit = pApp.FindExtensionByCLSID(pUID)
            ' FindExtensionByCLSID gives Nothing when the editor is not loaded. A message is
            ' shown, but Nothing is still returned, so callers must test the result. Exceptions
            ' are logged and Nothing is returned.
            If pEdit Is Nothing Then MsgBox("Editor is not found")

            GetEditor = pEdit

        Catch ex As System.Runtime.InteropServices.COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.GetEditor"
            m_CLogMessage.LogMessageNew("COM exception: " & ex.ErrorCode.ToString & ", " & ex.Message)
        Catch ex As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.GetEditor"
            m_CLogMessage.LogMessageNew("System exception: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Stops at the first rejected character. Letters, digits, space and underscore pass, as do
    ''' control characters and codes above 126. Example: "my_file" is valid; "my-file" is rejected
    ''' with "-" (45); "a.b" is rejected with "." (46). strBadChar is only set when the input is
    ''' invalid.
    ''' </summary>
    Public Sub InvalidFilenameChars(ByVal strInput As String, _
                                    ByRef blnInvalid As Boolean, _
                                    ByRef strBadChar As String)
        ' This is to check for characters that cannot be included in the filename.
        ' This was last updated with Windows2000 rules.

        Dim i As Integer
        Dim intLen As Integer
        Dim strChar As String
        Dim intAsciiCode As Integer

        blnInvalid = False
        ' An empty name counts as invalid, and strBadChar is returned as "".
        If strInput = "" Then
            blnInvalid = True
            strBadChar = strInput
        Else
            intLen = Len(strInput)
            For i = 1 To intLen
                strChar = Mid(strInput, i, 1)
                intAsciiCode = Asc(strChar)
                ' Rejected code ranges are 33-47, 58-64, 91-94, 96 and 123-126.
                If intAsciiCode >= 33 And intAsciiCode <= 47 Then
                    blnInvalid = True
                    strBadChar = strChar
                    Exit Sub
                ElseIf intAsciiCode >= 58 And intAsciiCode <= 64 Then
                    blnInvalid = True
                    strBadChar = strChar
                    Exit Sub
                ElseIf intAsciiCode >= 91 And intAsciiCode <= 94 Then
                    blnInvalid = True
                    strBadChar = strChar
                    Exit Sub
                ElseIf intAsciiCode = 96 Then
                    blnInvalid = True
                    strBadChar = strChar
                    Exit Sub
                ElseIf intAsciiCode >= 123 And intAsciiCode <= 126 Then
                    blnInvalid = True
                    strBadChar = strChar
                    Exit Sub
                End If
            Next i
        End If

    End Sub

    ''' <summary>
    ''' Zero gives negative infinity and a negative value gives NaN, with no exception. 1000 gives
    ''' 2.9999999999999996 rather than 3, so round before using the result as a whole number.
    ''' </summary>
    Public Function Log10Norbelor(ByRef dblValue As Double) As Double
        'Return Log10
        Return System.Math.Log(dblValue) / System.Math.Log(10)
    End Function

    Public Sub MakeDirectory(ByRef strPath As String, _
                             ByRef strNewFolder As String, _
                             ByRef blnMadeDirectory As Boolean)
        'Makes the NewFolder in the strPath

        On Error GoTo ErrorHandler

        ' Also True when the folder already exists.
        blnMadeDirectory = True
        If FolderExists(strPath & "\" & strNewFolder) Then Exit Sub

        'Make the new folder
        MkDir(strPath & "\" & strNewFolder)
        Exit Sub

ErrorHandler:
        ' VB runtime error numbers: 75 is path/file access error, 70 is permission denied, 76 is
        ' path not found. Each shows a message and returns False.
        Select Case Err.Number
            Case 75
                MsgBox(strPath & vbCrLf & "is not a valid path. Please select a different directory.", , "Working Directory")
                blnMadeDirectory = False
            Case 70
                MsgBox(strPath & vbCrLf & "has read-only access." & vbCrLf & "Please ensure the directory has write permission before continuing.", , "Read Only Directory")
                blnMadeDirectory = False
            Case 76
                MsgBox(strPath & vbCrLf & "is not a valid file path. Please select a different directory.", , "Working Directory")
                blnMadeDirectory = False
            Case Else
                blnMadeDirectory = False
                ' Any other error sets False and is re-raised to the caller.
                Err.Raise(Err.Number)
        End Select
    End Sub

    Public Function MxdPath(ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As String

        Dim pTemplates As ESRI.ArcGIS.Framework.ITemplates 'Templates on MRU list
        Dim intCount As Integer
        Dim strPath As String
        Dim strMxdName As String
        Dim strLastFullName As String
        Dim strFirstFullName As String

        Try
            pTemplates = pApp.Templates
            intCount = pTemplates.Count
            strFirstFullName = pTemplates.Item(0) 'Most recently used
            ' Takes the last entry of the Templates list. An empty list makes Item(-1) fail, which
            ' is logged, and Nothing is returned.
            strLastFullName = pTemplates.Item(intCount - 1) 'Least recently used
            ' ParseFullName keeps the trailing backslash, which is removed next. A name with no
            ' backslash gives an empty path, and Left with length -1 then throws, so the result is
            ' logged and Nothing.
            ParseFullName(strLastFullName, strPath, strMxdName)

            'Remove slash
            strPath = Left(strPath, Len(strPath) - 1)

            MxdPath = strPath

        Catch ex As System.Runtime.InteropServices.COMException
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.MxdPath"
            m_CLogMessage.LogMessageNew("COM exception: " & ex.ErrorCode.ToString & ", " & ex.Message)
        Catch ex As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.MxdPath"
            m_CLogMessage.LogMessageNew("System exception: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Example: "C:\maps\a.mxd" gives path "C:\maps\" and name "a.mxd"; the path keeps its trailing
    ''' backslash. The scan starts at the second-last character, so a trailing backslash stays with
    ''' the name: "C:\maps\" gives "C:\" and "maps\". With no backslash, the path is "" and the name
    ''' is the trimmed input. If the only backslash is the first character, both come back "".
    ''' </summary>
    Public Sub ParseFullName(ByVal strFullPath As String, ByRef strPath As String, ByRef strFileName As String)

        Dim i As Integer

        strPath = ""
        strFileName = ""
        i = InStr(strFullPath, "\")
        If i > 0 Then
            i = Len(strFullPath) - 1
            Do
                If Mid(strFullPath, i, 1) = "\" Then
                    Exit Do
                End If
                i = i - 1
            Loop While i >= 2
            If i > 1 Then
                strPath = Trim(Left(strFullPath, i))
                strFileName = Trim(Mid(strFullPath, i + 1))
            Else
                strPath = ""
                strFileName = ""
            End If
        Else
            strPath = ""
            strFileName = Trim(strFullPath)
        End If

    End Sub

    Public Sub ReleaseCatalogLock()
        'ArcCatalog keeps a lock on the workspace due to caching of workspace information
        'This is not removed by ESRI's sample code which unplugs the file geodatabase
        'from the Catlog tree with an event, therefore leaving a file lock on the gdb

        'I am using a work round that "moves" the catalog selection into the parent of the
        'geodatabase and then refreshes it.  This corectly removes the file lock in
        'Arccatalog

        'This section of code will execute the Move Up command from the Arccatalog
        'user interface if the geodatabase is currently highlighted in the catalog
        'The command is only available on the Commandbars not by interface methods

        'Code is also in place to cope with the user having the parent folders open

        Dim strParentCategory As String
        Dim strCategory As String
        Dim strFullName As String
        Dim strFileName As String

        Try

            'Get the catalog application
            Dim pAppROT As ESRI.ArcGIS.Framework.IAppROT 'Running app objects
            Dim pCatApp As ESRI.ArcGIS.CatalogUI.IGxApplication
            Dim pApp As ESRI.ArcGIS.Framework.IApplication
            Dim pGxObject As ESRI.ArcGIS.Catalog.IGxObject
            Dim pGxObject2 As ESRI.ArcGIS.Catalog.IGxObject
            Dim pGxSelection As ESRI.ArcGIS.Catalog.IGxSelection

            'Get ROT
            pAppROT = New ESRI.ArcGIS.Framework.AppROT
            'Look for Catalog application in ROT
            Dim i As Integer
            ' Walks every running application in the AppROT and acts only on those that are
            ' catalog applications (IGxApplication).
            For i = 0 To pAppROT.Count - 1
                pApp = pAppROT.Item(i)
                If TypeOf pApp Is ESRI.ArcGIS.CatalogUI.IGxApplication Then
                    pCatApp = pApp
                    pGxObject = pCatApp.SelectedObject
                    ' An empty or invalid selection ends the whole search, so applications later
                    ' in the list are not checked.
                    If pGxObject Is Nothing Then
                        Exit For
                    ElseIf Not pGxObject.IsValid Then
                        Exit For
                    End If

                    strCategory = UCase(pGxObject.Category)
                    strFullName = pGxObject.FullName

                    If strCategory = m_strFolder Then
                        pCatApp.Refresh(strFullName)
                    Else
                        Do While Not strCategory = m_strFolder
                            pGxObject2 = pGxObject.Parent
                            'Need to check if database is in a folder or directly in catalog
                            strParentCategory = UCase(pGxObject2.Category)
                            ' Only a personal geodatabase parent triggers MoveUp, run through this
                            ' catalog application's command bars.
                            If strParentCategory = m_strPersonalGDB Then
                                'Move it out of the Geodatabase onto the folder
                                ExecuteMoveUp(pApp)
                                'Get the geodatabase name
                                ParseFullName(pGxObject2.FullName, strFullName, strFileName)
                                ' Drops the trailing backslash that ParseFullName leaves, giving
                                ' the folder that holds the geodatabase.
                                strFullName = Left(strFullName, Len(strFullName) - 1)
                            Else
                                strFullName = pGxObject2.FullName
                            End If
                            'refresh the parent folder
                            pCatApp.Refresh(strFullName)
                            ' The parent is selected after each refresh, so the selection climbs
                            ' one level a pass until its category is a folder.
                            pGxObject = pGxObject2
                            pGxSelection = pCatApp.Selection()
                            pGxSelection.Select(pGxObject, False, Nothing)
                            strCategory = UCase(pGxObject.Category)
                        Loop
                    End If
                End If
            Next i

        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.ReleaseCatalogLock"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Marshal.ReleaseComObject returns the count left on the runtime callable wrapper. Looping to
    ''' zero frees the wrapper entirely, so any other .NET variable holding the same object can no
    ''' longer use it. obj is ByRef, so the caller's variable is set to Nothing. Nothing as input
    ''' returns True. A non-COM object makes ReleaseComObject throw ArgumentException, which is
    ''' logged, and False is returned.
    ''' </summary>
    Public Function ReleaseComObject(ByRef obj As Object) As Boolean
        'AO objects will stubbornly hang around but a quick release of the object
        ' will usually solve the problem.

        Dim intErrTracker As Integer
        Dim lngNewRefCount As Integer

        Try
            intErrTracker = 1
            If Not obj Is Nothing Then
                intErrTracker = 2
                lngNewRefCount = System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
                intErrTracker = 3
                If lngNewRefCount > 0 Then
                    intErrTracker = 4
                    m_CLogMessage.CallingFunction = "solbeZa.CSystem.ReleaseComObject"
                    ' This is the count still held after the first release, not the count before
                    ' it.
                    m_CLogMessage.LogMessageNew("Initial reference count: " & lngNewRefCount)
                    Do While Not lngNewRefCount = 0
                        intErrTracker = 5
                        lngNewRefCount = System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
                    Loop
                End If
                intErrTracker = 6
                obj = Nothing
            End If
            ReleaseComObject = True

        Catch ex As System.Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.ReleaseComObject"
            m_CLogMessage.LogMessageNew("System exception: " & ex.Message & ": intErrTracker = " & intErrTracker)
        End Try

    End Function

    ''' <summary>
    ''' Returns each distinct value once, in order of first appearance; the input is not changed.
    ''' Example: 4,7,4,9,7 gives 4,7,9, with colRemoved 4,7. colRemoved is always replaced by a new
    ''' collection that holds each value occurring more than once, once each, not every copy
    ''' dropped. Items must convert to Integer; otherwise the error is logged, blnProcessDone is
    ''' False and Nothing is returned.
    ''' </summary>
    Public Function RemoveDuplicates(ByRef colInputList As Collection, _
                                     ByRef blnProcessDone As Boolean, _
                                     Optional ByRef colRemoved As Collection = Nothing) As Collection

        'Using pair-wise comparison, remove values from the input collection that are
        '  duplicates
        'Returned in a collection
        'Optional colRemoved = the values that were removed from the colInputList
        'Potential efficiency improvement?
        'can we run through the whole collection and pull out the dups (like peeling layers off
        '  of an onion), running through the while collection each time until we run through
        '  the entire collection without finding any dups

        Dim intI As Integer
        Dim intJ As Integer
        Dim intK As Integer
        Dim lngFrstColItem As Integer
        Dim lngSecColItem As Integer
        Dim lngFeatID As Integer 'Test after integers
        Dim colInterim As Collection
        Dim blnUnique As Boolean
        Dim blnFoundItem As Boolean
        Dim intNumIntersectFeats As Integer
        Dim intItemLoc As Integer

        Try
            intNumIntersectFeats = colInputList.Count 'Number of intersected spatial buffer features
            ' Setting intI = intK inside the loop makes Next skip the partner item, so items are
            ' handled in pairs (1,2), (3,4) and so on; a trailing odd item is handled alone. Every
            ' distinct value reaches colInterim once, either as the first or the second of a pair,
            ' in order of first appearance.
            colInterim = New Collection

            'Pair-wise comparison
            'Loop through colInputList collection
            For intI = 1 To intNumIntersectFeats
                'Get the first feature ID from the collection
                lngFrstColItem = colInputList(intI)
                blnUnique = False
                blnFoundItem = False
                'Check if it is in the temp collection
                For intJ = 1 To colInterim.Count
                    lngFeatID = colInterim(intJ)
                    'If yes then blnFirstDup=true, blnUnique=false
                    If lngFeatID = lngFrstColItem Then
                        blnFoundItem = True
                        Exit For
                    End If
                Next intJ

                'If first feature is in the temp collection then we need to figure out
                ' what to do with the second feature depending on whether there are
                ' any more features to check out in the collection
                If blnFoundItem Then
                    'Check for end of collection at the second feature
                    intK = intI + 1 'index of second feature to assign lngSecColItem if the index is less than the total number of features
                    If intK <= intNumIntersectFeats Then
                        'Get second feature
                        lngSecColItem = colInputList(intK)
                        'Check if first feature is the second feature
                        If lngSecColItem = lngFrstColItem Then
                            blnUnique = True
                        End If
                        'If first feature <> second feature, feature ID then check if second feature
                        'ID is in the collection, if not then add to the collection
                        'If feature ID is in the collection then see if we have checked to the end
                        If Not blnUnique Then
                            blnFoundItem = False
                            For intJ = 1 To colInterim.Count
                                lngFeatID = colInterim.Item(intJ)
                                If lngFeatID = lngSecColItem Then
                                    blnFoundItem = True
                                    Exit For
                                End If
                            Next intJ
                            If Not blnFoundItem Then
                                colInterim.Add(lngSecColItem)
                            End If
                        End If

                        'If yes, then blnSecondDup=true, then assign intI = intK
                        intI = intK
                    End If
                Else
                    'If first feature is not in the temp collection then check to see
                    ' if we've run into the end of the collection.  Then first is a dup
                    'If we aren't at the end of the collection then add the first feature
                    ' to the collection

                    intK = intI + 1 'index of second feature to see if at end of the collection
                    If intK <= intNumIntersectFeats Then
                        lngSecColItem = colInputList(intK)
                        If lngSecColItem = lngFrstColItem Then
                            blnUnique = True
                        End If
                        colInterim.Add(lngFrstColItem)
                        'Check if feature is uniqued, if so let it be
                        '  if feature is a dup then see if it is already in the collection
                        ' if it is in the collection we are done as far as the feature is
                        '  concerned, if not then add it.
                        If Not blnUnique Then
                            blnFoundItem = False
                            For intJ = 1 To colInterim.Count
                                lngFeatID = colInterim.Item(intJ)
                                If lngFeatID = lngSecColItem Then
                                    blnFoundItem = True
                                    Exit For
                                End If
                            Next intJ
                            If Not blnFoundItem Then
                                colInterim.Add(lngSecColItem)
                            End If
                        End If

                        intI = intK
                    Else
                        'If we are at the last item in the collection add it to the temp collection
                        colInterim.Add(lngFrstColItem)
                    End If
                End If
            Next intI

            'Keep track of the features being removed in the colRemoved collection
            colRemoved = New Collection
            For intI = 1 To colInputList.Count
                lngFeatID = colInputList(intI)
                ' FindIntegerInCollection adds to the counter instead of resetting it, so it must
                ' be zeroed before each call. The first loop's bound was fixed when that loop
                ' began, so reusing this variable here is harmless.
                intNumIntersectFeats = 0
                FindIntegerInCollection(colInputList, lngFeatID, intItemLoc, intNumIntersectFeats)
                If intNumIntersectFeats > 1 Then
                    'Does the value already exist in the collection?
                    If Not FindIntegerInCollection(colRemoved, lngFeatID) Then
                        colRemoved.Add(lngFeatID)
                    End If
                End If
            Next intI

            'Return final list of values
            RemoveDuplicates = colInterim
            blnProcessDone = True

        Catch ex As Exception
            blnProcessDone = False
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.RemoveDuplicates"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same pairing scheme as RemoveDuplicates, applied to strings. Duplicate counting for
    ''' colRemoved goes through FindStringInCollection, which compares UCase values, so "abc" and
    ''' "ABC" count as the same and colRemoved keeps the first spelling met.
    ''' </summary>
    Public Function RemoveStringDuplicates(ByRef colInputList As Collection, _
                                           ByRef blnProcessDone As Boolean, _
                                           Optional ByRef colRemoved As Collection = Nothing) As Collection

        'Using pair-wise comparison, remove values from the input collection that are
        '  duplicates
        'Returned in a collection
        'Optional colRemoved = the values that were removed from the colInputList
        'Potential efficiency improvement?
        'can we run through the whole collection and pull out the dups (like peeling layers off
        '  of an onion), running through the while collection each time until we run through
        '  the entire collection without finding any dups

        Dim intI As Integer
        Dim intJ As Integer
        Dim intK As Integer
        Dim strFrstColItem As String
        Dim strSecColItem As String
        Dim strTestItem As String
        Dim colInterim As Collection
        Dim blnUnique As Boolean
        Dim blnFoundItem As Boolean
        Dim intNumIntersectFeats As Integer
        Dim intItemLoc As Integer

        Try
            intNumIntersectFeats = colInputList.Count 'Number of intersected spatial buffer features
            colInterim = New Collection

            'Pair-wise comparison
            'Loop through colInputList collection
            For intI = 1 To intNumIntersectFeats
                'Get the first feature ID from the collection
                strFrstColItem = colInputList(intI)
                blnUnique = False
                blnFoundItem = False
                'Check if it is in the temp collection
                For intJ = 1 To colInterim.Count
                    strTestItem = colInterim(intJ)
                    'If yes then blnFirstDup=true, blnUnique=false
                    If UCase(strTestItem) = UCase(strFrstColItem) Then
                        blnFoundItem = True
                        Exit For
                    End If
                Next intJ

                'If first feature is in the temp collection then we need to figure out
                ' what to do with the second feature depending on whether there are
                ' any more features to check out in the collection
                If blnFoundItem Then
                    'Check for end of collection at the second feature
                    intK = intI + 1 'index of second feature to assign strSecColItem if the index is less than the total number of features
                    If intK <= intNumIntersectFeats Then
                        'Get second feature
                        strSecColItem = colInputList(intK)
                        'Check if first feature is the second feature
                        If UCase(strSecColItem) = UCase(strFrstColItem) Then
                            blnUnique = True
                        End If
                        'If first feature <> second feature, feature ID then check if second feature
                        'ID is in the collection, if not then add to the collection
                        'If feature ID is in the collection then see if we have checked to the end
                        If Not blnUnique Then
                            blnFoundItem = False
                            For intJ = 1 To colInterim.Count
                                strTestItem = colInterim.Item(intJ)
                                If UCase(strTestItem) = UCase(strSecColItem) Then
                                    blnFoundItem = True
                                    Exit For
                                End If
                            Next intJ
                            If Not blnFoundItem Then
                                colInterim.Add(strSecColItem)
                            End If
                        End If

                        'If yes, then blnSecondDup=true, then assign intI = intK
                        intI = intK
                    End If
                Else
                    'If first feature is not in the temp collection then check to see
                    ' if we've run into the end of the collection.  Then first is a dup
                    'If we aren't at the end of the collection then add the first feature
                    ' to the collection

                    intK = intI + 1 'index of second feature to see if at end of the collection
                    If intK <= intNumIntersectFeats Then
                        strSecColItem = colInputList(intK)
                        If UCase(strSecColItem) = UCase(strFrstColItem) Then
                            blnUnique = True
                        End If
                        colInterim.Add(strFrstColItem)
                        'Check if feature is uniqued, if so let it be
                        '  if feature is a dup then see if it is already in the collection
                        ' if it is in the collection we are done as far as the feature is
                        '  concerned, if not then add it.
                        If Not blnUnique Then
                            blnFoundItem = False
                            For intJ = 1 To colInterim.Count
                                strTestItem = colInterim.Item(intJ)
                                If UCase(strTestItem) = UCase(strSecColItem) Then
                                    blnFoundItem = True
                                    Exit For
                                End If
                            Next intJ
                            If Not blnFoundItem Then
                                colInterim.Add(strSecColItem)
                            End If
                        End If

                        intI = intK
                    Else
                        'If we are at the last item in the collection add it to the temp collection
                        colInterim.Add(strFrstColItem)
                    End If
                End If
            Next intI

            'Keep track of the features being removed in the colRemoved collection
            colRemoved = New Collection
            For intI = 1 To colInputList.Count
                strFrstColItem = colInputList(intI)
                ' The counter must be zeroed here because FindStringInCollection only adds to it.
                intNumIntersectFeats = 0
                FindStringInCollection(colInputList, strFrstColItem, intItemLoc, intNumIntersectFeats)
                If intNumIntersectFeats > 1 Then
                    'Does the value already exist in the collection?
                    If Not FindStringInCollection(colRemoved, strFrstColItem) Then
                        colRemoved.Add(strFrstColItem)
                    End If
                End If
            Next intI

            'Return final list of values
            RemoveStringDuplicates = colInterim
            blnProcessDone = True

        Catch ex As Exception
            blnProcessDone = False
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.RemoveStringDuplicates"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Position is reset to 0 so a bar left from an earlier run starts at the beginning. There is
    ''' no Try, so errors reach the caller.
    ''' </summary>
    Public Sub SetupProgressBar(ByRef pApp As ESRI.ArcGIS.Framework.IApplication, _
                                ByRef strMessage As String, _
                                ByRef intMin As Integer, _
                                ByRef intMax As Integer, _
                                ByRef intStep As Integer)
        'Use the stepprogressor interface to setup the progress bar
        'Input: ptr to mxmain (current doc), progress bar message,
        '       progress bar min, progress bar max, progress bar step
        Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim pStepPro As ESRI.ArcGIS.esriSystem.IStepProgressor

        pStatusBar = pApp.StatusBar
        pStepPro = pStatusBar.ProgressBar
        pStepPro.Position = 0
        pStatusBar.ShowProgressBar(strMessage, intMin, intMax, intStep, True)
    End Sub

    ''' <summary>
    ''' Returns the 1-based position of the last backslash, or 0 if there is none, because the For
    ''' loop leaves intI at 0 once it runs past 1. Example: "C:\maps\a.mxd" gives 8. An empty string
    ''' also gives 0.
    ''' </summary>
    Public Function SplitFilePath(ByRef strFullPath As String) As Integer
        Dim intI As Integer
        Dim intLen As Integer

        'Get length of full path
        intLen = Len(strFullPath)
        'Loop backwards through the words to get to the first "\"
        For intI = intLen To 1 Step -1
            If Mid(strFullPath, intI, 1) = "\" Then
                Exit For
            End If
        Next intI

        'Return the last "\" index
        Return intI

    End Function

    ''' <summary>
    ''' Only one trailing backslash is removed: "C:\data\\" becomes "C:\data\". An empty string is
    ''' left unchanged.
    ''' </summary>
    Public Sub StripSlash(ByRef strInString As String)
        If Not strInString = "" Then
            If Right(strInString, 1) = "\" Then
                strInString = Left(strInString, Len(strInString) - 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes every trailing tab (code 9) but none at the start or in the middle. An empty or
    ''' all-tab string ends as "".
    ''' </summary>
    Public Sub StripTab(ByRef strInString As String)
        'Input string as word and beginning character position
        'Output as word stripped of a tab character
        Dim blnNoTrailingTab As Boolean

        blnNoTrailingTab = False
        Do While Not blnNoTrailingTab
            Dim strLastCharacter As String
            Dim intCharLen As Integer
            Dim intCharValue As Integer

            strLastCharacter = Right(strInString, 1)
            intCharLen = Len(strInString)
            If intCharLen = 0 Then
                blnNoTrailingTab = True
            Else
                intCharValue = Asc(strLastCharacter)
                If intCharValue = 9 Then
                    strInString = Left(strInString, intCharLen - 1)
                Else
                    blnNoTrailingTab = True
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Whole seconds from DateDiff. Example: 3725 seconds gives " Hours: 1, Mins:02, Secs:05".
    ''' Minutes and seconds are padded to two digits; hours are not, and are not capped at 24. On an
    ''' exception, Nothing is returned.
    ''' </summary>
    Public Function TimeToRun(ByRef dtmStartTime As DateTime) As String
        'Function returns the time that it takes the module to run
        'Input: DateTime variable with the start time previously set
        'Output: String with module run duration time

        Dim lngTotalDuration As Long
        Dim lngHours As Integer
        Dim lngMinutes As Integer
        Dim lngSeconds As Long
        Dim strSecondsExtra As String
        Dim strMinutesExtra As String

        Try
            lngTotalDuration = DateDiff(DateInterval.Second, dtmStartTime, Now())
            lngHours = Int(lngTotalDuration / 3600)
            lngMinutes = Int(lngTotalDuration / 60) - (60 * lngHours)
            lngSeconds = lngTotalDuration Mod 60
            If lngSeconds < 10 Then strSecondsExtra = ":0" Else strSecondsExtra = ":"
            If lngMinutes < 10 Then strMinutesExtra = ":0" Else strMinutesExtra = ":"
            TimeToRun = " Hours: " & lngHours & ", Mins" & strMinutesExtra & lngMinutes & ", Secs" & strSecondsExtra & lngSeconds
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.TimeToRun"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Exchange sort that compares every pair (i, j) with j &gt; i, so n items take n(n-1)/2
    ''' comparisons. colToSort is passed ByVal, but a Collection is a reference type, so the
    ''' caller's collection is reordered and the same object is returned. An empty or one-item
    ''' collection comes back unchanged. With blnInteger True, values are compared after CInt
    ''' rounding, and swapped values are stored back as Integer.
    ''' </summary>
    Public Function ValuesCollectionSort(ByVal colToSort As Collection, _
                                         ByRef blnSortAscndng As Boolean, _
                                         ByRef blnInteger As Boolean) As Collection

        'This function sorts the values in a collection and returns back
        'the sorted collection
        '
        'The VB6 way of doing this is to
        '1. use the Add function with a target location
        '2. This will put the new object just in front of the target
        '3. Then remove the old object.

        Dim blnPositionChange As Boolean
        Dim dblFst# 'First value to be sorted
        Dim dblSec# 'Second value to be sorted
        Dim lngFst% 'First value to be sorted
        Dim lngSec% 'Second value to be sorted
        Dim i As Integer
        Dim j As Integer

        Try

            'Do pair-wise sorting
            For i = 1 To colToSort.Count - 1
                For j = i + 1 To colToSort.Count
                    'Do a test of whether we need to sort the values
                    If blnSortAscndng Then
                        If blnInteger Then
                            If CInt(colToSort(i)) > CInt(colToSort(j)) Then
                                blnPositionChange = True
                            Else
                                blnPositionChange = False
                            End If
                        Else
                            If CDbl(colToSort(i)) > CDbl(colToSort(j)) Then
                                blnPositionChange = True
                            Else
                                blnPositionChange = False
                            End If
                        End If
                    Else
                        If blnInteger Then
                            If CInt(colToSort(i)) < CInt(colToSort(j)) Then
                                blnPositionChange = True
                            Else
                                blnPositionChange = False
                            End If
                        Else
                            If CDbl(colToSort(i)) < CDbl(colToSort(j)) Then
                                blnPositionChange = True
                            Else
                                blnPositionChange = False
                            End If
                        End If
                    End If

                    If blnPositionChange Then
                        If blnInteger Then
                            lngFst = colToSort(i)
                            lngSec = colToSort(j)
                            ' In-place swap. The first value goes in before j first, so index i
                            ' still points at its original. Inserting the second value before i
                            ' then shifts everything after it by one. The two originals now sit at
                            ' i+1 and j+1, and are removed in that order. Example with 5,3 at i=1,
                            ' j=2: 5,5,3 then 3,5,5,3 then 3,5,3 then 3,5.
                            colToSort.Add(lngFst, , j)
                            colToSort.Add(lngSec, , i)
                        Else
                            dblFst = colToSort(i)
                            dblSec = colToSort(j)
                            colToSort.Add(dblFst, , j)
                            colToSort.Add(dblSec, , i)
                        End If
                        'Remove unsorted objects
                        colToSort.Remove(i + 1)
                        colToSort.Remove(j + 1)
                    End If
                Next j
            Next i
            ValuesCollectionSort = colToSort
        Catch ex As Exception
            m_CLogMessage.CallingFunction = "solbeZa.CSystem.ValuesCollectionSort"
            m_CLogMessage.LogMessageNew("Error: " & ex.Message)
        End Try

    End Function

#End Region

#Region " Class Enumerations "

    ''' <summary>
    ''' Any other value leaves the dialog's start folder at its default.
    ''' </summary>
    Public Enum SaveDialogPath
        MxDPath = 1
        UserDefined = 2
    End Enum

#End Region

End Class
