' Runs a batch of hydrology data updates from a progress dialog and reports the outcome through
' marker files in the output folder. The constructor creates the global log and checks out an
' ArcGIS Basic license. The Load handler then reads the input parameters, validates spatial
' references and runs the selected update steps in a fixed order: land use, soils, time of
' concentration, sub basins and rainfall, each driving the shared progress bar. The global flags
' g_blnNoErrors and g_blnCancelled carry state between the steps, the cancel button and the marker
' writers. After each step a set flag writes the failure marker and jumps to cleanup; otherwise
' the success marker is written at the end.
Imports solbeZa
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Public Class frmUpdateHydro
    ''' <summary>
    ''' Filled in by LoadData in Load and passed to every update step and to both marker writers,
    ''' which take OutputFolderPath from it.
    ''' </summary>
    Private m_InputParams As CInputParams
    ''' <summary>
    ''' Holds the object that CheckOutLicenses creates, for the life of the form.
    ''' </summary>
    Private m_pAoInitialize As IAoInitialize
    ''' <summary>
    ''' File name and content pairs for the outcome markers: success writes the completed text to
    ''' EndProgram.txt, and failure writes the not-completed text to Program Cancelled.txt, both in
    ''' the output folder.
    ''' </summary>
    Private Const m_strEndProgramFile As String = "EndProgram.txt"
    Private Const m_strProgramCompleted As String = "Program Completed"
    Private Const m_strProgramCancelledFile As String = "Program Cancelled.txt"
    Private Const m_strProgramNotCompleted As String = "Program Not Completed"


    ''' <summary>
    ''' Needs the constructor to have created g_CLogMessage first, since CSystem is built from its
    ''' fields and every log call here goes through it.
    ''' </summary>
    Private Sub frmUpdateHydro_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Const strCallingFunction As String = "UpdateHydro.frmUpdateHydro.frmUpdateHydro_Load"
        ' Set before each stage so that an exception's log line shows where it arose; for example,
        ' an exception thrown inside UpdateSoils is logged with intErrTracker = 7.
        Dim intErrTracker As Integer
        Dim t1 As DateTime
        Dim strRunTime As String

        Dim strFilePath As String
        Dim pCSystem As CSystem

        Try
            t1 = Now
            intErrTracker = 2

            ' Both flags are reset at the start so that values left from earlier work cannot end
            ' this run early.
            g_blnNoErrors = True
            g_blnCancelled = False

            pBar.Minimum = 0
            pBar.Maximum = 100
            pBar.Value = 5
            lblProcess.Text = ("Loading input parameters.....")
            ' Load runs the whole job on the UI thread, so the label and bar only repaint, and a
            ' cancel click is only handled, while messages are pumped, as by DoEvents calls like
            ' this one.
            Application.DoEvents()

            pCSystem = New CSystem(g_CLogMessage.CallingFunction, g_CLogMessage.LogCategory, _
                g_CLogMessage.LogPath)

            'Begin processing the inputs
            intErrTracker = 3
            m_InputParams = New CInputParams()
            LoadData(m_InputParams)
            ' The dialog is placed where the parameters say and shown at once, so that it is
            ' visible while Load is still working.
            Me.Left = m_InputParams.DialogLeftX
            Me.Top = m_InputParams.DialogTopY
            Me.Show()

            intErrTracker = 4
            ' ValidateSpRefs is called first, so it runs even when cancel is already set. On
            ' failure, only the cancelled marker is written, and control still reaches
            ' cleanup.
            If ValidateSpRefs(m_InputParams) = False Or g_blnCancelled = True Then
                g_blnNoErrors = False
                Call WriteFailure(m_InputParams)
            Else

                intErrTracker = 5
                ' Both old markers are removed before any step runs, so that the only marker left
                ' in the folder afterward is the one this run writes.
                If g_blnNoErrors Or g_blnCancelled = True Then
                    'get rid of end program file if it exists
                    strFilePath = m_InputParams.OutputFolderPath & "\" & m_strEndProgramFile
                    ' FileExists is checked first because Kill throws when no file matches the
                    ' path.
                    If My.Computer.FileSystem.FileExists(strFilePath) Then
                        Kill(strFilePath)
                    End If
                    strFilePath = m_InputParams.OutputFolderPath & "\" & m_strProgramCancelledFile
                    If My.Computer.FileSystem.FileExists(strFilePath) Then
                        Kill(strFilePath)
                    End If
                End If

                intErrTracker = 6
                If m_InputParams.UpdateLandUse Then
                    lblProcess.Text = "Updating land use data....."
                    UpdateLandUse(m_InputParams, pBar)
                    ' A cancel click is acted on here, between steps; UpdateSoils and UpdateSubBasins
                    ' also stop inside their loops. The cancelled marker is written and the remaining
                    ' steps are skipped.
                    If g_blnNoErrors = False Or g_blnCancelled = True Then
                        Call WriteFailure(m_InputParams)
                        ' Jumps past the later steps and the final marker write to the logging and
                        ' closing at cleanup; WriteFailure has already called Close on the form by
                        ' then.
                        GoTo cleanup
                    End If
                End If

                intErrTracker = 7
                If m_InputParams.UpdateSoils Then
                    lblProcess.Text = "Updating soils data....."
                    UpdateSoils(m_InputParams, pBar)
                    If g_blnNoErrors = False Or g_blnCancelled = True Then
                        Call WriteFailure(m_InputParams)
                        GoTo cleanup
                    End If
                End If

                intErrTracker = 8
                If m_InputParams.UpdateTc Then
                    lblProcess.Text = "Updating time of concentration data....."
                    Application.DoEvents()
                    UpdateTc(m_InputParams, pBar)
                    If g_blnNoErrors = False Or g_blnCancelled = True Then
                        Call WriteFailure(m_InputParams)
                        GoTo cleanup
                    End If
                End If

                intErrTracker = 9
                If m_InputParams.UpdateSubBasins Then
                    lblProcess.Text = "Updating sub basins data....."
                    Application.DoEvents()
                    UpdateSubBasins(m_InputParams, pBar)
                    If g_blnNoErrors = False Or g_blnCancelled = True Then
                        Call WriteFailure(m_InputParams)
                        GoTo cleanup
                    End If
                End If

                intErrTracker = 10
                If m_InputParams.UpdateRain Then
                    lblProcess.Text = "Updating rainfall data....."
                    UpdateRainfall(m_InputParams, pBar)
                    If g_blnNoErrors = False Or g_blnCancelled = True Then
                        Call WriteFailure(m_InputParams)
                        GoTo cleanup
                    End If
                End If

                intErrTracker = 11
                ' The success marker is written even when no update option was selected. A failed
                ' LoadData, with no step run, gets the failure marker.
                If g_blnNoErrors Then
                    Call WriteSuccess(m_InputParams)
                Else
                    Call WriteFailure(m_InputParams)
                End If
            End If

' Reached on normal completion and by each GoTo after a failed step. An exception instead goes
' straight to a Catch block, which logs it and clears g_blnNoErrors but writes no marker and skips
' the run time log and Close.
cleanup:
            intErrTracker = 12
            'write elapsed time of process
            strRunTime = pCSystem.TimeToRun(t1)
            g_CLogMessage.CallingFunction = strCallingFunction
            g_CLogMessage.LogMessageNew("Process time: " & strRunTime)
            intErrTracker = 13
            Me.Close()
            g_CLogMessage.CallingFunction = strCallingFunction
            g_CLogMessage.LogMessageNew("Leaving")
        Catch ex As System.Runtime.InteropServices.COMException
            'write message to log file and to command line
            g_CLogMessage.CallingFunction = strCallingFunction
            ' The COM error code is logged together with the tracker value, to tell a failing
            ' ArcObjects call apart from the stage it came from.
            g_CLogMessage.LogMessageNew("COM exception: " & ex.ErrorCode.ToString() & _
                ", " & ex.Message & ": intErrTracker = " & intErrTracker)
            g_blnNoErrors = False
        Catch ex As System.Exception
            'write message to log file and to command line
            g_CLogMessage.CallingFunction = strCallingFunction
            g_CLogMessage.LogMessageNew("System exception: " & ex.Message & _
                ": intErrTracker = " & intErrTracker)

            g_blnNoErrors = False
        End Try
    End Sub

    ''' <summary>
    ''' Only a flag is set here. Work stops at the next check, in Load or in the loops of UpdateSoils
    ''' and UpdateSubBasins. The button is disabled so the flag is set once, and Esc triggers this
    ''' too because the form's CancelButton is this button.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        g_blnCancelled = True
        lblAbort.Visible = True
        lblCurrentProcess.Enabled = False
        lblProcess.Enabled = False
        cmdCancel.Enabled = False
    End Sub
    ''' <summary>
    ''' Writes the success marker. FreeFile supplies an unused file number, and OpenMode.Output
    ''' creates the file or overwrites an old one, so the file holds just the one line.
    ''' </summary>
    Private Sub WriteSuccess(ByRef InputParams As CInputParams)
        Dim intErrTracker As Integer
        Dim intFileNum As Integer
        Dim strOutputFolderPath As String = ""
        Dim strFilePath As String = ""

        '*****************************************************************
        'write program complete message to file
        '*****************************************************************


        Try
            intErrTracker = 1
            intFileNum = FreeFile()

            strOutputFolderPath = InputParams.OutputFolderPath
            strFilePath = strOutputFolderPath & "\" & m_strEndProgramFile
            intErrTracker = 2
            FileOpen(intFileNum, strFilePath, OpenMode.Output)
            intErrTracker = 3
            PrintLine(intFileNum, m_strProgramCompleted)
            intErrTracker = 4
            FileClose(intFileNum)

        Catch ex As System.Runtime.InteropServices.COMException
            'write message to log file and to command line
            g_CLogMessage.CallingFunction = "UpdateHydro.frmUpdateHydro.WriteSuccess"

            g_CLogMessage.LogMessageNew("COM exception: " & ex.ErrorCode.ToString() & _
                ", " & ex.Message & ": intErrTracker = " & intErrTracker)
            g_blnNoErrors = False
        Catch ex As System.Exception
            'write message to log file and to command line
            g_CLogMessage.CallingFunction = "UpdateHydro.frmUpdateHydro.WriteSuccess"

            g_CLogMessage.LogMessageNew("System exception: " & ex.Message & _
                ": intErrTracker = " & intErrTracker)
            g_blnNoErrors = False
            ' Tracker 2 means FileOpen was the call that failed, and this is taken as an unusable
            ' output folder. Only that case shows the user a message; a COMException gives no
            ' message box.
            If intErrTracker = 2 Then
                MsgBox("Cannot write results to path " & strOutputFolderPath & vbCrLf & _
                    "Please verify that this is a valid folder.", MsgBoxStyle.Exclamation, "Output Folder Error")
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Writes the failure marker the same way as WriteSuccess, then closes the form itself. The
    ''' callers in Load still go on to cleanup afterward.
    ''' </summary>
    Private Sub WriteFailure(ByRef InputParams As CInputParams)
        Dim intErrTracker As Integer
        Dim intFileNum As Integer
        Dim strOutputFolderPath As String = ""
        Dim strFilePath As String = ""

        '*****************************************************************
        'write program not completed message to file
        '*****************************************************************


        Try
            intErrTracker = 1
            intFileNum = FreeFile()

            strOutputFolderPath = InputParams.OutputFolderPath
            ' An earlier run's success marker goes, so that only this failure's marker is left.
            strFilePath = strOutputFolderPath & "\" & m_strEndProgramFile
            If My.Computer.FileSystem.FileExists(strFilePath) Then Kill(strFilePath)
            strFilePath = strOutputFolderPath & "\" & m_strProgramCancelledFile
            intErrTracker = 2
            FileOpen(intFileNum, strFilePath, OpenMode.Output)
            intErrTracker = 3
            PrintLine(intFileNum, m_strProgramNotCompleted)
            intErrTracker = 4
            FileClose(intFileNum)

            ' Runs only when the marker was written, because any exception above jumps to the
            ' handlers first.
            Me.Close()

        Catch ex As System.Runtime.InteropServices.COMException
            'write message to log file and to command line
            g_CLogMessage.CallingFunction = "UpdateHydro.frmUpdateHydro.WriteFailure"

            g_CLogMessage.LogMessageNew("COM exception: " & ex.ErrorCode.ToString() & _
                ", " & ex.Message & ": intErrTracker = " & intErrTracker)
            g_blnNoErrors = False

        Catch ex As System.Exception
            'write message to log file and to command line
            g_CLogMessage.CallingFunction = "UpdateHydro.frmUpdateHydro.WriteFailure"


            g_CLogMessage.LogMessageNew("System exception: " & ex.Message & _
                ": intErrTracker = " & intErrTracker)
            g_blnNoErrors = False
            If intErrTracker = 2 Then
                MsgBox("Cannot write results to path " & strOutputFolderPath & vbCrLf & _
                    "Please verify that this is a valid folder.", MsgBoxStyle.Exclamation, "Output Folder Error")
            End If

        End Try

    End Sub
    ''' <summary>
    ''' Creates the AoInitialize object and first asks whether the product code is available. Only
    ''' then is Initialize called, and its status is returned. Otherwise the availability status,
    ''' such as not licensed or unavailable, is returned unchanged and nothing is initialized.
    ''' </summary>
    Private Function CheckOutLicenses(ByVal productCode As esriLicenseProductCode) As esriLicenseStatus

        'load objects that are required
        m_pAoInitialize = New AoInitializeClass()

        ' This default is overwritten straight away by the availability check.
        Dim licenseStatus As esriLicenseStatus = esriLicenseStatus.esriLicenseUnavailable
        licenseStatus = m_pAoInitialize.IsProductCodeAvailable(productCode)

        If licenseStatus = esriLicenseStatus.esriLicenseAvailable Then
            licenseStatus = m_pAoInitialize.Initialize(productCode)
        End If

        Return licenseStatus

    End Function

    ''' <summary>
    ''' Must complete before Load runs: it creates g_CLogMessage, which Load and every error handler
    ''' log through, and it checks out the license before any data work.
    ''' </summary>
    Public Sub New()

        ' Entries logged here are tagged with the Load handler's name until CallingFunction is
        ' changed further down.
        Const strCallingFunction As String = "UpdateHydro.frmUpdateHydro.frmUpdateHydro_Load"

        Dim intErrTracker As Integer
        Dim licenseStatus As esriLicenseStatus


        Try

            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            intErrTracker = 1
            'delete existing log file
            g_CLogMessage = New CLogMessage(strCallingFunction, norbelorLogCategory.norbelorUpdateHydroLog, _
            norbelorLogPath.norbelorLogPath)
            g_CLogMessage.DeleteLogFile()

            g_CLogMessage.CallingFunction = strCallingFunction
            g_CLogMessage.LogMessageNew("Entering")
            ' Add any initialization after the InitializeComponent() call.

            intErrTracker = 2
            licenseStatus = CheckOutLicenses(esriLicenseProductCode.esriLicenseProductCodeBasic)
            intErrTracker = 3

            ' Each status listed here other than checked out shows a message, closes the form and
            ' leaves the constructor. A status not listed falls through with no message and no log
            ' line.
            If licenseStatus = esriLicenseStatus.esriLicenseNotLicensed Then
                MsgBox("You are not licensed to run this product")
                Me.Close()
                Exit Sub
            ElseIf licenseStatus = esriLicenseStatus.esriLicenseUnavailable Then
                MsgBox("There are insufient licenses to run")
                Me.Close()
                Exit Sub
            ElseIf licenseStatus = esriLicenseStatus.esriLicenseFailure Then
                MsgBox("Unexpected license failure please contact you administrator'")
                Me.Close()
                Exit Sub
            ElseIf licenseStatus = esriLicenseStatus.esriLicenseAlreadyInitialized Then
                MsgBox("You license has already been initialized please check you implementation")
                Me.Close()
                Exit Sub
            ElseIf licenseStatus = esriLicenseStatus.esriLicenseCheckedOut Then
                ' Only a successful checkout is logged; the failure branches report through
                ' message boxes alone.
                g_CLogMessage.CallingFunction = "UpdateHydro.frmUpdateHydro.New"
                g_CLogMessage.LogMessageNew("Licenses checked out successfully")
            End If

        Catch ex As System.Runtime.InteropServices.COMException
            'write message to log file and to command line
            g_CLogMessage.CallingFunction = "UpdateHydro.frmUpdateHydro.New"
            g_CLogMessage.LogMessageNew("COM exception: " & ex.ErrorCode.ToString() & _
                ", " & ex.Message & ": intErrTracker = " & intErrTracker)
            g_blnNoErrors = False
        Catch ex As System.Exception
            'write message to log file and to command line
            g_CLogMessage.CallingFunction = "UpdateHydro.frmUpdateHydro.New"
            g_CLogMessage.LogMessageNew("System exception: " & ex.Message & _
                ": intErrTracker = " & intErrTracker)

            g_blnNoErrors = False
        End Try

    End Sub

End Class
