Imports System.IO
Imports System.Net.Sockets
Imports System.ServiceModel
Imports DataWarehouse.DataSyncService
Imports Xunit

''' <summary>
''' The service as it runs: DataWarehouse.exe under mono-service, with a public folder, home and
''' event log of its own, reached by a WCF duplex client on the endpoint of its App.config.
''' </summary>
<Collection("DataWarehouse")>
Public Class ServiceTests
    Implements IDisposable
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "dwsvc-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DataWarehouse.exe")
    Private ReadOnly DataPath As String = Path.Combine(Dir, "pub", "LanleVel", "Data")

    Private Function Start(Optional arg As String = "") As Process
        Directory.CreateDirectory(Dir)
        Dim psi As New ProcessStartInfo("mono", $"/usr/lib/mono/4.5/mono-service.exe ""-l:{Dir}/svc.lock"" ""-d:{Dir}"" ""{Exe}"" {arg}") With {.UseShellExecute = False}
        psi.EnvironmentVariables("PUBLIC") = Path.Combine(Dir, "pub")
        psi.EnvironmentVariables("HOME") = Path.Combine(Dir, "home")
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Dir, "evt")
        ' a service has no desktop
        psi.EnvironmentVariables.Remove("DISPLAY")
        Dim p As Process = Process.Start(psi)
        started.Add(p)
        For i = 1 To 120
            If p.WaitForExit(500) Then Return p
            Try
                Using t As New TcpClient("127.0.0.1", 53697)
                    Return p
                End Using
            Catch ex As SocketException
            End Try
        Next
        Return p
    End Function

    Private ReadOnly started As New List(Of Process)

    ' Mono keeps the user settings beside the exe: each test starts from a fresh profile.
    Public Sub New()
        For Each profile In Directory.GetDirectories(AppDomain.CurrentDomain.BaseDirectory, "DataWarehouse.exe_Url_*")
            Directory.Delete(profile, True)
        Next
    End Sub

    ' a service a failed test left running
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Mono's WCF client leaves an ambient transaction on the test thread; SQLite connections
        ' opened later on it would enlist in it and never commit.
        System.Transactions.Transaction.Current = Nothing
        For Each p In started.Where(Function(s) Not s.HasExited)
            Process.Start("kill", p.Id.ToString).WaitForExit()
            p.WaitForExit(30000)
        Next
    End Sub

    Private Sub [Stop](p As Process)
        Process.Start("kill", p.Id.ToString).WaitForExit()
        Assert.True(p.WaitForExit(30000))
        Assert.Equal(0, p.ExitCode)
        Assert.False(File.Exists(Path.Combine(Dir, "svc.lock")))
    End Sub

    Private Function EventLog() As String
        Return String.Join(vbLf, Directory.GetFiles(Path.Combine(Dir, "evt"), "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' The stand-in data server on the address of the service's App.config.
    ''' </summary>
    Private Function DataServer() As Process
        Dim repo As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(repo, "stubs"))
            repo = Path.GetDirectoryName(repo.TrimEnd("/"c))
        End While
        Directory.CreateDirectory(Path.Combine(Dir, "server"))
        File.WriteAllText(Path.Combine(Dir, "server", "software.json"), "{""version"":""1.0.0.0""}")
        Dim p = Process.Start(New ProcessStartInfo("python3", $"""{repo}/stubs/DataServer/dataserver.py"" ""{Dir}/server"" 53698") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        p.StandardOutput.ReadLine()
        Return p
    End Function

    Friend Shared Function Connect(rec As RecordingClient, Optional address As String = "net.tcp://127.0.0.1:53697/DataSyncService") As IDataSync
        Dim binding As New NetTcpBinding(SecurityMode.None) With {.MaxReceivedMessageSize = Integer.MaxValue}
        binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
        Return New DuplexChannelFactory(Of IDataSync)(New InstanceContext(rec), binding, New EndpointAddress(address)).CreateChannel()
    End Function

    ''' <summary>
    ''' One statement on the service's master.db, in a process of its own: System.Data.SQLite keeps
    ''' its write lock in the testhost under Mono.
    ''' </summary>
    Private Function Master(sql As String) As String
        Dim py As String = "import sqlite3,sys; c=sqlite3.connect(sys.argv[1]); r=c.execute(sys.argv[2]).fetchone(); c.commit(); print(r[0] if r else '')"
        Dim p = Process.Start(New ProcessStartInfo("python3", $"-c ""{py}"" ""{DataPath}/master.db"" ""{sql}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Return p.StandardOutput.ReadToEnd().Trim()
    End Function

    Friend Shared Sub WaitFor(check As Func(Of Boolean))
        For i = 1 To 100
            If check() Then Return
            Threading.Thread.Sleep(100)
        Next
    End Sub

    <Fact>
    Public Sub Start_SchedulesTheJobs_AnswersClients_AndStops()
        Dim server = DataServer()
        Try
            Dim svc = Start()
            Dim a As New RecordingClient, b As New RecordingClient
            Dim ca = Connect(a), cb = Connect(b)
            ' the licence service refuses here, so the service is not signed in
            Assert.Equal("LOGIN_REQUIRED", ca.Register("A"))
            Assert.False(ca.SignIn("user|password"))
            Assert.Equal("LOGIN_REQUIRED", cb.Register("B"))
            ' a client that went away is dropped at the next broadcast
            CType(cb, ICommunicationObject).Abort()
            ca.MakeBusy()
            WaitFor(Function() a.Has("isBusy True") = 1)
            Assert.Equal(1, a.Has("isBusy True"))
            ca.Logout()
            ca.Disconnect("A")
            CType(ca, ICommunicationObject).Abort()
            [Stop](svc)
            Dim log = EventLog()
            Assert.Contains("Online Mode", log)
            ' daily at the default schedule, 19:00
            Assert.Matches("Added Scheduled Job for CatalogUpdate: .*(19|7):00:00", log)
            Assert.Contains("Added Scheduled Job for SoftwareUpdate", log)
            Assert.Contains("Removed unreachable client B", log)
            Assert.Contains("Disconnect: A", log)
            Assert.Contains("Service stopped", log)
        Finally
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub DefaultAndSavedSettings_OutliveARestart_AndRescheduleTheCatalogUpdate()
        Dim svc = Start()
        Dim client = Connect(New RecordingClient)
        Dim defaults = client.GetSettings()
        CType(client, ICommunicationObject).Abort()
        [Stop](svc)

        svc = Start()
        client = Connect(New RecordingClient)
        Dim original = client.GetSettings()
        Assert.Equal("2019-08-01 19:00:00", original("Schedule"))
        Assert.Equal(defaults, original)
        Dim settings As New Dictionary(Of String, String)(original)
        settings("Schedule") = "2021-03-04 06:45:00"
        settings("SpeedLimit") = "321"
        client.SaveSettings(settings)
        CType(client, ICommunicationObject).Abort()
        [Stop](svc)
        Assert.Matches("Added Scheduled Job for CatalogUpdate: .*6:45:00", EventLog())

        svc = Start()
        client = Connect(New RecordingClient)
        settings = client.GetSettings()
        CType(client, ICommunicationObject).Abort()
        [Stop](svc)
        Assert.Equal("2021-03-04 06:45:00", settings("Schedule"))
        Assert.Equal("321", settings("SpeedLimit"))
    End Sub

    <Fact>
    Public Sub SetCatalogStatus_MarksTheGivenCatalogsInMasterDb()
        Dim svc = Start()
        Dim client = Connect(New RecordingClient)
        ' the first call creates master.db from MasterSchema.sql
        client.SetCatalogStatus("7", 4)
        Master("INSERT INTO CAT_INFO (CAT_ID, ENT_ID, DISABLE) VALUES (7, 1, 0), (8, 1, 0), (9, 1, 0)")
        client.SetCatalogStatus("7;8", 4)
        client.SetCatalogStatus("9", 2)
        Assert.Equal("4,4,2", Master("SELECT GROUP_CONCAT(DISABLE) FROM (SELECT DISABLE FROM CAT_INFO ORDER BY CAT_ID)"))
        CType(client, ICommunicationObject).Abort()
        [Stop](svc)
    End Sub

    <Fact>
    Public Sub RemoveDataArgument_DeletesTheDataFolderAndExits()
        Dim server = DataServer()
        Try
            Directory.CreateDirectory(DataPath)
            File.WriteAllText(Path.Combine(DataPath, "marker.txt"), "")
            Dim svc = Start("-rd")
            Assert.True(svc.WaitForExit(60000))
            Assert.Equal(1, svc.ExitCode)
            Assert.False(Directory.Exists(DataPath))
        Finally
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub OfflineStart_SignsIn_StartsTheScheduler_AndRemovesTheDataFolder()
        ' no data server: the service starts offline
        Directory.CreateDirectory(DataPath)
        Dim svc = Start("-rd")
        Assert.True(svc.WaitForExit(60000))
        Assert.False(Directory.Exists(DataPath))
        Dim log = EventLog()
        Assert.Contains("Offline Mode", log)
        Assert.Contains("Checking Login", log)
        Assert.Contains("Added Scheduled Job for CatalogUpdate", log)
    End Sub
End Class
