Imports System.Net
Imports Newtonsoft.Json

Namespace DataSyncService
''' <summary>
''' Client of the warehouse data API. Each call is {ApiServer}/datawarehouse/{name}.php?key=...
''' and answers JSON. Answers are kept in the JSON cache, which is read instead when offline or
''' when the server can't be reached.
''' </summary>
Public Class clsAWS
    Const api_key As String = "YOUR_API_KEY"
    Public Shared ApiServer As String = clsConfigurationHelper.GetString("ApiServer", "https://api.warehouse.example")

    Private Shared Function Fetch(ByVal name As String, ByVal query As String) As String
        If clsNetworkTestingHelper.SimulateNetworkIssue() Then Throw New WebException("Simulated network issue")
        Using client As New WebClient
            Return client.DownloadString($"{ApiServer}/datawarehouse/{name}.php?key={api_key}{query}")
        End Using
    End Function

    ''' <summary>
    ''' Returns the JSON answer of the call, the cached one when it can't be had, or "".
    ''' </summary>
    Public Shared Function GetApi(ByVal name As String, Optional ByVal query As String = "") As String
        If Not isOfflineMode Then
            Try
                Dim json As String = Fetch(name, query)
                If myJsonCache IsNot Nothing Then myJsonCache.SaveToCache(name & query, json)
                Return json
            Catch ex As Exception
                WriteToEventLog($"API call {name} failed: {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End If
        If myJsonCache Is Nothing Then Return ""
        Return myJsonCache.GetFromCache(name & query)
    End Function

    ''' <summary>
    ''' getEnterprises, getCatalogs or getDataVersions as a table; empty when there is no answer.
    ''' </summary>
    Public Shared Function GetTable(ByVal name As String) As DataTable
        Dim json As String = GetApi(name)
        Return If(json = "", New DataTable, JsonConvert.DeserializeObject(Of DataTable)(json))
    End Function

    ''' <summary>
    ''' The latest software version the server offers, or Nothing when the server can't be reached.
    ''' </summary>
    Public Shared Function GetSoftwareVersion() As String
        Try
            Return Linq.JObject.Parse(Fetch("getSoftwareVersion", ""))("version").ToString
        Catch ex As Exception
            WriteToEventLog($"Software version check failed: {ex.Message}", EventLogEntryType.Warning, "CI Library Warehouse", "LanleVel Service", False)
            Return Nothing
        End Try
    End Function

    Public Shared Function CheckDeprecation() As String
        Dim info As DeprecationInfo = CheckDeprecationInfo()
        If info IsNot Nothing AndAlso info.IsDeprecated Then Return JsonConvert.SerializeObject(info)
        Return ""
    End Function

    Public Shared Function CheckDeprecationInfo() As DeprecationInfo
        Dim json As String = GetApi("checkDeprecation", "&version=" & Uri.EscapeDataString(If(installed_version, "")))
        If json = "" Then Return Nothing
        Return JsonConvert.DeserializeObject(Of DeprecationInfo)(json)
    End Function
End Class

''' <summary>
''' Answer of checkDeprecation for the installed version.
''' </summary>
Public Class DeprecationInfo
    <JsonProperty("deprecated")> Public Property IsDeprecated As Boolean
    <JsonProperty("version")> Public Property Version As String
    <JsonProperty("message")> Public Property Message As String
    <JsonProperty("deprecation_date")> Public Property DeprecationDate As String
    <JsonProperty("latest_version")> Public Property LatestVersion As String
    <JsonProperty("download_url")> Public Property DownloadUrl As String
End Class
End Namespace
