Namespace WelsaLio.Db
''' <summary>
''' A table opened by CDatabase.TryOpenTable; disposing it closes the table.
''' </summary>
Public NotInheritable Class TableScope
    Implements IDisposable

    Private ReadOnly mOwner As CDatabase
    Private ReadOnly mHandle As Integer

    Friend Sub New(owner As CDatabase, handle As Integer)
        mOwner = owner
        mHandle = handle
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mOwner._TBL_Close(mHandle)
    End Sub
End Class
End Namespace
