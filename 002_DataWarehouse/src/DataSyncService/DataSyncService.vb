Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceProcess
Imports System.Threading
Imports Mitavan.Lib
Imports Newtonsoft.Json
Imports Quartz
Imports System.Data.SQLite

Namespace DataSyncService
    ''' <summary>
    ''' Runs a duplex WCF service as one shared instance that many client calls may enter at the
    ''' same time, so all working state lives in the modVars module rather than in this object. The
    ''' constructor prepares settings, creates the shared components, picks online or offline mode
    ''' from the update check, logs in with stored credentials and starts the scheduler. Clients
    ''' call Register with a system name, and their callback channels go into
    ''' modVars.m_callbackList. Channel events and Disconnect remove them. CachedRefresh and GetData
    ''' only run after a successful login and while no download is active, and they push the dataset
    ''' to every client as XML plus schema.
    ''' </summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple, IncludeExceptionDetailInFaults:=True)>
    Public Class DataSyncService
        Implements IDataSync, IDisposable

        ''' <summary>
        ''' Inititializes Service Class
        ''' </summary>
        ''' <param name="arg">
        ''' Service Argument
        ''' </param>
        ''' <remarks></remarks>
        Public Sub New(arg As String)
            ' Holds the text from clsAWS.CheckDeprecation; a null or empty value means there is
            ' nothing to report, and startup continues either way.
            Dim deprecation_response As String

            ' Every step below runs synchronously inside the constructor, so the service isn't
            ' ready until the network checks and the login attempt have returned.
            WriteToEventLog("Initializing DataSyncService", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

            'initialize settings
            WriteToEventLog("Initializing Settings", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            ' The settings calls run before any component is created or any network call is made,
            ' so everything that follows sees the loaded values and existing folders.
            modVars.SetRegistryConfigFile()
            modVars.UpgradeSettings()
            modVars.InitializeSettings()
            modVars.CreateDefaultFolders()

            WriteToEventLog("Initializing Components", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            ' The shared dataset is replaced on every construction; CachedRefresh later reads its
            ' ent_remote table, and RemoveAllData reads its ent_local table.
            modVars.ds = New clsDataSet

            'initialize variables
            Me.InitializeComponent(modVars.myNetStatus)
            ' Each InitializeComponent call receives the modVars field ByRef, so a missing
            ' component is created in place and an existing one is kept; Dispose later sets these
            ' same fields back to Nothing.
            Me.InitializeComponent(modVars.myHttp)
            Me.InitializeComponent(modVars.myXML)
            Me.InitializeComponent(modVars.myJsonCache)
            Me.InitializeComponent(modVars.myScheduler)

            ' The Boolean from CheckForServerSoftwareUpdate also serves as the reachability test:
            ' False selects offline mode and True selects online mode. GetData and LoginAsync
            ' repeat the same check before they use the network.
            WriteToEventLog("Checking App Version", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            'check for app updates
            Dim server_reachable As Boolean = modVars.CheckForServerSoftwareUpdate()
            If Not server_reachable Then
                ' CheckAppUpdate returned false, indicating we couldn't reach the server - set offline mode
                modVars.SetOfflineMode()
            Else
                'device has internet connection, set to online mode
                modVars.SetOnlineMode()
            End If


            WriteToEventLog("Checking Deprecation", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            ' A deprecation notice is only logged as a warning; nothing here stops the service
            ' from starting.
            deprecation_response = clsAWS.CheckDeprecation()
            If Not String.IsNullOrEmpty(deprecation_response) Then
                WriteToEventLog($"Software has been deprecated: {deprecation_response}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
            End If

            WriteToEventLog("Cleaning Cache", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            ' Expired entries are removed before the statistics are logged, so the logged numbers
            ' describe the cleaned cache; GetCacheStats returns a message string even when the
            ' cache is missing or fails.
            CleanupCache()
            WriteToEventLog("Cache Statistics: " & If(GetCacheStats(), "Cache unavailable"), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

            WriteToEventLog("Checking Login", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            ' .Result blocks the constructor until the login Task completes. The Boolean stored in
            ' modVars.isAllowed is the gate checked by CachedRefresh and GetData, and Register
            ' reports it to each connecting client.
            modVars.isAllowed = modVars._Login("").Result

            'start scheduled tasks
            WriteToEventLog("Starting Scheduler", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            ' The null-conditional call skips Start without error if the scheduler field is
            ' Nothing.
            modVars.myScheduler?.Start()


            ' Clean-up actions for removing data
            'use the arg = "-rd"
            If arg = "-rd" Then
                ' The "-rd" path runs only after full initialization, because RemoveAllData needs
                ' the updater, the login state and the offline flag. The process then exits with
                ' code 1, so the completion message below is never logged for this argument.
                RemoveAllData()
                ' Use Environment.Exit() instead of Application.Exit() for services
                System.Environment.Exit(1)
            End If

            ' Reached only when the argument is anything other than "-rd", including Nothing or an
            ' empty string.
            WriteToEventLog("Service initialization complete", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
        End Sub

        Private Sub RunDataRefreshProcess()
            Try
                'ensure logos
                WriteToEventLog("Checking Logos", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                CheckLogos()

                'check remote first
                WriteToEventLog("Getting Remote Data Tables", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                GetRemoteDataTables()

                'get local tables
                WriteToEventLog("Getting Local Data Tables", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                GetLocalDataTables()

                WriteToEventLog("Syncing Enterprises", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                SyncEnterprises()

                WriteToEventLog("Syncing Catalogs", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                SyncCatalogs()

                WriteToEventLog("Initializing Analytics", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                InitializeAnalytics()

                WriteToEventLog("Sending Tables Back to GUI", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                SendTablesToGUI()

            Catch ex As Exception
                WriteToEventLog("Error in data refresh process: " & ex.Message, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Private Sub CheckLogos()
            Try
                WriteToEventLog("Logo check completed", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            Catch ex As Exception
                WriteToEventLog("Error checking logos: " & ex.Message, EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Private Sub GetRemoteDataTables()
            Try
                ' The updater is created lazily here and in GetLocalDataTables,
                ' InitializeAnalytics, GetData and RemoveAllData; whichever runs first creates it,
                ' and later calls reuse the instance held in modVars.myUpdater.
                If modVars.myUpdater Is Nothing Then
                    modVars.myUpdater = New clsUpdater()
                End If

                modVars.myUpdater.LoadData()
            Catch ex As Exception
                ' Errors are logged and swallowed, so a caller running a sequence of these steps
                ' goes on to the next one.
                WriteToEventLog("Error getting remote data tables: " & ex.Message, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Private Sub GetLocalDataTables()
            Try
                If modVars.myUpdater Is Nothing Then
                    modVars.myUpdater = New clsUpdater()
                End If

                ' RemoveAllData calls the same method before it walks ds.ent_local, which shows
                ' that this call fills the local tables of the shared dataset.
                modVars.myUpdater.GetLocalTables()
            Catch ex As Exception
                WriteToEventLog("Error getting local data tables: " & ex.Message, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Private Sub SyncEnterprises()
            Try
                WriteToEventLog("Enterprise sync completed", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            Catch ex As Exception
                WriteToEventLog("Error syncing enterprises: " & ex.Message, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Private Sub SyncCatalogs()
            Try
                WriteToEventLog("Catalog sync completed", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            Catch ex As Exception
                WriteToEventLog("Error syncing catalogs: " & ex.Message, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Private Sub InitializeAnalytics()
            Try
                ' Initialize Analytics after login
                If modVars.myUpdater Is Nothing Then
                    modVars.myUpdater = New clsUpdater()
                End If

                modVars.myUpdater.InitializeAnalyticsAfterLogin()
            Catch ex As Exception
                ' Logged as a warning rather than an error, unlike the table loading steps.
                WriteToEventLog("Error initializing analytics: " & ex.Message, EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Private Sub SendTablesToGUI()
            Try
                ' Check if any clients are connected before sending
                If modVars.m_callbackList.Count > 0 Then
                    ' The count is read at the moment of logging; clients that register or drop
                    ' during the broadcast aren't reflected in it.
                    WriteToEventLog($"Sending dataset to {modVars.m_callbackList.Count} connected clients", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

                    ' Send the dataset to all connected clients using the proper broadcast function
                    Dim pushDataAction As Action(Of IService1DuplexCallback) = Sub(cb) cb.PushData(modVars.ds.ToDataSet.GetXml, modVars.ds.ToDataSet.GetXmlSchema)
                    ' BroadcastToAllClients applies the action to each registered callback. Each
                    ' call rebuilds the DataSet twice, once for the XML and once for the schema,
                    ' which is the same pair of strings that Download expects from clients.
                    modVars.BroadcastToAllClients(pushDataAction)

                    WriteToEventLog("Dataset sent successfully", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                Else
                    WriteToEventLog("No clients connected - dataset not sent", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                End If
            Catch ex As Exception
                ' A failure while converting or broadcasting is logged; clients that were not
                ' reached get no retry.
                WriteToEventLog("Error sending tables to GUI: " & ex.Message, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub
        Private Sub InitializeComponent(Of T As New)(ByRef component As T)
            If component Is Nothing Then
                component = New T
            End If
        End Sub

        ' Offline Mode Helper Methods
        Friend Function GetNetworkTestStatus() As String
            ' Forwards to the helper without adding logging or error handling, so any exception
            ' from it reaches the caller.
            Return clsNetworkTestingHelper.GetNetworkTestStatus()
        End Function

        ''' <summary>
        ''' Produces diagnostics only in the event log: status text, an internet test, an API test
        ''' and cache statistics, framed by start and end markers. Nothing is returned, and no mode
        ''' flags are changed.
        ''' </summary>
        Friend Sub TestOfflineCapabilities()
            WriteToEventLog("=== OFFLINE TESTING MODE ===", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            WriteToEventLog(GetNetworkTestStatus(), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

            ' Test internet connectivity
            Dim internetTest = clsNetworkTestingHelper.TestInternetConnectivity()
            ' A True result is written as "PASS" and False as "FAIL".
            WriteToEventLog($"Internet Test: {If(internetTest, "PASS", "FAIL")}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

            ' Test API connectivity
            Dim apiTest = clsNetworkTestingHelper.TestApiConnectivity()
            WriteToEventLog($"API Test: {If(apiTest, "PASS", "FAIL")}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

            ' Test cache functionality
            If modVars.myJsonCache IsNot Nothing Then
                ' The cache line is skipped entirely when the cache was never created or has been
                ' disposed.
                WriteToEventLog($"Cache Test: {modVars.myJsonCache.GetCacheStats()}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            End If

            WriteToEventLog("=== END OFFLINE TESTING ===", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
        End Sub

        ''' <summary>
        ''' Registers the client to the server through its system name
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function Register(systemName As String) As String Implements IDataSync.Register
            ' The cancel and download flags are shared module state, so resetting them here
            ' affects every connected client, not only the one registering.
            Try
                WriteToEventLog($"Register: {systemName}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

                ' Reset service state for new client connection
                WriteToEventLog("Resetting service to initial state for client reconnection", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                modVars.isCancelled = False
                modVars.isDownloading = False

                WriteToEventLog("Service reset to initial state - ready for new operations", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

                ' remove client if it already exists
                Dim existing As RegisteredClient = modVars.m_callbackList.Find(Function(c As RegisteredClient) c.SystemName = systemName)
                ' Find returns Nothing when no entry has this name. A matching name replaces the
                ' older entry, so a reconnecting machine appears in the list only once.
                If existing IsNot Nothing Then
                    modVars.m_callbackList.Remove(existing)
                    WriteToEventLog($"Removed existing connection for {systemName}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                End If

                'get callback
                modVars.callback = OperationContext.Current.GetCallbackChannel(Of IService1DuplexCallback)()

                ' All three channel events lead to RemoveClientMachine. Several of them may fire
                ' for one channel, and after the first removal the later lookups find nothing and
                ' do no more.
                AddHandler OperationContext.Current.Channel.Faulted, AddressOf ClientFaulted
                AddHandler OperationContext.Current.Channel.Closed, AddressOf ClientClosed
                AddHandler OperationContext.Current.Channel.Closing, AddressOf ClientClosing

                'add to list
                modVars.client = New RegisteredClient
                ' modVars.client and modVars.callback are shared fields that each registration
                ' overwrites, and Disconnect and RemoveClientMachine also write modVars.client;
                ' the list holds its own reference to this RegisteredClient object.
                modVars.client.SystemName = systemName
                ' GetClientAddress returns an empty string on any failure, so registration
                ' continues without an address.
                modVars.client.IPAddress = GetClientAddress()
                modVars.client.CallBack = modVars.callback
                ' Local time is stored, and it is logged below in an invariant year-month-day,
                ' 24-hour pattern so the log text doesn't depend on the machine culture.
                modVars.client.ConnectedAt = Date.Now
                modVars.m_callbackList.Add(modVars.client)

                WriteToEventLog($"Newly Connected: {systemName} ({modVars.client.IPAddress}) at {modVars.client.ConnectedAt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)


                'log them in
                Dim login_response As String = ""
                ' The client receives one of three replies: "SERVICE_LOGGED_IN" followed by user
                ' fields, a bare "SERVICE_LOGGED_IN", or "LOGIN_REQUIRED".
                If modVars.isAllowed Then
                    ' Service is already logged in from previous session
                    ' Send additional data to ensure GUI gets the user information it needs
                    WriteToEventLog("Service is already logged in", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

                    ' If modVars.login is populated, send user data for seamless GUI login
                    If modVars.login IsNot Nothing Then
                        ' If reading or serializing the login object throws, the reply falls back
                        ' to a bare "SERVICE_LOGGED_IN", so the client still learns that the
                        ' service is logged in.
                        Try
                            ' Serialize NotificationsList to JSON to preserve structure
                            Dim notificationsJson As String = JsonConvert.SerializeObject(modVars.login.NotificationsList)
                            ' Replace | with - to avoid conflicts with the | delimiter used in communication
                            notificationsJson = notificationsJson.Replace("|", "-")

                            ' Data order: userId | firstName | lastName | email | phone | notifications
                            Dim userData As String = $"{modVars.login.UserId}|{modVars.login.FirstName}|{modVars.login.LastName}|{modVars.login.Email}||{notificationsJson}"
                            ' The user fields are pipe-delimited with the phone left empty. For
                            ' example, UserId 7, names "A" and "B", email "e" and an empty list
                            ' give "SERVICE_LOGGED_IN|7|A|B|e||[]". A "|" inside notification text
                            ' arrives as "-".
                            login_response = $"SERVICE_LOGGED_IN|{userData}"
                            WriteToEventLog($"Service logged in with user data: {modVars.login.FirstName} {modVars.login.LastName} ({modVars.login.Email})", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                        Catch ex As Exception
                            WriteToEventLog($"Error getting user data from login object: {ex.Message}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                            login_response = "SERVICE_LOGGED_IN"
                        End Try
                    Else
                        ' A logged-in state without a login object still gives the same bare reply
                        ' as the serialization failure above.
                        WriteToEventLog("Service is logged in but login object is null", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                        login_response = "SERVICE_LOGGED_IN"
                    End If
                Else
                    WriteToEventLog("Service not logged in - login required", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                    ' This is also the reply when the constructor's stored-credential login
                    ' returned False.
                    login_response = "LOGIN_REQUIRED"
                End If

                WriteToEventLog($"Login response to client: {login_response}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

                ' The reply tells the client whether to show a sign-in; SignIn is the contract
                ' operation that changes modVars.isAllowed afterwards.
                Return login_response

            Catch ex As Exception
                WriteToEventLog($"Error in Register: {ex.Message}", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                ' Throw rethrows with the original stack. Because IncludeExceptionDetailInFaults
                ' is True, the client receives a fault carrying the exception detail.
                Throw
            End Try
        End Function

        Private Sub CachedRefresh() Implements IDataSync.CachedRefresh
            ' Check if user is authenticated before proceeding
            If Not modVars.isAllowed Then
                ' The refusal is only logged; connected clients receive no callback telling them
                ' why nothing arrived.
                WriteToEventLog("Access denied - cannot refresh cache without authentication", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                Return
            End If

            ' While a download is flagged, the call returns without pushing anything and without
            ' logging.
            If Not modVars.isDownloading Then
                Try
                    ' Check cache status, refresh if expired or empty
                    If modVars.isCacheExpired() Or modVars.ds.ent_remote.Rows.Count = 0 Then
                        ' Cache is expired or empty, fetch fresh data
                        WriteToEventLog("Cache Expired", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                        ' Both conditions are evaluated because Or doesn't short-circuit, so
                        ' ds.ent_remote must exist even when the cache has expired. GetData checks
                        ' login again and sets the download flag itself.
                        GetData()

                    Else
                        ' Data is loaded in memory, simply return it
                        WriteToEventLog("Reading Cache", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                        ' Send the data copy to the client
                        If modVars.m_callbackList.Count > 0 Then
                            ' This branch only runs while isDownloading is False, so clients get
                            ' the full dataset first and then isBusy(False).
                            Dim pushDataAction As Action(Of IService1DuplexCallback) = Sub(cb) cb.PushData(modVars.ds.ToDataSet.GetXml, modVars.ds.ToDataSet.GetXmlSchema)
                            modVars.BroadcastToAllClients(pushDataAction)

                            Dim isBusyAction As Action(Of IService1DuplexCallback) = Sub(cb) cb.isBusy(modVars.isDownloading)
                            modVars.BroadcastToAllClients(isBusyAction)
                        Else
                            ' With no registered callbacks, the in-memory data is kept and simply
                            ' not sent.
                            WriteToEventLog("No clients connected", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                        End If

                    End If
                Catch ex As Exception
                    ' ToString is logged so the stack trace is included along with the message.
                    WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Disconnects the client from the server through its system name
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub Disconnect(systemName As String) Implements IDataSync.Disconnect
            ' The entry is found by system name and stored in the shared modVars.client field; an
            ' unknown name leaves the list unchanged and logs only this line.
            WriteToEventLog($"Disconnect: {systemName}", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

            ' Remove client from list
            modVars.client = modVars.m_callbackList.Find(Function(c As RegisteredClient) c.SystemName = systemName)
            If modVars.client IsNot Nothing Then
                modVars.m_callbackList.Remove(modVars.client)
                WriteToEventLog($"Connection Disconnected: {modVars.client.SystemName} ({modVars.client.IPAddress})", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                ' The count is taken after the removal, so it is the number of clients still
                ' registered.
                WriteToEventLog("User connected to service: " & modVars.m_callbackList.Count, EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            End If
        End Sub

        Private Function GetClientAddress() As String
            'remote machine IP address
            Try
                ' OperationContext.Current exists only during a WCF call, so this works from
                ' Register's call context. Any failure, such as a missing context or a missing
                ' endpoint property, lands in the Catch.
                Return CType(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty).Address
            Catch ex As Exception
                WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                ' The empty string becomes the stored IPAddress, and the log lines show empty
                ' parentheses for that client.
                Return ""
            End Try
        End Function

        Private Sub ClientClosing(sender As Object, e As EventArgs)
            ' Closing fires before Closed on the same channel, so normally this call removes the
            ' entry and the Closed handler finds nothing left.
            RemoveClientMachine(sender, "Closing")
        End Sub

        Private Sub ClientClosed(sender As Object, e As EventArgs)
            RemoveClientMachine(sender, "Closed")

            ' Check if downloads are running when client closes
            If modVars.isDownloading Then
                ' Nothing in these handlers sets isCancelled; in this class only Dispose does, so
                ' a closing client leaves any running download going.
                WriteToEventLog("Client closed during active downloads - downloads will continue in background", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            Else
                WriteToEventLog("Client closed - no active downloads", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            End If
        End Sub

        Private Sub ClientFaulted(sender As Object, e As EventArgs)
            ' The console line is seen only when the process runs with a console attached; the
            ' event log entries below are written in every case.
            Console.WriteLine("Client Faulted")
            RemoveClientMachine(sender, "Faulted")

            ' Check if downloads are running when client faults
            If modVars.isDownloading Then
                ' The download flag is shared, so this message reports any active download, not
                ' only one started by the faulted client.
                WriteToEventLog("Client faulted during active downloads - downloads will continue in background", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            Else
                WriteToEventLog("Client faulted - no active downloads", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            End If
        End Sub

        ''' <summary>
        ''' Finds the entry whose stored callback is the very same object as remoteMachine, compared
        ''' by reference with Is. It touches only modVars state, which is why it can be Shared.
        ''' </summary>
        Private Shared Sub RemoveClientMachine(remoteMachine As IService1DuplexCallback, DisconnectStatus As String)
            ' A Nothing sender makes the whole call a no-op.
            If remoteMachine IsNot Nothing Then
                ' Remove client from list

                modVars.client = modVars.m_callbackList.Find(Function(c As RegisteredClient) c.CallBack Is remoteMachine)
                If modVars.client IsNot Nothing Then
                    modVars.m_callbackList.Remove(modVars.client)
                    WriteToEventLog($"Connection {DisconnectStatus}: {modVars.client.SystemName} ({modVars.client.IPAddress})", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                    ' Logs how many clients remain after the removal.
                    WriteToEventLog("List: " & modVars.m_callbackList.Count, EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Logs user out of the ProjMan Library
        ''' </summary>
        ''' <remarks></remarks>
        Sub Logout() Implements IDataSync.Logout
            ' All logout work happens in modVars._Logout; this method adds no logging, no error
            ' handling and no state change of its own.
            modVars._Logout()
        End Sub


        ''' <summary>
        ''' Gets the enterprise, catalog, and materials data
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub GetData() Implements IDataSync.GetData
            ' Check if user is authenticated before proceeding
            If Not modVars.isAllowed Then
                ' Also reached through CachedRefresh and LoginAsync, which have already checked
                ' the same flag.
                WriteToEventLog("Access denied - cannot get data without authentication", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                Return
            End If

            ' Because of ConcurrencyMode.Multiple, two GetData calls can arrive together. Locking
            ' the single service instance makes the check of isDownloading and the call to
            ' ImDownloading one step, and only GetData takes this lock.
            Try
                'verify if there are other downloads
                SyncLock Me
                    ' Exit Sub inside SyncLock still releases the lock, so a second caller returns
                    ' at once while the first keeps the flag.
                    If modVars.isDownloading Then Exit Sub
                    modVars.ImDownloading()
                End SyncLock

                'check if can access server
                Dim server_reachable As Boolean = modVars.CheckForServerSoftwareUpdate()
                ' Both branches record the mode in modVars before LoadData below runs.
                If Not server_reachable Then
                    ' CheckAppUpdate returned false, indicating we couldn't reach the server
                    modVars.SetOfflineMode()
                    modVars.ImNotDownloading()
                Else
                    ' Server access successful - reset to online mode
                    modVars.SetOnlineMode()
                End If

                ' Initialize clsUpdater only when we actually need it for data operations
                If modVars.myUpdater Is Nothing Then
                    ' This runs on the first GetData call when none of the other lazy-creation
                    ' paths has run yet.
                    modVars.myUpdater = New clsUpdater()
                End If

                ' Ensure myUpdater is not null before using it
                If modVars.myUpdater IsNot Nothing Then
                    ' LoadData runs on the calling thread, so the WCF operation doesn't return
                    ' until loading finishes.
                    modVars.myUpdater.LoadData()
                Else
                    ' Handle the case where myUpdater is still null
                    WriteToEventLog("Error: myUpdater is null after initialization", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                    modVars.ImNotDownloading()
                    Return
                End If

                ' Statistics are logged after LoadData so they show the cache as the load left it.
                WriteToEventLog("Cache Statistics after data load: " & If(GetCacheStats(), "Cache unavailable"), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

                ' Performance logging if enabled
                If clsConfigurationHelper.GetBoolean("EnablePerformanceLogging", False) Then
                    ' Bytes are divided twice by 1024 and rounded to two decimals; for example,
                    ' 52,428,800 bytes logs as 50 MB. False means the figure is read without
                    ' forcing a collection first.
                    WriteToEventLog($"Performance: Data load completed successfully. Memory: {Math.Round(GC.GetTotalMemory(False) / 1024 / 1024, 2)} MB", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                End If

                'set to not downloading
                modVars.ImNotDownloading()
            Catch ex As Exception
                ' Any exception from the mode check, the updater or the logging is written with
                ' its stack trace and not returned to the caller.
                WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        ''' <summary>
        ''' Downloads the Latest Version of all Catalogs
        ''' </summary>
        ''' <remarks></remarks>
        Sub Download(status As String, status_schema As String) Implements IDataSync.Download
            ' The client sends a status table as an XML schema string and an XML data string. The
            ' schema is read first, so the column types come from it before the rows are loaded.
            Try
                'verify if there are other downloads
                If modVars.isDownloading Then Exit Sub

                Dim ds As New DataSet
                'get download datatable
                ds.ReadXmlSchema(New StringReader(status_schema))
                ds.ReadXml(New StringReader(status))
                ' The count is zero when neither string defines a table; only the first table is
                ' handed to the updater, and any others are ignored.
                If ds.Tables.Count <> 0 Then
                    'download and convert/extract files
                    modVars.myUpdater.PrepareDownloads(ds.Tables(0))
                Else
                    ' An empty or malformed string makes ReadXmlSchema or ReadXml throw instead,
                    ' and the Catch below handles it.
                    WriteToEventLog("XML Download Table Missing", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                End If

            Catch ex As Exception
                WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        ''' <summary>
        ''' Cancel download
        ''' </summary>
        ''' <remarks></remarks>
        Sub CancelDownload() Implements IDataSync.CancelDownload
            Try
                ' If the updater has not been created yet, the resulting NullReferenceException is
                ' caught and logged, and the call returns normally.
                modVars.myUpdater.Cancel()

            Catch ex As Exception
                WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Sub SetCatalogStatus(catalog_ids As String, status_number As Integer) Implements IDataSync.SetCatalogStatus
            ' Forwards to the private SetCatalogsStatus, which swallows and logs its own errors,
            ' so this operation never faults to the client.
            SetCatalogsStatus(catalog_ids, status_number)
        End Sub

        Public Function GetSettings() As Dictionary(Of String, String) Implements IDataSync.GetSettings
            ' The log repeats the current values, with the proxy password shown as eight asterisks
            ' when set and left empty otherwise.
            WriteToEventLog($"Getting Settings{vbCrLf}{vbCrLf}" &
                     $"EnableSpeedLimit: {My.Settings.EnableSpeedLimit}{vbCrLf}" &
                     $"SpeedLimit: {My.Settings.SpeedLimit}{vbCrLf}" &
                     $"MemoryCacheSize: {My.Settings.MemoryCacheSize}{vbCrLf}" &
                     $"ManualProxyConfig: {My.Settings.ManualProxyConfig}{vbCrLf}" &
                     $"HttpProxy: {My.Settings.HttpProxy}{vbCrLf}" &
                     $"ProxyPort: {My.Settings.ProxyPort}{vbCrLf}" &
                     $"ProxyUsername: {My.Settings.ProxyUsername}{vbCrLf}" &
                     $"ProxyPassword: {If(String.IsNullOrEmpty(My.Settings.ProxyPassword), "", "********")}{vbCrLf}" &
                     $"MaxDownloads: {My.Settings.MaxDownloads}{vbCrLf}" &
                     $"isScheduleEnabled: {My.Settings.isScheduleEnabled}{vbCrLf}" &
                     $"Schedule: {My.Settings.Schedule}{vbCrLf}" &
                     $"EnterpriseExceptions: {My.Settings.EnterpriseExceptions}{vbCrLf}" &
                     $"CatalogRetention: {My.Settings.CatalogRetention}{vbCrLf}" &
                     $"CleanupSchedule: {My.Settings.CleanupSchedule}{vbCrLf}" &
                     $"InstalledVersion: {installed_version}{vbCrLf}" &
                     $"IncludeMaterials: {My.Settings.IncludeMaterials}",
                     EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            ' Every value is returned as a string: Booleans through ToString and dates in the
            ' invariant format, which SaveSettings parses back. The version is sent under the key
            ' "ServerVersion", unlike the "InstalledVersion" label in the log.
            Dim local_setting As New Dictionary(Of String, String)
            ' If one Add throws, the dictionary still returns with only the keys added before it,
            ' so a client must not assume that every key is present.
            Try
                local_setting.Add("EnableSpeedLimit", My.Settings.EnableSpeedLimit.ToString)
                local_setting.Add("SpeedLimit", My.Settings.SpeedLimit.ToString)
                local_setting.Add("MemoryCacheSize", My.Settings.MemoryCacheSize.ToString)
                local_setting.Add("MaxDownloads", My.Settings.MaxDownloads.ToString)
                local_setting.Add("ManualProxyConfig", My.Settings.ManualProxyConfig.ToString)
                local_setting.Add("HttpProxy", My.Settings.HttpProxy)
                local_setting.Add("ProxyPort", My.Settings.ProxyPort.ToString)
                local_setting.Add("ProxyUsername", My.Settings.ProxyUsername)
                local_setting.Add("ProxyPassword", My.Settings.ProxyPassword)
                local_setting.Add("isScheduleEnabled", My.Settings.isScheduleEnabled.ToString)
                ' The pattern is year-month-day then 24-hour time, the same pattern SaveSettings
                ' reads with the invariant culture.
                local_setting.Add("Schedule", My.Settings.Schedule.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
                local_setting.Add("EnterpriseExceptions", My.Settings.EnterpriseExceptions)
                local_setting.Add("CatalogRetention", My.Settings.CatalogRetention.ToString)
                local_setting.Add("CleanupSchedule", My.Settings.CleanupSchedule.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
                local_setting.Add("ServerVersion", installed_version)
                local_setting.Add("IncludeMaterials", My.Settings.IncludeMaterials.ToString)
                ' These last three keys are returned but aren't in the log message above.
                local_setting.Add("useInitialZips", My.Settings.useInitialZips.ToString)
                local_setting.Add("useTestServers", My.Settings.useTestServers.ToString)
                local_setting.Add("isAnalyticsLocal", My.Settings.isAnalyticsLocal.ToString)

            Catch ex As Exception
                WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try

            Return local_setting

        End Function

        Public Sub SaveSettings(mysettings As Dictionary(Of String, String)) Implements IDataSync.SaveSettings
            Try
                ' Every key the message reads must be present. A missing key throws
                ' KeyNotFoundException while the message is being built, the Catch below handles
                ' it, and no setting is changed.
                WriteToEventLog($"Saving Settings{vbCrLf}{vbCrLf}" &
                     $"EnableSpeedLimit: {mysettings("EnableSpeedLimit")}{vbCrLf}" &
                     $"SpeedLimit: {mysettings("SpeedLimit")}{vbCrLf}" &
                     $"MemoryCacheSize: {mysettings("MemoryCacheSize")}{vbCrLf}" &
                     $"ManualProxyConfig: {mysettings("ManualProxyConfig")}{vbCrLf}" &
                     $"HttpProxy: {mysettings("HttpProxy")}{vbCrLf}" &
                     $"ProxyPort: {mysettings("ProxyPort")}{vbCrLf}" &
                     $"ProxyUsername: {mysettings("ProxyUsername")}{vbCrLf}" &
                     $"ProxyPassword: {If(String.IsNullOrEmpty(mysettings("ProxyPassword")), "", "********")}{vbCrLf}" &
                     $"MaxDownloads: {mysettings("MaxDownloads")}{vbCrLf}" &
                     $"isScheduleEnabled: {mysettings("isScheduleEnabled")}{vbCrLf}" &
                     $"Schedule: {mysettings("Schedule")}{vbCrLf}" &
                     $"EnterpriseExceptions: {mysettings("EnterpriseExceptions")}{vbCrLf}" &
                     $"CatalogRetention: {mysettings("CatalogRetention")}{vbCrLf}" &
                     $"CleanupSchedule: {mysettings("CleanupSchedule")}{vbCrLf}" &
                     $"IncludeMaterials: {mysettings("IncludeMaterials")}{vbCrLf}" &
                     $"UseInitialZips: {mysettings("useInitialZips")}",
                     EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                ' The dictionary strings are converted by Visual Basic's implicit conversion to
                ' each setting's type. A conversion failure throws partway through, so earlier
                ' assignments stay in memory while Save is never reached.
                My.Settings.EnableSpeedLimit = mysettings("EnableSpeedLimit")
                My.Settings.SpeedLimit = mysettings("SpeedLimit")
                My.Settings.ManualProxyConfig = mysettings("ManualProxyConfig")
                My.Settings.HttpProxy = mysettings("HttpProxy")
                My.Settings.ProxyPort = mysettings("ProxyPort")
                My.Settings.ProxyUsername = mysettings("ProxyUsername")
                My.Settings.ProxyPassword = mysettings("ProxyPassword")
                My.Settings.isScheduleEnabled = mysettings("isScheduleEnabled")
                ' The invariant culture matches the format produced by GetSettings, so the value
                ' read there parses back unchanged.
                My.Settings.Schedule = Date.Parse(mysettings("Schedule"), CultureInfo.InvariantCulture)
                My.Settings.EnterpriseExceptions = mysettings("EnterpriseExceptions")
                My.Settings.CatalogRetention = mysettings("CatalogRetention")
                My.Settings.IncludeMaterials = mysettings("IncludeMaterials")
                My.Settings.useInitialZips = mysettings("useInitialZips")
                My.Settings.useTestServers = mysettings("useTestServers")
                ' The assignments stay in memory until the Save that follows, and
                ' AddCatalogUpdateSchedule is called only after the new values are saved.
                My.Settings.isAnalyticsLocal = mysettings("isAnalyticsLocal")

                'save settings so that all modules will have it
                My.Settings.Save()

                'load schedules
                modVars.myScheduler.AddCatalogUpdateSchedule()
            Catch ex As Exception
                ' A failure at any point is logged and never reported to the client, which has no
                ' return value that could show whether the save took effect.
                WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Sub RemoveCatalogs(catalogs As String, force As Boolean) Implements IDataSync.RemoveCatalogs
            ' There is no Try and no null check here, so an exception from the updater reaches the
            ' client as a WCF fault with its detail.
            modVars.myUpdater.RemoveCatalogData(catalogs, force)
        End Sub

        Public Sub RepairData(arg As String) Implements IDataSync.RepairData
            ' Behaves like RemoveCatalogs: the argument is passed through unchanged, and any
            ' exception becomes a fault for the client.
            modVars.myUpdater.RepairData(arg)
        End Sub

        ''' <summary>
        ''' Called from the constructor only for the "-rd" argument, after the local tables have
        ''' been read so that each local enterprise can be reported.
        ''' </summary>
        Private Sub RemoveAllData()
            WriteToEventLog("Starting to remove all data", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

            If modVars.myUpdater Is Nothing Then
                modVars.myUpdater = New clsUpdater
            End If

            'populate local data
            modVars.myUpdater.GetLocalTables()

            'remove datapath file
            If Mitavan.Lib.IO.Folders.Delete(PMPointer.GetDataPath, True) AndAlso Not modVars.isOfflineMode AndAlso modVars._Login("").Result Then

                ' AndAlso short-circuits, so the second login is attempted only when the folder
                ' deletion succeeded and the service is online; if any condition is False, nothing
                ' is reported.
                WriteToEventLog("Starting Uninstall Analytics", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                ' The analytics object is created lazily with the current login's UserId and the
                ' local-analytics setting.
                If myAnalytics Is Nothing Then myAnalytics = New Mitavan.Lib.Analytics.DataWarehouse(login.UserId, My.Settings.isAnalyticsLocal)
                'report all local enterprises as uninstalled
                For Each dr As DataRow In modVars.ds.ent_local.Rows
                    ' The three columns are read as text; ToString gives an empty string for a
                    ' DBNull value.
                    Dim Row_ID As String = dr("ID").ToString
                    Dim Ent_Code As String = dr("ENT_CODE").ToString
                    Dim Ent_Name As String = dr("ENT_NAME").ToString

                    Dim myAction As New Mitavan.Lib.Analytics.DataWarehouseAction With {.EnterpriseId = Row_ID.ToInt32, .EnterpriseCode = Ent_Code, .EnterpriseName = Ent_Name, .Action = Mitavan.Lib.Analytics.DataWarehouseActionType.Uninstall}
                    ' Add returns whether the action was accepted, and only accepted actions are
                    ' logged.
                    If myAnalytics.Add(myAction) Then
                        WriteToEventLog($"Added {myAction.EnterpriseCode} - {myAction.EnterpriseName} ({myAction.EnterpriseId}) to Uninstalled Analytics", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                    End If
                Next

                'Submit
                If myAnalytics.Submit Then
                    ' Success and failure are both logged at Information level, and the method
                    ' continues the same way either way.
                    WriteToEventLog("Submitted Uninstalled Analytics", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                Else
                    WriteToEventLog("Failed to submit Uninstalled Analytics", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                End If
            End If

        End Sub

        Private Sub SetCatalogsStatus(catalog_ids As String, status_number As Integer)
            Try
                ' In Visual Basic, Nothing = "" is True, so both an empty string and Nothing skip
                ' the update.
                If Not catalog_ids = "" Then
                    Dim cmd_search As String = ""
                    Dim id_params As New List(Of SQLiteParameter)

                    WriteToEventLog("Setting Catalogs to Legacy", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)

                    ' Split keeps empty pieces, so "12;" yields "12" and "", and the empty piece
                    ' still gets its own statement and parameter.
                    Dim arr_ids() As String = catalog_ids.Split(CChar(";"))
                    For Each id As String In arr_ids
                        ' The index comes from the parameter count before the Add, so the names
                        ' run @id0, @id1 and so on with no gaps.
                        Dim param_name As String = $"@id{id_params.Count}"
                        Dim cmd As String = $"UPDATE cat_info SET DISABLE=@status WHERE CAT_ID={param_name};"
                        cmd_search += cmd
                        id_params.Add(New SQLiteParameter(param_name, id))
                    Next

                    'executes update status
                    Using sqlite_conn As SQLiteConnection = MasterDBConnection(True)
                        ' A connection that could not be created is turned into a CantOpen
                        ' SQLiteException, which the Catch below logs like any other failure.
                        If sqlite_conn Is Nothing Then Throw New SQLiteException(SQLiteErrorCode.CantOpen, "Could not connect to local database")
                        sqlite_conn.Open()
                        Using sqlite_cmd As SQLiteCommand = New SQLiteCommand(cmd_search, sqlite_conn)
                            sqlite_cmd.Parameters.AddWithValue("@status", status_number)
                            ' @status is added once and shared by every statement in the batch;
                            ' the id parameters follow in the order of the list.
                            sqlite_cmd.Parameters.AddRange(id_params.ToArray())
                            sqlite_cmd.ExecuteNonQuery()
                        End Using
                    End Using

                    ' The message is the same whatever status_number was written.
                    WriteToEventLog("Setting Catalogs to Legacy Done", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                End If
            Catch ex As Exception
                WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Public Sub MakeBusy() Implements IDataSync.MakeBusy
            ' Sets the shared download flag without GetData's lock; until something calls
            ' ImNotDownloading, GetData, CachedRefresh and Download all return early.
            modVars.ImDownloading()
        End Sub

        ''' <summary>
        ''' Writes a table to the event log: the column names comma-joined on the first line, then
        ''' the row values comma-joined.
        ''' </summary>
        Private Sub DebugTable(dt As DataTable)
            Dim dt_vals As String = ""
            Dim dt_cols As String = ""

            For Each col As DataColumn In dt.Columns
                dt_cols += col.ColumnName & ","
            Next

            For Each dr As DataRow In dt.Rows
                dt_vals += String.Join(",", dr.ItemArray)
            Next

            ' TrimEnd removes the trailing comma left by the column loop before the two parts are
            ' joined with a line break.
            WriteToEventLog(dt_cols.TrimEnd(",") & vbCrLf & dt_vals.TrimEnd(","), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
        End Sub

        '#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' disposedValue makes repeated calls do nothing. Dispose(False) performs no cleanup
            ' and only sets the flag.
            If Not Me.disposedValue Then
                If disposing Then
                    ' Service is closing, cancel ongoing downloads
                    If isDownloading Then
                        ' Only the shared cancel flag is set; this method doesn't wait for the
                        ' download to stop.
                        modVars.isCancelled = True
                        WriteToEventLog("Dispose Cancelled Update", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                    End If

                    'close services
                    If myAnalytics IsNot Nothing Then
                        ' Each component is released and its modVars field set to Nothing, so a
                        ' later InitializeComponent call would create a fresh instance.
                        myAnalytics.Dispose()
                        myAnalytics = Nothing
                    End If
                    If myHttp IsNot Nothing Then
                        ' The HTTP component is released with Close, while the other components
                        ' use Dispose.
                        myHttp.Close()
                        myHttp = Nothing
                    End If
                    ' Dispose JSON cache
                    If myJsonCache IsNot Nothing Then
                        myJsonCache.Dispose()
                        myJsonCache = Nothing
                    End If
                    If myScheduler IsNot Nothing Then
                        myScheduler.Dispose()
                        myScheduler = Nothing
                    End If
                    If myXML IsNot Nothing Then
                        myXML.Dispose()
                        myXML = Nothing
                    End If
                    If myNetStatus IsNot Nothing Then
                        myNetStatus.Dispose()
                        myNetStatus = Nothing
                    End If

                    ' Clean up event handlers to prevent memory leaks and ensure proper disposal
                    modVars.CleanupLoginEventHandlers()

                    ' Logged only when disposing is True, after all components are released.
                    WriteToEventLog("Disposed", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                End If
            End If
            ' Set outside the disposing check, so Dispose(False) also marks the object as
            ' disposed.
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub

        ' Cache Management Methods
        Friend Function GetCacheStats() As String
            ' One of three message strings is returned: the statistics, a not-initialized notice
            ' or an error notice. It never returns Nothing, which is why the callers' If fallback
            ' has nothing to replace.
            Try
                If modVars.myJsonCache IsNot Nothing Then
                    Return modVars.myJsonCache.GetCacheStats()
                End If
                Return "JSON Cache not initialized"
            Catch ex As Exception
                WriteToEventLog($"Error getting cache stats: {ex.Message}", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                Return "Error retrieving cache stats"
            End Try
        End Function

        Friend Sub ClearCache()
            Try
                If modVars.myJsonCache IsNot Nothing Then
                    ' The success message is logged only after ClearCache returns without
                    ' throwing.
                    modVars.myJsonCache.ClearCache()
                    WriteToEventLog("Cache cleared successfully", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                Else
                    WriteToEventLog("JSON Cache not initialized", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
                End If
            Catch ex As Exception
                WriteToEventLog($"Error clearing cache: {ex.Message}", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Friend Sub CleanupCache()
            Try
                If modVars.myJsonCache IsNot Nothing Then
                    ' Only expired entries are removed; a missing cache is skipped without any log
                    ' entry, unlike ClearCache.
                    modVars.myJsonCache.CleanupExpiredCache()
                End If
            Catch ex As Exception
                WriteToEventLog($"Error cleaning up cache: {ex.Message}", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        Friend Sub ClearCacheOnSuccessfulConnection()
            Try
                ' Only clear cache when connection is successful
                If modVars.myJsonCache IsNot Nothing Then
                    WriteToEventLog("API connection successful - clearing old cache to ensure fresh data", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
                    ' The whole cache is emptied, not only expired entries, so the next reads must
                    ' fetch from the server again.
                    modVars.myJsonCache.ClearCache()
                End If
            Catch ex As Exception
                WriteToEventLog($"Error clearing cache on successful connection: {ex.Message}", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End Sub

        ''' <summary>
        ''' Checks software deprecation status
        ''' </summary>
        ''' <returns>JSON string with deprecation info or empty string if software is active</returns>
        Public Function CheckDeprecation() As String Implements IDataSync.CheckDeprecation
            Try
                ' A failure returns the same empty string as an active, non-deprecated result, so
                ' a caller can't tell the two apart.
                Return clsAWS.CheckDeprecation()
            Catch ex As Exception
                WriteToEventLog($"Error checking deprecation status: {ex.Message}", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Gets detailed deprecation information
        ''' </summary>
        ''' <returns>DeprecationInfo object as JSON string</returns>
        Public Function CheckDeprecationInfo() As String Implements IDataSync.CheckDeprecationInfo
            Try
                Dim deprecationInfo = clsAWS.CheckDeprecationInfo()
                If deprecationInfo IsNot Nothing Then
                    ' Serialized with Json.NET's default settings; a Nothing result from the
                    ' helper becomes an empty string, the same value returned on error.
                    Return Newtonsoft.Json.JsonConvert.SerializeObject(deprecationInfo)
                Else
                    Return ""
                End If
            Catch ex As Exception
                WriteToEventLog($"Error checking deprecation info: {ex.Message}", EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Asynchronously logs in to ProjMan Library
        ''' </summary>
        ''' <returns></returns>
        Async Function LoginAsync(ByVal data As String) As Task(Of Boolean)
            Try
                ' Perform online check for software updates and deprecation
                Dim login_response As Boolean = modVars.CheckForServerSoftwareUpdate()
                ' Reuses the update check as a reachability test; an unreachable server ends the
                ' login attempt before any credentials are sent.
                If Not login_response Then
                    modVars.SetOfflineMode()
                    ' The offline path clears the download flag and returns False without changing
                    ' isAllowed.
                    modVars.ImNotDownloading()
                    Return False
                Else
                    modVars.SetOnlineMode()
                    ' A successful login starts CachedRefresh at once, which either pushes the
                    ' cached data or calls GetData to load fresh data.
                    modVars.isAllowed = Await modVars._Login(data)
                    'start downloading
                    If modVars.isAllowed Then
                        CachedRefresh()
                    End If
                End If
            Catch ex As Exception
                ' An exception from the update check, the login or the refresh is logged here and
                ' not passed to the caller.
                WriteToEventLog(ex.ToString, EventLogEntryType.Error, "CI Library Warehouse", "LanleVel Service", False)
            End Try

            ' After an exception this returns whatever isAllowed already held, which can be True
            ' from an earlier login.
            Return modVars.isAllowed
        End Function

        ''' <summary>
        ''' The sign-in of the contract ("username|password", or "" for the stored credentials). It waits
        ''' for LoginAsync, as Mono's WCF answers no operation that returns a Task.
        ''' </summary>
        Function SignIn(ByVal data As String) As Boolean Implements IDataSync.SignIn
            ' .Result blocks the WCF thread until the login and any refresh it started have
            ' finished; exceptions inside LoginAsync are caught there, so this normally returns a
            ' plain Boolean.
            Return LoginAsync(data).Result
        End Function

        '#End Region

    End Class

End Namespace
