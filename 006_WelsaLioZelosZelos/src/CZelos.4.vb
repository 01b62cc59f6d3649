' Four private members of CZelos make sure a named table is present and shaped as expected in a
' WelsaLio database, and each returns True on success. They all follow the same path. If
' _DB_TableExist reports the table missing, they join string-table fragments into one script, with
' the table name placed after the first fragment, and pass it to _DB_ScriptExecute. If the table
' exists, they build a list of S_DBField column descriptions and pass it to _DB_FieldAddModify
' instead. Both branches end in the same rec > 0 test, so each method reports success the same way
' whichever branch ran.
Imports System.Text

Partial Public Class CZelos
    ''' <summary>
    ''' db is passed ByRef but is only used for calls and never reassigned, so the caller's
    ''' reference is left as it was; tableName is inserted into the script text as given, with no
    ''' quoting or checking done here.
    ''' </summary>
    Private Function EnsureDetailTable(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean
        Dim ret As Boolean
        Dim rec As Long
        Dim Fields As List(Of WelsaLio.Db.S_DBField)
        Dim field As WelsaLio.Db.S_DBField
        Dim tmpScript As String
        Dim tmpNewScript As Boolean
        Dim strTemp As StringBuilder

        ' The defaults make the result False unless a branch below sets rec to a positive value;
        ' tmpNewScript starts True and only an existing table turns it off.
        ret = False
        Fields = New List(Of WelsaLio.Db.S_DBField)
        tmpScript = String.Empty
        tmpNewScript = True
        strTemp = New StringBuilder
        If db._DB_TableExist(tableName) Then tmpNewScript = False
        If tmpNewScript Then
            ' Fragment order is the script's text order, so a new fragment must be inserted at the
            ' right position; the first two fragments wrap tableName, and the last fragment
            ' (2006596761) also closes the scripts of the other three methods.
            tmpScript = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            tmpScript = tmpScript & StringTable.GetString(2006593991)
            tmpScript = tmpScript & StringTable.GetString(2006593341)
            tmpScript = tmpScript & StringTable.GetString(2006593825)
            tmpScript = tmpScript & StringTable.GetString(2006594077)
            tmpScript = tmpScript & StringTable.GetString(2006594166)
            tmpScript = tmpScript & StringTable.GetString(2006594131)
            tmpScript = tmpScript & StringTable.GetString(2006594481)
            tmpScript = tmpScript & StringTable.GetString(2006597622)
            tmpScript = tmpScript & StringTable.GetString(2006593354)
            tmpScript = tmpScript & StringTable.GetString(2006591653)
            tmpScript = tmpScript & StringTable.GetString(2006597597)
            tmpScript = tmpScript & StringTable.GetString(2006596761)
            ' The value _DB_ScriptExecute returns is kept as is: only a positive value counts as
            ' success, so a result of zero or a negative one makes the method return False.
            rec = db._DB_ScriptExecute(tmpScript)
        Else
            ' A fresh S_DBField is made for each column, so no setting from the previous column
            ' (Size, DefaultValue, TypeStr) carries into the next list entry.
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006590915)
            ' The first column in every method here uses key 2006590915 and is an unsigned,
            ' non-null Int64; it is the only column given NotNull.
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596851)
            field.Type = TypeCode.String
            ' String columns carry an explicit Size (30, 254, 100 or 20000 in this method) and an
            ' empty-string default; changing a size here affects only tables that already exist,
            ' not the script branch above.
            field.Size = 30
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006591932)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596837)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596610)
            field.Type = TypeCode.String
            field.Size = 30
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596727)
            field.Type = TypeCode.String
            field.Size = 30
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596712)
            field.Type = TypeCode.String
            field.Size = 30
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596702)
            field.Type = TypeCode.String
            field.Size = 100
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596690)
            field.Type = TypeCode.String
            field.Size = 20000
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006591894)
            field.Type = TypeCode.DateTime
            ' DateTime columns get the numeric default 0, unlike the string-table default used for
            ' a DateTime column in EnsureLogTable2.
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006591877)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006597432)
            field.Type = TypeCode.Decimal
            ' This Decimal column sets TypeStr from the string table in addition to Type;
            ' EnsureSummaryTable reuses the same TypeStr key (2006593732) for its Decimal columns.
            field.TypeStr = StringTable.GetString(2006593732)
            field.DefaultValue = 0
            Fields.Add(field)
            ' The Boolean from _DB_FieldAddModify is mapped to 1 or 0 so that this branch and the
            ' script branch meet at the single rec > 0 test below.
            If db._DB_FieldAddModify(tableName, Fields) Then
                rec = 1
            Else
                rec = 0
            End If
        End If
        ' Worked cases: a script result of 0 leaves ret False, a result of 3 sets it True, and a
        ' failed field update sets rec to 0 and so gives False.
        If rec > 0 Then
            ret = True
        End If

        ' The return value is set before the cleanup lines, so clearing the list and the
        ' StringBuilder afterwards cannot change what the caller gets.
        EnsureDetailTable = ret
        Fields.Clear()
        Fields = Nothing
        strTemp.Clear()
        tmpScript = Nothing

    End Function

    ''' <summary>
    ''' Same flow as EnsureDetailTable with a longer script and more columns. Several keys recur
    ''' with the same types and sizes: 2006590915, 2006596851 (size 30), 2006596690 (size 20000) and
    ''' the DateTime pair 2006591894/2006591877. A change to one of these should be weighed against
    ''' the other method too.
    ''' </summary>
    Private Function EnsureSummaryTable(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean
        Dim ret As Boolean
        Dim rec As Long
        Dim Fields As List(Of WelsaLio.Db.S_DBField)
        Dim field As WelsaLio.Db.S_DBField
        Dim tmpScript As String
        Dim tmpNewScript As Boolean
        Dim strTemp As StringBuilder

        ret = False
        Fields = New List(Of WelsaLio.Db.S_DBField)
        tmpScript = String.Empty
        tmpNewScript = True
        strTemp = New StringBuilder
        If db._DB_TableExist(tableName) Then tmpNewScript = False
        If tmpNewScript Then
            ' The opening pair of fragments around tableName and the closing fragment match the
            ' other three methods; only the fragments between them differ.
            tmpScript = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            tmpScript = tmpScript & StringTable.GetString(2006597423)
            tmpScript = tmpScript & StringTable.GetString(2006597380)
            tmpScript = tmpScript & StringTable.GetString(2006597472)
            tmpScript = tmpScript & StringTable.GetString(2006595774)
            tmpScript = tmpScript & StringTable.GetString(2006593991)
            tmpScript = tmpScript & StringTable.GetString(2006595739)
            tmpScript = tmpScript & StringTable.GetString(2006597622)
            tmpScript = tmpScript & StringTable.GetString(2006593354)
            tmpScript = tmpScript & StringTable.GetString(2006591653)
            tmpScript = tmpScript & StringTable.GetString(2006595835)
            tmpScript = tmpScript & StringTable.GetString(2006595805)
            tmpScript = tmpScript & StringTable.GetString(2006595637)
            tmpScript = tmpScript & StringTable.GetString(2006595596)
            tmpScript = tmpScript & StringTable.GetString(2006595698)
            tmpScript = tmpScript & StringTable.GetString(2006595653)
            tmpScript = tmpScript & StringTable.GetString(2006595989)
            tmpScript = tmpScript & StringTable.GetString(2006596072)
            tmpScript = tmpScript & StringTable.GetString(2006596761)
            ' As in EnsureDetailTable, only a positive result from _DB_ScriptExecute is later
            ' treated as success.
            rec = db._DB_ScriptExecute(tmpScript)
        Else
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            ' These two DateTime columns are specific to this table and, like the others in this
            ' method, use the numeric default 0.
            field.Name = StringTable.GetString(2006596055)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596039)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006595897)
            field.Type = TypeCode.String
            field.Size = 254
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596851)
            field.Type = TypeCode.String
            field.Size = 30
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            ' This Int32 column uses TypeStr key 2006595127 with default 0; the column at key
            ' 2006596681 below uses the same TypeStr but defaults to 1, so the two differ only in
            ' name and default.
            field.Name = StringTable.GetString(2006597522)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596690)
            field.Type = TypeCode.String
            field.Size = 20000
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006591894)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006591877)
            field.Type = TypeCode.DateTime
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006595885)
            field.Type = TypeCode.Int32
            ' This Int32 column uses a different TypeStr key (2006591961) from the 2006595127 used
            ' by the other Int32 columns.
            field.TypeStr = StringTable.GetString(2006591961)
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006595872)
            field.Type = TypeCode.Decimal
            field.TypeStr = StringTable.GetString(2006593732)
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006595859)
            field.Type = TypeCode.Decimal
            field.TypeStr = StringTable.GetString(2006593732)
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596681)
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 1
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            ' Three unsigned Int64 columns follow, each defaulting to 0 and, unlike the first
            ' column, without NotNull.
            field.Name = StringTable.GetString(2006595845)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006595953)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006597009)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            ' This String column has no Size or DefaultValue and is described only through TypeStr
            ' 2006595431, the same key used for the text columns in EnsureLogTable2.
            field.Name = StringTable.GetString(2006595930)
            field.Type = TypeCode.String
            field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(field)
            ' Success here depends only on the Boolean from _DB_FieldAddModify, mapped to rec 1 or
            ' 0 as in the other methods.
            If db._DB_FieldAddModify(tableName, Fields) Then
                rec = 1
            Else
                rec = 0
            End If
        End If
        If rec > 0 Then
            ret = True
        End If

        EnsureSummaryTable = ret
        Fields.Clear()
        Fields = Nothing
        strTemp.Clear()
        tmpScript = Nothing

    End Function

    ''' <summary>
    ''' Same flow as the methods above, with a nine-fragment body between the shared opening and
    ''' closing fragments and nine columns in the field list.
    ''' </summary>
    Private Function EnsureLogTable2(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean
        Dim ret As Boolean
        Dim rec As Long
        Dim Fields As List(Of WelsaLio.Db.S_DBField)
        Dim field As WelsaLio.Db.S_DBField
        Dim tmpScript As String
        Dim tmpNewScript As Boolean
        Dim strTemp As StringBuilder

        ret = False
        Fields = New List(Of WelsaLio.Db.S_DBField)
        tmpScript = String.Empty
        tmpNewScript = True
        strTemp = New StringBuilder
        If db._DB_TableExist(tableName) Then tmpNewScript = False
        If tmpNewScript Then
            tmpScript = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            tmpScript = tmpScript & StringTable.GetString(2006597106)
            tmpScript = tmpScript & StringTable.GetString(2006597062)
            tmpScript = tmpScript & StringTable.GetString(2006596894)
            tmpScript = tmpScript & StringTable.GetString(2006596963)
            tmpScript = tmpScript & StringTable.GetString(2006596942)
            tmpScript = tmpScript & StringTable.GetString(2006597307)
            tmpScript = tmpScript & StringTable.GetString(2006597266)
            tmpScript = tmpScript & StringTable.GetString(2006597251)
            tmpScript = tmpScript & StringTable.GetString(2006596761)
            rec = db._DB_ScriptExecute(tmpScript)
        Else
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            ' Two unsigned Int64 columns with default 0 follow the NotNull first column.
            field.Name = StringTable.GetString(2006597354)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006597052)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.DefaultValue = 0
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            ' This DateTime column takes both its TypeStr and its DefaultValue from the string
            ' table, so its default is a string rather than the numeric 0 used elsewhere.
            field.Name = StringTable.GetString(2006597339)
            field.Type = TypeCode.DateTime
            field.TypeStr = StringTable.GetString(2006593260)
            field.DefaultValue = StringTable.GetString(2006593244)
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            ' Five String columns in a row share TypeStr 2006595431 and set neither Size nor
            ' DefaultValue; a new column of the same kind would follow this pattern.
            field.Name = StringTable.GetString(2006597322)
            field.Type = TypeCode.String
            field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006597183)
            field.Type = TypeCode.String
            field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006597166)
            field.Type = TypeCode.String
            field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006597141)
            field.Type = TypeCode.String
            field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006597128)
            field.Type = TypeCode.String
            field.TypeStr = StringTable.GetString(2006595431)
            Fields.Add(field)
            ' As in the other methods, the Boolean from _DB_FieldAddModify becomes rec 1 or 0 for
            ' the shared check below.
            If db._DB_FieldAddModify(tableName, Fields) Then
                rec = 1
            Else
                rec = 0
            End If
        End If
        If rec > 0 Then
            ret = True
        End If

        EnsureLogTable2 = ret
        Fields.Clear()
        Fields = Nothing
        strTemp.Clear()
        tmpScript = Nothing

    End Function

    ''' <summary>
    ''' This is the smallest of the four: a two-fragment body between the shared opening and closing
    ''' fragments, and three columns in the field list.
    ''' </summary>
    Private Function EnsureStatusTable(ByRef db As WelsaLio.Db.CDatabase, ByVal tableName As String) As Boolean
        Dim ret As Boolean
        Dim rec As Long
        Dim Fields As List(Of WelsaLio.Db.S_DBField)
        Dim field As WelsaLio.Db.S_DBField
        Dim tmpScript As String
        Dim tmpNewScript As Boolean
        Dim strTemp As StringBuilder

        ret = False
        Fields = New List(Of WelsaLio.Db.S_DBField)
        tmpScript = String.Empty
        tmpNewScript = True
        strTemp = New StringBuilder
        If db._DB_TableExist(tableName) Then tmpNewScript = False
        If tmpNewScript Then
            tmpScript = StringTable.GetString(2006592904) & tableName & StringTable.GetString(2006593965)
            tmpScript = tmpScript & StringTable.GetString(2006595916)
            tmpScript = tmpScript & StringTable.GetString(2006596268)
            tmpScript = tmpScript & StringTable.GetString(2006596761)
            ' A script result of 0 or less leads to False, the same as in the other three methods.
            rec = db._DB_ScriptExecute(tmpScript)
        Else
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006590915)
            field.Type = TypeCode.Int64
            field.Unsigned = True
            field.NotNull = True
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            ' This String column has Size 255, unlike the 254 used for the wider String columns in
            ' EnsureDetailTable and EnsureSummaryTable.
            field.Name = StringTable.GetString(2006596245)
            field.Type = TypeCode.String
            field.Size = 255
            field.DefaultValue = String.Empty
            Fields.Add(field)
            field = New WelsaLio.Db.S_DBField
            field.Name = StringTable.GetString(2006596227)
            ' This Int32 column uses TypeStr 2006595127 with default 1, the same pairing as key
            ' 2006596681 in EnsureSummaryTable.
            field.Type = TypeCode.Int32
            field.TypeStr = StringTable.GetString(2006595127)
            field.DefaultValue = 1
            Fields.Add(field)
            If db._DB_FieldAddModify(tableName, Fields) Then
                rec = 1
            Else
                rec = 0
            End If
        End If
        ' With only two branch outcomes feeding rec, the method returns True exactly when the
        ' script result was positive or _DB_FieldAddModify returned True.
        If rec > 0 Then
            ret = True
        End If

        EnsureStatusTable = ret
        Fields.Clear()
        Fields = Nothing
        strTemp.Clear()
        tmpScript = Nothing

    End Function

End Class
