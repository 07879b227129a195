' Stand-in for Microsoft SQL Server, which this host cannot have. It speaks enough TDS on a
' loopback port for the managed SqlClient that clsTSql and clsTMdf use: pre-login (no
' encryption), login, SQL batches and RPCs (stored procedures and sp_executesql). Each
' statement is handed on to SQLite (Mono.Data.Sqlite) after TdsSqlite.ToSqlite rewrites the
' T-SQL that those classes write.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TdsServer
    Implements IDisposable

    Private Const PacketSize As Integer = 4096
    Private ReadOnly mListener As TcpListener
    Private ReadOnly mDb As TdsSqlite

    ''' <summary>
    ''' Serves the SQLite database in strDatabaseFile (created when missing) on 127.0.0.1:iPort;
    ''' port 0 takes a free one, which Port then gives.
    ''' </summary>
    Public Sub New(ByVal strDatabaseFile As String, Optional ByVal iPort As Integer = 0)
        mDb = New TdsSqlite(strDatabaseFile)
        mListener = New TcpListener(IPAddress.Loopback, iPort)
        mListener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(mListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        mListener.Stop()
        mDb.Dispose()
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client As TcpClient = mListener.AcceptTcpClient()
                Dim t As New Thread(Sub() Session(client)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
            ' The listener was stopped.
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Session(ByVal client As TcpClient)
        Using client
            Dim s As NetworkStream = client.GetStream()
            Dim opts As New TdsOptions
            Try
                Do
                    Dim iType As Integer
                    Dim msg As Byte() = ReadMessage(s, iType)
                    If msg Is Nothing Then Exit Do
                    Dim w As New TdsWriter
                    Select Case iType
                        Case &H12
                            PreLogin(w)
                        Case &H10
                            Login(w, msg)
                        Case &H1
                            Dim iHeaders As Integer = BitConverter.ToInt32(msg, 0)
                            mDb.Execute(w, Encoding.Unicode.GetString(msg, iHeaders, msg.Length - iHeaders), Nothing, False, opts)
                        Case &H3
                            Rpc(w, msg, opts)
                        Case &H6
                            w.Done(&H20, 0, 0)
                        Case Else
                            ' Other message types, such as transaction manager requests or bulk
                            ' load, get an error here, whereas SQL Server handles them.
                            w.ErrorToken("TDS message type " & iType & " is not supported.")
                            w.Done(&H2, 0, 0)
                    End Select
                    SendMessage(s, w.ToArray())
                Loop
            Catch ex As IOException
                ' The client closed the connection.
            End Try
        End Using
    End Sub

    ''' <summary>Reads the packets of one message; Nothing when the client has closed.</summary>
    Private Shared Function ReadMessage(ByVal s As Stream, ByRef iType As Integer) As Byte()
        Dim ms As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFull(s, header, 8) Then Return Nothing
            iType = header(0)
            Dim body((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFull(s, body, body.Length) Then Return Nothing
            ms.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return ms.ToArray()
    End Function

    Private Shared Function ReadFull(ByVal s As Stream, ByVal buf As Byte(), ByVal iCount As Integer) As Boolean
        Dim iRead As Integer = 0
        While iRead < iCount
            Dim n As Integer = s.Read(buf, iRead, iCount - iRead)
            If n = 0 Then Return False
            iRead += n
        End While
        Return True
    End Function

    ''' <summary>Sends a tabular result in packets of at most PacketSize bytes.</summary>
    Private Shared Sub SendMessage(ByVal s As Stream, ByVal data As Byte())
        Dim iPos As Integer = 0
        Dim iPacket As Integer = 1
        Do
            Dim n As Integer = Math.Min(PacketSize - 8, data.Length - iPos)
            Dim bLast As Boolean = iPos + n = data.Length
            Dim packet(n + 7) As Byte
            packet(0) = &H4
            packet(1) = If(bLast, CByte(1), CByte(0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And &HFF)
            packet(6) = CByte(iPacket And &HFF)
            Array.Copy(data, iPos, packet, 8, n)
            s.Write(packet, 0, packet.Length)
            iPos += n
            iPacket += 1
            If bLast Then Exit Do
        Loop
    End Sub

    Private Shared Sub PreLogin(ByVal w As TdsWriter)
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off), then their data.
        Dim options As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        Dim tokens As Byte() = {0, 1, 2, 4}
        Dim iOffset As Integer = options.Length * 5 + 1
        For i As Integer = 0 To options.Length - 1
            w.Bytes(tokens(i), CByte(iOffset >> 8), CByte(iOffset And &HFF), 0, CByte(options(i).Length))
            iOffset += options(i).Length
        Next
        w.Bytes(&HFF)
        For Each opt As Byte() In options
            w.Bytes(opt)
        Next
    End Sub

    ''' <summary>
    ''' Any login name and password are accepted, unlike SQL Server, which checks the login's
    ''' credentials before answering.
    ''' </summary>
    Private Shared Sub Login(ByVal w As TdsWriter, ByVal msg As Byte())
        Dim strDatabase As String = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        ' An empty database name gives master here, whereas SQL Server uses the login's default
        ' database.
        If strDatabase = "" Then strDatabase = "master"
        w.EnvChange(1, strDatabase, "master")
        ' SQL collation: Latin1_General, code page 1252.
        w.Bytes(&HE3, 8, 0, 7, 5, &H9, &H4, &HD0, &H0, &H34, 0)
        ' The packet size is always announced as 4096, ignoring the size the login asks for,
        ' whereas SQL Server grants the requested size.
        w.EnvChange(4, PacketSize.ToString(), PacketSize.ToString())
        Dim ack As New TdsWriter
        ack.Bytes(1, &H74, 0, 0, 4)
        ack.BVarchar("TdsServer")
        ack.Bytes(11, 0, 0, 0)
        w.Bytes(&HAD)
        w.Word(ack.Length)
        w.Bytes(ack.ToArray())
        w.Done(0, 0, 0)
    End Sub

    ''' <summary>A stored procedure by name, or sp_executesql with its parameters.</summary>
    Private Sub Rpc(ByVal w As TdsWriter, ByVal msg As Byte(), ByVal opts As TdsOptions)
        Dim r As New TdsReader(msg, BitConverter.ToInt32(msg, 0))
        Dim iNameLen As Integer = r.Word()
        Dim strProc As String
        If iNameLen = &HFFFF Then
            ' Only the procedure number of sp_executesql is known; any other, such as that of
            ' sp_prepare or sp_execute, leaves an empty name that the lookup rejects, where SQL
            ' Server runs it.
            strProc = If(r.Word() = 10, "sp_executesql", "")
        Else
            strProc = r.Unicode(iNameLen)
        End If
        r.Word()
        Try
            Dim params As New List(Of KeyValuePair(Of String, Object))
            While Not r.AtEnd
                Dim strName As String = r.Unicode(r.Byte1())
                ' The parameter's status flags are skipped, so output parameters get no value
                ' back, whereas SQL Server returns them after the call.
                r.Byte1()
                params.Add(New KeyValuePair(Of String, Object)(strName, r.TypedValue()))
            End While
            If strProc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                mDb.Execute(w, CStr(params(0).Value), params.Skip(2).ToList(), True, opts)
            Else
                mDb.ExecuteProc(w, strProc, opts)
            End If
        Catch ex As Exception
            w.ErrorToken(ex.Message)
            w.Done(&H2, 0, 0)
        End Try
    End Sub
End Class

''' <summary>Writes TDS tokens, little-endian, into a buffer.</summary>
Friend Class TdsWriter
    Private ReadOnly ms As New MemoryStream

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(ms.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function

    Public Sub Bytes(ParamArray ByVal b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    Public Sub Word(ByVal v As Integer)
        Bytes(CByte(v And &HFF), CByte((v >> 8) And &HFF))
    End Sub

    Public Sub BVarchar(ByVal s As String)
        Bytes(CByte(s.Length))
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub EnvChange(ByVal iType As Byte, ByVal strNew As String, ByVal strOld As String)
        Bytes(&HE3)
        Word(3 + 2 * (strNew.Length + strOld.Length))
        Bytes(iType)
        BVarchar(strNew)
        BVarchar(strOld)
    End Sub

    ''' <summary>DONE (or DONEINPROC / DONEPROC by token) with its status and row count.</summary>
    Public Sub Done(ByVal iStatus As Integer, ByVal iCurCmd As Integer, ByVal lCount As Long, Optional ByVal token As Byte = &HFD)
        Bytes(token)
        Word(iStatus)
        Word(iCurCmd)
        Bytes(BitConverter.GetBytes(lCount))
    End Sub

    Public Sub ErrorToken(ByVal strMessage As String)
        Dim strServer As String = "TdsServer"
        Bytes(&HAA)
        Word(4 + 1 + 1 + 2 + strMessage.Length * 2 + 1 + strServer.Length * 2 + 1 + 4)
        ' Every error carries number 50000, state 1 and class 16 here, whereas SQL Server sends
        ' the number, state and severity of the error that happened.
        Bytes(BitConverter.GetBytes(50000))
        Bytes(1, 16)
        Word(strMessage.Length)
        Bytes(Encoding.Unicode.GetBytes(strMessage))
        BVarchar(strServer)
        Bytes(0)
        Bytes(BitConverter.GetBytes(1))
    End Sub
End Class

''' <summary>Reads an RPC request: names and the typed parameter values SqlClient sends.</summary>
Friend Class TdsReader
    Private ReadOnly mData As Byte()
    Private mPos As Integer

    Public Sub New(ByVal data As Byte(), ByVal iStart As Integer)
        mData = data
        mPos = iStart
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return mPos >= mData.Length
        End Get
    End Property

    Public Function Byte1() As Integer
        mPos += 1
        Return mData(mPos - 1)
    End Function

    Public Function Word() As Integer
        mPos += 2
        Return BitConverter.ToUInt16(mData, mPos - 2)
    End Function

    Public Function Take(ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(mData, mPos, b, 0, n)
        mPos += n
        Return b
    End Function

    Public Function Unicode(ByVal iChars As Integer) As String
        Return Encoding.Unicode.GetString(Take(iChars * 2))
    End Function

    Public Function TypedValue() As Object
        Dim iType As Integer = Byte1()
        Select Case iType
            Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                Byte1()
                Dim n As Integer = Byte1()
                If n = 0 Then Return DBNull.Value
                Dim b As Byte() = Take(n)
                If iType = &H68 Then Return b(0) <> 0
                If iType = &H6D Then Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                Select Case n
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Byte1()
                Byte1()
                Dim iScale As Integer = Byte1()
                Dim n As Integer = Byte1()
                If n = 0 Then Return DBNull.Value
                Dim bPositive As Boolean = Byte1() = 1
                Dim b(15) As Byte
                Array.Copy(Take(n - 1), b, n - 1)
                Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), Not bPositive, CByte(iScale))
            Case &H6F ' DATETIMN: days and 1/300 seconds, or smalldatetime's days and minutes
                Byte1()
                Dim n As Integer = Byte1()
                If n = 0 Then Return DBNull.Value
                Dim b As Byte() = Take(n)
                If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
            Case &H6E ' MONEYN: ten-thousandths, as 4 bytes or as the high then the low half of 8
                Byte1()
                Dim n As Integer = Byte1()
                If n = 0 Then Return DBNull.Value
                Dim b As Byte() = Take(n)
                If n = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim iMax As Integer = Word()
                If iType <> &HA5 And iType <> &HAD Then Take(5)
                Dim b As Byte()
                If iMax = &HFFFF Then
                    b = Plp()
                Else
                    Dim n As Integer = Word()
                    b = If(n = &HFFFF, Nothing, Take(n))
                End If
                If b Is Nothing Then Return DBNull.Value
                If iType = &HE7 Or iType = &HEF Then Return Encoding.Unicode.GetString(b)
                ' Non-Unicode text is always decoded as code page 1252, whatever collation sat in
                ' the five bytes skipped above, whereas SQL Server decodes it by that collation.
                If iType = &HA7 Or iType = &HAF Then Return Encoding.GetEncoding(1252).GetString(b)
                Return b
            Case Else
                ' Other parameter types, such as uniqueidentifier, date, time, datetime2 or xml,
                ' are refused here, though SQL Server accepts them.
                Throw New NotSupportedException("TDS parameter type 0x" & iType.ToString("X2") & " is not supported.")
        End Select
    End Function

    ''' <summary>A partially length-prefixed value: total length, then chunks up to a zero one.</summary>
    Private Function Plp() As Byte()
        Dim lTotal As Long = BitConverter.ToInt64(Take(8), 0)
        If lTotal = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n As Integer = BitConverter.ToInt32(Take(4), 0)
            If n = 0 Then Exit Do
            ms.Write(Take(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function
End Class
