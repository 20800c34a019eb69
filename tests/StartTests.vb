Imports System.IO
Imports System.Text.RegularExpressions
Imports UpdateHydro
Imports Xunit

Public Class StartTests

    ''' <summary>
    ''' The program's start: the form's constructor deletes the old log, logs its entry, and the
    ''' refusing licence makes it show its message and close.
    ''' </summary>
    <Fact>
    Public Sub StartEndsAtTheLicenceCheck()
        Dim strLog = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(frmUpdateHydro).Assembly.Location), _
                                                   "..", "Data", "Log", "UpdateHydroLog.txt"))
        File.WriteAllText(strLog, "an earlier run" & vbCrLf)
        Dim frm As frmUpdateHydro
        Dim box As New MsgBoxAnswer()
        Using box
            frm = New frmUpdateHydro()
        End Using
        Assert.Equal({"There are insufient licenses to run"}, box.Texts)
        Assert.True(frm.IsDisposed)
        Dim lines = File.ReadAllLines(strLog)
        Assert.Single(lines)
        Assert.Matches(New Regex("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3}  UpdateHydro\.frmUpdateHydro\.frmUpdateHydro_Load: Entering$"), lines(0))
    End Sub

End Class
