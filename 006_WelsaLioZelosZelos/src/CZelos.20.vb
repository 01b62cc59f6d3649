' Builds the export items for one export by reading its scheduler rows, expanding each row into
' the days it airs, and filing one item per day into date groups. A materials table and the
' scheduler query are opened first. Each scheduler row is then given its category texts and adv
' type and clamped to the requested window, and gets a day list that is either generated in memory
' or read by an episode query. Each day's item is filled from the scheduler row, a matching source
' row and a matching material row. The shared ExportMatchState carries the Id and CurrentGroup set
' just before every predicate call that uses its methods. Table handles are closed in Finally
' blocks, so they are released even when a row throws.
Imports System.Globalization
Imports WelsaLio.Db
Imports WelsaLio.Adv
Imports WelsaLio.Zelos

Partial Public Class CZelos

#Region "Private Helper"

    ''' <summary>
    ''' Appends to the caller's groups list and returns nothing else. Each row of the day table of
    ''' each scheduler row adds exactly one CExportItem, either to an existing group or to a new
    ''' one. sourceRows and sources come from the caller and are only searched or passed on. The
    ''' dateFrom and dateTo window clamps each scheduler row's days, but the scheduler query itself
    ''' is filtered by export.dDateFrom and filterValue.
    ''' </summary>
    Private Sub BuildExportItems(ByVal export As modStructure.S_Export, ByRef groups As List(Of CZelos.ExportGroup),
                                 ByVal dateFrom As DateTime, ByVal dateTo As DateTime, ByVal filterValue As String,
                                 ByVal advCategories As Dictionary(Of Long, S_AdvCategory),
                                 ByVal subCategories As Dictionary(Of Long, S_SubCategory),
                                 ByVal advTypes As SortedList(Of Long, modStructure.S_AdvTypes),
                                 ByVal useExternalDb As Boolean, ByVal externalDb As CDatabase,
                                 ByVal sourceRows As DataRow(), ByVal sources As List(Of S_Source),
                                 ByVal settings As ExportSettings)

        ' One matcher is reused for the whole run. Its Id and CurrentGroup are overwritten before
        ' each Array.Find or FindIndex call that passes one of its methods.
        Dim matcher As New ExportMatchState
        ' settings is used only here, handed to the matcher as its Comparer.
        matcher.Comparer = settings

        ' These start as empty tables, so the Dispose calls at the end have an object even when no
        ' query ran. With EnumFromMediaManager.None, episodeTable is never filled, so no items are
        ' produced.
        Dim schedulerTable As New DataTable
        Dim spareTable As New DataTable
        Dim episodeTable As New DataTable
        ' -1 marks a handle that was never opened. The Finally blocks pass these values to the
        ' close calls regardless.
        Dim schedulerHandle As Integer = -1
        Dim episodeHandle As Integer = -1
        Dim episodeSql As String = String.Empty
        Dim startDate As String = String.Empty
        Dim endDate As String = String.Empty
        Dim itemCount As Integer = 0
        Dim lastGroupKey As String = String.Empty
        Dim extCode As String = String.Empty
        Dim title As String = String.Empty
        Dim titleMaterial As String = String.Empty
        Dim commercialId As String = String.Empty
        Dim spotFile As String = String.Empty
        Dim spotFileAudio As String = String.Empty
        Dim advCategoryDescription As String
        Dim subCategoryDescription As String
        Dim materialsHandle As Integer = -1
        ' This starts as an empty array, not Nothing, so Array.Find below simply returns
        ' Nothing when no material table was read, as without a media manager.
        Dim materialRows() As DataRow = New DataRow(-1) {}
        Dim groupLabel As String = String.Empty
        Dim groupKey As String = String.Empty
        Dim sourceRow As DataRow
        Dim materialRow As DataRow
        Dim advType As modStructure.S_AdvTypes
        Dim groupIndex As Integer
        Dim sql As String = String.Empty
        Dim excludeIdentifiers As String
        Dim sourceId As String
        Dim endLimit As String

        itemCount = 0
        lastGroupKey = String.Empty
        groupLabel = String.Empty
        groupKey = String.Empty
        sql = String.Empty

        ' Philo and the external manager build the materials and scheduler queries. Without a
        ' media manager sql stays empty.
        Select Case export.FromMediaMgr
            Case modEnum.EnumFromMediaManager.Philo, modEnum.EnumFromMediaManager.ExternalManager
                ' Reads the whole materials table once. Its rows are later searched in memory for
                ' each day instead of queried per row.
                sql = StringTable.GetString(2006592522) & _Table.Materials
                sql &= StringTable.GetString(2006627808)
                materialsHandle = _OpenTable(sql, String.Empty, String.Empty, True, String.Empty)
                '
                materialRows = Database._TBL_DataRow(materialsHandle)
                '
                sql = String.Empty
                ' Both branches build the same scheduler query and differ only in the fragment
                ' placed before the start date. Both use export.dDateFrom, not the dateFrom
                ' argument.
                If export.Release = 1 Then
                    sql = StringTable.GetString(2006627785)
                    sql &= _Table.ContractScheduler & StringTable.GetString(2006590076)
                    sql &= _Table.ContractSchedulerDetail
                    sql &= StringTable.GetString(2006628017)
                    sql &= _Table.Area & StringTable.GetString(2006605794)
                    sql &= _Table.Channel & StringTable.GetString(2006605631)
                    sql &= _Table.Contract & StringTable.GetString(2006605591)
                    sql &= _Table.Products & StringTable.GetString(2006623331)
                    sql &= _Table.ContractDetail
                    sql &= StringTable.GetString(2006627975) & export.dDateFrom.ToString(StringTable.GetString(2006604509))
                    sql &= StringTable.GetString(2006627928) & filterValue
                    sql &= StringTable.GetString(2006628276)
                Else
                    sql = StringTable.GetString(2006627785)
                    sql &= _Table.ContractScheduler & StringTable.GetString(2006590076)
                    sql &= _Table.ContractSchedulerDetail
                    sql &= StringTable.GetString(2006628017)
                    sql &= _Table.Area & StringTable.GetString(2006605794)
                    sql &= _Table.Channel & StringTable.GetString(2006605631)
                    sql &= _Table.Contract & StringTable.GetString(2006605591)
                    sql &= _Table.Products & StringTable.GetString(2006623331)
                    sql &= _Table.ContractDetail
                    sql &= StringTable.GetString(2006628339) & export.dDateFrom.ToString(StringTable.GetString(2006604509))
                    sql &= StringTable.GetString(2006627928) & filterValue
                    sql &= StringTable.GetString(2006628276)
                End If
            ' With None, sql stays empty and is still passed to _OpenTable below. The loop only
            ' runs if _TBL_DataTable returns a table for that handle.
            Case modEnum.EnumFromMediaManager.None
        End Select

        schedulerHandle = _OpenTable(sql, String.Empty, String.Empty, True, String.Empty)
        ' This outer Try exists so its Finally closes the scheduler and materials handles whatever
        ' happens inside the loop.
        Try

        ' se trova la scheduler apre tutto ciclo su adv
        schedulerTable = Database._TBL_DataTable(schedulerHandle)
        ' A missing scheduler table produces no items and leaves groups untouched.
        If schedulerTable IsNot Nothing Then
            Dim lastSchedulerRow = schedulerTable.Rows.Count - 1
            For i = 0 To lastSchedulerRow

                ' A DBNull category id fails the cast and a missing key fails TryGetValue. Either
                ' way the description stays empty and the row is still exported.
                advCategoryDescription = String.Empty
                Try
                    Dim categoryId As Int64 = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006587535)), Long)
                    Dim category As New S_AdvCategory
                    If advCategories.TryGetValue(categoryId, category) Then
                        advCategoryDescription = category.Description
                    End If
                Catch
                End Try

                subCategoryDescription = String.Empty
                Try
                    Dim subCategoryId As Int64 = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006587643)), Long)
                    Dim subCategory As New S_SubCategory
                    If subCategories.TryGetValue(subCategoryId, subCategory) Then
                        subCategoryDescription = subCategory.Description
                    End If
                Catch
                End Try

                Try
                    ' advType is reset on each row, so a failed cast or an unknown key leaves the
                    ' fresh instance rather than the previous row's type. matcher.Id set here is
                    ' overwritten again before it is used for the lookups below.
                    advType = New modStructure.S_AdvTypes
                    matcher.Id = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006622352)), Long)
                    Dim typeIndex = advTypes.IndexOfKey(matcher.Id)
                    If typeIndex >= 0 Then
                        Dim typeEntry = advTypes.ElementAt(typeIndex)
                        advType = typeEntry.Value
                    End If
                Catch
                End Try

                ' The row's start is raised to dateFrom and its end lowered to dateTo, giving the
                ' overlap of the two ranges. For example, a row from day 1 to day 40 with a window
                ' of days 10 to 30 becomes days 10 to 30. The comparisons are on the formatted
                ' strings, not on DateTime values.
                startDate = ToDateString(schedulerTable.Rows(i).Item(StringTable.GetString(2006589257)))
                If startDate < dateFrom.ToString(StringTable.GetString(2006604509)) Then
                    startDate = dateFrom.ToString(StringTable.GetString(2006604509))
                End If
                endDate = ToDateString(schedulerTable.Rows(i).Item(StringTable.GetString(2006587576)))
                endLimit = dateTo.ToString(StringTable.GetString(2006604509))
                If endLimit < endDate Then
                    endDate = endLimit
                End If
                episodeHandle = -1

                Select Case export.FromMediaMgr
                    Case modEnum.EnumFromMediaManager.Philo

                        ' Days are generated in memory when episodes are forced by
                        ' iCalculateEpisodes = 1 or the row's flag column is 0. Otherwise, only
                        ' iCalculateEpisodes = 0 runs the episode query.
                        If export.iCalculateEpisodes = 1 OrElse schedulerTable.Rows(i).Item(StringTable.GetString(2006600534)) = 0 Then

                            With episodeTable
                                ' Clear removes rows but keeps columns, so the date column is
                                ' added only once. The table cleared here may be one returned by
                                ' an earlier episode query.
                                .Clear()
                                If Not .Columns.Contains(StringTable.GetString(2006596373)) Then
                                    .Columns.Add(StringTable.GetString(2006596373), GetType(DateTime))
                                End If
                                Dim lastDay As DateTime
                                ' A string that fails to parse leaves DateTime.MinValue in lastDay
                                ' or firstDay, which changes the span computed below.
                                DateTime.TryParseExact(endDate, StringTable.GetString(2006604509), CultureInfo.InvariantCulture, DateTimeStyles.None, lastDay)
                                Dim firstDay As DateTime
                                DateTime.TryParseExact(startDate, StringTable.GetString(2006604509), CultureInfo.InvariantCulture, DateTimeStyles.None, firstDay)
                                Dim span As TimeSpan = lastDay.Subtract(firstDay)

                                ' The loop is inclusive, so a span of 2 days gives 3 rows:
                                ' firstDay, +1 and +2. An end before the start gives a negative
                                ' Days and no rows.
                                Dim dayCount = span.Days
                                For day As Integer = 0 To dayCount
                                    Dim dayRow = .NewRow
                                    dayRow(StringTable.GetString(2006596373)) = firstDay.AddDays(day)
                                    .Rows.Add(dayRow)
                                Next
                            End With

                        Else

                            If export.iCalculateEpisodes = 0 Then
                                ' startDate is split at offsets 0, 5 and 8, which requires at
                                ' least ten characters, and endDate is appended whole. The last
                                ' value appended comes straight from the scheduler row.
                                episodeSql = StringTable.GetString(2006628199) & export.oConnectionMediaMgr.Prefix & StringTable.GetString(2006626495) & export.oConnectionMediaMgr.Prefix & StringTable.GetString(2006626443) &
                                    startDate.Substring(0, 4) & StringTable.GetString(2006626354) & startDate.Substring(5, 2) & StringTable.GetString(2006626354) &
                                    startDate.Substring(8, 2) & StringTable.GetString(2006626346) & endDate & StringTable.GetString(2006626325) &
                                    schedulerTable.Rows(i).Item(StringTable.GetString(2006588580))

                                ' The handle is kept in episodeHandle so the inner Finally can
                                ' close it on the same database that opened it.
                                If useExternalDb = True Then
                                    episodeHandle = externalDb._TBL_Open(episodeSql)
                                    episodeTable = externalDb._TBL_DataTable(episodeHandle)
                                Else
                                    episodeHandle = _OpenTable(episodeSql, String.Empty, String.Empty, True, String.Empty)
                                    episodeTable = Database._TBL_DataTable(episodeHandle)
                                End If

                            End If
                        End If
                    Case modEnum.EnumFromMediaManager.ExternalManager

                        ' Same in-memory day expansion as the Philo case, with the same inclusive
                        ' count and the same parse fallback.
                        If export.iCalculateEpisodes = 1 OrElse schedulerTable.Rows(i).Item(StringTable.GetString(2006600534)) = 0 Then
                            With episodeTable
                                .Clear()
                                If Not .Columns.Contains(StringTable.GetString(2006596373)) Then
                                    .Columns.Add(StringTable.GetString(2006596373), GetType(DateTime))
                                End If
                                Dim lastDay As DateTime
                                DateTime.TryParseExact(endDate, StringTable.GetString(2006604509), CultureInfo.InvariantCulture, DateTimeStyles.None, lastDay)
                                Dim firstDay As DateTime
                                DateTime.TryParseExact(startDate, StringTable.GetString(2006604509), CultureInfo.InvariantCulture, DateTimeStyles.None, firstDay)
                                Dim span = lastDay.Subtract(firstDay)
                                Dim dayCount = span.Days
                                For day As Integer = 0 To dayCount
                                    Dim dayRow = .NewRow
                                    dayRow(StringTable.GetString(2006596373)) = firstDay.AddDays(day)
                                    .Rows.Add(dayRow)
                                Next
                            End With
                        Else

                            If export.iCalculateEpisodes = 0 Then

                                ' Unlike the Philo query, this one also splits endDate at offsets
                                ' 0, 5 and 8, so both dates need at least ten characters.
                                episodeSql = StringTable.GetString(2006626418) & export.oConnectionMediaMgr.Prefix & StringTable.GetString(2006626387) & startDate.Substring(0, 4) &
                                    StringTable.GetString(2006626354) & startDate.Substring(5, 2) & StringTable.GetString(2006626354) &
                                    startDate.Substring(8, 2) & StringTable.GetString(2006626346) & endDate.Substring(0, 4) &
                                    StringTable.GetString(2006626354) & endDate.Substring(5, 2) & StringTable.GetString(2006626354) &
                                    endDate.Substring(8, 2) & StringTable.GetString(2006626729) &
                                    schedulerTable.Rows(i).Item(StringTable.GetString(2006588580))

                                If useExternalDb = True Then
                                    episodeHandle = externalDb._TBL_Open(episodeSql)
                                    episodeTable = externalDb._TBL_DataTable(episodeHandle)
                                Else
                                    episodeHandle = _OpenTable(episodeSql, String.Empty, String.Empty, True, String.Empty)
                                    episodeTable = Database._TBL_DataTable(episodeHandle)
                                End If

                            End If
                        End If
                End Select

                ' This per-row Try lets the Finally close the episode handle after every scheduler
                ' row. Any exception still propagates and ends the whole method.
                Try
                ' patch to avoid exception
                If episodeTable IsNot Nothing Then

                    Dim lastEpisodeRow = episodeTable.Rows.Count - 1
                    ' Each day row becomes one export item for the current scheduler row.
                    For j = 0 To lastEpisodeRow

                        Dim typeValue As Object
                        ' A fresh group is built per day. Its Date3 comes from the day row, and
                        ' stays DateTime.MinValue if the value does not parse.
                        matcher.CurrentGroup = New ExportGroup
                        DateTime.TryParseExact(ToDateString(episodeTable.Rows(j).Item(StringTable.GetString(2006596373))), StringTable.GetString(2006604509), CultureInfo.InvariantCulture, DateTimeStyles.None, matcher.CurrentGroup.Date3)
                        '
                        groupKey = schedulerTable.Rows(i).Item(StringTable.GetString(2006604000))
                        ' The label is rebuilt only when the group key changes from the previous
                        ' item. Consecutive scheduler rows with the same key reuse the label
                        ' computed earlier.
                        If lastGroupKey <> groupKey Then
                            lastGroupKey = groupKey
                            typeValue = schedulerTable.Rows(i).Item(StringTable.GetString(2006623940))
                            ' A type value equal to either of the two compared strings gets a
                            ' prefix. The separator and the key are always appended after it.
                            If CBool(CBool(typeValue = StringTable.GetString(2006627758)) OrElse CBool(typeValue = StringTable.GetString(2006627736))) Then
                                groupLabel = StringTable.GetString(2006626698)
                            Else
                                groupLabel = String.Empty
                            End If
                            groupLabel &= StringTable.GetString(2006627816) & groupKey
                        End If

                        materialRow = Nothing
                        '
                        Select Case export.Release
                            ' With Release 1, the source id is read directly from a scheduler
                            ' column through Val, and DBNull means 0. Otherwise, the scheduler id
                            ' is first matched against a material row, and that row supplies the
                            ' id.
                            Case 1
                                '
                                If schedulerTable.Rows(i).Item(StringTable.GetString(2006587565)) IsNot DBNull.Value Then
                                    matcher.Id = CLng(Val(schedulerTable.Rows(i).Item(StringTable.GetString(2006587565))))
                                Else
                                    matcher.Id = 0
                                End If
                            Case Else

                                matcher.Id = CLng(schedulerTable.Rows(i).Item(StringTable.GetString(2006590915)))

                                If matcher.Id > 0 Then
                                    ' materialRow is kept for the later spot file and Link
                                    ' fallbacks. Without a match, Id becomes 0 and no source row
                                    ' is searched.
                                    materialRow = Array.Find(materialRows, AddressOf matcher.MatchesId)
                                    If materialRow IsNot Nothing Then
                                        matcher.Id = CLng(materialRow.Item(StringTable.GetString(2006584519)))
                                    Else
                                        matcher.Id = 0
                                    End If
                                End If
                        End Select
                        '
                        If matcher.Id > 0 Then
                            sourceRow = Array.Find(sourceRows, AddressOf matcher.MatchesAltId)
                        Else
                            sourceRow = Nothing
                        End If
                        '
                        commercialId = String.Empty
                        extCode = String.Empty
                        spotFile = String.Empty
                        spotFileAudio = String.Empty
                        title = String.Empty
                        titleMaterial = String.Empty
                        Try
                            ' The scheduler title wins. The source row's material title is used
                            ' only when this one is empty.
                            If String.IsNullOrEmpty(schedulerTable.Rows(i).Item(StringTable.GetString(2006587605)).ToString) = False Then
                                title = schedulerTable.Rows(i).Item(StringTable.GetString(2006587605)).ToString
                            End If
                        Catch
                        End Try

                        If matcher.Id > 0 Then
                            '
                            If sourceRows.Length > 0 AndAlso sourceRow IsNot Nothing Then
                                '
                                commercialId = sourceRow.Item(StringTable.GetString(2006590915)).ToString

                                ' Each source value is copied only when it is neither DBNull nor
                                ' empty. Otherwise the reset value, or the later fallback, stays
                                ' in place.
                                If sourceRow.Item(StringTable.GetString(2006604175)) IsNot DBNull.Value AndAlso sourceRow.Item(StringTable.GetString(2006604175)).ToString() <> String.Empty Then
                                    extCode = sourceRow.Item(StringTable.GetString(2006604175)).ToString()
                                End If
                                If sourceRow.Item(StringTable.GetString(2006604218)) IsNot DBNull.Value AndAlso sourceRow.Item(StringTable.GetString(2006604218)) <> String.Empty Then
                                    spotFile = sourceRow.Item(StringTable.GetString(2006604218)).ToString().Trim()
                                End If
                                If sourceRow.Item(StringTable.GetString(2006623971)) IsNot DBNull.Value AndAlso sourceRow.Item(StringTable.GetString(2006623971)) <> String.Empty Then
                                    spotFileAudio = sourceRow.Item(StringTable.GetString(2006623971)).ToString().Trim()
                                End If
                                If sourceRow.Item(StringTable.GetString(2006603846)) IsNot DBNull.Value AndAlso sourceRow.Item(StringTable.GetString(2006603846)) <> String.Empty Then
                                    titleMaterial = sourceRow.Item(StringTable.GetString(2006603846)).ToString()
                                    If String.IsNullOrEmpty(title) Then
                                        title = titleMaterial
                                    End If

                                End If

                                ' Both file names are completed against the sources list using the
                                ' source id parsed by Val. Any exception here is swallowed, and
                                ' the item keeps the names it has.
                                Try
                                    If sourceRow.Item(StringTable.GetString(2006604265)) IsNot DBNull.Value Then
                                        sourceId = CType(sourceRow.Item(StringTable.GetString(2006604265)), String)
                                        Me._CreateCompleteFilename(spotFile, CLng(Val(sourceId)), sources)
                                        Me._CreateCompleteFilename(spotFileAudio, CLng(Val(sourceId)), sources)
                                    End If

                                Catch

                                End Try
                                '
                            End If
                        End If

                        ' Without a code from the source row, the code is taken from the scheduler
                        ' row.
                        If extCode = String.Empty Then extCode = schedulerTable.Rows(i).Item(StringTable.GetString(2006596851)).ToString

                        If materialRow IsNot Nothing Then
                            ' The material row supplies the spot file only when the source row
                            ' gave none. A fragment is removed from that value before it is used.
                            If spotFile = String.Empty And materialRow.Item(StringTable.GetString(2006588372)) IsNot DBNull.Value Then
                                spotFile = materialRow.Item(StringTable.GetString(2006588372)).ToString.Replace(StringTable.GetString(2006627414), String.Empty)
                            End If
                        End If

                        ' These fields, together with Date3 and Code, form the group that
                        ' MatchesItem compares against existing groups.
                        matcher.CurrentGroup.Priority2 = CLng(schedulerTable.Rows(i).Item(StringTable.GetString(2006627402)))
                        matcher.CurrentGroup.Sequence = CLng(schedulerTable.Rows(i).Item(StringTable.GetString(2006627773)))
                        matcher.CurrentGroup.Code = groupLabel
                        '
                        Dim exportItem As New CZelos.CExportItem
                        ' ID, AdvType, Priority and the two category ids are cast without a Try,
                        ' so a DBNull there throws and ends the method. IDParent and ChildType are
                        ' optional and keep their defaults on a failed cast.
                        exportItem.ID = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006603876)), Long)
                        Try
                            exportItem.IDParent = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006624169)), Long)
                        Catch
                        End Try
                        Try
                            exportItem.ChildType = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006589288)), Integer)
                        Catch
                        End Try

                        exportItem.AdvType = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006623799)), Long)
                        exportItem.Priority = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006587548)), Integer)

                        exportItem.IdAdvCategory = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006587535)), Integer)
                        exportItem.DesAdvCategory = advCategoryDescription
                        exportItem.IdSubCategory = CType(schedulerTable.Rows(i).Item(StringTable.GetString(2006587643)), Integer)
                        exportItem.DesSubCategory = subCategoryDescription
                        exportItem.CommercialId = commercialId
                        exportItem.extCode = extCode
                        exportItem.spotfile = spotFile
                        exportItem.spotfileaudio = spotFileAudio
                        exportItem.title = title
                        exportItem.title_material = titleMaterial
                        '
                        If sourceRow IsNot Nothing Then
                            exportItem.bRow = True
                            exportItem.markin = CType(sourceRow.Item(StringTable.GetString(2006604162)), Integer)
                            exportItem.markout = CType(sourceRow.Item(StringTable.GetString(2006604279)), Integer)
                            exportItem.source = CType(sourceRow.Item(StringTable.GetString(2006604265)), String)
                            exportItem.image = CType(sourceRow.Item(StringTable.GetString(2006604232)), String)
                            exportItem.volume = CType(sourceRow.Item(StringTable.GetString(2006604092)), String)
                            exportItem.copyr1 = CType(sourceRow.Item(StringTable.GetString(2006604081)), String)
                            exportItem.copyr2 = sourceRow.Item(StringTable.GetString(2006604066)).ToString
                            exportItem.copyr3 = sourceRow.Item(StringTable.GetString(2006604055)).ToString
                            exportItem.copyr4 = sourceRow.Item(StringTable.GetString(2006604040)).ToString
                            exportItem.copyr5 = CType(sourceRow.Item(StringTable.GetString(2006604157)), String)
                            exportItem.forcefield = CType(sourceRow.Item(StringTable.GetString(2006604142)), Integer)

                            Try
                                exportItem.IgnoreMark = CType(sourceRow.Item(StringTable.GetString(2006604127)), Integer)
                            Catch
                            End Try
                        End If
                        ' Link is the material row's raw value, without the fragment removal
                        ' applied to the spot file fallback.
                        If materialRow IsNot Nothing Then
                            exportItem.Link = materialRow.Item(StringTable.GetString(2006588372)).ToString
                        End If

                        ' The certificate joins two scheduler columns and the resolved extCode
                        ' with the same separator, so it reflects the source code when one was
                        ' found.
                        exportItem.Certificate = schedulerTable.Rows(i).Item(StringTable.GetString(2006597522)) & StringTable.GetString(2006601695) & schedulerTable.Rows(i).Item(StringTable.GetString(2006603986)) & StringTable.GetString(2006601695) & extCode

                        '
                        If advType.ID > 0 Then

                            ' excludeIdentifiers is reset before the flags are read. Without a
                            ' type ID above 0, the item's ExcludeIdentifiers is never assigned
                            ' here.
                            excludeIdentifiers = String.Empty
                            If Not advType.bFlag_I Then
                                excludeIdentifiers &= StringTable.GetString(2006625093)
                            End If
                            If Not advType.bFlag_O Then
                                excludeIdentifiers &= StringTable.GetString(2006627517)
                            End If
                            If Not advType.bFlag_C Then
                                excludeIdentifiers &= StringTable.GetString(2006627509)
                            End If
                            exportItem.ExcludeIdentifiers = excludeIdentifiers
                        End If
                        '
                        FillExportItem(export, exportItem, schedulerTable.Rows(i), sourceRows, sources)

                        'se NON trovo il record aggiungo un nuovo item alla lista
                        groupIndex = groups.FindIndex(AddressOf matcher.MatchesItem)
                        ' When MatchesItem accepts an existing group, the freshly built group is
                        ' discarded and the item joins that group. This lets items from different
                        ' scheduler rows share one group.
                        If groupIndex < 0 Then
                            groups.Add(matcher.CurrentGroup)
                            groupIndex = groups.Count - 1
                        End If
                        groups(groupIndex).Items.Add(exportItem)
                        ' Clearing CurrentGroup ensures each day builds and compares its own new
                        ' group.
                        matcher.CurrentGroup = Nothing

                        itemCount += 1
                    Next
                End If

                Finally
                ' Runs once per scheduler row, after its days have been processed, even when one throws.
                If useExternalDb = True Then
                    externalDb._TBL_Close(episodeHandle)
                Else
                    _CloseTable(episodeHandle)
                End If
                End Try
            Next
        End If


        ' Any Dispose failure is swallowed. episodeTable may be Nothing after an episode query
        ' returned no table.
        Try
            spareTable.Dispose()
            schedulerTable.Dispose()
            episodeTable.Dispose()
        Catch
        End Try

        Finally
        ' Both handles are closed even if the materials table was never opened and its handle is
        ' still -1.
        _CloseTable(schedulerHandle)
        _CloseTable(materialsHandle)
        End Try
        ' Drops the reference to the material rows read from the materials table once the handles
        ' are closed.
        materialRows = Nothing
    End Sub


#End Region

End Class
