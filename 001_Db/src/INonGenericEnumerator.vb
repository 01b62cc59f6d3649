''' <summary>
''' Untyped cursor contract: MoveNext, GetCurrent returning Object, and Reset.
''' </summary>
Friend Interface INonGenericEnumerator

    Function MoveNext() As Boolean

    Function GetCurrent() As Object

    Sub Reset()

End Interface
