#Region "Imports statements"

Imports System.Drawing.Printing
Imports System.Text
Imports System.Drawing
Imports System
Imports System.IO
#End Region


''' <summary>
''' Sends receipt text to a printer in two ways: through the Windows print spooler (PrintString,
''' PrintStrings) or as raw characters written to a port handle (OpenMoneyBox, PrintStrAndMoney).
''' </summary>
Public Class clsTPosPrint

    Public Const NOPARITY As Integer = 0
    Public Const ONESTOPBIT As Integer = 0

#Region "Declare variables"
    ''' <summary>
    ''' These are Win32 CreateFile flags; with OPEN_EXISTING the call fails instead of creating a
    ''' file when the port does not exist.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    ''' <summary>
    ''' Shared between the print methods and pd_PrintPage: it is set just before Print, and the
    ''' PrintPage handler reads it during that call.
    ''' </summary>
    Private strPrint As String = ""
    ''' <summary>
    ''' Created on the first print and reused on later calls.
    ''' </summary>
    Private pd As PrintDocument
    Private PrintFontL1 As Font '行1打印字体
    Private HeaderFont As Font '头部打印字体
    Private PrintFontL2 As Font '行2打印字体
    Private PrintFontL3 As Font '行3打印字体
    Private PrintFontL4 As Font '行4打印字体
#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Sends the ESC/POS cash drawer command (ESC p plus three parameter characters) to LPT1. It
    ''' returns -1 only when the port cannot be opened; otherwise it ends without Return, so the
    ''' caller gets 0 even if the write failed.
    ''' </summary>
    Public Function OpenMoneyBox() As System.Int32

        Dim h1 As IntPtr
        Dim fs As System.IO.FileStream
        Dim m_coStreamWriter As System.IO.StreamWriter
        Dim strComm As String = "LPT1"
        ' Share mode 0 opens the port exclusively, so the call fails while another handle holds
        ' LPT1.
        h1 = CreateFile(strComm, GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
        If h1.ToInt32 = -1 Then
            MsgBox("没有连接钱箱或钱箱端口不是LPT1")
            Return -1
        End If

        Try

            ' This FileStream constructor takes ownership of the handle, so closing the stream
            ' also releases the port.
            fs = New System.IO.FileStream(h1, IO.FileAccess.Write)
            m_coStreamWriter = New System.IO.StreamWriter(fs, System.Text.Encoding.Default)

            m_coStreamWriter.Write(Chr(27).ToString & "p" & Chr(0).ToString & Chr(60).ToString & Chr(255).ToString)

            ' Closing the writer first flushes the buffered command to the stream before the
            ' stream is closed.
            m_coStreamWriter.Close()
            fs.Close()

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            MsgBox("钱箱开启出错了:" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Draws all of strPrint as one block at (10,10) with PrintFontL1. HasMorePages is never set to
    ''' True, so exactly one page is printed and text past the page edge is not carried over.
    ''' </summary>
    Private Sub pd_PrintPage(ByVal sender As Object, ByVal ev As PrintPageEventArgs)

        Dim LineCharCount As Integer = 0
        Dim TopMargin As Single = 10
        Dim LeftMargin As Single = 10
        Dim YPosition As Single = 10

        ' When the text is only a line break, a period is drawn in white, so a page is still
        ' produced but nothing visible prints.
        If strPrint = vbCrLf Then
            ev.Graphics.DrawString(".", PrintFontL1, Brushes.White, LeftMargin, TopMargin, New StringFormat())
        Else
            ev.Graphics.DrawString(strPrint, PrintFontL1, Brushes.Black, LeftMargin, TopMargin, New StringFormat())
            ev.HasMorePages = False
        End If

    End Sub

    ''' <summary>
    ''' Prints through the PrintDocument's default printer rather than a port.
    ''' </summary>
    Public Sub PrintString(ByVal strContent As String, ByVal strPortName As String)

        Try

            If IsNothing(Me.pd) Then
                Me.pd = New PrintDocument
            End If

            strPrint = strContent
            Me.pd.DocumentName = "POS打印"
            ' Removing before adding keeps exactly one subscription across repeated calls, so each
            ' page is drawn once. RemoveHandler does nothing when the handler is not attached.
            RemoveHandler Me.pd.PrintPage, AddressOf pd_PrintPage
            AddHandler Me.pd.PrintPage, AddressOf pd_PrintPage
            Me.pd.Print()

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            ' Any exception, not only a missing printer, shows this message.
            MsgBox("没有连接打印机！")
        End Try

    End Sub

    ''' <summary>
    ''' Works like PrintString but takes a StringBuilder; a Nothing builder throws inside the Try
    ''' and ends in the catch.
    ''' </summary>
    Public Sub PrintStrings(ByVal strContent As System.Text.StringBuilder, ByVal strPortName As String)

        Try

            If IsNothing(Me.pd) Then
                Me.pd = New PrintDocument
            End If

            strPrint = strContent.ToString
            Me.pd.DocumentName = "POS打印"
            RemoveHandler Me.pd.PrintPage, AddressOf pd_PrintPage
            AddHandler Me.pd.PrintPage, AddressOf pd_PrintPage

            Me.pd.Print()

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            MsgBox("没有连接打印机！")
        End Try

    End Sub


    ''' <summary>
    ''' Writes the text, two line breaks and then the drawer command through one stream to the given
    ''' port, so the receipt and the drawer pulse go out together.
    ''' </summary>
    Public Sub PrintStrAndMoney(ByVal strContent As String, ByVal strPortName As String)

        Dim h1 As IntPtr

        Try

            ' Unlike OpenMoneyBox, this opens whatever port name the caller passes.
            h1 = CreateFile(strPortName, GENERIC_READ Or GENERIC_WRITE, 0, IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL, IntPtr.Zero)
            If (h1.ToInt32 = -1) Then
                MsgBox("没有连接打印机或者打印机端口不是LPT1")
                Return
            End If

            '将对象m_coStreamWriter更新到其下层流
            Dim fs As System.IO.FileStream = New System.IO.FileStream(h1, IO.FileAccess.Write)
            Dim m_coStreamWriter As System.IO.StreamWriter = New System.IO.StreamWriter(fs, System.Text.Encoding.Default)
            m_coStreamWriter.Write(strContent)
            m_coStreamWriter.WriteLine()
            m_coStreamWriter.WriteLine()

            m_coStreamWriter.Write(Chr(27).ToString & "p" & Chr(0).ToString & Chr(60).ToString & Chr(255).ToString)
            m_coStreamWriter.Close()
            fs.Close()

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            MsgBox("没有连接打印机！")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' All five fonts are 9-point SimSun; pd_PrintPage draws with PrintFontL1.
    ''' </summary>
    Public Sub New()
        HeaderFont = New System.Drawing.Font("宋体", 9, System.Drawing.FontStyle.Bold)
        PrintFontL1 = New System.Drawing.Font("宋体", 9, System.Drawing.FontStyle.Regular)
        PrintFontL2 = New System.Drawing.Font("宋体", 9, System.Drawing.FontStyle.Regular)
        PrintFontL3 = New System.Drawing.Font("宋体", 9, System.Drawing.FontStyle.Regular)
        PrintFontL4 = New System.Drawing.Font("宋体", 9, System.Drawing.FontStyle.Regular)
    End Sub


    ''' <summary>
    ''' Ansi binding to CreateFileA; a failed open returns INVALID_HANDLE_VALUE (-1), which both
    ''' callers test.
    ''' </summary>
    Private Declare Ansi Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr

End Class
