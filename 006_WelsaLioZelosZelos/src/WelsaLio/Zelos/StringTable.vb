''' <summary>
''' Stand-in for the missing table of the code's hidden strings. It has only the members the code
''' calls, and every one returns String.Empty: the strings are not decoded.
''' </summary>
Namespace Global

    Friend NotInheritable Class StringTable

        Public Shared Function GetString(ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function [Get](ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function GetText(ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function Text(ByVal id As Integer) As String
            Return String.Empty
        End Function

        Public Shared Function dje_z7KKR9JB5_ejd(ByVal id As Integer) As String
            Return String.Empty
        End Function

    End Class

End Namespace
