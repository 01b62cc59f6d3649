' Ensures a key/value configuration table with Id, VarKey and VarVal columns exists for the given
' database session. A missing table is created with an index on Id, while an existing one gets its
' three field definitions passed to the session for adding or modifying. The function returns True
' only when the last database step reports a positive result.
Imports WelsaLio.Db
Partial Public Class CZelos

#Region "Specieal Config : Conf_ConfVarFields"
	Private Function Conf_ConfVarFields(ByRef dbSession As CDatabase, ByVal sTable As String) As Boolean
		Dim bRet As Boolean = False

		Dim lFields As New List(Of S_DBField)
		Dim Cmd As String = String.Empty
		Dim vfield As S_DBField

		'-----------------------------------------------------------------------
		'准备	: 如果表存在，就调整字段。
		'-----------------------------------------------------------------------
		Dim bCreate As Boolean = True
		Dim ret As Long
		Dim sb As New System.Text.StringBuilder

		' The existence check picks the branch: create the table from scratch, or adjust the
		' fields of the existing one.
		If True = dbSession._DB_TableExist(sTable) Then
			bCreate = False
		End If

		If bCreate Then
			Cmd = "CREATE TABLE " & sTable & " ("
			Cmd += "Id INTEGER UNSIGNED NOT NULL DEFAULT 0,"
			Cmd += "VarKey VARCHAR(64) NOT NULL DEFAULT '',"
			Cmd += "VarVal VARCHAR(2048) NOT NULL DEFAULT '')"

			ret = dbSession._DB_ScriptExecute(Cmd)
			' The index is only attempted after the create script reports success, and its own
			' result replaces ret. For example, a create returning 1 followed by an index
			' returning 0 gives False.
			If ret > 0 Then
				Cmd = "CREATE INDEX IF NOT EXISTS " & dbSession._DB_CharEnclose(sTable & "_Id_IDX")
				Cmd += " ON " & sTable
				Cmd += " (Id ASC)"
				ret = dbSession._DB_CommandExecute(Cmd)
			End If
		Else
			'-------------------------------------------------------------------
			'	Adjust Fields of Table
			'-------------------------------------------------------------------
			'---------------------------------------
			'	Id  : int64
			vfield = New S_DBField
			vfield.Name = "Id"
			vfield.Type = TypeCode.Int64
			vfield.Unsigned = True
			vfield.NotNull = True
			lFields.Add(vfield)

			'---------------------------------------
			'	VarKey  : string
			vfield = New S_DBField
			vfield.Name = "VarKey"
			vfield.Type = TypeCode.String
			vfield.Size = 64
			vfield.DefaultValue = String.Empty
			lFields.Add(vfield)

			'---------------------------------------
			'	VarVal  : string
			vfield = New S_DBField
			vfield.Name = "VarVal"
			vfield.Type = TypeCode.String
			vfield.Size = 2048
			vfield.DefaultValue = String.Empty
			lFields.Add(vfield)

			' The Boolean outcome is mapped to 1 or 0 so both branches share the ret > 0 test
			' below.
			If dbSession._DB_FieldAddModify(sTable, lFields) Then
				ret = 1
			Else
				ret = 0
			End If
		End If

		' ret starts at 0, so any result of zero or below leaves bRet False.
		If ret > 0 Then
			bRet = True
		End If


		lFields.Clear()
		lFields = Nothing
		sb.Clear()
		Cmd = Nothing

		Return bRet

	End Function
#End Region

End Class
