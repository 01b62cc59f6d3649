''' <summary>
''' The order of the export groups: the comparers ZelosExportAM chooses from by ExportOrderingMode
''' derive from it, and the list of groups is sorted with it.
''' </summary>
Friend MustInherit Class ExportSettings
    Implements IComparer(Of CZelos.ExportGroup), IEqualityComparer(Of CZelos.ExportGroup)

    Public MustOverride Function Compare(ByVal x As CZelos.ExportGroup, ByVal y As CZelos.ExportGroup) As Integer Implements IComparer(Of CZelos.ExportGroup).Compare

    Public MustOverride Overloads Function Equals(ByVal x As CZelos.ExportGroup, ByVal y As CZelos.ExportGroup) As Boolean Implements IEqualityComparer(Of CZelos.ExportGroup).Equals

    Public MustOverride Overloads Function GetHashCode(ByVal x As CZelos.ExportGroup) As Integer Implements IEqualityComparer(Of CZelos.ExportGroup).GetHashCode

End Class

''' <summary>
''' Orders the groups by date, then priority highest first, then sequence; the group name, which
''' carries the area, is not looked at (ExportOrderingMode.IgnoreAreas).
''' </summary>
Friend NotInheritable Class AreaIgnoringComparer
    Inherits ExportSettings

    Public Overrides Function Compare(ByVal x As CZelos.ExportGroup, ByVal y As CZelos.ExportGroup) As Integer
        Dim cmp As Integer = x.Date3.CompareTo(y.Date3)
        If cmp = 0 Then cmp = y.Priority2.CompareTo(x.Priority2)
        If cmp = 0 Then cmp = x.Sequence.CompareTo(y.Sequence)
        Return cmp
    End Function

    Public Overloads Overrides Function Equals(ByVal x As CZelos.ExportGroup, ByVal y As CZelos.ExportGroup) As Boolean
        Return x.Date3 = y.Date3 AndAlso x.Priority2 = y.Priority2 AndAlso x.Sequence = y.Sequence
    End Function

    Public Overloads Overrides Function GetHashCode(ByVal x As CZelos.ExportGroup) As Integer
        Return HashCode.Combine(x.Date3, x.Priority2, x.Sequence)
    End Function

End Class
