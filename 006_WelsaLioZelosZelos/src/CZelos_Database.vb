' Makes sure two tables exist in a WelsaLio.Db.CDatabase, each with a fixed set of columns. Both
' functions first ask the database whether the named table exists. If it does not, they build one
' CREATE TABLE statement and run it as a script. If it does, they describe each column as an
' S_DBField and pass the whole list to _DB_FieldAddModify. Either way, the outcome is reduced to
' an affected count and returned as a Boolean. The first table's columns are written inline, while
' most of the second table's column text comes from Global.StringTable lookups.
Imports System.Text
Imports WelsaLio.Db

Partial Public Class CZelos

    ''' <summary>
    ''' Returns True when the table was missing and the creation script returned a positive count,
    ''' or when the table existed and _DB_FieldAddModify returned True; otherwise it returns False.
    ''' db is passed ByRef but never reassigned, so the caller keeps the same reference.
    ''' </summary>
    Private Function EnsureTableWithCounters(ByRef db As WelsaLio.Db.CDatabase, tableName As String) As Boolean
        Dim result As Boolean = False
        Dim fields As List(Of S_DBField) = New List(Of S_DBField)()
        Dim sql As String = String.Empty
        Dim field As New S_DBField()
        Dim affected As Long
        Dim createTable As Boolean = True
        Dim builder As New StringBuilder

        ' Only this existence check chooses the path, so one call never does both. A table created
        ' here is not also passed to _DB_FieldAddModify.
        If db._DB_TableExist(tableName) = True Then
            createTable = False
        End If

        If createTable = True Then
            ' tableName is joined into the SQL without quoting, so the caller must pass a name
            ' that is already a valid identifier. Column names are backtick-quoted, and id is
            ' declared INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT, so new rows receive their ids
            ' from the database.
            sql = "CREATE TABLE " & tableName & " (`id` INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,"
            sql = sql & "`m_id` INTEGER DEFAULT 0,"
            sql = sql & "`w` INTEGER DEFAULT 0,"
            sql = sql & "`h` INTEGER DEFAULT 0,"
            sql = sql & "`p_x` DOUBLE DEFAULT 0,"
            sql = sql & "`p_y` DOUBLE DEFAULT 0,"
            sql = sql & "`rot` INTEGER DEFAULT 0,"
            sql = sql & "`rot_rand` FLOAT DEFAULT 0,"
            sql = sql & "`txt` TEXT DEFAULT '',"
            ' The last column has no trailing comma because the closing parenthesis comes next.
            ' Adding a column after size needs a comma added here.
            sql = sql & "`size` INTEGER DEFAULT 0"
            sql = sql & ");"

            ' The Long returned by the script run becomes the affected count tested below.
            affected = db._DB_ScriptExecute(sql)
        Else
            ' The field list names the same ten columns as the CREATE statement, in the same
            ' order. id comes first and is marked NotNull with no default.
            field.Name = "id"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)

            ' A new S_DBField is made before each column, so setting the next column's properties
            ' cannot alter an entry already added to the list.
            field = New S_DBField()
            field.Name = "m_id"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = "w"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = "h"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = "p_x"
            ' Positions use TypeCode.Decimal together with TypeStr DOUBLE, matching the DOUBLE
            ' type in the CREATE statement. The unsigned Int64 columns give only a TypeCode.
            field.Type = TypeCode.Decimal
            field.TypeStr = "DOUBLE"
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = "p_y"
            field.Type = TypeCode.Decimal
            field.TypeStr = "DOUBLE"
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = "rot"
            field.Type = TypeCode.Int32
            field.TypeStr = "INTEGER"
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = "rot_rand"
            field.Type = TypeCode.Decimal
            field.TypeStr = "DOUBLE"
            field.DefaultValue = 0
            fields.Add(field)

            ' txt gets TypeStr TEXT and no DefaultValue, whereas every numeric column in this list
            ' defaults to 0.
            field = New S_DBField()
            field.Name = "txt"
            field.Type = TypeCode.String
            field.TypeStr = "TEXT"
            fields.Add(field)

            field = New S_DBField()
            field.Name = "size"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            ' The Boolean from _DB_FieldAddModify is mapped to 1 or 0, so both paths share the
            ' same affected > 0 test.
            If db._DB_FieldAddModify(tableName, fields) = True Then
                affected = 1
            Else
                affected = 0
            End If
        End If

        ' Worked cases: table missing and script returns 1 gives True; table missing and script
        ' returns 0 gives False; table present and _DB_FieldAddModify returns False gives False.
        If affected > 0 Then
            result = True
        End If

        ' The list and the SQL text are released before returning. result is already fixed, so
        ' this cleanup does not change the return value.
        fields.Clear()
        fields = Nothing
        builder.Clear()
        sql = Nothing

        Return result
    End Function

    ''' <summary>
    ''' Follows the same two-path flow as EnsureTableWithCounters for a wider table, and returns
    ''' True under the same conditions. Apart from id, the column text and names are obtained from
    ''' Global.StringTable by numeric key rather than written inline.
    ''' </summary>
    Private Function EnsureElementTable(ByRef db As WelsaLio.Db.CDatabase, tableName As String) As Boolean
        Dim result As Boolean = False
        Dim fields As List(Of S_DBField) = New List(Of S_DBField)()
        Dim sql As String = String.Empty
        Dim field As New S_DBField()
        Dim affected As Long
        Dim createTable As Boolean = True
        Dim builder As New StringBuilder

        If db._DB_TableExist(tableName) = True Then
            createTable = False
        End If

        If createTable = True Then
            ' Only id is written inline. Every later part of the column list, up to the closing
            ' parenthesis, is a StringTable entry, so the exact SQL text, including any
            ' separators, depends on what those entries return.
            sql = "CREATE TABLE " & tableName & " (`id` INTEGER NOT NULL PRIMARY KEY AUTOINCREMENT,"
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006582646)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006597106)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581358)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581315)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581651)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581735)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581697)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581529)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581606)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581575)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581919)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006582007)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581968)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581800)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581769)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006581854)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006582200)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006582169)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006582259)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006582220)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006582055)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006582143)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006582105)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006584498)
            sql = sql & Global.StringTable.dje_z7KKR9JB5_ejd(2006584456)
            sql = sql & ");"

            affected = db._DB_ScriptExecute(sql)
        Else
            ' The Else path lists id plus 25 further columns, each named through StringTable. The
            ' CREATE path uses its own separate keys, and nothing here checks that the two lists
            ' agree, so a column change has to be made in both places.
            field = New S_DBField()
            field.Name = "id"
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            fields.Add(field)

            field = New S_DBField()
            ' The eight columns after id are unsigned Int64 with default 0, described only by
            ' TypeCode.
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006583187)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006597354)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006590765)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584538)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584519)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584372)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584363)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584348)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            ' Int32 columns carry TypeStr INTEGER and default 0, the same way rot is described in
            ' the other table.
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584326)
            field.Type = TypeCode.Int32
            field.TypeStr = "INTEGER"
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            ' String columns set a Size and an empty-string default instead of a TypeStr. The Size
            ' values in this list are 45, 255, 5, 8, 4 and 500, depending on the column.
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584436)
            field.Type = TypeCode.String
            field.Size = 45
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584420)
            field.Type = TypeCode.String
            field.Size = 45
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584404)
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584392)
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584763)
            field.Type = TypeCode.Int32
            field.TypeStr = "INTEGER"
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584745)
            field.Type = TypeCode.String
            field.Size = 45
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006582459)
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584726)
            field.Type = TypeCode.Int32
            field.TypeStr = "INTEGER"
            field.DefaultValue = 0
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584708)
            field.Type = TypeCode.String
            field.Size = 5
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584823)
            field.Type = TypeCode.String
            field.Size = 8
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584809)
            field.Type = TypeCode.String
            field.Size = 4
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584793)
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            ' At 500, this is the largest Size in the list. The other string columns stay at 255
            ' or below.
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584776)
            field.Type = TypeCode.String
            field.Size = 500
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006595897)
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584637)
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fields.Add(field)

            field = New S_DBField()
            field.Name = Global.StringTable.dje_z7KKR9JB5_ejd(2006584618)
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            fields.Add(field)

            ' As in the other method, the Boolean result becomes 1 or 0, so a single test decides
            ' the return value.
            If db._DB_FieldAddModify(tableName, fields) = True Then
                affected = 1
            Else
                affected = 0
            End If
        End If

        If affected > 0 Then
            result = True
        End If

        ' The local list and SQL text are released after result is settled, so the return value
        ' depends only on the affected count.
        fields.Clear()
        fields = Nothing
        builder.Clear()
        sql = Nothing

        Return result
    End Function

End Class
