' Turns delimited text into typed lists and back, and decides which materials and option codes
' apply for a given date and contract. ParseResultDetails and FormatResultDetails convert between
' a sorted List(Of S_ResultDetail) and text records whose first field is a yyyyMMdd date.
' FilterMaterials applies per-material validity rules to build a material list. BuildDateSegments
' keeps only the option codes for which its matcher predicate finds an entry in such a list, then
' combines the segments active on the target date. ResolveCyclicIndex reads the resulting records
' with wrapping counters to pick one material index; the methods share no instance state, only the
' delimiter constants and ARR_NUMBER.
Partial Public Class CZelos


    ''' <summary>
    ''' Locates the first entry accepted by the filter's MatchesContractIdOther predicate and
    ''' returns, boxed as an Integer, how far that entry lies from index in the requested direction.
    ''' </summary>
    Private Function FindWrappedIndex(ByVal entries() As ContractEntry, ByVal sourceEntries() As ContractEntry, _
                                    ByVal index As Integer, ByVal contractId As Long, _
                                    ByVal forward As Boolean) As Object
        Dim filter As New ContractIdFilter
        filter.Entries = entries
        filter.Index = index
        filter.ContractId = contractId
        ' FindIndex returns -1 when nothing matches, so with forward set the result becomes index
        ' + 1 rather than an error.
        Dim foundIndex As Integer = System.Array.FindIndex(filter.Entries, New Predicate(Of ContractEntry)(AddressOf filter.MatchesContractIdOther))
        Dim distance As Integer
        ' Forward: index 5 with a match at 2 gives 3, while a match after index gives a negative
        ' value.
        If forward = True Then
            distance = filter.Index - foundIndex
        ElseIf foundIndex >= filter.Index Then
            distance = filter.Index - foundIndex
        Else
            ' Backward with the match before index wraps past the array end: 10 entries, match 2
            ' and index 5 give (10 - 1 - 2) + 5 + 1 = 13.
            distance = (filter.Entries.Count - 1 - foundIndex) + filter.Index + 1
        End If
        Return distance
    End Function


    ''' <summary>
    ''' Refills details from source, one S_ResultDetail per non-empty REC_STRING record, then orders
    ''' them with ResultDetailComparer; an empty or null source leaves the list empty.
    ''' </summary>
    Private Sub ParseResultDetails(ByVal source As String, ByVal details As List(Of S_ResultDetail))
        Dim records() As String = New String() {}
        Dim parts() As String = New String() {}
        Dim partCount As Integer
        Dim comparer As New CZelos.ResultDetailComparer
        Dim recordIndex As Integer
        Dim detail As New S_ResultDetail

        details.Clear()
        If String.IsNullOrEmpty(source) = False Then
            records = source.Split(REC_STRING, StringSplitOptions.None)
            For recordIndex = 0 To records.Length - 1
                If String.IsNullOrEmpty(records(recordIndex)) = False Then
                    ' With a limit of 3 the third part keeps any further REC_DETAILSTRS text, so a
                    ' note may itself contain the separator.
                    parts = Split(records(recordIndex), REC_DETAILSTRS, 3)
                    partCount = parts.Length
                    Try
                        ' Defaults are set first so that a record whose fields fail to parse is
                        ' still added, keeping the values set before the failure (empty note,
                        ' IDTime 0, Date.MinValue) because the empty Catch swallows the error.
                        detail.Note = String.Empty
                        detail.IDTime = 0
                        detail.dDate = Date.MinValue
                        ' Characters 0-3, 4-5 and 6-7 are read as year, month and day; text
                        ' shorter than eight characters or an invalid day throws and leaves
                        ' Date.MinValue.
                        detail.dDate = New Date(Val(parts(0).Substring(0, 4)), Val(parts(0).Substring(4, 2)), Val(parts(0).Substring(6, 2)))
                        If (partCount > 1) Then
                            detail.IDTime = Val(parts(1))
                            If (partCount > 2) Then
                                detail.Note = parts(2)
                            End If
                        End If
                    Catch

                    End Try
                    details.Add(detail)
                End If
            Next recordIndex
            ' A comparer exception is ignored, so the list is still returned even if sorting did
            ' not complete.
            Try
                details.Sort(comparer)
            Catch

            End Try
        End If
        records = Nothing
        parts = Nothing

    End Sub


    ''' <summary>
    ''' Serialises details, sorted by ResultDetailComparer, into one string; an empty list gives
    ''' String.Empty.
    ''' </summary>
    Private Function FormatResultDetails(ByVal details As List(Of S_ResultDetail)) As String
        Dim result As String = String.Empty
        If details.Count > 0 Then
            Dim builder As New System.Text.StringBuilder
            Dim comparer As New ResultDetailComparer
            Dim sorted() As S_ResultDetail = New S_ResultDetail() {}
            Dim index As Integer

            ' Sorting a copy leaves the caller's list order unchanged.
            sorted = details.ToArray
            Array.Sort(sorted, comparer)
            For index = 0 To sorted.Length - 1
                If index > 0 Then
                    builder.Append(":"c)
                End If
                ' Each entry becomes date as yyyyMMdd, IDTime and Note separated by the literal
                ' %SP%, with ':' between entries, e.g. d1%SP%t1%SP%n1:d2%SP%t2%SP%n2 for two
                ' entries.
                builder.AppendFormat("{0}%SP%{1}%SP%{2}", sorted(index).dDate.ToString("yyyyMMdd"), sorted(index).IDTime, sorted(index).Note)
            Next index
            result = builder.ToString
            sorted = Nothing
            builder.Clear()
            builder = Nothing
        End If
        Return result
    End Function


    ''' <summary>
    ''' Rebuilds validMaterials from sourceMaterials, dropping or rewriting entries according to the
    ''' rules whose IDMaterial equals the material ID and whose DateFrom-DateTo range, inclusive at
    ''' both ends, holds targetDate. A rule's Note lists contract ids separated by REC_STRING, and
    ''' an empty Note applies to every contract. Rules are checked in array order, and the first
    ''' rule that ends the scan with Exit For decides the outcome.
    ''' </summary>
    Private Sub FilterMaterials(ByVal targetDate As Date, ByRef validMaterials As List(Of S_Materials), ByVal contractId As Long, ByVal sourceMaterials() As S_Materials, ByVal validities() As S_MaterialValid)
        ' An upper bound of Length - 1 gives an empty array when validities is empty, so the rule
        ' loop simply does not run.
        Dim validCopy() As S_MaterialValid = New S_MaterialValid(validities.Length - 1) {}
        Dim isValid As Boolean
        Dim material As S_Materials


        If validities.Length > 0 Then Array.Copy(validities, validCopy, validities.Length)
        validMaterials.Clear()
        For materialIndex = 0 To sourceMaterials.Length - 1
            ' A material with no matching rule stays valid.
            isValid = True
            material = sourceMaterials(materialIndex)
            For validIndex = 0 To validCopy.Length - 1
                If validCopy(validIndex).IDMaterial = sourceMaterials(materialIndex).ID Then
                    Select Case validCopy(validIndex).Valid
                        Case EnumMaterialValidMode.Exclude
                            ' Exclude is skipped once an earlier out-of-range Include has already
                            ' set isValid to False.
                            If isValid = True Then
                                If targetDate >= validCopy(validIndex).DateFrom AndAlso targetDate <= validCopy(validIndex).DateTo Then
                                    ' Wrapping both sides in REC_STRING matches whole ids only:
                                    ' for contract 42, a Note of 7 and 42 separated by REC_STRING
                                    ' matches, but a Note of 142 does not.
                                    If String.IsNullOrEmpty(validCopy(validIndex).Note) = True OrElse (REC_STRING & validCopy(validIndex).Note & REC_STRING).IndexOf(REC_STRING & CStr(contractId) & REC_STRING) >= 0 Then
                                        'すでに使っているものは排他的に
                                        isValid = False
                                        Exit For
                                    End If
                                End If
                            End If
                        Case EnumMaterialValidMode.Include
                            ' An Include rule that is in range and names the contract (or has an
                            ' empty Note) makes the material valid and stops the scan; one in
                            ' range that names only other contracts leaves isValid as it was
                            ' through Exit Select.
                            If targetDate >= validCopy(validIndex).DateFrom AndAlso targetDate <= validCopy(validIndex).DateTo Then
                                If (String.IsNullOrEmpty(validCopy(validIndex).Note) = False) AndAlso ((REC_STRING & validCopy(validIndex).Note & REC_STRING).IndexOf(REC_STRING & CStr(contractId) & REC_STRING) < 0) Then
                                    '除外
                                    Exit Select
                                Else
                                    isValid = True
                                    Exit For
                                End If
                            End If
                            ' Reached only when targetDate is outside the rule's range; a later
                            ' applicable Include or Replace can still set it back to True.
                            isValid = False
                        Case EnumMaterialValidMode.Replace
                            ' A Replace rule that applies keeps the material but takes IDMaterial,
                            ' Link, ExtCode, Description and Duration from the rule before it is
                            ' added.
                            If targetDate >= validCopy(validIndex).DateFrom AndAlso targetDate <= validCopy(validIndex).DateTo Then
                                If String.IsNullOrEmpty(validCopy(validIndex).Note) = True OrElse (REC_STRING & validCopy(validIndex).Note & REC_STRING).IndexOf(REC_STRING & CStr(contractId) & REC_STRING) >= 0 Then
                                    '指定されたもの
                                    isValid = True
                                    material.IDMaterial = validCopy(validIndex).IDExternal
                                    material.Link = validCopy(validIndex).Link
                                    material.ExtCode = validCopy(validIndex).ExtCode
                                    material.Description = validCopy(validIndex).Description
                                    material.Duration = validCopy(validIndex).Duration
                                    Exit For
                                End If
                            End If
                    End Select
                End If
            Next validIndex
            If isValid = True Then
                validMaterials.Add(material)
            End If
        Next materialIndex
        validCopy = Nothing
        material = Nothing

    End Sub


    ''' <summary>
    ''' Turns source into the option-code groups that apply on targetDate and leaves them in
    ''' records, one record per non-empty group. source holds REC_OPT segments; each may start with
    ''' a header ending at REC_RULE, made of start date, end date and SegmentKind separated by
    ''' REC_DETAILSTRS, followed by groups separated by REC_STRING whose codes are separated by
    ''' REC_DETAILSTRS.
    ''' </summary>
    Private Sub BuildDateSegments(ByVal targetDate As Date, ByVal materials As List(Of S_Materials), ByRef records As List(Of CZelos.ContractRecord), ByVal source As String)
        Dim matcher As New CZelos.MatchFilter(Nothing)
        Dim codes As New List(Of String)
        Dim fields() As String = New String() {}
        Dim segments() As String = New String() {}
        Dim merged As String
        Dim index As Integer
        Dim rulePos As Integer
        Dim record As CZelos.ContractRecord
        Dim defaultIndex As Integer
        Dim hasCodes As Boolean
        Dim anyInRange As Boolean

        records.Clear()
        If String.IsNullOrEmpty(source) = False Then
            defaultIndex = -1
            segments = source.Split(REC_OPT, StringSplitOptions.None)
            For segmentIndex = 0 To segments.Length - 1
                If String.IsNullOrEmpty(segments(segmentIndex)) = False Then
                    record = New CZelos.ContractRecord
                    ' Merge is the kind kept when the header is missing or its kind field cannot
                    ' be read.
                    record.Kind = CZelos.SegmentKind.Merge
                    '開始日と終了日を切り分け
                    rulePos = segments(segmentIndex).IndexOf(REC_RULE)
                    If rulePos >= 0 Then
                        Try
                            '日付の範囲指定がある
                            fields = Nothing
                            fields = New String() {}
                            fields = segments(segmentIndex).Substring(0, rulePos).Split(REC_DETAILSTRS, StringSplitOptions.None)
                            Try
                                ' A start or end field that reads as 0 means no bound and is
                                ' stored as Date.MinValue; a parse error leaves the field at its
                                ' default.
                                If Val(fields(0)) <> 0.0# Then
                                    record.StartDate = New Date(Val(fields(0).Substring(0, 4)), Val(fields(0).Substring(4, 2)), Val(fields(0).Substring(6, 2)))
                                Else
                                    record.StartDate = Date.MinValue
                                End If
                            Catch

                            End Try
                            Try
                                If Val(fields(1)) <> 0.0# Then
                                    record.EndDate = New Date(Val(fields(1).Substring(0, 4)), Val(fields(1).Substring(4, 2)), Val(fields(1).Substring(6, 2)))
                                Else
                                    record.EndDate = Date.MinValue
                                End If
                            Catch

                            End Try
                            Try
                                record.Kind = Val(fields(2))
                            Catch

                            End Try
                        Catch

                        End Try
                        Try
                            ' Keeping only the text after rulePos + 1 drops the header, so the
                            ' code below sees just the groups.
                            segments(segmentIndex) = segments(segmentIndex).Substring(rulePos + 1)
                        Catch

                        End Try
                    End If

                    ' A segment with no start date is always active; otherwise targetDate must lie
                    ' between start and end inclusive, so a start with a zero end never becomes
                    ' active. anyInRange notes that some segment was active even if none of its
                    ' codes survive.
                    If record.StartDate.Equals(Date.MinValue) = True OrElse (targetDate >= record.StartDate AndAlso targetDate <= record.EndDate) Then
                        anyInRange = True
                        'オプションの数を読み込み
                        fields = Nothing
                        fields = New String() {}
                        record.Values = String.Empty
                        fields = segments(segmentIndex).Split(REC_STRING, StringSplitOptions.None)
                        hasCodes = False
                        For fieldIndex = 0 To fields.Length - 1
                            If String.IsNullOrEmpty(fields(fieldIndex)) = False Then
                                codes.Clear()
                                codes.AddRange(fields(fieldIndex).Split(modConstants.REC_DETAILSTRS, StringSplitOptions.None))
                                For codeIndex = codes.Count - 1 To 0 Step -1
                                    ' Each code becomes its 1-based position in ARR_NUMBER, or 0
                                    ' when absent. Codes for which the matcher predicate finds no
                                    ' material are removed, walking backwards so that RemoveAt
                                    ' does not shift items not yet visited.
                                    matcher.Position2 = modConstants.ARR_NUMBER.IndexOf(codes(codeIndex)) + 1
                                    If materials.FindIndex(New Predicate(Of S_Materials)(AddressOf matcher.MatchesPosition)) < 0 Then codes.RemoveAt(codeIndex)
                                Next codeIndex
                                If (codes.Count > 0) Then
                                    If (String.IsNullOrEmpty(record.Values) = False) Then record.Values &= REC_STRING
                                    record.Values &= String.Join("%SP%", codes)
                                    hasCodes = True
                                Else
                                    If (String.IsNullOrEmpty(record.Values) = False) Then record.Values &= REC_STRING
                                    record.Values &= "%SP%"
                                End If
                            End If
                        Next fieldIndex
                        ' Only segments that kept at least one code are stored; defaultIndex ends
                        ' at the last stored segment without a start date, which becomes the base
                        ' of the merge.
                        If hasCodes = True Then
                            records.Add(record)
                            If record.StartDate.Equals(Date.MinValue) = True Then defaultIndex = records.Count - 1
                        End If
                    End If
                End If
            Next segmentIndex
        End If
        ' With nothing stored and no active segment, one record lists every material: Position 1
        ' contributes the first character of ARR_NUMBER and Position 3 the third, joined by
        ' REC_DETAILSTRS, so Position must be at least 1 or Substring throws. If segments were
        ' active but lost all their codes, records stays empty.
        If records.Count = 0 Then
            '初期のオプション？
            If anyInRange = False Then
                '選択肢を並びに該当する番号に
                Dim numbers As String = ARR_NUMBER
                merged = String.Empty
                '最初が選択肢の位置
                For index = 0 To materials.Count - 1
                    merged &= (numbers.Substring(materials(index).Position - 1, 1)) & REC_DETAILSTRS
                Next index
                record = New CZelos.ContractRecord
                record.Values = If(merged.EndsWith(REC_DETAILSTRS), merged.Substring(0, merged.Length - REC_DETAILSTRS.Length), merged).Trim
                record.Kind = CZelos.SegmentKind.Merge
                records.Add(record)
            End If
        Else
            '終了日が来ていない
            '特定のものを除いて連結
            '現在の実行リストを設定
            merged = String.Empty
            ' The record without a start date is the starting point, and the other records are
            ' then applied in stored order.
            If defaultIndex >= 0 Then
                merged = records(defaultIndex).Values
            End If
            'すでにあるものを併せる
            For index = 0 To records.Count - 1
                If index = defaultIndex Then Continue For
                '繰上割当以外は連結
                Select Case records(index).Kind
                    Case CZelos.SegmentKind.Continuous
                        'なにもしない　終わるまで続くルール
                    Case CZelos.SegmentKind.Merge
                        'ごとにコメントを区切っていく
                        fields = merged.Split(REC_STRING, StringSplitOptions.None)

                        segments = records(index).Values.Split(REC_STRING, StringSplitOptions.None)
                        merged = String.Empty
                        ' Merge combines slot by slot: with S = REC_STRING and D = REC_DETAILSTRS,
                        ' merged A S (blank) plus record B S C gives A D B S C. REC_STRING is
                        ' added only once text exists, so leading slots that end up empty produce
                        ' no separator and later slots move forward.
                        For partIndex = 0 To Math.Max(fields.Length, segments.Length) - 1
                            If String.IsNullOrEmpty(merged) = False Then merged &= REC_STRING
                            If partIndex < fields.Length Then
                                '以前の方に値がある
                                If String.IsNullOrEmpty(fields(partIndex).Trim) = False Then
                                    'データあり
                                    merged &= fields(partIndex)
                                    If partIndex < segments.Length AndAlso String.IsNullOrEmpty(segments(partIndex).Trim) = False Then merged &= REC_DETAILSTRS & segments(partIndex)
                                Else
                                    'データなしの部分は全部後ろで
                                    If partIndex < segments.Length AndAlso String.IsNullOrEmpty(segments(partIndex).Trim) = False Then merged &= segments(partIndex)
                                End If
                            Else
                                '後ろだけ
                                If partIndex < segments.Length AndAlso String.IsNullOrEmpty(segments(partIndex).Trim) = False Then merged &= segments(partIndex)
                            End If
                        Next partIndex

                    Case CZelos.SegmentKind.Overwrite
                        'すでにあるものを破棄
                        merged = records(index).Values
                End Select
            Next index
            'もう一度作りなおす
            record = New CZelos.ContractRecord
            ' records is rebuilt from merged, with each non-empty REC_STRING slot becoming the
            ' Values of one added record; no dates or kind are set on it.
            records.Clear()
            fields = merged.Split(REC_STRING, StringSplitOptions.None)
            For partIndex = 0 To fields.Length - 1
                If String.IsNullOrEmpty(fields(partIndex)) = False Then
                    record.Values = fields(partIndex)
                    records.Add(record)
                End If
            Next partIndex
        End If
        fields = Nothing
        segments = Nothing
        codes.Clear()
        codes = Nothing
        merged = Nothing
        record = Nothing
    End Sub


    ''' <summary>
    ''' Picks one material for a pair of counters. recordNumber selects a record and codeNumber
    ''' selects a code within its Values, both wrapping with Mod, and the code's 1-based ARR_NUMBER
    ''' position is passed to the lookup predicate. Returns the matching index in materials, or -1
    ''' when either list is empty, nothing matches or an exception occurs.
    ''' </summary>
    Private Function ResolveCyclicIndex(ByVal materials As List(Of S_Materials), ByVal records As List(Of CZelos.ContractRecord), ByVal recordNumber As Integer, ByVal codeNumber As Integer) As Integer
        Dim lookup As New CZelos.CellLookup
        Dim codes() As String = New String() {}
        Dim foundIndex As Integer = -1

        If (materials.Count > 0) AndAlso (records.Count > 0) Then
            Try
                Dim recordIndex As Integer
                ' With 3 records, recordNumber 7 selects record 1; with 2 codes, codeNumber 5
                ' selects code 1. A negative counter gives a negative Mod result, the indexer
                ' throws, and the Catch leaves -1.
                recordIndex = recordNumber Mod records.Count
                codes = records(recordIndex).Values.Split(REC_DETAILSTRS, StringSplitOptions.None)
                Dim codeIndex As Integer = codeNumber Mod codes.Length
                lookup.Position3 = ARR_NUMBER.IndexOf(codes(codeIndex)) + 1
                foundIndex = materials.FindIndex(New Predicate(Of S_Materials)(AddressOf lookup.MatchesPositionCheck))
            Catch ex As Exception
                '指定がない
            End Try
        End If
        codes = Nothing
        Return foundIndex

    End Function

End Class
