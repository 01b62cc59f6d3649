''' <summary>
''' Orders export groups by Date3 and then by Code, and bases equality and hashing on that same
''' pair, so sorting and key matching agree on which groups are the same.
''' </summary>
Friend NotInheritable Class ExportGroupComparer
    Inherits ExportSettings

    Public Overrides Function Compare(first As CZelos.ExportGroup, second As CZelos.ExportGroup) As Integer
        Dim result As Integer = first.Date3.CompareTo(second.Date3)
        If result <> 0 Then
            Compare = result
        Else
            ' Reached only when the dates tie: two groups on the same Date3 with codes "A" and "B"
            ' sort by code alone.
            result = String.Compare(first.Code, second.Code)
            Compare = result
        End If
    End Function

    Public Overloads Overrides Function Equals(first As CZelos.ExportGroup, second As CZelos.ExportGroup) As Boolean
        Return DateTime.Compare(first.Date3, second.Date3) = 0 AndAlso first.Code = second.Code
    End Function

    Public Overloads Overrides Function GetHashCode(first As CZelos.ExportGroup) As Integer
        Return HashCode.Combine(first.Date3, first.Code)
    End Function

End Class
