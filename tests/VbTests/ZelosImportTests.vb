''' <summary>
''' CZelos._Import in Cyraren mode, called as the program would call it, against the Cyraren stand-in
''' (stubs/CyrarenServer, started here on a folder written here), reached through CyrarenUrl and the
''' hosts line `127.0.0.1 cloud.example`; the schema holds the one Area row the import reads before
''' the download. In the collection of the tests that share CDatabase's statics.
''' </summary>
<Collection("WelsaLio.Db")>
Public Class ZelosImportTests
    Implements IDisposable

    ''' <summary>
    ''' The same GUID is written into the zeArea row and into the list header's
    ''' area_unique_identifier, which ties the two together.
    ''' </summary>
    Private Const AreaGuid As String = "6f1c2a34-5b6d-4e7f-8091-a2b3c4d5e6f7"
    Private ReadOnly mSchema As String = "zelos_importtest_" & Guid.NewGuid().ToString("N").Substring(0, 12)
    ''' <summary>
    ''' mFolder receives the imported media; mServed is the root the server process serves files
    ''' from.
    ''' </summary>
    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "zelosimport-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly mServed As String = Path.Combine(Path.GetTempPath(), "zelosserved-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Lines come in on the process's output callback thread and are read by the test, so each
    ''' access is under SyncLock.
    ''' </summary>
    Private ReadOnly mRequests As New List(Of String)
    Private ReadOnly mServer As Process
    Private ReadOnly zelos As New CZelos()

    Public Sub New()
        Directory.CreateDirectory(mFolder)
        AdminExecute("CREATE DATABASE `" & mSchema & "`")
        ' The zeArea name matches the connection's Prefix "ze", and row ID 1 matches the import's
        ' IDArea "1".
        AdminExecute("CREATE TABLE `" & mSchema & "`.zeArea (ID INT NOT NULL PRIMARY KEY, Name VARCHAR(50) NOT NULL, CyrarenAreaId CHAR(36) NULL)")
        AdminExecute("INSERT INTO `" & mSchema & "`.zeArea VALUES (1, 'North', '" & AreaGuid & "')")

        ' The area's list and the one media file its download_url points at.
        Directory.CreateDirectory(Path.Combine(mServed, "api"))
        Directory.CreateDirectory(Path.Combine(mServed, "media"))
        ' The list holds one time entry, whose download_url points back at the served media
        ' folder.
        File.WriteAllText(Path.Combine(mServed, "api", "list.xml"),
            "<?xml version=""1.0"" encoding=""utf-8""?><list><header><area_unique_identifier>" & AreaGuid &
            "</area_unique_identifier><area_id>1</area_id><area_name>North</area_name></header><payload>" &
            "<time><time_id>101</time_id><date_event>20250304</date_event><time_ms>36000000</time_ms>" &
            "<material_id>7</material_id><material_filename>spot1.mp3</material_filename><material_title>First spot</material_title>" &
            "<material_duration>30000</material_duration><download_url>http://cloud.example:45998/media/spot1.mp3</download_url>" &
            "<category_id>3</category_id><category_name>Cars</category_name><category_extcode>C1</category_extcode>" &
            "<order_id>55</order_id><sell_length>30000</sell_length><customer_name>Acme</customer_name>" &
            "<transaction_id>900</transaction_id><price>12.5</price></time></payload></list>")
        ' New Byte(99) is 100 bytes, indices 0 to 99; the test only checks that the file arrives.
        File.WriteAllBytes(Path.Combine(mServed, "media", "spot1.mp3"), New Byte(99) {})

        ' The stand-in writes one line when it listens, then one a request.
        Dim listening As New TaskCompletionSource()
        ' The server is run through dotnet with the served folder as its argument; standard output
        ' is redirected so its lines can be read.
        mServer = New Process With {.StartInfo = New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}}
        mServer.StartInfo.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "CyrarenServer.dll"))
        mServer.StartInfo.ArgumentList.Add(mServed)
        AddHandler mServer.OutputDataReceived,
            Sub(sender, e)
                ' Nothing arrives once the output stream ends.
                If e.Data Is Nothing Then Return
                SyncLock mRequests
                    mRequests.Add(e.Data)
                End SyncLock
                ' TrySetResult is used because every later line calls it again, after the task has
                ' already completed.
                listening.TrySetResult()
            End Sub
        mServer.Start()
        mServer.BeginOutputReadLine()
        ' The constructor waits up to 30 seconds for the first line.
        Assert.True(listening.Task.Wait(TimeSpan.FromSeconds(30)), "the Cyraren stand-in did not start")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        zelos._CloseDB()
        mServer.Kill()
        ' The server process has exited before the folder it serves is deleted.
        mServer.WaitForExit()
        Directory.Delete(mServed, True)
        AdminExecute("DROP DATABASE IF EXISTS `" & mSchema & "`")
        Directory.Delete(mFolder, True)
    End Sub

    Private Shared Function Env(name As String) As String
        Dim value As String = Environment.GetEnvironmentVariable(name)
        If String.IsNullOrEmpty(value) Then Throw New InvalidOperationException(name & " is not set")
        Return value
    End Function

    ''' <summary>
    ''' The admin connection has no default database, so callers qualify table names with the
    ''' schema.
    ''' </summary>
    Private Shared Sub AdminExecute(sql As String)
        Using conn As New MySqlConnection(New MySqlConnectionStringBuilder With {
            .Server = Env("ZELOS_TEST_DB_SERVER"), .UserID = Env("ZELOS_TEST_DB_USER"), .Password = Env("ZELOS_TEST_DB_PASSWORD")}.ConnectionString)
            conn.Open()
            Using cmd As New MySqlCommand(sql, conn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CyrarenImport_RequestsTheAreaListFromTheCyrarenServer()
        ' Here the schema goes in the settings, and Prefix "ze" matches the zeArea table.
        zelos._Connection = New modStructure.S_Connection With {
            .Type = WelsaLio.Db.EnumType.MySql, .Server = Env("ZELOS_TEST_DB_SERVER"), .Schema = mSchema, .Prefix = "ze",
            .User = Env("ZELOS_TEST_DB_USER"), .Pwd = Env("ZELOS_TEST_DB_PASSWORD"), .TimeOut = 5}
        ' Table names are set up after _Connection is assigned and before _OpenDB.
        zelos._Table_InitName()
        Assert.True(zelos._OpenDB(), "_OpenDB failed: " & zelos._DB._DB_Err?.Message)

        ' FutureDaysToExport is 0, and the media is downloaded into mFolder.
        Dim import As New modStructure.S_Import With {
            .Mode = modEnum.EnumImportMode.Cyraren, .IDArea = "1", .IDProduct = 1, .bIsFolder = True,
            .CyrarenImport = New modStructure.S_CyrarenImport With {.ApiKey = "the-key", .FutureDaysToExport = 0},
            .Material = New modStructure.S_ImportMaterial With {.Folder = mFolder}}
        Dim dates As New List(Of Date)
        Dim log As New List(Of String)
        ' The import log, joined with " | ", becomes the failure message.
        Assert.True(zelos._Import(import, dates, log), String.Join(" | ", log))

        Threading.SpinWait.SpinUntil(Function() mRequests.Count > 1, TimeSpan.FromSeconds(5))
        SyncLock mRequests
            ' The request line records the method, path, the bearer key taken from ApiKey, and
            ' status 200.
            Assert.Equal("GET /api/ Bearer the-key 200", mRequests(1))
        End SyncLock
        ' The list's media was queued during parsing and awaited before _Import returned.
        Assert.True(File.Exists(Path.Combine(mFolder, "spot1.mp3")))
    End Sub

End Class
