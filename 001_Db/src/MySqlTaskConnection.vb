' Wraps one database connection in a session whose work is dispatched through a task factory.
' Multithreaded configurations get an OrderedTaskScheduler, and others get a
' CurrentThreadTaskScheduler. The connection is created up front but opened only through
' OpenConnection. BeginTransaction replaces the current transaction with the result of an
' operation executed by the base session.
Imports WelsaLio.Db
Imports WelsaLio.Extensions

Friend NotInheritable Class MySqlTaskConnection
	Inherits DatabaseSession

	Private ReadOnly _taskSdr As TaskScheduler	' 命令队列调度器
	Private ReadOnly _taskFc As TaskFactory	' 命令队列任务工厂
	Private _connection As Data.Common.DbConnection	' 当前数据连接
	Private _transaction As Data.Common.DbTransaction	' 当前事务

	Public Sub New(ByVal provider As IDbProvider)
		Me.New(provider, Nothing)
	End Sub

	Public Sub New(ByVal provider As IDbProvider, ByVal logger As WelsaLio.Logging.ILogger)
		MyBase.New(provider, logger)
		If provider.Connection.MultiThreadEnvironment Then
			_taskSdr = New WelsaLio.Tasks.OrderedTaskScheduler
		Else
			_taskSdr = New WelsaLio.Tasks.CurrentThreadTaskScheduler
		End If
		' The factory is bound to the scheduler chosen above, so every _DispatchEx call follows
		' that choice.
		_taskFc = New TaskFactory(Threading.CancellationToken.None, TaskCreationOptions.None, TaskContinuationOptions.None, _taskSdr)
		_connection = provider.CreateConnection()
	End Sub

	Protected Overrides Function _DispatchEx(Of T)(ByVal func As Func(Of T), ByVal token As Threading.CancellationToken) As Task(Of T)
		Return _taskFc.StartNew(func, token)
	End Function

	Friend Overrides Function GetConnection() As Data.Common.DbConnection
		Return _connection
	End Function

	Friend Overrides Sub OpenConnection()
		_connection.Open()
	End Sub

	Public Overrides Sub BeginTransaction(ByVal u As EnumTransaction)
		Dim old = _transaction
		Dim n As TransactionOperation.TransactionKind
		Dim d As TransactionOperation
		Select Case u
			Case EnumTransaction.None : n = TransactionOperation.TransactionKind.None
			Case EnumTransaction.Commit : n = TransactionOperation.TransactionKind.Commit
			Case Else : n = TransactionOperation.TransactionKind.Rollback	' 未知的枚举(可能mysql无此功能)，使用默认值
		End Select
		' A previous transaction is handed to the operation together with Commit or Rollback. With
		' None, DisposeAndForget is called on it and a fresh operation is built instead. Whatever
		' Execute returns becomes what GetTransaction reports.
		If old IsNot Nothing AndAlso n <> TransactionOperation.TransactionKind.None Then
			d = New TransactionOperation(Me, old, n)
		ElseIf old IsNot Nothing Then
			Call old.DisposeAndForget()
			d = New TransactionOperation(Me)
		Else
			d = New TransactionOperation(Me)
		End If
		_transaction = MyBase.Execute(Of Data.Common.DbTransaction)(d)
	End Sub

	Public Overrides Function GetTransaction() As Data.Common.DbTransaction
		Return _transaction
	End Function

End Class
