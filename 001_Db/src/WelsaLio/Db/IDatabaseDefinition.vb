Namespace WelsaLio.Db
''' <summary>
''' One engine's definition behind CDatabase: opens the connection, runs commands and keeps the
''' tables opened by index.
''' </summary>
Public Interface IDatabaseDefinition
    ''' <summary>
    ''' Both refresh events carry the same kind of table index that the _TBL_ members take, so a
    ''' handler can tell which open table the event concerns.
    ''' </summary>
    Event _evRefreshStart(iIndex As Integer)
    Event _evRefreshEnd(iIndex As Integer)

    ReadOnly Property _DB_ElapsedMilliseconds As Long
    ReadOnly Property _TBL_ElapsedMilliseconds(index As Integer) As Long
    ''' <summary>
    ''' The adapter and data set are read and replaced per table index, the index passed to
    ''' _TBL_Open. Each open table therefore owns its own pair until _TBL_Close is called for that
    ''' index.
    ''' </summary>
    Property _TBL_Adapter(index As Integer) As DbDataAdapter
    Property _TBL_DataSet(index As Integer) As DataSet

    Function _Conv_DateTimeToObject(value As Date) As Object
    Function _Conv_IfToStr(condition As String, truePart As String, falsePart As String) As String
    Function _TBL_FieldList(tableName As String) As S_DBField()
    Sub _DB_Close()
    Function _DB_CommandExecute(sql As String, ByRef lastInsertedId As Long) As Long
    Function _DB_CommandOpen(sql As String) As DbCommand
    ''' <summary>
    ''' The Sub overload takes the settings and the Function overload returns the DbConnection.
    ''' S_Connection is a structure passed by value, so later changes to the caller's copy don't
    ''' reach the definition.
    ''' </summary>
    Sub _DB_Connection(connection As S_Connection)
    Function _DB_Connection() As DbConnection
    Function _DB_IsOpen() As Boolean
    Function _DB_Open() As Boolean
    Function _DB_ScriptExecute(sql As String) As Long
    Function _DB_StoredProcedureExecute(sql As String, ByRef procedures As List(Of S_StoredProcedure)) As Boolean
    ''' <summary>
    ''' TRANSACTION_START, TRANSACTION_COMMIT and TRANSACTION_ROLLBACK equal Begin, Commit and
    ''' RollBack, so either spelling passes the same action.
    ''' </summary>
    Function _DB_Transaction(action As EnumTransaction) As Boolean
    Sub _Dispose()
    Sub _TBL_Close(index As Integer)
    Function _TBL_CommandBuilderOpen(index As Integer, flag As Boolean) As DbCommandBuilder
    Function _TBL_Open(index As Integer, sql As String) As Boolean
    Function _TBL_Refresh(index As Integer) As Boolean
End Interface
End Namespace
