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
        ' The same actions under the names other callers use.
        TRANSACTION_START = Begin
        TRANSACTION_COMMIT = Commit
        TRANSACTION_ROLLBACK = RollBack
        _DB_Transaction_Begin = Begin
        _DB_Transaction_Commit = Commit
        _DB_Transaction_Rollback = RollBack
        BeginTransaction = Begin
        EndTransaction = Commit
        t_Begin = Begin
        t_Commit = Commit
    End Enum

End Namespace
