Imports System

Public Class clsTShortcut

    ''' <summary>
    ''' Puts the shortcut in a fixed-name folder on the desktop.
    ''' </summary>
    Public Function CreateWrichAppShortcut(ByVal strExeFile As String, ByVal strExeDesc As String) As Integer
        Return CreateShortcut("微利系列软件", strExeFile, strExeDesc)
    End Function

    Private Function CreateShortcut(ByVal strDeskApp As String, ByVal strExeFile As String, ByVal strExeDesc As String) As Integer


        Dim strTargetPath As String

        strTargetPath = My.Application.Info.DirectoryPath & "\" & strExeFile
        ' Removes "diska" and "diskb" anywhere in the path, ignoring case; e.g. app folder
        ' C:\App\DiskA with x.exe becomes C:\App\\x.exe.
        strTargetPath = Replace(strTargetPath, "diska", "", Compare:=CompareMethod.Text)
        strTargetPath = Replace(strTargetPath, "diskb", "", Compare:=CompareMethod.Text)

        With CreateObject("Wscript.shell")

            Dim link As Object = .SpecialFolders("Desktop") + "\" + strDeskApp + "\" + strExeDesc + ".lnk"
            Dim wsh As Object = .CreateShortcut(link)

            ' The .lnk goes in a desktop subfolder, so the folder is created before Save;
            ' CreateDirectory does nothing when it already exists.
            System.IO.Directory.CreateDirectory(.SpecialFolders("Desktop") + "\" + strDeskApp)
            wsh.TargetPath = strTargetPath
            wsh.Save()
            ' Always returns 1; failures throw to the caller.
            Return 1

        End With

    End Function

End Class
