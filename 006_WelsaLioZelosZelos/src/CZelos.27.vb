' Imported material items are matched into a scheduler's material list, and their imported times
' are mapped onto known time slots, with rejected times reported as messages.
' _Import_Material_Insert builds a link string through BuildMaterialPath. It then either reuses
' the material in the list that carries that link for the scheduler, or creates, stores and
' appends a new one. CollectValidityMessages rewrites each item's Times in place with slot IDs and
' removes entries that cannot be placed or fail their validity check. It keeps Times, ItemIds and
' LinkIds aligned by index. The two Subs change the lists passed in rather than returning new
' ones.
#Region "Imports"

Imports WelsaLio
Imports WelsaLio.Zelos
Imports WelsaLio._String.modString
Imports WelsaLio._Time
#End Region

'Questo file contiene tutte le routine legate alla gestione dei dati esterni.
'Punto di partenza: import da dati esterni

Partial Public Class CZelos

#Region "Import"

    ''' <summary>
    ''' Finds or creates the material for the scheduler whose link equals the built path, compared
    ''' case-insensitively, and leaves the result in material. materials is expected to be grouped
    ''' by ascending IDScheduler, because the scan stops at the first larger one.
    ''' </summary>
    Private Sub _Import_Material_Insert(importInfo As S_Import,
                                        item As ImportItem,
                                        scheduler As S_ContractScheduler,
                                        ByRef materials As List(Of S_Materials),
                                        ByRef material As S_Materials)

        ' Resetting material first means that, when no match is found, ID stays 0 and the insert
        ' branch below runs.
        _Init(material)

        material.ID = 0
        material.IDMaterial = 0

        Dim link As String

        link = BuildMaterialPath(importInfo,
                                 item)

        With scheduler

            Dim maxPosition As Integer

            maxPosition = 0

            Dim index As Integer

            ' maxPosition tracks the highest Position among this scheduler's entries seen so far.
            ' With no match the loop covers the whole group, so for positions 1, 2 and 5 a new
            ' material gets 6, and a scheduler with no entries gets 1.
            For index = 0 To materials.Count - 1

                If materials(index).IDScheduler = scheduler.ID Then

                    maxPosition = Math.Max(maxPosition, materials(index).Position)

                    If String.Compare(materials(index).Link, link, True) = 0 Then

                        material = materials(index)
                        Exit For

                    End If

                ElseIf materials(index).IDScheduler > scheduler.ID Then

                    ' Stopping here relies on the ordering: entries of later schedulers cannot
                    ' belong to this one.
                    Exit For

                End If

            Next index

            If material.ID = 0 Then

                material.IDScheduler = .ID
                material.Position = maxPosition + 1

                material.Description = item.Owner

                ' Duration is stored as the millisecond total of item.Duration.
                material.Duration = item.Duration.TotalMilliseconds
                material.Link = link

                ' The primary key is obtained first, so the material already carries its ID when
                ' _Modify writes the remaining fields and when it is appended to the cached list.
                material.ID = _DBInsertOnlyPrimaryKeyElement _
                        (_Table.Materials)

                _Modify(material)
                Call materials.Add(material)

            Else

                ' index still points at the matched entry because the loop exited on it, so the
                ' cached copy is replaced in place.
                If String.Compare(materials(index).Link,
                                  link,
                                  True) <> 0 Then

                    material.Link = link

                    Call _Modify(material)

                    materials(index) =
                            material

                End If

            End If

        End With

    End Sub

    Private Shared Function BuildMaterialPath(importInfo As S_Import,
                                              item As ImportItem) As String

        Dim link As String

        ' In Cyraren mode Title is the file name as it stands; otherwise the material extension
        ' is appended. If Title is a rooted path, Path.Combine returns Title alone and the
        ' folder is ignored.
        If importInfo.Mode = EnumImportMode.Cyraren Then

            ' With Folder C:\Media and Title clip.mp4 the result is File Name =C:\Media\clip.mp4,
            ' with no space after the equals sign.
            link =
                    "File Name =" & System.IO.Path.Combine(importInfo.Material.Folder, item.Title)

        Else
            ' With Extension .wav, Title spot becomes File Name =C:\Media\spot.wav.
            link =
                    "File Name =" & System.IO.Path.Combine(importInfo.Material.Folder, item.Title & importInfo.Material.Extension)

        End If

        Return link

    End Function

    ''' <summary>
    ''' For every import item, maps each imported time onto an entry of times and writes that
    ''' entry's ID back into Times. It drops entries that cannot be placed or fail validity, adding
    ''' a quoted, de-duplicated description of each rejected time to messages.
    ''' </summary>
    Private Sub CollectValidityMessages _
        (importInfo As S_Import,
         messages As List(Of String),
         items As List(Of ImportItem),
         times As List(Of S_Times),
         validities As List(Of S_TimesValidity),
         progressBase As Integer)

        Dim idTimes As Integer
        Dim validTimes As New List(Of Integer)

        Dim itemIndex As Integer

        For itemIndex = 0 To items.Count - 1

            ' Progress is progressBase plus the share of items reached so far, computed from
            ' itemIndex + 1 over the item count.
            RaiseEvent _evProgress(EnumProgressMode.Import,
                                   progressBase +
                                   WelsaLio._Misc.modMiscellaneous._Percentage_Calculate(itemIndex + 1,
                                                                                      items.Count))

            Dim timeIndex As Integer

            ' Walking backwards lets RemoveAt drop the current entry from Times, ItemIds and
            ' LinkIds without shifting entries not yet visited.
            For timeIndex = items(itemIndex).Times.Count - 1 To 0 Step -1

                Dim timeMS As Long

                ' Each stored time is converted through _ToMillisecond before it is compared with
                ' the translation table and with the slots' TimeMS.
                timeMS =
                    _ToMillisecond(EnumTimeObjectType.Integer,
                                   items(itemIndex).Times(timeIndex) *
                                   100000)

                Dim isValid As Boolean
                Dim message As String
                Dim slotIndex As Integer

                isValid = True

                ' idTimes starts at -1, so a time that matches nothing ends in the removal branch
                ' at the bottom.
                idTimes = -1

                ' With a translation table, every row whose import time equals timeMS is a
                ' candidate. Candidates whose target slot exists and passes validity are collected
                ' by row index in validTimes, and the rest add a message.
                If Not (importInfo.vTimeTranslate Is Nothing) AndAlso
                        importInfo.vTimeTranslate.Count > 0 Then

                    Dim found As Boolean

                    found = False

                    ' validTimes belongs to a single time entry, so it is emptied before the table
                    ' is scanned again.
                    validTimes.Clear()

                    Dim translateIndex As Integer

                    For translateIndex = 0 To importInfo.vTimeTranslate.Count - 1

                        If importInfo.vTimeTranslate(translateIndex).Time_ImportMS =
                           timeMS Then

                            found = True

                            idTimes =
                                times.FindIndex _
                                    (Function(t As S_Times) t.TimeMS =
                                            importInfo.vTimeTranslate(translateIndex).Time_ZelosMS)

                            'Verifica validità dell'orario associato al materiale da acquisire
                            If idTimes >= 0 Then

                                Dim timesValidity As List(Of S_TimesValidity)

                                ' Only the first validity record matching the slot's IDValidita is
                                ' checked; a slot with no such record counts as valid.
                                timesValidity =
                                    validities.FindAll _
                                        (Function(v As S_TimesValidity) v.ID =
                                                times(idTimes).IDValidita)

                                If timesValidity.Count > 0 Then

                                    If _TimesValidityIsOk _
                                            (items(itemIndex).Date6,
                                             timesValidity(0)) _
                                       Then

                                        validTimes.Add _
                                                    (translateIndex)

                                    Else

                                        Dim validityMessage As String

                                        validityMessage = _DoubleQuoteEnclose("Time = " & items(itemIndex).Date6.ToShortDateString & " " &
                                                                              _ToStr(EnumTimeObjectType.Millisecond, importInfo.vTimeTranslate(translateIndex).Time_ZelosMS,
                                                                                     EnumTimeFormat.Time_hh_mm_ss))

                                        ' Messages are compared as whole strings, so the same date
                                        ' and time is reported once however many items hit it.
                                        If messages.IndexOf _
                                                    (validityMessage) < 0 Then

                                            Call messages.Add(validityMessage)

                                        End If

                                    End If

                                Else
                                    validTimes.Add(translateIndex)
                                End If

                            Else

                                Dim timeMessage As String

                                ' The target slot is missing from times, so this message carries
                                ' only the time, not the date.
                                timeMessage = _DoubleQuoteEnclose("Time = " & _ToStr(EnumTimeObjectType.Millisecond, importInfo.vTimeTranslate(translateIndex).Time_ZelosMS,
                                                                                     EnumTimeFormat.Time_hh_mm_ss))

                                If messages.IndexOf _
                                            (timeMessage) < 0 Then

                                    Call messages.Add(timeMessage)

                                End If

                            End If

                        End If

                    Next translateIndex

                    If validTimes.Count > 0 Then

                        ' Several valid candidates are shared out by LinkIds: with three
                        ' candidates, LinkIds 1, 2, 3 and 4 pick candidates 0, 1, 2 and 0.
                        slotIndex =
                            (items(itemIndex).LinkIds(timeIndex) - 1) _
                                    Mod validTimes.Count

                        timeMS =
                            importInfo.vTimeTranslate(validTimes(slotIndex)).Time_ZelosMS

                        ' FindIndex returns the first slot with exactly that time, and its ID
                        ' replaces the imported value.
                        idTimes =
                            times.FindIndex _
                                (Function(t As S_Times) t.TimeMS = timeMS)

                        If idTimes >= 0 Then

                            items(itemIndex).Times(timeIndex) =
                                times(idTimes).ID

                            isValid = True

                        End If

                    Else

                        If found Then

                            ' Matching rows existed but none was usable, and their messages were
                            ' already added. Setting timeMS to -1 keeps the removal step below
                            ' from adding another.
                            timeMS = -1
                            isValid = False

                        Else

                            ' With no matching row, the time falls back to the first entry in
                            ' times whose TimeMS is strictly greater, so an exact match moves to
                            ' the following slot. That slot's first validity record, if any,
                            ' decides isValid.
                            idTimes =
                                times.FindIndex _
                                    (Function(t As S_Times) t.TimeMS > timeMS)

                            If idTimes >= 0 Then

                                items(itemIndex).Times(timeIndex) =
                                    times(idTimes).ID

                                Dim timesValidity As List(Of S_TimesValidity)

                                timesValidity =
                                    validities.FindAll _
                                        (Function(v As S_TimesValidity) v.ID =
                                                times(idTimes).IDValidita)

                                If timesValidity.Count > 0 Then
                                    isValid = _TimesValidityIsOk _
                                            (items(itemIndex).Date6,
                                             timesValidity(0))
                                End If

                            End If

                        End If

                    End If

                Else

                    ' Without a translation table the same strictly-greater fallback is used. A
                    ' negative timeMS leaves idTimes at -1, and the entry is dropped without a
                    ' message.
                    If timeMS >= 0 Then

                        idTimes =
                            times.FindIndex _
                                (Function(t As S_Times) t.TimeMS > timeMS)

                        If idTimes >= 0 Then

                            items(itemIndex).Times(timeIndex) =
                                times(idTimes).ID

                            Dim timesValidity As List(Of S_TimesValidity)

                            timesValidity =
                                validities.FindAll _
                                    (Function(v As S_TimesValidity) v.ID =
                                            times(idTimes).IDValidita)

                            If timesValidity.Count > 0 Then

                                isValid = _TimesValidityIsOk _
                                        (items(itemIndex).Date6,
                                         timesValidity(0))
                            End If
                        End If
                    End If

                End If

                ' A placed entry is kept only if valid. Otherwise it is reported with its date
                ' when timeMS is known and removed from all three parallel lists.
                If idTimes >= 0 Then

                    If Not isValid Then

                        If timeMS >= 0 Then

                            message = _DoubleQuoteEnclose("Time = " & items(itemIndex).Date6.ToShortDateString & " " &
                                                          _ToStr(EnumTimeObjectType.Millisecond, timeMS,
                                                                 EnumTimeFormat.Time_hh_mm_ss))

                            If messages.IndexOf _
                                        (message) < 0 Then

                                Call messages.Add(message)

                            End If

                        End If

                        Call items(itemIndex).Times.RemoveAt(timeIndex)
                        Call items(itemIndex).ItemIds.RemoveAt(timeIndex)
                        Call items(itemIndex).LinkIds.RemoveAt(timeIndex)

                    End If

                Else

                    ' No slot was found, so the message shows only the time, and the entry is
                    ' removed from all three lists.
                    If timeMS >= 0 Then

                        message = _DoubleQuoteEnclose("Time = " & _ToStr(EnumTimeObjectType.Millisecond, timeMS,
                                                                         EnumTimeFormat.Time_hh_mm_ss))

                        If messages.IndexOf _
                                    (message) < 0 Then

                            Call messages.Add(message)

                        End If

                    End If

                    Call items(itemIndex).Times.RemoveAt(timeIndex)
                    Call items(itemIndex).ItemIds.RemoveAt(timeIndex)
                    Call items(itemIndex).LinkIds.RemoveAt(timeIndex)

                End If

            Next timeIndex

        Next itemIndex

    End Sub

#End Region 'Import

End Class
