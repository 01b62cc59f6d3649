Namespace WelsaLio.Db
''' <summary>
''' Connection settings. A structure: callers copy it, change the copy and write it back.
''' </summary>
Public Structure S_Connection
    Public Type As EnumType
    Public Server As String
    Public Schema As String
    Public User As String
    Public Password As String
    Public Port As Integer
    Public TimeOut As Integer
    Public ExtendedProperties As String
    Public Extra As String
    Public Extension As String
    Public MultiThreadEnvironment As Boolean
End Structure

''' <summary>
''' One field of a table, as read by _TBL_FieldList and written by _DB_FieldAddModify.
''' </summary>
Public Structure S_DBField
    Public Name As String
    Public Type As TypeCode
    Public TypeStr As String
    Public Size As Long
    Public Unsigned As Boolean
    Public NotNull As Boolean
    Public DefaultValue As Object
End Structure

''' <summary>
''' One stored-procedure parameter; ReturnValue receives output values.
''' </summary>
Public Structure S_StoredProcedure
    Public FieldName As String
    Public FieldValue As Object
    Public FieldType As EnumVarType
    Public Direction As ParameterDirection
    Public ReturnValue As Object
End Structure

''' <summary>
''' A field name and its value, already written as an SQL literal.
''' </summary>
Public Structure S_FieldValue
    Public Name As String
    Public Value As String
End Structure
End Namespace
