Option Strict Off
Imports System.Data.Odbc

Public Class clsTOdbc
    Private cmdExeProc As OdbcCommand
    Private cmdSelect As OdbcCommand
    Private cmdInsert As OdbcCommand
    Private cmdUpdate As OdbcCommand
    Private cmdDelete As OdbcCommand
    Public dapData As OdbcDataAdapter
    ''' <summary>
    ''' cnnData is shared by all five commands built in New. Each method that opens it closes it
    ''' again in a Finally block.
    ''' </summary>
    Public cnnData As OdbcConnection
    Public TempPath As String
    Public SavePath As String

    Public Sub New()
        'default tempPath to temp dir
        cnnData = New OdbcConnection()
        dapData = New OdbcDataAdapter
        cmdDelete = New OdbcCommand
        cmdInsert = New OdbcCommand
        cmdSelect = New OdbcCommand
        cmdUpdate = New OdbcCommand
        cmdExeProc = New OdbcCommand()

        ' The adapter's commands are the private command objects themselves, so text set on
        ' cmdInsert by ExecuteSQL also becomes dapData.InsertCommand's text.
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
    End Sub

    Public Sub ConnToODBC(ByVal strDSN As String, ByVal strUserID As String, ByVal strDataBase As String)
        Dim strConnection As String
        ' The DSN, user and database are each written into several keys of one string, including a
        ' nested Extended Properties value in single quotes. No password is passed, and
        ' Trusted_Connection=Yes sits inside that nested value.
        strConnection = "DSN=" + strDSN + ";Provider=MSDASQL.1;Persist Security Info=False;User ID=" + strUserID + ";Data Source=" + _
            strDSN + ";Extended Properties='DSN=" + strDSN + ";UID=" + strUserID + ";DATABASE=" + strDataBase + _
            ";APP=YDAPP;WSID=SRV;Network=YDNET;Trusted_Connection=Yes';Initial Catalog=" + strDataBase
        cnnData.ConnectionString = strConnection
    End Sub

    Public Function GetDataSet(ByVal strSQL As String, ByVal strTable As String) As DataSet
        Dim dsIn As New DataSet

        ' Returns Nothing when no connection string is set or when the query fails. Errors are
        ' traced, and the connection is closed in Finally either way.
        If cnnData.ConnectionString = "" Then Return Nothing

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

        ' Nothing becomes 0 for an Integer, so a missing connection string reads as zero rows,
        ' while -1 marks a failed statement.
        If (cnnData.ConnectionString = "") Then Return Nothing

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
    ''' Appends " where " and strWhere to the caller's adapter text for this call only, then
    ''' restores the original in Finally so repeated calls do not stack clauses. Our connection
    ''' string replaces cnnIn's only when one is set.
    ''' </summary>
    Public Function GetDs(ByVal cnnIn As OdbcConnection, ByVal dapIn As OdbcDataAdapter, ByVal dsIn As Object, Optional ByVal strWhere As String = "") As Object
        If cnnData.ConnectionString <> "" Then
            cnnIn.ConnectionString = cnnData.ConnectionString
        End If
        Dim SelectbkCommandText As String
        SelectbkCommandText = dapIn.SelectCommand.CommandText
        If strWhere <> "" Then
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
            dapIn.SelectCommand.CommandText = SelectbkCommandText
            cnnIn.Close()
        End Try
    End Function

    Public Function UpdateDs(ByVal cnnIn As OdbcConnection, ByVal dapIn As OdbcDataAdapter, ByVal dsIn As Object) As Object
        ' The connection string is copied even when empty. A Nothing dsIn returns Nothing without
        ' opening the connection.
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
        Dim strTemp As String

        ' Substring throws for input shorter than three characters, and nothing here catches it.
        sTypeNum = sTypeNum.Substring(0, 3)

        ' The result is the three-character prefix followed by a 15-digit local timestamp down to
        ' milliseconds in yyMMddHHmmssfff order. For example, ABCDE gives ABC plus those digits.
        strTemp = sTypeNum + DateTime.Now.ToString("yyMMddHHmmssfff")

        Return strTemp
    End Function

End Class
