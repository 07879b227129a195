Imports System.Net
Imports Xunit

Public Class UrlDataTests
    ''' <summary>Serves one page on 127.0.0.1 for a single request and returns its address.</summary>
    Private Shared Function ServeOnce(ByVal strPage As String) As String
        ' Port 0 lets the system choose a free port. The probe is stopped so that HttpListener can
        ' bind the same port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim iPort As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener
        ' HttpListener requires a prefix ending in "/".
        listener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        listener.Start()
        ' The task answers exactly one request and then stops the listener. GetContext blocks
        ' until that request arrives.
        Threading.Tasks.Task.Run(Sub()
                                     Dim ctx As HttpListenerContext = listener.GetContext()
                                     Dim b As Byte() = Text.Encoding.UTF8.GetBytes(strPage)
                                     ctx.Response.ContentType = "text/html; charset=utf-8"
                                     ' The length is the UTF-8 byte count, not the character
                                     ' count, so the Chinese-free and multibyte pages alike are
                                     ' framed right.
                                     ctx.Response.ContentLength64 = b.Length
                                     ctx.Response.OutputStream.Write(b, 0, b.Length)
                                     ctx.Response.Close()
                                     listener.Stop()
                                 End Sub)
        ' The listener is already started here, so a request sent at once finds it listening.
        Return "http://127.0.0.1:" & iPort & "/"
    End Function

    Private Shared Function TwoColumns() As DataSet
        Dim ds As New DataSet
        ' The set starts with one "old" row in columns a and b. The results hold no such row, so
        ' GetUrlDataSet clears the rows before it fills them.
        ds.Tables.Add("t").Columns.Add("a")
        ds.Tables(0).Columns.Add("b")
        ds.Tables(0).Rows.Add("old", "row")
        Return ds
    End Function

    <Fact>
    Public Sub ReadsTheTableOfTheDivAfterTheStartText()
        ' A table right after "<div>", then text, then a second table; tags in either case.
        Dim strPage As String = "<html><body><div>menu</div><p>price list</p>" & vbLf &
            "<div><TABLE border=1><TR><TD>name</TD><td>price</td></TR><tr><td>SKU-AB12</td><td class=n>3.5</td></tr></TABLE>" &
            "<p>and the second list, below, with fruit</p><table><tr><td>Item</td><td>Cost</td></tr>" &
            "<tr><td>pear</td><td>4</td></tr><tr><td>fig</td><td>5</td></tr></table></div></body></html>"
        ' "price" first occurs in "<p>price list</p>". Both following tables are read, and each
        ' first (header) row is skipped, giving 3 data rows.
        Dim ds As DataSet = New clsTUrlData().GetUrlDataSet(ServeOnce(strPage), "price", TwoColumns())
        Assert.Equal(3, ds.Tables(0).Rows.Count)
        ' The class attribute on a td does not stop its cell from being read.
        Assert.Equal({"SKU-AB12", "3.5"}, ds.Tables(0).Rows(0).ItemArray)
        Assert.Equal({"pear", "4"}, ds.Tables(0).Rows(1).ItemArray)
        Assert.Equal({"fig", "5"}, ds.Tables(0).Rows(2).ItemArray)
        ' The last header row gives the caller's columns their captions.
        Assert.Equal({"Item", "Cost"}, {ds.Tables(0).Columns(0).Caption, ds.Tables(0).Columns(1).Caption})

        ' No table after the start text: the set comes back cleared.
        Dim empty As DataSet = New clsTUrlData().GetUrlDataSet(ServeOnce("<div><table><tr><td>x</td></tr></table></div> price <div>none</div>"), "price", TwoColumns())
        Assert.Equal(0, empty.Tables(0).Rows.Count)

        ' A last row without its closing tag ends the rows.
        Dim open As DataSet = New clsTUrlData().GetUrlDataSet(ServeOnce("price <div><table><tr><td>Item</td><td>Cost</td></tr><tr><td>pear</td><td>4</td></tr><tr><td>fig</td><td>5</td></table></div>"), "price", TwoColumns())
        Assert.Equal({"pear", "4"}, open.Tables(0).Rows(0).ItemArray)
    End Sub
End Class
