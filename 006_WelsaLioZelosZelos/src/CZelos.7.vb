' Schema helpers for a partial class. Each function takes a database wrapper and a table name and
' makes sure that table exists in the expected shape. When _DB_TableExist does not report the
' table, a MySQL-style CREATE TABLE script is built and run through _DB_ScriptExecute. Otherwise a
' list of Db.S_DBField descriptions is passed to _DB_FieldAddModify for the existing table. Either
' branch leaves a number in ret_int64, and a positive value becomes the True result.
' EnsureBaseTable alone also seeds rows after a successful create; the functions share no state
' and need no call order among themselves.
Imports System.Text

Partial Public Class CZelos
    ''' <summary>
    ''' Creates or adjusts a table keyed by dateline with one count column. A freshly created table
    ''' also gets four seed rows with datelines 0 to 3. The result is True only when the last
    ''' database step that ran reports success: the seed inserts after a create, or the field update
    ''' on an existing table.
    ''' </summary>
    Private Function EnsureBaseTable(ByRef database As Db.CDatabase, _
                                     ByVal TName As String) As Boolean
        Dim rVal As Boolean = False

        Dim SQL As String
        Dim Cmd As StringBuilder
        Dim Li As List(Of Db.S_DBField)
        Dim ret_int64 As Int64

        Li = New List(Of Db.S_DBField)
        SQL = String.Empty
        ' Create starts True and is cleared only when the table is found, so any name that
        ' _DB_TableExist does not report takes the CREATE path.
        Dim Create As Boolean = True

        Cmd = New StringBuilder()

        If database._DB_TableExist(TName) = True Then Create = False

        If Create = True Then
            ' Backticks inside the name are doubled so it stays one quoted identifier; for example
            ' a`b becomes `a``b`.
            SQL = "CREATE TABLE `" & Replace(TName, "`", "``") & "` ("
            ' dateline is the primary key, so each dateline value can appear in at most one row.
            SQL &= "`dateline` INTEGER  NOT NULL  DEFAULT 0  COMMENT '时间戳日期',`cnt_val` INTEGER  DEFAULT 0  COMMENT '数量',PRIMARY KEY  (`dateline`)"
            SQL &= ") COMMENT='排名榜第N名的数量'  CHARSET=utf8;"
            ret_int64 = database._DB_ScriptExecute(SQL)
            ' Seeding happens only when the create script reports a positive count. Otherwise
            ' ret_int64 keeps that count and the function returns False without inserting.
            If ret_int64 > 0 Then
                Cmd.Clear()
                ' Four INSERT statements are appended into one string and sent in a single
                ' _DB_CommandExecute call. The first row leaves cnt_val at its default of 0. Rows
                ' 1, 2 and 3 take their cnt_val from _Conv_DataToStr of a key name. Here the table
                ' name goes through _DB_CharEnclose instead of the backtick replace used in
                ' CREATE.
                Cmd.AppendFormat("INSERT INTO {0} (dateline) VALUES({1});", database._DB_CharEnclose(TName), "0")
                Cmd.AppendFormat("INSERT INTO {0} (dateline,cnt_val) VALUES({1},{2});", database._DB_CharEnclose(TName), 1, database._Conv_DataToStr("daily_room_card_cnt"))
                Cmd.AppendFormat("INSERT INTO {0} (dateline,cnt_val) VALUES({1},{2});", database._DB_CharEnclose(TName), 2, database._Conv_DataToStr("daily_room_danmaku_cnt"))
                Cmd.AppendFormat("INSERT INTO {0} (dateline,cnt_val) VALUES({1},{2});", database._DB_CharEnclose(TName), 3, database._Conv_DataToStr("daily_room_new_member_cnt"))

                ' This result overwrites the create result, so a table that was created but whose
                ' inserts fail still yields False.
                ret_int64 = database._DB_CommandExecute(Cmd.ToString)
            End If
        Else
            ' For an existing table, the wanted columns are described and _DB_FieldAddModify
            ' reconciles them. Its Boolean is mapped to 1 or 0 so the shared test below treats
            ' both branches alike.
            Dim fi As New Db.S_DBField
            fi.Name = "dateline"
            fi.Type = TypeCode.Int64
            fi.Unsigned = True
            fi.NotNull = True
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "cnt_val"
            fi.Type = TypeCode.String
            fi.Size = 254
            fi.DefaultValue = String.Empty
            Li.Add(fi)

            If database._DB_FieldAddModify(TName, Li) = True Then
                ret_int64 = 1
            Else
                ret_int64 = 0
            End If
        End If

        ' Any positive ret_int64 counts as success; zero or a negative value leaves rVal False.
        If ret_int64 > 0 Then rVal = True

        ' The list and builder are emptied and released before returning, so none of them outlives
        ' the call.
        Li.Clear()
        Li = Nothing

        Cmd.Clear()
        Cmd = Nothing
        SQL = Nothing

        Return rVal
    End Function

    ''' <summary>
    ''' Creates or adjusts the daily rank table. The CREATE path builds dateline as the primary key
    ''' plus several count columns, rank_val and a pk text column. The existing-table path sends a
    ''' longer field list to _DB_FieldAddModify. Nothing is seeded, so the result is just the create
    ''' count or the field update outcome, turned into True when positive.
    ''' </summary>
    Private Function _Z4_RankDailyTableCreate(ByRef database As Db.CDatabase, ByVal TName As String) As Boolean
        Dim rVal As Boolean = False

        Dim SQL As String
        Dim Cmd As StringBuilder
        Dim Li As List(Of Db.S_DBField)
        Dim ret_int64 As Int64

        Li = New List(Of Db.S_DBField)
        SQL = String.Empty
        Dim Create As Boolean = True

        Cmd = New StringBuilder()

        If database._DB_TableExist(TName) = True Then Create = False

        If Create = True Then
            SQL = "CREATE TABLE `" & Replace(TName, "`", "``") & "` ("
            SQL &= "`dateline` INTEGER  NOT NULL  DEFAULT 0  COMMENT '时间戳日期',"
            SQL &= "`cnt_val` INTEGER  DEFAULT 0  COMMENT '数量',"
            SQL &= "`cnt1_val` INTEGER  DEFAULT 0  COMMENT '数量1',"
            SQL &= "`cnt2_val` INTEGER  DEFAULT 0  COMMENT '数量2',"
            SQL &= "`cnt3_val` INTEGER  DEFAULT 0  COMMENT '数量3',"
            SQL &= "`new_medal_cnt` INTEGER  DEFAULT 0  COMMENT '新增勋章数量',"
            SQL &= "`rank_val` INTEGER  NOT NULL DEFAULT 0,"
            SQL &= "`pk` VARCHAR ( 254 ) DEFAULT '' COMMENT '主键',"
            ' Only dateline is in the primary key; rank_val and pk are plain columns.
            SQL &= "PRIMARY KEY  (`dateline`)"
            SQL &= ") COMMENT='房间动态数值日期表'  CHARSET=utf8;"
            ret_int64 = database._DB_ScriptExecute(SQL)
        Else
            Dim fi As New Db.S_DBField
            fi.Name = "dateline"
            fi.Type = TypeCode.Int64
            fi.Unsigned = True
            fi.NotNull = True
            Li.Add(fi)

            fi.Name = "rank_val"
            fi.Type = TypeCode.Int64
            fi.Unsigned = True
            fi.NotNull = True
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "new_medal_cnt"
            fi.Type = TypeCode.Int64
            fi.Unsigned = True
            fi.NotNull = True
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "pk"
            fi.Type = TypeCode.String
            fi.Size = 254
            fi.DefaultValue = String.Empty
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "cnt1_val"
            fi.Type = TypeCode.Decimal
            ' cnt1_val is given both TypeCode.Decimal and the literal type text DECIMAL(10,2): up
            ' to ten digits, two of them after the decimal point.
            fi.TypeStr = "DECIMAL(10,2)"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "cnt2_val"
            fi.Type = TypeCode.DateTime
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "cnt3_val"
            fi.Type = TypeCode.Int64
            fi.Unsigned = True
            fi.NotNull = True
            Li.Add(fi)

            ' appkey, rank_valex and lst_updated appear only in this field list and not in the
            ' CREATE statement above, so only the existing-table path describes them.
            fi = New Db.S_DBField
            fi.Name = "appkey"
            fi.Type = TypeCode.String
            fi.Size = 5
            fi.DefaultValue = String.Empty
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "rank_valex"
            fi.Type = TypeCode.Int32
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "lst_updated"
            fi.Type = TypeCode.DateTime
            fi.DefaultValue = 0
            Li.Add(fi)

            If database._DB_FieldAddModify(TName, Li) = True Then
                ret_int64 = 1
            Else
                ret_int64 = 0
            End If
        End If

        If ret_int64 > 0 Then rVal = True

        Li.Clear()
        Li = Nothing

        Cmd.Clear()
        SQL = Nothing

        Return rVal
    End Function

    ''' <summary>
    ''' Creates or adjusts a daily count table with the same two-column, dateline-keyed shape as
    ''' EnsureBaseTable, but without seed rows. The result is the create count or the field update
    ''' outcome, True when positive.
    ''' </summary>
    Private Function _Z4_DanmakuDailyTableCreate(ByRef database As Db.CDatabase, ByVal TName As String) As Boolean
        Dim rVal As Boolean = False

        Dim SQL As String
        Dim Cmd As StringBuilder
        Dim Li As List(Of Db.S_DBField)
        Dim ret_int64 As Int64

        Li = New List(Of Db.S_DBField)
        SQL = String.Empty
        Dim Create As Boolean = True

        Cmd = New StringBuilder()

        If database._DB_TableExist(TName) = True Then Create = False

        If Create = True Then
            SQL = "CREATE TABLE `" & Replace(TName, "`", "``") & "` ("
            SQL &= "`dateline` INTEGER  NOT NULL  DEFAULT 0  COMMENT '时间戳日期',`cnt_val` INTEGER  DEFAULT 0  COMMENT '数量',PRIMARY KEY (`dateline`) "
            SQL &= ") COMMENT='弹幕数量日期表'  CHARSET=utf8;"
            ret_int64 = database._DB_ScriptExecute(SQL)
        Else
            Dim fi As New Db.S_DBField
            fi.Name = "dateline"
            fi.Type = TypeCode.Int64
            fi.Unsigned = True
            fi.NotNull = True
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "cnt_val"
            fi.Type = TypeCode.String
            fi.Size = 254
            fi.DefaultValue = String.Empty
            Li.Add(fi)

            If database._DB_FieldAddModify(TName, Li) = True Then
                ret_int64 = 1
            Else
                ret_int64 = 0
            End If
        End If

        If ret_int64 > 0 Then rVal = True

        Li.Clear()
        Li = Nothing

        Cmd.Clear()
        SQL = Nothing

        Return rVal
    End Function

    ''' <summary>
    ''' Follows the same exists-then-create-or-update pattern with its own field list: a dateline
    ''' column followed by INTEGER and DECIMAL(10,2) fields. The outcome of whichever branch runs
    ''' becomes the Boolean result.
    ''' </summary>
    Private Function EnsureCounterTable4(ByRef database As Db.CDatabase, ByVal TName As String) As Boolean
        Dim rVal As Boolean = False

        Dim SQL As String
        Dim Cmd As StringBuilder
        Dim Li As List(Of Db.S_DBField)
        Dim ret_int64 As Int64

        Li = New List(Of Db.S_DBField)
        SQL = String.Empty
        Dim Create As Boolean = True

        Cmd = New StringBuilder()

        If database._DB_TableExist(TName) = True Then Create = False

        If Create = True Then
            SQL = "CREATE TABLE `" & Replace(TName, "`", "``") & "` ("
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ") COMMENT='排名榜第N名的数量'  CHARSET=utf8;"
            ret_int64 = database._DB_ScriptExecute(SQL)
        Else
            ' dateline leads the field list as an unsigned, not-null Int64, matching how every
            ' function here describes it.
            Dim fi As New Db.S_DBField
            fi.Name = "dateline"
            fi.Type = TypeCode.Int64
            fi.Unsigned = True
            fi.NotNull = True
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Int32
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Int32
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Decimal
            fi.TypeStr = "DECIMAL(10,2)"
            fi.DefaultValue = 0
            Li.Add(fi)

            If database._DB_FieldAddModify(TName, Li) = True Then
                ret_int64 = 1
            Else
                ret_int64 = 0
            End If
        End If

        If ret_int64 > 0 Then rVal = True

        Li.Clear()
        Li = Nothing

        Cmd.Clear()
        SQL = Nothing

        Return rVal
    End Function

    ''' <summary>
    ''' Same pattern again, with the longest field list: dateline first, then a mix of INTEGER,
    ''' DECIMAL(10,2), DateTime and string fields, including lst_updated. Nothing is seeded, and the
    ''' result is True only when the chosen branch reports a positive outcome.
    ''' </summary>
    Private Function EnsureMetricsTable(ByRef database As Db.CDatabase, ByVal TName As String) As Boolean
        Dim rVal As Boolean = False

        Dim SQL As String
        Dim Cmd As StringBuilder
        Dim Li As List(Of Db.S_DBField)
        Dim ret_int64 As Int64

        Li = New List(Of Db.S_DBField)
        SQL = String.Empty
        Dim Create As Boolean = True

        Cmd = New StringBuilder()

        If database._DB_TableExist(TName) = True Then Create = False

        If Create = True Then
            SQL = "CREATE TABLE `" & Replace(TName, "`", "``") & "` ("
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ""
            SQL &= ") COMMENT='排名榜第N名的数量'  CHARSET=utf8;"
            ret_int64 = database._DB_ScriptExecute(SQL)
        Else
            Dim fi As New Db.S_DBField
            fi.Name = "dateline"
            fi.Type = TypeCode.Int64
            fi.Unsigned = True
            fi.NotNull = True
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Int32
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Int32
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Decimal
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Decimal
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Decimal
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Decimal
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Decimal
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.DateTime
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.DateTime
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = "lst_updated"
            fi.Type = TypeCode.DateTime
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.DateTime
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.String
            fi.TypeStr = ""
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Int32
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Decimal
            fi.TypeStr = "DECIMAL(10,2)"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Decimal
            fi.TypeStr = "DECIMAL(10,2)"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Int32
            fi.TypeStr = "INTEGER"
            fi.DefaultValue = 0
            Li.Add(fi)

            fi = New Db.S_DBField
            fi.Name = ""
            fi.Type = TypeCode.Decimal
            fi.TypeStr = "DECIMAL(10,2)"
            fi.DefaultValue = 0
            Li.Add(fi)

            ' _DB_FieldAddModify receives the whole list in one call, so its single Boolean stands
            ' for the entire set of fields.
            If database._DB_FieldAddModify(TName, Li) = True Then
                ret_int64 = 1
            Else
                ret_int64 = 0
            End If
        End If

        If ret_int64 > 0 Then rVal = True

        Li.Clear()
        Li = Nothing

        Cmd.Clear()
        SQL = Nothing

        Return rVal
    End Function

End Class
