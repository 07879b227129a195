Imports System.IO
Imports System.Windows.Forms
Imports Xunit

Public Class CommTests
    Private ReadOnly comm As New clsTComm

    <Fact>
    Public Sub HotKeyMessageTogglesTheForm()
        ' The form is not shown: Xvfb has no window manager to iconify a mapped window.
        Using f As New Form
            ' &H312 is the Windows WM_HOTKEY message; each one toggles the form between minimized
            ' and normal.
            Dim m As Message = Message.Create(IntPtr.Zero, &H312, IntPtr.Zero, IntPtr.Zero)
            comm.WndProc(m, f)
            Assert.Equal(FormWindowState.Minimized, f.WindowState)
            ' &H100, WM_KEYDOWN, is some other message, so the state must not change.
            comm.WndProc(Message.Create(IntPtr.Zero, &H100, IntPtr.Zero, IntPtr.Zero), f)
            Assert.Equal(FormWindowState.Minimized, f.WindowState)
            comm.WndProc(m, f)
            Assert.Equal(FormWindowState.Normal, f.WindowState)
        End Using
    End Sub

    <Fact>
    Public Sub DocumentIdLayouts()
        ' The date part is taken once from the clock, in the same yyMMdd form the ids use.
        Dim strStamp As String = Now.ToString("yyMMdd")
        ' The prefix is cut to three characters, then come the date, nine more digits and a
        ' five-digit counter: "XSDX" gives XSD, six date digits, nine digits, then 00001.
        Dim a As String = comm.GetCZID("XSDX")
        Assert.Matches("^XSD" & strStamp & "\d{9}00001$", a)
        ' The counter belongs to the instance and rises with each call, whatever the prefix: 00002
        ' here, 00003 next.
        Assert.EndsWith("00002", comm.GetCZID("XSD"))
        ' With no prefix the id starts with 311.
        Assert.Matches("^311" & strStamp & "\d{9}00003$", comm.GetCZID())
        ' A number replaces the counter and the nine digits shrink to leave room: 5 takes one
        ' place after eight digits, 42 two after seven, 123 three after six, so nine digits follow
        ' the date each time.
        Assert.Matches("^ABC" & strStamp & "\d{8}5$", comm.GetCZID("ABC", 5))
        Assert.Matches("^ABC" & strStamp & "\d{7}42$", comm.GetCZID("ABC", 42))
        Assert.Matches("^ABC" & strStamp & "\d{6}123$", comm.GetCZID("ABC", 123))
        ' A four-digit number still leaves nine digits after the date; which digits those are is
        ' not checked.
        Assert.Matches("^ABC" & strStamp & "\d{9}$", comm.GetCZID("ABC", 1234))
        ' A prefix shorter than three characters cannot be cut to three and throws.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() comm.GetCZID("AB"))
        ' The data classes forward to a clsTComm of their own.
        Assert.Matches("^XSD\d{15}00001$", New clsTData().GetCZID("XSD"))
        ' Each new clsTData or clsTMdf starts its own counter, so its first id ends in 00001; with
        ' a number, the digits after the prefix end in that number.
        Assert.Matches("^XSD\d{14}7$", New clsTData().GetCZID("XSD", 7))
        Assert.Matches("^XSD\d{15}00001$", New clsTMdf().GetCZID("XSD"))
        Assert.Matches("^XSD\d{13}77$", New clsTMdf().GetCZID("XSD", 77))
    End Sub

    <Fact>
    Public Sub ReadsACounterFile()
        Dim strDir As String = NewDir() & Path.DirectorySeparatorChar
        ' The count file has two lines; only the first is read as the count.
        Put(strDir, "count.txt", "42" & vbLf & "7")
        Put(strDir, "bad.txt", "x")
        Put(strDir, "empty.txt", "")
        Assert.Equal(42, comm.ReadCount(strDir, "count.txt"))
        ' A non-number, an empty file and a missing file each give 0.
        Assert.Equal(0, comm.ReadCount(strDir, "bad.txt"))
        Assert.Equal(0, comm.ReadCount(strDir, "empty.txt"))
        Assert.Equal(0, comm.ReadCount(strDir, "missing.txt"))
    End Sub

    <Fact>
    Public Sub HtmlEncodeAndDecode()
        ' Worked: the single space in "a <b>" becomes two &nbsp; entities, < and > become &lt; and
        ' &gt;, CrLf becomes Cr then <br>, and & is left as it is.
        Dim strHtml As String = comm.HtmlEncode("a <b>" & vbCrLf & "&")
        Assert.Equal("a&nbsp;&nbsp;&lt;b&gt;" & vbCr & "<br>&", strHtml)
        ' Decoding reverses each step, giving back the original text exactly.
        Assert.Equal("a <b>" & vbCrLf & "&", comm.HtmlDiscode(strHtml))
        ' A lone &nbsp; is not turned into a space.
        Assert.Equal("&nbsp;", comm.HtmlDiscode("&nbsp;"))
        ' Text that already holds "<br>" comes back unchanged after encoding and decoding.
        Assert.Equal("x<br>y", comm.HtmlDiscode(comm.HtmlEncode("x<br>y")))
    End Sub

    <Fact>
    Public Sub KeyFilterLetsOnlyNumbersThrough()
        ' Digits, including the Arabic-Indic digit three, the decimal point and backspace (code 8)
        ' are let through.
        For Each c As Char In {"5"c, "."c, ChrW(8), "٣"c}
            Dim e As New KeyPressEventArgs(c)
            comm.KeyPressLimitNum(e)
            Assert.False(e.Handled, "key " & AscW(c))
        Next
        ' Enter is taken by its own branch, which moves on with Tab.
        For Each c As Char In {"a"c, "-"c, " "c, ChrW(13)}
            ' Letters, the minus sign, space and Enter are all marked handled.
            Dim e As New KeyPressEventArgs(c)
            comm.KeyPressLimitNum(e)
            Assert.True(e.Handled, "key " & c)
        Next
    End Sub

    <Fact>
    Public Sub ReadsAppSettingsAndChangesAConfigFile()
        ' Values come from the appSettings of the test host's configuration file; a missing key
        ' gives Nothing.
        Assert.Equal("一号店", comm.GetConfigKeyValue("ShopName"))
        Assert.Null(comm.GetConfigKeyValue("Missing"))
        Dim f As String = Put(NewDir(), "app.config", "<configuration><appSettings><add key=""a"" value=""1"" /><add key=""b"" value=""2"" /></appSettings></configuration>")
        ' An existing key has its value replaced.
        comm.ModiConfig(f, "b", "新")
        ' An unknown key is added as a new add element.
        comm.ModiConfig(f, "none", "x")
        Dim doc As New Xml.XmlDocument
        doc.Load(f)
        ' Values in document order show the new element went after the existing two.
        Assert.Equal({"1", "新", "x"}, doc.SelectNodes("//add/@value").Cast(Of Xml.XmlNode)().Select(Function(n) n.Value))
        Assert.Equal("none", doc.SelectSingleNode("//add[@value='x']/@key").Value)
    End Sub

    <Fact>
    Public Sub NetworkCheckResolvesTheVendorName()
        ' The expected True depends on the machine running the tests having network access.
        Assert.True(comm.CheckIsConnectToNet())
    End Sub

    <Fact>
    Public Sub DetectsAFilesEncoding()
        Dim strDir As String = NewDir()
        ' The big-endian file is recognized by its byte order mark.
        Assert.Equal(Text.Encoding.BigEndianUnicode, comm.DetectFileEncoding(Put(strDir, "be.txt", "价", Text.Encoding.BigEndianUnicode)))
        ' Encodings are compared by WebName because two UTF-8 encodings that differ in whether
        ' they emit a byte order mark are not Equal.
        Assert.Equal(Text.Encoding.UTF8.WebName, comm.DetectFileEncoding(Put(strDir, "u8.txt", "价")).WebName)
        ' A missing file yields Unicode (UTF-16 little-endian) instead of an error.
        Assert.Equal(Text.Encoding.Unicode, comm.DetectFileEncoding(Path.Combine(strDir, "missing.txt")))
    End Sub

    <Fact>
    Public Sub TrueOrEmptyFlag()
        ' Nothing, an empty string and "True" count as true.
        Assert.True(comm.IsTrueOrNullEmpty(Nothing))
        Assert.True(comm.IsTrueOrNullEmpty(""))
        Assert.True(comm.IsTrueOrNullEmpty("True"))
        ' A single space is neither empty nor "True".
        Assert.False(comm.IsTrueOrNullEmpty(" "))
        Assert.False(comm.IsTrueOrNullEmpty("no"))
    End Sub

    <Fact>
    Public Sub MobileNumberCheck()
        ' The 86 country code, with or without "+", and a bare eleven-digit number are accepted.
        Assert.True(clsTSms.IsValidMobile("8613812345678"))
        Assert.True(clsTSms.IsValidMobile("+8613812345678"))
        Assert.True(clsTSms.IsValidMobile("13812345678"))
        ' A short number and letters are rejected.
        Assert.False(clsTSms.IsValidMobile("+86123"))
        Assert.False(clsTSms.IsValidMobile("abcdefghijklm"))
    End Sub
End Class

Public Class SafeTests
    <Fact>
    Public Sub EncryptionWithoutItsLibraryGivesMinusOne()
        ' DES64.dll is a Windows library that this host cannot load: the calls end in their Catch.
        Dim safe As New clsTSafe
        ' Blank or empty input comes back as an empty string, not "-1", so those calls return
        ' before the library is needed.
        Assert.Equal("", safe.EnCrypt("  "))
        Assert.Equal("-1", safe.EnCrypt("abc"))
        Assert.Equal("-1", safe.EnCryptSpmc("abc"))
        Assert.Equal("-1", safe.DeCryptSpmc("abc"))
        Assert.Equal("", safe.DeCryptSpmc(""))
    End Sub
End Class
