''' <summary>
''' Cursor source whose GetEnumerator, shadowing inherited ones, returns a typed cursor.
''' </summary>
Friend Interface IRowEnumerable(Of T)
    Inherits ICursorSource

    Shadows Function GetEnumerator() As ITypedRecordCursor(Of T)
End Interface
