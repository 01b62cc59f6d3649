''' <summary>
''' Contract for any type that can hand out a new record cursor.
''' </summary>
Friend Interface ICursorSource

    Function CreateCursor() As IRecordCursor

End Interface
