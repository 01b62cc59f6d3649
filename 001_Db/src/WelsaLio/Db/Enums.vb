Namespace WelsaLio.Db

    Public Enum EnumFieldToSql
        Name
        Value
        NameAndValue
    End Enum

    ''' <summary>
    ''' Actions for ControlTransaction; the base class rejects every one of them.
    ''' </summary>
    Public Enum EnumTransaction
        Begin
        Commit
        RollBack
        ' The same actions under the names CDriverSqlite uses.
        TRANSACTION_START = Begin
        TRANSACTION_COMMIT = Commit
        TRANSACTION_ROLLBACK = RollBack
    End Enum

End Namespace
