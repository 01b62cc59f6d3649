''' <summary>
''' The entries the program calls and the helpers the partial files call that no file declared.
''' Where a private routine already does the work, the entry hands over to it.
''' </summary>
Partial Public Class CZelos

#Region "Entries"

    ''' <summary>
    ''' Seeks the times of one scheduler detail (LoadSchedule). The detail comes back with its
    ''' Result, and vContractTime with the times found.
    ''' </summary>
    Public Function _TimeSeek(ByVal oTimeSeek As S_TimeSeek, ByRef oDetail As S_ContractSchedulerDetail, ByRef vContractTime As List(Of S_ContractTime)) As Boolean
        Dim oSchedule As New ContractSchedule
        Dim bResult As Boolean

        If vContractTime Is Nothing Then vContractTime = New List(Of S_ContractTime)
        oSchedule.SeekSettings = oTimeSeek
        oSchedule.Classification.ID = oDetail.IDScheduler
        ReDim oSchedule.SchedulerDetails(0)
        oSchedule.SchedulerDetails(0) = oDetail

        bResult = LoadSchedule(oSchedule, False, vContractTime)
        oDetail = oSchedule.SchedulerDetails(0)

        Return bResult
    End Function

    ''' <summary>
    ''' Adds one time of the template for each time ID in the detail's LstTime (separated by
    ''' spaces), in the detail's area: the fixed times a locked detail starts from.
    ''' </summary>
    Public Sub _TimeSeek_LoadContractTime_From_LstTime(ByRef oDetail As S_ContractSchedulerDetail, ByRef vContractTime As List(Of S_ContractTime), ByVal oTemplate As S_ContractTime)
        Dim oTime As S_ContractTime

        If vContractTime Is Nothing Then vContractTime = New List(Of S_ContractTime)
        If String.IsNullOrEmpty(oDetail.LstTime) Then Return

        For Each sTime As String In oDetail.LstTime.Split(" "c)
            If Val(sTime) > 0 Then
                oTime = oTemplate
                oTime.Time = CLng(Val(sTime))
                oTime.IDSchedulerDet = oDetail.ID
                oTime.IDArea = oDetail.IDArea
                vContractTime.Add(oTime)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs the bonus calculation for every scheduler of the contract.
    ''' </summary>
    Public Sub MettiOmaggioaContratto(ByVal IdContratto As Integer)
        Dim iTBL As Integer
        Dim vDRow() As DataRow

        iTBL = Database._TBL_Open("SELECT * FROM " & _Table.ContractScheduler)
        If iTBL < 0 Then Return
        vDRow = Database._TBL_DataRow(iTBL, "IDContract = " & CStr(IdContratto))
        Database._TBL_Close(iTBL)

        For Each dRow As DataRow In vDRow
            MettiOmaggioaScheduler(CInt(dRow("ID")), IdContratto)
        Next
    End Sub

    ''' <summary>
    ''' Exports the contracts of the channel's areas (ZelosExportAM) into the first folder of
    ''' vPathSubst, or the current folder when none is given.
    ''' </summary>
    Public Function _Export(ByVal oExport As S_Export) As Boolean
        Dim sFolder As String = IO.Directory.GetCurrentDirectory()
        Dim lAreas As New List(Of S_Area)
        Dim oArea As S_Area
        Dim iTBL As Integer

        If oExport.vPathSubst IsNot Nothing AndAlso oExport.vPathSubst.Length > 0 AndAlso Not String.IsNullOrEmpty(oExport.vPathSubst(0)) Then sFolder = oExport.vPathSubst(0)

        iTBL = Database._TBL_Open("SELECT * FROM " & _Table.Area)
        If iTBL >= 0 Then
            For Each dRow As DataRow In Database._TBL_DataRow(iTBL)
                oArea = Nothing
                _Init(oArea)
                _Load(oArea, dRow)
                If String.IsNullOrEmpty(oExport.idChannel) OrElse CStr(oArea.idChannel) = oExport.idChannel Then lAreas.Add(oArea)
            Next
            Database._TBL_Close(iTBL)
        End If

        Return ZelosExportAM(oExport, sFolder, lAreas, Global.WelsaLio.Zelos.ExportOrderingMode.ConsiderAreas)
    End Function

#End Region

#Region "Helpers"

    ''' <summary>
    ''' The scheduler's validity periods, with what each lets place paid and free.
    ''' </summary>
    Private Function GetContractSchedulerValid(ByVal IdScheduler As Integer) As List(Of modStructure.S_ContractSchedulerValid)
        Dim lValid As New List(Of modStructure.S_ContractSchedulerValid)
        Dim oValid As modStructure.S_ContractSchedulerValid
        Dim iTBL As Integer

        iTBL = Database._TBL_Open("SELECT * FROM " & _Table.ContractSchedulerValid)
        If iTBL >= 0 Then
            For Each dRow As DataRow In Database._TBL_DataRow(iTBL, "IDScheduler = " & CStr(IdScheduler))
                oValid = Nothing
                _Init(oValid)
                _Load(oValid, dRow)
                lValid.Add(oValid)
            Next
            Database._TBL_Close(iTBL)
        End If

        Return lValid
    End Function

    ''' <summary>
    ''' The index of the validity of the time that covers the date, -1 when none does.
    ''' </summary>
    Private Function _TimesValidityGetIndex(ByVal dDate As Date, ByVal IDTimes As Long, ByVal vValidity() As modStructure.S_TimesValidity) As Integer
        If vValidity Is Nothing Then Return -1
        Return Array.FindIndex(vValidity, Function(v) v.IDTimes = IDTimes AndAlso _TimesValidityIsOk(dDate, v))
    End Function

    Private Function _TimesValidityIsOk(ByVal dDate As Date, ByVal oValidity As modStructure.S_TimesValidity) As Boolean
        Return oValidity.DateFrom.Date <= dDate.Date AndAlso oValidity.DateTo.Date >= dDate.Date
    End Function

    ''' <summary>
    ''' A date read from the database as yyyy-MM-dd; anything that is not a date as its text.
    ''' </summary>
    Private Function ToDateString(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return String.Empty
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd")
        Return value.ToString
    End Function

    Private Function FormatDateValue(ByVal value As Object) As String
        Return ToDateString(value)
    End Function

    ''' <summary>
    ''' Puts the folder of the file's source in front of a file name that has none.
    ''' </summary>
    Private Sub _CreateCompleteFilename(ByRef sFile As String, ByVal lSource As Long, ByVal vSources As List(Of S_Source))
        If String.IsNullOrEmpty(sFile) OrElse vSources Is Nothing OrElse WindowsPath.IsPathRooted(sFile) Then Return
        Dim iIndex As Integer = vSources.FindIndex(Function(s) s.ID = lSource)
        If iIndex >= 0 AndAlso Not String.IsNullOrEmpty(vSources(iIndex).Path) Then sFile = IO.Path.Combine(vSources(iIndex).Path, sFile)
    End Sub

    Private Sub AddLog(ByVal vLog As List(Of String), ByVal sMessage As String)
        vLog.Add(sMessage)
    End Sub

    Private Sub AddLogMessage(ByVal vLog As List(Of String), ByVal sMessage As String)
        vLog.Add(sMessage)
    End Sub

    ''' <summary>
    ''' Accessor of the code's hidden texts; like StringTable, it decodes nothing.
    ''' </summary>
    Private Function _LangString(ByVal id As Integer) As String
        Return StringTable.GetString(id)
    End Function

    ''' <summary>
    ''' The table a structure is stored in: the _Table name of the structure's name without S_.
    ''' </summary>
    Private Function TableOf(ByVal oType As Type) As String
        Dim oField As System.Reflection.FieldInfo = GetType(modStructure.S_TableName).GetField(oType.Name.Substring(2))
        Return CStr(oField.GetValue(_Table))
    End Function

    ''' <summary>
    ''' Copies the structure's fields into the row's columns of the same name, the ID column aside.
    ''' </summary>
    Private Shared Sub CopyToRow(ByVal oItem As Object, ByVal dRow As DataRow)
        For Each oField As System.Reflection.FieldInfo In oItem.GetType.GetFields()
            If oField.Name <> "ID" AndAlso dRow.Table.Columns.Contains(oField.Name) Then
                dRow(oField.Name) = If(oField.GetValue(oItem), DBNull.Value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the changed rows of an open table back through its adapter.
    ''' </summary>
    Private Sub SaveTable(ByVal iTBL As Integer)
        Database._TBL_CommandBuilderOpen(iTBL, False)
        DirectCast(Database._TBL_Adapter(iTBL), System.Data.Common.DbDataAdapter).Update(Database._TBL_DataTable(iTBL))
    End Sub

    ''' <summary>
    ''' Adds a row with nothing but its new key and returns the key.
    ''' </summary>
    Private Function _DBInsertOnlyPrimaryKeyElement(ByVal sTable As String, Optional ByVal bUnused As Boolean = False) As Long
        Dim lID As Long = 0
        Database._DB_CommandExecute("INSERT INTO " & Database._DB_CharEnclose(sTable) & " () VALUES ()", lID)
        Return lID
    End Function

    ''' <summary>
    ''' Stores the structure's fields in its row, found by its ID.
    ''' </summary>
    Private Sub _Modify(Of T As Structure)(ByVal item As T)
        Dim oItem As Object = item
        Dim iTBL As Integer = Database._TBL_Open("SELECT * FROM " & Database._DB_CharEnclose(TableOf(GetType(T))))
        If iTBL < 0 Then Return
        Try
            Dim vDRow() As DataRow = Database._TBL_DataRow(iTBL, "ID = " & CStr(CLng(oItem.GetType.GetField("ID").GetValue(oItem))))
            If vDRow.Length > 0 Then
                CopyToRow(oItem, vDRow(0))
                SaveTable(iTBL)
            End If
        Finally
            Database._TBL_Close(iTBL)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a contract time as a new row.
    ''' </summary>
    Private Sub _Add(ByVal oTime As S_ContractTime, Optional ByVal bUnused As Boolean = False, Optional ByVal oUnused As Object = Nothing)
        Dim iTBL As Integer = Database._TBL_Open("SELECT * FROM " & Database._DB_CharEnclose(_Table.ContractTime) & " WHERE 1 = 0")
        If iTBL < 0 Then Return
        Try
            Dim oTable As DataTable = Database._TBL_DataTable(iTBL)
            Dim dRow As DataRow = oTable.NewRow
            CopyToRow(oTime, dRow)
            oTable.Rows.Add(dRow)
            SaveTable(iTBL)
        Finally
            Database._TBL_Close(iTBL)
        End Try
    End Sub

#End Region

End Class
