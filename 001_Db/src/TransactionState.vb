' Holds one transaction's activity flag, label, start time, database kind and MySQL transaction
' object.
Imports WelsaLio.Db

Friend Structure TransactionState
    Public IsActive As Boolean
    Public Label As String
    Public StartedAt As Date
    Public Kind As EnumType
    Public Transaction As MySql.Data.MySqlClient.MySqlTransaction
End Structure
