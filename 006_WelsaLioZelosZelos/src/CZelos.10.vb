' Makes sure four tables exist with the columns the rest of the class expects, working through the
' connection passed in as dt. Each method takes the same two-way path: when _DB_TableExist reports
' the table missing, it builds a column-definition script from string pieces and hands it to
' _DB_ScriptExecute; when the table exists, it describes each column as an S_DBField and passes
' that list to _DB_FieldAddModify. A positive result from either branch becomes a True return, and
' anything else leaves the Boolean at its default False. Only the message table is also seeded
' with a first row right after it is created.
Imports WelsaLio.Db
Imports System.Text

Partial Public Class CZelos

    ''' <summary>
    ''' Ensures a table of small status values and two on/off flags. The create script and the field
    ''' list name the same eight columns, so both paths end with the same column set. Example: a
    ''' missing table where _DB_ScriptExecute returns 1 gives True; an existing table where
    ''' _DB_FieldAddModify fails gives ret = 0 and False.
    ''' </summary>
    Private Function EnsureStatusTable2(ByRef dt As CDatabase, _TableName As String) As Boolean
        Dim RtStruct As New List(Of S_DBField)
        Dim SQLText As String = String.Empty
        Dim sf As S_DBField

        '以下为建表
        Dim ret As Long
        Dim NeedCreate As Boolean = True
        Dim strB_SQLBuilder As New StringBuilder

        ' Existence alone decides the branch, so an existing table is never sent through the
        ' create script and is only changed through _DB_FieldAddModify.
        If dt._DB_TableExist(_TableName) Then
            NeedCreate = False
        End If

        If NeedCreate Then
            ' The table name is spliced between literal brackets, and the finished text is passed
            ' as-is to _DB_ScriptExecute, whose Long result is the only success signal for this
            ' branch.
            SQLText = "[" & _TableName & "]("
            SQLText &= "idx INTEGER UNIQUE NOT NULL , "
            SQLText &= "Status TINYINT , "
            SQLText &= "Value_1 TINYINT , "
            SQLText &= "Value_2 TINYINT , "
            SQLText &= "Enabled_1 BOOLEAN , "
            SQLText &= "Enabled_2 BOOLEAN , "
            SQLText &= "Value_3 TINYINT , "
            SQLText &= "Value_4 TINYINT "
            SQLText &= "); "
            ret = dt._DB_ScriptExecute(SQLText)
        Else
            'idx
            sf = New S_DBField
            ' idx is described as an unsigned, non-null Int64, while the create script declares it
            ' INTEGER UNIQUE NOT NULL; this list carries no unique flag.
            sf.Name = "idx"
            sf.Type = TypeCode.Int64
            sf.Unsigned = True
            sf.NotNull = True
            RtStruct.Add(sf)

            'Status
            sf = New S_DBField
            sf.Name = "Status"
            sf.Type = TypeCode.Int32
            ' TypeStr carries the SQL type TINYINT alongside the Int32 type code, matching the
            ' create script, and DefaultValue 0 gives the column a default.
            sf.TypeStr = "TINYINT"
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            'Value_1
            sf = New S_DBField
            sf.Name = "Value_1"
            sf.Type = TypeCode.Int32
            sf.TypeStr = "TINYINT"
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            'Value_2
            sf = New S_DBField
            sf.Name = "Value_2"
            sf.Type = TypeCode.Int32
            sf.TypeStr = "TINYINT"
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            'Enabled_1
            sf = New S_DBField
            sf.Name = "Enabled_1"
            ' Boolean flags default to False, the counterpart of the BOOLEAN columns in the create
            ' script.
            sf.Type = TypeCode.Boolean
            sf.DefaultValue = False
            RtStruct.Add(sf)

            'Enabled_2
            sf = New S_DBField
            sf.Name = "Enabled_2"
            sf.Type = TypeCode.Boolean
            sf.DefaultValue = False
            RtStruct.Add(sf)

            'Value_3
            sf = New S_DBField
            sf.Name = "Value_3"
            sf.Type = TypeCode.Int32
            sf.TypeStr = "TINYINT"
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            'Value_4
            sf = New S_DBField
            sf.Name = "Value_4"
            sf.Type = TypeCode.Int32
            sf.TypeStr = "TINYINT"
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            ' The Boolean result is mapped onto ret as 1 or 0, so the shared ret > 0 test below
            ' covers both branches.
            If dt._DB_FieldAddModify(_TableName, RtStruct) Then
                ret = 1
            Else
                ret = 0
            End If
        End If

        ' Success is written only here; on failure the function name is never assigned and VB
        ' returns the Boolean default, False.
        If ret > 0 Then
            EnsureStatusTable2 = True
        End If

        RtStruct.Clear()
        RtStruct = Nothing
        strB_SQLBuilder.Clear()
        SQLText = Nothing

    End Function

    ''' <summary>
    ''' Ensures a table of paired names and prices, an Id, a Type and a modification time, and on
    ''' first creation seeds it with one row.
    ''' </summary>
    Private Function EnsureMessageTable(ByRef dt As CDatabase, _TableName As String) As Boolean
        Dim RtStruct As New List(Of S_DBField)
        Dim SQLText As String = String.Empty
        Dim sf As S_DBField

        '以下为建表
        Dim ret As Long
        Dim NeedCreate As Boolean = True
        Dim strB_SQLBuilder As New StringBuilder

        If dt._DB_TableExist(_TableName) Then
            NeedCreate = False
        End If

        If NeedCreate Then
            SQLText = "[" & _TableName & "]("
            SQLText &= "idx INTEGER UNIQUE NOT NULL , "
            SQLText &= "Name NVARCHAR(255) , "
            SQLText &= "Price NVARCHAR(255) , "
            SQLText &= "Name_alter NVARCHAR(255) , "
            SQLText &= "Price_alter NVARCHAR(255) , "
            SQLText &= "Id INTEGER , "
            SQLText &= "Type NVARCHAR(255) , "
            SQLText &= "Last_Modi_Time DATETIME "
            SQLText &= "); "
            ret = dt._DB_ScriptExecute(SQLText)

            ' The seed row is written only when the create script reports success. ret is then
            ' replaced by the insert's result, so a created table whose insert returns 0 still
            ' makes the method return False.
            If ret > 0 Then
                strB_SQLBuilder.Clear()
                ' Unlike the create script, the insert encloses the table name through
                ' _DB_CharEnclose, and it lists seven of the eight created columns, leaving
                ' Last_Modi_Time out.
                strB_SQLBuilder.AppendFormat("INSERT INTO {0}({1}) ",
                                                         dt._DB_CharEnclose(_TableName),
                                                         "idx,Name,Price,Name_alter,Price_alter,Id,Type")
                ' Numbers go in bare, while every text value passes through _Conv_DataToStr. The
                ' row gets idx 1, the same name in Name and Name_alter, an empty Price, the same
                ' label in Price_alter and Type, and Id 1.
                strB_SQLBuilder.AppendFormat("VALUES ({0},{1},{2},{3},{4},{5},{6});",
                                                         1,
                                                         dt._Conv_DataToStr("辣条"),
                                                         dt._Conv_DataToStr(String.Empty),
                                                         dt._Conv_DataToStr("辣条"),
                                                         dt._Conv_DataToStr("默认"),
                                                         1,
                                                         dt._Conv_DataToStr("默认")
                                                         )

                ret = dt._DB_CommandExecute(strB_SQLBuilder.ToString)
            End If

        Else
            'idx
            sf = New S_DBField
            sf.Name = "idx"
            sf.Type = TypeCode.Int64
            sf.Unsigned = True
            sf.NotNull = True
            RtStruct.Add(sf)

            '礼物名1
            sf = New S_DBField
            sf.Name = "Name"
            sf.Type = TypeCode.String
            ' Size 254 is set here, while the create script declares these text columns as
            ' NVARCHAR(255).
            sf.Size = 254
            sf.DefaultValue = String.Empty
            RtStruct.Add(sf)

            '价格1
            sf = New S_DBField
            sf.Name = "Price"
            sf.Type = TypeCode.String
            sf.Size = 254
            sf.DefaultValue = String.Empty
            RtStruct.Add(sf)

            '礼物名2
            sf = New S_DBField
            sf.Name = "Name_alter"
            sf.Type = TypeCode.String
            sf.Size = 254
            sf.DefaultValue = String.Empty
            RtStruct.Add(sf)

            '价格2
            sf = New S_DBField
            sf.Name = "Price_alter"
            sf.Type = TypeCode.String
            sf.Size = 254
            sf.DefaultValue = String.Empty
            RtStruct.Add(sf)

            'Id
            sf = New S_DBField
            ' Id is described as a TINYINT-typed Int32 here, whereas the create script declares it
            ' INTEGER.
            sf.Name = "Id"
            sf.Type = TypeCode.Int32
            sf.TypeStr = "TINYINT"
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            'Type
            sf = New S_DBField
            sf.Name = "Type"
            sf.Type = TypeCode.String
            sf.Size = 254
            sf.DefaultValue = String.Empty
            RtStruct.Add(sf)

            '礼物改动数据最后修改时间
            sf = New S_DBField
            sf.Name = "Last_Modi_Time"
            sf.Type = TypeCode.DateTime
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            '礼物改动数据最后取得时间
            sf = New S_DBField
            sf.Name = "Last_Get_Time"
            sf.Type = TypeCode.DateTime
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            If dt._DB_FieldAddModify(_TableName, RtStruct) Then
                ret = 1
            Else
                ret = 0
            End If
        End If

        If ret > 0 Then
            EnsureMessageTable = True
        End If

        RtStruct.Clear()
        RtStruct = Nothing
        strB_SQLBuilder.Clear()
        strB_SQLBuilder = Nothing
        SQLText = Nothing

    End Function

    ''' <summary>
    ''' Ensures a table keyed by idx that holds rank numbers as BIGINT.
    ''' </summary>
    Private Function SYS_UserDanmakuRank_Build(ByRef dt As CDatabase, _TableName As String) As Boolean
        Dim RtStruct As New List(Of S_DBField)
        Dim SQLText As String = String.Empty
        Dim sf As S_DBField

        '以下为建表
        Dim ret As Long
        Dim NeedCreate As Boolean = True
        Dim strB_SQLBuilder As New StringBuilder

        If dt._DB_TableExist(_TableName) Then
            NeedCreate = False
        End If

        If NeedCreate Then
            SQLText = "[" & _TableName & "]("
            SQLText &= "idx INTEGER UNIQUE NOT NULL , "
            SQLText &= "Rank_1 BIGINT "
            SQLText &= "); "
            ret = dt._DB_ScriptExecute(SQLText)
        Else
            'idx
            sf = New S_DBField
            sf.Name = "idx"
            sf.Type = TypeCode.Int64
            sf.Unsigned = True
            sf.NotNull = True
            RtStruct.Add(sf)
            'rank 1
            sf = New S_DBField
            ' Rank values are unsigned Int64 with default 0, the counterpart of the BIGINT column
            ' in the create script.
            sf.Name = "Rank_1"
            sf.Type = TypeCode.Int64
            sf.Unsigned = True
            sf.DefaultValue = 0
            RtStruct.Add(sf)
            'rank 1 alter
            sf = New S_DBField
            sf.Name = "Rank_1_alter"
            sf.Type = TypeCode.Int64
            sf.Unsigned = True
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            If dt._DB_FieldAddModify(_TableName, RtStruct) Then
                ret = 1
            Else
                ret = 0
            End If
        End If

        If ret > 0 Then
            SYS_UserDanmakuRank_Build = True
        End If

        ' Clearing the list and the builder runs after both branches and has no effect on the
        ' return value.
        RtStruct.Clear()
        RtStruct = Nothing
        strB_SQLBuilder.Clear()
        SQLText = Nothing

    End Function

    ''' <summary>
    ''' Ensures a table of two counters, three timestamps, two names with levels, and a remark.
    ''' </summary>
    Private Function EnsureSessionTable3(ByRef dt As CDatabase, _TableName As String) As Boolean
        Dim RtStruct As New List(Of S_DBField)
        Dim SQLText As String = String.Empty
        Dim sf As S_DBField

        '以下为建表
        Dim ret As Long

        Dim NeedCreate As Boolean = True
        Dim strB_SQLBuilder As New StringBuilder

        If dt._DB_TableExist(_TableName) Then
            NeedCreate = False
        End If

        If NeedCreate Then
            SQLText = "[" & _TableName & "]("
            SQLText &= "idx INTEGER UNIQUE NOT NULL , "
            SQLText &= "Dtimes BIGINT , "
            SQLText &= "Live BIGINT , "
            SQLText &= "Last_Modi_Time DATETIME , "
            SQLText &= "Last_Modi_SysTime DATETIME , "
            SQLText &= "Last_Get_SysTime DATETIME , "
            SQLText &= "Name_1 NVARCHAR(250) , "
            SQLText &= "Name_2 NVARCHAR(250) , "
            SQLText &= "Level_1 TINYINT , "
            SQLText &= "Level_2 TINYINT , "
            SQLText &= "Remark NVARCHAR(255) "
            SQLText &= "); "
            ret = dt._DB_ScriptExecute(SQLText)
        Else
            'idx
            sf = New S_DBField
            sf.Name = "idx"
            sf.Type = TypeCode.Int64
            sf.Unsigned = True
            sf.NotNull = True
            RtStruct.Add(sf)

            'Dtimes
            sf = New S_DBField
            ' Dtimes and Live set no DefaultValue, unlike most other fields in these lists.
            sf.Name = "Dtimes"
            sf.Type = TypeCode.Int64
            sf.Unsigned = True
            RtStruct.Add(sf)

            'Live
            sf = New S_DBField
            sf.Name = "Live"
            sf.Type = TypeCode.Int64
            sf.Unsigned = True
            RtStruct.Add(sf)

            '数据最后更新时间
            sf = New S_DBField
            ' Besides idx, this is the only column marked NotNull; it pairs that with an explicit
            ' DATETIME TypeStr and a fixed epoch text default, whereas the other two times default
            ' to 0.
            sf.Name = "Last_Modi_Time"
            sf.Type = TypeCode.DateTime
            sf.NotNull = True
            sf.TypeStr = "DATETIME"
            sf.DefaultValue = "1970-01-01 00:00:00"
            RtStruct.Add(sf)

            '数据最后修改系统时间
            sf = New S_DBField
            sf.Name = "Last_Modi_SysTime"
            sf.Type = TypeCode.DateTime
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            '数据最后取得系统时间
            sf = New S_DBField
            sf.Name = "Last_Get_SysTime"
            sf.Type = TypeCode.DateTime
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            'Name_1
            sf = New S_DBField
            ' Size 250 matches the NVARCHAR(250) that the create script declares for both names.
            sf.Name = "Name_1"
            sf.Type = TypeCode.String
            sf.Size = 250
            sf.DefaultValue = String.Empty
            RtStruct.Add(sf)

            'Name_2
            sf = New S_DBField
            sf.Name = "Name_2"
            sf.Type = TypeCode.String
            sf.Size = 250
            sf.DefaultValue = String.Empty
            RtStruct.Add(sf)

            'Level_1
            sf = New S_DBField
            sf.Name = "Level_1"
            sf.Type = TypeCode.Int32
            sf.TypeStr = "TINYINT"
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            'Level_2
            sf = New S_DBField
            sf.Name = "Level_2"
            sf.Type = TypeCode.Int32
            sf.TypeStr = "TINYINT"
            sf.DefaultValue = 0
            RtStruct.Add(sf)

            'Remark
            sf = New S_DBField
            ' Remark sets only an explicit NVARCHAR(255) TypeStr, with no Size and no
            ' DefaultValue, unlike the name fields above, which use Size.
            sf.Name = "Remark"
            sf.Type = TypeCode.String
            sf.TypeStr = "NVARCHAR(255)"
            RtStruct.Add(sf)

            ' As in the other methods, the existing-table path reports success only through this
            ' Boolean, turned into 1 or 0.
            If dt._DB_FieldAddModify(_TableName, RtStruct) Then
                ret = 1
            Else
                ret = 0
            End If
        End If

        If ret > 0 Then
            EnsureSessionTable3 = True
        End If

        RtStruct.Clear()
        RtStruct = Nothing
        strB_SQLBuilder.Clear()
        SQLText = Nothing

    End Function

End Class
