' Builds an in-memory picture of one area's schedule for an import run and gathers it into an
' AreaSchedule: time slots and their validity, customers, the contract schedulers tied to the
' imported rows, contracts, scheduler details and materials. ImportContractData first seeds each
' new import item from its old counterpart. It then hands time and validity loading to
' _Import_ContractTime and runs a fixed chain of queries, where each step's ID set feeds the next:
' customers to contract times to schedulers, and codes to contracts to schedulers to details to
' materials. Progress goes out through _evProgress as a running _PercentageShare that grows by 100
' per phase, plus the completed fraction of the current loop.
Imports WelsaLio.Pooling
Imports WelsaLio._Misc
Imports WelsaLio._String

Partial Public Class CZelos

    ''' <summary>
    ''' Refills _Temp, _Date and _ID from the database for the given area and import items. On
    ''' return, _ID holds the scheduler IDs found for the import that have no scheduler detail in
    ''' this area. _PercentageShare is ByRef, so the caller sees the total of all phases. After
    ''' _Import_ContractTime this method adds 100 eight times, because exactly one of the two
    ''' customer-list branches adds its 100.
    ''' </summary>
    Private Sub ImportContractData(_Param As modStructure.S_Import,
                                   ByRef _Area As modStructure.S_Area,
                                   _Date As List(Of Date),
                                   _CodeChange As List(Of String),
                                   _DataNew As List(Of ImportItem),
                                   _DataOld As List(Of ImportItem),
                                   _ID As List(Of Long),
                                   ByRef _PercentageShare As Integer,
                                   _Temp As AreaSchedule)
        ' Every output collection is emptied first, so the results reflect only this call and
        ' never accumulate across runs.
        _Temp.ClearLists()
        _Date.Clear()
        _ID.Clear()
        ' _DataOld is indexed in step with _DataNew, so it must have at least as many items. An
        ' item whose old copy has no Times keeps empty Times, ItemIds and LinkIds lists.
        For _Index = 0 To _DataNew.Count - 1
            _DataNew(_Index).Times.Clear()
            _DataNew(_Index).ItemIds.Clear()
            _DataNew(_Index).LinkIds.Clear()
            If _DataOld(_Index).Times.Count > 0 Then
                _DataNew(_Index).Times.AddRange(_DataOld(_Index).Times)
                _DataNew(_Index).ItemIds.AddRange(_DataOld(_Index).ItemIds)
                _DataNew(_Index).LinkIds.AddRange(_DataOld(_Index).LinkIds)
            End If
        Next

        ' Times and validity are loaded into _Temp.Times and processed before the distinct-name
        ' and distinct-date scans below.
        _Import_ContractTime(_Param, _CodeChange, _DataNew, _Area, _PercentageShare, _Temp)
        _PercentageShare += 100

        For _Index = 0 To _DataNew.Count - 1
            ' The reported value is the phase base plus _Percentage_Calculate of rows done against
            ' total rows. For example, with a base of 400 and item 3 of 10, it reports 400 plus
            ' _Percentage_Calculate(3, 10).
            RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _DataNew.Count))

            ' Names holds each distinct Note2 value once, in first-seen order. These strings are
            ' later parsed as contract codes.
            If _Temp.Names.IndexOf(Database._Conv_DataToStr(_DataNew(_Index).Note2)) < 0 Then
                _Temp.Names.Add(Database._Conv_DataToStr(_DataNew(_Index).Note2))
            End If

            ' _Date collects the distinct Date6 values. They become the date filter of the
            ' contract-time query.
            If _Date.IndexOf(_DataNew(_Index).Date6) < 0 Then
                _Date.Add(_DataNew(_Index).Date6)
            End If
        Next

        _PercentageShare += 100

        Dim _ListCustomer As List(Of Long) = Nothing
        ' The customer ID list is borrowed from a pool, and the Finally block hands it back even
        ' if a query throws.
        _ListCustomer = ListPool(Of Long).Get()
        Try
            ' A customer ID of 0 means "all customers": every non-deleted type-13 customer is
            ' loaded and cached in _Temp.Customers. Any other value restricts the search to that
            ' single customer.
            If _Param.IDCustomer = 0 Then
                Dim _Where As String
                If String.IsNullOrEmpty(_Param.Prefix_ExtCode) Then
                    _Where = "(_IsDeleted = 0) AND _Type = 13"
                Else
                    ' The prefix goes through modString._Remove with the apostrophe before it is
                    ' placed inside the quoted LIKE pattern, which then matches codes starting
                    ' with it.
                    _Where = "(_IsDeleted = 0) AND (_Type = 13) AND (_ExtCode LIKE '" + modString._Remove(modString.EnumStringRemove.Chars, Database._Conv_DataToStr(_Param.Prefix_ExtCode), "'") + "%')"
                End If

                Dim _SQL As String = "SELECT * FROM " + _Table.Customer + " WHERE " + _Where
                Dim _OpenRecord As Integer = Database._TBL_Open(_SQL)
                If _OpenRecord >= 0 Then
                    Dim _Rows As DataRow() = Database._TBL_DataRow(_OpenRecord)
                    For _Index = 0 To _Rows.Length - 1
                        RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _Rows.Length))

                        Dim _Customer As modStructure.S_Customer = Nothing
                        _Init(_Customer)
                        _Load(_Customer, _Rows(_Index))
                        _Temp.Customers.Add(_Customer)
                        _ListCustomer.Add(_Customer.ID)
                    Next
                    Database._TBL_Close(_OpenRecord)
                End If
            Else
                _ListCustomer.Add(_Param.IDCustomer)
            End If

            If _ListCustomer.Count > 0 Then
                ' This is only the tail of the WHERE clause. It starts with "table._IsDeleted =
                ' 0)", and the matching opening parenthesis comes from "WHERE (" when the full
                ' statement is built further down.
                Dim _SQL As String = _Table.ContractTime + "._IsDeleted = 0) AND (_IDArea = " + CStr(_Area.ID) + ") AND (_IDCustomer IN (" + String.Join(Of Long)(",", _ListCustomer) + "))"
                If Not String.IsNullOrEmpty(_Param.Prefix_ExtCode) Then
                    _SQL = _SQL + " AND (_ExtCode LIKE '" + modString._Remove(modString.EnumStringRemove.Chars, Database._Conv_DataToStr(_Param.Prefix_ExtCode), "'") + "%')"
                End If
                _SQL += " AND (_Date IN ("
                For _Index = 0 To _Date.Count - 1
                    ' Each date is written as an ODBC date literal {d '...'}, and dates are
                    ' separated by commas, with none after the last.
                    _SQL = _SQL + "{d '" + Database._Conv_DateToStr(_Date(_Index)) + "'}"
                    If _Index < _Date.Count - 1 Then _SQL += ", "
                Next
                _SQL += "))"
                ' This branch and the Else branch each add 100, so the phase base stays the same
                ' whether or not any customers were found.
                _PercentageShare += 100

                _SQL = "SELECT * FROM " + _Table.ContractTime + " INNER JOIN " + _Table.ContractSchedulerDetail + " ON " + _Table.ContractTime + "._IDSchedulerDetail = " _
                    + _Table.ContractSchedulerDetail + "._ID INNER JOIN " + _Table.ContractScheduler + " ON " + _Table.ContractScheduler + "._ID = " _
                    + _Table.ContractSchedulerDetail + "._IDScheduler WHERE (" + _SQL

                Dim _Open As Integer = Database._TBL_Open(_SQL)
                If _Open >= 0 Then
                    Dim _Rows As DataRow() = Database._TBL_DataRow(_Open)
                    For _Index = 0 To _Rows.Length - 1
                        RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _Rows.Length))

                        Try
                            ' Despite its name, this variable holds the scheduler ID from the
                            ' joined ContractScheduler row. A scheduler is recorded once in both
                            ' SchedulerIds and _ID, however many contract-time rows point to it. A
                            ' row whose value fails to convert is skipped by the empty Catch.
                            Dim _IDContractTime As Long = CLng(_Rows(_Index)("_IDScheduler"))
                            If _Temp.SchedulerIds.IndexOf(_IDContractTime) < 0 Then
                                _Temp.SchedulerIds.Add(_IDContractTime)
                                _ID.Add(_IDContractTime)
                            End If
                        Catch
                        End Try
                    Next
                    Database._TBL_Close(_Open)
                End If
            Else
                _PercentageShare += 100
            End If
        Finally
            ListPool(Of Long).Return(_ListCustomer)
        End Try

        _PercentageShare += 100

        Dim _CodeValues As New List(Of Long)
        ' Only names that parse as plain integers under the invariant culture become contract
        ' codes. For example, "1042" is kept, while "A-7" and "" are dropped.
        For Each _Code As String In _Temp.Names
            Dim _CodeValue As Long
            If Long.TryParse(_Code, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, _CodeValue) Then
                _CodeValues.Add(_CodeValue)
            End If
        Next

        If _CodeValues.Count > 0 Then
            Dim _OpenRecord As Integer = Database._TBL_Open("SELECT * FROM " + _Table.Contract + " WHERE (_IsDeleted = 0) AND (_MTCode IN (" + String.Join(Of Long)(",", _CodeValues) + "))")
            If _OpenRecord >= 0 Then
                Dim _Rows As DataRow() = Database._TBL_DataRow(_OpenRecord)
                For _Index = 0 To _Rows.Length - 1
                    RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _Rows.Length))

                    Dim _Contract As modStructure.S_Contract = Nothing
                    _Init(_Contract)
                    _Load(_Contract, _Rows(_Index))
                    _Temp.Contracts.Add(_Contract)
                    ' Keys collects the IDs of the matched contracts, and these drive the
                    ' scheduler query that follows.
                    _Temp.Keys.Add(_Contract.ID)
                Next
                Database._TBL_Close(_OpenRecord)
            End If
        End If

        _PercentageShare += 100

        If _Temp.Keys.Count > 0 Then
            Dim _OpenRecord As Integer = Database._TBL_Open("SELECT * FROM " + _Table.ContractScheduler + " WHERE (_IsDeleted = 0) AND (_IDContract IN (" + String.Join(Of Long)(",", _Temp.Keys) + "))")
            If _OpenRecord >= 0 Then
                Dim _Rows As DataRow() = Database._TBL_DataRow(_OpenRecord)
                For _Index = 0 To _Rows.Length - 1
                    RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _Rows.Length))

                    Dim _ContractScheduler As modStructure.S_ContractScheduler = Nothing
                    _Init(_ContractScheduler)
                    _Load(_ContractScheduler, _Rows(_Index))
                    _Temp.Schedulers.Add(_ContractScheduler)

                    ' Schedulers found through contracts are merged into the same distinct set as
                    ' those found through contract times. Each new one is also added to _ID as a
                    ' candidate.
                    If _Temp.SchedulerIds.IndexOf(_ContractScheduler.ID) < 0 Then
                        _Temp.SchedulerIds.Add(_ContractScheduler.ID)
                        _ID.Add(_ContractScheduler.ID)
                    End If
                Next
                Database._TBL_Close(_OpenRecord)
            End If
        End If

        _PercentageShare += 100

        If _Temp.SchedulerIds.Count > 0 Then
            ' This query is limited to the current area. Each detail row removes its scheduler
            ' from _ID, so after the loop _ID keeps only schedulers with no detail in this area.
            ' For example, with _ID = {5, 7} and two area rows for scheduler 5, the first row
            ' removes 5 and the second finds nothing, leaving {7}.
            Dim _OpenRecord As Integer = Database._TBL_Open("SELECT * FROM " + _Table.ContractSchedulerDetail + " WHERE (_IsDeleted = 0) AND _IDScheduler IN (" + String.Join(Of Long)(",", _Temp.SchedulerIds) + ") AND _IDArea = " + CStr(_Area.ID))
            If _OpenRecord >= 0 Then
                Dim _Rows As DataRow() = Database._TBL_DataRow(_OpenRecord)
                For _Index = 0 To _Rows.Length - 1
                    RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _Rows.Length))

                    Try
                        Dim _Query As Long = CLng(_Rows(_Index)("_IDScheduler"))
                        Dim _DeleteIndex As Integer = _ID.IndexOf(_Query)
                        If _DeleteIndex >= 0 Then
                            _ID.RemoveAt(_DeleteIndex)
                        End If
                    Catch
                    End Try
                Next
                Database._TBL_Close(_OpenRecord)
            End If
        End If

        _PercentageShare += 100

        If _Temp.SchedulerIds.Count > 0 Then
            ' This is the same scheduler set but without the area filter, so details from every
            ' area are cached in _Temp.SchedulerDetails.
            Dim _OpenRecord As Integer = Database._TBL_Open("SELECT * FROM " + _Table.ContractSchedulerDetail + " WHERE (_IsDeleted = 0) AND _IDScheduler IN (" + String.Join(Of Long)(",", _Temp.SchedulerIds) + ")")
            If _OpenRecord >= 0 Then
                Dim _Rows As DataRow() = Database._TBL_DataRow(_OpenRecord)
                For _Index = 0 To _Rows.Length - 1
                    RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _Rows.Length))

                    Dim _ContractSchedulerDetail As modStructure.S_ContractSchedulerDetail = Nothing
                    _Init(_ContractSchedulerDetail)
                    _Load(_ContractSchedulerDetail, _Rows(_Index))
                    _Temp.SchedulerDetails.Add(_ContractSchedulerDetail)

                    ' Despite the name ContractIds, the values added here are the IDs of the
                    ' scheduler-detail rows, each kept once.
                    If _Temp.ContractIds.IndexOf(_ContractSchedulerDetail.ID) < 0 Then
                        _Temp.ContractIds.Add(_ContractSchedulerDetail.ID)
                    End If
                Next
                Database._TBL_Close(_OpenRecord)
            End If
        End If

        _PercentageShare += 100

        If _Temp.SchedulerIds.Count > 0 Then
            ' Materials are loaded for every collected scheduler, across all areas, and stored
            ' without de-duplication.
            Dim _OpenRecord As Integer = Database._TBL_Open("SELECT * FROM " + _Table.Materials + " WHERE (_IsDeleted = 0) AND _IDScheduler IN (" + String.Join(Of Long)(",", _Temp.SchedulerIds) + ")")
            If _OpenRecord >= 0 Then
                Dim _Rows As DataRow() = Database._TBL_DataRow(_OpenRecord)
                For _Index = 0 To _Rows.Length - 1
                    RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _Rows.Length))

                    Dim _Materials As modStructure.S_Materials = Nothing
                    _Init(_Materials)
                    _Load(_Materials, _Rows(_Index))
                    _Temp.Materials.Add(_Materials)
                Next
                Database._TBL_Close(_OpenRecord)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the area's non-deleted time slots into _Temp.Times, loads the validity rows for those
    ''' slots into a pooled list, and passes both to CollectValidityMessages along with the import
    ''' items. It adds 100 to _PercentageShare three times; any further amount comes from
    ''' CollectValidityMessages.
    ''' </summary>
    Private Sub _Import_ContractTime(_Param As modStructure.S_Import,
                              _CodeChange As List(Of String),
                              _DataNew As List(Of ImportItem),
                              _Area As modStructure.S_Area,
                              ByRef _PercentageShare As Integer,
                              _Temp As AreaSchedule)
        Dim _OpenRecord As Integer
        Dim _IDTimes As System.Text.StringBuilder = Nothing
        Dim _TimesValidity As List(Of modStructure.S_TimesValidity) = Nothing
        ' Both the StringBuilder and the validity list are borrowed from pools and are returned in
        ' Finally. The list is therefore only valid during the CollectValidityMessages call, and
        ' nothing here keeps it.
        _IDTimes = Pools.StringBuilderPool.Get()
        _TimesValidity = ListPool(Of modStructure.S_TimesValidity).Get()
        Try
            _PercentageShare += 100

            _OpenRecord = Database._TBL_Open("SELECT * FROM " + _Table.Times + " WHERE (_IsDeleted = 0) AND _IDArea = " + CStr(_Area.ID))
            If _OpenRecord >= 0 Then
                Dim _Rows As DataRow() = Database._TBL_DataRow(_OpenRecord)
                For _Index = 0 To _Rows.Length - 1
                    RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _Rows.Length))

                    Dim _Times As modStructure.S_Times = Nothing
                    _Init(_Times)
                    _Load(_Times, _Rows(_Index))
                    _Temp.Times.Add(_Times)

                    ' The builder produces a comma-separated ID list with no leading comma. For
                    ' example, slots 3, 8 and 11 give "3,8,11", which is used in the IN clause of
                    ' the validity query.
                    If _Index > 0 Then _IDTimes.Append(","c)
                    _IDTimes.Append(_Times.ID)
                Next
                Database._TBL_Close(_OpenRecord)
            End If

            _PercentageShare += 100

            _OpenRecord = Database._TBL_Open("SELECT * FROM " + _Table.TimesValidity + " WHERE (_IsDeleted = 0) AND (_IDTimes IN (" + _IDTimes.ToString() + "))")
            If _OpenRecord >= 0 Then
                Dim _Rows As DataRow() = Database._TBL_DataRow(_OpenRecord)
                If _Rows.Length > 0 Then
                    ' Capacity is set to the row count ahead of the adds, so the list does not
                    ' have to grow while loading.
                    _TimesValidity.Capacity = _Rows.Length
                End If
                For _Index = 0 To _Rows.Length - 1
                    RaiseEvent _evProgress(modEnum.EnumProgressMode.Import, _PercentageShare + _Percentage_Calculate(_Index + 1, _Rows.Length))

                    Dim _TimesValidityTN As modStructure.S_TimesValidity = Nothing
                    _Init(_TimesValidityTN)
                    _Load(_TimesValidityTN, _Rows(_Index))
                    _TimesValidity.Add(_TimesValidityTN)
                Next
                Database._TBL_Close(_OpenRecord)
            End If

            _PercentageShare += 100

            ' The validity rows are passed alongside the full _Temp.Times list, and
            ' _PercentageShare keeps accumulating by reference inside that call.
            CollectValidityMessages(_Param, _CodeChange, _DataNew, _Temp.Times, _TimesValidity, _PercentageShare)
        Finally
            Pools.StringBuilderPool.Return(_IDTimes)
            ListPool(Of modStructure.S_TimesValidity).Return(_TimesValidity)
        End Try
    End Sub
End Class
