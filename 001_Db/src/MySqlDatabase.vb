' Runs database work for a MySQL connection on a task scheduler chosen at construction, and keeps
' one connection and one current transaction per instance. The constructor creates the connection
' but does not open it, so OpenConnection must run before commands use GetConnection. RunAsync
' sends every work item through the single TaskFactory. ControlTransaction replaces _transaction
' with whatever the base class's ExecuteOperation returns for a TransactionController.
Option Strict On
Option Explicit On
Imports System.Threading
Imports System.Threading.Tasks

Imports System.Data.Common

Imports System.Runtime.CompilerServices
Imports WelsaLio.Extensions
Imports WelsaLio.Db

Friend NotInheritable Class MySqlDatabase
    Inherits DatabaseDriver
    Private ReadOnly _scheduler As TaskScheduler
    Private ReadOnly _taskFactory As TaskFactory
    Private _connection As DbConnection
    Private _transaction As DbTransaction

    Public Sub New(ByVal provider As IDbProvider)
        MyClass.New(provider, Nothing)
    End Sub

    Public Sub New(ByVal provider As IDbProvider,
                   ByVal logger As WelsaLio.Logging.ILogger)
        MyBase.New(provider, logger)

        ' The scheduler depends only on the provider's MultiThreadEnvironment flag and stays fixed
        ' for the life of the instance.
        _scheduler = If(
            (provider.Connection.MultiThreadEnvironment _
             ), CType(New WelsaLio.Tasks.OrderedTaskScheduler(), TaskScheduler),
            CType(New WelsaLio.Tasks.CurrentThreadTaskScheduler(), TaskScheduler))

        _taskFactory = New TaskFactory(
            CancellationToken.None, TaskCreationOptions.None, TaskContinuationOptions.None, _scheduler)

        _connection = provider.CreateConnection()
    End Sub

    Protected Overrides Function RunAsync(Of T)(
        ByVal work As Func(Of T),
        ByVal cancellationToken As CancellationToken) As Task(Of T)

        Return _taskFactory.StartNew(work, cancellationToken)
    End Function

    Friend Overrides Function GetConnection() As DbConnection
        Return _connection
    End Function

    Friend Overrides Sub OpenConnection()
        _connection.Open()
    End Sub

    Public Overrides Sub ControlTransaction(ByVal transactionAction As EnumTransaction)
        Dim oTr As DbTransaction = _transaction

        ' Only Begin and Commit are matched; every other EnumTransaction value is treated as
        ' Rollback.
        Dim oTrMode As TransactionController.TransactionMode =
                If(transactionAction = EnumTransaction.Begin,
                   TransactionController.TransactionMode.Begin,
                   If(transactionAction = EnumTransaction.Commit,
                      TransactionController.TransactionMode.Commit,
                      TransactionController.TransactionMode.Rollback))

        Dim oScope As TransactionController

        If (oTr IsNot Nothing AndAlso oTrMode <> TransactionController.TransactionMode.Begin) Then  'Having a Transaction started
            oScope = New TransactionController(Me, oTr, oTrMode)
        Else
            ' This branch runs for Begin, and also for Commit or Rollback when there is no current
            ' transaction; any existing transaction is disposed before a new controller is built
            ' from this driver alone.
            If (oTr IsNot Nothing) Then oTr.DisposeAndForget()
            oScope = New TransactionController(Me)
        End If

        _transaction = MyBase.ExecuteOperation(oScope)
    End Sub

    Public Overrides Function GetTransaction() As DbTransaction
        Return _transaction
    End Function
End Class
