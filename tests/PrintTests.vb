Imports System.IO
Imports Xunit

Public Class PrintTests
    ''' <summary>Waits, at most a minute, for a PDF from the cups-pdf printer that holds strText.</summary>
    Private Shared Function PdfTextWith(ByVal strText As String) As String
        Dim strPdfDir As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")
        For i As Integer = 1 To 120
            If Directory.Exists(strPdfDir) Then
                For Each strPdf As String In Directory.GetFiles(strPdfDir, "*.pdf")
                    Dim p As Process = Process.Start(New ProcessStartInfo("pdftotext", "-layout """ & strPdf & """ -") With {
                        .UseShellExecute = False, .RedirectStandardOutput = True})
                    Dim strOut As String = p.StandardOutput.ReadToEnd()
                    p.WaitForExit()
                    If strOut.Contains(strText) Then Return strOut
                Next
            End If
            Threading.Thread.Sleep(500)
        Next
        Return "(no PDF with " & strText & ")"
    End Function

    <Fact>
    Public Sub PrintsAReceiptAndAStringBuilder()
        Dim strTag As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Call New clsTPosPrint().PrintString("小票 receipt " & strTag & vbCrLf & "total 12.50", "LPT1")
        Dim lines As String() = PdfTextWith(strTag).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).Where(Function(l) l <> "").ToArray()
        Assert.Equal({"小票 receipt " & strTag, "total 12.50"}, lines)

        Dim sb As New Text.StringBuilder("ABC receipt " & strTag & "b")
        Call New clsTPosPrint().PrintStrings(sb, "LPT1")
        Assert.Equal("ABC receipt " & strTag & "b", PdfTextWith(strTag & "b").Trim())
    End Sub
End Class
