''' <summary>
''' A typed cursor whose Shadows Current returns T in place of ICursor's Object; it is also
''' IReleasable.
''' </summary>
Friend Interface IItemCursor(Of T)
    Inherits ICursor, IReleasable

    Shadows ReadOnly Property Current As T

End Interface
