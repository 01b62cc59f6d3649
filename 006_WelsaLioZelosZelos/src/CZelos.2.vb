' Makes sure a database table with a fixed column layout exists and reports whether anything was
' changed. The method first asks `_DB` whether the table exists, and that check picks one of two
' branches. If the table is missing, it builds a CREATE TABLE script line by line and runs it.
' When that succeeds, it inserts a seed row and sets the table comment to the current time. If the
' table is present, it builds a list of S_DBField descriptors and passes the whole list to
' `_DB._DB_FieldAddModify`. Both branches reduce their outcome to `_Rst`, and a positive `_Rst`
' turns into a True return.
Imports WelsaLio.Db

Partial Public Class CZelos

#Region "数据库和表"
    ''' <summary>
    ''' 创建新表
    ''' </summary>
    Private Function EnsureTableCreated(ByRef _DB As CDatabase, ByVal pTableName As String) As Boolean
        Dim _sql As Text.StringBuilder
        ' Holds the outcome of whichever branch ran, and only a value above zero counts as a
        ' change. In the create branch it is first the script result and may then be overwritten
        ' by the seed/comment command result. For example, if the script returns 1 and the
        ' follow-up command returns 0, the method returns False.
        Dim _Rst As Long = 0
        ' Filled only in the existing-table branch. Each column gets a freshly created S_DBField
        ' before its properties are set, so no setting from the previous column carries over.
        Dim _FieldList As New List(Of S_DBField)
        Dim _FieldData As S_DBField

        Dim _Changed As Boolean = False
        ' Starts as True but is replaced at once by the existence check, so that check alone
        ' decides the branch.
        Dim _NeedCreate As Boolean = True

        Dim _CommandSQL As System.Text.StringBuilder

        _sql = New System.Text.StringBuilder
        _CommandSQL = New Text.StringBuilder

        ' An existing table is never recreated or seeded. It only goes through the field
        ' add/modify path, which leaves existing rows in place.
        _NeedCreate = Not _DB._DB_TableExist(pTableName)

        If _NeedCreate Then
            _sql.Clear()
            ' The table name goes into the script exactly as passed. The column definitions
            ' follow, each ending in a comma and a line break, so the appended pieces form one
            ' continuous definition list.
            _sql.Append("CREATE TABLE " & pTableName & "(" & vbNewLine)
            _sql.Append("  `RNG` int(64) NOT NULL ," & vbNewLine)
            _sql.Append("  `Fits` int        DEFAULT 0 ," & vbNewLine)
            _sql.Append("  `Guard` int    DEFAULT 0 ," & vbNewLine)
            _sql.Append("  `Storm` int        DEFAULT 0 ," & vbNewLine)
            ' Fragments from `StringTable.dje_z7KKR9JB5_ejd` are placed in the same sequence as
            ' the literal lines, so their order relative to the literal lines is part of the
            ' generated statement.
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006592188))
            _sql.Append("  `LT` varchar(254)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `Data` varchar(254)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `U1` varchar(254)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `U2` varchar(254)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `GIFT` varchar(254)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `giftint` int        DEFAULT 0 ," & vbNewLine)
            _sql.Append("  `Silver` int        DEFAULT 0 ," & vbNewLine)
            _sql.Append("  `Start` datetime DEFAULT ('1900-1-1 00:00:00') ," & vbNewLine)
            _sql.Append("  `SW` datetime DEFAULT ('1900-1-1 00:00:00') ," & vbNewLine)
            _sql.Append("  `Name` varchar(254)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `Channel` varchar(254)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `Times` int     DEFAULT 0 ," & vbNewLine)
            _sql.Append("  `IP` varchar(200)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `bIP` varchar(200)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `EUID` varchar(200)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `Professional` int        DEFAULT 0 ," & vbNewLine)
            _sql.Append("  `Coupon_Token` varchar(200)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `Coupon_CodeRule` varchar(200)        DEFAULT '' ," & vbNewLine)
            _sql.Append("  `Coupon_Data` varchar(200)        DEFAULT '' ," & vbNewLine)

            ' These three coupon columns declare a type with no DEFAULT clause, unlike most
            ' columns above them.
            _sql.Append("  `Coupon_Account` varchar(200)            ," & vbNewLine)
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006594678))
            _sql.Append("  `Coupon_Token Time` varchar(200)            ," & vbNewLine)
            _sql.Append("  `Coupon_Apply Time` varchar(200)            ," & vbNewLine)
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006594974))
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006595069))
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006595032))
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006594867))
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006594824))
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006594923))
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006594890))
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006595248))
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006595222))
            ' This is the last piece appended before the script is executed. Nothing else is added
            ' to `_sql` afterwards.
            _sql.Append(StringTable.dje_z7KKR9JB5_ejd(2006591542))

            '创建表
            '------------------------------
            _Rst = _DB._DB_ScriptExecute(_sql.ToString())

            ' The seed row and comment are written only when the create script reports a positive
            ' result. Otherwise `_Rst` keeps the script's non-positive value and the method
            ' returns False.
            If _Rst > 0 Then

                _CommandSQL.Clear()
                ' The insert names the `Memo` column, so the created table has to contain that
                ' column for the statement to succeed. The table name is passed through
                ' `_DB._DB_CharEnclose` here.
                _CommandSQL.AppendFormat("INSERT INTO {0}(`Memo`) VALUES({1})", _DB._DB_CharEnclose(pTableName), "'Adv_RNG'")
                ' The two statements are joined with a semicolon and sent in a single command. The
                ' comment text is the current time, formatted with a pattern from `StringTable`
                ' and converted by `_Conv_DataToStr`.
                _CommandSQL.AppendFormat(";ALTER TABLE {0} COMMENT {1}", _DB._DB_CharEnclose(pTableName), _DB._Conv_DataToStr(Date.Now.ToString(StringTable.dje_z7KKR9JB5_ejd(2006595298))))
                ' This result replaces the create-script result, so in this branch the return
                ' value depends on the seed/comment command.
                _Rst = _DB._DB_CommandExecute(_CommandSQL.ToString())
            End If

        Else
            '字段创建
            '------------------------------
            _FieldData = New S_DBField
            ' RNG is the only descriptor here marked NotNull. It is unsigned 64-bit with no
            ' default, in line with the NOT NULL `int(64)` definition in the create script.
            _FieldData.Name = "RNG"
            _FieldData.Type = TypeCode.Int64
            _FieldData.Unsigned = True
            _FieldData.NotNull = True

            _FieldList.Add(_FieldData)


            ' Integer columns in this list set `TypeStr` to "int" and a default of 0. String
            ' columns set a Size and an empty default, except the ones further down that give a
            ' full `TypeStr` such as "varchar(200)" and no default.
            _FieldData = New S_DBField
            _FieldData.Name = "Fits"
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = "int"
            _FieldData.DefaultValue = 0

            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "Guard"
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = "int"
            _FieldData.DefaultValue = 0

            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "Storm"
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = "int"
            _FieldData.DefaultValue = 0

            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            ' The column name comes from `StringTable`, and so do several later names and type
            ' strings. Changing the table entry changes what `_DB_FieldAddModify` is asked to add
            ' or modify.
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006595198)
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = "int"
            _FieldData.DefaultValue = 0

            _FieldList.Add(_FieldData)


            ' LT, data, U1, U2 and GIFT all share size 254 with an empty default, matching the
            ' varchar(254) columns of the create script.
            _FieldData = New S_DBField
            _FieldData.Name = "LT"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 254
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "data"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 254
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "U1"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 254
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "U2"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 254
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "GIFT"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 254
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "giftint"
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = "int"
            _FieldData.DefaultValue = 0

            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "Silver"
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = "int"
            _FieldData.DefaultValue = 0

            _FieldList.Add(_FieldData)


            ' Start and sw are DateTime descriptors whose `DefaultValue` is the integer 0, so how
            ' they are rendered is left to `_DB_FieldAddModify`.
            _FieldData = New S_DBField
            _FieldData.Name = "Start"
            _FieldData.Type = TypeCode.DateTime
            _FieldData.DefaultValue = 0
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "sw"
            _FieldData.Type = TypeCode.DateTime
            _FieldData.DefaultValue = 0
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            ' These two column names are used exactly as written, and the create branch does not
            ' list them among its literal lines.
            _FieldData.Name = "vipahiyadiyenigcnf"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 254
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)


            _FieldData = New S_DBField
            _FieldData.Name = "uwatefuigndyaowenhdg"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 254
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)
            _FieldData = New S_DBField
            ' Channel is declared Int32, but its `TypeStr` is read from `StringTable` rather than
            ' given as "int".
            _FieldData.Name = "Channel"
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006591961)
            _FieldData.DefaultValue = 0
            _FieldList.Add(_FieldData)


            ' IP, bIP and EUID use size 200 instead of 254, matching the varchar(200) lengths in
            ' the create script.
            _FieldData = New S_DBField
            _FieldData.Name = "IP"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 200
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "bIP"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 200
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "EUID"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 200
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)


            _FieldData = New S_DBField
            _FieldData.Name = "Professional"
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = "int"
            _FieldData.DefaultValue = 0
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "Coupon_Token"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 200
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)

            ' Coupon_CodeRule and Coupon_Data rely on `TypeStr` alone for their SQL type and leave
            ' Size and `DefaultValue` unset.
            _FieldData = New S_DBField
            _FieldData.Name = "Coupon_CodeRule"
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "Coupon_Data"
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "Coupon_Account"
            _FieldData.Type = TypeCode.String
            _FieldData.Size = 200
            _FieldData.DefaultValue = String.Empty
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            ' "Coupon_Toen Time" and "Coupon_Token Time" are separate names, so both are passed on
            ' as distinct columns.
            _FieldData.Name = "Coupon_Toen Time"
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = "int"
            _FieldData.DefaultValue = 0
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "Coupon_Token Time"
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = "Coupon_Apply Time"
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            ' `Memo` appears in this list, so an existing table gets the column that the create
            ' branch's seed insert writes to.
            _FieldData = New S_DBField
            _FieldData.Name = "Memo"
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006593763)
            _FieldData.Type = TypeCode.Int32
            _FieldData.TypeStr = "int"
            ' This is the only field with a non-zero default, 30.
            _FieldData.DefaultValue = 30
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006593742)
            ' The Decimal column takes its precise SQL type from `StringTable` through `TypeStr`.
            _FieldData.Type = TypeCode.Decimal
            _FieldData.TypeStr = StringTable.dje_z7KKR9JB5_ejd(2006593732)
            _FieldData.DefaultValue = 0
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            ' Like RNG, these two are unsigned 64-bit, but they have a default of 0 and no NotNull
            ' flag.
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006593584)
            _FieldData.Type = TypeCode.Int64
            _FieldData.Unsigned = True
            _FieldData.DefaultValue = 0
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006593572)
            _FieldData.Type = TypeCode.Int64
            _FieldData.Unsigned = True
            _FieldData.DefaultValue = 0
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006593558)
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006593663)
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006593636)
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006593616)
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            _FieldData = New S_DBField
            _FieldData.Name = StringTable.dje_z7KKR9JB5_ejd(2006593980)
            _FieldData.Type = TypeCode.String
            _FieldData.TypeStr = "varchar(200)"
            _FieldList.Add(_FieldData)

            ' The whole list goes to `_DB_FieldAddModify` in one call. Its Boolean result is
            ' mapped to 1 or 0, so the shared check below treats both branches the same way.
            If _DB._DB_FieldAddModify(pTableName, _FieldList) Then
                _Rst = 1
            Else
                _Rst = 0
            End If

        End If

        ' A single test covers both branches. In the create branch a negative or zero command
        ' result counts as no change, just like a failed field update.
        If _Rst > 0 Then
            _Changed = True
        End If

        ' Assigning to the function name sets the return value without leaving the function, so
        ' the cleanup lines below still run.
        EnsureTableCreated = _Changed

        ' Clearing and releasing the list and both builders happens after the result is fixed and
        ' does not affect what is returned.
        _FieldList.Clear()
        _FieldList = Nothing
        _CommandSQL.Clear()
        _CommandSQL = Nothing
        _sql.Clear()
        _sql = Nothing

    End Function
#End Region

End Class
