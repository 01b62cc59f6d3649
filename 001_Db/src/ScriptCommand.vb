' Runs the key's text as a MySQL script on the session's connection and returns the number of
' statements executed, turning a reported script error into an exception.
Imports MySql.Data.MySqlClient

Friend NotInheritable Class ScriptCommand
    Inherits DeferredValue(Of Integer)

    Private ReadOnly _completion As New TaskCompletionSource(Of Integer)()

    Public Sub New(ByVal driver As DatabaseDriver, ByVal sql As String)
        MyBase.New(driver, sql)
    End Sub

    Protected Overrides Function Create() As Integer
        Dim completionTask As Task(Of Integer) = _completion.Task
        Dim script As New MySqlScript(DirectCast(GetSession().GetConnection(), MySqlConnection), GetKey())
        AddHandler script.ScriptCompleted, AddressOf OnScriptCompleted
        AddHandler script.Error, AddressOf OnScriptError
        Dim count As Integer = script.Execute()
        ' If OnScriptError has faulted the completion source, reading its Result throws an
        ' AggregateException wrapping that error; the -1 set by OnScriptCompleted is never
        ' returned.
        If completionTask.IsFaulted Then
            Return completionTask.Result
        End If
        Return count
    End Function

    Private Sub OnScriptError(ByVal sender As Object, ByVal e As MySqlScriptErrorEventArgs)
        _completion.SetException(e.Exception)
    End Sub

    Private Sub OnScriptCompleted(ByVal sender As Object, ByVal e As EventArgs)
        _completion.TrySetResult(-1)
    End Sub
End Class
