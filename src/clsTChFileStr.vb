' Finds, rewrites and renames text files under a folder tree, and inserts or collects summary
' header comments in Visual Basic source. GetAllDirs gathers the subfolders below a root into an
' integer-keyed Hashtable. ReplacePathStr, ReplacePathFName, InsertPathCodeNote and
' GetPathCodeNote walk that table and apply the matching per-file method to the files in each
' folder. The editing methods write their result to the file name plus ".tmp", then delete the
' original, copy the temporary file over it and delete the temporary file. GetAllDirs changes the
' process's current directory as it recurses, and caught errors go to clsTTrace.TraceError and the
' console.
Imports System.IO
Imports System.Text.Encoding

Public Class clsTChFileStr

    ''' <summary>
    ''' Collects subfolders into one table keyed 0, 1, 2… in the order they are added; strPath
    ''' itself is never added, so callers never see files that sit directly in strPath. All children
    ''' of a folder are added before any of them is descended into. For root R with children A and
    ''' B, where A holds A1, the keys are 0=A, 1=B, 2=A1.
    ''' </summary>
    Public Function GetAllDirs(ByVal strPath As String, ByRef hasDirsIn As Hashtable) As Hashtable
        Dim hasDirs As New Hashtable

        Dim hasDirsRet As Hashtable

        ' Passing Nothing starts a new table. Passing a table makes every level of the recursion
        ' add to that same object, so keys stay consecutive across levels.
        If Not IsNothing(hasDirsIn) Then
            hasDirsRet = hasDirsIn
        Else
            hasDirsRet = hasDirs
        End If

        ' A failure, such as a folder that can't be listed, is logged here and the table is
        ' returned with what was added so far. The caller's loop over sibling folders still goes
        ' on because each call has its own catch.
        Try

            '设置当前路径以便获取下一级子目录
            Directory.SetCurrentDirectory(strPath)

            '获取下一级所有子目录
            Dim strDirs As String() = Directory.GetDirectories(strPath)

            '如果存在子目录则添加子目录并且循环判断其全部子目录
            If strDirs.Length > 0 Then
                Dim strDir As String

                For Each strDir In strDirs
                    '添加当前下一级目录子项到HashTable表中
                    hasDirsRet.Add(hasDirsRet.Count, strDir)
                    Console.WriteLine("已添加路径:" & strDir)
                    Debug.WriteLine("已添加路径:" & strDir)
                Next

                '循环调用自身获取下一级目录子项
                For Each strDir In strDirs
                    ' The returned table is hasDirsRet itself, so this assignment keeps the same
                    ' reference and only passes the grown table along.
                    hasDirsRet = GetAllDirs(strDir, hasDirsRet)
                Next
            End If

        Catch ex As Exception
            '异常处理
            clsTTrace.TraceError(ex)
            Console.WriteLine("路径读取失败:" & strPath & "," & ex.Message)
            Debug.WriteLine("路径读取失败:" & strPath & "," & ex.Message)
        End Try
        Return hasDirsRet
    End Function

    Public Sub ChangeFileContent(ByVal strFile As String, ByVal strOldStr As String, ByVal strNewStr As String)


        ' Every '?' in either marker is matched as a space.
        strOldStr = strOldStr.Replace("?", " ")
        strNewStr = strNewStr.Replace("?", " ")

        Dim bStrNewFinish As Boolean
        Dim bStrOldFind As Boolean
        Dim intNewLine As Integer
        Dim intNewIndex As Integer

        Dim intOldLine As Integer
        Dim intOldIndex As Integer
        Dim intRow As Integer
        Dim intIndex As Integer

        '读取原文件
        Dim srReader As StreamReader = New StreamReader(strFile)
        Dim strR As String

        Do
            strR = srReader.ReadLine
            intRow = intRow + 1

            If Not strR Is Nothing Then

                intIndex = -1
                ' Only the first line containing strOldStr, and the first position on it, is kept.
                ' An empty strOldStr matches at index 0 of the first line.
                intIndex = strR.IndexOf(strOldStr)
                '查找旧字符串
                If intIndex >= 0 And bStrOldFind = False Then
                    bStrOldFind = True
                    intOldLine = intRow '记录行号
                    intOldIndex = intIndex '记录位置
                End If

                intIndex = -1
                intIndex = strR.IndexOf(strNewStr)
                '查找新字符串
                If intIndex >= 0 And bStrOldFind = True Then
                    ' Only a line at or after the strOldStr line counts. If both are on the same
                    ' line, the check after the loop rejects it.
                    bStrNewFinish = True
                    intNewLine = intRow '记录行号
                    intNewIndex = intIndex '记录位置
                End If

                ' Reading stops at the first line that sets bStrNewFinish, which leaves the reader
                ' partway through the file; that is why it is rewound before writing.
                If bStrOldFind = True And bStrNewFinish = True Then
                    '退出查找
                    Exit Do
                End If

            End If

        Loop While Not strR Is Nothing

        ' The file is rewritten only when strNewStr's line comes after strOldStr's line. If either
        ' marker is missing, the reader is closed and nothing changes.
        If bStrOldFind = True And bStrNewFinish = True And intNewLine > intOldLine Then
            '从源文件的旧字符串起始处一直到新字符串中间部分不写入
            intRow = 0
            ' Seeking the base stream alone is not enough: DiscardBufferedData drops the
            ' characters the reader has already buffered, which it would otherwise return before
            ' reading from the new position.
            srReader.BaseStream.Seek(0, SeekOrigin.Begin)
            srReader.DiscardBufferedData()

            ' File.CreateText replaces any existing .tmp file and writes UTF-8.
            Dim swWriter As StreamWriter = File.CreateText(strFile & ".tmp")

            Do
                strR = srReader.ReadLine
                intRow = intRow + 1

                If Not strR Is Nothing Then

                    ' Rows after intOldLine and before intNewLine match none of these branches, so
                    ' they are not written.
                    If intRow < intOldLine Then
                        swWriter.WriteLine(strR)
                    ElseIf intRow = intOldLine Then
                        swWriter.WriteLine(strR.Substring(0, intOldIndex)) '截取line1的index1之前的部分
                    ElseIf intRow = intNewLine Then
                        ' The length argument covers everything after the end of strNewStr, so
                        ' this equals Substring(intNewIndex + strNewStr.Length).
                        swWriter.WriteLine(strR.Substring(intNewIndex + strNewStr.Length, strR.Length - intNewIndex - strNewStr.Length)) '从line2的index2处截取旧行的剩余字符
                    ElseIf intRow > intNewLine Then
                        ' A write failure is logged and rethrown before any file is swapped, so
                        ' the original file is still in place.
                        Try
                            swWriter.WriteLine(strR)
                        Catch ex As Exception
                            clsTTrace.TraceError(ex)
                            Console.WriteLine(ex.Message & vbCrLf)
                            Throw
                        End Try
                    End If
                End If

            Loop While Not strR Is Nothing

            ' The writer is closed first so that its buffered text reaches the .tmp file before it
            ' is copied over the original.
            swWriter.Close()
            srReader.Close()
            File.Delete(strFile)
            File.Copy(strFile & ".tmp", strFile)
            File.Delete(strFile & ".tmp")
            Console.WriteLine("已修改:" & strFile & vbCrLf)

        Else
            srReader.Close()
        End If




    End Sub

    ''' <summary>
    ''' Replaces the span from the first strStartStr through the end of the first strEndStr with
    ''' strNewStr. It works on the whole text at once, so the span may cross lines. For "a[x]b" with
    ''' "[", "]" and "Y", intStart is 1 and intEnd is 3, Remove takes 3 characters, and the result
    ''' is "aYb". '?' becomes a space in the two markers but not in strNewStr.
    ''' </summary>
    Public Sub ChangeFileContentByBetweenStrs(ByVal strFile As String, ByVal strStartStr As String, ByVal strEndStr As String, ByVal strNewStr As String)
        strStartStr = strStartStr.Replace("?", " ")
        strEndStr = strEndStr.Replace("?", " ")

        Dim sw As StreamReader = New StreamReader(strFile)
        '获取之前写入的所有内容
        Dim strNow As String = sw.ReadToEnd
        sw.Close()

        Dim intStart As Integer
        Dim intEnd As Integer
        intStart = strNow.IndexOf(strStartStr)
        intEnd = strNow.IndexOf(strEndStr)

        ' Both positions are first occurrences in the whole text, so an strEndStr that also
        ' appears before strStartStr, or a missing strStartStr, leaves the file unchanged.
        If intStart >= 0 And intEnd > intStart Then
            '替换目标字符串
            strNow = strNow.Remove(intStart, intEnd - intStart + strEndStr.Length).Insert(intStart, strNewStr)

            '重新写入修改后的字符串
            Dim sww As StreamWriter = File.CreateText(strFile & ".tmp")
            sww.Write(strNow)
            sww.Close()
            ' Errors during the swap are logged and not rethrown, so the caller gets no sign of
            ' whether the file was replaced.
            Try
                File.Delete(strFile)
                File.Copy(strFile & ".tmp", strFile)
                File.Delete(strFile & ".tmp")
                Console.WriteLine("已修改:" & strFile & vbCrLf)
                Debug.WriteLine("已修改:" & strFile & vbCrLf)
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Console.WriteLine("未修改:" & ex.Message & vbCrLf)
                Debug.WriteLine("未修改:" & ex.Message & vbCrLf)
            End Try

        End If

    End Sub


    ''' <summary>
    ''' Replaces every occurrence of strOldStr with strNewStr, matching case-sensitively. The file
    ''' is rewritten only when at least one occurrence exists. Unlike the two methods above, '?' is
    ''' not turned into a space here.
    ''' </summary>
    Public Sub ReplaceFileContent(ByVal strFile As String, ByVal strOldStr As String, ByVal strNewStr As String)


        '获取源文件中字符串
        Dim sr As StreamReader = New StreamReader(strFile)
        '获取之前写入的所有内容
        Dim strNow As String = sr.ReadToEnd
        sr.Close()
        Dim intIndex As Integer

        ' An empty strOldStr passes this check because IndexOf returns 0. String.Replace then
        ' throws ArgumentException, which is not caught in this method.
        intIndex = strNow.IndexOf(strOldStr)

        '存在旧字符串则进行替换
        If intIndex >= 0 Then
            '替换旧字符串
            strNow = strNow.Replace(strOldStr, strNewStr)

            '重新写入修改后的字符串
            Dim sw As StreamWriter = File.CreateText(strFile & ".tmp")
            sw.Write(strNow)
            sw.Close()
            Try
                File.Delete(strFile)
                File.Copy(strFile & ".tmp", strFile)
                File.Delete(strFile & ".tmp")
                Console.WriteLine("已修改:" & strFile & vbCrLf)
                Debug.WriteLine("已修改:" & strFile & vbCrLf)
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Console.WriteLine("未修改:" & ex.Message & vbCrLf)
                Debug.WriteLine("未修改:" & ex.Message & vbCrLf)
            End Try
        Else
            Console.WriteLine("无需修改:" & strFile & vbCrLf)
            Debug.WriteLine("无需修改:" & strFile & vbCrLf)
        End If


    End Sub

    ''' <summary>
    ''' Runs ReplaceFileContent on every file in each subfolder from GetAllDirs whose name ends with
    ''' strPattern, ignoring case, so ".vb" also matches "A.VB". The result holds one entry per
    ''' folder under the same key as in hasDirs: the folder path on success, or the exception
    ''' message on failure. An exception skips the rest of that folder's files but not the other
    ''' folders. Only a zero-length strPath returns Nothing; a path of spaces goes on to GetAllDirs.
    ''' </summary>
    Public Function ReplacePathStr(ByVal strPath As String, ByVal strPattern As String, ByVal strOldStr As String, ByVal strNewStr As String) As Hashtable

        If strPath.Length = 0 Then
            Return Nothing
        End If

        Dim hasDirs As New Hashtable
        Dim index As Integer = 0
        Dim retHT As New Hashtable
        '获取目标路径的全部子目录信息
        Dim strPat As String = strPattern.ToUpper
        hasDirs = GetAllDirs(strPath, hasDirs)

        ' GetAllDirs assigns exactly the keys 0 to Count-1, so Item(index) finds every folder.
        For index = 0 To hasDirs.Count - 1
            Dim strPathFolder As String = hasDirs.Item(index)

            '将遍历得到的子目录输出
            Try
                Dim strFiles() As String = Directory.GetFiles(strPathFolder)

                For Each strFile As String In strFiles
                    If strFile.ToUpper.EndsWith(strPat) Then
                        ReplaceFileContent(strFile, strOldStr, strNewStr)
                    End If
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


#Region "替换文件名"

    ''' <summary>
    ''' Renames files in every subfolder of strPath. Matching runs on the full path without regard
    ''' to case, so StartPos must match from the root and MidPos also replaces matches inside
    ''' folder names. The new name keeps the case of the rest of the path.
    ''' </summary>
    Public Function ReplacePathFName(ByVal strPath As String, ByVal strOldFileStr As String, _
                                    ByVal strNewFileStr As String, _
                                    ByVal strPosType As EStrPosType) As Hashtable

        ' Unlike ReplacePathStr, the path is trimmed first, so a path of spaces also returns
        ' Nothing.
        If strPath.Trim.Length = 0 Then
            Return Nothing
        End If

        Dim hasDirs As New Hashtable
        Dim index As Integer = 0
        Dim retHT As New Hashtable
        '获取目标路径的全部子目录信息

        hasDirs = GetAllDirs(strPath, hasDirs)

        ' No exception is caught in this method. A listing error, or a File.Move whose target
        ' already exists, ends the whole run; the renames done before it stay on disk but are not
        ' returned.
        For index = 0 To hasDirs.Count - 1

            '将遍历得到的子目录输出

            Dim strFiles() As String = Directory.GetFiles(hasDirs.Item(index))

            ' The file list is taken before any renaming, so a renamed file is not seen again in
            ' this folder.
            For Each strXFile As String In strFiles
                Dim strUpperFile As String
                strUpperFile = strXFile.ToUpper
                Select Case strPosType
                    '右侧为匹配位置
                    Case EStrPosType.EndPos
                        If strUpperFile.EndsWith(strOldFileStr.ToUpper) Then
                            Dim strNewFName As String
                            ' Example: "C:\A\x.txt" with old ".TXT" and new ".bak" becomes
                            ' "C:\A\x.bak".
                            strNewFName = strXFile.Remove(strXFile.Length - strOldFileStr.Length, _
                                                              strOldFileStr.Length) & _
                                                              strNewFileStr
                            File.Move(strXFile, strNewFName)
                            ' Keys run from 0 in rename order, and each value has the form
                            ' "old->new".
                            retHT.Add(retHT.Count, strXFile & "->" & strNewFName)
                        End If

                        '中间为匹配位置
                    Case EStrPosType.MidPos
                        ' The target folder of the rewritten path must already exist for File.Move
                        ' to succeed.
                        If strUpperFile.IndexOf(strOldFileStr.ToUpper) >= 0 Then
                            Dim strNewFName As String
                            strNewFName = Replace(strXFile, strOldFileStr, strNewFileStr, _
                                                  Compare:=CompareMethod.Text)
                            File.Move(strXFile, strNewFName)
                            retHT.Add(retHT.Count, strXFile & "->" & strNewFName)
                        End If

                        '左侧为匹配位置
                    Case EStrPosType.StartPos
                        ' StartsWith tests only the start of the full path, but Replace then
                        ' changes every case-insensitive match in it, not only the leading one.
                        If strUpperFile.StartsWith(strOldFileStr.ToUpper) Then
                            Dim strNewFName As String
                            strNewFName = Replace(strXFile, strOldFileStr, strNewFileStr, _
                                                  Compare:=CompareMethod.Text)
                            File.Move(strXFile, strNewFName)
                            retHT.Add(retHT.Count, strXFile & "->" & strNewFName)
                        End If
                End Select
            Next

        Next

        Return retHT
    End Function

#End Region

    ''' <summary>
    ''' Copies the file line by line in GB2312 and writes strInsertStr just before each line whose
    ''' trimmed text starts with strNextStr, unless the line before it ends with "&lt;/summary&gt;".
    ''' strInsertStr is written without a line break of its own, so it must end with one to keep the
    ''' matched line on its own line. The file is rewritten on every call, and the return value is
    ''' always an empty string.
    ''' </summary>
    Public Function InsertFileContent(ByVal strFile As String, ByVal strNextStr As String, ByVal strInsertStr As String) As String

        Dim sr As StreamReader = New StreamReader(strFile, GetEncoding("GB2312"))

        ' The temporary file is opened for appending, so it must not exist beforehand or its old
        ' content ends up in front of the new text.
        Dim sw As StreamWriter = New StreamWriter(strFile & ".tmp", True, GetEncoding("GB2312"))

        Dim lineI As String
        Dim lineP As String = ""

        While sr.Peek >= 0
            lineI = sr.ReadLine
            ' lineP is the previous source line, not the inserted text, so a header already
            ' directly above a declaration prevents a second one. An empty strNextStr matches
            ' every line, because StartsWith("") is True.
            If lineI.Trim.StartsWith(strNextStr) And Not lineP.Trim.EndsWith("</summary>") Then
                sw.Write(strInsertStr)
                sw.WriteLine(lineI)
            Else
                sw.WriteLine(lineI)
            End If
            lineP = lineI
        End While

        ' The writer is closed before the swap so that its buffer is flushed into the .tmp file.
        sw.Close()
        sr.Close()


        Try
            File.Delete(strFile)
            File.Copy(strFile & ".tmp", strFile)
            File.Delete(strFile & ".tmp")
            Console.WriteLine("已修改:" & strFile & vbCrLf)
            Debug.WriteLine("已修改:" & strFile & vbCrLf)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Console.WriteLine("未修改:" & ex.Message & vbCrLf)
            Debug.WriteLine("未修改:" & ex.Message & vbCrLf)
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Works like InsertFileContent, but first joins continuation lines into one declaration. When
    ''' the declaration has parameters and the template contains "参数说明:", their names are written
    ''' into the template after that label. The file is rewritten on every call, and the return
    ''' value is always an empty string.
    ''' </summary>
    Public Function InsertFileCodeNote(ByVal strFile As String, ByVal strNextStr As String, ByVal strInsertStr As String) As String

        Dim sr As StreamReader = New StreamReader(strFile, GetEncoding("GB2312"))

        Dim sw As StreamWriter = New StreamWriter(strFile & ".tmp", True, GetEncoding("GB2312"))

        Dim lineIn As String
        Dim lineIS As String
        Dim lineP As String = ""
        Dim strInsertStr2 As String
        Dim intRet As Integer
        Dim strPara As String
        Dim strTypeStr As String
        Dim intPara As Integer
        Dim strNameArFin As String

        While sr.Peek >= 0
            lineIn = sr.ReadLine

            '判断是否存在连接符号,是则连接下一行:
            While lineIn.EndsWith(" _")
                lineIn = lineIn & vbCrLf & sr.ReadLine
            End While

            ' lineIS is a single-line, underscore-free copy used only to find the parameters.
            ' lineIn, with its CRLF breaks, is what gets written back.
            lineIS = lineIn.Trim

            lineIS = lineIS.Replace("  ", " ")

            ' Every underscore is dropped, including those inside names, so "str_Name" is listed as
            ' "STRNAME".
            lineIS = lineIS.Replace("_", "")
            lineIS = lineIS.Replace(vbCrLf, "")


            ' The match uses lineIn, not lineIS, so strNextStr is compared with the original text,
            ' underscores included.
            If lineIn.Trim.StartsWith(strNextStr) And Not lineP.Trim.EndsWith("</summary>") Then
                '找到参数起始点:
                Dim intStart As Integer
                Dim intEnd As Integer
                intStart = lineIS.IndexOf("(")
                intEnd = lineIS.LastIndexOf(")")
                ' The first "(" and the last ")" bound the parameter list. A "(" at index 0, or no
                ' parentheses at all, sends the template out unchanged.
                If intStart > 0 And intEnd > 0 And intEnd > intStart Then
                    '提取括号中的参数,并且添加到注释中
                    strPara = lineIS.Substring(intStart + 1, intEnd - intStart - 1)
                    If strPara.Length > 0 Then
                        Dim strParaNameArr() As String = strPara.Split(Char.Parse(","))
                        For intPara = 0 To strParaNameArr.Length - 1
                            strTypeStr = strParaNameArr(intPara).ToUpper.Trim
                            '移除参数字符串中的ByVal,ByRef,Optional
                            strTypeStr = strTypeStr.Replace("BYVAL", "").Trim
                            strTypeStr = strTypeStr.Replace("BYREF", "").Trim
                            strTypeStr = strTypeStr.Replace("OPTIONAL", "").Trim
                            ' Trace for "ByVal a As Integer": it becomes "BYVAL A AS INTEGER",
                            ' then "A AS INTEGER"; " AS " is found at 1, the name is "A", and the
                            ' two appends of ": " together give "A:: ". A parameter without " AS "
                            ' ends up as "A: ".
                            intRet = strTypeStr.IndexOf(" AS ")
                            If intRet > 0 Then
                                '将移除了As后的参数名称分别存储到数组中
                                strTypeStr = strTypeStr.Substring(0, intRet).Trim
                                strTypeStr = strTypeStr.Trim & ": "
                            End If
                            strTypeStr = strTypeStr.Trim & ": "
                            strParaNameArr(intPara) = strTypeStr
                        Next

                        '将存储了不带类型的参数数组中的元素串连接起来
                        strNameArFin = String.Join(";", strParaNameArr)

                        strInsertStr2 = strInsertStr.Replace("参数说明:", "参数说明:" & strNameArFin & ":")

                        sw.Write(strInsertStr2)
                    Else
                        sw.Write(strInsertStr)
                    End If
                Else
                    sw.Write(strInsertStr)
                End If
                ' The original declaration, continuation breaks included, follows the header.
                sw.WriteLine(lineIn)
            Else
                sw.WriteLine(lineIn)
            End If
            lineP = lineIn
        End While

        sw.Close()
        sr.Close()


        Try
            File.Delete(strFile)
            File.Copy(strFile & ".tmp", strFile)
            File.Delete(strFile & ".tmp")
            Console.WriteLine("已修改:" & strFile & vbCrLf)
            Debug.WriteLine("已修改:" & strFile & vbCrLf)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Console.WriteLine("未修改:" & ex.Message & vbCrLf)
            Debug.WriteLine("未修改:" & ex.Message & vbCrLf)
        End Try

        Return ""


    End Function

    ''' <summary>
    ''' Runs InsertFileCodeNote with the same strNextStr and strInsertStr on every .vb file in each
    ''' subfolder from GetAllDirs. Under each folder key it returns either the folder path or the
    ''' message of the exception that stopped that folder's remaining files.
    ''' </summary>
    Public Function InsertPathCodeNote(ByVal strPath As String _
                                     , ByVal strNextStr As String _
                                     , ByVal strInsertStr As String) As Hashtable

        Dim hasDirs As New Hashtable
        Dim index As Integer = 0
        Dim retHT As New Hashtable
        '获取目标路径的全部子目录信息
        hasDirs = GetAllDirs(strPath, hasDirs)

        For index = 0 To hasDirs.Count - 1
            Dim strPathFolder As String = hasDirs.Item(index)
            Try
                Dim strFiles() As String = Directory.GetFiles(strPathFolder, "*.vb")

                For Each strFile As String In strFiles
                    InsertFileCodeNote(strFile, strNextStr, strInsertStr)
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
    ''' Collects each header that opens with a "''' &lt;summary&gt;" line and is followed by a
    ''' declaration starting with Public, ignoring case. Each entry holds the header body lines and
    ''' the declaration, with its continuation lines, joined by CRLF; the &lt;summary&gt; line
    ''' itself is left out. Headers followed by a non-Public line are dropped, and keys run 0, 1, 2…
    ''' over the kept entries only.
    ''' </summary>
    Public Function GetFileCodeNote(ByVal strFile As String) As Hashtable

        Dim retHT As New Hashtable

        Dim intIndex As Integer

        Dim strStart As String = "''' <summary>"
        Dim strEnd As String = "''' </summary>"

        Dim sr As StreamReader = New StreamReader(strFile, GetEncoding("GB2312"))
        Dim lineI As String
        Dim lineN As String
        Dim lineP As String = ""

        While sr.Peek >= 0

            lineI = sr.ReadLine

            If lineI.Trim.StartsWith(strStart) Then
                ' The first body line is stored untrimmed; the lines after it are trimmed.
                lineP = sr.ReadLine
                lineN = sr.ReadLine
                ' With an unindented closing line, the loop stops on it and the next read below
                ' takes the declaration. The IsNothing test ends the loop at end of file.
                While Not IsNothing(lineN) AndAlso lineN <> strEnd AndAlso lineN.Trim.StartsWith("'''")
                    lineP = lineP & vbCrLf & lineN.Trim
                    lineN = sr.ReadLine
                End While

                ' Appending "" turns the Nothing returned at end of file into an empty string, so
                ' Trim and EndsWith below don't fail.
                lineN = sr.ReadLine & ""

                If lineN.Trim.ToUpper.StartsWith("PUBLIC") Then
                    lineP = lineP & vbCrLf & lineN.Trim
                    ' Any declaration line ending in "_" pulls in the next line, without the
                    ' leading space that InsertFileCodeNote requires.
                    While lineN.EndsWith("_")
                        lineN = sr.ReadLine & ""
                        lineP = lineP & vbCrLf & lineN.Trim
                    End While
                    retHT.Add(intIndex, lineP)
                    intIndex = intIndex + 1
                End If
            End If
        End While
        sr.Close()

        Return retHT
    End Function


    ''' <summary>
    ''' Gathers GetFileCodeNote results for every .vb file in each subfolder from GetAllDirs, adding
    ''' one nested Hashtable per file under keys 0, 1, 2…, including files with no headers. A folder
    ''' that throws is logged and adds nothing more, so keys do not line up with folders.
    ''' </summary>
    Public Function GetPathCodeNote(ByVal strPath As String) As Hashtable

        Dim hasDirs As New Hashtable


        Dim index As Integer = 0
        Dim retHT As New Hashtable
        '获取目标路径的全部子目录信息
        hasDirs = GetAllDirs(strPath, hasDirs)

        For index = 0 To hasDirs.Count - 1
            Dim strPathFolder As String = hasDirs.Item(index)
            Try
                Dim strFiles() As String = Directory.GetFiles(strPathFolder, "*.vb")

                For Each strFile As String In strFiles
                    retHT.Add(retHT.Count, GetFileCodeNote(strFile))
                Next
                Console.WriteLine(hasDirs.Item(index))
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Console.WriteLine(ex.Message)
            End Try
        Next

        Return retHT
    End Function
End Class
