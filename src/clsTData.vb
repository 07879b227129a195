' Translates column data-type names between a neutral set of ADO-style names (such as
' "advarchar"), their numeric codes, and the type names used by SQL Server, Oracle and Access, and
' also tests DataSet objects for tables and rows. Each converter is an independent Select Case
' lookup, so moving a type between two databases takes two calls through the ADO-style name; for
' example, "nvarchar" goes through GetDataTypeMsSql2Ado to "advarwchar", and GetDataTypeAdo2Oracle
' then gives "nvarchar2". The converters into SQL Server, Oracle and Access fall back to "varchar"
' or "text" for an unlisted name. The converters into ADO-style names and the code mappings return
' an empty string instead. GetDataTypeAdoDataLen then picks which size value belongs with an
' ADO-style name, and the only instance state is the clsTComm object used by GetCZID.
Imports System.Data.OleDb
Imports System.Math

Public Class clsTData

    ''' <summary>
    ''' Each clsTData creates its own clsTComm when it is constructed, and both GetCZID overloads
    ''' forward to this one instance.
    ''' </summary>
    Dim sComm As New clsTComm

    ''' <summary>
    ''' Passes sTypeNum straight to clsTComm.GetCZID and returns its result unchanged; this class
    ''' adds no checking of its own.
    ''' </summary>
    Public Function GetCZID(ByVal sTypeNum As String) As String
        Return sComm.GetCZID(sTypeNum)
    End Function
    ''' <summary>
    ''' Same forwarding as the one-argument overload, with iSeed passed through as given.
    ''' </summary>
    Public Function GetCZID(ByVal sTypeNum As String, ByVal iSeed As Integer) As String
        Return sComm.GetCZID(sTypeNum, iSeed)
    End Function

    '数据集合与行检测
    Public Function IsNotNull(ByVal dsIn As DataSet) As Boolean
        ' Returns True only when dsIn exists and holds at least one table; a DataSet whose tables
        ' are all empty still returns True, so callers needing data must use IsNotRowNull.
        If (Not IsNothing(dsIn)) Then
            If (dsIn.Tables.Count > 0) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    '数据集合行检测
    Public Function IsNotRowNull(ByVal dsIn As DataSet) As Boolean

        ' m stays False unless some table has a row, so a Nothing DataSet, a DataSet with no
        ' tables, or one with only empty tables all return False.
        Dim dt As DataTable
        Dim m As Boolean = False

        If IsNotNull(dsIn) = True Then
            ' The loop visits every table without exiting early; one non-empty table anywhere is
            ' enough, so the result is True even if every other table is empty.
            For Each dt In dsIn.Tables
                Dim i As Integer = dt.Rows.Count
                If i > 0 Then
                    m = True
                End If
            Next
        End If

        Return m

    End Function

    '数据集合行检测
    Public Function IsNotRowCancel(ByVal dsIn As DataSet) As Boolean

        ' Runs the same test as IsNotRowNull, since Rows() and Rows name the same collection, and
        ' returns the same result for every input.
        Dim dt As DataTable
        Dim m As Boolean = False

        If IsNotNull(dsIn) = True Then
            For Each dt In dsIn.Tables
                Dim i As Integer = dt.Rows().Count
                If i > 0 Then
                    m = True
                End If
            Next
        End If

        Return m

    End Function

    '转换数据类型代码
    Public Function GetDataTypeValue2Ado(ByVal strType As String) As String

        ' Maps a numeric type code, given as a string such as "200", to its ADO-style name, here
        ' "advarchar". An unlisted code returns "". GetDataTypeAdo2Value holds the same 24 pairs
        ' in reverse, so a listed code survives a round trip unchanged.
        Dim strTypeAdo As String = ""
        Select Case strType
            Case "20"
                strTypeAdo = "adbigint"
            Case "128"
                strTypeAdo = "adbinary"
            Case "11"
                strTypeAdo = "adboolean"
            Case "129"
                strTypeAdo = "adchar"
            Case "6"
                strTypeAdo = "adcurrency"
            Case "7"
                strTypeAdo = "addate"
            Case "135"
                strTypeAdo = "addbtimestamp"
            Case "14"
                strTypeAdo = "addecimal"
            Case "5"
                strTypeAdo = "addouble"
            Case "72"
                strTypeAdo = "adguid"
            Case "9"
                strTypeAdo = "adidispatch"
            Case "3"
                strTypeAdo = "adinteger"
            Case "205"
                strTypeAdo = "adlongvarbinary"
            Case "201"
                strTypeAdo = "adlongvarchar"
            Case "203"
                strTypeAdo = "adlongvarwchar"
            Case "131"
                strTypeAdo = "adnumeric"
            Case "4"
                strTypeAdo = "adsingle"
            Case "2"
                strTypeAdo = "adsmallint"
            Case "17"
                strTypeAdo = "adunsignedtinyint"
            Case "204"
                strTypeAdo = "advarbinary"
            Case "200"
                strTypeAdo = "advarchar"
            Case "12"
                strTypeAdo = "advariant"
            Case "202"
                strTypeAdo = "advarwchar"
            Case "130"
                strTypeAdo = "adwchar"
        End Select

        Return strTypeAdo

    End Function

    '转换数据类型代码
    Public Function GetDataTypeAdo2Value(ByVal strType As String) As String

        ' Inverse of GetDataTypeValue2Ado: "advarchar" gives "200". An unlisted name, including a
        ' database-specific one like "varchar", returns "".
        Dim strTypeCode As String = ""

        Select Case strType
            Case "adbigint"
                strTypeCode = "20"
            Case "adbinary"
                strTypeCode = "128"
            Case "adboolean"
                strTypeCode = "11"
            Case "adchar"
                strTypeCode = "129"
            Case "adcurrency"
                strTypeCode = "6"
            Case "addate"
                strTypeCode = "7"
            Case "addbtimestamp"
                strTypeCode = "135"
            Case "addecimal"
                strTypeCode = "14"
            Case "addouble"
                strTypeCode = "5"
            Case "adguid"
                strTypeCode = "72"
            Case "adidispatch"
                strTypeCode = "9"
            Case "adinteger"
                strTypeCode = "3"
            Case "adlongvarbinary"
                strTypeCode = "205"
            Case "adlongvarchar"
                strTypeCode = "201"
            Case "adlongvarwchar"
                strTypeCode = "203"
            Case "adnumeric"
                strTypeCode = "131"
            Case "adsingle"
                strTypeCode = "4"
            Case "adsmallint"
                strTypeCode = "2"
            Case "adunsignedtinyint"
                strTypeCode = "17"
            Case "advarbinary"
                strTypeCode = "204"
            Case "advarchar"
                strTypeCode = "200"
            Case "advariant"
                strTypeCode = "12"
            Case "advarwchar"
                strTypeCode = "202"
            Case "adwchar"
                strTypeCode = "130"
        End Select

        Return strTypeCode

    End Function

    '获取标准的Ado数据类型（含长度）
    Public Function GetDataTypeAdoDataLen(ByVal strAdoType As String, ByVal strWcharLen As Object, ByVal strCharLen As Object, ByVal strPrec As Object, ByVal strScale As Object) As String

        ' The four size arguments are Object because they come straight from metadata rows that
        ' may hold DBNull. The chosen one is stored into a String, so a number such as 50 comes
        ' back as "50".
        Dim strTypeAdo As String = ""

        ' Each DBNull is replaced by "0" before selection, because turning DBNull into a String
        ' would throw. For example, "adchar" with a DBNull character length returns "0", not an
        ' error.
        If IsDBNull(strPrec) = True Then strPrec = "0"
        If IsDBNull(strScale) = True Then strScale = "0"
        If IsDBNull(strCharLen) = True Then strCharLen = "0"
        If IsDBNull(strWcharLen) = True Then strWcharLen = "0"

        ' Plain and long character types and the two binary types take strCharLen, the three
        ' wide-character types take strWcharLen, and every other listed type takes strPrec.
        ' strScale is never returned. For
        ' example, "advarchar" with strCharLen 50 and strPrec DBNull gives "50", and "adnumeric"
        ' with strPrec 18 gives "18". A type name not listed returns "".
        Select Case strAdoType
            Case "adbigint"
                strTypeAdo = strPrec
            Case "adbinary"
                strTypeAdo = strCharLen
            Case "adboolean"
                strTypeAdo = strPrec
            Case "adchar"
                strTypeAdo = strCharLen
            Case "adcurrency"
                strTypeAdo = strPrec
            Case "addate"
                strTypeAdo = strPrec
            Case "addbtimestamp"
                strTypeAdo = strPrec
            Case "addecimal"
                strTypeAdo = strPrec
            Case "addouble"
                strTypeAdo = strPrec
            Case "adguid"
                strTypeAdo = strPrec
            Case "adidispatch"
                strTypeAdo = strPrec
            Case "adinteger"
                strTypeAdo = strPrec
            Case "adlongvarbinary"
                strTypeAdo = strPrec
            Case "adlongvarchar"
                strTypeAdo = strCharLen
            Case "adlongvarwchar"
                strTypeAdo = strWcharLen
            Case "adnumeric"
                strTypeAdo = strPrec
            Case "adsingle"
                strTypeAdo = strPrec
            Case "adsmallint"
                strTypeAdo = strPrec
            Case "adunsignedtinyint"
                strTypeAdo = strPrec
            Case "advarbinary"
                strTypeAdo = strCharLen
            Case "advarchar"
                strTypeAdo = strCharLen
            Case "advariant"
                strTypeAdo = strPrec
            Case "advarwchar"
                strTypeAdo = strWcharLen
            Case "adwchar"
                strTypeAdo = strWcharLen
        End Select

        Return strTypeAdo

    End Function

    '转换数据类型从SqlServer到通用类型
    Public Function GetDataTypeMsSql2Ado(ByVal strType As String) As String

        ' Several SQL Server names share one ADO-style name: "decimal" and "numeric" give
        ' "adnumeric", "int" and "identity" give "adinteger", and "money" and "smallmoney" give
        ' "adcurrency". A round trip through GetDataTypeAdo2MsSql therefore turns "numeric" into
        ' "decimal" and "smallmoney" into "money". An unlisted name returns "".
        Dim strTypeAdo As String = ""

        Select Case strType
            Case "bigint"
                strTypeAdo = "adbigint"
            Case "binary"
                strTypeAdo = "adbinary"
            Case "bit"
                strTypeAdo = "adboolean"
            Case "char"
                strTypeAdo = "adchar"
            Case "datetime"
                strTypeAdo = "addate"
            Case "decimal"
                strTypeAdo = "adnumeric"
            Case "float"
                strTypeAdo = "addouble"
            Case "identity"
                strTypeAdo = "adinteger"
            Case "image"
                strTypeAdo = "adlongvarbinary"
            Case "int"
                strTypeAdo = "adinteger"
            Case "money"
                strTypeAdo = "adcurrency"
            Case "nchar"
                strTypeAdo = "adwchar"
            Case "ntext"
                strTypeAdo = "adlongvarwchar"
            Case "numeric"
                strTypeAdo = "adnumeric"
            Case "nvarchar"
                strTypeAdo = "advarwchar"
            Case "real"
                strTypeAdo = "adsingle"
            Case "smalldatetime"
                strTypeAdo = "addbtimestamp"
            Case "smallint"
                strTypeAdo = "adsmallint"
            Case "smallmoney"
                strTypeAdo = "adcurrency"
            Case "sql_variant"
                strTypeAdo = "advariant"
            Case "text"
                strTypeAdo = "adlongvarchar"
            ' "timestamp" is treated as binary data, not a date: it becomes "adbinary", and
            ' GetDataTypeAdo2MsSql turns that back into "binary".
            Case "timestamp"
                strTypeAdo = "adbinary"
            Case "tinyint"
                strTypeAdo = "adunsignedtinyint"
            Case "uniqueidentifier"
                strTypeAdo = "adguid"
            Case "varbinary"
                strTypeAdo = "advarbinary"
            Case "varchar"
                strTypeAdo = "advarchar"
        End Select

        Return strTypeAdo

    End Function

    '转换数据类型到SqlServer
    Public Function GetDataTypeAdo2MsSql(ByVal strType As String) As String

        ' Unlike the reverse lookup, this always returns a non-empty name. Any unlisted input,
        ' including "", becomes "varchar", so callers cannot use an empty result to spot an
        ' unknown type.
        Dim strTypeMsSql As String = ""

        Select Case strType
            Case "adbigint"
                strTypeMsSql = "bigint"
            Case "adbinary"
                strTypeMsSql = "binary"
            Case "adboolean"
                strTypeMsSql = "bit"
            Case "adchar"
                strTypeMsSql = "char"
            Case "adcurrency"
                strTypeMsSql = "money"
            Case "addate"
                strTypeMsSql = "datetime"
            Case "addbtimestamp"
                strTypeMsSql = "smalldatetime"
            Case "addecimal"
                strTypeMsSql = "decimal"
            Case "addouble"
                strTypeMsSql = "float"
            Case "adguid"
                strTypeMsSql = "uniqueidentifier"
            ' "adidispatch" has no SQL Server column type here and yields the literal text "none",
            ' which callers would have to test for themselves.
            Case "adidispatch"
                strTypeMsSql = "none"
            Case "adinteger"
                strTypeMsSql = "int"
            Case "adlongvarbinary"
                strTypeMsSql = "image"
            Case "adlongvarchar"
                strTypeMsSql = "text"
            Case "adlongvarwchar"
                strTypeMsSql = "ntext"
            Case "adnumeric"
                strTypeMsSql = "decimal"
            Case "adsingle"
                strTypeMsSql = "real"
            Case "adsmallint"
                strTypeMsSql = "smallint"
            Case "adunsignedtinyint"
                strTypeMsSql = "tinyint"
            Case "advarbinary"
                strTypeMsSql = "varbinary"
            Case "advarchar"
                strTypeMsSql = "varchar"
            Case "advariant"
                strTypeMsSql = "sql_variant"
            Case "advarwchar"
                strTypeMsSql = "nvarchar"
            Case "adwchar"
                strTypeMsSql = "nchar"
            ' The fallback gives unknown types a character column rather than an empty type name.
            Case Else
                strTypeMsSql = "varchar"

        End Select

        Return strTypeMsSql

    End Function

    '转换数据类型从Oracle到通用类型
    Public Function GetDataTypeOracle2Ado(ByVal strType As String) As String

        ' Oracle "number", "integer", "smallint" and "decimal" all map to "adnumeric", which
        ' GetDataTypeAdo2Oracle turns into "decimal". After a round trip, "integer" comes back as
        ' "decimal", not "integer". An unlisted name returns "".
        Dim strTypeAdo As String = ""

        Select Case strType
            Case "char"
                strTypeAdo = "adchar"
            Case "date"
                strTypeAdo = "addbtimestamp"
            Case "decimal"
                strTypeAdo = "adnumeric"
            ' "decimal *" matches only an input that carries that suffix; plain "decimal" is
            ' taken by the case above.
            Case "decimal *"
                strTypeAdo = "addecimal"
            Case "float"
                strTypeAdo = "addouble"
            Case "int"
                strTypeAdo = "adinteger"
            Case "integer"
                strTypeAdo = "adnumeric"
            Case "long"
                strTypeAdo = "adlongvarchar"
            Case "long raw"
                strTypeAdo = "adlongvarbinary"
            Case "nclob"
                strTypeAdo = "adlongvarwchar"
            Case "number"
                strTypeAdo = "adnumeric"
            Case "nvarchar2"
                strTypeAdo = "advarwchar"
            Case "raw"
                strTypeAdo = "adbinary"
            Case "smallint"
                strTypeAdo = "adnumeric"
            Case "varchar"
                strTypeAdo = "advarchar"
            ' "varchar2" maps to "advariant", and GetDataTypeAdo2Oracle maps "advariant" back to
            ' "varchar2". The pair round-trips even though SQL Server would read "advariant" as
            ' "sql_variant".
            Case "varchar2"
                strTypeAdo = "advariant"
        End Select

        Return strTypeAdo

    End Function

    '转换数据类型到Oracle
    Public Function GetDataTypeAdo2Oracle(ByVal strType As String) As String

        ' Thirteen ADO-style names (those for big and small integers, booleans, currency,
        ' "addate", GUIDs, single-precision floats, tiny integers, varbinary and fixed wide
        ' characters) yield the literal "none". So a SQL Server "bit" passed through
        ' GetDataTypeMsSql2Ado and then here gives "none", not an Oracle type.
        Dim strTypeOracle As String = ""

        Select Case strType
            Case "adbigint"
                strTypeOracle = "none"
            Case "adbinary"
                strTypeOracle = "raw"
            Case "adboolean"
                strTypeOracle = "none"
            Case "adchar"
                strTypeOracle = "char"
            Case "adcurrency"
                strTypeOracle = "none"
            Case "addate"
                strTypeOracle = "none"
            Case "addbtimestamp"
                strTypeOracle = "date"
            Case "addecimal"
                strTypeOracle = "decimal"
            Case "addouble"
                strTypeOracle = "float"
            Case "adguid"
                strTypeOracle = "none"
            Case "adidispatch"
                strTypeOracle = "none"
            Case "adinteger"
                strTypeOracle = "int"
            Case "adlongvarbinary"
                strTypeOracle = "long raw"
            Case "adlongvarchar"
                strTypeOracle = "long"
            Case "adlongvarwchar"
                strTypeOracle = "nclob"
            Case "adnumeric"
                strTypeOracle = "decimal"
            Case "adsingle"
                strTypeOracle = "none"
            Case "adsmallint"
                strTypeOracle = "none"
            Case "adunsignedtinyint"
                strTypeOracle = "none"
            Case "advarbinary"
                strTypeOracle = "none"
            Case "advarchar"
                strTypeOracle = "varchar"
            Case "advariant"
                strTypeOracle = "varchar2"
            Case "advarwchar"
                strTypeOracle = "nvarchar2"
            Case "adwchar"
                strTypeOracle = "none"
            ' As with the SQL Server converter, an unlisted or empty input falls back to
            ' "varchar".
            Case Else
                strTypeOracle = "varchar"
        End Select

        Return strTypeOracle

    End Function

    '转换数据类型从Access2Ado
    Public Function GetDataTypeAccess2Ado(ByVal strType As String) As String

        ' Several Access names share one ADO-style name: "autonumber", "integer" and "long" all
        ' give "adinteger", and "hyperlink" and "memo" both give "adlongvarchar".
        ' GetDataTypeAdo2Access returns "integer" and "memo" for these, so "long" and "hyperlink"
        ' do not survive a round trip. An unlisted name returns "".
        Dim strTypeAdo As String = ""

        Select Case strType
            Case "autonumber"
                strTypeAdo = "adinteger"
            Case "byte"
                strTypeAdo = "adunsignedtinyint"
            Case "currency"
                strTypeAdo = "adcurrency"
            Case "date"
                strTypeAdo = "addate"
            Case "datetime"
                strTypeAdo = "addbtimestamp"
            Case "decimal"
                strTypeAdo = "adnumeric"
            Case "double"
                strTypeAdo = "addouble"
            Case "hyperlink"
                strTypeAdo = "adlongvarchar"
            ' A string Select Case takes the first equal case, so "integer" yields "adinteger"
            ' here.
            Case "integer"
                strTypeAdo = "adinteger"
            Case "integer"
                strTypeAdo = "adsmallint"
            Case "long"
                strTypeAdo = "adinteger"
            Case "memo"
                strTypeAdo = "adlongvarchar"
            Case "oleobject"
                strTypeAdo = "adlongvarbinary"
            Case "replicationid"
                strTypeAdo = "advarbinary"
            Case "single"
                strTypeAdo = "adsingle"
            Case "text"
                strTypeAdo = "advarchar"
            Case "yesno"
                strTypeAdo = "adboolean"
        End Select

        Return strTypeAdo

    End Function

    '转换数据类型到Access
    Public Function GetDataTypeAdo2Access(ByVal strType As String) As String

        ' Many ADO-style names collapse to one Access name. All wide and narrow character types
        ' and "advariant" become "text", and the binary, long binary and "adidispatch" types
        ' become "oleobject". "adbigint", "adinteger" and "adsmallint" all become "integer".
        Dim strTypeAccess As String = ""

        Select Case strType
            Case "adbigint"
                strTypeAccess = "integer"
            Case "adbinary"
                strTypeAccess = "oleobject"
            Case "adboolean"
                strTypeAccess = "yesno"
            Case "adchar"
                strTypeAccess = "text"
            Case "adcurrency"
                strTypeAccess = "currency"
            Case "addate"
                strTypeAccess = "date"
            Case "addbtimestamp"
                strTypeAccess = "datetime"
            Case "addecimal"
                strTypeAccess = "decimal"
            Case "addouble"
                strTypeAccess = "double"
            Case "adguid"
                strTypeAccess = "replicationid"
            Case "adidispatch"
                strTypeAccess = "oleobject"
            Case "adinteger"
                strTypeAccess = "integer"
            Case "adlongvarbinary"
                strTypeAccess = "oleobject"
            Case "adlongvarchar"
                strTypeAccess = "memo"
            Case "adlongvarwchar"
                strTypeAccess = "memo"
            Case "adnumeric"
                strTypeAccess = "decimal"
            Case "adsingle"
                strTypeAccess = "single"
            Case "adsmallint"
                strTypeAccess = "integer"
            Case "adunsignedtinyint"
                strTypeAccess = "byte"
            ' Both "advarbinary" and "adguid" become "replicationid", while GetDataTypeAccess2Ado
            ' maps "replicationid" only to "advarbinary", so a GUID column returns as varbinary
            ' after a round trip.
            Case "advarbinary"
                strTypeAccess = "replicationid"
            Case "advarchar"
                strTypeAccess = "text"
            Case "advariant"
                strTypeAccess = "text"
            Case "advarwchar"
                strTypeAccess = "text"
            Case "adwchar"
                strTypeAccess = "text"
            ' Any unlisted or empty input becomes "text", so, like the SQL Server and Oracle
            ' converters, this never returns an empty string.
            Case Else
                strTypeAccess = "text"
        End Select

        Return strTypeAccess

    End Function

    ''' <summary>
    ''' Describes one column of one table, with every part held as a String. The type name, length,
    ''' precision and scale fields line up with the values GetDataTypeAdoDataLen chooses between.
    ''' </summary>
    Public Structure stTableDefine
        Dim strTableName As String
        Dim strFieldName As String
        Dim strTypeName As String
        Dim strTypeLen As String
        Dim strTypePrec As String
        Dim strTypeScale As String
    End Structure

End Class
