Imports System.Collections.Specialized
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Framework
Imports solbeZa
Imports Xunit

''' <summary>
''' solbeZa's utilities: logging, INI files, path, text and collection helpers, timing, forms
''' helpers, the extension licence checks, the save dialog filters and COM release.
''' </summary>
Public Class UtilityTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder under the system temp path for each test instance, named by a GUID in "N"
    ''' form (32 hex digits, no hyphens). xUnit builds a new instance for every Fact, so INI files
    ''' and made folders never meet across tests.
    ''' </summary>
    Private ReadOnly m_dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly m_sys As New CSystem("UtilityTests", norbelorLogCategory.norbelorUtilities, norbelorLogPath.norbelorLogPath)

    ''' <summary>Where CLogMessage puts norbelorLogPath logs: Data\Log above the assembly's folder.</summary>
    Private Shared ReadOnly LogDir As String = Path.GetFullPath(Path.Combine( _
        Path.GetDirectoryName(GetType(CSystem).Assembly.Location), "..", "Data", "Log"))

    ''' <summary>
    ''' The prefix each log line starts with: date as yyyy/MM/dd, time to milliseconds, then two
    ''' spaces before the caller's name.
    ''' </summary>
    Private Shared ReadOnly Stamp As New Regex("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3}  ")

    Public Sub New()
        ' Made before any Fact writes into it. The INI, folder and save-dialog tests all assume it
        ' exists.
        Directory.CreateDirectory(m_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Recursive, so the "out" folder, "afile" and the INI files the tests leave behind go with
        ' it.
        Directory.Delete(m_dir, True)
    End Sub


    ''' <summary>The lines m_sys logs (to Workflow.txt) while action runs.</summary>
    Private Shared Function LoggedBy(ByVal action As Action) As String()
        ' Lines already in the file are counted first and skipped after the action, so only the
        ' lines added meanwhile come back. A file that is absent before counts as 0 lines, and one
        ' that is absent after gives an empty array.
        Dim strFile = Path.Combine(LogDir, "Workflow.txt")
        Dim before = If(File.Exists(strFile), File.ReadAllLines(strFile).Length, 0)
        action()
        Return If(File.Exists(strFile), File.ReadAllLines(strFile).Skip(before).ToArray(), New String() {})
    End Function

    ''' <summary>Presses a button of the folder dialog the code shows, as the user would.</summary>
    Private Shared Sub PressInFolderDialog(ByVal strButton As String)
        ' The folder dialog is modal and blocks the calling thread. So this helper is started just
        ' before the call that shows it, and it polls from another thread: every 50 ms, up to 200
        ' times, about 10 seconds. As a background thread it does not hold the process open if no
        ' dialog ever appears.
        Dim t As New Thread(
            Sub()
                For k = 1 To 200
                    Thread.Sleep(50)
                    ' The open forms are copied to a list before the loop, so forms opening or
                    ' closing on the UI thread do not change the list being walked.
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If f.Visible AndAlso f.Text = "Browse For Folder" Then
                            ' Invoke runs the click on the thread that owns the dialog. The Return
                            ' after it means each helper presses at most once.
                            f.Invoke(New MethodInvoker(
                                Sub() f.Controls.OfType(Of Button)().First(Function(b) b.Text = strButton).PerformClick()))
                            Return
                        End If
                    Next
                Next
            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>A catalog item as a catalog dialog would hand it to a filter.</summary>
    Private Class GxItem
        Implements IGxObject
        ''' <summary>
        ''' The category is what the save filters judge by. The parent is where ReleaseCatalogLock
        ''' moves a catalog selection.
        ''' </summary>
        Private ReadOnly m_category, m_fullName As String
        Private ReadOnly m_parent As IGxObject
        Public Sub New(ByVal category As String, ByVal fullName As String, Optional ByVal parent As IGxObject = Nothing)
            m_category = category
            m_fullName = fullName
            m_parent = parent
        End Sub
        ''' <summary>
        ''' Every item reports itself valid.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean Implements IGxObject.IsValid
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property Category As String Implements IGxObject.Category
            Get
                Return m_category
            End Get
        End Property
        Public ReadOnly Property FullName As String Implements IGxObject.FullName
            Get
                Return m_fullName
            End Get
        End Property
        Public ReadOnly Property Parent As IGxObject Implements IGxObject.Parent
            Get
                Return m_parent
            End Get
        End Property
    End Class

    ''' <summary>A running catalog application: Select changes what is selected, Refresh is
    ''' counted, and a 10th refresh throws, so a selection that never climbs ends in an error.</summary>
    Private Class CatalogApp
        Inherits MxApplication
        Implements ESRI.ArcGIS.CatalogUI.IGxApplication, IGxSelection
        ''' <summary>
        ''' Starts as the item passed in and is replaced by each Select. SelectedObject always
        ''' returns the current value.
        ''' </summary>
        Private m_selected As IGxObject
        ''' <summary>
        ''' The names passed to Refresh, in call order. The test compares this list with the
        ''' folder's full name.
        ''' </summary>
        Public ReadOnly Refreshed As New List(Of String)
        Public Sub New(ByVal selected As IGxObject)
            m_selected = selected
        End Sub
        Public ReadOnly Property SelectedObject As IGxObject Implements ESRI.ArcGIS.CatalogUI.IGxApplication.SelectedObject
            Get
                Return m_selected
            End Get
        End Property
        Public ReadOnly Property Selection As IGxSelection Implements ESRI.ArcGIS.CatalogUI.IGxApplication.Selection
            Get
                Return Me
            End Get
        End Property
        Public Sub Refresh(ByVal Name As String) Implements ESRI.ArcGIS.CatalogUI.IGxApplication.Refresh
            ' The throw happens on the tenth call, when nine names are already recorded. A caller
            ' that keeps refreshing while the selection never reaches a folder therefore ends in
            ' an exception rather than looping forever.
            If Refreshed.Count = 9 Then Throw New InvalidOperationException("refreshed 10 times")
            Refreshed.Add(Name)
        End Sub
        ''' <summary>
        ''' addToSelection and initiator are ignored. The last object selected simply replaces the
        ''' earlier one.
        ''' </summary>
        Public Sub [Select](ByVal unk As IGxObject, ByVal addToSelection As Boolean, ByVal initiator As Object) Implements IGxSelection.Select
            m_selected = unk
        End Sub
    End Class

    ' ---------------------------------------------------------------- logging

    <Fact>
    Public Sub LogLinesLandInTheCategoryFileOfTheChosenFolder()
        Dim log As New CLogMessage("UtilityTests.Logging", norbelorLogCategory.norbelorHydrology, norbelorLogPath.norbelorLogPath)
        ' The Data folder sits beside the assembly's folder, reached through "..". The comparisons
        ' are made with backslashes, because the paths come back that way.
        Dim binDir = Path.GetDirectoryName(GetType(CLogMessage).Assembly.Location)
        Dim dataDir = Path.GetFullPath(Path.Combine(binDir, "..", "Data")).Replace("/", "\")
        Assert.Equal(binDir.Replace("/", "\"), log.BinFolderPath())
        Assert.Equal(dataDir, log.DataFolderPath())
        Assert.Equal(dataDir & "\Log", log.LogFolderPath())
        Assert.Equal(dataDir & "\Layer", log.LayerFolderPath())
        ' Unlike the folder getters, LogFilePath ends with a trailing backslash.
        Assert.Equal(dataDir & "\Log\", log.LogFilePath())
        Assert.Matches(New Regex("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3}$"), log.NowM())
        ' Checks that NowM reads the local time: it is parsed in its own format and must fall
        ' within five seconds either side of now.
        Assert.InRange(DateTime.ParseExact(log.NowM(), "yyyy/MM/dd HH:mm:ss.fff", Nothing), Now.AddSeconds(-5), Now.AddSeconds(5))

        Dim strFile = Path.Combine(LogDir, "Hydrology.txt")
        ' The file is emptied first, so the count of two lines below covers only this test's
        ' writes.
        log.DeleteLogFile()
        Assert.False(File.Exists(strFile))
        log.LogMessageNew("first")
        log.LogGeometryError("UtilityTests.Buffer", "buffer", False, norbelorLogCategory.norbelorHydrology, norbelorLogPath.norbelorLogPath)
        ' The clip failure, passed True, adds no line. The count of two lines after it proves
        ' this.
        log.LogGeometryError("UtilityTests.Clip", "clip", True, norbelorLogCategory.norbelorHydrology, norbelorLogPath.norbelorLogPath)
        ' The category passed picks the file, not the instance's.
        log.LogGeometryError("UtilityTests.Contour", "contour", False, norbelorLogCategory.norbelorContour, norbelorLogPath.norbelorLogPath)
        Dim strContour = Path.Combine(LogDir, "Contour.txt")
        ' The category argument, not the instance's category, picks the file. The Contour file
        ' gets exactly this one line and is deleted at once.
        Assert.EndsWith("  UtilityTests.Contour: Failure of result geometry: contour", File.ReadAllLines(strContour).Single())
        File.Delete(strContour)
        Dim lines = File.ReadAllLines(strFile)
        Assert.Equal(2, lines.Length)
        Assert.Matches(Stamp, lines(0))
        Assert.EndsWith("  UtilityTests.Logging: first", lines(0))
        Assert.EndsWith("  UtilityTests.Buffer: Failure of result geometry: buffer", lines(1))
        log.DeleteLogFile()
        Assert.False(File.Exists(strFile))
    End Sub

    <Fact>
    Public Sub LoggingWritesNothingWithoutItsFolderOrCategoryAndKeepsTheCallersError()
        ' C:\TEMP\ does not exist here: nothing is written and nothing is thrown.
        Dim tempLog As New CLogMessage("UtilityTests.Temp", norbelorLogCategory.norbelorCOGO, norbelorLogPath.norbelorTempPath)
        ' The log folder does not exist, so the write and the delete below both pass silently.
        tempLog.LogMessageNew("lost")
        Assert.False(File.Exists("C:\TEMP\\COGO.txt"))
        tempLog.DeleteLogFile()

        ' A category with no file of its own writes nothing, and DeleteLogFile leaves the folder.
        Dim before = Directory.GetFiles(LogDir)
        ' Casting 42 gives a category with no file. The folder listing before and after must match
        ' exactly.
        Dim odd As New CLogMessage("UtilityTests.Odd", CType(42, norbelorLogCategory), norbelorLogPath.norbelorLogPath)
        odd.LogMessageNew("nowhere")
        odd.DeleteLogFile()
        Assert.Equal(before, Directory.GetFiles(LogDir))

        ' A pending error of the caller survives the logging.
        Dim log As New CLogMessage("UtilityTests.Err", norbelorLogCategory.norbelorHydrology, norbelorLogPath.norbelorLogPath)
        ' A pending error is set before logging. The logger must leave Err as it found it, so the
        ' caller's own handler still sees its number and text.
        Err.Number = 53
        Err.Description = "File not found"
        log.LogMessageNew("with an error pending")
        Assert.Equal(53, Err.Number)
        Assert.Equal("File not found", Err.Description)
        ' Err is per-thread state, so it is cleared here rather than left to later tests on this
        ' thread.
        Err.Clear()
        log.DeleteLogFile()
    End Sub

    ' ---------------------------------------------------------------- INI files

    <Fact>
    Public Sub IniFileWritesAndReadsBackThroughKernel32()
        Dim ini As New CIniFile(m_dir & "\settings.ini")
        ini.WriteString("Paths", "Output", "C:\out")
        ini.WriteInteger("Paths", "Count", 12)
        ' Section and key names match case-insensitively. This write overwrites "Output" in place,
        ' and the file keeps the first spelling, "Output=D:\new".
        ini.WriteString("paths", "OUTPUT", "D:\new")
        ' Booleans are written as VB's True (-1) and False (0), as the expected file text shows.
        ini.WriteBoolean("Flags", "Draw", True)
        ini.WriteBoolean("Flags", "Skip", False)
        ' WriteSection writes its lines as given: "b = two" keeps its spaces in the file.
        Assert.True(ini.WriteSection("List", New StringCollection From {"a=1", "b = two"}))

        Assert.Equal("[Paths]|Output=D:\new|Count=12|[Flags]|Draw=-1|Skip=0|[List]|a=1|b = two",
                     String.Join("|", File.ReadAllLines(Path.Combine(m_dir, "settings.ini"))))
        Assert.Equal("D:\new", ini.ReadString("PATHS", "output", "none"))
        Assert.Equal(12, ini.ReadInteger("paths", "COUNT", 0))
        Assert.True(ini.ReadBoolean("flags", "draw", False))
        Assert.False(ini.ReadBoolean("Flags", "Skip", True))
        ' ReadSection gives raw "key=value" lines, and ReadSectionNames gives sections, both in
        ' file order.
        Assert.Equal({"Output=D:\new", "Count=12"}, ini.ReadSection("Paths").Cast(Of String)())
        Assert.Equal({"Paths", "Flags", "List"}, ini.ReadSectionNames().Cast(Of String)())

        Dim strKey As String = Nothing, strValue As String = Nothing
        ' Item 1 is the second line, because StringCollection is zero-based. The spaces around "="
        ' are trimmed from both parts.
        ini.ParseKeyAndValue(ini.ReadSection("List")(1), strKey, strValue)
        Assert.Equal({"b", "two"}, {strKey, strValue})
    End Sub

    <Fact>
    Public Sub IniFileGivesDefaultsWhenMissingAndCutsLongValues()
        ' Every read of a missing file falls back to the default given, and none of them creates
        ' the file.
        Dim none As New CIniFile(m_dir & "\none.ini")
        Assert.Equal("fallback", none.ReadString("S", "K", "fallback"))
        Assert.Equal("", none.ReadString("S", "K", ""))
        Assert.Equal(7, none.ReadInteger("S", "K", 7))
        Assert.True(none.ReadBoolean("S", "K", True))
        Assert.Empty(none.ReadSection("S"))
        Assert.Empty(none.ReadSectionNames())
        Assert.False(File.Exists(Path.Combine(m_dir, "none.ini")))

        Dim ini As New CIniFile(m_dir & "\long.ini")
        ini.WriteString("S", "Long", New String("x"c, 300))
        ini.WriteString("S", "Quoted", """ spaced """)
        ini.WriteString("S", "Empty", "")
        ' 300 characters come back as 255: reads are cut at that length.
        Assert.Equal(255, ini.ReadString("S", "Long", "").Length)
        ' The surrounding double quotes are dropped on reading, and the spaces inside them are
        ' kept.
        Assert.Equal(" spaced ", ini.ReadString("S", "Quoted", ""))
        Assert.Equal("fallback", ini.ReadString("S", "Missing", "fallback"))
        ' A key present with an empty value gives "", not the default.
        Assert.Equal("", ini.ReadString("S", "Empty", "fallback"))
        Assert.Equal(-3, ini.ReadInteger("Other", "K", -3))

        Dim strKey As String = Nothing, strValue As String = Nothing
        ' The split is at the first "=" only, so the rest, "b=c", is the value.
        ini.ParseKeyAndValue("a=b=c", strKey, strValue)
        Assert.Equal({"a", "b=c"}, {strKey, strValue})
        ' A leading "=" leaves both key and value empty.
        ini.ParseKeyAndValue("=c", strKey, strValue)
        Assert.Equal({"", ""}, {strKey, strValue})
        ' With no "=", the key is empty and the whole untrimmed text becomes the value.
        ini.ParseKeyAndValue(" no sign ", strKey, strValue)
        Assert.Equal({"", " no sign "}, {strKey, strValue})
    End Sub

    ' ---------------------------------------------------------------- paths and text

    <Fact>
    Public Sub PathAndTextHelpersSplitStripAndMakeFolders()
        Dim strPath As String = Nothing, strName As String = Nothing
        m_sys.ParseFullName("C:\maps\a.mxd", strPath, strName)
        Assert.Equal({"C:\maps\", "a.mxd"}, {strPath, strName})
        m_sys.ParseFullName("C:\maps\", strPath, strName)
        ' A trailing backslash is not taken as the split point. The last backslash before it is
        ' used, so the name keeps the trailing "\".
        Assert.Equal({"C:\", "maps\"}, {strPath, strName})
        Assert.Equal(8, m_sys.SplitFilePath("C:\maps\a.mxd"))
        Dim strSlashed = "C:\data\\"
        ' Only one trailing backslash is removed, so "C:\data\\" becomes "C:\data\".
        m_sys.StripSlash(strSlashed)
        Assert.Equal("C:\data\", strSlashed)
        Dim strTabbed = vbTab & "name" & vbTab & vbTab
        ' Trailing tabs are removed and the leading tab stays.
        m_sys.StripTab(strTabbed)
        Assert.Equal(vbTab & "name", strTabbed)

        Dim blnMade As Boolean
        m_sys.MakeDirectory(m_dir, "out", blnMade)
        Assert.True(blnMade)
        Assert.True(Directory.Exists(Path.Combine(m_dir, "out")))
        Assert.True(m_sys.FolderExists(m_dir & "\out"))

        Dim blnInvalid As Boolean, strBad As String = Nothing
        ' Letters, digits, underscore and space pass. The hyphen in the next name is rejected and
        ' handed back in strBad.
        m_sys.InvalidFilenameChars("my_file 2", blnInvalid, strBad)
        Assert.False(blnInvalid)
        m_sys.InvalidFilenameChars("my-file", blnInvalid, strBad)
        Assert.True(blnInvalid)
        Assert.Equal("-", strBad)
    End Sub

    <Fact>
    Public Sub PathHelpersWithoutBackslashOrOnAFileGiveTheirFallbacks()
        Dim strPath As String = Nothing, strName As String = Nothing
        ' Surrounding spaces are trimmed. With no backslash, the path is empty and the whole name
        ' is returned.
        m_sys.ParseFullName(" plain.shp ", strPath, strName)
        Assert.Equal({"", "plain.shp"}, {strPath, strName})
        Assert.Equal(0, m_sys.SplitFilePath("plain.shp"))
        Assert.False(m_sys.FolderExists(m_dir & "\missing"))
        Dim blnInvalid As Boolean, strBad As String = Nothing
        ' An empty name counts as invalid.
        m_sys.InvalidFilenameChars("", blnInvalid, strBad)
        Assert.True(blnInvalid)

        ' A folder cannot be made inside a file: the error reaches the caller, with False.
        File.WriteAllText(Path.Combine(m_dir, "afile"), "")
        ' Starting at True proves MakeDirectory itself sets False before the IOException reaches
        ' the caller.
        Dim blnMade As Boolean = True
        Assert.Throws(Of IOException)(Sub() m_sys.MakeDirectory(m_dir & "\afile", "out", blnMade))
        Assert.False(blnMade)
    End Sub

    ' ---------------------------------------------------------------- collections

    <Fact>
    Public Sub DuplicatesAreRemovedInOrderOfFirstAppearance()
        Dim ints As New Collection
        For Each i In {4, 7, 4, 9, 7, 7, 1, 4}
            ints.Add(i)
        Next
        Dim blnDone As Boolean, colRemoved As Collection = Nothing
        ' The kept values stay in order of first appearance. In {4,7,4,9,7,7,1,4}, 4 and 7 repeat,
        ' so the result is {4,7,9,1}.
        Dim colUnique = m_sys.RemoveDuplicates(ints, blnDone, colRemoved)
        Assert.True(blnDone)
        Assert.Equal({4, 7, 9, 1}, colUnique.Cast(Of Integer)())
        ' Each repeated value is listed once, however many copies were dropped: 4 and 7 had three
        ' copies each.
        Assert.Equal({4, 7}, colRemoved.Cast(Of Integer)())

        ' Strings compare ignoring case wherever they stand in the list.
        Dim strs As New Collection
        For Each s In {"x", "abc", "ABC", "y", "x"}
            strs.Add(s)
        Next
        ' Reset to False so that the True asserted after the call proves the call set it.
        blnDone = False
        colUnique = m_sys.RemoveStringDuplicates(strs, blnDone, colRemoved)
        Assert.True(blnDone)
        Assert.Equal({"x", "abc", "y"}, colUnique.Cast(Of String)())
        ' "ABC" is dropped as a copy of "abc". The removed list names each repeated value once, in
        ' the spelling and order of its first appearance: "x", then "abc".
        Assert.Equal({"x", "abc"}, colRemoved.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub CollectionsAreSearchedFlippedSortedAndCleared()
        Dim col As New Collection From {3, 5, 3}
        Dim intIndex As Integer = -1, intFound As Integer = 0
        Assert.True(m_sys.FindIntegerInCollection(col, 3, intIndex, intFound))
        ' Collection indexes are 1-based. The first 3 is at 1, and intFound counts both matches.
        Assert.Equal({1, 2}, {intIndex, intFound})
        Assert.False(m_sys.FindIntegerInCollection(col, 4))

        Dim words As New Collection From {"A", "b", "a"}
        intFound = 0
        ' The match ignores case, so "A" at index 1 is the first hit and "a" is the second.
        Assert.True(m_sys.FindStringInCollection(words, "a", intIndex, intFound))
        Assert.Equal({1, 2}, {intIndex, intFound})
        ' StringCollection search is case-sensitive and zero-based. A miss sets the index to -1.
        Assert.True(m_sys.FindStringInStringCollection(New StringCollection From {"A", "a"}, "a", intIndex))
        Assert.Equal(1, intIndex)
        Assert.False(m_sys.FindStringInStringCollection(New StringCollection From {"A"}, "a", intIndex))
        Assert.Equal(-1, intIndex)

        Assert.Equal({"a", "b", "A"}, m_sys.FlipCollection(words).Cast(Of String)())
        Assert.Equal({1, 3, 5, 9}, m_sys.ValuesCollectionSort(New Collection From {5, 3, 9, 1}, True, True).Cast(Of Integer)())
        Assert.Equal({2.5, 1.5, 0.5}, m_sys.ValuesCollectionSort(New Collection From {1.5, 0.5, 2.5}, False, False).Cast(Of Double)())

        Using cbo As New ComboBox()
            cbo.Items.AddRange({"one", "two"})
            Assert.Equal(1, m_sys.FindComboBoxIndex("two", cbo))
            ' The combo box lookup is case-sensitive: "Two" is not found and gives -1.
            Assert.Equal(-1, m_sys.FindComboBoxIndex("Two", cbo))
        End Using

        Dim same = words
        ' The collection is emptied and the variable is set to Nothing. The other reference shows
        ' the emptied object with Count 0.
        m_sys.ClearCollection(words)
        Assert.Null(words)
        Assert.Equal(0, same.Count)
    End Sub

    ' ---------------------------------------------------------------- timing and maths

    <Fact>
    Public Sub TimeToRunAndLog10()
        ' 3725 s is 1 h, 2 min and 5 s. Minutes and seconds are padded to two digits; hours are
        ' not.
        Assert.Equal(" Hours: 1, Mins:02, Secs:05", m_sys.TimeToRun(Now.AddSeconds(-3725)))
        Assert.Equal(3.0, m_sys.Log10Norbelor(1000.0), 12)
    End Sub

    ' ---------------------------------------------------------------- forms helpers

    <Fact>
    Public Sub ControlsAreDisabledAndTheSaveFolderIsChosen()
        Using frm As New Form()
            Dim pnl As New Panel()
            Dim btnInner As New Button()
            pnl.Controls.Add(btnInner)
            Dim txt As New TextBox()
            frm.Controls.AddRange({pnl, txt})
            ' Disabling reaches controls nested in containers: the button inside the panel goes
            ' off too, and False turns it back on.
            m_sys.DisableControls(frm, True)
            Assert.False(pnl.Enabled)
            Assert.False(txt.Enabled)
            Assert.False(btnInner.Enabled)
            m_sys.DisableControls(frm, False)
            Assert.True(txt.Enabled)
            Assert.True(btnInner.Enabled)
        End Using

        PressInFolderDialog("OK")
        Assert.Equal(m_dir, m_sys.FClassSaveDialog(Nothing, CSystem.SaveDialogPath.UserDefined, m_dir))
        PressInFolderDialog("Cancel")
        Assert.Equal("", m_sys.FClassSaveDialog(Nothing, CSystem.SaveDialogPath.UserDefined, m_dir))
    End Sub

    ' ---------------------------------------------------------------- map application queries

    <Fact>
    Public Sub TheMapApplicationIsQueried()
        ' A running catalog application with a dataset or a personal geodatabase selected: the
        ' selection moves up to the folder holding it, which is refreshed.
        Dim folder As New GxItem("Folder", "C:\data")
        ' Both a shapefile and a personal geodatabase are tried. Each time the selection must
        ' climb to the parent folder, and only that folder is refreshed.
        For Each selected In {New GxItem("Shapefile", "C:\data\roads.shp", folder), New GxItem("Personal Geodatabase", "C:\data\hydro.mdb", folder)}
            Dim catalog As New CatalogApp(selected)
            ' m_sys is not handed the catalog: the CatalogApp just built is the one it acts on, as
            ' the asserts on it show. No logged line means no failure on the way.
            Assert.Empty(LoggedBy(Sub() m_sys.ReleaseCatalogLock()))
            Assert.Same(folder, catalog.SelectedObject)
            Assert.Equal({"C:\data"}, catalog.Refreshed)
        Next

        Dim pApp As IApplication = New MxApplication(m_dir & "\maps\hydro.mxd")
        ' The folder of the document path, with no trailing backslash.
        Assert.Equal(m_dir & "\maps", m_sys.MxdPath(pApp))
        Assert.IsAssignableFrom(Of ESRI.ArcGIS.Editor.IEditor)(m_sys.GetEditor(pApp))

        m_sys.SetupProgressBar(pApp, "Updating", 1, 40, 2)
        Dim bar = CType(pApp.StatusBar.ProgressBar, AppStepProgressor)
        ' The progressor keeps the message, the range 1 to 40 and the step 2, starts at position 0
        ' and is shown.
        Assert.Equal(("Updating", 1, 40, 2, 0, True), (bar.Message, bar.MinRange, bar.MaxRange, bar.StepValue, bar.Position, bar.Visible))

        PressInFolderDialog("OK")
        ' In MxDPath mode the dialog opens at the document's folder, and OK returns it even though
        ' the folder argument is empty.
        Assert.Equal(m_dir & "\maps", m_sys.FClassSaveDialog(pApp, CSystem.SaveDialogPath.MxDPath, ""))

        ' Only the map application runs, no catalog application: no lock to release, nothing logged.
        Assert.Empty(LoggedBy(Sub() m_sys.ReleaseCatalogLock()))
    End Sub

    <Fact>
    Public Sub MxdPathWithoutADocumentIsLoggedAndNothing()
        Dim strPath As String = "unset"
        ' Starting at "unset" proves MxdPath assigns Nothing. With no document, one System
        ' exception line is logged.
        Dim lines = LoggedBy(Sub() strPath = m_sys.MxdPath(New MxApplication()))
        Assert.Null(strPath)
        Assert.Contains("  solbeZa.CSystem.MxdPath: System exception: ", lines(0))
        ' A document name without a folder leaves no folder to give.
        lines = LoggedBy(Sub() strPath = m_sys.MxdPath(New MxApplication("hydro.mxd")))
        Assert.Null(strPath)
        Assert.Contains("  solbeZa.CSystem.MxdPath: System exception: ", lines(0))
    End Sub

    ' ---------------------------------------------------------------- extension licences

    <Fact>
    Public Sub ExtensionLicencesAreRefused()
        Dim bln3D, blnSpatial As Boolean
        Dim lines As String() = Nothing
        ' No extension licence is available here. Each check shows its message box, answered OK,
        ' and returns False.
        Using box As New MsgBoxAnswer()
            lines = LoggedBy(Sub()
                                 bln3D = m_sys.Enable3DAnalyst()
                                 blnSpatial = m_sys.EnableSpatialAnalyst()
                             End Sub)
            Assert.Equal({"Use of this functionality requires a license for the 3D Analyst extension.",
                          "Use of this functionality requires a license for the Spatial Analyst extension."}, box.Texts)
        End Using
        Assert.False(bln3D)
        Assert.False(blnSpatial)
        ' One log line per check, in call order.
        Assert.Equal(2, lines.Length)
        Assert.Contains("  solbeZa.CSystem.Enable3DAnalyst: Failed in 3D Analyst License Checking, Error: ", lines(0))
        Assert.Contains("  solbeZa.CSystem.EnableSpatialAnalyst: Failed in Spatial Analyst License Checking, Error: ", lines(1))
    End Sub

    ' ---------------------------------------------------------------- save dialog filters

    <Fact>
    Public Sub SaveDialogFiltersChooseAndShowByCategory()
        Dim folder As New GxItem("Folder", "C:\data")
        Dim shp As New GxItem("Shapefile", "C:\data\roads.shp", folder)
        Dim pgdb As New GxItem("Personal Geodatabase", "C:\data\hydro.mdb", folder)
        Dim fc As New GxItem("Personal Geodatabase Feature Class", "C:\data\hydro.mdb\rivers", pgdb)
        Dim items As IGxObject() = {folder, shp, pgdb, fc}

        ' Each string has one digit per item, in the order folder, shapefile, geodatabase, feature
        ' class. The shape filter shows the folder and shapefiles and chooses only the shapefile.
        ' The geodatabase filter does the same for the personal geodatabase. The feature class
        ' filter shows all but the shapefile and chooses only the feature class.
        For Each test In {(CType(New CSSaveShapeDialog, IGxObjectFilter), "1100", "0100"),
                          (CType(New CSaveGDBDialog, IGxObjectFilter), "1010", "0010"),
                          (CType(New CSaveFClassDialog, IGxObjectFilter), "1011", "0001")}
            Dim filter = test.Item1
            Assert.Equal(test.Item2, String.Concat(items.Select(Function(o) If(filter.CanDisplayObject(o), "1", "0"))))
            Assert.Equal(test.Item3, String.Concat(items.Select(
                Function(o)
                    Dim result As esriDoubleClickResult
                    Return If(filter.CanChooseObject(o, result), "1", "0")
                End Function)))
            Dim blnExists As Boolean
            ' Saving the name "new" into a folder is allowed by every filter, and it is reported
            ' as not existing yet.
            Assert.True(filter.CanSaveObject(folder, "new", blnExists))
            Assert.False(blnExists)
        Next

        ' The wrapped filter's double-click decision reaches the dialog.
        Dim shapes As IGxObjectFilter = New CSSaveShapeDialog
        ' Starts at Default so that each assert below shows the value the filter wrote:
        ' ChooseAndDismiss for a shapefile, ShowChildren for a folder.
        Dim dcr As esriDoubleClickResult = esriDoubleClickResult.esriDCRDefault
        Assert.True(shapes.CanChooseObject(shp, dcr))
        Assert.Equal(esriDoubleClickResult.esriDCRChooseAndDismiss, dcr)
        Assert.False(shapes.CanChooseObject(folder, dcr))
        Assert.Equal(esriDoubleClickResult.esriDCRShowChildren, dcr)
    End Sub

    ' ---------------------------------------------------------------- COM release

    <Fact>
    Public Sub ReleaseComObjectFreesNothingAndRefusesAPlainObject()
        Dim objNone As Object = Nothing
        ' Nothing counts as released, and no error is raised.
        Assert.True(m_sys.ReleaseComObject(objNone))
        ' A VB Collection is not a COM object, so the release fails. The variable is left as it
        ' was, and one exception line with tracker 2 is logged.
        Dim obj As Object = New Collection
        Dim blnReleased As Boolean = True
        Dim lines = LoggedBy(Sub() blnReleased = m_sys.ReleaseComObject(obj))
        Assert.False(blnReleased)
        Assert.NotNull(obj)
        ' The two non-space tokens are the date and the time. Singleline lets ".*" run across
        ' joined lines, and "$" requires the tracker to end the text.
        Assert.Matches(New Regex("^\S+ \S+  solbeZa\.CSystem\.ReleaseComObject: System exception: .*: intErrTracker = 2$", RegexOptions.Singleline),
                       String.Join(vbLf, lines))
    End Sub

End Class
