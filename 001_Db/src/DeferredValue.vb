' Base for values built on demand. A subclass supplies Create, and GetFactory hands out a delegate
' to CreateValue, which records any failure in _Exception and rethrows. The driver and key given
' to the constructor are stored for consumers. Dispose only sets a one-time flag.
Imports WelsaLio._Error

Friend MustInherit Class DeferredValue(Of T) : Implements IDisposable

	Private _disposed As Boolean

	Protected MustOverride Function Create() As T


	''' <summary>創建值的委托。</summary>
	Private ReadOnly _factory As Func(Of T)

	Private ReadOnly _session As DatabaseDriver

	Private ReadOnly _key As String


	Public Sub New(session As DatabaseDriver, key As String)

		' The delegate is built once, so every GetFactory call returns the same instance.
		_factory = New Func(Of T)(AddressOf CreateValue)
		_session = session
		_key = key

	End Sub  '  New


	Private Function CreateValue() As T

		Try
			Return Create()
		Catch ex As Exception
			_Exception = ex
			' A bare Throw keeps the original stack trace.
			Throw
		End Try

	End Function  '  CreateValue


	Public Function GetFactory() As Func(Of T)
		Return _factory
	End Function

	Public Function GetSession() As DatabaseDriver
		Return _session
	End Function

	Public Function GetKey() As String
		Return _key
	End Function


	Protected Overridable Sub Release(disposing As Boolean)

		If _disposed Then
		Else
			_disposed = True

		End If

	End Sub  '  Release


	Public Sub Dispose() Implements IDisposable.Dispose

		Release(True)
		GC.SuppressFinalize(Me)

	End Sub  '  Dispose


End Class
