Namespace Global.WelsaLio._Global
''' <summary>
''' Type names CDriverSql._TBL_FieldList matches (VarName: lower-case .NET type names, as
''' DataColumn.DataType.Name.ToLower gives them) and the type names it writes into TypeStr.
''' </summary>
Friend Module Consts
    ''' <summary>
    ''' A lowered type name with no constant here, such as "single" or "uint32", matches none of
    ''' these values.
    ''' </summary>
    Public Const TXT_VarName_Decimal As String = "decimal"
    Public Const TXT_VarName_Double As String = "double"
    Public Const TXT_VarName_String As String = "string"
    Public Const TXT_VarName_Int32 As String = "int32"
    Public Const TXT_VarName_Int16 As String = "int16"
    Public Const TXT_VarName_Int64 As String = "int64"
    Public Const TXT_VarName_Byte As String = "byte"
    Public Const TXT_VarName_Boolean As String = "boolean"
    Public Const TXT_VarName_DateTime As String = "datetime"

    ''' <summary>
    ''' Where Visual Basic has its own keyword, these values use it: Integer for Int32, Short for
    ''' Int16 and Long for Int64. Double, String, Byte and Boolean are spelled the same either way.
    ''' DateTime keeps the .NET name, although Visual Basic's keyword for that type is Date.
    ''' </summary>
    Public Const TXT_NetName_Number_Double As String = "Double"
    Public Const TXT_NetName_String As String = "String"
    Public Const TXT_NetName_Number_Integer As String = "Integer"
    Public Const TXT_NetName_Number_Short As String = "Short"
    Public Const TXT_NetName_Number_Long As String = "Long"
    Public Const TXT_NetName_Number_Byte As String = "Byte"
    Public Const TXT_NetName_Boolean As String = "Boolean"
    Public Const TXT_NetName_DateTime As String = "DateTime"
End Module
End Namespace
