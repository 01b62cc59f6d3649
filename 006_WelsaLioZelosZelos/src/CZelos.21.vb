' Holds part of CZelos: a scheduler routine that walks a contract's scheduled time rows and
' updates the ContractTime table for each one with one of two SQL statements, chosen by a running
' per-slot weight. It also holds a DBNull-aware string helper and the checks that guard an import.
' MettiOmaggioaScheduler opens two result sets and sizes the Value and PY arrays to the second
' one. It then passes the same arrays into ApplyPrimaryUpdate or ApplySecondaryUpdate for every
' row, and these call ComputeRowWeight. Value therefore carries over from row to row and is reset
' to 0.5 only when a new date starts. _Import validates the request per mode and calls RunImport
' only when no check failed.
Imports System.Text

Partial Public Class CZelos

#Region "SCHEDULER"
    ''' <summary>
    ''' Reads the scheduler rows of one contract and scheduler, then matches each row against a
    ''' second list of slots and runs one update per row. Both table handles are closed in Finally.
    ''' </summary>
    Public Sub MettiOmaggioaScheduler(ByVal IdScheduler As Integer, ByVal IdContratto As Long)

        Dim ListaIdFasciaOrarie As New List(Of modStructure.S_ContractTime)

        Dim dRow As DataRow
        Dim vDRow() As DataRow = New DataRow() {}
        Dim vDRow2() As DataRow = New DataRow() {}

        ' Value and PY hold one entry per slot of the second result set, not per scheduler row.
        Dim Value() As Double = New Double() {}
        Dim PY() As Double = New Double() {}
        Dim bIsPY As Boolean = False
        ' Nothing here is Date.MinValue, so the first qualifying row normally triggers the reset
        ' below.
        Dim maxData As Date = Nothing

        'anagrafica contratto
        Dim CSQL As New StringBuilder(StringTable.GetString(2006627193))

        CSQL.Append(StringTable.GetString(2006629508))
        CSQL.Append(String.Format(StringTable.GetString(2006629397), _Table.ContractTime))
        CSQL.Append(String.Format(StringTable.GetString(2006629376), _Table.ContractSchedulerDetail))
        CSQL.Append(String.Format(StringTable.GetString(2006629457), _Table.ContractScheduler))
        CSQL.Append(StringTable.GetString(2006629794))
        ' The contract and scheduler ids are concatenated as numbers into the filter, which is
        ' appended last.
        CSQL.Append(StringTable.GetString(2006629858) + CStr(IdContratto) + StringTable.GetString(2006629831) + CStr(IdScheduler))

        Dim NewMouse As Integer = -1
        Dim NewLista As Integer = -1


        ' A handle stays -1 until opened, and Finally closes only handles that were actually
        ' opened.
        NewMouse = _OpenTable(CSQL.ToString, String.Empty, String.Empty, True, String.Empty)
        Try

        vDRow = Database._TBL_DataRow(NewMouse)

        'lista da copiare
        If (vDRow.Length >= 1) Then


            Dim SqlClone As String = ""

            ' The second query is keyed on the contract id and column 10 of the first scheduler
            ' row only, so every row is matched against the same slot list.
            SqlClone = StringTable.GetString(2006629680) + CStr(IdContratto) + StringTable.GetString(2006630061) & vDRow(0)(10)

            NewLista = _OpenTable(SqlClone, String.Empty, String.Empty, True, String.Empty)
            vDRow2 = Database._TBL_DataRow(NewLista)

            Dim vDrowContract As List(Of modStructure.S_ContractSchedulerValid)


            vDrowContract = GetContractSchedulerValid(IdScheduler)

            If vDRow2.Length >= 1 Then
                ' If the slot list is empty, no row is processed and nothing is updated.
                ReDim Value(vDRow2.Length - 1)
                ReDim PY(vDRow2.Length - 1)
                Dim yy As Integer
                For yy = 0 To vDRow2.Length - 1
                    Value(yy) = 0.5
                Next

                Dim I As Integer
                For I = 0 To vDRow.Length - 1


                    dRow = vDRow(I)

                    ' The date is read late-bound through CallByName on the column's value, then
                    ' converted with CDate.
                    Dim TEST As Date = CDate(CallByName(dRow(StringTable.GetString(2006596373)), StringTable.GetString(2006630041), CallType.Get))

                    bIsPY = CInt(dRow(StringTable.GetString(2006603000))) = 0

                    ' Both ends of a validity period are inclusive, so a row dated exactly on
                    ' DateFrom or DateTo still matches.
                    Dim vListaContrattoSchedulerValid As List(Of modStructure.S_ContractSchedulerValid) = vDrowContract.Where(Function(x) x.DateFrom <= TEST AndAlso x.DateTo >= TEST).ToList()
                    ' Rows where this column is DBNull are skipped entirely.
                    If Not IsDBNull(dRow(StringTable.GetString(2006588664))) Then
                        ' Only when both columns are positive does the row take the secondary
                        ' update; zero or negative values go to the primary one.
                        If dRow(StringTable.GetString(2006588664)) > 0 And dRow(StringTable.GetString(2006588553)) > 0 Then
                            ' The weights restart at 0.5 once per new date, only for non-PY rows
                            ' inside a valid period. Rows of the same date keep accumulating.
                            If maxData <> TEST AndAlso Not bIsPY AndAlso vListaContrattoSchedulerValid.Count > 0 Then
                                maxData = TEST
                                For i99 = 0 To vDRow2.Length - 1
                                    Value(i99) = 0.5
                                Next
                            End If
                            ApplySecondaryUpdate(vDRow2, Value, PY, dRow, vListaContrattoSchedulerValid, bIsPY)

                        Else

                            If maxData <> TEST AndAlso Not bIsPY AndAlso vListaContrattoSchedulerValid.Count > 0 Then
                                maxData = TEST
                                For i98 = 0 To vDRow2.Length - 1
                                    Value(i98) = 0.5
                                Next
                            End If
                            ApplyPrimaryUpdate(vDRow2, Value, PY, dRow, vListaContrattoSchedulerValid, bIsPY)
                        End If

                    End If


                Next
            End If

        End If
        Finally
            ' Handles are released in reverse order of opening.
            If NewLista <> -1 Then _CloseTable(NewLista)
            If NewMouse <> -1 Then _CloseTable(NewMouse)
        End Try

    End Sub
    ''' <summary>
    ''' Sets PY(I) and sometimes Value(I) for slot I. The first matching validity period wins, and
    ''' outside a valid period or for PY rows the slot row's own columns are used.
    ''' </summary>
    Private Sub ComputeRowWeight(dRow As DataRow, Value() As Double, PY() As Double, vDrowContract As List(Of modStructure.S_ContractSchedulerValid), bIsPy As Boolean, I As Integer)

        '   PY= py normali 
        ' Value numero occorrenze dello stesso giorno
        ' dRow fasce dello scheduler
        If Not bIsPy AndAlso vDrowContract.Count > 0 AndAlso vDrowContract(0).Pay = 0 Then
            ' With Pay = 0, Value becomes Double.MaxValue, so the ">= 1" branch is always taken.
            ' Subtracting 1 from MaxValue leaves it unchanged in double precision.
            PY(I) = 1
            Value(I) = Double.MaxValue
        ElseIf Not bIsPy AndAlso vDrowContract.Count > 0 Then
            ' Example: Free = 1 and Pay = 3 give PY = 0.333. From 0.5, the matches go else
            ' (0.833), else (1.167), then first branch (0.167). After that the pattern repeats as
            ' three else branches per first branch.
            PY(I) = vDrowContract(0).Free / vDrowContract(0).Pay
        Else
            ' A column 6 value below 1 is handled like Pay = 0, which also avoids dividing by it.
            If dRow(6) < 1 Then
                PY(I) = 1
                Value(I) = Double.MaxValue
            Else

                ' In all other cases Value keeps its accumulated amount and only PY is refreshed.
                PY(I) = dRow(StringTable.GetString(2006602920)) / dRow(6)

            End If

        End If


    End Sub
    ''' <summary>
    ''' Finds the first slot whose columns 1, 2 and 0 equal the row's columns 5, 4 and 11. It runs
    ''' one of two statements on ContractTime for the row's key in column 0.
    ''' </summary>
    Private Sub ApplyPrimaryUpdate(dRowSqlClone() As DataRow, Value() As Double, PY() As Double, dRowFrequency As DataRow, vDrowContract As List(Of modStructure.S_ContractSchedulerValid), bIsPy As Boolean)

        '   PY= py normali 
        ' Value numero occorrenze dello stesso giorno
        ' dRow fasce dello scheduler


        Dim I As Integer
        For I = 0 To dRowSqlClone.Length - 1

            ' Weights are recomputed for each slot visited up to the match. Slots after the match
            ' are not touched on this row.
            ComputeRowWeight(dRowSqlClone(I), Value, PY, vDrowContract, bIsPy, I)

            'Condizione di inserimento fascia
            If dRowSqlClone(I)(1) = dRowFrequency(5) AndAlso dRowSqlClone(I)(2) = dRowFrequency(4) AndAlso dRowSqlClone(I)(0) = dRowFrequency(11) Then

                Dim cSql As String


                ' At 1 or more the weight is spent by one and the first statement runs; below 1 it
                ' grows by PY and the second statement runs.
                If Value(I) >= 1 Then
                    Value(I) -= 1

                    cSql = String.Format(StringTable.GetString(2006630029), _Table.ContractTime) & dRowFrequency(0)

                Else
                    Value(I) += PY(I)
                    ' The comma is swapped for a period so a culture-formatted decimal still reads
                    ' as a SQL number.
                    cSql = String.Format(StringTable.GetString(2006630100), _Table.ContractTime) & dRowSqlClone(I)(5).ToString.Replace(","c, "."c)

                    cSql = cSql & StringTable.GetString(2006629945) & dRowFrequency(0)

                End If
                Database._DB_CommandExecute(cSql)
                ' Only one slot is updated per scheduler row.
                Exit For

            End If
        Next
    End Sub

    ''' <summary>
    ''' Same weighting as ApplyPrimaryUpdate, but slots match on column 4 against the row's column
    ''' 9. The row key comes from a named column instead of column 0.
    ''' </summary>
    Private Sub ApplySecondaryUpdate(dRowSqlClone() As DataRow, Value() As Double, PY() As Double, dRowFrequency As DataRow, vDrowContract As List(Of modStructure.S_ContractSchedulerValid), bIsPy As Boolean)

        '   PY= py normali 
        ' Value numero occorrenze dello stesso giorno
        ' dRow fasce dello scheduler


        Dim I As Integer
        For I = 0 To dRowSqlClone.Length - 1


            ComputeRowWeight(dRowSqlClone(I), Value, PY, vDrowContract, bIsPy, I)


            'Condizione di inserimento fascia
            If dRowSqlClone(I)(1) = dRowFrequency(5) AndAlso dRowSqlClone(I)(2) = dRowFrequency(4) AndAlso dRowSqlClone(I)(4) = dRowFrequency(9) Then
                Dim cSql As String

                If Value(I) >= 1 Then
                    Value(I) -= 1


                    cSql = String.Format(StringTable.GetString(2006629913), _Table.ContractTime) & dRowFrequency(StringTable.GetString(2006590915))

                Else
                    Value(I) += PY(I)
                    cSql = String.Format(StringTable.GetString(2006630100), _Table.ContractTime) & dRowSqlClone(I)(5).ToString.Replace(","c, "."c)
                    cSql = cSql & StringTable.GetString(2006629985) & dRowFrequency(StringTable.GetString(2006590915))

                End If
                Database._DB_CommandExecute(cSql)
                Exit For

            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Shortcut that maps DBNull to an empty string.
    ''' </summary>
    Private Function ToStringOrEmpty(value As Object) As String

        Return ToStringOrEmpty(value, String.Empty)

    End Function

    ''' <summary>
    ''' DBNull returns defaultValue; any other value returns its ToString.
    ''' </summary>
    Private Function ToStringOrEmpty(value As Object, defaultValue As String) As String

        ToStringOrEmpty = String.Empty

        If value Is DBNull.Value Then

            ToStringOrEmpty = defaultValue

        Else

            ToStringOrEmpty = value.ToString

        End If

    End Function

    ''' <summary>
    ''' Returns False unless the mode is Cyraren or File and every check passes, in which case it
    ''' returns RunImport's result. vDate and vLog are handed on to RunImport.
    ''' </summary>
    Public Function _Import(oData As modStructure.S_Import, ByRef vDate As List(Of Date), ByRef vLog As List(Of String)) As Boolean

        _Import = False

        Dim bValid As Boolean = True

        Select Case oData.Mode

            Case modEnum.EnumImportMode.Cyraren, modEnum.EnumImportMode.File

                ' Each failed check adds its own message without stopping, so one call can report
                ' several problems. An IDCustomer of 0 passes this check.
                If oData.IDCustomer < 0 Then

                    bValid = False

                    vLog.Add(StringTable.GetString(2006630335))

                End If

                If String.IsNullOrEmpty(oData.IDArea) Then

                    bValid = False

                    vLog.Add(StringTable.GetString(2006630309))

                End If

                If oData.IDProduct <= 0 Then

                    bValid = False

                    vLog.Add(StringTable.GetString(2006630287))

                End If

                ' The message depends on bIsFolder, but the empty-path check is the same for a
                ' file or a folder.
                If oData.Mode = modEnum.EnumImportMode.File AndAlso String.IsNullOrEmpty(oData.FileOrFolder) Then

                    bValid = False

                    If oData.bIsFolder Then

                        vLog.Add(StringTable.GetString(2006630388))

                    Else

                        vLog.Add(StringTable.GetString(2006630364))

                    End If

                End If

                If oData.Mode = modEnum.EnumImportMode.Cyraren Then

                    ' These checks are chained with ElseIf, so only the first missing Cyraren
                    ' setting is reported per call.
                    If Not oData.CyrarenImport.HasValue Then

                        bValid = False
                        AddLog(vLog, My.Resources.strings.Import_Cyraren_MissingConfigurationException)

                    ElseIf String.IsNullOrWhiteSpace(oData.CyrarenImport.Value.ApiKey) Then

                        bValid = False
                        AddLog(vLog, My.Resources.strings.Import_Cyraren_ApiKeyNotSet)

                    ElseIf String.IsNullOrWhiteSpace(oData.Material.Folder) Then

                        bValid = False
                        AddLog(vLog, My.Resources.strings.Import_Cyraren_MaterialFolderNotSet)

                    End If

                End If

                ' Any failed check skips RunImport and leaves the result False.
                If bValid Then

                    Return RunImport(oData, vDate, vLog)

                End If

            ' Unknown modes log the mode value appended to the message and return False.
            Case Else

                vLog.Add(StringTable.GetString(2006630342) & oData.Mode)

        End Select

    End Function

End Class
