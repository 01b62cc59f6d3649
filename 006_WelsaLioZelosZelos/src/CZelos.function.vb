' Builds day-by-day export files of scheduled time rows for a date range and a set of areas. Rows
' come from one or two queries picked by the media manager mode, get merged, sorted and
' normalised, and are copied into a fixed-schema ExportTable (one extra copy per listed channel).
' Each ExportTable row becomes a CExportItem inside an ExportGroup found by key matching, and the
' groups and their items are then sorted. The sorted items are written through a single CConfig
' writer, which is pointed at a new year-folder file whenever the group day changes. writeHeader,
' PrevDate, PrevText and CountPerDay carry the file, header and numbering state across the loop.
Imports System.IO
Imports WelsaLio.Db
Imports WelsaLio._Database
Imports WelsaLio._DataAccessLayer

Imports WelsaLio._Table
Imports WelsaLio._File
Imports WelsaLio._Folder

Partial Public Class CZelos

#Region " Funzioni Private "

	''' <summary>
	''' Returns True only when the whole main block, including ZelosExportAreas, finishes without an
	''' exception; any exception leaves the result False, and the cleanup blocks after the main Try
	''' still run.
	''' </summary>
	Private Function ZelosExportAM(ByVal oExport As S_Export, ByVal SaveFolder As String, ByVal ListAreas As List(Of S_Area), ByVal OrderMode As ExportOrderingMode) As Boolean

		Dim Esito As Boolean
		Dim dbMgr As CDatabase = Nothing
		Dim EsitoQuery As Boolean

		Dim ListPlaylists As New List(Of Long)

		Dim nFile As String
		Dim nFolder As String

		' Table handles start at -1, so the cleanup block after the main Try closes them even when
		' a failure happened before they were opened.
		Dim hTable As Integer = -1
		Dim Categories As New List(Of S_Source)

		Dim hTableDelWelsalio As Integer = -1
		Dim TABLE_Deleted As New DataTable

		' CountPerDay numbers the keys written under the current header, PrevDate detects a day
		' change between groups, and PrevText holds the header currently being written.
		Dim CountPerDay As Integer = 0
		Dim PrevDate As String = String.Empty
		Dim CurDate As String = String.Empty
		Dim PrevCodSpotfile As String
		Dim PrevText As String = String.Empty
		Dim FileName As String

		Dim NameFolderYear As String = String.Empty

		Dim dictAdvCateg As Dictionary(Of Long, S_AdvCategory)
		Dim dictSubCat As Dictionary(Of Long, S_SubCategory)
		Dim typesLookup As SortedList(Of Long, S_AdvTypes)
		Dim FromMediaMgr As EnumFromMediaManager

		Dim hAreas As Integer = -1
		Dim hAreasMediaMgr As Integer = -1
		Dim AreasMediaMgr() As DataRow = New DataRow() {} 'attenzione, li carica tutti
		Dim hReplayMgr As Integer = -1
		Dim ReplayMgr() As DataRow = New DataRow() {}
		Dim Sources() As String
		Dim strFilterArea As String
		Dim LinkedTable As String

		Dim TimeTable As String
		Dim RepTable As String
		Dim StartDate As String
		Dim EndDate As String
		Dim TableView As DataView

		Dim resultDate As Date

		' Becomes True once any item is written, meaning the writer holds a file that must be
		' detached and given permissions before moving on.
		Dim writeHeader As Boolean = False

		Dim oConfig As New WelsaLio._Config.CConfig

		Dim ErrMsg As Exception
		Dim idxInd As Integer
		Dim ExportTable As New DataTable

		Dim drRow As DataRow
		Dim itemToAdd As CExportItem

		Dim oComparerHolder As ComparerHolder = Nothing
		Dim oCExportFull_Adv As GroupKeyMatcher = Nothing
		Dim ListGroups As New List(Of ExportGroup)

		Dim iCntRep As Integer
		Dim iIdxRep As Integer
		Dim idx2 As Integer

		Dim cnt As Integer

		Try
			' An unset start date means the export starts from the current moment.
			If oExport.dDateFrom.Equals(Date.MinValue) Then oExport.dDateFrom = Date.Now
			resultDate = oExport.dDateFrom

			' The end date is the start plus DaysNumber days, so a DaysNumber of 3 ends three days
			' after the start; zero or a negative count leaves both dates equal.
			If oExport.DaysNumber > 0 Then resultDate = resultDate.AddDays(oExport.DaysNumber)

			' Joins the area IDs with commas, so areas 4, 7 and 9 give "4,7,9"; an empty list
			' gives an empty filter.
			strFilterArea = String.Empty
			For idxInd = 0 To ListAreas.Count - 1
				If idxInd > 0 Then strFilterArea &= ","
				strFilterArea &= CStr(ListAreas(idxInd).ID)
			Next

			' Categories stay an empty list for every mode except Philo, and are passed on to each
			' record read.
			If oExport.FromMediaMgr = EnumFromMediaManager.Philo Then

				Categories = LoadSources(Me, oExport.oConnectionMediaMgr.Prefix)
			End If

			' These lookups are loaded once and shared by every record read and by
			' BuildExportItems.
			dictAdvCateg = AdvCategories.GetCategoriesDescrMap(Me)
			dictSubCat = AdvCategories.GetSubCategoriesDescrMap(Me)
			typesLookup = LoadAdvTypes()

			TimeTable = String.Empty
			RepTable = String.Empty

			' Both bounds are formatted as yyyyMMdd text before they are placed into the query
			' strings.
			StartDate = oExport.dDateFrom.ToString("yyyyMMdd")
			EndDate = resultDate.ToString("yyyyMMdd")

			FromMediaMgr = oExport.FromMediaMgr

			' Empty and Philo use the two query builders with the area filter. ExternalManager
			' concatenates table fragments with the start date twice and the end date, does not
			' use the area filter, and has no second query.
			Select Case FromMediaMgr

				Case EnumFromMediaManager.Empty, EnumFromMediaManager.Philo
					TimeTable = BuildExportQuery(oExport, strFilterArea, StartDate, EndDate)
					RepTable = BuildReportBlock(oExport, strFilterArea, StartDate, EndDate)
				Case EnumFromMediaManager.ExternalManager
					TimeTable = _Table.ContractTime _
					 & _Table.ContractSchedulerDetail _
					 & _Table.ContractScheduler _
					 & _Table.Area _
					 & _Table.Channel _
					 & _Table.Contract _
					 & _Table.Materials _
					 & _Table.Products _
					 & _Table.Times _
					 & _Table.Customer _
					 & StartDate _
					 & _Table.MARK _
					 & StartDate _
					 & _Table.WHERE _
					 & EndDate
					RepTable = String.Empty

			End Select

			' The main query result becomes the working table that every later step reads and
			' edits.
			hTable = _OpenTable(TimeTable, String.Empty, String.Empty, True, String.Empty)
			TABLE_Deleted = Database._TBL_DataTable(hTable)

			' DataTable.Merge adds the second query's rows to the same table, or updates rows
			' whose primary key matches if the table has one.
			If Not String.IsNullOrEmpty(RepTable) Then
				hTableDelWelsalio = Database._TBL_Open(RepTable)
				If hTableDelWelsalio >= 0 Then
					Dim TableView3 As DataTable = Database._TBL_DataTable(hTableDelWelsalio)
					TABLE_Deleted.Merge(TableView3)
				End If
			End If

			TableView = TABLE_Deleted.DefaultView

			' Sorting goes through DefaultView, and ToTable then builds a new table in that order;
			' any other SortBy value keeps the query order.
			Select Case oExport.SortBy

				Case ExportSortMode.AreaChannel
					TableView.Sort = _Table.ContractAreaColumn
				Case ExportSortMode.DateStart
					TableView.Sort = _Table.ContractSchedulerDetailDateStartColumn & " Asc"
			End Select

			TABLE_Deleted = TableView.ToTable

			' The area lookup rows come from a separate database when a server is configured, and
			' otherwise from this instance's own connection. EsitoQuery records that the separate
			' connection path was taken, and the linked-row lookups and the cleanup use it to
			' choose dbMgr over local tables.
			If Not oExport.FromMediaMgr = EnumFromMediaManager.Empty Then
				FileName = ZelosGetAreasMediaMgrTable(oExport.FromMediaMgr, oExport.oConnectionMediaMgr.Prefix)
				If Not String.IsNullOrEmpty(oExport.oConnectionMediaMgr.Server) Then
					EsitoQuery = True
					Dim sc As New S_Connection
					With sc
						.Server = oExport.oConnectionMediaMgr.Server
						.User = oExport.oConnectionMediaMgr.User
						.Password = oExport.oConnectionMediaMgr.Pwd
						.Type = oExport.oConnectionMediaMgr.Type
						.TimeOut = oExport.oConnectionMediaMgr.TimeOut
						.Schema = oExport.oConnectionMediaMgr.Schema
					End With
					dbMgr = New WelsaLio.Db.Drivers.WelsaLioDatabase

					dbMgr._DB_Connection = sc
					If dbMgr._DB_Open(sc.Schema) Then
						hAreasMediaMgr = dbMgr._TBL_Open(FileName) 'tabella su WelsaLio
						AreasMediaMgr = dbMgr._TBL_DataRow(hAreasMediaMgr)
					End If
				Else

					hAreasMediaMgr = _OpenTable(FileName, String.Empty, String.Empty, True, String.Empty) 'tabella su WelsaLio
					AreasMediaMgr = Database._TBL_DataRow(hAreasMediaMgr)

				End If

			End If

			If Not TABLE_Deleted Is Nothing Then

				oComparerHolder = New ComparerHolder(oComparerHolder)

				' ImportRow keeps only values whose column names exist here. Columns added without
				' a type hold text, while the start date and the parent ID are typed as DateTime
				' and Long.
				ExportTable = New DataTable

				ExportTable.Columns.Add(_Table.ContractFromDateColumn)
				ExportTable.Columns.Add(_Table.ContractSchedulerDetailDateStartColumn, GetType(DateTime))
				ExportTable.Columns.Add(_Table.ContractTimeIDColumn)
				ExportTable.Columns.Add(_Table.ContractSchedulerIDColumn)
				ExportTable.Columns.Add(_Table.ContractTimePlanSourceColumn)
				ExportTable.Columns.Add(_Table.ContractTimeFixedTimeColumn)
				ExportTable.Columns.Add(_Table.reso)
				ExportTable.Columns.Add(_Table.trcontratto)
				ExportTable.Columns.Add(_Table.trIntro)
				ExportTable.Columns.Add(_Table.trfinaleclip)
				ExportTable.Columns.Add(_Table.trfinale)
				ExportTable.Columns.Add(_Table.trformato)
				ExportTable.Columns.Add(_Table.trdigital)
				ExportTable.Columns.Add(_Table.trimp)
				ExportTable.Columns.Add(_Table.ContractTimeLongIDCategoryColumn)
				ExportTable.Columns.Add(_Table.ContractTimeTimePlayColumn)
				ExportTable.Columns.Add(_Table.ContractTimePriorityColumn)
				ExportTable.Columns.Add(_Table.ContractTimeColumn)
				ExportTable.Columns.Add(_Table.ContractTimeDayBeforeColumn)
				ExportTable.Columns.Add(_Table.trforcefield)
				ExportTable.Columns.Add(_Table.ContractSchedulerIDCustomerColumn)
				ExportTable.Columns.Add(_Table.ContractRowLinkIDColumn)
				ExportTable.Columns.Add(_Table.ContractRowExternalIDColumn)
				ExportTable.Columns.Add(_Table.MediaAreasID)
				ExportTable.Columns.Add(_Table.ContractSchedulerDetailChannelTypeColumn)
				ExportTable.Columns.Add(_Table.ContractRowMaterialsColumn)
				ExportTable.Columns.Add(_Table.ContractRowMaterialCodColumn)
				ExportTable.Columns.Add(_Table.ContractTimeLink)
				ExportTable.Columns.Add(_Table.hour)
				ExportTable.Columns.Add(_Table.minute)
				ExportTable.Columns.Add(_Table.second)
				ExportTable.Columns.Add(_Table.ContractTimeSpeakerColumn)
				ExportTable.Columns.Add(_Table.ContractTimeLanguageColumn)
				ExportTable.Columns.Add(_Table.ContractTimeIDCategoryColumn)
				ExportTable.Columns.Add(_Table.ContractRowLinkedIDColumn)
				ExportTable.Columns.Add(_Table.ContractTimeLongTypeColumn)
				ExportTable.Columns.Add(_Table.ContractSchedulerCustomerCodeColumn)
				ExportTable.Columns.Add(_Table.ZL_Title)
				ExportTable.Columns.Add(_Table.zl_priority_timevoc)
				ExportTable.Columns.Add(_Table.ContractRowChargeColumn)
				ExportTable.Columns.Add(_Table.ContractRowCategoryDescriptionColumn)
				ExportTable.Columns.Add(_Table.ContractTimeTypeColumn)
				ExportTable.Columns.Add(_Table.ContractRowTextColumn, GetType(String))
				ExportTable.Columns.Add(_Table.ContractRowCodeColumn)
				ExportTable.Columns.Add(_Table.LongParentID)
				ExportTable.Columns.Add(_Table.timelong_parent_id, GetType(Long))
				ExportTable.Columns.Add(_Table.ChildType)
				ExportTable.Columns.Add(_Table.ContractRowExtra1Column)
				ExportTable.Columns.Add(_Table.ContractRowExtra2Column)
				ExportTable.Columns.Add(_Table.ContractRowChannelIDColumn)
				ExportTable.Columns.Add(_Table.ContractRowExtra3Column)

				For cnt = 0 To TABLE_Deleted.Rows.Count - 1

					' DBNull values are replaced before import so later comparisons and reads see
					' plain values.
					If TABLE_Deleted.Rows(cnt)(_Table.MediaAreasID) Is DBNull.Value Then TABLE_Deleted.Rows(cnt)(_Table.MediaAreasID) = "0"

					If TABLE_Deleted.Rows(cnt)(_Table.zl_priority_timevoc) Is DBNull.Value Then TABLE_Deleted.Rows(cnt)(_Table.zl_priority_timevoc) = 0
					If TABLE_Deleted.Rows(cnt)(_Table.LongParentID) Is DBNull.Value Then TABLE_Deleted.Rows(cnt)(_Table.LongParentID) = 0
					' Priority is defaulted first, so a row with both fields null ends with 0. A
					' row with no parent but a priority of 5 takes 5 as its parent ID.
					If (TABLE_Deleted.Rows(cnt)(_Table.LongParentID) = 0) Then TABLE_Deleted.Rows(cnt)(_Table.LongParentID) = TABLE_Deleted.Rows(cnt)(_Table.zl_priority_timevoc)

					If TABLE_Deleted.Rows(cnt)(_Table.ContractRowLinkIDColumn) Is DBNull.Value Then TABLE_Deleted.Rows(cnt)(_Table.ContractRowLinkIDColumn) = 0
					If TABLE_Deleted.Rows(cnt)(_Table.ContractRowExternalIDColumn) Is DBNull.Value Then TABLE_Deleted.Rows(cnt)(_Table.ContractRowExternalIDColumn) = String.Empty

					' Only type "1" rows with a nonzero linked ID are enriched; the Philo mode
					' leaves them unchanged.
					If (TABLE_Deleted.Rows(cnt)(_Table.ContractTimeTypeColumn) = "1" And TABLE_Deleted.Rows(cnt)(_Table.ContractRowLinkedIDColumn) <> 0) Then

						LinkedTable = String.Empty
						Select Case oExport.FromMediaMgr
							Case EnumFromMediaManager.Philo

							Case EnumFromMediaManager.ExternalManager
								' CallByName reads the LinkKind property late-bound from the link
								' column's value, and only the matching kind selects the linked
								' table.
								If CallByName(TABLE_Deleted.Rows(cnt)(_Table.ContractTimeLink), _Table.LinkKind, CallType.Get) = _Table.LinkKindValue Then
									LinkedTable = _Table.LinkedTable
								End If

								If Not String.IsNullOrEmpty(LinkedTable) Then
									' TimeTable is reused here as the text of a per-row lookup
									' query keyed by the linked ID.
									TimeTable = _Table.SELECT_FROM & LinkedTable & _Table.WHERE_ID & CLng(TABLE_Deleted.Rows(cnt)(_Table.ContractRowLinkedIDColumn))

									If EsitoQuery Then
										hReplayMgr = dbMgr._TBL_Open(TimeTable)
										ReplayMgr = dbMgr._TBL_DataRow(hReplayMgr)
									Else
										hReplayMgr = _OpenTable(TimeTable, String.Empty, String.Empty, True, String.Empty)
										ReplayMgr = Database._TBL_DataRow(hReplayMgr)
									End If

									' The first linked row overwrites the ext code, the fixed time
									' (its two parts concatenated), the title, and zeroes the
									' three mark columns.
									If ReplayMgr.Count > 0 Then
										TABLE_Deleted.Rows(cnt)(_Table.ContractTimeExtCode) = ReplayMgr(0)(_Table.ExtMaterialCode)
										TABLE_Deleted.Rows(cnt)(_Table.ContractTimeFixedTimeColumn) = ReplayMgr(0)(_Table.ExtMaterialPart1) & ReplayMgr(0)(_Table.ExtMaterialPart2)
										TABLE_Deleted.Rows(cnt)(_Table.trcontratto) = ReplayMgr(0)(_Table.ExtMaterialTitle)
										TABLE_Deleted.Rows(cnt)(_Table.trIntro) = 0
										TABLE_Deleted.Rows(cnt)(_Table.trfinaleclip) = 0
										TABLE_Deleted.Rows(cnt)(_Table.trfinale) = 0
									End If

									' Each per-row lookup handle is closed on the same connection
									' path that opened it.
									If EsitoQuery Then
										dbMgr._TBL_Close(hReplayMgr)
									Else
										_CloseTable(hReplayMgr)
									End If
								End If
						End Select

					End If

					If TABLE_Deleted.Rows(cnt)(_Table.ContractRowExtra1Column) Is DBNull.Value Then TABLE_Deleted.Rows(cnt)(_Table.ContractRowExtra1Column) = String.Empty
					If TABLE_Deleted.Rows(cnt)(_Table.ContractRowExtra2Column) Is DBNull.Value Then TABLE_Deleted.Rows(cnt)(_Table.ContractRowExtra2Column) = String.Empty
					' The channel column must be non-null for the text comparison below; an empty
					' string fails it, so those rows get no per-channel copies.
					If TABLE_Deleted.Rows(cnt)(_Table.ContractRowChannelIDColumn) Is DBNull.Value Then TABLE_Deleted.Rows(cnt)(_Table.ContractRowChannelIDColumn) = String.Empty
					If TABLE_Deleted.Rows(cnt)(_Table.ContractRowExtra3Column) Is DBNull.Value Then TABLE_Deleted.Rows(cnt)(_Table.ContractRowExtra3Column) = String.Empty

					' Rows are skipped and never imported when MediaAreasCheckID is negative,
					' cannot be read, or cannot be converted (DBNull throws in Convert.ToInt64).
					Try
						Dim testValue As Object = TABLE_Deleted.Rows(cnt)(_Table.MediaAreasCheckID)
						If testValue Is Nothing OrElse Convert.ToInt64(testValue) < 0 Then
							Continue For
						End If
					Catch ex As Exception
						Continue For
					End Try

					' The row is imported once as is, before any per-channel copies.
					ExportTable.ImportRow(TABLE_Deleted.Rows(cnt))

					' The comparison is between strings. For "3,5" the row is imported twice more,
					' with the area set to 3 and then 5, giving three rows in all.
					If TABLE_Deleted.Rows(cnt)(_Table.ContractRowChannelIDColumn) > "0" Then
						Dim sourceChannel As String = TABLE_Deleted.Rows(cnt)(_Table.ContractRowChannelIDColumn)

						Sources = New String() {}
						Sources = sourceChannel.Split(",", StringSplitOptions.None)
						For idxInd = 0 To Sources.Length - 1

							If Val(Int(Sources(idxInd))) > 0 Then

								' The area is written into the source row first, because ImportRow
								' copies the row's current values.
								TABLE_Deleted.Rows(cnt)(_Table.ContractTimeAreaIDColumn) = Val(Int(Sources(idxInd)))

								ExportTable.ImportRow(TABLE_Deleted.Rows(cnt))

							End If
						Next
						Sources = Nothing

					End If

				Next

				' IgnoreAreas and ConsiderAreasInverted pick their own comparers; every other mode
				' uses the default entry order.
				If OrderMode = ExportOrderingMode.IgnoreAreas Then
					oComparerHolder.Settings = New AreaIgnoringComparer

				ElseIf OrderMode = ExportOrderingMode.ConsiderAreasInverted Then
					oComparerHolder.Settings = New EntryOrderComparer(True)

				Else
					oComparerHolder.Settings = New EntryOrderComparer

				End If

				For iCntRep = 0 To ExportTable.Rows.Count - 1

					' Each matcher is given the same holder whose Settings later sort the groups.
					oCExportFull_Adv = New GroupKeyMatcher(oCExportFull_Adv)
					oCExportFull_Adv.Holder = oComparerHolder

					drRow = ExportTable.Rows(iCntRep)
					oCExportFull_Adv.CurrentKey = BuildScheduleKey(drRow)
					itemToAdd = ReadExportDataFromRecord(drRow, oExport, ListAreas, Categories, typesLookup, AreasMediaMgr, dictAdvCateg, dictSubCat, EsitoQuery, dbMgr)
					' Rows whose key matches an existing group join it; otherwise the key is added
					' as a new group, so groups appear in order of their first row.
					idx2 = ListGroups.FindIndex(AddressOf oCExportFull_Adv.EqualsItem)

					If idx2 < 0 Then
						'add at the end of list
						ListGroups.Add(oCExportFull_Adv.CurrentKey)
						'then get index
						idx2 = ListGroups.Count - 1

					End If

					ListGroups(idx2).Items.Add(itemToAdd)

				Next

				' BuildExportItems receives the groups, the date range, the filter and all lookups
				' before any sorting happens.
				BuildExportItems(oExport, ListGroups, oExport.dDateFrom, resultDate, strFilterArea, dictAdvCateg, dictSubCat, typesLookup, EsitoQuery, dbMgr, AreasMediaMgr, Categories, oComparerHolder.Settings)

				' This group order sets both the write order and where day switches occur.
				ListGroups.Sort(oComparerHolder.Settings)

				SetUnixFilePermissions(SaveFolder)

				For iCntRep = 0 To ListGroups.Count - 1

					Dim ListExportItem As List(Of CExportItem) = ListGroups(iCntRep).Items
					' Items are first ordered by CompareOrderSort, then by child type, and only
					' then get exclude markers appended.
					ListExportItem.Sort(AddressOf ConsumerCache.[Default].CompareOrderSort)
					_SortByChildType(ListGroups(iCntRep).Items)
					AppendExcludeMarkers(ListGroups(iCntRep).Items)
					For iIdxRep = 0 To ListGroups(iCntRep).Items.Count - 1

						With ListGroups(iCntRep).Items(iIdxRep)
							Try

								' A day opens a file only when it differs from the previous
								' group's day, so a day that reappears later starts the same file
								' path again.
								CurDate = ListGroups(iCntRep).Date3.ToString("yyyyMMdd")

								If Not PrevDate = CurDate Then

									' swap or save queue

									If writeHeader Then

										' Setting NoWriteAny and clearing the file name detaches
										' the finished file before its permissions are set.
										nFile = oConfig._FileName
										oConfig._WhenWrite = WelsaLio._Config.EnumWhenWriteMode.NoWriteAny
										oConfig._FileName = String.Empty

										SetUnixFilePermissions(nFile)

									End If

									CountPerDay = 1
									PrevDate = CurDate
									' The first four characters of the yyyyMMdd day name the year
									' folder.
									NameFolderYear = CurDate.Substring(0, 4)

									nFolder = System.IO.Path.Combine(SaveFolder, NameFolderYear)
									_Create(nFolder)

									SetUnixFilePermissions(nFolder)

									' A day string in yyyyMMdd form gives SaveFolder, then the
									' year folder, then a file named with that day string plus the
									' default extension.
									nFile = System.IO.Path.Combine(nFolder, CurDate.Substring(0, 4) _
																	& CurDate.Substring(4, 2) _
																	& CurDate.Substring(6, 2) _
																	& ModStructure2015._DefaultFileExt)

									oConfig._FileName = nFile
									' Immediate mode is set before _ClearAll, so the clear applies
									' to the newly named file.
									oConfig._WhenWrite = WelsaLio._Config.EnumWhenWriteMode.Immediate

									oConfig._ClearAll()
								End If

								writeHeader = True

								PrevCodSpotfile = ListGroups(iCntRep).Code

								' The group code is the header name. A new header restarts
								' numbering at 1, and so does a code that returns after a
								' different one.
								If Not PrevCodSpotfile = PrevText Then
									PrevText = PrevCodSpotfile
									CountPerDay = 1
								End If

								' Keys are a field prefix plus the counter, so the third item
								' under a header uses the prefix followed by 3.
								oConfig._Write(PrevText, _Table.trcontract & CountPerDay, .ID)
								oConfig._HeaderSelect(PrevText)

								' Parent and child type are written only when positive.
								If .IDParent > 0 Then

									oConfig._Write(PrevText, _Table.timelong_parent_id & CountPerDay, .IDParent)
								End If

								If .ChildType > 0 Then
									oConfig._Write(PrevText, _Table.ChildType & CountPerDay, .ChildType)
								End If

								oConfig._Write(PrevText, _Table.TimeType & CountPerDay, .AdvType)

								oConfig._Write(PrevText, _Table.zl_priority_timevoc & CountPerDay, .Priority)

								' Each category field has its own Try, so a failure drops just
								' that field and the item continues.
								Try
									If Not .IdAdvCategory = 0 Then
										oConfig._Write(PrevText, _Table.timeDescrCateg & CountPerDay, .IdAdvCategory)
									End If
								Catch ex As Exception

								End Try

								Try
									oConfig._Write(PrevText, _Table.trcategory & CountPerDay, .DesAdvCategory)
								Catch ex As Exception

								End Try

								Try
									If Not .IdSubCategory = 0 Then
										oConfig._Write(PrevText, _Table.tridsubcateg & CountPerDay, .IdSubCategory)
									End If
								Catch ex As Exception

								End Try

								Try
									oConfig._Write(PrevText, _Table.trsubcateg & CountPerDay, .DesSubCategory)
								Catch ex As Exception

								End Try

								oConfig._Write(PrevText, _Table.trCommercialId & CountPerDay, .CommercialId)

								oConfig._Write(PrevText, _Table.trSpotTableName & CountPerDay, .TableName)
								oConfig._Write(PrevText, _Table.ContractTimeExtCode & CountPerDay, .extCode)

								oConfig._Write(PrevText, _Table.trcodspot & CountPerDay, .spotfile.Trim)

								oConfig._Write(PrevText, _Table.reso & CountPerDay, .spotfileaudio.Trim)

								oConfig._Write(PrevText, _Table.trcontratto & CountPerDay, .title)
								oConfig._Write(PrevText, _Table.tradv & CountPerDay, .title_material)

								' Media detail fields are written only for bRow items, and zero
								' marks, mixout and volume are omitted.
								If .bRow = True Then
									If Not .markin = 0 Then
										oConfig._Write(PrevText, _Table.trIntro & CountPerDay, .markin)
									End If
									If Not .markout = 0 Then
										oConfig._Write(PrevText, _Table.trfinaleclip & CountPerDay, .markout)
									End If
									If Not .mixout = 0 Then
										oConfig._Write(PrevText, _Table.trfinale & CountPerDay, .mixout)
									End If
									oConfig._Write(PrevText, _Table.trformato & CountPerDay, .source)
									oConfig._Write(PrevText, _Table.trdigital & CountPerDay, .image)
									If Not .volume = 0 Then
										oConfig._Write(PrevText, _Table.trimp & CountPerDay, .volume.ToString)
									End If

									oConfig._Write(PrevText, _Table.nti & CountPerDay, .copyr1)
									oConfig._Write(PrevText, _Table.imptrafund & CountPerDay, .copyr2)
									oConfig._Write(PrevText, _Table.currency & CountPerDay, .copyr3)
									oConfig._Write(PrevText, _Table.visibilitymode & CountPerDay, .copyr4)
									oConfig._Write(PrevText, _Table.inversion & CountPerDay, .copyr5)
									oConfig._Write(PrevText, _Table.trforcefield & CountPerDay, .forcefield)
									Try
										If .IgnoreMark <> 0 Then
											oConfig._Write(PrevText, _Table.ignoremark & CountPerDay, .IgnoreMark)
										End If
									Catch ex As Exception

									End Try

								End If

								'scrive il link associato ad una time
								oConfig._Write(PrevText, _Table.ContractTimeLink & CountPerDay, .Link)
								oConfig._Write(PrevText, _Table.trareaid & CountPerDay, .Area)
								oConfig._Write(PrevText, _Table.trchanid & CountPerDay, .Channel)
								oConfig._Write(PrevText, _Table.trCert & CountPerDay, .Certificate)
								oConfig._Write(PrevText, _Table.ExcludeIdentifiers & CountPerDay, .ExcludeIdentifiers)
								oConfig._Write(PrevText, _Table.CustomerLastName & CountPerDay, .CustomerLastName)

								' The counter advances only when every write above succeeds; after
								' an exception, the next item reuses the same number.
								CountPerDay = CountPerDay + 1

							Catch ex As Exception
								' The exception is kept in ErrMsg and not rethrown, so the loop
								' moves on to the next item.
								ErrMsg = ex

								ErrMsg = ErrMsg
							End Try

							' Header selection is reset after every item, including failed ones.
							oConfig._HeaderSelect(0)

						End With

					Next iIdxRep

				Next iCntRep

				' The last day's file is closed after the loop, and only the .bak file beside that
				' last file is deleted.
				If writeHeader Then

					nFile = oConfig._FileName
					oConfig._WhenWrite = WelsaLio._Config.EnumWhenWriteMode.NoWriteAny
					oConfig._FileName = String.Empty

					SetUnixFilePermissions(nFile)

					_File.modFile._Delete(IO.Path.Combine(SaveFolder, NameFolderYear, CurDate.Substring(0, 4) _
																		& CurDate.Substring(4, 2) _
																		& CurDate.Substring(6, 2) _
																		& ModStructure2015._DefaultFileExt & ".bak"))
				End If
			End If

			' Area export runs on the success path whether or not any rows were written.
			ZelosExportAreas(SaveFolder, ListAreas)

			Esito = True

		Catch ex As Exception

		End Try

		' The separate connection is closed and disposed only when EsitoQuery says it was used;
		' otherwise the area handle is closed locally.
		Try
			_CloseTable(hTableDelWelsalio)
			_CloseTable(hTable)
			_CloseTable(hAreas)
			If EsitoQuery Then
				dbMgr._TBL_Close(hAreasMediaMgr)
				dbMgr._DB_Close()
				dbMgr.Dispose()
			Else
				_CloseTable(hAreasMediaMgr)
			End If
		Catch ex As Exception

		End Try

		Try
			' The file name is cleared in its own Try before Dispose, so the writer is detached
			' even if closing the tables failed.
			oConfig._FileName = String.Empty
		Catch ex As Exception

		End Try
		ReplayMgr = Nothing
		AreasMediaMgr = Nothing

		' The lists are emptied and the writer disposed before the result is returned.
		Categories.Clear()
		ListPlaylists.Clear()

		oConfig.Dispose()
		Return Esito

	End Function

#End Region

End Class
