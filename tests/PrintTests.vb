Imports System.IO
Imports Xunit

Public Class PrintTests
    ''' <summary>
    ''' Folder whose new *.pdf files are read as the output of each print call. HOME must be set,
    ''' since Path.Combine throws on a null part.
    ''' </summary>
    Private Shared ReadOnly PdfDir As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    Private Shared Function Pdfs() As String()
        ' A missing folder gives an empty list, so the before/after difference still works until
        ' the first PDF appears.
        Return If(Directory.Exists(PdfDir), Directory.GetFiles(PdfDir, "*.pdf"), New String() {})
    End Function

    ''' <summary>Waits, at most a minute, for a PDF that was not in before, and returns its text.</summary>
    Private Shared Function NewPdfText(ByVal before As String()) As String
        ' 120 rounds of 500 ms make the one-minute limit.
        For i As Integer = 1 To 120
            Threading.Thread.Sleep(500)
            Dim strPdf As String = Pdfs().Except(before).FirstOrDefault()
            If strPdf IsNot Nothing Then
                ' The second pause gives the new file time to be written in full before pdftotext
                ' opens it.
                Threading.Thread.Sleep(500)
                ' -layout keeps the line layout, and the trailing "-" sends the text to standard
                ' output. The quotes keep a path with spaces as one argument.
                Dim p As Process = Process.Start(New ProcessStartInfo("pdftotext", "-layout """ & strPdf & """ -") With {
                    .UseShellExecute = False, .RedirectStandardOutput = True})
                ' All output is read before WaitForExit, so a full pipe cannot block the child.
                Dim strOut As String = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Return String.Join(vbLf, strOut.Split({vbLf, vbFormFeed}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()))
            End If
        Next
        ' A fixed text makes a timeout fail the assert with a readable value.
        Return "(no new PDF)"
    End Function

    <Fact>
    Public Sub PrintsAReceiptAndAStringBuilder()
        ' Each snapshot is taken just before its print, so only the file that print adds is read.
        Dim before As String() = Pdfs()
        Call New clsTPosPrint().PrintString("小票 receipt line 1" & vbCrLf & "total 12.50", "LPT1")
        Assert.Equal("小票 receipt line 1" & vbLf & "total 12.50", NewPdfText(before))

        before = Pdfs()
        Call New clsTPosPrint().PrintStrings(New Text.StringBuilder("ABC receipt"), "LPT1")
        Assert.Equal("ABC receipt", NewPdfText(before))
    End Sub
End Class
