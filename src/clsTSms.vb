Imports System

Public Class clsTSms

    Public Shared Function IsValidMobile(ByVal strMobile As String) As Boolean

        IsValidMobile = False

        If strMobile.Length = 11 And IsNumeric(strMobile) Then
            Return True
        End If

        ' A "+86" or "86" prefix is cut after the first "86" and the rest is rechecked, so "86"
        ' plus 11 digits passes; anything else returns False.
        If strMobile.StartsWith("+86") Or strMobile.StartsWith("86") Then
            Return IsValidMobile(strMobile.Substring(strMobile.IndexOf("86") + 2))
        End If

    End Function

End Class
