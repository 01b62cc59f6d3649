''' <summary>
''' Nested types of CZelos that its callers use and no partial file declared. MatchFilter and
''' CellLookup are the predicates the material rotation passes to FindIndex.
''' </summary>
Partial Public Class CZelos

    ''' <summary>
    ''' How a dated segment of the material rotation joins the ones before it; the value is read
    ''' from the stored rotation text.
    ''' </summary>
    Private Enum SegmentKind
        Merge = 0
        Continuous = 1
        Overwrite = 2
    End Enum

    Private Class MatchFilter
        Public Position2 As Integer

        Public Sub New(ByVal other As MatchFilter)
            If other IsNot Nothing Then Position2 = other.Position2
        End Sub

        Public Function MatchesPosition(ByVal material As modStructure.S_Materials) As Boolean
            Return material.Position = Position2
        End Function
    End Class


    Private Class CellLookup
        Public Position3 As Integer

        Public Function MatchesPositionCheck(ByVal material As modStructure.S_Materials) As Boolean
            Return material.Position = Position3
        End Function
    End Class

    Private Class ContractIdFilter
        Public Entries() As ContractEntry
        Public Index As Integer
        Public ContractId As Long

        Public Function MatchesContractIdOther(ByVal entry As ContractEntry) As Boolean
            Return entry.TimeSlot.ID = ContractId
        End Function
    End Class

    Private Class InvalidDateMatcher
        Public TargetDate As Date
        Public Validator As Func(Of modStructure.S_ContractSchedulerValid, Boolean)

        Public Sub New(ByVal other As InvalidDateMatcher)
            If other IsNot Nothing Then TargetDate = other.TargetDate
        End Sub

        ''' <summary>
        ''' A validity period that covers TargetDate with nothing to place, paid or free, rules the
        ''' date out.
        ''' </summary>
        Public Function MatchesInvalidDate(ByVal valid As modStructure.S_ContractSchedulerValid) As Boolean
            Return valid.DateFrom <= TargetDate AndAlso valid.DateTo >= TargetDate AndAlso valid.Pay = 0 AndAlso valid.Free = 0
        End Function
    End Class

    Private Class SeekFilter
        Public Times As modStructure.S_Times
        Public Date4 As Date

        Public Sub New(ByVal other As SeekFilter)
            If other IsNot Nothing Then
                Times = other.Times
                Date4 = other.Date4
            End If
        End Sub

        ''' <summary>
        ''' An entry of the same time on the same day.
        ''' </summary>
        Public Function MatchesTimeEntry(ByVal entry As TimeEntry) As Boolean
            Return entry.Classification.Time = Times.ID AndAlso entry.Classification.Date = Date4
        End Function
    End Class

End Class

''' <summary>
''' The state _ZeusLoadContractTimeMaster3 walks with, and the predicates it searches with: each
''' search compares against Current, the candidate at EntryIndex, or the detail at TemplateIndex.
''' </summary>
Partial Public Class CZelos

    Private Class LoopCursor
        Public Param As ContractSchedule
        Public Current As TimeEntry
        Public EntryIndex As Integer
        Public TemplateIndex As Integer
        Public AreaIds As List(Of Long)
        Public Candidates As List(Of Placement)

        Public Sub New(ByVal other As LoopCursor)
            If other IsNot Nothing Then
                Param = other.Param
                Current = other.Current
                EntryIndex = other.EntryIndex
                TemplateIndex = other.TemplateIndex
                AreaIds = other.AreaIds
                Candidates = other.Candidates
            End If
        End Sub

        Public Function InSameArea(ByVal entry As TimeEntry) As Boolean
            Return AreaIds.Contains(entry.Classification.IDArea)
        End Function

        Public Function SameAreaTimePriorityDate(ByVal entry As TimeEntry) As Boolean
            With Current.Classification
                Return entry.Classification.IDArea = .IDArea AndAlso entry.Classification.Time = .Time AndAlso
                    entry.Classification.Priority = .Priority AndAlso entry.Classification.Date = .Date
            End With
        End Function

        Public Function SameDateAreaTime(ByVal entry As TimeEntry) As Boolean
            With Current.Classification
                Return entry.Classification.Date = .Date AndAlso entry.Classification.IDArea = .IDArea AndAlso entry.Classification.Time = .Time
            End With
        End Function

        Public Function SameAdvCategoryAsReference(ByVal entry As TimeEntry) As Boolean
            Return entry.Classification.IDAdvCategory = Current.Classification.IDAdvCategory
        End Function

        Public Function MatchesTemplate(ByVal check As modStructure.S_TimeSeek_Check) As Boolean
            Return check.oData.IDTemplate = Param.SchedulerDetails(TemplateIndex).IDTemplate
        End Function

        Public Function SameCategoryAsEntry(ByVal candidate As Placement) As Boolean
            Return candidate.Entry.Classification.IDAdvCategory = Candidates(EntryIndex).Entry.Classification.IDAdvCategory
        End Function

        Public Function SameCategoryAsIndexedEntry(ByVal candidate As Placement) As Boolean
            Return candidate.Entry.Classification.IDAdvCategory = Candidates(EntryIndex).Entry.Classification.IDAdvCategory
        End Function
    End Class

    ''' <summary>
    ''' The comparisons and tests that capture nothing, shared through Default.
    ''' </summary>
    Private NotInheritable Class ConsumerCache
        Public Shared ReadOnly [Default] As New ConsumerCache

        ''' <summary>
        ''' By date, area and time, then priority and position ascending.
        ''' </summary>
        Public Function CompareContractTimes(ByVal x As modStructure.S_ContractTime, ByVal y As modStructure.S_ContractTime) As Integer
            Dim cmp As Integer = x.Date.CompareTo(y.Date)
            If cmp = 0 Then cmp = x.IDArea.CompareTo(y.IDArea)
            If cmp = 0 Then cmp = x.Time.CompareTo(y.Time)
            If cmp = 0 Then cmp = x._Order.CompareTo(y._Order)
            If cmp = 0 Then cmp = x.Position.CompareTo(y.Position)
            Return cmp
        End Function

        Public Function CompareScheduleKeys(ByVal x As TimeEntry, ByVal y As TimeEntry) As Integer
            Return CompareContractTimes(x.Classification, y.Classification)
        End Function

        ''' <summary>
        ''' True for a slot no candidate has filled yet.
        ''' </summary>
        Public Function IsZeroFlag(ByVal slot As Placement) As Boolean
            Return slot.Order = 0
        End Function

        ''' <summary>
        ''' By Order, and for equal Order by the place held before sorting.
        ''' </summary>
        Public Function CompareOrderThenKey(ByVal x As Placement, ByVal y As Placement) As Integer
            Dim cmp As Integer = x.Order.CompareTo(y.Order)
            If cmp = 0 Then cmp = x.SortIndex.CompareTo(y.SortIndex)
            Return cmp
        End Function

        Public Function CompareOrderThenKeyAlt(ByVal x As Placement, ByVal y As Placement) As Integer
            Return CompareOrderThenKey(x, y)
        End Function

        ''' <summary>
        ''' Export items by priority, then position.
        ''' </summary>
        Public Function CompareOrderSort(ByVal x As CExportItem, ByVal y As CExportItem) As Integer
            Dim cmp As Integer = x.Priority.CompareTo(y.Priority)
            If cmp = 0 Then cmp = x.Position.CompareTo(y.Position)
            Return cmp
        End Function
    End Class

End Class
