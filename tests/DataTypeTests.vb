Imports Xunit

Public Class DataTypeTests
    Private ReadOnly d As New clsTData

    <Fact>
    Public Sub DataSetHasTablesAndRows()
        Dim ds As New DataSet
        ' Nothing and a DataSet with no tables are both false.
        Assert.False(d.IsNotNull(Nothing))
        Assert.False(d.IsNotNull(ds))
        ds.Tables.Add("empty")
        ds.Tables.Add("full").Rows.Add()
        Assert.True(d.IsNotNull(ds))
        ' clsTData looks at every table; the clsTMdf and clsTOleDbData copies at table 0 alone.
        Assert.True(d.IsNotRowNull(ds))
        ' IsNotRowCancel gives the same answer as IsNotRowNull on this set.
        Assert.True(d.IsNotRowCancel(ds))
        ' Table 0 here is "empty", so the copies that check only table 0 report no rows though
        ' "full" has one.
        Assert.False(New clsTMdf().IsNotRowNull(ds))
        Assert.False(WithoutOleDb(Of clsTOleDbData)().IsNotRowNull(ds))
        ds.Tables.Remove("full")
        ' With "full" gone no table has rows.
        Assert.False(d.IsNotRowNull(ds))
        Assert.False(d.IsNotRowCancel(Nothing))
        ' IsNotNull in clsTMdf needs only a table, with rows or without.
        Assert.True(New clsTMdf().IsNotNull(ds))
    End Sub

    <Fact>
    Public Sub MapsTypesBetweenAdoSqlServerOracleAndAccess()
        ' ADO type codes are looked up as exact strings: "200" maps to advarchar and back.
        Assert.Equal("advarchar", d.GetDataTypeValue2Ado("200"))
        Assert.Equal("200", d.GetDataTypeAdo2Value("advarchar"))
        ' A leading space makes the lookup miss and gives an empty string.
        Assert.Equal("", d.GetDataTypeValue2Ado(" 20"))
        Assert.Equal("adnumeric", d.GetDataTypeMsSql2Ado("decimal"))
        ' Both adnumeric and addecimal map to SQL Server decimal; an unknown ADO name falls back
        ' to varchar.
        Assert.Equal("decimal", d.GetDataTypeAdo2MsSql("adnumeric"))
        Assert.Equal("decimal", d.GetDataTypeAdo2MsSql("addecimal"))
        Assert.Equal("varchar", d.GetDataTypeAdo2MsSql("unknown"))
        Assert.Equal("adinteger", d.GetDataTypeOracle2Ado("int"))
        ' Multi-word Oracle names such as "long raw" are matched whole.
        Assert.Equal("adlongvarbinary", d.GetDataTypeOracle2Ado("long raw"))
        Assert.Equal("nvarchar2", d.GetDataTypeAdo2Oracle("advarwchar"))
        ' An ADO type with no Oracle match gives "none", while an empty name gives varchar.
        Assert.Equal("none", d.GetDataTypeAdo2Oracle("adbigint"))
        Assert.Equal("varchar", d.GetDataTypeAdo2Oracle(""))
        Assert.Equal("adinteger", d.GetDataTypeAccess2Ado("integer"))
        ' Access names with no ADO match give an empty string; the reverse direction falls back to
        ' text.
        Assert.Equal("", d.GetDataTypeAccess2Ado("blob"))
        Assert.Equal("memo", d.GetDataTypeAdo2Access("adlongvarwchar"))
        Assert.Equal("text", d.GetDataTypeAdo2Access("unknown"))
    End Sub

    <Fact>
    Public Sub PicksTheLengthByType()
        ' For the variable string types the second length argument is used when it holds a value
        ' and the third when it is DBNull: 50 here, 20 on the next line.
        Assert.Equal("50", d.GetDataTypeAdoDataLen("advarchar", DBNull.Value, 50, DBNull.Value, DBNull.Value))
        Assert.Equal("20", d.GetDataTypeAdoDataLen("advarwchar", 20, 40, DBNull.Value, DBNull.Value))
        ' Numeric types take the fourth argument, 18 here, not the scale 2.
        Assert.Equal("18", d.GetDataTypeAdoDataLen("adnumeric", DBNull.Value, DBNull.Value, 18, 2))
        ' adwchar with these values gives "0".
        Assert.Equal("0", d.GetDataTypeAdoDataLen("adwchar", DBNull.Value, 10, 5, 0))
        Assert.Equal("16", d.GetDataTypeAdoDataLen("advarbinary", 16, 16, DBNull.Value, DBNull.Value))
        ' An unknown type name gives an empty string whatever the lengths.
        Assert.Equal("", d.GetDataTypeAdoDataLen("adnothing", 1, 2, 3, 4))
    End Sub

    <Fact>
    Public Sub DataRowAsInsertSql()
        Dim t As New DataTable("goods")
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("name", GetType(String))
        t.Columns.Add("ok", GetType(Boolean))
        t.Columns.Add("off", GetType(Boolean))
        t.Columns.Add("day", GetType(DateTime))
        t.Columns.Add("qty", GetType(Integer))
        ' The row mixes a quote in the name, both booleans and DBNull in a date and an integer
        ' column.
        Dim r As DataRow = t.Rows.Add(7, "O'Neil", True, False, DBNull.Value, DBNull.Value)
        ' Expected text: booleans as 1 and 0, the quote doubled, a null date as '1900-01-01', a
        ' null number as 0, with two spaces round "values" and one at the end.
        Dim strAll As String = "insert into goods (id,name,ok,off,day,qty)  values  (7,'O''Neil',1,0,'1900-01-01',0) "
        Dim strNoSeed As String = "insert into goods (name,ok,off,day,qty)  values  ('O''Neil',1,0,'1900-01-01',0) "
        Dim mdb As clsTMdb = WithoutOleDb(Of clsTMdb)()
        Dim mdf As New clsTMdf
        Dim sql As New clsTSql
        ' The three data classes must build exactly the same statement.
        For Each strSql As String In {mdb.GetDataRowToInsertSql(r), mdf.GetDataRowToInsertSql(r), sql.GetDataRowToInsertSql(r)}
            Assert.Equal(strAll, strSql)
        Next
        ' The named column, here the integer id, is left out of both the column list and the value
        ' list.
        For Each strSql As String In {mdb.GetDataRowToInsertSql(r, "id"), mdf.GetDataRowToInsertSql(r, "id"), sql.GetDataRowToInsertSql(r, "id")}
            Assert.Equal(strNoSeed, strSql)
        Next
        Assert.Equal("'x'", sql.GetSqlValueFromDataType(t.Columns("name"), "x"))
        ' DBNull in a string column is written as two quotes.
        Assert.Equal("''", mdf.GetSqlValueFromDataType(t.Columns("name"), DBNull.Value))
        ' Dates and numbers are written the same way under any culture; GUIDs and characters are quoted.
        Dim v As New DataTable("v")
        For Each c As Type In {GetType(DateTime), GetType(Decimal), GetType(Guid), GetType(Char)}
            v.Columns.Add(c.Name, c)
        Next
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            ' The row is built under the German culture, whose decimal comma would turn 2.5 into
            ' 2,5 if formatting followed it.
            Dim rv As DataRow = v.Rows.Add(New DateTime(2024, 7, 1, 13, 5, 0), 2.5D, Guid.Empty, "A"c)
            For Each strSql As String In {mdb.GetDataRowToInsertSql(rv), mdf.GetDataRowToInsertSql(rv), sql.GetDataRowToInsertSql(rv)}
                ' Date as yyyy-MM-dd HH:mm:ss in quotes, decimal with a point, the GUID and the
                ' Char quoted.
                Assert.Equal("insert into v (DateTime,Decimal,Guid,Char)  values  ('2024-07-01 13:05:00',2.5,'" & Guid.Empty.ToString() & "','A') ", strSql)
            Next
        Finally
            ' The culture is restored in Finally so that later tests on this thread see the
            ' culture they started with.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub SqlServerSqlToAccessSql()
        Dim mdb As clsTMdb = WithoutOleDb(Of clsTMdb)()
        ' Worked: everything is lower-cased, the dbo schema and brackets dropped, nvarchar becomes
        ' varchar, int short, money currency, smalldatetime datetime and tinyint bit.
        Assert.Equal("create table goods (a varchar(10), b short, c currency, d datetime, e bit)",
                     mdb.GetSqlBySql2Access("CREATE TABLE [dbo].Goods (a [nvarchar](10), b [int], c [money], d [smalldatetime], e tinyint)"))
        ' Dates of a between become #…# literals and getdate() becomes date().
        Assert.Equal("select * from t where d between #2024-01-01# and #2024-02-01# and x<date()",
                     mdb.GetSqlBySql2Access("SELECT * FROM dbo.T WHERE d BETWEEN '2024-01-01' AND '2024-02-01' AND x<getdate()"))
        ' TRUNCATE TABLE becomes delete from, the where clause is kept, and its 1900-01-01 literal
        ' becomes #1900-01-01# while 'a' stays quoted.
        Assert.Equal("delete from t where d=#1900-01-01# and n='a'", mdb.GetSqlBySql2Access("TRUNCATE TABLE t where d='1900-01-01' and n='a'"))
        ' Only the dates of a between become date literals.
        Assert.Equal("select * from t where n='a' and d between #2024-01-01# and #2024-02-01#", mdb.GetSqlBySql2Access("select * from t where n='a' and d between '2024-01-01' and '2024-02-01'"))
    End Sub
End Class
