' Splits a list of times into contiguous index groups, tests whether a category time-seek
' condition holds against entries already placed, and saves computed contract times with their
' scheduler detail results. The condition test builds priority histograms from the entries that a
' SeekFilter predicate accepts. Saving runs inside one database transaction: a delete on the
' contract time table, an add per accepted row, then an update of each detail's Result. Any
' exception rolls all of it back.
Imports WelsaLio.Adv
Imports WelsaLio.Db

Partial Public Class CZelos

    ''' <summary>
    ''' Fills ranges with contiguous, non-overlapping index ranges that together cover every
    ''' position in times, in order.
    ''' </summary>
    Private Sub BuildIndexRanges(groupCount As Integer, times As List(Of modStructure.S_Times), ByRef ranges As List(Of CZelos.DayRange))
        ranges.Clear()
        Dim ia As Integer
        Dim idx As CZelos.DayRange
        Try
            Dim ib As Integer
            Dim ic As Integer
            Dim id As Integer
            ' With no more times than groups, each time forms its own one-item range, so fewer
            ' than groupCount ranges may come back.
            If times.Count <= groupCount Then
                For ia = 0 To times.Count - 1
                    idx.StartIndex = ia
                    idx.EndIndex = idx.StartIndex
                    ranges.Add(idx)
                Next
            Else
                ' Example: 10 times in 3 groups gives remainder 1 and base size 3, so ranges start
                ' as 0-2, 3-5, 6-8. A groupCount of zero with a non-empty list makes Mod throw,
                ' and the empty Catch leaves ranges empty.
                ib = times.Count Mod groupCount
                ic = (times.Count - ib) / groupCount
                idx.StartIndex = 0
                For ia = 1 To groupCount
                    idx.EndIndex = idx.StartIndex + ic - 1
                    ranges.Add(idx)
                    idx.StartIndex = idx.EndIndex + 1
                Next
                ' Each of the first ib ranges grows by one and every later range shifts right, so
                ' 0-2, 3-5, 6-8 becomes 0-3, 4-6, 7-9.
                For ia = 0 To ib - 1
                    idx = ranges(ia)
                    idx.EndIndex += 1
                    ranges(ia) = idx
                    For id = ia + 1 To ranges.Count - 1
                        idx = ranges(id)
                        idx.StartIndex += 1
                        idx.EndIndex += 1
                        ranges(id) = idx
                    Next
                Next
            End If

        Catch
        End Try
        idx = Nothing
    End Sub

    ''' <summary>
    ''' Returns True when the condition holds or is not evaluated; only Category conditions are
    ''' tested, so Subcategory and Customer always yield True.
    ''' </summary>
    Private Function IsSeekSatisfied(check As modStructure.S_TimeSeek_Check, ByVal schedule As CZelos.ContractSchedule, times As modStructure.S_Times, targetDate As Date, entries As List(Of CZelos.TimeEntry)) As Boolean
        Dim ia As Integer
        Dim idx As List(Of CZelos.TimeEntry)
        Dim il As New List(Of Integer)
        Dim ie As Integer()
        Dim ig As Integer()
        With New SeekFilter(Nothing)
            .Times = times
            .Date4 = targetDate

            idx = New Generic.List(Of CZelos.TimeEntry)
            Dim Exists As Boolean = True
            Dim Max As Integer = 200
            Dim MaxPriority As Integer
            Dim dml As New CZelos.TimeEntry
            Dim ij As Integer
            Dim ik As Integer
            Dim io As Integer
            Dim Start2 As Integer
            Dim AddOne As Boolean
            Dim Processed As Boolean
            Dim iu As Integer

            Select Case check.oData.Type
                Case modEnum.EnumTypeTemplateCondition.Category
                    AddOne = True
                    dml.Classification.IDAdvCategory = schedule.Classification.IDAdvCategory

                Case modEnum.EnumTypeTemplateCondition.Subcategory

                Case modEnum.EnumTypeTemplateCondition.Customer

            End Select

            If AddOne Then
                ' The filter's Times and Date4 are set above, before MatchesTimeEntry runs as the
                ' FindAll predicate.
                idx = entries.FindAll(AddressOf .MatchesTimeEntry)
                ' At least Value + 1 matching entries are needed before the priority check runs at
                ' all.
                If idx.Count < check.Value + 1 Then
                    Exists = False
                Else

                    For ia = 0 To idx.Count - 1
                        ' Priorities are offset by 200 so they can index the arrays; a priority
                        ' below -200 gives a negative index and throws.
                        MaxPriority = Math.Max(idx(ia).Classification.Priority + Max, MaxPriority)
                    Next
                    MaxPriority = Math.Max(schedule.Classification.Priority + Max, MaxPriority)
                    ReDim ie(MaxPriority)
                    ReDim ig(MaxPriority)
                    ' ie counts same-category entries per priority slot, seeded with the schedule
                    ' itself; ig counts other-category entries.
                    ie(schedule.Classification.Priority + Max) += 1


                    For ia = 0 To idx.Count - 1
                        Select Case check.oData.Type
                            Case modEnum.EnumTypeTemplateCondition.Category
                                If dml.Classification.IDAdvCategory = idx(ia).Classification.IDAdvCategory Then
                                    ie(idx(ia).Classification.Priority + Max) += 1

                                Else
                                    ig(idx(ia).Classification.Priority + Max) += 1

                                End If

                            Case modEnum.EnumTypeTemplateCondition.Subcategory

                            Case modEnum.EnumTypeTemplateCondition.Customer
                        End Select
                    Next
                    ' il collects the slots holding same-category entries, in ascending priority
                    ' order.
                    For ia = 0 To ie.Length - 1
                        If ie(ia) > 0 Then il.Add(ia)
                    Next
                    For ik = 0 To il.Count - 1
                        If ik > 0 Then
                            Start2 = il(ik - 1)
                        Else
                            Start2 = 0
                            ' For the lowest such slot, counting starts at the nearest lower slot
                            ' with other-category entries, or at 0 if there is none. Later slots
                            ' start at the previous same-category slot.
                            For io = il(ik) - 1 To 0 Step -1
                                If ig(io) > 0 Then
                                    Start2 = io
                                    Exit For
                                End If
                            Next
                        End If

                        ij = 0
                        For iu = Start2 To il(ik) - 1
                            ij += ig(iu)
                        Next

                        ' Each same-category slot needs at least Value other-category entries,
                        ' counted from Start2 up to and including that slot. If a shortfall is met
                        ' from the slot's own entries, they are used up. Example: Value 2, ij 1,
                        ' ig 3 gives 1 + 3 ≥ 2, and ig drops to 2.
                        If ij + ig(il(ik)) < check.Value Then
                            Exists = False
                            Exit For
                        Else
                            If ij < check.Value Then
                                ig(il(ik)) -= check.Value - ij
                                Continue For
                            End If
                        End If
                    Next

                    Erase ie
                    Erase ig

                End If
            End If

            Processed = Exists
            il.Clear()
            idx.Clear()
            idx = Nothing
            il = Nothing

            schedule = Nothing
            Return Processed
        End With
    End Function


    ''' <summary>
    ''' Returns True only after commit; on any exception the transaction rolls back and False is
    ''' returned.
    ''' </summary>
    Private Function SaveContractTimes(schedule As CZelos.ContractSchedule, checks() As modStructure.S_TimeSeek_Check, entries As List(Of CZelos.TimeEntry), ByRef contractTimes() As modStructure.S_ContractTime, product As modStructure.S_Products) As Boolean
        Dim ia As Integer
        Dim lsDel As String
        Dim d59 As New List(Of Long)
        Dim FirstDate As Boolean
        Dim Saved As Boolean

        Try
            Database._DB_Transaction(WelsaLio.Db.EnumTransaction.Begin)

            _ZeusLoadContractTimeMaster3(True, schedule, checks, entries, contractTimes)
            Dim ails As String
            For ia = 0 To schedule.SchedulerDetails.Length - 1
                d59.Add(schedule.SchedulerDetails(ia).ID)
            Next

            ' The delete text lists every detail ID, zero included. When a recalculation date is
            ' set, it appends that date with "iki" for optional periods or "nuo" otherwise.
            lsDel = "Istrinti laikus " & String.Join(", ", d59) & "."
            If Not schedule.SeekSettings.dFirstDateRecalculate.Equals(Date.MinValue) Then
                If schedule.SeekSettings.SeekRange = modEnum.EnumTimeSeekRange.OptionalPeriod Then
                    lsDel &= " iki " & Database._Conv_DateTimeToStr(schedule.SeekSettings.dFirstDateRecalculate) & " d. !"
                    FirstDate = True
                Else
                    lsDel &= " nuo " & Database._Conv_DateTimeToStr(schedule.SeekSettings.dFirstDateRecalculate)
                    FirstDate = True
                End If
            End If
            ' No delete runs when the schedule has no details.
            If d59.Count > 0 Then Database._DB_Delete(_Table.ContractTime, lsDel)

            For ia = 0 To contractTimes.Count - 1
                ' FirstDate is set in both branches above, so rows are filtered only when a
                ' recalculation date exists; then only rows on or after it are saved.
                If (Not FirstDate) OrElse contractTimes(ia).Date >= schedule.SeekSettings.dFirstDateRecalculate Then


                    If schedule.SeekSettings.SeekRange = modEnum.EnumTimeSeekRange.OptionalPeriod Then
                        contractTimes(ia).opttype = 1
                    End If

                    ' Sumas
                    contractTimes(ia).Price = 0
                    ' Kiekis
                    contractTimes(ia).SellLength = product.Val * 1000
                    contractTimes(ia).SellType = "Elektra"
                    contractTimes(ia).IDProduct = product.ID
                    _Add(contractTimes(ia), True, Nothing)
                End If

            Next

            For ia = 0 To schedule.SchedulerDetails.Length - 1
                ' Details with ID 0 get no Result update.
                If schedule.SchedulerDetails(ia).ID = 0 Then Continue For
                ails = "UPDATE " & _Table.ContractSchedulerDetail & " SET Result=" & Database._Conv_DataToStr(schedule.SchedulerDetails(ia).Result) & " WHERE ID=" & schedule.SchedulerDetails(ia).ID
                Database._DB_CommandExecute(ails)
            Next

            Database._DB_Transaction(WelsaLio.Db.EnumTransaction.Commit)
            Saved = True

        Catch

            ' Rolls back the delete, the adds and the updates together.
            Database._DB_Transaction(WelsaLio.Db.EnumTransaction.RollBack)

        End Try
        d59.Clear()
        d59 = Nothing
        Return Saved

    End Function

End Class
