' Downloads a web page, cuts out the first div that follows a marker string, and splits that block
' into HTML tables by text search and regular expressions. Each table is parsed into rows (tr or
' dl blocks) and cells (td or dd blocks). The first row of each table supplies column captions,
' and the other rows become data rows in the first table of the caller's DataSet. Control runs
' GetUrlDataSet → GetUrlTables → GetUrlTableStr → GetStrFromUrl, then GetRegexString once per
' table, then GetTableDataSetOne → GetTableRow → GetTableRowCol. The caller's DataSet must already
' hold a table with at least as many columns as the widest row.
Imports System.Net
Imports System.Text

Public Class clsTUrlData

    '从URL的网页中获取表
    Public Function GetUrlDataSet( _
                                    ByVal strUrl As String, ByVal strStart As String, _
                                    ByVal dsIn As DataSet _
                                 ) As DataSet
        Dim alUrlTableStr As New ArrayList
        '整个网页有多张表被读出
        alUrlTableStr = GetUrlTables(strUrl, strStart)

        '先清空输出DataSet

        dsIn.Clear()

        ' Nothing means no "<table" was found after the start of the block, so the caller gets its
        ' DataSet back emptied.
        If alUrlTableStr Is Nothing Then
            Return dsIn
        End If

        Dim intRow As Integer
        ' Every table's header row rewrites the captions for its own columns, so the last table
        ' with a header sets the captions that remain.
        For intRow = 0 To alUrlTableStr.Count - 1

            ' Clone copies the schema but no rows, so each table is parsed into an empty copy of
            ' the caller's columns before Merge adds its rows to dsIn.
            Dim dsone As DataSet = dsIn.Clone

            dsIn.Merge(GetTableDataSetOne(alUrlTableStr(intRow), dsone))
            ' Merge does not carry captions over: the header row's captions go to the caller's columns.
            For Each dc As DataColumn In dsone.Tables(0).Columns
                dsIn.Tables(0).Columns(dc.Ordinal).Caption = dc.Caption
            Next

        Next
        Return dsIn
    End Function

    Private Function GetUrlTables(ByVal strUrl As String, ByVal strstart As String) As ArrayList
        Dim strUrlStr, strUrlTableStr As String
        Dim alMyUrlTable As New ArrayList

        Dim strMyurlTableStr, strUrlstartstr As String
        Dim lengthurl, positionstart As Integer

        strUrlStr = GetUrlTableStr(strUrl, strstart)

        ' A lower-cased copy lets "<table" be found whatever its case; the original text is still
        ' used for cutting.
        strUrlstartstr = strUrlStr.ToLower
        '很多网页有多张表
        positionstart = strUrlstartstr.ToLower.IndexOf("<table") '可能不是第一张
        ' -1 means none.
        If positionstart > 0 Then
            lengthurl = strUrlStr.Length

            ' Each pass takes the first complete table from the remainder and moves past the end
            ' of that table. With no match, the regex returns the whole remainder,
            ' which ends the loop.
            Do While positionstart < lengthurl


                ' The remainder is taken from the original-case text, so the table GetRegexString
                ' returns can be found in it again with IndexOf.
                strMyurlTableStr = strUrlStr.Substring(positionstart)

                strUrlTableStr = GetRegexString(strMyurlTableStr)
                '得有一张完整的表
                alMyUrlTable.Add(strUrlTableStr)
                ' Example: a remainder of 500 characters whose first table sits at offset 30 and
                ' is 120 long moves positionstart forward by 30 + 120 = 150. When nothing matches,
                ' the whole remainder comes back at offset 0, so positionstart reaches lengthurl.
                positionstart = positionstart + strMyurlTableStr.IndexOf(strUrlTableStr) + strUrlTableStr.Length
            Loop

            Return alMyUrlTable
        Else
            Return Nothing
        End If
    End Function
    Private Function GetTableDataSetOne( _
                                    ByVal strTableValue As String, _
                                    ByVal dsIn As DataSet _
                            ) As DataSet

        Dim alTableRow As New ArrayList
        Dim drNew As DataRow

        Dim alTableRowCol As New ArrayList

        Dim i As Integer
        ' Cleared even though a fresh clone has no rows, so a reused DataSet would still start
        ' empty.
        dsIn.Tables(0).Rows.Clear()
        Dim i1, i2 As Integer

        alTableRow = GetTableRow(strTableValue)
        ' Text without rows, such as what follows the last table, adds nothing.
        If alTableRow.Count = 0 Then Return dsIn
        Dim str1 As String = alTableRow(0)

        ' The cells of the first row become captions. The i-th cell names the i-th column, so a
        ' header with more cells than the table has columns throws.
        alTableRowCol = GetTableRowCol(str1) '先获取字段

        For i = 0 To alTableRowCol.Count - 1
            dsIn.Tables(0).Columns(i).Caption = alTableRowCol(i)
        Next
        ' Data rows fill columns by position. Columns past the last cell keep their default, and
        ' each cell is assigned as a string, so the columns must accept string values.
        For i1 = 1 To alTableRow.Count - 1
            str1 = alTableRow(i1)
            alTableRowCol = GetTableRowCol(str1)

            drNew = dsIn.Tables(0).NewRow
            For i2 = 0 To alTableRowCol.Count - 1
                drNew(i2) = alTableRowCol(i2)
            Next
            dsIn.Tables(0).Rows.Add(drNew)
        Next
        Return dsIn
    End Function

    Private Function GetTableRow(ByVal strTablValue As String) As ArrayList
        Dim alTableRow As New ArrayList
        Dim strStartTag, strEndTag As String
        Dim Firstpo, lastpo, therow As Integer
        ' Only the row and cell tags are lower-cased, so the cell values keep their case.
        strTablValue = System.Text.RegularExpressions.Regex.Replace(strTablValue, "</?(tr|td|dl|dd)", _
               Function(m) m.Value.ToLower, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        strStartTag = "<tr"
        strEndTag = "</tr>"
        ' A check greater than zero is enough here, because the table text begins with "<table"
        ' and a row cannot start at index 0.
        Firstpo = strTablValue.IndexOf(strStartTag)
        lastpo = strTablValue.IndexOf(strEndTag)

        therow = strTablValue.Length
        Do While Firstpo > 0 And lastpo > Firstpo And lastpo < therow
            ' The substring keeps both row tags. Example: in "<table><tr><td>a</td></tr></table>",
            ' Firstpo = 7 and lastpo = 21, so the length is 21 − 7 + 5 = 19, giving
            ' "<tr><td>a</td></tr>".
            alTableRow.Add(strTablValue.Substring(Firstpo, lastpo - Firstpo + strEndTag.Length))
            ' Both searches resume after the closing tag just taken, so each row is added once;
            ' the loop ends when either tag is no longer found.
            Firstpo = strTablValue.IndexOf("<tr", lastpo + strEndTag.Length)
            lastpo = strTablValue.IndexOf("</tr>", lastpo + strEndTag.Length)
        Loop

        ' dl blocks count as rows too, but they are collected only after all tr rows, so in a
        ' mixed table they follow the tr rows whatever their order in the page.
        strStartTag = "<dl"
        strEndTag = "</dl>"
        Firstpo = strTablValue.IndexOf(strStartTag)
        lastpo = strTablValue.IndexOf(strEndTag)


        therow = strTablValue.Length
        Do While Firstpo > 0 And lastpo > Firstpo And lastpo < therow
            alTableRow.Add(strTablValue.Substring(Firstpo, lastpo - Firstpo + strEndTag.Length))
            Firstpo = strTablValue.IndexOf(strStartTag, lastpo + strEndTag.Length)
            lastpo = strTablValue.IndexOf(strEndTag, lastpo + strEndTag.Length)
        Loop

        Return alTableRow
    End Function
    Private Function GetTableRowCol(ByVal strTablValueRow As String) As ArrayList
        Dim strStartTag, strEndTag As String
        Dim Firstpo, lastpo, therowcol As Integer
        Dim alTableRowCol As New ArrayList
        strStartTag = "<td"
        strEndTag = "</td>"
        Firstpo = strTablValueRow.IndexOf(strStartTag)
        lastpo = strTablValueRow.IndexOf(strEndTag)
        Dim strcol, strcol1 As String

        therowcol = strTablValueRow.Length
        ' A row string begins with "<tr" or "<dl", so a cell never starts at index 0 and a check
        ' greater than zero suffices.
        Do While Firstpo > 0 And lastpo > Firstpo And lastpo < therowcol
            strcol = strTablValueRow.Substring(Firstpo, lastpo - Firstpo + strEndTag.Length)

            strcol1 = strcol.Replace(strStartTag, "").Replace(strEndTag, "")
            ' Drops what is left of an opening tag's attributes. Example: "<td class=x>5</td>"
            ' becomes " class=x>5", then "5". For "<td>5</td>" the text is already "5", IndexOf
            ' returns −1, and Substring(0) keeps it whole.
            strcol1 = strcol1.Substring(strcol1.IndexOf(">") + 1)
            alTableRowCol.Add(strcol1)
            Firstpo = strTablValueRow.IndexOf(strStartTag, lastpo + strEndTag.Length)
            lastpo = strTablValueRow.IndexOf(strEndTag, lastpo + strEndTag.Length)

        Loop

        ' The dd tag is matched only without attributes, unlike "<td", which also matches tags
        ' such as "<td class=x>".
        strStartTag = "<dd>"
        strEndTag = "</dd>"
        Firstpo = strTablValueRow.IndexOf(strStartTag)
        lastpo = strTablValueRow.IndexOf(strEndTag)
        therowcol = strTablValueRow.Length
        Do While Firstpo > 0 And lastpo > Firstpo And lastpo < therowcol
            strcol = strTablValueRow.Substring(Firstpo, lastpo - Firstpo + strEndTag.Length)

            strcol1 = strcol.Replace(strStartTag, "").Replace(strEndTag, "")
            strcol1 = strcol1.Substring(strcol1.IndexOf(">") + 1)
            alTableRowCol.Add(strcol1)
            Firstpo = strTablValueRow.IndexOf(strStartTag, lastpo + strEndTag.Length)
            lastpo = strTablValueRow.IndexOf(strEndTag, lastpo + strEndTag.Length)

        Loop
        Return alTableRowCol
    End Function

    ''' <summary>
    ''' Joins the arguments with "&amp;" and drops the trailing one. Each element is sent as given,
    ''' with no escaping, and args needs at least one element, otherwise Substring gets a length of
    ''' −1 and throws.
    ''' </summary>
    Private Function upData(ByVal url As String, ByVal args As String()) As String
        Dim s As String = ""
        For Each x As String In args
            s += x & "&"
        Next
        s = s.Substring(0, s.Length - 1)

        Dim result As String = ""

        Dim code2 As Encoding = Encoding.GetEncoding("GB2312")
        Dim b As Byte() = code2.GetBytes(s)
        Dim hr As HttpWebRequest = CType(HttpWebRequest.Create(url), HttpWebRequest)
        hr.Method = "POST"
        hr.ContentType = "application/x-www-form-urlencoded"

        ' ContentLength is the byte count of the GB2312 body, not the character count; two Chinese
        ' characters, for instance, take four bytes.
        hr.ContentLength = b.Length
        Dim post As System.IO.Stream = hr.GetRequestStream()
        post.Write(b, 0, b.Length)
        post.Close()
        ' The response body is decoded with the system default code page, not with GB2312.
        Dim on1 As HttpWebResponse = CType(hr.GetResponse(), HttpWebResponse)
        Dim r As New System.IO.StreamReader(on1.GetResponseStream(), System.Text.Encoding.Default)
        result = r.ReadToEnd()
        Dim w As New System.IO.StreamWriter("c:\\1.txt", False, System.Text.Encoding.Default)
        w.Write(result)
        w.Close()

        Return result
    End Function


    Private Function GetStrFromUrl(ByVal strUrl As String) As String
        Dim strTemp As String
        Dim wc As New System.Net.WebClient
        ' The request is sent with the current user's default credentials.
        wc.Credentials = System.Net.CredentialCache.DefaultCredentials
        strTemp = wc.DownloadString(strUrl)
        Return strTemp
    End Function


    '获取URL的第一个div块
    Private Function GetUrlTableStr(ByVal strUrl As String, ByVal strStart As String) As String

        Dim strTemp, strTemp1, strTemp2 As String
        strTemp = GetStrFromUrl(strUrl)

        ' A page without strStart has no block to read.
        If strTemp.IndexOf(strStart) < 0 Then Return ""
        ' The block starts at the first case-sensitive occurrence of strStart.
        strTemp1 = strTemp.Substring(strTemp.IndexOf(strStart))

        ' The first div from strStart on is read. The lazy match ends at the first "</div>", so a
        ' nested div cuts the block short. With no div, the page from strStart on is returned.
        strTemp2 = System.Text.RegularExpressions.Regex.Replace( _
               strTemp1, "[\s\S]*?(?<div><div[\s>][\s\S]*?</div>)[\s\S]*", _
               "${div}", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return strTemp2
    End Function

    '获取第一个表本身
    Private Function GetRegexString(ByVal strUrlStr As String) As String
        Dim strRegexString As String = ""
        If strUrlStr.Length > 0 Then
            ' Returns the first "<table" followed by whitespace or ">" up to the first "</table>",
            ' so a nested table ends the result early. An empty input returns "" without running
            ' the regex.
            strRegexString = System.Text.RegularExpressions.Regex.Replace(strUrlStr, _
                "[\s\S]*?(?<table><table[\s>][\s\S]*?</table>)[\s\S]*", _
                "${table}", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If
        Return strRegexString
    End Function
End Class
