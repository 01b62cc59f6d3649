' Wraps one SQL Server connection behind IDatabaseDefinition, with ad hoc commands, stored
' procedures, one shared transaction and a list of indexed result tables filled through data
' adapters. The constructor builds a type map and a connection string; _DB_Open must then create
' and open the connection before any command, table or transaction call can work. All state sits
' in the single DRIVER structure: the connection, the current transaction and the table list. A
' transaction begun with _DB_Transaction is also attached to the select command of every open
' table, and it is attached to each new command or table created while it is active. Most methods
' catch their errors, store them in the shared _Exception and return False, -1 or Nothing.
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports WelsaLio._Global.EnumerationsDB
Imports WelsaLio._Error.modError
Imports WelsaLio._Debug.modDebug
Imports WelsaLio._Date.modDate
Imports WelsaLio._Misc.modMiscellaneous
Imports WelsaLio._Global.Consts
Imports WelsaLio._Global.StructuresDB

''' <summary>
''' Failures are reported through _Exception rather than thrown, so callers check the return value
''' and then read _Exception for the cause.
''' </summary>
Public Class CDriverSql
    Implements IDatabaseDefinition

#Region " Structures "

    ''' <summary>
    ''' State of one indexed result table: the select text, its adapter, the filled DataSet, the
    ''' time of the last fill and an open flag. It is a class, so changing an entry fetched from
    ''' DRIVER._tables changes the entry stored in the list.
    ''' </summary>
    Private NotInheritable Class TableState
        Private SqlDataSet As DataSet
        Private SqlAdapter As SqlDataAdapter
        Private strCommand As String
        Private dateLastRefresh As Date
        Private boolIsOpen As Boolean

        Public Sub New()
            TBL_DataSet = Nothing
            TBL_Adapter = Nothing
            TBL_Command = String.Empty
            TBL_LastRefresh = Nothing
        End Sub

        ''' <summary>
        ''' Two entries are equal when their open flags match, whatever their data. If obj is
        ''' Nothing or not a TableState, TryCast yields Nothing, the member access throws, the error
        ''' is swallowed and the result is False.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim bResult As Boolean

            Try
                If Me.TBL_IsOpen = TryCast(obj, TableState).TBL_IsOpen Then
                    bResult = True
                End If
            Catch
            End Try

            Return bResult
        End Function

        'DATA SET
        Public Property TBL_DataSet As DataSet
            Set(value As DataSet)
                Try
                    SqlDataSet = value
                Catch
                End Try
            End Set
            Get
                Try
                    Return SqlDataSet
                Catch
                    Return Nothing
                End Try
            End Get
        End Property

        'DATA ADAPTER
        Public Property TBL_Adapter As SqlDataAdapter
            Set(value As SqlDataAdapter)
                Try
                    SqlAdapter = value
                Catch
                End Try
            End Set
            Get
                Try
                    Return SqlAdapter
                Catch
                    Return Nothing
                End Try
            End Get
        End Property

        'COMMAND
        Public Property TBL_Command As String
            Set(value As String)
                strCommand = value
            End Set
            Get
                Return strCommand
            End Get
        End Property

        'REFRESH TIME
        Public Property TBL_LastRefresh As Date
            Set(value As Date)
                dateLastRefresh = value
            End Set
            Get
                Return dateLastRefresh
            End Get
        End Property

        'IS OPEN
        Public Property TBL_IsOpen As Boolean
            Set(value As Boolean)
                boolIsOpen = value
            End Set
            Get
                Return boolIsOpen
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Connection settings and live objects. _isConfigured tells local_StateChanged whether a
    ''' closed connection should be reopened.
    ''' </summary>
    Private Structure ConnectionInfo
        Public _isConfigured As Boolean

        Public _connectionString As String
        Public _connection As SqlConnection
        Public _openedAt As Date

        Public _connectionKind As EnumType

        'INTERNAL TRANSACTION
        Public _transaction As SqlTransaction
    End Structure

    ''' <summary>
    ''' DRIVER is a field of this structure type, so assignments such as
    ''' DRIVER._connectionInfo._connection = ... change it in place. If it were exposed through a
    ''' property, the same writes would go to a copy and be lost.
    ''' </summary>
    Private Structure DriverState
        Public _isOpen As Boolean
        Public _isReconnecting As Boolean

        Public _connectionInfo As ConnectionInfo

        Public _tables As List(Of TableState)

        ''' <summary>
        ''' Indexed by EnumVarType value and holding SqlDbType values as Integer. Only the output
        ''' parameters in _DB_StoredProcedureExecute read it.
        ''' </summary>
        Public _typeMap As Integer()
    End Structure

#End Region

#Region " Members "

    Public Event _evRefreshStart(iIndex As Integer) Implements IDatabaseDefinition._evRefreshStart
    Public Event _evRefreshEnd(iIndex As Integer) Implements IDatabaseDefinition._evRefreshEnd
    Private DRIVER As DriverState

#End Region

#Region " Debug "

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Sub New(Connection As S_Connection)
        Me.DRIVER._tables = New List(Of TableState)
        ' In VB the bound is the upper index, so the array has one slot for each value from 0 to
        ' the value _Enum_GetMax returns. Slots not set below stay 0, which maps to SqlDbType
        ' value 0 (BigInt).
        Me.DRIVER._typeMap = New Integer(_Enum_GetMax(GetType(EnumVarType))) {}

        With Me.DRIVER._typeMap
            ' Array.SetValue takes the value first and the index second, so this stores
            ' SqlDbType.Int at index EnumVarType.Int32, the same assignment made on the next line.
            .SetValue(SqlDbType.Int, EnumVarType.Int32)
        End With

        Me.DRIVER._typeMap(EnumVarType.Int32) = SqlDbType.Int
        Me.DRIVER._typeMap(EnumVarType.Int16) = SqlDbType.SmallInt
        Me.DRIVER._typeMap(EnumVarType.Double) = SqlDbType.Float
        Me.DRIVER._typeMap(EnumVarType.Decimal) = SqlDbType.Decimal
        Me.DRIVER._typeMap(EnumVarType.String) = SqlDbType.VarChar
        Me.DRIVER._typeMap(EnumVarType.DateTime) = SqlDbType.DateTime
        Me.DRIVER._typeMap(EnumVarType.Date) = SqlDbType.Date
        Me.DRIVER._typeMap(EnumVarType.TimeStamp) = SqlDbType.Timestamp
        Me.DRIVER._typeMap(EnumVarType.Int64) = SqlDbType.BigInt
        Me.DRIVER._typeMap(EnumVarType.Blob) = SqlDbType.VarBinary
        Me.DRIVER._typeMap(EnumVarType.Binary) = SqlDbType.Binary

        ' Only the connection string is built here. Nothing is opened until _DB_Open is called.
        _DB_Connection(Connection)
    End Sub

#End Region

#Region " Misc "

    ''' <summary>
    ''' Drops the table list and the type map but leaves the connection, the transaction and the
    ''' table adapters untouched. Afterwards _tables is Nothing, so later table calls fail inside
    ''' their own Try blocks.
    ''' </summary>
    Private Sub local_Destroy()
        Try
            Me.DRIVER._tables.Clear()
            Me.DRIVER._tables = Nothing

            If Not (Me.DRIVER._typeMap Is Nothing) Then
                Erase Me.DRIVER._typeMap
            End If
        Catch
        End Try
    End Sub

#End Region

#Region " Dispose "

    '''<exception cref="Exception">No exception</exception>
    Public Sub _Dispose() Implements IDatabaseDefinition._Dispose
        local_Destroy()
    End Sub

#End Region

#Region " Connection Control "

    '''<exception cref="Exception">No exception</exception>
    Public ReadOnly Property _DB_ElapsedMilliseconds As Long Implements IDatabaseDefinition._DB_ElapsedMilliseconds
        Get
            ' The result is 0 while no connection has been opened, because _DB_Close resets
            ' _openedAt to Nothing, which equals Date.MinValue.
            Dim iResult As Long = Nothing

            Try
                If Not (Me.DRIVER._connectionInfo._openedAt.Equals(Date.MinValue)) Then
                    iResult = _ElapsedMilliseconds(Me.DRIVER._connectionInfo._openedAt)
                End If
            Catch
            End Try

            Return iResult
        End Get
    End Property

    '''<exception cref="Exception">No exception</exception>
    Private ReadOnly Property _TBL_ElapsedMilliseconds(iIndex As Integer) As Long Implements IDatabaseDefinition._TBL_ElapsedMilliseconds
        Get
            Dim iResult As Long

            Try
                ' The result is 0 for an index outside the list and for a table that has never
                ' been filled or has since been closed, since local_TBL_Close resets
                ' TBL_LastRefresh to MinValue.
                If (iIndex >= 0) AndAlso (iIndex < DRIVER._tables.Count) Then
                    If Not (Me.DRIVER._tables(iIndex).TBL_LastRefresh.Equals(Date.MinValue)) Then
                        iResult = _ElapsedMilliseconds(Me.DRIVER._tables(iIndex).TBL_LastRefresh)
                    End If
                End If
            Catch
            End Try

            Return iResult
        End Get
    End Property

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _DB_Open() As Boolean Implements IDatabaseDefinition._DB_Open
        _Exception = Nothing

        ' With an empty connection string the function falls through without a Return. It then
        ' yields False and leaves _Exception as Nothing.
        If Not (String.IsNullOrEmpty(Me.DRIVER._connectionInfo._connectionString) = True) Then
            Try
                ' Both flags are cleared before the old connection is disposed. Together with
                ' RemoveHandler, this stops local_StateChanged from reopening the connection being
                ' discarded.
                DRIVER._isOpen = False
                DRIVER._connectionInfo._isConfigured = False

                If Not (DRIVER._connectionInfo._connection Is Nothing) Then
                    RemoveHandler DRIVER._connectionInfo._connection.StateChange, AddressOf local_StateChanged
                    DRIVER._connectionInfo._connection.Dispose()
                End If

                DRIVER._connectionInfo._connection = New SqlConnection(DRIVER._connectionInfo._connectionString)
                AddHandler DRIVER._connectionInfo._connection.StateChange, AddressOf local_StateChanged

                DRIVER._connectionInfo._connection.Open()
                ' The timestamp is UTC, and it feeds _DB_ElapsedMilliseconds.
                DRIVER._connectionInfo._openedAt = Date.UtcNow

                DRIVER._isOpen = True
                ' _isConfigured is set only after Open succeeds, so a later drop to Closed or
                ' Broken triggers an automatic reopen only for a connection that has worked once.
                DRIVER._connectionInfo._isConfigured = True

                Return True
            Catch ex As Exception
                DRIVER._connectionInfo._isConfigured = False

                _Exception = ex

                If Not (DRIVER._connectionInfo._connection Is Nothing) Then
                    DRIVER._connectionInfo._connection.Dispose()
                End If

                DRIVER._connectionInfo._connection = Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Reopens the connection when it reports Broken or Closed, but only while _isConfigured is
    ''' True. _DB_Close and _DB_Open clear that flag, so deliberate closes are not undone.
    ''' </summary>
    Private Sub local_StateChanged(sender As Object, e As StateChangeEventArgs)
        Select Case (e.CurrentState)
            Case ConnectionState.Broken,
                 ConnectionState.Closed
                ' Open raises StateChange itself. The _isReconnecting guard keeps those nested
                ' events from starting a second reopen while one is already running.
                If (DRIVER._isReconnecting = False) Then
                    DRIVER._isReconnecting = True

                    Try
                        If (DRIVER._connectionInfo._isConfigured = True) Then
                            DRIVER._connectionInfo._connection.Open()
                            DRIVER._isOpen = True
                        Else
                            DRIVER._isOpen = False
                        End If
                    Catch
                        DRIVER._isOpen = False
                        DRIVER._connectionInfo._isConfigured = False
                    End Try

                    DRIVER._isReconnecting = False
                End If
        End Select
    End Sub

    '''<exception cref="Exception">No exception</exception>
    Public Function _DB_IsOpen() As Boolean Implements IDatabaseDefinition._DB_IsOpen
        ' This flag is kept by _DB_Open, _DB_Close and local_StateChanged. It is not read back
        ' from the connection's own State.
        Return DRIVER._isOpen
    End Function

    '''<exception cref="Exception">No exception</exception>
    Public Sub _DB_Close() Implements IDatabaseDefinition._DB_Close
        ' The flags are cleared first so that the Close below does not trigger a reopen in
        ' local_StateChanged.
        DRIVER._isOpen = False
        DRIVER._connectionInfo._isConfigured = False

        ' Any pending transaction is disposed without Commit or Rollback, and its reference is
        ' cleared.
        If Not (DRIVER._connectionInfo._transaction Is Nothing) Then
            DRIVER._connectionInfo._transaction.Dispose()
            DRIVER._connectionInfo._transaction = Nothing
        End If

        If Not (DRIVER._connectionInfo._connection Is Nothing) Then
            Try
                RemoveHandler DRIVER._connectionInfo._connection.StateChange, AddressOf local_StateChanged
            Catch
            End Try

            Try
                DRIVER._connectionInfo._connection.Close()
            Catch
            End Try

            DRIVER._connectionInfo._connection.Dispose()
            DRIVER._connectionInfo._connection = Nothing
        End If

        ' Resets the stamp to Date.MinValue, so _DB_ElapsedMilliseconds returns 0 again.
        DRIVER._connectionInfo._openedAt = Nothing
    End Sub

#End Region

#Region " Command "

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _DB_CommandOpen(Command As String) As DbCommand Implements IDatabaseDefinition._DB_CommandOpen
        ' The caller owns the returned command and must dispose it, as _DB_StoredProcedureExecute
        ' does. On failure the result is Nothing and the error is in _Exception.
        Dim sqlCommand As SqlCommand = Nothing

        Try
            _Exception = Nothing

            sqlCommand = New SqlCommand(Command, DRIVER._connectionInfo._connection)
            sqlCommand.Transaction = DRIVER._connectionInfo._transaction
            ' A CommandTimeout of 0 lets the command run with no time limit. The same setting is
            ' used in _DB_CommandExecute.
            sqlCommand.CommandTimeout = 0
        Catch ex As Exception
            _Exception = ex
            sqlCommand = Nothing
        End Try

        Return sqlCommand
    End Function

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _DB_CommandExecute(Value As String, ByRef LastInsertedId As Int64) As Long Implements IDatabaseDefinition._DB_CommandExecute
        ' Returns the rows affected as reported by ExecuteNonQuery, or -1 on any error. The
        ' command is disposed whether the call succeeds or fails.
        Dim iResult As Long
        Dim sqlCommand As SqlCommand = Nothing

        LastInsertedId = 0

        Try
            _Exception = Nothing

            ' While a transaction is active, every command must be enlisted in it, because
            ' SqlClient rejects commands on a connection that has a pending transaction unless
            ' they are.
            If (DRIVER._connectionInfo._transaction Is Nothing) Then
                sqlCommand = New SqlCommand(Value, DRIVER._connectionInfo._connection)
            Else
                sqlCommand = New SqlCommand(Value, DRIVER._connectionInfo._connection, DRIVER._connectionInfo._transaction)
            End If

            sqlCommand.CommandTimeout = 0
            iResult = sqlCommand.ExecuteNonQuery
        Catch ex As Exception
            _Exception = ex

            iResult = -1
        End Try

        If Not (sqlCommand Is Nothing) Then
            sqlCommand.Dispose()
            sqlCommand = Nothing
        End If

        Return iResult
    End Function

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _DB_ScriptExecute(Value As String) As Long Implements IDatabaseDefinition._DB_ScriptExecute
        Dim iResult As Long

        ' Nothing goes to the ByRef argument, so VB passes a temporary and the id value is
        ' discarded. The result is the same row count, or -1.
        iResult = _DB_CommandExecute(Value, Nothing)

        Return iResult
    End Function

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _DB_StoredProcedureExecute(Value As String, ByRef oField As List(Of S_StoredProcedure)) As Boolean Implements IDatabaseDefinition._DB_StoredProcedureExecute
        ' Runs the named procedure and leaves in oField only the records whose direction is Output
        ' or InputOutput, each with ReturnValue filled from the parameter of the same name. On
        ' failure the result is False and oField is not pruned.
        Dim iLoop As Integer
        Dim oRecord As S_StoredProcedure
        Dim sqlCommand As SqlCommand
        Dim sqlPar As SqlParameter
        Dim bResult As Boolean

        bResult = False
        sqlCommand = Nothing
        oRecord = Nothing
        sqlPar = Nothing

        sqlCommand = _DB_CommandOpen(Value)

        If Not (sqlCommand Is Nothing) Then
            Try
                sqlCommand.CommandType = CommandType.StoredProcedure

                For iLoop = 0 To oField.Count - 1
                    oRecord = oField(iLoop)

                    Select Case (oRecord.Direction)
                        Case ParameterDirection.Output
                            ' Output parameters have no input value, so they are typed through
                            ' _typeMap using FieldType. For example, EnumVarType.String gives a
                            ' VarChar parameter.
                            sqlPar = New SqlParameter(oRecord.FieldName, CType(DRIVER._typeMap(oRecord.FieldType), SqlDbType))
                            ' A Size of -1 means max length for VarChar, VarBinary and Binary
                            ' outputs, so returned text or bytes are not cut to a default size.
                            If (sqlPar.SqlDbType = SqlDbType.VarChar) OrElse (sqlPar.SqlDbType = SqlDbType.VarBinary) OrElse (sqlPar.SqlDbType = SqlDbType.Binary) Then sqlPar.Size = -1
                        Case Else
                            ' Input, InputOutput and ReturnValue records are passed by value, and
                            ' SqlClient infers the type from FieldValue.
                            sqlPar = New SqlParameter(oRecord.FieldName, oRecord.FieldValue)
                    End Select

                    sqlPar.Direction = oRecord.Direction
                    sqlCommand.Parameters.Add(sqlPar)

                    sqlPar = Nothing
                Next

                sqlCommand.ExecuteNonQuery()

                ' The loop runs backwards so that RemoveAt does not shift records not yet visited.
                ' For example, with records [In, Out, In], index 2 is removed, index 1 is updated
                ' and index 0 is removed, which leaves [Out].
                For iLoop = oField.Count - 1 To 0 Step -1
                    oRecord = oField(iLoop)

                    Select Case (oRecord.Direction)
                        Case ParameterDirection.Output,
                              ParameterDirection.InputOutput

                            oRecord.ReturnValue = sqlCommand.Parameters(oRecord.FieldName).Value

                            ' The updated record is written back into its slot in the list, so the
                            ' caller sees ReturnValue.
                            oField(iLoop) = oRecord
                        Case Else
                            ' ReturnValue-direction records also land here, so they are removed
                            ' and their values are not copied back.
                            oField.RemoveAt(iLoop)
                    End Select
                Next

                bResult = True
            Catch ex As Exception
                _Exception = ex
            End Try

            sqlCommand.Dispose()
            sqlCommand = Nothing
        End If

        sqlPar = Nothing
        oRecord = Nothing

        Return bResult
    End Function

#End Region

#Region " Connection "

    '''<exception cref="Exception">No exception</exception>
    Public Sub _DB_Connection(oValue As S_Connection) Implements IDatabaseDefinition._DB_Connection
        ' A timeout of 0 or less becomes 3. With TimeOut = 0 the string ends in "Connection
        ' Timeout=3".
        If (oValue.TimeOut <= 0) Then oValue.TimeOut = 3

        With Me.DRIVER._connectionInfo
            ._transaction = Nothing
            ' Only the reference is dropped here. A connection that is already open is not closed
            ' or disposed.
            ._connection = Nothing

            ._connectionString = String.Format("Server={0}; Database={1}; User Id={2}; Password={3}; Connection Timeout={4}", oValue.Server, oValue.Schema, oValue.User, oValue.Password, oValue.TimeOut)

            If Not (String.IsNullOrEmpty(oValue.ExtendedProperties) = True) Then
                ' ExtendedProperties gets a "; " separator, but Extra is appended as is. Extra
                ' must therefore carry its own leading separator.
                ._connectionString &= "; " & oValue.ExtendedProperties
            End If

            If Not (String.IsNullOrEmpty(oValue.Extra) = True) Then
                ._connectionString &= oValue.Extra
            End If
        End With
    End Sub

    '''<exception cref="Exception">No exception</exception>
    Public Function _DB_Connection() As DbConnection Implements IDatabaseDefinition._DB_Connection
        ' The result is Nothing until _DB_Open succeeds, and again after _DB_Close.
        Return DRIVER._connectionInfo._connection
    End Function

#End Region

#Region " Transaction "

    '''<exception cref="Exception">No exception</exception>
    Public Function _DB_Transaction(Type As EnumTransaction) As Boolean Implements IDatabaseDefinition._DB_Transaction
        Dim bResult As Boolean
        Dim bAx As Boolean

        Try
            _Exception = Nothing

            ' Begin drops any previous transaction and then enlists the new one in every open
            ' table. Commit and Rollback end it and then detach it. Errors from Rollback are
            ' swallowed, a Commit error is stored and gives False, and the transaction is
            ' disposed either way.
            Select Case (Type)
                Case EnumTransaction.Begin
                    ' On Begin, passing True first disposes any earlier transaction and detaches
                    ' it from the open tables. The call at the end of the method then passes False
                    ' to attach the new one.
                    local_TableTransaction(True)

                    Try
                        ' If the second attempt in the Catch also throws, that error reaches the
                        ' outer Catch. The result is then False and the tables are not updated.
                        DRIVER._connectionInfo._transaction = DRIVER._connectionInfo._connection.BeginTransaction
                    Catch
                        DRIVER._connectionInfo._transaction = DRIVER._connectionInfo._connection.BeginTransaction
                    End Try
                Case EnumTransaction.Rollback
                    bAx = True

                    Try
                        ' If no transaction is active, the NullReferenceException is swallowed
                        ' here. The final call then finds nothing to dispose, and the result is
                        ' True.
                        DRIVER._connectionInfo._transaction.Rollback()
                    Catch
                    End Try
                Case EnumTransaction.Commit
                    bAx = True

                    Try
                        ' If no transaction is active, Commit fails with a NullReferenceException,
                        ' which is stored, and the result is False.
                        DRIVER._connectionInfo._transaction.Commit()
                    Catch ex As Exception
                        _Exception = ex
                    End Try
            End Select

            local_TableTransaction(bAx)

            ' True only when no step above stored an exception. A Rollback error is swallowed and
            ' never makes the result False.
            bResult = (_Exception Is Nothing)
        Catch ex As Exception
            _Exception = ex
        End Try

        Return bResult
    End Function

    '''<exception cref="Exception">Critic CATCH</exception>
    Private Sub local_TableTransaction(bEnable As Boolean)
        Dim iTables As Integer

        If (bEnable = False) Then
            For iTables = 0 To DRIVER._tables.Count - 1
                If (DRIVER._tables(iTables).TBL_IsOpen = True) Then
                    ' This assumes each table marked open still has an adapter with a select
                    ' command, which holds after local_TBL_Open succeeds.
                    DRIVER._tables(iTables).TBL_Adapter.SelectCommand.Transaction = DRIVER._connectionInfo._transaction
                End If
            Next
        Else
            If Not (DRIVER._connectionInfo._transaction Is Nothing) Then
                DRIVER._connectionInfo._transaction.Dispose()
                DRIVER._connectionInfo._transaction = Nothing

                For iTables = 0 To DRIVER._tables.Count - 1
                    If (DRIVER._tables(iTables).TBL_IsOpen = True) Then
                        DRIVER._tables(iTables).TBL_Adapter.SelectCommand.Transaction = Nothing
                    End If
                Next
            End If
        End If
    End Sub

#End Region

#Region " Table adapters "

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _TBL_Open(iIndex As Integer, Command As String) As Boolean Implements IDatabaseDefinition._TBL_Open
        Dim oTable As TableState = Nothing
        Dim bResult As Boolean

        Try
            _Exception = Nothing

            ' The list grows with empty entries until iIndex exists. For example, with 2 entries
            ' and iIndex 4, entries 2, 3 and 4 are added. A negative index makes the lookup below
            ' throw, and the result is False.
            Do While (iIndex >= DRIVER._tables.Count)
                oTable = New TableState
                DRIVER._tables.Add(oTable)
                oTable = Nothing
            Loop

            ' An index that is already filled is reloaded with a new adapter and DataSet built
            ' from Command.
            If (local_TBL_Open(DRIVER._tables(iIndex), Command) = True) Then
                bResult = True
            End If
        Catch ex As Exception
            _Exception = ex
        End Try

        Return bResult
    End Function

    '''<exception cref="Exception">No exception</exception>
    Private Function local_TBL_Open(ByRef oTable As TableState, Command As String) As Boolean
        Dim bResult As Boolean

        Try
            oTable.TBL_Command = Command
            ' The adapter uses the shared connection, so a table can only be filled on the
            ' connection that _DB_Open opened.
            oTable.TBL_Adapter = New SqlDataAdapter(Command, DRIVER._connectionInfo._connection)
            If Not (DRIVER._connectionInfo._transaction Is Nothing) Then
                oTable.TBL_Adapter.SelectCommand.Transaction = DRIVER._connectionInfo._transaction
            End If

            oTable.TBL_DataSet = New DataSet
            ' With constraints off, the fill does not fail when loaded rows break keys or
            ' constraints.
            oTable.TBL_DataSet.EnforceConstraints = False

            oTable.TBL_Adapter.Fill(oTable.TBL_DataSet)

            ' The refresh time is set only after a successful fill. On failure TBL_IsOpen stays as
            ' it was and the error is stored in _Exception.
            oTable.TBL_LastRefresh = Date.UtcNow

            oTable.TBL_IsOpen = True

            bResult = True
        Catch ex As Exception
            _Exception = ex
        End Try

        Return bResult
    End Function

    '''<exception cref="Exception">No exception</exception>
    Public Sub _TBL_Close(iIndex As Integer) Implements IDatabaseDefinition._TBL_Close
        ' Out-of-range indices are ignored. A closed entry stays in the list, so the indices of
        ' the other tables do not move.
        If (iIndex >= 0) AndAlso (iIndex < DRIVER._tables.Count) Then
            local_TBL_Close(DRIVER._tables(iIndex))
        End If
    End Sub

    '''<exception cref="Exception">No exception</exception>
    Private Sub local_TBL_Close(ByRef oTable As TableState)
        If Not (oTable.TBL_DataSet Is Nothing) Then
            Try
                oTable.TBL_DataSet.Clear()
                oTable.TBL_DataSet.Dispose()
            Catch
            End Try

            oTable.TBL_DataSet = Nothing
        End If

        If Not (oTable.TBL_Adapter Is Nothing) Then
            If Not (oTable.TBL_Adapter.SelectCommand Is Nothing) Then
                ' The transaction is detached before the command is disposed, so a later
                ' local_TableTransaction call skips this entry once TBL_IsOpen is False.
                oTable.TBL_Adapter.SelectCommand.Transaction = Nothing
                oTable.TBL_Adapter.SelectCommand.Dispose()
                oTable.TBL_Adapter.SelectCommand = Nothing
            End If

            oTable.TBL_Adapter.Dispose()
            oTable.TBL_Adapter = Nothing
        End If

        oTable.TBL_Command = String.Empty
        oTable.TBL_LastRefresh = Nothing
        ' Nothing assigned to a Boolean gives False.
        oTable.TBL_IsOpen = Nothing
    End Sub

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Property _TBL_DataSet(iIndex As Integer) As DataSet Implements IDatabaseDefinition._TBL_DataSet
        Set(value As DataSet)
            Try
                DRIVER._tables(iIndex).TBL_DataSet = value
            Catch
            End Try
        End Set
        Get
            Try
                Return DRIVER._tables(iIndex).TBL_DataSet
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _TBL_Refresh(iIndex As Integer) As Boolean Implements IDatabaseDefinition._TBL_Refresh
        Dim bResult As Boolean

        Try
            _Exception = Nothing

            ' The start event fires inside the Try, while the end event below fires even when the
            ' refresh fails, so handlers always get a matching end.
            RaiseEvent _evRefreshStart(iIndex)

            ' The rows are cleared first, so a failed refill leaves the table empty rather than
            ' holding the old rows.
            DRIVER._tables(iIndex).TBL_DataSet.Clear()

            System.Threading.Thread.Sleep(5)

            ' Refills through the same adapter, so the select text and any attached transaction
            ' stay the same as at open time.
            _TBL_Adapter(iIndex).Fill(DRIVER._tables(iIndex).TBL_DataSet)

            bResult = True
        Catch ex As Exception
            _Exception = ex
        End Try

        RaiseEvent _evRefreshEnd(iIndex)

        Return bResult
    End Function

    '''<exception cref="Exception">No exception</exception>
    Public Function _TBL_FieldList(Table As String) As S_DBField() Implements IDatabaseDefinition._TBL_FieldList
        ' Reads column metadata by loading the whole table into a temporary TableState that is not
        ' added to DRIVER._tables. If the load fails, the result is an empty array.
        Dim oResult As New List(Of S_DBField)()
        Dim oDB As New TableState
        Dim oSource As Data.DataTable
        Dim iLoop As Integer
        Dim oStruct As S_DBField
        Dim strType As String

        ' The table name is joined into the SQL text as given.
        If local_TBL_Open(oDB, "SELECT * FROM " & Table) Then
            oSource = oDB.TBL_DataSet.Tables(0)

            Try
                For iLoop = 0 To oSource.Columns.Count - 1
                    oStruct = Nothing
                    oStruct.Name = oSource.Columns(iLoop).ColumnName
                    oStruct.NotNull = Not oSource.Columns(iLoop).AllowDBNull
                    oStruct.DefaultValue = oSource.Columns(iLoop).DefaultValue
                    ' DataColumn.MaxLength is -1 for columns other than text, so Size is -1 for
                    ' numeric and date fields.
                    oStruct.Size = oSource.Columns(iLoop).MaxLength

                    ' The .NET type name is lowercased and matched against the TXT_VarName
                    ' constants. A type that matches none of them, such as byte arrays, leaves
                    ' Type and TypeStr at their default values.
                    strType = oSource.Columns(iLoop).DataType.Name.ToLower
                    Select Case (strType)
                        Case TXT_VarName_Decimal
                            oStruct.Type = TypeCode.Decimal
                            ' Decimal columns use the same TypeStr as Double columns while keeping
                            ' TypeCode.Decimal.
                            oStruct.TypeStr = TXT_NetName_Number_Double
                        Case TXT_VarName_Double
                            oStruct.Type = TypeCode.Double
                            oStruct.TypeStr = TXT_NetName_Number_Double
                        Case TXT_VarName_String
                            oStruct.Type = TypeCode.String
                            oStruct.TypeStr = TXT_NetName_String
                        Case TXT_VarName_Int32
                            oStruct.Type = TypeCode.Int32
                            oStruct.TypeStr = TXT_NetName_Number_Integer
                        Case TXT_VarName_Int16
                            oStruct.Type = TypeCode.Int16
                            oStruct.TypeStr = TXT_NetName_Number_Short
                        Case TXT_VarName_Int64
                            oStruct.Type = TypeCode.Int64
                            oStruct.TypeStr = TXT_NetName_Number_Long
                        Case TXT_VarName_Byte
                            oStruct.Type = TypeCode.Byte
                            oStruct.TypeStr = TXT_NetName_Number_Byte
                        Case TXT_VarName_Boolean
                            oStruct.Type = TypeCode.Boolean
                            oStruct.TypeStr = TXT_NetName_Boolean
                        Case TXT_VarName_DateTime
                            oStruct.Type = TypeCode.DateTime
                            oStruct.TypeStr = TXT_NetName_DateTime
                    End Select

                    oResult.Add(oStruct)
                Next
            Catch
            End Try

            oSource = Nothing

            ' The temporary table is closed here to release its DataSet and adapter.
            local_TBL_Close(oDB)
        End If

        Dim X As S_DBField() = oResult.ToArray
        oResult.Clear()
        oResult = Nothing

        oDB = Nothing
        oStruct = Nothing

        Return X
    End Function

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Property _TBL_Adapter(iIndex As Integer) As Common.DbDataAdapter Implements IDatabaseDefinition._TBL_Adapter
        Set(value As Common.DbDataAdapter)
            Try
                DRIVER._tables(iIndex).TBL_Adapter = value
            Catch
            End Try
        End Set
        Get
            ' Returns Nothing for an index outside the list. _TBL_Refresh calls this getter to get
            ' the adapter it refills with.
            Try
                Return DRIVER._tables(iIndex).TBL_Adapter
            Catch
                Return Nothing
            End Try
        End Get
    End Property

#End Region

#Region " Command builder "

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _TBL_CommandBuilderOpen(iIndex As Integer, bAddID As Boolean) As DbCommandBuilder Implements IDatabaseDefinition._TBL_CommandBuilderOpen
        ' The builder derives insert, update and delete commands from the table's select command,
        ' so the select must cover a single table with a key. For a bad index the result is
        ' Nothing.
        Dim sqlCommand As SqlCommandBuilder = Nothing

        Try
            sqlCommand = New SqlCommandBuilder(DRIVER._tables(iIndex).TBL_Adapter)
        Catch
            sqlCommand = Nothing
        End Try

        Return sqlCommand
    End Function

#End Region

#Region " Conversion "

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _Conv_DateTimeToObject(dData As Date) As Object Implements IDatabaseDefinition._Conv_DateTimeToObject
        ' The result is the date itself when it is set and its year is after 1800. Otherwise it is
        ' the Integer 0. For example, Date.MinValue and 1753-01-01 both give 0, while 1801-01-01
        ' is returned as is.
        Dim oResult As Object = 0

        Try
            If Not (dData.Equals(Date.MinValue)) Then
                If (dData.Year > 1800) Then
                    oResult = dData
                End If
            End If
        Catch
            oResult = 0
        End Try

        Return oResult
    End Function

    '''<exception cref="Exception">Critic CATCH</exception>
    Public Function _Conv_IfToStr(Condition As String, [Then] As String, [Else] As String) As String Implements IDatabaseDefinition._Conv_IfToStr
        Dim strResult As String

        Try
            ' The three parts are inserted verbatim into a T-SQL CASE expression. For example, ("A
            ' > 1", "'x'", "'y'") gives "CASE WHEN A > 1 THEN 'x' ELSE 'y' END".
            strResult = String.Format("CASE WHEN {0} THEN {1} ELSE {2} END", Condition, [Then], [Else])
        Catch
            strResult = Nothing
        End Try

        Return strResult
    End Function

#End Region

End Class
