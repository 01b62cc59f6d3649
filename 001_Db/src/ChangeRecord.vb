''' <summary>
''' Bundles an active flag, label, timestamp, kind and MySQL transaction as one value.
''' </summary>
Friend Structure ChangeRecord
    Public IsActive As Boolean
    Public Label As String
    Public Timestamp As Date
    Public Kind As WelsaLio.Db.EnumType                            '枚举类型
    Public Transaction As MySql.Data.MySqlClient.MySqlTransaction   '事务
End Structure
