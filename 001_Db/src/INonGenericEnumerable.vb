''' <summary>
''' A source that yields an untyped enumerator through GetEnumerator2.
''' </summary>
Friend Interface INonGenericEnumerable

    Function GetEnumerator2() As INonGenericEnumerator

End Interface
