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
    End Enum

End Namespace
