' Runs one non-query SQL statement as a deferred integer value and keeps the auto-increment id
' MySQL reports. Create executes the text from GetKey on the session's connection, inside the
' transaction given at construction, and returns the affected-row count. GetLastInsertedId then
' returns the stored id.
Imports System.Data.Common

Friend NotInheritable Class InsertCommand
    Inherits DeferredValue(Of Integer)

    Private ReadOnly _transaction As DbTransaction
    Private _lastInsertedId As Long

    Public Sub New(session As DatabaseSession, sql As String, transaction As DbTransaction)
        MyBase.New(session, sql)
        _transaction = transaction
    End Sub

    Protected Overrides Function Create() As Integer
        Using command = GetSession().GetProvider().CreateCommand(GetKey(), GetSession().GetConnection(), _transaction)
            command.CommandTimeout = 0 '不限。
            Create = command.ExecuteNonQuery
            '以下用于获取自增值
            Dim mySqlCommand = TryCast(command, MySql.Data.MySqlClient.MySqlCommand)
            ' Only a MySqlCommand exposes LastInsertedId; with any other provider, or before
            ' Create runs, the stored id stays at its default of 0.
            If mySqlCommand IsNot Nothing Then
                SetLastInsertedId(mySqlCommand.LastInsertedId)
            End If
        End Using

    End Function
    Public Function GetLastInsertedId() As Long
        Return _lastInsertedId
    End Function
    Private Sub SetLastInsertedId(id As Long)
        _lastInsertedId = id
    End Sub
End Class
