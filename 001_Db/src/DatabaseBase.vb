' Base class for database drivers. Each public data operation wraps its work in a command object
' (an insert, a stored-procedure runner or a table command) built around this driver, and sends it
' through ExecuteOperation. ExecuteOperation hands the command's factory to the derived class's
' RunAsync and returns its result synchronously. The insert and table commands also receive
' whatever GetTransaction returns. Derived drivers supply the connection, how it opens and how
' work runs. Touch opens the connection and records the UTC time that GetLastActivity reports.
Imports System.Data.Common
Imports WelsaLio.Db
Imports WelsaLio.Logging

Friend MustInherit Class DatabaseDriver
    Implements IDisposable

    Private ReadOnly _logger As ILogger

    Private ReadOnly _provider As IDbProvider
    Private _disposed As Boolean

    Protected Sub New(provider As IDbProvider, log As ILogger)
        _provider = provider
        _logger = log
    End Sub

    ''' <summary>
    ''' Holds Date's default (MinValue) until Touch succeeds for the first time.
    ''' </summary>
    Private _lastActivity As Date

    ''' <summary>
    ''' The command's factory goes to RunAsync with CancellationToken.None, so the work cannot be
    ''' cancelled from here. The value the factory produces comes back as T.
    ''' </summary>
    Friend Function ExecuteOperation(Of T)(command As DeferredValue(Of T)) As T
        Return WelsaLio.Threading.ThreadHelper.RunTaskSynchronously(Of Func(Of T), System.Threading.CancellationToken, T)(AddressOf RunAsync, command.GetFactory(), System.Threading.CancellationToken.None)
    End Function

    Protected MustOverride Function RunAsync(Of T)(work As Func(Of T), token As System.Threading.CancellationToken) As Task(Of T)

    Friend MustOverride Function GetConnection() As DbConnection
    Friend MustOverride Sub OpenConnection()

    Public Sub Touch()
        ' The connection is opened before the time is stamped, so if opening throws, the previous
        ' activity time is kept.
        OpenConnection()
        SetLastActivity(Date.UtcNow)
    End Sub

    Public Function ExecuteWithOutput(sql As String, ByRef lastId As Long) As Integer
        Dim command As New InsertCommand(Me, sql, GetTransaction)
        Dim result As Integer = ExecuteOperation(command)
        ' The id is read only after the insert has run; before that the command has no value to
        ' give.
        lastId = command.GetLastInsertedId

        Return result
    End Function

    Public Sub ExecuteProcedure(procedureName As String, parameters As List(Of S_StoredProcedure))
        Dim runner As New StoredProcedureRunner(Me, procedureName, parameters)

        ExecuteOperation(runner)
    End Sub

    ''' <summary>
    ''' Unless a derived driver overrides this, every Begin, Commit or RollBack request throws.
    ''' </summary>
    Public Overridable Sub ControlTransaction(action As EnumTransaction)
        Throw New NotSupportedException(ErrorMessages.GetText(1033735131))
    End Sub

    Public Overridable Function GetTransaction() As DbTransaction
        ' Nothing makes the insert and table commands run outside any transaction.
        Return Nothing
    End Function

    Public Function LoadTable(sql As String) As QueryResult
        Dim command As New TableCommand(Me, sql, GetTransaction)
        ExecuteOperation(command)
        ' The command builds a new QueryResult while it executes, so the table is fetched from the
        ' command afterwards.
        Return command.GetTable()
    End Function

    Public Sub FillTable(table As QueryResult)
        ' The count is discarded, and a fill always yields 0.
        ExecuteOperation(New TableCommand(Me, table, TableCommand.TableAction.Fill, GetTransaction))
    End Sub

    Public Function UpdateTable(table As QueryResult) As Integer
        Return ExecuteOperation(New TableCommand(Me, table, TableCommand.TableAction.Update, GetTransaction))
    End Function

    Public Function GetLastActivity() As Date
        Return _lastActivity
    End Function

    Private Sub SetLastActivity(value As Date)
        _lastActivity = value
    End Sub

    Public ReadOnly Property Logger As ILogger
        Get
            Return _logger
        End Get
    End Property

    Public ReadOnly Property Connection As S_Connection
        Get
            Return _provider.Connection
        End Get
    End Property

    Public Function GetProvider() As IDbProvider
        Return _provider
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)

        ' Only the first call changes state and releases the connection; later calls do nothing.
        If _disposed = False Then
            _disposed = True
            ' The connection is released only when called through Dispose(); GetConnection
            ' returning Nothing is tolerated.
            If disposing Then GetConnection()?.Dispose()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


End Class
