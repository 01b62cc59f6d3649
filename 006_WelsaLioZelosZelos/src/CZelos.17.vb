' Builds the text of an export query and loads the advertising-type table into memory.
' BuildExportQuery appends formatted StringTable entries to one StringBuilder in a fixed order.
' The table names from _Table, the media manager prefix and the caller's key and date bounds are
' placed into those fragments. LoadAdvTypes opens a table by handle, turns each returned row into
' an S_AdvTypes keyed by its ID, and closes the handle in a Finally block.
Imports System.Text

Partial Public Class CZelos

    ''' <summary>
    ''' The result is a single string. The only value taken from sExport is its media manager
    ''' prefix; sKey, sFrom and sTo are placed straight into the text by String.Format.
    ''' </summary>
    Private Function BuildExportQuery(sExport As modStructure.S_Export, sKey As String, sFrom As String, sTo As String) As String
        'Variable
        Dim SQL As New StringBuilder(StringTable.GetString(2006592536))

        'Main
        SQL.Append(StringTable.GetString(2006626025))

        ' Each Append adds the next fragment in sequence, so moving a line changes the order of
        ' the clauses in the final query text.
        SQL.Append(String.Format(StringTable.GetString(2006622465), StringTable.GetString(2006626001), StringTable.GetString(2006622763), StringTable.GetString(2006622763), StringTable.GetString(2006622763), StringTable.GetString(2006622763), StringTable.GetString(2006622763), StringTable.GetString(2006622763), StringTable.GetString(2006622763), StringTable.GetString(2006622763), StringTable.GetString(2006590974)))
        SQL.Append(String.Format(StringTable.GetString(2006625990), StringTable.GetString(2006626001), StringTable.GetString(2006626001), StringTable.GetString(2006626001)))
        SQL.Append(String.Format(StringTable.GetString(2006625909), StringTable.GetString(2006626279), StringTable.GetString(2006626279), StringTable.GetString(2006626279), StringTable.GetString(2006626279), StringTable.GetString(2006626279), StringTable.GetString(2006626279), StringTable.GetString(2006626279)))
        SQL.Append(String.Format(StringTable.GetString(2006626268), StringTable.GetString(2006626279), StringTable.GetString(2006625457), StringTable.GetString(2006625457), StringTable.GetString(2006625457), StringTable.GetString(2006625457), StringTable.GetString(2006625457), StringTable.GetString(2006625457)))
        SQL.Append(String.Format(StringTable.GetString(2006624413), StringTable.GetString(2006624399)))
        SQL.Append(String.Format(StringTable.GetString(2006624388), StringTable.GetString(2006624319), StringTable.GetString(2006625505)))
        SQL.Append(String.Format(StringTable.GetString(2006624308), StringTable.GetString(2006624264), StringTable.GetString(2006624264), StringTable.GetString(2006624264)))
        SQL.Append(String.Format(StringTable.GetString(2006624257), StringTable.GetString(2006624691), StringTable.GetString(2006624691), StringTable.GetString(2006624691)))
        SQL.Append(String.Format(StringTable.GetString(2006624680), StringTable.GetString(2006625282), StringTable.GetString(2006625282)))
        ' From here on, the first argument of each format is a table name from _Table, so renaming
        ' a table there changes the query without touching this method.
        SQL.Append(String.Format(StringTable.GetString(2006625352), _Table.ContractTime, StringTable.GetString(2006626279)))
        SQL.Append(String.Format(StringTable.GetString(2006624749), _Table.ContractSchedulerDetail, StringTable.GetString(2006624264), StringTable.GetString(2006626279), StringTable.GetString(2006624264)))
        SQL.Append(String.Format(StringTable.GetString(2006624567), _Table.ContractScheduler, StringTable.GetString(2006624399), StringTable.GetString(2006624399), StringTable.GetString(2006624264)))
        SQL.Append(String.Format(StringTable.GetString(2006624512), _Table.Area, StringTable.GetString(2006625457), StringTable.GetString(2006625457), StringTable.GetString(2006626279)))
        SQL.Append(String.Format(StringTable.GetString(2006624592), _Table.Contract, StringTable.GetString(2006624319), StringTable.GetString(2006624399), StringTable.GetString(2006624319)))
        SQL.Append(String.Format(StringTable.GetString(2006624924), _Table.Materials, StringTable.GetString(2006626001), StringTable.GetString(2006626001), StringTable.GetString(2006626279)))
        SQL.Append(String.Format(StringTable.GetString(2006625000), _Table.Products, StringTable.GetString(2006624691), StringTable.GetString(2006624399), StringTable.GetString(2006624691)))
        SQL.Append(String.Format(StringTable.GetString(2006625670), _Table.Times, StringTable.GetString(2006625282), StringTable.GetString(2006625282), StringTable.GetString(2006626279)))
        SQL.Append(String.Format(StringTable.GetString(2006624825), _Table.Customer, StringTable.GetString(2006625505), StringTable.GetString(2006624319), StringTable.GetString(2006625505)))
        ' The connection's Prefix is inserted into this fragment. Exports with different media
        ' managers therefore produce different text.
        SQL.Append(String.Format(StringTable.GetString(2006624773), sExport.oConnectionMediaMgr.Prefix, StringTable.GetString(2006622763), StringTable.GetString(2006622763), StringTable.GetString(2006626001)))
        ' sFrom is used twice, once alone and once with sTo. sKey is used once. The three chained
        ' Appends run left to right.
        SQL.Append(String.Format(StringTable.GetString(2006624837), StringTable.GetString(2006624399), sFrom)).Append(String.Format(StringTable.GetString(2006625959), StringTable.GetString(2006624264), sKey)).Append(String.Format(StringTable.GetString(2006625179), StringTable.GetString(2006626279), StringTable.GetString(2006626279), sFrom, sTo))
        SQL.Append(String.Format(StringTable.GetString(2006625243), StringTable.GetString(2006626279), StringTable.GetString(2006625282), StringTable.GetString(2006625457), StringTable.GetString(2006624264), StringTable.GetString(2006626279)))

        'Result
        Return SQL.ToString
    End Function

    ''' <summary>
    ''' Returns an empty list when the table has no rows, never Nothing.
    ''' </summary>
    Private Function LoadAdvTypes() As SortedList(Of Long, modStructure.S_AdvTypes)
        'Variable
        Dim cI As Integer

        Dim dT As SortedList(Of Long, modStructure.S_AdvTypes)
        Dim sT As modStructure.S_AdvTypes

        Dim oRow() As DataRow

        'Main
        dT = New SortedList(Of Long, modStructure.S_AdvTypes)

        ' cI is the handle that _TBL_DataRow and _CloseTable use later. The call sits before the
        ' Try, so if it throws, no close is attempted.
        cI = _OpenTable(StringTable.GetString(2006592522) & _Table.AdvTypes & StringTable.GetString(2006602653), String.Empty, String.Empty, True, String.Empty)
        Try
        ' oRow.Length drives the loop. With zero rows the loop body never runs.
        oRow = Database._TBL_DataRow(cI)

        For i As Integer = 0 To oRow.Length - 1
            sT = New modStructure.S_AdvTypes

            ' _Init runs before _Load, so each entry starts from its initial state before the
            ' row's values are read into it.
            _Init(sT)
            _Load(sT, oRow(i))

            ' SortedList.Add throws an ArgumentException when an ID repeats, and that ends the
            ' load. The keys stay in ascending order, so callers enumerate types sorted by ID.
            dT.Add(sT.ID, sT)
        Next

        Finally
            ' Runs whether the loop completes or throws, so the handle opened above is released on
            ' every path after the Try is entered.
            _CloseTable(cI)
        End Try

        'Result
        Return dT
    End Function

End Class
