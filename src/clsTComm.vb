' Provides general helpers for a Windows Forms application: a Ctrl hotkey that minimizes and
' restores a form, time-stamped ID strings, reading a count from a file, simple HTML escaping,
' numeric-only key filtering, appSettings reads and edits, a network check, and encoding
' detection. The hotkey methods work as a set: RegisterHotKey is called with the form handle, the
' form's WndProc override passes every message to WndProc here, and UnRegisterHotKey frees the
' key. The GetCZID overloads that take no count share the instance counter in iSeed, so IDs are
' only kept apart within one instance.
Option Explicit On
Imports System.Configuration
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Class clsTComm
    Private iSeed As Integer = 0
    Public mWeekName() As String = {"星期天", "星期一", "星期二", "星期三", "星期四", "星期五", "星期六"}

#Region " 热键操作 "
    Private Const WM_HOTKEY As Integer = &H312 '//键盘消息
    Private Const MOD_ALT As Integer = &H1 '//设定Alt，Ctrl，Shitf为组合键
    Private Const MOD_CONTROL As Integer = &H2
    Private Const MOD_SHIFT As Integer = &H4
    Private Const GWL_WNDPROC As Integer = -4

    ''' <summary>
    ''' Both methods are called with hotkey id 0, so each window holds a single hotkey and
    ''' UnRegisterHotKey frees that same one.
    ''' </summary>
    Private Declare Auto Function RegisterHotKey Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal id As Int32, ByVal fsModifiers As Int32, ByVal vk As Int32) As Boolean
    Private Declare Auto Function UnRegisterHotKey Lib "user32.dll" Alias "UnregisterHotKey" (ByVal hwnd As IntPtr, ByVal id As Int32) As Boolean

    Public Sub RegisterHotKey(ByVal handle As IntPtr, ByVal strKeyName As String)
        ' Only the first character of strKeyName is used, as a virtual key code; uppercase letters
        ' and digits match their key codes, so "F" registers Ctrl+F.
        RegisterHotKey(handle, 0, MOD_CONTROL, Asc(strKeyName)) '//注册快捷键
    End Sub
    Public Sub UnRegisterHotKey(ByVal handle As IntPtr)
        UnRegisterHotKey(handle, 0) '//释放快捷键
    End Sub
    ''' <summary>
    ''' Any WM_HOTKEY message toggles the form between minimized and normal, without checking which
    ''' hotkey sent it.
    ''' </summary>
    Public Sub WndProc(ByRef m As System.Windows.Forms.Message, ByRef f As System.Windows.Forms.Form)
        If m.Msg = WM_HOTKEY Then '//系统中的所有消息都会首先传入WndProc函数
            If f.WindowState <> FormWindowState.Minimized Then
                f.WindowState = FormWindowState.Minimized
            Else
                f.WindowState = FormWindowState.Normal
            End If
        End If
    End Sub
#End Region

    Private Function GetSeed() As String
        ' The counter goes up before it is used, so the first value is "00001"; after "99999" it
        ' wraps to "00000".
        Me.iSeed = Me.iSeed + 1
        If Me.iSeed > 99999 Then Me.iSeed = 0
        Return Me.iSeed.ToString.PadLeft(5, "0")
    End Function
#Region " 生成单号或车辆ID "
    Public Function GetCZID(ByVal sTypeNum As String) As String
        ' Throws if sTypeNum has fewer than three characters; a longer prefix is cut to three.
        sTypeNum = sTypeNum.Substring(0, 3)
        ' The ID is the 3-character prefix, a 15-digit timestamp down to milliseconds, and the
        ' 5-digit seed, 23 characters in all.
        Dim sID As String = sTypeNum & DateTime.Now.ToString("yyMMddHHmmssfff") & GetSeed()
        Return sID
    End Function
    Public Function GetCZID(ByVal sTypeNum As String, ByVal iAdd As Integer) As String
        Dim sID As String
        sTypeNum = sTypeNum.Substring(0, 3)
        ' Fewer timestamp digits are kept as iAdd gets longer, so the part after the prefix stays
        ' 15 characters: 7 gives hundredths plus "7", 42 gives tenths plus "42", 123 gives seconds
        ' plus "123". A minus sign counts toward the length.
        Select Case iAdd.ToString.Length - 1
            Case 0
                sID = sTypeNum & DateTime.Now.ToString("yyMMddHHmmssff") & iAdd.ToString
            Case 1
                sID = sTypeNum & DateTime.Now.ToString("yyMMddHHmmssf") & iAdd.ToString
            Case 2
                sID = sTypeNum & DateTime.Now.ToString("yyMMddHHmmss") & iAdd.ToString
            Case Else
                ' An iAdd of four or more characters is not appended, and the timestamp keeps its
                ' milliseconds.
                sID = sTypeNum & DateTime.Now.ToString("yyMMddHHmmssfff")
        End Select
        Return sID
    End Function
    Public Function GetCZID() As String
        ' Same layout as the one-argument overload, with a fixed "311" prefix.
        Dim sID As String = "311" & DateTime.Now.ToString("yyMMddHHmmssfff") & GetSeed()
        Return sID
    End Function
#End Region

    Public Function ReadCount(ByVal sMapPath As String, ByVal sFileName As String) As Integer
        Dim iCount As Integer = 0
        ' The two parts are joined with no separator, so sMapPath must end with one.
        Dim filePath As String = sMapPath & sFileName
        Dim sr As IO.StreamReader = Nothing
        Try
            sr = New IO.StreamReader(filePath)
            ' An empty file gives 0; text that is not an integer is logged and also gives 0.
            If sr.Peek <> -1 Then
                Dim strLine As String = sr.ReadLine()
                iCount = Int32.Parse(strLine)
            End If
            Return iCount
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return 0
        Finally
            If sr IsNot Nothing Then sr.Close()
        End Try
    End Function

#Region " Encode 一些编码操作 "
    Public Function HtmlEncode(ByVal strIn As String) As String
        Dim strOut As String = strIn
        ' Each space becomes two &nbsp;, and HtmlDiscode turns each such pair back into one space.
        strOut = Replace(strOut, " ", "&nbsp;&nbsp;")
        strOut = Replace(strOut, "<", "&lt;")
        strOut = Replace(strOut, ">", "&gt;")
        strOut = Replace(strOut, Chr(10), "<br>")
        Return strOut
    End Function
    Public Function HtmlDiscode(ByVal strIn As String) As String
        Dim strOut As String = strIn
        ' "<br>" is turned back first, while escaped text such as "&lt;br&gt;" is still escaped,
        ' so it is not mistaken for a line break.
        strOut = Replace(strOut, "<br>", Chr(10))
        strOut = Replace(strOut, "&nbsp;&nbsp;", " ")
        strOut = Replace(strOut, "&lt;", "<")
        strOut = Replace(strOut, "&gt;", ">")
        Return strOut
    End Function
#End Region

    ''' <summary>
    ''' Lets through digits, including other Unicode number characters, ".", and control keys such
    ''' as Backspace. Enter is swallowed and sends Tab instead. Everything else is swallowed.
    ''' </summary>
    Public Sub KeyPressLimitNum(ByVal e As KeyPressEventArgs)
        Dim bResult As Boolean
        bResult = Char.IsNumber(e.KeyChar)
        If bResult = True Then Exit Sub
        bResult = e.KeyChar = ChrW(127) Or e.KeyChar = ChrW(7) Or e.KeyChar = ChrW(4) Or e.KeyChar = ChrW(19) Or e.KeyChar = "."
        If bResult = True Then Exit Sub
        ' Control characters other than Enter, such as Backspace, are let through.
        bResult = Char.IsControl(e.KeyChar) And e.KeyChar <> ChrW(Keys.Enter)
        If bResult = True Then Exit Sub
        bResult = e.KeyChar = ChrW(Keys.Enter)
        If bResult = True Then
            e.Handled = True
            ' Swallowing Enter and sending Tab moves focus to the next control.
            SendKeys.Send("{TAB}")
        Else
            e.Handled = True
        End If
    End Sub

    '读取Configuration值
    Public Function GetConfigKeyValue(ByVal strKeyName As String) As String
        ' Reads the application's own configuration file; a missing key gives Nothing.
        Return ConfigurationManager.AppSettings(strKeyName)
    End Function
    '修改指定节点的键值
    Public Sub ModiConfig(ByVal strConfigFile As String, ByVal strKeyName As String, ByVal strKeyValue As String)
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlNode As System.Xml.XmlNode

        Dim bHasKey As Boolean

        xmlDoc.Load(strConfigFile)

        ' Throws if the file has no configuration/appSettings element; comment nodes are skipped
        ' by the name check.
        For Each xmlNode In xmlDoc("configuration")("appSettings")
            If xmlNode.Name = "add" Then
                If xmlNode.Attributes.GetNamedItem("key").Value = strKeyName Then
                    ' Every add element with a matching key is updated, so duplicate keys all get
                    ' the new value.
                    xmlNode.Attributes.GetNamedItem("value").Value = strKeyValue
                    bHasKey = True
                End If
            End If
        Next

        ' A new add element is appended only when no existing key matched.
        If Not bHasKey Then
            Dim xmlAdd As System.Xml.XmlElement = xmlDoc.CreateElement("add")
            xmlAdd.SetAttribute("key", strKeyName)
            xmlAdd.SetAttribute("value", strKeyValue)
            xmlDoc("configuration")("appSettings").AppendChild(xmlAdd)
        End If

        xmlDoc.Save(strConfigFile)
    End Sub
    '检查是否联网
    Public Function CheckIsConnectToNet() As Boolean
        Try
            ' Success means only that the host name resolved through DNS; any lookup failure is
            ' logged and reported as no connection.
            Dim ipEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry("evletec.cn")
            If Not IsNothing(ipEntry) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return False
        End Try
    End Function
    '检测文件编码
    Public Function DetectFileEncoding(ByVal fileName As String) As System.Text.Encoding
        Try
            Dim r As New System.IO.StreamReader(fileName, True)
            ' The whole file is read because CurrentEncoding is only set from the byte order mark
            ' after a read; a file with no mark reports the reader's default UTF-8.
            r.ReadToEnd()
            Dim e As System.Text.Encoding = r.CurrentEncoding
            r.Close()
            Return e
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            ' UTF-16 is returned when the file cannot be read.
            Return System.Text.Encoding.Unicode
        End Try
    End Function
    '是 TRUE 或为空返回 True
    Public Function IsTrueOrNullEmpty(ByVal strIn As String) As Boolean
        ' The match ignores case, but surrounding spaces make " true" return False.
        If String.IsNullOrEmpty(strIn) = True OrElse strIn.ToUpper = "TRUE" Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
