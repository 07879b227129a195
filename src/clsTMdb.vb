Public Class clsTMdb
    Inherits clsTData

#Region "vars defines"

    ' Create the OleDbDataAdapter and associated Command objects.
    Private cmdExeProc As New System.Data.OleDb.OleDbCommand       ' Command for call Storedprocedure

    Private cmdSelect As New System.Data.OleDb.OleDbCommand        ' SQLCommand for select records from tbl
    Private cmdInsert As New System.Data.OleDb.OleDbCommand        ' SQLCommand for insert records from tbl
    Private cmdUpdate As New System.Data.OleDb.OleDbCommand        ' SQLCommand for update records from tbl
    Private cmdDelete As New System.Data.OleDb.OleDbCommand        ' SQLCommand for delete records from tbl
    Public dapData As New System.Data.OleDb.OleDbDataAdapter

    Public cnnData As New System.Data.OleDb.OleDbConnection

#End Region

#Region "Sub, funct,..."

    'assign command to dapData
    Sub New()
        'assign command to dapData
        dapData.InsertCommand = cmdInsert
        dapData.SelectCommand = cmdSelect
        dapData.UpdateCommand = cmdUpdate
        dapData.DeleteCommand = cmdDelete
        dapData.SelectCommand.Connection = cnnData
        dapData.InsertCommand.Connection = cnnData
        dapData.UpdateCommand.Connection = cnnData
        dapData.DeleteCommand.Connection = cnnData
        cmdExeProc.Connection = cnnData

    End Sub

    Public Sub ConnToAccess(ByVal strFilename As String, _
                            ByVal strUserId As String, _
                            ByVal strPassword As String)

        Dim strConnect As String
        strConnect = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
        "Persist Security Info=true;Data Source='" & _
               strFilename & "';User ID=" & strUserId & _
               ";jet OleDB:Database Password=" & strPassword
        cnnData.ConnectionString = strConnect

    End Sub

    'this one for select data for gui
    Public Function GetDataSet(ByVal strSQL As String, ByVal strTable As String) As DataSet

        Dim dsSelect As New DataSet

        If cnnData.ConnectionString = "" Then Return Nothing

        'From our Adapter, we reference the Select Command
        '   (which in turn references our Connection object)
        dapData.SelectCommand.CommandText = strSQL

        'Clear any rows from DataSet
        dsSelect.Clear()

        Try
            ' Open the connection
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If

            'Now tell our Adapter to run its embedded SelectCommand,
            '   and populate our dataset for us
            dapData.Fill(dsSelect, strTable)

        Catch ex As Exception

            clsTTrace.TraceError(ex)
            dsSelect = Nothing

        Finally

            ' is a no-obligation API so no error will be thrown even if it is not open. 
            cnnData.Close()

        End Try

        Return dsSelect

    End Function

    'this function can use for insert,update, and delete
    Public Function ExecuteSQL(ByVal strSQL As String) As Integer
        Dim intRecords As Integer
        'From our Adapter, we reference the Select Command
        '   (which in turn references our Connection object)
        If cnnData.ConnectionString = "" Then Return Nothing
        cmdInsert.CommandText = strSQL

        Try
            ' Open the connection
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If

            'Now tell our CMD to run its embedded SelectCommand,
            '   and delete records from table for us
            intRecords = cmdInsert.ExecuteNonQuery

        Catch ex As Exception
            clsTTrace.TraceWarning("Error:ExecuteSQL" & ex.Message & ":" & strSQL)
            intRecords = -1

        Finally

            ' is a no-obligation API so no error will be thrown even if it is not open. 
            If cnnData.State <> ConnectionState.Closed Then
                cnnData.Close()
            End If

        End Try

        Return intRecords

    End Function

    Public Function ExecuteSQLs(ByVal strSQLs As ArrayList) As Integer
        Dim intRecords As Integer = 0
        'From our Adapter, we reference the Select Command
        '   (which in turn references our Connection object)
        If cnnData.ConnectionString = "" Then Return Nothing

        'first time to open connect
        Try
            ' Open the connection
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            End If

            For Each strSQL As String In strSQLs

                'assign command to act
                cmdInsert.CommandText = strSQL

                'tell our CMD to run its embedded SelectCommand,
                '   and delete records from table for us
                Try
                    cmdInsert.ExecuteNonQuery()
                    intRecords += 1

                Catch ex As Exception
                    clsTTrace.TraceWarning("Error:ExecuteSQLs" & ex.Message & ":" & strSQL)
                    ' none goal to dealwith now
                End Try

            Next

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            intRecords = -1

        Finally

            ' is a no-obligation API so no error will be thrown even if it is not open. 
            If cnnData.State <> ConnectionState.Closed Then
                cnnData.Close()
            End If

        End Try

        Return intRecords

    End Function

    'this function will fill the dataset with external input adapter and dataset
    'and table name is final name of sql
    Public Function GetDs(ByVal cnnIn As System.Data.OleDb.OleDbConnection, _
                        ByVal dapIn As System.Data.OleDb.OleDbDataAdapter, _
                        ByVal dsIn As Object, Optional ByVal strWhere As String = "")

        Dim dsOut
        Dim strSql As String

        If cnnData.ConnectionString <> "" Then 'db is define
            cnnIn.ConnectionString = cnnData.ConnectionString
        Else
            'db from out side
        End If

        'get sql to append where condition and db
        strSql = dapIn.SelectCommand.CommandText

        If strWhere <> "" Then
            dapIn.SelectCommand.CommandText = strSql & " where " & strWhere
        Else
            'no filter condtion
        End If

        Try

            If cnnIn.State = ConnectionState.Closed Then
                cnnIn.Open()
            End If

            'Now tell our Adapter to run its embedded SelectCommand,
            '   and populate our dataset for us
            dapIn.Fill(dsIn)

            dsOut = dsIn

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            dsOut = Nothing

        Finally

            ' rm the where condition because the dapIn will accross call
            dapIn.SelectCommand.CommandText = strSql

            If cnnIn.State <> ConnectionState.Closed Then
                ' is a no-obligation API so no error will be thrown even if it is not open.       
                cnnIn.Close()
            End If

        End Try

        Return dsOut

    End Function

    'this function will fill the dataset with external input adapter and dataset
    'and table name is final name of sql
    Public Function GetTopNDs(ByVal cnnIn As System.Data.OleDb.OleDbConnection, _
                        ByVal dapIn As System.Data.OleDb.OleDbDataAdapter, _
                        ByVal dsIn As Object, ByVal TopN As Integer, Optional ByVal strWhere As String = "")

        Dim dsOut
        Dim strSql As String

        'from name defined by private in class-> cnnData (dbase name +files path and file name)

        If cnnData.ConnectionString <> "" Then 'db is define
            cnnIn.ConnectionString = cnnData.ConnectionString
        Else
            'db from out side
        End If

        strSql = dapIn.SelectCommand.CommandText
        Dim strSelect As String = dapIn.SelectCommand.CommandText

        'append if length>0
        If TopN > 0 Then
            strSql = Replace(strSql, "SELECT", "SELECT TOP " + TopN.ToString, 1, 1, CompareMethod.Text)
        Else
            'show ALL data
        End If

        If strWhere <> "" Then
            strSql = strSql & " where " & strWhere
        Else
            'no filter condtion
        End If

        Try
            dapIn.SelectCommand.CommandText = strSql
            If cnnIn.State = ConnectionState.Closed Then
                cnnIn.Open()
            End If

            'Now tell our Adapter to run its embedded SelectCommand,
            '   and populate our dataset for us
            dapIn.Fill(dsIn)

            dsOut = dsIn

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            dsOut = Nothing

        Finally

            ' rm the where condition because the dapIn will accross call
            dapIn.SelectCommand.CommandText = strSelect

            If cnnIn.State <> ConnectionState.Closed Then
                ' is a no-obligation API so no error will be thrown even if it is not open.       
                cnnIn.Close()
            End If

        End Try

        Return dsOut

    End Function


    'update back to database
    Public Function UpdateDs(ByVal cnnIn As System.Data.OleDb.OleDbConnection, _
                            ByVal dapIn As System.Data.OleDb.OleDbDataAdapter, _
                            ByVal dsIn As Object) As Object

        cnnIn.ConnectionString = cnnData.ConnectionString

        If dsIn Is Nothing Then Return Nothing

        Try
            If cnnIn.State = ConnectionState.Closed Then
                cnnIn.Open()
            End If

            'exec this command
            dapIn.Update(dsIn)

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing

        Finally

            'Close the connection
            If cnnIn.State <> ConnectionState.Closed Then
                cnnIn.Close()
            End If

        End Try

        'Finally pass the table back to win back to their tb
        Return dsIn

    End Function

    'should give a string to for exec sql and table name is the first table name
    Public Function GetDataRowToInsertSql(ByVal dsRowIn As Object) As String

        Dim dtPrivate As DataTable, intI, count As Integer
        Dim strColName As String = ""
        Dim strValues As String = ""
        Dim strSql As String

        dtPrivate = dsRowIn.Table()
        strSql = "insert into " & dtPrivate.TableName

        '   Create a record in data table and build a record in
        '   table with data from each control
        '   
        count = dtPrivate.Columns.Count
        For intI = 0 To count - 1
            strColName = strColName & dtPrivate.Columns(intI).ColumnName & ","
            strValues = strValues & GetSqlValueFromDataType(dtPrivate.Columns(intI), dsRowIn.Item(intI)) & ","
        Next
        strColName = strColName.TrimEnd(Char.Parse(",")) 'rm the last comma
        strValues = strValues.TrimEnd(Char.Parse(",")) 'rm the last comma
        strSql = strSql & " (" & strColName & ") "
        strSql = strSql & " values "
        strSql = strSql & " (" & strValues & ") "
        Return strSql

    End Function

    Public Function GetSqlValueFromDataType(ByVal dtIn As DataColumn, ByVal value As Object) As Object
        Dim strDataType As String = dtIn.DataType.Name

        Select Case strDataType
            Case "String", "Char", "Guid"
                Return "'" & Replace(Convert.ToString(value), "'", "''") & "'"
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
                    Return "'" & "1900-01-01" & "'"
                Else
                    Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
                End If
            Case Else
                If value Is DBNull.Value Then
                    Return 0
                Else
                    Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                End If
        End Select

    End Function

    'use dsRow to insert a record to DB, paras: dsRow, cnnt, dap ,strSql of insert
    Public Function InsertData(ByVal dsRowIn As Object) As Integer
        Dim intResult As Integer
        Dim strSql As String

        Try

            '   construct sql string by datacolumns
            '
            strSql = GetDataRowToInsertSql(dsRowIn)

            If Not IsNothing(strSql) Then
                intResult += ExecuteSQL(strSql)
            Else
                intResult = -1
            End If

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            intResult = -1
        End Try

        Return intResult

    End Function

    'use dsRow to insert a record to DB,rm a field, paras: dsRow, cnnt, dap ,strSql of insert ,strSeedField
    Public Function InsertData(ByVal dsRowIn As Object, ByVal strSeedField As String) As Integer
        Dim intResult As Integer
        Dim strSql As String

        Try

            '   construct sql string by datacolumns
            '
            strSql = GetDataRowToInsertSql(dsRowIn, strSeedField)

            If Not IsNothing(strSql) Then
                intResult += ExecuteSQL(strSql)
            Else
                intResult = -1
            End If

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            intResult = -1
        End Try

        Return intResult

    End Function

    'should give a string to for exec sql and table name is the first table name
    Public Function GetDataRowToInsertSql(ByVal dsRowIn As Object, _
                                        ByVal strSeedField As String) As String

        Dim dtPrivate As DataTable, intI, count As Integer
        Dim strColName As String = ""
        Dim strValues As String = ""
        Dim strSql As String

        dtPrivate = dsRowIn.Table()
        strSql = "insert into " & dtPrivate.TableName

        '   Create a record in data table and build a record in
        '   table with data from each control
        '   
        count = dtPrivate.Columns.Count
        For intI = 0 To count - 1
            'not the seed field will use
            If dtPrivate.Columns(intI).ColumnName <> strSeedField Then
                strColName = strColName & dtPrivate.Columns(intI).ColumnName & ","
                strValues = strValues & GetSqlValueFromDataType(dtPrivate.Columns(intI), dsRowIn.Item(intI)) & ","
            End If
        Next
        strColName = strColName.TrimEnd(Char.Parse(",")) 'rm the last comma
        strValues = strValues.TrimEnd(Char.Parse(",")) 'rm the last comma
        strSql = strSql & " (" & strColName & ") "
        strSql = strSql & " values "
        strSql = strSql & " (" & strValues & ") "
        Return strSql

    End Function

    'add a get key values
    Public Function GetKeyValues(ByVal strTableName As String, _
                                 ByVal strKeyName As String) As System.Array

        Dim dsSelect As New DataSet
        Dim arrPk As System.Array = Nothing
        Dim strSql As String
        Dim i As Integer

        'no db defined (will like User meta access )
        'YES there is something define in conMs 
        If cnnData.ConnectionString = "" Then Return Nothing

        'Build the select SQL statement
        strSql = "select " & strKeyName & " from " & strTableName

        'From our Adapter, we reference the Select Command
        '   (which in turn references our Connection object)
        dapData.SelectCommand.CommandText = strSql

        'Clear any rows from DataSet
        dsSelect.Clear()

        Try
            ' Open the connection
            If cnnData.State = ConnectionState.Closed Then
                cnnData.Open()
            Else
                'already open
            End If

            'Now tell our Adapter to run its embedded SelectCommand,
            '   and populate our dataset for us
            dapData.Fill(dsSelect, strTableName)
            If dsSelect.Tables(0).Rows.Count > 0 Then
                arrPk = Array.CreateInstance(GetType(String), dsSelect.Tables(0).Rows.Count)
                For i = 0 To dsSelect.Tables(0).Rows.Count - 1
                    arrPk(i) = CStr(dsSelect.Tables(0).Rows(i).Item(0))
                Next
            End If

        Catch ex As Exception

            clsTTrace.TraceError(ex)
            dsSelect = Nothing
            arrPk = Nothing

        Finally

            ' is a no-obligation API so no error will be thrown even if it is not open. 
            cnnData.Close()

        End Try

        Return arrPk

    End Function


#Region "about table and column info"

    'to fill a dataset from  ADO define (OLEDB Define), not meta db define
    Public Function GetTableColumnAdoDefine() As DataSet

        Dim dsRef As New DataSet
        Dim dtColumn As DataTable
        Dim i As Integer
        Dim nrNew As DataRow

        Try
            dtColumn = GetSchemaTableColumn()

            If Not IsNothing(dtColumn) Then

                'Add the metadata to the set
                dsRef.Tables.Add("mycolumns")
                dsRef.Tables("mycolumns").Columns.Add("tblname")
                dsRef.Tables("mycolumns").Columns.Add("colname")
                dsRef.Tables("mycolumns").Columns.Add("typename")
                dsRef.Tables("mycolumns").Columns.Add("typelen")
                dsRef.Tables("mycolumns").Columns.Add("typeprec")
                dsRef.Tables("mycolumns").Columns.Add("typescale")

                'Iterate through the columns and add it to the ADO schema
                For i = 0 To dtColumn.Rows.Count - 1
                    'Note: 
                    '   need to create a new object of DataRow, because dtColumn.row changes all time when 
                    '   a row changes, so datarow object do not used to added into any datatable
                    '   and must use newrow to do this using datatable.newrow
                    nrNew = dsRef.Tables(0).NewRow

                    'Store the information into the datarow
                    nrNew.Item("tblname") = dtColumn.Rows(i).Item("TABLE_NAME")
                    nrNew.Item("colname") = dtColumn.Rows(i).Item("COLUMN_NAME")

                    nrNew.Item("typename") = GetDataTypeValue2Ado(dtColumn.Rows(i).Item("DATA_TYPE"))
                    nrNew.Item("typelen") = GetDataTypeAdoDataLen(GetDataTypeValue2Ado(dtColumn.Rows(i).Item("DATA_TYPE")), _
                                                                  dtColumn.Rows(i).Item("CHARACTER_MAXIMUM_LENGTH"), _
                                                                  dtColumn.Rows(i).Item("CHARACTER_OCTET_LENGTH"), _
                                                                  dtColumn.Rows(i).Item("NUMERIC_PRECISION"), _
                                                                  dtColumn.Rows(i).Item("NUMERIC_SCALE"))

                    nrNew.Item("typeprec") = dtColumn.Rows(i).Item("NUMERIC_PRECISION")
                    nrNew.Item("typescale") = dtColumn.Rows(i).Item("NUMERIC_SCALE")

                    'Add the data record to the dataset
                    dsRef.Tables(0).Rows.Add(nrNew)
                Next

            End If

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            dsRef = Nothing

        Finally
        End Try

        'Return the facts to the caller
        Return dsRef

    End Function

    Public Function IsExistTableColumn(ByVal strTable As String, _
                                       ByVal strColumn As String) As Boolean
        'columns( table_catelog,_
        '         table_schema, _
        '         table_name, _
        '         column_name, _
        '         column_guid, _
        '         column_propid, _
        '         ordinal_position, _
        '         column_hasdefault, _
        '         column_default, _
        '         column_flags, _
        '         is_nullable, _
        '         data_type, _
        '         character_maximum_length, _
        '         character_octet_length, _
        '         numeric_precision, _
        '         numeric_scale)

        Dim dtColumnDefine As DataTable
        Dim dr As DataRow

        If cnnData.ConnectionString = "" Then Return False

        Try

            If cnnData.State <> ConnectionState.Open Then
                cnnData.Open()
            End If

            dtColumnDefine = cnnData.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, _
                                                         New Object() {Nothing, Nothing, strTable, Nothing})

            For Each dr In dtColumnDefine.Rows
                If CStr(dr(3)).ToUpper.Equals(strColumn.ToUpper) Then
                    Return True
                End If
            Next

        Catch ex As Exception
            clsTTrace.TraceError(ex)
        Finally
            cnnData.Close()
        End Try

        Return False

    End Function

    Public Function IsExistMdbTable(ByVal strTableName As String) As Boolean

        Dim dtTable As New DataTable
        Dim dr As DataRow

        IsExistMdbTable = False

        Try
            dtTable = GetSchemaTable()
            For Each dr In dtTable.Rows
                If dr.Item("TABLE_NAME") = strTableName Then
                    IsExistMdbTable = True
                End If
            Next

        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try

        Return IsExistMdbTable

    End Function

    Public Function IsExistMdbView(ByVal strTableName As String) As Boolean

        Dim dtTable As New DataTable
        Dim dr As DataRow

        IsExistMdbView = False

        Try
            dtTable = GetSchemaView()
            For Each dr In dtTable.Rows
                If dr.Item("TABLE_NAME") = strTableName Then
                    IsExistMdbView = True
                End If
            Next

        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try

        Return IsExistMdbView

    End Function

    Public Function CreateTableByTableName(ByVal strTable As String) As Integer

        Dim strSQL As String
        Dim strReturn As String = 0
        Dim bExistTable As Boolean

        Try
            bExistTable = False

            'first test it there existed
            bExistTable = IsExistMdbTable(strTable)

            If bExistTable = False Then

                'create a table
                strSQL = "CREATE TABLE " & strTable & "(CZID char(24) null)"
                strReturn = ExecuteSQL(strSQL)
                'create table no choice and also exist all of the column
                'i.e,created by manual
            Else
                strReturn = 1
            End If

        Catch ex As Exception

            clsTTrace.TraceError(ex)
            strReturn = -1

        End Try

        Return strReturn

    End Function

    Public Function CreateTableColumnsByDefine(ByVal rltIn As stTableDefine) As Integer
        '"alter table @@TABLE @@OPT @@COLUMN @@TYPE (@@PREC,@@SCALE)"
        ' 1. table define using dsIn to the dataset
        ' 2. construct an alter table string
        '    how to do if is existed, using db select to witch one is do not contained in the alter table
        '    if exist the table's column already, use alter table Alter Column
        '    else if the table's column is first created then use alter table Add
        ' 3. execute the alter

        'convert stTableDefine TO SQL for MDB access define, must like as

        '"alter table @@TABLE @@OPT @@COLUMN @@TYPE null"

        Dim strCmd As String = "alter table @@TABLE @@OPT @@COLUMN @@TYPE null"

        strCmd = strCmd.Replace("@@TABLE", rltIn.strTableName)
        strCmd = strCmd.Replace("@@COLUMN", rltIn.strFieldName)

        Dim strNewCmd As String
        Dim strAlterCmd As String
        Dim strTmp As String

        strTmp = GetDataTypeAdo2Access(rltIn.strTypeName)
        Select Case rltIn.strTypeName
            Case "advarchar", "adnvarchar", "advarwchar"
                strCmd = strCmd.Replace("@@TYPE", strTmp & "(" & rltIn.strTypeLen & ")")
            Case "addecimal"
                strCmd = strCmd.Replace("@@TYPE", strTmp & "(" & rltIn.strTypePrec & "," & rltIn.strTypeScale & ")")
            Case Else
                strCmd = strCmd.Replace("@@TYPE", strTmp)
        End Select

        'add a column of the table

        'alter table test add  Column_1 decimal(13,3) null

        strNewCmd = strCmd.Replace("@@OPT", "add")

        'alter a column of the table

        'alter table test alter column Column_1 decimal(13,3) null
        strAlterCmd = strCmd.Replace("@@OPT", "alter column")

        'now the issue is to select use 

        If Not IsExistTableColumn(rltIn.strTableName, rltIn.strFieldName) Then
            'add a column to table
            strCmd = strNewCmd
        Else
            'alter a column to table
            strCmd = strAlterCmd
        End If

        Return ExecuteSQL(strCmd)

    End Function

    Public Function GetSqlBySql2Access(ByVal strSql As String) As String

        GetSqlBySql2Access = strSql

        GetSqlBySql2Access = GetSqlBySql2Access.ToLower

        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[dbo].", "")
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("dbo.", "")

        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[nvarchar]", "varchar")
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("nvarchar", "varchar")
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[varchar]", "varchar")

        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[smalldatetime]", "datetime")
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("smalldatetime", "datetime")
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[datetime]", "datetime")

        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[numeric]", "decimal")
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("numeric", "decimal")
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[decimal]", "decimal")

        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[float]", "float")
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[real]", "real")

        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[tinyint]", "bit") '2=>1
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("tinyint", "bit") '2=>1
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[int]", "short") '4=>2

        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[smallmoney]", "money")
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[money]", "currency") '8=>8
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("[bit]", "bit")

        'mdb desnt support '1900-01-01'
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("'1900-01-01'", "#1900-01-01#")

        'be applied to between
        If GetSqlBySql2Access.Contains("between") Then
            GetSqlBySql2Access = System.Text.RegularExpressions.Regex.Replace(GetSqlBySql2Access, _
                "(between\s+)'([^']*)'(\s+and\s+)'([^']*)'", "$1#$2#$3#$4#")
        End If
        GetSqlBySql2Access = GetSqlBySql2Access.Replace("getdate()", "date()")

        GetSqlBySql2Access = GetSqlBySql2Access.Replace("truncate table ", "delete from ")

    End Function

#End Region

#Region "primiate functions"

    Private Function GetSchemaObject(ByVal strObject As String) As DataTable

        Dim dtSchema As New DataTable

        Try

            If cnnData.State <> ConnectionState.Open Then
                cnnData.Open()
            End If

            dtSchema = cnnData.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, _
                                New Object() {Nothing, Nothing, Nothing, strObject})

        Catch ex As Exception
            clsTTrace.TraceError(ex)

        Finally
            If cnnData.State <> ConnectionState.Closed Then
                cnnData.Close()
            End If


        End Try

        Return dtSchema

    End Function

    Private Function GetSchemaTable() As DataTable

        Dim dtSchema As DataTable

        dtSchema = GetSchemaObject("TABLE")

        Return dtSchema

    End Function

    Private Function GetSchemaView() As DataTable

        Dim dtSchema As DataTable

        dtSchema = GetSchemaObject("VIEW")

        Return dtSchema

    End Function

    Private Function GetSchemaTableColumn() As DataTable

        Dim dtSchema As New DataTable

        Try

            If cnnData.State <> ConnectionState.Open Then
                cnnData.Open()
            End If

            'strTable all table has been retrive
            'Retrieve the schema of the columns
            dtSchema = cnnData.GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Columns, _
                                New Object() {Nothing, Nothing, Nothing, Nothing})

            Return dtSchema
        Catch ex As Exception
            clsTTrace.TraceError(ex)

        Finally
            If cnnData.State <> ConnectionState.Closed Then
                cnnData.Close()
            End If

        End Try

        Return dtSchema

    End Function

#End Region

#End Region

End Class
