' Assigns slot positions to new contract time entries in pTimeArray, fitting each one among the
' entries already booked in the same slot, and can write the shifted positions of stored rows back
' to the database. Existing entries come either from a query over the scheduler detail areas and
' the date range of the new entries or, when pList is given, from that list. The method first
' turns placeholder positions of 999 into odd provisional values and sorts both sets. Then, for
' each scheduler detail, it merges every new entry of that area into its slot, renumbers the slot
' as 2, 4, 6, … and copies the results into pTimeArray. The predicates passed to FindAll,
' FindIndex and RemoveAll are bound to the LoopCursor, which also holds the current entry and loop
' indexes, so th.Current and th.TemplateIndex are set before those calls.
Imports WelsaLio.Zelos._Data._DB_Sort

Partial Public Class CZelos

#Region "Optimize"

    ''' <summary>
    ''' pTimeArray is sorted and its Position fields are rewritten in place. A new entry that has
    ''' been placed is identified by the negative ID -(index + 1), where index is its place in
    ''' sorted order. pTimeSeek supplies the per-template Max and Min spacing. A non-Nothing pList
    ''' replaces the database query. Database updates happen only when pAllowWrite is True.
    ''' </summary>
    Private Function _ZeusLoadContractTimeMaster3(ByVal pAllowWrite As Boolean, _
                                               ByVal pParam As ContractSchedule, _
                                               ByVal pTimeSeek() As modStructure.S_TimeSeek_Check, _
                                               ByVal pList As List(Of TimeEntry), _
                                               ByRef pTimeArray() As modStructure.S_ContractTime) As Boolean

        Dim th As LoopCursor

        th = New LoopCursor(th)

        th.Param = pParam

        Dim tCZelos_ScheduleList_Sort() As Placement
        Dim tInsList As List(Of TimeEntry)
        Dim tSortArray() As Placement
        ' Placement is used as a structure here: it is reset with Nothing, and fields are assigned
        ' directly on array elements created by Array.Resize, which would have no instance to
        ' assign to if it were a class.
        Dim tNoSortArray As Placement = Nothing

        tInsList = New List(Of TimeEntry)

        th.Candidates = New List(Of Placement)
        Dim pRndPosition As List(Of Integer) = New List(Of Integer)

        Dim tCZelos_Retirement_List As List(Of TimeEntry) = New List(Of TimeEntry)
        Dim tCZelos_Retirement_List_Modified As List(Of TimeEntry) = New List(Of TimeEntry)

        Dim tDtr() As DataRow = Nothing
        Array.Resize(tDtr, 0)

        Array.Resize(tSortArray, 0)

        Dim tBestPosition As List(Of Integer) = New List(Of Integer)
        Dim tNoShiftPosition As List(Of Placement) = New List(Of Placement)

        Dim r As Random = New Random()

        th.AreaIds = New List(Of Long)

        ' tParamPass picks the branch of the Select Case below. With 2, the code runs the spacing
        ' search by advertiser category. With 0 or 1, it runs the weighted candidate search.
        Dim tParamPass As Integer = 2
        Dim tPeriod() As Integer
        Dim tMaxPosition, i, x, _
            tBestWeight1, _
            tBestWeight2 As Integer
        Dim tPeriodNoWrite As Boolean

        Dim tMinPosition As Integer = 5

        Dim j As Integer
        Dim tFuncList As Integer = 2
        Dim tSeekWeight, tRecheckWeight As Integer


        Dim tMaxPosition_Array As Integer

        Dim tBestWeight As Integer

        Dim tSeekFlag As Integer

        Dim tDay As TimeSpan
        Dim tMinDate As Date = Date.MinValue
        Dim tMaxDate As Date = Date.MinValue

        ' One pass does three things. It finds the earliest and latest dates among the new
        ' entries, seeds _Order from Priority, and notes whether any entry still carries the
        ' placeholder position 999.
        For th.EntryIndex = 0 To pTimeArray.Length - 1
            pTimeArray(th.EntryIndex)._Order = pTimeArray(th.EntryIndex).Priority
            If th.EntryIndex = 0 OrElse Date.Compare(tMinDate, pTimeArray(th.EntryIndex).Date) > 0 Then
                tMinDate = pTimeArray(th.EntryIndex).Date
            End If
            If th.EntryIndex = 0 OrElse Date.Compare(tMaxDate, pTimeArray(th.EntryIndex).Date) < 0 Then
                tMaxDate = pTimeArray(th.EntryIndex).Date
            End If
            If pTimeArray(th.EntryIndex).Position = 999 Then
                tPeriodNoWrite = True
            End If
        Next

        ' The area IDs of every scheduler detail become the IN list of the query. With no details
        ' the list is an empty string.
        For th.EntryIndex = 0 To th.Param.SchedulerDetails.Count - 1
            th.AreaIds.Add(th.Param.SchedulerDetails(th.EntryIndex).IDArea)
        Next

        Dim tAreaList As String
        Dim tSQL As String

        If th.AreaIds.Count > 0 Then
            tAreaList = System.String.Join(",", th.AreaIds)
        Else
            tAreaList = String.Empty
        End If

        ' Without a caller list, existing entries are read for all detail areas, limited to dates
        ' between the earliest and latest new entry.
        If pList Is Nothing Then
            tSQL = _Table.ContractTime & " WHERE ("
            tSQL = tSQL & _Table.ContractSchedulerDetail & ".ID_Area"
            tSQL = tSQL & " IN (" & tAreaList & ")"
            ' For the OptionalPeriod seek range, the classification condition is left out of the
            ' WHERE clause.
            If th.Param.SeekSettings.SeekRange <> modEnum.EnumTimeSeekRange.OptionalPeriod Then
                tSQL = tSQL & " AND " & th.Param.Classification.ID
            End If
            tSQL = tSQL & " AND Date >= " & Database._Conv_DateTimeToStr(tMinDate) & _
                    " AND Date <= " & Database._Conv_DateTimeToStr(tMaxDate)

            tSQL &= ")"

            Dim tDR As Integer
            Dim tIdx As Integer = -1
            Dim tLastDate As Date = Date.MinValue
            Dim tLastIDArea As Integer = 0
            ' Rows are read only when _TBL_Open returns a non-negative handle. Otherwise the
            ' existing list stays empty, and every new entry later starts a fresh slot at position
            ' 2.
            tDR = Database._TBL_Open(tSQL)
            If tDR >= 0 Then
                tDtr = Database._TBL_DataRow(tDR)
                For th.EntryIndex = 0 To tDtr.Length - 1
                    ' A row that fails to load is skipped silently. The catch block is empty, and
                    ' the Add below is not reached for that row.
                    Try
                        Call _Load(th.Current.Classification, tDtr(th.EntryIndex))
                        ' tIdx counts distinct dates within an area and restarts at -1 whenever
                        ' the area ID changes.
                        If tLastIDArea <> th.Current.Classification.IDArea Then
                            tLastIDArea = th.Current.Classification.IDArea
                            tIdx = -1
                        End If
                        If tIdx < 0 OrElse Date.Compare(th.Current.Classification.Date, tLastDate) <> 0 Then
                            tLastDate = th.Current.Classification.Date
                            tIdx += 1
                        End If

                        tCZelos_Retirement_List.Add(th.Current)
                    Catch
                    End Try
                Next
                tDtr = Nothing
                Array.Resize(tDtr, 0)
                Database._TBL_Close(tDR)
            End If
        Else
            ' With a caller list, the existing entries are taken from it through the cursor's
            ' InSameArea predicate, and the database is not queried.
            tCZelos_Retirement_List = pList.FindAll(AddressOf th.InSameArea)
        End If


        Dim tPriMin As Integer
        ' Existing entries get _Order from Priority as well, so the insertion by _Order further
        ' down compares both sides on the same scale.
        For th.EntryIndex = 0 To tCZelos_Retirement_List.Count - 1
            th.Current = tCZelos_Retirement_List(th.EntryIndex)
            th.Current.Classification._Order = th.Current.Classification.Priority
            tCZelos_Retirement_List(th.EntryIndex) = th.Current
        Next th.EntryIndex

        ' Placeholder positions are resolved only when at least one new entry had 999.
        If tPeriodNoWrite AndAlso Not tMinDate.Equals(Date.MinValue) Then

            tDay = tMaxDate.Subtract(tMinDate)

            ' The array has one cell per day offset from tMinDate, with the upper bound tDay.Days
            ' + 5 leaving spare cells. For example, entries 0, 2 and 3 days after tMinDate give
            ' tDay = 3 days and 9 cells.
            ReDim tPeriod(tDay.Days + 5)


            ' Marks each day offset that holds at least one new entry.
            For th.EntryIndex = 0 To pTimeArray.Length - 1
                tDay = pTimeArray(th.EntryIndex).Date.Subtract(tMinDate)
                j = tDay.Days
                tPeriod(j) = 1
            Next


            ' Replaces each mark with that day's rank among the occupied days, with tMaxPosition
            ' reused as the running counter. For example, occupied offsets 0, 2 and 3 become ranks
            ' 0, 1 and 2.
            tMaxPosition = 0
            For th.EntryIndex = 0 To tPeriod.Length - 1
                If tPeriod(th.EntryIndex) > 0 Then
                    tPeriod(th.EntryIndex) = tMaxPosition
                    tMaxPosition += 1
                End If
            Next


            ' Each placeholder gets the odd provisional position ((rank Mod (count + 1)) * 2) + 1.
            ' Here count is the number of existing entries matched by SameAreaTimePriorityDate.
            ' With count 2, ranks 0 to 4 give 1, 3, 5, 1, 3, so the spot rotates from day to day.
            ' Odd values sit between the even positions used when a slot is renumbered.
            For th.EntryIndex = 0 To pTimeArray.Length - 1
                If pTimeArray(th.EntryIndex).Position = 999 Then
                    th.Current.Classification = pTimeArray(th.EntryIndex)
                    tMaxPosition_Array = tCZelos_Retirement_List.FindAll(AddressOf th.SameAreaTimePriorityDate).Count
                    tDay = th.Current.Classification.Date.Subtract(tMinDate)
                    j = tDay.Days
                    tMaxPosition = ((tPeriod(j) Mod (tMaxPosition_Array + 1)) * 2) + 1
                    th.Current.Classification.Position = tMaxPosition
                    pTimeArray(th.EntryIndex) = th.Current.Classification
                End If
            Next

            tPeriod = Nothing

        End If

        ' pTimeArray is sorted once here and never reordered afterwards. This keeps index j below
        ' valid as the key behind the negative IDs -(j + 1).
        Array.Sort(pTimeArray, AddressOf ConsumerCache.[Default].CompareContractTimes)

        tCZelos_Retirement_List.Sort(AddressOf ConsumerCache.[Default].CompareScheduleKeys)
        Dim tFirstDateRecalculate As Boolean
        ' When a first recalculation date is set, new entries dated before it keep their positions
        ' in the loop below.
        If Not th.Param.SeekSettings.dFirstDateRecalculate.Equals(Date.MinValue) Then
            tFirstDateRecalculate = True
        End If
        ' Each scheduler detail is processed in turn. During a detail's pass, only new entries in
        ' that detail's area are placed.
        For th.TemplateIndex = 0 To th.Param.SchedulerDetails.Count - 1
            ' Entries placed for an earlier detail are not existing entries for this one.
            tCZelos_Retirement_List.RemoveAll(Function(e As TimeEntry) e.Classification.ID < 0)

            ' These defaults apply when no seek check matches the template: a target spacing of 5
            ' and a lower bound of 1. A matching pTimeSeek entry replaces them with oData.Max and
            ' oData.Min, and the lower bound is raised to at least 1.
            tMaxPosition_Array = 5
            tFuncList = 1

            tSeekFlag = Array.FindIndex(Of modStructure.S_TimeSeek_Check)(pTimeSeek, _
                                                                                 AddressOf th.MatchesTemplate)
            If tSeekFlag >= 0 Then
                tMaxPosition_Array = pTimeSeek(tSeekFlag).oData.Max
                If tParamPass = 2 Then
                    tFuncList = System.Math.Max(1, pTimeSeek(tSeekFlag).oData.Min)
                End If
            End If

            ' j walks the sorted new entries. Its value also becomes the entry's negative ID once
            ' the entry is placed.
            For j = 0 To pTimeArray.Count - 1
                Dim tPosStop As Boolean = False
                If th.Param.SchedulerDetails(th.TemplateIndex).IDArea = pTimeArray(j).IDArea Then
                    tPosStop = True
                    ' Entries in this area dated before dFirstDateRecalculate are not
                    ' repositioned.
                    If tFirstDateRecalculate AndAlso Date.Compare(pTimeArray(j).Date, th.Param.SeekSettings.dFirstDateRecalculate) < 0 Then
                        tPosStop = False
                    End If
                End If

                If tPosStop Then
                    ' The cursor's current entry is the reference that the slot and category
                    ' predicates below compare against.
                    th.Current.Classification = pTimeArray(j)
                    tInsList.Clear()
                    ' tInsList holds the existing entries matched by SameDateAreaTime, which form
                    ' the slot the new entry joins, kept in CompareScheduleKeys order.
                    tInsList = tCZelos_Retirement_List.FindAll(AddressOf th.SameDateAreaTime)
                    If tInsList.Count > 0 Then
                        Dim tPosAdv As Integer

                        ' A spacing search runs only when the slot already holds an entry matched
                        ' by SameAdvCategoryAsReference. Otherwise the Else branch places the
                        ' entry purely by _Order.
                        tPosAdv = tInsList.FindIndex(AddressOf th.SameAdvCategoryAsReference)
                        If tPosAdv >= 0 Then
                            Select Case tParamPass
                                Case 0, 1

                                    ' Finds the insertion index. The scan stops at the first entry
                                    ' with a higher priority, or with equal priority and a larger
                                    ' position. If no entry stops it, th.EntryIndex ends at
                                    ' tInsList.Count and the entry is appended.
                                    For th.EntryIndex = 0 To tInsList.Count - 1

                                        tPriMin = tInsList(th.EntryIndex).Classification.Priority


                                        If tPriMin = th.Current.Classification.Priority Then
                                            If tInsList(th.EntryIndex).Classification.Position <= th.Current.Classification.Position Then

                                            Else
                                                Exit For
                                            End If
                                        ElseIf tPriMin > th.Current.Classification.Priority Then
                                            Exit For
                                        End If
                                    Next

                                    ' The flag is raised while th.Current goes into the list and
                                    ' lowered afterwards, so the new entry can be told apart from
                                    ' existing ones.
                                    th.Current.IsInserted = True


                                    If th.EntryIndex >= tInsList.Count Then
                                        tInsList.Add(th.Current)
                                    Else
                                        tInsList.Insert(th.EntryIndex, th.Current)
                                    End If

                                    th.Current.IsInserted = False

                                    ' Candidates receive Order values 1 to n in their current slot
                                    ' sequence.
                                    Array.Resize(tCZelos_ScheduleList_Sort, 0)
                                    Array.Resize(tCZelos_ScheduleList_Sort, tInsList.Count)
                                    For th.EntryIndex = 0 To tInsList.Count - 1
                                        tCZelos_ScheduleList_Sort(th.EntryIndex).Entry = tInsList(th.EntryIndex)
                                        tCZelos_ScheduleList_Sort(th.EntryIndex).Order = th.EntryIndex + 1
                                    Next th.EntryIndex

                                    th.Candidates.Clear()
                                    th.Candidates.AddRange(tCZelos_ScheduleList_Sort)

                                    ' tNoShiftPosition starts as n empty placements to be filled
                                    ' one round at a time. pRndPosition keeps each candidate's
                                    ' original index, aligned with Candidates.
                                    pRndPosition.Clear()
                                    tNoShiftPosition.Clear()
                                    tNoSortArray = Nothing
                                    For th.EntryIndex = 0 To th.Candidates.Count - 1
                                        tNoShiftPosition.Add(tNoSortArray)
                                        pRndPosition.Add(th.EntryIndex)
                                    Next th.EntryIndex

                                    Dim tRecheckNext As Integer = 0
                                    Dim tRecheckBestWeight As Boolean = True

                                    Do
                                        ' Each round fills the first placement accepted by
                                        ' IsZeroFlag. 2000 is the starting value that any lower
                                        ' CountAvailableSlots result beats.
                                        tPosAdv = tNoShiftPosition.FindIndex(AddressOf ConsumerCache.[Default].IsZeroFlag)
                                        tRecheckWeight = 2000
                                        tBestWeight = 0
                                        tBestPosition.Clear()
                                        Dim tFirstBestPos As Boolean = False

                                        ' Spacing levels are tried from tMaxPosition_Array down to
                                        ' tFuncList. Among candidates accepted by IsSlotAvailable,
                                        ' the lowest CountAvailableSlots result wins. On an equal
                                        ' result, a candidate with the same same-category count is
                                        ' added as a tie, and a larger count replaces the list.
                                        For tSeekWeight = tMaxPosition_Array To tFuncList Step -1
                                            For th.EntryIndex = 0 To th.Candidates.Count - 1 '' get best position
                                                If Not IsSlotAvailable(tPosAdv, tSeekWeight, th.EntryIndex, th.Candidates, tNoShiftPosition) Then

                                                    ' After each fill, the first rejection only clears
                                                    ' tRecheckBestWeight. Later rejections are counted,
                                                    ' and every 250th adds that candidate to
                                                    ' tBestPosition. This lets the Do loop still remove
                                                    ' a candidate when none passes IsSlotAvailable.
                                                    If Not tRecheckBestWeight Then

                                                        tRecheckNext += 1

                                                        If tRecheckNext >= 250 Then
                                                            tBestPosition.Add(th.EntryIndex)
                                                            tRecheckNext = 0
                                                        End If

                                                    Else
                                                        tRecheckBestWeight = False
                                                    End If

                                                Else
                                                    ' With tParamPass 1, a candidate whose original
                                                    ' index equals the placement being filled is taken
                                                    ' at once, and the level search stops.
                                                    If tParamPass = 1 AndAlso pRndPosition(th.EntryIndex) = tPosAdv Then
                                                        tBestPosition.Add(th.EntryIndex)
                                                        tFirstBestPos = True
                                                        Exit For
                                                    End If
                                                    tSeekFlag = CountAvailableSlots(tPosAdv, tSeekWeight, th.EntryIndex, th.Candidates, tNoShiftPosition)

                                                    If tSeekFlag = tRecheckWeight Then
                                                        tBestWeight2 = th.Candidates.FindAll(AddressOf th.SameCategoryAsEntry).Count
                                                        If tBestWeight2 = tBestWeight Then
                                                            tBestPosition.Add(th.EntryIndex)
                                                        ElseIf tBestWeight2 > tBestWeight Then
                                                            tBestPosition.Clear()
                                                            tBestPosition.Add(th.EntryIndex)
                                                            tBestWeight = 0
                                                            tRecheckWeight = 2000
                                                        End If
                                                    ElseIf tSeekFlag < tRecheckWeight Then
                                                        tBestPosition.Clear()
                                                        tBestPosition.Add(th.EntryIndex)
                                                        tBestWeight = th.Candidates.FindAll(AddressOf th.SameCategoryAsIndexedEntry).Count
                                                        tRecheckWeight = tSeekFlag
                                                    End If
                                                End If
                                            Next th.EntryIndex

                                            If tFirstBestPos Then
                                                Exit For
                                            End If

                                        Next tSeekWeight

                                        ' The chosen candidate fills the placement and is removed
                                        ' from both Candidates and pRndPosition, which keeps the
                                        ' two lists index-aligned. The Do loop ends once every
                                        ' candidate is placed.
                                        If tBestPosition.Count > 0 Then
                                            If tParamPass = 1 Then
                                                th.EntryIndex = Math.Max(0, tBestPosition.IndexOf(tPosAdv))
                                            Else
                                                th.EntryIndex = 0
                                            End If

                                            tNoShiftPosition(tPosAdv) = th.Candidates(tBestPosition(th.EntryIndex))

                                            th.Candidates.RemoveAt(tBestPosition(th.EntryIndex))
                                            pRndPosition.RemoveAt(tBestPosition(th.EntryIndex))

                                            tRecheckBestWeight = True
                                        End If

                                    Loop Until th.Candidates.Count <= 0

                                    ' SortIndex records each placement's filled order before
                                    ' CompareOrderThenKey sorts the array.
                                    If tNoShiftPosition.Count > 0 Then
                                        Array.Resize(tSortArray, 0)
                                        tSortArray = tNoShiftPosition.ToArray
                                        For th.EntryIndex = 0 To tSortArray.Length - 1
                                            tSortArray(th.EntryIndex).SortIndex = th.EntryIndex
                                        Next th.EntryIndex
                                        Array.Sort(Of Placement)(tSortArray, AddressOf ConsumerCache.[Default].CompareOrderThenKey)
                                        tNoShiftPosition.Clear()
                                        tNoShiftPosition.AddRange(tSortArray)
                                    End If
                                Case 2
                                    Dim tRecheckNext As Integer
                                    Dim tFirstBestPos As Boolean

                                    ' This is the same insertion-index scan as above. For example,
                                    ' with (priority, position) pairs (1,2), (2,2), (2,4), (3,6)
                                    ' and a new entry at priority 2, position 3, the scan stops at
                                    ' index 2.
                                    For th.EntryIndex = 0 To tInsList.Count - 1

                                        tPriMin = tInsList(th.EntryIndex).Classification.Priority


                                        If tPriMin = th.Current.Classification.Priority Then
                                            If tInsList(th.EntryIndex).Classification.Position <= th.Current.Classification.Position Then

                                            Else
                                                Exit For
                                            End If
                                        ElseIf tPriMin > th.Current.Classification.Priority Then
                                            Exit For
                                        End If
                                    Next

                                    ' tPosAdv is the default insertion index, used unless the
                                    ' spacing search picks another.
                                    tPosAdv = th.EntryIndex


                                    ' The slot is copied into placements with Order values 1 to n
                                    ' in current sequence.
                                    Array.Resize(tCZelos_ScheduleList_Sort, 0)
                                    Array.Resize(tCZelos_ScheduleList_Sort, tInsList.Count)
                                    For th.EntryIndex = 0 To tInsList.Count - 1
                                        tCZelos_ScheduleList_Sort(th.EntryIndex).Entry = tInsList(th.EntryIndex)
                                        tCZelos_ScheduleList_Sort(th.EntryIndex).Order = th.EntryIndex + 1
                                    Next th.EntryIndex

                                    tNoShiftPosition.Clear()
                                    tNoShiftPosition.AddRange(tCZelos_ScheduleList_Sort)

                                    ' A target spacing of 0 or less skips the search and keeps the
                                    ' default index.
                                    If tMaxPosition_Array > 0 Then
                                        ' pRndPosition is reused as a gap table with
                                        ' tNoShiftPosition.Count + 6 cells, one per insertion
                                        ' index plus spares. A value of -1 means no same-category
                                        ' neighbour was found.
                                        pRndPosition.Clear()
                                        For th.EntryIndex = 0 To tNoShiftPosition.Count + 5

                                            pRndPosition.Add(-1)
                                        Next th.EntryIndex
                                        Dim tCategoryStart, tCategoryEnd As Integer
                                        tCategoryStart = -1
                                        tCategoryEnd = -1
                                        ' tCategoryStart and tCategoryEnd mark the first and last
                                        ' entries with the new entry's priority, and the scan
                                        ' stops at the first higher priority. The candidate
                                        ' insertion indexes run from tCategoryStart to
                                        ' tCategoryEnd + 1, so they cover before, inside and just
                                        ' after that run.
                                        For th.EntryIndex = 0 To tNoShiftPosition.Count - 1
                                            tRecheckNext = tNoShiftPosition(th.EntryIndex).Entry.Classification.Priority


                                            If tRecheckNext = th.Current.Classification.Priority Then
                                                If tCategoryStart = -1 Then
                                                    tCategoryStart = th.EntryIndex
                                                End If

                                                tCategoryEnd = th.EntryIndex

                                            ElseIf tRecheckNext > th.Current.Classification.Priority Then
                                                Exit For
                                            End If
                                        Next th.EntryIndex
                                        If tCategoryStart >= 0 Then
                                            tBestWeight = 0

                                            ' For each candidate index s, the gap counts the
                                            ' entries that would separate the new entry from the
                                            ' nearest entry with its IDAdvCategory. Toward a match
                                            ' before s the gap is s - prev - 1, and toward a match
                                            ' at or after s it is next - s. When both exist, the
                                            ' smaller is used. For example, matches at 1 and 6
                                            ' with s = 4 give min(2, 2) = 2.
                                            For tSeekWeight = tCategoryStart To tCategoryEnd + 1
                                                tRecheckWeight = -1


                                                For th.EntryIndex = tSeekWeight - 1 To 0 Step -1
                                                    If tNoShiftPosition(th.EntryIndex).Entry.Classification.IDAdvCategory = th.Current.Classification.IDAdvCategory Then
                                                        tRecheckWeight = th.EntryIndex
                                                        Exit For
                                                    End If
                                                Next th.EntryIndex

                                                tRecheckNext = -1
                                                For th.EntryIndex = tSeekWeight To tInsList.Count - 1
                                                    If tNoShiftPosition(th.EntryIndex).Entry.Classification.IDAdvCategory = th.Current.Classification.IDAdvCategory Then
                                                        tRecheckNext = th.EntryIndex
                                                        Exit For
                                                    End If
                                                Next th.EntryIndex

                                                ' When neither side has a match, the cell keeps -1.
                                                If tRecheckWeight < 0 Then
                                                    If tRecheckNext >= 0 Then
                                                        pRndPosition(tSeekWeight) = tRecheckNext - tSeekWeight
                                                    End If
                                                ElseIf tRecheckNext < 0 Then
                                                    pRndPosition(tSeekWeight) = tSeekWeight - tRecheckWeight - 1
                                                Else
                                                    pRndPosition(tSeekWeight) = Math.Min(tSeekWeight - tRecheckWeight - 1, tRecheckNext - tSeekWeight)
                                                End If
                                            Next tSeekWeight

                                            ' The default index is kept if its gap already reaches
                                            ' tMaxPosition_Array. Otherwise levels from
                                            ' tMaxPosition_Array down to 1 are tried, and the
                                            ' first index from tCategoryStart whose gap meets the
                                            ' level wins. For example, with max 5, gaps 0, 1, 2, 1
                                            ' at indexes 2 to 5 and default 5, index 4 is chosen.
                                            ' If no gap reaches 1, the default stays.
                                            If pRndPosition(tPosAdv) < tMaxPosition_Array Then
                                                tSeekWeight = tPosAdv
                                                tFirstBestPos = False
                                                For tBestWeight1 = tMaxPosition_Array To 1 Step -1
                                                    For th.EntryIndex = tCategoryStart To tCategoryEnd + 1
                                                        If pRndPosition(th.EntryIndex) >= tBestWeight1 Then
                                                            tSeekWeight = th.EntryIndex
                                                            tFirstBestPos = True
                                                            Exit For
                                                        End If
                                                    Next th.EntryIndex
                                                    If tFirstBestPos Then
                                                        Exit For
                                                    End If
                                                Next tBestWeight1
                                                tPosAdv = tSeekWeight '' advie position
                                            End If
                                        End If

                                    End If
                                    ' IsInserted marks the new entry so the renumbering and lookup
                                    ' loops below can single it out.
                                    th.Current.IsInserted = True

                                    ' Resetting to Nothing clears fields left from earlier use, so
                                    ' the new placement starts with default Order and SortIndex.
                                    tNoSortArray = Nothing
                                    tNoSortArray.Entry = th.Current


                                    ' An index at or past the slot size appends. Otherwise the
                                    ' entry goes in front of the entry now at tPosAdv.
                                    If tPosAdv >= tInsList.Count Then
                                        tNoShiftPosition.Add(tNoSortArray)
                                    Else
                                        tNoShiftPosition.Insert(tPosAdv, tNoSortArray)
                                    End If


                                    th.Current.IsInserted = False

                                    ' SortIndex records list positions right after the insertion,
                                    ' and CompareOrderThenKeyAlt then settles the final order.
                                    If tNoShiftPosition.Count > 0 Then
                                        Array.Resize(tSortArray, 0)
                                        tSortArray = tNoShiftPosition.ToArray
                                        For th.EntryIndex = 0 To tSortArray.Length - 1
                                            tSortArray(th.EntryIndex).SortIndex = th.EntryIndex
                                        Next th.EntryIndex
                                        Array.Sort(Of Placement)(tSortArray, AddressOf ConsumerCache.[Default].CompareOrderThenKeyAlt)
                                        tNoShiftPosition.Clear()
                                        tNoShiftPosition.AddRange(tSortArray)
                                    End If
                            End Select

                        Else
                            ' With no same-category entry in the slot, the placements are rebuilt
                            ' from the slot in sequence with Order values 1 to n, and the new
                            ' entry is then inserted by _Order.
                            tNoShiftPosition.Clear()
                            For th.EntryIndex = 0 To tInsList.Count - 1
                                tNoSortArray.Entry = tInsList(th.EntryIndex)
                                tNoSortArray.Order = tNoShiftPosition.Count + 1
                                tNoShiftPosition.Add(tNoSortArray)
                            Next th.EntryIndex

                            th.Current.IsInserted = True
                            tNoSortArray.Entry = th.Current
                            th.Current.IsInserted = False

                            ' Scans from the end for the last entry whose _Order does not exceed
                            ' the new one's, and inserts after it, so the new entry follows its
                            ' equals. If the scan finds none, the Step -1 loop leaves
                            ' th.EntryIndex at -1 and the entry goes first. For example, _Order
                            ' values 1, 2, 2, 4 with a new 2 give index 3.
                            For th.EntryIndex = tNoShiftPosition.Count - 1 To 0 Step -1
                                If tNoShiftPosition(th.EntryIndex).Entry.Classification._Order <= th.Current.Classification._Order Then
                                    th.EntryIndex += 1
                                    Exit For
                                End If
                            Next th.EntryIndex

                            If th.EntryIndex < 0 Then
                                tNoShiftPosition.Insert(0, tNoSortArray)
                            Else
                                tNoShiftPosition.Insert(th.EntryIndex, tNoSortArray)
                            End If
                        End If

                        '' Calculate Position
                        For i = 0 To tNoShiftPosition.Count - 1
                            ' Renumbers the slot to even positions 2, 4, 6, … in list order. Only
                            ' entries whose position actually changes are updated.
                            tNoSortArray = tNoShiftPosition(i)
                            If tNoSortArray.Entry.Classification.Position <> (i + 1) * 2 Then
                                tNoSortArray.Entry.Classification.Position = (i + 1) * 2
                                tNoShiftPosition(i) = tNoSortArray

                                ' A changed entry placed earlier in this run updates pTimeArray at
                                ' index -ID - 1, so ID -3 updates pTimeArray(2). A changed stored
                                ' row is queued when pAllowWrite is set, replacing any earlier
                                ' queued copy so only its latest position is written. The new
                                ' entry is skipped here and handled just below.
                                If Not tNoSortArray.Entry.IsInserted Then
                                    If tNoSortArray.Entry.Classification.ID < 0 Then
                                        pTimeArray(-CInt(tNoSortArray.Entry.Classification.ID) - 1).Position = (i + 1) * 2
                                    ElseIf pAllowWrite Then
                                        tCZelos_Retirement_List_Modified.RemoveAll(Function(e As TimeEntry) e.Classification.ID = tNoSortArray.Entry.Classification.ID)
                                        tCZelos_Retirement_List_Modified.Add(tNoSortArray.Entry)
                                    End If
                                End If
                            End If
                        Next i
                        '' for Insert position
                        For x = 0 To tNoShiftPosition.Count - 1
                            ' Copies the new entry's renumbered position back to pTimeArray(j).
                            If tNoShiftPosition(x).Entry.IsInserted Then
                                pTimeArray(j).Position = tNoShiftPosition(x).Entry.Classification.Position
                                Exit For
                            End If
                        Next x
                        '' Keep the slot in the existing list with its new positions
                        tCZelos_Retirement_List.RemoveAll(AddressOf th.SameDateAreaTime)
                        ' The slot's entries are re-added with their new positions. The new entry
                        ' gets ID -(j + 1) and loses its flag, so later new entries in the same
                        ' slot treat it as existing and renumbering can reach pTimeArray(j). The
                        ' re-sort restores CompareScheduleKeys order.
                        For x = 0 To tNoShiftPosition.Count - 1
                            tNoSortArray = tNoShiftPosition(x)
                            If tNoSortArray.Entry.IsInserted Then tNoSortArray.Entry.Classification.ID = -(j + 1)
                            tNoSortArray.Entry.IsInserted = False
                            tCZelos_Retirement_List.Add(tNoSortArray.Entry)
                        Next x
                        tCZelos_Retirement_List.Sort(AddressOf ConsumerCache.[Default].CompareScheduleKeys)
                    Else
                        ' An empty slot takes the first even position, 2. The entry is added under
                        ' ID -(j + 1) so a later entry in the same slot finds it.
                        pTimeArray(j).Position = 2
                        th.Current.Classification.Position = 2
                        th.Current.Classification.ID = -(j + 1)
                        tCZelos_Retirement_List.Add(th.Current)
                    End If
                End If

            Next j
        Next th.TemplateIndex

        ' Queued changes, which are collected only for rows with non-negative IDs, are written as
        ' one statement per row. Each statement appends SET Position and WHERE ID to the
        ' _Table.ContractTime prefix. New entries reach the caller through the ByRef pTimeArray
        ' instead.
        If pAllowWrite Then
            If tCZelos_Retirement_List_Modified.Count > 0 Then
                For th.EntryIndex = 0 To tCZelos_Retirement_List_Modified.Count - 1
                    tSQL = _Table.ContractTime & _
                            " SET Position = " & tCZelos_Retirement_List_Modified(th.EntryIndex).Classification.Position & _
                            " WHERE ID = " & tCZelos_Retirement_List_Modified(th.EntryIndex).Classification.ID

                    Call Database._DB_CommandExecute(tSQL)

                Next th.EntryIndex
            End If
        End If
        ' The working lists are cleared and released. The only value returned is True, so callers
        ' read the outcome from pTimeArray.
        tDtr = Nothing
        tSortArray = Nothing

        tBestPosition.Clear()
        tInsList.Clear()
        tCZelos_Retirement_List.Clear()
        tCZelos_Retirement_List_Modified.Clear()
        th.Candidates.Clear()
        pRndPosition.Clear()
        tNoShiftPosition.Clear()

        tBestPosition = Nothing
        tNoShiftPosition = Nothing
        th.Candidates = Nothing
        tInsList = Nothing
        tCZelos_Retirement_List = Nothing
        tCZelos_Retirement_List_Modified = Nothing
        th.Current = Nothing
        tSQL = Nothing
        tNoSortArray = Nothing
        Return True

    End Function

#End Region

End Class
