Imports System.Drawing
Imports Xunit

''' <summary>
''' Each fact draws into an in-memory bitmap and reads pixels back, so expected bars are written as
''' strings of "1" for a dark column and "0" for a light one.
''' </summary>
Public Class BarCodeTests
    ''' <summary>Draws with clsTBarCode and returns, for x = 0 to 79, whether row 10 is dark.</summary>
    Private Shared Function Bars(ByVal strCode As String, ByVal mode As BarCodeMode) As String
        Dim bc As New clsTBarCode
        bc.SetBarCodePara(strCode, 40, 120, mode)
        Using bmp As New Bitmap(120, 40), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            bc.PrintBarCode(g, mode)
            ' A pixel counts as dark when its brightness is under 0.5; with the bitmap cleared to
            ' white first, only what the drawing put there can be dark. Columns 0 to 79 give an
            ' 80-character string that the facts compare by prefix.
            Return String.Concat(Enumerable.Range(0, 80).Select(Function(x) If(bmp.GetPixel(x, 10).GetBrightness() < 0.5, "1", "0")))
        End Using
    End Function

    ''' <summary>
    ''' One pixel per module: the UPC string is four quiet-zone pixels, the three-module guard and
    ''' two seven-module digits, 21 characters in all. The Code 39 input "a1-" is expected to draw
    ''' as upper-case "A".
    ''' </summary>
    <Fact>
    Public Sub DrawsUpcAndCode39BarsWhereThePatternsSay()
        ' Quiet zone, start bars 101, then digits 6 and 9 from the left-hand table.
        Assert.StartsWith("0000" & "101" & "0101111" & "0001011", Bars("690123456789", BarCodeMode.bcmUpc))
        ' Start character "*", then "A", "1" and "-".
        Assert.StartsWith("0000" & "1000101110111010" & "1110101000101110" & "1110100010101110" & "1000101011",
                          Bars("a1-", BarCodeMode.bcmCode39))
    End Sub

    <Fact>
    Public Sub PrintsTheCodeTextUnderTheBars()
        Dim bc As New clsTBarCode
        bc.SetBarCodePara("690123456789", 40, 120, BarCodeMode.bcmUpc)
        Using bmp As New Bitmap(120, 40), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Black)
            ' Clearing to black first lets the checks tell the white boxes apart from what lies
            ' outside them.
            bc.PrintUpcText(g, "690123456789")
            ' The two digit groups stand on white boxes, with text drawn into them.
            Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(51, 20).ToArgb())
            Assert.Equal(Color.White.ToArgb(), bmp.GetPixel(95, 26).ToArgb())
            ' Dark text must show somewhere in columns 8 to 48 of row 22, inside the first group's
            ' box.
            Assert.Contains(Enumerable.Range(8, 41), Function(x) bmp.GetPixel(x, 22).GetBrightness() < 0.5)
            g.Clear(Color.White)
            bc.PrintC39Text(g, "AB")
            ' Redrawn on white, the Code 39 text "AB" must leave at least one dark pixel in
            ' columns 4 to 33 and rows 22 to 33.
            Assert.Contains(Enumerable.Range(4, 30), Function(x) Enumerable.Range(22, 12).Any(Function(y) bmp.GetPixel(x, y).GetBrightness() < 0.5))
        End Using
    End Sub

    <Fact>
    Public Sub CompanyCodeFromChineseEan()
        Dim bc As New clsTBarCode
        ' A 690 prefix yields a seven-digit company code and a 693 prefix an eight-digit one.
        Assert.Equal("6901234", bc.GetCoCodeFromBarCode("6901234567892"))
        Assert.Equal("69312345", bc.GetCoCodeFromBarCode("6931234567890"))
        ' Another prefix, here 490, and an input too short to hold a code both give an empty
        ' string.
        Assert.Equal("", bc.GetCoCodeFromBarCode("4901234567894"))
        Assert.Equal("", bc.GetCoCodeFromBarCode("690"))
    End Sub
End Class
