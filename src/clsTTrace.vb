' Writes timestamped log lines to files in a log folder next to the calling assembly. The shared
' constructor runs once, before the first call, and creates two files. The trace file's listener
' joins the global Trace listeners, while the error file's listener is kept private.
' TraceInformation and TraceWarning go only through Trace, so their text lands in the trace file.
' TraceError writes through Trace and also straight to the error file, so each error appears in
' both.
Option Strict Off
Imports System.Reflection

Public Class clsTTrace
    Private Shared mListener As TextWriterTraceListener
    Private Shared mErrorListener As TextWriterTraceListener
    ''' <summary>
    ''' Full paths of the two log files. ReadOnly shared fields can only be assigned in the shared
    ''' constructor, which fills them.
    ''' </summary>
    Public Shared ReadOnly mErrorTraceFile As String = ""
    Public Shared ReadOnly mTraceFile As String = ""

    Shared Sub New()
        Dim strErrorTraceFile As String
        Dim strTraceFile As String
        Dim strLogPath As String
        Dim strRootPath As String = ""
        strLogPath = ""
        strErrorTraceFile = ""
        strTraceFile = ""

        ' "diska"/"diskb" are removed anywhere in the path, in any case. For example,
        ' "c:\App\DiskA" becomes "c:\App\", so both folders share one log folder.
        strRootPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetCallingAssembly.Location)
        strRootPath = Replace(strRootPath, "diska", "", Compare:=CompareMethod.Text)
        strRootPath = Replace(strRootPath, "diskb", "", Compare:=CompareMethod.Text)

        strLogPath = strRootPath & "\log"

        If Not System.IO.Directory.Exists(strLogPath) Then
            System.IO.Directory.CreateDirectory(strLogPath)
        End If
        ' Trace File 
        strTraceFile = strLogPath & "\TraceLog" & _
            Now.ToString("yyMMddHHmmssff") & ".log"
        ' Names are "TraceLog" plus a 14-digit stamp: two-digit year, month, day, hour, minute,
        ' second and hundredths. The error file reads Now again, so its stamp may differ by a
        ' hundredth.
        mTraceFile = strTraceFile
        mListener = New TextWriterTraceListener(strTraceFile)
        ' AutoFlush is global: every write through Trace is flushed at once, so the trace file
        ' stays current if the process ends abruptly.
        Trace.AutoFlush = True
        ' Each written line starts with IndentLevel × IndentSize = 4 × 2 = 8 spaces.
        mListener.IndentLevel = 4
        mListener.IndentSize = 2
        Trace.Listeners.Add(mListener)
        ' ErrorLog File
        strErrorTraceFile = strLogPath & "\ErrorLog" & _
            Now.ToString("yyMMddHHmmssff") & ".log"
        mErrorTraceFile = strErrorTraceFile
        ' This listener is never added to Trace.Listeners, so AutoFlush does not cover it and only
        ' TraceError writes to it, flushing by hand.
        mErrorListener = New TextWriterTraceListener(strErrorTraceFile)
        mErrorListener.IndentLevel = 4
        mErrorListener.IndentSize = 2
    End Sub

    ' .1 写出异常信息
    Public Shared Sub TraceError(ByVal ex As Exception)
        Dim strTraceInfo As String = ""
        Dim stackDetail As String = ""
        stackDetail = ex.StackTrace
        ' The time runs straight into the stack trace with no space, then the message follows; an
        ' exception that was never thrown has no stack trace, so that part is simply empty.
        strTraceInfo = Now.ToString & stackDetail & " " & ex.Message()
        ' Trace.TraceError also reaches the trace listener, so the same text is written to the
        ' trace file.
        Trace.TraceError(strTraceInfo)
        mErrorListener.WriteLine(strTraceInfo)
        mErrorListener.Flush()
    End Sub

    ' .2 写出Log信息(消息)
    Public Shared Sub TraceInformation( _
        ByVal strInfomation As String)
        Dim strTraceInfo As String = ""
        strTraceInfo = Now.ToString & " " & strInfomation
        ' Goes only through Trace, so the text reaches the trace file and any other registered
        ' listeners, never the error file.
        Trace.TraceInformation(strTraceInfo)
    End Sub
    Public Shared Sub TraceInformation( _
        ByVal strInfomation As String, _
        ByVal strInfomation1 As String)
        Dim strTraceInfo As String = ""
        strTraceInfo = Now.ToString & " " & strInfomation & " " & strInfomation1
        Trace.TraceInformation(strTraceInfo)
    End Sub

    Public Shared Sub TraceInformation( _
        ByVal strInfomation As String, _
        ByVal strInfomation1 As String, _
        ByVal strInfomation2 As String)
        Dim strTraceInfo As String = ""
        strTraceInfo = Now.ToString & " " & strInfomation & " " & strInfomation1 & " " & strInfomation2
        Trace.TraceInformation(strTraceInfo)
    End Sub

    ' .3 写出Log信息(警告)
    Public Shared Sub TraceWarning( _
        ByVal strWarning As String)
        Dim strTraceInfo As String = ""
        strTraceInfo = Now.ToString & " " & strWarning
        Trace.TraceWarning(strTraceInfo)
    End Sub

End Class
