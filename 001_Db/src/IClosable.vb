''' <summary>
''' Contract for objects, such as generic enumerators, that can be closed.
''' </summary>
Friend Interface IClosable
    Sub Close()
End Interface
