' Makes sure a database table named by the given prefix exists with a fixed set of columns. If the
' table is missing, it is created with one CREATE TABLE statement. If it already exists, a column
' list is built and handed to `db._DB_FieldAddModify` to bring the existing table in line. Both
' paths leave a number in `lRet`, and a positive value makes the function return True.
Imports System.Text
Imports WelsaLio.Db

Partial Public Class CZelos
    ''' <summary>
    ''' Database system 初始化
    ''' </summary>
    ''' <param name="db">数据库对象</param>
    ''' <param name="tablePrefix">数据表前缀</param>
    Private Function EnsureTable(ByRef db As CDatabase, tablePrefix As String) As Boolean
        ' | Set default marco
        Dim bDefault As Boolean = False
        Dim listFields As List(Of S_DBField) = New List(Of S_DBField)()
        Dim sqlmd As String = String.Empty
        Dim lRet As Long

        Dim bExecRes As Boolean = True
        Dim sbSQL As StringBuilder = New StringBuilder()

        ' When the table already exists, `bExecRes` becomes False, which sends control to the
        ' field-update branch instead of the create branch.
        If db._DB_TableExist(tablePrefix) Then
            bExecRes = False
        End If

        If bExecRes Then
            ' | Create table
            sqlmd = "CREATE TABLE `" + Replace(tablePrefix, "`", "``") + "` ("
            sqlmd += "`_rowid` int(11) unsigned NOT NULL AUTO_INCREMENT,"
            sqlmd += "`endpoint` varchar(254) DEFAULT '',"
            sqlmd += "`method` varchar(45) DEFAULT '',"
            sqlmd += "`param` varchar(254) DEFAULT '',"
            sqlmd += "`result` text,"
            sqlmd += "`count` int DEFAULT 0,"
            sqlmd += "`process_time` int DEFAULT 0,"
            sqlmd += "`time` varchar(19) DEFAULT '',"
            ' `_rowid` is the auto-increment primary key and also has its own unique index.
            sqlmd += "PRIMARY KEY(`_rowid`),UNIQUE KEY `_rowid_UNIQUE` (`_rowid`)"
            sqlmd += ") ENGINE=InnoDB DEFAULT CHARSET=utf8 COMMENT='Zelos API'"

            ' The value returned by the script call is used as is; only a value above zero counts
            ' as success later on.
            lRet = db._DB_ScriptExecute(sqlmd)
        Else
            Dim tblField As S_DBField

            ' Each column starts from a new `S_DBField`, so no setting from the previous column
            ' carries over.
            tblField = New S_DBField()
            tblField.Name = "_rowid"
            tblField.Type = TypeCode.Int64
            tblField.Unsigned = True
            tblField.NotNull = True
            listFields.Add(tblField)

            tblField = New S_DBField()
            tblField.Name = "endpoint"
            tblField.Type = TypeCode.String
            tblField.Size = 254
            tblField.DefaultValue = ""
            listFields.Add(tblField)

            tblField = New S_DBField()
            tblField.Name = "method"
            tblField.Type = TypeCode.String
            tblField.Size = 45
            tblField.DefaultValue = ""
            listFields.Add(tblField)

            tblField = New S_DBField()
            tblField.Name = "param"
            tblField.Type = TypeCode.String
            tblField.Size = 254
            tblField.DefaultValue = ""
            listFields.Add(tblField)

            tblField = New S_DBField()
            tblField.Name = "result"
            tblField.Type = TypeCode.String
            tblField.Size = 254
            tblField.DefaultValue = ""
            listFields.Add(tblField)

            tblField = New S_DBField()
            ' This column's name, and those of the next three, come from string-table lookups
            ' rather than literals.
            tblField.Name = StringTable.GetString(2006609658)
            tblField.Type = TypeCode.String
            tblField.Size = 10
            tblField.DefaultValue = ""
            listFields.Add(tblField)

            tblField = New S_DBField()
            tblField.Name = StringTable.GetString(2006584363)
            tblField.Type = TypeCode.String
            tblField.Size = 254
            tblField.DefaultValue = ""
            listFields.Add(tblField)

            tblField = New S_DBField()
            tblField.Name = StringTable.GetString(2006596690)
            tblField.Type = TypeCode.String
            ' This column gets a `TypeStr` from the string table and no `Size` or default value.
            tblField.TypeStr = StringTable.GetString(2006595431)
            listFields.Add(tblField)

            tblField = New S_DBField()
            tblField.Name = StringTable.GetString(2006588569)
            tblField.Type = TypeCode.Int32
            ' Besides the `Int32` type, this column carries a `TypeStr` from the string table and
            ' a default of 0.
            tblField.TypeStr = StringTable.GetString(2006595127)
            tblField.DefaultValue = 0
            listFields.Add(tblField)

            tblField = New S_DBField()
            tblField.Name = "time"
            tblField.Type = TypeCode.String
            tblField.Size = 30
            tblField.DefaultValue = ""
            listFields.Add(tblField)

            ' The Boolean result is turned into 1 or 0 so both branches feed the same `lRet > 0`
            ' test below.
            If db._DB_FieldAddModify(tablePrefix, listFields) = True Then
                lRet = 1
            Else
                lRet = 0
            End If
        End If

        If lRet > 0 Then
            bDefault = True
        End If

        ' Remove container.
        listFields.Clear()
        ' The locals are cleared before returning; the result rests only on `bDefault`.
        listFields = Nothing
        sbSQL.Clear()
        sqlmd = Nothing

        Return bDefault
    End Function
End Class
