' Brings six database tables into a required shape, one private CZelos function per table layout,
' each taking a CDatabase and a table name and returning True on success. Each function first asks
' db._DB_TableExist whether the table is there. If it is missing, the function joins string-table
' fragments around the raw table name into one script, runs it with _DB_ScriptExecute, and for two
' layouts then inserts a first row with _DB_CommandExecute. If the table exists, the function
' builds a list of S_DBField descriptors and passes it to _DB_FieldAddModify. Both paths end in
' the same "affected > 0" test.
Imports WelsaLio.Db

Partial Public Class CZelos

    ''' <summary>
    ''' 检测DB表schema
    ''' </summary>
    ''' <param name="tableName">表名</param>
    ''' <returns>结果</returns>
    Private Function EnsureBasicTable(ByRef db As CDatabase, tableName As String) As Boolean
        ' Stays False unless the final affected count is positive. Both the create path and the
        ' field-update path write their outcome into affected before the single test near the end.
        Dim result As Boolean = False
        Dim fields As New List(Of S_DBField)
        Dim sql As String = String.Empty
        Dim field As S_DBField
        Dim createTable As Boolean = True
        Dim sb As New System.Text.StringBuilder
        Dim affected As Long

        ' The existence check alone picks the path. A new table is only created and seeded, and an
        ' existing table is only passed through _DB_FieldAddModify, so no call runs both.
        If db._DB_TableExist(tableName) Then createTable = False
        If createTable = True Then
            ' The table name is placed between the fragments exactly as passed, with no
            ' _DB_CharEnclose. The order of the appended fragments fixes the order of the script
            ' text.
            sql = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            sql = sql & StringTable.GetString(2006584867)
            sql = sql & StringTable.GetString(2006586730)
            sql = sql & StringTable.GetString(2006596761)
            ' _DB_ScriptExecute returns a Long count. A count of 0 or less skips the seed insert
            ' below and makes the function return False.
            affected = db._DB_ScriptExecute(sql)
            If affected > 0 Then
                sb.Clear()
                ' The first format string receives the enclosed table name and a second
                ' string-table value. Both AppendFormat calls write into the same builder, so
                ' their output joins into a single command.
                sb.AppendFormat(StringTable.GetString(2006591521), db._DB_CharEnclose(tableName), StringTable.GetString(2006586699))
                ' The second format string is filled with the integer 1 and two string-table
                ' values, each passed through db._Conv_DataToStr before formatting.
                sb.AppendFormat(StringTable.GetString(2006587056), 1, db._Conv_DataToStr(StringTable.GetString(2006587036)),
                                db._Conv_DataToStr(StringTable.GetString(2006587022)))
                ' Overwrites the script's count, so on the create path the result comes from the
                ' seed insert alone. For example, if the script returns 1 and the insert returns
                ' 0, the function returns False even though the script ran.
                affected = db._DB_CommandExecute(sb.ToString)
            End If
        Else
            ' Each descriptor is a fresh S_DBField added to the list in turn. The list order is
            ' the order _DB_FieldAddModify receives the columns. The first entry is an unsigned,
            ' not-null Int64, and every function here starts its list with that same name.
            field = New S_DBField
            field.Name = StringTable.GetString(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006596245)
            field.Type = TypeCode.String
            ' String columns carry a Size (254 here, 10 for the next one) and an empty default.
            field.Size = 254
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006587012)
            field.Type = TypeCode.String
            field.Size = 10
            field.DefaultValue = String.Empty
            fields.Add(field)
            ' Turns the Boolean from _DB_FieldAddModify into 1 or 0, so it can go through the same
            ' "affected > 0" test as the create path.
            If db._DB_FieldAddModify(tableName, fields) = True Then
                affected = 1
            Else
                affected = 0
            End If
        End If
        If affected > 0 Then result = True

        ' The return value is assigned first; the lines after it only empty and release the local
        ' list, builder and string.
        EnsureBasicTable = result
        fields.Clear()
        fields = Nothing
        sb.Clear()
        sb = Nothing
        sql = Nothing
    End Function
    ''' <summary>
    ''' 检测DB表schema
    ''' </summary>
    ''' <param name="tableName">表名</param>
    ''' <returns>结果</returns>
    Private Function EnsureNamedTable(ByRef db As CDatabase, tableName As String) As Boolean
        ' Uses the same check-then-create-or-update pattern as EnsureBasicTable but does no seed
        ' insert. On the create path, the result is just whether the script's count is positive.
        Dim result As Boolean = False
        Dim fields As New List(Of S_DBField)
        Dim sql As String = String.Empty
        Dim field As S_DBField
        Dim createTable As Boolean = True
        Dim sb As New System.Text.StringBuilder
        Dim affected As Long

        If db._DB_TableExist(tableName) Then createTable = False
        If createTable = True Then
            ' Appends its own two layout fragments between the shared opening and closing
            ' fragments that every function here uses.
            sql = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            sql = sql & StringTable.GetString(2006593991)
            sql = sql & StringTable.GetString(2006587130)
            sql = sql & StringTable.GetString(2006596761)
            affected = db._DB_ScriptExecute(sql)
        Else
            ' Describes three columns: the unsigned Int64 key, a 30-character string and a
            ' 254-character string, each string defaulting to empty.
            field = New S_DBField
            field.Name = StringTable.GetString(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006596851)
            field.Type = TypeCode.String
            field.Size = 30
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006596245)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            fields.Add(field)
            ' A False from _DB_FieldAddModify becomes affected = 0, so the function returns False.
            If db._DB_FieldAddModify(tableName, fields) = True Then
                affected = 1
            Else
                affected = 0
            End If
        End If
        If affected > 0 Then result = True

        EnsureNamedTable = result
        fields.Clear()
        fields = Nothing
        sb.Clear()
        sql = Nothing
    End Function
    ''' <summary>
    ''' 检测DB表schema
    ''' </summary>
    ''' <param name="tableName">表名</param>
    ''' <returns>结果</returns>
    Private Function EnsureNamedTableCopy(ByRef db As CDatabase, tableName As String) As Boolean
        ' Builds the same script fragments and the same three-column field list as
        ' EnsureNamedTable. Only the function name and the table name passed in differ.
        Dim result As Boolean = False
        Dim fields As New List(Of S_DBField)
        Dim sql As String = String.Empty
        Dim field As S_DBField
        Dim createTable As Boolean = True
        Dim sb As New System.Text.StringBuilder
        Dim affected As Long

        If db._DB_TableExist(tableName) Then createTable = False
        If createTable = True Then
            sql = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            sql = sql & StringTable.GetString(2006593991)
            sql = sql & StringTable.GetString(2006587130)
            sql = sql & StringTable.GetString(2006596761)
            affected = db._DB_ScriptExecute(sql)
        Else
            field = New S_DBField
            field.Name = StringTable.GetString(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006596851)
            field.Type = TypeCode.String
            field.Size = 30
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006596245)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            fields.Add(field)
            If db._DB_FieldAddModify(tableName, fields) = True Then
                affected = 1
            Else
                affected = 0
            End If
        End If
        If affected > 0 Then result = True

        EnsureNamedTableCopy = result
        fields.Clear()
        fields = Nothing
        sb.Clear()
        sql = Nothing
    End Function
    ''' <summary>
    ''' 检测DB表schema
    ''' </summary>
    ''' <param name="tableName">表名</param>
    ''' <returns>结果</returns>
    Private Function EnsureLogTable(ByRef db As CDatabase, tableName As String) As Boolean
        ' Has the widest layout here and, like EnsureBasicTable, inserts a first row after a
        ' successful create.
        Dim result As Boolean = False
        Dim fields As New List(Of S_DBField)
        Dim sql As String = String.Empty
        Dim field As S_DBField
        Dim createTable As Boolean = True
        Dim sb As New System.Text.StringBuilder
        Dim affected As Long

        If db._DB_TableExist(tableName) Then createTable = False
        If createTable = True Then
            ' Twelve fragments sit between the opening and closing parts. Several of them also
            ' appear in the other functions' scripts.
            sql = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            sql = sql & StringTable.GetString(2006593991)
            sql = sql & StringTable.GetString(2006587088)
            sql = sql & StringTable.GetString(2006584867)
            sql = sql & StringTable.GetString(2006586927)
            sql = sql & StringTable.GetString(2006586885)
            sql = sql & StringTable.GetString(2006586980)
            sql = sql & StringTable.GetString(2006586946)
            sql = sql & StringTable.GetString(2006593354)
            sql = sql & StringTable.GetString(2006591653)
            sql = sql & StringTable.GetString(2006587300)
            sql = sql & StringTable.GetString(2006587267)
            sql = sql & StringTable.GetString(2006591698)
            sql = sql & StringTable.GetString(2006596761)
            affected = db._DB_ScriptExecute(sql)
            ' The seed insert runs only when the create script reports a positive count.
            If affected > 0 Then
                sb.Clear()
                ' Uses the same first format string as EnsureBasicTable but a different second
                ' string-table value.
                sb.AppendFormat(StringTable.GetString(2006591521), db._DB_CharEnclose(tableName), StringTable.GetString(2006587365))
                ' This format string is filled with five values: 1, two converted string-table
                ' values, then 1 and 1.
                sb.AppendFormat(StringTable.GetString(2006587186), 1, db._Conv_DataToStr(StringTable.GetString(2006591558)),
                                db._Conv_DataToStr(StringTable.GetString(2006587158)), 1, 1)
                ' As in EnsureBasicTable, this count replaces the script's count and alone decides
                ' the result.
                affected = db._DB_CommandExecute(sb.ToString)
            End If
        Else
            ' Lists thirteen descriptors: the Int64 key, five strings (sizes 30, 40, 254, 254,
            ' 10), six Int32 columns and two DateTime columns.
            field = New S_DBField
            field.Name = StringTable.GetString(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006596851)
            field.Type = TypeCode.String
            field.Size = 30
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006591932)
            field.Type = TypeCode.String
            field.Size = 40
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006596245)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006587142)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006587255)
            field.Type = TypeCode.Int32
            ' Every Int32 column here except the last takes its TypeStr from the same string-table
            ' entry and defaults to 0.
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 0
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006587239)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 0
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006587218)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 0
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006591894)
            ' DateTime columns are given a numeric default of 0 rather than a date value.
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006591877)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006583521)
            field.Type = TypeCode.String
            field.Size = 10
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006587205)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 0
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006591971)
            field.Type = TypeCode.Int32
            ' The last Int32 column takes its TypeStr from a different string-table entry than the
            ' other Int32 columns.
            field.TypeStr = StringTable.GetString(2006591961)
            field.DefaultValue = 0
            fields.Add(field)
            ' The whole thirteen-entry list goes to _DB_FieldAddModify in one call, and its single
            ' Boolean decides the result.
            If db._DB_FieldAddModify(tableName, fields) = True Then
                affected = 1
            Else
                affected = 0
            End If
        End If
        If affected > 0 Then result = True

        EnsureLogTable = result
        fields.Clear()
        fields = Nothing
        sb.Clear()
        sb = Nothing
        sql = Nothing
    End Function
    ''' <summary>
    ''' 检测DB表schema
    ''' </summary>
    ''' <param name="tableName">表名</param>
    ''' <returns>结果</returns>
    Private Function EnsureKeyedTable3(ByRef db As CDatabase, tableName As String) As Boolean
        ' Uses the check-then-create-or-update pattern with no seed insert.
        Dim result As Boolean = False
        Dim fields As New List(Of S_DBField)
        Dim sql As String = String.Empty
        Dim field As S_DBField
        Dim createTable As Boolean = True
        Dim sb As New System.Text.StringBuilder
        Dim affected As Long

        If db._DB_TableExist(tableName) Then createTable = False
        If createTable = True Then
            ' Has no fragment between the opening part and the shared fragment that both
            ' EnsureBasicTable and EnsureLogTable append. Here that shared fragment is preceded
            ' only by the one also used by EnsureLogTable.
            sql = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            sql = sql & StringTable.GetString(2006587088)
            sql = sql & StringTable.GetString(2006584867)
            sql = sql & StringTable.GetString(2006585524)
            sql = sql & StringTable.GetString(2006585484)
            sql = sql & StringTable.GetString(2006596761)
            affected = db._DB_ScriptExecute(sql)
        Else
            ' Describes five columns: the Int64 key, strings of 40, 254 and 40 characters, and one
            ' Int32 column defaulting to 0.
            field = New S_DBField
            field.Name = StringTable.GetString(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006591932)
            field.Type = TypeCode.String
            field.Size = 40
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006596245)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006585583)
            field.Type = TypeCode.String
            field.Size = 40
            field.DefaultValue = String.Empty
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006587255)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 0
            fields.Add(field)
            If db._DB_FieldAddModify(tableName, fields) = True Then
                affected = 1
            Else
                affected = 0
            End If
        End If
        If affected > 0 Then result = True

        EnsureKeyedTable3 = result
        fields.Clear()
        fields = Nothing
        sb.Clear()
        sql = Nothing
    End Function
    ''' <summary>
    ''' 检测DB表schema
    ''' </summary>
    ''' <param name="tableName">表名</param>
    ''' <returns>结果</returns>
    Private Function EnsureCounterTable5(ByRef db As CDatabase, tableName As String) As Boolean
        ' Has the smallest layout here: the Int64 key plus two Int32 columns.
        Dim result As Boolean = False
        Dim fields As New List(Of S_DBField)
        Dim sql As String = String.Empty
        Dim field As S_DBField
        Dim createTable As Boolean = True
        Dim sb As New System.Text.StringBuilder
        Dim affected As Long

        If db._DB_TableExist(tableName) Then createTable = False
        If createTable = True Then
            ' Only two layout fragments sit between the shared opening and closing parts.
            sql = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            sql = sql & StringTable.GetString(2006585567)
            sql = sql & StringTable.GetString(2006585536)
            sql = sql & StringTable.GetString(2006596761)
            affected = db._DB_ScriptExecute(sql)
        Else
            field = New S_DBField
            field.Name = StringTable.GetString(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)
            ' Both Int32 columns use the same TypeStr entry and default to 0, like most Int32
            ' columns in EnsureLogTable.
            field = New S_DBField
            field.Name = StringTable.GetString(2006590776)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 0
            fields.Add(field)
            field = New S_DBField
            field.Name = StringTable.GetString(2006585378)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 0
            fields.Add(field)
            ' Only the Boolean from _DB_FieldAddModify is kept, so a True leads to a True result.
            If db._DB_FieldAddModify(tableName, fields) = True Then
                affected = 1
            Else
                affected = 0
            End If
        End If
        ' The result is True only for a positive count: either the script count on the create path
        ' or the 1 set above on the update path.
        If affected > 0 Then result = True

        EnsureCounterTable5 = result
        fields.Clear()
        fields = Nothing
        sb.Clear()
        sql = Nothing
    End Function
End Class
