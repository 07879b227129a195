Imports System.IO
Imports System.Data.OleDb
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' Every query and command method shares cnnData and the adapter commands, so one instance runs one
''' operation at a time. Each method other than ExecuteSQLs calls Open unconditionally and closes in
''' Finally, so a connection a caller left open makes Open throw and the method return its failure
''' value.
''' </summary>
Public Class clsTOleDbData
    Dim cmdExeProc As New OleDbCommand
    Public dapData As New OleDbDataAdapter
    ''' <summary>
    ''' Only GetDataView uses this; it is cleared on each call, but its tables and their schema
    ''' survive from earlier calls.
    ''' </summary>
    Dim dsTemp As New DataSet
    Dim cmdSelect As New OleDbCommand
    Dim cmdInsert As New OleDbCommand
    Dim cmdUpdate As New OleDbCommand
    Dim cmdDelete As New OleDbCommand
    ''' <summary>
    ''' Public and shared by every command wired in New; methods treat an empty ConnectionString as
    ''' "not connected" and return early.
    ''' </summary>
    Public cnnData As New OleDbConnection

    ''' <summary>
    ''' Set in New to the system temp folder, which ends with a path separator, so SetDataXMLToFile
    ''' can append a file name directly.
    ''' </summary>
    Public TempPath As String
    Public SavePath As String
    Dim clsComm As clsTComm

    ''' <summary>
    ''' Binds the four commands to the adapter and to cnnData, so changing cnnData's
    ''' ConnectionString alone retargets all of them.
    ''' </summary>
    Sub New()
        dapData.DeleteCommand = cmdDelete
        dapData.InsertCommand = cmdInsert
        dapData.SelectCommand = cmdSelect
        dapData.UpdateCommand = cmdUpdate

        dapData.SelectCommand.Connection = cnnData
        dapData.InsertCommand.Connection = cnnData
        dapData.UpdateCommand.Connection = cnnData
        dapData.DeleteCommand.Connection = cnnData
        cmdExeProc.Connection = cnnData
        TempPath = IO.Path.GetTempPath
        clsComm = New clsTComm
    End Sub

    '连接数据库
    Public Sub ConnToData(ByVal strConn As String)
        cnnData.ConnectionString = strConn
    End Sub
    Public Sub ConnToAccess(ByVal strFilename As String, ByVal strUserId As String, ByVal strPassword As String)
        Dim strConnString As String

        ' Only Data Source is wrapped in single quotes; user id and password are appended as they
        ' are.
        strConnString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" & strFilename & "';User ID=" & strUserId & ";Password=" & strPassword
        cnnData.ConnectionString = strConnString
    End Sub

    Public Sub ConnToSQLServer(ByVal strServerName As String, ByVal strCatalog As String, ByVal strUserId As String, ByVal strPassword As String)
        Dim strConnString As String

        strConnString = "Provider=SQLOLEDB;Data Source='" & strServerName & "';User Id=" & strUserId & ";Password=" & strPassword & ";Initial Catalog=" & strCatalog & ";"
        cnnData.ConnectionString = strConnString

    End Sub

    Public Sub ConnToSybase(ByVal strServerName As String, ByVal strUserId As String, ByVal strPassword As String)
        Dim strConnString As String
        ' Uses the Driver, Srvr, Uid and Pwd keywords instead of a Provider keyword, with only the
        ' server name single-quoted.
        strConnString = "Driver={SYBASE SYSTEM 11};Srvr='" & strServerName & "';Uid=" & strUserId & ";Pwd=" & strPassword & ";"
        cnnData.ConnectionString = strConnString

    End Sub

    '返回DataView
    Public Function GetDataView(ByVal strSQL As String, ByVal strTable As String) As DataView
        Dim newView As New DataView

        ' Returns the same Nothing as a failed query, but without tracing anything.
        If cnnData.ConnectionString = "" Then Return Nothing

        dapData.SelectCommand.CommandText = strSQL
        ' Clear empties rows but keeps the tables; Fill then loads the rows into the table named
        ' strTable.
        dsTemp.Clear()
        Try
            cnnData.Open()
            dapData.Fill(dsTemp, strTable)
            ' Copy detaches the returned view from dsTemp, so the Clear in a later call does not
            ' empty a view already handed out.
            newView = New DataView(dsTemp.Tables(strTable).Copy)
            Return newView
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            newView = Nothing
            Return newView
        Finally
            ' Runs after the Return in Try as well, so the connection is closed on success and on
            ' failure.
            cnnData.Close()
        End Try
    End Function

    '返回DataSet
    Public Function GetDataSet(ByVal strSQL As String, ByVal strTable As String) As DataSet
        ' A fresh DataSet on each call, so the returned set belongs to the caller and the Clear
        ' below has nothing to remove.
        Dim newDataSet As New DataSet

        If cnnData.ConnectionString = "" Then Return Nothing

        dapData.SelectCommand.CommandText = strSQL
        newDataSet.Clear()
        Try
            cnnData.Open()
            dapData.Fill(newDataSet, strTable)

            Return newDataSet
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            newDataSet = Nothing
            Return newDataSet
        Finally
            cnnData.Close()
        End Try
    End Function

    '返回XML字符串
    Public Function GetDataXMLString(ByVal strSQL As String, ByVal strTable As String) As String
        Dim newDataSet As New DataSet
        Dim xmlstring As String

        If cnnData.ConnectionString = "" Then Return Nothing

        dapData.SelectCommand.CommandText = strSQL
        newDataSet.Clear()
        Try
            cnnData.Open()
            dapData.Fill(newDataSet, strTable)
            ' GetXml gives the data without an inline schema.
            xmlstring = newDataSet.GetXml
            Return xmlstring
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            newDataSet = Nothing
            Return Nothing
        Finally
            cnnData.Close()
        End Try
    End Function

    Public Function GetDsQXB(ByVal strWhere As String) As DataSet
        Dim strSQL As String
        ' strWhere is appended with no check, so an empty value leaves the SQL ending in "where";
        ' the query then fails and Nothing is returned, unlike GetDsCZY, which drops the clause.
        strSQL = " select * from 权限表 where " & strWhere
        Return GetDataSet(strSQL, "权限表")
    End Function

    ''' <summary>
    ''' Returns "" on success, the exception message on failure, and Nothing when no connection
    ''' string is set. No separator is added: strMapPath "C:\out\" and "a.xml" give "C:\out\a.xml",
    ''' so strMapPath must end with one.
    ''' </summary>
    Public Function SetDataXMLToFile(ByVal strSQL As String, ByVal strTable As String, ByVal strMapPath As String, ByVal strXmlFilename As String) As String
        Dim newDataSet As New DataSet
        Dim ErrString As String
        Dim filename As String
        If strMapPath <> "" Then
            filename = strMapPath & strXmlFilename
        Else
            filename = TempPath & strXmlFilename
        End If
        If cnnData.ConnectionString = "" Then Return Nothing

        dapData.SelectCommand.CommandText = strSQL
        newDataSet.Clear()
        Try
            cnnData.Open()
            dapData.Fill(newDataSet, strTable)
            newDataSet.WriteXml(filename)

            ErrString = ""
            Return ErrString
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            newDataSet = Nothing
            ErrString = ex.Message
            Return ErrString
        Finally
            cnnData.Close()
        End Try
    End Function

    '执行SQL语句，返回影响的记录数
    Public Function ExecuteSQL(ByVal strSQL As String) As Integer
        ' Exit Function leaves the default 0, so "no connection" returns 0 while a failure returns
        ' -1.
        If cnnData.ConnectionString = "" Then Exit Function

        ' The adapter's InsertCommand object serves as a general command, so this overwrites the
        ' text dapData would use for inserts in a later Update.
        cmdInsert.CommandText = strSQL
        Try
            cnnData.Open()
            ' ExecuteNonQuery returns affected rows for insert, update and delete, but -1 for
            ' other statements, so -1 here can mean either success or the failure branch.
            Return cmdInsert.ExecuteNonQuery
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        Finally
            cnnData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts the statements that succeed; a failing statement is traced and skipped, and earlier
    ''' ones are not undone. Three statements with the second failing return 2; an empty list
    ''' returns 0; an error outside the loop, such as Open failing, returns -1.
    ''' </summary>
    Public Function ExecuteSQLs(ByVal strSQLs As ArrayList) As Integer
        ExecuteSQLs = 0
        If cnnData.ConnectionString = "" Then Exit Function

        Dim strsql As String
        Try
            ' Unlike the other methods, this checks State first, so an already open connection is
            ' reused, and it is still closed in Finally.
            If cnnData.State = ConnectionState.Closed Then cnnData.Open()
            For Each strsql In strSQLs
                cmdInsert.CommandText = strsql
                Try
                    cmdInsert.ExecuteNonQuery()
                    ExecuteSQLs = ExecuteSQLs + 1
                Catch ex As Exception
                    clsTTrace.TraceError(ex)
                End Try
            Next
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            ExecuteSQLs = -1
            Exit Function
        Finally
            cnnData.Close()
        End Try
    End Function

    Public Function GetDsCZY(ByVal strWhere As String) As DataSet
        Dim strSQL As String
        ' An empty filter drops the where clause and returns the whole table.
        If strWhere = "" Then
            strSQL = "select * from 员工信息 "
        Else
            strSQL = "select * from 员工信息 where " & strWhere
        End If
        Return GetDataSet(strSQL, "员工信息")
    End Function
    ''' <summary>
    ''' Picks one of four queries from whether each argument is empty; strFieldList goes in
    ''' verbatim, as in "a,b".
    ''' </summary>
    Public Function GetDsRYXX(ByVal strWhere As String, ByVal strFieldList As String) As DataSet
        If strWhere = "" Then
            If strFieldList = "" Then
                Return GetDataSet("select * from 员工信息 ", "员工信息")
            Else
                Return GetDataSet("select " & strFieldList & " from 员工信息 ", "员工信息")
            End If
        Else
            If strFieldList = "" Then
                Return GetDataSet(" select * from 员工信息 where " & strWhere, "员工信息")
            Else
                Return GetDataSet("select " & strFieldList & " from 员工信息 where " & strWhere, "员工信息")
            End If
        End If
    End Function

    Public Function GetDsCSB(ByVal sTypeName As String) As DataSet
        Dim strSQL As String
        ' SqlQuote doubles apostrophes so the value stays inside the literal: it's becomes it''s.
        strSQL = " select CS_TypeName,CS_ParaName,CS_ParaCode,CS_Memo from 参数表 where CS_TypeName='" & SqlQuote(sTypeName) & "'"
        Return GetDataSet(strSQL, "参数表")
    End Function
    Public Function GetDsDMB(ByVal sTypeName As String) As DataSet
        Dim strSQL As String
        strSQL = " select * from 代码表 where 类型='" & SqlQuote(sTypeName) & "'"
        Return GetDataSet(strSQL, "代码表")
    End Function
    Public Function GetDsMenuCat(ByVal sXMMC As String, ByVal sCat1 As String, ByVal sCat2 As String) As DataSet
        'sCat1，sCat2分别是一级、二级 目录名,如果为空，代表获取的目录级别
        Dim strSQL As String
        ' The first empty argument decides the level listed: sXMMC empty lists 项目名称 values; only
        ' sCat1 empty lists CATTITLE1 for that 项目名称; sCat2 empty lists CATTITLE2; otherwise
        ' CATTITLE3.
        If sXMMC = "" Then
            strSQL = " select distinct 项目名称 from Sys_menu "
            Return GetDataSet(strSQL, "Sys_menu")
        End If
        If sCat1 = "" Then
            strSQL = " select distinct CATTITLE1 from Sys_menu where 项目名称='" & SqlQuote(sXMMC) & "'"
            Return GetDataSet(strSQL, "Sys_menu")
        End If
        If sCat2 = "" Then
            strSQL = " select distinct CATTITLE2 from Sys_menu where 项目名称='" & SqlQuote(sXMMC) & "' and CATTITLE1='" & SqlQuote(sCat1) & "'"
            Return GetDataSet(strSQL, "Sys_menu")
        Else
            strSQL = " select distinct CATTITLE3 from Sys_menu where 项目名称='" & SqlQuote(sXMMC) & "' and CATTITLE1='" & SqlQuote(sCat1) & "' and CATTITLE2='" & SqlQuote(sCat2) & "'"
            Return GetDataSet(strSQL, "Sys_menu")
        End If
    End Function

    Public Function GetDsMenuList(ByVal sXMMC As String, ByVal sCat1 As String, ByVal sCat2 As String, ByVal sCat3 As String) As DataSet
        'sCat1，sCat2，sCat3分别是一级、二级、三级目录名,如果为空，代表获取的目录级别
        Dim strSQL As String
        ' Always returns RESTITLE; each further non-empty argument, checked in order, adds one
        ' more filter, so sXMMC "X" with sCat1 "" lists every RESTITLE under X.
        If sXMMC = "" Then
            strSQL = " select distinct RESTITLE from Sys_menu "
            Return GetDataSet(strSQL, "Sys_menu")
        End If
        If sCat1 = "" Then
            strSQL = " select distinct RESTITLE from Sys_menu where 项目名称='" & SqlQuote(sXMMC) & "'"
            Return GetDataSet(strSQL, "Sys_menu")
        End If
        If sCat2 = "" Then
            strSQL = " select distinct RESTITLE from Sys_menu where 项目名称='" & SqlQuote(sXMMC) & "' and CATTITLE1='" & SqlQuote(sCat1) & "'"
            Return GetDataSet(strSQL, "Sys_menu")
        End If
        If sCat3 = "" Then
            strSQL = " select distinct RESTITLE from Sys_menu where 项目名称='" & SqlQuote(sXMMC) & "' and CATTITLE1='" & SqlQuote(sCat1) & "' and CATTITLE2='" & SqlQuote(sCat2) & "'"
            Return GetDataSet(strSQL, "Sys_menu")
        Else
            strSQL = " select distinct RESTITLE from Sys_menu where 项目名称='" & SqlQuote(sXMMC) & "' and CATTITLE1='" & SqlQuote(sCat1) & "' and CATTITLE2='" & SqlQuote(sCat2) & "' and CATTITLE3='" & SqlQuote(sCat3) & "'"
            Return GetDataSet(strSQL, "Sys_menu")
        End If

    End Function

    Private Shared Function SqlQuote(ByVal sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function


    ''' <summary>
    ''' Works on the caller's connection and adapter. cnnData's string is copied into cnnIn only
    ''' when it is set; otherwise cnnIn keeps its own. strWhere is appended to the adapter's
    ''' existing text, so that text must not already contain a where: "select * from T" plus "a=1"
    ''' runs "select * from T where a=1".
    ''' </summary>
    Public Function GetDs(ByVal cnnIn As OleDbConnection, ByVal dapIn As OleDbDataAdapter, ByVal dsIn As Object, Optional ByVal strWhere As String = "") As Object
        Dim strSelectCommand As String
        If cnnData.ConnectionString <> "" Then cnnIn.ConnectionString = cnnData.ConnectionString
        strSelectCommand = dapIn.SelectCommand.CommandText
        If strWhere <> "" Then dapIn.SelectCommand.CommandText = strSelectCommand & " where " & strWhere
        Try
            cnnIn.Open()
            dapIn.Fill(dsIn)
            Return dsIn
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        Finally
            ' Restoring the original text keeps repeated calls from stacking where clauses.
            dapIn.SelectCommand.CommandText = strSelectCommand
            cnnIn.Close()
        End Try
    End Function

    ''' <summary>
    ''' dsObject is late bound, so Tables(0) resolves at run time; it must already hold a table,
    ''' whose name picks the source table and the fill target.
    ''' </summary>
    Public Function GetDsObject(ByVal dsObject As Object, Optional ByVal strWhere As String = "") As Object

        dapData.SelectCommand.Connection = cnnData
        ' Lowercased and trimmed before matching, so "  SELECT a FROM b" counts as a full query
        ' and runs as given.
        If strWhere.ToLower.Trim Like "select*" Then
            dapData.SelectCommand.CommandText = strWhere
        ElseIf strWhere <> "" Then
            dapData.SelectCommand.CommandText = "select * from " + dsObject.Tables(0).TableName + " where " + strWhere
        Else
            dapData.SelectCommand.CommandText = "select * from " + dsObject.Tables(0).TableName
        End If

        Try
            cnnData.Open()
            dapData.Fill(dsObject, dsObject.Tables(0).TableName)
            Return dsObject
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        Finally
            cnnData.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fills as GetDs does, then serializes the whole dsIn with BinaryFormatter; any error in
    ''' filling or serializing returns Nothing.
    ''' </summary>
    Public Function GetBinaryDs(ByVal cnnIn As OleDbConnection, ByVal dapIn As OleDbDataAdapter, ByVal dsIn As Object, Optional ByVal strWhere As String = "") As Byte()
        Dim strSelectCommand As String
        If cnnData.ConnectionString <> "" Then cnnIn.ConnectionString = cnnData.ConnectionString
        strSelectCommand = dapIn.SelectCommand.CommandText
        If strWhere <> "" Then dapIn.SelectCommand.CommandText = strSelectCommand & " where " & strWhere
        Try
            cnnIn.Open()
            dapIn.Fill(dsIn)
            Dim ms As New System.IO.MemoryStream
            Dim bf As New BinaryFormatter
            bf.Serialize(ms, dsIn)
            Dim binaryds As Byte()
            binaryds = ms.ToArray
            Return binaryds
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        Finally
            dapIn.SelectCommand.CommandText = strSelectCommand
            cnnIn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetDs, this always copies cnnData's string, even an empty one. Update applies
    ''' inserts, updates and deletes through dapIn's own commands, chosen by row state.
    ''' </summary>
    Public Function UpdateDs(ByVal cnnIn As OleDbConnection, ByVal dapIn As OleDbDataAdapter, ByVal dsIn As Object) As Object

        cnnIn.ConnectionString = cnnData.ConnectionString

        ' A Nothing dataset returns Nothing without opening the connection.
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

    ''' <summary>
    ''' True for any non-Nothing set with at least one table, even if it has no rows.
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
    ''' Only the first table's row count is checked; rows in later tables are ignored.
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
