''' <summary>
''' The CDatabase the program creates. It registers this assembly's drivers, so that EnumType.Sql
''' and EnumType.SQLite open through CDriverSql and CDriverSqlite.
''' </summary>
Public Class WelsaLioDatabase
    Inherits CDatabase

    Shared Sub New()
        AvailableProviders.TryAdd(EnumType.Sql, GetType(CDriverSql))
        AvailableProviders.TryAdd(EnumType.SQLite, GetType(CDriverSqlite))
    End Sub

    Protected Overrides Function CreateDbInstance() As CDatabase
        Return New WelsaLioDatabase()
    End Function
End Class
