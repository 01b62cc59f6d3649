''' <summary>
''' A source that yields a typed enumerator, and an untyped one through its base.
''' </summary>
Friend Interface IGenericEnumerable(Of T)

    Inherits INonGenericEnumerable

    Overloads Function GetEnumerator() As IGenericEnumerator(Of T)

End Interface
