' Exposes a MySQL-backed driver through IDatabaseDefinition, with subclasses supplying the date
' conversion, conditional-expression text and field lists. The constructor builds one driver, and
' database-level commands, stored procedures and transactions all go through it. Each table loaded
' by _TBL_Open is kept as a QueryResult in a lock-guarded list at the index the caller chose, and
' the adapter, data set, refresh and timing members look it up there. Most driver calls are
' wrapped in TryInvoke, which turns an exception into a False or zero result and leaves the
' exception in modError._Exception. After _DB_Close the driver is Nothing, and later calls return
' False or 0.
Imports System.Data.Common
Imports WelsaLio._Date.modDate
Imports WelsaLio._Error
Imports WelsaLio.Db
Imports WelsaLio.Enums
Imports WelsaLio.Extensions
Imports WelsaLio.Logging
Imports MySql.Data.MySqlClient

Friend MustInherit Class DatabaseDefinition
    Implements IDatabaseDefinition

#Region " Internal Constructors "
    Friend Sub New(ByVal _Provider As IDbProvider)
        ' Creates the single driver shared by every database and table operation; only _DB_Close
        ' replaces it, by setting it to Nothing.
        Me._ConnectionManager = New MySqlDatabase(_Provider, Me.Logger)
    End Sub
#End Region

#Region " IDatabaseDefinition Events "
    ''' <summary>
    ''' Raised by _TBL_Refresh before it looks up the table, so it fires even for an index with no
    ''' open table.
    ''' </summary>
    Public Event _evRefreshStart(ByVal TableIndex As Integer) Implements _
        IDatabaseDefinition._evRefreshStart

    ''' <summary>
    ''' Raised after the refresh attempt, whether it succeeded, failed or found no table.
    ''' </summary>
    Public Event _evRefreshEnd(ByVal TableIndex As Integer) Implements _
        IDatabaseDefinition._evRefreshEnd
#End Region

#Region " Abstract Members "
    Public MustOverride Function _Conv_DateTimeToObject(ByVal Value As DateTime) As Object Implements _
        IDatabaseDefinition._Conv_DateTimeToObject

    Public MustOverride Function _Conv_IfToStr(ByVal Condition As String,
                                               ByVal TrueValue As String,
                                               ByVal FalseValue As String) As String Implements _
        IDatabaseDefinition._Conv_IfToStr

    Public MustOverride Function _TBL_FieldList(ByVal TableName As String) As S_DBField() Implements _
        IDatabaseDefinition._TBL_FieldList
#End Region

#Region " Private Methods "
    ''' <summary>
    ''' Disposes the driver; the caller must drop its own reference afterwards, as _DB_Close does.
    ''' </summary>
    Private Sub _CloseConnections(ByVal _Manager As DatabaseDriver)
        _Manager.DisposeAndForget()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the index is outside the list or its slot was never filled or was
    ''' cleared by _TBL_Close. With three entries, index 3 or -1 gives Nothing.
    ''' </summary>
    Private Function _TBL_GetConnection(ByVal TableIndex As Integer) As QueryResult
        Dim _Connection As QueryResult = Nothing

        SyncLock Me._TableConnections
            If TableIndex >= 0 AndAlso TableIndex < Me._TableConnections.Count Then
                _Connection = Me._TableConnections(TableIndex)
            End If
        End SyncLock

        Return _Connection
    End Function
#End Region

#Region " Protected Subs "
    Protected Function GetDriver() As DatabaseDriver
        Return Me._ConnectionManager
    End Function
#End Region

#Region " Protected Functions "
    ' Helper Functions
    Protected Function TryInvoke(Of TParam1, TParam2, TRet)(ByVal _Func As Func(Of TParam1,
                                                                                 TParam2,
                                                                                 TRet),
                                                            ByVal f_param1 As TParam1,
                                                            ByVal f_param2 As TParam2,
                                                            ByRef _Returned As TRet) As Boolean

        ' Exceptions are not rethrown: the caller sees False, _Returned is reset to its default,
        ' and the exception stays in modError._Exception for inspection.
        Try
            _Returned = _Func(f_param1, f_param2)
            Return True
        Catch ex As Global.System.Exception
            modError._Exception = ex
            _Returned = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' One-parameter form with the same contract as the overload above.
    ''' </summary>
    Protected Function TryInvoke(Of TParam1, TRet)(ByVal _Func As Func(Of TParam1, TRet),
                                                   ByVal f_param1 As TParam1,
                                                   ByRef _Returned As TRet) As Boolean

        Try
            _Returned = _Func(f_param1)
            Return True
        Catch ex As Global.System.Exception
            modError._Exception = ex
            _Returned = Nothing
            Return False
        End Try
    End Function
#End Region

#Region " Database Status "
    Public ReadOnly Property _DB_ElapsedMilliseconds As Long Implements IDatabaseDefinition._DB_ElapsedMilliseconds

        Get
            Dim _Open_DatabaseConnection As DatabaseDriver = GetDriver()
            If _Open_DatabaseConnection Is Nothing Then
                Return 0
            End If

            ' Time since the driver's last recorded activity; 0 once the database is closed.
            Return _ElapsedMilliseconds(_Open_DatabaseConnection.GetLastActivity())
        End Get
    End Property
#End Region

#Region " Table Commands "
    ' Table Access
    Public Property _TBL_Adapter(ByVal TableIndex As Integer) As DbDataAdapter Implements IDatabaseDefinition._TBL_Adapter
        Get
            Dim _Open_TableConnection As QueryResult = Me._TBL_GetConnection(TableIndex)
            If _Open_TableConnection Is Nothing Then Return Nothing
            ' Each read wraps the stored result in a new GuardedDataAdapter; the property cannot
            ' be set.
            Return New GuardedDataAdapter(_Open_TableConnection)
        End Get
        Set(ByVal Value As DbDataAdapter)
            Throw New NotSupportedException()
        End Set
    End Property

    Public Property _TBL_DataSet(ByVal TableIndex As Integer) As DataSet Implements IDatabaseDefinition._TBL_DataSet
        Get
            Dim _Open_TableConnection As QueryResult = Me._TBL_GetConnection(TableIndex)
            If _Open_TableConnection Is Nothing Then Return Nothing
            ' Returns the DataSet held by the table's result, or Nothing when no table is open at
            ' that index.
            Return _Open_TableConnection.GetDataSet()
        End Get
        Set(ByVal Value As DataSet)
            Throw New NotSupportedException()
        End Set
    End Property

    ' Table Status
    Public ReadOnly Property _TBL_ElapsedMilliseconds(ByVal TableIndex As Integer) As Long _
        Implements IDatabaseDefinition._TBL_ElapsedMilliseconds

        Get
            Dim _Open_TableConnection As QueryResult = Me._TBL_GetConnection(TableIndex)
            If _Open_TableConnection IsNot Nothing Then
                _Open_TableConnection.GetCreatedUtc()
                ' Measured from the creation time of the table's result; 0 when no table is open
                ' at the index.
                Return _ElapsedMilliseconds(_Open_TableConnection.GetCreatedUtc())
            End If
            Return 0
        End Get
    End Property
#End Region

#Region " IDatabase Methods "
    ' Database Commands
    Public Sub _DB_Close() Implements _
        IDatabaseDefinition._DB_Close
        ' The driver is disposed first, then cleared, so GetDriver returns Nothing and the command
        ' methods short-circuit.
        Me._CloseConnections(Me._ConnectionManager)
        Me._ConnectionManager = Nothing
    End Sub

    Public Function _DB_CommandExecute(ByVal CommandText As String,
                                       ByRef OutChangesCount As Long) As Long _
                                       Implements IDatabaseDefinition._DB_CommandExecute

        Dim _Open_DatabaseConnection As DatabaseDriver = Me.GetDriver()

        If _Open_DatabaseConnection Is Nothing Then Return 0

        Dim _Changes_Count As Tuple(Of Int32,
                                       Long)

        ' The lambda packs the Int32 returned by ExecuteWithOutput and its Long output value into
        ' one tuple, so both pass through TryInvoke's single return slot. Item1 becomes the return
        ' value and Item2 becomes OutChangesCount; on an exception both are 0.
        If Me.TryInvoke(Of DatabaseDriver, String, Tuple(Of Int32, Long))(
                Function(_Manager As DatabaseDriver, _Text As String)
                    Dim _Output As Long
                    Return New Tuple(Of Int32, Long)(_Manager.ExecuteWithOutput(_Text, _Output), _Output)
                End Function,
                _Open_DatabaseConnection,
                CommandText,
                _Changes_Count) Then

            OutChangesCount = _Changes_Count.Item2
            Return _Changes_Count.Item1
        End If

        OutChangesCount = 0
        Return 0
    End Function

    ''' <summary>
    ''' Raw commands, command builders and connection objects are not exposed; these members always
    ''' throw NotSupportedException.
    ''' </summary>
    Public Function _DB_CommandOpen(ByVal CommandText As String) As DbCommand Implements _
        IDatabaseDefinition._DB_CommandOpen

        Throw New NotSupportedException()
    End Function

    Public Sub _DB_Connection(ByVal NewConnection As S_Connection) Implements _
        IDatabaseDefinition._DB_Connection

        Throw New NotSupportedException("No Database Connection properties.")
    End Sub

    Public Function _DB_Connection() As DbConnection Implements IDatabaseDefinition._DB_Connection

        Throw New NotSupportedException("No Database Connection properties.")
    End Function

    Public Function _DB_IsOpen() As Boolean Implements IDatabaseDefinition._DB_IsOpen
        ' The manager is assigned in the constructor and cleared by _DB_Close, so this checks that
        ' it exists, not the live state of the connection.
        Return Me.GetDriver() IsNot Nothing
    End Function

    ''' <summary>
    ''' Touch on the driver serves as the open; True only means it did not throw, and a failure is
    ''' logged and stored in modError._Exception.
    ''' </summary>
    Public Function _DB_Open() As Boolean Implements IDatabaseDefinition._DB_Open

        Try
            Me.Logger?.Info("Attempting to open database.")
            Me._ConnectionManager.Touch()
            Return True
        Catch ex As Global.System.Exception
            modError._Exception = ex
            Me.Logger?.Error(ex, "Failed to open database.")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Logs a state transition using the cached enum names for the old and new ConnectionState.
    ''' </summary>
    Private Sub _Handler_StateChange(sender As Object, e As StateChangeEventArgs)
        Me.Logger?.Info("Changed from " & Me._ConnectionStates(e.OriginalState) & " to " &
                        Me._ConnectionStates(e.CurrentState))
    End Sub

    ''' <summary>
    ''' Discards the change count and returns only the first value from _DB_CommandExecute, 0 on
    ''' failure or when closed.
    ''' </summary>
    Public Overridable Function _DB_ScriptExecute(ByVal CommandText As String) As Long Implements _
        IDatabaseDefinition._DB_ScriptExecute
        Dim _Count As Long = 0
        Return Me._DB_CommandExecute(CommandText, _Count)
    End Function

    Public Function _DB_StoredProcedureExecute(ByVal CommandText As String,
                                               ByRef StoredProcedures As List(Of S_StoredProcedure)) _
                    As Boolean Implements _
                 IDatabaseDefinition._DB_StoredProcedureExecute

        Dim _f_Returned As Int32

        ' The handler's return value is ignored; True means only that ExecuteProcedure did not
        ' throw.
        Return Me.TryInvoke(Of String, List(Of S_StoredProcedure), Int32)(AddressOf Me._Handler_StoredProcedure, CommandText, StoredProcedures, _f_Returned)
    End Function

    Public Function _DB_Transaction(ByVal Action As EnumTransaction) As Boolean Implements _
        IDatabaseDefinition._DB_Transaction

        Dim _f_Returned As Int32
        ' As with stored procedures, success means ControlTransaction completed without an
        ' exception.
        Return Me.TryInvoke(Of EnumTransaction, Int32)(AddressOf Me._Handler_Transaction, Action, _f_Returned)
    End Function

    ' IDisposable
    Public Sub _Dispose() Implements _
        IDatabaseDefinition._Dispose
        Me._DB_Close()
    End Sub

    ' Table Commands
    Public Sub _TBL_Close(ByVal TableIndex As Integer) Implements _
        IDatabaseDefinition._TBL_Close

        ' The slot is set to Nothing rather than removed, so the tables at other indices keep
        ' their positions.
        SyncLock Me._TableConnections
            If TableIndex >= 0 AndAlso TableIndex < Me._TableConnections.Count Then
                Me._TableConnections(TableIndex) = Nothing
            End If
        End SyncLock
    End Sub

    Public Function _TBL_CommandBuilderOpen(ByVal TableIndex As Integer, ByVal _ForceGetFields As Boolean) _
                    As DbCommandBuilder Implements _
                 IDatabaseDefinition._TBL_CommandBuilderOpen

        Throw New NotSupportedException()
    End Function

    Public Function _TBL_Open(ByVal TableIndex As Integer, ByVal TableName As String) As Boolean _
        Implements _
            IDatabaseDefinition._TBL_Open

        Dim _Connection_Manager As DatabaseDriver = Me.GetDriver()
        If _Connection_Manager Is Nothing Then Return False

        Dim _Connection As QueryResult

        ' On failure TryInvoke returns False and the existing slot for this index is left
        ' unchanged.
        If Me.TryInvoke(Of DatabaseDriver, String, QueryResult)(
                Function(_Manager As DatabaseDriver, _Name As String) _Manager.LoadTable(_Name),
                _Connection_Manager,
                TableName,
                _Connection) Then

            SyncLock Me._TableConnections
                ' Pads with Nothing so indices can be sparse: opening index 5 into an empty list
                ' adds six entries, leaving 0 to 4 empty. A negative index adds nothing and the
                ' assignment below throws outside TryInvoke.
                While TableIndex >= Me._TableConnections.Count
                    Me._TableConnections.Add(Nothing)
                End While
                Me._TableConnections(TableIndex) = _Connection
            End SyncLock

            Return True
        Else
            Return False
        End If
    End Function

    Public Function _TBL_Refresh(ByVal TableIndex As Integer) As Boolean Implements _
        IDatabaseDefinition._TBL_Refresh
        RaiseEvent _evRefreshStart(TableIndex)
        Dim _Returned As Boolean = False
        Dim _Tbl_OpenConnection As QueryResult = Me._TBL_GetConnection(TableIndex)
        If _Tbl_OpenConnection IsNot Nothing Then
            Dim _f_Returned As Int32
            ' Result is False when no table is open at the index or Run throws; the lambda's 0
            ' only satisfies the Func signature.
            _Returned = Me.TryInvoke(Of QueryResult, Int32)(
                Function(_Result As QueryResult)
                    _Result.Run()
                    Return 0
                End Function,
                _Tbl_OpenConnection,
                _f_Returned)
        End If
        RaiseEvent _evRefreshEnd(TableIndex)
        Return _Returned
    End Function

    ' Logger
    Public Property Logger As Global.WelsaLio.Logging.ILogger
#End Region

#Region " Handlers "
    ' Database Status
    Private Function _Handler_StoredProcedure(ByVal CommandTextin As String,
                                              ByVal _StoredProcedures As List(Of S_StoredProcedure)) As Integer
        ' Returns 0 only so the method fits TryInvoke's Func shape.
        Me._ConnectionManager.ExecuteProcedure(CommandTextin, _StoredProcedures)
        Return 0
    End Function

    Private Function _Handler_Transaction(ByVal Action As EnumTransaction) As Integer
        ' Same pattern: the constant 0 lets the call run through TryInvoke.
        Me._ConnectionManager.ControlTransaction(Action)
        Return 0
    End Function
#End Region

#Region " Private fields "
    ' Database
    Private _ConnectionManager As DatabaseDriver

    ''' <summary>
    ''' Indexed by the caller's table number, with entries that may be Nothing; every read and write
    ''' locks on the list itself.
    ''' </summary>
    Private ReadOnly _TableConnections As New List(Of QueryResult)

    ''' <summary>
    ''' Name cache used only by the state-change logging handler.
    ''' </summary>
    Private _ConnectionStates As New EnumNamesCache(Of ConnectionState)
#End Region

End Class
