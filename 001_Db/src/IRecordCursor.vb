''' <summary>
''' Untyped cursor contract: a Boolean Read, an Object GetValue, and Close.
''' </summary>
Friend Interface IRecordCursor

    Function Read() As Boolean
    Function GetValue() As Object
    Sub Close()

End Interface
