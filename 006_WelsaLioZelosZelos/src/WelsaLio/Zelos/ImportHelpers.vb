''' <summary>
''' Numbers the breaks of each day of an import: adverts airing at the same time of the same day
''' fall in one cluster.
''' </summary>
Friend Class ImportCluster

    Private ReadOnly _days As New Dictionary(Of Date, DayCluster)

    Public Function GetClusterForDay(ByVal dDay As Date) As DayCluster
        Dim oDay As DayCluster = Nothing
        If Not _days.TryGetValue(dDay.Date, oDay) Then
            oDay = New DayCluster
            _days.Add(dDay.Date, oDay)
        End If
        Return oDay
    End Function

    Friend Class DayCluster
        Private ReadOnly _times As New List(Of TimeSpan)

        ''' <summary>
        ''' Returns the cluster number of the time, 1 for the first time registered on the day.
        ''' </summary>
        Public Function RegisterNewAdv(ByVal tTime As TimeSpan) As Integer
            Dim iIndex As Integer = _times.IndexOf(tTime)
            If iIndex < 0 Then
                _times.Add(tTime)
                iIndex = _times.Count - 1
            End If
            Return iIndex + 1
        End Function
    End Class

End Class

''' <summary>
''' Keeps one category for each external code met during an import, so every contract with the
''' same code gets the same category.
''' </summary>
Friend Class AdvCategoryImportManager

    Private ReadOnly _categories As New Dictionary(Of String, S_AdvCategory)(StringComparer.OrdinalIgnoreCase)

    Public Function Register(ByVal oCategory As S_AdvCategory) As S_AdvCategory?
        Dim oKnown As S_AdvCategory = Nothing
        Dim sKey As String = If(oCategory.ExtCode, String.Empty)
        If _categories.TryGetValue(sKey, oKnown) Then Return oKnown
        _categories.Add(sKey, oCategory)
        Return oCategory
    End Function

End Class

Friend Class ExtCodeFilter
    Public ExtCodeValue As String

    Public Function MatchesExtCode(ByVal scheduler As S_ContractScheduler) As Boolean
        Return scheduler.ExtCode = ExtCodeValue
    End Function
End Class

Friend Class ContractCodeFilter
    Public Contract As S_Contract

    Public Function MatchesExtCode(ByVal contract As S_Contract) As Boolean
        Return contract.ExtCode = Me.Contract.ExtCode
    End Function
End Class

Friend Class CustomerLastNameFilter
    Public Customer As S_Customer

    Public Function MatchesLastName(ByVal customer As S_Customer) As Boolean
        Return customer.Lastname = Me.Customer.Lastname
    End Function
End Class

Friend Class AreaCapture
    Public _S_Area As S_Area

    Public Sub New(ByVal other As AreaCapture)
        If other IsNot Nothing Then _S_Area = other._S_Area
    End Sub
End Class

''' <summary>
''' A contract time read for an area, matched against the area's times.
''' </summary>
Friend Structure Struct_ContractTime
    Public Context As AreaCapture
    Public _S_ContractTime As S_ContractTime

    Public Sub New(ByVal other As Struct_ContractTime)
        Context = other.Context
        _S_ContractTime = other._S_ContractTime
    End Sub

    Public Function MatchesContractTime(ByVal times As S_Times) As Boolean
        Return times.ID = _S_ContractTime.Time AndAlso times.IDArea = Context._S_Area.ID
    End Function
End Structure

''' <summary>
''' Orders file names by the time each file was last written, oldest first.
''' </summary>
Friend NotInheritable Class FileCompaper
    Public Shared ReadOnly LastWriteComparer As IComparer(Of String) =
        Comparer(Of String).Create(Function(x, y) IO.File.GetLastWriteTime(x).CompareTo(IO.File.GetLastWriteTime(y)))
End Class
