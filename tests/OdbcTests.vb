Imports System.Data.Odbc
Imports System.IO
Imports Xunit

Public Class OdbcTests
    <Fact>
    Public Sub ReadsAndWritesThroughADsn()
        Dim strDir As String = NewDir()
        ' The ini file defines a DSN named pclass on the SQLite3 ODBC driver, its database in the
        ' test folder.
        Dim strIni As String = Put(strDir, "odbc.ini", "[pclass]" & vbLf & "Driver=SQLite3" & vbLf & "Database=" & Path.Combine(strDir, "shop.db") & vbLf)
        ' ODBCINI makes unixODBC's driver manager read DSNs from that file; the variable is set
        ' for the whole process.
        Environment.SetEnvironmentVariable("ODBCINI", strIni)
        Dim odbc As New clsTOdbc
        ' The DSN, a user name and the database path are passed in.
        odbc.ConnToODBC("pclass", "sa", Path.Combine(strDir, "shop.db"))
        odbc.ExecuteSQL("create table goods (id integer primary key, name varchar(20))")
        Assert.Equal(1, odbc.ExecuteSQL("insert into goods (id, name) values (1, 'tea')"))
        ' ExecuteSQL returns the rows affected, and -1 when the statement fails.
        Assert.Equal(-1, odbc.ExecuteSQL("insert into nowhere values (1)"))
        Assert.Equal("tea", odbc.GetDataSet("select name from goods", "goods").Tables("goods").Rows(0)(0))
        ' GetDataSet gives Nothing when the query fails.
        Assert.Null(odbc.GetDataSet("select * from nowhere", "x"))

        Dim cnn As New OdbcConnection
        Dim dap As New OdbcDataAdapter("select id, name from goods", cnn)
        ' The builder attaches to the adapter and supplies the insert and update commands that
        ' UpdateDs needs later; it is not used by name again.
        Dim builder As New OdbcCommandBuilder(dap)
        ' GetDs gets the filter "id = 1" and returns only the matching row.
        Dim ds As DataSet = odbc.GetDs(cnn, dap, New DataSet, "id = 1")
        Assert.Equal(1, ds.Tables(0).Rows.Count)
        ' A filter on a missing column makes GetDs return Nothing.
        Assert.Null(odbc.GetDs(cnn, dap, New DataSet, "nosuch = 1"))
        ' After both calls the adapter's select text is back to what it was, so the filter is not
        ' left in place.
        Assert.Equal("select id, name from goods", dap.SelectCommand.CommandText)
        ds.Tables(0).Rows(0)("name") = "milk"
        ds.Tables(0).Rows.Add(2, "rice")
        ' UpdateDs hands back the same DataSet after sending the changed and added rows.
        Assert.Same(ds, odbc.UpdateDs(cnn, dap, ds))
        Dim names = odbc.GetDataSet("select name from goods order by id", "g").Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r(0))
        Assert.Equal({"milk", "rice"}, names)
    End Sub

    <Fact>
    Public Sub GetCZIDIsPrefixAndTimeStamp()
        Dim strID As String = New clsTOdbc().GetCZID("XSDX")
        ' Unlike clsTComm, the id here is the three-character prefix and fifteen digits, with no
        ' counter.
        Assert.Matches("^XSD\d{15}$", strID)
        ' The six digits after the prefix are the date as yyMMdd.
        Assert.Equal(Now.ToString("yyMMdd"), strID.Substring(3, 6))
    End Sub
End Class
