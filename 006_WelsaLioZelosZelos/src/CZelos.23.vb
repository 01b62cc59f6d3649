' Turns Cyraren area schedules into import items and reconciles them with contract times already
' stored in the database. ImportCyrarenSchedule downloads one XML schedule per area into the
' shared parser, then walks its time entries. Each entry either becomes a new ImportItem or,
' through TryMergeExisting, another time on an item with the same date, title and order id. Both
' paths share one ByRef item counter. GetImportFiles picks the import sources, and
' SyncExistingTimes trims the caller's pending id list against database rows.
Imports WelsaLio._File
Imports WelsaLio._Folder
Imports WelsaLio._String
Imports WelsaLio.Adv.Cyraren
Imports WelsaLio.Adv.Cyraren.Xml
Imports WelsaLio.FileSystem

Partial Public Class CZelos

#Region "Cyraren"
	''' <summary>
	''' 由 Cyraren 工作中，收集匯入檔案的項目
	''' </summary>
	Private Sub ImportCyrarenSchedule(
		  importSettings As S_Import _
		, importName As String _
		, parser As CyrarenXmlParser _
		, downloader As CyrarenMaterialDownloader _
		, items As List(Of ImportItem) _
		, clusters As ImportCluster _
		, areas As List(Of S_Area) _
		, messages As List(Of String))

		Dim newItem As ImportItem

		Dim i As Integer
		Dim cluster As Integer

		Dim settings = importSettings.CyrarenImport.Value


		' Running counter shared with TryMergeExisting by reference; each recorded time advances
		' it by 2, so numbers run 2, 4, 6… across new and merged times alike.
		Dim itemNumber As Integer
		itemNumber = 0
		For i = 0 To areas.Count - 1
			Dim area = areas(i)

			' Areas with no Cyraren id, or with an empty Guid, are skipped.
			If area.CyrarenAreaId Is Nothing Then Continue For
			If area.CyrarenAreaId = Guid.Empty Then Continue For

			Dim areaId = area.CyrarenAreaId.Value
			' The outer Try catches failures while enumerating the parsed entries; it reports only
			' the import name and moves on to the next area, and items added before the failure
			' stay in the list.
			Try
				Try
					' The relative Uri is built from a format string filled with the import name
					' and the area's Guid.
					Dim _Uri = New Uri(String.Format(StringTable.dje_z7KKR9JB5_ejd(2006628832), importName, areaId), UriKind.Relative)
					Dim resource As New CyrarenWebResource(_Uri)
					' The download feeds the response into the same parser instance that the loop
					' below enumerates, so the download must finish before EnumerateTimes is
					' called.
					resource.Download(Of CyrarenXmlSynchronousStreamConsumer)(settings.ApiKey, AddressOf CreateXmlConsumer, parser, False)
				Catch ex As Exception
					AddImportMessage(messages, String.Format(My.Resources.strings.Import_Cyraren_DownloadException, importName, area.Name, ex.Message))
					' A failed download reports the area by name and skips that area only; the
					' remaining areas are still processed.
					Continue For
				End Try

				For Each entry In parser.EnumerateTimes()
					' Every entry queues its material, including entries that are later merged
					' into an existing item.
					downloader.QueueDownload(entry.Material.Filename, entry.Material.DownloadUri)

					' The time is registered in its day's cluster before the merge check, so
					' merged and new entries both get a cluster number for AddTime.
					cluster = clusters.GetClusterForDay(entry.EventDate).RegisterNewAdv(entry.EventTime)

					' On a match, TryMergeExisting has already advanced itemNumber and added the
					' time, so nothing else happens here.
					If TryMergeExisting(entry.EventDate, entry.EventTime, entry.Material.Filename, entry.Order.Id, cluster, items, itemNumber) = False Then
						newItem = New ImportItem()
						' Example: with the counter at 4, the new item gets Number 6 and its first
						' time is also added as 6.
						itemNumber += 2
						newItem.Number = itemNumber

						newItem.Date6 = entry.EventDate

						newItem.Title = entry.Material.Filename
						newItem.Reference = entry.Material.Id.ToString()
						newItem.Owner = entry.Material.Title
						newItem.Duration = entry.Material.Duration

						' The order id is stored as text in Note2, which is the field
						' TryMergeExisting later compares against.
						newItem.Note2 = entry.Order.Id.ToString()

						newItem.Status2 = entry.Customer.Name
						newItem.Subcategory = String.Empty
						newItem.Department = String.Empty

						newItem.Price = entry.Transaction.Price
						newItem.ParentId = entry.Order.SellLengthMs
						newItem.AdvCategory = New S_AdvCategory() With {.ID = entry.Category.Id, .Description = entry.Category.Name, .ExtCode = entry.Category.ExtCode}

						' Called only after AdvCategory has been assigned on the line above.
						newItem.BuildCategory()

						newItem.AddTime(entry.EventTime, itemNumber, cluster)

						items.Add(newItem)
					End If
				Next
			Catch ex As Exception
				AddImportMessage(messages, String.Format(My.Resources.strings.Import_Cyraren_FileParsingException, importName, ex.Message))
			End Try
		Next

	End Sub

	Private Sub AddImportMessage(messages As List(Of String), message As String)
		' The message is placed in a format template and then wrapped in double quotes before it
		' is added to the list.
		messages.Add(_DoubleQuoteEnclose(String.Format(StringTable.dje_z7KKR9JB5_ejd(2006628800), message)))
	End Sub

	''' <summary>
	''' Scans items in order and stops at the first one whose date is equal, whose title equals the
	''' file name ignoring case, and whose Note2 equals the order id as text. Only a match advances
	''' itemNumber by 2 and adds the time under that number.
	''' </summary>
	Private Function TryMergeExisting(
		  eventDate As Date _
		, eventTime As TimeSpan _
		, fileName As String _
		, orderId As Long _
		, cluster As Integer _
		, items As List(Of ImportItem) _
		, ByRef itemNumber As Integer) As Boolean

		Dim i As Integer

		For i = 0 To items.Count - 1
			Dim item = items(i)

			If eventDate = item.Date6 Then
				If String.Compare(fileName, item.Title, True) = 0 Then
					If String.Compare(orderId.ToString(), item.Note2, True) = 0 Then
						itemNumber += 2
						item.AddTime(eventTime, itemNumber, cluster)

						Return True
					End If
				End If
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' Fills folder and files with the sources to import, in one of three ways depending on the
	''' settings.
	''' </summary>
	Private Shared Sub GetImportFiles(importSettings As S_Import, ByRef folder As String, ByRef files() As String)
		' Single-file mode: folder becomes the file's folder and files holds just that path.
		If importSettings.bIsFolder = False Then
			folder = _GetFolder(importSettings.FileOrFolder)

			ReDim files(0 To 0)
			files(0) = importSettings.FileOrFolder
			Return
		End If

		' Cyraren mode is checked only when the setting marks a folder.
		If importSettings.Mode = modEnum.EnumImportMode.Cyraren Then
			Dim dayIndex As Integer
			Dim currentDay As Date

			Dim settings = importSettings.CyrarenImport.Value

			' One entry for today plus one for each future day; for example, FutureDaysToExport =
			' 3 gives four date strings, today through today+3. Dates come from the local clock,
			' and folder keeps the value the caller passed in.
			ReDim files(0 To CInt(settings.FutureDaysToExport))
			currentDay = Date.Now().Date
			files(0) = currentDay.ToString(StringTable.dje_z7KKR9JB5_ejd(2006589935))

			For dayIndex = 1 To CInt(settings.FutureDaysToExport)
				currentDay = currentDay.AddDays(1)
				files(dayIndex) = currentDay.ToString(StringTable.dje_z7KKR9JB5_ejd(2006589935))
			Next

			Return
		End If

		folder = _BackslashAdd(importSettings.FileOrFolder)

		' Folder mode: the folder is listed with a pattern, and the names are then ordered by
		' FileCompaper.LastWriteComparer.
		_List(folder & StringTable.dje_z7KKR9JB5_ejd(2006628649), files)
		Array.Sort(files, FileCompaper.LastWriteComparer)
	End Sub

	''' <summary>
	''' Clears passedTimeIds and refills it with contract time ids whose scheduled time falls before
	''' the import start. It then removes from pendingIds every id that the detail queries return.
	''' Nothing happens past the Clear when the schedule has no contract ids.
	''' </summary>
	Private Sub SyncExistingTimes(importSettings As S_Import _
		, dates As List(Of Date) _
		, isFull As Boolean _
		, area As S_Area _
		, pendingIds As List(Of Long) _
		, passedTimeIds As List(Of Long) _
		, schedule As AreaSchedule)

		' The area is wrapped so that each Struct_ContractTime can carry it as its Context.
		Dim areaHolder As New AreaCapture(Nothing) With {._S_Area = area}

		passedTimeIds.Clear()
		Dim contractMatch As Struct_ContractTime = Nothing

		If schedule.ContractIds.Count > 0 Then
			Dim detailSql As String
			Dim detailTable As Integer
			Dim timeSql As String
			Dim timeRowIndex As Integer, dateIndex As Integer
			Dim passedSql As String
			Dim detailRowIndex As Integer, passedRowIndex As Integer, timeTable As Integer
			Dim timeRows() As System.Data.DataRow
			Dim timeIndex As Integer
			Dim detailRows() As System.Data.DataRow
			Dim idIndex As Integer
			Dim passedRows() As System.Data.DataRow
			Dim passedIndex As Integer

			If isFull = False Then
				' Passed times are only looked for in a partial import whose start date is one of
				' the requested dates.
				If dates.IndexOf(importSettings.dImportFrom.Date) >= 0 Then
					Dim startMs As Long

					' Milliseconds since midnight of the import start; for example, 08:30:15 gives
					' (28800 + 1800 + 15) × 1000 = 30,615,000.
					startMs = (importSettings.dImportFrom.Hour * 60 * 60 + importSettings.dImportFrom.Minute * 60 + importSettings.dImportFrom.Second) * 1000

					timeSql = StringTable.dje_z7KKR9JB5_ejd(2006628637) & areaHolder._S_Area.ID & StringTable.dje_z7KKR9JB5_ejd(2006628623) _
						& String.Join(StringTable.dje_z7KKR9JB5_ejd(2006602668), schedule.ContractIds) & StringTable.dje_z7KKR9JB5_ejd(2006628719)
					timeSql = timeSql & Database._DB_CharEnclose(StringTable.dje_z7KKR9JB5_ejd(2006628702)) & StringTable.dje_z7KKR9JB5_ejd(2006628690) _
						& Database._Conv_DateToStr(importSettings.dImportFrom.Date)
					timeSql &= StringTable.dje_z7KKR9JB5_ejd(2006592680)
					timeTable = Database._TBL_Open(StringTable.dje_z7KKR9JB5_ejd(2006592522) & _Table.ContractTime & StringTable.dje_z7KKR9JB5_ejd(2006628682) & timeSql)

					' A negative handle means the table did not open, and the step is skipped.
					If timeTable >= 0 Then
						timeRows = Database._TBL_DataRow(timeTable)

						For timeRowIndex = 0 To timeRows.Length - 1
							Try
								' Each row builds a new match value from the previous one, with
								' the area context and that row's id and time.
								contractMatch = New Struct_ContractTime(contractMatch) With {.Context = areaHolder _
									, ._S_ContractTime = New S_ContractTime() With {.ID = CLng(timeRows(timeRowIndex).Item(StringTable.dje_z7KKR9JB5_ejd(2006590915))) _
															, .Time = CLng(timeRows(timeRowIndex).Item(StringTable.dje_z7KKR9JB5_ejd(2006607166))) _
														}}

								timeIndex = schedule.Times.FindIndex(AddressOf contractMatch.MatchesContractTime)
								If timeIndex >= 0 Then
									' Val returns 0 for text that does not start with a number, so
									' such a schedule time counts as passed whenever the start is
									' after midnight.
									If Val(schedule.Times(timeIndex).Times) < startMs Then
										passedTimeIds.Add(contractMatch._S_ContractTime.ID)
									End If
								End If

							Catch
							End Try
						Next

						Database._TBL_Close(timeTable)
					End If
				End If

			End If

			' Runs whether or not passed times were collected; in a full import passedTimeIds
			' stays empty here.
			Call RemoveDatesForArea(importSettings, dates, isFull, areaHolder._S_Area, schedule.ContractIds, passedTimeIds)


			If pendingIds.Count > 0 Then
				detailSql = _Table.ContractTime & StringTable.dje_z7KKR9JB5_ejd(2006629052) & areaHolder._S_Area.ID & StringTable.dje_z7KKR9JB5_ejd(2006629039) _
					& _Table.ContractSchedulerDetail & StringTable.dje_z7KKR9JB5_ejd(2006629024) _
					& String.Join(StringTable.dje_z7KKR9JB5_ejd(2006602668), pendingIds) & StringTable.dje_z7KKR9JB5_ejd(2006628719)

				' Each date is added to the query text, with a separator placed before every date
				' after the first.
				For dateIndex = 0 To dates.Count - 1
					If dateIndex > 0 Then
						detailSql &= StringTable.dje_z7KKR9JB5_ejd(2006629000)
					End If
					detailSql = detailSql & Database._DB_CharEnclose(StringTable.dje_z7KKR9JB5_ejd(2006628702)) & StringTable.dje_z7KKR9JB5_ejd(2006629116) _
						& Database._Conv_DateToStr(dates(dateIndex))
				Next
				detailSql &= StringTable.dje_z7KKR9JB5_ejd(2006592680)

				detailTable = Database._TBL_Open(StringTable.dje_z7KKR9JB5_ejd(2006629109) & _Table.ContractSchedulerDetail _
					& StringTable.dje_z7KKR9JB5_ejd(2006629093) & _Table.ContractTime _
					& StringTable.dje_z7KKR9JB5_ejd(2006629066) & _Table.ContractSchedulerDetail _
					& StringTable.dje_z7KKR9JB5_ejd(2006628920) & _Table.ContractTime _
					& StringTable.dje_z7KKR9JB5_ejd(2006628911) & _Table.ContractSchedulerDetail _
					& StringTable.dje_z7KKR9JB5_ejd(2006628886) & detailSql)

				If detailTable >= 0 Then
					detailRows = Database._TBL_DataRow(detailTable)

					For detailRowIndex = 0 To detailRows.Length - 1
						Try
							Dim scheduleId = CLng(detailRows(detailRowIndex).Item(StringTable.dje_z7KKR9JB5_ejd(2006590765)))
							' Every id that the query returns is removed from pendingIds, leaving
							' only ids that matched no row.
							idIndex = pendingIds.IndexOf(scheduleId)
							If idIndex >= 0 Then
								pendingIds.RemoveAt(idIndex)
							End If
						Catch
						End Try
					Next

					Database._TBL_Close(detailTable)
				End If

				' A second query runs with the ids still pending after the first pass together
				' with the passed time ids, and removes any further matches.
				If isFull = False AndAlso passedTimeIds.Count > 0 Then
					passedSql = _Table.ContractTime & StringTable.dje_z7KKR9JB5_ejd(2006629052) & areaHolder._S_Area.ID & StringTable.dje_z7KKR9JB5_ejd(2006629039) _
						& _Table.ContractSchedulerDetail & StringTable.dje_z7KKR9JB5_ejd(2006629024) _
						& String.Join(StringTable.dje_z7KKR9JB5_ejd(2006602668), pendingIds) & StringTable.dje_z7KKR9JB5_ejd(2006628719)
					passedSql = passedSql & _Table.ContractTime & StringTable.dje_z7KKR9JB5_ejd(2006628871) _
						& String.Join(StringTable.dje_z7KKR9JB5_ejd(2006602668), passedTimeIds) & StringTable.dje_z7KKR9JB5_ejd(2006592680)
					passedSql &= StringTable.dje_z7KKR9JB5_ejd(2006592680)

					detailTable = Database._TBL_Open(StringTable.dje_z7KKR9JB5_ejd(2006629109) & _Table.ContractSchedulerDetail _
						& StringTable.dje_z7KKR9JB5_ejd(2006629093) & _Table.ContractTime _
						& StringTable.dje_z7KKR9JB5_ejd(2006629066) & _Table.ContractSchedulerDetail _
						& StringTable.dje_z7KKR9JB5_ejd(2006628920) & _Table.ContractTime _
						& StringTable.dje_z7KKR9JB5_ejd(2006628911) & _Table.ContractSchedulerDetail _
						& StringTable.dje_z7KKR9JB5_ejd(2006628886) & passedSql)
					If detailTable >= 0 Then
						passedRows = Database._TBL_DataRow(detailTable)
						For passedRowIndex = 0 To passedRows.Length - 1
							Try
								Dim passedId = CLng(passedRows(passedRowIndex).Item(StringTable.dje_z7KKR9JB5_ejd(2006590765)))
								passedIndex = pendingIds.IndexOf(passedId)
								If passedIndex >= 0 Then
									pendingIds.RemoveAt(passedIndex)
								End If
							Catch
							End Try
						Next

						Database._TBL_Close(detailTable)
					End If
				End If
			End If

		End If


	End Sub
#End Region

End Class
