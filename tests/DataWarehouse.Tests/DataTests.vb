Imports System.Data.SQLite
Imports System.IO
Imports System.ServiceModel
Imports DataWarehouse.DataSyncService
Imports Mitavan.Lib
Imports Xunit

''' <summary>
''' Starts the stand-in data server (stubs/DataServer) on a free port over a data folder of two
''' enterprises with two catalogs each; enterprise 12 also has a data set (a 7z and a text file).
''' </summary>
Public Class DataServerFixture
    Implements IDisposable
    Public ReadOnly Repo As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "dwdata-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Url As String
    Private ReadOnly server As Process

    Public Sub New()
        While Not Directory.Exists(Path.Combine(Repo, "stubs"))
            Repo = Path.GetDirectoryName(Repo.TrimEnd("/"c))
        End While
        For Each c In {(12, 101, "Chairs"), (12, 102, "Tables"), (13, 201, "Lamps"), (13, 202, "Desks")}
            MakeCatalog(c.Item1, c.Item2, "1", c.Item3)
        Next
        File.WriteAllText(Path.Combine(Root, "12", "enterprise.json"), "{""ENT_CODE"":""ALP"",""ENT_NAME"":""Alpha"",""HasImages"":1,""VER"":""3""}")
        File.WriteAllText(Path.Combine(Root, "13", "enterprise.json"), "{""ENT_CODE"":""BET"",""ENT_NAME"":""Beta""}")
        File.WriteAllText(Path.Combine(Root, "software.json"), "{""version"":""2.0.0.0"",""deprecated"":{""1.0.0.0"":{""message"":""Please upgrade""}}}")
        Directory.CreateDirectory(Path.Combine(Root, "12", "Data"))
        File.Copy(Path.Combine(Repo, "tests", "DataWarehouse.Tests", "Data", "textures.7z"), Path.Combine(Root, "12", "Data", "textures.7z"))
        File.WriteAllText(Path.Combine(Root, "12", "Data", "readme.txt"), "first")
        server = Process.Start(New ProcessStartInfo("python3", $"""{Path.Combine(Repo, "stubs", "DataServer", "dataserver.py")}"" ""{Root}"" 0") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Url = server.StandardOutput.ReadLine().Replace("listening on ", "")
    End Sub

    ''' <summary>
    ''' A catalog database with the master schema's tables and one row in each.
    ''' </summary>
    Public Sub MakeCatalog(entid As Integer, catid As Integer, ver As String, name As String)
        Dim folder As String = Path.Combine(Root, entid.ToString, "Catalogs")
        Directory.CreateDirectory(folder)
        Using con As New SQLiteConnection($"Data Source={Path.Combine(folder, catid & ".db")}")
            con.Open()
            Dim sql As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MasterSchema.sql")) &
                "DELETE FROM CAT_INFO; DELETE FROM CAT_DESC; INSERT INTO CAT_INFO VALUES (@c, @e, @code, @v, '2020-01-01', '2030-12-31', @c, 0); INSERT INTO CAT_DESC VALUES (@c, 1, @n, 'desc');" &
                "INSERT OR IGNORE INTO CAT_LANG VALUES (@c, 1); INSERT OR IGNORE INTO PRICE_LIST VALUES (@c, 'EU', 'Euro', '2020-01-01', '2030-12-31', 'EUR');"
            Using cmd As New SQLiteCommand(sql, con)
                cmd.Parameters.AddWithValue("@c", catid)
                cmd.Parameters.AddWithValue("@e", entid)
                cmd.Parameters.AddWithValue("@code", "C" & catid)
                cmd.Parameters.AddWithValue("@v", ver)
                cmd.Parameters.AddWithValue("@n", name)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' A registered client that records the calls it gets.
''' </summary>
Public Class RecordingClient
    Implements IService1DuplexCallback, ICommunicationObject
    Public ReadOnly Calls As New List(Of String)
    Public Xml, Schema As String
    Private Sub Add(call_ As String)
        SyncLock Calls
            Calls.Add(call_)
        End SyncLock
    End Sub
    Public Function Has(prefix As String) As Integer
        SyncLock Calls
            Return Calls.Where(Function(c) c.StartsWith(prefix)).Count
        End SyncLock
    End Function
    Public Sub ImportProgress(entid As String, catid As String, progress As Integer, filename As String) Implements IService1DuplexCallback.ImportProgress
        Add($"ImportProgress {catid} {progress}")
    End Sub
    Public Sub TotalProgress(current As Integer, total As Integer, filename As String, entid As String, catid As String, status As String) Implements IService1DuplexCallback.TotalProgress
        Add($"TotalProgress {status} {catid} {current}/{total}")
    End Sub
    Public Sub ImportsComplete(total As Integer) Implements IService1DuplexCallback.ImportsComplete
        Add($"ImportsComplete {total}")
    End Sub
    Public Sub PushData(xml As String, schema As String) Implements IService1DuplexCallback.PushData
        Me.Xml = xml
        Me.Schema = schema
        Add("PushData")
    End Sub
    Public Sub isBusy(busy As Boolean) Implements IService1DuplexCallback.isBusy
        Add($"isBusy {busy}")
    End Sub
    Public Sub BusyMessage(message As String) Implements IService1DuplexCallback.BusyMessage
        Add("BusyMessage " & message)
    End Sub
    Public Sub DownloadProgress(entid As String, catid As String, progress As Integer, filename As String, speed As String) Implements IService1DuplexCallback.DownloadProgress
        Add($"DownloadProgress {catid} {progress}")
    End Sub
    Public ReadOnly Property State As CommunicationState = CommunicationState.Opened Implements ICommunicationObject.State
    Public Event Closed As EventHandler Implements ICommunicationObject.Closed
    Public Event Closing As EventHandler Implements ICommunicationObject.Closing
    Public Event Faulted As EventHandler Implements ICommunicationObject.Faulted
    Public Event Opened As EventHandler Implements ICommunicationObject.Opened
    Public Event Opening As EventHandler Implements ICommunicationObject.Opening
    Public Sub Abort() Implements ICommunicationObject.Abort
    End Sub
    Public Sub Close() Implements ICommunicationObject.Close
    End Sub
    Public Sub Close(timeout As TimeSpan) Implements ICommunicationObject.Close
    End Sub
    Public Sub Open() Implements ICommunicationObject.Open
    End Sub
    Public Sub Open(timeout As TimeSpan) Implements ICommunicationObject.Open
    End Sub
    Public Sub EndClose(result As IAsyncResult) Implements ICommunicationObject.EndClose
    End Sub
    Public Sub EndOpen(result As IAsyncResult) Implements ICommunicationObject.EndOpen
    End Sub
    Public Function BeginClose(callback As AsyncCallback, state As Object) As IAsyncResult Implements ICommunicationObject.BeginClose
        Return Nothing
    End Function
    Public Function BeginClose(timeout As TimeSpan, callback As AsyncCallback, state As Object) As IAsyncResult Implements ICommunicationObject.BeginClose
        Return Nothing
    End Function
    Public Function BeginOpen(callback As AsyncCallback, state As Object) As IAsyncResult Implements ICommunicationObject.BeginOpen
        Return Nothing
    End Function
    Public Function BeginOpen(timeout As TimeSpan, callback As AsyncCallback, state As Object) As IAsyncResult Implements ICommunicationObject.BeginOpen
        Return Nothing
    End Function
End Class

''' <summary>
''' The data jobs of the service (clsUpdater and what it joins, or the service itself hosted in the
''' test host for a duplex client) against the stand-in data server, behind the licence: the test
''' sets isAllowed itself.
''' </summary>
<Collection("DataWarehouse")>
Public Class DataTests
    Implements IClassFixture(Of DataServerFixture), IDisposable
    Private ReadOnly fx As DataServerFixture
    Private ReadOnly client As New RecordingClient
    Private ReadOnly updater As New clsUpdater
    Private svc As DataSyncService.DataSyncService
    Private host As ServiceHost

    Public Sub New(fixture As DataServerFixture)
        fx = fixture
        modVars.InitializeSettings()
        If Directory.Exists(data_path) Then Directory.Delete(data_path, True)
        modVars.CreateDefaultFolders()
        ' The service creates master.db from MasterSchema.sql beside its exe; here the test host is the entry assembly.
        Master(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MasterSchema.sql")))
        s3_server = fx.Url
        clsAWS.ApiServer = fx.Url
        installed_version = "2.0.0.0"
        ds = New clsDataSet
        myXML = New clsXML
        myJsonCache = New clsJsonCache
        myJsonCache.ClearCache()
        myAnalytics = New Mitavan.Lib.Analytics.DataWarehouse("test", True)
        isAllowed = True
        isOfflineMode = False
        isCancelled = False
        isDownloading = False
        Settings("EnableSpeedLimit") = False
        Settings("EnterpriseExceptions") = ""
        m_callbackList.Clear()
        m_callbackList.Add(New RegisteredClient With {.SystemName = "test", .CallBack = client})
        callback = client
    End Sub

    ' The service's user settings (its My.Settings).
    Private ReadOnly Settings As System.Configuration.ApplicationSettingsBase = GetType(clsUpdater).Assembly.GetType("DataWarehouse.My.MySettings").GetProperty("Default", Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic).GetValue(Nothing)

    Private Function Rows(catids As String(), Optional status As DataTable = Nothing) As DataTable
        status = If(status, ds.status)
        Dim dt As DataTable = status.Clone
        For Each catid In catids
            Dim r = status.Select($"CAT_ID={catid}")
            dt.ImportRow(r(0))
        Next
        Return dt
    End Function

    Private Function Master(sql As String) As String
        Using con As New SQLiteConnection($"Data Source={PMPointer.GetMasterDBPath()}")
            con.Open()
            Using cmd As New SQLiteCommand(sql, con)
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The service class without its start.
    ''' </summary>
    Private Shared Function NewService() As DataSyncService.DataSyncService
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(DataSyncService.DataSyncService)), DataSyncService.DataSyncService)
    End Function

    ''' <summary>
    ''' The service hosted on a free port, and a duplex client that registers and gets the data. Its
    ''' start (run by ServiceTests) is left out, as its sign-in would show a dialog in a process that
    ''' is not the service; the test makes the scheduler that the start makes.
    ''' </summary>
    Private Function StartService(rec As RecordingClient) As IDataSync
        svc = NewService()
        myScheduler = New clsScheduler
        m_callbackList.Clear()
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim address As String = $"net.tcp://127.0.0.1:{CType(free.LocalEndpoint, Net.IPEndPoint).Port}/DataSyncService"
        free.Stop()
        host = New ServiceHost(svc)
        host.AddServiceEndpoint(GetType(IDataSync), New NetTcpBinding(SecurityMode.None), address)
        host.Open()
        Dim c = ServiceTests.Connect(rec, address)
        c.Register("A")
        c.GetData()
        ServiceTests.WaitFor(Function() rec.Has("isBusy False") = 1)
        Return c
    End Function

    ' The service a test started. The tests also clear the ambient transaction Mono's WCF client
    ' leaves on the test thread (see ServiceTests) before they read master.db.
    Public Sub Dispose() Implements IDisposable.Dispose
        System.Transactions.Transaction.Current = Nothing
        host?.Abort()
        svc?.Dispose()
    End Sub

    <Fact>
    Public Sub LoadData_FillsRemoteAndLocalTablesAndPushesThem()
        updater.LoadData()
        Assert.Equal(2, ds.ent_remote.Rows.Count)
        Assert.Equal(4, ds.cat_remote.Rows.Count)
        Assert.Equal("3", ds.data_remote.Rows(0)("VER"))
        Assert.Equal(0, ds.cat_local.Rows.Count)
        Assert.Equal(4, ds.main_dt.Select("status='Not Installed'").Length)
        Assert.Equal("Alpha Data", ds.status.Select("CAT_ID=0 AND ENT_ID=12")(0)("CAT_NAME"))
        Assert.Equal(1, client.Has("PushData"))
    End Sub

    <Fact>
    Public Sub LocalTables_WhenMasterDbCannotBeCreated_LeaveNoDbWithoutTables()
        ' the test host, the entry assembly here, has no MasterSchema.sql beside it
        File.Delete(PMPointer.GetMasterDBPath())
        updater.GetLocalTables()
        Assert.False(File.Exists(PMPointer.GetMasterDBPath()))
    End Sub

    <Fact>
    Public Sub Download_TwoCatalogs_DownloadsExtractsAndImports()
        updater.LoadData()
        updater.PrepareDownloads(Rows({"101", "201"}))
        Assert.Equal("2", Master("SELECT COUNT(*) FROM CAT_INFO"))
        Assert.Equal("Lamps", Master("SELECT CAT_NAME FROM CAT_DESC WHERE CAT_ID=201"))
        Assert.Equal("2", Master("SELECT COUNT(*) FROM PRICE_LIST"))
        Assert.Equal("Alpha", Master("SELECT ENT_NAME FROM ENT_INFO WHERE ID=12"))
        Assert.Equal("Installed", ds.main_dt.Select("CAT_ID=101")(0)("status"))
        Assert.Equal("Not Installed", ds.main_dt.Select("CAT_ID=102")(0)("status"))
        Assert.False(File.Exists($"{data_path}/12/Catalogs/101.zip"))
        Assert.Equal(1, client.Has("TotalProgress Downloaded 201 2/2"))
        Assert.Equal(1, client.Has("ImportProgress 101 100"))
        Assert.Equal(1, client.Has("ImportsComplete 2"))
        Assert.True(client.Has("DownloadProgress") > 0)
        Assert.Contains("id=""201""", File.ReadAllText($"{data_path}/RecentlyUpdated.xml"))
        Assert.False(isDownloading)
    End Sub

    <Fact>
    Public Sub Download_OfTheStatusRowsAClientMarked_ImportsThem_PastAFailedLastFile()
        Dim rec As New RecordingClient
        Dim c = StartService(rec)
        ' the client reads the pushed status table and sends the rows it marks, last one the server lacks
        Dim pushed As New DataSet
        pushed.ReadXmlSchema(New StringReader(rec.Schema))
        pushed.ReadXml(New StringReader(rec.Xml))
        Dim marked As New DataSet
        marked.Tables.Add(Rows({"101", "202"}, pushed.Tables("status")))
        marked.Tables(0).Rows.Add(9999, 13)
        c.Download(marked.GetXml, marked.GetXmlSchema)
        ServiceTests.WaitFor(Function() rec.Has("ImportsComplete") = 1)
        System.Transactions.Transaction.Current = Nothing
        Assert.Equal(1, rec.Has("ImportsComplete 3"))
        Assert.Equal("101,202", Master("SELECT GROUP_CONCAT(CAT_ID) FROM CAT_INFO"))
        Assert.True(File.Exists($"{data_path}/13/Catalogs/9999.zip.err"))
        Assert.False(File.Exists($"{data_path}/13/Catalogs/202.zip"))
    End Sub

    <Fact>
    Public Sub Download_OfAnUpdateThatFails_KeepsTheInstalledCatalog()
        updater.LoadData()
        updater.PrepareDownloads(Rows({"101"}))
        fx.MakeCatalog(12, 101, "2", "Chairs")
        updater.LoadData()
        client.Calls.Clear()
        ' the server lists the update but no longer has its file
        File.Delete(Path.Combine(fx.Root, "12", "Catalogs", "101.db"))
        Try
            updater.PrepareDownloads(Rows({"101"}))
        Finally
            fx.MakeCatalog(12, 101, "1", "Chairs")
        End Try
        Assert.True(File.Exists($"{data_path}/12/Catalogs/101.db"))
        Assert.Equal("1", Master("SELECT VER FROM CAT_INFO WHERE CAT_ID=101"))
        Assert.Equal("Update Available", ds.main_dt.Select("CAT_ID=101")(0)("status"))
        Assert.Equal(1, client.Has("ImportsComplete 1"))
    End Sub

    <Fact>
    Public Sub DataSet_DownloadsOnlyChangedFilesAndExtracts7z()
        updater.LoadData()
        updater.PrepareDownloads(Rows({"0"}))
        Assert.Equal("oak", File.ReadAllText($"{data_path}/12/Data/Textures/wood.txt").Trim)
        Assert.False(File.Exists($"{data_path}/12/Data/textures.7z"))
        Assert.Equal("first", File.ReadAllText($"{data_path}/12/Data/readme.txt"))
        Assert.Equal("3", Master("SELECT VERSION FROM ENT_DATA WHERE ENT_ID=12"))
        Assert.Equal("Installed", ds.status.Select("CAT_ID=0 AND ENT_ID=12")(0)("status"))
        Assert.Equal(2, client.Has("TotalProgress Downloading"))

        ' Changed on the server: readme again; unchanged: the extracted 7z; gone: a local file the server dropped.
        File.WriteAllText(Path.Combine(fx.Root, "12", "Data", "readme.txt"), "second")
        File.WriteAllText(Path.Combine(fx.Root, "12", "Data", "old.txt"), "old")
        updater.PrepareDownloads(Rows({"0"}))
        File.Delete(Path.Combine(fx.Root, "12", "Data", "old.txt"))
        Assert.True(File.Exists($"{data_path}/12/Data/old.txt"))
        client.Calls.Clear()
        updater.PrepareDownloads(Rows({"0"}))
        Assert.Equal("second", File.ReadAllText($"{data_path}/12/Data/readme.txt"))
        Assert.False(File.Exists($"{data_path}/12/Data/old.txt"))
        Assert.Equal(0, client.Has("TotalProgress Downloading"))

        ' Files in place without their manifest: readme.txt, unchanged, is skipped; the 7z alone ends the set.
        File.Delete($"{data_path}/12/manifest.xml")
        updater.PrepareDownloads(Rows({"0"}))
        Assert.Equal(1, client.Has("TotalProgress Downloading"))
        Assert.True(File.Exists($"{data_path}/12/manifest.xml"))
        File.WriteAllText(Path.Combine(fx.Root, "12", "Data", "readme.txt"), "first")
    End Sub

    <Fact>
    Public Sub CancelDownload_StopsTheRunningDownload()
        fx.MakeCatalog(13, 299, "1", "Big")
        Using con As New SQLiteConnection($"Data Source={Path.Combine(fx.Root, "13", "Catalogs", "299.db")}")
            con.Open()
            Using cmd As New SQLiteCommand("CREATE TABLE PAD (B BLOB); INSERT INTO PAD VALUES (randomblob(3000000));", con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Try
            updater.LoadData()
            Settings("EnableSpeedLimit") = True
            Settings("SpeedLimit") = 200
            Dim job As Task = Task.Run(Sub() updater.PrepareDownloads(Rows({"299", "101"})))
            Threading.Thread.Sleep(1500)
            updater.Cancel()
            Assert.True(job.Wait(10000))
            Assert.True(File.Exists($"{data_path}/13/Catalogs/299.zip.err"))
            Assert.False(File.Exists($"{data_path}/13/Catalogs/299.zip"))
            Assert.False(File.Exists($"{data_path}/12/Catalogs/101.zip"))
            Assert.Equal("0", Master("SELECT COUNT(*) FROM CAT_INFO"))
            Assert.False(isCancelled Or isDownloading)
        Finally
            File.Delete(Path.Combine(fx.Root, "13", "Catalogs", "299.db"))
        End Try
    End Sub

    <Fact>
    Public Sub ImportNow_StopsAtACancel_AndCompletesWhenRunAgain()
        updater.LoadData()
        Dim import As New clsImport
        isCancelled = True
        import.ImportNow({New PMCatalog("12", "101"), New PMCatalog("12", "102")}, ds.ent_remote)
        Assert.Equal(0, client.Has("ImportProgress 102"))
        import.ImportNow({New PMCatalog("12", "102")}, ds.ent_remote)
        Assert.Equal(1, client.Has("ImportsComplete 1"))
    End Sub

    <Fact>
    Public Sub RemoveCatalogs_RemovesFilesAndRows_UnlessLocked()
        updater.LoadData()
        updater.PrepareDownloads(Rows({"101", "102"}))
        File.WriteAllText($"{data_path}/.lock", "")
        updater.RemoveCatalogData("101", False)
        Assert.Equal("2", Master("SELECT COUNT(*) FROM CAT_INFO"))
        updater.RemoveCatalogData("101", True)
        Assert.Equal("102", Master("SELECT GROUP_CONCAT(CAT_ID) FROM CAT_INFO"))
        Assert.Equal("0", Master("SELECT COUNT(*) FROM PRICE_LIST WHERE CAT_ID=101"))
        Assert.False(File.Exists($"{data_path}/12/Catalogs/101.db"))
        Assert.True(File.Exists($"{data_path}/12/Catalogs/102.db"))
        Assert.Equal("Not Installed", ds.main_dt.Select("CAT_ID=101")(0)("status"))
    End Sub

    <Fact>
    Public Sub ServerStopped_GoesOfflineAndReadsTheJsonCache()
        updater.LoadData()
        ' the service stops and starts again: the cache outlives it
        NewService().Dispose()
        myJsonCache = New clsJsonCache
        clsAWS.ApiServer = "http://127.0.0.1:9"
        Assert.False(modVars.CheckForServerSoftwareUpdate())
        modVars.SetOfflineMode()
        ds = New clsDataSet
        updater.LoadData()
        Assert.Equal(2, ds.ent_remote.Rows.Count)
        Assert.Equal(4, ds.main_dt.Rows.Count)
        myJsonCache.ClearCache()
        updater.LoadData()
        Assert.Equal(0, ds.ent_remote.Rows.Count)
    End Sub

    <Fact>
    Public Sub Deprecation_AnswersForTheInstalledVersion()
        Assert.True(modVars.CheckForServerSoftwareUpdate())
        Assert.Equal("2.0.0.0", modVars.new_version)
        Assert.Equal("", clsAWS.CheckDeprecation())
        Assert.False(clsAWS.CheckDeprecationInfo().IsDeprecated)
        installed_version = "1.0.0.0"
        Assert.Contains("Please upgrade", clsAWS.CheckDeprecation())
        Assert.True(clsAWS.CheckDeprecationInfo().IsDeprecated)
    End Sub

    <Fact>
    Public Sub ScheduledUpdate_AfterAClientLeft_DownloadsNewerVersions_ExceptExcludedEnterprises()
        updater.LoadData()
        updater.PrepareDownloads(Rows({"101", "201"}))
        fx.MakeCatalog(12, 101, "2", "Chairs")
        fx.MakeCatalog(13, 201, "2", "Lamps")
        Try
            Settings("EnterpriseExceptions") = "13"
            ' the client goes as a Mono client must (Abort)
            CType(StartService(New RecordingClient), ICommunicationObject).Abort()
            myScheduler.Start().Wait()
            clsScheduler.sched.TriggerJob(New Quartz.JobKey("Job1", "Group")).Wait()
            ServiceTests.WaitFor(Function() ds.main_dt.Select("CAT_ID=101")(0)("status").ToString <> "Update Available" And Not isDownloading)
            System.Transactions.Transaction.Current = Nothing
            Assert.Equal("2", Master("SELECT VER FROM CAT_INFO WHERE CAT_ID=101"))
            Assert.Equal("1", Master("SELECT VER FROM CAT_INFO WHERE CAT_ID=201"))
            Assert.Equal("Installed", ds.main_dt.Select("CAT_ID=101")(0)("status"))
            Assert.Equal("Update Available", ds.main_dt.Select("CAT_ID=201")(0)("status"))
            Assert.Equal(2, ds.main_dt.Select("status='Not Installed'").Length)
        Finally
            fx.MakeCatalog(12, 101, "1", "Chairs")
            fx.MakeCatalog(13, 201, "1", "Lamps")
        End Try
    End Sub
End Class
