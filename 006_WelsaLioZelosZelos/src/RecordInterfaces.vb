''' <summary>
''' Defines record access: IRecordSource creates untyped readers, IRecordSequence adds typed
''' cursors, and IRecordCursor combines reading with Flush, shadowing GetCurrent to return T.
''' </summary>
Friend Interface IRecordReader
    Function MoveNext2() As Boolean
    Function GetCurrent() As Object
    Sub ResetCursor()
End Interface

Friend Interface IFlushable
    Sub Flush()
End Interface

Friend Interface IRecordSequence(Of T)
    Inherits IRecordSource
    Function GetEnumerator() As IRecordCursor(Of T)
End Interface

Friend Interface IRecordCursor(Of T)
    Inherits IRecordReader, IFlushable
    Shadows Function GetCurrent() As T
End Interface

Friend Interface IRecordSource
    Function CreateReader() As IRecordReader
End Interface
