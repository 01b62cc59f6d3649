''' <summary>
''' Reads source records for a given name from tables opened through the CZelos owner. Each overload
''' builds a table name from "LZ_SRC_" and the name, opens it, and keeps only the rows that
''' S_Source.TryConvertFromDataRow accepts. It then closes the table. The overloads differ only in
''' the table-name suffix.
''' </summary>
Friend Module _Table

#Region "Source"

    Public Function LoadSources(owner As CZelos, name As String, ByVal id As Long) As List(Of S_Source)
        Dim sources As List(Of S_Source)
        Dim i As Integer
        Dim tableIndex As Integer
        Dim rows() As DataRow
        Dim lastIndex As Integer
        Dim source As S_Source
        sources = New List(Of S_Source)
        ' With name "X" and id 5 the table is "LZ_SRC_X_5". A negative index means the open
        ' failed, and an empty list is returned.
        tableIndex = owner._OpenTable("LZ_SRC_" & name & "_" & CStr(id), String.Empty, String.Empty, True, String.Empty)
        If tableIndex >= 0 Then
            Try
                rows = owner.Database._TBL_DataRow(tableIndex)
                lastIndex = rows.Length - 1
                For i = 0 To lastIndex
                    source = Nothing
                    If S_Source.TryConvertFromDataRow(rows(i), source) Then
                        sources.Add(source)
                    End If
                Next
            Catch
            End Try
            ' The close sits after the Try, so it runs even when reading throws, and rows
            ' converted before the failure stay in the list.
            owner._CloseTable(tableIndex)
        End If
        Return sources
    End Function

    Public Function LoadSources(owner As CZelos, name As String) As List(Of S_Source)
        Dim sources As List(Of S_Source)
        Dim i As Integer
        Dim tableIndex As Integer
        Dim rows() As DataRow
        Dim lastIndex As Integer
        Dim source As S_Source
        sources = New List(Of S_Source)
        tableIndex = owner._OpenTable("LZ_SRC_" & name & StringTable.dje_z7KKR9JB5_ejd(2006617737), String.Empty, String.Empty, True, String.Empty)
        If tableIndex >= 0 Then
            Try
                rows = owner.Database._TBL_DataRow(tableIndex)
                lastIndex = rows.Length - 1
                For i = 0 To lastIndex
                    source = Nothing
                    If S_Source.TryConvertFromDataRow(rows(i), source) Then
                        sources.Add(source)
                    End If
                Next
            Catch
            End Try
            owner._CloseTable(tableIndex)
        End If
        Return sources
    End Function

#End Region

End Module
