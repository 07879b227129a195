Imports System.IO

Module TestUtil
    ''' <summary>A new temporary folder whose name mixes upper and lower case.</summary>
    Function NewDir() As String
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "PClass_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(strDir)
        Return strDir
    End Function

    ''' <summary>Writes a file, creating its folder, and returns its path.</summary>
    Function Put(ByVal strDir As String, ByVal strName As String, ByVal strText As String,
                 Optional ByVal enc As Text.Encoding = Nothing) As String
        Dim strFile As String = Path.Combine(strDir, strName)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.WriteAllText(strFile, strText, If(enc, New Text.UTF8Encoding(False)))
        Return strFile
    End Function

    ''' <summary>
    ''' An instance made without its constructor, for the OleDb classes' methods that use no
    ''' field: Mono's OleDbConnection throws when it is made, and again when it is finalized.
    ''' </summary>
    Function WithoutOleDb(Of T)() As T
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(T)), T)
    End Function

    ReadOnly Property GB2312 As Text.Encoding
        Get
            Return Text.Encoding.GetEncoding("GB2312")
        End Get
    End Property
End Module
