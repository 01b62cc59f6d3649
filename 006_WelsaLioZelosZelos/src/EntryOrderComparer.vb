''' <summary>
''' Orders export groups by Date3, then Code, then Priority2 highest first, then Sequence lowest
''' first; the inverted flag, fixed at construction, reverses only the last two keys. Equals and
''' GetHashCode use the same four fields, so groups that Equals matches also hash alike.
''' </summary>
Friend NotInheritable Class EntryOrderComparer
    Inherits ExportSettings
    Private ReadOnly _inverted As Boolean

    Public Sub New()
        ' Parameterless construction gives the non-inverted order.
        Me.New(False)
    End Sub

    Public Sub New(ByVal inverted As Boolean)
        Me._inverted = inverted
    End Sub
    Public Overrides Function Compare(ByVal x As CZelos.ExportGroup, ByVal y As CZelos.ExportGroup) As Integer
        Dim result As Integer
        Dim cmp As Integer = x.Date3.CompareTo(y.Date3)
        If cmp <> 0 Then
            result = cmp
        Else
            cmp = String.Compare(x.Code, y.Code)
            If cmp <> 0 Then
                result = cmp
            Else
                ' The arguments are swapped so a higher Priority2 sorts first; when inverted,
                ' priorities 5 and 2 instead put 2 before 5.
                cmp = y.Priority2.CompareTo(x.Priority2)
                If Me._inverted Then
                    cmp = -cmp
                End If
                If cmp <> 0 Then
                    result = cmp
                Else
                    cmp = x.Sequence.CompareTo(y.Sequence)
                    If Me._inverted Then
                        cmp = -cmp
                    End If
                    result = cmp
                End If
            End If
        End If
        Return result
    End Function
    Public Overloads Overrides Function Equals(ByVal x As CZelos.ExportGroup, ByVal y As CZelos.ExportGroup) As Boolean
        Return x.Date3 = y.Date3 AndAlso x.Code = y.Code AndAlso x.Priority2 = y.Priority2 AndAlso x.Sequence = y.Sequence
    End Function
    Public Overloads Overrides Function GetHashCode(ByVal x As CZelos.ExportGroup) As Integer
        Return HashCode.Combine(x.Date3, x.Code, x.Priority2, x.Sequence)
    End Function
End Class
