' Prunes stale import items and writes contract records for the rest: customers, contracts with
' one detail row, schedulers with one detail row, and one contract-time row per kept time slot.
' Each lookup first searches an in-memory list from the caller and inserts a database row only
' when nothing matches, then appends the new record so later items reuse it. GetOrCreateContract
' takes the customer, UpsertContractScheduler takes the contract and returns scheduler and detail
' by reference, and AddContractTimes reads both. An item's Times, ItemIds and LinkIds are parallel
' lists, so any removal must hit all three at one index.
Imports WelsaLio._Time
Imports WelsaLio._Const._Zelos
Imports WelsaLio._String

Partial Public Class CZelos


#Region "Declarations"

#End Region

#Region "Import Zelos"


    ''' <summary>
    ''' Drops items dated before the import start date; on that same date it drops single times
    ''' earlier than the import start time, and it removes an item left with no times. Items dated
    ''' later are kept untouched.
    ''' </summary>
    Private Shared Sub PurgeExpiredSlots(importInfo As S_Import, messages As List(Of String), items As List(Of ImportItem))
        Dim itemIndex As Integer
        Dim timeIndex As Integer
        Dim item As ImportItem
        Dim times As List(Of Integer)
        Dim removeItem As Boolean
        Dim dateCompare As Integer
        Dim message As String
        Dim importTime As Integer

        With importInfo
            ' Start time as hours*100+minutes, e.g. 14:05 gives 1405; item times are compared
            ' directly against this value, so they must use the same encoding.
            importTime = (.dImportFrom.Hour * 100) + (.dImportFrom.Minute)
        End With
        ' Walks backwards so RemoveAt does not shift items not yet visited; the inner time loop
        ' does the same.
        For itemIndex = (items.Count - 1) To 0 Step -1
            item = items.Item(itemIndex)
            times = item.Times
            removeItem = False
            ' Compares against the date part only, so the start time cannot make an earlier-dated
            ' item survive.
            dateCompare = DateTime.Compare(item.Date6, importInfo.dImportFrom.Date)
            If dateCompare = -1 Then
                removeItem = True
            ElseIf dateCompare = 0 Then
                For timeIndex = (times.Count - 1) To 0 Step -1
                    If times.Item(timeIndex) < importTime Then
                        message = _DoubleQuoteEnclose(StringTable.GetString(2006615485) & items.Item(itemIndex).Date6.ToShortDateString & StringTable.GetString(2006589918) & _ToStr(EnumTimeObjectType.LongTime, (items.Item(itemIndex).Times.Item(timeIndex) * 100000), EnumTimeFormat.ShortTime))
                        ' The same date and time text is reported once even if several items
                        ' produce it.
                        If messages.IndexOf(message) < 0 Then messages.Add(message)
                        ' Removing at one index from Times, ItemIds and LinkIds keeps the three
                        ' lists aligned.
                        times.RemoveAt(timeIndex)
                        item.ItemIds.RemoveAt(timeIndex)
                        item.LinkIds.RemoveAt(timeIndex)
                    End If
                Next

                ' An item whose times were all earlier than the start time is removed as a whole.
                If items.Item(itemIndex).Times.Count = 0 Then removeItem = True
            End If
            If removeItem Then
                ' times is the same list object as item.Times, so this clears the item's own lists
                ' before it leaves the collection.
                times.Clear()
                item.ItemIds.Clear()
                item.LinkIds.Clear()
                items.RemoveAt(itemIndex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds and runs one delete command on the contract-time table, limited to the area and the
    ''' given contract IDs, with one condition per date in the list.
    ''' </summary>
    Private Sub RemoveDatesForArea(importInfo As S_Import, dates As List(Of Date), fullDay As Boolean, area As S_Area, contractIds As List(Of Long), currentDayIds As List(Of Long))
        Dim index As Integer

        Dim sql As String

        sql = StringTable.GetString(2006628637) & area.ID & StringTable.GetString(2006628623) & String.Join(StringTable.GetString(2006602668), contractIds) & StringTable.GetString(2006628719)
        With dates
            For index = 0 To .Count - 1

                ' Only the import start date, and only when fullDay is False and current-day IDs
                ' exist, gets a narrower condition restricted to those IDs; every other date uses
                ' the plain date condition below.
                If (fullDay = False) AndAlso (currentDayIds.Count > 0) AndAlso (DateTime.Compare(.Item(index), importInfo.dImportFrom.Date) = 0) Then
                    sql = sql & StringTable.GetString(2006615459) & Database._DB_CharEnclose(StringTable.GetString(2006628702)) & StringTable.GetString(2006628690) & Database._Conv_DateToStr(.Item(index))
                    sql = sql & StringTable.GetString(2006615451) & String.Join(StringTable.GetString(2006602668), currentDayIds) & StringTable.GetString(2006602660)
                    sql = sql & StringTable.GetString(2006592680)
                Else


                    sql = sql & Database._DB_CharEnclose(StringTable.GetString(2006628702)) & StringTable.GetString(2006628690) & Database._Conv_DateToStr(.Item(index))
                End If

                ' A separator goes between date conditions but not after the last one.
                If index < .Count - 1 Then
                    sql = sql & StringTable.GetString(2006629244)
                End If


            Next

        End With
        sql = sql & StringTable.GetString(2006592680)
        ' The command start and table name are prefixed only after the full condition text is
        ' built.
        sql = StringTable.GetString(2006628950) & _Table.ContractTime & StringTable.GetString(2006628682) & sql
        index = Database._DB_CommandExecute(sql)
    End Sub


    ''' <summary>
    ''' Finds the scheduler whose ExtCode matches the item or creates it with a fresh detail row;
    ''' results come back through the ByRef scheduler and schedulerDetail.
    ''' </summary>
    Private Sub UpsertContractScheduler(importInfo As S_Import, item As ImportItem, area As S_Area, ByRef scheduler As S_ContractScheduler, schedulers As List(Of S_ContractScheduler), schedulerDetails As List(Of S_ContractSchedulerDetail), ByRef schedulerDetail As S_ContractSchedulerDetail, contractInfo As S_Contract, advCategory As S_AdvCategory?)
        Dim filter As New ExtCodeFilter
        Dim index As Integer

        ' Resetting first means that when no match exists, ID stays 0 and selects the creation
        ' branch.
        _Init(Of S_ContractScheduler)(scheduler)
        scheduler.ID = 0

        ' Cyraren imports match schedulers on Note2. Other modes match on Reference.
        If importInfo.Mode = EnumImportMode.Cyraren Then
            filter.ExtCodeValue = item.Note2
        Else
            filter.ExtCodeValue = item.Reference
        End If
        scheduler.ExtCode = filter.ExtCodeValue

        index = schedulers.FindIndex(AddressOf filter.MatchesExtCode)
        If index >= 0 Then scheduler = schedulers.Item(index)
        ' Priority is overwritten from the import for both new and existing schedulers.
        scheduler.Priority = importInfo.Priority

        If scheduler.ID = 0 Then


            scheduler.Description = item.Owner
            scheduler.CreationDate = Now
            scheduler.IDContract = contractInfo.ID
            If advCategory.HasValue Then
                scheduler.IDAdvCategory = advCategory.Value.ID
            Else
                scheduler.IDAdvCategory = 0
            End If
            scheduler.IDSubCategory = 0
            scheduler.Type = 0
            scheduler.MatRotation = String.Empty
            ' Quantity is set only at creation, from the first matching item's time count.
            scheduler.Quantity = item.Times.Count
            scheduler.Material = String.Empty
            ' A new scheduler's date range starts as the single item date and is widened by later
            ' items.
            scheduler.DateFrom = item.Date6
            scheduler.DateTo = item.Date6
            scheduler.IDProduct = importInfo.IDProduct
            ' The returned key becomes the ID before the scheduler is listed and passed to _Modify
            ' at the end.
            scheduler.ID = _DBInsertOnlyPrimaryKeyElement(_Table.ContractScheduler)
            schedulers.Add(scheduler)

            _Init(Of S_ContractSchedulerDetail)(schedulerDetail)
            schedulerDetail.IDArea = area.ID
            schedulerDetail.IDDistrict = 0
            schedulerDetail.IDScheduler = scheduler.ID
            schedulerDetail.TimeType = 3
            schedulerDetail.Days = StringTable.GetString(2006630258)
            schedulerDetail.LstSets = String.Empty
            schedulerDetail.LstTime = String.Empty
            schedulerDetail.ID = _DBInsertOnlyPrimaryKeyElement(_Table.ContractSchedulerDetail)
            _Modify(Of S_ContractSchedulerDetail)(schedulerDetail)
            schedulerDetails.Add(schedulerDetail)

        Else


            ' Widens the range to cover the item, e.g. range 5th–10th with an item on the 3rd
            ' becomes 3rd–10th; ModifyDate is stamped only when a bound moves.
            If scheduler.DateFrom > item.Date6 Then
                scheduler.DateFrom = item.Date6
                scheduler.ModifyDate = Now
            End If
            If scheduler.DateTo < item.Date6 Then
                scheduler.DateTo = item.Date6
                scheduler.ModifyDate = Now
            End If
            ' Stores the updated scheduler back at its index so later items compare against the
            ' widened range.
            schedulers.Item(index) = scheduler
            ' For an existing scheduler no detail row is looked up; schedulerDetail is only reset
            ' by _Init.
            _Init(Of S_ContractSchedulerDetail)(schedulerDetail)
        End If

        _Modify(Of S_ContractScheduler)(scheduler)
    End Sub

    ''' <summary>
    ''' Matches a contract on ExtCode against the item's Note2; new contracts take Note2 as number
    ''' and Status2 as alias.
    ''' </summary>
    Private Function GetOrCreateContract(importInfo As S_Import, item As ImportItem, customer As S_Customer, billingCustomer As S_Customer?, contracts As List(Of S_Contract), area As S_Area) As S_Contract
        Dim filter As New ContractCodeFilter
        Dim index As Integer
        Dim modified As Boolean = False
        Dim created As Boolean = False

        _Init(Of S_Contract)(filter.Contract)
        filter.Contract.ID = 0
        filter.Contract.ExtCode = item.Note2

        index = contracts.FindIndex(AddressOf filter.MatchesExtCode)
        If index >= 0 Then filter.Contract = contracts.Item(index)

        If filter.Contract.ID = 0 Then

            filter.Contract.IDCustomer = customer.ID
            filter.Contract.Alias = item.Status2
            filter.Contract.ContractNr = item.Note2
            filter.Contract.CreationDate = Now
            filter.Contract.DateStart = Now

            filter.Contract.ID = _DBInsertOnlyPrimaryKeyElement(_Table.Contract, True)

            ' The billing customer is applied after the key is obtained and is written by the
            ' _Modify call below.
            If billingCustomer.HasValue = True Then filter.Contract.IDCustomer_Bil = billingCustomer.Value.ID

            modified = True
            created = True
            contracts.Add(filter.Contract)
        Else

            ' An existing contract is reassigned to the current customer, and to the billing
            ' customer only when one is supplied.
            If filter.Contract.IDCustomer <> customer.ID Then
                filter.Contract.IDCustomer = customer.ID
                modified = True
            End If
            If (billingCustomer.HasValue = True) AndAlso (filter.Contract.IDCustomer_Bil <> billingCustomer.Value.ID) Then
                filter.Contract.IDCustomer_Bil = billingCustomer.Value.ID
                modified = True
            End If
            If modified Then filter.Contract.ModifyDate = Now

        End If

        ' Writes only when the contract was created or a field changed; ModifyDate is likewise
        ' stamped only on a real change.
        If modified Then _Modify(Of S_Contract)(filter.Contract)

        ' Only a newly created contract gets a detail row, with quantity 1 and no start or end
        ' date.
        If created Then


            Dim contractDetail As S_ContractDetail

            _Init(Of S_ContractDetail)(contractDetail)
            contractDetail.IDArea = area.ID
            contractDetail.IDChannel = area.idChannel
            contractDetail.IDContract = filter.Contract.ID
            contractDetail.IDProduct = importInfo.IDProduct
            contractDetail.IDShow = 0
            contractDetail.Quantity = 1
            contractDetail.DateStart = Nothing
            contractDetail.DateEnd = Nothing
            contractDetail.CreationDate = Now

            contractDetail.ID = _DBInsertOnlyPrimaryKeyElement(_Table.ContractDetail)

            _Modify(Of S_ContractDetail)(contractDetail)

        End If

        Return filter.Contract
    End Function

    ''' <summary>
    ''' With no customer preset in the import, matches by MatchesLastName on Status2 and creates the
    ''' customer with Note2 as both internal and external code.
    ''' </summary>
    Private Function GetOrCreateCustomer(importInfo As S_Import, item As ImportItem, customers As List(Of S_Customer)) As S_Customer
        If importInfo.IDCustomer = 0 Then
            Dim filter As New CustomerLastNameFilter
            Dim index As Integer

            _Init(Of S_Customer)(filter.Customer)
            filter.Customer.ID = 0

            filter.Customer.IntCode = item.Note2
            filter.Customer.ExtCode = filter.Customer.IntCode
            filter.Customer.Lastname = item.Status2

            index = customers.FindIndex(AddressOf filter.MatchesLastName)
            If index >= 0 Then filter.Customer = customers.Item(index)

            If filter.Customer.ID = 0 Then
                filter.Customer.CreationDate = Now

                filter.Customer.ID = _DBInsertOnlyPrimaryKeyElement(_Table.Customer, True)

                _Modify(Of S_Customer)(filter.Customer)

                customers.Add(filter.Customer)

            End If

            Return filter.Customer

        Else

            ' A preset customer is returned as an initialized record holding only the ID; it is
            ' not looked up or added to customers.
            Dim customer As New S_Customer

            _Init(customer)
            customer.ID = importInfo.IDCustomer
            Return customer

        End If
    End Function

    ''' <summary>
    ''' Writes one contract-time row per time of the item, copying shared fields from scheduler,
    ''' detail, customer and material.
    ''' </summary>
    Private Sub AddContractTimes(importInfo As S_Import, item As ImportItem, customer As S_Customer, scheduler As S_ContractScheduler, pendingSchedulerIds As List(Of Long), schedulerDetail As S_ContractSchedulerDetail, material As S_Materials)
        Dim contractTime As S_ContractTime
        Dim timeIndex As Integer
        Dim index As Integer

        _Init(Of S_ContractTime)(contractTime)
        contractTime.IDAdvCategory = scheduler.IDAdvCategory
        contractTime.IDSubCategory = scheduler.IDSubCategory
        contractTime.IDArea = schedulerDetail.IDArea
        contractTime.IDContract = scheduler.IDContract
        contractTime.IDCustomer = customer.ID
        contractTime.IDSchedulerDet = schedulerDetail.ID
        contractTime.Priority = scheduler.Priority
        contractTime.IDMaterial = material.ID
        contractTime.Date = item.Date6

        ' Cyraren mode also sets product and sell type, and takes SellLength from ParentId only
        ' when it is present and positive.
        If importInfo.Mode = EnumImportMode.Cyraren Then
            contractTime.IDProduct = importInfo.IDProduct
            If (item.ParentId.HasValue) AndAlso (item.ParentId.Value > 0) Then
                contractTime.SellLength = item.ParentId.Value
            End If
            contractTime.SellType = StringTable.GetString(2006615427)
        End If

        ' A zero or negative item price leaves Price at the value set by _Init.
        If item.Price > 0 Then
            contractTime.Price = item.Price
        End If

        For timeIndex = 0 To (item.Times.Count - 1)
            contractTime.Position = item.ItemIds.Item(timeIndex)
            ' One record is reused for all times, so ID is reset before every _Add and Position
            ' comes from ItemIds at the same index as the time.
            contractTime.ID = 0
            contractTime.Time = item.Times.Item(timeIndex)
            _Add(contractTime)

        Next

        ' Only the first occurrence of the scheduler ID is removed from the pending list, once its
        ' times are added.
        index = pendingSchedulerIds.IndexOf(scheduler.ID)
        If index >= 0 Then pendingSchedulerIds.RemoveAt(index)
    End Sub

#End Region


End Class
