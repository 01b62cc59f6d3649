' Loads a contract schedule and its related records from database tables, then searches for time
' slots for it and can save the resulting contract times. LoadSchedule fills the schedule's
' classification, validity rows, optional details, customer, materials and material validity. It
' then passes the caller's contract-time list to SeekTimes as an array and rebuilds the list from
' whatever array comes back. SeekTimes gathers the product, allowed time ranges, template checks
' and candidate times with their details and validity, then hands building to TryBuildSchedule and
' saving to SaveContractTimes. Every table read uses the same handle-based sequence:
' Database._TBL_Open, _TBL_DataRow, then _TBL_Close.
Partial Public Class CZelos

#Region "Sub"
    ''' <summary>
    ''' Fills oSchedule in place and returns SeekTimes's result. Details are read only when
    ''' bLoadDetail is True; otherwise SchedulerDetails keeps whatever it already held, and
    ''' SeekTimes searches only when that array has entries.
    ''' </summary>
    Private Function LoadSchedule(ByRef oSchedule As ContractSchedule, ByVal bLoadDetail As Boolean, ByRef vContractTime As List(Of S_ContractTime)) As Boolean
        Dim vDataRow() As DataRow
        Dim idLog As Integer
        Dim sGroupWhere As String
        Dim iLoop As Integer
        Dim dContractTime() As S_ContractTime
        Dim oMaterial As S_Materials
        Dim oMaterialValid As S_MaterialValid

        oMaterial = New S_Materials
        oMaterialValid = New S_MaterialValid
        dContractTime = New S_ContractTime() {}
        vDataRow = New DataRow() {}

        ' Only the first returned row is used; with no row, Classification keeps its current
        ' values. The later queries use Classification.ID and IDContract as they stand after this
        ' load.
        idLog = Database._TBL_Open("" & _Table.ContractScheduler & "" & oSchedule.Classification.ID)
        vDataRow = Database._TBL_DataRow(idLog)
        If vDataRow.Length > 0 Then
            Call _Load(oSchedule.Classification, vDataRow(0))
        End If
        vDataRow = New DataRow() {}
        Call Database._TBL_Close(idLog)

        idLog = Database._TBL_Open("" & _Table.ContractSchedulerValid & "" & oSchedule.Classification.ID & "")
        vDataRow = Database._TBL_DataRow(idLog)
        ' ReDim to Length - 1 gives an empty array, not Nothing, when no rows come back, so later
        ' Count checks see 0.
        ReDim oSchedule.SchedulerValids(vDataRow.Length - 1)
        For iLoop = 0 To vDataRow.Length - 1 Step 1
            Call _Load(oSchedule.SchedulerValids(iLoop), vDataRow(iLoop))
        Next
        vDataRow = New DataRow() {}
        Call Database._TBL_Close(idLog)

        If bLoadDetail Then
            idLog = Database._TBL_Open("" & _Table.ContractSchedulerDetail & "" & oSchedule.Classification.ID)
            vDataRow = Database._TBL_DataRow(idLog)
            ReDim oSchedule.SchedulerDetails(vDataRow.Length - 1)
            For iLoop = 0 To vDataRow.Length - 1 Step 1
                ' Each detail element goes through _Init before _Load fills it from its row.
                Call _Init(oSchedule.SchedulerDetails(iLoop))
                Call _Load(oSchedule.SchedulerDetails(iLoop), vDataRow(iLoop))
            Next
            vDataRow = New DataRow() {}
            Call Database._TBL_Close(idLog)
        End If

        ' The contract is looked up by Classification.IDContract, which comes from the
        ' classification row loaded above, so this step must come after that one.
        idLog = Database._TBL_Open("" & _Table.Contract & "" & oSchedule.Classification.IDContract)
        vDataRow = Database._TBL_DataRow(idLog)
        If vDataRow.Length > 0 Then
            Call _Load(oSchedule.CustomerInfo, vDataRow(0))
        End If
        vDataRow = New DataRow() {}
        Call Database._TBL_Close(idLog)

        idLog = Database._TBL_Open("" & _Table.Materials & "" & oSchedule.Classification.ID & "")
        vDataRow = Database._TBL_DataRow(idLog)
        ReDim oSchedule.Materials(vDataRow.Length - 1)
        For iLoop = 0 To vDataRow.Length - 1 Step 1
            ' One variable serves every row. It is reset with _Init each time before being loaded
            ' and stored at the same index.
            Call _Init(oMaterial)
            Call _Load(oMaterial, vDataRow(iLoop))
            oSchedule.Materials(iLoop) = oMaterial
        Next
        vDataRow = New DataRow() {}
        Call Database._TBL_Close(idLog)

        ' Without materials the ID list would be empty, so the validity query is skipped and
        ' MaterialValidity keeps its previous value.
        If oSchedule.Materials.Count > 0 Then
            sGroupWhere = String.Empty
            For iLoop = 0 To oSchedule.Materials.Count - 1 Step 1
                ' A comma goes only between IDs, so materials with IDs 4, 7 and 9 give "4,7,9" for
                ' the IN list.
                If iLoop > 0 Then sGroupWhere &= ","
                sGroupWhere &= oSchedule.Materials(iLoop).ID
            Next

            idLog = Database._TBL_Open("" & _Table.MaterialValid & "" & sGroupWhere & ")")
            vDataRow = Database._TBL_DataRow(idLog)
            ReDim oSchedule.MaterialValidity(vDataRow.Length - 1)
            For iLoop = 0 To vDataRow.Length - 1 Step 1
                Call _Init(oMaterialValid)
                Call _Load(oMaterialValid, vDataRow(iLoop))
                oSchedule.MaterialValidity(iLoop) = oMaterialValid
            Next
            vDataRow = New DataRow() {}
            Call Database._TBL_Close(idLog)
        End If

        ' SeekTimes takes the array ByRef, so the list is converted, passed, then cleared and
        ' refilled from the array SeekTimes leaves. When SeekTimes fails with an exception it puts
        ' back the original array, so the list ends up with its original contents.
        dContractTime = vContractTime.ToArray
        Dim bResult As Boolean = SeekTimes(oSchedule, dContractTime)
        vContractTime.Clear()
        If dContractTime.Length > 0 Then
            vContractTime.AddRange(dContractTime)
        End If
        ' The result is captured before the local cleanup below.
        LoadSchedule = bResult

        vDataRow = Nothing
        dContractTime = Nothing
        sGroupWhere = Nothing
        oMaterial = New S_Materials
        oMaterialValid = New S_MaterialValid
    End Function

    ''' <summary>
    ''' Returns True only when the DATE_TIME search succeeds and, if bSaveDB is set, the save also
    ''' succeeds. dContractTime is replaced by the built times only on that path; otherwise it is
    ''' left as passed or restored.
    ''' </summary>
    Private Function SeekTimes(ByRef oSchedule As ContractSchedule, ByRef dContractTime() As S_ContractTime) As Boolean
        Dim idLog As Integer
        Dim vDataRow() As DataRow
        Dim iLoop As Integer
        Dim iLoop2 As Integer
        Dim vTimeSeek_Check() As S_TimeSeek_Check
        Dim iLoop3 As Integer
        Dim vTimesDetail() As S_TimesDetail
        Dim sGroupWhere As String
        Dim sWhere As String
        Dim vTimesValidity() As S_TimesValidity
        Dim vTime() As String
        Dim oProduct As S_Products
        Dim vTimes As List(Of S_Times)
        Dim oTimes As S_Times
        Dim bAdd As Boolean
        Dim vTimesRange As List(Of Integer)
        Dim vTimesTotal As List(Of Integer)
        Dim vIDTimes As List(Of Long)
        Dim vContractTimeAll As List(Of S_ContractTime)
        ' Keeps the caller's array so the Catch block can hand it back unchanged.
        Dim dContractTimeIn() As S_ContractTime = dContractTime

        SeekTimes = False

        oTimes = New S_Times
        oProduct = New S_Products
        idLog = -1
        vTimes = New List(Of S_Times)
        vTimesDetail = New S_TimesDetail() {}
        vTimesValidity = New S_TimesValidity() {}
        vTimesRange = New List(Of Integer)
        vTimesTotal = New List(Of Integer)
        vIDTimes = New List(Of Long)

        vTime = New String() {}
        ReDim vDataRow(-1)
        ReDim vTimeSeek_Check(-1)

        Dim oLog As New List(Of TimeEntry)
        vContractTimeAll = New List(Of S_ContractTime)

        ' Any exception ends the search: it is kept as the last error, the caller's times are
        ' restored and the function returns False.
        Try
            ' A schedule without details skips all loading and searching, so the function returns
            ' False and leaves dContractTime untouched.
            If oSchedule.SchedulerDetails.Count > 0 Then
                If oSchedule.Classification.IDProduct > 0 Then
                    idLog = Database._TBL_Open("" & _Table.Products & "" & oSchedule.Classification.IDProduct)
                    If idLog >= 0 Then
                        vDataRow = Database._TBL_DataRow(idLog)
                        If vDataRow.Length > 0 Then
                            Call _Init(oProduct)
                            Call _Load(oProduct, vDataRow(0))
                        End If
                        vDataRow = New DataRow() {}
                        Call Database._TBL_Close(idLog)
                    End If
                End If

                If Not String.IsNullOrEmpty(oSchedule.Classification.TimeRange) Then
                    ' TimeRange is read as start-end pairs split on "-"; for example "a-b-c-d"
                    ' gives ranges (a,b) and (c,d). Each value is scaled by 100000 and converted
                    ' with _ToMillisecond. Starts go to vTimesRange and ends to vTimesTotal at the
                    ' same index. An odd number of parts makes vTime(iLoop + 1) throw, which the
                    ' Catch turns into a False result.
                    vTime = oSchedule.Classification.TimeRange.Trim.Split("-", StringSplitOptions.None)
                    For iLoop = 0 To vTime.Length - 1 Step 2
                        iLoop2 = Val(vTime(iLoop)) * 100000
                        iLoop2 = _Time._ToMillisecond(_Time.EnumTimeObjectType.MILI, iLoop2)
                        vTimesRange.Add(iLoop2)

                        iLoop2 = Val(vTime(iLoop + 1)) * 100000
                        iLoop2 = _Time._ToMillisecond(_Time.EnumTimeObjectType.MILI, iLoop2)
                        vTimesTotal.Add(iLoop2)
                    Next
                    vTime = New String() {}
                End If

                ' Fills vTimeSeek_Check ByRef from the schedule. Disabled entries are removed
                ' further down.
                Call LoadTemplateChecks(vTimeSeek_Check, oSchedule)

                ' The area IDs of all details are comma-joined to limit the Times query to those
                ' areas.
                sGroupWhere = String.Empty
                For iLoop = 0 To oSchedule.SchedulerDetails.Count - 1 Step 1
                    If sGroupWhere.Length > 0 Then sGroupWhere += ","
                    sGroupWhere &= oSchedule.SchedulerDetails(iLoop).IDArea
                Next

                sWhere = "" & _Table.Times
                sWhere = sWhere & "" & sGroupWhere & ")"
                ' The product filter is added only when the product loaded above has a positive
                ' idAdvType.
                If oProduct.idAdvType > 0 Then sWhere = sWhere & "" & _Table.TimesDetail & "" & oProduct.idAdvType & ")"
                sWhere += ""

                idLog = Database._TBL_Open(sWhere)

                If idLog >= 0 Then
                    vDataRow = Database._TBL_DataRow(idLog)

                    For iLoop = 0 To vDataRow.Length - 1 Step 1
                        Call _Init(oTimes)
                        Call _Load(oTimes, vDataRow(iLoop))

                        ' When ranges exist, a time is kept only if Val(oTimes.Times) lies within
                        ' one start..end pair, both ends inclusive; the first match ends the scan.
                        ' With no ranges every row is kept.
                        If vTimesRange.Count > 0 Then
                            bAdd = False
                            For iLoop2 = 0 To vTimesRange.Count - 1 Step 1
                                iLoop3 = Val(oTimes.Times)
                                If (iLoop3 >= vTimesRange.Item(iLoop2)) AndAlso (iLoop3 <= vTimesTotal.Item(iLoop2)) Then
                                    bAdd = True
                                    Exit For
                                End If
                            Next
                        Else
                            bAdd = True
                        End If

                        If bAdd Then
                            vTimes.Add(oTimes)
                            ' vTimes can hold several rows sharing an ID, but vIDTimes keeps each
                            ' ID once for the IN lists below.
                            If vIDTimes.IndexOf(oTimes.ID) < 0 Then vIDTimes.Add(oTimes.ID)
                        End If
                    Next
                    vDataRow = New DataRow() {}
                    Call Database._TBL_Close(idLog)
                End If

                ' Details and validity are queried only when at least one time survived the
                ' filter; otherwise both stay empty and the build step below is skipped.
                If vTimes.Count > 0 Then
                    '=> Lấy vTimesDetail
                    ReDim vTimesDetail(-1)
                    idLog = Database._TBL_Open("" & _Table.TimesDetail & "" & String.Join(",", vIDTimes) & ")")
                    If idLog >= 0 Then
                        vDataRow = Database._TBL_DataRow(idLog)
                        ReDim vTimesDetail(vDataRow.Length - 1)
                        For iLoop = 0 To vDataRow.Length - 1 Step 1
                            Call _Init(vTimesDetail(iLoop))
                            Call _Load(vTimesDetail(iLoop), vDataRow(iLoop))
                        Next
                        vDataRow = New DataRow() {}
                        Call Database._TBL_Close(idLog)
                    End If

                    ReDim vTimesValidity(-1)
                    idLog = Database._TBL_Open("" & _Table.TimesValidity & "" & String.Join(",", vIDTimes) & ")")
                    If idLog >= 0 Then
                        vDataRow = Database._TBL_DataRow(idLog)
                        ReDim vTimesValidity(vDataRow.Length - 1)
                        For iLoop = 0 To vDataRow.Length - 1 Step 1
                            Call _Init(vTimesValidity(iLoop))
                            Call _Load(vTimesValidity(iLoop), vDataRow(iLoop))
                        Next
                        vDataRow = New DataRow() {}
                        Call Database._TBL_Close(idLog)
                    End If
                End If

                ' Removes disabled checks in place by shifting later entries left and shrinking
                ' the array by one. iLoop is stepped back so the shifted entry is examined next.
                ' With [A on, B off, C on], B is dropped at index 1, C moves to index 1, and the
                ' next pass checks C there.
                iLoop = -1
                Do
                    iLoop += 1
                    If iLoop >= vTimeSeek_Check.Length Then Exit Do
                    If vTimeSeek_Check(iLoop).oData.bEnable = False Then
                        For iLoop2 = iLoop + 1 To vTimeSeek_Check.Length - 1
                            vTimeSeek_Check(iLoop2 - 1) = vTimeSeek_Check(iLoop2)
                        Next
                        ReDim Preserve vTimeSeek_Check(vTimeSeek_Check.Length - 2)
                        iLoop -= 1
                    End If
                Loop
            End If

            ' Building needs details, surviving times and their detail rows. An empty detail query
            ' stops it even when times were found.
            If oSchedule.SchedulerDetails.Count > 0 AndAlso vTimes.Count > 0 AndAlso
                vTimesDetail.Length > 0 Then
                ' Checks of type MAX start with their configured Max as the working Value.
                For iLoop = 0 To vTimeSeek_Check.Length - 1 Step 1
                    Select Case vTimeSeek_Check(iLoop).oData.Type
                        Case EnumTypeTemplateCondition.MAX
                            vTimeSeek_Check(iLoop).Value = vTimeSeek_Check(iLoop).oData.Max
                    End Select
                Next

                ' For product unit 1 with a positive Val, any material whose Duration is 0 takes
                ' that Val. Unit 2 and other units change nothing.
                Select Case oProduct.idU
                    Case 1
                        If oProduct.Val > 0 Then
                            For iLoop = 0 To oSchedule.Materials.Count - 1 Step 1
                                If oSchedule.Materials(iLoop).Duration = 0 Then oSchedule.Materials(iLoop).Duration = oProduct.Val
                            Next
                        End If
                    Case 2
                End Select

                ' Only DATE_TIME mode builds anything. Any other mode leaves the result False and
                ' dContractTime as passed.
                Select Case oSchedule.SeekSettings.Mode
                    Case EnumTimeSeekMode.DATE_TIME

                        If dContractTime.Length > 0 Then
                            ' The incoming times are moved into the list that TryBuildSchedule
                            ' works on, and the array is emptied. If the builder leaves the list
                            ' empty, the caller gets an empty array back.
                            vContractTimeAll.AddRange(dContractTime)
                        End If
                        ReDim dContractTime(-1)
                        SeekTimes = TryBuildSchedule(oSchedule, oProduct, vTimeSeek_Check, vTimes, vTimesValidity, vTimesDetail, vContractTimeAll, oLog)

                        If vContractTimeAll.Count > 0 Then dContractTime = vContractTimeAll.ToArray

                        ' Saving runs only after a successful build and only when bSaveDB is set,
                        ' and its result becomes the return value.
                        If SeekTimes AndAlso oSchedule.SeekSettings.bSaveDB Then
                            SeekTimes = SaveContractTimes(oSchedule, vTimeSeek_Check, oLog, dContractTime, oProduct)
                        End If
                End Select
            End If
        Catch ex As Exception
            ' The exception is stored as the last error, and the caller's original array is put
            ' back so a failed search leaves no partial times.
            dContractTime = dContractTimeIn
            SeekTimes = False
            WelsaLio._Error.modError._Exception = ex
        End Try

        vTime = Nothing
        vDataRow = Nothing
        vTimeSeek_Check = Nothing
        vTimesDetail = Nothing
        vTimesValidity = Nothing

        ' Runs after both the normal path and the Catch path, so the working lists are always
        ' emptied and released.
        vContractTimeAll.Clear()
        vTimesRange.Clear()
        vTimesTotal.Clear()
        vTimes.Clear()
        vIDTimes.Clear()
        oLog.Clear()

        vContractTimeAll = Nothing
        oLog = Nothing
        vTimesRange = Nothing
        vTimesTotal = Nothing
        vTimesDetail = Nothing
        vIDTimes = Nothing
        vTimes = Nothing

        sGroupWhere = Nothing

        oTimes = New S_Times
        oProduct = New S_Products
        sWhere = Nothing
    End Function
#End Region

#Region "Function"
    ''' <summary>
    ''' Builds a minimal schedule from just the ID, the recalculation date and the given details,
    ''' loads its checks, and passes it to _ZeusLoadContractTimeMaster3 with False and no log.
    ''' </summary>
    Public Function _TimeSeek_Sort(ByVal SchedulerID As Long, ByVal dFirstDateRecalculate As Date, ByVal vSchedulerDetail As List(Of S_ContractSchedulerDetail), ByRef vContractTime() As S_ContractTime) As Boolean
        Dim oStruct As New ContractSchedule
        Dim vTimeSeek_Check() As S_TimeSeek_Check = New S_TimeSeek_Check() {}
        Dim iLoop2 As Integer

        oStruct.SeekSettings.dFirstDateRecalculate = dFirstDateRecalculate
        oStruct.Classification.ID = SchedulerID
        ' Details are copied by index into a new array of the same length, so an empty list gives
        ' a schedule with no details.
        ReDim oStruct.SchedulerDetails(vSchedulerDetail.Count - 1)
        For iLoop2 = 0 To vSchedulerDetail.Count - 1
            oStruct.SchedulerDetails(iLoop2) = vSchedulerDetail.Item(iLoop2)
        Next

        Call LoadTemplateChecks(vTimeSeek_Check, oStruct)

        _TimeSeek_Sort = _ZeusLoadContractTimeMaster3(False, oStruct, vTimeSeek_Check, Nothing, vContractTime)


        oStruct.SchedulerDetails = Nothing
        vTimeSeek_Check = Nothing
        vTimeSeek_Check = Nothing

        oStruct = New ContractSchedule
    End Function
    ''' <summary>
    ''' Wraps one detail in a new schedule keyed by that detail's IDScheduler and loads its checks.
    ''' It then saves vContractTime through SaveContractTimes with no log and a default S_Products,
    ''' returning the save result.
    ''' </summary>
    Public Function _TimeSeek_Save(ByVal oSchedulerDetail As S_ContractSchedulerDetail, ByVal dFirstDateRecalculate As Date, ByRef vContractTime() As S_ContractTime) As Boolean
        Dim oStruct As New ContractSchedule
        Dim vTimeSeek_Check() As S_TimeSeek_Check = New S_TimeSeek_Check() {}
        oStruct.Classification.ID = oSchedulerDetail.IDScheduler
        oStruct.SeekSettings.dFirstDateRecalculate = dFirstDateRecalculate
        ReDim oStruct.SchedulerDetails(0)
        oStruct.SchedulerDetails(0) = oSchedulerDetail
        Call LoadTemplateChecks(vTimeSeek_Check, oStruct)
        _TimeSeek_Save = SaveContractTimes(oStruct, vTimeSeek_Check, Nothing, vContractTime, New S_Products)
        oStruct.SchedulerDetails = Nothing
        vTimeSeek_Check = Nothing
    End Function
#End Region
End Class
