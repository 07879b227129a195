Imports System.IO
Imports Xunit

Public Class ProcessTests
    ''' <summary>Starts n processes named EXCEL: copies of /bin/sleep in a temporary folder.</summary>
    Private Shared Function StartExcel(ByVal n As Integer) As Process()
        ' Each call uses a new folder, so the copy never clashes with an earlier EXCEL file.
        Dim strExe As String = Path.Combine(NewDir(), "EXCEL")
        File.Copy("/bin/sleep", strExe)
        ' Each copy sleeps 60 s, which outlives the test, and runs under the process name EXCEL.
        Return Enumerable.Range(1, n).Select(Function(i) Process.Start(strExe, "60")).ToArray()
    End Function

    Private Shared Function Alive(ByVal procs As Process()) As Integer
        ' A short wait lets a kill take effect before HasExited is read.
        Threading.Thread.Sleep(300)
        Return procs.Count(Function(p) Not p.HasExited)
    End Function

    <Fact>
    Public Sub EndsExcelAndNamedProcesses()
        Dim cls As New clsTProcess
        Dim procs As Process() = StartExcel(2)
        cls.KillExcel()
        ' KillExcel with no argument ended one of the two processes.
        Assert.Equal(1, Alive(procs))
        cls.KillProcess("EXCEL")
        Assert.Equal(0, Alive(procs))
        procs = StartExcel(3)
        ' Killing by id ends only the first of the three.
        cls.KillProcess(procs(0).Id)
        Assert.Equal(2, Alive(procs))
        cls.KillAllExcel()
        Assert.Equal(0, Alive(procs))
        ' Only the EXCEL started before the time is ended.
        procs = StartExcel(1)
        ' The 1.5 s gaps on each side of tCut keep both start times clearly away from it. So
        ' KillExcel(tCut) picks only the earlier process and leaves procs(1).
        Threading.Thread.Sleep(1500)
        Dim tCut As Date = Now
        Threading.Thread.Sleep(1500)
        procs = procs.Concat(StartExcel(1)).ToArray()
        Assert.Equal(1, cls.KillExcel(tCut))
        Assert.Equal(1, Alive(procs))
        Assert.False(procs(1).HasExited)
        ' The return value counts the processes ended: a cut one minute ahead catches the one
        ' left.
        Assert.Equal(1, cls.KillExcel(Now.AddMinutes(1)))
        Assert.Equal(0, Alive(procs))
        ' With no EXCEL left, nothing is ended.
        cls.KillExcel()
        ' Once no EXCEL is running, KillExcel(Date) returns 0.
        Assert.Equal(0, cls.KillExcel(Now))
    End Sub
End Class
