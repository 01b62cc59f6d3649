' A deferred command that does one of three things to a query result: loads a new result from SQL,
' refills an existing result's DataSet, or writes that DataSet's changes back. Its Create method
' dispatches on the action chosen by the constructor. Every path builds a fresh adapter through
' the owning driver's provider and connection, with command timeouts switched off. A load records
' start, error and end events, and keeps the synchronization context of the thread that built the
' command in the new result. A fill runs on the result's own context when it has one.
Imports System.Data.Common
Imports WelsaLio.Db.Etw

Friend NotInheritable Class TableCommand
    Inherits DeferredValue(Of Integer)

    ''' <summary>
    ''' Load produces a new result; Fill and Update act on an existing one.
    ''' </summary>
    Friend Enum TableAction
        Load
        Fill
        Update
    End Enum

    Private ReadOnly _action As TableAction
    ''' <summary>
    ''' Captured only for Load, on the thread that constructs the command, and stored in the
    ''' QueryResult that Create builds.
    ''' </summary>
    Private ReadOnly _syncContext As System.Threading.SynchronizationContext
    Private ReadOnly _transaction As DbTransaction
    Private _table As QueryResult

    Public Sub New(owner As DatabaseDriver, sql As String, transaction As DbTransaction)
        MyBase.New(owner, sql)

        ' There is no table until Create runs LoadTable.
        SetTable(Nothing)

        _action = TableAction.Load
        _syncContext = System.Threading.SynchronizationContext.Current
        _transaction = transaction
    End Sub

    Public Sub New(owner As DatabaseDriver, table As QueryResult, action As TableAction, transaction As DbTransaction)
        ' MyBase.New must come first, so the null-conditional lets a null table reach the explicit
        ' ArgumentNullException below.
        MyBase.New(owner, table?.GetSql)

        If table Is Nothing Then
            Throw New ArgumentNullException(ErrorMessages.GetText(1033734018))
        End If
        SetTable(table)

        ' Load is rejected here, since it would replace the table that was passed in.
        If action = TableAction.Fill Or action = TableAction.Update Then

        Else
            Throw New ArgumentException(ErrorMessages.GetText(1033734015), ErrorMessages.GetText(1033733952))
        End If

        _action = action
        _syncContext = Nothing
        _transaction = transaction
    End Sub

    <Diagnostics.Conditional("DEBUG")>
    Private Sub AssertThread()
        System.Threading.Thread.CurrentThread.GetApartmentState()
    End Sub

    Private Sub FillDataSet(state As Object)
        Dim adapter As MySql.Data.MySqlClient.MySqlDataAdapter
        adapter = state
        ' The DataSet is cleared before the fill so that reloaded rows replace the old ones.
        GetTable().GetDataSet.Clear()
        adapter.Fill(GetTable().GetDataSet)
    End Sub

    Private Function FillTable() As Integer
        Using adapter As DbDataAdapter = CreateAdapter()
            If GetTable().SyncContext Is Nothing Then
                FillDataSet(adapter)
            Else
                ' Send runs the fill on the result's context and returns only when it is done, so
                ' the Using block disposes the adapter only after the fill has finished.
                GetTable().SyncContext.Send(AddressOf FillDataSet, adapter)
            End If
        End Using

        Return 0
    End Function

    Private Function LoadTable() As Integer
        Dim eventSource As DbEventSource = DbEventSource.Log
        ' Start and End bracket every load, since End sits in Finally. On failure, Error is logged
        ' and the original exception is rethrown.
        eventSource.OpenTableStart(GetKey)
        Try
            Using adapter As DbDataAdapter = CreateAdapter()
                ' With constraints off, filling cannot fail on constraint checks.
                Dim ds As New DataSet With {.EnforceConstraints = False}

                adapter.Fill(ds)

                SetTable(New QueryResult(GetKey, ds, GetSession, _syncContext))

                ' This is the number of result sets the SQL produced; two SELECT statements, for
                ' example, give 2.
                Return ds.Tables.Count
            End Using
        Catch ex As Exception
            eventSource.OpenTableError(GetKey, ex)
            Throw
        Finally
            eventSource.OpenTableEnd(GetKey)
        End Try
    End Function


    Private Function CreateAdapter() As DbDataAdapter
        Dim adapter As DbDataAdapter

        ' GetKey is passed where the provider expects the SQL text.
        adapter = GetSession.GetProvider.CreateDataAdapter(GetKey, GetSession.GetConnection)
        If adapter.SelectCommand IsNot Nothing Then
            ' A timeout of 0 means no limit.
            adapter.SelectCommand.CommandTimeout = 0
        End If
        If adapter.SelectCommand IsNot Nothing AndAlso _transaction IsNot Nothing Then
            ' The select command is enlisted only when the command was given a transaction.
            adapter.SelectCommand.Transaction = _transaction
        End If

        If adapter.DeleteCommand IsNot Nothing Then
            adapter.DeleteCommand.CommandTimeout = 0
        End If
        If adapter.InsertCommand IsNot Nothing Then
            adapter.InsertCommand.CommandTimeout = 0
        End If
        If adapter.UpdateCommand IsNot Nothing Then
            adapter.UpdateCommand.CommandTimeout = 0
        End If
        Return adapter
    End Function


    Private Function UpdateTable() As Integer
        Dim count As Integer

        Using adapter As DbDataAdapter = CreateAdapter()

            ' The builder derives the UPDATE statement from the adapter's select query.
            Using builder As DbCommandBuilder = GetSession.GetProvider.CreateCommandBuilder(adapter)

                Using cmd As DbCommand = builder.GetUpdateCommand
                    adapter.UpdateCommand = cmd

                    ' The generated command is new, so its timeout is cleared again here.
                    adapter.UpdateCommand.CommandTimeout = 0

                    ' Returns the number of rows the adapter reports as updated.
                    count = adapter.Update(GetTable().GetDataSet)
                End Using

            End Using
        End Using

        Return count
    End Function


    Protected Overrides Function Create() As Integer

        If _action = TableAction.Update Then
            Return UpdateTable()

        ElseIf _action = TableAction.Fill Then
            Return FillTable()

        Else
            Return LoadTable()
        End If

    End Function

    Public Function GetTable() As QueryResult
        Return _table
    End Function

    Private Sub SetTable(value As QueryResult)
        _table = value
    End Sub

End Class
