Imports System.IO
Imports Xunit

Public Class ShortcutTests
    <Fact>
    Public Sub CreatesDesktopShortcutThroughWScriptShell()
        Dim desk As String = NewDir()
        ' The desktop is pointed at a temporary folder. The variable is cleared in Finally, so
        ' later tests never see it.
        Environment.SetEnvironmentVariable("WSCRIPT_DESKTOP", desk)
        Try
            Call New clsTShortcut().CreateWrichAppShortcut("a.exe", "desc")
        Finally
            Environment.SetEnvironmentVariable("WSCRIPT_DESKTOP", Nothing)
        End Try
        ' The expected target is the entry assembly's folder, or the class's own assembly's folder
        ' when there is no entry assembly, joined with a backslash. The .lnk is read back as plain
        ' text.
        Dim strProgramDir As String = Path.GetDirectoryName(If(Reflection.Assembly.GetEntryAssembly(), GetType(clsTShortcut).Assembly).Location)
        Assert.Equal(strProgramDir & "\a.exe", File.ReadAllText(Path.Combine(desk, "微利系列软件", "desc.lnk")))
    End Sub
End Class
