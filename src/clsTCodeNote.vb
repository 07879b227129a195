' Adds summary headers with Chinese field labels to source declarations and reads them back into
' FunctionNote values. AddNoteB and AddNoteC build a template for one declaration kind and hand
' it, together with the declaration prefix to match, to clsTChFileStr.InsertFileCodeNote. GetNoteB
' parses what clsTChFileStr.GetFileCodeNote returns. AddPathNoteB and GetPathNoteB repeat the
' per-file work for every .vb file in each subfolder that GetAllDirs finds, and every call goes
' through the clsTch instance created in New.
Imports System.IO
Public Class clsTCodeNote
    ''' <summary>
    ''' Created in New and used by every method for folder listing and all file reading and writing.
    ''' </summary>
    Private clsTch As clsTChFileStr

    Public Structure ClassNote
        Public FileName As String
        Public FuncDesc As String
        Public ModiTime As String
        Public Author As String
    End Structure

    ''' <summary>
    ''' GetNoteB fills this structure. Each text field holds a whole header line with its label and
    ''' colon, such as "功能说明:...", and FuncDef holds the line that starts with Public.
    ''' </summary>
    Public Structure FunctionNote
        Public NoteType As String
        Public FileName As String
        Public FuncDesc As String
        Public ModiTime As String
        Public Author As String
        Public ParaDesc As String
        Public RetDesc As String
        Public FuncDef As String
    End Structure

    Public Enum NoteType
        NoteClass
        NoteFunc
        NoteSub
    End Enum

#Region "Visual Basic"

    ''' <summary>
    ''' strNoteFunc is matched case-sensitively at the start of the trimmed line, so only
    ''' declarations that begin exactly with "Public Function ", "Public Sub " or "Public Class "
    ''' get a header; Shared, Private or Friend ones do not. Each template line ends in CRLF, so the
    ''' declaration stays on its own line. The timestamp is Now.ToString in the current culture's
    ''' format.
    ''' </summary>
    Public Sub AddNoteB(ByVal strFile As String, _
                       ByVal ntIn As NoteType)
        Dim strNoteAdd As String
        Dim strNoteFunc As String

        strNoteAdd = ""
        strNoteFunc = ""

        ' A value outside the three members leaves both strings empty. Every line then matches but
        ' nothing is inserted, and the file is still rewritten.
        Select Case ntIn
            Case NoteType.NoteFunc
                strNoteFunc = "Public Function "
                strNoteAdd &= "''' <summary>" & vbCrLf
                strNoteAdd &= "''' 注释类型:函数" & vbCrLf
                strNoteAdd &= "''' 功能说明:" & vbCrLf
                strNoteAdd &= ("''' 修改时间:" & Now.ToString & vbCrLf)
                strNoteAdd &= "''' 编码人员:admin" & vbCrLf
                strNoteAdd &= "''' 参数说明:" & vbCrLf
                strNoteAdd &= "''' 返回值说明:" & vbCrLf
                strNoteAdd &= "''' </summary>" & vbCrLf
            Case NoteType.NoteSub
                strNoteFunc = "Public Sub "
                strNoteAdd &= "''' <summary>" & vbCrLf
                strNoteAdd &= "''' 注释类型:子程序" & vbCrLf
                strNoteAdd &= "''' 功能说明:" & vbCrLf
                strNoteAdd &= ("''' 修改时间:" & Now.ToString & vbCrLf)
                strNoteAdd &= "''' 编码人员:admin" & vbCrLf
                strNoteAdd &= "''' 参数说明:" & vbCrLf
                strNoteAdd &= "''' 返回值说明:" & vbCrLf
                strNoteAdd &= "''' </summary>" & vbCrLf
            Case NoteType.NoteClass
                strNoteFunc = "Public Class "
                strNoteAdd &= "''' <summary>" & vbCrLf
                strNoteAdd &= "''' 注释类型:类" & vbCrLf
                strNoteAdd &= "''' 功能说明:" & vbCrLf
                strNoteAdd &= ("''' 修改时间:" & Now.ToString & vbCrLf)
                strNoteAdd &= "''' 编码人员:admin" & vbCrLf
                strNoteAdd &= "''' </summary>" & vbCrLf
        End Select

        clsTch.InsertFileCodeNote(strFile, strNoteFunc, strNoteAdd)


    End Sub

    ''' <summary>
    ''' Adds all three header kinds to every .vb file in each subfolder from GetAllDirs; files
    ''' directly in strPath are not included. Each result key matches the folder's key and holds
    ''' either the folder path or the message of the exception that skipped that folder's remaining
    ''' files.
    ''' </summary>
    Public Function AddPathNoteB(ByVal strPath As String) As Hashtable

        Dim hasDirs As New Hashtable
        Dim index As Integer = 0
        Dim retHT As New Hashtable
        '获取目标路径的全部子目录信息
        hasDirs = clsTch.GetAllDirs(strPath, hasDirs)

        For index = 0 To hasDirs.Count - 1
            Dim strPathFolder As String = hasDirs.Item(index)
            Try
                Dim strFiles() As String = Directory.GetFiles(strPathFolder, "*.vb")

                For Each strFile As String In strFiles
                    ' Each call rewrites the file once, so there are three passes per file.
                    ' Existing headers end with "</summary>", so repeating the run adds nothing.
                    AddNoteB(strFile, NoteType.NoteClass)
                    AddNoteB(strFile, NoteType.NoteFunc)
                    AddNoteB(strFile, NoteType.NoteSub)
                Next
                Console.WriteLine(hasDirs.Item(index))
                retHT.Add(index, hasDirs.Item(index))
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Console.WriteLine(ex.Message)
                retHT.Add(index, ex.Message)
            End Try
        Next

        Return retHT


    End Function

    ''' <summary>
    ''' Turns each header from GetFileCodeNote into a FunctionNote by checking which label each line
    ''' starts with, after trimming spaces and leading apostrophes. For "''' 功能说明:x" the checked
    ''' text is "功能说明:x", and it is stored whole in FuncDesc. When a label appears on more than one
    ''' line the last one wins, and lines matching no label are ignored.
    ''' </summary>
    Public Function GetNoteB(ByVal strFile As String) As Hashtable
        Dim hshtRet As New Hashtable
        Dim fnNote As FunctionNote
        Dim hasNotes As New Hashtable

        hshtRet = clsTch.GetFileCodeNote(strFile)

        Dim i As Integer
        Dim j As Integer

        ' GetFileCodeNote numbers its entries 0 to Count-1, so Item(i) finds each one.
        For i = 0 To hshtRet.Count - 1
            Dim strNote() As String
            ' Each piece is trimmed below, so leftover line-break characters and indentation don't
            ' affect the prefix checks.
            strNote = CStr(hshtRet.Item(i)).Split(vbCrLf)
            ' A fresh structure for each header stops a label missing from one header from keeping
            ' the previous header's value.
            fnNote = New FunctionNote

            For j = 0 To strNote.Length - 1
                Dim strX As String = strNote(j).Trim.TrimStart(Char.Parse("'")).Trim
                fnNote.FileName = strFile
                If strX.StartsWith("注释类型") Then
                    fnNote.NoteType = strX
                End If
                If strX.StartsWith("功能说明") Then
                    fnNote.FuncDesc = strX
                End If
                If strX.StartsWith("修改时间") Then
                    fnNote.ModiTime = strX
                End If
                If strX.StartsWith("编码人员") Then
                    fnNote.Author = strX
                End If
                If strX.StartsWith("参数说明") Then
                    fnNote.ParaDesc = strX
                End If
                If strX.StartsWith("返回值说明") Then
                    fnNote.RetDesc = strX
                End If
                If strX.ToUpper.StartsWith("PUBLIC") Then
                    fnNote.FuncDef = strX
                End If
            Next

            ' FunctionNote is a structure, so the table stores its own copy and the next New does
            ' not change it.
            hasNotes.Add(i, fnNote)

        Next

        Return hasNotes

    End Function

    ''' <summary>
    ''' Flattens the notes of every .vb file in each subfolder into one table keyed 0, 1, 2… in
    ''' folder and file order. A folder that throws is logged, keeps the notes added before the
    ''' failure and skips its remaining files.
    ''' </summary>
    Public Function GetPathNoteB(ByVal strPath As String) As Hashtable

        Dim hasDirs As New Hashtable
        Dim hasNotesIn As Hashtable
        Dim hasNotesEx As New Hashtable

        Dim i As Integer

        hasNotesIn = New Hashtable

        Dim index As Integer = 0

        '获取目标路径的全部子目录信息
        hasDirs = clsTch.GetAllDirs(strPath, hasDirs)

        For index = 0 To hasDirs.Count - 1
            Dim strPathFolder As String = hasDirs.Item(index)
            Try
                Dim strFiles() As String = Directory.GetFiles(strPathFolder, "*.vb")

                For Each strFile As String In strFiles
                    hasNotesIn = GetNoteB(strFile)
                    For i = 0 To hasNotesIn.Count - 1
                        hasNotesEx.Add(hasNotesEx.Count, hasNotesIn.Item(i))
                    Next
                Next
                Console.WriteLine(hasDirs.Item(index))
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Console.WriteLine(ex.Message)
            End Try
        Next

        Return hasNotesEx

    End Function

#End Region


#Region "C#内容"

    ''' <summary>
    ''' Same as AddNoteB with "///" headers, but it goes through InsertFileCodeNote, so parameter
    ''' names are read the VB way: split at commas, name taken before " AS ".
    ''' </summary>
    Public Sub AddNoteC(ByVal strFile As String, _
                       ByVal ntIn As NoteType)
        Dim strNoteAdd As String
        Dim strNoteFunc As String

        strNoteAdd = ""
        strNoteFunc = ""

        ' The prefixes are case-sensitive and end with a space. "public static " matches any
        ' public static member, static void methods included, while "public void " catches only
        ' non-static void methods.
        Select Case ntIn
            Case NoteType.NoteFunc
                strNoteFunc = "public static "
                strNoteAdd &= "/// <summary>" & vbCrLf
                strNoteAdd &= "/// 注释类型:函数" & vbCrLf
                strNoteAdd &= "/// 功能说明:" & vbCrLf
                strNoteAdd &= ("/// 修改时间:" & Now.ToString & vbCrLf)
                strNoteAdd &= "/// 编码人员:admin" & vbCrLf
                strNoteAdd &= "/// 参数说明:" & vbCrLf
                strNoteAdd &= "/// 返回值说明:" & vbCrLf
                strNoteAdd &= "/// </summary>" & vbCrLf
            Case NoteType.NoteSub
                strNoteFunc = "public void "
                strNoteAdd &= "/// <summary>" & vbCrLf
                strNoteAdd &= "/// 注释类型:子程序" & vbCrLf
                strNoteAdd &= "/// 功能说明:" & vbCrLf
                strNoteAdd &= ("/// 修改时间:" & Now.ToString & vbCrLf)
                strNoteAdd &= "/// 编码人员:admin" & vbCrLf
                strNoteAdd &= "/// 参数说明:" & vbCrLf
                strNoteAdd &= "/// 返回值说明:" & vbCrLf
                strNoteAdd &= "/// </summary>" & vbCrLf
            Case NoteType.NoteClass
                strNoteFunc = "public class "
                strNoteAdd &= "/// <summary>" & vbCrLf
                strNoteAdd &= "/// 注释类型:类" & vbCrLf
                strNoteAdd &= "/// 功能说明:" & vbCrLf
                strNoteAdd &= ("/// 修改时间:" & Now.ToString & vbCrLf)
                strNoteAdd &= "/// 编码人员:admin" & vbCrLf
                strNoteAdd &= "/// </summary>" & vbCrLf
        End Select

        clsTch.InsertFileCodeNote(strFile, strNoteFunc, strNoteAdd)


    End Sub
#End Region

    Public Sub New()
        MyBase.New()
        ' Every other method calls through clsTch, so it must be created here before any of them
        ' runs.
        clsTch = New clsTChFileStr

    End Sub

End Class
