' Runs a query on the session's connection in one of three modes. It can load a new DataSet into a
' fresh QueryResult, refill the table of an existing QueryResult, or push that table's changes
' back to the database. The constructor fixes the mode, and Create dispatches on it. Every path
' builds its adapter through GetDbAdapter, which lifts all command timeouts and attaches the
' transaction to the select command. The result lives in _data and is read through GetResultSet,
' so the refill and update modes need the QueryResult given to the second constructor.
Imports System.Data.Common
Imports System.Threading
Imports MySql.Data.MySqlClient
Imports WelsaLio.Db.Etw

Partial Friend NotInheritable Class TableLoadOperation
    Inherits DeferredValue(Of Integer)

    Private ReadOnly _executeMode As ExecuteMode
    Private ReadOnly _callerContext As SynchronizationContext
    Private ReadOnly _transaction As DbTransaction
    Private _data As QueryResult

    Public Sub New(instance As DatabaseSession,
                   query As String,
                   transaction As DbTransaction)
        MyBase.New(instance, query)

        SetDataTableInfo(Nothing)
        _executeMode = ExecuteMode.NormalQuery
        ' Captures the caller's context so the QueryResult built in Execute carries it.
        _callerContext = SynchronizationContext.Current
        _transaction = transaction
    End Sub

    Public Sub New(instance As DatabaseSession,
                   dt As QueryResult,
                   mode As ExecuteMode,
                   transaction As DbTransaction)
        ' GetName is read before the null check, so a null dt reaches the base with a Nothing key
        ' and then fails just below.
        MyBase.New(instance, dt?.GetName())

        If dt Is Nothing Then
            Throw New ArgumentNullException("dt")
        End If
        SetDataTableInfo(dt)

        If mode <> ExecuteMode.ReturnData AndAlso
           mode <> ExecuteMode.Update Then
            Throw New ArgumentException(
                "Only ExecuteMode.[Update|ReturnDataTable] " &
                "is allowed.", NameOf(mode))
        End If

        _executeMode = mode
        ' No context is captured here, because the refill path uses the context already stored in
        ' the existing QueryResult.
        _callerContext = Nothing
        _transaction = transaction
    End Sub

    ''' <summary>
    '''   Read the apartment state of the current thread.
    ''' </summary>
    <Conditional("DEBUG")>
    Private Sub VerifySingleThreadApartementState()
        Thread.CurrentThread.GetApartmentState()
    End Sub

    ''' <summary>
    '''   Do a query and refill the table held in _data.
    ''' </summary>
    Private Function ExecuteWithReturnData() As Integer
        Using dbAdapter = GetDbAdapter()
            ' Send runs FillDt synchronously on the result's context, so the table is cleared and
            ' filled on that context's thread, and the adapter is still alive while it runs.
            If GetResultSet().SynchronizationContext IsNot Nothing Then
                GetResultSet().SynchronizationContext _
                    .Send(
                        AddressOf FillDt,
                        dbAdapter
                    )
            Else
                FillDt(dbAdapter)
            End If

            ' This mode always reports 0, whatever the number of rows filled.
            Return 0
        End Using
    End Function

    Private Sub FillDt(state As Object)
        Dim dbAdapter = DirectCast(state, MySqlDataAdapter)
        ' Clearing first leaves the table holding only this query's rows, instead of adding them
        ' to the earlier ones.
        GetResultSet().GetTable().Clear()

        dbAdapter.Fill(GetResultSet().GetTable())
    End Sub

    ''' <summary>
    '''   Do a query and put the data into _data.
    ''' </summary>
    ''' <returns>How many tables were retrieved.</returns>
    Private Function Execute() As Integer
        Dim eventSource As DbEventSource = DbEventSource.Log
        ' OpenTableEnd in the Finally block pairs with this start on success and on failure, and
        ' failures are also logged with the exception before being rethrown.
        eventSource.OpenTableStart(GetKey())
        Try
            Using dbAdapter = GetDbAdapter()
                Dim dataSet As New DataSet

                ' Disable constraints validation (it can be long travel)
                dataSet.EnforceConstraints = False

                dbAdapter.Fill(dataSet)

                ' Replaces any earlier result with a new QueryResult over the whole DataSet, so
                ' the session must be a MySqlTaskConnection for the cast to succeed.
                SetDataTableInfo(
                    New QueryResult(GetKey(), dataSet, DirectCast(GetSession(), MySqlTaskConnection), _callerContext))

                ' Each result set returned by the query becomes one table, so a batch of two
                ' selects yields 2.
                Return dataSet.Tables.Count
            End Using
        Catch ex As Exception
            eventSource.OpenTableError(GetKey(), ex)
            Throw
        Finally
            eventSource.OpenTableEnd(GetKey())
        End Try
    End Function

    ''' <summary>
    '''   Get the db adapter filling the structure.
    ''' </summary>
    ''' <remarks>
    '''   This object is disposable
    ''' </remarks>
    Private Function GetDbAdapter() As DbDataAdapter
        Dim dbAdapter As DbDataAdapter =
                GetSession().GetMethods().CreateDataAdapter(GetKey(), GetSession().GetConnection())

        If dbAdapter.SelectCommand _
            IsNot Nothing Then
            dbAdapter.SelectCommand.CommandTimeout = 0
        End If

        ' Only the select command joins the transaction. The update command built later in
        ' ExecuteUpdate is not given one here.
        If dbAdapter.SelectCommand IsNot Nothing AndAlso
            _transaction IsNot Nothing Then
            dbAdapter.SelectCommand.Transaction = _transaction
        End If

        If dbAdapter.DeleteCommand IsNot Nothing Then
            dbAdapter.DeleteCommand.CommandTimeout = 0
        End If

        If dbAdapter.InsertCommand IsNot Nothing Then
            dbAdapter.InsertCommand.CommandTimeout = 0
        End If

        If dbAdapter.UpdateCommand IsNot Nothing Then
            dbAdapter.UpdateCommand.CommandTimeout = 0
        End If

        ' The caller owns the adapter and must dispose it, as every caller here does with Using.
        Return dbAdapter
    End Function

    ''' <summary>
    '''   Push the changes to db
    ''' </summary>
    Private Function ExecuteUpdate() As Integer
        Using dbAdapter = GetDbAdapter()
            ' The command builder derives the UPDATE statement from the adapter's select command,
            ' so the query must be one it can build from.
            Using dbCb = GetSession().GetMethods().CreateCommandBuilder(dbAdapter)

                Using dbCmd = dbCb.GetUpdateCommand()
                    dbAdapter.UpdateCommand = dbCmd
                    dbAdapter.UpdateCommand.CommandTimeout = 0

                    ' Update returns the count of rows it changed, for example 3 if three edited
                    ' rows were written back.
                    Return _
                        dbAdapter.Update(GetResultSet().GetTable())
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    '''   Execute the current command
    ''' </summary>
    Protected Overrides Function Create() As Integer
        If _executeMode = ExecuteMode.Update Then
            Return ExecuteUpdate()
        ElseIf _executeMode = ExecuteMode.ReturnData Then
            Return ExecuteWithReturnData()
        Else
            ' NormalQuery, and any other mode, loads a new result set.
            Return [Execute]()
        End If
    End Function

    ''' <summary>
    '''   Get the data from the execution of this query.
    ''' </summary>
    Public Function GetResultSet() As QueryResult
        Return _data
    End Function

    ''' <summary>
    '''   Define the data from the execution of this query.
    ''' </summary>
    Private Sub SetDataTableInfo(da As QueryResult)
        _data = da
    End Sub

End Class
