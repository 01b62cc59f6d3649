' Makes sure four database tables exist with an expected set of columns, through a CDatabase
' passed in by the caller. Each function first asks the database whether the named table exists.
' If it does not, the function builds a create script from string fragments and runs it. If it
' does, the function builds a list of S_DBField descriptors and hands them to _DB_FieldAddModify.
' Both paths end in a Long result, and the function returns True only when that result is
' positive. The statement table also gets an index and a seed row right after a successful create.
Imports System.Text
Imports WelsaLio.Db

Partial Public Class CZelos
#Region "DB 初始化"

    ''' <summary>
    ''' 建立账号表
    ''' </summary>
    Private Function EnsureBlockTable(ByRef _DB As CDatabase, _TableName As String) As Boolean
        ' Starts False, so any path that leaves res at zero or below reports failure to the
        ' caller.
        Dim bRet As Boolean = False
        Dim Fields As New List(Of S_DBField)
        Dim _sqlstr = String.Empty
        Dim bCreate As Boolean = True
        Dim sb As StringBuilder = New Global.System.Text.StringBuilder()

        '先检查是否存在
        Select Case True
            ' With Select Case True, the first Case whose expression is True runs. So bCreate is
            ' cleared only when _DB_TableExist reports the table, and it stays True otherwise.
            Case _DB._DB_TableExist(_TableName)
                bCreate = False
                Exit Select
        End Select

        '执行创建或修改操作
        Dim res As Long
        ' Create path: the whole table is defined in one script instead of field by field.
        If bCreate Then
            ' The script is the create prefix, the table name and the head fragment, followed by
            ' the column fragments in the order they are appended. Each append adds an empty
            ' string in front, so the fragment goes in unchanged.
            _sqlstr = _SQL_CreateTable & _TableName & _SQL_Head
            _sqlstr &= "" & _SQL_UserID
            _sqlstr &= "" & _SQL_UserType
            _sqlstr &= "" & _SQL_Keyx
            _sqlstr &= "" & _SQL_Keyk
            _sqlstr &= "" & _SQL_UserName
            _sqlstr &= "" & _SQL_PassWord
            _sqlstr &= "" & _SQL_UserNick
            _sqlstr &= "" & _SQL_UserDesc
            _sqlstr &= "" & _SQL_DeviceID
            _sqlstr &= "" & _SQL_CreateTime
            _sqlstr &= "" & _SQL_LastTime
            _sqlstr &= "" & _SQL_LastLogin
            _sqlstr &= "" & _SQL_AccToken
            _sqlstr &= "" & _SQL_SignToken
            _sqlstr &= "" & _SQL_PublicAcc
            _sqlstr &= "" & _SQL_AppId
            _sqlstr &= "" & _SQL_Created
            _sqlstr &= "" & _SQL_Status

            ' The closing fragment must come after every column fragment, so new columns belong
            ' above this line.
            _sqlstr &= _SQL_CreateTable_End

            ' res takes the Long returned by the script call. The success check further down
            ' treats only a positive value as success.
            res = _DB._DB_ScriptExecute(_sqlstr)
        Else
            '不用创建表, 逐个字段修改
            Dim _Field As S_DBField

            ' Existing-table path. A new S_DBField is created for each column, so Size,
            ' DefaultValue and TypeStr set for one column do not carry over into the next.
            _Field = New S_DBField
            ' 非复合主键时  设为自增  复合时需要自己指定默认值
            _Field.Name = _DB_PRI_AutoID
            _Field.Type = TypeCode.Int64
            _Field.Unsigned = True
            _Field.NotNull = True
            Fields.Add(_Field)

            _Field = New S_DBField
            ' This path and the create path above list their columns separately, so a column
            ' change needs both lists edited to keep new and existing tables alike.
            _Field.Name = _SQL_UserType
            _Field.Type = TypeCode.Int64
            _Field.Unsigned = True
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Keyx
            _Field.Type = TypeCode.Int64
            _Field.Unsigned = True
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Keyk
            _Field.Type = TypeCode.String
            ' String columns carry an explicit Size. Across this function it ranges from 10 to
            ' 1000 characters depending on the column.
            _Field.Size = 254
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_UserName
            _Field.Type = TypeCode.String
            _Field.Size = 254
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_PassWord
            _Field.Type = TypeCode.String
            _Field.Size = 30
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_UserNick
            _Field.Type = TypeCode.String
            _Field.Size = 254
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_UserDesc
            _Field.Type = TypeCode.String
            _Field.Size = 254
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_DeviceID
            _Field.Type = TypeCode.String
            _Field.Size = 10
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_CreateTime
            _Field.Type = TypeCode.String
            _Field.Size = 100
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_LastTime
            _Field.Type = TypeCode.String
            _Field.Size = 30
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_LastLogin
            _Field.Type = TypeCode.String
            _Field.Size = 30
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)


            _Field = New S_DBField
            _Field.Name = _SQL_AccToken
            _Field.Type = TypeCode.String
            _Field.Size = 30
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_PublicAcc
            _Field.Type = TypeCode.String
            _Field.Size = 100
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_AppId
            _Field.Type = TypeCode.String
            _Field.Size = 30
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_SignToken
            _Field.Type = TypeCode.String
            _Field.Size = 1000
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            ' DateTime columns are given the integer 0 as their default, with no Size.
            _Field = New S_DBField
            _Field.Name = _SQL_Created
            _Field.Type = TypeCode.DateTime
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Modified
            _Field.Type = TypeCode.DateTime
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            ' This field keeps Type as String but sets TypeStr from the datetime type string, and
            ' it is added without a Size or DefaultValue.
            _Field = New S_DBField
            _Field.Name = _SQL_Deleted
            _Field.Type = TypeCode.String
            _Field.TypeStr = _SQL_DataTypeStr_Datetime

            Fields.Add(_Field)

            ' The Boolean from _DB_FieldAddModify is mapped to 1 or 0, so both paths share the
            ' same res > 0 test.
            If _DB._DB_FieldAddModify(_TableName, Fields) Then
                res = 1
            Else
                res = 0
            End If

        End If

        ' The success test shared by both paths. A create script returning 0 or a negative count
        ' gives False, the same as a failed field update.
        If res > 0 Then
            bRet = True
        End If

        ' Local cleanup only. The list and strings are dropped before the Boolean goes back.
        Fields.Clear()
        Fields = Nothing
        sb.Clear()
        _sqlstr = Nothing
        Return bRet
    End Function
    ''' <summary>
    ''' 建立Cookie表
    ''' </summary>
    Private Function EnsureDateTable(ByRef _DB As CDatabase, _TableName As String) As Boolean
        ' Same check, create-or-modify flow as the account table, with the Device, Rows, Cols and
        ' Status fragments on the create path.
        Dim bRet As Boolean = False
        Dim Fields As New List(Of S_DBField)
        Dim _sqlstr = String.Empty
        Dim bCreate As Boolean = True
        Dim sb As StringBuilder = New Global.System.Text.StringBuilder()

        '先检查是否存在
        Select Case True
            Case _DB._DB_TableExist(_TableName)
                bCreate = False
                Exit Select
        End Select

        '执行创建或修改操作
        Dim res As Long
        ' The create path lists Status, but the field list on the existing-table path does not, so
        ' only newly created tables get it from here.
        If bCreate Then
            _sqlstr = _SQL_CreateTable & _TableName & _SQL_Head
            _sqlstr &= "" & _SQL_Device
            _sqlstr &= "" & _SQL_Rows
            _sqlstr &= "" & _SQL_Cols
            _sqlstr &= "" & _SQL_Status

            _sqlstr &= _SQL_CreateTable_End

            res = _DB._DB_ScriptExecute(_sqlstr)
        Else
            '不用创建表, 逐个字段修改
            Dim _Field As S_DBField

            _Field = New S_DBField
            ' 非复合主键时  设为自增  复合时需要自己指定默认值
            _Field.Name = _DB_PRI_AutoID
            _Field.Type = TypeCode.Int64
            _Field.Unsigned = True
            _Field.NotNull = True
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Device
            _Field.Type = TypeCode.String
            _Field.Size = 254
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Rows
            ' Rows and Cols are described as DateTime columns with default 0 on the existing-table
            ' path.
            _Field.Type = TypeCode.DateTime
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Cols
            _Field.Type = TypeCode.DateTime
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            ' Same datetime TypeStr arrangement as the account table, without a Size or default.
            _Field = New S_DBField
            _Field.Name = _SQL_Deleted
            _Field.Type = TypeCode.String
            _Field.TypeStr = _SQL_DataTypeStr_Datetime
            Fields.Add(_Field)

            ' Mapped to 1 or 0 so the shared success check below applies.
            If _DB._DB_FieldAddModify(_TableName, Fields) Then
                res = 1
            Else
                res = 0
            End If

        End If

        If res > 0 Then
            bRet = True
        End If

        Fields.Clear()
        Fields = Nothing
        sb.Clear()
        _sqlstr = Nothing
        Return bRet
    End Function

    ''' <summary>
    ''' 建立日志表
    ''' </summary>
    Private Function EnsureStatementTable(ByRef _DB As CDatabase, _TableName As String) As Boolean
        Dim bRet As Boolean = False
        Dim Fields As New List(Of S_DBField)
        Dim _sqlstr = String.Empty
        Dim bCreate As Boolean = True
        Dim sb As StringBuilder = New Global.System.Text.StringBuilder()

        '先检查是否存在
        Select Case True
            Case _DB._DB_TableExist(_TableName)
                bCreate = False
                Exit Select
        End Select

        '执行创建或修改操作
        Dim res As Long
        If bCreate Then
            ' The create script for the statement table holds twelve column fragments, from
            ' DeviceName through OpenConn.
            _sqlstr = _SQL_CreateTable & _TableName & _SQL_Head
            _sqlstr &= "" & _SQL_DeviceName
            _sqlstr &= "" & _SQL_DeviceType
            _sqlstr &= "" & _SQL_Device
            _sqlstr &= "" & _SQL_Url
            _sqlstr &= "" & _SQL_GeoX
            _sqlstr &= "" & _SQL_GeoY
            _sqlstr &= "" & _SQL_Area
            _sqlstr &= "" & _SQL_Carrier
            _sqlstr &= "" & _SQL_OnlineTime
            _sqlstr &= "" & _SQL_OfflineTime
            _sqlstr &= "" & _SQL_InitConn
            _sqlstr &= "" & _SQL_OpenConn
            _sqlstr &= _SQL_CreateTable_End


            ' The index and seed row below run only when this script returns a positive value. A
            ' failed create skips them and returns False.
            res = _DB._DB_ScriptExecute(_sqlstr)
            '正常创建日志表  创建索引

            If res > 0 Then

                ' Clears the builder before the two follow-up statements are formatted into it.
                sb.Clear()
                '有些字段没有超大  增加索引
                sb.AppendFormat("create index dk{1}req on {0}(`{1}`);insert into {0}(`DeviceName`,`Device`,`Url`,`OnlineTime`,`OfflineTime`)", _DB._DB_CharEnclose(_TableName), "Device")
                ' The five values match the five insert columns in order. DeviceName and Device
                ' each get "init" converted by _Conv_DataToStr, then Url = 1, OnlineTime = 2 and
                ' OfflineTime = 1.
                sb.AppendFormat(" values({0},{1},{2},{3},{4});", _DB._Conv_DataToStr("init"), _DB._Conv_DataToStr("init"), 1, 2, 1)

                ' Both statements go in one command call, and its result overwrites res. The
                ' function's return value therefore reflects this step, not the create script.
                res = _DB._DB_CommandExecute(sb.ToString())

            End If
        Else
            '不用创建表, 逐个字段修改
            Dim _Field As S_DBField

            ' Existing-table path. Same auto-ID descriptor as the other tables, then one
            ' descriptor per statement column.
            _Field = New S_DBField
            ' 非复合主键时  设为自增  复合时需要自己指定默认值
            _Field.Name = _DB_PRI_AutoID
            _Field.Type = TypeCode.Int64
            _Field.Unsigned = True
            _Field.NotNull = True
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_DeviceName
            _Field.Type = TypeCode.String
            _Field.Size = 40
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_DeviceType
            _Field.Type = TypeCode.String
            _Field.Size = 30
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)


            _Field = New S_DBField
            _Field.Name = _SQL_Device
            _Field.Type = TypeCode.String
            _Field.Size = 254
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)


            ' Url is an Int32 column here. TypeStr is set from the int type string alongside Type.
            _Field = New S_DBField
            _Field.Name = _SQL_Url
            _Field.Type = TypeCode.Int32
            _Field.TypeStr = _SQL_DataTypeStr_Int
            _Field.DefaultValue = 0
            Fields.Add(_Field)


            ' GeoX, GeoY and Area all use TypeCode.Decimal, with TypeStr from the decimal type
            ' string and default 0.
            _Field = New S_DBField
            _Field.Name = _SQL_GeoX
            _Field.Type = TypeCode.Decimal
            _Field.TypeStr = _SQL_DataTypeStr_Dec
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_GeoY
            _Field.Type = TypeCode.Decimal
            _Field.TypeStr = _SQL_DataTypeStr_Dec
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Area
            _Field.Type = TypeCode.Decimal
            _Field.TypeStr = _SQL_DataTypeStr_Dec
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Carrier
            _Field.Type = TypeCode.String
            _Field.Size = 30
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            ' OnlineTime and OfflineTime are Int32 with default 0. The seed row on the create path
            ' writes 2 and 1 into them.
            _Field = New S_DBField
            _Field.Name = _SQL_OnlineTime
            _Field.Type = TypeCode.Int32
            _Field.TypeStr = _SQL_DataTypeStr_Int
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_OfflineTime
            _Field.Type = TypeCode.Int32
            _Field.TypeStr = _SQL_DataTypeStr_Int
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            ' InitConn and OpenConn are the last two columns, both strings of size 254 with an
            ' empty default.
            _Field = New S_DBField
            _Field.Name = _SQL_InitConn
            _Field.Type = TypeCode.String
            _Field.Size = 254
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_OpenConn
            _Field.Type = TypeCode.String
            _Field.Size = 254
            _Field.DefaultValue = String.Empty
            Fields.Add(_Field)

            ' Any failure from the field update gives res = 0 and a False return.
            If _DB._DB_FieldAddModify(_TableName, Fields) Then
                res = 1
            Else
                res = 0
            End If

        End If

        ' On the create path res is the command result from the index and seed step. On the other
        ' path it is the mapped Boolean.
        If res > 0 Then
            bRet = True
        End If

        Fields.Clear()
        Fields = Nothing
        sb.Clear()
        sb = Nothing
        _sqlstr = Nothing

        Return bRet
    End Function

    ''' <summary>
    ''' Cookie表
    ''' </summary>
    Private Function EnsureCounterTable2(ByRef _DB As CDatabase, _TableName As String) As Boolean
        ' Same flow again, with three column fragments on the create path: Name, Value and Status.
        Dim bRet As Boolean = False
        Dim Fields As New List(Of S_DBField)
        Dim _sqlstr = String.Empty
        Dim bCreate As Boolean = True
        Dim sb As StringBuilder = New Global.System.Text.StringBuilder()


        '先检查是否存在
        Select Case True
            Case _DB._DB_TableExist(_TableName)
                bCreate = False
                Exit Select
        End Select

        '执行创建或修改操作
        Dim res As Long
        If bCreate Then
            ' Name, Value and Status are the only fragments between the head and the closing
            ' fragment.
            _sqlstr = _SQL_CreateTable & _TableName & _SQL_Head
            _sqlstr &= "" & _SQL_Name
            _sqlstr &= "" & _SQL_Value
            _sqlstr &= "" & _SQL_Status
            _sqlstr &= _SQL_CreateTable_End

            res = _DB._DB_ScriptExecute(_sqlstr)
        Else
            '不用创建表, 逐个字段修改
            Dim _Field As S_DBField

            ' The auto-ID descriptor is listed first here as in every table, so the field update
            ' sees the key before the data columns.
            _Field = New S_DBField
            ' 非复合主键时  设为自增  复合时需要自己指定默认值
            _Field.Name = _DB_PRI_AutoID
            _Field.Type = TypeCode.Int64
            _Field.Unsigned = True
            _Field.NotNull = True
            Fields.Add(_Field)


            ' Name, Value and Status are all Int32 columns with the int type string and default 0
            ' on this path.
            _Field = New S_DBField
            _Field.Name = _SQL_Name
            _Field.Type = TypeCode.Int32
            _Field.TypeStr = _SQL_DataTypeStr_Int
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Value
            _Field.Type = TypeCode.Int32
            _Field.TypeStr = _SQL_DataTypeStr_Int
            _Field.DefaultValue = 0
            Fields.Add(_Field)

            _Field = New S_DBField
            _Field.Name = _SQL_Status
            _Field.Type = TypeCode.Int32
            _Field.TypeStr = _SQL_DataTypeStr_Int
            _Field.DefaultValue = 0
            Fields.Add(_Field)


            ' Mapped to 1 or 0 for the shared success check.
            If _DB._DB_FieldAddModify(_TableName, Fields) Then
                res = 1
            Else
                res = 0
            End If

        End If

        ' True only when the create script returned a positive value or the field update
        ' succeeded.
        If res > 0 Then
            bRet = True
        End If

        Fields.Clear()
        Fields = Nothing
        sb.Clear()
        _sqlstr = Nothing
        Return bRet
    End Function
#End Region

End Class
