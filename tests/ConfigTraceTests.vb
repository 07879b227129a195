Imports System.IO
Imports Xunit

' clsTTrace's error listener is shared and opens its file on first use; a desktop program writes it
' from one thread, so the tests run one at a time too.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ConfigTraceTests
    <Fact>
    Public Sub JalderixConfigSetGetRemove()
        Dim cfg As New clsTConfig
        Dim strDir As String = Path.GetDirectoryName(GetType(ConfigTraceTests).Assembly.Location)
        ' The config file sits in the test assembly's folder under the name jalderix.config.
        Assert.Equal(strDir & "\jalderix.config", cfg.ConfigPathFile)
        ' SetConfigValue returns an empty string on success, and the value is at once readable
        ' back.
        Assert.Equal("", cfg.SetConfigValue("Shop", "总店"))
        Assert.Equal("总店", cfg.GetConfigValue("Shop"))
        ' The value is written to the file on disk, not only held in memory.
        Assert.Contains("总店", File.ReadAllText(Path.Combine(strDir, "jalderix.config")))
        ' After removal, reading the key gives an empty string, not Nothing.
        Assert.Equal("", cfg.RemoveConfigValue("Shop"))
        Assert.Equal("", cfg.GetConfigValue("Shop"))
        ' A second instance reading an absent key gets an empty string too.
        Assert.Equal("", New clsTConfig().GetConfigValue("Missing"))
    End Sub

    <Fact>
    Public Sub ErrorsAndMessagesReachTheLogFiles()
        Dim strLogDir As String = Path.Combine(Path.GetDirectoryName(GetType(clsTTrace).Assembly.Location), "log")
        Try
            ' The GUID makes the message unique, so the assertion cannot be met by an entry from
            ' an earlier run.
            Throw New InvalidOperationException("boom-" & Guid.NewGuid().ToString())
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            ' The trace file fields hold backslash paths; turning them into "/" lets
            ' Path.GetFileName take the last part on hosts whose separator is "/".
            Dim strErrors As String = Path.Combine(strLogDir, Path.GetFileName(clsTTrace.mErrorTraceFile.Replace("\", "/")))
            Assert.Contains(ex.Message, File.ReadAllText(strErrors))
        End Try
        Dim strInfo As String = "info-" & Guid.NewGuid().ToString()
        ' The three parts are expected joined by single spaces.
        clsTTrace.TraceInformation(strInfo, "b", "c")
        clsTTrace.TraceWarning("warn-" & strInfo)
        ' Warnings go to the same trace file as information.
        Dim strTrace As String = File.ReadAllText(Path.Combine(strLogDir, Path.GetFileName(clsTTrace.mTraceFile.Replace("\", "/"))))
        Assert.Contains(strInfo & " b c", strTrace)
        Assert.Contains("warn-" & strInfo, strTrace)
    End Sub
End Class
