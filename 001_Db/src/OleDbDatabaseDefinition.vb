' Adapts DatabaseDefinition to an OleDbProvider built from the connection: it reads a table's
' columns and renders dates and conditions as query values. _TBL_FieldList runs a query that
' returns no rows, takes the schema of the first result table, and turns each DataColumn into an
' S_DBField whose type SetFieldType fills in. Any failure along the way, whether no driver, a
' failed load or no DataSet, yields Nothing rather than an empty array.
Imports System.Data.SqlClient
Imports WelsaLio.Db

Friend NotInheritable Class OleDbDatabaseDefinition
    Inherits DatabaseDefinition

    Public Sub New(ByRef connection As S_Connection)
        MyBase.New(CreateProvider(connection))
    End Sub

    ''' <summary>
    ''' Matches the column's .NET type name against the .NET type names behind the SqlDbType members, ignoring case. A name
    ''' with no match leaves Type and TypeStr as they were.
    ''' </summary>
    Private Shared Function SetFieldType(ByVal column As DataColumn, ByRef field As S_DBField) As S_DBField
        Dim typeName As String = column.DataType.Name
        If StringComparer.OrdinalIgnoreCase.Equals(typeName, NameOf(SqlDbType.Decimal)) Then
            field.Type = TypeCode.Decimal
            field.TypeStr = "Decimal"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, GetType(Double).Name) Then
            field.Type = TypeCode.Double
            field.TypeStr = "Float"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, GetType(String).Name) Then
            field.Type = TypeCode.String
            field.TypeStr = "VarChar"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, GetType(Int32).Name) Then
            field.Type = TypeCode.Int32
            field.TypeStr = "Int"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, GetType(Int16).Name) Then
            field.Type = TypeCode.Int16
            field.TypeStr = "SmallInt"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, GetType(Int64).Name) Then
            field.Type = TypeCode.Int64
            field.TypeStr = "BigInt"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, GetType(Byte).Name) Then
            field.Type = TypeCode.Byte
            field.TypeStr = "TinyInt"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, GetType(Boolean).Name) Then
            field.Type = TypeCode.Boolean
            field.TypeStr = "Bit"
        ElseIf StringComparer.OrdinalIgnoreCase.Equals(typeName, NameOf(SqlDbType.Timestamp)) Then
            field.Type = TypeCode.Boolean
            field.TypeStr = ".Timestamp."
        End If
        Return field
    End Function

    Public Overrides Function _Conv_DateTimeToObject(ByVal value As Date) As Object
        ' Dates in or before year 1800, including the default Date, become the integer 0; for
        ' example, 1799-12-31 gives 0 while 1801-01-01 is returned unchanged.
        If (value = Nothing OrElse value.Year <= 1800) Then Return 0
        Return value
    End Function

    Public Overrides Function _Conv_IfToStr(ByVal condition As String, ByVal truePart As String, ByVal falsePart As String) As String
        ' The parts are joined as given, with no quoting: condition a>1, truePart 'x' and
        ' falsePart 'y' give IIf(a>1, 'x', 'y').
        Return "IIf(" & condition & ", " & truePart & ", " & falsePart & ")"
    End Function

    Public Overrides Function _TBL_FieldList(ByVal tableName As String) As S_DBField()
        Dim dc As DataColumn
        Dim i As Int32
        Dim cmd = GetDriver()
        If cmd Is Nothing Then Return Nothing
        Dim oRes As QueryResult = Nothing
        ' WHERE 1=0 matches no rows, so the load returns only the column schema; tableName is
        ' concatenated into the SQL as is.
        If (Not TryInvoke(Of DatabaseDriver, String, QueryResult)(Function(driver, sql) driver.LoadTable(sql), cmd, "SELECT * FROM " & tableName & " WHERE 1=0", oRes)) Then Return Nothing
        Dim oRetVal As New List(Of S_DBField)
        If (oRes.GetDataSet() Is Nothing) Then Return Nothing
        Dim dtTable As DataTable = oRes.GetDataSet().Tables(0)
        Dim oNewD As S_DBField
        For i = 0 To (dtTable.Columns.Count - 1)
            dc = dtTable.Columns(i)
            oNewD = New S_DBField() With {.Name = dc.ColumnName}
            oNewD.NotNull = (Not dc.AllowDBNull)
            oNewD.DefaultValue = dc.DefaultValue
            ' MaxLength is -1 for columns that are not strings, so Size is -1 for them.
            oNewD.Size = dc.MaxLength
            ' field is passed ByRef, so oNewD is updated in place and the returned copy is not
            ' needed; an Int32 column gets TypeCode.Int32 and "Int".
            SetFieldType(dc, oNewD)
            oRetVal.Add(oNewD)
        Next i
        Return oRetVal.ToArray()
    End Function

    Private Shared Function CreateProvider(ByRef connection As S_Connection) As OleDbProvider
        Return New OleDbProvider(connection)
    End Function
End Class
