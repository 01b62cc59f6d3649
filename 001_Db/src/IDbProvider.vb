' Factory contract through which drivers obtain provider-specific connections, commands, adapters,
' command builders and parameters, along with the connection settings they were built from.
Imports WelsaLio.Db

Friend Interface IDbProvider
#Region " _NewConnString "

    Function CreateConnection() As System.Data.Common.DbConnection
    Function CreateCommand(sql As String, conn As System.Data.Common.DbConnection, transaction As System.Data.Common.DbTransaction) As System.Data.Common.DbCommand
    Function CreateDataAdapter(sql As String, conn As System.Data.Common.DbConnection) As System.Data.Common.DbDataAdapter
    Function CreateCommandBuilder(adapter As System.Data.Common.DbDataAdapter) As System.Data.Common.DbCommandBuilder
    ''' <summary>
    ''' In the OLE DB implementation, output parameters receive a type and no value.
    ''' </summary>
    Function CreateParameter(procedureParameter As S_StoredProcedure) As System.Data.Common.DbParameter
#End Region

    ReadOnly Property Connection As S_Connection

End Interface
