''' <summary>
''' An untyped cursor: callers advance with MoveNext, read Current as Object, and call Reset.
''' </summary>
Friend Interface ICursor

    Function MoveNext() As Boolean

    Function Current() As Object

    Sub Reset()

End Interface
