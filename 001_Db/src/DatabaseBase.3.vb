' Holds DatabaseBase's shared state: the session built from the provider, the logger, the refresh
' events and the result list. It also holds the helpers the interface members rely on. The result
' list doubles as the lock object, so every slot read and write is serialized. The TryInvoke
' overloads wrap one- and two-argument delegates, give back the result or a default, and record
' any exception in _Exception.
Imports WelsaLio.Db, WelsaLio.Extensions, WelsaLio.Logging, WelsaLio._Error, System.Reflection, System.Runtime.InteropServices, System.Threading

''' <summary>訪問 Access 數據庫的實現。</summary>
Partial Friend MustInherit Class DatabaseBase : Implements IDatabaseDefinition


	''' <summary>構造訪問 Access 數據庫的實現。</summary>
	Friend Sub New(provider As IDbProvider)

		' The session is created once per instance and kept until _DB_Close; every member reads it
		' through GetSession.
		_session = New MySqlTaskConnection(provider, Logger)

	End Sub


	''' <summary>數據庫會話。</summary>
	Private _session As DatabaseSession


	''' <summary>表格通過 ADO.NET 獲取數據開始的事件通知。</summary>
	Public Event _evRefreshStart As IDatabaseDefinition._evRefreshStartEventHandler Implements IDatabaseDefinition._evRefreshStart

	''' <summary>表格通過 ADO.NET 獲取數據結束的事件通知。</summary>
	Public Event _evRefreshEnd As IDatabaseDefinition._evRefreshEndEventHandler Implements IDatabaseDefinition._evRefreshEnd


	''' <summary>日誌記錄器。</summary>
	Public Property Logger As ILogger


	''' <summary>釋放。</summary>
	Private Sub ReleaseSession(session As DatabaseSession)

		' DisposeAndForget is applied to whatever session is passed in.
		session.DisposeAndForget()

	End Sub


	''' <summary>獲取表格。</summary>
	Private Function GetResult(index As Integer) As QueryResult

		' Reads under the same lock as _TBL_Open and _TBL_Close, and returns Nothing for negative
		' or past-the-end indexes.
		Dim result As QueryResult = Nothing

		SyncLock _results
			If index >= 0 AndAlso index < _results.Count Then
				result = _results(index)
			End If
		End SyncLock

		Return result

	End Function  '  GetResult


	''' <summary>獲取數據庫會話。</summary>
	Protected Function GetSession() As DatabaseSession

		Return _session

	End Function  '  GetSession


	''' <summary>嘗試調用，失敗時記錄異常。</summary>
	Protected Function TryInvoke(Of TParam1, TParam2, TRet) _
		(func As Func(Of TParam1, TParam2, TRet), param1 As TParam1, param2 As TParam2, <Out> ByRef result As TRet) _
		As Boolean

		' Every exception type is caught. result is reset to its default, for example 0 for
		' Integer, so the out value is defined on failure.
		Try
			result = func(param1, param2)
			Return True
		Catch ex As Exception
			_Exception = ex
			result = Nothing
			Return False
		End Try

	End Function  '  TryInvoke

	''' <summary>嘗試調用，失敗時記錄異常。</summary>
	Protected Function TryInvoke(Of TParam1, TRet) _
		(func As Func(Of TParam1, TRet), param1 As TParam1, <Out> ByRef result As TRet) _
		As Boolean

		Try
			result = func(param1)
			Return True
		Catch ex As Exception
			_Exception = ex
			result = Nothing
			Return False
		End Try

	End Function  '  TryInvoke


	''' <summary>保存了數據的數據表格。</summary>
#Disable Warning BC42301
#Disable Warning BC42301
	''' <summary>
	''' The list is also the SyncLock target. ReadOnly keeps the lock object the same for the
	''' instance's lifetime.
	''' </summary>
	Private ReadOnly _results As New List(Of QueryResult)


End Class  '  DatabaseBase
