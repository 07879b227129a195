Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

''' <summary>clsTSql and clsTMdf against the SQL Server stand-in (stubs/TdsServer.vb).</summary>
Public Class SqlServerTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds this class anew for each test, so every test gets its own database file in a
    ''' new folder and starts from the same three rows.
    ''' </summary>
    Private ReadOnly server As New Stubs.TdsServer(Path.Combine(NewDir(), "shop.db"))
    Private ReadOnly sql As New clsTSql
    Private ReadOnly mdf As New clsTMdf

    Public Sub New()
        ' clsTSql takes host, database, user and password apart. clsTMdf takes one connection
        ' string. Both use the "host,port" form for the server.
        sql.ConnToSQLServer("127.0.0.1," & server.Port, "shop", "sa", "pw")
        mdf.ConnToSQLServer("server=127.0.0.1," & server.Port & ";database=shop;uid=sa;pwd=pw")
        sql.ExecuteSQL("create table goods (id integer primary key, name varchar(20), price float)")
        ' The third row has a null price, which later tests rely on.
        sql.ExecuteSQLs(New ArrayList From {"insert into goods values (1, 'tea', 2.5)", "insert into goods values (2, 'rice', 4)", "insert into goods values (3, 'salt', null)"})
    End Sub

    ''' <summary>
    ''' xUnit calls this after each test, which closes the server.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        server.Dispose()
    End Sub

    <Fact>
    Public Sub QueriesAndTopN()
        ' The loop variable is Object, so the calls are late-bound and both classes run the same
        ' asserts through members of the same names.
        For Each db As Object In {sql, mdf}
            ' The second argument names the table inside the returned set. The row mixes Integer,
            ' String and Double.
            Dim t As DataTable = db.GetDataSet("select id, name, price from goods order by id", "goods").Tables("goods")
            Assert.Equal({1, "tea", 2.5}, t.Rows(0).ItemArray)
            ' A null column comes back as DBNull.Value, not Nothing.
            Assert.Equal(DBNull.Value, t.Rows(2)("price"))
            ' With N = 2 and order by id, only tea and rice come back.
            Dim top As DataTable = db.GetTopNDataSet("select name from goods order by id", "g", 2).Tables(0)
            Assert.Equal({"tea", "rice"}, top.Rows.Cast(Of DataRow).Select(Function(r) r(0)))
            ' TOP goes into the outer select alone, and the statement keeps its case.
            Dim one As DataTable = db.GetTopNDataSet("select name as Item from goods where id in (select id from goods where name = 'rice')", "g", 1).Tables(0)
            Assert.Equal({"Item", "rice"}, {one.Columns(0).ColumnName, one.Rows(0)(0)})
            ' A query on a missing table gives Nothing instead of throwing.
            Assert.Null(db.GetDataSet("select * from nowhere", "x"))
        Next
    End Sub

    <Fact>
    Public Sub ExecutesStatementsAndBatches()
        For Each db As Object In {sql, mdf}
            ' ExecuteSQL returns the rows affected: one row for id 1, and -1 when the statement
            ' fails.
            Assert.Equal(1, db.ExecuteSQL("update goods set price = 3 where id = 1"))
            Assert.Equal(-1, db.ExecuteSQL("update nowhere set a = 1"))
            ' A failing statement is skipped; the others count.
            Assert.Equal(2, db.ExecuteSQLs(New ArrayList From {"delete from goods where id = 3", "bad sql", "insert into goods values (3, 'salt', 1)"}))
        Next
        ' An instance never connected returns 0, not the -1 of a failed statement.
        Assert.Equal(0, New clsTSql().ExecuteSQL("delete from goods"))
    End Sub

    <Fact>
    Public Sub KeepsTypesDatesAndChineseText()
        sql.ExecuteSQL("create table stock (id int primary key, name nvarchar(20), day datetime, cost decimal(10,2))")
        Dim t As New DataTable("stock")
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("name", GetType(String))
        t.Columns.Add("day", GetType(DateTime))
        t.Columns.Add("cost", GetType(Decimal))
        ' InsertData writes dates and numbers the same way under any culture.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' en-GB puts the day first and de-DE writes a decimal comma. A culture-bound insert
            ' would show up as wrong values when the rows are read back.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
            ' Rows.Add returns the new DataRow, whose table name "stock" is the target of
            ' InsertData.
            Assert.Equal(1, sql.InsertData(t.Rows.Add(1, "茶", New DateTime(2024, 7, 1), 12.5D)))
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Assert.Equal(1, mdf.InsertData(t.Rows.Add(2, "米", New DateTime(2024, 7, 2, 13, 5, 0), 3.25D)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' The N prefix makes the literal Unicode for the nvarchar column.
        Assert.Equal(1, sql.ExecuteSQL("insert into stock values (3, N'盐', '2024-07-03 08:00:00', 1)"))
        Dim back As DataTable = sql.GetDataSet("select * from stock order by id", "s").Tables(0)
        ' The column types survive the round trip as Integer, String, DateTime and Decimal.
        Assert.Equal({GetType(Integer), GetType(String), GetType(DateTime), GetType(Decimal)}, back.Columns.Cast(Of DataColumn).Select(Function(c) c.DataType))
        Assert.Equal({2, "米", New DateTime(2024, 7, 2, 13, 5, 0), 3.25D}, back.Rows(1).ItemArray)
        Assert.Equal({3, "盐", New DateTime(2024, 7, 3, 8, 0, 0), 1D}, back.Rows(2).ItemArray)
        ' 1 July written under en-GB stays 1 July, not 7 January.
        Assert.Equal(New DateTime(2024, 7, 1), back.Rows(0)("day"))
    End Sub

    <Fact>
    Public Sub RunsAStoredProcedure()
        ' Only tea (2.5) and rice (4) have prices, so two rows change and salt stays null.
        sql.ExecuteSQL("create procedure dearer as update goods set price = price + 1 where price is not null")
        Assert.Equal(2, sql.ExecuteProc("dearer"))
        ' 2.5 + 1 = 3.5.
        Assert.Equal(3.5, sql.GetDataSet("select price from goods where id = 1", "g").Tables(0).Rows(0)(0))
        ' A missing procedure gives -1.
        Assert.Equal(-1, sql.ExecuteProc("missing"))
    End Sub

    <Fact>
    Public Sub InsertsADataRowAndReadsKeys()
        Dim t As New DataTable("goods")
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("name", GetType(String))
        t.Columns.Add("price", GetType(Double))
        ' The apostrophe in O'Neil has to reach the database intact, as the read-back at the end
        ' checks.
        Assert.Equal(1, sql.InsertData(t.Rows.Add(10, "O'Neil", 1.5)))
        ' With "id" named as the key field, the row is stored under the next key, 11, although it
        ' carries the taken 10.
        Assert.Equal(1, mdf.InsertData(t.Rows.Add(10, "seeded", 2), "id"))
        ' Without a key field, the duplicate 10 fails and returns -1.
        Assert.Equal(-1, mdf.InsertData(t.Rows.Add(10, "again", 2)))
        For Each db As Object In {sql, mdf}
            ' Keys come back as strings in this order.
            Assert.Equal({"1", "2", "3", "10", "11"}, CType(db.GetKeyValues("goods", "id"), String()))
            Assert.Null(db.GetKeyValues("nowhere", "id"))
        Next
        Assert.Equal("O'Neil", sql.GetDataSet("select name from goods where id = 10", "g").Tables(0).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub FillsAndUpdatesThroughADataAdapter()
        For Each db As Object In {sql, mdf}
            ' The connection has no connection string, yet GetDs fills through it.
            Dim cnn As New SqlConnection
            Dim dap As New SqlDataAdapter("select id, name from goods", cnn)
            ' Each parameter is bound to a source column, so UpdateDs can write the added and
            ' changed rows.
            dap.InsertCommand = New SqlCommand("insert into goods (id, name) values (@id, @name)", cnn)
            dap.InsertCommand.Parameters.Add("@id", SqlDbType.Int, 0, "id")
            dap.InsertCommand.Parameters.Add("@name", SqlDbType.NVarChar, 20, "name")
            dap.UpdateCommand = New SqlCommand("update goods set name = @name where id = @id", cnn)
            dap.UpdateCommand.Parameters.Add("@name", SqlDbType.NVarChar, 20, "name")
            dap.UpdateCommand.Parameters.Add("@id", SqlDbType.Int, 0, "id")
            ' The fourth argument filters the select: "id < 3" keeps 2 of the 3 rows.
            Dim ds As DataSet = db.GetDs(cnn, dap, New DataSet, "id < 3")
            Assert.Equal(2, ds.Tables(0).Rows.Count)
            ' A failing fill leaves the adapter's select text as it was.
            Assert.Null(db.GetDs(cnn, dap, New DataSet, "nosuch = 1"))
            Assert.Null(db.GetTopNDs(cnn, dap, New DataSet, 1, "nosuch = 1"))
            Assert.Equal("select id, name from goods", dap.SelectCommand.CommandText)
            ds.Tables(0).Select("id = 2")(0)("name") = "米"
            ' Each loop pass adds its own id (20 or 21), because both passes write to the same
            ' table.
            ds.Tables(0).Rows.Add(If(db Is sql, 20, 21), Nothing)
            ' UpdateDs returns the very DataSet it was given.
            Assert.Same(ds, db.UpdateDs(cnn, dap, ds))
            Assert.Equal("米", sql.GetDataSet("select name from goods where id = 2", "g").Tables(0).Rows(0)(0))
            ' The filter "id > 2" matches several rows, and N = 1 keeps one. The select text is
            ' restored after a successful call too.
            Assert.Equal(1, db.GetTopNDs(cnn, dap, New DataSet, 1, "id > 2").Tables(0).Rows.Count)
            Assert.Equal("select id, name from goods", dap.SelectCommand.CommandText)
        Next
        ' The rows added by both loop passes are stored.
        Assert.Equal({"1", "2", "3", "20", "21"}, CType(sql.GetKeyValues("goods", "id"), String()))
        ' A caller's own connection, with no ConnToSQLServer.
        Dim own As New SqlConnection("server=127.0.0.1," & server.Port & ";database=shop;uid=sa;pwd=pw")
        ' The five rows are 1, 2, 3, 20 and 21.
        Assert.Equal(5, New clsTSql().GetDs(own, New SqlDataAdapter("select id from goods", own), New DataSet).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub UpdatesThroughACommandBuilderAdapter()
        sql.ExecuteSQL("create table stock (id int primary key, name nvarchar(20), day datetime, cost decimal(10,2))")
        sql.ExecuteSQLs(New ArrayList From {"insert into stock values (1, N'茶', '2024-07-01 00:00:00', 12.5)", "insert into stock values (2, N'米', '2024-07-02 00:00:00', 3)"})
        Dim cnn As New SqlConnection
        Dim dap As New SqlDataAdapter("select * from stock", cnn)
        ' The builder derives insert, update and delete commands from the select, using the id
        ' primary key, so none are written by hand.
        Dim builder As New SqlCommandBuilder(dap)
        Dim ds As DataSet = mdf.GetDs(cnn, dap, New DataSet)
        Dim t As DataTable = ds.Tables(0)
        t.Rows(0).ItemArray = {1, "红茶", New DateTime(2024, 8, 1, 9, 30, 0), 13.75D}
        ' Delete only marks the row, and UpdateDs removes it from the table.
        t.Rows(1).Delete()
        t.Rows.Add(3, "盐", New DateTime(2024, 9, 1), 0.5D)
        Assert.Same(ds, mdf.UpdateDs(cnn, dap, ds))
        Dim back As DataTable = sql.GetDataSet("select * from stock order by id", "s").Tables(0)
        ' Row 2 is deleted and row 3 is added, which leaves rows 1 and 3.
        Assert.Equal(2, back.Rows.Count)
        Assert.Equal({1, "红茶", New DateTime(2024, 8, 1, 9, 30, 0), 13.75D}, back.Rows(0).ItemArray)
        Assert.Equal({3, "盐", New DateTime(2024, 9, 1), 0.5D}, back.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub CreatesAndAltersTables()
        Assert.False(sql.IsExistTable("orders"))
        ' The new table already has a CZID column.
        Assert.Equal(1, sql.CreateTableByTableName("orders"))
        Assert.True(sql.IsExistTable("orders"))
        ' mdf sees the table made through sql, since both use the same database.
        Assert.True(mdf.IsExistTable("orders"))
        Assert.True(sql.IsExistTableColumn("orders", "CZID"))
        Assert.False(sql.IsExistTableColumn("orders", "qty"))
        ' "advarchar" with length 10 gives a text column, so '12' reads back as the string "12".
        Dim def As New clsTData.stTableDefine With {.strTableName = "orders", .strFieldName = "qty", .strTypeName = "advarchar", .strTypeLen = "10"}
        sql.CreateTableColumnsByDefine(def)
        Assert.True(sql.IsExistTableColumn("orders", "qty"))
        sql.ExecuteSQL("insert into orders (CZID, qty) values ('a', '12')")
        Assert.Equal("12", sql.GetDataSet("select qty from orders", "o").Tables(0).Rows(0)(0))
        ' Altering rebuilds the table with CreateTableByTableName's [char](24) column.
        def.strTypeName = "adinteger"
        sql.CreateTableColumnsByDefine(def)
        ' Assert.Equal(Of Object) compares boxed values, so the type must be Integer as well as
        ' the value 12: the data survives the rebuild.
        Assert.Equal(Of Object)(12, sql.GetDataSet("select qty from orders", "o").Tables(0).Rows(0)(0))
        ' An Access decimal column becomes a SQL Server decimal.
        sql.CreateTableColumnsByDefine(New clsTData.stTableDefine With {.strTableName = "orders", .strFieldName = "amt", .strTypeName = "addecimal", .strTypePrec = "10", .strTypeScale = "2"})
        Assert.Equal(GetType(Decimal), sql.GetDataSet("select amt from orders", "o").Tables(0).Columns(0).DataType)
        ' Calling it on an existing table still returns 1.
        Assert.Equal(1, sql.CreateTableByTableName("orders"))
    End Sub

    <Fact>
    Public Sub KeySetDifferenceAndIntersection()
        For Each db As Object In {sql, mdf}
            Dim a As DataSet = KeySet(1, 2, 3)
            Dim b As DataSet = KeySet(2, 3, 4)
            ' {1,2,3} ∩ {2,3,4} = {2,3}, and {1,2,3} minus {2,3,4} = {1}. Both work on DataSets
            ' alone.
            Assert.Equal({2, 3}, CType(db.InA_AndInB(a, b), DataSet).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0)))
            Assert.Equal({1}, CType(db.InA_NotInB(a, b), DataSet).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r(0)))
        Next
    End Sub

    ''' <summary>
    ''' id is the primary key with one row per key, so a repeated key would throw
    ''' ConstraintException on Rows.Add.
    ''' </summary>
    Private Shared Function KeySet(ParamArray keys As Integer()) As DataSet
        Dim ds As New DataSet
        Dim t As DataTable = ds.Tables.Add("k")
        t.PrimaryKey = {t.Columns.Add("id", GetType(Integer))}
        For Each k As Integer In keys
            t.Rows.Add(k)
        Next
        Return ds
    End Function
End Class
