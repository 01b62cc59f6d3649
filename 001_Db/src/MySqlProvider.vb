' Builds MySQL connections, commands, data adapters, command builders and parameters from one
' S_Connection. The constructor composes the connection string once and every CreateConnection
' call reuses it, so later changes to the stored S_Connection never reach it. The other factory
' methods cast their DbConnection, DbTransaction or DbDataAdapter arguments to the MySQL types, so
' objects from another provider raise InvalidCastException.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Data.Common

Imports MySql.Data.MySqlClient
Imports MySql.Data.Types
Imports WelsaLio.Db

Friend NotInheritable Class MySqlProvider
    Implements IDbProvider

    ''' <summary>
    ''' CreateParameter indexes this table with the numeric FieldType of Output parameters, so each
    ''' entry's position is its meaning and reordering the table changes the parameter types.
    ''' </summary>
    Private Shared ReadOnly _mySqlTypes As MySqlDbType() = New MySqlDbType() {
        MySqlDbType.Int16, MySqlDbType.Int32, MySqlDbType.Int64, CType(754, MySqlDbType),
        MySqlDbType.Double, CType(753, MySqlDbType), MySqlDbType.DateTime, MySqlDbType.Decimal,
        MySqlDbType.Date, MySqlDbType.VarChar, MySqlDbType.Timestamp}

    Private ReadOnly _connection As S_Connection
    Private ReadOnly _connectionString As String

    Private Function BuildConnectionString(ByRef connection As S_Connection) As String
        ' A Port or TimeOut that is not positive falls back to 3306 and 3 seconds; with Port 0 and
        ' TimeOut 0 the string holds port=3306 and Connect Timeout=3.
        Dim i32Port As Integer = If(connection.Port > 0, connection.Port, 3306)
        Dim i32Timeout As Integer = If(connection.TimeOut > 0, connection.TimeOut, 3)
        Dim s As String = String.Format(
            "Server={0};Database={1};Uid={2};Pwd={3};port={4};Convert Zero Datetime=True;Connect Timeout={5};Min Pool Size=1;Max Pool Size=100;Connection Lifetime=0;Pooling=true;",
            connection.Server,
            connection.Schema,
            connection.User,
            connection.Password,
            i32Port,
            i32Timeout)

        If (Not String.IsNullOrEmpty(connection.ExtendedProperties)) Then
            s &= ";" & connection.ExtendedProperties
        End If

        ' Extra is appended directly after whatever precedes it, with no separator added.
        If (Not String.IsNullOrEmpty(connection.Extra)) Then
            s &= connection.Extra
        End If

        Return s
    End Function

    Public Sub New(ByRef connection As S_Connection)
        _connection = connection
        _connectionString = BuildConnectionString(connection)
    End Sub

    Public Function CreateConnection() As DbConnection Implements IDbProvider.CreateConnection
        Return New MySqlConnection(_connectionString)
    End Function

    Public Function CreateCommand(sql As String, connection As DbConnection,
                                  transaction As DbTransaction) As DbCommand _
        Implements IDbProvider.CreateCommand
        If (transaction Is Nothing) Then
            Return New MySqlCommand(sql, DirectCast(connection, MySqlConnection))
        Else
            Return New MySqlCommand(sql, DirectCast(connection, MySqlConnection),
                                    DirectCast(transaction, MySqlTransaction))
        End If
    End Function

    Public Function CreateDataAdapter(sql As String, connection As DbConnection) As DbDataAdapter _
        Implements IDbProvider.CreateDataAdapter
        Return New MySqlDataAdapter(sql, DirectCast(connection, MySqlConnection))
    End Function

    Public Function CreateCommandBuilder(adapter As DbDataAdapter) As DbCommandBuilder _
        Implements IDbProvider.CreateCommandBuilder
        Return New MySqlCommandBuilder(DirectCast(adapter, MySqlDataAdapter))
    End Function

    Public Function CreateParameter(ByRef procedure As S_StoredProcedure) As DbParameter _
        Implements IDbProvider.CreateParameter
        ' Input, InputOutput and ReturnValue parameters carry the value. Only Output parameters
        ' are built from a type, found by using FieldType as an index into the table, which throws
        ' if the index falls outside it.
        If (procedure.Direction <> ParameterDirection.Output) Then
            Return New MySqlParameter(procedure.FieldName, procedure.FieldValue)
        End If

        Return New MySqlParameter(procedure.FieldName, GetMySqlTypes()(CInt(procedure.FieldType)))
    End Function

    Public ReadOnly Property Connection As S_Connection _
        Implements IDbProvider.Connection
        Get
            Return _connection
        End Get
    End Property

    ''' <summary>
    ''' Returns the shared array itself, not a copy, so a caller that writes into it changes the
    ''' type every later Output parameter gets.
    ''' </summary>
    Friend Shared Function GetMySqlTypes() As MySqlDbType()
        Return _mySqlTypes
    End Function
End Class
