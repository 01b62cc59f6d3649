' Adapts the generic database definition to MySQL. Connection settings get defaults before a
' MySqlProvider is built. Scripts and schema queries run through the driver from GetDriver inside
' TryInvoke, and failures come back as 0 or Nothing instead of exceptions. Column metadata from
' "show full fields" becomes S_DBField values by parsing the MySQL type text for size, type group,
' unsigned and not-null flags.
Imports WelsaLio.Db
Imports MySql.Data.Types

Friend NotInheritable Class MySqlDatabaseProvider
	Inherits DatabaseDefinition

	''' <summary>
	''' Defaults are applied before the base constructor runs, so the base only sees a provider with
	''' a positive port and timeout.
	''' </summary>
	Public Sub New(ByRef cs As S_Connection)
		MyBase.New(NoNullConnectionString(cs))
	End Sub

	''' <summary>
	''' Each part is filled independently, so "int(10) unsigned" yields Size 10, Type Int32 and
	''' Unsigned True.
	''' </summary>
	Private Sub _DBF_ParseType(ByVal s As String, ByRef f As S_DBField)
		If String.IsNullOrEmpty(s) Then Exit Sub
		_DBF_ParseSize(s, f)
		_DBF_ParseGroup(s, f, StringComparison.OrdinalIgnoreCase)
		f.Unsigned = s.IndexOf("unsigned", StringComparison.OrdinalIgnoreCase) >= 0
		f.NotNull = s.IndexOf("not null", StringComparison.OrdinalIgnoreCase) >= 0
	End Sub

	''' <summary>
	''' For "varchar(32)" the text between the parentheses is "32", giving Size 32. "decimal(10,2)"
	''' fails Long.TryParse on "10,2" and sets Size 0. With no parenthesis, or one at position 0,
	''' Size stays as it was.
	''' </summary>
	Private Sub _DBF_ParseSize(ByVal s As String, ByRef f As S_DBField)
		If String.IsNullOrEmpty(s) Then Exit Sub
		Dim p1 = s.IndexOf("("c)
		If p1 <= 0 Then Exit Sub
		Dim p2 = s.IndexOf(")"c)
		If p2 <= p1 Then Exit Sub
		If Not Long.TryParse(s.Substring(p1 + 1, p2 - p1 - 1), f.Size) Then f.Size = 0
	End Sub

	''' <summary>
	''' Prefix tests stop at the first match, so "datetime" must be tested before "date". A type
	''' matching no prefix leaves TypeStr and Type unchanged.
	''' </summary>
	Private Sub _DBF_ParseGroup(ByVal s As String, ByRef f As S_DBField, ByVal comparer As StringComparison)
		If s.StartsWith("decimal", comparer) Then
			f.TypeStr = "decimal"
			f.Type = TypeCode.Decimal
		ElseIf s.StartsWith("double", comparer) Then
			f.TypeStr = "double"
			f.Type = TypeCode.Double
		ElseIf s.StartsWith("varchar", comparer) Then
			f.TypeStr = "varchar"
			f.Type = TypeCode.String
		ElseIf s.StartsWith("text", comparer) Then
			f.TypeStr = "text"
			f.Type = TypeCode.String
		ElseIf s.StartsWith("char", comparer) Then
			f.TypeStr = "char"
			f.Type = TypeCode.Char
		ElseIf s.StartsWith("tinyint", comparer) Then
			f.TypeStr = "tinyint"
			f.Type = TypeCode.Byte
		ElseIf s.StartsWith("smallint", comparer) Then
			f.TypeStr = "smallint"
			f.Type = TypeCode.Int16
		ElseIf s.StartsWith("mediumint", comparer) Then
			f.TypeStr = "mediumint"
			f.Type = TypeCode.Int32
		ElseIf s.StartsWith("int", comparer) Then
			f.TypeStr = "int"
			f.Type = TypeCode.Int32
		ElseIf s.StartsWith("bigint", comparer) Then
			f.TypeStr = "bigint"
			f.Type = TypeCode.Int64
		ElseIf s.StartsWith("bit", comparer) Then
			f.TypeStr = "bit"
			f.Type = TypeCode.Boolean
		ElseIf s.StartsWith("datetime", comparer) Then
			f.TypeStr = "datetime"
			f.Type = TypeCode.DateTime
		ElseIf s.StartsWith("date", comparer) Then
			f.TypeStr = "date"
			f.Type = TypeCode.DateTime
		ElseIf s.StartsWith("timestamp", comparer) Then
			f.TypeStr = "timestamp"
			f.Type = TypeCode.DateTime
		End If
	End Sub

	''' <summary>
	''' Returns the Integer result widened to Long when TryInvoke reports success, and 0 when there
	''' is no driver or the call fails.
	''' </summary>
	Public Overrides Function _DB_ScriptExecute(ByVal script As String) As Long
		Dim c = GetDriver()
		If c Is Nothing Then Return 0
		Dim r As Integer
		Return If(TryInvoke(Of DatabaseDriver, String, Integer)(
			Function(session As DatabaseDriver, text As String)
				Dim op = New ScriptCommand(session, text)
				Return session.ExecuteOperation(op)
			End Function, c, script, r), r, 0)
	End Function

	Public Overrides Function _Conv_DateTimeToObject(ByVal dt As Date) As Object
		' The default Date and any year up to 1800 map to the integer 0 rather than a
		' MySqlDateTime.
		If dt = Nothing OrElse dt.Year <= 1800 Then Return 0
		Return New MySqlDateTime(dt)
	End Function

	Public Overrides Function _Conv_IfToStr(ByVal trueCondition As String, ByVal trueValue As String, ByVal falseValue As String) As String
		Return "if(" & trueCondition & "," & trueValue & "," & falseValue & ")"
	End Function

	Public Overrides Function _TBL_FieldList(ByVal table As String) As S_DBField()
		Dim c = GetDriver()
		If c Is Nothing Then Return Nothing
		Dim p As QueryResult
		Dim r As List(Of S_DBField)
		' A failed query or a result without a DataSet makes the whole result Nothing, never a
		' partial list.
		If Not TryInvoke(Of DatabaseDriver, String, QueryResult)(
			Function(session As DatabaseDriver, sql As String) session.LoadTable(sql),
			c, "show full fields from " & table, p) Then Return Nothing
		r = New List(Of S_DBField)
		If p.GetDataSet() Is Nothing Then Return Nothing
		Dim dt = p.GetDataSet().Tables(0)
		For i = 0 To dt.Rows.Count - 1
			Dim dr = dt.Rows(i)
			' Column 0 of each row is the field name, and column 1 is the type text that
			' _DBF_ParseType reads.
			Dim f = New S_DBField With {.Name = dr(0).ToString}
			Call _DBF_ParseType(dr(1).ToString, f)
			' When the Null column is present, it overrides the flag taken from the type text:
			' only "NO", in any case, marks the field NotNull.
			If dt.Columns.Contains("Null") Then
				Dim t = dr("Null")?.ToString
				f.NotNull = t IsNot Nothing AndAlso StringComparer.OrdinalIgnoreCase.Equals("NO", t)
			End If
			r.Add(f)
		Next
		Return r.ToArray
	End Function

	Private Shared Function NoNullConnectionString(ByVal cs As S_Connection) As MySqlProvider
		' A non-positive port falls back to 3306, MySQL's standard port, and a non-positive
		' timeout falls back to 3.
		If cs.Port <= 0 Then cs.Port = 3306
		If cs.TimeOut <= 0 Then cs.TimeOut = 3
		Return New MySqlProvider(cs)
	End Function

End Class
