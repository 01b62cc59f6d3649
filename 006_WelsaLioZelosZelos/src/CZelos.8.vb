' Makes sure three database tables exist and match the expected layout. Each function first asks
' the CDatabase whether the named table exists. If the table is missing, it builds a create script
' by joining StringTable fragments around the table name and runs it with _DB_ScriptExecute. If
' the table exists, it instead builds a list of S_DBField descriptors and passes it to
' _DB_FieldAddModify. Both paths set one affected count, and the function returns True only when
' that count is above zero.
Imports System.Data.Common
Imports System.Text

Imports WelsaLio.Db
Imports WelsaLio.Db.Drivers

Partial Public Class CZelos

#Region "私有函数 | 检测/修复数据库结构"

  ''' <summary>
  ''' Columns are described twice: once in the create script and once in the field list. A column
  ''' change must be made in both places, or new tables and repaired tables will differ.
  ''' </summary>
  Private Function EnsureRecordTable2(ByRef database As CDatabase, tableName As String) As Boolean
    Dim result As Boolean = False

    Dim fields As New List(Of S_DBField)
    Dim field As S_DBField
    Dim sql As String = String.Empty
    Dim affected As Long
    Dim createNew As Boolean = True

    Dim builder As New System.Text.StringBuilder

    ' This check alone picks the path. A table that exists is never recreated; it only goes
    ' through the field list below.
    If database._DB_TableExist(tableName) = True Then
      createNew = False
    End If

    If createNew = True Then
      ' The table name is placed unquoted between the opening fragment and the first column
      ' fragment, so it must already be a usable identifier. The same opening and closing
      ' fragments appear in all three functions, and the middle fragments are appended in column
      ' order.
      sql = StringTable.Get(2006592904) & tableName & StringTable.Get(2006593965)
      sql &= StringTable.Get(2006588687)
      sql &= StringTable.Get(2006587807)
      sql &= StringTable.Get(2006587510)
      sql &= StringTable.Get(2006587779)
      sql &= StringTable.Get(2006587873)
      sql &= StringTable.Get(2006587700)
      sql &= StringTable.Get(2006587654)
      sql &= StringTable.Get(2006587750)
      sql &= StringTable.Get(2006587717)
      sql &= StringTable.Get(2006588061)
      sql &= StringTable.Get(2006588149)
      sql &= StringTable.Get(2006596761)
      ' On this path, success depends only on the count returned by the script. If the script
      ' reports 0, the function returns False even though it ran.
      affected = database._DB_ScriptExecute(sql)
    Else
      ' The first descriptor is the same in all three functions: an Int64 column, unsigned and not
      ' null, under key 2006590915.
      field = New S_DBField
      field.Name = StringTable.Get(2006590915) : field.Type = TypeCode.Int64 : field.Unsigned = True : field.NotNull = True
      fields.Add(field)
      field = New S_DBField
      ' The Int32 columns carry a TypeStr beside Type. Two TypeStr keys are used across the
      ' functions, 2006595127 and 2006591961, and some columns that use them also set Unsigned.
      field.Name = StringTable.Get(2006589272) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.Unsigned = True : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588131) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006587834) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      ' Fixed-size string columns pair Size with an empty-string default. Sizes here range from 7
      ' to 1000.
      field.Name = StringTable.Get(2006584271) : field.Type = TypeCode.String : field.Size = 7 : field.DefaultValue = String.Empty
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588116) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006591961) : field.Unsigned = True : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588103) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006591961) : field.Unsigned = True : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006587957) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006587938) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006586631) : field.Type = TypeCode.String : field.Size = 1000 : field.DefaultValue = String.Empty
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006587918) : field.Type = TypeCode.String : field.Size = 1000 : field.DefaultValue = String.Empty
      fields.Add(field)
      field = New S_DBField
      ' This is the only descriptor in this function that gives a string column a TypeStr and
      ' leaves Size and DefaultValue unset.
      field.Name = StringTable.Get(2006587904) : field.Type = TypeCode.String : field.TypeStr = StringTable.Get(2006595431)
      fields.Add(field)

      ' The Boolean result is mapped to 1 or 0 so that both branches can share the single affected
      ' > 0 test below.
      If database._DB_FieldAddModify(tableName, fields) = True Then
        affected = 1
      Else
        affected = 0
      End If

    End If

    ' For example, a script that reports 1 row gives True, and a script that reports 0 gives
    ' False. A False from _DB_FieldAddModify sets affected to 0, which also gives False.
    If affected > 0 Then
      result = True
    End If

    ' The locals are cleared before the return. The caller sees only the Boolean result.
    fields.Clear() : fields = Nothing
    builder.Clear()
    sql = Nothing
    Return result
  End Function

  ''' <summary>
  ''' This follows the same create-or-repair pattern as EnsureRecordTable2. The create script has
  ''' seven column fragments between the shared opening and closing fragments, and the repair list
  ''' has eight descriptors.
  ''' </summary>
  Private Function EnsureSessionTable2(ByRef database As CDatabase, tableName As String) As Boolean
    Dim result As Boolean = False

    Dim fields As New List(Of S_DBField)
    Dim field As S_DBField
    Dim sql As String = String.Empty
    Dim affected As Long
    Dim createNew As Boolean = True

    Dim builder As New System.Text.StringBuilder

    If database._DB_TableExist(tableName) = True Then
      createNew = False
    End If

    If createNew = True Then
      ' Several fragments in this script are also used in EnsureEventTable's script, so editing
      ' one StringTable entry changes both tables.
      sql = StringTable.Get(2006592904) & tableName & StringTable.Get(2006593965)
      sql &= StringTable.Get(2006587510)
      sql &= StringTable.Get(2006588021)
      sql &= StringTable.Get(2006593991)
      sql &= StringTable.Get(2006584867)
      sql &= StringTable.Get(2006587989)
      sql &= StringTable.Get(2006588343)
      sql &= StringTable.Get(2006588307)
      sql &= StringTable.Get(2006596761)
      affected = database._DB_ScriptExecute(sql)
    Else
      field = New S_DBField
      field.Name = StringTable.Get(2006590915) : field.Type = TypeCode.Int64 : field.Unsigned = True : field.NotNull = True
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006587834) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588404) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      ' The string sizes here are 30, 254 and 250 under keys 2006596851, 2006596245 and
      ' 2006588372. EnsureEventTable uses the same keys with the same sizes, so keep the two in
      ' step.
      field.Name = StringTable.Get(2006596851) : field.Type = TypeCode.String : field.Size = 30 : field.DefaultValue = String.Empty
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006596245) : field.Type = TypeCode.String : field.Size = 254 : field.DefaultValue = String.Empty
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588389) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588372) : field.Type = TypeCode.String : field.Size = 250 : field.DefaultValue = String.Empty
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006584708) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)

      ' As in the other functions, only a True from _DB_FieldAddModify counts as success on an
      ' existing table.
      If database._DB_FieldAddModify(tableName, fields) = True Then
        affected = 1
      Else
        affected = 0
      End If

    End If

    If affected > 0 Then
      result = True
    End If

    fields.Clear() : fields = Nothing
    builder.Clear()
    sql = Nothing
    Return result
  End Function

  ''' <summary>
  ''' This follows the same pattern again. The create script has ten column fragments, and the
  ''' repair list has eleven descriptors, including two DateTime columns.
  ''' </summary>
  Private Function EnsureEventTable(ByRef database As CDatabase, tableName As String) As Boolean
    Dim result As Boolean = False

    Dim fields As New List(Of S_DBField)
    Dim field As S_DBField
    Dim sql As String = String.Empty
    Dim affected As Long
    Dim createNew As Boolean = True

    Dim builder As New System.Text.StringBuilder

    If database._DB_TableExist(tableName) = True Then
      createNew = False
    End If

    If createNew = True Then
      ' The fragment order here differs from the session script even where the keys are shared.
      ' Order decides the column order in a newly created table.
      sql = StringTable.Get(2006592904) & tableName & StringTable.Get(2006593965)
      sql &= StringTable.Get(2006588021)
      sql &= StringTable.Get(2006588363)
      sql &= StringTable.Get(2006588783)
      sql &= StringTable.Get(2006588746)
      sql &= StringTable.Get(2006588206)
      sql &= StringTable.Get(2006593991)
      sql &= StringTable.Get(2006584867)
      sql &= StringTable.Get(2006587989)
      sql &= StringTable.Get(2006588343)
      sql &= StringTable.Get(2006588174)
      sql &= StringTable.Get(2006596761)
      affected = database._DB_ScriptExecute(sql)
    Else
      field = New S_DBField
      field.Name = StringTable.Get(2006590915) : field.Type = TypeCode.Int64 : field.Unsigned = True : field.NotNull = True
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588404) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588266) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      ' These DateTime columns get the integer 0 as DefaultValue rather than a date. The value is
      ' passed to _DB_FieldAddModify unchanged.
      field.Name = StringTable.Get(2006589257) : field.Type = TypeCode.DateTime : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006587576) : field.Type = TypeCode.DateTime : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588254) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006596851) : field.Type = TypeCode.String : field.Size = 30 : field.DefaultValue = String.Empty
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006596245) : field.Type = TypeCode.String : field.Size = 254 : field.DefaultValue = String.Empty
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588389) : field.Type = TypeCode.Int32 : field.TypeStr = StringTable.Get(2006595127) : field.DefaultValue = 0
      fields.Add(field)
      field = New S_DBField
      field.Name = StringTable.Get(2006588372) : field.Type = TypeCode.String : field.Size = 250 : field.DefaultValue = String.Empty
      fields.Add(field)
      field = New S_DBField
      ' At size 1000 with an empty default, this is the widest string column in this table.
      field.Name = StringTable.Get(2006587443) : field.Type = TypeCode.String : field.Size = 1000 : field.DefaultValue = String.Empty
      fields.Add(field)

      If database._DB_FieldAddModify(tableName, fields) = True Then
        affected = 1
      Else
        affected = 0
      End If

    End If

    ' This is the same rule as in the other two functions: True only when the chosen path reported
    ' a count above zero.
    If affected > 0 Then
      result = True
    End If

    fields.Clear() : fields = Nothing
    builder.Clear()
    sql = Nothing
    Return result
  End Function

#End Region

End Class
