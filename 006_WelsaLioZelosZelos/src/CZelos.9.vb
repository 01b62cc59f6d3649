' Three private CZelos helpers each make sure a named table is present with an expected set of
' columns, and all three follow the same two-way pattern. Each first asks db._DB_TableExist. When
' the table is absent, it concatenates string-table entries around tableName into one script and
' runs it with _DB_ScriptExecute. When the table is present, it builds a list of S_DBField
' descriptions and hands the whole list to _DB_FieldAddModify in a single call. Both paths reduce
' to an Int64 count, the result is True only when that count is above zero, and the helpers keep
' no state and do not call one another.
Option Strict Off
Option Explicit On
Partial Public Class CZelos

    ''' <summary>
    ''' Handles the widest column set of the three helpers: 21 field descriptions in the
    ''' existing-table branch. Many of its name entries, and several of its script entries, are the
    ''' same StringTable ids that EnsureTableFields uses.
    ''' </summary>
    Private Function EnsureRecordTable(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean

        Dim result As Boolean = False
        Dim fields As New System.Collections.Generic.List(Of WelsaLio.Db.S_DBField)
        Dim script As String = String.Empty
        Dim field As WelsaLio.Db.S_DBField
        Dim affected As Int64
        Dim createTable As Boolean = True
        Dim builder As New System.Text.StringBuilder

        ' The existence check alone picks the branch, so a table that already exists is never sent
        ' the script; only its columns go through _DB_FieldAddModify.
        If db._DB_TableExist(tableName) = True Then createTable = False
        If createTable = True Then
            ' All three helpers open the script with the same two entries around tableName and end
            ' it with the same closing entry. The column text sits between them, one entry per
            ' concatenation, and only the order of these appends decides the order inside the
            ' script.
            script = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            script &= StringTable.GetString(2006588239)
            script &= StringTable.GetString(2006607019)
            script &= StringTable.GetString(2006596342)
            script &= StringTable.GetString(2006595739)
            script &= StringTable.GetString(2006589153)
            script &= StringTable.GetString(2006588988)
            script &= StringTable.GetString(2006588021)
            script &= StringTable.GetString(2006587807)
            script &= StringTable.GetString(2006585895)
            script &= StringTable.GetString(2006606993)
            script &= StringTable.GetString(2006607091)
            script &= StringTable.GetString(2006607061)
            script &= StringTable.GetString(2006581800)
            script &= StringTable.GetString(2006606897)
            script &= StringTable.GetString(2006606866)
            script &= StringTable.GetString(2006606963)
            script &= StringTable.GetString(2006606931)
            script &= StringTable.GetString(2006607282)
            script &= StringTable.GetString(2006607253)
            script &= StringTable.GetString(2006607349)
            script &= StringTable.GetString(2006596761)
            ' affected takes whatever count _DB_ScriptExecute returns, so a return of 0 or any
            ' negative value makes the helper report False.
            affected = db._DB_ScriptExecute(script)
        Else
            ' Every helper starts its list with this same name entry, described as a non-null
            ' unsigned Int64. The branch needs this full list because it reaches the table only
            ' through _DB_FieldAddModify.
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006590915) : field.Type = TypeCode.Int64 : field.Unsigned = True : field.NotNull = True : fields.Add(field)
            ' Every Int32 column in these helpers carries the same TypeStr entry next to
            ' TypeCode.Int32, and most of them default to 0. This one is also marked Unsigned,
            ' which no other Int32 field here is.
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006607317) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.Unsigned = True : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006607166) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            ' DateTime columns get the number 0 as their default; Option Strict Off lets this and
            ' the other mixed default types compile, and _DB_FieldAddModify decides how the value
            ' is applied.
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006596373) : field.Type = TypeCode.DateTime : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006597522) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006587535) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006587643) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006588404) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006588131) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006588599) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006584708) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006587548) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006584436) : field.Type = TypeCode.DateTime : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006584763) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006607157) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006607143) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006587834) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            ' This is the only Double column in these helpers: it uses its own TypeStr entry and a
            ' Double literal default of 0.0 rather than the integer 0 used by the Int32 columns.
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006585689) : field.Type = TypeCode.Double : field.TypeStr = StringTable.GetString(2006607128) : field.DefaultValue = 0.0# : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006607117) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006607229) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            With field : .Name = StringTable.GetString(2006607210) : .Type = TypeCode.String : .TypeStr = StringTable.GetString(2006607197) : .Size = 5 : .DefaultValue = 0 : End With
            fields.Add(field)
            ' The Boolean from _DB_FieldAddModify is mapped to 1 or 0, so the single affected > 0
            ' test below decides both branches the same way.
            If db._DB_FieldAddModify(tableName, fields) = True Then affected = 1 Else affected = 0
        End If
        ' result starts False and only this test can change it. For example, a successful field
        ' call gives affected = 1, which yields True.
        If affected > 0 Then result = True
        ' The list is emptied once it has been consumed; nothing is passed out of the helper
        ' except the Boolean.
        fields.Clear()
        fields = Nothing
        builder.Clear()
        script = Nothing
        Return result

    End Function

    ''' <summary>
    ''' Handles a 12-column set, most of whose names are shared with EnsureRecordTable. It adds one
    ''' name of its own (set in the first With block) and one String column, and it leaves out the
    ''' Double and the additional DateTime fields.
    ''' </summary>
    Private Function EnsureTableFields(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean

        Dim result As Boolean = False
        Dim fields As New System.Collections.Generic.List(Of WelsaLio.Db.S_DBField)
        Dim script As String = String.Empty
        Dim field As WelsaLio.Db.S_DBField
        Dim affected As Int64
        Dim createTable As Boolean = True
        Dim builder As New System.Text.StringBuilder

        ' The same existence check as in the other helpers chooses between running the script and
        ' modifying fields.
        If db._DB_TableExist(tableName) = True Then createTable = False
        If createTable = True Then
            ' The script is built from fewer entries than in EnsureRecordTable but with the same
            ' opening and closing pattern. A few of its entries appear only here.
            script = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            script &= StringTable.GetString(2006607019)
            script &= StringTable.GetString(2006596342)
            script &= StringTable.GetString(2006606993)
            script &= StringTable.GetString(2006607091)
            script &= StringTable.GetString(2006607183)
            script &= StringTable.GetString(2006588021)
            script &= StringTable.GetString(2006607539)
            script &= StringTable.GetString(2006595739)
            script &= StringTable.GetString(2006589153)
            script &= StringTable.GetString(2006588988)
            script &= StringTable.GetString(2006607499)
            script &= StringTable.GetString(2006596761)
            affected = db._DB_ScriptExecute(script)
        Else
            ' The first entry reuses the shared name as a non-null unsigned Int64, as in the other
            ' two helpers.
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006590915) : field.Type = TypeCode.Int64 : field.Unsigned = True : field.NotNull = True : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006607166) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006596373) : field.Type = TypeCode.DateTime : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006584708) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006587548) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            ' A With block on a freshly created S_DBField sets the same four properties that the
            ' one-line statements set. This column's name entry is not used by the other helpers.
            field = New WelsaLio.Db.S_DBField
            With field
                .Name = StringTable.GetString(2006607598)
                .Type = TypeCode.Int32
                .TypeStr = StringTable.GetString(2006595127)
                .DefaultValue = 0
            End With
            fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006588404) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            ' This is the only String column of this helper: Size is 254 and the default is
            ' String.Empty, and no TypeStr is set, so the type comes from TypeCode.String and Size
            ' alone.
            field = New WelsaLio.Db.S_DBField
            With field
                .Name = StringTable.GetString(2006584392)
                .Type = TypeCode.String
                .Size = 254
                .DefaultValue = String.Empty
            End With
            fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006597522) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006587535) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006587643) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006588131) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.GetString(2006595127) : field.DefaultValue = 0 : fields.Add(field)
            ' The field list is submitted in one call and its Boolean becomes affected = 1 or 0,
            ' exactly as in EnsureRecordTable.
            If db._DB_FieldAddModify(tableName, fields) = True Then affected = 1 Else affected = 0
        End If
        If affected > 0 Then result = True
        fields.Clear()
        fields = Nothing
        builder.Clear()
        script = Nothing
        Return result

    End Function

    ''' <summary>
    ''' Keeps the smallest table of the three: in the existing-table branch it describes only the
    ''' shared Int64 key, a 100-character String and a Boolean.
    ''' </summary>
    Private Function EnsureFlagTable(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean

        Dim result As Boolean = False
        Dim fields As New System.Collections.Generic.List(Of WelsaLio.Db.S_DBField)
        Dim script As String = String.Empty
        Dim field As WelsaLio.Db.S_DBField
        Dim affected As Int64
        Dim createTable As Boolean = True
        Dim builder As New System.Text.StringBuilder

        If db._DB_TableExist(tableName) = True Then createTable = False
        If createTable = True Then
            ' The opening and closing entries are the same as in the other helpers, with only two
            ' pieces in between.
            script = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            script &= StringTable.GetString(2006582673)
            ' Unlike the other appends, this column name is passed through
            ' Database._DB_CharEnclose before it is concatenated. The name is the same entry that
            ' the field branch declares as the Boolean column, so both branches refer to that
            ' column by one string.
            script &= Database._DB_CharEnclose(StringTable.GetString(2006607587)) & StringTable.GetString(2006607573)
            script &= StringTable.GetString(2006596761)
            affected = db._DB_ScriptExecute(script)
        Else
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006590915) : field.Type = TypeCode.Int64 : field.Unsigned = True : field.NotNull = True : fields.Add(field)
            ' The String column gets Size 100 and an empty-string default; no TypeStr is set, just
            ' as for the String column in EnsureTableFields.
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006596245) : field.Type = TypeCode.String : field.Size = 100 : field.DefaultValue = String.Empty : fields.Add(field)
            ' Boolean is the declared type, with False as the default. The name matches the one
            ' enclosed in the script branch.
            field = New WelsaLio.Db.S_DBField : field.Name = StringTable.GetString(2006607587) : field.Type = TypeCode.Boolean : field.DefaultValue = False : fields.Add(field)
            If db._DB_FieldAddModify(tableName, fields) = True Then affected = 1 Else affected = 0
        End If
        ' As in the other helpers, True results only from a positive script count or a True result
        ' from _DB_FieldAddModify.
        If affected > 0 Then result = True
        fields.Clear()
        fields = Nothing
        builder.Clear()
        script = Nothing
        Return result

    End Function

End Class
