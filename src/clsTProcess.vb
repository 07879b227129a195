Imports System
Imports System.Diagnostics
Public Class clsTProcess

    ''' <summary>
    ''' KillExcel(), KillAllExcel and KillProcess(String) fill this array from their latest lookup;
    ''' KillExcel(Date) uses a local array of its own.
    ''' </summary>
    Dim proc() As Process

    ''' <summary>
    ''' Kills only the first EXCEL process in the array GetProcessesByName returns; which process
    ''' that is depends on the order of that result.
    ''' </summary>
    Public Sub KillExcel()

        Dim p As System.Diagnostics.Process

        proc = Process.GetProcessesByName("EXCEL")

        If proc.Length < 1 Then
            Return
        End If

        p = proc(0)
        p.Kill()

    End Sub

    ''' <summary>
    ''' Kill throws when a process has already exited or access is denied; nothing catches it here,
    ''' so the loop stops at that point.
    ''' </summary>
    Public Sub KillAllExcel()

        Dim p As System.Diagnostics.Process

        proc = Process.GetProcessesByName("EXCEL")

        If proc.Length < 1 Then
            Return
        End If

        For Each p In proc
            p.Kill()
        Next

    End Sub


    '将所有早于指定时间的EXCEL进程全部删除

    Public Function KillExcel(ByVal dStartTime As Date) As Integer

        Dim proc() As System.Diagnostics.Process
        Dim i As Integer
        Dim p As System.Diagnostics.Process
        Dim tDeltaTime As TimeSpan

        proc = Process.GetProcessesByName("EXCEL")

        If proc.Length < 1 Then
            Return 0
        End If

        i = 0

        Try

            For Each p In proc

                ' A process started before dStartTime gives a negative span and is killed. For
                ' example, one that started five minutes earlier gives −5 minutes; one started at
                ' or after dStartTime is kept.
                tDeltaTime = p.StartTime.Subtract(dStartTime)

                If tDeltaTime.TotalMilliseconds < 0 Then
                    p.Kill()
                    System.Console.WriteLine("EXCEL进程已关闭:" & p.Handle.ToString)
                    i = i + 1
                End If

            Next

            ' Returns the number killed (0 when none match). On an exception it returns -1, though
            ' processes killed before the failure stay killed.
            Return i

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function

    Public Sub KillProcess(ByVal strProcessName As String)

        Dim p As System.Diagnostics.Process

        proc = Process.GetProcessesByName(strProcessName)

        If proc.Length < 1 Then
            Return
        End If

        p = proc(0)
        p.Kill()

    End Sub

    ''' <summary>
    ''' GetProcessById throws ArgumentException when no process has this id.
    ''' </summary>
    Public Sub KillProcess(ByVal iPid As Integer)
        Dim p As System.Diagnostics.Process
        p = Process.GetProcessById(iPid)
        p.Kill()
    End Sub
End Class
