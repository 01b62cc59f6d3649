' Nested helper types for a scheduler: plain holders for export groups, per-area lookup lists,
' per-date slot arrays, name pairs and import items, plus three comparers that set sort orders.
' ExportRecordComparer orders export groups by date, code, descending priority and then sequence.
' ResultDetailComparer orders result details by date and then IDTime. ConditionComparer must be
' built from an array of template checks before sorting, because the enabled checks fix which
' counters it compares and in what order. Release empties and drops that condition list, so it
' belongs after the sort is done.
Imports System.Data.Common
Imports __Db = WelsaLio.Db
Imports WelsaLio.Db.Drivers
Partial Public Class CZelos

#Region "Scheduler"


    ''' <summary>
    ''' Groups export items under one date, code, priority and sequence. Code starts as an empty
    ''' string rather than Nothing.
    ''' </summary>
    Friend Class ExportGroup
        Public Date3 As Date
        Public Code As String = String.Empty
        Public Priority2 As Long
        Public Sequence As Long
        Public Items As New List(Of CZelos.CExportItem)
    End Class

    Private Class ExportRecordComparer
        Implements IComparer(Of ExportGroup)

        ''' <summary>
        ''' Keys in order are date, then code by culture-sensitive String.Compare, then priority,
        ''' then sequence. For equal date and code, Priority2 5 against 3 gives -1, so the higher
        ''' priority sorts first.
        ''' </summary>
        Public Function Compare(ByVal x As ExportGroup, ByVal y As ExportGroup) As Integer Implements IComparer(Of ExportGroup).Compare
            Dim iRet As Integer = x.Date3.CompareTo(y.Date3)
            If iRet = 0 Then
                iRet = String.Compare(x.Code, y.Code)
                If iRet = 0 Then
                    ' Priority is compared in reverse on purpose, unlike the ascending date, code
                    ' and sequence keys.
                    If x.Priority2 < y.Priority2 Then
                        iRet = 1
                    ElseIf x.Priority2 > y.Priority2 Then
                        iRet = -1
                    End If
                    If iRet = 0 Then
                        iRet = x.Sequence.CompareTo(y.Sequence)
                    End If
                End If
            End If
            Return iRet
        End Function

    End Class

    Private Class ResultDetailComparer
        Implements IComparer

        ''' <summary>
        ''' Uses the non-generic IComparer so it works with object-based sorts. If either cast
        ''' throws, the exception is swallowed and 0 is returned, so the pair counts as equal.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim iRet As Integer

            Try
                Dim sx As modStructure.S_ResultDetail = CType(x, modStructure.S_ResultDetail)
                Dim sy As modStructure.S_ResultDetail = CType(y, modStructure.S_ResultDetail)

                iRet = Date.Compare(sx.dDate, sy.dDate)
                If iRet = 0 Then
                    ' Breaks date ties by ascending IDTime. For example, IDTime 3 against 7 gives
                    ' -1.
                    If sx.IDTime < sy.IDTime Then
                        iRet = -1
                    ElseIf sx.IDTime > sy.IDTime Then
                        iRet = 1
                    End If
                End If
            Catch

            End Try

            Return iRet
        End Function
    End Class

    Private Class ConditionComparer
        Implements IComparer

        Private Conditions As List(Of modEnum.EnumTypeTemplateCondition)

        ''' <summary>
        ''' Keeps only enabled checks whose type is one of the seven counter conditions, in array
        ''' order, and that order becomes the comparison priority. Duplicates are kept. For example,
        ''' [Category disabled, Number_Left, Customer] gives [Number_Left, Customer].
        ''' </summary>
        Public Sub New(ByVal checks As modStructure.S_TimeSeek_Check())
            Conditions = New List(Of modEnum.EnumTypeTemplateCondition)

            For iLoop As Integer = 0 To checks.Length - 1
                If checks(iLoop).oData.bEnable Then
                    Select Case checks(iLoop).oData.Type
                        Case modEnum.EnumTypeTemplateCondition.Customer, modEnum.EnumTypeTemplateCondition.Category, modEnum.EnumTypeTemplateCondition.Subcategory
                            Conditions.Add(checks(iLoop).oData.Type)

                        Case modEnum.EnumTypeTemplateCondition.Length_Left, modEnum.EnumTypeTemplateCondition.Length_Used, modEnum.EnumTypeTemplateCondition.Number_Left, modEnum.EnumTypeTemplateCondition.Number_Used
                            Conditions.Add(checks(iLoop).oData.Type)

                        Case Else
                            ' Do Nothing
                    End Select
                End If
            Next

            ' With no usable check, entries are still ordered by ascending LengthUsed.
            If Conditions.Count = 0 Then Conditions.Add(modEnum.EnumTypeTemplateCondition.Length_Used)
        End Sub

        ''' <summary>
        ''' Once this runs, Conditions is Nothing. Compare then throws inside its Try and returns 0
        ''' for every pair.
        ''' </summary>
        Public Sub Release()
            Try
                If Conditions IsNot Nothing Then Conditions.Clear()
            Catch

            End Try
            Conditions = Nothing
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim iRet As Integer

            Try
                Dim sx As CZelos.ContractEntry = CType(x, CZelos.ContractEntry)
                Dim sy As CZelos.ContractEntry = CType(y, CZelos.ContractEntry)

                iRet = 0
                ' Conditions are tried in list order. A later one is only reached while all
                ' earlier ones tie.
                For iLoop As Integer = 0 To Conditions.Count - 1
                    Select Case Conditions(iLoop)
                        Case modEnum.EnumTypeTemplateCondition.Customer
                            ' Customer, Category and Subcategory counts sort ascending, so entries
                            ' with fewer assignments come first.
                            iRet = sx.Item.CustomerCount.CompareTo(sy.Item.CustomerCount)

                        Case modEnum.EnumTypeTemplateCondition.Category
                            iRet = sx.Item.CategoryCount.CompareTo(sy.Item.CategoryCount)

                        Case modEnum.EnumTypeTemplateCondition.Subcategory
                            iRet = sx.Item.SubcategoryCount.CompareTo(sy.Item.SubcategoryCount)

                        ' More remaining length sorts first. With LengthMax 60 and used 20, x has
                        ' 40 left. With 60 and 50, y has 10 left. So the result is -1 and x goes
                        ' first.
                        Case modEnum.EnumTypeTemplateCondition.Length_Left
                            If (sx.Detail.LengthMax - sx.Item.LengthUsed) < (sy.Detail.LengthMax - sy.Item.LengthUsed) Then
                                iRet = 1
                            ElseIf (sx.Detail.LengthMax - sx.Item.LengthUsed) > (sy.Detail.LengthMax - sy.Item.LengthUsed) Then
                                iRet = -1
                            End If

                        Case modEnum.EnumTypeTemplateCondition.Length_Used
                            If sx.Item.LengthUsed < sy.Item.LengthUsed Then
                                iRet = -1
                            ElseIf sx.Item.LengthUsed > sy.Item.LengthUsed Then
                                iRet = 1
                            End If

                        ' Same rule as Length_Left, using NrMax and NumberUsed.
                        Case modEnum.EnumTypeTemplateCondition.Number_Left
                            If (sx.Detail.NrMax - sx.Item.NumberUsed) < (sy.Detail.NrMax - sy.Item.NumberUsed) Then
                                iRet = 1
                            ElseIf (sx.Detail.NrMax - sx.Item.NumberUsed) > (sy.Detail.NrMax - sy.Item.NumberUsed) Then
                                iRet = -1
                            End If

                        Case modEnum.EnumTypeTemplateCondition.Number_Used
                            If sx.Item.NumberUsed < sy.Item.NumberUsed Then
                                iRet = -1
                            ElseIf sx.Item.NumberUsed > sy.Item.NumberUsed Then
                                iRet = 1
                            End If

                    End Select
                    If iRet <> 0 Then Exit For
                Next
            Catch

            End Try

            Return iRet
        End Function

    End Class

    ''' <summary>
    ''' Holds parallel lookup lists for one area.
    ''' </summary>
    Private Class AreaSchedule
        Public ReadOnly Times As New List(Of modStructure.S_Times)
        Public ReadOnly Materials As New List(Of modStructure.S_Materials)
        Public ReadOnly Schedulers As New List(Of modStructure.S_ContractScheduler)
        Public ReadOnly SchedulerIds As New List(Of Long)
        Public ReadOnly SchedulerDetails As New List(Of modStructure.S_ContractSchedulerDetail)
        Public ReadOnly ContractIds As New List(Of Long)
        Public ReadOnly Customers As New List(Of modStructure.S_Customer)
        Public ReadOnly Names As New List(Of String)
        Public ReadOnly Contracts As New List(Of modStructure.S_Contract)
        Public ReadOnly Keys As New List(Of Long)

        ''' <summary>
        ''' Contracts and Keys are not cleared here and keep their contents across calls.
        ''' </summary>
        Friend Sub ClearLists()
            Times.Clear()
            Materials.Clear()
            Schedulers.Clear()
            SchedulerIds.Clear()
            SchedulerDetails.Clear()
            ContractIds.Clear()
            Customers.Clear()
            Names.Clear()
        End Sub

    End Class

    Private Class DateSlots
        Public Date5 As Date
        ''' <summary>
        ''' Declares 10004 integers, indices 0 to 10003, and each one starts at 0.
        ''' </summary>
        Public Slots(10003) As Integer
    End Class

    Private Class TextPair
        Public Name2 As String = String.Empty
        Public [Alias] As String = String.Empty
    End Class

    Partial Private Class ImportItem
        Public Number As Integer
        Public Date6 As Date
        ''' <summary>
        ''' Unlike lIDMaterial, GroupIds is not created with the instance and stays Nothing until
        ''' assigned.
        ''' </summary>
        Public GroupIds As List(Of Integer)
        Public Duration As TimeSpan
        Public Amount As Double
        ''' <summary>
        ''' ParentId and AdvCategory are nullable, so callers must check HasValue before using them.
        ''' </summary>
        Public ParentId As Long?
        Public AdvCategory As S_AdvCategory?
        Public Price As Integer
        Public lIDMaterial As New List(Of Long)
    End Class

#End Region

End Class
