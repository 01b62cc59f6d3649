' Reads a table's column layout over an OleDb provider and turns each column into a field
' description. _TBL_FieldList runs an empty query to get the schema, copies name, nullability,
' default and size from each column, then lets ApplyFieldType set the type code and type text. The
' class also supplies SQL helpers for dates and conditional expressions.
Imports WelsaLio.Db

Friend NotInheritable Class SchemaFieldProvider
    Inherits DatabaseBase

    Public Sub New(connection As S_Connection)
        ' The provider has to exist before the base constructor runs, so it is built by a Shared
        ' helper.
        MyBase.New(CreateProvider(connection))


    End Sub

#Region "类型转换"

    ''' <summary>
    ''' Matches the column's CLR type name without regard to case, for example Int16 gives
    ''' TypeCode.Int16 and "Short". A name with no match leaves the field as it was. Because the
    ''' field is ByRef, the caller's copy is changed even when the return value is ignored.
    ''' </summary>
    Private Shared Function ApplyFieldType(column As DataColumn, ByRef field As S_DBField) As S_DBField


        Dim typeName = column.DataType.Name

        If StringComparer.OrdinalIgnoreCase.Equals(typeName, "DECIMAL") Then
            field.Type = TypeCode.Decimal
            field.TypeStr = "Decimal"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, "DOUBLE") Then
            field.Type = TypeCode.Double
            field.TypeStr = "Double"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, "STRING") Then
            field.Type = TypeCode.String
            field.TypeStr = "String"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, "INT32") Then
            field.Type = TypeCode.Int32
            field.TypeStr = "Int"

        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, "INT16") Then
            field.Type = TypeCode.Int16
            field.TypeStr = "Short"

        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, "INT64") Then
            field.Type = TypeCode.Int64
            field.TypeStr = "Long"

        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, "byte") Then
            field.Type = TypeCode.Byte
            field.TypeStr = "Byte"

        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, "Boolean") Then
            ' A Boolean column gets the text "Bit", not "Boolean".
            field.Type = TypeCode.Boolean
            field.TypeStr = "Bit"

        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, "BOOL") Then
            field.Type = TypeCode.Boolean
            field.TypeStr = "Boolean"
        End If

        Return field
    End Function

    Public Overrides Function _Conv_DateTimeToObject(value As Date) As Object
        ' A default Date is year 1, so it falls under the same test. For example, 1799-12-31 gives
        ' the integer 0, while 1801-01-01 returns the date itself.
        If value = Nothing OrElse value.Year <= 1800 Then
            Return 0
        Else
            Return value
        End If
    End Function
    ''' <summary>
    ''' The parts are joined verbatim with no quoting, so ("x&gt;1", "'a'", "'b'") gives
    ''' IF(x&gt;1,'a','b').
    ''' </summary>
    Public Overrides Function _Conv_IfToStr(condition As String, trueValue As String, falseValue As String) As String
        Return "IF(" & condition & "," & trueValue & "," & falseValue & ")"
    End Function
#End Region

    Public Overrides Function _TBL_FieldList(tableName As String) As S_DBField()
        Dim table As DataTable

        Dim column As DataColumn

        Dim index As Integer '下标

        Dim session As DatabaseSession = OpenSession()
        If session Is Nothing Then Return Nothing
        Dim fields As List(Of S_DBField)

        Dim result As QueryResult = Nothing
        ' WHERE 1=0 returns no rows but still fills in the columns. If the call fails, TryInvoke
        ' returns False and the method returns Nothing.
        If Not TryInvoke(Of DatabaseSession, String, QueryResult)(Function(querySession As DatabaseSession, sqlText As String) querySession.ExecuteQuery(sqlText), session, "SELECT * FROM " & tableName & " WHERE 1=0", result) Then Return Nothing
        fields = New List(Of S_DBField)

        ' Only the first table of the result set is read.
        If result.GetDataSet() Is Nothing Then Return Nothing
        table = result.GetDataSet().Tables(0)

        '1.1 遍历列，复制到数组中。  “字段名/说明/类型”
        For index = 0 To table.Columns.Count - 1 '遍历每列  ，字段名，说明
            column = table.Columns(index)
            Dim field As New S_DBField With {
                .Name = column.ColumnName
                }
            ' NotNull is the inverse of AllowDBNull.
            field.NotNull = Not column.AllowDBNull
            field.DefaultValue = column.DefaultValue
            ' ADO.NET gives MaxLength as -1 for columns that are not text, so Size is -1 for those
            ' columns.
            field.Size = column.MaxLength

            ' The returned value is discarded; the ByRef argument carries the type settings into
            ' the field.
            ApplyFieldType(column, field)

            fields.Add(field)
        Next
        Return fields.ToArray
    End Function

    Private Shared Function CreateProvider(connection As S_Connection) As OleDbProvider
        Return New OleDbProvider(connection)
    End Function

End Class
