' Recalculates which material each contract time slot gets and saves the result, and matches
' in-memory contract time records to their stored IDs. The method that takes a scheduler ID loads
' the scheduler, its details, its materials, their validity rows and the contract times joined
' with their times. It passes them to the array-based overload and then writes back only the
' IDMaterial values that changed, inside one transaction. The array-based overload walks the times
' in area, date and time order, rebuilds the usable materials and segments at each new area or
' day, and picks a material for each slot by cyclic index. _TimeSeek_IDGet fills in IDs by
' equality against stored rows, and LoadTemplateChecks resolves template condition IDs for the
' scheduler details and loads their condition detail rows.
Imports WelsaLio.Db

Partial Public Class CZelos
    ''' <summary>
    ''' Copies database IDs onto the given contract time records. Stored rows for the IDSchedulerDet
    ''' and IDArea of the first element are loaded, and each input element gets the ID of the first
    ''' stored row that Equals it; elements with no match keep their ID. Nothing happens when the
    ''' array is empty or its first element has no positive IDSchedulerDet, and every element is
    ''' looked up under that first element's detail and area.
    ''' </summary>
    Public Sub _TimeSeek_IDGet(ByRef vContractTime() As S_ContractTime)
        Dim vTmp As String,
            vData() As DataRow = {},
            vTime() As S_ContractTime = {},
            iCol As Integer,
            iTBL As Integer, tmpDate1 As Date, tmpDate2 As Date,
            oContractTime As S_ContractTime

        If vContractTime.Length > 0 Then
            If vContractTime(0).IDSchedulerDet > 0 Then
                tmpDate1 = vContractTime(0).Date
                tmpDate2 = vContractTime(vContractTime.Length - 1).Date
                vTmp = "Select * From " & _Table.ContractTime
                vTmp = vTmp & " Where IDSchedulerDet = " & vContractTime(0).IDSchedulerDet & " And IDArea = " & vContractTime(0).IDArea
                vTmp = vTmp & " And Date >= " & Database._Conv_DateTimeToStr(tmpDate1) & " And Date <= " & Database._Conv_DateTimeToStr(tmpDate2)
                vTmp = vTmp & " Order By ID"
                ' Rows come back ordered by ID and Array.FindIndex returns the first hit, so when
                ' several stored rows equal one input, the lowest ID wins.
                iTBL = Database._TBL_Open("Select * From " & _Table.ContractTime &
                                     " Where IDSchedulerDet = " & vContractTime(0).IDSchedulerDet &
                                     " And IDArea = " & vContractTime(0).IDArea &
                                     " Order By ID")
                If iTBL >= 0 Then
                    vData = Database._TBL_DataRow(iTBL)

                    ' With no rows this becomes an empty array, the load loop does not run and the
                    ' matching step below is skipped.
                    ReDim vTime(vData.Length - 1)
                    For iCol = 0 To vData.Length - 1
                        _Init(vTime(iCol))
                        _Load(vTime(iCol), vData(iCol))
                    Next iCol
                    vData = Nothing
                    vData = {}

                    Database._TBL_Close(iTBL)
                End If

                If vTime.Length > 0 Then
                    For iCol = 0 To vContractTime.Length - 1
                        oContractTime = vContractTime(iCol)
                        Dim iPos = Array.FindIndex(vTime, Function(o) o.Equals(oContractTime))
                        If iPos >= 0 Then
                            vContractTime(iCol).ID = vTime(iPos).ID
                        End If
                    Next iCol
                End If
            End If
        End If

        vData = Nothing
        vTime = Nothing
        oContractTime = Nothing
        vTmp = Nothing
        tmpDate1 = Nothing
        tmpDate2 = Nothing
    End Sub

    ''' <summary>
    ''' Entry point by scheduler ID: loads everything the rotation needs, runs the array-based
    ''' overload over all contract times of the scheduler's details, and saves the changed
    ''' materials. dFirstDateRecalculate is passed through so that earlier days keep their stored
    ''' material, and messages for slots whose material could not be resolved are appended to
    ''' vError.
    ''' </summary>
    Public Sub _TimeSeek_MaterialRotation(ByVal IDScheduler As Int64, ByVal dFirstDateRecalculate As Date, ByRef vError As List(Of String))
        Dim vTmp As String,
            vData() As DataRow,
            vSchedulerDetail() As S_ContractSchedulerDetail = {},
            vMaterials() As S_Materials = {},
            vMaterialValid() As S_MaterialValid = {},
            oScheduler As S_ContractScheduler = Nothing,
            iCol As Integer,
            lstMat As New List(Of Int64),
            iTBL As Integer, vContractTime() As S_ContractTime = {},
            lstBulkTime As New List(Of S_ContractTime)

        vData = {}
        iTBL = Database._TBL_Open("Select * From " & _Table.ContractScheduler & " Where ID = " & IDScheduler)
        If iTBL >= 0 Then
            vData = Database._TBL_DataRow(iTBL)
            If vData.Length > 0 Then
                _Init(oScheduler)
                _Load(oScheduler, vData(0))
            End If
            vData = Nothing
            vData = {}
            Database._TBL_Close(iTBL)
        End If

        ' If no scheduler row was found, oScheduler keeps its initial Nothing value and no
        ' loading, rotation or update happens.
        If oScheduler.Equals(Nothing) = False Then

            iTBL = Database._TBL_Open("Select * From " & _Table.ContractSchedulerDetail & " Where IDScheduler = " & IDScheduler)
            If iTBL >= 0 Then
                vData = Database._TBL_DataRow(iTBL)
                ReDim vSchedulerDetail(vData.Length - 1)
                For iCol = 0 To vData.Length - 1
                    _Init(vSchedulerDetail(iCol))
                    _Load(vSchedulerDetail(iCol), vData(iCol))
                Next
                vData = Nothing
                vData = {}
                Database._TBL_Close(iTBL)
            End If

            ' Every material ID is collected in lstMat so that the validity rows for exactly these
            ' materials can be fetched with one IN query; when the scheduler has no materials that
            ' query is skipped and vMaterialValid stays empty.
            iTBL = Database._TBL_Open("Select * From " & _Table.Materials & " Where IDScheduler = " & IDScheduler & " Order By IDSchedulerDet")
            If iTBL >= 0 Then
                vData = Database._TBL_DataRow(iTBL)
                ReDim vMaterials(vData.Length - 1)
                For iCol = 0 To vData.Length - 1
                    _Init(vMaterials(iCol))
                    _Load(vMaterials(iCol), vData(iCol))
                    lstMat.Add(vMaterials(iCol).ID)
                Next
                vData = Nothing
                vData = {}
                Database._TBL_Close(iTBL)
            End If

            If lstMat.Count > 0 Then
                iTBL = Database._TBL_Open("Select * From " & _Table.MaterialValid & " Where IDMaterial IN (" & String.Join(",", lstMat) & ")")
                If iTBL >= 0 Then
                    vData = Database._TBL_DataRow(iTBL)
                    ReDim vMaterialValid(vData.Length - 1)
                    For iCol = 0 To vData.Length - 1
                        _Init(vMaterialValid(iCol))
                        _Load(vMaterialValid(iCol), vData(iCol))
                    Next

                    vData = Nothing
                    vData = {}
                    Database._TBL_Close(iTBL)
                End If
            End If

            ' lstMat is reused here to hold the scheduler detail IDs for the contract time query.
            lstMat.Clear()

            For iCol = 0 To vSchedulerDetail.Length - 1
                lstMat.Add(vSchedulerDetail(iCol).ID)
            Next
            vTmp = "Select * From " & _Table.ContractTime & " Inner Join " & _Table.Times & " On " & _Table.Times &
                   ".ID = " & _Table.ContractTime & ".IDTimes Where IDSchedulerDet IN (" & String.Join(",", lstMat) &
                   ") Order By IDArea, " & _Table.ContractTime & ".Date, " & _Table.Times & ".Time"

            ' This ordering is required because the rotation overload detects a new area or day
            ' only by comparing each row with the previous one, so rows of one area or date that
            ' were not adjacent would restart the group and slot counters.
            iTBL = Database._TBL_Open("Select * From " & _Table.ContractTime & " Inner Join " & _Table.Times & " On " & _Table.Times &
                                 ".ID = " & _Table.ContractTime & ".IDTimes Where IDSchedulerDet IN (" & String.Join(",", lstMat) &
                                 ") Order By IDArea, " & _Table.ContractTime & ".Date, " & _Table.Times & ".Time")
            If iTBL >= 0 Then

                vData = Database._TBL_DataRow(iTBL)
                ReDim vContractTime(vData.Length - 1)
                For iCol = 0 To vData.Length - 1
                    _Init(vContractTime(iCol))
                    _Load(vContractTime(iCol), vData(iCol))
                Next

                vData = Nothing
                vData = {}
                Database._TBL_Close(iTBL)
            End If

            ' Filled before the rotation call, lstBulkTime holds the materials as loaded. The
            ' update loop compares it with vContractTime by position, which lines up because the
            ' rotation only sets IDMaterial on the existing elements.
            lstBulkTime.AddRange(vContractTime)

            _TimeSeek_MaterialRotation(oScheduler,
                                       dFirstDateRecalculate,
                                       vSchedulerDetail,
                                       vMaterials,
                                       vMaterialValid,
                                       vContractTime,
                                       vError)

            ' The UPDATE statements run inside one transaction that is committed after the loop,
            ' and only rows whose IDMaterial differs from the loaded value are written.
            Database._DB_Transaction(EnumTransaction.Begin)

            'Update Data
            For iCol = 0 To vContractTime.Length - 1
                If vContractTime(iCol).IDMaterial <> lstBulkTime(iCol).IDMaterial Then
                    vTmp = "Update " & _Table.ContractTime & " Set IDMaterial = " & vContractTime(iCol).IDMaterial & " Where ID = " & vContractTime(iCol).ID
                    Database._DB_CommandExecute(vTmp)
                End If
            Next
            Database._DB_Transaction(EnumTransaction.Commit)

        End If

        vData = Nothing
        vMaterials = Nothing
        vMaterialValid = Nothing
        vSchedulerDetail = Nothing
        vContractTime = Nothing
        lstBulkTime.Clear()
        lstMat.Clear()
        lstMat = Nothing
        lstBulkTime = Nothing
        oScheduler = Nothing
    End Sub

    ''' <summary>
    ''' Assigns an IDMaterial to each contract time in place. The array must be in area, date, time
    ''' order: a change of IDArea restarts everything, a change of date moves to the next day, iCol
    ''' numbers the slots within a day from 0 and GroupBy counts days. Failures are reported as
    ''' messages in vError rather than thrown.
    ''' </summary>
    Public Sub _TimeSeek_MaterialRotation(ByVal oScheduler As S_ContractScheduler,
                                          ByVal dFirstDateRecalculate As Date,
                                          ByVal vSchedulerDet() As S_ContractSchedulerDetail,
                                          ByVal vMaterial() As S_Materials,
                                          ByVal vMaterialValid() As S_MaterialValid,
                                          ByRef vContractTime() As S_ContractTime,
                                          ByRef vError As List(Of String))

        Dim iRow As Integer, vError_Str As String

        '===== Material Rotation
        Dim tmpDateCheck As Date, tmpCount As Integer = -1,
            iCol As Integer, oMat() As S_Materials, oMatValid() As S_MaterialValid,
            vMatSegment As List(Of ContractRecord), vMatBorrow As List(Of S_Materials),
            vMat As List(Of ContractRecord),
            bIsMaterialsChanged_Real As Boolean, j As Integer

        ' FilterMaterials works on these copies rather than on the caller's arrays.
        ReDim oMat(vMaterial.Length - 1)
        ReDim oMatValid(vMaterialValid.Length - 1)
        vMatSegment = New List(Of ContractRecord)
        vMatBorrow = New List(Of S_Materials)
        vMat = Nothing

        If vMaterial.Length > 0 Then Array.Copy(vMaterial, oMat, vMaterial.Length)
        If vMaterialValid.Length > 0 Then Array.Copy(vMaterialValid, oMatValid, vMaterialValid.Length)

        ' Example: area 5 with three slots on one date and two on the next gives iCol 0, 1, 2 then
        ' 0, 1, and GroupBy 0 then 1, unless the segment list changes on the second date, which
        ' resets GroupBy to 0.
        Dim GroupBy As Integer = -1
        For iRow = 0 To vContractTime.Length - 1
            ' tmpCount starts at -1, so the first row always opens a new area group.
            If tmpCount <> vContractTime(iRow).IDArea Then
                tmpCount = vContractTime(iRow).IDArea
                tmpDateCheck = vContractTime(iRow).Date
                iCol = -1
                bIsMaterialsChanged_Real = True
                GroupBy = 0
            ElseIf tmpDateCheck <> vContractTime(iRow).Date Then
                tmpDateCheck = vContractTime(iRow).Date
                GroupBy = GroupBy + 1
                iCol = -1
                bIsMaterialsChanged_Real = True
            End If
            iCol = iCol + 1

            '= Change Material Rotation
            Dim bInterval As Boolean = True
            ' A default Date means no lower bound, and then every day is recalculated. Days before
            ' the bound are still counted in GroupBy above, so slots from the bound onward get the
            ' same rotation position they would get in a full run, while the earlier slots keep
            ' IDMaterial as loaded.
            If dFirstDateRecalculate.Equals(Nothing) = False Then
                If tmpDateCheck < dFirstDateRecalculate Then
                    bInterval = False
                End If
            End If
            If bInterval Then

                If bIsMaterialsChanged_Real Then
                    bIsMaterialsChanged_Real = False
                    ' Exceptions from filtering and segment building become messages in vError,
                    ' and processing goes on with whatever vMatBorrow and vMatSegment then hold.
                    Try
                        FilterMaterials(tmpDateCheck, vMatBorrow,
                                        tmpCount,
                                        oMat, oMatValid)
                    Catch ex As Exception
                        vError_Str = String.Format("Urutan material pada tanggal {0} area {1} materialnya kosong! Total Material {2}, total validasi material {3}! Harap periksa pada Master Material atau Kesepakatan Area", tmpDateCheck.ToString("yyyy-MM-dd"), tmpCount, vMaterial.Length, vMatBorrow.Count, vContractTime(iRow).IDSchedulerDet, oScheduler.MatRotation)
                        vError.Add(vError_Str)
                    End Try

                    Try
                        BuildDateSegments(tmpDateCheck, vMatBorrow, vMatSegment, oScheduler.MatRotation)
                    Catch ex As Exception
                        vError_Str = String.Format("Daftar material pada tanggal {0} area {1} kosong! Total Material {2}, total validasi material {3}! Harap periksa pada Master Material atau Kesepakatan Area", tmpDateCheck.ToString("yyyy-MM-dd"), tmpCount, vMaterial.Length, vMatBorrow.Count, vContractTime(iRow).IDSchedulerDet, oScheduler.MatRotation)
                        vError.Add(vError_Str)
                    End Try
                End If

                ' vMat remembers the segment list last in effect. It is first filled at the first
                ' processed row, so that row never counts as a change.
                If vMat Is Nothing Then
                    vMat = New List(Of ContractRecord)
                    vMat.AddRange(vMatSegment)
                End If

                '= check changes material
                Dim bChangeMaterial As Boolean = vMatSegment.Count <> vMat.Count
                If Not bChangeMaterial Then
                    For j = 0 To vMat.Count - 1
                        If vMat(j).Equals(vMatSegment(j)) = False Then
                            bChangeMaterial = True
                            Exit For
                        End If
                    Next
                End If

                If bChangeMaterial Then
                    GroupBy = 0
                    vMat.Clear()
                    vMat.AddRange(vMatSegment)
                End If

                ' A negative index means no material could be picked for this slot, so the slot
                ' gets IDMaterial 0 and a message naming its date, time and area.
                Dim x As Integer = ResolveCyclicIndex(vMatBorrow, vMatSegment, GroupBy, iCol)
                If x >= 0 Then
                    vContractTime(iRow).IDMaterial = vMatBorrow(x).ID
                Else
                    vContractTime(iRow).IDMaterial = 0
                    vError_Str = String.Format("Urutan material pada tanggal {0} jam {4} area {2} sangat singkat! Total Material {1}, total validasi material {3}! Harap periksa pada Master Material atau Kesepakatan Area", vContractTime(iRow).Date.ToString("yyyy-MM-dd"), vMaterial.Length, vContractTime(iRow).IDArea, vMatBorrow.Count, vContractTime(iRow).Time, vContractTime(iRow).IDSchedulerDet, oScheduler.MatRotation)
                    vError.Add(vError_Str)
                End If
            End If

        Next
        oMat = Nothing
        oMatValid = Nothing
        vMatBorrow.Clear()
        vMatSegment.Clear()
        vMatBorrow = Nothing
        vMatSegment = Nothing
        tmpDateCheck = Nothing
    End Sub


    ''' <summary>
    ''' Resolves the template condition of each scheduler detail in vProperties and loads the
    ''' matching condition detail rows into vSchedulerDet. Details get the Header condition when the
    ''' seek range is OptionalPeriod and the All condition when they still have no template; the
    ''' distinct template IDs then select the rows.
    ''' </summary>
    Private Sub LoadTemplateChecks(ByRef vSchedulerDet() As S_TimeSeek_Check, ByVal vProperties As ContractSchedule)
        Dim vTmp As String,
            vData() As DataRow = {},
            iCol As Integer,
            iTBL As Integer,
            lst As New List(Of Int64),
            oTmp As S_ContractSchedulerDetail = Nothing,
            Condition_All As Int64, Condition_Header As Int64

        ' The IDs of the conditions named All and Header stay 0 when no such row exists.
        vTmp = "Select * From " & _Table.TemplateCondition
        vTmp = vTmp & " Where Name = " & Database._DB_CharEnclose("All")
        iTBL = Database._TBL_Open(vTmp)
        If iTBL >= 0 Then
            vData = Database._TBL_DataRow(iTBL)
            If vData.Length > 0 Then
                Condition_All = vData(0).Item("ID")
                vData = Nothing
                vData = {}
            End If
            Database._TBL_Close(iTBL)
        End If
        vTmp = "Select * From " & _Table.TemplateCondition
        vTmp = vTmp & " Where Name = 'Header'"
        iTBL = Database._TBL_Open(vTmp)
        If iTBL >= 0 Then
            vData = Database._TBL_DataRow(iTBL)
            If vData.Length > 0 Then
                Condition_Header = vData(0).Item("ID")
                vData = Nothing
                vData = {}
            End If
            Database._TBL_Close(iTBL)
        End If

        lst.Clear()
        Dim j As Integer
        For j = 0 To vProperties.SchedulerDetails.Count - 1
            ' Example: with OptionalPeriod and no Header row, IDTemplate becomes 0 here and then
            ' falls back to the All condition below if that row exists. If neither exists, the
            ' detail keeps 0 and 0 is still added to lst.
            If vProperties.SeekSettings.SeekRange = EnumTimeSeekRange.OptionalPeriod Then
                vProperties.SchedulerDetails(j).IDTemplate = Condition_Header
            End If
            If vProperties.SchedulerDetails(j).IDTemplate = 0 AndAlso Condition_All > 0 Then
                oTmp = vProperties.SchedulerDetails(j)
                oTmp.IDTemplate = Condition_All
                vProperties.SchedulerDetails(j) = oTmp
            End If
            ' lst keeps each template ID once, in first-seen order, for the IN clause.
            If lst.IndexOf(vProperties.SchedulerDetails(j).IDTemplate) < 0 Then
                lst.Add(vProperties.SchedulerDetails(j).IDTemplate)
            End If
        Next
        If lst.Count > 0 Then
            vTmp = "Select * From " & _Table.TemplateConditionDetail
            ' The template IDs are matched against the IDScheduler column of the condition detail
            ' table.
            vTmp = vTmp & " Where IDScheduler IN (" & String.Join(",", lst) & ")"
            iTBL = Database._TBL_Open(vTmp)
            If iTBL >= 0 Then
                vData = Database._TBL_DataRow(iTBL)
                ' Each loaded row fills only the oData part of its element.
                ReDim vSchedulerDet(vData.Length - 1)
                For iCol = 0 To vData.Length - 1
                    _Init(vSchedulerDet(iCol).oData)
                    _Load(vSchedulerDet(iCol).oData, vData(iCol))
                Next
                vData = Nothing
                vData = {}
                Database._TBL_Close(iTBL)
            End If
        Else
            ' With no scheduler details the result is an empty array.
            ReDim vSchedulerDet(-1)
        End If

        lst.Clear()
        lst = Nothing
        vTmp = Nothing
        oTmp = Nothing
    End Sub


End Class
