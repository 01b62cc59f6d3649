' Three operations run work on a DatabaseSession's connection: a stored procedure call with
' parameters, the opening, committing or rolling back of a transaction, and a MySQL script. Each
' derives from DeferredValue(Of T) and does its work in its Create override. The string given to
' the base constructor is the procedure name, an empty string or the script text, and Create reads
' it back through GetKey. The session is read back through GetSession.
Imports System.Data.Common
Imports MySql.Data.MySqlClient
Imports WelsaLio.Db
Imports WelsaLio.Extensions

''' <summary>
'''   Do all specified stored procedures.
''' </summary>
Friend NotInheritable Class StoredProcedureOperation
    Inherits DeferredValue(Of Boolean)

    ''' <summary>
    ''' Holds one entry per parameter, in the same order as the command's parameters. After Create
    ''' it keeps only the Output and InputOutput entries, with their returned values filled in.
    ''' </summary>
    Private ReadOnly _storedProcedures As List(Of S_StoredProcedure)

    Public Sub New(instance As DatabaseSession,
                   query As String,
                   storedProcedures As List(Of S_StoredProcedure))
        MyBase.New(instance, query)

        _storedProcedures = storedProcedures
    End Sub

    Protected Overrides Function Create() As Boolean
        ' The key is used as the command text, which with CommandType.StoredProcedure is the name
        ' of the procedure.
        Using sqlCmd = GetSession().GetMethods().CreateCommand(GetKey(), GetSession().GetConnection(), Nothing)
            ' A timeout of 0 makes the command wait without limit.
            sqlCmd.CommandTimeout = 0
            sqlCmd.CommandType = CommandType.StoredProcedure

            For i As Integer = 0 To _storedProcedures.Count - 1
                Dim param As DbParameter
                Dim storedProcedure As S_StoredProcedure = _storedProcedures(i)

                param = GetSession().GetMethods().CreateSpParameter(storedProcedure)
                param.Direction = storedProcedure.Direction
                sqlCmd.Parameters.Add(param)
            Next
            sqlCmd.ExecuteNonQuery()

            ' The loop runs backward so each RemoveAt only shifts entries already visited, and
            ' index i still matches sqlCmd.Parameters(i). For example, [In, Out, In] ends as
            ' [Out], and its value is read from Parameters(1).
            For i As Integer = _storedProcedures.Count - 1 To 0 Step -1
                Dim storedProcedure As S_StoredProcedure = _storedProcedures(i)

                If storedProcedure.Direction = ParameterDirection.Output OrElse
                   storedProcedure.Direction = ParameterDirection.InputOutput Then
                    storedProcedure.ReturnValue = sqlCmd.Parameters(i).Value
                    ' Stores the updated local back at the same index.
                    _storedProcedures(i) = storedProcedure
                Else
                    _storedProcedures.RemoveAt(i)
                End If
            Next

            Return True
        End Using
    End Function

End Class

Partial Friend NotInheritable Class TransactionOperation
    Inherits DeferredValue(Of DbTransaction)

    Private ReadOnly _releaseAction As TransactionKind
    Private ReadOnly _claimedResource As DbTransaction

    Public Sub New(instance As DatabaseSession)
        MyBase.New(instance, String.Empty)

        ' Only MySqlTaskConnection sessions are accepted, in both constructors.
        If Not TypeOf instance Is MySqlTaskConnection Then
            Throw New NotSupportedException("")
        End If

        ' An Open operation has no transaction yet, and Create begins a new one.
        _releaseAction = TransactionKind.Open
        _claimedResource = Nothing
    End Sub

    Public Sub New(instance As DatabaseSession,
                   transaction As DbTransaction,
                   kind As TransactionKind)
        MyBase.New(instance, String.Empty)

        If Not TypeOf instance Is MySqlTaskConnection Then
            Throw New NotSupportedException("")
        End If

        ' Commit and Rollback need the existing transaction, so Nothing is rejected here.
        _releaseAction = kind
        If transaction Is Nothing Then
            Throw New ArgumentNullException(NameOf(transaction))
        End If
        _claimedResource = transaction
    End Sub

    Private Function Open() As DbTransaction
        Return _
            GetSession().GetConnection().BeginTransaction()
    End Function

    Private Sub Commit()
        _claimedResource?.Commit()
        _claimedResource.DisposeAndForget()
    End Sub

    Private Sub Rollback()
        _claimedResource?.Rollback()
        _claimedResource.DisposeAndForget()
    End Sub

    Protected Overrides Function Create() As DbTransaction
        ' Only Open returns a transaction. Commit and any other kind fall through to Nothing, and
        ' every kind other than Open or Commit rolls back.
        If _releaseAction = TransactionKind.Open Then
            Return Open()
        ElseIf _releaseAction = TransactionKind.Commit Then
            Commit()
        Else
            Rollback()
        End If

        Return Nothing
    End Function

End Class

Friend NotInheritable Class ScriptExecutionOperation
    Inherits DeferredValue(Of Integer)

    ''' <summary>
    ''' Collects the outcome reported by the script's events while Execute runs.
    ''' </summary>
    Private ReadOnly _completion As New TaskCompletionSource(Of Integer)

    Public Sub New(instance As DatabaseSession,
                   script As String)
        MyBase.New(instance, script)
    End Sub

    Protected Overrides Function Create() As Integer
        Dim completionTask As Task(Of Integer) = _completion.Task
        Dim script As New MySqlScript(DirectCast(GetSession().GetConnection(), MySqlConnection), GetKey())
        AddHandler script.ScriptCompleted, AddressOf OnScriptCompleted
        AddHandler script.Error, AddressOf OnScriptError

        ' Execute returns the count of statements run. The error and completed handlers set the
        ' completion source during this call.
        Dim count As Integer = script.Execute()
        If completionTask.IsFaulted Then
            ' Reading Result on a faulted task throws, so a script error is raised from here
            ' wrapped in an AggregateException.
            Return completionTask.Result
        End If

        Return count
    End Function

    Private Sub OnScriptError(sender As Object, e As MySqlScriptErrorEventArgs)
        _completion.SetException(e.Exception)
    End Sub

    Private Sub OnScriptCompleted(sender As Object, e As EventArgs)
        ' TrySetResult does nothing if the error handler has already faulted the task.
        _completion.TrySetResult(-1)
    End Sub

End Class
