' Makes sure three database tables exist and have the expected columns. Each private function asks
' CDatabase whether the named table exists. If it does not, the function runs a script assembled
' from StringTable fragments with the caller's table name spliced in. If it does, the function
' passes an ordered list of S_DBField descriptors to _DB_FieldAddModify. All three functions
' follow the same control flow and differ only in their fragment IDs and descriptor lists. Each
' returns True only when the branch that ran yields a positive outcome.
Imports System.Text
Imports WelsaLio
Imports WelsaLio.Db

Partial Public Class CZelos
    ''' <summary>
    ''' 检查表, 如果表不存在或表结构不一致,则自动处理
    ''' </summary>
    Private Function m_checkTableDef_Keyword(ByRef Db As CDatabase, ByVal sTable As String) As Boolean
        ' sSql collects the script only on the missing-table branch; on the other branch it stays
        ' empty and is never executed.
        Dim sSql As String
        Dim Fields As List(Of S_DBField)
        Dim Field As S_DBField
        ' ind holds the outcome of whichever branch ran: either the raw value from
        ' _DB_ScriptExecute, or 1/0 mapped from the Boolean of _DB_FieldAddModify, so one test at
        ' the end serves both paths.
        Dim ind As Long
        Dim ret As Boolean = False

        Fields = New List(Of S_DBField)
        sSql = String.Empty

        'True 如果数据表需要创建
        Dim needCrtTable As Boolean = True
        Dim sbTmp As StringBuilder = New StringBuilder()

        ' Existence is the only check before choosing a branch: an existing table is never rebuilt
        ' here, and a missing table gets no per-column check because it comes from the single
        ' script.
        If Db._DB_TableExist(sTable) Then
            needCrtTable = False
        End If

        If needCrtTable Then
            '全部创建新表
            sSql = StringTable.GetString(2006592904) + sTable + StringTable.GetString(2006593965)
            ' Every fragment after the table name is appended in order. Nothing in the code ties
            ' this sequence to the 24 descriptors in the other branch, so a column change has to
            ' be made in both places.
            sSql += StringTable.GetString(2006594029)
            sSql += StringTable.GetString(2006593991)
            sSql += StringTable.GetString(2006593341)
            sSql += StringTable.GetString(2006593825)
            sSql += StringTable.GetString(2006593913)
            sSql += StringTable.GetString(2006593876)
            sSql += StringTable.GetString(2006594220)
            sSql += StringTable.GetString(2006594180)
            sSql += StringTable.GetString(2006594270)
            sSql += StringTable.GetString(2006594106)
            sSql += StringTable.GetString(2006594077)
            sSql += StringTable.GetString(2006594166)
            sSql += StringTable.GetString(2006594131)
            sSql += StringTable.GetString(2006594481)
            sSql += StringTable.GetString(2006594442)
            sSql += StringTable.GetString(2006593354)
            sSql += StringTable.GetString(2006591653)
            sSql += StringTable.GetString(2006594555)
            sSql += StringTable.GetString(2006594529)
            sSql += StringTable.GetString(2006594501)
            sSql += StringTable.GetString(2006594332)
            sSql += StringTable.GetString(2006594421)
            sSql += StringTable.GetString(2006596797)
            sSql += StringTable.GetString(2006596761)

            ' The script's return value is stored as is: 0 or below makes the function return
            ' False, 1 or more makes it True.
            ind = Db._DB_ScriptExecute(sSql)
        Else
            '检查字段属性
            Field = New S_DBField
            ' Each descriptor is created fresh, filled and added, and list order is the order
            ' handed to _DB_FieldAddModify. This first entry, shared by all three functions, is a
            ' non-null unsigned 64-bit integer with no default.
            Field.Name = StringTable.GetString(2006590915)
            Field.Type = TypeCode.Int64
            Field.Unsigned = True
            Field.NotNull = True
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596737)
            Field.Type = TypeCode.String
            ' Size sets the declared length of string columns; this file uses 10, 30, 40, 50, 100,
            ' 254 and 20000.
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596851)
            Field.Type = TypeCode.String
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006591932)
            Field.Type = TypeCode.String
            Field.Size = 254
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596837)
            Field.Type = TypeCode.String
            Field.Size = 254
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596820)
            Field.Type = TypeCode.String
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596811)
            Field.Type = TypeCode.String
            Field.Size = 254
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596666)
            Field.Type = TypeCode.String
            Field.Size = 254
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596653)
            Field.Type = TypeCode.String
            Field.Size = 10
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596639)
            Field.Type = TypeCode.String
            Field.Size = 100
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596626)
            Field.Type = TypeCode.Int32
            ' Int32 columns in this function also carry the same TypeStr entry next to their
            ' TypeCode; how the two combine is decided inside _DB_FieldAddModify.
            Field.TypeStr = StringTable.GetString(2006595127)
            Field.DefaultValue = 0
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596610)
            Field.Type = TypeCode.String
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596727)
            Field.Type = TypeCode.String
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596712)
            Field.Type = TypeCode.String
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596702)
            Field.Type = TypeCode.String
            Field.Size = 100
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596690)
            Field.Type = TypeCode.String
            ' At 20000 this is the widest string column in the file; its mapping to a concrete
            ' column type is left to _DB_FieldAddModify.
            Field.Size = 20000
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006591894)
            Field.Type = TypeCode.DateTime
            ' The DateTime default is given as the number 0 rather than as a date value.
            Field.DefaultValue = 0
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006591877)
            Field.Type = TypeCode.DateTime
            Field.DefaultValue = 0
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596681)
            Field.Type = TypeCode.Int32
            Field.TypeStr = StringTable.GetString(2006595127)
            ' Unlike the other integer columns in this function, this one defaults to 3 instead of
            ' 0.
            Field.DefaultValue = 3
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597052)
            Field.Type = TypeCode.Int32
            Field.TypeStr = StringTable.GetString(2006595127)
            Field.DefaultValue = 0
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597041)
            Field.Type = TypeCode.String
            Field.Size = 10
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597024)
            Field.Type = TypeCode.String
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597009)
            ' A second non-null unsigned 64-bit column with no default, set up like the first
            ' entry.
            Field.Type = TypeCode.Int64
            Field.Unsigned = True
            Field.NotNull = True
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596993)
            Field.Type = TypeCode.String
            Field.Size = 50
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            ' Only the Boolean outcome is kept: True becomes 1 and False becomes 0, so the ind > 0
            ' test below works the same as on the script path.
            If Db._DB_FieldAddModify(sTable, Fields) Then
                ind = 1
            Else
                ind = 0
            End If
        End If

        ' Example: a script return of 1 gives True and a return of 0 gives False; on the
        ' descriptor path ind is already 1 or 0.
        If ind > 0 Then
            ret = True
        End If

        ' This is local cleanup only. ret is already fixed, so these lines do not change the
        ' result.
        Fields.Clear()
        Fields = Nothing
        sbTmp.Clear()
        sSql = Nothing

        ' Assigning to the function name sets the return value. Db is passed ByRef but never
        ' reassigned, so the caller's reference is unchanged.
        m_checkTableDef_Keyword = ret
    End Function

    ''' <summary>
    ''' Ensures a second table with the same two-branch flow as m_checkTableDef_Keyword. A missing
    ''' table gets a script of ten fragments after the table name, and an existing one gets ten
    ''' descriptors passed to _DB_FieldAddModify. Returns True only when ind ends positive.
    ''' </summary>
    Private Function EnsureTableSchemaTwo(ByRef Db As CDatabase, ByVal sTable As String) As Boolean
        Dim sSql As String
        Dim Fields As List(Of S_DBField)
        Dim Field As S_DBField
        Dim ind As Long
        Dim ret As Boolean = False

        Fields = New List(Of S_DBField)
        sSql = String.Empty

        'True 如果数据表需要创建
        Dim needCrtTable As Boolean = True
        Dim sbTmp As StringBuilder = New StringBuilder()

        If Db._DB_TableExist(sTable) Then
            needCrtTable = False
        End If

        If needCrtTable Then
            '全部创建新表
            sSql = StringTable.GetString(2006592904) + sTable + StringTable.GetString(2006593965)
            ' The opening pair of fragment IDs and the final fragment match the first function;
            ' only the column fragments in between differ.
            sSql += StringTable.GetString(2006597106)
            sSql += StringTable.GetString(2006597062)
            sSql += StringTable.GetString(2006596894)
            sSql += StringTable.GetString(2006596963)
            sSql += StringTable.GetString(2006596942)
            sSql += StringTable.GetString(2006597307)
            sSql += StringTable.GetString(2006597286)
            sSql += StringTable.GetString(2006597266)
            sSql += StringTable.GetString(2006597251)
            sSql += StringTable.GetString(2006596761)

            ind = Db._DB_ScriptExecute(sSql)
        Else
            '检查字段属性
            Field = New S_DBField
            Field.Name = StringTable.GetString(2006590915)
            Field.Type = TypeCode.Int64
            Field.Unsigned = True
            Field.NotNull = True
            Fields.Add(Field)

            Field = New S_DBField
            ' Both unsigned 64-bit columns after the first entry default to 0 but, unlike that
            ' entry, are not marked NotNull.
            Field.Name = StringTable.GetString(2006597354)
            Field.Type = TypeCode.Int64
            Field.Unsigned = True
            Field.DefaultValue = 0
            Fields.Add(Field)

            Field = New S_DBField
            ' In m_checkTableDef_Keyword this name ID is an Int32 with a TypeStr, but here it is
            ' an unsigned Int64. The descriptors are built per table, so changing one does not
            ' change the other.
            Field.Name = StringTable.GetString(2006597052)
            Field.Type = TypeCode.Int64
            Field.Unsigned = True
            Field.DefaultValue = 0
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597339)
            Field.Type = TypeCode.DateTime
            ' This DateTime column takes both its TypeStr and its default from string-table
            ' entries, unlike the numeric 0 defaults of the DateTime columns in the first
            ' function.
            Field.TypeStr = StringTable.GetString(2006593260)
            Field.DefaultValue = StringTable.GetString(2006593244)
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597322)
            Field.Type = TypeCode.String
            ' The last six columns are strings with no Size or DefaultValue. Their type comes
            ' entirely from one shared TypeStr entry, so changing that entry affects all six.
            Field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597183)
            Field.Type = TypeCode.String
            Field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597166)
            Field.Type = TypeCode.String
            Field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597155)
            Field.Type = TypeCode.String
            Field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597141)
            Field.Type = TypeCode.String
            Field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597128)
            Field.Type = TypeCode.String
            Field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(Field)

            ' Same 1/0 mapping as in the first function, feeding the same ind > 0 test.
            If Db._DB_FieldAddModify(sTable, Fields) Then
                ind = 1
            Else
                ind = 0
            End If
        End If

        If ind > 0 Then
            ret = True
        End If

        Fields.Clear()
        Fields = Nothing
        sbTmp.Clear()
        sSql = Nothing

        ' Returns ret through the function name; Db is not reassigned.
        EnsureTableSchemaTwo = ret
    End Function

    ''' <summary>
    ''' Ensures a third table with the same flow: a script of eleven fragments after the table name
    ''' for a missing table, otherwise eleven descriptors. Several column name IDs and sizes repeat
    ''' entries from m_checkTableDef_Keyword, such as the two 254-length strings, the 30/30/30/100
    ''' group and the 50-length column. A shared column edited in one function stays unchanged in
    ''' the other.
    ''' </summary>
    Private Function EnsureTableSchemaThree(ByRef Db As CDatabase, ByVal sTable As String) As Boolean
        Dim sSql As String
        Dim Fields As List(Of S_DBField)
        Dim Field As S_DBField
        Dim ind As Long
        Dim ret As Boolean = False

        Fields = New List(Of S_DBField)
        sSql = String.Empty

        'True 如果数据表需要创建
        Dim needCrtTable As Boolean = True
        Dim sbTmp As StringBuilder = New StringBuilder()

        If Db._DB_TableExist(sTable) Then
            needCrtTable = False
        End If

        If needCrtTable Then
            '全部创建新表
            sSql = StringTable.GetString(2006592904) + sTable + StringTable.GetString(2006593965)
            sSql += StringTable.GetString(2006597238)
            ' Most fragments here reuse IDs from the first function's script, including its two
            ' closing fragments; the first and the two before the closing pair are not used
            ' elsewhere in the file.
            sSql += StringTable.GetString(2006593341)
            sSql += StringTable.GetString(2006593825)
            sSql += StringTable.GetString(2006594077)
            sSql += StringTable.GetString(2006594166)
            sSql += StringTable.GetString(2006594131)
            sSql += StringTable.GetString(2006594481)
            sSql += StringTable.GetString(2006597202)
            sSql += StringTable.GetString(2006597553)
            sSql += StringTable.GetString(2006596797)
            sSql += StringTable.GetString(2006596761)

            ind = Db._DB_ScriptExecute(sSql)
        Else
            '检查字段属性
            Field = New S_DBField
            Field.Name = StringTable.GetString(2006590915)
            Field.Type = TypeCode.Int64
            Field.Unsigned = True
            Field.NotNull = True
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597522)
            Field.Type = TypeCode.Int32
            ' This Int32 uses the same TypeStr entry as the first function's integer columns.
            Field.TypeStr = StringTable.GetString(2006595127)
            Field.DefaultValue = 0
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006591932)
            Field.Type = TypeCode.String
            Field.Size = 254
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596837)
            Field.Type = TypeCode.String
            Field.Size = 254
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596610)
            Field.Type = TypeCode.String
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596727)
            Field.Type = TypeCode.String
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596712)
            Field.Type = TypeCode.String
            Field.Size = 30
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596702)
            Field.Type = TypeCode.String
            Field.Size = 100
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006597507)
            Field.Type = TypeCode.String
            ' Size 40 appears only in this descriptor.
            Field.Size = 40
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006591971)
            Field.Type = TypeCode.Int32
            ' This integer uses a different TypeStr entry from every other Int32 column in the
            ' file, so its column type can differ even though its TypeCode matches.
            Field.TypeStr = StringTable.GetString(2006591961)
            Field.DefaultValue = 0
            Fields.Add(Field)

            Field = New S_DBField
            Field.Name = StringTable.GetString(2006596993)
            Field.Type = TypeCode.String
            Field.Size = 50
            Field.DefaultValue = String.Empty
            Fields.Add(Field)

            ' As in the other two functions, the Boolean becomes 1 or 0 so the shared test below
            ' decides the result.
            If Db._DB_FieldAddModify(sTable, Fields) Then
                ind = 1
            Else
                ind = 0
            End If
        End If

        If ind > 0 Then
            ret = True
        End If

        ' Cleanup runs after ret is decided and does not affect the returned value.
        Fields.Clear()
        Fields = Nothing
        sbTmp.Clear()
        sSql = Nothing

        EnsureTableSchemaThree = ret
    End Function

End Class
