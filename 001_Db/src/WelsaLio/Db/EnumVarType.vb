Namespace WelsaLio.Db
''' <summary>
''' Eleven members; OleDbProvider's type table lists its OLE DB types in this order.
''' </summary>
Public Enum EnumVarType
    TinyInteger
    [Integer]
    BigInteger
    Binary
    [Double]
    VarBinary
    [DateTime]
    [Decimal]
    [Date]
    [String]
    TimeStamp
End Enum
End Namespace
