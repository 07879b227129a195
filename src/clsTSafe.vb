Option Explicit On 

Imports System.Drawing.Printing

Public Class clsTSafe

    ''' <summary>
    ''' Output strings passed to b64_des are first filled with 255 spaces so the native call has a
    ''' buffer to write into.
    ''' </summary>
    Public Declare Function b64_size Lib "DES64.dll" Alias "b64_size" (ByVal size As Integer, ByVal flag As Integer) As Integer
    Public Declare Function b64_des Lib "DES64.dll" Alias "b64_des" (ByVal sIn As String, ByVal sOut As String, ByVal sKey As String, ByVal iSize As Integer, ByVal iFlag As Integer) As Integer

    Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    ''' <summary>
    ''' Gets the Windows account name through a 25-character buffer that GetUserName fills and ends
    ''' with a NUL.
    ''' </summary>
    Public Function GetUser() As String

        Dim username As String
        Dim bufflength As Integer
        Dim user As String

        bufflength = 25
        username = New String(Chr(32), bufflength)
        GetUserName(username, bufflength)

        ' Keeps the text before the first NUL. If the buffer has no NUL (a failed call or a name
        ' too long), InStr gives 0, so Left receives -1 and throws.
        user = Microsoft.VisualBasic.Left(username, InStr(username, Chr(0)) - 1)

        Return (user)

    End Function

    ''' <summary>
    ''' Trims the input and returns "" for blank input. It takes longlength − 1 characters of the
    ''' output; e.g. a size of 25 gives 24 characters. A size over 256 makes Substring throw, and
    ''' the method returns "-1".
    ''' </summary>
    Public Function EnCrypt(ByVal sIn As String) As String

        Dim longlength As Long
        Dim sOut As String
        Dim sKey As String

        sOut = New String(Chr(32), 255)

        sIn = Trim(sIn)

        If sIn = "" Then
            Return ""
        End If

        Try

            longlength = b64_size(Len(sIn), 1)
            sKey = "ENCRYPT_KEY_PLACEHOLDER"
            b64_des(sIn, sOut, sKey, Len(sIn), 1)
            EnCrypt = sOut.Substring(0, longlength - 1)

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            EnCrypt = "-1"
        End Try

    End Function


    '进行特殊的加密、解密
    Public Function EnCryptSpmc(ByVal sIn As String) As String

        '用于进行特殊的加密，通过添加特定的加密字符串
        Dim strHsmc As String = "SPMC_KEY_PLACEHOLDER"

        Dim longlength As Long
        Dim sOut As String
        Dim sKey As String

        Dim retString As String = ""
        Dim textBuff As Char()

        ' longlength first sets the 255-character buffer size, then is reused for the b64_size
        ' result. Unlike the other two methods, this one does not trim the input.
        longlength = 255

        sOut = New String(Chr(32), longlength)

        If sIn = "" Then
            Return ""
        End If

        Try

            '长度加密
            longlength = b64_size(Len(sIn), 0)

            sKey = strHsmc

            '加密
            b64_des(sIn, sOut, sKey, longlength, 1)

            ' If the buffer is still all spaces after the call, the input is returned unchanged.
            If sOut.Trim.Length > 0 Then

                textBuff = sOut.ToCharArray
                Dim iIndex As Integer = 0

                ' Copies letters and digits from the start and stops at the first other character,
                ' e.g. "Ab3+x" gives "Ab3". Char.IsLetterOrDigit also accepts non-ASCII letters.
                For iIndex = 0 To 254

                    If Char.IsLetterOrDigit(textBuff(iIndex)) Then
                        retString = retString + textBuff(iIndex).ToString
                    Else
                        '如果不采用此方法进行读取 就会变成乱码
                        '如果不是字母，则退出
                        Exit For
                    End If

                Next

                Return retString

            Else
                Return sIn

            End If


        Catch ex As Exception
            clsTTrace.TraceError(ex)
            ' Any exception gives "-1".
            EnCryptSpmc = "-1"
        End Try

    End Function

    ''' <summary>
    ''' Uses the same key, character filter and fallbacks as EnCryptSpmc, but trims the input,
    ''' always passes 255 as the size and passes flag 0.
    ''' </summary>
    Public Function DeCryptSpmc(ByVal sIn As String) As String
        '用于进行特殊的解密，通过添加特定的加密字符串
        Dim strHsmc As String = "SPMC_KEY_PLACEHOLDER"


        Dim retString As String = ""
        Dim textBuff As Char()

        Dim longlength As Long = 255

        Dim sOut As String
        Dim sKey As String

        sIn = Trim(sIn)
        sOut = New String(Chr(32), longlength)

        If sIn = "" Then
            Return ""
        End If

        Try

            '解密
            sKey = strHsmc
            b64_des(sIn, sOut, sKey, longlength, 0)

            If sOut.Trim.Length > 0 Then

                textBuff = sOut.ToCharArray
                Dim iIndex As Integer = 0

                For iIndex = 0 To 254

                    If Char.IsLetterOrDigit(textBuff(iIndex)) Then
                        retString = retString + textBuff(iIndex).ToString
                    Else
                        '如果不采用此方法进行读取 就会变成乱码
                        '如果不是字母，则退出
                        Exit For
                    End If

                Next

                Return retString

            Else
                Return sIn

            End If


        Catch ex As Exception
            clsTTrace.TraceError(ex)
            DeCryptSpmc = "-1"
        End Try

    End Function

End Class
