' Makes sure four database tables exist with the expected columns. Each Ensure function asks the
' database whether the named table is present. If it is not, the function creates it from a script
' assembled out of string-table fragments. If it is, the function hands a list of column
' descriptors to the database object to add or adjust columns. All four share that shape and turn
' an affected count into a Boolean result, while ReleaseSlots separately drops the per-slot data
' lists and the two array fields kept here.
Imports WelsaLio.Adv
Imports WelsaLio.Db
Imports WelsaLio.Zelos._My
Imports WelsaLio.Zelos._My.CMyApi
Imports WelsaLio.Zelos._My.CMyFile
Partial Public Class CZelos
    ''' <summary>
    ''' Array of groups whose lstData lists ReleaseSlots clears one by one before dropping the array
    ''' itself.
    ''' </summary>
    Dim _slots As FieldGroup()
    ''' <summary>
    ''' Dropped together with _slots in ReleaseSlots.
    ''' </summary>
    Dim _names As String()
    ''' <summary>
    ''' Returns True when the table was created or its columns were brought in line. The two
    ''' branches exclude each other, so one call never both creates a table and runs the column
    ''' update on it. The caller's db reference is passed ByRef but is not reassigned here.
    ''' </summary>
    Private Function EnsureStatusTable3(ByRef db As CDatabase, tableName As String) As Boolean
        Dim succeeded As Boolean = False
        Dim lst_fields As New List(Of S_DBField)
        Dim field As S_DBField
        Dim affected As Long
        Dim sql As String = String.Empty
        ' Starts True, so only a positive existence check switches to the column-update path; any
        ' other result from _DB_TableExist leads to creation.
        Dim createNew As Boolean = True
        Dim sb_script As New Text.StringBuilder

        If db._DB_TableExist(tableName) = True Then
            createNew = False
        End If


        If createNew = True Then
            ' The table name is spliced between the first two fragments exactly as given, with no
            ' quoting added here. The remaining fragments follow in fixed order, and the last
            ' three are the same in all four Ensure functions.
            sql = StringTable.dje_z7KKR9JB5_ejd(2006592904) & tableName & StringTable.dje_z7KKR9JB5_ejd(2006593965)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006585959)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006601394)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006585931)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006601365)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006593354)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006607707)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006596761)

            ' The count returned by the script run is the only success signal on this path, so a
            ' return of 0 makes the function report False.
            affected = db._DB_ScriptExecute(sql)
        Else
            ' Column descriptors for an existing table. The first is a 64-bit unsigned, non-null
            ' integer whose name key is shared by all four tables.
            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            lst_fields.Add(field)

            field = New S_DBField
            ' Int32 columns carry an explicit type string from the same table entry and default to
            ' 0; this one and the next three follow that shape.
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006588580)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006601460)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006588569)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006601444)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            ' Two DateTime columns close every descriptor list, using the same two name keys in
            ' all four functions.
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006591894)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006591877)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            lst_fields.Add(field)

            ' The Boolean from _DB_FieldAddModify is mapped to 1 or 0 so both branches can share
            ' the single affected > 0 test below.
            If db._DB_FieldAddModify(tableName, lst_fields) = True Then
                affected = 1
            Else
                affected = 0
            End If

        End If

        ' Example: a script run reporting 3 gives True, one reporting 0 gives False, and a
        ' successful column update always arrives here as 1.
        If affected > 0 Then
            succeeded = True
        End If

        '-----------------------------------------------

        lst_fields.Clear()
        ' The list and the script text are released before returning; the outcome lives only in
        ' succeeded.
        lst_fields = Nothing

        sb_script.Clear()
        sql = Nothing

        Return succeeded
    End Function
    ''' <summary>
    ''' Same flow as EnsureStatusTable3 with a different column set. After the leading key column
    ''' come two 254-character strings with empty defaults, one Int32 and the shared DateTime pair.
    ''' </summary>
    Private Function EnsureTextTable2(ByRef db As CDatabase, tableName As String) As Boolean
        Dim succeeded As Boolean = False
        Dim lst_fields As New List(Of S_DBField)
        Dim field As S_DBField
        Dim affected As Long
        Dim sql As String = String.Empty
        Dim createNew As Boolean = True
        Dim sb_script As New Text.StringBuilder

        If db._DB_TableExist(tableName) = True Then
            createNew = False
        End If


        If createNew = True Then
            ' Shares the opening fragment pair and the closing three fragments with the other
            ' scripts; only the middle fragments differ.
            sql = StringTable.dje_z7KKR9JB5_ejd(2006592904) & tableName & StringTable.dje_z7KKR9JB5_ejd(2006593965)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006601428)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006584867)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006601264)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006593354)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006607707)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006596761)

            affected = db._DB_ScriptExecute(sql)
        Else
            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006583521)
            field.Type = TypeCode.String
            ' Size 254 with an empty-string default; the next String column uses the same shape
            ' under a different name key.
            field.Size = 254
            field.DefaultValue = String.Empty
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006596245)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006601232)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006591894)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006591877)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            lst_fields.Add(field)

            ' All five descriptors go to the database in one call, and its Boolean alone decides
            ' the result.
            If db._DB_FieldAddModify(tableName, lst_fields) = True Then
                affected = 1
            Else
                affected = 0
            End If

        End If

        If affected > 0 Then
            succeeded = True
        End If

        '-----------------------------------------------

        lst_fields.Clear()
        lst_fields = Nothing

        sb_script.Clear()
        sql = Nothing

        Return succeeded
    End Function
    ''' <summary>
    ''' Same create-or-update pattern. Its existing-table list has four Int32 columns, and the first
    ''' two reuse the name keys of the status table's first and third Int32 columns.
    ''' </summary>
    Private Function EnsureIndexTable(ByRef db As CDatabase, tableName As String) As Boolean
        Dim succeeded As Boolean = False
        Dim lst_fields As New List(Of S_DBField)
        Dim field As S_DBField
        Dim affected As Long
        Dim sql As String = String.Empty
        Dim createNew As Boolean = True
        Dim sb_script As New Text.StringBuilder

        ' No Ensure function catches exceptions, so a failure inside _DB_TableExist,
        ' _DB_ScriptExecute or _DB_FieldAddModify reaches the caller instead of becoming False.
        If db._DB_TableExist(tableName) = True Then
            createNew = False
        End If


        If createNew = True Then
            sql = StringTable.dje_z7KKR9JB5_ejd(2006592904) & tableName & StringTable.dje_z7KKR9JB5_ejd(2006593965)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006585959)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006585931)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006586252)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006601217)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006593354)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006607707)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006596761)

            ' As in the other Ensure functions, a zero count from the script run yields False.
            affected = db._DB_ScriptExecute(sql)
        Else
            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006588580)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006588569)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006583772)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006601319)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006591894)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006591877)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            lst_fields.Add(field)

            If db._DB_FieldAddModify(tableName, lst_fields) = True Then
                affected = 1
            Else
                affected = 0
            End If

        End If

        If affected > 0 Then
            succeeded = True
        End If

        '-----------------------------------------------

        lst_fields.Clear()
        lst_fields = Nothing

        sb_script.Clear()
        sql = Nothing

        Return succeeded
    End Function
    ''' <summary>
    ''' Largest of the four, with nine column descriptors on the update path that mix Int32, String
    ''' and DateTime types.
    ''' </summary>
    Private Function EnsureLogTable4(ByRef db As CDatabase, tableName As String) As Boolean
        Dim succeeded As Boolean = False
        Dim lst_fields As New List(Of S_DBField)
        Dim field As S_DBField
        Dim affected As Long
        Dim sql As String = String.Empty
        Dim createNew As Boolean = True
        Dim sb_script As New Text.StringBuilder

        If db._DB_TableExist(tableName) = True Then
            createNew = False
        End If


        If createNew = True Then
            ' Six fragments sit between the opening pair and the shared closing three, more than
            ' in any other script here.
            sql = StringTable.dje_z7KKR9JB5_ejd(2006592904) & tableName & StringTable.dje_z7KKR9JB5_ejd(2006593965)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006585959)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006584867)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006601306)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006601661)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006607019)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006601628)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006593354)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006607707)
            sql = sql & StringTable.dje_z7KKR9JB5_ejd(2006596761)

            affected = db._DB_ScriptExecute(sql)
        Else
            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006588580)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006596245)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006601609)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            ' A DateTime column in the middle of the list with its own name key, separate from the
            ' shared trailing pair.
            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006601721)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006607166)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006595127)
            field.DefaultValue = 0
            lst_fields.Add(field)

            ' Unlike the other String columns, this one sets a type string instead of a size and
            ' sets no default, so DefaultValue keeps whatever a fresh S_DBField holds.
            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006596690)
            field.Type = TypeCode.String
            field.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006601708)
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006591894)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            lst_fields.Add(field)

            field = New S_DBField
            field.Name = StringTable.dje_z7KKR9JB5_ejd(2006591877)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            lst_fields.Add(field)

            ' One call receives all nine descriptors; this function does not retry or fall back to
            ' adding columns one at a time.
            If db._DB_FieldAddModify(tableName, lst_fields) = True Then
                affected = 1
            Else
                affected = 0
            End If

        End If

        If affected > 0 Then
            succeeded = True
        End If

        '-----------------------------------------------

        lst_fields.Clear()
        lst_fields = Nothing

        sb_script.Clear()
        sql = Nothing

        Return succeeded
    End Function
    ''' <summary>
    ''' Clears each slot's lstData, then drops _slots and _names.
    ''' </summary>
    Private Sub ReleaseSlots()
        ' If _slots is already Nothing, reading its Count throws. The empty Catch absorbs that and
        ' any failure part way through the loop, so a second call behaves like the first from the
        ' caller's side.
        Try
            For i As Integer = 0 To _slots.Count - 1
                _slots(i).lstData = Nothing
                _slots(i).lstData = Nothing
            Next

        Catch

        End Try

        ' Runs outside the Try so both arrays are released even when the loop stopped early and
        ' left later slots' lists in place.
        _slots = Nothing
        _names = Nothing
    End Sub

End Class
