' Runs a non-query command as a deferred value whose result is the affected row count, and keeps
' the generated id when the provider's command is a MySqlCommand. Create builds the command from
' the session's provider and connection within the stored transaction, and GetLastInsertedId reads
' the id afterwards.
Imports System.Data.Common
Imports MySql.Data.MySqlClient

Friend NotInheritable Class InsertCommand

    Inherits DeferredValue(Of Integer)

    Private ReadOnly transaction As DbTransaction

    Public Sub New(ByVal database As DatabaseDriver,
                   ByVal commandText As String,
                   ByVal transaction As DbTransaction)
        MyBase.New(database, commandText)
        Me.transaction = transaction
    End Sub

    Protected Overrides Function Create() As Integer
        Using command = GetSession() _
            .GetProvider() _
            .CreateCommand(GetKey(), GetSession().GetConnection(), transaction)

            ' A timeout of 0 lets the command run with no time limit.
            command.CommandTimeout = 0
            Dim affected = command.ExecuteNonQuery()

            Dim mySqlCommand = TryCast(command, MySqlCommand)
            ' With any other provider the id keeps its default of 0.
            If mySqlCommand IsNot Nothing Then SetLastInsertedId(mySqlCommand.LastInsertedId)

            Return affected
        End Using
    End Function

    Public Function GetLastInsertedId() As Long
        Return lastInsertedId
    End Function

    Private lastInsertedId As Long

    Private Sub SetLastInsertedId(ByVal value As Long)
        lastInsertedId = value
    End Sub

End Class
