' Writes ETW events around opening a table by SQL query: events 1 and 2 share task 1 as its start
' and stop, and event 3 records a failure with the exception text.
Imports System.Diagnostics.Tracing

Namespace WelsaLio.Db.Etw
<EventSource(Guid:="3171EE48-7673-4ECE-A2F6-50F4DED264B3", Name:="WelsaLio.Db.Etw")>
Friend NotInheritable Class DbEventSource
    Inherits EventSource

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Shared instance through which callers write events.
    ''' </summary>
    Public Shared Log As New DbEventSource()

    <[Event](1, Level:=EventLevel.Informational, Opcode:=EventOpcode.Start, Task:=CType(1, EventTask), Version:=1)>
    Public Sub OpenTableStart(sqlQuery As String)
        WriteEvent(1, sqlQuery)
    End Sub
    <[Event](2, Level:=EventLevel.Informational, Opcode:=EventOpcode.Stop, Task:=CType(1, EventTask), Version:=1)>
    Public Sub OpenTableEnd(sqlQuery As String)
        WriteEvent(2, sqlQuery)
    End Sub
    <[Event](3, Level:=EventLevel.Informational, Opcode:=EventOpcode.Info, Task:=CType(1, EventTask), Version:=1)>
    Private Sub OpenTableError(sqlQuery As String, exceptionString As String)
        ' Writes only while a listener is enabled at informational level or above.
        If IsEnabled(EventLevel.Informational, EventKeywords.None, EventChannel.None) Then
            WriteEvent(3, sqlQuery, exceptionString)
        End If
    End Sub
    ''' <summary>
    ''' 顺便把异常转成字符串
    ''' </summary>
    <NonEvent>
    Public Sub OpenTableError(sqlQuery As String, ex As Exception)
        ' ex must not be Nothing, and ToString runs even when no listener is enabled.
        OpenTableError(sqlQuery, ex.ToString)
    End Sub

End Class
End Namespace
