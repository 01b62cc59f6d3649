' Exports the contract schedule of one day for a set of areas into a sectioned configuration file
' with an .m3u extension, writing one section per scheduled row. It first loads a lookup of time
' slots from the local database, then queries the scheduler detail joined with the area, channel,
' contract and product tables. When a media manager mode is set, it collects the row ids and
' fetches the matching program rows, either through a separate server connection or from the local
' database. Each scheduler row is written field by field, together with its category description,
' its resolved time slots and any matching program row. After the main block, the tables and the
' media connection are closed and the config file is disposed, whatever the outcome.
Imports WelsaLio.adv
Imports WelsaLio._Folder.modFolder
Imports WelsaLio._Config
Imports WelsaLio.Db.Drivers
Imports WelsaLio._Misc.modMiscellaneous
Imports WelsaLio._Time.modTime
Imports WelsaLio.Db

Partial Public Class CZelos

    ''' <summary>
    ''' Returns True only when the export path exists or was created and every scheduler row was
    ''' written. An empty exportPath or a failed folder creation raises _evError and returns False.
    ''' Any exception inside the main block is caught without an event and leaves success at its
    ''' default of False.
    ''' </summary>
    Private Function ExportContracts(ByVal exportData As modStructure.S_Export, ByVal exportPath As String, ByVal title As String, ByVal areas As List(Of modStructure.S_Area)) As Boolean

        'Funzione di export

        Dim success As Boolean
        ' Records whether the media rows came from a separate connection, so the cleanup knows
        ' whether to close that connection or a local table.
        Dim usesRemoteServer As Boolean
        Dim index As Integer
        Dim splitIndex As Integer
        ' Position of a time id inside the sorted timesList, or a negative value when the id is
        ' absent.
        Dim timeIndex As Integer

        'indice della tabella del palinsesto
        Dim tableIndex As Integer = -1
        'indice della tabella della connessione col database di scambio MediaManager
        Dim mediaTableIndex As Integer = -1
        ' Starts as an empty array, so the Array.Find lookup finds no row when the media query
        ' never runs, for example in None mode or when no ids were collected.
        Dim mediaRows(-1) As DataRow
        Dim spareList As New SortedList

        ' Comma-separated list of area ids, used in the IN clauses of both the times query and the
        ' schedule query.
        Dim areaIds As String
        Dim mediaQuery As String
        Dim timesText As String
        Dim channelName As String
        Dim timeCode As String
        Dim descriptionHead As String
        Dim rotatedCode As String = String.Empty
        Dim categoryDescription As String = String.Empty
        Dim resultRows(-1) As DataRow
        Dim splitTimes(-1) As String
        ' Keyed by the Long id of each time slot, so IndexOfKey can find a slot by its id.
        Dim timesList As New SortedList
        Dim timeEntry As modStructure.S_Times
        Dim programRow As DataRow
        Dim rowId As Long

        'variabile di tipo configurazione
        Dim configFile As New CConfig
        'variabile di uscita per la connessione
        Dim mediaDatabase As WelsaLio.Db.CDatabase = Nothing

        ' A HashSet, so an id that appears on several scheduler rows goes into the media query
        ' only once.
        Dim mediaIds As New HashSet(Of Long)

        Try

            'informo progress
            RaiseEvent _evProgressStart(modEnum.EnumProgressMode.Export, 200)

            ' Nothing is exported without a destination folder; this branch ends with the
            ' "mancanza versione" error instead.
            If Not String.IsNullOrEmpty(exportPath) Then

                '--< verifico creo path di esportazione >--
                If _Create(exportPath) Then

                    'imposto percorso di exp
                    configFile._FileName = _BackslashAdd(exportPath) & title & ".m3u"

                    'imposto allineato
                    configFile._WhenWrite = EnumWhenWriteMode.Immediate

                    'cancello il file e reistanzio il path rigo successivo
                    configFile._ClearAll()

                    'verifico esistenza dati
                    If exportData.dDateFrom.Equals(Date.MinValue) Then

                        'imposto data come giorno precedente a quello attuale
                        exportData.dDateFrom = Date.Now().AddDays(-1)

                    End If
                    '--------------------------------------------

                    'recupero tabella relativa
                    areaIds = String.Empty

                    ' Joins the area ids with commas, for example areas 3, 7 and 9 give "3,7,9";
                    ' with no areas the string stays empty.
                    For index = 0 To areas.Count - 1

                        If index > 0 Then
                            areaIds &= ","
                        End If

                        areaIds &= CStr(areas(index).ID)

                    Next

                    ' The category map is read once here and consulted per row with TryGetValue,
                    ' instead of querying the categories for each row.
                    Dim categories As Dictionary(Of Long, S_AdvCategory) = AdvCategories.GetCategoriesDescrMap(Me)

                    ' Loads the time slots of the selected areas, which are later resolved by id
                    ' for rows whose times come from the schedules.
                    tableIndex = _OpenTable(StringTable.GetString(2006605100) & _Table.Times & StringTable.GetString(2006605072) & areaIds & StringTable.GetString(2006605174), String.Empty, String.Empty, True, String.Empty)
                    resultRows = Nothing
                    resultRows = New DataRow(-1) {}
                    resultRows = Database._TBL_DataRow(tableIndex)
                    For index = 0 To resultRows.Length - 1
                        Dim loadedTimes = New modStructure.S_Times
                        ' The times query sets tableIndex for the first time; the cleanup's
                        ' _CloseTable uses it too.
                        loadedTimes.ID = CLng(resultRows(index)(StringTable.GetString(2006590915)))
                        loadedTimes.Times = CStr(resultRows(index)(StringTable.GetString(2006584283)))
                        ' SortedList.Add throws on a duplicate key, so two slots with the same id
                        ' end the export through the outer Catch.
                        timesList.Add(loadedTimes.ID, loadedTimes)
                    Next
                    ' Closed at once because tableIndex is reused for the schedule query, and the
                    ' cleanup closes only that second table.
                    _CloseTable(tableIndex)
                    Dim scheduleQuery As String
                    ' Filters on dDateFrom, which was defaulted to yesterday when it came in as
                    ' Date.MinValue, and on the same area list used for the times.
                    scheduleQuery = "SELECT * FROM " & _Table.ContractSchedulerDetail & _
                                  StringTable.GetString(2006605728) & _Table.ContractScheduler & _
                                  StringTable.GetString(2006605708) & _Table.Area & _
                                  StringTable.GetString(2006605794) & _Table.Channel & _
                                  StringTable.GetString(2006605631) & _Table.Contract & _
                                  StringTable.GetString(2006605591) & _Table.Products & _
                                  StringTable.GetString(2006605676) & _
                                  Database._Conv_DateToStr(exportData.dDateFrom) & _
                                  " AND adbhd_collocazioni.adbid_gruppocanali IN (" & areaIds & _
                                  StringTable.GetString(2006603940)
                    ' These rows drive both the id collection and the writing loop below.
                    tableIndex = _OpenTable(scheduleQuery, String.Empty, String.Empty, True, String.Empty)
                    resultRows = Nothing
                    resultRows = New DataRow(-1) {}
                    resultRows = Database._TBL_DataRow(tableIndex)

                    ' Ids are collected only when a media manager mode is set; this pass fills the
                    ' first half (0–100) of the 200-step progress range.
                    If exportData.FromMediaMgr <> modEnum.EnumFromMediaManager.None Then

                        For index = 0 To resultRows.Count - 1

                            'informo progress
                            RaiseEvent _evProgress(modEnum.EnumProgressMode.Export, _Percentage_Calculate(index + 1, resultRows.Count))

                            ' A row whose id field cannot be converted to Long, such as a DBNull,
                            ' is skipped and simply gets no program data.
                            Try

                                'preparo campo id che verra filtrato nella tabella ADB
                                rowId = CLng(resultRows(index)(StringTable.GetString(2006587565)))
                                mediaIds.Add(rowId)

                            Catch
                            End Try

                        Next

                    End If

                    ' The media query runs only when at least one id was collected; otherwise
                    ' mediaRows stays empty.
                    If mediaIds.Count > 0 Then

                        ' Built from the mode, the table prefix of the exchange connection and the
                        ' collected ids.
                        mediaQuery = BuildMediaQuery(exportData.FromMediaMgr, exportData.oConnectionMediaMgr.Prefix, mediaIds)

                        ' A non-empty Server means the program rows live on a separate database,
                        ' reached with a new connection built from oConnectionMediaMgr. Otherwise
                        ' they are read through the same local database as the schedule.
                        If Not String.IsNullOrEmpty(exportData.oConnectionMediaMgr.Server) Then

                            'allineamento su server
                            usesRemoteServer = True

                            Dim mediaConnection As New WelsaLio.Db.S_Connection
                            mediaConnection.Server = exportData.oConnectionMediaMgr.Server
                            mediaConnection.User = exportData.oConnectionMediaMgr.User
                            mediaConnection.Password = exportData.oConnectionMediaMgr.Pwd
                            mediaConnection.Type = exportData.oConnectionMediaMgr.Type
                            mediaConnection.TimeOut = exportData.oConnectionMediaMgr.TimeOut
                            mediaConnection.Schema = exportData.oConnectionMediaMgr.Schema
                            'istanzio oggetto per la connessione
                            mediaDatabase = New WelsaLio.Db.Drivers.WelsaLioDatabase
                            ' The connection settings must be assigned before _DB_Open, which
                            ' opens the given schema.
                            mediaDatabase._DB_Connection = mediaConnection

                            'effettuo connessione
                            If mediaDatabase._DB_Open(mediaConnection.Schema) Then
                                'apro tabella MediaManager che contiene il programmato del canale
                                mediaTableIndex = mediaDatabase._TBL_Open(mediaQuery)
                                ' If _DB_Open fails, mediaRows stays the empty array and every row
                                ' is exported without program data.
                                mediaRows = mediaDatabase._TBL_DataRow(mediaTableIndex)
                            End If

                        Else
                            'apro tabella MediaManager che contiene il programmato del canale
                            mediaTableIndex = _OpenTable(mediaQuery, String.Empty, String.Empty, True, String.Empty)
                            ' Local variant: the table index is released by _CloseTable in the
                            ' cleanup, not through a separate connection.
                            mediaRows = Database._TBL_DataRow(mediaTableIndex)

                        End If

                    End If

                    '--< ciclo i contratti dello scheduler nella data selezionata >--
                    For index = 0 To resultRows.Count - 1

                        'informo progress
                        RaiseEvent _evProgress(modEnum.EnumProgressMode.Export, 100 + _Percentage_Calculate(index + 1, resultRows.Count))

                        '--< imposto descrittore di default se non trovato sotto - !m!W >--
                        categoryDescription = String.Empty

                        ' The writing loop reports 100 plus the row percentage, so progress runs
                        ' from 100 to 200. The category description starts empty for each row and
                        ' is filled only when the id is in the map.
                        Dim categoryId As Long
                        ' A null or non-numeric category id throws inside this Try, and the row
                        ' keeps an empty description.
                        Try
                            categoryId = CLng(resultRows(index)(StringTable.GetString(2006587535)))
                            Dim category As New S_AdvCategory
                            ' TryGetValue overwrites category only on a hit, so a miss leaves the
                            ' description empty.
                            If categories.TryGetValue(categoryId, category) Then
                                categoryDescription = category.Description
                            End If
                        Catch ex As Exception

                        End Try
                        '--------------------------------------------

                        '--< recupero orari >--
                        timesText = String.Empty
                        'se la data è a zero allora l'orario nella definizione non è configurato in orari specifici ma nei palinsesti
                        Select Case resultRows(index)(StringTable.GetString(2006582444))
                            ' A zero value means the times are not stored on the row itself; for
                            ' type 1 they are resolved from the schedule slots.
                            Case 0
                                ' Only type 1 resolves slot ids; any other value leaves timesText
                                ' empty.
                                Select Case resultRows(index)(StringTable.GetString(2006588116))
                                    Case 1
                                        'recupero programmazione da palinsesti
                                        splitTimes = Nothing
                                        splitTimes = New String(-1) {}
                                        ' The field holds slot ids joined by a separator, and the
                                        ' same separator ends every time appended to timesText.
                                        splitTimes = Split(resultRows(index)(StringTable.GetString(2006586631)).ToString, StringTable.GetString(2006589918))
                                        For splitIndex = 0 To splitTimes.Length - 1
                                            If Not String.IsNullOrEmpty(splitTimes(splitIndex)) Then
                                                Try
                                                    Dim parsedId As Integer

                                                    ' Non-numeric tokens are skipped, so a stray
                                                    ' separator or text does not stop the row.
                                                    If Integer.TryParse(splitTimes(splitIndex), parsedId) Then
                                                        ' The keys were added as Long, so the parsed Integer
                                                        ' is converted before the lookup.
                                                        timeIndex = timesList.IndexOfKey(CLng(parsedId))
                                                        If timeIndex >= 0 Then
                                                            timeEntry = CType(timesList.GetByIndex(timeIndex), modStructure.S_Times)
                                                            timeCode = _ToStr(EnumTimeObjectType.[String], timeEntry.Times)
                                                            ' Takes characters 0–1 and 3–4 of the formatted time
                                                            ' and skips the one at position 2; for a text such
                                                            ' as 08:30 this gives 0830 followed by the
                                                            ' separator.
                                                            timesText &= timeCode.Substring(0, 2) & timeCode.Substring(3, 2) & StringTable.GetString(2006589918)
                                                        End If
                                                    End If

                                                Catch
                                                End Try
                                            End If
                                        Next
                                    ' Type 2 resolves no slots, so timesText stays empty for these
                                    ' rows.
                                    Case 2
                                End Select

                                ' Moves the first character to the end of the first seven, for
                                ' example ABCDEFG becomes BCDEFGA. A value shorter than seven
                                ' characters makes Substring throw, which ends the whole export.
                                rotatedCode = resultRows(index)(StringTable.GetString(2006604013)).ToString.Substring(1, 6) & resultRows(index)(StringTable.GetString(2006604013)).ToString.Substring(0, 1)
                            Case 1
                                ' Here the times are stored directly on the row, and the rotated
                                ' code is cleared.
                                timesText = CStr(resultRows(index)(StringTable.GetString(2006604000)))
                                rotatedCode = String.Empty
                        End Select

                        Dim rowSummary As String = CStr(resultRows(index)(StringTable.GetString(2006597522)) & StringTable.GetString(2006601695) & _
                                                        resultRows(index)(StringTable.GetString(2006588599)) & StringTable.GetString(2006601695) & _
                                                        resultRows(index)(StringTable.GetString(2006603986)) & StringTable.GetString(2006601695) & _
                                                        resultRows(index)(StringTable.GetString(2006603979)) & StringTable.GetString(2006601695) & _
                                                        resultRows(index)(StringTable.GetString(2006587565)) & StringTable.GetString(2006601695) & _
                                                        resultRows(index)(StringTable.GetString(2006587255)) & StringTable.GetString(2006601695) & _
                                                        resultRows(index)(StringTable.GetString(2006590776)) & StringTable.GetString(2006601695) & _
                                                        StringTable.GetString(2006603828))

                        ' Section names are L0, L1 and so on, one per scheduler row, so no two
                        ' rows share a section.
                        Dim rowKey As String = "L" & CStr(index)

                        configFile._Write(rowKey, StringTable.GetString(2006603804), CStr(resultRows(index)(StringTable.GetString(2006589257))))
                        ' The section is selected after its first key is written, and it is
                        ' deselected with _HeaderSelect(0L) when the row is finished.
                        configFile._HeaderSelect(rowKey)
                        configFile._Write(rowKey, StringTable.GetString(2006603788), CStr(resultRows(index)(StringTable.GetString(2006587576))))
                        configFile._Write(rowKey, StringTable.GetString(2006603902), timesText)
                        configFile._Write(rowKey, StringTable.GetString(2006604013), rotatedCode)
                        ' CStr throws on DBNull, so a null in any of these fields ends the export
                        ' with False; the channel name below is the one field checked first.
                        configFile._Write(rowKey, StringTable.GetString(2006603893), CStr(resultRows(index)(StringTable.GetString(2006603893))))
                        configFile._Write(rowKey, StringTable.GetString(2006603876), CStr(resultRows(index)(StringTable.GetString(2006603876))))
                        configFile._Write(rowKey, StringTable.GetString(2006587535), CStr(resultRows(index)(StringTable.GetString(2006587535))))
                        configFile._Write(rowKey, StringTable.GetString(2006603869), categoryDescription)
                        configFile._Write(rowKey, StringTable.GetString(2006590776), CStr(resultRows(index)(StringTable.GetString(2006590776))))
                        configFile._Write(rowKey, StringTable.GetString(2006587255), CStr(resultRows(index)(StringTable.GetString(2006587255))))
                        ' Two fields are stored as one value, joined by the same separator used in
                        ' the row summary.
                        configFile._Write(rowKey, StringTable.GetString(2006600610), CStr(resultRows(index)(StringTable.GetString(2006588599)) & StringTable.GetString(2006601695) & resultRows(index)(StringTable.GetString(2006603986))))

                        channelName = String.Empty
                        ' An empty channel name can still be filled from the program row in the
                        ' media manager modes.
                        If resultRows(index)(StringTable.GetString(2006587605)) IsNot DBNull.Value Then
                            channelName = CStr(resultRows(index)(StringTable.GetString(2006587605)))
                        End If

                        descriptionHead = String.Empty
                        ' Only the Philo and ExternalManager modes look for a program row; every
                        ' other mode clears it, so a previous row's match never carries over.
                        Select Case exportData.FromMediaMgr
                            Case modEnum.EnumFromMediaManager.Philo, modEnum.EnumFromMediaManager.ExternalManager

                                'preparo campo id che verra filtrato nella tabella ADB
                                rowId = CLng(resultRows(index)(StringTable.GetString(2006587565)))

                                ' A linear search that returns the first media row whose id equals
                                ' the scheduler row id, or Nothing, so each scheduler row costs
                                ' one pass over mediaRows.
                                programRow = Array.Find(Of DataRow)(mediaRows, Function(mediaRow) mediaRow(StringTable.GetString(2006590915)) = rowId)
                                '---------------------------

                                If programRow IsNot Nothing Then
                                    'se il canale non ha descrizione allora uso quella del canale di MManager
                                    If String.IsNullOrEmpty(channelName) Then channelName = CStr(programRow(StringTable.GetString(2006603846)))

                                    ' The description is trimmed only when written, below.
                                    descriptionHead = CStr(programRow(StringTable.GetString(2006604218)))
                                End If

                            Case Else
                                ' Cleared so the block that writes program fields is skipped for
                                ' these modes.
                                programRow = Nothing
                        End Select
                        ' Written in every mode, possibly empty, so each section has the same
                        ' channel and description keys.
                        configFile._Write(rowKey, StringTable.GetString(2006603846), channelName)
                        configFile._Write(rowKey, StringTable.GetString(2006604205), descriptionHead.Trim)

                        ' These four fields are written for both media manager modes whenever a
                        ' program row was found.
                        If programRow IsNot Nothing Then
                            configFile._Write(rowKey, StringTable.GetString(2006604192), CStr(programRow(StringTable.GetString(2006590915))))
                            configFile._Write(rowKey, StringTable.GetString(2006604175), CStr(programRow(StringTable.GetString(2006604175))))
                            configFile._Write(rowKey, StringTable.GetString(2006604162), CStr(programRow(StringTable.GetString(2006604162))))
                            configFile._Write(rowKey, StringTable.GetString(2006604279), CStr(programRow(StringTable.GetString(2006604279))))
                            ' Philo adds the extra fields; ExternalManager writes only the common
                            ' ones above.
                            Select Case exportData.FromMediaMgr
                                Case modEnum.EnumFromMediaManager.Philo
                                    configFile._Write(rowKey, StringTable.GetString(2006604265), CStr(programRow(StringTable.GetString(2006604265))))
                                    ' Fields read with ToString accept DBNull and become empty,
                                    ' while those read with CStr require a value.
                                    configFile._Write(rowKey, StringTable.GetString(2006591877), programRow(StringTable.GetString(2006604250)).ToString)
                                    configFile._Write(rowKey, StringTable.GetString(2006604232), CStr(programRow(StringTable.GetString(2006604232))))
                                    configFile._Write(rowKey, StringTable.GetString(2006604092), programRow(StringTable.GetString(2006604092)).ToString)
                                    configFile._Write(rowKey, StringTable.GetString(2006604081), CStr(programRow(StringTable.GetString(2006604081))))
                                    configFile._Write(rowKey, StringTable.GetString(2006604066), programRow(StringTable.GetString(2006604066)).ToString)
                                    configFile._Write(rowKey, StringTable.GetString(2006604055), programRow(StringTable.GetString(2006604055)).ToString)
                                    configFile._Write(rowKey, StringTable.GetString(2006604040), programRow(StringTable.GetString(2006604040)).ToString)
                                    configFile._Write(rowKey, StringTable.GetString(2006604157), CStr(programRow(StringTable.GetString(2006604157))))
                                    configFile._Write(rowKey, StringTable.GetString(2006604142), programRow(StringTable.GetString(2006604142)).ToString)
                                    configFile._Write(rowKey, StringTable.GetString(2006604127), programRow(StringTable.GetString(2006604127)).ToString)
                                    ' The boolean field is stored as one of two strings, not as
                                    ' True or False.
                                    configFile._Write(rowKey, StringTable.GetString(2006604108), If(CBool(programRow(StringTable.GetString(2006604108))), StringTable.GetString(2006589943), StringTable.GetString(2006590239)))
                                Case modEnum.EnumFromMediaManager.ExternalManager
                            End Select
                        End If

                        ' Deselects the section so the next row starts from no header.
                        configFile._HeaderSelect(0L)

                    Next

                    ' Frees the media rows once every section is written.
                    mediaRows = Nothing
                    mediaRows = New DataRow(-1) {}

                    ' Reached only after every row was written without an exception.
                    success = True

                Else
                    ' The folder could not be created, so the file is never touched.
                    RaiseEvent _evError(modEnum.EnumFromOperation.Export, "Errore creazione path di esportazione - !m!_Folder()", "Errore!")
                    success = False
                End If

            Else
                ' An empty export path ends here with an informational error.
                RaiseEvent _evError(modEnum.EnumFromOperation.Export, "Esportazione non avvenuta per mancanza versione - !m!_Exp()", "Informazione!")
                success = False
            End If

        Catch
        End Try

        ' Always raised, even after an error, so listeners can close their progress display.
        RaiseEvent _evProgressEnd(modEnum.EnumProgressMode.Export)

        '--< resetto allineamento e path exp - !m!d >--
        configFile._WhenWrite = EnumWhenWriteMode.Deferred
        ' The file name and write mode are restored before the object is disposed.
        configFile._FileName = String.Empty
        ' Closes the schedule query table; the times table was already closed after its rows were
        ' read.
        _CloseTable(tableIndex)

        'chiudo eventuale tabella aperta su database di scambio
        Try
            ' The remote table, its connection and the database object all belong to this method,
            ' so all three are released here.
            If usesRemoteServer Then
                'chiudo tabella
                mediaDatabase._TBL_Close(mediaTableIndex)
                'chiudo connessione
                mediaDatabase._DB_Close()
                ' Disposed only in the remote case, because the local branch used the shared
                ' database.
                mediaDatabase.Dispose()

            Else
                ' In the local case the media table came from _OpenTable, so the same close
                ' routine applies.
                _CloseTable(mediaTableIndex)

            End If

        Catch
        End Try

        '--< libero matrice varianti >--
        resultRows = Nothing
        ' The arrays and lists are released here, after the export, whatever its outcome.
        mediaRows = Nothing
        splitTimes = Nothing
        configFile.Dispose()
        spareList.Clear()
        ' Cleared so the slot lookup holds no rows once the export is over.
        timesList.Clear()
        '-------------------------

        Return success

    End Function


End Class
