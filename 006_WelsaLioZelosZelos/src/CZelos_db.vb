' Ensures that caller-named database tables exist with a fixed layout, through three private
' CZelos functions that share one pattern. Each function asks the CDatabase whether the table
' exists. If it does not, the function joins StringTable pieces around tableName and runs the
' result through _DB_ScriptExecute. If it does, the function builds a list of S_DBField entries
' and passes it to _DB_FieldAddModify. Either outcome is turned into a count, so one count > 0
' test gives the Boolean result; the functions touch no class state, only the database passed in.
Imports WelsaLio.Db

Partial Public Class CZelos

#Region "私有成员 - 数据库初始化"
    ''' <summary>
    ''' [数据模型]
    ''' </summary>
    Private Function EnsureSessionTable(ByRef database As WelsaLio.Db.CDatabase, tableName As String) As Boolean
        ' Returns True when the table was created by a script that reported a count above zero, or
        ' already existed and _DB_FieldAddModify returned True; exceptions from the database calls
        ' are not caught here and skip the cleanup at the end.
        Dim sql As String
        Dim fields As List(Of WelsaLio.Db.S_DBField)
        Dim field As WelsaLio.Db.S_DBField
        Dim count As Int64
        Dim result As Boolean = False

        '初始化空间
        fields = New List(Of WelsaLio.Db.S_DBField)
        sql = String.Empty
        ' isNew starts True and is cleared only when _DB_TableExist reports the table, so exactly
        ' one of the two branches below runs per call.
        Dim isNew = True

        Dim builder As New System.Text.StringBuilder

        '查询表是否存在
        If database._DB_TableExist(tableName) Then
            isNew = False
        End If

        If isNew Then

            ' The script joins StringTable pieces with tableName placed between the first two, so
            ' the same layout can be applied to any name the caller passes; the opening pair and
            ' the final piece use the same keys in all three functions.
            sql = StringTable.Text(2006592904) & tableName & StringTable.Text(2006593965)

            sql &= StringTable.Text(2006588460)
            sql &= StringTable.Text(2006588425)
            sql &= StringTable.Text(2006588519)
            sql &= StringTable.Text(2006588480)
            sql &= StringTable.Text(2006596761)

            ' The count from _DB_ScriptExecute becomes the result: only a value above zero leads
            ' to True, so a script that runs but reports zero gives False.
            count = database._DB_ScriptExecute(sql)

        Else

            '--------------------
            'id
            '--------------------
            field = New WelsaLio.Db.S_DBField
            ' Each entry starts from a fresh New, so settings such as Unsigned, NotNull or TypeStr
            ' from the previous entry never carry into the next one; this first entry has the same
            ' name key and settings in all three functions.
            field.Name = StringTable.Text(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006588599)
            field.Type = TypeCode.Int32
            ' Every Int32 entry in this function shares TypeStr key 2006595127 and a default of 0.
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006588830)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006585904)
            ' The one Decimal entry has its own TypeStr key and also defaults to 0.
            field.Type = TypeCode.Decimal
            field.TypeStr = StringTable.Text(2006593732)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006588816)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            ' The field list is applied only to a table that already exists; its Boolean becomes
            ' count 1 or 0 so the shared count > 0 test below decides the return value for both
            ' branches.
            If database._DB_FieldAddModify(tableName, fields) = True Then
                count = 1
            Else
                count = 0
            End If

        End If

        ' For example, a script count of 3 gives True, a count of 0 gives False, and a successful
        ' field update (count 1) gives True.
        If count > 0 Then
            result = True
        End If

        ''释放空间
        fields.Clear()
        ' The list and the script text are released on both branches before returning; nothing is
        ' kept between calls.
        fields = Nothing
        builder.Clear()

        sql = Nothing
        Return result
    End Function

    ''' <summary>
    ''' [数据模型]
    ''' </summary>
    Private Function EnsureRecordTable3(ByRef database As WelsaLio.Db.CDatabase, tableName As String) As Boolean
        ' Same exist-or-create pattern as EnsureSessionTable, with a script of 26 appended pieces
        ' and a list of 26 field entries.
        Dim sql As String
        Dim fields As List(Of WelsaLio.Db.S_DBField)
        Dim field As WelsaLio.Db.S_DBField
        Dim count As Int64
        Dim result As Boolean = False

        '初始化空间
        fields = New List(Of WelsaLio.Db.S_DBField)
        sql = String.Empty
        Dim isNew = True

        Dim builder As New System.Text.StringBuilder

        '查询表是否存在
        If database._DB_TableExist(tableName) Then
            isNew = False
        End If

        If isNew Then

            ' Uses the same opening pieces around tableName as the other two functions; only the
            ' body pieces differ.
            sql = StringTable.Text(2006592904) & tableName & StringTable.Text(2006593965)

            sql &= StringTable.Text(2006588803)
            sql &= StringTable.Text(2006588889)
            sql &= StringTable.Text(2006588724)
            sql &= StringTable.Text(2006593991)
            sql &= StringTable.Text(2006585895)
            sql &= StringTable.Text(2006585959)
            sql &= StringTable.Text(2006585931)
            sql &= StringTable.Text(2006588687)
            sql &= StringTable.Text(2006588783)
            sql &= StringTable.Text(2006588746)
            sql &= StringTable.Text(2006589099)
            sql &= StringTable.Text(2006589059)
            sql &= StringTable.Text(2006589153)
            sql &= StringTable.Text(2006588988)
            sql &= StringTable.Text(2006588955)
            sql &= StringTable.Text(2006589038)
            sql &= StringTable.Text(2006593354)
            sql &= StringTable.Text(2006591653)
            sql &= StringTable.Text(2006589014)
            sql &= StringTable.Text(2006589357)
            sql &= StringTable.Text(2006589314)
            sql &= StringTable.Text(2006595835)
            sql &= StringTable.Text(2006589417)
            sql &= StringTable.Text(2006589384)
            sql &= StringTable.Text(2006589220)
            sql &= StringTable.Text(2006596761)

            count = database._DB_ScriptExecute(sql)

        Else

            '--------------------
            'id
            '--------------------
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            ' Unsigned Int64 like the first entry, but without NotNull and with a default of 0.
            field.Name = StringTable.Text(2006589305)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006589288)
            field.Type = TypeCode.Int32
            ' Int32 entries in this function use one of two TypeStr keys, 2006591961 or
            ' 2006595127, each with a default of 0 except where noted.
            field.TypeStr = StringTable.Text(2006591961)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006582444)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006591961)
            ' Unlike the other entries with key 2006591961, this one is also marked Unsigned.
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006596851)
            field.Type = TypeCode.String
            ' String entries here carry a Size of 30, 254, 100 or 20000; all but the 20000 one
            ' default to an empty string.
            field.Size = 30
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006588599)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006588580)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006588569)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006589272)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006589257)
            ' DateTime entries default to the number 0 rather than a date; how that value becomes
            ' a column default is left to _DB_FieldAddModify.
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587576)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587565)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587548)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006591961)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587535)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587643)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006583772)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006591961)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587623)
            field.Type = TypeCode.String
            ' This String entry sets a TypeStr instead of a Size and has no default value.
            field.TypeStr = StringTable.Text(2006595431)
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006591894)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006591877)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587605)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587587)
            field.Type = TypeCode.String
            field.Size = 100
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587443)
            field.Type = TypeCode.String
            ' The largest String entry in the list, and unlike the smaller ones it gets no
            ' DefaultValue.
            field.Size = 20000
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006595885)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006591961)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587430)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587414)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            ' 86400000 is 24 × 60 × 60 × 1000, so the default is one day expressed in
            ' milliseconds.
            field.DefaultValue = 86400000 '一天
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006587400)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006591961)
            field.DefaultValue = 0
            fields.Add(field)

            ' A False from _DB_FieldAddModify makes the function return False even though the
            ' table exists.
            If database._DB_FieldAddModify(tableName, fields) = True Then
                count = 1
            Else
                count = 0
            End If

        End If

        If count > 0 Then
            result = True
        End If

        ''释放空间
        fields.Clear()
        fields = Nothing
        builder.Clear()

        sql = Nothing
        Return result
    End Function

    ''' <summary>
    ''' [数据模型]
    ''' </summary>
    Private Function EnsureAuditTable(ByRef database As WelsaLio.Db.CDatabase, tableName As String) As Boolean
        ' Smallest of the three: a two-piece script body and a three-entry field list, with the
        ' same exist-or-create branches and the same count-to-Boolean mapping.
        Dim sql As String
        Dim fields As List(Of WelsaLio.Db.S_DBField)
        Dim count As Int64
        Dim result As Boolean = False

        '初始化空间
        fields = New List(Of WelsaLio.Db.S_DBField)
        sql = String.Empty
        Dim field As WelsaLio.Db.S_DBField
        Dim isNew = True

        Dim builder As New System.Text.StringBuilder

        '查询表是否存在
        If database._DB_TableExist(tableName) Then
            isNew = False
        End If

        If isNew Then

            sql = StringTable.Text(2006592904) & tableName & StringTable.Text(2006593965)

            sql &= StringTable.Text(2006587510)
            sql &= StringTable.Text(2006587479)
            sql &= StringTable.Text(2006596761)

            count = database._DB_ScriptExecute(sql)

        Else

            '--------------------
            'id
            '--------------------
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            ' This Int32 entry combines the shared TypeStr key 2006595127 with Unsigned, unlike
            ' the Int32 entries of EnsureSessionTable.
            field.Name = StringTable.Text(2006587834)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.Text(2006595127)
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.Text(2006596373)
            field.Type = TypeCode.DateTime
            ' The only DateTime entry in this file that also sets a TypeStr.
            field.TypeStr = StringTable.Text(2006587816)
            field.DefaultValue = 0
            fields.Add(field)

            ' The update outcome is mapped to count 1 or 0 exactly as in the other two functions.
            If database._DB_FieldAddModify(tableName, fields) = True Then
                count = 1
            Else
                count = 0
            End If

        End If

        If count > 0 Then
            result = True
        End If

        ''释放空间
        fields.Clear()
        fields = Nothing
        builder.Clear()

        sql = Nothing
        ' False covers both a zero script count and a failed field update, so callers cannot tell
        ' those cases apart from the result alone.
        Return result
    End Function
#End Region

End Class
