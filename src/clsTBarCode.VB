Imports System.Drawing
Public Class clsTBarCode
    Private _code As String
    Private _height As Integer
    Private _width As Integer
    Private _mode As BarCodeMode
    Private LeftPatterns() As String = {"0001101", "0011001", "0010011", "0111101", "0100011", _
                               "0110001", "0101111", "0111011", "0110111", "0001011"}
    Private RightPatterns() As String = {"1110010", "1100110", "1101100", "1000010", "1011100", _
                               "1001110", "1010000", "1000100", "1001000", "1110100"}
    Public Sub New()
    End Sub
    Public Sub SetBarCodePara(ByVal strCode As String, _
                              ByVal iHeight As Integer, _
                              ByVal iWidth As Integer, _
                              ByVal mode As BarCodeMode)
        _code = strCode
        _height = iHeight
        _width = iWidth
        _mode = mode
    End Sub
    Public Sub PrintUpcText(ByVal graph As Graphics, ByVal code As String)
        graph.FillRectangle(Brushes.White, 8, 18, 41, 9)
        graph.FillRectangle(Brushes.White, 54, 18, 42, 9)
        Dim strCode As String = _code.Substring(0, 6) & Space(1) & _code.Substring(6, 6)
        graph.DrawString(strCode, New Font("Courier New", 8), Brushes.Black, 7, 17)
    End Sub
    Public Sub PrintC39Text(ByVal graph As Graphics, ByVal code As String)
        Dim strSpacedCode As String = String.Empty
        Dim n As Char
        For Each n In code
            strSpacedCode &= n.ToString & " "
        Next
        graph.DrawString(strSpacedCode, New Font("Courier New", 9), Brushes.Black, 4, 21)
    End Sub
    Public Sub PrintBarCode(ByVal graph As Graphics, ByVal mode As BarCodeMode)
        If mode = BarCodeMode.bcmUpc Then
            PrintUpc(graph)
        Else
            PrintCode39(graph)
        End If
    End Sub
    Private Sub PrintUpc(ByVal graph As Graphics)
        Dim strPattern As String
        Dim x As Integer
        Dim barHeight As Integer = _height - 7
        x = 4
        Dim y As Integer = 2
        Dim lowerpos As Integer = y + barHeight
        Dim code1 As String = _code.Substring(0, 6)
        Dim code2 As String = _code.Substring(6, 6)
        'Quiet area
        '---------------------------------------------------
        'Left 1st digit - not printed
        '---------------------------------------------------
        'Start bars
        graph.DrawLine(Pens.Black, x, y, x, lowerpos)
        x += 1

        x += 1
        graph.DrawLine(Pens.Black, x, y, x, lowerpos)
        '---------------------------------------------------
        'Left side
        '---------------------------------------------------
        '6 characters: 1000 bar width units (6*166)
        '1 digit: 7 modules(1000/6)
        x += 1
        Dim patternchar As Char
        Dim patternindex As Integer
        Dim ch As Char
        For Each patternchar In code1
            patternindex = Val(patternchar)
            strPattern = LeftPatterns(patternindex)
            For Each ch In strPattern
                If ch = "1" Then
                    graph.DrawLine(Pens.Black, x, y, x, lowerpos)
                    x += 1
                Else
                    x += 1
                End If
            Next ch
        Next patternchar
        '---------------------------------------------------
        'Middle bars
        '---------------------------------------------------
        x += 1 : graph.DrawLine(Pens.Black, x, y, x, lowerpos) : x += 1
        x += 1 : graph.DrawLine(Pens.Black, x, y, x, lowerpos) : x += 1
        '---------------------------------------------------
        'Right side
        '---------------------------------------------------
        x += 1
        For Each patternchar In code2
            patternindex = Val(patternchar)
            strPattern = RightPatterns(patternindex)
            For Each ch In strPattern
                If ch = "1" Then
                    graph.DrawLine(Pens.Black, x, y, x, lowerpos)
                    x += 1
                Else
                    x += 1
                End If
            Next ch
        Next patternchar
        '---------------------------------------------------
        'Stop bars
        '---------------------------------------------------
        graph.DrawLine(Pens.Black, x, y, x, lowerpos)
        x += 1
        x += 1 : graph.DrawLine(Pens.Black, x, y, x, lowerpos) : x += 1
        'Quiet area
    End Sub
    Private Sub PrintCode39(ByVal graph As Graphics)
        Dim strPattern As String
        Dim x As Integer
        Dim y As Integer
        Dim barHeight As Integer = _height - 7
        Dim start As Integer
        x = 4
        y = 2
        Dim endpos As Integer = y + barHeight
        Dim code As String = "*" & Replace(_code, "*", "") & "*"
        For start = 0 To code.Length - 1
            strPattern = GetC39Pattern(code.Substring(start, 1))
            Dim c As Char
            For Each c In strPattern
                If c = "1" Then
                    graph.DrawLine(Pens.Black, x, y, x, endpos)
                    x += 1
                Else
                    x += 1
                End If
            Next
        Next
    End Sub
    Private Function GetC39Pattern(ByVal letter As String) As String
        Dim strPattern As String = ""
        Select Case letter.ToUpper
            Case "1" : strPattern = "1110100010101110"
            Case "2" : strPattern = "1011100010101110"
            Case "3" : strPattern = "1110111000101010"
            Case "4" : strPattern = "1010001110101110"
            Case "5" : strPattern = "1110100011101010"
            Case "6" : strPattern = "1011100011101010"
            Case "7" : strPattern = "1010001011101110"
            Case "8" : strPattern = "1110100010111010"
            Case "9" : strPattern = "1011100010111010"
            Case "0" : strPattern = "1010001110111010"
            Case "A" : strPattern = "1110101000101110"
            Case "B" : strPattern = "1011101000101110"
            Case "C" : strPattern = "1110111010001010"
            Case "D" : strPattern = "1010111000101110"
            Case "E" : strPattern = "1110101110001010"
            Case "F" : strPattern = "1011101110001010"
            Case "G" : strPattern = "1010100011101110"
            Case "H" : strPattern = "1110101000111010"
            Case "I" : strPattern = "1011101000111010"
            Case "J" : strPattern = "1010111000111010"
            Case "K" : strPattern = "1110101010001110"
            Case "L" : strPattern = "1011101010001110"
            Case "M" : strPattern = "1110111010100010"
            Case "N" : strPattern = "1010111010001110"
            Case "O" : strPattern = "1110101110100010"
            Case "P" : strPattern = "1011101110100010"
            Case "Q" : strPattern = "1010101110001110"
            Case "R" : strPattern = "1110101011100010"
            Case "S" : strPattern = "1011101011100010"
            Case "T" : strPattern = "1010111011100010"
            Case "U" : strPattern = "1110001010101110"
            Case "V" : strPattern = "1000111010101110"
            Case "W" : strPattern = "1110001110101010"
            Case "X" : strPattern = "1000101110101110"
            Case "Y" : strPattern = "1110001011101010"
            Case "Z" : strPattern = "1000111011101010"
            Case "-" : strPattern = "1000101011101110"
            Case "." : strPattern = "1110001010111010"
            Case " " : strPattern = "1000111010111010"
            Case "*" : strPattern = "1000101110111010"
            Case "$" : strPattern = "...credit card number obscured..."
            Case "/" : strPattern = "...credit card number obscured..."
            Case "+" : strPattern = "...credit card number obscured..."
            Case "%" : strPattern = "...credit card number obscured..."
        End Select
        Return strPattern
    End Function
    Public Function GetCoCodeFromBarCode(ByVal strCode As String) As String
        If strCode.Length < 4 Then Return ""
        Dim strPrefix As String = strCode.Substring(0, 3)
        Dim strCoCode As String
        If strPrefix = 690 Or strPrefix = 691 Then
            strCoCode = strCode.Substring(0, 7)
        ElseIf strPrefix = 692 Or strPrefix = 693 Or strPrefix = 694 Then
            strCoCode = strCode.Substring(0, 8)
        Else
            strCoCode = ""
        End If
        Return strCoCode
    End Function
End Class
