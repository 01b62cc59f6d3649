' Wraps one database connection whose provider-specific work is done by an IDatabaseDefinition,
' chosen when the database is opened according to the connection type. Opening and closing are
' dispatched as tasks on one scheduler instance, and the caller blocks until each task finishes. A
' successful open publishes a DatabaseSession through Interlocked; every other operation reads it
' with Volatile.Read and returns a neutral value (0, -1, False or Nothing) when no session exists,
' so _DB_Open must succeed before commands or tables are used. Result sets are reached through
' integer handles, which the session maps to the definition's own inner handles. The schema
' helpers build dialect-specific SQL text, such as ALTER TABLE, DROP and CREATE DATABASE, and run
' it through the command and script paths.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports System.Threading
Imports WelsaLio.Extensions

Namespace WelsaLio.Db
Public MustInherit Class CDatabase
  Implements IDisposable

#Region "Events"
  ''' <summary>
  ''' The definition's refresh start and end notifications are forwarded through the first two
  ''' events by _RaiseEvent_RefreshStart and _RaiseEvent_RefreshEnd, with the index passed through
  ''' unchanged.
  ''' </summary>
  Public Event _evRefreshStart As _evRefreshStartEventHandler
  Public Event _evRefreshEnd As _evRefreshEndEventHandler
  Public Event _evRefreshDone As _evRefreshDoneEventHandler
  Public Event _evRefreshError As _evRefreshErrorEventHandler

#End Region
#Region "Enumerations"
  Public Delegate Sub _evRefreshDoneEventHandler(iIndex As Integer)
  Public Delegate Sub _evRefreshEndEventHandler(iIndex As Integer)
  Public Delegate Sub _evRefreshErrorEventHandler(iIndex As Integer, sError As String)
  Public Delegate Sub _evRefreshStartEventHandler(iIndex As Integer)


#End Region

#Region "Variables"
  Private mbIsDisposed As Boolean

  Private mvBConnection As S_Connection

  Private mb_TBL_IsOpenRunning As Boolean

  ''' <summary>
  ''' Despite its name, this is an integer state: 0 means closed, 2 is set while _Open is working,
  ''' and 3 means open. IsOpenState treats every value except 0 and 1 as open, so the transient 2
  ''' already reports open.
  ''' </summary>
  Private mbDatabaseIsOpen As Integer

  ''' <summary>
  ''' The current session, or Nothing while closed. It is only replaced through Interlocked.Exchange
  ''' and read through Volatile.Read, so readers on other threads see either Nothing or a fully
  ''' constructed session.
  ''' </summary>
  Private mDatabaseAssembly As DatabaseSession

  Private ReadOnly mTaskFactory As TaskFactory

  Private ReadOnly mOpenFunction As Func(Of Object, Boolean)

  Private ReadOnly mCloseAction As Action

  Private ReadOnly mQueryMonitor As DbCounters

  ''' <summary>
  ''' Handle returned by the session when a table fails to open; IsValidHandle accepts any value of
  ''' 0 or more.
  ''' </summary>
  Private ReadOnly mInvalidHandle As Integer = -1


#Region "Providers"
  ''' <summary>
  ''' Shared by all instances. It maps connection types other than MySql and Text to a definition
  ''' Type, which _Open creates through Activator with the S_Connection as the only constructor
  ''' argument. A type missing from this map makes _Open throw DllNotFoundException, which its own
  ''' Catch turns into a False result.
  ''' </summary>
  Private Shared ReadOnly mAvailableProviders As New ConcurrentDictionary(Of EnumType, Type)

  ''' <summary>
  ''' Shared counter from which every session of every CDatabase draws its outer table handles,
  ''' through TryAllocateHandle.
  ''' </summary>
  Private Shared _lastActiveDefinitionInstance As Integer = -1

#End Region
#End Region

#Region "Public Methods"
#Region "Disposing"
  ' IDisposable
  Private Sub Dispose(disposing As Boolean)
    ' The flag makes repeated Dispose calls do nothing. The unmanaged part runs _DB_Close, which
    ' blocks until the close task has finished on the scheduler.
    If Not Me.mbIsDisposed Then
      If disposing Then
        Me.mQueryMonitor.DisposeAndForget()
      End If
      DisposeUnmanaged()
      Me.mbIsDisposed = True
    End If
  End Sub

  ' 添加此代码是为了正确实现可处置模式。
  Public Sub Dispose() Implements IDisposable.Dispose
    ' 请勿更改此代码。请将清理代码放入上面的 Dispose(disposing As Boolean) 中。
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ''' <summary>
  ''' The close goes through _DB_Close rather than calling _Close directly, so it runs on the same
  ''' scheduler as opening.
  ''' </summary>
  Private Sub DisposeUnmanaged()
    _DB_Close()
    Me.mQueryMonitor.DisposeAndForget()
  End Sub


#End Region

  Private ReadOnly _operationScheduler As New WelsaLio.Tasks.OrderedTaskScheduler()

  ''' <summary>
  ''' The open and close delegates are created once and reused for every task. Log is not set here,
  ''' so every log call uses ?. and is skipped until a logger is assigned.
  ''' </summary>
  Sub New()
    Me.mTaskFactory = New TaskFactory(CancellationToken.None, TaskCreationOptions.None, TaskContinuationOptions.None, _operationScheduler)
    Me.mOpenFunction = New Func(Of Object, Boolean)(AddressOf _Open)
    Me.mCloseAction = New Action(AddressOf _Close)
    Me.mQueryMonitor = New DbCounters()
  End Sub

  ''' <summary>
  ''' Derived classes return a fresh instance of their own type. The trigger and procedure existence
  ''' checks use it to open a second connection to information_schema without disturbing this
  ''' instance's session.
  ''' </summary>
  Protected MustOverride Function CreateDbInstance() As CDatabase
#End Region

  ''' <summary>
  ''' Appends one formatted fragment per item into a single script and runs it through one
  ''' _DB_ScriptExecute call. For example, two trigger names give two fragments, in list order, in
  ''' one script. Only a result greater than 0 counts as success, and the pooled builder is returned
  ''' in Finally even when execution throws.
  ''' </summary>
  Private Function StoredExecute(command As String, items As List(Of String)) As Boolean
    Dim i As Integer
    Dim builder = Pooling.Pools.StringBuilderPool.[Get]()
    Dim bRes As Boolean = False

    Try
      Me.Log?.Warn(String.Format(ErrorMessages.GetString(1033735051), items.Count, command))
      For i = 0 To items.Count - 1
        builder.AppendFormat(ErrorMessages.GetString(1033735016), command, items(i))
      Next
      Dim script As String = builder.ToString()
      Me.Log?.Info(ErrorMessages.GetString(1033734998) + script)
      Dim result As Integer = CInt(Me._DB_ScriptExecute(script))
      Me.Log?.Info(ErrorMessages.GetString(1033734970) + result.ToString())
      bRes = result > 0
    Catch ex As Exception
      Me.Log?.Error(ex, ErrorMessages.GetString(1033734950))
    Finally
      Pooling.Pools.StringBuilderPool.[Return](builder)
    End Try

    Return bRes
  End Function

  ''' <summary>
  ''' Detaches the forwarded refresh handlers before closing, so a closed definition no longer
  ''' raises events through this instance. Nothing is accepted because _Close may swap out an
  ''' already empty session.
  ''' </summary>
  Private Sub ReleaseSession(session As DatabaseSession)
    If session IsNot Nothing Then
      RemoveHandler session.GetDefinition()._evRefreshStart, AddressOf _RaiseEvent_RefreshStart
      RemoveHandler session.GetDefinition()._evRefreshEnd, AddressOf _RaiseEvent_RefreshEnd
      session.Close()
    End If
  End Sub

  Private Function GetDbAssemblyHandler() As DatabaseSession
    Return Volatile.Read(mDatabaseAssembly)
  End Function

  ''' <summary>
  ''' Worked values: 0 and 1 give False, while 2 and 3 give True.
  ''' </summary>
  Private Function IsOpenState(state As Integer) As Boolean
    Return state <> 0 AndAlso Not (state = 1)
  End Function

  ''' <summary>
  ''' The session is swapped out atomically before it is closed, so concurrent callers get Nothing
  ''' from GetDbAssemblyHandler rather than a session that is being torn down. The state returns to
  ''' 0 only after the release.
  ''' </summary>
  Private Sub _Close()
    If Me.mbDatabaseIsOpen = 0 Then
      Return
    End If
    Me.Log?.Debug(ErrorMessages.GetString(1033734926))
    Dim session As DatabaseSession = Interlocked.Exchange(Of DatabaseSession)(mDatabaseAssembly, Nothing)
    ReleaseSession(session)
    Interlocked.Exchange(mbDatabaseIsOpen, 0)
  End Sub

  ''' <summary>
  ''' Runs as the task body for _DB_Open, and state carries the schema or folder string. When the
  ''' state is already 3 it returns True without applying the new argument, so switching to a
  ''' different schema requires _DB_Close first.
  ''' </summary>
  Private Function _Open(state As Object) As Boolean
    If Me.mbDatabaseIsOpen = 3 Then
      Return True
    End If
    _Error._Exception = Nothing
    Me.mbDatabaseIsOpen = 2
    Dim definition As IDatabaseDefinition
    Dim schemaOrFolder As String = DirectCast(state, String)
    Dim bRes As Boolean = False

    Try
      Dim dbType As EnumType
      ' The connection is copied into a local, edited and assigned back through the property. For
      ' Text the argument is a folder and is stored in Server; for every other type it is stored
      ' in Schema.
      Dim connection As S_Connection = Me._DB_Connection
      If Me._DB_Connection.Type = EnumType.Text Then
        connection.Server = schemaOrFolder
      Else
        connection.Schema = schemaOrFolder
      End If
      Me._DB_Connection = connection
      dbType = Me._DB_Connection.Type

      Dim current As S_Connection
      ' MySql and Text use built-in definition classes. Every other type must be registered in
      ' AvailableProviders.
      If dbType = EnumType.MySql Then
        current = Me._DB_Connection
        definition = New MySqlDatabaseProvider(current)
      ElseIf dbType = EnumType.Text Then
        current = Me._DB_Connection
        definition = New OleDbDatabaseDefinition(current)
      Else
        Dim providerType As Type = Nothing
        If AvailableProviders.TryGetValue(Me._DB_Connection.Type, providerType) Then
          definition = DirectCast(Activator.CreateInstance(providerType, New Object() {Me._DB_Connection}), IDatabaseDefinition)
        Else
          Throw New DllNotFoundException(ErrorMessages.GetString(1033734375) + Me._DB_Connection.Type.ToString() + ErrorMessages.GetString(1033734321))
        End If
      End If

      ' Handlers are attached before the definition opens, so refresh notifications raised during
      ' the open are already forwarded.
      AddHandler definition._evRefreshStart, AddressOf _RaiseEvent_RefreshStart
      AddHandler definition._evRefreshEnd, AddressOf _RaiseEvent_RefreshEnd
      Me.Log?.Info(ErrorMessages.GetString(1033734317))

      ' The session is published before the state becomes 3, so code that sees the open state also
      ' finds a session. When _DB_Open returns False, no session is stored.
      If definition._DB_Open() Then
        bRes = True
        Dim session As New DatabaseSession(Me, definition)
        Interlocked.Exchange(Of DatabaseSession)(mDatabaseAssembly, session)
        Interlocked.Exchange(mbDatabaseIsOpen, 3)
      Else
        Interlocked.Exchange(mbDatabaseIsOpen, 0)
      End If
    Catch ex As Exception
      _Error._Exception = ex
      Interlocked.Exchange(mbDatabaseIsOpen, 0)
      Me.Log?.Error(ex, ErrorMessages.GetString(1033734272) + schemaOrFolder + ErrorMessages.GetString(1033734259))
    End Try

    Return bRes
  End Function

  Friend Function IsValidHandle(handle As Integer) As Boolean
    Return handle >= 0
  End Function

  Friend Function GetInvalidHandle() As Integer
    Return Me.mInvalidHandle
  End Function

  ''' <summary>
  ''' For the SQL dialects, this opens a catalogue query, reads one named column from each row and
  ''' upper-cases it. For Text, it lists files in the Server folder; iTable then stays -1 and the
  ''' row loop is skipped. Any exception is swallowed, and whatever was collected so far is
  ''' returned.
  ''' </summary>
  Public Function _DB_Tables() As String()
    Dim iTable As Integer = -1
    Dim i As Integer
    Dim oList As New List(Of String)

    Try
      Select Case Me._DB_Connection.Type
        Case EnumType.MySql
          iTable = Me._TBL_Open(ErrorMessages.GetString(1033734243) + Me._Conv_DataToStr(Me._DB_Connection.Schema))
        Case EnumType.SQLite
          iTable = Me._TBL_Open(ErrorMessages.GetString(1033734172))
        Case EnumType.Sql
          iTable = Me._TBL_Open(ErrorMessages.GetString(1033734592))
        Case EnumType.Text
          Dim sFiles As String() = Nothing
          _File._List(_Folder._BackslashAdd(Me._DB_Connection.Server) + ErrorMessages.GetString(1033734491), sFiles)
          If sFiles.Length <> 0 Then
            oList.AddRange(sFiles)
          End If
      End Select

      If iTable > -1 Then
        Dim dRows As DataRow() = Me._TBL_DataRow(iTable)
        For i = 0 To dRows.Length - 1
          oList.Add(dRows(i)(ErrorMessages.GetString(1033734487)).ToString().ToUpper())
        Next
        Me._TBL_Close(iTable)
      End If
    Catch
    End Try

    Return oList.ToArray()
  End Function

  ''' <summary>
  ''' The argument is upper-cased to match the names _DB_Tables produces. A Nothing table name
  ''' throws inside the Try, so the call logs the error and returns False.
  ''' </summary>
  Public Function _DB_TableExist(table As String) As Boolean
    Try
      If Array.IndexOf(Me._DB_Tables(), table.ToUpper()) >= 0 Then
        Return True
      End If

    Catch ex As Exception
      Me.Log?.Error(ex, String.Concat("Check if table ", table, " exist fails"))
    End Try

    Return False
  End Function

  ''' <summary>
  ''' Blocks on Result until _Open has run on the scheduler. _Open catches its own exceptions, so
  ''' Result yields a plain Boolean.
  ''' </summary>
  Public Function _DB_Open(schemaOrFolder As String) As Boolean
    Return Me.mTaskFactory.StartNew(mOpenFunction, schemaOrFolder).Result
  End Function

  ''' <summary>
  ''' Returns 0 both when no session exists and when the definition throws, so callers such as
  ''' StoredExecute and _DB_Create treat only a positive result as success.
  ''' </summary>
  Public Function _DB_ScriptExecute(script As String) As Long
    Dim target = Me.GetDbAssemblyHandler()
    If target Is Nothing Then
      Me.Log?.Warn("DB Not Ready for the script: " + script + ErrorMessages.GetString(1033735919))
      Return 0
    End If
    Try
      Me.Log?.Info("DB Script Execute: " + script + """")
      Return target.GetDefinition()._DB_ScriptExecute(script)
    Catch ex As Exception
      Me.Log?.Error(ex, "DB Script Execute Error: " + script + """")
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Joins the fields with commas in list order. Names are enclosed through _DB_CharEnclose, but
  ''' values are appended exactly as given, so they must already be SQL literals, for example
  ''' produced by _Conv_DataToStr. On MySql, names a and b in Name mode give `a`,`b`, and
  ''' NameAndValue mode gives `a`=value pairs.
  ''' </summary>
  Public Function _DB_FieldToSqlStr(oField As List(Of S_FieldValue), Type As EnumFieldToSql) As String
    Dim builder = Pooling.Pools.StringBuilderPool.[Get]()

    Try
      For i As Integer = 0 To oField.Count - 1
        If i > 0 Then
          builder.Append(","c)
        End If

        Select Case Type
          Case EnumFieldToSql.Name
            builder.Append(_DB_CharEnclose(oField(i).Name))
          Case EnumFieldToSql.Value
            builder.Append(oField(i).Value)
          Case EnumFieldToSql.NameAndValue
            builder.AppendFormat("{0}={1}", _DB_CharEnclose(oField(i).Name), oField(i).Value)
        End Select
      Next

      Return builder.ToString()
    Finally
      Pooling.Pools.StringBuilderPool.[Return](builder)
    End Try
  End Function

  ''' <summary>
  ''' Uses a temporary instance opened on information_schema with a copy of this connection, and
  ''' counts the matching rows in the triggers view. For the Text type the command stays empty. Any
  ''' failure yields False, and Using disposes the temporary instance. Comparing the Object returned
  ''' by _TBL_DataRowItem with 0 relies on late binding.
  ''' </summary>
  Public Function _DB_TriggerExist(Schema As String, Name As String) As Boolean
    Using tmp = Me.CreateDbInstance()
      Dim bRes As Boolean = False
      Try
        tmp._DB_Connection = Me._DB_Connection
        Dim sCommand = String.Empty

        If tmp._DB_Open("information_schema") Then
          Select Case Me._DB_Connection.Type
            Case EnumType.MySql, EnumType.Sql, EnumType.SQLite
              sCommand = String.Format("SELECT COUNT(*) FROM {0} WHERE {0}.name = {1} AND {0}.schema_name = {2}", tmp._DB_CharEnclose("information_schema") + "." + tmp._DB_CharEnclose("triggers"), tmp._Conv_DataToStr(Name), tmp._Conv_DataToStr(Schema.ToLower()))
          End Select

          Dim iTable As Integer = tmp._TBL_Open(sCommand)
          Dim datarows = tmp._TBL_DataRow(iTable)

          If datarows.Length <> 0 Then
            If tmp._TBL_DataRowItem(datarows(0), "COUNT(*)") > 0 Then
              bRes = True
            End If
          End If

          tmp._TBL_Close(iTable)
          tmp._DB_Close()
        End If
      Catch
      End Try

      Return bRes
    End Using
  End Function

  ''' <summary>
  ''' Follows the same temporary-instance pattern as _DB_TriggerExist, but queries the objects view
  ''' filtered to type 'procedure'. The schema is lower-cased before it is quoted.
  ''' </summary>
  Public Function _DB_StoredProcedureExist(Schema As String, Name As String) As Boolean
    Using tmp = Me.CreateDbInstance()
      Dim bRes As Boolean = False
      Try
        tmp._DB_Connection = Me._DB_Connection

        If tmp._DB_Open("information_schema") Then
          Dim sCommand = String.Empty

          Select Case Me._DB_Connection.Type
            Case EnumType.MySql, EnumType.Sql, EnumType.SQLite
              sCommand = String.Format("SELECT COUNT(*) FROM {0} WHERE {0}.name = {1} AND {0}.schema_name = {2} AND {0}.type='procedure'", tmp._DB_CharEnclose("information_schema") + "." + tmp._DB_CharEnclose("objects"), tmp._Conv_DataToStr(Name), tmp._Conv_DataToStr(Schema.ToLower()))
          End Select

          Dim iTable As Integer = tmp._TBL_Open(sCommand)
          Dim datarows = tmp._TBL_DataRow(iTable)
          If datarows.Length <> 0 Then
            If tmp._TBL_DataRowItem(datarows(0), "COUNT(*)") > 0 Then
              bRes = True
            End If
          End If

          tmp._TBL_Close(iTable)
          tmp._DB_Close()
        End If
      Catch
      End Try

      Return bRes
    End Using
  End Function

  ''' <summary>
  ''' The arguments list is passed ByRef to the definition, so any output values it writes come back
  ''' to the caller. The method returns False when no session exists or the call throws.
  ''' </summary>
  Public Function _DB_StoredProcedureExecute(procedure As String, ByRef arguments As List(Of S_StoredProcedure)) As Boolean
    Dim target = Me.GetDbAssemblyHandler()
    If target Is Nothing Then
      Me.Log?.Info("DB Not Ready for the procedure: " + procedure + ErrorMessages.GetString(1033736009))
      Return False
    End If

    Me.Log?.Info("DB StoredProcedure Execute: " + procedure + """")
    Try
      Return target.GetDefinition()._DB_StoredProcedureExecute(procedure, arguments)
    Catch ex As Exception
      Me.Log?.Error(ex, "DB StoredProcedure Execute Error: " + procedure + ErrorMessages.GetString(1033735393))
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Any exception, including one from the definition, gives False, so callers cannot tell a failed
  ''' transaction step from a closed database.
  ''' </summary>
  Public Function _DB_Transaction(transactionType As EnumTransaction) As Boolean
    Try
      Dim target = Me.GetDbAssemblyHandler()
      If target Is Nothing Then
        Me.Log?.Info("DB Not ready for Transaction: " + transactionType.ToString() + ErrorMessages.GetString(1033736009))
        Return False
      End If
      Return target.GetDefinition()._DB_Transaction(transactionType)
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' All three remove helpers share StoredExecute and differ only in the statement prefix. Each
  ''' list item becomes one statement in a single script.
  ''' </summary>
  Public Function _DB_TriggerRemove(triggers As List(Of String)) As Boolean
    Return Me.StoredExecute("DROP TRIGGER", triggers)
  End Function

  Public Function _DB_StoredProcedureRemove(procedures As List(Of String)) As Boolean
    Return Me.StoredExecute("DROP PROCEDURE ", procedures)
  End Function

  Public Function _DB_StoredFunctionRemove(functions As List(Of String)) As Boolean
    Return Me.StoredExecute("DROP FUNCTION", functions)
  End Function

  ''' <summary>
  ''' Only MySql, Sql and SQLite build a CREATE DATABASE statement. Every other type leaves lRes at
  ''' 0 and returns False without executing anything. Exceptions are stored for _DB_Err.
  ''' </summary>
  Public Function _DB_Create(Name As String) As Boolean
    Dim bRes = False
    _Error._Exception = Nothing

    Try
      Dim lRes As Long = 0
      Dim sWork = String.Empty

      Select Case Me._DB_Connection.Type
        Case EnumType.MySql, EnumType.Sql, EnumType.SQLite
          sWork = String.Format("CREATE DATABASE {0}", Me._DB_CharEnclose(Name))

          lRes = Me._DB_ScriptExecute(sWork)
      End Select

      If lRes > 0 Then bRes = True
    Catch ex As Exception
      _Error._Exception = ex
    End Try

    Return bRes
  End Function

  ''' <summary>
  ''' Brings the table's columns in line with Field. A requested column missing from the table gets
  ''' ADD COLUMN, and one whose type or string size differs gets a modify statement. Field and
  ''' oCurrentDBFields are compared index by index, so the current definitions must be gathered in
  ''' the same order as Field.
  ''' </summary>
  Public Function _DB_FieldAddModify(Table As String, Field As List(Of S_DBField)) As Boolean

    Dim oField As S_DBField = Nothing

    Dim FieldString As New Text.StringBuilder
    Dim DimString As New Text.StringBuilder

    Dim DefaultSql As String = String.Empty

    Dim bRes As Boolean = False
    Dim i As Integer, DimInt As Boolean, AddInt As Boolean
    Dim lDim As Long, Res As EnumType

    Dim iCount As Integer = 0
    Dim iExecuted As Integer = 0
    Dim bIsNew As Boolean = False

    Dim cmd As String = String.Empty

    Dim iTable As Integer = -1
    Dim bStructureMissing As Boolean = False
    Dim oCurrentDBFields As New List(Of S_DBField)
    Dim dColumn As DataColumn = Nothing

    ' Current definitions come from a different source per dialect. MySql describes the table and
    ' parses the type text through _TBL_FieldTypeDescribe. SQLite parses its stored CREATE
    ' statement. Every other type opens the first row and reads DataColumn types.
    Res = Me._DB_Connection.Type
    Select Case Res
      Case EnumType.MySql
        bStructureMissing = True
        cmd = String.Format(ErrorMessages.GetString(1033735260), Me._DB_CharEnclose(Table))
        iTable = Me._TBL_Open(cmd)
      Case EnumType.SQLite
        iTable = -1
        bIsNew = True
        Dim oTableFields As New List(Of S_DBField)
        _SQLite_TableDefinition(Table, oTableFields)
        ' Looks up each requested field by name, ignoring case. A missing field gets an empty
        ' S_DBField, whose empty Name later marks it as new while keeping the lists aligned.
        For i = 0 To Field.Count - 1
          Dim iFound As Integer = oTableFields.FindIndex(Function(f) String.Compare(f.Name, Field(i).Name, True) = 0)
          oCurrentDBFields.Add(If(iFound >= 0, oTableFields(iFound), New S_DBField))
        Next
      Case Else
        iTable = Me._TBL_OpenFirstRow(Table)
    End Select

    ' SQLite never opens a handle, so it is let through explicitly while iTable is -1.
    If iTable >= 0 OrElse Me._DB_Connection.Type = EnumType.SQLite Then
      Try
        ' Setting bIsNew on this path skips the DataColumn-based pass below, so each field is read
        ' once.
        If bStructureMissing Then
          bIsNew = True
          For i = 0 To Field.Count - 1
            oField = Me._TBL_FieldTypeDescribe(iTable, Field(i).Name)
            oCurrentDBFields.Add(oField)
          Next
        End If
      Catch

      End Try

      ' _DB_FieldType fills oField only when the column exists. A missing column keeps the empty
      ' Name, which the loop below treats as an add.
      If Not bIsNew Then
        For i = 0 To Field.Count - 1
          oField = Nothing

          oField = New S_DBField
          oField.Name = String.Empty
          oField.TypeStr = String.Empty

          Me._DB_FieldType(iTable, Field(i).Name, oField)

          oCurrentDBFields.Add(oField)
        Next
      End If

      For i = 0 To Field.Count - 1
        DimInt = False
        AddInt = False
        Try
          FieldString.Clear()

          ' DimInt selects ADD COLUMN, and AddInt selects a modify of an existing column.
          If String.IsNullOrEmpty(oCurrentDBFields(i).Name) Then
            ' Add action because don't exist
            DimInt = True
          End If

          ' A type mismatch forces a modify unless the type names match ignoring case, or the
          ' column is stored as Byte while Boolean is requested. For example, an existing Int32
          ' INT column with Int64 BIGINT requested is modified.
          If Not DimInt Then
            If oCurrentDBFields(i).Type <> Field(i).Type Then
              If String.Compare(oCurrentDBFields(i).TypeStr, Field(i).TypeStr, True) = 0 Then
                ' Same but unknown
              ElseIf oCurrentDBFields(i).Type = TypeCode.Byte AndAlso Field(i).Type = TypeCode.Boolean Then
                ' Exception
              Else
                AddInt = True
              End If
            End If
          End If


          ' Only string fields compare sizes. For example, an existing VARCHAR of size 50 with
          ' size 100 requested is modified.
          If Not DimInt AndAlso Not AddInt Then
            If Field(i).Type = TypeCode.String Then
              If oCurrentDBFields(i).Size <> Field(i).Size Then
                AddInt = True
              End If
            End If
          End If

          ' The column type starts from the caller's TypeStr when one is given; otherwise each
          ' TypeCode branch supplies a default name.
          If DimInt Or AddInt Then
            DimString.Clear()

            If Not String.IsNullOrEmpty(Field(i).TypeStr) Then
              DimString.Append(Field(i).TypeStr)
            End If

            Dim bIsDim As Boolean = True

            ' The size rules, with case-sensitive matching on the type name: no TypeStr with size
            ' 0 gives VARCHAR(1); CHAR with size 10 gives CHAR(10); TEXT with size 200 gives
            ' TEXT(200) and clears bIsDim, so no DEFAULT clause is written.
            Select Case Field(i).Type
              Case TypeCode.String
                lDim = Field(i).Size

                Select Case If(DimString.ToString(), [String].Empty)
                  Case [String].Empty
                    If lDim <= 0 Then
                      lDim = 1
                    End If
                    DimString.Append("VARCHAR")
                  Case "CHAR"
                    If lDim <= 0 Then
                      lDim = 1
                    End If
                  Case "TEXT"
                    If lDim < 0 Then
                      lDim = 0
                    End If
                    bIsDim = False
                End Select

                If lDim > 0 Then
                  DimString.AppendFormat("({0})", lDim)
                End If


                ' String defaults are quoted through _Conv_DataToStr. A default that cannot be
                ' converted to String keeps the empty-value form.
                DefaultSql = _Conv_DataToStr([String].Empty)
                Try
                  If Field(i).DefaultValue IsNot Nothing Then DefaultSql = _Conv_DataToStr(CStr(Field(i).DefaultValue))
                Catch

                End Try

              Case TypeCode.[Char]
                lDim = Field(i).Size

                If lDim <= 0 Then
                  lDim = 1
                End If

                If DimString.Length = 0 Then
                  DimString.Append("CHAR")
                End If

                If lDim > 0 Then
                  DimString.AppendFormat("({0})", lDim)
                End If

                DefaultSql = _Conv_DataToStr([String].Empty)
                Try
                  If Field(i).DefaultValue IsNot Nothing Then DefaultSql = _Conv_DataToStr(CStr(Field(i).DefaultValue))
                Catch

                End Try

              ' Booleans default to the literal 0, and become 1 only when the supplied default
              ' converts to True.
              Case TypeCode.[Boolean]
                If DimString.Length = 0 Then
                  DimString.Append("BOOLEAN")
                End If

                'In MySQL False is equal to 0 and True to 1

                DefaultSql = "0"
                Try
                  If Field(i).DefaultValue IsNot Nothing Then
                    If CBool(Field(i).DefaultValue) Then DefaultSql = "1"
                  End If
                Catch
                End Try


              ' Date and numeric defaults are inserted unquoted. A supplied value must therefore
              ' already be a valid SQL literal or expression; otherwise NULL is used.
              Case TypeCode.DateTime
                If DimString.Length = 0 Then
                  DimString.Append("DATETIME")
                End If

                DefaultSql = "NULL"
                Try
                  If Field(i).DefaultValue IsNot Nothing Then DefaultSql = CStr(Field(i).DefaultValue)
                Catch

                End Try

              Case TypeCode.Single, TypeCode.Double, TypeCode.[Decimal]
                If DimString.Length = 0 Then
                  DimString.Append("DECIMAL")
                End If

                DefaultSql = "NULL"
                Try
                  If Field(i).DefaultValue IsNot Nothing Then DefaultSql = CStr(Field(i).DefaultValue)
                Catch

                End Try


              ' A positive Size is written as a display width before UNSIGNED. For example, Int32
              ' with size 11 and Unsigned gives INT(11) UNSIGNED.
              Case TypeCode.[Byte]
                If DimString.Length = 0 Then
                  DimString.Append("TINYINT")
                End If

                If Field(i).Size > 0 Then
                  DimString.AppendFormat("({0})", Field(i).Size)
                End If

                If Field(i).Unsigned Then
                  DimString.Append(" UNSIGNED")
                End If

                DefaultSql = "NULL"
                Try
                  If Field(i).DefaultValue IsNot Nothing Then DefaultSql = CStr(Field(i).DefaultValue)
                Catch

                End Try

              Case TypeCode.Int16
                If DimString.Length = 0 Then
                  DimString.Append("SMALLINT")
                End If

                If Field(i).Size > 0 Then
                  DimString.AppendFormat("({0})", Field(i).Size)
                End If

                If Field(i).Unsigned Then
                  DimString.Append(" UNSIGNED")
                End If

                DefaultSql = "NULL"
                Try
                  If Field(i).DefaultValue IsNot Nothing Then DefaultSql = CStr(Field(i).DefaultValue)
                Catch

                End Try

              ' Int32 columns are created as INT, as LoadCurrentColumnDefinition reports existing
              ' Int32 columns.
              Case TypeCode.Int32
                If DimString.Length = 0 Then
                  DimString.Append("INT")
                End If

                If Field(i).Size > 0 Then
                  DimString.AppendFormat("({0})", Field(i).Size)
                End If

                If Field(i).Unsigned Then
                  DimString.Append(" UNSIGNED")
                End If

                DefaultSql = "NULL"
                Try
                  If Field(i).DefaultValue IsNot Nothing Then DefaultSql = CStr(Field(i).DefaultValue)
                Catch

                End Try

              Case TypeCode.Int64
                If DimString.Length = 0 Then
                  DimString.Append("BIGINT")
                End If

                If Field(i).Unsigned Then
                  DimString.Append(" UNSIGNED")
                End If

                DefaultSql = "NULL"
                Try
                  If Field(i).DefaultValue IsNot Nothing Then DefaultSql = CStr(Field(i).DefaultValue)
                Catch

                End Try
            End Select

            ' iCount counts the statements attempted, and iExecuted counts those that reported a
            ' positive result. Both are used for the final outcome.
            iCount += 1

            FieldString.AppendFormat("ALTER TABLE {0} ", Me._DB_CharEnclose(Table))

            ' MySql changes columns with MODIFY, while SQLite and Sql use ALTER COLUMN. These
            ' three dialects also get the DEFAULT keyword; other types get neither a keyword nor
            ' the prefix.
            Res = Me._DB_Connection.Type
            Select Case Res
              Case EnumType.MySql
                If DimInt Then
                  FieldString.Append("ADD COLUMN ")
                Else
                  FieldString.Append("MODIFY ")
                End If

                DefaultSql = "DEFAULT " & DefaultSql
              Case EnumType.SQLite
                If DimInt Then
                  FieldString.Append("ADD COLUMN ")
                Else
                  FieldString.Append("ALTER COLUMN ")
                End If

                DefaultSql = "DEFAULT " & DefaultSql
              Case EnumType.Sql
                If DimInt Then
                  FieldString.Append("ADD COLUMN ")
                Else
                  FieldString.Append("ALTER COLUMN ")
                End If

                DefaultSql = "DEFAULT " & DefaultSql
            End Select

            ' A typical MySql result is ALTER TABLE `t` ADD COLUMN `name` VARCHAR(50) NOT NULL
            ' DEFAULT followed by the quoted default.
            FieldString.AppendFormat("{0} {1}", Me._DB_CharEnclose(Field(i).Name), DimString.ToString())

            If Field(i).NotNull Then
              FieldString.Append(" NOT NULL")
            End If

            If bIsDim Then
              FieldString.AppendFormat(" {0}", DefaultSql)
            End If

            ' Each field has its own Try, so a failing statement for one column does not stop the
            ' others.
            If Me._DB_CommandExecute(FieldString.ToString()) > 0 Then
              bRes = True
              iExecuted += 1
            End If
          End If
        Catch
        End Try
      Next

      ' On SQLite the handle is -1; CloseTable finds no entry for it and returns quietly.
      Me._TBL_Close(iTable)

      ' Outcomes: with nothing to change (iCount 0), the result is True. With two statements and
      ' at least one positive, bRes is already True. With both returning 0, iExecuted is 0 against
      ' iCount 2, so the result is False.
      If Not bRes AndAlso iExecuted = iCount Then
        bRes = True
      End If

    End If

    Dim bResult As Boolean = bRes

    If dColumn IsNot Nothing Then
      dColumn.Dispose()
    End If
    cmd = Nothing
    dColumn = Nothing
    oField = Nothing
    oCurrentDBFields.Clear()
    oCurrentDBFields = Nothing
    FieldString.Clear()
    FieldString = Nothing
    DimString = Nothing
    DefaultSql = Nothing

    Return bResult
  End Function

  ''' <summary>
  ''' Rebuilds column definitions from the CREATE statement stored in sqlite_master. It keeps the
  ''' text between the first parenthesis and the final character, splits it on commas, and reads
  ''' each part's first word as the name and second word as the type. fields is always replaced;
  ''' when no table is found it ends up empty.
  ''' </summary>
  Private Sub _SQLite_TableDefinition(tableName As String, ByRef fields As List(Of S_DBField))
    Dim oField As S_DBField = Nothing
    Dim oList As New List(Of S_DBField)
    Dim hTBL As Integer
    Dim sData As String
    Dim dRows As DataRow()
    Dim dRow As DataRow
    Dim sString() As String = {}
    Dim lPos As Integer
    Dim SingleField() As String = {}, FieldIndex As Integer

    hTBL = Me._TBL_Open(String.Format("SELECT sql FROM sqlite_master WHERE tbl_name = {0}", Me._Conv_DataToStr(tableName)))

    If hTBL >= 0 Then
      dRows = Me._TBL_DataSet(hTBL).Tables(0).Select
      If dRows.Length <> 0 Then
        dRow = dRows(0)
        sData = dRow(0).ToString.Trim
        Try
          ' The prefix up to and including the first opening parenthesis is dropped, then the last
          ' character is dropped.
          sData = sData.Substring(sData.IndexOf("(") + 1)
          sData = sData.Substring(0, sData.Length - 1)
        Catch
        End Try

        sString = sData.Split(","c)

        For lPos = 0 To sString.Length - 1
          If Not String.IsNullOrEmpty(sString(lPos)) Then
            SingleField = Nothing
            SingleField = New String() {}

            SingleField = sString(lPos).Trim().Split(" "c)

            oField = Nothing
            oField = New S_DBField
            ' The first and last characters of the name word are stripped, whatever they are, so a
            ' quoted "id" becomes id. Size -2 is stored for every parsed field.
            oField.Name = SingleField(0).Substring(1, SingleField(0).Length - 2)
            oField.Size = -2

            ' The word after DEFAULT becomes the default. When DEFAULT is the last word, the index
            ' error is caught and an empty default is stored.
            FieldIndex = Array.FindIndex(SingleField, Function(word As String) word.ToUpper = "DEFAULT")

            If FieldIndex >= 0 Then
              Try
                oField.DefaultValue = SingleField(FieldIndex + 1)
              Catch
                oField.DefaultValue = String.Empty
              End Try
            Else
              oField.DefaultValue = String.Empty
            End If

            oField.NotNull = (sString(lPos).ToUpper.IndexOf("NOT NULL") >= 0)

            ' By default TypeStr is the declared type upper-cased; the cases below map some
            ' declared types to other stored names.
            oField.TypeStr = SingleField(1).ToUpper
            Select Case SingleField(1).ToUpper
              Case "DOUBLE", "FLOAT"
                oField.TypeStr = ErrorMessages.GetString(1033732675)
              Case "DECIMAL"
                oField.TypeStr = ErrorMessages.GetString(1033732668)
              Case ErrorMessages.GetString(1033732747)
                oField.TypeStr = "TEXT"
              Case ErrorMessages.GetString(1033732694), "INT16", "INT32", "INT64"
                oField.TypeStr = ErrorMessages.GetString(1033732650)
              Case "BOOLEAN"
                oField.TypeStr = "BOOLEAN"
              Case "DATETIME"
                oField.TypeStr = "DATETIME"
            End Select


            oList.Add(oField)

            oField = Nothing

          End If
        Next

      End If

      dRows = Nothing
      dRows = New DataRow() {}

      Me._TBL_Close(hTBL)
    End If


    fields.Clear()
    fields.AddRange(oList)

    sString = Nothing
    SingleField = Nothing

    oList.Clear()
    oList = Nothing
  End Sub

  ''' <summary>
  ''' Name and definition are written only when the column exists in the handle's DataTable, so the
  ''' caller's empty Name signals absence. An unknown handle throws inside the Try and gives False.
  ''' </summary>
  Public Function _DB_FieldType(iTable As Integer, FieldName As String, ByRef oField As S_DBField) As Boolean
    Dim bFind = False

    Try
      Dim dc = Me._TBL_DataTable(iTable).Columns(FieldName)
      If dc IsNot Nothing Then
        bFind = True
        oField.Name = FieldName
        Me.LoadCurrentColumnDefinition(dc, oField)
      End If
    Catch
    End Try

    Return bFind
  End Function
  ''' <summary>
  ''' An index outside the column range throws inside the Try and gives False.
  ''' </summary>
  Public Function _DB_FieldType(iTable As Integer, FieldIndex As Integer, ByRef oField As S_DBField) As Boolean
    Dim dColumn As DataColumn = Nothing
    Dim bFind = False

    Try
      dColumn = Me._TBL_DataTable(iTable).Columns(FieldIndex)
      If dColumn IsNot Nothing Then
        bFind = True
        oField.Name = dColumn.ColumnName
        Me.LoadCurrentColumnDefinition(dColumn, oField)
      End If
    Catch

    End Try
    Dim bRes = bFind

    If dColumn IsNot Nothing Then
      dColumn.Dispose()
    End If
    dColumn = Nothing

    Return bRes
  End Function
  ''' <summary>
  ''' Maps the column's CLR type to a TypeCode and a SQL type name. Strings and chars take Size from
  ''' MaxLength. Unmapped types keep the full CLR type name, for example System.Guid.
  ''' </summary>
  Private Sub LoadCurrentColumnDefinition(dc As DataColumn, ByRef oField As S_DBField)
    Try
      oField.Type = Type.GetTypeCode(dc.DataType)

      If oField.Type = TypeCode.[Char] OrElse oField.Type = TypeCode.String Then
        oField.Size = dc.MaxLength
      End If

      Select Case oField.Type
        Case TypeCode.[Decimal]
          oField.TypeStr = "DECIMAL"
        Case TypeCode.[Byte]
          oField.TypeStr = "TINYINT"
        Case TypeCode.[Char]
          oField.Size = dc.MaxLength
          oField.TypeStr = "CHAR"
        Case TypeCode.String
          oField.Size = dc.MaxLength
          oField.TypeStr = "VARCHAR"
        Case TypeCode.Int16
          oField.TypeStr = "SMALLINT"
        Case TypeCode.Int32
          oField.TypeStr = "INT"
        Case TypeCode.Int64
          oField.TypeStr = "BIGINT"
        Case TypeCode.[Boolean]
          oField.TypeStr = "BOOLEAN"
        Case TypeCode.DateTime
          oField.TypeStr = "DATETIME"
        Case Else
          oField.TypeStr = dc.DataType.ToString()
      End Select
    Catch

    End Try

    ' A provider-specific column type reports TypeCode.Object. If its full type name contains
    ' DateTime, it is still treated as a DATETIME column.
    If oField.Type = TypeCode.[Object] Then
      If Not String.IsNullOrEmpty(oField.TypeStr) Then
        If oField.TypeStr.IndexOf("DATETIME", StringComparison.OrdinalIgnoreCase) >= 0 Then
          oField.Type = TypeCode.DateTime
          oField.TypeStr = "DATETIME"
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Same as the two-argument overload, with the last inserted id discarded.
  ''' </summary>
  Public Function _DB_CommandExecute(sValue As String) As Long
    Dim L = 0L

    Return Me._DB_CommandExecute(sValue, L)
  End Function

  ''' <summary>
  ''' Returns the definition's result, which the schema helpers treat as successful when positive,
  ''' and 0 when no session exists or the definition throws. LastInsertedId is filled only by the
  ''' definition.
  ''' </summary>
  Public Function _DB_CommandExecute(command As String, ByRef LastInsertedId As Long) As Long
    Dim target = Me.GetDbAssemblyHandler()
    If target Is Nothing Then
      Me.Log?.Warn("DB Not Ready to execute the command: " + command + ErrorMessages.GetString(1033733108))
      Return 0
    End If
    Try
      Me.Log?.Info("DB Command Execute: " + command + """")
      Return target.GetDefinition()._DB_CommandExecute(command, LastInsertedId)
    Catch ex As Exception
      Me.Log?.Error(ex, "DB Command Execute Error: " + command + ErrorMessages.GetString(1033735393))
      Return 0
    End Try
  End Function

  ''' <summary>
  ''' Only fields that exist on the first-row handle are dropped, and their names are not enclosed.
  ''' For fields a and b, MySql gives ALTER TABLE `t` DROP a, DROP b; Sql gives one DROP COLUMN
  ''' list; SQLite gives two statements joined by semicolons. When nothing needs dropping, including
  ''' every Text connection, the result is True.
  ''' </summary>
  Public Function _DB_FieldRemove(Table As String, Field As List(Of String)) As Boolean
    Dim lHandle As Integer = Me._TBL_OpenFirstRow(Table)

    If lHandle < 0 Then
      Return False
    End If

    Dim bRes As Boolean = False
    Dim i As Integer

    Dim lField As New List(Of String)
    Dim sCommand As New Text.StringBuilder

    For i = 0 To Field.Count - 1
      If Me._TBL_FieldExist(lHandle, Field(i)) Then
        Select Case Me._DB_Connection.Type
          Case EnumType.MySql
            lField.Add("DROP " + Field(i))
          Case EnumType.Sql, EnumType.SQLite
            lField.Add(Field(i))
        End Select
      End If
    Next

    If lField.Count > 0 Then
      Dim sSingle As String = String.Join(", ", lField)

      Select Case Me._DB_Connection.Type
        Case EnumType.MySql
          sCommand.AppendFormat("ALTER TABLE {0} {1}", Me._DB_CharEnclose(Table), sSingle)
        Case EnumType.Sql
          sCommand.AppendFormat("ALTER TABLE {0} DROP COLUMN {1}", Me._DB_CharEnclose(Table), sSingle)
        Case EnumType.SQLite
          sCommand.Append(String.Join("; ", lField.ConvertAll(Function(f) "ALTER TABLE " + Me._DB_CharEnclose(Table) + " DROP COLUMN " + f)))
      End Select

      If Me._DB_CommandExecute(sCommand.ToString()) > 0 Then
        bRes = True
      End If
    Else
      bRes = True
    End If

    Me._TBL_Close(lHandle)

    Return bRes
  End Function

  ''' <summary>
  ''' Text uses square brackets and SQLite uses double quotes. Every other type, Sql included, uses
  ''' backticks. The value is wrapped as it is.
  ''' </summary>
  Public Function _DB_CharEnclose(sValue As String) As String
    Dim sRes As String

    Select Case Me._DB_Connection.Type
      Case EnumType.Text
        sRes = "[" + sValue + "]"
      Case EnumType.SQLite
        sRes = """" & sValue & """"
      Case Else
        sRes = "`" + sValue + "`"
    End Select

    Return sRes
  End Function

  ''' <summary>
  ''' Differs from _DB_CharEnclose only for Text, where the connection's Extension is appended
  ''' inside the brackets.
  ''' </summary>
  <Obsolete("New EncloseTableName available")>
  Public Function _DB_CharEnclose_Table(sValue As String) As String
    Dim sRes As String

    Select Case Me._DB_Connection.Type
      Case EnumType.Text
        sRes = "[" + sValue + Me._DB_Connection.Extension + "]"
      Case EnumType.SQLite
        sRes = """" + sValue + """"
      Case Else
        sRes = "`" + sValue + "`"
    End Select

    Return sRes
  End Function

  ''' <summary>
  ''' An existing enclosure is stripped before re-enclosing, so already-quoted names are not
  ''' double-wrapped. For example, [orders] on SQLite becomes "orders", and `a`b` strips to a`b
  ''' because the last backtick closes it. A lone opening character with no closing match is kept.
  ''' </summary>
  Public Function EncloseTableName(tableName As String) As String
    If String.IsNullOrEmpty(tableName) Then
      Throw New ArgumentNullException(NameOf(tableName))
    End If
    Dim firstChar As Char = tableName(0)
    If IsDbEnclosureCharIgnorable(firstChar) Then
      Dim closingChar As Char = If(firstChar = "["c, "]"c, firstChar)
      Dim enclosureIndex = tableName.LastIndexOf(closingChar)

      If enclosureIndex > 0 Then
        tableName = tableName.Substring(1, enclosureIndex - 1)
      End If
    End If

    Dim res As String
    Select Case Me._DB_Connection.Type
      Case EnumType.Text
        res = "[" + tableName + Me._DB_Connection.Extension + "]"
      Case EnumType.SQLite
        res = """" + tableName + """"
      Case Else
        res = "`" + tableName + "`"
    End Select

    Return res
  End Function

  Private Function IsDbEnclosureCharIgnorable(ByVal c As Char) As Boolean
    Return c = "["c OrElse c = """"c OrElse c = "`"c
  End Function

  ''' <summary>
  ''' An empty or Nothing sWhere deletes every row. The result is the command's affected count, or 0
  ''' when no session exists.
  ''' </summary>
  Public Function _DB_Delete(sTable As String, sWhere As String) As Long
    Dim sSql As New Text.StringBuilder

    sSql.AppendFormat("DELETE FROM {0}", Me._DB_CharEnclose_Table(sTable))
    If Not String.IsNullOrEmpty(sWhere) Then
      sSql.AppendFormat(" WHERE {0}", sWhere)
    End If

    Return Me._DB_CommandExecute(sSql.ToString())
  End Function

  ''' <summary>
  ''' Blocks until the close task has run on the scheduler.
  ''' </summary>
  Public Sub _DB_Close()
    Me.mTaskFactory.StartNew(mCloseAction).Wait()
  End Sub

  ''' <summary>
  ''' Exceptions thrown by subscribers are swallowed, so a failing handler does not propagate back
  ''' into the definition's refresh.
  ''' </summary>
  Private Sub _RaiseEvent_RefreshStart(iIndex As Integer)
    Try
      RaiseEvent _evRefreshStart(iIndex)

    Catch
    End Try
    Return
  End Sub
  Private Sub _RaiseEvent_RefreshEnd(iIndex As Integer)
    Try
      RaiseEvent _evRefreshEnd(iIndex)

    Catch
    End Try
    Return
  End Sub

  ''' <summary>
  ''' Returns Nothing when no session exists or the handle is unknown to it.
  ''' </summary>
  Public Function _TBL_DataSet(handle As Integer) As DataSet
    Try
      Return Me.GetDbAssemblyHandler()?.GetDataSet(handle)
    Catch
      Return Nothing
    End Try
  End Function

  Public Function _TBL_DataTable(iIndex As Integer) As DataTable
    Try
      ' Only the first table of the handle's DataSet is used.
      Return Me._TBL_DataSet(iIndex)?.Tables(0)
    Catch
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' The overloads default to no filter, no sort and DataViewRowState.CurrentRows. An unknown
  ''' handle yields Nothing rather than an empty array.
  ''' </summary>
  Public Function _TBL_DataRow(index As Integer) As DataRow()
    Return _TBL_DataRow(index, String.Empty)
  End Function

  Public Function _TBL_DataRow(index As Integer, filter As String) As DataRow()
    Return _TBL_DataRow(index, filter, String.Empty)
  End Function

  Public Function _TBL_DataRow(index As Integer, filter As String, sort As String) As DataRow()
    Return _TBL_DataRow(index, filter, sort, DataViewRowState.CurrentRows)
  End Function

  Public Function _TBL_DataRow(index As Integer, filter As String, sort As String, recordState As DataViewRowState) As DataRow()
    Return _TBL_DataTable(index)?.Select(filter, sort, recordState)
  End Function

  Public ReadOnly Property _TBL_Adapter(handle As Integer) As Object
    Get
      Try
        Return Me.GetDbAssemblyHandler()?.GetAdapter(handle)
      Catch
        Return Nothing
      End Try
    End Get
  End Property

  Public Function _TBL_CommandBuilderOpen(handle As Integer, bAddID As Boolean) As DbCommandBuilder
    Try
      Return Me.GetDbAssemblyHandler()?.CommandBuilderOpen(handle, bAddID)
    Catch
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' A missing column name or a Nothing row gives Nothing instead of an exception.
  ''' </summary>
  Public Function _TBL_DataRowItem(dRow As DataRow, ItemName As String) As Object
    Try
      Return dRow(ItemName)
    Catch
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns an outer handle of 0 or more, or -1 when no session exists or the definition fails to
  ''' open the command.
  ''' </summary>
  Public Function _TBL_Open(sCommand As String) As Integer
    Dim target = Me.GetDbAssemblyHandler()
    If target Is Nothing Then
      Me.Log?.Warn("DB Not Ready to open the table (command): " + sCommand + ErrorMessages.GetString(1033732313))
      Return -1
    End If
    Dim handle As Integer
    If Not target.TryOpen(sCommand, handle) Then
      handle = -1
    End If

    Me.Log?.Info(String.Format("Open DB Table {1} for command {0}", sCommand, handle))
    Return handle

  End Function

  ''' <summary>
  ''' A TableScope is created only for a valid handle; on failure scope is Nothing.
  ''' </summary>
  Public Function TryOpenTable(command As String, <Out> ByRef scope As TableScope) As Boolean
    Dim handle = Me._TBL_Open(command)
    If handle < 0 Then
      scope = Nothing
      Return False
    End If
    scope = New TableScope(Me, handle)
    Return True
  End Function

  ''' <summary>
  ''' Opens a row set mainly to obtain column metadata, trying LIMIT 1, then TOP 1, then an
  ''' unrestricted SELECT; the first that opens wins. Each failed attempt returns its inner handle
  ''' to the session's free queue.
  ''' </summary>
  Public Function _TBL_OpenFirstRow(Table As String) As Integer
    Dim iHandle As Integer = -1
    Dim cmd As New List(Of String) From {"SELECT * FROM " + Me._DB_CharEnclose_Table(Table) + " LIMIT 1", "SELECT TOP 1 * FROM " + Me._DB_CharEnclose_Table(Table), "SELECT * FROM " + Me._DB_CharEnclose_Table(Table)}

    For i = 0 To cmd.Count - 1
      iHandle = Me._TBL_Open(cmd(i))
      If iHandle >= 0 Then Exit For
    Next

    Return iHandle
  End Function

  ''' <summary>
  ''' Expects the handle's rows to carry the field name in column 0 and its type text in column 1,
  ''' and matches the name ignoring case. When nothing matches, a default S_DBField is returned; its
  ''' Name stays empty, which _DB_FieldAddModify reads as a missing column.
  ''' </summary>
  Public Function _TBL_FieldTypeDescribe(iIndex As Integer, FieldName As String) As S_DBField
    Dim i As Integer
    Dim oDataTable As DataTable = Me._TBL_DataTable(iIndex)
    Dim dr As DataRow

    Dim sFieldType As String
    Dim oField = New S_DBField

    Try
      For i = 0 To oDataTable.Rows.Count - 1
        dr = oDataTable.Rows(i)

        If String.Compare(CStr(dr(0)), FieldName, True) = 0 Then
          oField.Name = FieldName
          sFieldType = dr(1).ToString.ToLower

          Me._TBL_FieldTypeDescribeFillResult(sFieldType, oField)

          Exit For
        End If
      Next
    Catch
    End Try

    Return oField
  End Function

  ''' <summary>
  ''' Worked examples: "int(11) unsigned" gives INT, size 11, Int32 and Unsigned; "varchar(255)"
  ''' gives VARCHAR, 255 and String; "decimal(10,2)" fails the Int64 parse, so size is 0. A type
  ''' name not listed leaves Type as it was.
  ''' </summary>
  Private Sub _TBL_FieldTypeDescribeFillResult(sFieldType As String, ByRef oField As S_DBField)
    Dim iPos As Integer

    oField.Size = 0
    iPos = sFieldType.IndexOf("(")
    If iPos > 0 Then
      oField.TypeStr = sFieldType.Substring(0, iPos).ToUpper

      Dim iPos2 As Integer
      iPos2 = sFieldType.IndexOf(")")
      If iPos2 > iPos Then
        If Not Int64.TryParse(sFieldType.Substring(iPos + 1, iPos2 - iPos - 1), oField.Size) Then oField.Size = 0
      End If
    Else
      iPos = sFieldType.IndexOf(" ")
      If iPos < 0 Then iPos = sFieldType.Length
      oField.TypeStr = sFieldType.Substring(0, iPos).ToUpper
    End If


    Select Case oField.TypeStr
      Case "DECIMAL"
        oField.Type = TypeCode.[Decimal]
      Case "DOUBLE"
        oField.Type = TypeCode.Double
      Case "VARCHAR", "TEXT"
        oField.Type = TypeCode.[String]
      Case "CHAR"
        oField.Type = TypeCode.[Char]
      Case "TINYINT"
        oField.Type = TypeCode.[Byte]
      Case "SMALLINT"
        oField.Type = TypeCode.Int16
      Case "MEDIUMINT", "INT"
        oField.Type = TypeCode.Int32
      Case "BIGINT"
        oField.Type = TypeCode.Int64
      Case "BOOLEAN"
        oField.Type = TypeCode.[Boolean]
      Case "DATE", "DATETIME", "TIMESTAMP"
        oField.Type = TypeCode.DateTime
    End Select

    oField.Unsigned = (sFieldType.IndexOf("UNSIGNED", StringComparison.OrdinalIgnoreCase) >= 0)
    oField.NotNull = (sFieldType.IndexOf("NOT NULL", StringComparison.OrdinalIgnoreCase) >= 0)

    Return
  End Sub


  ''' <summary>
  ''' Returns False when no session exists or the handle is not in the session's table map.
  ''' </summary>
  Public Function _TBL_Refresh(handle As Integer) As Boolean
    Dim db = Me.GetDbAssemblyHandler()
    If db Is Nothing Then
      Me.Log?.Warn($"DB not ready to refresh the table {handle}.")
      Return False
    End If

    Return db.Refresh(handle)

  End Function

  ''' <summary>
  ''' Gives Nothing when no session exists. Exceptions are recorded for _DB_Err rather than thrown.
  ''' </summary>
  Public Function _TBL_FieldList(table As String) As S_DBField()
    Try
      Return Me.GetDbAssemblyHandler()?.GetDefinition()._TBL_FieldList(table)
    Catch ex As Exception
      _Error._Exception = ex
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Opens a temporary first-row handle only for the check and closes it again afterwards.
  ''' </summary>
  Public Function _TBL_FieldExist(Table As String, FieldName As String) As Boolean
    Dim bRes As Boolean = False

    Dim lHandle As Integer = Me._TBL_OpenFirstRow(Table)
    If lHandle >= 0 Then
      bRes = Me._TBL_FieldExist(lHandle, FieldName)
      Me._TBL_Close(lHandle)
    End If

    Return bRes
  End Function

  ''' <summary>
  ''' Compares column names ignoring case. An unknown handle yields a Nothing table, which throws
  ''' inside the Try and gives False.
  ''' </summary>
  Public Function _TBL_FieldExist(iIndex As Integer, FieldName As String) As Boolean
    If String.IsNullOrEmpty(FieldName) Then
      Return False
    End If

    Dim bRes As Boolean = False

    Try
      Dim oDataTable As DataTable = Me._TBL_DataTable(iIndex)

      For i As Integer = 0 To oDataTable.Columns.Count - 1
        If String.Compare(oDataTable.Columns(i).ColumnName, FieldName, True) = 0 Then
          bRes = True
          Exit For
        End If
      Next
    Catch
    End Try

    Return bRes
  End Function

  ''' <summary>
  ''' Unknown or already closed handles are ignored by the session.
  ''' </summary>
  Public Sub _TBL_Close(handle As Integer)
    Dim target = Me.GetDbAssemblyHandler()
    If target Is Nothing Then
      Me.Log?.Warn($"DB Not ready to close table handle: {handle}")
      Return
    End If
    Me.Log?.Warn($"Close DB Table: {handle}")
    target.CloseTable(handle)
  End Sub

  ''' <summary>
  ''' Doubles each single quote, then encloses the result in single quotes, so O'Brien becomes
  ''' O''Brien inside quotes.
  ''' </summary>
  Public Function _Conv_DataToStr(sValue As String) As String
    Dim sRes As New Text.StringBuilder

    If Not String.IsNullOrEmpty(sValue) Then
      Try
        sRes.Append(sValue)
        sRes.Replace("'", "''")

      Catch
        sRes.Clear()
      End Try
    End If

    Return _String._CharEnclose(sRes.ToString(), "'"c)
  End Function

  ''' <summary>
  ''' Nothing for a DateTime is its default value, which is written as the unquoted NULL literal.
  ''' Other values use a 24-hour format with milliseconds and no enclosing quotes.
  ''' </summary>
  Public Function _Conv_DateTimeToStr(dData As DateTime) As String
    If dData = Nothing Then
      Return "NULL"
    End If

    Return dData.ToString("yyyy-MM-dd HH:mm:ss.fff")
  End Function

  ''' <summary>
  ''' Both provider conversions give Nothing when no session exists or the definition throws.
  ''' </summary>
  Public Function _Conv_DateTimeToObject(dData As DateTime) As Object
    Try
      Return Me.GetDbAssemblyHandler()?.GetDefinition()._Conv_DateTimeToObject(dData)
    Catch
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Formats only the date part; the time of day is ignored.
  ''' </summary>
  Public Function _Conv_DateToStr(dData As DateTime) As String
    Return dData.ToString("yyyy-MM-dd")
  End Function

  Public Function _Conv_IfToStr(Condition As String, [Then] As String, [Else] As String) As String
    Try
      Return Me.GetDbAssemblyHandler()?.GetDefinition()._Conv_IfToStr(Condition, [Then], [Else])
    Catch
      Return Nothing
    End Try
  End Function

#Region "Properties"
  ''' <summary>
  ''' Holds the last exception recorded by _Open, _DB_Create or _TBL_FieldList. The first two clear
  ''' it when they start.
  ''' </summary>
  Public ReadOnly Property _DB_Err() As System.Exception
    Get
      Return _Error._Exception
    End Get
  End Property

  Property _DB_Connection() As S_Connection
    Get
      Return Me.mvBConnection
    End Get
    Set(ByVal Value As S_Connection)
      Me.mvBConnection = Value
    End Set
  End Property

  ''' <summary>
  ''' Also reports True while an open is still in progress, because state 2 counts as open.
  ''' </summary>
  ReadOnly Property _DBIsOpen() As Boolean
    Get
      Dim state = Me.mbDatabaseIsOpen
      Return IsOpenState(state)
    End Get
  End Property

  Property _TBL_IsOpenRunning() As Boolean
    Get
      Return Me.mb_TBL_IsOpenRunning
    End Get
    Set(ByVal value As Boolean)
      Me.mb_TBL_IsOpenRunning = value
    End Set
  End Property

  ''' <summary>
  ''' Optional logger; leaving it Nothing disables all logging in this class.
  ''' </summary>
  Public Property Log() As Logging.ILogger

  ''' <summary>
  ''' Types must be registered here before _DB_Open is called for their connection type.
  ''' </summary>
  Public Shared ReadOnly Property AvailableProviders() As ConcurrentDictionary(Of EnumType, Type)
    Get
      Return mAvailableProviders
    End Get
  End Property

#End Region

#Region "Session"
  ''' <summary>
  ''' Owns one opened definition and maps the outer handles given to callers onto the definition's
  ''' inner handles. Inner handles are recycled through a free queue, while outer handles come from
  ''' the shared counter. Opening and closing tables adjust the owner's active-query counter, which
  ''' is reset on creation and on Close.
  ''' </summary>
  Private NotInheritable Class DatabaseSession
    Private ReadOnly mOwner As CDatabase
    Private ReadOnly mCreated As DateTime
    Private ReadOnly mDefinition As IDatabaseDefinition
    Private ReadOnly mTables As New ConcurrentDictionary(Of Integer, OpenTableInfo)
    Private ReadOnly mFreeHandles As New ConcurrentQueue(Of Integer)
    Private mLastHandle As Integer = -1

    Public Sub New(owner As CDatabase, definition As IDatabaseDefinition)
      mCreated = DateTime.UtcNow
      mOwner = owner
      mDefinition = definition
      ResetMonitor()
    End Sub

    Public Function GetCreated() As DateTime
      Return mCreated
    End Function

    Public Function GetDefinition() As IDatabaseDefinition
      Return mDefinition
    End Function

    ''' <summary>
    ''' A released inner handle is reused first; a new one is drawn from the session's own counter
    ''' only when the queue is empty.
    ''' </summary>
    Private Function AcquireInnerHandle() As Integer
      Dim handle As Integer
      If Not mFreeHandles.TryDequeue(handle) Then
        handle = Morpher.IncrementMod(mLastHandle, Integer.MaxValue)
      End If
      Return handle
    End Function

    ''' <summary>
    ''' The definition closes the table before the handle is queued, so a reused inner handle never
    ''' still points at an old result set.
    ''' </summary>
    Private Sub ReleaseInnerHandle(innerHandle As Integer)
      GetDefinition()._TBL_Close(innerHandle)
      mFreeHandles.Enqueue(innerHandle)
    End Sub

    ''' <summary>
    ''' Draws the next outer handle from the shared counter and counts one more active table on the
    ''' owner.
    ''' </summary>
    Private Function TryAllocateHandle(<Out> ByRef handle As Integer) As Boolean
      handle = Morpher.IncrementMod(CDatabase._lastActiveDefinitionInstance, Integer.MaxValue)
      mOwner.mQueryMonitor.AdjustActive(True)
      Return True
    End Function

    ''' <summary>
    ''' Disposes the definition and forgets every mapping, so outer handles issued earlier resolve
    ''' to nothing afterwards.
    ''' </summary>
    Public Sub Close()
      GetDefinition()._Dispose()
      mTables.Clear()
      ResetMonitor()
    End Sub

    Private Sub ResetMonitor()
      mOwner.mQueryMonitor.ResetActive()
    End Sub

    ''' <summary>
    ''' On failure, the inner handle goes straight back to the queue and -1 is returned. On success,
    ''' the outer-to-inner mapping is stored, and only then is the elapsed time recorded with the
    ''' monitor.
    ''' </summary>
    Public Function TryOpen(command As String, <Out> ByRef handle As Integer) As Boolean
      Dim innerHandle As Integer = AcquireInnerHandle()
      Dim watch As Stopwatch = Stopwatch.StartNew()
      Dim bRes As Boolean

      If Not GetDefinition()._TBL_Open(innerHandle, command) Then
        mFreeHandles.Enqueue(innerHandle)
        handle = mOwner.GetInvalidHandle()
        bRes = False
      ElseIf Not TryAllocateHandle(handle) Then
        ReleaseInnerHandle(innerHandle)
        bRes = False
      Else
        Dim info As New OpenTableInfo(command, innerHandle)
        mTables(handle) = info
        bRes = True
      End If

      If bRes Then
        watch.Stop()
        mOwner.mQueryMonitor.RecordElapsed(watch.Elapsed, SynchronizationContext.Current)
      End If

      Return bRes
    End Function

    ''' <summary>
    ''' The lookups below all translate an outer handle to its inner one. An unknown handle yields
    ''' False or Nothing instead of reaching the definition.
    ''' </summary>
    Public Function Refresh(handle As Integer) As Boolean
      Dim info As OpenTableInfo
      If Not mTables.TryGetValue(handle, info) Then
        Return False
      End If
      Return GetDefinition()._TBL_Refresh(info.GetInnerHandle())
    End Function

    ''' <summary>
    ''' TryRemove lets only one caller win for a handle, so a second close neither decrements the
    ''' active count again nor releases the inner handle twice.
    ''' </summary>
    Public Sub CloseTable(handle As Integer)
      Dim info As OpenTableInfo
      If Not mTables.TryRemove(handle, info) Then
        Return
      End If
      mOwner.mQueryMonitor.AdjustActive(False)
      ReleaseInnerHandle(info.GetInnerHandle())
    End Sub

    Public Function GetDataSet(handle As Integer) As DataSet
      Dim info As OpenTableInfo
      If Not mTables.TryGetValue(handle, info) Then
        Return Nothing
      End If
      Return GetDefinition()._TBL_DataSet(info.GetInnerHandle())
    End Function

    Public Function GetAdapter(handle As Integer) As DbDataAdapter
      Dim info As OpenTableInfo
      If Not mTables.TryGetValue(handle, info) Then
        Return Nothing
      End If
      Return GetDefinition()._TBL_Adapter(info.GetInnerHandle())
    End Function

    Public Function CommandBuilderOpen(handle As Integer, bAddID As Boolean) As DbCommandBuilder
      Dim info As OpenTableInfo
      If Not mTables.TryGetValue(handle, info) Then
        Return Nothing
      End If
      Return GetDefinition()._TBL_CommandBuilderOpen(info.GetInnerHandle(), bAddID)
    End Function
  End Class

  ''' <summary>
  ''' Immutable record of the command that opened a table and the inner handle it occupies, stamped
  ''' with its UTC creation time.
  ''' </summary>
  Private Structure OpenTableInfo
    Private ReadOnly mCreated As DateTime
    Private ReadOnly mIsValid As Boolean
    Private ReadOnly mCommand As String
    Private ReadOnly mInnerHandle As Integer

    Public Sub New(command As String, innerHandle As Integer)
      mCommand = command
      mIsValid = True
      mCreated = DateTime.UtcNow
      mInnerHandle = innerHandle
    End Sub

    Public Function GetCreated() As DateTime
      Return mCreated
    End Function

    Public Function IsValid() As Boolean
      Return mIsValid
    End Function

    Public Function GetCommand() As String
      Return mCommand
    End Function

    Public Function GetInnerHandle() As Integer
      Return mInnerHandle
    End Function
  End Structure
#End Region
End Class
End Namespace
