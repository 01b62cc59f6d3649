''' <summary>
''' Hands out an ICursor, the untyped way to walk this source.
''' </summary>
Friend Interface ICursorSource

    Function GetCursor() As ICursor

End Interface
