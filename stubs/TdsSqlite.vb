' Part of the SQL Server stand-in (TdsServer): runs T-SQL on SQLite and writes the results as
' TDS tokens. ToSqlite rewrites what SQLite lacks; sysobjects and syscolumns are views.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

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

    ''' <summary>The T-SQL that clsTSql and clsTMdf write, in SQLite's dialect.</summary>
    Friend Shared Function ToSqlite(ByVal strSql As String) As String
        strSql = Regex.Replace(strSql, "\[?dbo\]?\.", "", RegexOptions.IgnoreCase)
        strSql = Regex.Replace(strSql, "\bsys\.(sys\w+)", "$1", RegexOptions.IgnoreCase)
        Dim m As Match = Regex.Match(strSql, "^\s*select\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If m.Success Then strSql = "select " & strSql.Substring(m.Length).TrimEnd(" "c, ";"c) & " limit " & m.Groups(1).Value
        Return strSql
    End Function

    Public Sub ExecuteProc(ByVal w As TdsWriter, ByVal strName As String)
        Dim strBody As String = Nothing
        If Not mProcs.TryGetValue(ToSqlite(strName), strBody) Then Throw New InvalidOperationException("Could not find stored procedure '" & strName & "'.")
        Execute(w, strBody, Nothing, True)
    End Sub

    ''' <summary>
    ''' Runs a batch and writes its result sets and row count; in an RPC (bInProc) the DONE tokens
    ''' are DONEINPROC, followed by a return status and DONEPROC.
    ''' </summary>
    Public Sub Execute(ByVal w As TdsWriter, ByVal strSql As String, ByVal params As List(Of KeyValuePair(Of String, Object)), ByVal bInProc As Boolean)
        Dim token As Byte = If(bInProc, CByte(&HFF), CByte(&HFD))
        strSql = ToSqlite(strSql)
        Try
            SyncLock mCnn
                Dim m As Match = Regex.Match(strSql, "^\s*create\s+proc(edure)?\s+(\S+)\s+as\s+([\s\S]+)$", RegexOptions.IgnoreCase)
                Dim a As Match = Regex.Match(strSql, "^\s*alter\s+table\s+(\S+)\s+alter\s+column\s+(\S+)\s+([\s\S]+)$", RegexOptions.IgnoreCase)
                If m.Success Then
                    mProcs(m.Groups(2).Value) = m.Groups(3).Value
                    w.Done(0, 0, 0, token)
                ElseIf a.Success Then
                    AlterColumn(a.Groups(1).Value, a.Groups(2).Value, a.Groups(3).Value)
                    w.Done(0, 0, 0, token)
                Else
                    Run(w, strSql, params, token)
                End If
            End SyncLock
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Done(&H2, 0, 0, token)
        End Try
        If bInProc Then
            w.Bytes(&H79, 0, 0, 0, 0)
            w.Done(0, 0, 0, &HFE)
        End If
    End Sub

    Private Sub Run(ByVal w As TdsWriter, ByVal strSql As String, ByVal params As List(Of KeyValuePair(Of String, Object)), ByVal token As Byte)
        Using cmd As New SqliteCommand(strSql, mCnn)
            If params IsNot Nothing Then
                For Each p As KeyValuePair(Of String, Object) In params
                    cmd.Parameters.Add(New SqliteParameter(p.Key, p.Value))
                Next
            End If
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                Do
                    If rd.FieldCount > 0 Then WriteResult(w, rd, token)
                Loop While rd.NextResult()
                If Regex.IsMatch(strSql, "^\s*(insert|update|delete)\b", RegexOptions.IgnoreCase) Then
                    w.Done(&H10, &HC3, Math.Max(rd.RecordsAffected, 0), token)
                Else
                    w.Done(0, 0, 0, token)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>COLMETADATA, ROW tokens and a DONE with the row count for one result set.</summary>
    Private Shared Sub WriteResult(ByVal w As TdsWriter, ByVal rd As SqliteDataReader, ByVal token As Byte)
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim values(rd.FieldCount - 1) As Object
            rd.GetValues(values)
            rows.Add(values)
        End While
        ' Each column is sent as bigint, float or nvarchar, by the values it holds.
        Dim kinds(rd.FieldCount - 1) As Char
        w.Bytes(&H81)
        w.Word(rd.FieldCount)
        For i As Integer = 0 To rd.FieldCount - 1
            Dim col As Integer = i
            Dim present = rows.Select(Function(r) r(col)).Where(Function(v) Not IsDBNull(v)).Select(Function(v) v.GetType()).ToList()
            If present.Count = 0 Then present.Add(rd.GetFieldType(i))
            If present.All(AddressOf IsInteger) Then
                kinds(i) = "I"c
                w.Bytes(0, 0, 0, 0, 9, 0, &H26, 8)
            ElseIf present.All(Function(t) IsInteger(t) Or t Is GetType(Double) Or t Is GetType(Single) Or t Is GetType(Decimal)) Then
                kinds(i) = "F"c
                w.Bytes(0, 0, 0, 0, 9, 0, &H6D, 8)
            Else
                kinds(i) = "S"c
                w.Bytes(0, 0, 0, 0, 9, 0, &HE7, &H40, &H1F, &H9, &H4, &HD0, &H0, &H34)
            End If
            w.BVarchar(rd.GetName(i))
        Next
        For Each r As Object() In rows
            w.Bytes(&HD1)
            For i As Integer = 0 To r.Length - 1
                If IsDBNull(r(i)) Then
                    If kinds(i) = "S"c Then w.Word(&HFFFF) Else w.Bytes(0)
                ElseIf kinds(i) = "I"c Then
                    w.Bytes(8)
                    w.Bytes(BitConverter.GetBytes(Convert.ToInt64(r(i))))
                ElseIf kinds(i) = "F"c Then
                    w.Bytes(8)
                    w.Bytes(BitConverter.GetBytes(Convert.ToDouble(r(i))))
                Else
                    Dim s As String = If(TypeOf r(i) Is DateTime, CDate(r(i)).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(r(i), Globalization.CultureInfo.InvariantCulture))
                    If s.Length > 4000 Then s = s.Substring(0, 4000)
                    w.Word(s.Length * 2)
                    w.Bytes(Encoding.Unicode.GetBytes(s))
                End If
            Next
        Next
        w.Done(&H11, &HC1, rows.Count, token)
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
                    cols.Add("[" & rd.GetString(0) & "] " & If(bThis, strType, rd.GetString(1)))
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
