''' <summary>
''' Table of this assembly's hidden strings. The table itself is not part of the sources, and its
''' text is not recovered here: only the members the code calls are written, and each returns
''' String.Empty.
''' </summary>
Friend NotInheritable Class ErrorMessages

    Private Sub New()
    End Sub

    Friend Shared Function GetString(id As Integer) As String
        Return String.Empty
    End Function

    Friend Shared Function GetText(id As Integer) As String
        Return String.Empty
    End Function

    Friend Shared Function GetMessage(id As Integer) As String
        Return String.Empty
    End Function

End Class

''' <summary>
''' Second table of hidden strings (negative ids). As above: called members only, String.Empty.
''' </summary>
Friend NotInheritable Class ResourceStrings

    Private Sub New()
    End Sub

    Friend Shared Function GetString(id As Integer) As String
        Return String.Empty
    End Function

End Class
