Option Strict Off
Imports System.Data.SqlClient

Public Class clsTMdf
    Private cmdExeProc As SqlCommand
    Private cmdSelect As SqlCommand
    Private cmdInsert As SqlCommand
    Private cmdUpdate As SqlCommand
    Private cmdDelete As SqlCommand
    Public dapData As SqlDataAdapter
    ''' <summary>
    ''' cnnData is the one connection behind all five commands built in New. Each method here that
    ''' opens it closes it again in a Finally block, so it is closed between calls.
    ''' </summary>
    Public cnnData As SqlConnection
    Public TempPath As String
    Public SavePath As String
    Private clsComm As clsTComm

    Public Sub New()
        cnnData = New SqlConnection()
        dapData = New SqlDataAdapter
        cmdDelete = New SqlCommand
        cmdInsert = New SqlCommand
        cmdSelect = New SqlCommand
        cmdUpdate = New SqlCommand
        cmdExeProc = New SqlCommand()

        ' The adapter's four commands are the private command objects themselves. Text that
        ' ExecuteSQL puts on cmdInsert therefore also becomes dapData.InsertCommand's text. Text
        ' the query methods put on the SelectCommand stays there after they return.
        dapData.DeleteCommand = cmdDelete
        dapData.InsertCommand = cmdInsert
        dapData.SelectCommand = cmdSelect
        dapData.UpdateCommand = cmdUpdate
        dapData.SelectCommand.Connection = cnnData
        dapData.InsertCommand.Connection = cnnData
        dapData.UpdateCommand.Connection = cnnData
        dapData.DeleteCommand.Connection = cnnData

        cmdExeProc.Connection = cnnData

        TempPath = System.IO.Path.GetTempPath
        clsComm = New clsTComm()
    End Sub

    ''' <summary>
    ''' Joins the four parts into a SQL Server login string without quoting them. It only sets the
    ''' string; each query opens the connection later.
    ''' </summary>
    Sub ConnToSQLServer(ByVal strServerName As String, ByVal strCatalog As String, ByVal strUserId As String, ByVal strPassword As String)
        Dim strConnection As String
        strConnection = "server=" + strServerName + ";database=" + strCatalog + ";uid=" + strUserId + ";pwd=" + strPassword
        cnnData.ConnectionString = strConnection
    End Sub

    ''' <summary>
    ''' Takes a complete connection string. An empty one makes the methods that check it return
    ''' Nothing.
    ''' </summary>
    Sub ConnToSQLServer(ByVal strConnectString As String)
        cnnData.ConnectionString = strConnectString
    End Sub

    Public Function GetDataSet(ByVal strSQL As String, ByVal strTable As String) As DataSet
        Dim dsIn As New DataSet
        ' With no connection string, the method returns Nothing before touching the adapter, the
        ' same result a failed query gives.
        If cnnData.ConnectionString = "" Then Return Nothing

        ' This overwrites the shared select text and does not restore it afterwards, unlike GetDs.
        dapData.SelectCommand.CommandText = strSQL
        dsIn.Clear()
        Try
            cnnData.Open()
            ' Fill names the new table strTable, so callers can read dsIn.Tables(strTable). Any
            ' error is traced and turned into a Nothing result, and Finally closes the connection
            ' either way.
            dapData.Fill(dsIn, strTable)
        Catch we As Exception
            clsTTrace.TraceError(we)
            dsIn = Nothing
        Finally
            cnnData.Close()
        End Try

        Return dsIn
    End Function

    Public Function GetTopNDataSet(ByVal strSQL As String, ByVal strTable As String, ByVal TopN As Integer) As DataSet
        Dim dsIn As New DataSet

        If cnnData.ConnectionString = "" Then Return Nothing

        If (TopN > 0) Then
            ' Replace with start 1, count 1 and text comparison swaps only the first SELECT, in
            ' any letter case. For example, TopN 5 turns select id from t into SELECT TOP 5 id
            ' from t. A TopN of zero or less leaves the query unchanged.
            strSQL = Replace(strSQL, "SELECT", "SELECT TOP " + TopN.ToString, 1, 1, CompareMethod.Text)
        End If
        dapData.SelectCommand.CommandText = strSQL
        dsIn.Clear()
        Try
            cnnData.Open()
            dapData.Fill(dsIn, strTable)
        Catch we As Exception
            clsTTrace.TraceError(we)
            dsIn = Nothing
        Finally
            cnnData.Close()
        End Try

        Return dsIn
    End Function

    Public Function ExecuteSQL(ByVal strSQL As String) As Integer
        Dim RowAffected As Integer
        ' Returning Nothing from an Integer function yields 0. A missing connection string
        ' therefore looks like a statement that touched no rows, while -1 marks an error.
        If (cnnData.ConnectionString = "") Then Return Nothing
        ' cmdInsert carries any SQL text passed in, updates and deletes included.
        cmdInsert.CommandText = strSQL
        Try
            cnnData.Open()
            RowAffected = cmdInsert.ExecuteNonQuery()
        Catch we As Exception
            clsTTrace.TraceError(we)
            RowAffected = -1
        Finally
            cnnData.Close()
        End Try

        Return RowAffected


    End Function

    ''' <summary>
    ''' Runs the statements in order on one open connection. It returns how many statements ran
    ''' without error, not how many rows they changed: with three statements where the second fails,
    ''' the result is 2. An empty list gives 0.
    ''' </summary>
    Public Function ExecuteSQLs(ByVal strSQLs As ArrayList) As Integer
        Dim RowAffected As Integer = 0
        If (cnnData.ConnectionString = "") Then Return Nothing
        Dim strSql As String
        Try
            ' The connection is opened only if it is closed, but Finally closes it in every case,
            ' even if it was open on entry.
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If

            For Each strSql In strSQLs
                cmdInsert.CommandText = strSql
                Try
                    cmdInsert.ExecuteNonQuery()
                    RowAffected = RowAffected + 1
                Catch we As Exception
                    ' A failing statement is traced and skipped, so later statements still run,
                    ' and no earlier statement is undone.
                    clsTTrace.TraceError(we)
                End Try
            Next
        Catch we As Exception
            ' Reaching here means opening the connection or the loop itself failed, for example on
            ' an element that cannot become a String. The whole result then becomes -1.
            clsTTrace.TraceError(we)
            RowAffected = -1
        Finally

            cnnData.Close()

        End Try

        Return RowAffected


    End Function

    ''' <summary>
    ''' Works on a connection and adapter supplied by the caller. Our connection string is copied
    ''' into cnnIn only when one is set; otherwise cnnIn keeps its own. dsIn is late bound, and the
    ''' same object is filled and returned, or Nothing on error.
    ''' </summary>
    Public Function GetDs(ByVal cnnIn As SqlConnection, ByVal dapIn As SqlDataAdapter, ByVal dsIn As Object, Optional ByVal strWhere As String = "") As Object
        If cnnData.ConnectionString <> "" Then
            cnnIn.ConnectionString = cnnData.ConnectionString
        End If
        Dim SelectbkCommandText As String
        SelectbkCommandText = dapIn.SelectCommand.CommandText
        If strWhere <> "" Then
            ' The filter is appended after " where ". For example, select * from t with strWhere
            ' id=1 becomes select * from t where id=1.
            dapIn.SelectCommand.CommandText = SelectbkCommandText + " where " + strWhere
        End If
        Try
            cnnIn.Open()
            dapIn.Fill(dsIn)
            Return dsIn
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        Finally
            ' Restoring the saved text lets the same adapter be reused with another filter.
            ' Without it, each call would add a where clause to the previous one.
            dapIn.SelectCommand.CommandText = SelectbkCommandText
            cnnIn.Close()
        End Try
    End Function

    Public Function GetTopNDs(ByVal cnnIn As SqlConnection, ByVal dapIn As SqlDataAdapter, ByVal dsIn As Object, ByVal TopN As Integer, Optional ByVal strWhere As String = "") As Object
        If cnnData.ConnectionString <> "" Then
            cnnIn.ConnectionString = cnnData.ConnectionString
        End If
        Dim strSQL As String
        strSQL = dapIn.SelectCommand.CommandText
        ' strSelect keeps the untouched text for the Finally block, because strSQL receives both
        ' the TOP and the where changes.
        Dim strSelect As String = dapIn.SelectCommand.CommandText
        If (TopN > 0) Then
            ' Same first-SELECT replacement as GetTopNDataSet, done before the where clause is
            ' appended. For example, select * from t with TopN 10 and strWhere a=1 runs as SELECT
            ' TOP 10 * from t where a=1.
            strSQL = Replace(strSQL, "SELECT", "SELECT TOP " + TopN.ToString, 1, 1, CompareMethod.Text)
        End If
        If strWhere <> "" Then
            strSQL = strSQL + " where " + strWhere
        End If

        Try
            dapIn.SelectCommand.CommandText = strSQL
            cnnIn.Open()

            dapIn.Fill(dsIn)
            Return dsIn
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        Finally
            dapIn.SelectCommand.CommandText = strSelect
            cnnIn.Close()
        End Try
    End Function

    Public Function UpdateDs(ByVal cnnIn As SqlConnection, ByVal dapIn As SqlDataAdapter, ByVal dsIn As Object) As Object
        ' Unlike GetDs, the connection string is copied even when ours is empty. The adapter's own
        ' insert, update and delete commands write the changed rows. A Nothing dsIn skips the
        ' database and returns Nothing.
        cnnIn.ConnectionString = cnnData.ConnectionString
        If Not dsIn Is Nothing Then
            Try
                cnnIn.Open()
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

    Public Function GetCZID(ByVal sTypeNum As String) As String
        Return clsComm.GetCZID(sTypeNum)
    End Function


    Public Function GetCZID(ByVal sTypeNum As String, ByVal iAdd As Integer) As String
        Return clsComm.GetCZID(sTypeNum, iAdd)
    End Function


    ''' <summary>
    ''' dsRowIn is late bound and used as a DataRow. Its Table supplies the table and column names,
    ''' and Item(i) supplies the value of column i, in column order.
    ''' </summary>
    Public Function GetDataRowToInsertSql(ByVal dsRowIn As Object) As String
        Dim tableIn As DataTable
        Dim i As Integer
        Dim iColCount As Integer
        Dim strColNames As String = ""
        Dim strSql As String
        Dim strSqlvalue As String = ""

        tableIn = dsRowIn.Table
        strSql = "insert into " + tableIn.TableName
        iColCount = tableIn.Columns.Count
        For i = 0 To iColCount - 1
            strColNames = strColNames + tableIn.Columns.Item(i).ColumnName + ","
            ' Each value goes through GetSqlValueFromDataType and gets a comma after it; the
            ' trailing comma on both lists is trimmed after the loop.
            strSqlvalue = strSqlvalue & GetSqlValueFromDataType(tableIn.Columns.Item(i), dsRowIn.Item(i)) & ","
        Next
        strColNames = strColNames.TrimEnd(CType(",", Char))
        strSqlvalue = strSqlvalue.TrimEnd(CType(",", Char))
        strSql = strSql + " (" + strColNames + ") "
        strSql = strSql + " values "
        ' For a table T with Name (String) it's and Age (Int32) 30, the result is: insert into T
        ' (Name,Age)  values  ('it''s',30). It contains the doubled spaces and trailing space that
        ' the concatenation leaves.
        strSql = strSql + " (" + strSqlvalue + ") "
        Return strSql
    End Function


    Public Function GetDataRowToInsertSql(ByVal dsRowIn As Object, ByVal strSeedField As String) As String
        Dim tableIn As DataTable
        Dim i As Integer
        Dim iColCount As Integer
        Dim strColNames As String = ""
        Dim strSql As String
        Dim strSqlvalue As String = ""

        tableIn = dsRowIn.Table
        strSql = "insert into " + tableIn.TableName
        iColCount = tableIn.Columns.Count
        For i = 0 To iColCount - 1
            ' The column whose name matches strSeedField is left out of both the column list and
            ' the value list, so the INSERT does not supply it. The remaining columns keep their
            ' order.
            If tableIn.Columns.Item(i).ColumnName <> strSeedField Then
                strColNames = strColNames + tableIn.Columns.Item(i).ColumnName + ","
                strSqlvalue = strSqlvalue & GetSqlValueFromDataType(tableIn.Columns.Item(i), dsRowIn.Item(i)) & ","
            End If
        Next
        strColNames = strColNames.TrimEnd(CType(",", Char))
        strSqlvalue = strSqlvalue.TrimEnd(CType(",", Char))
        strSql = strSql + " (" + strColNames + ") "
        strSql = strSql + " values "
        strSql = strSql + " (" + strSqlvalue + ") "
        Return strSql
    End Function

    ''' <summary>
    ''' Turns a value into SQL literal text chosen by the column's .NET type name, not by the
    ''' value's own type.
    ''' </summary>
    Public Function GetSqlValueFromDataType(ByVal dtIn As DataColumn, ByVal value As Object) As Object
        Select Case dtIn.DataType.Name
            Case "String", "Char", "Guid"
                ' Single quotes are doubled before wrapping, so it's becomes 'it''s'. A DBNull
                ' becomes an empty quoted literal, not NULL.
                Return "'" & Convert.ToString(value).Replace("'", "''") & "'"
            Case "Boolean"
                If value Is DBNull.Value Then
                    Return "0"
                ElseIf value = "False" Then
                    Return "0"
                Else
                    Return "1"
                End If
            Case "DateTime"
                If value Is DBNull.Value Then
                    ' A null date is written as this fixed literal rather than NULL.
                    Return "'1900-01-01'"
                Else
                    ' The invariant culture keeps the text independent of the machine's regional
                    ' settings.
                    Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
                End If
            Case Else
                If value Is DBNull.Value Then
                    ' This returns the number 0, which the callers' & concatenation turns into
                    ' text.
                    Return 0
                Else
                    ' The invariant culture keeps the decimal separator a period, so 3.5 stays 3.5
                    ' on a machine that writes 3,5.
                    Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                End If
        End Select
    End Function

    'function: insert one row from dataset to DB according to ds
    'return value: rows affected(1: success, negative: failure)
    Public Function InsertData(ByVal dsRowIn As Object) As Integer
        Try
            Dim strSQL As String
            strSQL = GetDataRowToInsertSql(dsRowIn)
            If Not IsNothing(strSQL) Then
                ' InsertData starts at 0, so the sum equals ExecuteSQL's result. That is the
                ' affected row count, -1 on a database error, or 0 when no connection string is
                ' set.
                InsertData = InsertData + ExecuteSQL(strSQL)
            Else
                InsertData = -1
            End If
        Catch ex As Exception
            ' Errors while building the SQL end up here, such as dsRowIn having no Table or Item
            ' member.
            clsTTrace.TraceError(ex)
            InsertData = -1
        End Try
    End Function

    'function: insert one row from dataset to DB according to ds
    'return value: rows affected(1: success, negative: failure)
    Public Function InsertData(ByVal dsRowIn As Object, ByVal strSeedField As String) As Integer
        Try
            Dim strSQL As String
            strSQL = GetDataRowToInsertSql(dsRowIn, strSeedField)
            If Not IsNothing(strSQL) Then
                InsertData = InsertData + ExecuteSQL(strSQL)
            Else
                InsertData = -1
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            InsertData = -1
        End Try
    End Function

    ''' <summary>
    ''' Returns the first selected column of every row as a String array, in the order the query
    ''' returns them. The result is Nothing when there are no rows, no connection string, or the
    ''' query fails.
    ''' </summary>
    Public Function GetKeyValues(ByVal strTableName As String, ByVal strKeyName As String) As System.Array
        Dim dsIn As New DataSet
        Dim i As Integer
        Dim strKeys As System.Array = Nothing
        Dim strSQL As String

        If cnnData.ConnectionString = "" Then Return Nothing
        strSQL = "select " + strKeyName + " from " + strTableName

        dapData.SelectCommand.CommandText = strSQL
        dsIn.Clear()
        Try
            cnnData.Open()
            dapData.Fill(dsIn, strTableName)
            If dsIn.Tables(0).Rows.Count > 0 Then
                strKeys = Array.CreateInstance(GetType(String), dsIn.Tables(0).Rows.Count)
                For i = 0 To dsIn.Tables(0).Rows.Count - 1
                    ' CStr throws on a DBNull key, which sends the whole call to the Catch and
                    ' yields Nothing.
                    strKeys(i) = CStr(dsIn.Tables(0).Rows(i).Item(0))
                Next
            End If
        Catch we As Exception
            clsTTrace.TraceError(we)
            dsIn = Nothing
            strKeys = Nothing
        Finally
            cnnData.Close()
        End Try

        Return strKeys
    End Function

    ''' <summary>
    ''' Removes from dsA's first table each row whose key matches the first column of a row in dsB's
    ''' first table. dsA is changed in place and returned. Rows.Find needs a primary key on dsA's
    ''' table and throws without one. Keys 1,2,3 in A and 2,4 in B leave 1 and 3.
    ''' </summary>
    Public Function InA_NotInB(ByVal dsA As DataSet, ByVal dsB As DataSet) As DataSet
        Dim i As Integer
        For i = 0 To dsB.Tables(0).Rows.Count - 1
            Dim drA As DataRow = dsA.Tables(0).Rows.Find(dsB.Tables(0).Rows(i)(0))
            If Not IsNothing(drA) Then dsA.Tables(0).Rows.Remove(drA)
        Next
        Return dsA
    End Function

    ''' <summary>
    ''' Builds a DataSet with dsB's schema. For each dsB row whose first column is found as a key in
    ''' dsA, it adds a row holding only that value; other columns get their defaults. Keys 1,2,3 in
    ''' A and 2,4 in B give one row, 2.
    ''' </summary>
    Public Function InA_AndInB(ByVal dsA As DataSet, ByVal dsB As DataSet) As DataSet
        Dim dsRtn As New DataSet
        ' Copy replaces the DataSet just created and brings dsB's rows along; the next line clears
        ' them to keep only the structure.
        dsRtn = dsB.Copy
        dsRtn.Tables(0).Rows.Clear()
        For i As Integer = 0 To dsB.Tables(0).Rows.Count - 1
            If Not IsNothing(dsA.Tables(0).Rows.Find(dsB.Tables(0).Rows(i)(0))) Then
                dsRtn.Tables(0).Rows.Add(dsB.Tables(0).Rows(i)(0))
            End If
        Next
        Return dsRtn
    End Function

    Public Function IsExistTable(ByVal strTableName As String) As Boolean
        Dim dsTemp As New DataSet
        Dim strSQL As String
        ' sysobjects lists all kinds of database objects, so a view or procedure with this name
        ' also counts as existing. Doubling quotes keeps the name a single literal.
        strSQL = "select name from sysobjects where  name='" + Replace(strTableName, "'", "''") + "'"
        ' GetDataSet returns Nothing on error or when no connection string is set, and that is
        ' reported here as False.
        dsTemp = GetDataSet(strSQL, "sysobjects")
        IsExistTable = False
        If Not IsNothing(dsTemp) Then
            If dsTemp.Tables.Count > 0 Then
                If dsTemp.Tables(0).Rows.Count > 0 Then
                    IsExistTable = True
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' True as soon as the DataSet holds at least one table, even one with no rows.
    ''' </summary>
    Public Function IsNotNull(ByVal dsIn As DataSet) As Boolean
        If Not IsNothing(dsIn) Then
            If dsIn.Tables.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only the first table's row count is checked.
    ''' </summary>
    Public Function IsNotRowNull(ByVal dsIn As DataSet) As Boolean
        If IsNotNull(dsIn) Then
            If dsIn.Tables(0).Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

End Class
