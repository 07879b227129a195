Imports System.IO
Imports Xunit

Public Class FileToolsTests
    Private ReadOnly ch As New clsTChFileStr

    <Fact>
    Public Sub GetAllDirsListsEveryFolderBelowSiblingsFirst()
        ' The tree is the root with Sub1, Sub1/Deep and sub2.
        Dim root As String = NewDir()
        Directory.CreateDirectory(Path.Combine(root, "Sub1", "Deep"))
        Directory.CreateDirectory(Path.Combine(root, "sub2"))
        ' Passing Nothing starts a new table; the root itself is not listed, so three folders are
        ' found.
        Dim dirs As Hashtable = ch.GetAllDirs(root, Nothing)
        Assert.Equal(3, dirs.Count)
        ' The first two entries are the root's children; they are sorted here because the order in
        ' which the file system lists siblings is not fixed.
        Assert.Equal({"Sub1", "sub2"}, {Path.GetFileName(dirs(0)), Path.GetFileName(dirs(1))}.OrderBy(Function(s) s).ToArray())
        ' Deep comes after both siblings, so each level is listed before the next one down.
        Assert.Equal(Path.Combine(root, "Sub1", "Deep"), dirs(2))
        ' A missing folder ends its branch; what was passed in comes back.
        Assert.Same(dirs, ch.GetAllDirs(Path.Combine(root, "none"), dirs))
    End Sub

    <Fact>
    Public Sub EditsOneFile()
        Dim root As String = NewDir()
        Dim f As String = Put(root, "Cut.txt", "a" & vbLf & "x BEGIN y" & vbLf & "mid" & vbLf & "p END q" & vbLf & "z" & vbLf)
        ch.ChangeFileContent(f, "BEGIN", "END")
        ' Text before BEGIN and after END is kept on separate lines, "x " and " q", while the
        ' markers and "mid" are gone.
        Assert.Equal({"a", "x ", " q", "z"}, File.ReadAllLines(f))
        ' Both markers on one line: nothing is written, and the file is let go.
        Put(root, "Cut.txt", "BEGIN END" & vbLf)
        ch.ChangeFileContent(f, "BEGIN", "END")
        Assert.Equal("BEGIN END" & vbLf, File.ReadAllText(f))
        ' An empty append fails if the call left the file open without write sharing, so it checks
        ' that the file was released.
        File.AppendAllText(f, "")

        Put(root, "Span.txt", "aXbcYd")
        ch.ChangeFileContentByBetweenStrs(Path.Combine(root, "Span.txt"), "X", "Y", "N")
        ' Worked: everything from X to Y inclusive is replaced, "aXbcYd" becoming "aNd".
        Assert.Equal("aNd", File.ReadAllText(Path.Combine(root, "Span.txt")))
        ' An end marker before the start marker leaves the file as it is.
        Put(root, "Span.txt", "aYbXc")
        ch.ChangeFileContentByBetweenStrs(Path.Combine(root, "Span.txt"), "X", "Y", "N")
        Assert.Equal("aYbXc", File.ReadAllText(Path.Combine(root, "Span.txt")))
        ' So does a missing start marker.
        Put(root, "Span.txt", "aYb")
        ch.ChangeFileContentByBetweenStrs(Path.Combine(root, "Span.txt"), "X", "Y", "N")
        Assert.Equal("aYb", File.ReadAllText(Path.Combine(root, "Span.txt")))

        Put(root, "Rep.txt", "foo and foo")
        ' Every occurrence is replaced, not only the first.
        ch.ReplaceFileContent(Path.Combine(root, "Rep.txt"), "foo", "bar")
        Assert.Equal("bar and bar", File.ReadAllText(Path.Combine(root, "Rep.txt")))
        ' A second call finds nothing to replace; the append after it checks the file was released
        ' even then.
        ch.ReplaceFileContent(Path.Combine(root, "Rep.txt"), "foo", "bar")
        File.AppendAllText(Path.Combine(root, "Rep.txt"), "")
    End Sub

    <Fact>
    Public Sub ReplacePathStrChangesMatchingFilesUnderTheirRealNames()
        Dim root As String = NewDir()
        Dim a As String = Put(root, Path.Combine("Sub", "A.Txt"), "foo")
        Dim b As String = Put(root, Path.Combine("Sub", "b.dat"), "foo")
        ' The extension ".txt" matches A.Txt regardless of case, and b.dat is left alone.
        Dim ht As Hashtable = ch.ReplacePathStr(root, ".txt", "foo", "bar")
        ' The returned table's first entry is the subfolder holding the file.
        Assert.Equal(Path.Combine(root, "Sub"), ht(0))
        ' The change lands in A.Txt itself, not in a file named with the lower-case extension.
        Assert.Equal("bar", File.ReadAllText(a))
        Assert.Equal("foo", File.ReadAllText(b))
        ' An empty root gives Nothing instead of an empty table.
        Assert.Null(ch.ReplacePathStr("", ".txt", "foo", "bar"))
    End Sub

    <Fact>
    Public Sub ReplacePathFNameRenamesInPlaceByPosition()
        Dim root As String = NewDir()
        Dim sub1 As String = Path.Combine(root, "Sub")
        Put(sub1, "Keep.TXT", "")
        Put(sub1, "MyOldFile.dat", "")
        Put(sub1, "abc.log", "")
        ' EndPos matches the end of the name without regard to case, so Keep.TXT becomes Keep.bak;
        ' the other files do not end in ".txt", and the table holds one entry.
        Dim ht As Hashtable = ch.ReplacePathFName(root, ".txt", ".bak", EStrPosType.EndPos)
        Assert.Equal(1, ht.Count)
        Assert.True(File.Exists(Path.Combine(sub1, "Keep.bak")))
        ' MidPos finds "old" inside MyOldFile without regard to case and swaps in "new" while the
        ' rest of the name keeps its case.
        ch.ReplacePathFName(root, "old", "new", EStrPosType.MidPos)
        Assert.True(File.Exists(Path.Combine(sub1, "MynewFile.dat")))
        ' StartPos compares with the whole path, so the search text is the folder's full path plus
        ' "ABC", matched regardless of case.
        ch.ReplacePathFName(root, Path.Combine(sub1, "ABC"), Path.Combine(sub1, "xyz"), EStrPosType.StartPos)
        Assert.True(File.Exists(Path.Combine(sub1, "xyz.log")))
        ' StartPos matches from the root, so a bare file name prefix renames nothing.
        Assert.Equal(0, ch.ReplacePathFName(root, "xyz", "q", EStrPosType.StartPos).Count)
        ' A blank root gives Nothing.
        Assert.Null(ch.ReplacePathFName(" ", "a", "b", EStrPosType.EndPos))
    End Sub

    ''' <summary>
    ''' The header's parameter line is empty; InsertPathCodeNote fills it from the declaration
    ''' below.
    ''' </summary>
    Private Const Header As String = "''' <summary>" & vbCrLf & "''' 参数说明:" & vbCrLf & "''' </summary>" & vbCrLf

    <Fact>
    Public Sub InsertsHeadersAboveMatchingLines()
        Dim root As String = NewDir()
        Dim f As String = Put(root, "Plain.vb", "Public Sub A()" & vbCrLf & "End Sub" & vbCrLf, GB2312)
        ch.InsertFileContent(f, "Public Sub", "' 头" & vbCrLf)
        ' InsertFileContent does not look for an existing header, so the second call adds the text
        ' again.
        ch.InsertFileContent(f, "Public Sub", "' 头" & vbCrLf)
        Assert.Equal({"' 头", "' 头", "Public Sub A()", "End Sub"}, File.ReadAllLines(f, GB2312))

        Dim vb As String = Put(root, Path.Combine("Code", "Mod.vb"),
                               "Public Sub Foo(ByVal strBase As String, _" & vbCrLf & "  ByRef lastQty As Integer)" & vbCrLf & "End Sub" & vbCrLf, GB2312)
        ' The sub's parameters run over a line continuation.
        Dim ht As Hashtable = ch.InsertPathCodeNote(root, "Public Sub", Header)
        Assert.Equal(Path.Combine(root, "Code"), ht(0))
        Dim lines As String() = File.ReadAllLines(vb, GB2312)
        ' Worked: strBase and lastQty from both lines become "STRBASE:: ;LASTQTY:: :",
        ' upper-cased, joined by ";" and ended by ":".
        Assert.Equal({"''' <summary>", "''' 参数说明:STRBASE:: ;LASTQTY:: :", "''' </summary>", "Public Sub Foo(ByVal strBase As String, _"}, lines.Take(4))
        ' A second run finds the header in place and adds none.
        ch.InsertPathCodeNote(root, "Public Sub", Header)
        ' A second run leaves the file as it was.
        Assert.Equal(lines, File.ReadAllLines(vb, GB2312))
    End Sub

    <Fact>
    Public Sub ReadsSummaryHeadersOfAFileAndATree()
        Dim root As String = NewDir()
        ' Two summary blocks: one above a Public Function split by a line continuation, one above
        ' a Private Sub.
        Dim f As String = Put(root, Path.Combine("Src", "M.vb"),
            "''' <summary>" & vbCrLf & "''' 功能" & vbCrLf & "''' </summary>" & vbCrLf & "Public Function F(ByVal a As Integer, _" & vbCrLf & "  ByVal b As Integer) As Integer" & vbCrLf &
            "''' <summary>" & vbCrLf & "''' 私有" & vbCrLf & "''' </summary>" & vbCrLf & "Private Sub G()" & vbCrLf, GB2312)
        Dim notes As Hashtable = ch.GetFileCodeNote(f)
        ' The empty append checks that GetFileCodeNote released the file.
        File.AppendAllText(f, "")
        ' Only the Public declaration is recorded; the Private Sub's block is skipped.
        Assert.Equal(1, notes.Count)
        ' Each entry is the summary's inner line and the declaration, continuation lines included
        ' with leading spaces trimmed, joined by CrLf.
        Assert.Equal("''' 功能" & vbCrLf & "Public Function F(ByVal a As Integer, _" & vbCrLf & "ByVal b As Integer) As Integer", notes(0))
        ' The tree reader returns one table per file found, each holding that file's entries.
        Dim all As Hashtable = ch.GetPathCodeNote(root)
        Assert.Equal(1, all.Count)
        Assert.Equal(notes(0), CType(all(0), Hashtable)(0))
        ' A file that ends right after a summary block has no declaration to record.
        Assert.Equal(0, ch.GetFileCodeNote(Put(root, "End.vb", "''' <summary>" & vbCrLf & "''' x" & vbCrLf & "''' </summary>", GB2312)).Count)
    End Sub
End Class
