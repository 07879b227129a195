Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Public Class clsTBinary
    ''' <summary>
    ''' Writes the whole object graph of objectIn into an in-memory stream with BinaryFormatter and
    ''' returns its bytes, so the object's types must be serializable.
    ''' </summary>
    Public Function Serialize(ByVal objectIn As Object) As Byte()
        Try
            Dim byteArray As Byte()
            Dim binaryFormatter As BinaryFormatter
            Dim stream As MemoryStream = New MemoryStream()
            binaryFormatter = New BinaryFormatter()

            binaryFormatter.Serialize(stream, objectIn)

            byteArray = stream.ToArray()
            Return byteArray
        Catch ex As Exception
            ' On any failure the error is traced and Nothing is returned, so callers must check
            ' for Nothing rather than catch an exception.
            clsTTrace.TraceError(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reverses Serialize by reading one object graph from the byte array. Failures are traced and
    ''' give Nothing, as in Serialize.
    ''' </summary>
    Public Function Deserialize(ByVal byteIn As Byte()) As Object
        Try
            Dim binaryFormatter As BinaryFormatter
            Dim stream As MemoryStream = New MemoryStream(byteIn)
            binaryFormatter = New BinaryFormatter()


            Return binaryFormatter.Deserialize(stream)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Pass-through to Serialize; the DataSet is handled like any other object graph.
    ''' </summary>
    Public Function DataSet2Bin(ByVal datasetIn As Object) As Byte()
        Return Serialize(datasetIn)
    End Function
    Public Function Bin2DataSet(ByVal byteIn() As Byte) As Object
        Return Deserialize(byteIn)
    End Function
    ''' <summary>
    ''' Writes rows of the first table as fixed-width records with no header or separators.
    ''' hasFields and hasFieldsLen are looked up by Integer keys 0 to Count-1, giving the column and
    ''' its width for each position. GetBinFileToDataset must use the same two tables to read the
    ''' file back.
    ''' </summary>
    Public Sub GetDatasetToBinFile(ByVal strFileName As String, ByVal dsIn As DataSet, ByVal hasFields As Hashtable, ByVal hasFieldsLen As Hashtable)

        Dim objValue As Object

        ' FileMode.Create replaces any existing file.
        Dim tmpIntOut As New FileStream(strFileName, FileMode.Create)
        Dim i As Integer, rowCounti As Integer = dsIn.Tables(0).Rows.Count
        Dim j As Integer, collCounti As Integer = hasFields.Count
        Dim k As Integer
        Try
            For i = 0 To rowCounti - 1
                Dim tmpdr As DataRow = dsIn.Tables(0).Rows(i)
                For j = 0 To collCounti - 1
                    objValue = tmpdr.Item(hasFields(j))
                    If objValue.GetType Is Type.GetType("System.String") Then
                        Dim strx As String = CStr(objValue)
                        ' A string longer than the width is cut and a shorter one is padded with
                        ' spaces. With width 5, "abc" becomes "abc  " and takes 10 bytes, two per
                        ' char.
                        Dim chrx() As Char = Left(strx, hasFieldsLen(j)).PadRight(hasFieldsLen(j)).ToCharArray
                        Dim ebyte() As Byte
                        For k = 0 To chrx.Length - 1
                            ebyte = BitConverter.GetBytes(chrx(k))
                            tmpIntOut.Write(ebyte, 0, 2)
                        Next
                    Else
                        If objValue.GetType Is Type.GetType("System.DateTime") Then
                            Dim tempDate As DateTime = CDate(objValue)
                            Dim ebyte() As Byte
                            ' Dates are stored as an 8-byte OLE Automation double whatever the
                            ' width says. The reader uses the width, so date columns need width 8
                            ' to keep later fields aligned.
                            ebyte = BitConverter.GetBytes(tempDate.ToOADate)
                            tmpIntOut.Write(ebyte, 0, ebyte.Length)
                        Else
                            ' GetBytes is resolved at run time from the value's actual type. Only
                            ' the first width bytes are written, so the width must not exceed that
                            ' type's byte size.
                            Dim ebyte() As Byte = BitConverter.GetBytes(objValue)
                            tmpIntOut.Write(ebyte, 0, CInt(hasFieldsLen(j)))
                        End If
                    End If
                Next
            Next
        Finally
            ' Closing in Finally releases the file even when a row fails partway through.
            tmpIntOut.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds rows from a file written by GetDatasetToBinFile, appending them to the first table
    ''' of dsIn and returning that same DataSet.
    ''' </summary>
    Public Function GetBinFileToDataset(ByVal strFileName As String, ByVal dsIn As DataSet, ByVal hasFields As Hashtable, ByVal hasFieldsLen As Hashtable) As DataSet
        Dim tempByte(100) As Byte
        Dim tempChar() As Char
        Dim tmpIntIn As FileStream
        Dim tmpCol As DataColumn
        Dim tempVal As Object = Nothing
        Dim j As Integer
        tmpIntIn = New FileStream(strFileName, FileMode.Open)
        Dim collCounti As Integer = hasFields.Count, k As Integer
        Try
            ' Each pass consumes exactly one record. This relies on the file holding only whole
            ' records of the widths given.
            While tmpIntIn.Position < tmpIntIn.Length
                Dim tdr As DataRow = dsIn.Tables(0).NewRow
                For j = 0 To collCounti - 1
                    tmpCol = dsIn.Tables(0).Columns(hasFields(j))
                    ' The column's declared type, not the stored bytes, chooses how each field is
                    ' decoded.
                    If tmpCol.DataType.Name = "String" Then
                        ReDim tempChar(hasFieldsLen(j) - 1)
                        For k = 0 To hasFieldsLen(j) - 1
                            Dim charByte(1) As Byte
                            ' Each char takes two bytes, matching the writer. Trailing padding
                            ' spaces are kept in the value.
                            tmpIntIn.Read(charByte, 0, 2)
                            tempChar(k) = BitConverter.ToChar(charByte, 0)
                        Next
                        tempVal = New String(tempChar)
                    ElseIf tmpCol.DataType.Name = "DateTime" Then
                        ' tempByte has 101 bytes, so no width may exceed 101.
                        tmpIntIn.Read(tempByte, 0, hasFieldsLen(j))
                        tempVal = DateTime.FromOADate(BitConverter.ToDouble(tempByte, 0))
                    ElseIf tmpCol.DataType.Name = "Decimal" Then
                        tmpIntIn.Read(tempByte, 0, hasFieldsLen(j))
                        tempVal = BitConverter.ToSingle(tempByte, 0)
                    ElseIf tmpCol.DataType.Name = "Int16" Then
                        tmpIntIn.Read(tempByte, 0, hasFieldsLen(j))
                        tempVal = BitConverter.ToInt16(tempByte, 0)
                    ElseIf tmpCol.DataType.Name = "Int32" Then
                        tmpIntIn.Read(tempByte, 0, hasFieldsLen(j))
                        tempVal = BitConverter.ToInt32(tempByte, 0)
                    ElseIf tmpCol.DataType.Name = "Int64" Then
                        tmpIntIn.Read(tempByte, 0, hasFieldsLen(j))
                        tempVal = BitConverter.ToInt64(tempByte, 0)
                    ElseIf tmpCol.DataType.Name = "Boolean" Then
                        tmpIntIn.Read(tempByte, 0, hasFieldsLen(j))
                        tempVal = BitConverter.ToBoolean(tempByte, 0)
                    ElseIf tmpCol.DataType.Name = "Double" Then
                        tmpIntIn.Read(tempByte, 0, hasFieldsLen(j))
                        tempVal = BitConverter.ToDouble(tempByte, 0)
                    ElseIf tmpCol.DataType.Name = "Single" Then
                        tmpIntIn.Read(tempByte, 0, hasFieldsLen(j))
                        tempVal = BitConverter.ToSingle(tempByte, 0)
                    Else

                    End If
                    ' Fields are assigned by column name in the same order the writer used.
                    tdr.Item(hasFields(j)) = tempVal
                Next
                dsIn.Tables(0).Rows.Add(tdr)
            End While
        Finally
            tmpIntIn.Close()
        End Try
        Return dsIn
    End Function
End Class
