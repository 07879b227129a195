' Part of the SQL Server stand-in (TdsServer): runs T-SQL on SQLite and writes the results as
' TDS tokens. ToSqlite rewrites what SQLite lacks; sysobjects and syscolumns are views.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>A connection's SET FMTONLY and SET NO_BROWSETABLE.</summary>
Friend Class TdsOptions
    Public FmtOnly As Boolean
    Public Browse As Boolean
End Class

Friend Class TdsSqlite
    Implements IDisposable

    Private ReadOnly mCnn As SqliteConnection
    Private ReadOnly mProcs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal strFile As String)
        mCnn = New SqliteConnection("Data Source=" & strFile & ";Version=3")
        mCnn.Open()
        Using cmd As New SqliteCommand(
            "create temp view sysobjects as select name, name as id, case type when 'table' then 'U' else 'V' end as xtype" &
            " from sqlite_master where type in ('table', 'view');" &
            "create temp view syscolumns as select p.name as name, m.name as id, p.type as type" &
            " from sqlite_master m, pragma_table_info(m.name) p where m.type = 'table'", mCnn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mCnn.Dispose()
    End Sub

    ''' <summary>A text type, with its length: its columns compare without regard to case.</summary>
    Private Const TextType As String = "\b(n?(var)?char|n?text)\b(\s*\(\s*\w+\s*\))?"

    ''' <summary>The T-SQL that clsTSql and clsTMdf write, in SQLite's dialect.</summary>
    Friend Shared Function ToSqlite(ByVal strSql As String) As String
        strSql = Regex.Replace(strSql, "\[?dbo\]?\.", "", RegexOptions.IgnoreCase)
        strSql = Regex.Replace(strSql, "\bsys\.(sys\w+)", "$1", RegexOptions.IgnoreCase)
        strSql = Regex.Replace(strSql, "\[(\w+)\](?=\s*\()", "$1")
        Dim bTable As Boolean = Regex.IsMatch(strSql, "^\s*(create|alter)\s+table\b", RegexOptions.IgnoreCase)
        strSql = Regex.Replace(strSql, "(\bN)?'(?:[^']|'')*'|\[[^\]]*\]|" & TextType,
                               Function(t) Token(t.Value, bTable), RegexOptions.IgnoreCase)
        Dim m As Match = Regex.Match(strSql, "^\s*select\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If m.Success Then strSql = "select " & strSql.Substring(m.Length).TrimEnd(" "c, ";"c) & " limit " & m.Groups(1).Value
        Return strSql
    End Function

    ''' <summary>
    ''' A literal as SQL Server reads it: N'' text is the text it holds, and a date written in the
    ''' client's culture is stored as that date. A text type in a table's definition compares
    ''' without regard to case, as under SQL Server's default collation.
    ''' </summary>
    Private Shared Function Token(ByVal s As String, ByVal bTable As Boolean) As String
        If s.StartsWith("[") Then Return s
        If Not s.EndsWith("'") Then Return If(bTable, s & " collate nocase", s)
        s = s.Substring(s.IndexOf("'"c))
        Dim d As DateTime
        If DateTime.TryParseExact(s.Trim("'"c), {"M/d/yyyy H:mm:ss", "M/d/yyyy", "yyyy/M/d H:mm:ss", "yyyy/M/d"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return "'" & DateText(d) & "'"
        Return s
    End Function

    ''' <summary>How a date is stored: the form SQLite's reader takes back as a DateTime.</summary>
    Private Shared Function DateText(ByVal d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.FFF", CultureInfo.InvariantCulture)
    End Function

    Public Sub ExecuteProc(ByVal w As TdsWriter, ByVal strName As String, ByVal opts As TdsOptions)
        Dim strBody As String = Nothing
        If Not mProcs.TryGetValue(ToSqlite(strName), strBody) Then Throw New InvalidOperationException("Could not find stored procedure '" & strName & "'.")
        Execute(w, strBody, Nothing, True, opts)
    End Sub

    ''' <summary>
    ''' Runs a batch and writes its result sets and row count; in an RPC (bInProc) the DONE tokens
    ''' are DONEINPROC, followed by a return status and DONEPROC. SET FMTONLY and SET
    ''' NO_BROWSETABLE, which SqlClient puts around a statement whose columns and key it asks for,
    ''' change opts; each statement between them runs under the options then in force.
    ''' </summary>
    Public Sub Execute(ByVal w As TdsWriter, ByVal strSql As String, ByVal params As List(Of KeyValuePair(Of String, Object)), ByVal bInProc As Boolean, ByVal opts As TdsOptions)
        Dim token As Byte = If(bInProc, CByte(&HFF), CByte(&HFD))
        Dim runs As New List(Of Tuple(Of String, Boolean, Boolean))
        Dim iPos As Integer = 0
        For Each s As Match In Regex.Matches(strSql, "\bset\s+(fmtonly|no_browsetable)\s+(on|off)\b\s*;?", RegexOptions.IgnoreCase)
            If strSql.Substring(iPos, s.Index - iPos).Trim() <> "" Then runs.Add(Tuple.Create(strSql.Substring(iPos, s.Index - iPos), opts.FmtOnly, opts.Browse))
            Dim bOn As Boolean = s.Groups(2).Value.Equals("on", StringComparison.OrdinalIgnoreCase)
            If s.Groups(1).Value.Equals("fmtonly", StringComparison.OrdinalIgnoreCase) Then opts.FmtOnly = bOn Else opts.Browse = bOn
            iPos = s.Index + s.Length
        Next
        If runs.Count = 0 Or strSql.Substring(iPos).Trim() <> "" Then runs.Add(Tuple.Create(strSql.Substring(iPos), opts.FmtOnly, opts.Browse))
        For i As Integer = 0 To runs.Count - 1
            ExecuteOne(w, ToSqlite(runs(i).Item1), params, token, runs(i).Item2, runs(i).Item3, If(i < runs.Count - 1, 1, 0))
        Next
        If bInProc Then
            w.Bytes(&H79, 0, 0, 0, 0)
            w.Done(0, 0, 0, &HFE)
        End If
    End Sub

    ''' <summary>One statement; iMore is 1 when more follow in the batch (DONE_MORE).</summary>
    Private Sub ExecuteOne(ByVal w As TdsWriter, ByVal strSql As String, ByVal params As List(Of KeyValuePair(Of String, Object)), ByVal token As Byte,
                           ByVal bFmtOnly As Boolean, ByVal bBrowse As Boolean, ByVal iMore As Integer)
        Try
            SyncLock mCnn
                Dim m As Match = Regex.Match(strSql, "^\s*create\s+proc(edure)?\s+(\S+)\s+as\s+([\s\S]+)$", RegexOptions.IgnoreCase)
                Dim a As Match = Regex.Match(strSql, "^\s*alter\s+table\s+(\S+)\s+alter\s+column\s+(\S+)\s+([\s\S]+)$", RegexOptions.IgnoreCase)
                If strSql.Trim() = "" Or (bFmtOnly And Not Regex.IsMatch(strSql, "^\s*select\b", RegexOptions.IgnoreCase)) Then
                    w.Done(iMore, 0, 0, token)
                ElseIf m.Success Then
                    mProcs(m.Groups(2).Value) = m.Groups(3).Value
                    w.Done(iMore, 0, 0, token)
                ElseIf a.Success Then
                    AlterColumn(a.Groups(1).Value, a.Groups(2).Value, a.Groups(3).Value)
                    w.Done(iMore, 0, 0, token)
                Else
                    Run(w, strSql, params, token, bFmtOnly, bBrowse, iMore)
                End If
            End SyncLock
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Done(&H2 Or iMore, 0, 0, token)
        End Try
    End Sub

    Private Sub Run(ByVal w As TdsWriter, ByVal strSql As String, ByVal params As List(Of KeyValuePair(Of String, Object)), ByVal token As Byte,
                    ByVal bFmtOnly As Boolean, ByVal bBrowse As Boolean, ByVal iMore As Integer)
        Using cmd As New SqliteCommand(strSql, mCnn)
            If params IsNot Nothing Then
                For Each p As KeyValuePair(Of String, Object) In params
                    cmd.Parameters.Add(New SqliteParameter(p.Key, If(TypeOf p.Value Is DateTime, DateText(CDate(p.Value)), p.Value)))
                Next
            End If
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                Do
                    If rd.FieldCount > 0 Then WriteResult(w, rd, token, bFmtOnly, bBrowse)
                Loop While rd.NextResult()
                If Regex.IsMatch(strSql, "^\s*(insert|update|delete)\b", RegexOptions.IgnoreCase) Then
                    w.Done(&H10 Or iMore, &HC3, Math.Max(rd.RecordsAffected, 0), token)
                Else
                    w.Done(iMore, 0, 0, token)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>How a column is sent: its TDS type and length, and a decimal's precision and scale.</summary>
    Private Structure TdsColumn
        Public Type As Byte
        Public Size As Byte
        Public Precision As Byte
        Public Scale As Byte
    End Structure

    ''' <summary>
    ''' The type a column declares, as SQL Server sends it; a computed column goes by the values
    ''' it holds: bigint, float or nvarchar.
    ''' </summary>
    Private Shared Function ColumnOf(ByVal strDeclared As String, ByVal values As IEnumerable(Of Object)) As TdsColumn
        Dim m As Match = Regex.Match(strDeclared.ToLower(), "^\s*(\w+)\s*(\(\s*(\d+)\s*(,\s*(\d+))?)?")
        Dim iPrec As Integer = If(m.Groups(3).Success, CInt(m.Groups(3).Value), 18)
        Dim iScale As Integer = If(m.Groups(5).Success, CInt(m.Groups(5).Value), 0)
        Select Case m.Groups(1).Value
            Case "int", "integer" : Return New TdsColumn With {.Type = &H26, .Size = 4}
            Case "smallint" : Return New TdsColumn With {.Type = &H26, .Size = 2}
            Case "tinyint" : Return New TdsColumn With {.Type = &H26, .Size = 1}
            Case "bigint" : Return New TdsColumn With {.Type = &H26, .Size = 8}
            Case "bit" : Return New TdsColumn With {.Type = &H68, .Size = 1}
            Case "float" : Return New TdsColumn With {.Type = &H6D, .Size = 8}
            Case "real" : Return New TdsColumn With {.Type = &H6D, .Size = 4}
            Case "decimal", "numeric" : Return New TdsColumn With {.Type = &H6A, .Size = 17, .Precision = iPrec, .Scale = iScale}
            Case "money" : Return New TdsColumn With {.Type = &H6A, .Size = 17, .Precision = 19, .Scale = 4}
            Case "smallmoney" : Return New TdsColumn With {.Type = &H6A, .Size = 17, .Precision = 10, .Scale = 4}
            Case "datetime", "smalldatetime" : Return New TdsColumn With {.Type = &H6F, .Size = 8}
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext" : Return New TdsColumn With {.Type = &HE7}
        End Select
        Dim present As List(Of Type) = values.Where(Function(v) Not IsDBNull(v)).Select(Function(v) v.GetType()).ToList()
        If present.All(AddressOf IsInteger) Then Return New TdsColumn With {.Type = &H26, .Size = 8}
        If present.All(Function(t) IsInteger(t) Or t Is GetType(Double) Or t Is GetType(Single) Or t Is GetType(Decimal)) Then Return New TdsColumn With {.Type = &H6D, .Size = 8}
        Return New TdsColumn With {.Type = &HE7}
    End Function

    ''' <summary>
    ''' COLMETADATA, ROW tokens and a DONE with the row count for one result set; only the
    ''' COLMETADATA under FMTONLY. In browse mode (NO_BROWSETABLE) TABNAME and COLINFO follow the
    ''' COLMETADATA with each column's table and whether it is part of that table's key.
    ''' </summary>
    Private Shared Sub WriteResult(ByVal w As TdsWriter, ByVal rd As SqliteDataReader, ByVal token As Byte, ByVal bFmtOnly As Boolean, ByVal bBrowse As Boolean)
        Dim schema As DataTable = If(bBrowse, rd.GetSchemaTable(), Nothing)
        Dim declared As String() = Enumerable.Range(0, rd.FieldCount).Select(Function(i) rd.GetDataTypeName(i)).ToArray()
        Dim rows As New List(Of Object())
        While Not bFmtOnly AndAlso rd.Read()
            Dim values(rd.FieldCount - 1) As Object
            rd.GetValues(values)
            rows.Add(values)
        End While
        Dim cols(rd.FieldCount - 1) As TdsColumn
        w.Bytes(&H81)
        w.Word(rd.FieldCount)
        For i As Integer = 0 To rd.FieldCount - 1
            Dim col As Integer = i
            cols(i) = ColumnOf(declared(i), rows.Select(Function(r) r(col)))
            w.Bytes(0, 0, 0, 0, 9, 0, cols(i).Type)
            Select Case cols(i).Type
                Case &HE7 : w.Bytes(&H40, &H1F, &H9, &H4, &HD0, &H0, &H34)
                Case &H6A : w.Bytes(cols(i).Size, cols(i).Precision, cols(i).Scale)
                Case Else : w.Bytes(cols(i).Size)
            End Select
            w.BVarchar(rd.GetName(i))
        Next
        If bBrowse Then WriteBrowseInfo(w, schema)
        For Each r As Object() In rows
            w.Bytes(&HD1)
            For i As Integer = 0 To r.Length - 1
                WriteValue(w, cols(i), r(i))
            Next
        Next
        w.Done(&H11, &HC1, rows.Count, token)
    End Sub

    Private Shared Sub WriteValue(ByVal w As TdsWriter, ByVal c As TdsColumn, ByVal v As Object)
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        If IsDBNull(v) Then
            If c.Type = &HE7 Then w.Word(&HFFFF) Else w.Bytes(0)
            Return
        End If
        Select Case c.Type
            Case &H26 ' the low bytes of the value, little-endian
                w.Bytes(c.Size)
                w.Bytes(BitConverter.GetBytes(Convert.ToInt64(v, inv)).Take(c.Size).ToArray())
            Case &H68
                w.Bytes(1, If(Convert.ToBoolean(v, inv), CByte(1), CByte(0)))
            Case &H6D
                w.Bytes(c.Size)
                w.Bytes(If(c.Size = 4, BitConverter.GetBytes(Convert.ToSingle(v, inv)), BitConverter.GetBytes(Convert.ToDouble(v, inv))))
            Case &H6A ' sign, then the value times 10^scale as a 128-bit integer
                Dim d As Decimal = Math.Round(Convert.ToDecimal(v, inv), c.Scale)
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale))))
                w.Bytes(17, If(d < 0, CByte(0), CByte(1)))
                For k As Integer = 0 To 2
                    w.Bytes(BitConverter.GetBytes(bits(k)))
                Next
                w.Bytes(0, 0, 0, 0)
            Case &H6F ' days since 1900-01-01, then 1/300 seconds since midnight
                Dim t As DateTime = If(TypeOf v Is DateTime, CDate(v), DateTime.Parse(CStr(v), inv))
                w.Bytes(8)
                w.Bytes(BitConverter.GetBytes((t.Date - New DateTime(1900, 1, 1)).Days))
                w.Bytes(BitConverter.GetBytes(CInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))))
            Case Else
                Dim s As String = If(TypeOf v Is DateTime, DateText(CDate(v)), Convert.ToString(v, inv))
                If s.Length > 4000 Then s = s.Substring(0, 4000)
                w.Word(s.Length * 2)
                w.Bytes(Encoding.Unicode.GetBytes(s))
        End Select
    End Sub

    ''' <summary>TABNAME (one-part names) and COLINFO: table number, key and different-name flags.</summary>
    Private Shared Sub WriteBrowseInfo(ByVal w As TdsWriter, ByVal schema As DataTable)
        Dim tables As New List(Of String)
        Dim info As New TdsWriter
        For i As Integer = 0 To schema.Rows.Count - 1
            Dim r As DataRow = schema.Rows(i)
            Dim strTable As String = Convert.ToString(r("BaseTableName"))
            If strTable <> "" And Not tables.Contains(strTable) Then tables.Add(strTable)
            Dim strBase As String = Convert.ToString(r("BaseColumnName"))
            Dim bRenamed As Boolean = strBase <> "" And strBase <> Convert.ToString(r("ColumnName"))
            Dim iStatus As Integer = If(strTable = "", &H4, 0) Or If(r("IsKey") Is DBNull.Value OrElse Not CBool(r("IsKey")), 0, &H8) Or If(bRenamed, &H20, 0)
            info.Bytes(CByte(i + 1), CByte(tables.IndexOf(strTable) + 1), CByte(iStatus))
            If bRenamed Then info.BVarchar(strBase)
        Next
        Dim names As New TdsWriter
        For Each strTable As String In tables
            names.Bytes(1)
            names.Word(strTable.Length)
            names.Bytes(Encoding.Unicode.GetBytes(strTable))
        Next
        w.Bytes(&HA4)
        w.Word(names.Length)
        w.Bytes(names.ToArray())
        w.Bytes(&HA5)
        w.Word(info.Length)
        w.Bytes(info.ToArray())
    End Sub

    Private Shared Function IsInteger(ByVal t As Type) As Boolean
        Return t Is GetType(Long) Or t Is GetType(Integer) Or t Is GetType(Short) Or t Is GetType(Byte) Or t Is GetType(Boolean)
    End Function

    ''' <summary>
    ''' SQLite has no ALTER COLUMN: the table is built again with the column's new type.
    ''' </summary>
    Private Sub AlterColumn(ByVal strTable As String, ByVal strColumn As String, ByVal strType As String)
        Dim cols As New List(Of String)
        Using cmd As New SqliteCommand("select name, type from pragma_table_info(@t)", mCnn)
            cmd.Parameters.Add(New SqliteParameter("@t", strTable.Trim("["c, "]"c)))
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                While rd.Read()
                    Dim bThis As Boolean = rd.GetString(0).Equals(strColumn.Trim("["c, "]"c), StringComparison.OrdinalIgnoreCase)
                    Dim strOld As String = rd.GetString(1)
                    If Regex.IsMatch(strOld, "^" & TextType & "$", RegexOptions.IgnoreCase) Then strOld &= " collate nocase"
                    cols.Add("[" & rd.GetString(0) & "] " & If(bThis, strType, strOld))
                End While
            End Using
        End Using
        If cols.Count = 0 Then Throw New InvalidOperationException("Cannot find the object """ & strTable & """.")
        Using cmd As New SqliteCommand(
            "create table [__alter] (" & String.Join(", ", cols) & "); insert into [__alter] select * from " & strTable &
            "; drop table " & strTable & "; alter table [__alter] rename to " & strTable, mCnn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
