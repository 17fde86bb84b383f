Imports System.Configuration
Imports System.Reflection
Imports System.ServiceModel
Imports Microsoft.Win32
Imports Mitavan.Lib
Imports SpecificationDatabase

Namespace DataSyncService
''' <summary>
''' State shared by the service, its jobs and the registered clients.
''' </summary>
Public Module modVars

    Public ds As clsDataSet
    Public myNetStatus As clsNetwork
    Public myHttp As clsHttpClient
    Public myXML As clsXML
    Public myJsonCache As clsJsonCache
    Public myScheduler As clsScheduler
    Public myUpdater As clsUpdater
    Public myAnalytics As Mitavan.Lib.Analytics.DataWarehouse

    ''' <summary>
    ''' The channel of the last registered client, which receives the download and import progress.
    ''' </summary>
    Public callback As IService1DuplexCallback
    Public client As RegisteredClient
    Public m_callbackList As New List(Of RegisteredClient)

    Public login As Mitavan.Lib.Credentials.Legacy.Login
    Public isAllowed As Boolean = False
    Public isDownloading As Boolean = False
    Public isCancelled As Boolean = False
    Public isOfflineMode As Boolean = False

    Public data_path As String
    Public s3_server As String
    Public import_server As String
    Public installed_version As String
    Public new_version As String

    Private eventLogLock As New Object

    ''' <summary>
    ''' Writes to the event log of the service. On Mono the entries go where MONO_EVENTLOG_TYPE points.
    ''' </summary>
    Public Sub WriteToEventLog(ByVal entry As String, Optional ByVal eventType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal logName As String = "CI Library Warehouse", Optional ByVal appName As String = "LanleVel Service", Optional ByVal toConsole As Boolean = False)
        SyncLock eventLogLock
            Try
                If Not EventLog.SourceExists(appName) Then EventLog.CreateEventSource(appName, logName)
                Using myLog As New EventLog(logName)
                    myLog.Source = appName
                    myLog.WriteEntry(entry, eventType)
                End Using
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        End SyncLock
        If toConsole Then Console.WriteLine(entry)
    End Sub

    Public Sub WriteToBusy(ByVal message As String)
        WriteToEventLog(message)
        If m_callbackList.Count > 0 Then BroadcastToAllClients(Sub(cb) cb.BusyMessage(message))
    End Sub

    ''' <summary>
    ''' Calls every registered client; a client that can no longer be reached is dropped.
    ''' </summary>
    Public Sub BroadcastToAllClients(ByVal action As Action(Of IService1DuplexCallback))
        For Each c As RegisteredClient In m_callbackList.ToArray
            Try
                action(c.CallBack)
            Catch ex As Exception
                m_callbackList.Remove(c)
                WriteToEventLog($"Removed unreachable client {c.SystemName} ({c.IPAddress}): {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        Next
    End Sub

    Public Function isFaulted() As Boolean
        ' On Mono the channel of a client that has gone stays Opened: one dropped from the list counts as faulted.
        Return callback Is Nothing OrElse CType(callback, ICommunicationObject).State <> CommunicationState.Opened OrElse Not m_callbackList.Exists(Function(c) c.CallBack Is callback)
    End Function

    Public Sub CancelFinished()
        isCancelled = False
        WriteToEventLog("Cancel Finished", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
        ImNotDownloading()
    End Sub

    Public Sub ImDownloading()
        isDownloading = True
        BroadcastToAllClients(Sub(cb) cb.isBusy(True))
    End Sub

    Public Sub ImNotDownloading()
        isDownloading = False
        BroadcastToAllClients(Sub(cb) cb.isBusy(False))
    End Sub

    ''' <summary>
    ''' The remote tables in memory are stale once the last load is older than the cache expiration.
    ''' </summary>
    Public Function isCacheExpired() As Boolean
        Return Date.Now.Subtract(My.Settings.LastUpdateCheck).TotalHours >= clsConfigurationHelper.GetInteger("JsonCacheExpirationHours", 24)
    End Function

    ''' <summary>
    ''' Asks the data API for the latest build. False when the server can't be reached.
    ''' </summary>
    Public Function CheckForServerSoftwareUpdate() As Boolean
        Try
            new_version = clsAWS.GetSoftwareVersion()
            If new_version Is Nothing Then Return False
            If new_version <> "" AndAlso New Version(new_version) > New Version(installed_version) Then
                WriteToEventLog($"Software update available: {new_version} (installed {installed_version})", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
            End If
            Return True
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            Return False
        End Try
    End Function

    Public Sub SetOfflineMode()
        isOfflineMode = True
        WriteToEventLog("Offline Mode", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
    End Sub

    Public Sub SetOnlineMode()
        isOfflineMode = False
        WriteToEventLog("Online Mode", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
    End Sub

    ''' <summary>
    ''' Signs in through the licence service. An empty data uses the stored credentials, else it is
    ''' "username|password".
    ''' </summary>
    Public Async Function _Login(ByVal data As String) As Task(Of Boolean)
        Try
            CleanupLoginEventHandlers()
            login = New Mitavan.Lib.Credentials.Legacy.Login
            AddHandler login.LoginCompleted, AddressOf Login_Completed
            AddHandler login.LoginErrored, AddressOf Login_Errored
            Dim credentials() As String = If(data, "").Split("|"c)
            Return Await login.VerifyUserNamePassword(LicenseGUID.DataWarehouse, credentials(0), If(credentials.Length > 1, credentials(1), ""))
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            Return False
        End Try
    End Function

    Public Sub _Logout()
        isAllowed = False
        If login IsNot Nothing Then login.ServerSessionSignOut()
        WriteToEventLog("Logged Out", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
    End Sub

    Private Sub Login_Completed(sender As Object, e As Mitavan.Lib.Credentials.Legacy.LoginCompleteEventArgs)
        WriteToEventLog($"Login Completed: {e.isAuth} {e.Message}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
    End Sub

    Private Sub Login_Errored(sender As Object, e As Mitavan.Lib.Credentials.Legacy.LoginCompleteEventArgs)
        WriteToEventLog($"Login Error: {e.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
    End Sub

    Public Sub CleanupLoginEventHandlers()
        If login Is Nothing Then Return
        RemoveHandler login.LoginCompleted, AddressOf Login_Completed
        RemoveHandler login.LoginErrored, AddressOf Login_Errored
    End Sub

    ''' <summary>
    ''' Records where the user settings of the service are kept, for the programs beside it.
    ''' </summary>
    Public Sub SetRegistryConfigFile()
        Try
            Dim config_file As String = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal).FilePath
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\LanleVel\CI Library Warehouse", "ConfigFile", config_file)
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
        End Try
    End Sub

    Public Sub UpgradeSettings()
        If Not My.Settings.isUpgraded Then
            My.Settings.Upgrade()
            ' Mono saves the settings that were never assigned as empty values: assigning each its own value keeps its default.
            For Each setting As SettingsProperty In My.Settings.Properties
                My.Settings(setting.Name) = My.Settings(setting.Name)
            Next
            My.Settings.isUpgraded = True
            My.Settings.Save()
        End If
    End Sub

    Public Sub InitializeSettings()
        data_path = PMPointer.GetDataPath()
        import_server = PMPointer.GetMasterDBPath()
        s3_server = clsConfigurationHelper.GetString("DataServer", "https://data.warehouse.example")
        installed_version = Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Sub

    Public Sub CreateDefaultFolders()
        clsFiles.CreateDataFolder()
        Mitavan.Lib.IO.Folders.Create(data_path)
    End Sub

End Module
End Namespace
