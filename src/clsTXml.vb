''' <summary>
''' Saves DataSets as Unicode XML files, runs XSL transforms on files in one folder, reads a single
''' section/key value from an XML file, and lists the nodes on a path of up to three element names.
''' Output files go to sXmlPath plus the file name, joined with no separator; the default temp path
''' ends with one. The public methods report failure by returning the exception message ("" on
''' success), a default value or Nothing, and they log each caught exception through
''' clsTTrace.TraceError. SaveDataSetXml lets its exceptions through to the caller. One GetNodeList
''' overload loads the file into the caller's XmlDocument, so the returned nodes belong to that
''' document.
''' </summary>
Public Class clsTXml
    Public sXmlPath As String = System.IO.Path.GetTempPath

    '子程序用于将数据集保存为XML文件
    Public Sub SaveDataSetXml(ByVal ds As DataSet, ByVal sFileName As String)
        Dim filename As String
        filename = sXmlPath + sFileName
        '如果有该文件，删之
        If System.IO.File.Exists(filename) = True Then
            System.IO.File.Delete(filename)
        End If
        '创建文件
        Dim fs As New System.IO.FileStream(filename, System.IO.FileMode.Create)
        Dim writer As New System.Xml.XmlTextWriter(fs, System.Text.Encoding.Unicode)
        Try
            ds.WriteXml(writer)
        Finally
            writer.Close()
        End Try
        ds = Nothing
    End Sub

    '将数据集保存为XML文件
    Public Function SaveDsXml(ByVal ds As DataSet, ByVal sFileName As String) As String
        Try
            SaveDataSetXml(ds, sFileName)
            Return ""
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return ex.Message
        End Try
    End Function

    Public Function SaveDsWLZTXml(ByVal ds As DataSet) As String
        Return SaveDsXml(ds, "XmlDocWLZT.xml")
    End Function

    '使用XSL转换xml
    Public Function SetTranformXml(ByVal strMapPath As String, _
                                   ByVal strXMLFilename As String, _
                                   ByVal strXSLFilename As String, _
                                   ByVal strOutFilename As String _
                                   ) As String

        Dim docx As New System.Xml.XPath.XPathDocument(strMapPath & strXSLFilename)
        Dim trans As New System.Xml.Xsl.XslTransform()
        Try
            trans.Load(docx, Nothing, Nothing)
            trans.Transform(strMapPath & strXMLFilename, strMapPath & strOutFilename, Nothing)
            Return ""
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return ex.Message()
        End Try

    End Function

    Public Function ReadNode(ByVal strFile As String, _
                             ByVal strSection As String, _
                             ByVal strKey As String, _
                             Optional ByVal aDefaultValue As String = "") As String
        Dim aXmlDoc As New Xml.XmlDocument
        Dim aXmlNode As Xml.XmlNode
        aXmlDoc.XmlResolver = Nothing
        Try
            aXmlDoc.Load(strFile)
            aXmlNode = aXmlDoc.DocumentElement.SelectSingleNode(strSection & "/" & strKey)
            If aXmlNode Is Nothing Then
                Return aDefaultValue
            Else
                Return aXmlNode.InnerText
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return aDefaultValue
        End Try

    End Function

    '以NodeList返回信息
    Public Function GetNodeList(ByVal strFile As String, _
                                ByRef xmlDocIn As System.Xml.XmlDocument, _
                                ByVal strFirstNodeName As String, _
                                Optional ByVal strSecondNodeName As String = "", _
                                Optional ByVal strThirdNodeName As String = "" _
                                ) As System.Xml.XmlNodeList
        Dim xmlElement As System.Xml.XmlElement
        Dim xmlNodeList As System.Xml.XmlNodeList
        Dim strXPath As String

        If Not System.IO.File.Exists(strFile) Then
            '文件不存在
            Return Nothing
        Else
            '构造XPath表达式
            strXPath = "/" & strFirstNodeName
            If strSecondNodeName <> "" Then
                strXPath = strXPath & "/" & strSecondNodeName
                If strThirdNodeName <> "" Then
                    strXPath = strXPath & "/" & strThirdNodeName
                End If
            End If
            Try
                xmlDocIn.Load(strFile)
                xmlElement = xmlDocIn.DocumentElement
                xmlNodeList = xmlElement.SelectNodes(strXPath)
                Return xmlNodeList
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Return Nothing
            End Try
        End If

    End Function

    '以NodeList返回信息
    Public Function GetNodeList(ByVal strFile As String, _
                                ByVal strFirstNodeName As String, _
                                Optional ByVal strSecondNodeName As String = "", _
                                Optional ByVal strThirdNodeName As String = "" _
                                ) As System.Xml.XmlNodeList
        Dim xmlDoc As System.Xml.XmlDocument
        Dim xmlElement As System.Xml.XmlElement
        Dim xmlNodeList As System.Xml.XmlNodeList
        Dim strXPath As String

        If Not System.IO.File.Exists(strFile) Then
            '文件不存在
            Return Nothing
        Else
            xmlDoc = New System.Xml.XmlDocument
            xmlDoc.XmlResolver = Nothing
            '构造XPath表达式
            strXPath = "/" & strFirstNodeName
            If strSecondNodeName <> "" Then
                strXPath = strXPath & "/" & strSecondNodeName
                If strThirdNodeName <> "" Then
                    strXPath = strXPath & "/" & strThirdNodeName
                End If
            End If
            Try
                xmlDoc.Load(strFile)
                xmlElement = xmlDoc.DocumentElement
                xmlNodeList = xmlElement.SelectNodes(strXPath)
                Return xmlNodeList
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Return Nothing
            End Try
        End If

    End Function


End Class
