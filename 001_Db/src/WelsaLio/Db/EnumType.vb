' Names the database back ends: MySql, Sql, Text and SQLite.
Namespace WelsaLio.Db
Public Enum EnumType
    MySql
    Sql
    [Text]
    SQLite
End Enum
End Namespace
