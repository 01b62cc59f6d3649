' Makes sure each of several database tables exists with the columns this class expects, one
' Private function per table layout, all taking a CDatabase and a table name and returning True on
' success. Each function asks _DB_TableExist first. If the table is missing, it builds a CREATE
' TABLE script and runs it with _DB_ScriptExecute. If the table exists, it describes each column
' as an S_DBField and passes the list to _DB_FieldAddModify. Both paths feed one numeric status,
' and any value above zero becomes a True result.
Imports System.Text
Imports WelsaLio.Db

Partial Public Class CZelos

#Region "数据库建表定义"

    ''' <summary>
    ''' Ensures the table whose columns are PoolAward text, DateTime, Source, CapLevel and CapType,
    ''' with CapLevel and CapType defaulting to 1 on creation. A new table also gets a follow-up
    ''' batch of ALTER TABLE statements, so success means both steps succeeded.
    ''' </summary>
    Private Function EnsureTableWithIndexes(ByRef _db As CDatabase, ByVal _tName As String) As Boolean
        Dim nRet As Boolean = False
        Dim fieldList As New List(Of S_DBField)()
        Dim sqlStr As String = String.Empty
        Dim nRunType As Int64
        Dim blNew As Boolean = True
        Dim mySbr As New StringBuilder()

        ' The existence check alone picks the branch. Nothing here compares an existing table's
        ' columns with the layout below; that work is left to _DB_FieldAddModify.
        If _db._DB_TableExist(_tName) Then
            blNew = False
        End If

        If blNew Then
            ' The table name is joined into the script exactly as given, so the caller must pass a
            ' name that is valid unquoted in a CREATE TABLE statement.
            sqlStr = "CREATE TABLE " + _tName + "("
            sqlStr &= "ID bigint(8) NOT NULL PRIMARY KEY AUTO_INCREMENT,"
            sqlStr &= "PoolAward text NOT NULL,"
            sqlStr &= "DateTime datetime NOT NULL,"
            sqlStr &= "Source int(4) NOT NULL,"
            sqlStr &= "CapLevel int(4) NOT NULL DEFAULT 1,"
            sqlStr &= "CapType int(4) NOT NULL DEFAULT 1"
            sqlStr &= ");"

            ' The script result is a count-like Int64, and only a value above zero is treated as
            ' success, both for running the ALTER batch and for the final result.
            nRunType = _db._DB_ScriptExecute(sqlStr)

            ' The ALTER batch runs only after a positive create result, and its own result
            ' overwrites nRunType. For example, if the create returns 1 and the batch returns 0,
            ' the function returns False even though the table now exists.
            If nRunType > 0 Then
                mySbr.Clear()
                ' All statements end in "; " and are gathered in one StringBuilder, then sent
                ' together in a single _DB_CommandExecute call. Here the table name goes through
                ' _DB_CharEnclose, and each default value goes through _Conv_DataToStr.
                mySbr.AppendFormat("ALTER TABLE {0} CHANGE COLUMN `ID` `ID` bigint(8) NOT NULL PRIMARY KEY AUTO_INCREMENT FIRST, ADD INDEX pool (Pool ASC, DateTime ASC) , ADD INDEX wbkey (WBKey ASC, DateTime ASC); ", _db._DB_CharEnclose(_tName), "PRIMARY")
                mySbr.AppendFormat("ALTER TABLE {0} ALTER COLUMN Protect SET DEFAULT{1}; ", _db._DB_CharEnclose(_tName), _db._Conv_DataToStr(String.Empty))
                mySbr.AppendFormat("ALTER TABLE {0} ALTER COLUMN CapLevel SET DEFAULT{1}; ", _db._DB_CharEnclose(_tName), _db._Conv_DataToStr("0"))
                mySbr.AppendFormat("ALTER TABLE {0} ALTER COLUMN CapHour SET DEFAULT{1}; ", _db._DB_CharEnclose(_tName), _db._Conv_DataToStr("0"))
                mySbr.AppendFormat("ALTER TABLE {0} ALTER COLUMN CapDay SET DEFAULT{1}; ", _db._DB_CharEnclose(_tName), _db._Conv_DataToStr("0"))
                nRunType = _db._DB_CommandExecute(mySbr.ToString)
            End If
        Else
            ' Existing-table path: each S_DBField holds a column name and a TypeCode, plus a
            ' TypeStr when an explicit SQL type such as "text" or "int(4)" is wanted, or a Size
            ' for a length. DefaultValue is set only on some columns.
            Dim newItem As S_DBField

            newItem = New S_DBField()
            ' The key column is described only by TypeCode.Int64 with the Unsigned and NotNull
            ' flags; it has no TypeStr or default.
            newItem.Name = "ID" : newItem.Type = TypeCode.Int64 : newItem.Unsigned = True : newItem.NotNull = True
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "PoolAward" : newItem.Type = TypeCode.String : newItem.TypeStr = "text"
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "DateTime" : newItem.Type = TypeCode.String : newItem.Size = 254 : newItem.DefaultValue = String.Empty
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "Source" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 1
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "CapLevel" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 1
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "CapType" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 1
            fieldList.Add(newItem)

            ' The Boolean from _DB_FieldAddModify becomes 1 or 0, so the shared positive-value
            ' check below treats both branches the same way.
            If _db._DB_FieldAddModify(_tName, fieldList) Then
                nRunType = 1
            Else
                nRunType = 0
            End If
        End If

        ' nRunType always holds a value here: the create branch sets it from the script call, and
        ' the existing-table branch sets it to 1 or 0.
        If nRunType > 0 Then
            nRet = True
        End If

        ' The list and builder are cleared and set to Nothing before returning; nothing outside
        ' the function holds them.
        fieldList.Clear()
        fieldList = Nothing

        mySbr.Clear()
        mySbr = Nothing

        sqlStr = Nothing
        Return nRet
    End Function

    ''' <summary>
    ''' Ensures the table with an integer PoolAward, a 20-character LuckGiftID, and DateTime and
    ''' CapType stored as text. Unlike the indexed variant, creation is a single script with no
    ''' follow-up ALTER batch, so the create result alone decides the return value.
    ''' </summary>
    Private Function EnsureTableWithTextFields(ByRef _db As CDatabase, ByVal _tName As String) As Boolean
        Dim nRet As Boolean = False
        Dim fieldList As New List(Of S_DBField)()
        Dim sqlStr As String = String.Empty
        Dim nRunType As Int64
        Dim blNew As Boolean = True
        Dim mySbr As New StringBuilder()

        If _db._DB_TableExist(_tName) Then
            blNew = False
        End If

        If blNew Then
            sqlStr = "CREATE TABLE " + _tName + "("
            sqlStr &= "ID bigint(8) NOT NULL PRIMARY KEY AUTO_INCREMENT,"
            sqlStr &= "PoolAward int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "LuckGiftID varchar(20) NOT NULL DEFAULT 0,"
            sqlStr &= "DateTime text NOT NULL,"
            sqlStr &= "CapType text NOT NULL"
            sqlStr &= ");"

            ' The create path's success rests entirely on this call returning a value above zero.
            nRunType = _db._DB_ScriptExecute(sqlStr)

        Else
            Dim newItem As S_DBField

            newItem = New S_DBField()
            newItem.Name = "ID" : newItem.Type = TypeCode.Int64 : newItem.Unsigned = True : newItem.NotNull = True
            fieldList.Add(newItem)

            newItem = New S_DBField()
            ' For an existing table, LuckGiftID is described by Size 20 and no TypeStr, which
            ' matches the varchar(20) width used at creation.
            newItem.Name = "LuckGiftID" : newItem.Type = TypeCode.String : newItem.Size = 20 : newItem.DefaultValue = String.Empty
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "PoolAward" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            ' DateTime is described as text here, matching the create script, unlike the datetime
            ' column used by the indexed table.
            newItem.Name = "DateTime" : newItem.Type = TypeCode.String : newItem.TypeStr = "text"
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "CapType" : newItem.Type = TypeCode.String : newItem.TypeStr = "text"
            fieldList.Add(newItem)

            If _db._DB_FieldAddModify(_tName, fieldList) Then
                nRunType = 1
            Else
                nRunType = 0
            End If
        End If

        If nRunType > 0 Then
            nRet = True
        End If

        fieldList.Clear()
        fieldList = Nothing

        mySbr.Clear()

        sqlStr = Nothing
        Return nRet
    End Function

    ''' <summary>
    ''' Ensures a table of counters: after the auto-increment ID, every column is int(4) NOT NULL
    ''' with default 0, both in the CREATE script and in the existing-table description.
    ''' </summary>
    Private Function EnsureCounterTable(ByRef _db As CDatabase, ByVal _tName As String) As Boolean
        Dim nRet As Boolean = False
        Dim fieldList As New List(Of S_DBField)()
        Dim sqlStr As String = String.Empty
        Dim nRunType As Int64
        Dim blNew As Boolean = True
        Dim mySbr As New StringBuilder()

        If _db._DB_TableExist(_tName) Then
            blNew = False
        End If

        If blNew Then
            sqlStr = "CREATE TABLE " + _tName + "("
            sqlStr &= "ID bigint(8) NOT NULL PRIMARY KEY AUTO_INCREMENT,"
            sqlStr &= "UID int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "Votes int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "LuckGiftID int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "FanExp int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "FanDay int(4) NOT NULL DEFAULT 0,"
            ' The last column line also closes the column list and ends the statement, so any
            ' column added after it must move the ");" too.
            sqlStr &= "FanLevel int(4) NOT NULL DEFAULT 0);"

            nRunType = _db._DB_ScriptExecute(sqlStr)

        Else
            Dim newItem As S_DBField

            ' The existing-table list repeats all seven columns in the same order as the CREATE
            ' script.
            newItem = New S_DBField()
            newItem.Name = "ID" : newItem.Type = TypeCode.Int64 : newItem.Unsigned = True : newItem.NotNull = True
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "UID" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "Votes" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "LuckGiftID" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "FanExp" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "FanDay" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "FanLevel" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            If _db._DB_FieldAddModify(_tName, fieldList) Then
                nRunType = 1
            Else
                nRunType = 0
            End If
        End If

        If nRunType > 0 Then
            nRet = True
        End If

        fieldList.Clear()
        fieldList = Nothing

        mySbr.Clear()

        sqlStr = Nothing
        Return nRet
    End Function

    ''' <summary>
    ''' Ensures the smallest layout: Cost, a 7-character LuckGiftID and a text CapType. It creates
    ''' the table with one script and has no ALTER step.
    ''' </summary>
    Private Function EnsureSimpleTable(ByRef _db As CDatabase, ByVal _tName As String) As Boolean
        Dim nRet As Boolean = False
        Dim sqlStr As String = String.Empty
        Dim nRunType As Int64
        Dim blNew As Boolean = True
        Dim fieldList As New List(Of S_DBField)()
        Dim mySbr As New StringBuilder()

        If _db._DB_TableExist(_tName) Then
            blNew = False
        End If

        If blNew Then
            sqlStr = "CREATE TABLE " + _tName + "("
            sqlStr &= "ID bigint(8) NOT NULL PRIMARY KEY AUTO_INCREMENT,"
            sqlStr &= "Cost int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "LuckGiftID varchar(7) NOT NULL DEFAULT 0,"
            sqlStr &= "CapType text NOT NULL);"

            nRunType = _db._DB_ScriptExecute(sqlStr)

        Else
            Dim newItem As S_DBField

            newItem = New S_DBField()
            newItem.Name = "ID" : newItem.Type = TypeCode.Int64 : newItem.Unsigned = True : newItem.NotNull = True
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "Cost" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            ' Size 7 matches the varchar(7) width used at creation, so both paths agree on the
            ' same maximum length.
            newItem.Name = "LuckGiftID" : newItem.Type = TypeCode.String : newItem.Size = 7 : newItem.DefaultValue = String.Empty
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "CapType" : newItem.Type = TypeCode.String : newItem.TypeStr = "text"
            fieldList.Add(newItem)

            If _db._DB_FieldAddModify(_tName, fieldList) Then
                nRunType = 1
            Else
                nRunType = 0
            End If
        End If

        If nRunType > 0 Then
            nRet = True
        End If

        fieldList.Clear()
        ' This variant clears the builder without using it, as its create path has no ALTER batch.
        mySbr.Clear()
        fieldList = Nothing

        sqlStr = Nothing
        Return nRet
    End Function

    ''' <summary>
    ''' Ensures the widest layout, with UID, Cost, PlayNum, LuckGiftID, CapType, CapLevel,
    ''' PoolAward, TypeMsg and DateTime. Like the indexed variant, it sends a follow-up command
    ''' batch after a successful create, and that batch's result replaces the create result.
    ''' </summary>
    Private Function EnsureExpiringTable(ByRef _db As CDatabase, ByVal _tName As String) As Boolean
        Dim nRet As Boolean = False
        Dim fieldList As New List(Of S_DBField)()
        Dim sqlStr As String = String.Empty
        Dim nRunType As Int64
        Dim blNew As Boolean = True
        Dim mySbr As New StringBuilder()

        If _db._DB_TableExist(_tName) Then
            blNew = False
        End If

        If blNew Then
            sqlStr = "CREATE TABLE " + _tName + "("
            sqlStr &= "ID bigint(8) NOT NULL PRIMARY KEY AUTO_INCREMENT,"
            sqlStr &= "UID int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "Cost int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "PlayNum int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "LuckGiftID varchar(7) NOT NULL DEFAULT 0,"
            sqlStr &= "CapType text NOT NULL,"
            sqlStr &= "CapLevel text NOT NULL,"
            sqlStr &= "PoolAward int(4) NOT NULL DEFAULT 0,"
            sqlStr &= "TypeMsg int(4) NOT NULL DEFAULT 0,"
            ' DateTime is a varchar(254) defaulting to an empty string. This is the column that
            ' the existing-table description below matches with Size 254 and DefaultValue
            ' String.Empty.
            sqlStr &= "DateTime varchar(254) NOT NULL DEFAULT ''"
            sqlStr &= ");"

            nRunType = _db._DB_ScriptExecute(sqlStr)

            ' The same gate as the indexed variant applies: a create result of 0 or less skips the
            ' batch and the function returns False.
            If nRunType > 0 Then
                mySbr.Clear()
                mySbr.AppendFormat("ALTER TABLE {0} CHANGE COLUMN `ID` `ID` bigint(8) NOT NULL PRIMARY KEY AUTO_INCREMENT FIRST, ADD INDEX pool (Pool ASC, DateTime ASC) , ADD INDEX wbkey (WBKey ASC, DateTime ASC); ", _db._DB_CharEnclose(_tName), "")
                mySbr.AppendFormat("", 1, _db._Conv_DataToStr(""), 0, 86400000, 1, 0)
                ' Whatever _DB_CommandExecute returns becomes the final status, so a positive
                ' create followed by a non-positive batch result still gives False.
                nRunType = _db._DB_CommandExecute(mySbr.ToString)
            End If
        Else
            ' For an existing table, the descriptions list DateTime, Cost, PlayNum, CapType,
            ' CapLevel, PoolAward and TypeMsg after ID. Text columns use TypeStr "text", and the
            ' integer columns use "int(4)" with default 0.
            Dim newItem As S_DBField

            newItem = New S_DBField()
            newItem.Name = "ID" : newItem.Type = TypeCode.Int64 : newItem.Unsigned = True : newItem.NotNull = True
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "DateTime" : newItem.Type = TypeCode.String : newItem.Size = 254 : newItem.DefaultValue = String.Empty
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "Cost" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "PlayNum" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "CapType" : newItem.Type = TypeCode.String : newItem.TypeStr = "text"
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "CapLevel" : newItem.Type = TypeCode.String : newItem.TypeStr = "text"
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "PoolAward" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            newItem = New S_DBField()
            newItem.Name = "TypeMsg" : newItem.Type = TypeCode.Int32 : newItem.TypeStr = "int(4)" : newItem.DefaultValue = 0
            fieldList.Add(newItem)

            If _db._DB_FieldAddModify(_tName, fieldList) Then
                nRunType = 1
            Else
                nRunType = 0
            End If
        End If

        ' The same positive-value rule as the other functions turns the shared status into the
        ' Boolean result.
        If nRunType > 0 Then
            nRet = True
        End If

        fieldList.Clear()
        fieldList = Nothing

        mySbr.Clear()
        mySbr = Nothing

        sqlStr = Nothing
        Return nRet
    End Function

#End Region

End Class
