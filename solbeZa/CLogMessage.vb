' Writes time-stamped lines to per-category text log files and works out the folders those files
' live in. The constructor fixes a calling-function label, a category and a path choice;
' LogMessageNew resolves a folder from the path choice, and the private LogMessage turns the
' category into a file name and appends one line stamped by NowM from the Windows local clock. The
' folder helpers derive each location from the executing assembly's file path, with LogFolderPath
' and LayerFolderPath built on DataFolderPath. DeleteLogFile uses the same category-to-file
' mapping to remove a category's file, and LogGeometryError logs failures through a separate
' instance.
Option Explicit On 
Imports System.Runtime.InteropServices

Public Class CLogMessage

    ''' <summary>
    ''' These folder names form the Data folder, beside the assembly's folder, and the Log and
    ''' Layer folders inside it.
    ''' </summary>
    Private m_strData As String = "Data"
    Private m_strLog As String = "Log"
    Private m_strLayer As String = "Layer"

    Private Const REG_HAZUS_ROOT As String = "HKLM\Software\FEMA\HAZUS-MH\"

    ''' <summary>
    ''' Filled by GetLocalTime at the start of each NowM call and read right after, so it holds the
    ''' time of the last NowM call on this instance.
    ''' </summary>
    Private sysLocalTime As SYSTEMTIME

    ''' <summary>
    ''' Selects the file name used by LogMessage and DeleteLogFile; a value outside the listed
    ''' categories makes both return without touching any file.
    ''' </summary>
    Private m_LogCategory As norbelorLogCategory
    Public Property LogCategory() As norbelorLogCategory
        Get
            Return m_LogCategory
        End Get
        Set(ByVal Value As norbelorLogCategory)
            m_LogCategory = Value
        End Set
    End Property

    ''' <summary>
    ''' Selects which folder LogFilePath, LogMessageNew and DeleteLogFile use; a value not matched
    ''' there falls back to the root of drive C.
    ''' </summary>
    Private m_LogPath As norbelorLogPath
    Public Property LogPath() As norbelorLogPath
        Get
            Return m_LogPath
        End Get
        Set(ByVal Value As norbelorLogPath)
            m_LogPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Written before each message as the module label; CRaster methods overwrite it through
    ''' CallingFunction before logging, so it holds whatever label was set last.
    ''' </summary>
    Private m_strCallingFunction As String
    Public Property CallingFunction() As String
        Get
            Return m_strCallingFunction
        End Get
        Set(ByVal Value As String)
            m_strCallingFunction = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed ByRef to ShellExecuteEx, so the field order must match the native structure the call
    ''' reads and writes; reordering fields would shift every value after the change.
    ''' </summary>
    Private Structure SHELLEXECUTEINFO
        <MarshalAs(UnmanagedType.I4)> Public cbSize As Integer
        <MarshalAs(UnmanagedType.I4)> Public fMask As Integer
        <MarshalAs(UnmanagedType.I4)> Public hWnd As Integer ' Better in int typedef
        <MarshalAs(UnmanagedType.BStr)> Public lpVerb As String
        <MarshalAs(UnmanagedType.BStr)> Public lpFile As String
        <MarshalAs(UnmanagedType.BStr)> Public lpParameters As String
        <MarshalAs(UnmanagedType.BStr)> Public lpDirectory As String
        <MarshalAs(UnmanagedType.I4)> Public nShow As Integer
        <MarshalAs(UnmanagedType.I4)> Public hInstApp As Integer ' Better in int typedef
        <MarshalAs(UnmanagedType.I4)> Public lpIDList As Integer ' Better in void *
        <MarshalAs(UnmanagedType.BStr)> Public lpClass As String
        <MarshalAs(UnmanagedType.I4)> Public hKeyClass As Integer
        <MarshalAs(UnmanagedType.I4)> Public dwHotKey As Integer
        <MarshalAs(UnmanagedType.I4)> Public hIcon As Integer
        <MarshalAs(UnmanagedType.I4)> Public hProcess As Integer
    End Structure

    ''' <summary>
    ''' Eight 16-bit fields in the native order that GetLocalTime fills; NowM reads them by name, so
    ''' the order must not change.
    ''' </summary>
    Private Structure SYSTEMTIME
        <MarshalAs(UnmanagedType.I2)> Public wYear As Short
        <MarshalAs(UnmanagedType.I2)> Public wMonth As Short
        <MarshalAs(UnmanagedType.I2)> Public wDayOfWeek As Short
        <MarshalAs(UnmanagedType.I2)> Public wDay As Short
        <MarshalAs(UnmanagedType.I2)> Public wHour As Short
        <MarshalAs(UnmanagedType.I2)> Public wMinute As Short
        <MarshalAs(UnmanagedType.I2)> Public wSecond As Short
        <MarshalAs(UnmanagedType.I2)> Public wMilliseconds As Short
    End Structure

    'gets the current local date and time
    Private Declare Sub GetLocalTime Lib "Kernel32" (ByRef lpSystem As SYSTEMTIME)

    ''' <summary>
    ''' The Alias binds the ANSI entry point, and the structure goes ByRef so the native call can
    ''' write results back into it.
    ''' </summary>
    Private Declare Function ShellExecuteEx Lib "shell32.dll" Alias "ShellExecuteExA" (ByRef lpExecInfo As SHELLEXECUTEINFO) As Integer

    ''' <summary>
    ''' Stores the three settings that every later path and message lookup reads; nothing is checked
    ''' here, so an unmatched category or path only shows when a message is written or a file
    ''' deleted.
    ''' </summary>
    Public Sub New(ByVal strCallingFunction As String, ByVal logCategory As norbelorLogCategory, _
                   ByVal logPath As norbelorLogPath)
        m_strCallingFunction = strCallingFunction
        m_LogCategory = logCategory
        m_LogPath = logPath

    End Sub

    Public Function LogFilePath() As String

        ' An error while creating the shell object jumps to L0, which is the Select itself, so the
        ' path is still resolved.
        On Error GoTo L0
        Dim uWshShell As IWshRuntimeLibrary.IWshShell = New IWshRuntimeLibrary.IWshShell_Class

L0:
        ' Every choice here ends in a backslash, unlike LogMessageNew; for example norbelorLogPath
        ' gives DataFolderPath() & "\Log\".
        Select Case m_LogPath
            Case norbelorLogPath.norbelorBinPath
                LogFilePath = BinFolderPath() & "\"
            Case norbelorLogPath.norbelorDataPath
                LogFilePath = DataFolderPath() & "\"
            Case norbelorLogPath.norbelorLogPath
                LogFilePath = LogFolderPath() & "\"
            Case norbelorLogPath.norbelorTempPath
                LogFilePath = "C:\TEMP\"
            Case Else
                LogFilePath = "C:\"
        End Select

    End Function

    Public Function BinFolderPath() As String
        Dim strFullName As String 'Full name of the registry key or data object
        Dim strLastKey As String 'Last subkey in the strFullName or name of the value
        Dim pSystem As CSystem

        ' Forward slashes become backslashes so the path has one separator style before it is
        ' parsed.
        strFullName = System.Reflection.Assembly.GetExecutingAssembly.Location.Replace("/", "\")
        pSystem = New CSystem(m_strCallingFunction, m_LogCategory, m_LogPath)
        ' strFullName is both the input and the first output, so the call overwrites it; the next
        ' line then keeps all but its last character.
        pSystem.ParseFullName(strFullName, strFullName, strLastKey)

        BinFolderPath = Left(strFullName, Len(strFullName) - 1)
    End Function

    Public Function DataFolderPath() As String
        Dim strFullName As String 'Full name of the registry key or data object
        Dim strLastKey As String 'Last subkey in the strFullName or name of the value
        Dim pSystem As CSystem

        strFullName = System.Reflection.Assembly.GetExecutingAssembly.Location.Replace("/", "\")
        pSystem = New CSystem(m_strCallingFunction, m_LogCategory, m_LogPath)
        pSystem.ParseFullName(strFullName, strFullName, strLastKey)
        strFullName = Left(strFullName, Len(strFullName) - 1)
        ' The parse-and-trim step runs a second time on the result of the first, so this path
        ' climbs one level more than BinFolderPath before the Data folder name is added.
        pSystem.ParseFullName(strFullName, strFullName, strLastKey)
        strFullName = Left(strFullName, Len(strFullName) - 1)
        DataFolderPath = strFullName & "\" & m_strData
    End Function

    Public Function LogFolderPath() As String
        ' Re-derives the Data folder from the assembly location on every call, with no trailing
        ' backslash and no check that the folder exists; LayerFolderPath works the same way.
        LogFolderPath = DataFolderPath() & "\" & m_strLog
    End Function

    Public Function LayerFolderPath() As String
        LayerFolderPath = DataFolderPath() & "\" & m_strLayer
    End Function


    Public Sub LogMessageNew( _
        ByVal strMessage As String _
        )

        Dim strSource As String, lngErrNumber As Integer, strDescription As String

        ' The On Error statements below reset Err, so an error pending in the caller is copied
        ' first and put back after logging; an error whose Description is empty is not kept.
        If Not Err.Description = "" Then
            strDescription = Err.Description
            strSource = Err.Source
            lngErrNumber = Err.Number
        End If

        On Error GoTo L0
        Dim strPath As String
        Dim uWshShell As IWshRuntimeLibrary.IWshShell = New IWshRuntimeLibrary.IWshShell_Class

L0:
        ' No trailing backslash on the folder paths here, because LogMessage adds one before the
        ' file name.
        Select Case m_LogPath
            Case norbelorLogPath.norbelorBinPath
                strPath = BinFolderPath()
            Case norbelorLogPath.norbelorDataPath
                strPath = DataFolderPath()
            Case norbelorLogPath.norbelorLogPath
                strPath = LogFolderPath()
            Case norbelorLogPath.norbelorTempPath
                strPath = "C:\TEMP\"
            Case Else
                strPath = "C:\"
        End Select

        ' Turns off the handler set above, so a failure while opening or writing the file is
        ' raised to the caller instead of jumping back to L0.
        On Error GoTo 0

        LogMessage(m_LogCategory, m_strCallingFunction, strMessage, strPath)

        If Not strDescription = "" Then
            With Err
                .Number = lngErrNumber
                .Source = strSource
                .Description = strDescription
            End With
        End If

        uWshShell = Nothing

    End Sub

    ''' <summary>
    ''' Maps the category to a file inside strPath and appends one line; the folder is never
    ''' created, so a missing folder drops the message without any error.
    ''' </summary>
    Private Sub LogMessage( _
    ByRef logCategory As norbelorLogCategory, _
    ByRef strModule As String, _
    ByRef strMessage As String, _
    ByRef strPath As String _
    )
        Dim intFreeFileNumber As Integer
        Dim strMessageOut As String
        Dim strLogPath As String

        Select Case logCategory
            Case norbelorLogCategory.norbelorCOGO
                strLogPath = strPath & "\COGO.txt"
            Case norbelorLogCategory.norbelorContour
                strLogPath = strPath & "\Contour.txt"
            Case norbelorLogCategory.norbelorHydraulics
                strLogPath = strPath & "\Hydraulics.txt"
            Case norbelorLogCategory.norbelorHydrology
                strLogPath = strPath & "\Hydrology.txt"
            Case norbelorLogCategory.norbelorSewerSystems
                strLogPath = strPath & "\SewerSystems.txt"
            Case norbelorLogCategory.norbelorSitePlanning
                strLogPath = strPath & "\SitePlanning.txt"
            Case norbelorLogCategory.norbelorStreetDesign
                strLogPath = strPath & "\StreetDesign.txt"
            Case norbelorLogCategory.norbelorUtilities
                ' Utilities messages go to Workflow.txt rather than a file named after the
                ' category; DeleteLogFile uses the same pairing.
                strLogPath = strPath & "\Workflow.txt"
            Case norbelorLogCategory.norbelorUpdateHydroLog
                strLogPath = strPath & "\UpdateHydroLog.txt"
            Case Else
                ' An unmatched category writes nothing and raises nothing.
                Exit Sub
        End Select

        ' Dir returns an empty string when strPath is not an existing directory, so the message is
        ' then dropped; OpenMode.Append creates the file on first use and adds to its end
        ' afterwards.
        If Not Dir(strPath, FileAttribute.Directory) = "" Then
            ' FreeFile gives a file number not already open, so this does not clash with other VB
            ' file handles in the process.
            intFreeFileNumber = FreeFile()
            'Open text file for write access
            FileOpen(intFreeFileNumber, strLogPath, OpenMode.Append)

            ' The line format is "yyyy/MM/dd HH:mm:ss.fff  module: message", with two spaces after
            ' the time stamp. The file is closed even when writing fails; the error still reaches
            ' the caller.
            Try
                strMessageOut = NowM() & "  " & strModule & ": " & strMessage
                PrintLine(intFreeFileNumber, strMessageOut)
            Finally
                FileClose(intFreeFileNumber)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Pads each part of the local time to a fixed width, so wMonth 3 becomes "03" and
    ''' wMilliseconds 7 becomes "007", and each stamp is 23 characters: 10 for the date, 1 space, 8
    ''' for the time and 4 for the milliseconds.
    ''' </summary>
    Public Function NowM() As String

        GetLocalTime(sysLocalTime)
        NowM = Format(sysLocalTime.wYear, "0000") & "/" & Format(sysLocalTime.wMonth, "00") & "/" & Format(sysLocalTime.wDay, "00") & " " & _
               Format(sysLocalTime.wHour, "00") & ":" & Format(sysLocalTime.wMinute, "00") & ":" & Format(sysLocalTime.wSecond, "00") & "." & _
               Format(sysLocalTime.wMilliseconds, "000")

    End Function

    ''' <summary>
    ''' Rebuilds the path LogMessage writes to for this instance's category and folder choice, and
    ''' deletes that file only if it exists; an unmatched category deletes nothing.
    ''' </summary>
    Public Sub DeleteLogFile()
        Dim strPath As String
        Dim uWshShell As IWshRuntimeLibrary.IWshShell = New IWshRuntimeLibrary.IWshShell_Class

        Select Case m_LogPath
            Case norbelorLogPath.norbelorBinPath
                strPath = BinFolderPath() & "\"
            Case norbelorLogPath.norbelorDataPath
                strPath = DataFolderPath()
            Case norbelorLogPath.norbelorLogPath
                strPath = LogFolderPath() & "\"
            Case norbelorLogPath.norbelorTempPath
                strPath = "C:\TEMP\"
            Case Else
                strPath = "C:\"
        End Select

        ' This mapping must match LogMessage's, including Utilities to Workflow.txt, or the file
        ' removed would not be the one being written.
        Select Case m_LogCategory
            Case norbelorLogCategory.norbelorCOGO
                strPath = strPath & "\COGO.txt"
            Case norbelorLogCategory.norbelorContour
                strPath = strPath & "\Contour.txt"
            Case norbelorLogCategory.norbelorSitePlanning
                strPath = strPath & "\SitePlanning.txt"
            Case norbelorLogCategory.norbelorHydraulics
                strPath = strPath & "\Hydraulics.txt"
            Case norbelorLogCategory.norbelorHydrology
                strPath = strPath & "\Hydrology.txt"
            Case norbelorLogCategory.norbelorSewerSystems
                strPath = strPath & "\SewerSystems.txt"
            Case norbelorLogCategory.norbelorStreetDesign
                strPath = strPath & "\StreetDesign.txt"
            Case norbelorLogCategory.norbelorUtilities
                strPath = strPath & "\Workflow.txt"
            Case norbelorLogCategory.norbelorUpdateHydroLog
                strPath = strPath & "\UpdateHydroLog.txt"
            Case Else
                Exit Sub
        End Select
        If System.IO.File.Exists(strPath) Then
            System.IO.File.Delete(strPath)
        End If

    End Sub


    ''' <summary>
    ''' Only a failed result is logged, to the file of the logCategory and logPath passed, not of
    ''' this instance. CallingFunction stays set to strGeometrySub for any later message from this
    ''' instance.
    ''' </summary>
    Public Sub LogGeometryError(ByRef strGeometrySub As String, ByRef strResultGeometryName As String, _
                                ByRef blnSucceeded As Boolean, ByRef logCategory As norbelorLogCategory, _
                                ByRef logPath As norbelorLogPath)

        If blnSucceeded = False Then
            m_strCallingFunction = strGeometrySub
            Call New CLogMessage(strGeometrySub, logCategory, logPath).LogMessageNew("Failure of result geometry: " & strResultGeometryName)
        End If

    End Sub

End Class
