' Four private routines of CZelos each make sure one named MySQL table exists with the columns a
' caller expects, and each handles a different table layout. Every routine asks CDatabase whether
' the table is present. If it is not, the routine builds and runs a CREATE TABLE statement; if it
' is, it builds a list of S_DBField column descriptors and passes it to _DB_FieldAddModify. Both
' paths leave a Long in result, and the routine returns True only when that value is above zero.
' The CREATE statements and the descriptor lists do not name the same columns, so some columns
' reach the database only on a call that finds the table already there.
Imports System.Text
Imports WelsaLio.Db

Partial Public Class CZelos

    '切片检查

    Private Function EnsureStatsTable(ByRef db As CDatabase, tableName As String) As Boolean
        ' Sets up a table keyed by ID that holds room, item, asset and owner IDs and gift count
        ' and price; the descriptor list also names Gift_Sent and Time_Liv, which the CREATE
        ' statement leaves out.
        Dim table As List(Of S_DBField)
        Dim sql As String
        ' Starts at 0; set from the row count returned by _DB_ScriptExecute on the create path, or
        ' to 1 or 0 from _DB_FieldAddModify on the check path.
        Dim result As Long
        Dim ret As Boolean = False
        table = New List(Of S_DBField)
        sql = String.Empty

        ' Stays True unless _DB_TableExist reports the table, so any other answer sends control
        ' down the create path.
        Dim tableNotExist = True
        Dim sbSql = New StringBuilder()

        If db._DB_TableExist(tableName) Then
            tableNotExist = False
        End If

        If tableNotExist Then
            '=========2020-07-05 17:24:03 Clip===========
            sql = "CREATE TABLE `" & Replace(tableName, "`", "``") & "` ("
            sql = sql & "`ID` bigint(20) unsigned NOT NULL,"
            sql = sql & "`Time` datetime NOT NULL,"
            sql = sql & "`Time_Off` datetime NOT NULL,"
            sql = sql & "`RoomID` bigint(20) unsigned,"
            sql = sql & "`RoomID_Liv` bigint(20) unsigned,"
            sql = sql & "`ItemID` bigint(20) unsigned,"
            sql = sql & "`ItemName` varchar(100) DEFAULT '',"
            sql = sql & "`AssetID` bigint(20) unsigned,"
            sql = sql & "`OwnerID` bigint(20) unsigned,"
            sql = sql & "`OwnerID_Liv` bigint(20) unsigned,"
            sql = sql & "`Gift_Count` bigint(20) unsigned,"
            sql = sql & "`Gift_Price` bigint(20) unsigned,"
            ' ID is the only key declared, so rows are unique by ID and no other column gets an
            ' index from this statement.
            sql = sql & "PRIMARY KEY (`ID`)"
            ' Every table these routines create uses InnoDB and utf8mb4, so varchar lengths such
            ' as ItemName's 100 count characters of that charset.
            sql = sql & ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;"
            '=========2020-07-05 17:24:03 Clip===========
            result = db._DB_ScriptExecute(sql)
        Else
            Dim s As S_DBField

            ' Assigning Nothing to the structure resets every member to its default, so Unsigned,
            ' NotNull, TypeStr or DefaultValue set for one column cannot carry into the next;
            ' without these resets, for example, ItemID would inherit NotNull from ID.
            s = Nothing
            s.Name = "ID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.NotNull = True
            table.Add(s)

            s = Nothing
            s.Name = "ItemID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            table.Add(s)

            s = Nothing
            s.Name = "AssetID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            table.Add(s)

            s = Nothing
            s.Name = "Time"
            s.Type = TypeCode.DateTime
            s.DefaultValue = 0
            table.Add(s)


            s = Nothing
            s.Name = "Time_Off"
            s.Type = TypeCode.DateTime
            s.DefaultValue = 0
            table.Add(s)

            ' Count and price columns pair TypeCode.Decimal with a TypeStr of bigint(20), and this
            ' pairing recurs in every routine below.
            s = Nothing
            s.Name = "Gift_Count"
            s.Type = TypeCode.Decimal
            s.TypeStr = "bigint(20)"
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "Gift_Price"
            s.Type = TypeCode.Decimal
            s.TypeStr = "bigint(20)"
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "ItemName"
            s.Type = TypeCode.String
            s.TypeStr = "varchar(100)"
            s.DefaultValue = String.Empty
            table.Add(s)

            ' Gift_Sent and the next column, Time_Liv, appear only in this list, so a table
            ' created by this routine first receives them on a later call that takes this branch.
            s = Nothing
            s.Name = "Gift_Sent"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            table.Add(s)

            s = Nothing
            s.Name = "Time_Liv"
            s.Type = TypeCode.DateTime
            s.TypeStr = "datetime"
            table.Add(s)

            s = Nothing
            s.Name = "OwnerID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "RoomID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "OwnerID_Liv"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "RoomID_Liv"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.DefaultValue = 0
            table.Add(s)

                ' True becomes result 1 and False becomes 0, so both branches feed the same
                ' greater-than-zero test.
                If db._DB_FieldAddModify(tableName, table) Then
                    result = 1
                Else
                    result = 0
                End If
            End If

            ' A zero or negative count from the script call gives False, just as a failed field
            ' check does.
            If result > 0 Then
                ret = True
            End If

            ' ret already holds the outcome, so emptying the list and releasing the locals here
            ' does not change what is returned.
            table.Clear()
            table = Nothing
            sbSql.Clear()
            sql = Nothing
            Return ret
    End Function


    ''' <summary>
    ''' Sets up a table of item and master names and descriptions keyed by ID; the CREATE statement
    ''' adds Time and Time_Off, while the descriptor list adds Master_Name, Master_Desc, Link and
    ''' Link_Add instead.
    ''' </summary>
    Private Function EnsureTextTable(ByRef db As CDatabase, tableName As String) As Boolean
        Dim table As List(Of S_DBField)
        Dim sql As String
        Dim result As Long
        Dim ret As Boolean = False
        table = New List(Of S_DBField)
        sql = String.Empty

        Dim tableNotExist = True
        Dim sbSql = New StringBuilder()

        If db._DB_TableExist(tableName) Then
            tableNotExist = False
        End If

        If tableNotExist Then
            '=========2020-07-02 11:36:48 Debut===========
            sql = "CREATE TABLE `" & Replace(tableName, "`", "``") & "` ("
            sql = sql & "`ID` bigint(20) unsigned NOT NULL,"
            sql = sql & "`Time` datetime NOT NULL,"
            sql = sql & "`Time_Off` datetime NOT NULL,"
            sql = sql & "`Item_Name` varchar(200) NOT NULL,"
            ' Item_Name and Item_Desc are declared NOT NULL with no DEFAULT clause here, while the
            ' field list below gives the same columns an empty-string default.
            sql = sql & "`Item_Desc` varchar(200) NOT NULL,"
            sql = sql & "PRIMARY KEY (`ID`)"
            sql = sql & ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;"
            ' The statement runs before the closing marker, and its result goes through the same
            ' greater-than-zero test as in the other routines.
            result = db._DB_ScriptExecute(sql)
            '=========2020-07-02 11:36:48 Debut===========
        Else
            '=========2020-07-02 11:36:48 Debut FieldCheck===========
            Dim s As S_DBField

            s = Nothing
            s.Name = "ID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.NotNull = True
            table.Add(s)

            s = Nothing
            s.Name = "Item_Name"
            s.Type = TypeCode.String
            ' Text columns in this routine are sized through Size rather than TypeStr: 200 for
            ' names and descriptions, 45 for Link and Link_Add.
            s.Size = 200
            s.DefaultValue = String.Empty
            table.Add(s)


            s = Nothing
            s.Name = "Item_Desc"
            s.Type = TypeCode.String
            s.Size = 200
            s.DefaultValue = String.Empty
            table.Add(s)

            s = Nothing
            s.Name = "Master_Name"
            s.Type = TypeCode.String
            s.Size = 200
            s.DefaultValue = String.Empty
            table.Add(s)

            s = Nothing
            s.Name = "Master_Desc"
            s.Type = TypeCode.String
            s.Size = 200
            s.DefaultValue = String.Empty
            table.Add(s)


            s = Nothing
            s.Name = "Link"
            s.Type = TypeCode.String
            s.Size = 45
            s.DefaultValue = String.Empty
            table.Add(s)

            s = Nothing
            s.Name = "Link_Add"
            s.Type = TypeCode.String
            s.Size = 45
            s.DefaultValue = String.Empty
            table.Add(s)

            '=========2020-07-02 11:36:48 Debut FieldCheck===========

            If db._DB_FieldAddModify(tableName, table) Then
                result = 1
            Else
                result = 0
            End If
        End If

        If result > 0 Then
            ret = True
        End If

        table.Clear()
        table = Nothing
        sbSql.Clear()
        sql = Nothing
        Return ret
    End Function


    ''' <summary>
    ''' Creates the table with ID alone; Name and Count are named only in the descriptor list, so a
    ''' table created here has just ID until the routine runs again against it.
    ''' </summary>
    Private Function EnsureCounterTable3(ByRef db As CDatabase, tableName As String) As Boolean
        Dim table As List(Of S_DBField)
        Dim sql As String
        Dim result As Long
        Dim ret As Boolean = False
        table = New List(Of S_DBField)
        sql = String.Empty

        Dim tableNotExist = True
        Dim sbSql = New StringBuilder()

        If db._DB_TableExist(tableName) Then
            tableNotExist = False
        End If

        If tableNotExist Then
            '=========2020-08-07 19:25:33 tableName===========
            sql = "CREATE TABLE `" & Replace(tableName, "`", "``") & "` ("
            sql = sql & "`ID` bigint(20) unsigned NOT NULL,"
            ' With no other column declared, the created table holds only the primary key.
            sql = sql & "PRIMARY KEY (`ID`)"
            sql = sql & ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;"
            '=========2020-08-07 19:25:33 tableName===========
            result = db._DB_ScriptExecute(sql)
        Else
            Dim s As S_DBField

            s = Nothing
            s.Name = "ID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.NotNull = True
            table.Add(s)

            s = Nothing
            s.Name = "Name"
            s.Type = TypeCode.String
            ' Name is sized at 100 through Size, not through a TypeStr.
            s.Size = 100
            s.DefaultValue = String.Empty
            table.Add(s)

            s = Nothing
            s.Name = "Count"
            s.Type = TypeCode.Decimal
            s.TypeStr = "bigint(20)"
            s.DefaultValue = 0
            table.Add(s)

            If db._DB_FieldAddModify(tableName, table) Then
                result = 1
            Else
                result = 0
            End If

        End If

        If result > 0 Then
            ret = True
        End If

        table.Clear()
        table = Nothing
        sbSql.Clear()
        sql = Nothing
        Return ret
    End Function

    ''' <summary>
    ''' Sets up a gift record table keyed by ID with gift type, user, time, asset, room, item and
    ''' batch IDs and count and price; the descriptor list adds Gift_Total, Gift_Paid, OwnerName and
    ''' OwnerName_Liv, and leaves out RoomID and ItemID.
    ''' </summary>
    Private Function EnsureRecordTable4(ByRef db As CDatabase, tableName As String) As Boolean
        Dim table As List(Of S_DBField)
        Dim sql As String
        Dim result As Long
        Dim ret As Boolean = False
        table = New List(Of S_DBField)
        sql = String.Empty

        Dim tableNotExist = True
        Dim sbSql = New StringBuilder()

        If db._DB_TableExist(tableName) Then
            tableNotExist = False
        End If

        If tableNotExist Then
            sql = "CREATE TABLE `" & Replace(tableName, "`", "``") & "` ("
            sql = sql & "`ID` bigint(20) unsigned NOT NULL,"
            ' Gift_Type is a signed int(11) with a default of 0, matching the Int32 descriptor
            ' with TypeStr int(11) below.
            sql = sql & "`Gift_Type` int(11) DEFAULT 0,"
            sql = sql & "`UserID` bigint(20) unsigned,"
            sql = sql & "`Time` datetime NOT NULL,"
            sql = sql & "`AssetID` bigint(20) unsigned DEFAULT 0,"
            sql = sql & "`RoomID_Dlr` bigint(20) unsigned DEFAULT 0,"
            sql = sql & "`OwnerID_Dlr` bigint(20) unsigned DEFAULT 0,"
            sql = sql & "`RoomID` bigint(20) unsigned,"
            sql = sql & "`ItemID` bigint(20) unsigned,"
            sql = sql & "`BatchID` bigint(20) unsigned,"
            ' Gift_Count and Gift_Price are signed bigint here, with a default of 0, and the
            ' Decimal descriptors below carry no Unsigned flag either.
            sql = sql & "`Gift_Count` bigint(20) DEFAULT 0,"
            sql = sql & "`Gift_Price` bigint(20) DEFAULT 0,"
            ' RoomID_Liv and OwnerID_Liv are signed int(11), narrower than the bigint ID columns,
            ' and the field list describes them the same way with TypeCode.Int32.
            sql = sql & "`RoomID_Liv` int(11) DEFAULT 0,"
            sql = sql & "`OwnerID_Liv` int(11) DEFAULT 0,"
            sql = sql & "PRIMARY KEY (`ID`)"
            sql = sql & ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;"
            result = db._DB_ScriptExecute(sql)

        Else
            '检查字段

            Dim s As S_DBField

            s = Nothing
            s.Name = "ID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.NotNull = True
            table.Add(s)

            s = Nothing
            s.Name = "Gift_Type"
            s.Type = TypeCode.Int32
            s.TypeStr = "int(11)"
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "Time"
            s.Type = TypeCode.DateTime
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            ' UserID, like BatchID below, has no DefaultValue, while the neighbouring ID columns
            ' default to 0.
            s.Name = "UserID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            table.Add(s)

            s = Nothing
            s.Name = "AssetID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "RoomID_Dlr"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "OwnerID_Dlr"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "BatchID"
            s.Type = TypeCode.Int64
            s.Unsigned = True
            table.Add(s)

            s = Nothing
            s.Name = "Gift_Count"
            s.Type = TypeCode.Decimal
            s.TypeStr = "bigint(20)"
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "Gift_Price"
            s.Type = TypeCode.Decimal
            s.TypeStr = "bigint(20)"
            s.DefaultValue = 0
            table.Add(s)

            ' Gift_Total and Gift_Paid exist only in this list, so a freshly created table gains
            ' them only through a later call on this branch.
            s = Nothing
            s.Name = "Gift_Total"
            s.Type = TypeCode.Decimal
            s.TypeStr = "bigint(20)"
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "Gift_Paid"
            s.Type = TypeCode.Decimal
            s.TypeStr = "bigint(20)"
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "RoomID_Liv"
            s.Type = TypeCode.Int32
            s.TypeStr = "int(11)"
            s.DefaultValue = 0
            table.Add(s)

            s = Nothing
            s.Name = "OwnerID_Liv"
            s.Type = TypeCode.Int32
            s.TypeStr = "int(11)"
            s.DefaultValue = 0
            table.Add(s)

            ' OwnerName and OwnerName_Liv get a TypeStr of varchar(100) but no DefaultValue and no
            ' Size.
            s = Nothing
            s.Name = "OwnerName"
            s.Type = TypeCode.String
            s.TypeStr = "varchar(100)"
            table.Add(s)

            s = Nothing
            s.Name = "OwnerName_Liv"
            s.Type = TypeCode.String
            s.TypeStr = "varchar(100)"
            table.Add(s)


            ' RoomID and ItemID are absent from this list, so only the CREATE statement ever
            ' defines them.
            If db._DB_FieldAddModify(tableName, table) Then
                result = 1
            Else
                result = 0
            End If
        End If

        ' As in the other routines, True requires a positive result from whichever path ran.
        If result > 0 Then
            ret = True
        End If

        ' Cleanup runs on both paths after ret is fixed, so it cannot change the outcome.
        table.Clear()
        table = Nothing
        sbSql.Clear()
        sql = Nothing
        Return ret
    End Function
End Class
