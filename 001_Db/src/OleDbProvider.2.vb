' Builds an OLE DB connection string once from S_Connection and creates OLE DB connections,
' commands, adapters, command builders and parameters behind the generic ADO.NET types. Callers
' must pass OLE DB objects, because each DirectCast throws InvalidCastException for other
' providers. A shared table maps a parameter's FieldType ordinal to an OleDbType for output
' parameters.
Imports WelsaLio.Db, WelsaLio._Folder, System.Data.Common, System.Data.OleDb

''' <summary>定義連接訪問 Access 數據庫連接的類。</summary>
Friend NotInheritable Class OleDbProvider : Implements IDbProvider


	''' <summary>構造訪問 Access 數據庫的實現。</summary>
	Public Sub New(ByRef connection As S_Connection)

		_connection = connection
		' The string is built once here, so CreateConnection does no further work per call.
		_connectionString = BuildConnectionString(connection)

	End Sub  '  New


	Private ReadOnly _connection As S_Connection

	Private ReadOnly _connectionString As String

	Private Shared ReadOnly _oleDbTypes As OleDbType()

	Private Function BuildConnectionString(connection As S_Connection) As String

		'  構造連接字符串。
		Dim result = ResourceStrings.GetString(-1118828689) & _BackslashAdd(connection.Server) & ResourceStrings.GetString(-1118828645)

		' The prefix and value are added only when ExtendedProperties is non-empty, so an empty
		' value leaves no stray key.
		If Not String.IsNullOrEmpty(connection.ExtendedProperties) Then
			result &= ResourceStrings.GetString(-1118828653) & connection.ExtendedProperties
		End If

		' Extra is appended verbatim with no separator added, so it must carry its own.
		If Not String.IsNullOrEmpty(connection.Extra) Then
			result &= connection.Extra
		End If

		Return result

	End Function  '  BuildConnectionString


#Region "實現接口"

	''' <summary>創建語句。</summary>
	Public Function CreateCommand _
		(sql As String, _
		connection As DbConnection, _
		transaction As DbTransaction) _
		As DbCommand _
		Implements IDbProvider.CreateCommand

		' With a transaction, the command is bound to it. Without one, the two-argument
		' constructor is used.
		If transaction Is Nothing Then
			Return New OleDbCommand(sql, _
					DirectCast(connection, OleDbConnection))
		Else
			Return New OleDbCommand(sql, _
					DirectCast(connection, OleDbConnection), _
					DirectCast(transaction, OleDbTransaction))
		End If

	End Function  ' CreateCommand

	''' <summary>創建語句生成器。</summary>
	Public Function CreateCommandBuilder _
		(adapter As DbDataAdapter) _
		As DbCommandBuilder _
		Implements IDbProvider.CreateCommandBuilder

		Return New OleDbCommandBuilder(DirectCast(adapter, OleDbDataAdapter))

	End Function  ' CreateCommandBuilder

	''' <summary>創建連接。</summary>
	Public Function CreateConnection() As DbConnection _
		Implements IDbProvider.CreateConnection

		' Every call returns a new, unopened connection that the caller owns.
		Return New OleDbConnection(_connectionString)

	End Function  ' CreateConnection

	''' <summary>創建數據適配器。</summary>
	Public Function CreateDataAdapter _
		(sql As String, connection As DbConnection) As DbDataAdapter _
		Implements IDbProvider.CreateDataAdapter

		Return New OleDbDataAdapter(sql, DirectCast(connection, OleDbConnection))

	End Function  ' CreateDataAdapter

#End Region


	Friend Shared Function GetOleDbTypes() As OleDbType()
		Return _oleDbTypes
	End Function

	Public ReadOnly Property Connection As S_Connection _
		Implements IDbProvider.Connection
		Get
			Return _connection
		End Get
	End Property

	''' <summary>創建存儲過程參數。</summary>
	Public Function CreateParameter(ByRef parameter As S_StoredProcedure) _
		As DbParameter Implements IDbProvider.CreateParameter
		' Any direction other than Output passes the value and lets OLE DB infer the type. Output
		' uses the table by FieldType's integer value, so value 1 gives OleDbType.Integer. A value
		' outside 0–10 raises IndexOutOfRangeException.
		If (parameter.Direction <> ParameterDirection.Output) Then
			Return New OleDbParameter(parameter.FieldName, parameter.FieldValue)
		Else
			Return New OleDbParameter(parameter.FieldName, _
					GetOleDbTypes()(CInt(parameter.FieldType)))
		End If
	End Function

	Shared Sub New()
		' Order matters: the position is the FieldType ordinal used by CreateParameter.
		_oleDbTypes = { _
			OleDbType.SmallInt, _
			OleDbType.Integer, _
			OleDbType.BigInt, _
			OleDbType.Binary, _
			OleDbType.Double, _
			OleDbType.VarBinary, _
			OleDbType.Date, _
			OleDbType.Decimal, _
			OleDbType.DBDate, _
			OleDbType.VarChar, _
			OleDbType.DBTimeStamp}
	End Sub  '  Shared New
End Class
