' Manages the CZelos database connection and opens tables through the shared Database object.
' _OpenDB compares the requested settings in _Connection with the snapshot in _activeConnection
' and reconnects only when nothing is open or the settings differ. It reports the state through
' _evStatusDB and a log line through _evError. _OpenTable builds or passes through a SELECT and
' returns a table handle, which _CloseTable later releases and resets to -1. The Ensure helpers
' either run a creation script when a table is absent or pass a column list to _DB_FieldAddModify
' for an existing table.
Imports WelsaLio
Imports WelsaLio.modEnum
Imports WelsaLio.modStructure
Imports WelsaLio.Db
Imports WelsaLio.Db.Classes
Imports WelsaLio.Db.modEnum
Imports WelsaLio.Db.modStructure
Imports WelsaLio.Db.Drivers
Imports WelsaLio.Adv

Partial Public Class CZelos
    '=========================================================================================
    '= Zelos Db Connection
    '=========================================================================================

    Public _Connection As modStructure.S_Connection
    ''' <summary>
    ''' Snapshot of the settings used for the last connection attempt, which _OpenDB compares
    ''' against _Connection. It is written before the attempt, so it holds those settings even when
    ''' the attempt fails.
    ''' </summary>
    Private _activeConnection As modStructure.S_Connection

    ''' <summary>
    ''' Raised with Opening, Open or Close as the connection state changes.
    ''' </summary>
    Public Event _evStatusDB As _evStatusDBEventHandler

    ''' <summary>
    ''' Raises Close after calling _DB_Close, whether or not a connection was open.
    ''' </summary>
    Public Sub _CloseDB()

        Database._DB_Close()

        RaiseEvent _evStatusDB(modEnum.EnumDBStatus.Close)

    End Sub

    ''' <summary>
    ''' iTBL is ByRef so the caller's handle becomes -1, the same value _OpenTable returns on
    ''' failure.
    ''' </summary>
    Public Sub _CloseTable(ByRef iTBL As Integer)

        Database._TBL_Close(iTBL)
        iTBL = -1


    End Sub

    ''' <summary>
    ''' Returns _DBIsOpen rather than the result of this attempt, so an open connection with
    ''' unchanged settings yields True without touching the database.
    ''' </summary>
    Public Function _OpenDB() As Boolean
        Dim sMSG As String = String.Empty

        Dim dTimer As Double = 0
        ' True means a connection must be made; it starts True only when no connection is open.
        Dim bOpen As Boolean = Not _DBIsOpen

        '10.09.2019 - neutrální spojení
        Dim S_DB As New WelsaLio.Db.S_Connection

        If Not bOpen Then
            'jestli se změnil servr, user, heslo, jméno DB, jména
            With _Connection

                ' A different timeout, or any difference in server, schema, user, password or
                ' prefix, forces a reconnect. The text comparisons ignore case, so changing the
                ' user from "Admin" to "admin" keeps the current connection, while changing the
                ' prefix from "a" to "b" reopens it.
                If Not _activeConnection.TimeOut = .TimeOut OrElse
                    Not (String.Compare(_activeConnection.Server, .Server, True) = 0 AndAlso
                    String.Compare(_activeConnection.Schema, .Schema, True) = 0 AndAlso
                    String.Compare(_activeConnection.User, .User, True) = 0 AndAlso
                    String.Compare(_activeConnection.Pwd, .Pwd, True) = 0 AndAlso
                    String.Compare(_activeConnection.Prefix, .Prefix, True) = 0) Then

                    ' Listeners see Close from _CloseDB before the Opening event that follows.
                    _CloseDB()
                    bOpen = True

                End If

            End With

        End If

        If bOpen Then
            _activeConnection = _Connection

            RaiseEvent _evStatusDB(modEnum.EnumDBStatus.Opening)
            sMSG = "Register : " & _Connection.Server & " | " & _Connection.Schema &
                            " | User = " & _Connection.User & " | Timeout =" & CStr(_Connection.TimeOut) & " with"
            ' Timer is the Visual Basic count of seconds since midnight, and the elapsed time
            ' later is its difference.
            dTimer = Timer

            ' The neutral connection takes server, user, password, type and timeout. The schema is
            ' passed to _DB_Open instead, and the prefix is used only for change detection.
            With S_DB
                .Server = _Connection.Server
                .User = _Connection.User
                .Password = _Connection.Pwd
                .Type = _Connection.Type
                .TimeOut = _Connection.TimeOut
            End With

            Database._DB_Connection = S_DB

            Dim bConnected As Boolean = Database._DB_Open(_Connection.Schema)

            ' Success and failure are both reported through _evError with the OpenDB operation;
            ' only the message text tells them apart.
            If Not bConnected Then
                '10.09.2019 - kromě uživatele a database je třeba zadat i nazev serveru
                '             pokud se spojím s delším dotazem
                sMSG = sMSG & " error connect"

                ' _DB_Err may be Nothing, so its message is appended only when present.
                If Database._DB_Err IsNot Nothing Then
                    sMSG = sMSG & " Err : " & Database._DB_Err.Message
                End If

                RaiseEvent _evError(modEnum.EnumFromOperation.OpenDB, sMSG, String.Empty)
            Else
                ' If Timer read 100.25 before the open and 101.75 after it, the log says 1.5
                ' seconds.
                sMSG = sMSG & " success connect, time elapse : " & CStr(Timer - dTimer) & " seconds"
                RaiseEvent _evError(modEnum.EnumFromOperation.OpenDB, sMSG, String.Empty)

            End If

            If bConnected Then

                RaiseEvent _evStatusDB(modEnum.EnumDBStatus.Open)
                ' Runs only after Open has been raised, so the lock cleanup uses the connection
                ' just established.
                _DBDeleteAllElementLockByName(String.Empty)

            Else
                ' A failed attempt reports Close. Because _DBIsOpen then stays false, the next
                ' call tries again even with the same settings.
                RaiseEvent _evStatusDB(modEnum.EnumDBStatus.Close)

            End If

        End If

        _OpenDB = _DBIsOpen

        S_DB = Nothing
        sMSG = String.Empty
    End Function

    '=========================================================================================
    '= Common Db Table
    '=========================================================================================

    Public Function _OpenTable(ByVal stablename As String,
                               Optional ByVal sWHERE As String = "",
                               Optional sORDERBY As String = "",
                               Optional fmsg As Boolean = True,
                               Optional f_channel As String = "") As Integer

        ' sb holds the SQL text and sbb the log text. The log event is raised only if sbb is not
        ' empty, which happens when there is no connection or the open fails.
        Dim sMSG As String = String.Empty
        Dim sb As New Text.StringBuilder
        Dim sbb As New Text.StringBuilder
        Dim iTBL As Integer = -1

        ' With no connection, no query is built and -1 is returned.
        If Not _DBIsOpen Then
            sbb.Append("Register : Database not connected :")
            sbb.Append(" "c)
            sbb.Append("$Table")
            sbb.Append(" "c)
            sbb.Append(stablename)

        Else
            '2020/04/09 - Pokud se jedna již o vlastní zručný SELECT příkaz, nebudu s ním nic provádět
            '             Pokud se jedná o název tabulky, pak jej vytvořím
            If Not stablename.ToUpper.StartsWith("SELECT#") Then
                ' A table name is enclosed by _DB_CharEnclose. For example, "orders" with WHERE
                ' "id=1" and ORDER BY "name" gives SELECT * FROM the enclosed name, then " WHERE
                ' id=1 ORDER BY name".
                sb.Append("SELECT * FROM ")
                sb.Append(Database._DB_CharEnclose(stablename))
            Else
                ' Text beginning with "SELECT#" in any case is used verbatim, and any WHERE or
                ' ORDER BY is still appended to it.
                sb.Append(stablename)
            End If

            ' The keywords are added here, so sWHERE and sORDERBY must contain only the clause
            ' bodies.
            If Not String.IsNullOrEmpty(sWHERE) Then
                sb.Append(" WHERE ")
                sb.Append(sWHERE)
            End If

            If Not String.IsNullOrEmpty(sORDERBY) Then
                sb.Append(" ORDER BY ")
                sb.Append(sORDERBY)
            End If

            iTBL = Database._TBL_Open(sb.ToString)

            ' A negative handle from _TBL_Open means the open failed.
            If iTBL < 0 Then
                '09.09.2019-rychle přidána informace do logu při chybě
                sMSG = String.Empty
                '13.4.21 - přibyl do Db dotaz při selhání, který mu bude vracet Db.LastMessage => tam se může dát více informací
                '          a ne jen omezená možnost napsat text pro Exception
                If Database._DB_Err IsNot Nothing Then
                    sMSG = Database._DB_Err.Message
                End If

                ' fmsg controls only this user-facing event; the log event below is raised on
                ' failure either way.
                If fmsg Then RaiseEvent _evError(modEnum.EnumFromOperation.OpenTableMessage, "Register : Table open fail: ", stablename)

                sbb.Append("Register : Table open fail: ")
                sbb.Append(" Err : ")
                sbb.Append(sb.ToString)

                If Not String.IsNullOrEmpty(sMSG) Then
                    sbb.Append(" | Err : ")
                    sbb.Append(sMSG)
                End If
            Else
                ' On success sbb is cleared, so no log event follows.
                sbb.Clear()
            End If

        End If

        If sbb.Length > 0 Then
            ' Appends " | Err : " and sMSG again. When there is no connection sMSG is empty, so
            ' the text ends in an empty Err part.
            RaiseEvent _evError(modEnum.EnumFromOperation.OpenTableLog, sbb.ToString & " | Err : " & sMSG, f_channel)
        End If

        _OpenTable = iTBL

        sbb.Clear() : sbb = Nothing
        sb.Clear() : sb = Nothing

        sMSG = Nothing
    End Function

    '=========================================================================================
    '= Common Db Field
    '=========================================================================================

    Public Function _DBModifySchema(ByRef objDB As CDatabase, DBName As String, DBPrefix As String) As Boolean
        ' Returns True without using objDB, DBName or DBPrefix.
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the last script or field operation reports success: a script result
    ''' above zero, or True from _DB_FieldAddModify.
    ''' </summary>
    Private Function EnsureKeyedTable(ByRef objDB As CDatabase, sTableName As String) As Boolean
        Dim lstFields As List(Of S_DBField)
        Dim lRet As Long
        Dim S_Field As S_DBField
        Dim bRet As Boolean = False

        lstFields = New List(Of S_DBField)
        Dim bCreate As Boolean = True

        If objDB._DB_TableExist(sTableName) Then
            ' If the table exists but _TBL_FieldExist reports false, this script runs and bCreate
            ' stays True. The creation script below then runs too, and only its result decides the
            ' return value.
            If Not objDB._TBL_FieldExist(sTableName, "") Then
                lRet = objDB._DB_ScriptExecute("" & sTableName)
            Else
                bCreate = False
            End If
        End If

        If bCreate Then
            lRet = objDB._DB_ScriptExecute("" & sTableName & "")
        Else
            ' For an existing table, four columns are passed: a not-null 100-character string, a
            ' not-null unsigned Int64 defaulting to 0, a 100-character string defaulting to empty,
            ' and a DateTime.
            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.String
                .Size = 100
                .NotNull = True
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.Int64
                .Unsigned = True
                .Size = 0
                .DefaultValue = 0
                .NotNull = True
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.String
                .Size = 100
                .DefaultValue = String.Empty
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.DateTime
                .TypeStr = ""
                .DefaultValue = ""
            End With
            lstFields.Add(S_Field)

            ' The Boolean result is mapped to 1 or 0 so both branches share the lRet > 0 test.
            If objDB._DB_FieldAddModify(sTableName, lstFields) Then
                lRet = 1
            Else
                lRet = 0
            End If
        End If

        ' A script result of zero or below counts as failure.
        If lRet > 0 Then
            bRet = True
        End If

        EnsureKeyedTable = bRet

        lstFields.Clear() : lstFields = Nothing
    End Function

    ''' <summary>
    ''' Unlike EnsureKeyedTable, this checks only that the table exists. Its column list starts with
    ''' a not-null unsigned Int64 that has no size or default.
    ''' </summary>
    Private Function EnsureKeyedTable2(ByRef objDB As CDatabase, sTableName As String) As Boolean
        Dim lstFields As List(Of S_DBField)
        Dim lRet As Long
        Dim S_Field As S_DBField
        Dim bRet As Boolean = False

        lstFields = New List(Of S_DBField)
        Dim bCreate As Boolean = True

        ' Any existing table goes to the column branch; no field check is made.
        If objDB._DB_TableExist(sTableName) Then
            bCreate = False
        End If

        If bCreate Then
            lRet = objDB._DB_ScriptExecute("" & sTableName & "")
        Else
            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.Int64
                .Unsigned = True
                .NotNull = True
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.String
                .Size = 100
                .NotNull = True
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.String
                .Size = 100
                .DefaultValue = String.Empty
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.DateTime
                .TypeStr = ""
                .DefaultValue = ""
            End With
            lstFields.Add(S_Field)

            ' As in EnsureKeyedTable, 1 or 0 feeds the shared success test.
            If objDB._DB_FieldAddModify(sTableName, lstFields) Then
                lRet = 1
            Else
                lRet = 0
            End If
        End If

        If lRet > 0 Then
            bRet = True
        End If

        EnsureKeyedTable2 = bRet

        lstFields.Clear() : lstFields = Nothing
    End Function

    ''' <summary>
    ''' Creates an absent table by script and then runs a follow-up command. An existing table
    ''' instead gets eight columns through _DB_FieldAddModify. True requires the last step to
    ''' succeed.
    ''' </summary>
    Private Function EnsureScriptTable(ByRef objDB As CDatabase, sTableName As String) As Boolean
        Dim sbScript As Text.StringBuilder
        Dim lstFields As List(Of S_DBField)
        Dim S_Field As S_DBField
        Dim sbCmd As Text.StringBuilder
        Dim lRet As Long
        Dim bRet As Boolean = False

        lstFields = New List(Of S_DBField)
        Dim bCreate As Boolean = True
        sbScript = New Text.StringBuilder
        sbCmd = New Text.StringBuilder

        If objDB._DB_TableExist(sTableName) Then
            bCreate = False
        End If

        If bCreate Then
            sbScript.Clear()
            sbScript.Append("" & sTableName & "")
            sbScript.Append("")
            sbScript.Append("")
            sbScript.Append("")
            sbScript.Append("")
            sbScript.Append("")
            sbScript.Append("")
            sbScript.Append("")
            sbScript.Append("")
            ' The script result gates the follow-up command.
            lRet = objDB._DB_ScriptExecute(sbScript.ToString)

            ' The command runs only after a positive script result. Otherwise lRet keeps the
            ' script result and the function returns False.
            If lRet > 0 Then
                sbCmd.Clear()
                ' The command is formatted with the enclosed table name and, on the next line, two
                ' values converted by _Conv_DataToStr. Its result replaces the script result as
                ' the deciding lRet.
                sbCmd.AppendFormat("", objDB._DB_CharEnclose(sTableName), "")
                sbCmd.AppendFormat("", objDB._Conv_DataToStr(""), objDB._Conv_DataToStr(""))
                lRet = objDB._DB_CommandExecute(sbCmd.ToString)
            End If
        Else
            ' The columns are: a not-null unsigned Int64, three 254-character strings defaulting
            ' to empty, two DateTime fields defaulting to 0, an unsigned Int64 defaulting to 0,
            ' and an Int32 defaulting to 0.
            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.Int64
                .Unsigned = True
                .NotNull = True
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.String
                .Size = 254
                .DefaultValue = String.Empty
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.String
                .Size = 254
                .DefaultValue = String.Empty
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.String
                .Size = 254
                .DefaultValue = String.Empty
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.DateTime
                .DefaultValue = 0
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.DateTime
                .DefaultValue = 0
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.Int64
                .Unsigned = True
                .DefaultValue = 0
            End With
            lstFields.Add(S_Field)

            S_Field = New S_DBField
            With S_Field
                .Name = ""
                .Type = TypeCode.Int32
                .TypeStr = ""
                .DefaultValue = 0
            End With
            lstFields.Add(S_Field)

            ' A True result from _DB_FieldAddModify becomes lRet 1, so the table counts as
            ' ensured.
            If objDB._DB_FieldAddModify(sTableName, lstFields) Then
                lRet = 1
            Else
                lRet = 0
            End If
        End If

        If lRet > 0 Then
            bRet = True
        End If

        EnsureScriptTable = bRet

        ' The lists and builders are cleared and released after the result is set; this does not
        ' change the return value.
        lstFields.Clear() : lstFields = Nothing
        sbCmd.Clear() : sbCmd = Nothing
        sbScript.Clear() : sbScript = Nothing
    End Function

End Class
