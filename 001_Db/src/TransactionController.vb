' Begins, commits or rolls back a MySQL transaction as a deferred value, choosing the step from
' the mode fixed at construction. The one-argument constructor selects Begin, and Create then
' returns a new transaction from the session connection. The other constructor takes an existing
' transaction with Commit or Rollback, and Create finishes that transaction, disposes it and
' returns Nothing.
Imports System.Data.Common
Imports WelsaLio.Extensions

Partial Friend NotInheritable Class TransactionController

    Inherits DeferredValue(Of DbTransaction)

    Friend Enum TransactionMode
        Begin
        Commit
        Rollback
    End Enum

    Private ReadOnly action As TransactionMode
    Private ReadOnly transaction As DbTransaction

    Public Sub New(ByVal database As DatabaseDriver)
        MyBase.New(database, String.Empty)

        ' Both constructors reject any driver that is not a MySqlDatabase.
        If TypeOf database IsNot MySqlDatabase _
            Then Throw New NotSupportedException(ErrorMessages.GetMessage(1033733949))

        action = TransactionMode.Begin
        transaction = Nothing
    End Sub

    Public Sub New(ByVal database As DatabaseDriver,
                   ByVal transaction As DbTransaction,
                   ByVal action As TransactionMode)
        MyBase.New(database, String.Empty)

        If TypeOf database IsNot MySqlDatabase _
        Then Throw New NotSupportedException(ErrorMessages.GetMessage(1033733949))

        Me.action = action
        ' The mode is stored first, but a Nothing transaction still makes construction fail.
        If transaction Is Nothing Then Throw New ArgumentNullException(ErrorMessages.GetMessage(1033733361))
        Me.transaction = transaction
    End Sub

    Private Function BeginTransaction() As DbTransaction
        Return GetSession() _
            .GetConnection() _
            .BeginTransaction()
    End Function

    Private Sub CommitTransaction()
        transaction?.Commit()
        transaction.DisposeAndForget()
    End Sub

    Private Sub RollbackTransaction()
        transaction?.Rollback()
        transaction.DisposeAndForget()
    End Sub

    Protected Overrides Function Create() As DbTransaction
        Select Case action
            Case TransactionMode.Begin
                Return BeginTransaction()
            Case TransactionMode.Commit
                CommitTransaction()
            ' Every mode other than Begin or Commit ends in a rollback.
            Case Else
                RollbackTransaction()
        End Select
        Return Nothing
    End Function

End Class
