Imports System.Threading
Imports WelsaLio.Extensions
Imports WelsaLio.PerformanceCounters

''' <summary>
'''   Performance counters
''' </summary>
Friend NotInheritable Class DbCounters
    Inherits BaseWelsaLioPerformanceCounters

    ''' <summary>
    ''' All instances share _categoryState, which starts at -1.
    ''' </summary>
    Public Sub New()
        MyBase.New(DatabaseCategoryName, _categoryState)
    End Sub

    ''' <summary>
    ''' Failures are swallowed so a counter problem never reaches the query path. Time is added in
    ''' ticks: 1.5 ms adds 15,000.
    ''' </summary>
    Public Sub RecordElapsed(timeSpent As TimeSpan,
                             callerContext As SynchronizationContext)
        Try
            GetTotalTimeSpent() _
                ?.IncrementBy(timeSpent.Ticks)

            ' This counter's name is the time counter's name plus CounterBaseSuffix, so update
            ' both together or their pairing breaks.
            GetTotalNbQuery() _
                ?.Increment()

            ' Counted only when the caller had captured a SynchronizationContext. Operations built
            ' without one never reach these counters.
            If callerContext IsNot Nothing Then
                ' Only count queries sent to the main thread
                GetMainThreadTotalTimeSpent() _
                    ?.IncrementBy(timeSpent.Ticks)

                GetMainThreadQueriesPerSecondCounter() _
                    ?.Increment()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' True increments and false decrements. Every open needs exactly one matching close, or the
    ''' count drifts.
    ''' </summary>
    Public Sub AdjustActive(isEntree As Boolean)
        Try
            If GetActiveTransactions() Is Nothing Then
                Return
            End If

            If isEntree Then
                GetActiveTransactions() _
                    ?.Increment()
            Else
                GetActiveTransactions() _
                    ?.Decrement()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets the count to zero no matter how many transactions are still open.
    ''' </summary>
    Public Sub ResetActive()
        Try
            If GetActiveTransactions() Is Nothing Then
                Return
            End If

            GetActiveTransactions().RawValue = 0
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Fields can be Nothing when counter creation failed, hence the null checks.
    ''' </summary>
    Public Overrides Sub Dispose()
        GetActiveTransactions() _
            ?.DisposeAndForget()

        GetTotalTimeSpent() _
            ?.DisposeAndForget()

        GetTotalNbQuery() _
            ?.DisposeAndForget()

        GetMainThreadTotalTimeSpent() _
            ?.DisposeAndForget()

        GetMainThreadQueriesPerSecondCounter() _
            ?.DisposeAndForget()
    End Sub

    ''' <summary>
    '''   Get the total number of transactions opened at the moment.
    ''' </summary>
    Private Function GetActiveTransactions() As PerformanceCounter
        Return _countActiveTransactions
    End Function

    ''' <summary>
    '''   Get the total time queries are taking.
    ''' </summary>
    Private Function GetTotalTimeSpent() As PerformanceCounter
        Return _countTotalTimeSpent
    End Function

    ''' <summary>
    '''   Get how many queries we run.
    ''' </summary>
    Private Function GetTotalNbQuery() As PerformanceCounter
        Return _countTotalNbQuery
    End Function

    ''' <summary>
    '''   Get the total time queries picked up by the main thread
    '''   are taking.
    '''   The main thread is usually tied to the UI.
    ''' </summary>
    Private Function GetMainThreadTotalTimeSpent() As PerformanceCounter
        Return _countMainThreadTotalTimeSpent
    End Function

    ''' <summary>
    '''   Get how many queries we run, picked up from
    '''   the main thread.
    '''   The main thread is usually tied to the UI.
    ''' </summary>
    Private Function GetMainThreadQueriesPerSecondCounter() As PerformanceCounter
        Return _countMainThreadTotalNbQuery
    End Function

    ''' <summary>
    ''' Shared by every instance. It is handed to the base constructor.
    ''' </summary>
    Private Shared _categoryState As Long = -1

    ''' <summary>
    ''' Every use of these fields is null-conditional, so each may be Nothing.
    ''' </summary>
    Private ReadOnly _
        _countActiveTransactions As _
            PerformanceCounter =
                TryCreatePerformanceCounter(Counter_ActiveTransactions)

    Private ReadOnly _
        _countTotalTimeSpent As _
            PerformanceCounter =
                TryCreatePerformanceCounter(Counter_TotalQuery)

    Private ReadOnly _
        _countTotalNbQuery As _
            PerformanceCounter =
                TryCreatePerformanceCounter(Counter_TotalQuery &
                                            CounterBaseSuffix)

    Private ReadOnly _
        _countMainThreadTotalTimeSpent As _
            PerformanceCounter =
                TryCreatePerformanceCounter(Counter_MainThreadQueryTime)

    Private ReadOnly _
        _countMainThreadTotalNbQuery As _
            PerformanceCounter =
                TryCreatePerformanceCounter(Counter_MainThreadQueryTime &
                                            CounterBaseSuffix)

    ' Category and counter names. A counter's base counter is named after it plus CounterBaseSuffix.
    Private Const DatabaseCategoryName As String = "WelsaLio.Db"
    Private Const Counter_ActiveTransactions As String = "Active transactions"
    Private Const Counter_TotalQuery As String = "Query time"
    Private Const Counter_MainThreadQueryTime As String = "Main thread query time"
    Private Const CounterBaseSuffix As String = "Base"
End Class
