Imports System.Data.SqlClient
Imports System.Collections.Generic


Partial Public Class clsTSql
    Inherits clsTData
    '数据库的连接  
    Private cmdExeProc As SqlCommand
    Private cmdSelect, cmdInsert, cmdUpdate, cmdDelete As SqlCommand '指令
    Public dapData As SqlDataAdapter '资料及数据表
    Public cnnData As SqlConnection
    ''' <summary>
    ''' The constructor attaches the four adapter commands and the procedure command to the one
    ''' cnnData instance, so setting its connection string once through ConnToSQLServer serves every
    ''' query method below.
    ''' </summary>
    Sub New()
        cnnData = New SqlConnection
        dapData = New SqlDataAdapter
        cmdInsert = New SqlCommand
        cmdSelect = New SqlCommand
        cmdUpdate = New SqlCommand
        cmdExeProc = New SqlCommand
        cmdDelete = New SqlCommand

        '设置指令的Connection
        dapData.InsertCommand = cmdInsert
        dapData.SelectCommand = cmdSelect
        dapData.UpdateCommand = cmdUpdate
        dapData.DeleteCommand = cmdDelete

        ' The adapter properties refer to the command objects created above, so setting Connection
        ' here is the same as setting it on cmdSelect, cmdInsert, cmdUpdate and cmdDelete.
        dapData.SelectCommand.Connection = cnnData
        dapData.InsertCommand.Connection = cnnData
        dapData.UpdateCommand.Connection = cnnData
        dapData.DeleteCommand.Connection = cnnData

        ' cmdExeProc is not part of the adapter and is used only by ExecuteProc, so its
        ' StoredProcedure command type never affects the text commands.
        cmdExeProc.Connection = cnnData
    End Sub

#Region "连接"


    '连接到SQL数据库  
    Public Sub ConnToSQLServer(ByVal strServerName As String, ByVal strCatalog As String, ByVal strUserId As String, ByVal strPassword As String)
        ' The four values are concatenated unchanged, e.g. server S1 and catalog Db give
        ' "server=S1;database=Db;uid=...;pwd=...", with SQL Server authentication implied by uid
        ' and pwd.
        Dim strSQLDBConnstring As String
        strSQLDBConnstring = "server=" & strServerName _
                 & ";database=" & strCatalog _
                 & ";uid=" & strUserId _
                 & ";pwd=" & strPassword
        cnnData.ConnectionString = strSQLDBConnstring

    End Sub

    '连接到SQL数据库  
    Public Sub ConnToSQLServer(ByVal strConnectString As String)
        ' The caller supplies the complete connection string, which is stored unchanged.
        cnnData.ConnectionString = strConnectString
    End Sub

#End Region

    ''' <summary>
    ''' Runs strSQL through the shared adapter into a new DataSet whose table is named strTable; it
    ''' returns Nothing when no connection string is set or when opening or filling throws, and the
    ''' Finally block closes the connection on every path.
    ''' </summary>
    Public Function GetDataSet(ByVal strSQL As String, ByVal strTable As String) As DataSet
        '建立classs级Data
        Dim rltData As DataSet = New DataSet
        '如果没连接,回传Nothing
        If cnnData.ConnectionString = "" Then
            Return Nothing
        End If
        '设定新的SQL指令
        dapData.SelectCommand.CommandText = strSQL
        '清除原数据
        rltData.Clear()
        '加入新数据
        Try
            '打开数据库
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If
            ' Fill adds a table named strTable to rltData, so callers can index the result by that
            ' name as well as by position 0.
            dapData.Fill(rltData, strTable)
        Catch ex As Exception '如SQL空白将引起错误
            clsTTrace.TraceError(ex)
            ' Nothing is returned instead of a partly filled DataSet, so callers must test for
            ' Nothing before reading Tables.
            rltData = Nothing
        Finally
            cnnData.Close()
        End Try
        Return rltData
    End Function


    Public Function GetTopNDataSet(ByVal strSQL As String, ByVal strTable As String, ByVal TopN As Integer) As DataSet
        '建立classs级Data
        Dim rltData As DataSet = New DataSet
        '如果没连接,回传Nothing
        If cnnData.ConnectionString = "" Then
            Return Nothing
        End If
        If TopN > 0 Then
            ' Only the first "select" is replaced, case-insensitively, e.g. "select a from t" with
            ' TopN 5 becomes "SELECT TOP 5 a from t"; a TopN of zero or less leaves the query
            ' unchanged.
            strSQL = Replace(strSQL, "SELECT", "SELECT TOP " & TopN.ToString(), 1, 1, CompareMethod.Text)
        End If
        '设定新的SQL指令
        dapData.SelectCommand.CommandText = strSQL
        '清除原数据
        rltData.Clear()
        '加入新数据
        Try
            '打开数据库
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If
            dapData.Fill(rltData, strTable)
        Catch ex As Exception '如SQL空白将引起错误
            clsTTrace.TraceError(ex)
            rltData = Nothing
        Finally
            cnnData.Close()
        End Try
        Return rltData
    End Function

    ''' <summary>
    ''' strSQL is used as a stored procedure name with no parameters; the result is
    ''' ExecuteNonQuery's row count, -1 after an exception, or 0 when no connection string is set,
    ''' because Exit Function returns the Integer default.
    ''' </summary>
    Public Function ExecuteProc(ByVal strSQL As String) As Integer
        Dim rlt As Integer
        '如果没连接,回传0
        If cnnData.ConnectionString = "" Then
            Exit Function
        End If
        '执行ProcSql
        Try
            '打开数据库
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If
            With cmdExeProc
                .Connection = cnnData
                .CommandType = System.Data.CommandType.StoredProcedure
                .CommandText = strSQL
            End With

            ' ExecuteNonQuery also reports -1 when the procedure returns no row counts, so -1 does
            ' not by itself mean an exception occurred.
            rlt = cmdExeProc.ExecuteNonQuery()
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt = -1
        Finally
            cnnData.Close()
        End Try

        Return rlt
    End Function


    ''' <summary>
    ''' Runs any single SQL text, not only inserts, through cmdInsert and returns rows affected, -1
    ''' after an exception, or 0 with no connection string.
    ''' </summary>
    Public Function ExecuteSQL(ByVal strSQL As String) As Integer
        Dim rlt As Integer
        '如果没连接,回传0
        If cnnData.ConnectionString = "" Then
            Exit Function
        End If
        '执行insert sql语句
        cmdInsert.CommandText = strSQL
        Try
            '打开数据库
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If
            rlt = cmdInsert.ExecuteNonQuery()

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt = -1
        Finally
            cnnData.Close()
        End Try

        Return rlt
    End Function

    ''' <summary>
    ''' Runs each entry on one open connection and returns how many ran without an exception, e.g.
    ''' three statements with the second failing give 2; the statements are not in a transaction, so
    ''' successful ones stay applied.
    ''' </summary>
    Public Function ExecuteSQLs(ByVal strSQLs As ArrayList) As Integer
        Dim rlt As Integer = 0
        '如果没连接,回传0
        If cnnData.ConnectionString = "" Then
            Exit Function
        End If
        '执行insert sql语句
        Try
            '打开数据库
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If

            For Each SQL As String In strSQLs
                ' Nothing and empty entries are skipped and not counted; an entry that is not a
                ' String makes the For Each cast throw, which the outer Catch turns into -1.
                If Not String.IsNullOrEmpty(SQL) Then
                    cmdInsert.CommandText = SQL
                    Try
                        cmdInsert.ExecuteNonQuery()
                        rlt += 1
                    Catch ex As Exception
                        clsTTrace.TraceError(ex)
                    End Try
                End If
            Next

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt = -1
        Finally
            cnnData.Close()
        End Try

        Return rlt
    End Function

    ''' <summary>
    ''' Fills the caller's adapter and data object, first copying this object's connection string
    ''' into cnnIn when one is set; the adapter's select text is changed only for this call and
    ''' restored in Finally, so repeated calls never stack where clauses.
    ''' </summary>
    Public Function GetDs(ByVal cnnIn As SqlConnection, ByVal dapIn As SqlDataAdapter, ByVal dsIn As Object, Optional ByVal strWhere As String = "")
        Dim rlt As Object
        Dim strSelect As String
        If cnnData.ConnectionString <> "" Then
            cnnIn.ConnectionString = cnnData.ConnectionString
        End If
        strSelect = dapIn.SelectCommand.CommandText
        If strWhere <> "" Then
            ' For example "select * from t" with strWhere "id=1" becomes "select * from t where
            ' id=1"; the stored select must end where a WHERE clause may follow, with no WHERE or
            ' ORDER BY of its own.
            dapIn.SelectCommand.CommandText = strSelect & " where " & strWhere
        End If
        Try
            '打开数据库
            If cnnIn.State = ConnectionState.Closed Then
                cnnIn.Open()
            End If
            ' dsIn is Object, so the Fill overload is chosen at run time and dsIn must be a
            ' DataSet or a DataTable.
            dapIn.Fill(dsIn)
            rlt = dsIn
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt = Nothing
        Finally
            dapIn.SelectCommand.CommandText = strSelect
            cnnIn.Close()
        End Try
        Return rlt
    End Function

    ''' <summary>
    ''' Combines the TOP rewrite of GetTopNDataSet with the where suffix of GetDs, e.g. "SELECT *
    ''' FROM t", TopN 10 and "a&gt;0" give "SELECT TOP 10 * FROM t where a&gt;0".
    ''' </summary>
    Public Function GetTopNDs(ByVal cnnIn As SqlConnection, ByVal dapIn As SqlDataAdapter, ByVal dsIn As Object, ByVal TopN As Integer, Optional ByVal strWhere As String = "")
        Dim rlt As Object
        Dim strSelect As String
        Dim strSQL As String
        If cnnData.ConnectionString <> "" Then
            cnnIn.ConnectionString = cnnData.ConnectionString
        End If
        strSelect = dapIn.SelectCommand.CommandText
        strSQL = strSelect
        If TopN > 0 Then
            strSQL = Replace(strSQL, "SELECT", "SELECT TOP " & TopN.ToString(), 1, 1, CompareMethod.Text)
        End If
        If strWhere <> "" Then
            strSQL = strSQL & " where " & strWhere
        End If
        Try
            ' The altered text is assigned inside Try so that the Finally restore runs after every
            ' assignment.
            dapIn.SelectCommand.CommandText = strSQL
            '打开数据库
            If cnnIn.State = ConnectionState.Closed Then
                cnnIn.Open()
            End If
            dapIn.Fill(dsIn)
            rlt = dsIn
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt = Nothing
        Finally
            dapIn.SelectCommand.CommandText = strSelect
            cnnIn.Close()
        End Try
        Return rlt
    End Function


    '将指定的DataSet 于TableName中所设定的数据表更新至所连接的数据库  
    '这里的更新并不只有Update一个动作，还包括Insert、Delete  
    '需要注意的是，当调用这个方法时，自动递增的数组会自动的加入，这里会将自动的更新记录加入一笔！！！  
    Public Function UpdateDs(ByVal cnnIn As SqlConnection, ByVal dapIn As System.Data.SqlClient.SqlDataAdapter, ByVal dsIn As Object)
        ' Unlike GetDs, this always overwrites cnnIn's connection string, even with an empty one;
        ' Update then uses the adapter's insert, update and delete commands according to each
        ' row's state, and dsIn is returned on success, Nothing on a null input or an exception.
        cnnIn.ConnectionString = cnnData.ConnectionString
        If Not IsNothing(dsIn) Then
            Try
                If cnnIn.State = ConnectionState.Closed Then
                    '打开数据库
                    cnnIn.Open()
                End If
                dapIn.Update(dsIn)
                Return dsIn
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Return Nothing
            Finally
                cnnIn.Close()
            End Try
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Builds an INSERT from a DataRow using every column in table order, e.g. table T with id 3
    ''' and name O'Neil gives "insert into T (id,name)  values  (3,'O''Neil') "; after an exception
    ''' the text built so far is returned, possibly only "insert into T" or "".
    ''' </summary>
    Public Function GetDataRowToInsertSql(ByVal dsRowIn) As String
        Dim rlt As String = ""
        Dim strColumns As String = ""
        Dim strValues As String = ""
        Try
            Dim dt As DataTable = dsRowIn.Table
            rlt = "insert into " & dt.TableName
            Dim colCount As Integer = dt.Columns.Count
            For i = 0 To colCount - 1
                strColumns += dt.Columns(i).ColumnName + ","
                strValues = strValues & GetSqlValueFromDataType(dt.Columns(i), dsRowIn.Item(i)) & ","
            Next
            ' TrimEnd drops the single trailing comma left by the loop; a table with no columns
            ' yields empty parentheses.
            strColumns = strColumns.TrimEnd(Char.Parse(","))
            strValues = strValues.TrimEnd(Char.Parse(","))
            rlt += " (" + strColumns + ") "
            rlt += " values "
            rlt += " (" + strValues + ") "

        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try

        Return rlt
    End Function
    ''' <summary>
    ''' Same as the overload above except that the column whose name equals strSeedField is left out
    ''' of both lists, so the database applies its own value or default for it; reading Table
    ''' happens before Try, so a bad argument throws to the caller.
    ''' </summary>
    Public Function GetDataRowToInsertSql(ByVal dsRowIn As Object, ByVal strSeedField As String) As String
        Dim rlt As String = ""
        Dim strColumns As String = ""
        Dim strValues As String = ""
        Dim dt As DataTable = dsRowIn.Table
        Try
            rlt = "insert into " & dt.TableName
            Dim colCount As Integer = dt.Columns.Count
            For i = 0 To colCount - 1
                If (dt.Columns(i).ColumnName <> strSeedField) Then
                    strColumns += dt.Columns(i).ColumnName + ","
                    strValues = strValues & GetSqlValueFromDataType(dt.Columns(i), dsRowIn.Item(i)) & ","
                End If
            Next
            strColumns = strColumns.TrimEnd(Char.Parse(","))
            strValues = strValues.TrimEnd(Char.Parse(","))
            rlt += " (" + strColumns + ") "
            rlt += " values "
            rlt += " (" + strValues + ") "

        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try

        Return rlt
    End Function

    ''' <summary>
    ''' Chooses a SQL literal by the column's .NET type name: strings, chars and Guids are quoted
    ''' with inner quotes doubled, so DBNull becomes ''; Boolean becomes 0 or 1; DateTime is quoted
    ''' in yyyy-MM-dd HH:mm:ss form or '1900-01-01' for DBNull.
    ''' </summary>
    Public Function GetSqlValueFromDataType(ByVal dtIn As DataColumn, ByVal value As Object)
        Dim strTypeName As String = dtIn.DataType.Name

        Select Case strTypeName
            ' CHAR, VARCHAR2, and CLOB. String 
            Case "String", "Char", "Guid"
                Return "'" & Replace(Convert.ToString(value), "'", "''") & "'"
            Case "Boolean"
                ' DBNull and a value matching the text False both give 0; any other value gives 1.
                If (value Is DBNull.Value) Then
                    Return "0"
                ElseIf (value = "False") Then
                    Return "0"
                Else
                    Return "1"
                End If
            Case "DateTime"
                If (value Is DBNull.Value) Then
                    Return "'1900-01-01'"
                Else
                    ' The invariant culture fixes the date separators and digits regardless of the
                    ' thread's culture settings.
                    Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
                End If
            Case Else
                ' A null number becomes the literal 0, and invariant formatting keeps a dot as the
                ' decimal separator, e.g. 1.5 and not 1,5.
                If (value Is DBNull.Value) Then Return 0
                Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' Builds the INSERT for one row and passes ExecuteSQL's result through: rows affected, -1
    ''' after an exception, or 0 with no connection string.
    ''' </summary>
    Public Function InsertData(ByVal dsRowIn) As Integer
        Dim rlt As Integer = 0
        Try
            Dim strInsert As String
            strInsert = GetDataRowToInsertSql(dsRowIn)
            If Not IsNothing(strInsert) Then
                rlt += ExecuteSQL(strInsert)
            Else
                rlt = -1
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt = -1
        End Try
        Return rlt
    End Function

    ''' <summary>
    ''' As InsertData above, but the column named strSeedField is omitted from the generated
    ''' statement.
    ''' </summary>
    Public Function InsertData(ByVal dsRowIn As Object, ByVal strSeedField As String) As Integer
        Dim rlt As Integer = 0
        Try
            Dim strInsert As String
            strInsert = GetDataRowToInsertSql(dsRowIn, strSeedField)
            If Not IsNothing(strInsert) Then
                rlt += ExecuteSQL(strInsert)
            Else
                rlt = -1
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt = -1
        End Try
        Return rlt
    End Function

    ''' <summary>
    ''' Reads one column of a table into a String array in row order; the result is Nothing when no
    ''' connection string is set, when the table has no rows, or when anything throws, including
    ''' CStr meeting a DBNull value.
    ''' </summary>
    Public Function GetKeyValues(ByVal strTableName As String, ByVal strKeyName As String) As Array
        '建立classs级Data
        Dim rltData As DataSet = New DataSet
        Dim i As Integer
        Dim rlt As Array = Nothing
        '如果没连接,回传Nothing
        If cnnData.ConnectionString = "" Then
            Return Nothing
        End If

        Dim strSQL As String = "select " & strKeyName & " from " & strTableName
        '设定新的SQL指令
        dapData.SelectCommand.CommandText = strSQL
        '清除原数据
        rltData.Clear()
        '加入新数据
        Try
            '打开数据库
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If
            dapData.Fill(rltData, strTableName)
            If rltData.Tables(0).Rows.Count > 0 Then
                ' The array is sized to the row count before the loop, so each index from 0 to
                ' Count - 1 is filled exactly once.
                rlt = Array.CreateInstance(GetType(String), rltData.Tables(0).Rows.Count)
                For i = 0 To rltData.Tables(0).Rows.Count - 1
                    rlt(i) = CStr(rltData.Tables(0).Rows(i)(0))
                Next
            End If
        Catch ex As Exception '如SQL空白将引起错误
            clsTTrace.TraceError(ex)
            rltData = Nothing
            rlt = Nothing
        Finally
            cnnData.Close()
        End Try
        Return rlt
    End Function

    '集合概念里的在A中且不在B中，这样的集合  (Key值型)
    '定义Key，脱离了数据库概念
    Public Function InA_NotInB(ByVal dsA As DataSet, ByVal dsB As DataSet) As DataSet
        ' Removes from dsA's first table every row whose primary key equals the first column of a
        ' dsB row, e.g. A keys 1,2,3 and B 2,4 leave 1,3; dsA is changed in place, and Rows.Find
        ' throws if that table has no primary key.
        Dim iMaxB As Integer
        Dim i As Integer
        Dim drA As DataRow
        iMaxB = dsB.Tables(0).Rows.Count
        For i = 0 To iMaxB - 1
            drA = dsA.Tables(0).Rows.Find(dsB.Tables(0).Rows(i)(0))
            If Not IsNothing(drA) Then
                ' Remove takes the row out of the table instead of marking it deleted, so a later
                ' UpdateDs sends no DELETE for it.
                dsA.Tables(0).Rows.Remove(drA)
            End If
        Next i
        Return dsA
    End Function

    ''' <summary>
    ''' Returns a copy of dsB's schema holding those first-column values of dsB that are keys in
    ''' dsA, e.g. A 1,2,3 and B 2,4 give 2; each added row carries only that value, and dsA's first
    ''' table needs a primary key for Find.
    ''' </summary>
    Public Function InA_AndInB(ByVal dsA As DataSet, ByVal dsB As DataSet) As DataSet
        Dim rlt As New DataSet
        Dim iMaxB As Integer
        Dim i As Integer
        rlt = dsB.Copy
        rlt.Tables(0).Rows.Clear()
        iMaxB = dsB.Tables(0).Rows.Count
        For i = 0 To iMaxB - 1
            If Not IsNothing(dsA.Tables(0).Rows.Find(dsB.Tables(0).Rows(i)(0))) Then
                rlt.Tables(0).Rows.Add(dsB.Tables(0).Rows(i)(0))
            End If
        Next i
        Return rlt
    End Function

    Public Function IsExistTable(ByVal strTableName As String) As Boolean
        Dim strSQL As String
        Dim dsData As DataSet
        ' sysobjects lists all object kinds, so a view or procedure with this name also counts as
        ' existing.
        strSQL = "select name from sysobjects where  name='" & Replace(strTableName, "'", "''") & "'"
        dsData = New DataSet
        ' GetDataSet returns Nothing on failure, and the result is True only when IsNotRowNull
        ' accepts the returned data.
        dsData = Me.GetDataSet(strSQL, "sysobjects")
        IsExistTable = False
        If IsNotRowNull(dsData) Then
            IsExistTable = True
        End If
    End Function

    Public Function IsExistTableColumn(ByVal strTableName As String, ByVal strColumnName As String) As Boolean
        Dim strSQL As String
        Dim dsData As DataSet
        ' The column must belong to an object with the given name, found through its id in
        ' sysobjects.
        strSQL = "select name from sys.syscolumns where (name='" & Replace(strColumnName, "'", "''") _
        & "') and (id in (select id from sys.sysobjects where (name ='" & Replace(strTableName, "'", "''") & "')))"
        dsData = New DataSet
        dsData = Me.GetDataSet(strSQL, "syscolumns")
        IsExistTableColumn = False
        If IsNotRowNull(dsData) Then
            IsExistTableColumn = True
        End If
    End Function

    ''' <summary>
    ''' Returns 1 when the table exists or was created, 0 when it is still missing after CREATE, and
    ''' -1 after an exception; a new table gets one nullable char(24) column CZID.
    ''' </summary>
    Public Function CreateTableByTableName(ByVal strTable As String) As Integer
        Dim rlt As String = 0
        Try
            If Not Me.IsExistTable(strTable) Then
                Dim strSQL As String = "CREATE TABLE [dbo]." + strTable + "( [CZID] [char](24)  NULL)"
                Try
                    rlt = Me.ExecuteSQL(strSQL)
                    ' Existence is checked again because a CREATE TABLE through ExecuteNonQuery
                    ' reports -1 even on success, so ExecuteSQL's count cannot show whether it
                    ' worked.
                    If Me.IsExistTable(strTable) Then
                        rlt = 1
                    Else
                        rlt = 0
                    End If
                Catch ex As Exception
                    clsTTrace.TraceError(ex)
                    rlt = -1
                End Try
            Else
                rlt = 1
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt = -1
        End Try
        Return rlt
    End Function

    Public Function CreateTableColumnsByDefine(ByVal rltIn As stTableDefine) As Integer

        Dim strASql As String
        Dim strBSql As String
        Dim strCSql As String
        Dim strTypeMsSql As String

        ' The placeholders are filled step by step, e.g. table T, field F and advarchar with
        ' length 50 give "alter table T add F <type>(50) null" when the column is absent.
        strASql = "alter table @@TABLE @@OPT @@COLUMN @@TYPE null"
        strASql = strASql.Replace("@@TABLE", rltIn.strTableName)
        strASql = strASql.Replace("@@COLUMN", rltIn.strFieldName)
        strTypeMsSql = GetDataTypeAdo2MsSql(rltIn.strTypeName)
        ' Length applies only to the three variable-length string ADO names, precision and scale
        ' only to addecimal; other types use the bare mapped name.
        Select Case rltIn.strTypeName
            Case "advarchar", "adnvarchar", "advarwchar"
                strASql = strASql.Replace("@@TYPE", strTypeMsSql & "(" & rltIn.strTypeLen & ")")
            Case "addecimal"
                strASql = strASql.Replace("@@TYPE", strTypeMsSql & "(" & rltIn.strTypePrec & "," & rltIn.strTypeScale & ")")
            Case Else
                strASql = strASql.Replace("@@TYPE", strTypeMsSql)
        End Select

        ' Both variants come from the same filled template and differ only in the operation, so
        ' the existence check below just picks one.
        strBSql = strASql.Replace("@@OPT", "add")
        strCSql = strASql.Replace("@@OPT", "alter column")
        If IsExistTableColumn(rltIn.strTableName, rltIn.strFieldName) Then
            strASql = strCSql
        Else
            strASql = strBSql
        End If
        ' ALTER TABLE also reports -1 through ExecuteNonQuery, the same value ExecuteSQL returns
        ' after an exception, so callers can't tell from the number alone whether the change
        ' applied.
        Return Me.ExecuteSQL(strASql)

    End Function

End Class
