' Stand-in for Windows Script Host's WScript.Shell object, which is not to be had here (no COM).
' CreateObject("Wscript.shell") finds this class by its ProgId. It holds only what
' clsTShortcut calls: SpecialFolders("Desktop"), CreateShortcut, TargetPath and Save.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Wscript.shell")>
Public Class WScriptShell

    ''' <summary>
    ''' "Desktop" is the folder named by the WSCRIPT_DESKTOP environment variable, else the user's
    ''' Desktop folder.
    ''' </summary>
    Public ReadOnly Property SpecialFolders(ByVal strName As String) As String
        Get
            Dim strDesktop As String = Environment.GetEnvironmentVariable("WSCRIPT_DESKTOP")
            If String.IsNullOrEmpty(strDesktop) Then
                strDesktop = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Desktop")
            End If
            Return strDesktop
        End Get
    End Property

    Public Function CreateShortcut(ByVal strLinkPath As String) As WScriptShortcut
        Return New WScriptShortcut(strLinkPath)
    End Function

End Class

Public Class WScriptShortcut
    Private ReadOnly mLinkPath As String
    Public TargetPath As String

    Public Sub New(ByVal strLinkPath As String)
        mLinkPath = strLinkPath
    End Sub

    ''' <summary>
    ''' Writes the link file, holding the target path as its text.
    ''' </summary>
    Public Sub Save()
        File.WriteAllText(mLinkPath, TargetPath)
    End Sub
End Class
