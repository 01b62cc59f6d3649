' Carries one query's SQL, its DataSet, the driver that runs it, a SynchronizationContext and the
' UTC time it was created. Run and RunCount pass the object back to the driver's FillTable or
' UpdateTable, which read the SQL and DataSet from it. Only MySqlDatabase is handled, and any
' other driver raises NotImplementedException.
Imports System.Data
Imports System.Threading

Friend NotInheritable Class QueryResult

    Private ReadOnly _driver As DatabaseDriver
    Private ReadOnly _dataSet As DataSet
    Private ReadOnly _syncContext As SynchronizationContext
    Private ReadOnly _createdUtc As DateTime
    Private ReadOnly _sql As String

    Public Sub New(ByVal sql As String, ByVal dataSet As DataSet,
                   ByVal driver As DatabaseDriver, ByVal syncContext As SynchronizationContext)
        _sql = sql
        _dataSet = dataSet
        _driver = driver
        _syncContext = syncContext
        ' The time is taken once here, so it records when the object was built, not when Run
        ' executes.
        _createdUtc = System.DateTime.UtcNow
    End Sub

    Public Sub Run()
        If (TypeOf _driver Is MySqlDatabase) Then
            CType(_driver, MySqlDatabase).FillTable(Me)
            Return
        End If

        Throw New NotImplementedException()
    End Sub

    Public Function RunCount() As Integer
        If (TypeOf _driver Is MySqlDatabase) Then
            Return CType(_driver, MySqlDatabase).UpdateTable(Me)
        End If
        Throw New NotImplementedException()
    End Function

    Public Function GetDataSet() As DataSet
        Return _dataSet
    End Function

    Public ReadOnly Property SyncContext As SynchronizationContext
        Get
            Return _syncContext
        End Get
    End Property

    Public Function GetCreatedUtc() As DateTime
        Return _createdUtc
    End Function

    Public Function GetSql() As String
        Return _sql
    End Function
End Class
