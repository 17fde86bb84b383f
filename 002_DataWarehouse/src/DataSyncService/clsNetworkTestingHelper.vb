Imports System.Net
Imports System.Threading.Tasks

Namespace DataSyncService
	''' <summary>
	''' Every simulation check reads the settings on each call and does nothing unless
	''' EnableOfflineTesting is true. The two connectivity tests always run.
	''' </summary>
	Public Class clsNetworkTestingHelper

		Private Shared _random As New Random()

		''' <summary>
		''' Check if offline testing is enabled
		''' </summary>
		Public Shared Function IsOfflineTestingEnabled() As Boolean
			Return clsConfigurationHelper.GetBoolean("EnableOfflineTesting", False)
		End Function

		''' <summary>
		''' Simulate network connectivity issues based on configuration
		''' </summary>
		Public Shared Function SimulateNetworkIssue() As Boolean
			' Only simulate network issues if offline testing is enabled
			If Not IsOfflineTestingEnabled() Then Return False

			' Check for specific simulation flags
			If clsConfigurationHelper.GetBoolean("SimulateNoInternet", False) Then Return True
			If clsConfigurationHelper.GetBoolean("SimulateApiUnavailable", False) Then Return True

			' Random failure based on failure rate
			Dim failureRate = clsConfigurationHelper.GetInteger("TestModeFailureRate", 0)
			' Next(1, 101) yields 1 to 100, so a rate of 25 fails about one call in four, and 100
			' or more fails every call.
			If failureRate > 0 AndAlso _random.Next(1, 101) <= failureRate Then Return True

			Return False
		End Function

		''' <summary>
		''' Simulate network timeout issues
		''' </summary>
		Public Shared Function ShouldSimulateTimeout() As Boolean
			' Only simulate timeouts if offline testing is enabled
			If Not IsOfflineTestingEnabled() Then Return False
			Return clsConfigurationHelper.GetBoolean("SimulateTimeout", False)
		End Function

		''' <summary>
		''' Test if we can reach the internet (basic connectivity check)
		''' </summary>
		Public Shared Function TestInternetConnectivity() As Boolean
			Try
				Using ping = New Net.NetworkInformation.Ping()
					' If the ping throws or gets no reply, the result is False. A host that blocks
					' ping also reads as offline.
					Dim result = ping.Send(clsConfigurationHelper.GetString("PingServer", "8.8.8.8"), 3000) ' the PingServer setting (default Google DNS) with 3 second timeout
					Return (result.Status = Net.NetworkInformation.IPStatus.Success)
				End Using
			Catch
				Return False
			End Try
		End Function

		''' <summary>
		''' Test if the API is accessible
		''' </summary>
		Public Shared Function TestApiConnectivity() As Boolean
			Try
				Dim apiServer = clsConfigurationHelper.GetString("ApiServer", "https://api.lanlevel.com")
				' Try to reach a health endpoint
				Using client = New Net.Http.HttpClient()
					client.Timeout = TimeSpan.FromSeconds(5)
					' .Result blocks the calling thread for up to the 5 second timeout. Exceptions
					' and any non-success status both return False.
					Dim response = client.GetAsync(apiServer & "/health").Result
					Return response.IsSuccessStatusCode
				End Using
			Catch
				Return False
			End Try
		End Function

		''' <summary>
		''' Get a human-readable status of current network testing configuration
		''' </summary>
		Public Shared Function GetNetworkTestStatus() As String
			Dim status As New List(Of String)

			status.Add($"Offline Testing Enabled: {IsOfflineTestingEnabled()}")
			' These two probes make real network calls, so building this text can take about 8
			' seconds (3 s ping plus 5 s HTTP).
			status.Add($"Internet Connectivity: {TestInternetConnectivity()}")
			status.Add($"API Connectivity: {TestApiConnectivity()}")
			status.Add($"Simulate No Internet: {clsConfigurationHelper.GetBoolean("SimulateNoInternet", False)}")
			status.Add($"Simulate API Unavailable: {clsConfigurationHelper.GetBoolean("SimulateApiUnavailable", False)}")
			status.Add($"Simulate Timeout: {clsConfigurationHelper.GetBoolean("SimulateTimeout", False)}")
			status.Add($"Simulate Slow Connection: {clsConfigurationHelper.GetBoolean("SimulateSlowConnection", False)}")
			status.Add($"Test Failure Rate: {clsConfigurationHelper.GetInteger("TestModeFailureRate", 0)}%")
			status.Add($"Test Delay: {clsConfigurationHelper.GetInteger("TestModeDelayMs", 0)}ms")

			Return String.Join(vbCrLf, status)
		End Function

		''' <summary>
		''' Get the HTTP status code to simulate based on test configuration
		''' </summary>
		Public Shared Function GetSimulatedHttpStatusCode() As System.Net.HttpStatusCode?
			' Only simulate when offline testing is enabled
			If Not IsOfflineTestingEnabled() Then Return Nothing

			' Order sets priority: no-internet beats API-unavailable, which beats timeout. Each
			' flag maps to a fixed status code.
			If clsConfigurationHelper.GetBoolean("SimulateNoInternet", False) Then
				Return Net.HttpStatusCode.ServiceUnavailable
			End If

			If clsConfigurationHelper.GetBoolean("SimulateApiUnavailable", False) Then
				Return Net.HttpStatusCode.NotFound
			End If

			If clsConfigurationHelper.GetBoolean("SimulateTimeout", False) Then
				Return Net.HttpStatusCode.RequestTimeout
			End If

			' Random failure based on failure rate
			Dim failureRate = clsConfigurationHelper.GetInteger("TestModeFailureRate", 0)
			If failureRate > 0 AndAlso _random.Next(1, 101) <= failureRate Then
				Dim errorCodes = {Net.HttpStatusCode.BadGateway, Net.HttpStatusCode.ServiceUnavailable,
								 Net.HttpStatusCode.GatewayTimeout, Net.HttpStatusCode.InternalServerError}
				' Next(4) gives 0 to 3, so each of the four codes is equally likely. This draw is
				' separate from the rate roll above.
				Return errorCodes(_random.Next(errorCodes.Length))
			End If

			Return Nothing ' No error simulation
		End Function

		''' <summary>
		''' Add artificial delay for testing network conditions
		''' </summary>
		Public Shared Async Function SimulateNetworkDelay() As Task
			' Only simulate network delays if offline testing is enabled
			If IsOfflineTestingEnabled() Then
				' Add artificial delay if configured
				Dim delayMs = clsConfigurationHelper.GetInteger("TestModeDelayMs", 0)
				If delayMs > 0 Then
					' Both delays add up: TestModeDelayMs of 500 with a slow connection gives 2500
					' ms in all.
					Await Task.Delay(delayMs)
				End If

				' Simulate slow connection
				If clsConfigurationHelper.GetBoolean("SimulateSlowConnection", False) Then
					Await Task.Delay(2000) ' Additional 2 second delay
				End If
			End If
		End Function
	End Class
End Namespace
