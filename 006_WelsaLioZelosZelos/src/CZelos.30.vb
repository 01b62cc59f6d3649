' Builds a contract's placement schedule per scheduler detail: it gathers the detail's area dates,
' sets a seek window from the seek-range setting, clears old result notes inside that window, then
' walks the dates. On checked dates each slot request of the detail gets filtered candidate times,
' split into ranges, and one time per range is chosen under the template conditions, relaxing
' violable ones in turn; picks go to olContractTimes and into lValidSlots, which steers the next
' day's rotation. Other dates replay carried slots or only count existing entries. Notes are
' written back to each detail; True means no exception escaped.
Partial Public Class CZelos

    Private Function TryBuildSchedule(
                            ByRef oSchedulerRecalculate As ContractSchedule,
                            ByVal oProduct As modStructure.S_Products,
                            ByVal oTimeSeekCheck() As modStructure.S_TimeSeek_Check,
                            ByVal olTimes As List(Of modStructure.S_Times),
                            ByVal oarrTimesValidity() As modStructure.S_TimesValidity,
                            ByVal oTimesDet() As modStructure.S_TimesDetail,
                            ByRef olContractTimes As List(Of modStructure.S_ContractTime),
                            ByRef olTimeEntries As List(Of TimeEntry)
                            ) As Boolean

        ' Best candidate of one pass over a range. The First fields track the smallest
        ' non-negative FindWrappedIndex result and the Second fields track the negative result
        ' with the smallest magnitude. The Start fields index aEntries and the Slot fields index
        ' aRotation, with -1 meaning nothing found yet.
        Dim oBest As BestMatch
        Dim nNrMax As Integer
        Dim bResult As Boolean
        Dim nLengthMax, nNrUsed As Integer
        Dim bRecalculate As Boolean
        Dim nLengthUsed As Integer

        ' Requests filled by CollectAreaSets, each tied to a scheduler detail by position through
        ' DetailIndex. A request's TimeID names a set in lSets, or is 0 for the area's general
        ' times. Its Quantity may be replaced per date from the matching validity before the
        ' search reads it.
        Dim lSlotRequests As New List(Of SlotRequest)

        Dim bCheck As Boolean
        Dim nCond, i As Integer
        Dim aChecks() As modStructure.S_TimeSeek_Check
        Dim lRanges As List(Of DayRange)
        Dim nPos As Integer
        Dim lItems As List(Of ItemRecord)
        Dim lResults As List(Of modStructure.S_ResultDetail)
        Dim dFirstDate As Date
        Dim nItemIndex As Integer
        Dim aEntriesSorted() As ContractEntry
        Dim lPrevSlots As List(Of ItemKey)
        Dim aDays() As String
        Dim nCounter As Integer
        Dim aListTimes() As String
        Dim nCount As Integer
        Dim dLastDate As Date
        Dim lMaterials As List(Of modStructure.S_Materials)
        Dim nMaterial As Integer
        ' Area and date pairs from CollectValidDates; each detail filters them by IDArea into
        ' lSeekDates, keeping their list order.
        Dim lAreaDates As List(Of AreaDate)
        ' Indices into aChecks of the conditions switched off while searching the current range;
        ' they are listed in the result note of any pick made afterwards.
        Dim lDisabled As List(Of Integer)
        Dim nEntry As Integer
        Dim lDayTimes As List(Of modStructure.S_ContractTime)
        Dim nRotCount, nDetail As Integer
        Dim oEntry As ContractEntry
        Dim nRejected, nRotIndex, nDayCount, nDuration As Integer
        Dim lRecords As List(Of ContractRecord)
        Dim dFrom As Date
        Dim nItemIndex2 As Integer
        Dim oTimeEntry As TimeEntry
        Dim oResult As modStructure.S_ResultDetail
        Dim oComparer As ConditionComparer
        Dim lAllItems As New List(Of ItemRecord)

        lItems = New List(Of ItemRecord)
        lAreaDates = New List(Of AreaDate)
        lRanges = New List(Of DayRange)
        ' aEntries and aEntriesSorted hold the same candidate entries of one range in two orders:
        ' preference order from ConditionComparer and ascending numeric time. FindWrappedIndex is
        ' given both.
        Dim aEntries() As ContractEntry = New ContractEntry() {}
        aEntriesSorted = New ContractEntry() {}
        lDayTimes = New List(Of modStructure.S_ContractTime)
        lMaterials = New List(Of modStructure.S_Materials)
        lRecords = New List(Of ContractRecord)
        aChecks = New modStructure.S_TimeSeek_Check() {}
        Dim lSets As New List(Of modStructure.S_Sets)
        Dim oSlot As ItemKey = New ItemKey
        ' Slots picked or preloaded for the current date. At the next searched date, if the list
        ' is not empty, it is copied into lPrevSlots and then cleared. During a search it also
        ' feeds the duplicate filter and the Distance condition.
        Dim lValidSlots As New List(Of ItemKey)
        lPrevSlots = New List(Of ItemKey)
        ' Rotation anchors for the current request: one per previous slot from the same request,
        ' each naming the time the rotation aims at today and the range holding it, sorted by time
        ' value. The array is empty when there is no rotation.
        Dim aRotation() As ItemKey = New ItemKey() {}
        Dim aValidities() As modStructure.S_TimesValidity = New modStructure.S_TimesValidity() {}
        Dim lTimes As New List(Of modStructure.S_Times)
        lResults = New List(Of modStructure.S_ResultDetail)
        lDisabled = New List(Of Integer)
        oTimeEntry = New TimeEntry
        oEntry = New ContractEntry
        oResult = New modStructure.S_ResultDetail
        aListTimes = New String() {}
        aDays = New String() {}
        ' Dates of the current detail's area. Index 0 is treated as the first day by the
        ' FromSecondDay and TimeType tests below.
        Dim lSeekDates As New List(Of Date)

        Dim nIndex As Integer
        Dim nKey As Long
        Dim nTimesIndex As Integer
        Dim nDateIndex As Integer
        Dim nRequestIndex As Integer
        Dim nRange As Integer
        Dim nSetIndex As Integer
        Dim nValidityIndex As Integer

        Dim dTo As Date
        Dim oValids As IEnumerable(Of modStructure.S_ContractSchedulerValid)
        Dim oValid As modStructure.S_ContractSchedulerValid
        Dim oRequest As SlotRequest
        Dim nLastRange As Integer
        Dim bReturn As Boolean

        ' Any exception aborts the whole build and leaves bResult False. The cleanup after the
        ' block runs either way, but changes already made to the ByRef lists and to earlier
        ' details stay in place.
        Try

            ' Sets and requests are gathered first. CollectValidDates then fixes the date span,
            ' and LoadContractTimes receives that span and sets bRecalculate, which later decides
            ' whether dates before dFirstDateRecalculate are skipped.
            CollectAreaSets(oSchedulerRecalculate, lSlotRequests, lSets)

            ' Both dates start at MinValue before the span is collected. Inside the detail loop
            ' the same variables are reassigned by the seek-range Select, so each detail works on
            ' its own window.
            dFirstDate = Date.MinValue
            dLastDate = Date.MinValue

            CollectValidDates(oSchedulerRecalculate, lAreaDates, dFirstDate, dLastDate)

            LoadContractTimes(oSchedulerRecalculate, olContractTimes, olTimeEntries, lAllItems, lAreaDates, dFirstDate, dLastDate, bRecalculate)

            ' Each scheduler detail is handled on its own. nCount counts entries for the detail
            ' and feeds the cyclic material choice, so it restarts at zero, or at the number of
            ' preloaded slots for FromSecondDay.
            For i = 0 To oSchedulerRecalculate.SchedulerDetails.Count() - 1

                nCount = 0

                lSeekDates.Clear()

                Dim oDetail As modStructure.S_ContractSchedulerDetail

                ' Only dates of this detail's area are searched. A detail whose area has no dates
                ' just round-trips its result notes in the Else branch at the end.
                For nIndex = 0 To lAreaDates.Count - 1
                    If lAreaDates(nIndex).IDArea = oSchedulerRecalculate.SchedulerDetails(i).IDArea Then
                        lSeekDates.Add(lAreaDates(nIndex).DayDate)
                    End If
                Next

                If lSeekDates.Count > 0 Then

                    ' Existing notes are parsed so that notes outside the recalculated window
                    ' survive. Notes inside it are removed below, and new ones are appended during
                    ' the search.
                    ParseResultDetails(oSchedulerRecalculate.SchedulerDetails(i).Result, lResults)

                    ' Slots of the previous detail must not leak into this detail's duplicate
                    ' filter or rotation.
                    lValidSlots.Clear()

                    ' Each case sets the window end dLastDate, which becomes dTo for clearing
                    ' notes. FromSecondDay and FromDate also preload existing entries into
                    ' lValidSlots.
                    Dim oSettingLimit As modEnum.EnumTimeSeekRange = oSchedulerRecalculate.SeekSettings.SeekRange
                    Select Case oSettingLimit

                        ' FromFirstDay: the whole classification period.
                        Case modEnum.EnumTimeSeekRange.FromFirstDay

                            dFirstDate = oSchedulerRecalculate.Classification.DateFrom
                            dLastDate = oSchedulerRecalculate.Classification.DateTo

                        Case modEnum.EnumTimeSeekRange.FromSecondDay

                            ' FromSecondDay: dFirstDate becomes the date of the first existing
                            ' contract time of this area, in list order. If the area has none,
                            ' dFirstDate keeps its earlier value, and the reverse loop matches
                            ' entries on that date instead.
                            For nIndex = 0 To olContractTimes.Count - 1
                                If olContractTimes(nIndex).IDArea = oSchedulerRecalculate.SchedulerDetails(i).IDArea Then
                                    dFirstDate = olContractTimes(nIndex).Date
                                    Exit For
                                End If
                            Next

                            ' The area ID is copied into nKey so the FindIndex lambda below
                            ' compares against a fixed value.
                            nKey = oSchedulerRecalculate.SchedulerDetails(i).IDArea

                            ' Walking backward keeps RemoveAt from shifting entries not yet
                            ' visited. Every entry of the area on dFirstDate becomes a preloaded
                            ' slot with RangeIndex -1 and is taken out of olContractTimes. The
                            ' replay branch can then place it again without a duplicate.
                            For nIndex = olContractTimes.Count - 1 To 0 Step -1
                                If olContractTimes(nIndex).IDArea = nKey AndAlso olContractTimes(nIndex).Date = dFirstDate Then
                                    oSlot = New ItemKey
                                    oSlot.Index = nIndex
                                    oSlot.RangeIndex = -1
                                    oSlot.TimeID = olContractTimes(nIndex).Time
                                    oSlot.TimeValue = 0
                                    nTimesIndex = olTimes.FindIndex(
                                        Function(cT As modStructure.S_Times)
                                            Return cT.IDArea = nKey AndAlso cT.ID = oSlot.TimeID
                                        End Function)
                                    If nTimesIndex >= 0 Then
                                        ' Val turns the Times text into a number. If the time is
                                        ' not found for this area, TimeValue stays 0.
                                        oSlot.TimeValue = CLng(Val(olTimes(nTimesIndex).Times))
                                    End If
                                    lValidSlots.Add(oSlot)
                                    olContractTimes.RemoveAt(nIndex)
                                End If
                            Next

                            ' nCount starts at the number of preloaded slots so that the material
                            ' cycle continues after them. For example, two removed entries give
                            ' nCount 2, and the first new entry uses the third position of the
                            ' cycle.
                            nCount = lValidSlots.Count

                            dFirstDate = lSeekDates(0)
                            dLastDate = oSchedulerRecalculate.Classification.DateTo

                        ' OnlyFirstDay: the window ends at the area's first date.
                        Case modEnum.EnumTimeSeekRange.OnlyFirstDay

                            dFirstDate = oSchedulerRecalculate.Classification.DateFrom
                            dLastDate = lSeekDates(0)

                        ' BeforeDate: the window ends the day before the setting date, so a dDate
                        ' on the 10th gives an end on the 9th.
                        Case modEnum.EnumTimeSeekRange.BeforeDate

                            dFirstDate = oSchedulerRecalculate.Classification.DateFrom
                            dLastDate = oSchedulerRecalculate.SeekSettings.dDate.AddDays(-1)

                        ' FromDate runs from dFirstDateRecalculate to the classification end.
                        ' OptionalPeriod starts and ends on dDate, a single-day window.
                        Case modEnum.EnumTimeSeekRange.FromDate, modEnum.EnumTimeSeekRange.OptionalPeriod

                            dFirstDate = oSchedulerRecalculate.SeekSettings.dDate

                            If oSchedulerRecalculate.SeekSettings.SeekRange = modEnum.EnumTimeSeekRange.FromDate Then
                                dFirstDate = oSchedulerRecalculate.SeekSettings.dFirstDateRecalculate
                                dLastDate = oSchedulerRecalculate.Classification.DateTo
                            Else
                                dLastDate = oSchedulerRecalculate.SeekSettings.dDate
                            End If

                            Select Case oSchedulerRecalculate.SchedulerDetails(i).TimeType

                                ' TimeType 2 and 3 get no preloaded slots; their times are
                                ' searched fresh on each date.
                                Case 2, 3

                                Case Else

                                    ' For other types, dFirstDate becomes the date of the area's
                                    ' first existing entry. If the area has none, it stays at the
                                    ' value set just above.
                                    For nIndex = 0 To olContractTimes.Count - 1
                                        If olContractTimes(nIndex).IDArea = oSchedulerRecalculate.SchedulerDetails(i).IDArea Then
                                            dFirstDate = olContractTimes(nIndex).Date
                                            Exit For
                                        End If
                                    Next

                                    ' Preloading happens only when that first entry lies before
                                    ' the recalculation start. Entries from the recalculated part
                                    ' are not turned into slots here.
                                    If dFirstDate < oSchedulerRecalculate.SeekSettings.dFirstDateRecalculate Then

                                        nKey = oSchedulerRecalculate.SchedulerDetails(i).IDArea

                                        For nIndex = olContractTimes.Count - 1 To 0 Step -1

                                            If olContractTimes(nIndex).IDArea = nKey AndAlso olContractTimes(nIndex).Date = dFirstDate Then

                                                oSlot = New ItemKey
                                                oSlot.Index = nIndex
                                                oSlot.RangeIndex = -1
                                                oSlot.TimeID = olContractTimes(nIndex).Time
                                                oSlot.TimeValue = 0
                                                nTimesIndex = olTimes.FindIndex(
                                                    Function(cT As modStructure.S_Times)
                                                        Return cT.IDArea = nKey AndAlso cT.ID = oSlot.TimeID
                                                    End Function)
                                                If nTimesIndex >= 0 Then
                                                    oSlot.TimeValue = CLng(Val(olTimes(nTimesIndex).Times))
                                                End If
                                                lValidSlots.Add(oSlot)

                                                ' An entry is removed from olContractTimes only when
                                                ' _TimesValidityGetIndex finds no index for its date
                                                ' and time. Entries that still find one stay in the
                                                ' list and are also kept as preloaded slots.
                                                If _TimesValidityGetIndex(dFirstDate, olContractTimes(nIndex).Time, oarrTimesValidity) < 0 Then
                                                    olContractTimes.RemoveAt(nIndex)
                                                End If

                                            End If

                                        Next

                                    End If

                            End Select

                    End Select

                    ' The outer If has already ensured at least one date, so this always runs. It
                    ' finds dFrom, the first date whose notes are replaced.
                    If lSeekDates.Count > 0 Then

                        ' dFrom defaults to the area's first date, and dTo is the window end
                        ' chosen by the Select above.
                        dFrom = lSeekDates(0)
                        dTo = dLastDate

                        ' dFrom becomes the first date that will be recalculated. Without
                        ' recalculation that is the first date; otherwise it is the first date on
                        ' or after dFirstDateRecalculate. For FromSecondDay with TimeType 1, index
                        ' 0 is skipped. If no date qualifies, dFrom stays at the first area date.
                        For nDateIndex = 0 To lSeekDates.Count - 1
                            If Not bRecalculate OrElse lSeekDates(nDateIndex) >= oSchedulerRecalculate.SeekSettings.dFirstDateRecalculate Then
                                If oSchedulerRecalculate.SeekSettings.SeekRange = modEnum.EnumTimeSeekRange.FromSecondDay Then
                                    If oSchedulerRecalculate.SchedulerDetails(i).TimeType = 1 AndAlso nDateIndex = 0 Then
                                        Continue For
                                    End If
                                End If
                                dFrom = lSeekDates(nDateIndex)
                                Exit For
                            End If
                        Next

                        ' Old notes dated within dFrom..dTo are removed in runs, walking backward.
                        ' For dates [d1, d5, d6, d7] and a window d5..d7: at index 3 the inner
                        ' loop stops at index 0 (d1), and RemoveRange(1, 3) drops indices 1 to 3.
                        ' If the run reaches the list start, nPos ends at -1 and the removal
                        ' starts at 0.
                        For nIndex = lResults.Count - 1 To 0 Step -1

                            If lResults(nIndex).dDate >= dFrom AndAlso lResults(nIndex).dDate <= dTo Then

                                For nPos = nIndex To 0 Step -1
                                    If lResults(nPos).dDate < dFrom OrElse lResults(nPos).dDate > dTo Then
                                        Exit For
                                    End If
                                Next

                                lResults.RemoveRange(nPos + 1, nIndex - nPos)

                                ' Setting nIndex to nPos + 1 makes the Next decrement resume at
                                ' nPos, the first note outside the run, so no note is skipped.
                                nIndex = nPos + 1

                            End If

                        Next

                    End If

                    ' Rotation anchors and the previous day's slots reset per detail; rotation
                    ' never carries across details.
                    Erase aRotation
                    ReDim aRotation(-1)

                    lPrevSlots.Clear()

                    For nDateIndex = 0 To lSeekDates.Count - 1

                        ' nDayCount counts the entries added for the current date.
                        nDayCount = 0

                        bCheck = True

                        ' While recalculating, dates before the recalculation start are not
                        ' searched. Only existing entries of this detail on that date are counted
                        ' into nCount, which keeps the material cycle aligned with what is already
                        ' placed.
                        If bRecalculate AndAlso lSeekDates(nDateIndex) < oSchedulerRecalculate.SeekSettings.dFirstDateRecalculate Then

                            bCheck = False

                            lDayTimes.Clear()

                            Dim oDayDetail As modStructure.S_ContractSchedulerDetail = oSchedulerRecalculate.SchedulerDetails(i)

                            lDayTimes = olContractTimes.FindAll(
                                Function(cT As modStructure.S_ContractTime)
                                    Return cT.Date = lSeekDates(nDateIndex) AndAlso cT.IDArea = oDayDetail.IDArea AndAlso cT.IDSchedulerDet = oDayDetail.ID
                                End Function)

                            nCount += lDayTimes.Count

                            lDayTimes.Clear()

                        End If

                        If bCheck Then

                            ' Materials valid on this date for the area go into lMaterials.
                            ' BuildDateSegments derives lRecords from them, and ResolveCyclicIndex
                            ' reads both when an entry needs a material.
                            FilterMaterials(lSeekDates(nDateIndex), lMaterials, oSchedulerRecalculate.SchedulerDetails(i).IDArea, oSchedulerRecalculate.Materials, oSchedulerRecalculate.MaterialValidity)

                            BuildDateSegments(lSeekDates(nDateIndex), lMaterials, lRecords, oSchedulerRecalculate.Classification.MatRotation)

                            ' Only TimeType 2 and 3 turn bCheck back on. For every other type it
                            ' stays False, because the nDateIndex test can only set False. Those
                            ' types therefore always take the replay branch at the matching Else.
                            bCheck = False

                            Select Case oSchedulerRecalculate.SchedulerDetails(i).TimeType
                                Case 2
                                    bCheck = True
                                Case 3
                                    bCheck = True
                                Case Else
                                    If Not (oSchedulerRecalculate.SeekSettings.SeekRange = modEnum.EnumTimeSeekRange.FromSecondDay) And nDateIndex = 0 Then
                                        bCheck = False
                                    End If
                            End Select

                            If bCheck Then

                                ' The previous day's picks become the rotation source only if
                                ' there were any. A date without picks leaves lPrevSlots from the
                                ' last date that had some.
                                If lValidSlots.Count > 0 Then
                                    lPrevSlots.Clear()
                                    lPrevSlots.AddRange(lValidSlots)
                                End If

                                lValidSlots.Clear()

                                lItems.Clear()

                                ' nKey again holds the area ID for the lambdas that follow. Later
                                ' code inside this block reuses nKey for other values, so each
                                ' lambda reads it at the moment it is built and run.
                                nKey = oSchedulerRecalculate.SchedulerDetails(i).IDArea

                                ' Item records of this area and date carry the usage counts
                                ' (customer, category, subcategory, number and length used) that
                                ' the filters and conditions read.
                                lItems = lAllItems.FindAll(
                                    Function(cR As ItemRecord)
                                        Return cR.IDArea = nKey AndAlso cR.DayDate = lSeekDates(nDateIndex)
                                    End Function)

                                ' Only requests whose DetailIndex equals the current detail
                                ' position are served here.
                                For nRequestIndex = 0 To lSlotRequests.Count - 1

                                    If lSlotRequests(nRequestIndex).DetailIndex = i Then

                                        ' Validity periods covering the date; only the first one
                                        ' found is used.
                                        oValids = oSchedulerRecalculate.SchedulerValids.Where(
                                            Function(cV As modStructure.S_ContractSchedulerValid)
                                                Return cV.DateFrom <= lSeekDates(nDateIndex) AndAlso cV.DateTo >= lSeekDates(nDateIndex)
                                            End Function)

                                        ' GenerationMode 0 leaves Free out of the quantity. For
                                        ' example, Pay 3 and Free 1 give 3 in mode 0 and 4
                                        ' otherwise. This applies only to requests without a set
                                        ' (TimeID 0) and outside OptionalPeriod, and the request
                                        ' is written back so later code sees the new Quantity.
                                        Dim bNoFree As Boolean = oSchedulerRecalculate.Classification.GenerationMode = 0

                                        If oValids.Count > 0 Then
                                            oValid = oValids.First
                                            oRequest = lSlotRequests(nRequestIndex)
                                            If oRequest.TimeID = 0 AndAlso oSchedulerRecalculate.SeekSettings.SeekRange <> modEnum.EnumTimeSeekRange.OptionalPeriod Then
                                                oRequest.Quantity = oValid.Pay + If(bNoFree, 0, oValid.Free)
                                            End If
                                            lSlotRequests(nRequestIndex) = oRequest
                                        End If

                                        lTimes.Clear()

                                        ' A positive TimeID names a set whose Type decides the
                                        ' candidates. Type 0 lists time IDs, each with a weekday
                                        ' mask. Type 1 takes a numeric range. A set that is not
                                        ' found, or another Type, leaves lTimes empty, and the
                                        ' request is then skipped without a note.
                                        If lSlotRequests(nRequestIndex).TimeID > 0 Then

                                            nSetIndex = lSets.FindIndex(
                                                Function(cS As modStructure.S_Sets)
                                                    Return cS.ID = lSlotRequests(nRequestIndex).TimeID
                                                End Function)

                                            If nSetIndex >= 0 Then

                                                Select Case lSets(nSetIndex).Type

                                                    Case 0

                                                        Dim lAreaIds As New List(Of Long)

                                                        Try

                                                            ' ListTime and ListDay are split by the same
                                                            ' separator, position by position. If there are
                                                            ' fewer day masks than times, aDays is enlarged and
                                                            ' the empty slots get a default mask. For example,
                                                            ' three times and one mask leave the last three
                                                            ' elements filled with the default.
                                                            If Not String.IsNullOrEmpty(lSets(nSetIndex).ListTime) AndAlso Not String.IsNullOrEmpty(lSets(nSetIndex).ListTime.Trim) Then

                                                                aListTimes = lSets(nSetIndex).ListTime.Trim.Split(StringTable.GetString(2006589918), StringSplitOptions.None)
                                                                aDays = lSets(nSetIndex).ListDay.Trim.Split(StringTable.GetString(2006589918), StringSplitOptions.None)

                                                                If aDays.Length < aListTimes.Length Then
                                                                    ReDim Preserve aDays(aListTimes.Length)
                                                                    For nIndex = 0 To aDays.Length - 1
                                                                        If String.IsNullOrEmpty(aDays(nIndex)) Then
                                                                            aDays(nIndex) = StringTable.GetString(2006630258)
                                                                        End If
                                                                    Next
                                                                End If

                                                                For nIndex = 0 To aListTimes.Length - 1
                                                                    If Not String.IsNullOrEmpty(aListTimes(nIndex)) Then
                                                                        ' The mask character at position DayOfWeek (Sunday
                                                                        ' 0, Monday 1) must equal a fixed marker for the
                                                                        ' time to apply on this date. A mask shorter than
                                                                        ' DayOfWeek + 1 throws, and the Catch below keeps
                                                                        ' whatever IDs were gathered before.
                                                                        If aDays(nIndex).Substring(lSeekDates(nDateIndex).DayOfWeek, 1) = StringTable.GetString(2006589943) Then
                                                                            lAreaIds.Add(CLng(Val(aListTimes(nIndex))))
                                                                        End If
                                                                    End If
                                                                Next

                                                                ' The split arrays are emptied so the next set
                                                                ' starts from nothing.
                                                                Erase aListTimes
                                                                Erase aDays
                                                                ReDim aListTimes(-1)
                                                                ReDim aDays(-1)

                                                            End If

                                                        Catch ex As Exception

                                                        End Try

                                                        ' The gathered IDs are resolved against olTimes of
                                                        ' this area. If no mask matched, lTimes stays empty.
                                                        If lAreaIds.Count > 0 Then
                                                            lTimes = olTimes.FindAll(
                                                                Function(cT As modStructure.S_Times)
                                                                    Return cT.IDArea = nKey AndAlso lAreaIds.Contains(cT.ID)
                                                                End Function)
                                                        End If

                                                    Case 1

                                                        ' Type 1 keeps area times whose numeric value lies
                                                        ' within TimeFrom..TimeTo, both ends included.
                                                        lTimes = olTimes.FindAll(
                                                            Function(cT As modStructure.S_Times)
                                                                Return cT.IDArea = nKey AndAlso
                                                                    Val(cT.Times) >= lSets(nSetIndex).TimeFrom AndAlso
                                                                    Val(cT.Times) <= lSets(nSetIndex).TimeTo
                                                            End Function)

                                                End Select

                                            End If

                                        Else

                                            ' Without a set, all area times are candidates except
                                            ' those whose Times text starts with a fixed prefix.
                                            ' Times with that prefix are also exempt from the
                                            ' numeric start, end and nearest-time tests elsewhere.
                                            lTimes = olTimes.FindAll(
                                                Function(cT As modStructure.S_Times)
                                                    Return cT.IDArea = nKey AndAlso Not cT.Times.StartsWith(StringTable.GetString(2006590923))
                                                End Function)

                                        End If

                                        If lTimes.Count > 0 Then

                                            ' aValidities keeps only validity rows covering the
                                            ' date. The placement loop below uses this filtered
                                            ' array, while the filter loop looks up the full
                                            ' oarrTimesValidity.
                                            aValidities = Array.FindAll(oarrTimesValidity,
                                                Function(cV As modStructure.S_TimesValidity)
                                                    Return cV.DateFrom <= lSeekDates(nDateIndex) AndAlso cV.DateTo >= lSeekDates(nDateIndex)
                                                End Function)

                                            ' Backward walk so RemoveAt does not disturb indices
                                            ' still to be visited. A time is dropped when any test
                                            ' sets bCheck.
                                            For nTimesIndex = lTimes.Count - 1 To 0 Step -1

                                                bCheck = False

                                                ' A time with no validity index on this date is
                                                ' dropped first.
                                                nValidityIndex = _TimesValidityGetIndex(lSeekDates(nDateIndex), lTimes(nTimesIndex).ID, oarrTimesValidity)

                                                If nValidityIndex < 0 Then
                                                    bCheck = True
                                                End If

                                                If Not bCheck Then
                                                    ' Times already picked on this date, by an earlier
                                                    ' request of the same detail, are dropped so two
                                                    ' requests never share a time.
                                                    If lValidSlots.FindIndex(
                                                        Function(cK As ItemKey)
                                                            Return cK.TimeID = lTimes(nTimesIndex).ID
                                                        End Function) >= 0 Then
                                                        bCheck = True
                                                    End If
                                                End If

                                                ' On the classification's first day, numeric times
                                                ' before TimeStart are dropped. On its last day,
                                                ' times after TimeEnd are dropped unless TimeEnd
                                                ' reaches 86400000. Prefix-marked times pass both
                                                ' tests.
                                                If Not bCheck AndAlso
                                                    lSeekDates(nDateIndex) = oSchedulerRecalculate.Classification.DateFrom AndAlso
                                                    Not lTimes(nTimesIndex).Times.StartsWith(StringTable.GetString(2006590923)) AndAlso
                                                    Val(lTimes(nTimesIndex).Times) < oSchedulerRecalculate.Classification.TimeStart Then
                                                    bCheck = True
                                                End If

                                                If Not bCheck AndAlso
                                                    lSeekDates(nDateIndex) = oSchedulerRecalculate.Classification.DateTo AndAlso
                                                    Not lTimes(nTimesIndex).Times.StartsWith(StringTable.GetString(2006590923)) AndAlso
                                                    Val(lTimes(nTimesIndex).Times) > oSchedulerRecalculate.Classification.TimeEnd AndAlso
                                                    oSchedulerRecalculate.Classification.TimeEnd < 86400000 Then
                                                    bCheck = True
                                                End If

                                                ' Template checks run only when the detail has a
                                                ' template.
                                                If Not bCheck AndAlso oSchedulerRecalculate.SchedulerDetails(i).IDTemplate > 0 Then

                                                    oEntry = New ContractEntry

                                                    ' An item record matching the product's adv type is
                                                    ' preferred. Otherwise any record for the time is
                                                    ' used, with its adv type set to the product's and
                                                    ' its used length and number reset to zero.
                                                    nItemIndex2 = lItems.FindIndex(
                                                        Function(cR As ItemRecord)
                                                            Return cR.IDTime = lTimes(nTimesIndex).ID AndAlso cR.AdvType2 = oProduct.idAdvType
                                                        End Function)

                                                    If nItemIndex2 >= 0 Then
                                                        oEntry.Item = lItems(nItemIndex2)
                                                    End If

                                                    nItemIndex = lItems.FindIndex(
                                                        Function(cR As ItemRecord)
                                                            Return cR.IDTime = lTimes(nTimesIndex).ID
                                                        End Function)

                                                    If nItemIndex2 < 0 AndAlso nItemIndex >= 0 Then
                                                        oEntry.Item = lItems(nItemIndex)
                                                        With oEntry.Item
                                                            .AdvType2 = oProduct.idAdvType
                                                            .LengthUsed = 0
                                                            .NumberUsed = 0
                                                        End With
                                                    End If

                                                    If nItemIndex >= 0 Then

                                                        ' The times detail row must match both the validity
                                                        ' found at nValidityIndex and the product's adv
                                                        ' type. If none matches, Detail keeps default
                                                        ' values, so NrMax is 0 and no number limit applies.
                                                        nDetail = Array.FindIndex(oTimesDet,
                                                            Function(cD As modStructure.S_TimesDetail)
                                                                Return cD.IDValidity = oarrTimesValidity(nValidityIndex).ID AndAlso cD.IDAdvType = oProduct.idAdvType
                                                            End Function)

                                                        If nDetail >= 0 Then
                                                            oEntry.Detail = oTimesDet(nDetail)
                                                        End If

                                                        oEntry.TimeSlot = lTimes(nTimesIndex)

                                                        ' Only enabled, non-violable conditions of this
                                                        ' template with Min above zero filter here. Any hit
                                                        ' drops the time outright, before ranges are built.
                                                        For nIndex = 0 To oTimeSeekCheck.Length - 1

                                                            If oSchedulerRecalculate.SchedulerDetails(i).IDTemplate = oTimeSeekCheck(nIndex).oData.IDTemplate AndAlso
                                                                oTimeSeekCheck(nIndex).oData.bEnable AndAlso
                                                                Not oTimeSeekCheck(nIndex).oData.bViolation AndAlso
                                                                oTimeSeekCheck(nIndex).oData.Min > 0 Then

                                                                Select Case oTimeSeekCheck(nIndex).oData.Type

                                                                    ' Customer: a time whose item already has customer
                                                                    ' entries is dropped.
                                                                    Case modEnum.EnumTypeTemplateCondition.Customer

                                                                        If lItems(nItemIndex).CustomerCount > 0 Then
                                                                            bCheck = True
                                                                            Exit For
                                                                        End If

                                                                    ' Category: a time whose item already has category
                                                                    ' entries is dropped.
                                                                    Case modEnum.EnumTypeTemplateCondition.Category

                                                                        If lItems(nItemIndex).CategoryCount > 0 Then

                                                                            oTimeSeekCheck(nIndex).Value = oTimeSeekCheck(nIndex).oData.Min

                                                                            If oTimeSeekCheck(nIndex).oData.bEnable And Not oTimeSeekCheck(nIndex).oData.bViolation Then
                                                                                bCheck = True
                                                                                Exit For
                                                                            End If

                                                                            If IsSeekSatisfied(oTimeSeekCheck(nIndex), oSchedulerRecalculate, lTimes(nTimesIndex), lSeekDates(nDateIndex), olTimeEntries) Then
                                                                                bCheck = True
                                                                                Exit For
                                                                            End If

                                                                        End If

                                                                    ' Subcategory: a time whose item already has
                                                                    ' subcategory entries is dropped.
                                                                    Case modEnum.EnumTypeTemplateCondition.Subcategory

                                                                        If lItems(nItemIndex).SubcategoryCount > 0 Then
                                                                            bCheck = True
                                                                            Exit For
                                                                        End If

                                                                    ' Number limits: a time is dropped when one more
                                                                    ' entry would exceed the detail's NrMax, or the
                                                                    ' totals from CalculateTimesTotals. For example,
                                                                    ' NrMax 4 with NumberUsed 4 gives 5 > 4. A zero
                                                                    ' maximum means no limit.
                                                                    Case modEnum.EnumTypeTemplateCondition.Number_Used, modEnum.EnumTypeTemplateCondition.Number_Left

                                                                        If oEntry.Detail.NrMax > 0 AndAlso oEntry.Item.NumberUsed + 1 > oEntry.Detail.NrMax Then
                                                                            bCheck = True
                                                                            Exit For
                                                                        End If

                                                                        If Not bCheck Then

                                                                            CalculateTimesTotals(lSeekDates(nDateIndex), oEntry, aValidities, oTimesDet, lItems, nNrMax, nLengthMax, nNrUsed, nLengthUsed)

                                                                            If nNrMax > 0 AndAlso nNrUsed + 1 > nNrMax Then
                                                                                bCheck = True
                                                                                Exit For
                                                                            End If

                                                                        End If

                                                                End Select

                                                            End If

                                                        Next

                                                    End If

                                                End If

                                                ' The drop happens after all tests so that one
                                                ' RemoveAt per index is enough.
                                                If bCheck Then
                                                    lTimes.RemoveAt(nTimesIndex)
                                                End If

                                            Next

                                            ' An empty list after filtering produces a shortage
                                            ' note for the whole quantity at the matching Else.
                                            If lTimes.Count > 0 Then

                                                ' BuildIndexRanges fills lRanges from the quantity
                                                ' and the surviving times. Each range gets one pick
                                                ' per pass below, and nRange indexes these ranges in
                                                ' the anchors and slots.
                                                BuildIndexRanges(lSlotRequests(nRequestIndex).Quantity, lTimes, lRanges)

                                                Erase aRotation
                                                ReDim aRotation(-1)

                                                ' Rotation anchors exist only when there are
                                                ' previous-day slots and DailyRotation is positive.
                                                If lPrevSlots.Count > 0 AndAlso oSchedulerRecalculate.SchedulerDetails(i).DailyRotation > 0 Then

                                                    ReDim aRotation(lPrevSlots.Count - 1)

                                                    nRotCount = -1

                                                    For nIndex = 0 To lPrevSlots.Count - 1

                                                        ' Only previous slots produced by the same request,
                                                        ' whose SourceTime matches its TimeID, become
                                                        ' anchors.
                                                        If lPrevSlots(nIndex).SourceTime = lSlotRequests(nRequestIndex).TimeID Then

                                                            nPos = 0
                                                            nKey = Long.MaxValue

                                                            ' The previous time is sought in today's list by ID.
                                                            ' Otherwise the nearest numeric time is taken. For
                                                            ' example, a previous value 36000 against times
                                                            ' 30000, 37000 and 50000 gives differences 6000,
                                                            ' 1000 and 14000, so position 1 wins. Index 0 always
                                                            ' seeds the running minimum.
                                                            For nTimesIndex = 0 To lTimes.Count - 1

                                                                If lTimes(nTimesIndex).ID = lPrevSlots(nIndex).TimeID Then
                                                                    nPos = nTimesIndex
                                                                    Exit For
                                                                End If

                                                                If Not lTimes(nTimesIndex).Times.StartsWith(StringTable.GetString(2006590923)) Then
                                                                    If nTimesIndex = 0 OrElse Math.Abs(lPrevSlots(nIndex).TimeValue - CDbl(lTimes(nTimesIndex).Times)) < nKey Then
                                                                        nKey = CLng(Math.Abs(lPrevSlots(nIndex).TimeValue - CDbl(lTimes(nTimesIndex).Times)))
                                                                        nPos = nTimesIndex
                                                                    End If
                                                                End If

                                                            Next

                                                            nTimesIndex = nPos

                                                            If oSchedulerRecalculate.SchedulerDetails(i).DailyRotation > 0 Then

                                                                ' The loop finds the range that holds the anchor
                                                                ' position, so rotation stays inside that range.
                                                                For nRange = 0 To lRanges.Count - 1
                                                                    If nTimesIndex >= lRanges(nRange).StartIndex AndAlso nTimesIndex <= lRanges(nRange).EndIndex Then
                                                                        Exit For
                                                                    End If
                                                                Next

                                                                nPos = nPos - lRanges(nRange).StartIndex

                                                                bCheck = False

                                                                ' The loop steps forward DailyRotation times,
                                                                ' wrapping to the range start. For a range 2..5,
                                                                ' start 4 and rotation 2: 5, then 6 wraps to 2. The
                                                                ' wrap sets bCheck because the rotation is above 1
                                                                ' and the range holds more than one time.
                                                                For nCounter = 1 To oSchedulerRecalculate.SchedulerDetails(i).DailyRotation
                                                                    nTimesIndex += 1
                                                                    If nTimesIndex > lRanges(nRange).EndIndex Then
                                                                        nTimesIndex = lRanges(nRange).StartIndex
                                                                        If oSchedulerRecalculate.SchedulerDetails(i).DailyRotation > 1 AndAlso lRanges(nRange).EndIndex > lRanges(nRange).StartIndex Then
                                                                            bCheck = True
                                                                        End If
                                                                    End If
                                                                Next

                                                                If bCheck Then
                                                                    ' After a wrap, one more step is taken when the
                                                                    ' range length divides by the rotation, or when both
                                                                    ' are even. In the example, length 4 with rotation 2
                                                                    ' moves 2 on to 3, so today's target is index 3.
                                                                    If (lRanges(nRange).EndIndex - lRanges(nRange).StartIndex + 1) Mod oSchedulerRecalculate.SchedulerDetails(i).DailyRotation = 0 OrElse
                                                                        (lRanges(nRange).EndIndex - lRanges(nRange).StartIndex + 1) Mod 2 = 0 AndAlso oSchedulerRecalculate.SchedulerDetails(i).DailyRotation Mod 2 = 0 Then
                                                                        nTimesIndex += 1
                                                                        If nTimesIndex > lRanges(nRange).EndIndex Then
                                                                            nTimesIndex = lRanges(nRange).StartIndex
                                                                        End If
                                                                    End If
                                                                End If

                                                            End If

                                                            ' The anchor keeps today's target time, its numeric
                                                            ' value, the range, and in Index the position of the
                                                            ' source slot in lPrevSlots.
                                                            oSlot = New ItemKey
                                                            oSlot.TimeID = lTimes(nTimesIndex).ID
                                                            oSlot.TimeValue = CLng(Val(lTimes(nTimesIndex).Times))
                                                            oSlot.Index = nIndex
                                                            oSlot.RangeIndex = nRange
                                                            nRotCount += 1
                                                            aRotation(nRotCount) = oSlot

                                                        End If

                                                    Next

                                                    ' Unused array slots are trimmed. If no previous
                                                    ' slot matched, nRotCount stays -1 and the array
                                                    ' becomes empty. Sorting by time value sets the
                                                    ' order in which anchors are tested.
                                                    If aRotation.Length - 1 > nRotCount Then
                                                        ReDim Preserve aRotation(nRotCount)
                                                    End If

                                                    Array.Sort(aRotation,
                                                        Function(x As ItemKey, y As ItemKey)
                                                            Return x.TimeValue.CompareTo(y.TimeValue)
                                                        End Function)

                                                End If

                                                ' nCounter counts this request's picks across all
                                                ' ranges. nLastRange lets each range index be
                                                ' widened only once.
                                                nCounter = 0
                                                nLastRange = -1

                                                For nRange = 0 To lRanges.Count - 1

                                                    ' Anchor tied to this range, or -1. That choice
                                                    ' decides which matching path the search below
                                                    ' takes.
                                                    nRotIndex = Array.FindIndex(aRotation,
                                                        Function(cK As ItemKey)
                                                            Return cK.RangeIndex = nRange
                                                        End Function)

                                                    ' The material is picked cyclically from nCount. A
                                                    ' result of -1 means no material, and the Length
                                                    ' conditions then use the product's Val times 1000
                                                    ' as the duration.
                                                    nMaterial = ResolveCyclicIndex(lMaterials, lRecords, nDateIndex, nCount)

                                                    Erase aEntries
                                                    Erase aEntriesSorted
                                                    ' The arrays are sized to the range, then trimmed to
                                                    ' the entries actually kept. Times already marked
                                                    ' 1000000000 are skipped, so a fully used range
                                                    ' gives empty arrays and no pick.
                                                    ReDim aEntries(lRanges(nRange).EndIndex - lRanges(nRange).StartIndex)
                                                    ReDim aEntriesSorted(lRanges(nRange).EndIndex - lRanges(nRange).StartIndex)

                                                    nEntry = 0

                                                    For nTimesIndex = lRanges(nRange).StartIndex To lRanges(nRange).EndIndex

                                                        If Val(lTimes(nTimesIndex).Times) <> 1000000000 Then

                                                            oEntry = New ContractEntry
                                                            oEntry.TimeSlot = lTimes(nTimesIndex)

                                                            ' Here the validity comes from the date-filtered
                                                            ' aValidities, and the detail row is matched by
                                                            ' validity ID alone, not by adv type.
                                                            nValidityIndex = _TimesValidityGetIndex(lSeekDates(nDateIndex), lTimes(nTimesIndex).ID, aValidities)

                                                            If nValidityIndex >= 0 Then
                                                                nDetail = Array.FindIndex(oTimesDet,
                                                                    Function(cD As modStructure.S_TimesDetail)
                                                                        Return cD.IDValidity = aValidities(nValidityIndex).ID
                                                                    End Function)
                                                                If nDetail >= 0 Then
                                                                    oEntry.Detail = oTimesDet(nDetail)
                                                                End If
                                                            End If

                                                            ' Item lookup works as in the filter: the product's
                                                            ' adv type first, otherwise any record for the time
                                                            ' with usage reset.
                                                            nItemIndex = lItems.FindIndex(
                                                                Function(cR As ItemRecord)
                                                                    Return cR.IDTime = lTimes(nTimesIndex).ID AndAlso cR.AdvType2 = oProduct.idAdvType
                                                                End Function)

                                                            If nItemIndex >= 0 Then
                                                                oEntry.Item = lItems(nItemIndex)
                                                            Else
                                                                nItemIndex = lItems.FindIndex(
                                                                    Function(cR As ItemRecord)
                                                                        Return cR.IDTime = lTimes(nTimesIndex).ID
                                                                    End Function)
                                                                If nItemIndex >= 0 Then
                                                                    oEntry.Item = lItems(nItemIndex)
                                                                    With oEntry.Item
                                                                        .AdvType2 = oProduct.idAdvType
                                                                        .LengthUsed = 0
                                                                        .NumberUsed = 0
                                                                    End With
                                                                End If
                                                            End If

                                                            aEntries(nEntry) = oEntry
                                                            aEntriesSorted(nEntry) = oEntry
                                                            nEntry += 1

                                                        End If

                                                    Next

                                                    ReDim Preserve aEntries(nEntry - 1)
                                                    ReDim Preserve aEntriesSorted(nEntry - 1)

                                                    Erase aChecks
                                                    ReDim aChecks(-1)

                                                    ' aChecks holds the conditions of this detail's
                                                    ' template. An exception leaves it empty, and then
                                                    ' no condition constrains the pick.
                                                    Try
                                                        nKey = oSchedulerRecalculate.SchedulerDetails(i).IDTemplate
                                                        aChecks = Array.FindAll(oTimeSeekCheck,
                                                            Function(cC As modStructure.S_TimeSeek_Check)
                                                                Return cC.oData.IDTemplate = nKey
                                                            End Function).ToArray()
                                                    Catch ex As Exception

                                                    End Try

                                                    ' ConditionComparer orders the candidates in
                                                    ' aEntries by preference, and aEntriesSorted orders
                                                    ' them by numeric time. The comparer is released
                                                    ' right after sorting.
                                                    If aEntries.Length > 0 Then
                                                        oComparer = New ConditionComparer(aChecks)
                                                        Array.Sort(aEntries, oComparer)
                                                        oComparer.Release()
                                                        oComparer = Nothing
                                                        Array.Sort(aEntriesSorted,
                                                            Function(x As ContractEntry, y As ContractEntry)
                                                                Return Val(x.TimeSlot.Times).CompareTo(Val(y.TimeSlot.Times))
                                                            End Function)
                                                    End If

                                                    lDisabled.Clear()

                                                    ' Only enabled Category conditions reach the
                                                    ' Min..Max scan; the others continue. Value rises
                                                    ' from Min until some entry with category entries
                                                    ' fails IsSeekSatisfied, and then ends one lower.
                                                    ' For example, Min 1, Max 3 with a failure at 2
                                                    ' leaves Value 1. Setting nIndex to Max ends the
                                                    ' scan.
                                                    For nCond = 0 To aChecks.Length - 1

                                                        If aChecks(nCond).oData.bEnable Then

                                                            Select Case aChecks(nCond).oData.Type
                                                                Case modEnum.EnumTypeTemplateCondition.Category
                                                                Case modEnum.EnumTypeTemplateCondition.Subcategory
                                                                    Continue For
                                                                Case modEnum.EnumTypeTemplateCondition.Customer
                                                                    Continue For
                                                                Case Else
                                                                    Continue For
                                                            End Select

                                                            For nIndex = aChecks(nCond).oData.Min To aChecks(nCond).oData.Max

                                                                aChecks(nCond).Value = nIndex

                                                                For nTimesIndex = 0 To aEntries.Length - 1
                                                                    If aEntries(nTimesIndex).Item.CategoryCount > 0 AndAlso
                                                                        Not IsSeekSatisfied(aChecks(nCond), oSchedulerRecalculate, aEntries(nTimesIndex).TimeSlot, lSeekDates(nDateIndex), olTimeEntries) Then
                                                                        aChecks(nCond).Value = nIndex - 1
                                                                        nIndex = aChecks(nCond).oData.Max
                                                                        Exit For
                                                                    End If
                                                                Next

                                                            Next

                                                        End If

                                                    Next

                                                    ' Each Do pass scans aEntries in preference order,
                                                    ' skipping entries that fail an enabled condition.
                                                    ' The first passing entry that hits a rotation
                                                    ' anchor exactly ends the scan; otherwise the
                                                    ' closest one is kept. A failed pass relaxes one
                                                    ' condition and repeats.
                                                    Do

                                                        oBest.FirstStart = -1
                                                        oBest.SecondStart = -1

                                                        For nTimesIndex = 0 To aEntries.Length - 1

                                                            bCheck = True

                                                            For nCond = 0 To aChecks.Length - 1

                                                                If aChecks(nCond).oData.bEnable Then

                                                                    Select Case aChecks(nCond).oData.Type

                                                                        ' Customer and Subcategory block an entry whose item
                                                                        ' already has entries of that kind.
                                                                        Case modEnum.EnumTypeTemplateCondition.Customer

                                                                            If aEntries(nTimesIndex).Item.CustomerCount > 0 Then
                                                                                bCheck = False
                                                                            End If

                                                                        ' Category is tested with Value set to Min, and
                                                                        ' IsSeekSatisfied decides whether the entry may take
                                                                        ' it.
                                                                        Case modEnum.EnumTypeTemplateCondition.Category

                                                                            If aEntries(nTimesIndex).Item.CategoryCount > 0 Then
                                                                                aChecks(nCond).Value = aChecks(nCond).oData.Min
                                                                                If Not IsSeekSatisfied(aChecks(nCond), oSchedulerRecalculate, aEntries(nTimesIndex).TimeSlot, lSeekDates(nDateIndex), olTimeEntries) Then
                                                                                    bCheck = False
                                                                                Else
                                                                                    bCheck = True
                                                                                End If
                                                                            End If

                                                                        Case modEnum.EnumTypeTemplateCondition.Subcategory

                                                                            If aEntries(nTimesIndex).Item.SubcategoryCount > 0 Then
                                                                                bCheck = False
                                                                            End If

                                                                        ' The duration comes from the material or the
                                                                        ' product. For example, LengthMax 60000, LengthUsed
                                                                        ' 45000 and duration 20000 give 65000 > 60000, which
                                                                        ' blocks the entry. CalculateTimesTotals then adds a
                                                                        ' check against the overall length totals; zero
                                                                        ' maximums mean no limit.
                                                                        Case modEnum.EnumTypeTemplateCondition.Length_Used, modEnum.EnumTypeTemplateCondition.Length_Left

                                                                            nDuration = 0

                                                                            If nMaterial >= 0 Then
                                                                                nDuration = CInt(lMaterials(nMaterial).Duration)
                                                                            Else
                                                                                nDuration = CInt(oProduct.Val * 1000L)
                                                                            End If

                                                                            If aEntries(nTimesIndex).Detail.LengthMax > 0 AndAlso aEntries(nTimesIndex).Item.LengthUsed + nDuration > aEntries(nTimesIndex).Detail.LengthMax Then
                                                                                bCheck = False
                                                                            End If

                                                                            If bCheck Then
                                                                                CalculateTimesTotals(lSeekDates(nDateIndex), aEntries(nTimesIndex), aValidities, oTimesDet, lItems, nNrMax, nLengthMax, nNrUsed, nLengthUsed)
                                                                                If nLengthMax > 0 AndAlso nLengthUsed + nDuration > nLengthMax Then
                                                                                    bCheck = False
                                                                                End If
                                                                            End If

                                                                        ' As in the filter, one more entry must not exceed
                                                                        ' the detail's NrMax or the totals' maximum; zero
                                                                        ' means no limit.
                                                                        Case modEnum.EnumTypeTemplateCondition.Number_Used, modEnum.EnumTypeTemplateCondition.Number_Left

                                                                            If aEntries(nTimesIndex).Detail.NrMax > 0 AndAlso aEntries(nTimesIndex).Item.NumberUsed + 1 > aEntries(nTimesIndex).Detail.NrMax Then
                                                                                bCheck = False
                                                                            End If

                                                                            If bCheck Then
                                                                                CalculateTimesTotals(lSeekDates(nDateIndex), aEntries(nTimesIndex), aValidities, oTimesDet, lItems, nNrMax, nLengthMax, nNrUsed, nLengthUsed)
                                                                                If nNrMax > 0 AndAlso nNrUsed + 1 > nNrMax Then
                                                                                    bCheck = False
                                                                                End If
                                                                            End If

                                                                        ' Priority blocks the time when an existing entry on
                                                                        ' the same date and time has a higher priority than
                                                                        ' this classification.
                                                                        Case modEnum.EnumTypeTemplateCondition.Priority

                                                                            nKey = oSchedulerRecalculate.Classification.Priority

                                                                            nIndex = olTimeEntries.FindIndex(
                                                                                Function(cE As TimeEntry)
                                                                                    Return cE.Classification.Date = lSeekDates(nDateIndex) AndAlso
                                                                                        cE.Classification.Time = aEntries(nTimesIndex).TimeSlot.ID AndAlso
                                                                                        cE.Classification.Priority > nKey
                                                                                End Function)

                                                                            If nIndex >= 0 Then
                                                                                bCheck = False
                                                                            End If

                                                                        ' Distance compares list positions in lTimes. A
                                                                        ' candidate at index 5 with a pick at index 3 and
                                                                        ' Value 3 has a gap of 2 < 3 and is blocked.
                                                                        Case modEnum.EnumTypeTemplateCondition.Distance

                                                                            nPos = lTimes.FindIndex(
                                                                                Function(cT As modStructure.S_Times)
                                                                                    Return cT.ID = aEntries(nTimesIndex).TimeSlot.ID
                                                                                End Function)

                                                                            For nIndex = 0 To lValidSlots.Count - 1
                                                                                nKey = lTimes.FindIndex(
                                                                                    Function(cT As modStructure.S_Times)
                                                                                        Return cT.ID = lValidSlots(nIndex).TimeID
                                                                                    End Function)
                                                                                If Math.Abs(nPos - nKey) < aChecks(nCond).Value Then
                                                                                    bCheck = False
                                                                                    Exit For
                                                                                End If
                                                                            Next

                                                                    End Select

                                                                    If Not bCheck Then
                                                                        Exit For
                                                                    End If

                                                                End If

                                                            Next

                                                            If bCheck Then

                                                                ' The first passing entry of a pass starts the
                                                                ' comparison with no slots chosen.
                                                                If oBest.FirstStart = -1 AndAlso oBest.SecondStart = -1 Then

                                                                    oBest.FirstSlot = -1
                                                                    oBest.SecondSlot = -1

                                                                    ' With an anchor for this range, only that anchor is
                                                                    ' compared. A result of 0 takes the entry at once
                                                                    ' and ends the scan.
                                                                    If nRotIndex >= 0 Then

                                                                        nIndex = nRotIndex
                                                                        nKey = CLng(FindWrappedIndex(aEntries, aEntriesSorted, nTimesIndex, aRotation(nIndex).TimeID, False))

                                                                        If nKey = 0 Then
                                                                            oBest.FirstStart = nTimesIndex
                                                                            oBest.SecondStart = -1
                                                                            oBest.FirstSlot = nIndex
                                                                            Exit For
                                                                        End If

                                                                        ' Negative results compete by magnitude in the
                                                                        ' Second fields, and non-negative ones by value in
                                                                        ' the First fields.
                                                                        If nKey < 0 Then
                                                                            If oBest.SecondSlot < 0 OrElse Math.Abs(nKey) < Math.Abs(oBest.SecondDelta) Then
                                                                                oBest.SecondDelta = CInt(Math.Abs(nKey))
                                                                                oBest.SecondSlot = nIndex
                                                                                oBest.SecondStart = nTimesIndex
                                                                            End If
                                                                        ElseIf oBest.FirstSlot < 0 OrElse nKey < oBest.FirstDelta Then
                                                                            oBest.FirstDelta = CInt(nKey)
                                                                            oBest.FirstSlot = nIndex
                                                                            oBest.FirstStart = nTimesIndex
                                                                        End If

                                                                    Else

                                                                        ' Without any anchors the first passing entry is
                                                                        ' taken. Otherwise an exact match with an anchor of
                                                                        ' this range, by ID for prefix-marked times or by
                                                                        ' numeric value, ends the scan. Failing that, every
                                                                        ' anchor is compared through FindWrappedIndex.
                                                                        If aRotation.Length = 0 Then
                                                                            nIndex = 0
                                                                        ElseIf aEntries(nTimesIndex).TimeSlot.Times.StartsWith(StringTable.GetString(2006590923)) Then
                                                                            nIndex = Array.FindIndex(aRotation,
                                                                                Function(cK As ItemKey)
                                                                                    Return cK.TimeID = aEntries(nTimesIndex).TimeSlot.ID AndAlso cK.RangeIndex = nRange
                                                                                End Function)
                                                                        Else
                                                                            nIndex = Array.FindIndex(aRotation,
                                                                                Function(cK As ItemKey)
                                                                                    Return cK.TimeValue = CLng(Val(aEntries(nTimesIndex).TimeSlot.Times)) AndAlso cK.RangeIndex = nRange
                                                                                End Function)
                                                                        End If

                                                                        If nIndex >= 0 Then
                                                                            oBest.FirstStart = nTimesIndex
                                                                            oBest.SecondStart = -1
                                                                            oBest.FirstSlot = nIndex
                                                                            Exit For
                                                                        End If

                                                                        For nIndex = 0 To aRotation.Count - 1
                                                                            nKey = CLng(FindWrappedIndex(aEntries, aEntriesSorted, nTimesIndex, aRotation(nIndex).TimeID, True))
                                                                            If nKey < 0 Then
                                                                                If oBest.SecondSlot < 0 OrElse Math.Abs(nKey) < Math.Abs(oBest.SecondDelta) Then
                                                                                    oBest.SecondDelta = CInt(Math.Abs(nKey))
                                                                                    oBest.SecondSlot = nIndex
                                                                                    oBest.SecondStart = nTimesIndex
                                                                                End If
                                                                            ElseIf oBest.FirstSlot < 0 OrElse nKey < oBest.FirstDelta Then
                                                                                oBest.FirstDelta = CInt(nKey)
                                                                                oBest.FirstSlot = nIndex
                                                                                oBest.FirstStart = nTimesIndex
                                                                            End If
                                                                        Next

                                                                    End If

                                                                ElseIf nRotIndex >= 0 Then

                                                                    nIndex = nRotIndex
                                                                    nKey = CLng(FindWrappedIndex(aEntries, aEntriesSorted, nTimesIndex, aRotation(nIndex).TimeID, False))

                                                                    If nKey = 0 Then
                                                                        oBest.FirstStart = nTimesIndex
                                                                        oBest.SecondStart = -1
                                                                        oBest.FirstSlot = nIndex
                                                                        oBest.SecondSlot = -1
                                                                        Exit For
                                                                    End If

                                                                    If nKey < 0 Then
                                                                        If oBest.SecondSlot < 0 OrElse Math.Abs(nKey) < Math.Abs(oBest.SecondDelta) Then
                                                                            oBest.SecondDelta = CInt(Math.Abs(nKey))
                                                                            oBest.SecondSlot = nIndex
                                                                            oBest.SecondStart = nTimesIndex
                                                                        End If
                                                                    ElseIf oBest.FirstSlot < 0 OrElse nKey < oBest.FirstDelta Then
                                                                        oBest.FirstDelta = CInt(nKey)
                                                                        oBest.FirstSlot = nIndex
                                                                        oBest.FirstStart = nTimesIndex
                                                                    End If

                                                                Else

                                                                    ' Later entries in a range without its own anchor
                                                                    ' match any anchor regardless of range. With no
                                                                    ' anchors at all nothing matches and no anchor is
                                                                    ' compared, so the first passing entry stays chosen.
                                                                    If aEntries(nTimesIndex).TimeSlot.Times.StartsWith(StringTable.GetString(2006590923)) Then
                                                                        nIndex = Array.FindIndex(aRotation,
                                                                            Function(cK As ItemKey)
                                                                                Return cK.TimeID = aEntries(nTimesIndex).TimeSlot.ID
                                                                            End Function)
                                                                    Else
                                                                        nIndex = Array.FindIndex(aRotation,
                                                                            Function(cK As ItemKey)
                                                                                Return cK.TimeValue = CLng(Val(aEntries(nTimesIndex).TimeSlot.Times))
                                                                            End Function)
                                                                    End If

                                                                    If nIndex >= 0 Then
                                                                        oBest.FirstStart = nTimesIndex
                                                                        oBest.SecondStart = -1
                                                                        oBest.FirstSlot = nIndex
                                                                        oBest.SecondSlot = -1
                                                                        Exit For
                                                                    End If

                                                                    nKey = 0
                                                                    nPos = 0

                                                                    For nIndex = 0 To aRotation.Count - 1
                                                                        nKey = CLng(FindWrappedIndex(aEntries, aEntriesSorted, nTimesIndex, aRotation(nIndex).TimeID, True))
                                                                        If nKey < 0 Then
                                                                            If oBest.SecondSlot < 0 OrElse Math.Abs(nKey) < Math.Abs(oBest.SecondDelta) Then
                                                                                oBest.SecondDelta = CInt(Math.Abs(nKey))
                                                                                oBest.SecondSlot = nIndex
                                                                                oBest.SecondStart = nTimesIndex
                                                                            End If
                                                                        ElseIf oBest.FirstSlot < 0 OrElse nKey < oBest.FirstDelta Then
                                                                            oBest.FirstDelta = CInt(nKey)
                                                                            oBest.FirstSlot = nIndex
                                                                            oBest.FirstStart = nTimesIndex
                                                                        End If
                                                                    Next

                                                                End If

                                                            End If

                                                        Next

                                                        ' bCheck now means that a pick was made in this
                                                        ' pass.
                                                        bCheck = False

                                                        ' First wins unless Second exists, lies closer, and
                                                        ' First's delta exceeds 3600000. For example, First
                                                        ' 5000000 against Second 200 takes Second, while
                                                        ' First 3000000 keeps First. If only Second exists,
                                                        ' it is taken.
                                                        If oBest.FirstStart >= 0 OrElse oBest.SecondStart >= 0 Then

                                                            oSlot = New ItemKey
                                                            nTimesIndex = oBest.FirstStart
                                                            oSlot.Index = oBest.FirstSlot

                                                            If oBest.FirstStart >= 0 Then
                                                                If oBest.SecondSlot >= 0 AndAlso oBest.SecondDelta < oBest.FirstDelta AndAlso oBest.FirstDelta > 3600000 Then
                                                                    nTimesIndex = oBest.SecondStart
                                                                    oSlot.Index = oBest.SecondSlot
                                                                End If
                                                            Else
                                                                nTimesIndex = oBest.SecondStart
                                                                oSlot.Index = oBest.SecondSlot
                                                            End If

                                                            ' The slot remembers its range and source request,
                                                            ' so tomorrow's anchors can be rebuilt for the same
                                                            ' request.
                                                            oSlot.RangeIndex = nRange
                                                            oSlot.TimeID = aEntries(nTimesIndex).TimeSlot.ID
                                                            oSlot.TimeValue = CLng(Val(aEntries(nTimesIndex).TimeSlot.Times))
                                                            oSlot.SourceTime = lSlotRequests(nRequestIndex).TimeID

                                                            lValidSlots.Add(oSlot)

                                                            bCheck = True

                                                            ' nCount advances the material cycle. nDayCount
                                                            ' counts the entries of this date.
                                                            nCount += 1
                                                            nDayCount += 1

                                                            ' One TimeEntry is reused for every placement; each
                                                            ' Classification field is set before its value is
                                                            ' added, and every new entry gets Position 999.
                                                            oTimeEntry.Classification.ID = 0
                                                            oTimeEntry.Classification.IDAdvCategory = oSchedulerRecalculate.Classification.IDAdvCategory
                                                            oTimeEntry.Classification.IDSubCategory = oSchedulerRecalculate.Classification.IDSubCategory
                                                            oTimeEntry.Classification.IDContract = oSchedulerRecalculate.Classification.IDContract
                                                            oTimeEntry.Classification.IDCustomer = oSchedulerRecalculate.CustomerInfo.IDCustomer
                                                            oTimeEntry.Classification.Priority = oSchedulerRecalculate.Classification.Priority
                                                            oTimeEntry.Classification.IDSchedulerDet = oSchedulerRecalculate.SchedulerDetails(i).ID
                                                            oTimeEntry.Classification.IDArea = oSchedulerRecalculate.SchedulerDetails(i).IDArea
                                                            oTimeEntry.Classification.Date = lSeekDates(nDateIndex)
                                                            oTimeEntry.Classification.Time = aEntries(nTimesIndex).TimeSlot.ID

                                                            If nMaterial >= 0 Then
                                                                oTimeEntry.Classification.IDMaterial = lMaterials(nMaterial).ID
                                                            Else
                                                                oTimeEntry.Classification.IDMaterial = 0
                                                            End If

                                                            oTimeEntry.Classification.Position = 999

                                                            ' New entries go straight into olContractTimes, so
                                                            ' later details and the caller see them.
                                                            olContractTimes.Add(oTimeEntry.Classification)

                                                            ' If conditions had to be relaxed, the note lists
                                                            ' the type of each disabled condition, joined by the
                                                            ' separator.
                                                            If lDisabled.Count > 0 Then

                                                                oResult.dDate = lSeekDates(nDateIndex)
                                                                oResult.IDTime = oTimeEntry.Classification.Time
                                                                oResult.Note = StringTable.GetString(2006614542)

                                                                For nCond = 0 To lDisabled.Count - 1
                                                                    nIndex = aChecks(lDisabled(nCond)).oData.Type
                                                                    oResult.Note &= StringTable.GetString(2006589918) & CStr(nIndex)
                                                                Next

                                                                lResults.Add(oResult)

                                                            End If

                                                            ' Times 1000000000 marks the time used. It keeps its ID, so the
                                                            ' Distance check still finds the placed spot's position.
                                                            For nTimesIndex = 0 To lTimes.Count - 1
                                                                If lTimes(nTimesIndex).ID = oTimeEntry.Classification.Time Then
                                                                    Dim oUsedTime As modStructure.S_Times = lTimes(nTimesIndex)
                                                                    oUsedTime.Times = CStr(1000000000)
                                                                    lTimes(nTimesIndex) = oUsedTime
                                                                    Exit For
                                                                End If
                                                            Next

                                                            ' Counts toward this request's quantity, which is
                                                            ' compared after all ranges.
                                                            nCounter += 1

                                                        End If

                                                        ' A pick ends the pass, and the For loop moves on to
                                                        ' the next range.
                                                        If bCheck Then
                                                            Exit Do
                                                        End If

                                                        ' Without a pick, the last condition in aChecks that
                                                        ' is enabled, violable and of non-zero type is
                                                        ' disabled and recorded, and the pass repeats. When
                                                        ' none is left, nCond ends at -1 and the Do loop
                                                        ' stops.
                                                        For nCond = aChecks.Length - 1 To 0 Step -1
                                                            If aChecks(nCond).oData.bEnable AndAlso aChecks(nCond).oData.bViolation AndAlso aChecks(nCond).oData.Type <> 0 Then
                                                                aChecks(nCond).oData.bEnable = False
                                                                lDisabled.Add(nCond)
                                                                Exit For
                                                            End If
                                                        Next

                                                    Loop While nCond >= 0

                                                    ' If nothing could be picked even with every
                                                    ' violable condition relaxed, this range is widened
                                                    ' once to the whole list and retried. Stepping
                                                    ' nRange back makes the Next revisit it. nLastRange
                                                    ' stops a second widening of the same index, and the
                                                    ' widened range stays in lRanges.
                                                    If nCond < 0 AndAlso nRange > nLastRange Then
                                                        nLastRange = nRange
                                                        Dim oRange As DayRange = lRanges(nRange)
                                                        oRange.StartIndex = 0
                                                        oRange.EndIndex = lTimes.Count - 1
                                                        lRanges(nRange) = oRange
                                                        nRange -= 1
                                                    End If

                                                Next

                                                ' When picks fall short, unpicked anchors that have
                                                ' a range are added to lValidSlots as Forced. These
                                                ' add nothing to olContractTimes and only steer the
                                                ' next day's rotation. The note records the full
                                                ' shortfall; for example, quantity 3 with one pick
                                                ' reports 2.
                                                If nCounter < lSlotRequests(nRequestIndex).Quantity Then

                                                    nPos = 0

                                                    For nIndex = 0 To aRotation.Length - 1

                                                        If aRotation(nIndex).RangeIndex > -1 Then

                                                            If lValidSlots.FindIndex(
                                                                Function(cK As ItemKey)
                                                                    Return cK.TimeID = aRotation(nIndex).TimeID
                                                                End Function) < 0 Then

                                                                nPos += 1
                                                                oSlot = aRotation(nIndex)
                                                                oSlot.Forced = True
                                                                lValidSlots.Add(oSlot)

                                                                If nPos = lSlotRequests(nRequestIndex).Quantity - nCounter Then
                                                                    Exit For
                                                                End If

                                                            End If

                                                        End If

                                                    Next

                                                    oResult.dDate = lSeekDates(nDateIndex)
                                                    oResult.IDTime = 0
                                                    oResult.Note = StringTable.GetString(2006614655) & CStr(lSlotRequests(nRequestIndex).Quantity - nCounter) & StringTable.GetString(2006589918) & CStr(lSlotRequests(nRequestIndex).TimeID)
                                                    lResults.Add(oResult)

                                                End If

                                            Else

                                                ' Every candidate was filtered out, so the note
                                                ' reports the whole quantity for this request.
                                                oResult.dDate = lSeekDates(nDateIndex)
                                                oResult.IDTime = 0
                                                oResult.Note = StringTable.GetString(2006614655) & CStr(lSlotRequests(nRequestIndex).Quantity) & StringTable.GetString(2006589918) & CStr(lSlotRequests(nRequestIndex).TimeID)
                                                lResults.Add(oResult)

                                            End If

                                        End If

                                    End If

                                Next

                            Else

                                ' Replay branch: each carried slot is placed again on this date
                                ' unless it falls before TimeStart on the first day, after TimeEnd
                                ' on the last day, or has no validity index. Rejected slots are
                                ' counted into one note.
                                nRejected = 0

                                For nTimesIndex = 0 To lValidSlots.Count - 1

                                    bCheck = True

                                    If lSeekDates(nDateIndex) = oSchedulerRecalculate.Classification.DateFrom AndAlso
                                        lValidSlots(nTimesIndex).TimeValue < oSchedulerRecalculate.Classification.TimeStart Then
                                        bCheck = False
                                    End If

                                    If bCheck AndAlso
                                        lSeekDates(nDateIndex) = oSchedulerRecalculate.Classification.DateTo AndAlso
                                        lValidSlots(nTimesIndex).TimeValue > oSchedulerRecalculate.Classification.TimeEnd AndAlso
                                        oSchedulerRecalculate.Classification.TimeEnd < 86400000 Then
                                        bCheck = False
                                    End If

                                    If bCheck AndAlso _TimesValidityGetIndex(lSeekDates(nDateIndex), lValidSlots(nTimesIndex).TimeID, oarrTimesValidity) >= 0 Then

                                        ' As in the search, the material is resolved before nCount
                                        ' advances, so each entry takes the next position in the
                                        ' cycle.
                                        nMaterial = ResolveCyclicIndex(lMaterials, lRecords, nDateIndex, nCount)

                                        nCount += 1
                                        nDayCount += 1

                                        oTimeEntry.Classification.ID = 0
                                        oTimeEntry.Classification.IDAdvCategory = oSchedulerRecalculate.Classification.IDAdvCategory
                                        oTimeEntry.Classification.IDSubCategory = oSchedulerRecalculate.Classification.IDSubCategory
                                        oTimeEntry.Classification.IDContract = oSchedulerRecalculate.Classification.IDContract
                                        oTimeEntry.Classification.IDCustomer = oSchedulerRecalculate.CustomerInfo.IDCustomer
                                        oTimeEntry.Classification.Priority = oSchedulerRecalculate.Classification.Priority
                                        oTimeEntry.Classification.IDSchedulerDet = oSchedulerRecalculate.SchedulerDetails(i).ID
                                        oTimeEntry.Classification.IDArea = oSchedulerRecalculate.SchedulerDetails(i).IDArea
                                        oTimeEntry.Classification.Date = lSeekDates(nDateIndex)
                                        oTimeEntry.Classification.Time = lValidSlots(nTimesIndex).TimeID

                                        If nMaterial >= 0 Then
                                            oTimeEntry.Classification.IDMaterial = lMaterials(nMaterial).ID
                                        Else
                                            oTimeEntry.Classification.IDMaterial = 0
                                        End If

                                        oTimeEntry.Classification.Position = 999

                                        olContractTimes.Add(oTimeEntry.Classification)

                                    Else

                                        nRejected += 1

                                    End If

                                Next

                                If nRejected > 0 Then
                                    oResult.dDate = lSeekDates(nDateIndex)
                                    oResult.IDTime = 0
                                    ' The note carries the rejected count and time 0, since the
                                    ' slots can come from several times.
                                    oResult.Note = StringTable.GetString(2006614655) & CStr(nRejected) & StringTable.GetString(2006589918) & CStr(0)
                                    lResults.Add(oResult)
                                End If

                            End If

                        End If

                    Next

                Else

                    ' A detail without area dates is parsed and formatted again, so only its note
                    ' format can change.
                    ParseResultDetails(oSchedulerRecalculate.SchedulerDetails(i).Result, lResults)

                End If

                ' The detail is read, given the formatted notes, and assigned back into
                ' SchedulerDetails.
                oDetail = oSchedulerRecalculate.SchedulerDetails(i)
                oDetail.Result = FormatResultDetails(lResults)
                oSchedulerRecalculate.SchedulerDetails(i) = oDetail

            Next

            ' This is reached only when every detail finished without an exception.
            bResult = True

        Catch ex As Exception

        End Try

        ' The result is kept before cleanup. Only local arrays and lists are emptied;
        ' olContractTimes, olTimeEntries and the scheduler keep their changes.
        bReturn = bResult

        Erase aListTimes
        Erase aDays
        Erase aChecks
        Erase aEntries
        Erase aEntriesSorted
        Erase aRotation
        Erase aValidities

        lPrevSlots.Clear()
        lDisabled.Clear()
        lSeekDates.Clear()
        lSlotRequests.Clear()
        lSets.Clear()
        lTimes.Clear()
        lAllItems.Clear()
        lItems.Clear()
        lAreaDates.Clear()
        lValidSlots.Clear()
        lMaterials.Clear()
        lRecords.Clear()
        lRanges.Clear()
        lDayTimes.Clear()
        lResults.Clear()

        Return bReturn

    End Function

End Class
