' Keeps four MySQL table layouts in place under caller-chosen names. Each private Ensure function
' runs the same steps: it asks _DB_TableExist whether the table is there. If the table is missing,
' it runs one CREATE TABLE script. If the table exists, it builds an S_DBField list describing the
' same columns and passes it to _DB_FieldAddModify. The outcome of either branch becomes a numeric
' flag, and the function returns True only when that flag is positive. The functions share no
' state and work only on the database object and table name they are given.
Partial Public Class CZelos

#Region "检测数据库表"
    ''' <summary>
    ''' Returns True when tableName was created, or when it already existed and _DB_FieldAddModify
    ''' accepted the column list. Otherwise it returns False. The columns are described twice: once
    ''' in the CREATE statement and once as S_DBField entries. The two must be edited together, or a
    ''' newly created table and an upgraded one will end up with different columns.
    ''' </summary>
    Private Function EnsureAuditTable2(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean
        Dim ret As Boolean = False
        Dim fieldList As List(Of WelsaLio.Db.S_DBField) = New List(Of WelsaLio.Db.S_DBField)
        Dim sql As String = String.Empty
        ' flag holds the result from either branch: the value returned by _DB_ScriptExecute on the
        ' create path, or 1/0 from _DB_FieldAddModify on the reconcile path.
        Dim flag As Int64
        Dim isexist = True
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder

        ' isexist stays True only when _DB_TableExist reports the table absent, which selects the
        ' CREATE TABLE branch. An existing table sets it False and sends control to the
        ' column-list branch.
        If (db._DB_TableExist(tableName) = True) Then isexist = False


        If (isexist = True) Then
            ' tableName goes between backticks directly in the SQL text, so it must be a bare
            ' identifier that contains no backtick of its own.
            sql = "CREATE TABLE `" & tableName & "` (`id` bigint unsigned NOT NULL AUTO_INCREMENT, "
            sql += "`playCount` bigint unsigned DEFAULT NULL, "
            sql += "`commentCount` bigint unsigned DEFAULT NULL, "
            sql += "`dmCount` bigint unsigned DEFAULT NULL, "
            sql += "`name` varchar(250) NOT NULL DEFAULT '', "
            sql += "`desc` varchar(250) NOT NULL DEFAULT '', "
            ' Because CTime defaults to current_timestamp, the server fills in the insert time
            ' when a row leaves this column out.
            sql += "`CTime` TIMESTAMP NOT NULL DEFAULT current_timestamp, "
            sql += "`LTime` TIMESTAMP NOT NULL DEFAULT 0, "
            sql += "`creator` INT NOT NULL DEFAULT 0, "
            sql += "`modifier` INT(4) NOT NULL DEFAULT 0, "
            sql += "PRIMARY KEY (`id`) ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE = utf8mb4_general_ci COMMENT=''"

            ' The create path counts as success only if _DB_ScriptExecute returns a value above
            ' zero, as tested further down.
            flag = db._DB_ScriptExecute(sql)
        Else
            Dim field As WelsaLio.Db.S_DBField = Nothing

            ' Each column gets a new S_DBField filled in and appended. The entries follow the
            ' column order of the CREATE statement above.
            field = New WelsaLio.Db.S_DBField
            field.Name = "id"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "playCount"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "commentCount"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "dmCount"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "name"
            field.Type = TypeCode.String
            field.Size = 250
            field.DefaultValue = String.Empty
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "desc"
            field.Type = TypeCode.String
            field.Size = 250
            field.DefaultValue = String.Empty
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "CTime"
            field.Type = TypeCode.DateTime
            field.NotNull = True
            field.TypeStr = "TIMESTAMP" 'Important
            field.DefaultValue = "current_timestamp"
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "LTime"
            field.Type = TypeCode.DateTime
            field.NotNull = True
            field.TypeStr = "TIMESTAMP" 'Important
            field.DefaultValue = 0
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "creator"
            field.Type = TypeCode.Int32
            field.TypeStr = "int(11)" 'Important
            field.DefaultValue = 0
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "modifier"
            field.Type = TypeCode.Int32
            field.TypeStr = "INT" 'Important
            field.DefaultValue = 0
            field.Size = 4
            fieldList.Add(field)

            ' The whole list goes to _DB_FieldAddModify in one call. Its Boolean result is turned
            ' into flag 1 or 0, so both branches share the single success test below.
            If (db._DB_FieldAddModify(tableName, fieldList) = True) Then
                flag = 1
            Else
                flag = 0
            End If
        End If

        ' Example: _DB_ScriptExecute returning 0 leaves ret False. A return of 1, or
        ' _DB_FieldAddModify returning True (flag 1), makes ret True.
        If (flag > 0) Then ret = True


        ' Clearing the list and dropping the locals does not change the outcome; the value
        ' returned depends only on ret.
        fieldList.Clear()
        fieldList = Nothing
        sb.Clear()
        sql = Nothing

        Return ret
    End Function

    ''' <summary>
    ''' Uses the same create-or-reconcile steps for a table holding an unsigned dmCount, a VTime
    ''' timestamp, six varchar(250) text columns that default to NULL, and BiliDesc. Returns True
    ''' only when the branch that runs yields a positive flag.
    ''' </summary>
    Private Function EnsureNoteTable(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean
        Dim ret As Boolean = False
        Dim fieldList As List(Of WelsaLio.Db.S_DBField) = New List(Of WelsaLio.Db.S_DBField)
        Dim sql As String = String.Empty
        Dim flag As Int64
        Dim isexist = True
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder

        If (db._DB_TableExist(tableName) = True) Then isexist = False


        If (isexist = True) Then
            sql = "CREATE TABLE `" & tableName & "` (`id` bigint unsigned NOT NULL AUTO_INCREMENT, "
            sql += "`dmCount` bigint unsigned DEFAULT NULL, "
            sql += "`VTime` TIMESTAMP DEFAULT current_timestamp, "
            sql += "`createBy` varchar(250) DEFAULT NULL, "
            sql += "`modifyBy` varchar(250) DEFAULT NULL, "
            sql += "`dataBy` varchar(250) DEFAULT NULL, "
            sql += "`relateBy` varchar(250) DEFAULT NULL, "
            sql += "`SerieBy` varchar(250) DEFAULT NULL, "
            sql += "`SearchByPublish` varchar(250) DEFAULT NULL, "
            ' BiliDesc is the only column in this table declared NOT NULL besides id. Its ''
            ' default lets inserts leave it out.
            sql += "`BiliDesc` varchar(50) NOT NULL DEFAULT '', "
            sql += "PRIMARY KEY (`id`) ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE = utf8mb4_general_ci COMMENT=''"

            ' The CREATE script runs only when the table is absent; an existing table is never
            ' dropped or recreated here.
            flag = db._DB_ScriptExecute(sql)
        Else
            Dim field As WelsaLio.Db.S_DBField = Nothing

            field = New WelsaLio.Db.S_DBField
            field.Name = "id"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "dmCount"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "VTime"
            field.Type = TypeCode.DateTime
            field.TypeStr = "TIMESTAMP" 'Important
            field.DefaultValue = "current_timestamp"
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "createBy"
            field.Type = TypeCode.String
            ' These text columns give their SQL type literally through TypeStr, matching the
            ' varchar(250) in the CREATE statement. BiliDesc below uses Size 50 instead.
            field.TypeStr = "varchar(250)"
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "modifyBy"
            field.Type = TypeCode.String
            field.TypeStr = "varchar(250)"
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "dataBy"
            field.Type = TypeCode.String
            field.TypeStr = "varchar(250)"
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "relateBy"
            field.Type = TypeCode.String
            field.TypeStr = "varchar(250)"
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "SerieBy"
            field.Type = TypeCode.String
            field.TypeStr = "varchar(250)"
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "SearchByPublish"
            field.Type = TypeCode.String
            field.TypeStr = "varchar(250)"
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "BiliDesc"
            field.Type = TypeCode.String
            field.Size = 50
            field.DefaultValue = String.Empty
            fieldList.Add(field)

            ' A False from _DB_FieldAddModify becomes flag 0, so the function returns False.
            If (db._DB_FieldAddModify(tableName, fieldList) = True) Then
                flag = 1
            Else
                flag = 0
            End If
        End If

        If (flag > 0) Then ret = True


        fieldList.Clear()
        fieldList = Nothing
        sb.Clear()
        sql = Nothing

        Return ret
    End Function

    ''' <summary>
    ''' Creates or reconciles a table of money records: unsigned sourceType, discoveryTime and uid;
    ''' a userName of up to 45 characters; a face number; and three decimal(15,3) amounts. The
    ''' success rule is the same as in the other Ensure functions.
    ''' </summary>
    Private Function EnsureAmountTable(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean
        Dim ret As Boolean = False
        Dim fieldList As List(Of WelsaLio.Db.S_DBField) = New List(Of WelsaLio.Db.S_DBField)
        Dim sql As String = String.Empty
        Dim flag As Int64
        Dim isexist = True
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder

        If (db._DB_TableExist(tableName) = True) Then isexist = False


        If (isexist = True) Then
            sql = "CREATE TABLE `" & tableName & "` (`id` bigint unsigned NOT NULL AUTO_INCREMENT, "
            ' sourceType is NOT NULL and has no default, so every INSERT into a table created here
            ' must supply it.
            sql += "`sourceType` bigint unsigned NOT NULL, "
            sql += "`discoveryTime` bigint unsigned DEFAULT NULL, "
            sql += "`uid` bigint unsigned DEFAULT NULL, "
            sql += "`userName` varchar(45) DEFAULT NULL, "
            sql += "`face` int(10) unsigned DEFAULT '0', "
            ' decimal(15,3) keeps 15 digits, 3 of them after the point. The largest storable
            ' amount is therefore 999999999999.999, and a value such as 12.3456 is stored rounded
            ' to 12.346.
            sql += "`totalMoney` decimal(15,3) DEFAULT '0.000', "
            sql += "`useMoney` decimal(15,3) DEFAULT '0.000', "
            sql += "`donate` decimal(15,3) DEFAULT '0.000', "
            sql += "PRIMARY KEY (`id`) ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE = utf8mb4_general_ci COMMENT=''"

            flag = db._DB_ScriptExecute(sql)
        Else
            Dim field As WelsaLio.Db.S_DBField = Nothing

            field = New WelsaLio.Db.S_DBField
            field.Name = "id"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "sourceType"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "discoveryTime"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "uid"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            fieldList.Add(field)

            ' userName uses Size 45 to match varchar(45) in the CREATE statement.
            field = New WelsaLio.Db.S_DBField
            field.Name = "userName"
            field.Type = TypeCode.String
            field.Size = 45
            field.DefaultValue = String.Empty
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "face"
            field.Type = TypeCode.Int32
            field.TypeStr = "int(11)"
            field.DefaultValue = 0
            fieldList.Add(field)

            ' Each money column is described as decimal(15,3) through TypeStr, with a default of 0
            ' to match the '0.000' default in the CREATE statement.
            field = New WelsaLio.Db.S_DBField
            field.Name = "totalMoney"
            field.Type = TypeCode.Decimal
            field.TypeStr = "decimal(15,3)"
            field.DefaultValue = 0
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "useMoney"
            field.Type = TypeCode.Decimal
            field.TypeStr = "decimal(15,3)"
            field.DefaultValue = 0
            fieldList.Add(field)

            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "donate"
            field.Type = TypeCode.Decimal
            field.TypeStr = "decimal(15,3)"
            field.DefaultValue = 0
            fieldList.Add(field)

            ' When reconciling, only _DB_FieldAddModify's Boolean matters, since it decides
            ' between flag 1 and 0.
            If (db._DB_FieldAddModify(tableName, fieldList) = True) Then
                flag = 1
            Else
                flag = 0
            End If
        End If

        If (flag > 0) Then ret = True


        fieldList.Clear()
        fieldList = Nothing
        sb.Clear()
        sql = Nothing

        Return ret
    End Function

    ''' <summary>
    ''' Creates or reconciles a table of quote records. It has three 255-character text columns
    ''' (QuoteID and its create and modify times, both held as text), a CTime insert timestamp, and
    ''' three integer BUse columns that default to 0.
    ''' </summary>
    Private Function EnsureLogTable3(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean
        Dim ret As Boolean = False
        Dim fieldList As List(Of WelsaLio.Db.S_DBField) = New List(Of WelsaLio.Db.S_DBField)
        Dim sql As String = String.Empty
        Dim flag As Int64
        Dim isexist = True
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder

        If (db._DB_TableExist(tableName) = True) Then isexist = False


        If (isexist = True) Then
            sql = "CREATE TABLE `" & tableName & "` (`id` bigint unsigned NOT NULL AUTO_INCREMENT, "
            sql += "`QuoteID` varchar(255) NOT NULL DEFAULT '', "
            ' QuoteCreateTime and QuoteModifyTime are varchar rather than TIMESTAMP. The database
            ' therefore does no date checking on them, and they sort as strings, so "2" orders
            ' after "10".
            sql += "`QuoteCreateTime` varchar(255) NOT NULL DEFAULT '', "
            sql += "`QuoteModifyTime` varchar(255) NOT NULL DEFAULT '', "
            ' CTime is NOT NULL with a current_timestamp default, so the server stamps each row at
            ' insert time.
            sql += "`CTime` TIMESTAMP NOT NULL DEFAULT current_timestamp, "
            sql += "`BUseProp` int(10) unsigned DEFAULT '0', "
            sql += "`BUseSticker` int(10) unsigned DEFAULT '0', "
            sql += "`BUseGift` int(10) unsigned DEFAULT '0', "
            sql += "PRIMARY KEY (`id`) ) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE = utf8mb4_general_ci COMMENT=''"

            flag = db._DB_ScriptExecute(sql)
        Else
            Dim field As WelsaLio.Db.S_DBField = Nothing

            field = New WelsaLio.Db.S_DBField
            field.Name = "id"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fieldList.Add(field)

            ' The Quote text fields use Size 255 with an empty default, mirroring varchar(255) NOT
            ' NULL DEFAULT '' in the CREATE statement.
            field = New WelsaLio.Db.S_DBField
            field.Name = "QuoteID"
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "QuoteCreateTime"
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "QuoteModifyTime"
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "CTime"
            field.Type = TypeCode.DateTime
            field.NotNull = True
            field.TypeStr = "TIMESTAMP" 'Important
            field.DefaultValue = "current_timestamp"
            fieldList.Add(field)

            ' The three BUse fields each get DefaultValue 0, matching the '0' default declared in
            ' the CREATE statement.
            field = New WelsaLio.Db.S_DBField
            field.Name = "BUseProp"
            field.Type = TypeCode.Int32
            field.TypeStr = "int(11)"
            field.DefaultValue = 0
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "BUseSticker"
            field.Type = TypeCode.Int32
            field.TypeStr = "int(11)"
            field.DefaultValue = 0
            fieldList.Add(field)

            field = New WelsaLio.Db.S_DBField
            field.Name = "BUseGift"
            field.Type = TypeCode.Int32
            field.TypeStr = "int(11)"
            field.DefaultValue = 0
            fieldList.Add(field)

            If (db._DB_FieldAddModify(tableName, fieldList) = True) Then
                flag = 1
            Else
                flag = 0
            End If
        End If

        ' Example: if the table was absent and _DB_ScriptExecute returned 0, flag stays 0 and the
        ' function returns False even though no exception occurred here.
        If (flag > 0) Then ret = True


        fieldList.Clear()
        fieldList = Nothing
        sb.Clear()
        sql = Nothing

        Return ret
    End Function

#End Region


End Class
