Imports System.IO
Imports Xunit

Public Class BinaryTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each fact, so each fact works with its own
    ''' clsTBinary.
    ''' </summary>
    Private ReadOnly bin As New clsTBinary

    <Fact>
    Public Sub ObjectsAndDataSetsToBytesAndBack()
        Dim list As New ArrayList From {"a", 1, 2.5D}
        ' Elements are compared because the deserialized list is a new ArrayList, not the one
        ' passed in.
        Assert.Equal(list.ToArray(), CType(bin.Deserialize(bin.Serialize(list)), ArrayList).ToArray())
        Dim ds As New DataSet("shop")
        ds.Tables.Add("goods").Columns.Add("name")
        ds.Tables(0).Rows.Add("茶")
        ' The table name and the non-ASCII cell value must both survive the trip through bytes.
        Dim back As DataSet = bin.Bin2DataSet(bin.DataSet2Bin(ds))
        Assert.Equal("茶", back.Tables("goods").Rows(0)(0))
        ' Bytes that are not a serialized object give Nothing.
        Assert.Null(bin.Deserialize(New Byte() {1, 2, 3}))
    End Sub

    <Fact>
    Public Sub FixedWidthFileReadsBackWhatWasWritten()
        Dim ds As New DataSet
        Dim t As DataTable = ds.Tables.Add("t")
        t.Columns.Add("name", GetType(String))
        t.Columns.Add("qty", GetType(Integer))
        t.Columns.Add("price", GetType(Decimal))
        t.Columns.Add("day", GetType(DateTime))
        t.Columns.Add("weight", GetType(Double))
        t.Rows.Add("茶叶", 3, 2.5D, New DateTime(2024, 5, 6, 7, 8, 9), 0.25)
        t.Rows.Add("longer", -7, 4D, New DateTime(2001, 1, 2), 1.5)
        Dim fields As New Hashtable From {{0, "name"}, {1, "qty"}, {2, "price"}, {3, "day"}, {4, "weight"}}
        ' Keys of both tables are column positions; lens gives each field's width. The name
        ' field's four characters take eight bytes, so a row is 8+4+4+8+8 = 32 bytes and two rows
        ' make the 64 asserted below.
        Dim lens As New Hashtable From {{0, 4}, {1, 4}, {2, 4}, {3, 8}, {4, 8}}
        Dim f As String = Path.Combine(NewDir(), "t.bin")
        bin.GetDatasetToBinFile(f, ds, fields, lens)
        ' A string is written as two bytes a character.
        Assert.Equal(2 * 32, New FileInfo(f).Length)
        Dim back As DataSet = bin.GetBinFileToDataset(f, ds.Clone(), fields, lens)
        ' A short string is padded with spaces to four characters and a long one cut to four, as
        ' "longer" comes back as "long".
        Assert.Equal({"茶叶  ", 3, 2.5D, New DateTime(2024, 5, 6, 7, 8, 9), 0.25}, back.Tables(0).Rows(0).ItemArray)
        Assert.Equal({"long", -7, 4D, New DateTime(2001, 1, 2), 1.5}, back.Tables(0).Rows(1).ItemArray)
        ' Written again over the longer file, it holds only the new rows.
        t.Rows.RemoveAt(0)
        ' The second write has one row, so reading back finds one only if the file was cut to the
        ' new length rather than overwritten in place.
        bin.GetDatasetToBinFile(f, ds, fields, lens)
        Assert.Equal(1, bin.GetBinFileToDataset(f, ds.Clone(), fields, lens).Tables(0).Rows.Count)
    End Sub
End Class
