Namespace Global.WelsaLio._Config

    Friend Enum EnumWhenWriteMode
        ''' <summary>The file is rewritten after every change.</summary>
        Immediate
        ''' <summary>The file is written once, when the object is disposed.</summary>
        Deferred
        ''' <summary>Nothing is written.</summary>
        NoWriteAny
    End Enum

    ''' <summary>
    ''' A configuration file of sections, each with key=value lines under a [section] header, kept
    ''' in the order written.
    ''' </summary>
    Friend Class CConfig
        Implements IDisposable

        Public _FileName As String = String.Empty
        Public _WhenWrite As EnumWhenWriteMode = EnumWhenWriteMode.Deferred

        Private ReadOnly _sections As New List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))))

        Private Function GetSection(ByVal sSection As String) As List(Of KeyValuePair(Of String, String))
            For Each oSection In _sections
                If String.Compare(oSection.Key, sSection, True) = 0 Then Return oSection.Value
            Next
            Dim lKeys As New List(Of KeyValuePair(Of String, String))
            _sections.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))(sSection, lKeys))
            Return lKeys
        End Function

        ''' <summary>
        ''' Makes sure the section exists, so it is written even while it has no key.
        ''' </summary>
        Public Sub _HeaderSelect(ByVal Section As Object)
            GetSection(CStr(Section))
            If _WhenWrite = EnumWhenWriteMode.Immediate Then Save()
        End Sub

        ''' <summary>
        ''' Sets the key of the section, replacing an earlier value of the same key.
        ''' </summary>
        Public Sub _Write(ByVal Section As String, ByVal Key As String, ByVal Value As Object)
            Dim lKeys = GetSection(Section)
            Dim sValue As String = If(Value Is Nothing, String.Empty, CStr(Value))
            Dim iIndex As Integer = lKeys.FindIndex(Function(k) String.Compare(k.Key, Key, True) = 0)

            If iIndex >= 0 Then
                lKeys(iIndex) = New KeyValuePair(Of String, String)(Key, sValue)
            Else
                lKeys.Add(New KeyValuePair(Of String, String)(Key, sValue))
            End If
            If _WhenWrite = EnumWhenWriteMode.Immediate Then Save()
        End Sub

        Public Sub _ClearAll()
            _sections.Clear()
            If _WhenWrite = EnumWhenWriteMode.Immediate Then Save()
        End Sub

        Private Sub Save()
            If String.IsNullOrEmpty(_FileName) Then Return
            Using oWriter As New IO.StreamWriter(_FileName, False)
                For Each oSection In _sections
                    oWriter.WriteLine("[" & oSection.Key & "]")
                    For Each oKey In oSection.Value
                        oWriter.WriteLine(oKey.Key & "=" & oKey.Value)
                    Next
                Next
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _WhenWrite = EnumWhenWriteMode.Deferred Then Save()
        End Sub

    End Class

End Namespace
