''' <summary>
''' A typed enumerator whose GetCurrent shadows the untyped one; it is also closable.
''' </summary>
Friend Interface IGenericEnumerator(Of T)
    Inherits INonGenericEnumerator
    Inherits IClosable

    Shadows Function GetCurrent() As T

End Interface
