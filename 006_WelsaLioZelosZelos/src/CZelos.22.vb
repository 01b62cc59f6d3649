' Imports contract schedules from Tbf or Cyraren XML files into the database, area by area.
' RunImport finds the import files and parses each one into a list of contracts. For each area, it
' syncs the times of existing contracts in one transaction, then writes per-contract details in a
' second transaction. ImportAreaDetails resolves the customer, contract, scheduler and scheduler
' detail for one contract, then inserts its material and times. Progress events go from start to
' end on both return paths of RunImport, and Cyraren media downloads are awaited only after every
' file has been processed.
Imports System.Data.Common
Imports System.Net
Imports WelsaLio._Data
Imports WelsaLio._File
Imports WelsaLio._Misc
Imports WelsaLio.Adv.Cyraren
Imports WelsaLio.Adv.Cyraren.Xml
Imports WelsaLio.Db

Partial Public Class CZelos

    Public Property Database As CDatabase

    ''' <summary>
    ''' _evProgressStart carries the mode and a total, _evProgress carries a position and
    ''' _evProgressEnd closes the run; callers should expect a start and an end around each
    ''' RunImport.
    ''' </summary>
    Public Event _evProgressStart As _evProgressStartEventHandler
    Public Event _evProgress As _evProgressEventHandler
    Public Event _evProgressEnd As _evProgressEndEventHandler

    ''' <summary>
    ''' Returns False only when no import file is found, after adding a message to oListOfTxtFiles;
    ''' otherwise it returns True, with any problems recorded as messages in that list rather than
    ''' thrown.
    ''' </summary>
    Private Function RunImport(ByVal iImport As S_Import, ByRef iListOfYears As List(Of Date), ByRef oListOfTxtFiles As List(Of String)) As Boolean
        Dim txtFiles() As String = {}

        Dim lAreas As List(Of S_Area)
        Dim lContracts As New List(Of ImportItem)
        Dim lResult As New List(Of ImportItem)
        Dim x, i As Integer

        Dim sFolder As String = Nothing

        Dim contractNumbersFromFiles As New List(Of Long)
        Dim lExistingContracts As New List(Of Long)
        Dim iProgress As Integer = 0

        Dim iResultDetails As New List(Of S_ResultDetail)

        Dim tAreaSchedule As New AreaSchedule

        ' A Date.MinValue start date means no lower bound, so expired slots are not purged and
        ' SyncExistingTimes receives the flag.
        Dim blClearLinepunch As Boolean = iImport.dImportFrom.Equals(Date.MinValue)

        lAreas = LoadAreas(iImport)

        ' The progress total needs the area count, so LoadAreas must run first; for example, 3
        ' areas give 100 + 3600 = 3700.
        RaiseEvent _evProgressStart(EnumProgressMode.Import, 100 + (1200 * lAreas.Count))

        ' sFolder and txtFiles are filled through the call, and the later year paths are built
        ' from sFolder.
        GetImportFiles(iImport, sFolder, txtFiles)

        If txtFiles.Length = 0 Then
            oListOfTxtFiles.Add(_LangString(2006630197))
            RaiseEvent _evProgressEnd(EnumProgressMode.Import)
            Return False
        End If

        Dim mgrCategoryMask As AdvCategoryImportManager = New AdvCategoryImportManager()

        Dim CyrarenParser As CyrarenXmlParser = Nothing
        Dim CyrarenDownloader As CyrarenMaterialDownloader = Nothing

        ' One cluster manager is shared by all files, and only the XML branch uses it.
        Dim mgrImportCluster As New ImportCluster

        ' Parser and downloader exist only in Cyraren mode. Otherwise they stay Nothing, and
        ' AwaitDownloads then does nothing.
        If iImport.Mode = EnumImportMode.Cyraren Then
            CyrarenParser = New CyrarenXmlParser()
            CyrarenDownloader = New CyrarenMaterialDownloader(iImport.Material.Folder, iImport.CyrarenImport.Value.ApiKey)
        End If

        ' lContracts and lResult are cleared for each file, but contractNumbersFromFiles,
        ' lExistingContracts, iProgress, tAreaSchedule and iResultDetails carry over across files
        ' and areas.
        For i = 0 To txtFiles.Length - 1
            lContracts.Clear()
            lResult.Clear()

            RaiseEvent _evProgress(EnumProgressMode.Import, _Percentage_Calculate(i + 1, txtFiles.Length))
            Select Case _GetFileMode(txtFiles(i), iImport)
                Case ImportAction.Tbf
                    ' In expand mode, the current file is not read; instead, each listed year's
                    ' file is imported, e.g. year 2023 reads sFolder\2023\2023tbf. Sorting first
                    ' makes the years import in ascending order.
                    If iImport.bExpand Then
                        _ExpandDates(sFolder, iListOfYears, iImport.RemoveInitialZeros)

                        iListOfYears.Sort()

                        For x = 0 To iListOfYears.Count - 1
                            Dim lfTbfiles As String = IO.Path.Combine(IO.Path.Combine(sFolder, iListOfYears(x).Year.ToString), iListOfYears(x).Year.ToString & "tbf")

                            _ImportTbfFile(lfTbfiles, lContracts, iImport.RemoveInitialZeros)
                        Next
                    Else
                        ' Without expand mode, the single file is imported and then moved into the
                        ' _ExportIn subfolder beside it, so it is not picked up again.
                        _ImportTbfFile(txtFiles(i), lContracts, iImport.RemoveInitialZeros)
                        _moveTBF(txtFiles(i), _GetFolder(txtFiles(i)) & _SLS & _ExportIn & _SLS)
                    End If


                Case ImportAction.Xml
                    ' CyrarenParser and CyrarenDownloader are still Nothing here when the import
                    ' mode is not Cyraren.
                    ImportCyrarenSchedule(iImport, txtFiles(i), CyrarenParser, CyrarenDownloader, lContracts, mgrImportCluster, lAreas, oListOfTxtFiles)
            End Select
            If blClearLinepunch = False Then
                PurgeExpiredSlots(iImport, oListOfTxtFiles, lContracts)
            End If


            If lContracts.Count > 0 Then
                ' The prefix is added to both Note2 and Reference, e.g. prefix "A-" turns
                ' reference "100" into "A-100". Because lContracts is rebuilt per file, each
                ' contract is prefixed once.
                If Not String.IsNullOrEmpty(iImport.Prefix_ExtCode) Then

                    For x = 0 To lContracts.Count - 1
                        lContracts(x).Note2 = iImport.Prefix_ExtCode & lContracts(x).Note2
                        lContracts(x).Reference = iImport.Prefix_ExtCode & lContracts(x).Reference
                    Next

                End If

                ' lResult(x) is created for every contract so that its indexes match
                ' lContracts(x); material, item and link ids are copied only for contracts that
                ' carry material.
                For x = 0 To lContracts.Count - 1
                    lResult.Add(New ImportItem)

                    If lContracts(x).lIDMaterial.Count > 0 Then
                        lResult(x).lIDMaterial.AddRange(lContracts(x).lIDMaterial)
                        lResult(x).ItemIds.AddRange(lContracts(x).ItemIds)

                        lResult(x).LinkIds.AddRange(lContracts(x).LinkIds)
                    End If


                Next
                ' For each area, contract data is imported first, then existing times are synced
                ' and committed, and only then is the second transaction opened for the details.
                For i2 As Integer = 0 To lAreas.Count - 1
                    Dim tArea As S_Area = lAreas(i2)

                    ImportContractData(iImport, tArea, iListOfYears, oListOfTxtFiles, lContracts, lResult, contractNumbersFromFiles, iProgress, tAreaSchedule)

                    Database._DB_Transaction(EnumTransaction.Begin)
                    'add to existing contracts
                    SyncExistingTimes(iImport, iListOfYears, blClearLinepunch, tArea, contractNumbersFromFiles, lExistingContracts, tAreaSchedule)
                    Database._DB_Transaction(EnumTransaction.Commit)

                    Database._DB_Transaction(EnumTransaction.Begin)

                    ' iProgress moves forward by 100 per area on every file, and the per-contract
                    ' percentage is reported on top of it.
                    iProgress += 100

                    For i3 As Integer = 0 To lContracts.Count - 1
                        Dim lContract = lContracts(i3)
                        RaiseEvent _evProgress(EnumProgressMode.Import, iProgress + _Percentage_Calculate(i3 + 1, lContracts.Count))

                        ' Contracts without material ids get no customer, contract, scheduler or
                        ' times in this area.
                        If lContract.lIDMaterial.Count > 0 Then
                            ImportAreaDetails(iImport, tArea, lContract, tAreaSchedule, mgrCategoryMask, contractNumbersFromFiles, iResultDetails)
                        End If

                    Next

                    ' RemoveMaterials runs inside the detail transaction, so its changes are
                    ' committed together with the area's details.
                    RemoveMaterials(contractNumbersFromFiles)

                    Database._DB_Transaction(EnumTransaction.Commit)

                Next

            End If

        Next

        ' Downloads started while parsing XML files are awaited once, after all files are done.
        AwaitDownloads(CyrarenDownloader, oListOfTxtFiles)

        RaiseEvent _evProgressEnd(EnumProgressMode.Import)
        Return True

    End Function

    ''' <summary>
    ''' The steps run in this order because each one needs the result of the one before: customer,
    ''' then contract, then scheduler and scheduler detail, then material, then contract times.
    ''' </summary>
    Private Sub ImportAreaDetails(ByVal iImport As S_Import, ByVal tArea As S_Area, ByVal iContract As ImportItem, ByVal tAreaSchedule As AreaSchedule, ByVal mgrCategoryMask As AdvCategoryImportManager, ByVal contractNumbersFromFiles As List(Of Long), ByVal iResultDetails As List(Of S_ResultDetail))
        Dim tScheduler As S_ContractScheduler
        Dim tSchedulerDetail As S_ContractSchedulerDetail

        Dim lCustomer As S_Customer = GetOrCreateCustomer(iImport, iContract, tAreaSchedule.Customers)

        Dim lCustomerBilling As S_Customer? = GetBillingCustomer(iImport)

        ' This stays Nothing when the contract has no advertising category.
        Dim lAdvCategorySetting As S_AdvCategory?

        If iContract.AdvCategory IsNot Nothing Then
            lAdvCategorySetting = mgrCategoryMask.Register(iContract.AdvCategory.Value)
        End If

        Dim lContract As S_Contract = GetOrCreateContract(iImport, iContract, lCustomer, lCustomerBilling, tAreaSchedule.Contracts, tArea)

        Dim inx As Integer

        ' Both values start empty, so a detail ID of 0 after the upsert means no detail has been
        ' resolved yet.
        tScheduler = Nothing
        tSchedulerDetail = Nothing

        UpsertContractScheduler(iImport, iContract, tArea, tScheduler, tAreaSchedule.Schedulers, tAreaSchedule.SchedulerDetails, tSchedulerDetail, lContract, lAdvCategorySetting)

        If tSchedulerDetail.ID = 0 Then
            ' Falls back to the cached detail for this area and scheduler before creating a new
            ' one.
            inx = tAreaSchedule.SchedulerDetails.FindIndex(Function(c) c.IDArea = tArea.ID AndAlso c.IDScheduler = tScheduler.ID)


            If inx >= 0 Then
                tSchedulerDetail = tAreaSchedule.SchedulerDetails(inx)
            End If


            ' A new detail gets TimeType 3 and all seven days with empty sets and times; the row
            ' is inserted by key first, then _Modify writes these fields, and the detail is cached
            ' for later contracts.
            If tSchedulerDetail.ID = 0 Then

                tSchedulerDetail.IDArea = tArea.ID
                tSchedulerDetail.IDDistrict = 0
                tSchedulerDetail.IDScheduler = tScheduler.ID
                tSchedulerDetail.TimeType = 3
                tSchedulerDetail.Days = "1,2,3,4,5,6,7"

                tSchedulerDetail.LstSets = String.Empty
                tSchedulerDetail.LstTime = String.Empty
                tSchedulerDetail.ID = _DBInsertOnlyPrimaryKeyElement(_Table.ContractSchedulerDetail)
                _Modify(tSchedulerDetail)

                tAreaSchedule.SchedulerDetails.Add(tSchedulerDetail)
            Else
                Dim str_Result As String = tSchedulerDetail.Result

                ''add result to result
                ParseResultDetails(tSchedulerDetail.Result, iResultDetails)


                ' The loop runs backwards so RemoveAt does not skip the entry that follows a
                ' removed one; entries dated on the contract's Date6 are dropped.
                For i5 As Integer = iResultDetails.Count - 1 To 0 Step -1
                    If DateTime.Equals(iResultDetails(i5).dDate, iContract.Date6) Then iResultDetails.RemoveAt(i5)
                Next

                tSchedulerDetail.Result = FormatResultDetails(iResultDetails)
                ' The database and the cache are updated only when the formatted result text
                ' actually changed.
                If String.Compare(str_Result, tSchedulerDetail.Result) <> 0 Then
                    _Modify(tSchedulerDetail)
                    tAreaSchedule.SchedulerDetails(inx) = tSchedulerDetail

                End If


            End If
        End If

        ' The material inserted here is passed on to AddContractTimes.
        Dim tMaterial As New S_Materials
        Dim lMaterials As List(Of S_Materials) = tAreaSchedule.Materials
        _Import_Material_Insert(iImport, iContract, tScheduler, lMaterials, tMaterial)
        AddContractTimes(iImport, iContract, lCustomer, tScheduler, contractNumbersFromFiles, tSchedulerDetail, tMaterial)

    End Sub

    Private Sub AwaitDownloads(ByVal CyrarenDownloader As CyrarenMaterialDownloader, ByVal oListOfTxtFiles As List(Of String))
        ' Outside Cyraren mode, this does nothing.
        If Not CyrarenDownloader Is Nothing Then
            Try
                CyrarenDownloader.WaitAll()
            Catch ex As AggregateException
                ' Flattening unwraps nested aggregates, so each failed download is logged
                ' separately; none of these errors reach the caller.
                For Each exInner In ex.Flatten().InnerExceptions
                    Dim exDownload As CyrarenWebResourceDownloadException = TryCast(exInner, CyrarenWebResourceDownloadException)
                    If exDownload IsNot Nothing Then
                        Dim msg = $"Sorry, one of required media resources could not be downloaded ({exDownload.Url}). The reason is {exDownload.Message}"
                        If exDownload.InnerException IsNot Nothing Then
                            msg &= $" ({exDownload.InnerException.Message})"
                        End If
                        AddLogMessage(oListOfTxtFiles, msg)
                    Else
                        AddLogMessage(oListOfTxtFiles, $"Error downloading media resource: {exInner.Message}")
                        'does not throw exception to calling code
                    End If
                Next
            Catch ex As Exception
                AddLogMessage(oListOfTxtFiles, $"Error downloading media resources: {ex.Message}")
            End Try
        End If
    End Sub

    Private Function GetBillingCustomer(ByVal iImport As S_Import) As S_Customer?
        ' An ID of 0 means no billing customer; otherwise a customer is returned with only its ID
        ' set after _Init.
        If iImport.BillingCustomerId <> 0 Then
            Dim tCustomer As S_Customer = Nothing
            _Init(tCustomer)
            tCustomer.ID = iImport.BillingCustomerId
            Return tCustomer
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Rejects a response with a missing or non-XML content type, or with a length of 0 or
    ''' less; an unknown length is reported as -1. iState must be an CyrarenXmlParser, otherwise
    ''' DirectCast throws.
    ''' </summary>
    Private Shared Function CreateXmlConsumer(ByVal iResponse As HttpWebResponse, ByVal iState As Object) As CyrarenXmlSynchronousStreamConsumer
        If String.IsNullOrEmpty(iResponse.ContentType) Then
            Throw New InvalidOperationException("The response has no content type.")
        End If
        ' A prefix check accepts parameters, e.g. "text/xml; charset=utf-8", but rejects
        ' "application/xml".
        If Not iResponse.ContentType.StartsWith("text/xml", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException(String.Format("Unexpected content type: {0}", iResponse.ContentType))
        End If
        If iResponse.ContentLength <= 0 Then
            Throw New InvalidOperationException(String.Format("Unexpected content length: {0}", iResponse.ContentLength))
        End If
        ' The checked content length is passed to the consumer together with the parser taken from
        ' iState.
        Return New CyrarenXmlSynchronousStreamConsumer(DirectCast(iState, CyrarenXmlParser), iResponse.ContentLength)
    End Function
End Class
