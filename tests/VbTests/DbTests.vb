''' <summary>
''' CDatabase through WelsaLio.Db.Drivers.WelsaLioDatabase, as the program uses it: MariaDB (each
''' test in a schema it creates and drops) and a SQLite file in a temp folder. One collection, so
''' that no other test here writes the shared last error (_DB_Err) meanwhile.
''' </summary>
<Collection("WelsaLio.Db")>
Public Class DbTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own schema name from 12 hex characters of a new GUID, because
    ''' xUnit builds a new class instance for each test and so no two tests share tables.
    ''' </summary>
    Private ReadOnly mSchema As String = "zelos_dbtest_" & Guid.NewGuid().ToString("N").Substring(0, 12)
    ''' <summary>
    ''' The driver under test; Dispose disposes it before the schema is dropped.
    ''' </summary>
    Private ReadOnly mDb As New WelsaLio.Db.Drivers.WelsaLioDatabase()

    ''' <summary>
    ''' Creates the schema over an admin connection that names no database, so it works before the
    ''' schema exists; backticks quote the generated name.
    ''' </summary>
    Public Sub New()
        Using conn As New MySqlConnection(AdminConnectionString())
            conn.Open()
            Using cmd As New MySqlCommand("CREATE DATABASE `" & mSchema & "`", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Teardown runs in this order: dispose the driver, then drop the schema that the constructor
    ''' created.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mDb.Dispose()
        Using conn As New MySqlConnection(AdminConnectionString())
            conn.Open()
            Using cmd As New MySqlCommand("DROP DATABASE IF EXISTS `" & mSchema & "`", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads a required environment variable, so a missing or empty setting fails with its name
    ''' instead of connecting with blanks.
    ''' </summary>
    Private Shared Function Env(name As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrEmpty(value) Then Throw New InvalidOperationException(name & " is not set")
        Return value
    End Function

    ''' <summary>
    ''' Builds a connection string with no database in it, used to create, drop and inspect the
    ''' per-test schema.
    ''' </summary>
    Private Shared Function AdminConnectionString() As String
        Return New MySqlConnectionStringBuilder With {
            .Server = Env("ZELOS_TEST_DB_SERVER"), .UserID = Env("ZELOS_TEST_DB_USER"), .Password = Env("ZELOS_TEST_DB_PASSWORD")}.ConnectionString
    End Function

    ''' <summary>
    ''' The password is a parameter so that the wrong-password test can reuse these settings;
    ''' TimeOut is 5.
    ''' </summary>
    Private Shared Function MySqlConnectionSettings(password As String) As S_Connection
        Return New S_Connection With {
            .Type = EnumType.MySql, .Server = Env("ZELOS_TEST_DB_SERVER"), .User = Env("ZELOS_TEST_DB_USER"),
            .Password = password, .TimeOut = 5}
    End Function

    ''' <summary>
    ''' The schema is passed to _DB_Open rather than stored in the settings.
    ''' </summary>
    Private Function OpenSchema() As Boolean
        mDb._DB_Connection = MySqlConnectionSettings(Env("ZELOS_TEST_DB_PASSWORD"))
        Return mDb._DB_Open(mSchema)
    End Function

    ''' <summary>
    ''' For SQLite the file path goes in Server and _DB_Open gets an empty name; extendedProperties
    ''' stays Nothing unless a test passes one.
    ''' </summary>
    Private Function OpenSQLite(folder As String, Optional extendedProperties As String = Nothing) As Boolean
        mDb._DB_Connection = New S_Connection With {.Type = EnumType.SQLite, .Server = Path.Combine(folder, "test.db"), .ExtendedProperties = extendedProperties}
        Return mDb._DB_Open(String.Empty)
    End Function

    ''' <summary>
    ''' Reads one result set through a handle: a negative handle means the open failed, and _DB_Err
    ''' holds the reason; otherwise the "name" column of each row is collected and the handle is
    ''' closed.
    ''' </summary>
    Private Function ReadNames(sql As String) As List(Of String)
        Dim handle As Integer = mDb._TBL_Open(sql)
        Assert.True(handle >= 0, "_TBL_Open failed: " & mDb._DB_Err?.Message)
        Dim names As New List(Of String)
        For Each row As DataRow In mDb._TBL_DataRow(handle)
            names.Add(row("name").ToString())
        Next
        mDb._TBL_Close(handle)
        Return names
    End Function

    <Fact>
    Public Sub MySql_CreateInsertReadBack()
        Assert.True(OpenSchema(), "_DB_Open failed: " & mDb._DB_Err?.Message)
        ' On MySQL the CREATE TABLE result is asserted to be above zero.
        Assert.True(mDb._DB_ScriptExecute("CREATE TABLE t (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(20))") > 0)

        Dim lastId As Long
        Assert.Equal(1L, mDb._DB_CommandExecute("INSERT INTO t (name) VALUES ('alpha')"))
        ' Only this call asks for the new id; after two inserts the auto-increment column has
        ' reached 2.
        Assert.Equal(1L, mDb._DB_CommandExecute("INSERT INTO t (name) VALUES ('beta')", lastId))
        Assert.Equal(2L, lastId)

        ' ORDER BY id fixes the order, so the list compares as alpha, beta.
        Assert.Equal(New List(Of String) From {"alpha", "beta"}, ReadNames("SELECT name FROM t ORDER BY id"))

        mDb._DB_Close()
        Assert.False(mDb._DBIsOpen)
    End Sub

    <Fact>
    Public Sub MySql_RolledBackInsertIsGone()
        Assert.True(OpenSchema(), "_DB_Open failed: " & mDb._DB_Err?.Message)
        ' InnoDB is named because a rollback only undoes changes on a transactional engine.
        Assert.True(mDb._DB_ScriptExecute("CREATE TABLE t (id INT AUTO_INCREMENT PRIMARY KEY, name VARCHAR(20)) ENGINE=InnoDB") > 0)

        Assert.True(mDb._DB_Transaction(EnumTransaction.Begin))
        Assert.Equal(1L, mDb._DB_CommandExecute("INSERT INTO t (name) VALUES ('gone')"))
        ' Before the rollback the inserted row is visible to reads through the driver.
        Assert.Equal(New List(Of String) From {"gone"}, ReadNames("SELECT name FROM t"))
        Assert.True(mDb._DB_Transaction(EnumTransaction.RollBack))

        ' After the rollback the table reads back empty.
        Assert.Empty(ReadNames("SELECT name FROM t"))
    End Sub

    ' Each close hands its connection back to the pool, where the next open takes it again: the
    ' server holds one connection for the schema, not one for each open.
    <Fact>
    Public Sub MySql_CloseReleasesTheConnection()
        For i As Integer = 1 To 3
            Assert.True(OpenSchema(), "_DB_Open failed: " & mDb._DB_Err?.Message)
            mDb._DB_Close()
        Next
        Using conn As New MySqlConnection(AdminConnectionString())
            conn.Open()
            ' The admin connection has no default database, so it does not count itself, and the
            ' one row left is the connection that the three opens reused.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE DB = '" & mSchema & "'", conn)
                Assert.Equal(1L, Convert.ToInt64(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MySql_WrongPasswordFailsWithServerError()
        ' A random suffix makes sure the password cannot match.
        mDb._DB_Connection = MySqlConnectionSettings("wrong-" & Guid.NewGuid().ToString("N"))

        ' A rejected login makes _DB_Open return False instead of throwing, leaves the database
        ' closed and keeps the server's exception in _DB_Err.
        Assert.False(mDb._DB_Open(mSchema))
        Assert.False(mDb._DBIsOpen)
        Dim err = Assert.IsType(Of MySqlException)(mDb._DB_Err)
        Assert.Contains("Access denied", err.Message)
    End Sub

    <Fact>
    Public Sub SQLite_OpenCreateInsertReadBack()
        ' The folder is created fresh with the prefix and is deleted recursively in Finally, even
        ' when an assertion fails.
        Dim folder As String = Directory.CreateTempSubdirectory("zelos_dbtest_").FullName
        Try
            Assert.True(OpenSQLite(folder), "_DB_Open failed: " & mDb._DB_Err?.Message)

            mDb._DB_ScriptExecute("CREATE TABLE t (id INTEGER PRIMARY KEY, name TEXT)")
            Assert.Equal(1L, mDb._DB_CommandExecute("INSERT INTO t (name) VALUES ('alpha')"))
            ' INTEGER PRIMARY KEY is SQLite's rowid, so the ids are given as 1 and 2 and ORDER BY
            ' id returns alpha, beta.
            Assert.Equal(1L, mDb._DB_CommandExecute("INSERT INTO t (name) VALUES ('beta')"))

            Assert.Equal(New List(Of String) From {"alpha", "beta"}, ReadNames("SELECT name FROM t ORDER BY id"))
            Dim f = mDb._TBL_FieldList("t")
            ' Each field is reported as name, declared type text and mapped TypeCode: INTEGER maps
            ' to Int32, TEXT to String, in column order.
            Assert.Equal("id|INTEGER|Int32,name|TEXT|String", String.Join(",", f.Select(Function(x) x.Name & "|" & x.TypeStr & "|" & x.Type.ToString())))
            ' Closing comes before the Finally, because on Windows a file still open cannot be
            ' deleted with its folder.
            mDb._DB_Close()
            Assert.True(File.Exists(Path.Combine(folder, "test.db")))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SQLite_ExtendedPropertiesReachTheConnection()
        Dim folder As String = Directory.CreateTempSubdirectory("zelos_dbtest_").FullName
        Try
            ' "Foreign Keys=True" is a SQLite connection-string keyword that switches foreign-key
            ' enforcement on.
            Assert.True(OpenSQLite(folder, "Foreign Keys=True"), "_DB_Open failed: " & mDb._DB_Err?.Message)

            Dim handle As Integer = mDb._TBL_Open("PRAGMA foreign_keys")
            Assert.Equal(1L, Convert.ToInt64(mDb._TBL_DataRow(handle)(0)(0)))
            mDb._DB_Close()
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ' The columns are matched by name, whatever their order and spacing in the CREATE statement,
    ' and more than one is dropped at once.
    <Fact>
    Public Sub SQLite_FieldAddModifyAndRemoveMatchColumnsByName()
        Dim folder As String = Directory.CreateTempSubdirectory("zelos_dbtest_").FullName
        Try
            Assert.True(OpenSQLite(folder), "_DB_Open failed: " & mDb._DB_Err?.Message)
            ' The quoted identifiers check that columns are still found by name.
            mDb._DB_ScriptExecute("CREATE TABLE ""t"" (""a"" INTEGER, ""b"" INTEGER, ""c"" INTEGER)")

            ' A DDL statement changes no rows, so the results are not asserted.
            mDb._DB_FieldAddModify("t", New List(Of S_DBField) From {
                New S_DBField With {.Name = "d", .Type = TypeCode.Int32, .TypeStr = "INTEGER"},
                New S_DBField With {.Name = "a", .Type = TypeCode.Int32, .TypeStr = "INTEGER"}})
            ' Starting from a, b, c: adding d and the existing a gives a, b, c, d with no
            ' duplicate, and removing b and c together leaves a, d.
            mDb._DB_FieldRemove("t", New List(Of String) From {"b", "c"})

            Assert.Equal("a,d", String.Join(",", mDb._TBL_FieldList("t").Select(Function(x) x.Name)))
            mDb._DB_Close()
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub OpenThatThrowsLeavesTheDatabaseClosed()
        ' System.Data.OleDb, behind the Text engine, throws on this platform while opening.
        mDb._DB_Connection = New S_Connection With {.Type = EnumType.Text}

        ' A throwing open comes back as False, not as an exception.
        Assert.False(mDb._DB_Open(Path.GetTempPath()))
        Assert.False(mDb._DBIsOpen)
    End Sub
End Class

''' <summary>
''' The same collection keeps this class from running alongside the others that write _DB_Err.
''' </summary>
<Collection("WelsaLio.Db")>
Public Class DbSqlServerTests
    <Fact>
    Public Sub SqlServer_OpensThroughCDriverSql()
        Using db As New WelsaLio.Db.Drivers.WelsaLioDatabase()
            ' No SQL Server runs here: the open reaches CDriverSql and fails on the connection.
            db._DB_Connection = New S_Connection With {.Type = EnumType.Sql, .Server = "127.0.0.1,1", .User = "sa", .Password = "x", .TimeOut = 1}
            Assert.False(db._DB_Open("master"))
            ' The exception's type shows that the System.Data.SqlClient provider made the attempt.
            Assert.IsType(Of System.Data.SqlClient.SqlException)(db._DB_Err)
        End Using
    End Sub
End Class
