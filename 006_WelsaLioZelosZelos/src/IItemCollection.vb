''' <summary>
''' Pairs a typed IItemCursor(Of T) from GetEnumerator with the untyped cursor from the inherited
''' GetCursor.
''' </summary>
Friend Interface IItemCollection(Of T)
    Inherits ICursorSource

    Function GetEnumerator() As IItemCursor(Of T)

End Interface
