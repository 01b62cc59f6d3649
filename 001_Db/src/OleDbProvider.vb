' OLE DB implementation of the provider factory. It builds the connection string once, from the
' connection settings, and every connection it creates uses that string. Commands, adapters and
' command builders are plain OLE DB objects around the SQL, connection and optional transaction
' the caller passes. Stored-procedure parameters are created either from their value or, for
' output parameters, from a type looked up in a fixed table.
Imports System.Data.Common
Imports System.Data.OleDb
Imports WelsaLio._Folder
Imports WelsaLio.Db

Friend NotInheritable Class OleDbProvider
    Implements IDbProvider

    Private ReadOnly _connection As S_Connection

#Region " _NewConnString "

    ''' <summary>
    ''' Computed once in the constructor, so later changes to the settings object are not picked up.
    ''' </summary>
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' The eleven entries line up in order with EnumVarType's eleven base members. For example, a
    ''' field type of 4 (Double) selects OleDbType.Double, and 8 (Date) selects DBTimeStamp's
    ''' neighbour DBDate.
    ''' </summary>
    Private Shared ReadOnly _oleDbTypes As OleDbType() = New OleDbType() {
    OleDbType.SmallInt,
    OleDbType.Integer,
    OleDbType.BigInt,
    OleDbType.Binary,
    OleDbType.Double,
    OleDbType.VarBinary,
    OleDbType.Date,
    OleDbType.Decimal,
    OleDbType.DBDate,
    OleDbType.VarChar,
    OleDbType.DBTimeStamp}

    Public Sub New(connectionData As S_Connection)
        _connection = connectionData
        _connectionString = BuildConnectionString(connectionData)
    End Sub

    Private Function BuildConnectionString(connectionData As S_Connection) As String
        Dim connectionString As String

        ' Two fixed pieces surround the server value, which is first passed through _BackslashAdd.
        connectionString = ErrorMessages.GetText(1033733531) & _BackslashAdd(connectionData.Server) & ErrorMessages.GetText(1033733486)

        If String.IsNullOrEmpty(connectionData.ExtendedProperties) = False Then
            ' The extended properties are added, after a further fixed piece, only when they are
            ' non-empty.
            connectionString &= ErrorMessages.GetText(1033733478) & connectionData.ExtendedProperties
        End If

        If String.IsNullOrEmpty(connectionData.Extra) = False Then
            ' Extra is appended as-is, last, so it must already carry any separator it needs.
            connectionString &= connectionData.Extra
        End If

        Return connectionString
    End Function

#End Region

    Public Function CreateCommand(sql As String, conn As DbConnection, transaction As DbTransaction) As DbCommand Implements IDbProvider.CreateCommand
        ' Without a transaction the two-argument constructor is used, so the command is not
        ' enlisted in any transaction.
        If transaction IsNot Nothing Then

            Return New OleDbCommand(sql, conn, transaction)
        Else

            Return New OleDbCommand(sql, conn)
        End If
    End Function

    Public Function CreateCommandBuilder(adapter As DbDataAdapter) As DbCommandBuilder Implements IDbProvider.CreateCommandBuilder
        Return New OleDbCommandBuilder(adapter)
    End Function

    Public Function CreateConnection() As DbConnection Implements IDbProvider.CreateConnection
        ' Each call returns a new, unopened connection; disposing it is up to the caller.
        Return New OleDbConnection(_connectionString)
    End Function

    Public Function CreateDataAdapter(sql As String, conn As DbConnection) As DbDataAdapter Implements IDbProvider.CreateDataAdapter
        Return New OleDbDataAdapter(sql, conn)
    End Function


    Public Function CreateParameter(procedureParameter As S_StoredProcedure) As DbParameter Implements IDbProvider.CreateParameter
        ' Input, InputOutput and ReturnValue parameters carry the value. Only Output parameters
        ' carry a type instead, and a field type outside 0 to 10 throws IndexOutOfRangeException.
        If procedureParameter.Direction <> ParameterDirection.Output Then
            Return New OleDbParameter(procedureParameter.FieldName, procedureParameter.FieldValue)
        Else
            Return New OleDbParameter(procedureParameter.FieldName, GetOleDbTypes()(procedureParameter.FieldType))
        End If
    End Function

    Public ReadOnly Property Connection As S_Connection Implements IDbProvider.Connection
        Get
            Return _connection
        End Get
    End Property

    Friend Shared Function GetOleDbTypes() As OleDbType()
        Return _oleDbTypes
    End Function

End Class
