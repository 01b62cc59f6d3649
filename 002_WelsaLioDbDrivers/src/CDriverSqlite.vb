' Implements the SQLite side of IDatabaseDefinition. It builds a connection string from an
' S_Connection, opens and watches one SQLiteConnection, runs commands and stored procedures, and
' keeps one optional transaction. It also holds a list of numbered table slots, each with a data
' adapter and a DataSet filled from a query. All of this lives in the single _State field, so the
' calls must follow an order: the constructor only prepares the connection string, _DB_Open must
' succeed before commands run, and _TBL_Open must fill a slot before it is refreshed or given a
' command builder. Failures are recorded in _Exception instead of being thrown, and the caller
' sees False, -1 or Nothing.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SQLite
Imports System.Threading
Imports WelsaLio._Date
Imports WelsaLio._Error
Imports WelsaLio._Misc

Public Class CDriverSqlite
    Implements IDatabaseDefinition

    ''' <summary>
    ''' Connection.IsOpen records whether the driver means the link to be open. It is set only after
    ''' a successful Open and cleared by close or a failed reconnect, and _DB_StateCheck reads it to
    ''' decide whether to reopen.
    ''' </summary>
    Private Structure ConnectionInfo
        Public IsOpen As Boolean
        Public ConnectionString As String
        Public Connection As SQLiteConnection
        Public OpenedAt As Date
        Public ConnectionType As EnumType
        Public Transaction As SQLiteTransaction
    End Structure

    ''' <summary>
    ''' One slot per table index. _TBL_Open sets IsOpen and _TBL_Close clears it, and the
    ''' transaction code only touches slots whose IsOpen is set, because only those have an adapter.
    ''' </summary>
    Private NotInheritable Class TableState
        Public Property DataSet As DataSet
        Public Property DataAdapter As SQLiteDataAdapter
        Public Property DataBuilder As SQLiteCommandBuilder
        Public Property Command As String
        Public Property LastRefresh As Date
        Public Property IsOpen As Boolean
        Public Sub New()
            DataSet = Nothing
            DataAdapter = Nothing
            DataBuilder = Nothing
            Command = String.Empty
            LastRefresh = Date.MinValue
        End Sub
        ''' <summary>
        ''' Two slots count as equal when their IsOpen flags match, whatever their data. An argument
        ''' that is not a TableState makes TryCast give Nothing, and the member access then throws,
        ''' is caught and gives False.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            Try
                If (IsOpen = TryCast(obj, TableState).IsOpen) Then
                    Return True
                End If
            Catch
                ' Nessuna compensazione
            End Try
            Return False
        End Function
    End Class

    Private Structure structTransaction
        Public TransactionName As String
    End Structure

    Private Structure ConnectionHolder
        Public Info As structTransaction
    End Structure

    ''' <summary>
    ''' All mutable driver state lives in this structure. Because _State is a field and not a copy,
    ''' member assignments such as _State.Link.IsOpen = False change the stored state in place.
    ''' </summary>
    Private Structure DriverState
        Public IsConnected As Boolean
        Public IsReconnecting As Boolean
        Public Link As ConnectionInfo
        Public Tables As List(Of TableState)
        Public Holder As ConnectionHolder
        ''' <summary>
        ''' Indexed by EnumVarType value and holds DbType values as Integer.
        ''' _DB_StoredProcedureExecute uses it to type Output parameters, and entries that are not
        ''' assigned below stay 0.
        ''' </summary>
        Public FieldTypeMap() As Integer
    End Structure

    Public Event _evRefreshEnd(ByVal iIndex As Integer) Implements IDatabaseDefinition._evRefreshEnd
    Public Event _evRefreshStart(ByVal iIndex As Integer) Implements IDatabaseDefinition._evRefreshStart

    Private _State As DriverState

    ''' <summary>
    ''' Finalization only releases the table list and type map through _Dispose; the connection is
    ''' closed only by _DB_Close.
    ''' </summary>
    Protected Overloads Sub Finalize()
        _Dispose()
    End Sub

    ''' <summary>
    ''' The slot list is dropped without closing each slot's adapter or DataSet, and any error is
    ''' swallowed.
    ''' </summary>
    Private Sub _DB_Dispose()
        Try
            If (_State.Tables IsNot Nothing) Then
                _State.Tables.Clear()
                _State.Tables = Nothing
            End If
            _State.FieldTypeMap = Nothing
        Catch
            ' Nessuna compensazione
        End Try
    End Sub

    Public Sub New(ByVal Connection As S_Connection)
        _State.Tables = New List(Of TableState)
        ' The upper bound is the value returned by _Enum_GetMax, so the array holds that many
        ' entries plus one and can be indexed directly by an EnumVarType value.
        _State.FieldTypeMap = New Integer(CInt(_Enum_GetMax(GetType(EnumVarType)))) {}
        _State.FieldTypeMap(EnumVarType.vtInt32) = DbType.Int32
        _State.FieldTypeMap(EnumVarType.vtInt16) = DbType.Int16
        _State.FieldTypeMap(EnumVarType.vtDouble) = DbType.Double
        _State.FieldTypeMap(EnumVarType.vtDecimal) = DbType.Decimal
        _State.FieldTypeMap(EnumVarType.vtString) = DbType.[String]
        _State.FieldTypeMap(EnumVarType.vtDateTime) = DbType.DateTime
        _State.FieldTypeMap(EnumVarType.vtDate) = DbType.Date
        _State.FieldTypeMap(EnumVarType.vtTime) = DbType.Time
        _State.FieldTypeMap(EnumVarType.vtInt64) = DbType.Int64
        _State.FieldTypeMap(EnumVarType.vtBlob) = DbType.Binary
        _State.FieldTypeMap(EnumVarType.vtBinary) = DbType.Binary
        ' Only builds the connection string; nothing connects until _DB_Open is called.
        _DB_Connection(Connection)
    End Sub

    Public Sub _Dispose() Implements IDatabaseDefinition._Dispose
        _DB_Dispose()
    End Sub

    Public ReadOnly Property _DB_ElapsedMilliseconds() As Long _
        Implements IDatabaseDefinition._DB_ElapsedMilliseconds
        Get
            Try
                ' Comparing a Date with Nothing compares it with Date.MinValue, the value
                ' _DB_Close stores, so a closed or never-opened link reports 0.
                If _State.Link.OpenedAt <> Nothing Then
                    Return _ElapsedMilliseconds(_State.Link.OpenedAt)
                End If
            Catch
                ' Nessuna compensazione
            End Try
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Measures from the slot's LastRefresh, which only _TBL_Open sets (_TBL_Refresh does not). An
    ''' index outside 0 to Count-1 leaves the Try through Exit Try and returns 0, and so does a
    ''' closed slot.
    ''' </summary>
    Public ReadOnly Property _TBL_ElapsedMilliseconds(ByVal iIndex As Integer) As Long _
        Implements IDatabaseDefinition._TBL_ElapsedMilliseconds
        Get
            Try
                If (iIndex < 0) OrElse (iIndex >= _State.Tables.Count) Then
                    Exit Try
                End If
                If (_State.Tables(iIndex).LastRefresh <> Nothing) Then
                    Return _ElapsedMilliseconds(_State.Tables(iIndex).LastRefresh)
                End If
            Catch
                ' Nessuna compensazione
            End Try
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns False without changing any state when no connection string is set. Otherwise it
    ''' replaces any earlier connection with a new one and returns True only when Open succeeds.
    ''' </summary>
    Public Function _DB_Open() As Boolean _
        Implements IDatabaseDefinition._DB_Open

        _Exception = Nothing

        Dim _ret As Boolean = False
        If String.IsNullOrEmpty(_State.Link.ConnectionString) Then
            Return _ret
        End If
        Try
            ' The flags are cleared first, so a failed open leaves the driver reported as closed.
            _State.IsConnected = False
            _State.Link.IsOpen = False
            If _State.Link.Connection IsNot Nothing Then
                ' The handler is removed before Dispose, so the old connection no longer reports
                ' state changes into this driver.
                RemoveHandler _State.Link.Connection.StateChange, AddressOf _DB_StateCheck
                _State.Link.Connection.Dispose()
            End If
            _State.Link.Connection = New SQLiteConnection(_State.Link.ConnectionString)
            ' The handler is attached before Open; the change to Open does not match the Closed or
            ' Broken case, so it has no effect here.
            AddHandler _State.Link.Connection.StateChange, AddressOf _DB_StateCheck
            _State.Link.Connection.Open()
            _State.Link.OpenedAt = DateTime.UtcNow
            _State.Link.IsOpen = True
            _State.IsConnected = True
            _ret = True
        Catch ex As Exception
            ' On failure the half-made connection is disposed and cleared, so _DB_Connection()
            ' returns Nothing until the next successful open.
            _Exception = ex
            _State.Link.IsOpen = False
            If _State.Link.Connection IsNot Nothing Then
                _State.Link.Connection.Dispose()
            End If
            _State.Link.Connection = Nothing
        End Try
        Return _ret
    End Function

    ''' <summary>
    ''' Runs on every state change of the current connection but reacts only to Closed or Broken.
    ''' When Link.IsOpen says the link should be up, it tries one reopen. IsReconnecting stops
    ''' re-entry from state events raised while that reopen is in progress. A failed reopen clears
    ''' both flags, so _DB_IsOpen returns False. _DB_Close clears IsOpen and detaches this handler
    ''' first, so a deliberate close is not undone.
    ''' </summary>
    Private Sub _DB_StateCheck(ByVal sender As Object, ByVal e As StateChangeEventArgs)
        Select Case e.CurrentState
            Case ConnectionState.Closed, ConnectionState.Broken
                If (_State.IsReconnecting) Then
                    Exit Sub
                End If
                _State.IsReconnecting = True
                Try
                    If _State.Link.IsOpen Then
                        _State.Link.Connection.Open()
                        _State.IsConnected = True
                    Else
                        _State.IsConnected = False
                    End If
                Catch
                    _State.IsConnected = False
                    _State.Link.IsOpen = False
                End Try
                _State.IsReconnecting = False
        End Select
    End Sub

    Public Function _DB_IsOpen() As Boolean _
        Implements IDatabaseDefinition._DB_IsOpen
        ' Reports the flag kept by open, close and the state handler; it does not query the
        ' connection itself.
        Return _State.IsConnected
    End Function

    Public Sub _DB_Close() _
        Implements IDatabaseDefinition._DB_Close
        ' The flags are cleared and the handler is removed before Close, so _DB_StateCheck does
        ' not reopen the link being shut down.
        _State.IsConnected = False
        _State.Link.IsOpen = False
        If _State.Link.Transaction IsNot Nothing Then
            _State.Link.Transaction.Dispose()
            _State.Link.Transaction = Nothing
        End If
        If _State.Link.Connection IsNot Nothing Then
            Try
                RemoveHandler _State.Link.Connection.StateChange, AddressOf _DB_StateCheck
            Catch
                ' Nessuna compensazione
            End Try
            Try
                _State.Link.Connection.Close()
            Catch
                ' Nessuna compensazione
            End Try
            _State.Link.Connection.Dispose()
            _State.Link.Connection = Nothing
        End If
        ' Resetting to Nothing (Date.MinValue) makes _DB_ElapsedMilliseconds return 0 again.
        _State.Link.OpenedAt = Nothing
    End Sub

    ''' <summary>
    ''' Creates a command on the current connection with no transaction attached. The caller owns it
    ''' and must dispose it. A CommandTimeout of 0 means no time limit in ADO.NET. On failure it
    ''' returns Nothing and the exception is kept.
    ''' </summary>
    Public Function _DB_CommandOpen(ByVal Command As String) As DbCommand _
        Implements IDatabaseDefinition._DB_CommandOpen
        Dim _ret As SQLiteCommand = Nothing
        Try
            _Exception = Nothing
            _ret = New SQLiteCommand(Command, _State.Link.Connection)
            _ret.CommandTimeout = 0
        Catch ex As Exception
            _Exception = ex
            _ret = Nothing
        End Try
        Return _ret
    End Function

    ''' <summary>
    ''' Attaches the active transaction when there is one. It returns the ExecuteNonQuery count, or
    ''' -1 when anything throws. The command is disposed after the Try, so it is released on success
    ''' and on failure.
    ''' </summary>
    Public Function _DB_CommandExecute(ByVal Value As String, ByRef LastInsertedId As Long) As Long _
        Implements IDatabaseDefinition._DB_CommandExecute
        Dim _ret As Long
        Dim msSqlCommand As SQLiteCommand = Nothing
        Try
            _Exception = Nothing
            If _State.Link.Transaction Is Nothing Then
                msSqlCommand = New SQLiteCommand(Value, _State.Link.Connection)
            Else
                msSqlCommand = New SQLiteCommand(Value, _State.Link.Connection, _State.Link.Transaction)
            End If
            msSqlCommand.CommandTimeout = 0
            _ret = msSqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            _Exception = ex
            _ret = -1
        End Try
        If msSqlCommand IsNot Nothing Then
            msSqlCommand.Dispose()
            msSqlCommand = Nothing
        End If
        Return _ret
    End Function

    ''' <summary>
    ''' Same as _DB_CommandExecute; the ByRef id argument is discarded.
    ''' </summary>
    Public Function _DB_ScriptExecute(ByVal Value As String) As Long _
        Implements IDatabaseDefinition._DB_ScriptExecute
        Dim lLastId As Long
        Return _DB_CommandExecute(Value, lLastId)
    End Function

    ''' <summary>
    ''' Builds one parameter per oField entry and runs Value as a stored procedure through a command
    ''' from _DB_CommandOpen, so no transaction is attached. On success oField is reduced to the
    ''' entries whose direction is InputOutput or Output, each with ReturnValue filled from the
    ''' executed command. If execution throws, oField is left unchanged, False is returned and the
    ''' exception is kept.
    ''' </summary>
    Public Function _DB_StoredProcedureExecute(ByVal Value As String, ByRef oField As List(Of S_StoredProcedure)) As Boolean _
        Implements IDatabaseDefinition._DB_StoredProcedureExecute
        Dim _ret As Boolean = False

        Dim msSqlCommand As SQLiteCommand = Nothing
        Dim CurrentParam As S_StoredProcedure = Nothing
        Dim parameter As SQLiteParameter = Nothing
        msSqlCommand = CType(_DB_CommandOpen(Value), SQLiteCommand)
        If msSqlCommand IsNot Nothing Then
            Try
                msSqlCommand.CommandType = CommandType.StoredProcedure

                For iIndex As Integer = 0 To oField.Count - 1
                    CurrentParam = oField(iIndex)
                    Select Case CurrentParam.Direction

                        Case ParameterDirection.Output
                            ' Output parameters carry no value, so their DbType comes from
                            ' FieldTypeMap through FieldType; every other direction, ReturnValue
                            ' included, is built from FieldValue.
                            parameter = New SQLiteParameter(CurrentParam.FieldName, CType(_State.FieldTypeMap(CurrentParam.FieldType), DbType))

                        Case Else
                            parameter = New SQLiteParameter(CurrentParam.FieldName, CurrentParam.FieldValue)

                    End Select
                    parameter.Direction = CurrentParam.Direction
                    msSqlCommand.Parameters.Add(parameter)
                    parameter = Nothing
                Next

                msSqlCommand.ExecuteNonQuery()

                ' Walks backwards so RemoveAt does not shift entries not yet visited. For example
                ' [In a, Output b, In c] ends as [b], with b's ReturnValue set, and the updated
                ' item is stored back into the list.
                For iIndex As Integer = oField.Count - 1 To 0 Step -1
                    CurrentParam = oField(iIndex)
                    Select Case CurrentParam.Direction

                        Case ParameterDirection.InputOutput, ParameterDirection.Output
                            CurrentParam.ReturnValue = msSqlCommand.Parameters(CurrentParam.FieldName).Value
                            oField(iIndex) = CurrentParam

                        Case Else
                            oField.RemoveAt(iIndex)

                    End Select
                Next

                _ret = True
            Catch ex As Exception
                _Exception = ex
            End Try

            msSqlCommand.Dispose()
            msSqlCommand = Nothing
        End If
        parameter = Nothing
        CurrentParam = Nothing
        Return _ret
    End Function

    Public Sub _DB_Connection(ByVal oValue As S_Connection) _
        Implements IDatabaseDefinition._DB_Connection
        ' Only the connection string and the references change; the new string is used at the next
        ' _DB_Open. For example, Server "data/app.db" on Windows gives
        ' "URI=file:data\app.db;version=3;UseUTF16Encoding=True;".
        With _State.Link
            .Transaction = Nothing
            .Connection = Nothing
            ' Forward slashes in the path become the platform's separator. ExtendedProperties is
            ' appended after the closing semicolon, and Extra is appended with no separator.
            .ConnectionString = String.Format(
                "URI=file:{0};version=3;UseUTF16Encoding=True;",
                oValue.Server.Replace("/", IO.Path.DirectorySeparatorChar)
            )
            If (Not String.IsNullOrEmpty(oValue.ExtendedProperties)) Then
                .ConnectionString &= oValue.ExtendedProperties
            End If
            If (Not String.IsNullOrEmpty(oValue.Extra)) Then
                .ConnectionString &= oValue.Extra
            End If
        End With
    End Sub

    Public Function _DB_Connection() As DbConnection _
        Implements IDatabaseDefinition._DB_Connection
        ' Nothing before a successful _DB_Open, after a failed one and after _DB_Close.
        Return _State.Link.Connection
    End Function

    ''' <summary>
    ''' Starts, rolls back or commits the single driver-wide transaction and returns True when no
    ''' exception was recorded. A commit with no transaction throws inside its Try, the exception is
    ''' stored and the result is False. A rollback with no transaction is swallowed and the result
    ''' is True.
    ''' </summary>
    Public Function _DB_Transaction(ByVal Type As EnumTransaction) As Boolean _
        Implements IDatabaseDefinition._DB_Transaction

        Dim _ret As Boolean
        Try
            _Exception = Nothing
            Dim lTransaction As Boolean = False
            Select Case Type

                Case EnumTransaction.TRANSACTION_START
                    ' Any earlier transaction is disposed and detached first, so only one exists
                    ' at a time.
                    _DB_SetTransaction(True)
                    Try
                        _State.Link.Transaction = _State.Link.Connection.BeginTransaction()
                    Catch
                        ' Second attempt at BeginTransaction. If it also throws, the outer Catch
                        ' records the exception, the result is False and no table is attached.
                        _State.Link.Transaction = _State.Link.Connection.BeginTransaction()
                    End Try

                Case EnumTransaction.TRANSACTION_ROLLBACK
                    lTransaction = True
                    Try
                        _State.Link.Transaction.Rollback()
                    Catch
                    End Try

                Case EnumTransaction.TRANSACTION_COMMIT
                    lTransaction = True
                    Try
                        _State.Link.Transaction.Commit()
                    Catch ex As Exception
                        _Exception = ex
                    End Try
            End Select
            ' Passing False (start) attaches the current transaction to the tables. Passing True
            ' (rollback or commit) disposes it and detaches it, even when Rollback or Commit threw. A
            ' Rollback error is ignored; a Commit error is kept and gives False.
            _DB_SetTransaction(lTransaction)

            _ret = (_Exception Is Nothing)
        Catch ex As Exception
            _Exception = ex
        End Try
        Return _ret
    End Function

    ''' <summary>
    ''' False attaches the current transaction, which may be Nothing, to the select command of every
    ''' open slot. True disposes and detaches the transaction, but only when one exists. Closed
    ''' slots are skipped because they have no adapter.
    ''' </summary>
    Private Sub _DB_SetTransaction(ByVal IsCompleted As Boolean)
        If (IsCompleted = False) Then
            For iIndex As Integer = 0 To _State.Tables.Count - 1
                If _State.Tables(iIndex).IsOpen Then
                    _State.Tables(iIndex).DataAdapter.SelectCommand.Transaction = _State.Link.Transaction
                End If
            Next
        Else
            If (_State.Link.Transaction IsNot Nothing) Then
                _State.Link.Transaction.Dispose()
                _State.Link.Transaction = Nothing
                For iIndex As Integer = 0 To _State.Tables.Count - 1
                    If _State.Tables(iIndex).IsOpen Then
                        _State.Tables(iIndex).DataAdapter.SelectCommand.Transaction = Nothing
                    End If
                Next
            End If
        End If
    End Sub

    Public Function _TBL_Open(ByVal iIndex As Integer, ByVal Command As String) As Boolean _
        Implements IDatabaseDefinition._TBL_Open
        Dim _ret As Boolean = False
        Dim oAdapter As TableState = Nothing
        Try
            _Exception = Nothing
            ' Grows the list with empty slots until iIndex exists; with 0 slots and iIndex 2,
            ' three slots are added. A negative index throws on Tables(-1), is caught and gives
            ' False.
            While (iIndex >= _State.Tables.Count)
                oAdapter = New TableState()
                _State.Tables.Add(oAdapter)
                oAdapter = Nothing
            End While
            If (_TBL_Open(_State.Tables(iIndex), Command) = True) Then
                _ret = True
            End If
        Catch ex As Exception
            _Exception = ex
        End Try
        Return _ret
    End Function

    ''' <summary>
    ''' Gives the slot a new adapter and DataSet, even when the slot was already open, and fills it
    ''' with Command. The current transaction is attached so the select sees its uncommitted
    ''' changes. Command, LastRefresh and IsOpen are updated only after Fill succeeds; on failure
    ''' IsOpen keeps its previous value. Unlike the public overload, it does not clear _Exception.
    ''' </summary>
    Private Function _TBL_Open(ByRef _Table As TableState, ByVal Command As String) As Boolean
        Dim _ret As Boolean
        Try
            _Table.DataAdapter = New SQLiteDataAdapter(Command, _State.Link.Connection)
            If _State.Link.Transaction IsNot Nothing Then
                _Table.DataAdapter.SelectCommand.Transaction = _State.Link.Transaction
            End If
            _Table.DataSet = New DataSet
            ' Turning off constraint checking lets Fill load rows without constraint errors
            ' rejecting them.
            _Table.DataSet.EnforceConstraints = False
            _Table.DataAdapter.Fill(_Table.DataSet)
            _Table.Command = Command
            _Table.LastRefresh = DateTime.UtcNow
            _Table.IsOpen = True
            _ret = True
        Catch ex As Exception
            _Exception = ex
        End Try
        Return _ret
    End Function

    Public Sub _TBL_Close(ByVal iIndex As Integer) _
        Implements IDatabaseDefinition._TBL_Close
        ' An index outside the list is ignored.
        If (iIndex >= 0) AndAlso
            (iIndex < _State.Tables.Count) Then
            _TBL_Close(_State.Tables(iIndex))
        End If
    End Sub

    ''' <summary>
    ''' The slot stays in the list, so the indexes of other tables do not shift. The transaction is
    ''' detached before the select command is disposed.
    ''' </summary>
    Private Sub _TBL_Close(ByRef _Table As TableState)
        If _Table.DataSet IsNot Nothing Then
            Try
                _Table.DataSet.Clear()
                _Table.DataSet.Dispose()
            Catch
                ' Nessuna compensazione
            End Try
            _Table.DataSet = Nothing
        End If
        If _Table.DataAdapter IsNot Nothing Then
            If _Table.DataAdapter.SelectCommand IsNot Nothing Then
                _Table.DataAdapter.SelectCommand.Transaction = Nothing
                _Table.DataAdapter.SelectCommand.Dispose()
                _Table.DataAdapter.SelectCommand = Nothing
            End If
            _Table.DataAdapter.Dispose()
            _Table.DataAdapter = Nothing
        End If
        _Table.Command = String.Empty
        _Table.LastRefresh = Nothing
        _Table.IsOpen = False
    End Sub

    ''' <summary>
    ''' Any index error is swallowed: the getter returns Nothing and the setter does nothing. The
    ''' setter replaces the DataSet without disposing the old one.
    ''' </summary>
    Public Property _TBL_DataSet(ByVal iIndex As Integer) As DataSet _
        Implements IDatabaseDefinition._TBL_DataSet
        Set(ByVal value As DataSet)
            Try
                _State.Tables(iIndex).DataSet = value
            Catch
                ' Nessuna compensazione
            End Try
        End Set
        Get
            Try
                Return _State.Tables(iIndex).DataSet
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Rows are cleared and read again through the adapter from _TBL_Open, so Fill does not merge
    ''' new rows with stale ones. The end event is raised after the Try, so it follows every start
    ''' event, even when the refresh fails. A closed slot has no DataSet, so the refresh throws, is
    ''' caught and returns False. LastRefresh is not updated.
    ''' </summary>
    Public Function _TBL_Refresh(ByVal iIndex As Integer) As Boolean _
        Implements IDatabaseDefinition._TBL_Refresh

        Dim _ret As Boolean

        Try
            _Exception = Nothing
            RaiseEvent _evRefreshStart(iIndex)

            _State.Tables(iIndex).DataSet.Clear()
            Thread.Sleep(5)
            _TBL_Adapter(iIndex).Fill(_State.Tables(iIndex).DataSet)
            _ret = True
        Catch ex As Exception
            _Exception = ex
        End Try

        RaiseEvent _evRefreshEnd(iIndex)
        Return _ret
    End Function

    Public Function _TBL_FieldList(ByVal Table As String) As S_DBField() _
        Implements IDatabaseDefinition._TBL_FieldList

        Dim iRow As Integer
        Dim oList As List(Of S_DBField)
        Dim __data As DataTable
        Dim oAdapter As New TableState
        oList = New List(Of S_DBField)
        Dim sType As String
        Dim _ret() As S_DBField
        Dim oField As S_DBField

        If (_TBL_Open(oAdapter, "PRAGMA table_info(" & Table & ")") = True) Then
            __data = oAdapter.DataSet.Tables(0)
            Try
                For iRow = 0 To __data.Rows.Count - 1
                    oField = New S_DBField
                    oField.Name = CType(__data.Rows(iRow).Item(1), String)
                    sType = __data.Rows(iRow).Item(2).ToString.ToLower
                    _TBL_FieldList(sType, oField)
                    oList.Add(oField)
                Next
            Catch
                ' Nessuna compensazione
            End Try
            __data = Nothing
            _TBL_Close(oAdapter)
        End If

        _ret = oList.ToArray
        oList.Clear()
        oList = Nothing

        oAdapter = Nothing
        oField = Nothing
        sType = Nothing

        Return _ret
    End Function

    ''' <summary>
    ''' Splits a lowercase declared type into TypeStr, Size and Type. "varchar(128)" gives VARCHAR,
    ''' Size 128 and String. "integer" has no parenthesis, so the text up to the first space (or the
    ''' whole text) gives INTEGER, Size 0 and Int32.
    ''' </summary>
    Private Sub _TBL_FieldList(ByVal sFieldType As String, ByRef oField As S_DBField)

        '--------------------
        '   Estrae la grandezza del campo:
        '    length
        '    varchar(128)
        '    - indica il numero di carattere max memorizzati in un campo stringa (C o N)
        '
        '    numeric(<totale cifre>,<totale decimali>)
        '    numeric(10,2)
        '--------------------

        Dim i As Integer
        oField.Size = 0

        i = sFieldType.IndexOf("(")
        ' A "(" at position 0 is not treated as a size and falls to the branch without
        ' parentheses. Size stays 0 unless ")" follows "(" and the text between them parses as a
        ' Long.
        If (i > 0) Then
            oField.TypeStr = sFieldType.Substring(0, i).ToUpper
            Dim end_pos As Integer = sFieldType.IndexOf(")")
            If (end_pos > i) Then
                If (Long.TryParse(sFieldType.Substring(i + 1, end_pos - i - 1), oField.Size) = False) Then
                    oField.Size = 0
                End If
            End If
        Else
            i = sFieldType.IndexOf(" ")
            If (i < 0) Then i = sFieldType.Length
            oField.TypeStr = sFieldType.Substring(0, i).ToUpper
        End If

        ' A type name not listed here leaves oField.Type at the value it already had.
        Select Case oField.TypeStr
            Case "NUMERIC" : oField.Type = TypeCode.[Decimal]
            Case "DOUBLE" : oField.Type = TypeCode.[Double]
            Case "CHARACTER", "VARCHAR", "TEXT" : oField.Type = TypeCode.String
            Case "CHAR" : oField.Type = TypeCode.Char

            Case "TINYINT" : oField.Type = TypeCode.Byte
            Case "SMALLINT" : oField.Type = TypeCode.Int16
            Case "INTEGER", "INT" : oField.Type = TypeCode.Int32
            Case "BIGINT" : oField.Type = TypeCode.Int64
            Case "LOGICAL" : oField.Type = TypeCode.Boolean
            Case "DATE", "DATETIME" : oField.Type = TypeCode.DateTime
        End Select

        If (sFieldType.ToUpper.IndexOf(" unsigned ") >= 0) Then
            oField.Unsigned = True
        Else
            oField.Unsigned = False
        End If

        ' NotNull is set only when the uppercased type text contains " NOT NULL".
        If (sFieldType.ToUpper.IndexOf(" NOT NULL") >= 0) Then
            oField.NotNull = True
        Else
            oField.NotNull = False
        End If
    End Sub

    ''' <summary>
    ''' The setter casts to SQLiteDataAdapter, so another adapter type throws, the error is
    ''' swallowed and the slot is left unchanged. The getter returns Nothing for a bad index.
    ''' </summary>
    Public Property _TBL_Adapter(ByVal iIndex As Integer) As DbDataAdapter _
        Implements IDatabaseDefinition._TBL_Adapter
        Set(value As DbDataAdapter)
            Try
                _State.Tables(iIndex).DataAdapter = CType(value, SQLiteDataAdapter)
            Catch
                ' Nessuna compensazione
            End Try
        End Set
        Get
            Try
                Return _State.Tables(iIndex).DataAdapter
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Function _TBL_CommandBuilderOpen(ByVal iIndex As Integer, ByVal bAddID As Boolean) As _
        DbCommandBuilder _
        Implements IDatabaseDefinition._TBL_CommandBuilderOpen

        '-----------------------------------------------
        '   only simple SQL Server statements using a single table can be automatically generated.
        '   MSDN:   http://msdn.microsoft.com/it-it/library/system.data.sqlclient.sqlcommandbuilder(v=vs.80).aspx
        '-----------------------------------------------

        Dim _ret As SQLiteCommandBuilder = Nothing
        Try
            _ret = New SQLiteCommandBuilder(_State.Tables(iIndex).DataAdapter)

            If (bAddID) Then
                ' Preserva il valore "ID".
                ' Espone il parametro "ID" per modificare i valori e rendere più rapido l'assegnamento ID
                Dim msSqlCommand As SQLiteCommand = CType(_ret.GetInsertCommand.Clone, SQLiteCommand)
                Dim _Param As New SQLiteParameter
                _Param.Direction = ParameterDirection.Input
                _Param.Size = 4
                _Param.DbType = DbType.Int32
                _Param.ParameterName = "@ID"
                _Param.DbType = DbType.Int32
                _Param.SourceColumn = "ID"
                msSqlCommand.Parameters.Add(_Param)
                Dim sComma As String = msSqlCommand.CommandText
                sComma = sComma.Replace(" (Script, ", " (ID, Script, ")
                sComma = sComma.Substring(0, sComma.Length - 1) & ", @ID);"
                msSqlCommand.CommandText = sComma
                _State.Tables(iIndex).DataAdapter.InsertCommand = msSqlCommand
                msSqlCommand = Nothing
            End If
        Catch
            _ret = Nothing
        End Try
        Return _ret
    End Function

    ''' <summary>
    ''' Returns the date unchanged for real dates and the integer 0 for Date.MinValue or a year of
    ''' 1800 or earlier. For example, 1800-12-31 gives 0 and 1801-01-01 gives the date.
    ''' </summary>
    Public Function _Conv_DateTimeToObject(ByVal dData As DateTime) As Object Implements IDatabaseDefinition._Conv_DateTimeToObject
        Dim _ret As Object = 0
        Try
            If (dData.Equals(Date.MinValue) = False) AndAlso
                (dData.Year > 1800) Then
                _ret = dData
            End If
        Catch
            _ret = 0
        End Try
        Return _ret
    End Function

    ''' <summary>
    ''' The arguments are inserted as given, with no quoting; ("a&gt;1", "'x'", "'y'") gives
    ''' "IF(a&gt;1, 'x', 'y')".
    ''' </summary>
    Public Function _Conv_IfToStr(ByVal Condition As String, ByVal [Then] As String, ByVal [Else] As String) As String _
        Implements IDatabaseDefinition._Conv_IfToStr
        Try
            Return String.Format("IF({0}, {1}, {2})", Condition, [Then], [Else])
        Catch
            Return Nothing
        End Try
    End Function

End Class
