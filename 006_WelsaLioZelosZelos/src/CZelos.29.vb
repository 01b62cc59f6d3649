' Turns a contract schedule's scheduler details into per-area inputs for slot planning.
' CollectAreaSets makes slot requests for each detail, either one per entry in its set list or one
' for the whole quantity. It then loads the records of the referenced sets from the database.
' CollectValidDates walks the classification's date range, keeps the dates each area may use, and
' widens the caller's first and last dates to cover them. Both methods append to caller-supplied
' lists and do not clear them first.
Imports WelsaLio.Db
Imports WelsaLio.Zelos.modEnum
Imports WelsaLio.Zelos.modStructure

Partial Public Class CZelos

    Private Sub CollectAreaSets(ByRef schedule As ContractSchedule, ByVal areaSets As List(Of SlotRequest), ByVal setRecords As List(Of S_Sets))
        Dim i As Integer
        Dim setParts As String()
        Dim setFields As String()
        Dim rows As DataRow()
        Dim tableId As Integer
        Dim setIds As HashSet(Of Long)
        Dim areaSet As SlotRequest
        Dim j As Integer
        Dim lastDetail As Integer
        Dim setRecord As S_Sets

        setRecord = New S_Sets
        areaSet = New SlotRequest
        ReDim setParts(-1)
        ReDim setFields(-1)
        ReDim rows(-1)

        setIds = New HashSet(Of Long)
        lastDetail = schedule.SchedulerDetails.Count - 1
        For i = 0 To lastDetail
            ' A detail's set list is parsed only outside OptionalPeriod. In OptionalPeriod, or
            ' when the list is empty, the detail gets a single request with TimeID 0.
            If (Not String.IsNullOrEmpty(schedule.SchedulerDetails(i).LstSets)) And schedule.SeekSettings.SeekRange <> EnumTimeSeekRange.OptionalPeriod Then
                areaSet.AreaId = schedule.SchedulerDetails(i).IDArea
                ' Each set entry holds at least a time id and a quantity, split by a second
                ' separator. Empty entries from doubled separators are skipped below.
                setParts = schedule.SchedulerDetails(i).LstSets.Split(StringTable.GetText(2006589918), StringSplitOptions.None)
                For j = 0 To setParts.Length - 1
                    If Not String.IsNullOrEmpty(setParts(j)) Then
                        setFields = setParts(j).Split(StringTable.GetText(2006601695), StringSplitOptions.None)
                        If setFields.Length >= 2 Then
                            ' Val yields 0 for non-numeric text, so a malformed quantity drops the
                            ' entry at the check below.
                            areaSet.TimeID = CLng(Val(setFields(0)))
                            areaSet.Quantity = CInt(Val(setFields(1)))
                            If areaSet.Quantity > 0 Then
                                areaSet.DetailIndex = i
                                areaSets.Add(areaSet)
                                ' The HashSet keeps each set id once, so the database request
                                ' lists it only once.
                                setIds.Add(areaSet.TimeID)
                            End If
                        End If
                    End If
                Next
                setParts = Nothing
                ReDim setParts(-1)
            Else
                areaSet.AreaId = schedule.SchedulerDetails(i).IDArea
                areaSet.TimeID = 0
                If schedule.SeekSettings.SeekRange = EnumTimeSeekRange.OptionalPeriod Then
                    areaSet.Quantity = schedule.Classification.QuantityOpt
                Else
                    ' Free is added only when GenerationMode is nonzero. For example, Quantity 5
                    ' and Free 2 give 7 with GenerationMode 1 and 5 with GenerationMode 0.
                    areaSet.Quantity = schedule.Classification.Quantity + If(schedule.Classification.GenerationMode <> 0, schedule.Classification.Free, 0)
                End If
                If areaSet.Quantity > 0 Then
                    areaSet.DetailIndex = i
                    areaSets.Add(areaSet)
                End If
            End If
        Next
        If setIds.Count > 0 Then
            ' The open request is built from fixed text pieces, the sets table name and the
            ' distinct ids joined by a separator. It runs only when at least one positive-quantity
            ' set entry was read.
            tableId = Database._TBL_Open(StringTable.GetText(2006592522) & _Table.Sets & StringTable.GetText(2006602306) & String.Join(StringTable.GetText(2006602668), setIds) & StringTable.GetText(2006602660))
            ' A negative table id means the open failed, so no set records are added and no close
            ' is attempted.
            If tableId >= 0 Then
                rows = Database._TBL_DataRow(tableId)
                For i = 0 To rows.Length - 1
                    _Init(setRecord)
                    _Load(setRecord, rows(i))
                    setRecords.Add(setRecord)
                Next
                rows = Nothing
                ReDim rows(-1)
                Database._TBL_Close(tableId)
            End If
        End If
        setIds.Clear()
    End Sub

    Private Sub CollectValidDates(ByRef schedule As ContractSchedule, ByVal areaDates As List(Of AreaDate), ByRef firstDate As DateTime, ByRef lastDate As DateTime)
        Dim i As Integer
        Dim dateMatcher As InvalidDateMatcher = New InvalidDateMatcher(Nothing)
        Dim isValid As Boolean
        Dim dayIndex As Integer
        Dim charIndex As Integer
        Dim areaDate As AreaDate
        Dim dayFlags As Boolean()

        areaDate = New AreaDate
        ' Days 0 to 6 are indexed by DayOfWeek, where Sunday is 0.
        ReDim dayFlags(7)
        For i = 0 To schedule.SchedulerDetails.Count - 1
            areaDate.IDArea = schedule.SchedulerDetails(i).IDArea

            ' The flags are reset for each detail, so an empty Days string leaves every weekday
            ' off and the detail gets no dates.
            For dayIndex = 0 To 6
                dayFlags(dayIndex) = False
            Next

            If Not String.IsNullOrEmpty(schedule.SchedulerDetails(i).Days) Then
                If String.Compare(schedule.SchedulerDetails(i).Days, StringTable.GetText(2006630258)) = 0 Then
                    For dayIndex = 0 To 6
                        dayFlags(dayIndex) = True
                    Next
                Else
                    ' Position k of the Days string turns on weekday k when its character equals
                    ' the marker text.
                    For charIndex = 0 To schedule.SchedulerDetails(i).Days.Length - 1
                        dayFlags(charIndex) = schedule.SchedulerDetails(i).Days.Substring(charIndex, 1) = StringTable.GetText(2006589943)
                    Next
                End If
            End If

            dayIndex = -1
            Dim validCount As Integer = 0
            ' Day offsets run from DateFrom until the date passes DateTo, so a DateFrom later than
            ' DateTo produces nothing.
            Do
                dayIndex += 1

                dateMatcher.TargetDate = Date.MinValue
                dateMatcher.TargetDate = schedule.Classification.DateFrom.AddDays(dayIndex)
                If dateMatcher.TargetDate > schedule.Classification.DateTo Then Exit Do

                isValid = False
                ' BeforeDate keeps dates strictly before dDate, FromDate keeps dates on or after
                ' it, OptionalPeriod keeps only dDate itself, and any other range keeps every
                ' date.
                Select Case schedule.SeekSettings.SeekRange
                    Case EnumTimeSeekRange.BeforeDate
                        If dateMatcher.TargetDate < schedule.SeekSettings.dDate Then isValid = True
                    Case EnumTimeSeekRange.FromDate
                        If dateMatcher.TargetDate >= schedule.SeekSettings.dDate Then isValid = True
                    Case EnumTimeSeekRange.OptionalPeriod
                        If dateMatcher.TargetDate = schedule.SeekSettings.dDate Then isValid = True
                    Case Else
                        isValid = True
                End Select
                If isValid AndAlso Not dayFlags(dateMatcher.TargetDate.DayOfWeek) Then isValid = False
                If isValid Then
                    ' The validator is created once and reused. It reads the matcher's TargetDate,
                    ' which is updated each day before this test.
                    If dateMatcher.Validator Is Nothing Then dateMatcher.Validator = New Func(Of S_ContractSchedulerValid, Boolean)(AddressOf dateMatcher.MatchesInvalidDate)
                    ' A date stays valid only when no SchedulerValids entry satisfies the matcher.
                    isValid = schedule.SchedulerValids.Where(dateMatcher.Validator).Count = 0
                End If
                If isValid Then
                    validCount += 1
                    areaDate.DayDate = dateMatcher.TargetDate
                    areaDates.Add(areaDate)

                    ' Date.MinValue means not set yet. Across all details, valid dates of 3rd, 1st
                    ' and 5th leave firstDate at the 1st and lastDate at the 5th.
                    If firstDate.Equals(Date.MinValue) OrElse firstDate > dateMatcher.TargetDate Then firstDate = dateMatcher.TargetDate
                    If lastDate.Equals(Date.MinValue) OrElse lastDate < dateMatcher.TargetDate Then lastDate = dateMatcher.TargetDate

                    ' When the seek range's value is zero, only the first valid date of each
                    ' detail is kept.
                    If schedule.SeekSettings.SeekRange = 0 Then Exit Do
                End If
            Loop
        Next
    End Sub
End Class
