' Implements the database-definition interface over one session object and a list of query
' results, where each list position is a table slot. Commands, queries, refreshes, stored
' procedures and transactions run through TryInvoke. It turns any exception into a False result
' and keeps the exception in _Exception instead of throwing. Table members read their slot through
' GetResult, so an index that was never opened or is out of range gives Nothing or 0. Members that
' would expose a raw ADO.NET connection, command or command builder throw NotSupportedException.
' After _DB_Close the session is Nothing, and the members that check it return 0, False or
' Nothing.
Imports WelsaLio.Db, WelsaLio.Enums, WelsaLio._Date, WelsaLio._Error, System.Data.Common


#Enable Warning BC42105, BC42106, BC42353, BC42355
Partial Friend MustInherit Class DatabaseBase

	''' <summary>連接狀態常量名確實對照表。</summary>
	Private _stateNames As New EnumNamesCache(Of ConnectionState)

#Region "實現接口"


#Region "接口 IDatabaseDefinition"

	''' <summary>日期轉換為數據庫值。</summary>
	Public MustOverride Function _Conv_DateTimeToObject(value As DateTime) As Object _
		Implements IDatabaseDefinition._Conv_DateTimeToObject

	''' <summary>條件表達式轉換為字符串。</summary>
	Public MustOverride Function _Conv_IfToStr(condition As String, truePart As String, falsePart As String) As String _
		Implements IDatabaseDefinition._Conv_IfToStr

	''' <summary>獲取表格的字段列表。</summary>
	Public MustOverride Function _TBL_FieldList(tableName As String) As S_DBField() _
		Implements IDatabaseDefinition._TBL_FieldList


	''' <summary>數據庫打開後經過的毫秒數。</summary>
	Public ReadOnly Property _DB_ElapsedMilliseconds As Long Implements IDatabaseDefinition._DB_ElapsedMilliseconds
		Get
			' With no session this returns 0. Otherwise the session's open time goes to
			' _ElapsedMilliseconds.
			Dim session As DatabaseSession = GetSession()
			If session Is Nothing Then
				Return 0
			End If
			Return _ElapsedMilliseconds(session.GetOpenTime())
		End Get
	End Property

	''' <summary>表格的數據適配器。</summary>
	Public Property _TBL_Adapter(index As Integer) As DbDataAdapter Implements IDatabaseDefinition._TBL_Adapter
		Get
			' Each read wraps the stored result in a new QueryResultAdapter, so two reads of the
			' same slot give two adapter objects over one result.
			Dim result As QueryResult = GetResult(index)
			If result Is Nothing Then
				Return Nothing
			End If
			Return New QueryResultAdapter(result)
		End Get
		Set(value As DbDataAdapter)
			' Slots are filled only by _TBL_Open, so assigning an adapter is rejected.
			Throw New NotSupportedException()
		End Set
	End Property

	''' <summary>表格的數據集。</summary>
	Public Property _TBL_DataSet(index As Integer) As DataSet Implements IDatabaseDefinition._TBL_DataSet
		Get
			' An empty, closed or out-of-range slot gives Nothing, not an empty DataSet.
			Dim result As QueryResult = GetResult(index)
			If result Is Nothing Then
				Return Nothing
			End If
			Return result.GetDataSet()
		End Get
		Set(value As DataSet)
			Throw New NotSupportedException()
		End Set
	End Property

	''' <summary>獲取數據表通過 ADO.NET 獲取數據經過的毫秒數。</summary>
	Public ReadOnly Property _TBL_ElapsedMilliseconds(index As Integer) As Long Implements IDatabaseDefinition._TBL_ElapsedMilliseconds
		Get
			' Time is measured from the result's start time. A missing slot reports 0.
			Dim result As QueryResult = GetResult(index)
			If result IsNot Nothing Then
				result.GetStartTime()
				Return _ElapsedMilliseconds(result.GetStartTime())
			End If
			Return 0
		End Get
	End Property


	''' <summary>關閉數據庫。</summary>
	Public Sub _DB_Close() Implements IDatabaseDefinition._DB_Close

		' Clearing the field after release makes GetSession return Nothing, which is how
		' _DB_IsOpen and the query members tell that the database is closed.
		ReleaseSession(_session)
		_session = Nothing

	End Sub  '  _DB_Close

	''' <summary>執行語句。</summary>
	Public Function _DB_CommandExecute(sql As String, ByRef elapsedMilliseconds As Long) As Long _
		Implements IDatabaseDefinition._DB_CommandExecute

		' When closed, this returns 0 and does not assign elapsedMilliseconds, so the caller's
		' value stays as passed.
		Dim session As DatabaseSession = GetSession()
		If session Is Nothing Then
			Return 0
		End If

		Dim result As Tuple(Of Integer, Long) = Nothing
		' TryInvoke returns one value, so the lambda packs Execute's count and its elapsed time
		' into a tuple. If Execute returns 3 and sets elapsed to 12, the method returns 3 and
		' elapsedMilliseconds becomes 12.
		If TryInvoke(Function(current As DatabaseSession, text As String)
						 Dim elapsed As Long
						 Return New Tuple(Of Integer, Long)(current.Execute(text, elapsed), elapsed)
					 End Function, session, sql, result) Then
			elapsedMilliseconds = result.Item2
			Return result.Item1
		End If

		' On an exception both outputs are 0, so the return value alone cannot tell a failure from
		' a command that reported 0. Check _Exception.
		elapsedMilliseconds = 0
		Return 0

	End Function  '  _DB_CommandExecute

	''' <summary>打開語句。</summary>
	Public Function _DB_CommandOpen(sql As String) As DbCommand Implements IDatabaseDefinition._DB_CommandOpen

		' The session owns its commands, so none are handed out.
		Throw New NotSupportedException()

	End Function  '  _DB_CommandOpen

	''' <summary>設置數據庫連接。</summary>
	Public Sub _DB_Connection(connection As S_Connection) Implements IDatabaseDefinition._DB_Connection

		' The connection comes only from the provider given to the constructor and cannot be
		' replaced.
		Throw New NotSupportedException(ResourceStrings.GetString(-1118828535))

	End Sub  '  _DB_Connection

	''' <summary>獲取數據庫連接。</summary>
	Public Function _DB_Connection() As DbConnection Implements IDatabaseDefinition._DB_Connection

		Throw New NotSupportedException(ResourceStrings.GetString(-1118828474))

	End Function  '  _DB_Connection

	''' <summary>數據庫是否打開。</summary>
	Public Function _DB_IsOpen() As Boolean Implements IDatabaseDefinition._DB_IsOpen

		' Open here means a session object exists, not that its connection was opened. A fresh
		' instance reports True before _DB_Open is called.
		Return GetSession() IsNot Nothing

	End Function  '  _DB_IsOpen

	''' <summary>打開數據庫。</summary>
	Public Function _DB_Open() As Boolean Implements IDatabaseDefinition._DB_Open

		' A failure is logged, stored in _Exception and returned as False instead of being thrown.
		Try
			Logger?.Info(ResourceStrings.GetString(-1118828424))
			_session.Open()
			Return True
		Catch ex As Exception
			_Exception = ex
			Logger?.Error(ex, ResourceStrings.GetString(-1118828375))
			Return False
		End Try

	End Function  '  _DB_Open

	''' <summary>連接狀態變化。</summary>
	Private Sub OnConnectionStateChange(sender As Object, e As StateChangeEventArgs)

		' _stateNames turns both ConnectionState values into names, so the log line shows the old
		' state and then the new state.
		Logger?.Info(ResourceStrings.GetString(-1118828368) & _stateNames(e.OriginalState) & ResourceStrings.GetString(-1118828310) & _stateNames(e.CurrentState))

	End Sub  '  OnConnectionStateChange

	''' <summary>執行腳本。</summary>
	Public Overridable Function _DB_ScriptExecute(sql As String) As Long Implements IDatabaseDefinition._DB_ScriptExecute

		' A script takes the same path as a single command, and its elapsed time is dropped.
		Dim elapsed As Long = 0
		Return _DB_CommandExecute(sql, elapsed)

	End Function  '  _DB_ScriptExecute

	''' <summary>執行存儲過程。</summary>
	Public Function _DB_StoredProcedureExecute(sql As String, ByRef procedures As List(Of S_StoredProcedure)) As Boolean _
		Implements IDatabaseDefinition._DB_StoredProcedureExecute

		Dim result As Integer
		' The Integer from ExecuteStoredProcedure only fits the Func shape and is dropped. True
		' means the session call raised no exception.
		Return TryInvoke(New Func(Of String, List(Of S_StoredProcedure), Integer)(AddressOf ExecuteStoredProcedure), sql, procedures, result)

	End Function  '  _DB_StoredProcedureExecute

	''' <summary>事務處理。</summary>
	Public Function _DB_Transaction(transaction As EnumTransaction) As Boolean Implements IDatabaseDefinition._DB_Transaction

		Dim result As Integer
		' As with stored procedures, only the absence of an exception decides the Boolean.
		Return TryInvoke(New Func(Of EnumTransaction, Integer)(AddressOf ExecuteTransaction), transaction, result)

	End Function  '  _DB_Transaction

	''' <summary>釋放。</summary>
	Public Sub _Dispose() Implements IDatabaseDefinition._Dispose

		_DB_Close()

	End Sub  '  _Dispose

	''' <summary>關閉表格。</summary>
	Public Sub _TBL_Close(index As Integer) Implements IDatabaseDefinition._TBL_Close

		' The slot is set to Nothing rather than removed, so the indexes of later tables stay
		' valid. Out-of-range indexes are ignored.
		SyncLock _results
			If index >= 0 AndAlso index < _results.Count Then
				_results(index) = Nothing
			End If
		End SyncLock

	End Sub  '  _TBL_Close

	''' <summary>打開語句生成器。</summary>
	Public Function _TBL_CommandBuilderOpen(index As Integer, refresh As Boolean) As DbCommandBuilder _
		Implements IDatabaseDefinition._TBL_CommandBuilderOpen

		Throw New NotSupportedException(ResourceStrings.GetString(-1118828289))

	End Function  '  _TBL_CommandBuilderOpen

	''' <summary>打開表格。</summary>
	Public Function _TBL_Open(index As Integer, sql As String) As Boolean Implements IDatabaseDefinition._TBL_Open

		Dim session As DatabaseSession = GetSession()
		If session Is Nothing Then
			Return False
		End If

		Dim result As QueryResult = Nothing
		' If the query fails, the slot keeps its earlier result and the exception is left in
		' _Exception.
		If Not TryInvoke(Function(current As DatabaseSession, text As String) current.Query(text), session, sql, result) Then
			Return False
		End If

		SyncLock _results
			' The list is padded with Nothing up to the index. Opening index 3 on an empty list
			' adds four entries and then fills slot 3, leaving slots 0–2 empty. The index must not
			' be negative, because the loop does not run and the indexer then raises outside
			' TryInvoke.
			While index >= _results.Count
				_results.Add(Nothing)
			End While
			_results(index) = result
		End SyncLock

		Return True

	End Function  '  _TBL_Open

	''' <summary>刷新表格。</summary>
	Public Function _TBL_Refresh(index As Integer) As Boolean Implements IDatabaseDefinition._TBL_Refresh

		' Start and end events are always raised as a pair, even when the slot is empty or the
		' refresh fails.
		RaiseEvent _evRefreshStart(index)

		Dim success As Boolean = False
		Dim result As QueryResult = GetResult(index)
		If result IsNot Nothing Then
			Dim refreshResult As Integer
			' Refresh returns nothing, so the lambda returns 0 to fit the one-argument TryInvoke.
			success = TryInvoke(Function(item As QueryResult)
									item.Refresh()
									Return 0
								End Function, result, refreshResult)
		End If

		RaiseEvent _evRefreshEnd(index)
		Return success

	End Function  '  _TBL_Refresh


	''' <summary>調用存儲過程。</summary>
	Private Function ExecuteStoredProcedure _
		(sql As String, procedures As List(Of S_StoredProcedure)) _
		As Integer

		' Reached only through TryInvoke, so exceptions from the session become a False return.
		_session.ExecuteStoredProcedure(sql, procedures)
		Return 0

	End Function  '  ExecuteStoredProcedure

	''' <summary>
	''' Passes the requested EnumTransaction to the session. The 0 only satisfies the Func
	''' signature.
	''' </summary>
	Private Function ExecuteTransaction(transaction As EnumTransaction) As Integer

		_session.BeginTransaction(transaction)
		Return 0

	End Function  '  ExecuteTransaction

#End Region

#End Region


End Class  '  DatabaseBase
#Enable Warning BC42105, BC42106, BC42353, BC42355
