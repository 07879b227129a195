Imports Xunit

Public Class DataTypeTests
    <Fact>
    Public Sub AdoCodesRoundTripAndMapToSqlServer()
        Dim d As New clsTData
        Assert.Equal("advarchar", d.GetDataTypeValue2Ado("200"))
        Assert.Equal("200", d.GetDataTypeAdo2Value("advarchar"))
        Assert.Equal("", d.GetDataTypeValue2Ado(" 20"))
        Assert.Equal("adnumeric", d.GetDataTypeMsSql2Ado("decimal"))
        Assert.Equal("decimal", d.GetDataTypeAdo2MsSql("adnumeric"))
        Assert.Equal("none", d.GetDataTypeAdo2MsSql("addecimal"))
        Assert.Equal("varchar", d.GetDataTypeAdo2MsSql("unknown"))
    End Sub
End Class
