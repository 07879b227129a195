Imports System.IO
Imports Xunit

Public Class CodeNoteTests
    Private ReadOnly cn As New clsTCodeNote

    <Fact>
    Public Sub AddsStandardNotesToVbAndCSharpFiles()
        Dim root As String = NewDir()
        ' The source has a class, a Public Function with one parameter, a Public Sub and a Public
        ' Shared Function, written in GB2312, the encoding the file is read back in.
        Dim vb As String = Put(root, Path.Combine("Mixed", "A.vb"),
            "Public Class A" & vbCrLf & "Public Function F(ByVal x As Integer) As Integer" & vbCrLf & "End Function" & vbCrLf &
            "Public Sub S()" & vbCrLf & "End Sub" & vbCrLf & "Public Shared Function Z() As Integer" & vbCrLf, GB2312)
        ' The first entry of the returned table is the subfolder that held the .vb file, not the
        ' root passed in.
        Dim ht As Hashtable = cn.AddPathNoteB(root)
        Assert.Equal(Path.Combine(root, "Mixed"), ht(0))
        Dim lines As String() = File.ReadAllLines(vb, GB2312)
        ' Three headers: one each for the class, the function and the sub.
        Assert.Equal(3, lines.Count(Function(l) l = "''' <summary>"))
        Assert.Contains("''' 注释类型:类", lines)
        ' The parameter x is listed upper-cased, followed by empty description slots.
        Assert.Contains("''' 参数说明:X:: :", lines)
        ' "Public Shared Function" does not match "Public Function ", so it gets no header.
        Assert.NotEqual("''' </summary>", lines(Array.IndexOf(lines, "Public Shared Function Z() As Integer") - 1))
        ' Running it again adds nothing.
        cn.AddPathNoteB(root)
        ' Identical lines after a second pass show that an existing header is found and not added
        ' again.
        Assert.Equal(lines, File.ReadAllLines(vb, GB2312))

        ' AddNoteC works on C# lines, writing "///" headers; each call is given the note type to
        ' add.
        Dim cs As String = Put(root, "B.cs", "public class Shop" & vbCrLf & "public static int F(int a)" & vbCrLf & "public void Clear()" & vbCrLf, GB2312)
        cn.AddNoteC(cs, clsTCodeNote.NoteType.NoteClass)
        cn.AddNoteC(cs, clsTCodeNote.NoteType.NoteFunc)
        cn.AddNoteC(cs, clsTCodeNote.NoteType.NoteSub)
        Dim csLines As String() = File.ReadAllLines(cs, GB2312)
        ' The indices fix each header's size: six lines stand before the class declaration and
        ' eight between it and the function, the type line being second in each block.
        Assert.Equal("/// 注释类型:类", csLines(1))
        Assert.Equal("public class Shop", csLines(6))
        Assert.Equal("/// 注释类型:函数", csLines(8))
        Assert.Equal("public static int F(int a)", csLines(15))
        ' The sub's header also carries a parameter line, left empty for Clear, which takes none.
        Assert.Equal("/// 注释类型:子程序", csLines(17))
        Assert.Equal("/// 参数说明:", csLines(21))
        Assert.Equal("public void Clear()", csLines.Last())
    End Sub

    <Fact>
    Public Sub ReadsNotesBackAsRecords()
        Dim root As String = NewDir()
        Dim vb As String = Put(root, Path.Combine("Lib", "M.vb"), "Public Function F(ByVal x As Integer) As Integer" & vbCrLf & "End Function" & vbCrLf &
                               "Public Class Inner" & vbCrLf & "End Class" & vbCrLf, GB2312)
        ' The function gets its header first, then the class.
        cn.AddNoteB(vb, clsTCodeNote.NoteType.NoteFunc)
        cn.AddNoteB(vb, clsTCodeNote.NoteType.NoteClass)
        ' Notes come back in file order under keys 0 and 1.
        Dim notes As Hashtable = cn.GetNoteB(vb)
        Assert.Equal(2, notes.Count)
        ' The class header after the function's carries none of its fields.
        Dim c As clsTCodeNote.FunctionNote = notes(1)
        Assert.Equal("注释类型:类", c.NoteType)
        ' A class header has no parameter or return description, so these stay Nothing rather than
        ' empty strings.
        Assert.Null(c.ParaDesc)
        Assert.Null(c.RetDesc)
        Dim n As clsTCodeNote.FunctionNote = notes(0)
        Assert.Equal(vb, n.FileName)
        Assert.Equal("注释类型:函数", n.NoteType)
        Assert.Equal("编码人员:admin", n.Author)
        ' FileName is the path passed in, and FuncDef is the declaration line below the header.
        Assert.Equal("参数说明:X:: :", n.ParaDesc)
        Assert.Equal("Public Function F(ByVal x As Integer) As Integer", n.FuncDef)
        ' Walking the root reaches the file in the Lib subfolder and returns the same two notes.
        Dim all As Hashtable = cn.GetPathNoteB(root)
        Assert.Equal(2, all.Count)
        ' The first note from the tree equals the one read from the file alone.
        Assert.Equal(n, all(0))
    End Sub
End Class
