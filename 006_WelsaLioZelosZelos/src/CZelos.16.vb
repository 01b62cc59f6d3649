' Builds a parenthesised text block from three entries and sets Unix file permissions.
' BuildReportBlock calls AppendReportEntry once per type name, with a fixed separator between
' entries and fixed closing text at the end. Each entry mixes fixed text from StringTable with the
' shared _Table fields, the export's connection prefix, and the table, alias and column arguments.
' _Table must be filled in before BuildReportBlock runs, because every entry reads it.
' SetUnixFilePermissions works on its own and shares no state with the text building.
Imports System.Runtime.InteropServices
Imports System.Text

Partial Public Class CZelos

    ''' <summary>
    ''' Shared state read by AppendReportEntry for FakeTime, Area, Times and Customer, so every
    ''' entry in one block gets the same values.
    ''' </summary>
    Public _Table As modStructure.S_TableName

    ''' <summary>
    ''' Does nothing on Windows, so it can be called on any platform.
    ''' </summary>
    Private Sub SetUnixFilePermissions(ByVal path As String)

        ' Any failure, such as a missing path or the chmod call throwing, is swallowed, so the
        ' caller gets no sign that the mode was not changed.
        Try
            If Not RuntimeInformation.IsOSPlatform(OSPlatform.Windows) Then
                ' Grants read, write and execute to owner and group, read and execute to others (mode 0775).
                Mono.Unix.Native.Syscall.chmod(path, Mono.Unix.Native.FilePermissions.S_IRWXU Or Mono.Unix.Native.FilePermissions.S_IRWXG Or Mono.Unix.Native.FilePermissions.S_IROTH Or Mono.Unix.Native.FilePermissions.S_IXOTH)
            End If

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' The three entries get identical arguments except for the type name, so they differ only
    ''' where typeName or its upper-cased form is inserted.
    ''' </summary>
    Private Function BuildReportBlock(ByVal export As modStructure.S_Export, ByVal sourceTable As String, ByVal tableAlias As String, ByVal columnName As String) As String

        Dim builder As New System.Text.StringBuilder
        builder.Append("(")
        AppendReportEntry(export, sourceTable, tableAlias, columnName, builder, StringTable.GetString(2006622643))
        ' The same separator goes between the first and second entries and between the second and
        ' third, but not after the last one.
        builder.Append(StringTable.GetString(2006622625))
        AppendReportEntry(export, sourceTable, tableAlias, columnName, builder, StringTable.GetString(2006622605))
        builder.Append(StringTable.GetString(2006622625))
        AppendReportEntry(export, sourceTable, tableAlias, columnName, builder, StringTable.GetString(2006622593))
        builder.Append(StringTable.GetString(2006622709))
        builder.Append(StringTable.GetString(2006622698))

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Appends one entry to the caller's builder instead of returning a string, so the entries
    ''' build up in call order.
    ''' </summary>
    Private Sub AppendReportEntry(ByVal export As modStructure.S_Export, ByVal sourceTable As String, ByVal tableAlias As String, ByVal columnName As String, ByVal builder As StringBuilder, ByVal typeName As String)

        ' Upper-cases the type name and swaps one specific value for another; the result is used
        ' only in the last append, while the line with the connection prefix uses typeName
        ' unchanged.
        Dim typeUpper As String = typeName.ToUpper
        If typeUpper = StringTable.GetString(2006622510) Then typeUpper = StringTable.GetString(2006622498)

        ' Everything from here through the block after 80 uses only StringTable values and no
        ' arguments, so that text is the same in every entry.
        builder.Append(StringTable.GetString(2006592536))
        builder.Append(StringTable.GetString(2006622489))

        builder.Append(String.Format(StringTable.GetString(2006622465),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006622763),
                                     StringTable.GetString(2006622763),
                                     StringTable.GetString(2006622763),
                                     StringTable.GetString(2006622763),
                                     StringTable.GetString(2006622763),
                                     StringTable.GetString(2006622763),
                                     StringTable.GetString(2006622763),
                                     StringTable.GetString(2006622763),
                                     StringTable.GetString(2006590974)))

        builder.Append(String.Format(StringTable.GetString(2006622752),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006590952),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006622770)))

        builder.Append(String.Format(StringTable.GetString(2006623217),
                                     StringTable.GetString(2006622770),
                                     StringTable.GetString(2006625457),
                                     StringTable.GetString(2006625457),
                                     StringTable.GetString(2006625457),
                                     StringTable.GetString(2006625457),
                                     StringTable.GetString(2006625457),
                                     StringTable.GetString(2006625457)))

        builder.Append(String.Format(StringTable.GetString(2006625446), StringTable.GetString(2006622770), StringTable.GetString(2006625505)))
        builder.Append(String.Format(StringTable.GetString(2006625492), StringTable.GetString(2006622770), StringTable.GetString(2006625282), StringTable.GetString(2006625282)))
        builder.Append(StringTable.GetString(2006625403))
        ' Each table field is passed as the first format argument and turned into text by
        ' String.Format.
        builder.Append(String.Format(StringTable.GetString(2006625352), _Table.FakeTime, StringTable.GetString(2006622770)))
        builder.Append(String.Format(StringTable.GetString(2006625716), _Table.Area, StringTable.GetString(2006625457), StringTable.GetString(2006625457), StringTable.GetString(2006622770)))
        builder.Append(String.Format(StringTable.GetString(2006625670), _Table.Times, StringTable.GetString(2006625282), StringTable.GetString(2006625282), StringTable.GetString(2006622770)))
        builder.Append(String.Format(StringTable.GetString(2006625754), _Table.Customer, StringTable.GetString(2006625505), StringTable.GetString(2006625505), StringTable.GetString(2006622770)))
        ' Reads export.oConnectionMediaMgr.Prefix, so that member must be set or this line throws
        ' a NullReferenceException.
        builder.Append(String.Format(StringTable.GetString(2006625574), export.oConnectionMediaMgr.Prefix, typeName, StringTable.GetString(2006622763), StringTable.GetString(2006622763), StringTable.GetString(2006622770)))
        builder.Append(StringTable.GetString(2006625646))

        ' The alias and column name are the last two format arguments, after two fixed values.
        builder.Append(String.Format(StringTable.GetString(2006625635),
                                     StringTable.GetString(2006622770), StringTable.GetString(2006622770), tableAlias, columnName))
        ' The source table is inserted after one fixed value.
        builder.Append(String.Format(StringTable.GetString(2006625959), StringTable.GetString(2006622770), sourceTable))
        builder.Append(String.Format(StringTable.GetString(2006625924), StringTable.GetString(2006622770), typeUpper))
    End Sub

End Class
