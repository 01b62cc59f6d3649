' Field data types used for parameters, with alias names mapped onto the same values.
Namespace WelsaLio.Db
Public Enum EnumVarType
    ''' <summary>
    ''' Base members run from 0 to 10 in order, and every alias reuses one of them; for example,
    ''' vtInt32 equals Integer, which is 1.
    ''' </summary>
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
    ' The same types under the names the drivers use.
    Int16 = TinyInteger
    Int32 = [Integer]
    Int64 = BigInteger
    Blob = VarBinary
    vtInt16 = TinyInteger
    vtInt32 = [Integer]
    vtInt64 = BigInteger
    vtBinary = Binary
    vtDouble = [Double]
    vtBlob = VarBinary
    vtDateTime = [DateTime]
    vtDecimal = [Decimal]
    vtDate = [Date]
    vtString = [String]
    vtTime = TimeStamp
End Enum
End Namespace
