Imports System.IO
Imports Xunit

Public Class XmlTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so an sXmlPath set in one test does not reach
    ''' another.
    ''' </summary>
    Private ReadOnly xml As New clsTXml

    <Fact>
    Public Sub SavesDataSetsAsXmlFiles()
        ' sXmlPath must end with a separator, because file names are appended to it.
        xml.sXmlPath = NewDir() & Path.DirectorySeparatorChar
        Dim ds As New DataSet("wl")
        ds.Tables.Add("zt").Columns.Add("name")
        ds.Tables(0).Rows.Add("在途")
        ' An empty string means success, and a non-empty one carries the error.
        Assert.Equal("", xml.SaveDsWLZTXml(ds))
        Dim back As New DataSet
        ' SaveDsWLZTXml writes the fixed name XmlDocWLZT.xml under sXmlPath.
        back.ReadXml(Path.Combine(xml.sXmlPath, "XmlDocWLZT.xml"))
        Assert.Equal("在途", back.Tables("zt").Rows(0)(0))
        ' A first byte of 0xFF is the start of the UTF-16 little-endian byte order mark, FF FE.
        Assert.Equal(&HFF, File.ReadAllBytes(Path.Combine(xml.sXmlPath, "XmlDocWLZT.xml"))(0))
        xml.SaveDataSetXml(ds, "a.xml")
        Assert.True(File.Exists(Path.Combine(xml.sXmlPath, "a.xml")))
        ' A folder that does not exist makes SaveDsXml return an error text rather than throw.
        xml.sXmlPath = Path.Combine(xml.sXmlPath, "missing") & Path.DirectorySeparatorChar
        Assert.NotEqual("", xml.SaveDsXml(ds, "b.xml"))
    End Sub

    <Fact>
    Public Sub TransformsWithXsl()
        Dim strDir As String = NewDir() & Path.DirectorySeparatorChar
        Put(strDir, "in.xml", "<r><i>a</i><i>b</i></r>")
        ' The text output writes each i value followed by ";", which gives "a;b;".
        Put(strDir, "t.xsl", "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:output method=""text""/>" &
            "<xsl:template match=""/""><xsl:for-each select=""r/i""><xsl:value-of select="".""/>;</xsl:for-each></xsl:template></xsl:stylesheet>")
        ' The folder is followed by three names relative to it: input, stylesheet and output.
        Assert.Equal("", xml.SetTranformXml(strDir, "in.xml", "t.xsl", "out.txt"))
        Assert.Equal("a;b;", File.ReadAllText(strDir & "out.txt"))
        Put(strDir, "bad.xml", "<r>")
        ' The unclosed root makes the transform report an error.
        Assert.NotEqual("", xml.SetTranformXml(strDir, "bad.xml", "t.xsl", "out2.txt"))
    End Sub

    <Fact>
    Public Sub ReadsNodes()
        Dim strDir As String = NewDir()
        Dim f As String = Put(strDir, "cfg.xml", "<cfg><Db><Server>127.0.0.1</Server></Db><Item>1</Item><Item><Sub>2</Sub></Item></cfg>")
        ' ReadNode takes the file, the parent node and the child node, and returns the child's
        ' text.
        Assert.Equal("127.0.0.1", xml.ReadNode(f, "Db", "Server"))
        ' The fourth argument is returned when the node is missing, and also when the file is not
        ' well-formed.
        Assert.Equal("def", xml.ReadNode(f, "Db", "User", "def"))
        Assert.Equal("def", xml.ReadNode(Put(strDir, "bad.xml", "<cfg>"), "Db", "Server", "def"))
        Assert.Equal(2, xml.GetNodeList(f, "cfg", "Item").Count)
        Dim doc As New Xml.XmlDocument
        ' Given the caller's XmlDocument, the path cfg/Item/Sub finds "2" under the second Item.
        Assert.Equal("2", xml.GetNodeList(f, doc, "cfg", "Item", "Sub")(0).InnerText)
        ' The nodes belong to the document passed in, so the file was loaded into it.
        Assert.Same(doc, xml.GetNodeList(f, doc, "cfg")(0).OwnerDocument)
        ' A missing file gives Nothing.
        Assert.Null(xml.GetNodeList(Path.Combine(strDir, "none.xml"), "cfg"))
    End Sub
End Class
