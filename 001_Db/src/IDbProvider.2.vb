' Provider abstraction for the database layer. It exposes the connection settings and creates a
' connection, a command bound to a connection and transaction, an adapter, a command builder and a
' parameter built from a stored-procedure description.
Imports WelsaLio.Db
Imports System.Data.Common

Friend Interface IDbProvider
    ReadOnly Property Connection As WelsaLio.Db.S_Connection
    Function CreateConnection() As System.Data.Common.DbConnection

    Function CreateCommand(sql As String, connection As DbConnection, transaction As DbTransaction) As DbCommand
    Function CreateDataAdapter(sql As String, connection As DbConnection) As DbDataAdapter

    Function CreateCommandBuilder(adapter As DbDataAdapter) As DbCommandBuilder

    Function CreateParameter(ByRef procedure As WelsaLio.Db.S_StoredProcedure) As DbParameter
End Interface
