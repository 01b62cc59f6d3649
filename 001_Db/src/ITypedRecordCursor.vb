''' <summary>
''' Resettable cursor whose GetValue shadows the untyped Object version, returning T.
''' </summary>
Friend Interface ITypedRecordCursor(Of T)
    Inherits IRecordCursor, IResettable


    Shadows Function GetValue() As T
End Interface
