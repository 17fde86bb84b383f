Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Threading

Namespace DataSyncService
''' <summary>
''' Downloads one file at a time to disk over HTTP, through the proxy of the settings, with an
''' optional speed limit, and reports progress, completion and errors as events.
''' </summary>
Public Class clsHttpClient
    Private _client As HttpClient
    Public Property FileInfo As DownloadFileInfo

    Public Event DownloadFinished(ByVal dlInfo As DownloadFileInfo)
    Public Event ErrorOccurred(ByVal dlInfo As DownloadFileInfo, ByVal message As String)
    Public Event ProgressChanged(ByVal dlInfo As DownloadFileInfo, ByVal progressPercentage As Double?, ByVal progressSpeed As String)

    Public Sub New()
        Dim handler As New HttpClientHandler
        If My.MySettings.Default.ManualProxyConfig AndAlso My.MySettings.Default.HttpProxy <> "" Then
            Dim proxy As New WebProxy(My.MySettings.Default.HttpProxy, My.MySettings.Default.ProxyPort)
            If My.MySettings.Default.ProxyUsername <> "" Then
                proxy.Credentials = New NetworkCredential(My.MySettings.Default.ProxyUsername, My.MySettings.Default.ProxyPassword)
            End If
            handler.Proxy = proxy
            handler.UseProxy = True
        End If
        _client = New HttpClient(handler) With {.Timeout = Timeout.InfiniteTimeSpan}
        _client.DefaultRequestHeaders.TryAddWithoutValidation("Referer", "LanleVel Data Server")
    End Sub

    ''' <summary>
    ''' The returned task always completes normally: a failure or a cancel raises ErrorOccurred, a
    ''' complete file raises DownloadFinished. speedLimit is in KB/s, 0 for none.
    ''' </summary>
    Public Async Function StartDownload(ByVal url As String, ByVal localFile As String, ByVal token As CancellationToken, ByVal speedLimit As Integer) As Task
        Dim dlInfo As DownloadFileInfo = FileInfo
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(localFile))
            Using response As HttpResponseMessage = Await _client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(False)
                response.EnsureSuccessStatusCode()
                Dim total As Long? = response.Content.Headers.ContentLength
                Dim sw As Stopwatch = Stopwatch.StartNew()
                Dim received As Long = 0
                Using input As Stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False),
                      output As New FileStream(localFile, FileMode.Create, FileAccess.Write)
                    Dim buffer(81919) As Byte
                    Dim read As Integer = Await input.ReadAsync(buffer, 0, buffer.Length, token).ConfigureAwait(False)
                    While read > 0
                        Await output.WriteAsync(buffer, 0, read, token).ConfigureAwait(False)
                        received += read
                        ' Waits until the average speed is back under the limit.
                        If speedLimit > 0 Then
                            Dim wait As Double = received / 1024 / speedLimit * 1000 - sw.ElapsedMilliseconds
                            If wait > 0 Then Await Task.Delay(CInt(wait), token).ConfigureAwait(False)
                        End If
                        Dim percent As Double? = Nothing
                        If total.HasValue AndAlso total.Value > 0 Then percent = Math.Floor(received * 100.0 / total.Value)
                        Dim speed As Double = received / 1024 / Math.Max(sw.Elapsed.TotalSeconds, 0.001)
                        RaiseEvent ProgressChanged(dlInfo, percent, speed.ToString("0.00") & " kbps")
                        read = Await input.ReadAsync(buffer, 0, buffer.Length, token).ConfigureAwait(False)
                    End While
                End Using
            End Using
            dlInfo.CompletedOn = Date.UtcNow
            RaiseEvent DownloadFinished(dlInfo)
        Catch ex As Exception
            RaiseEvent ErrorOccurred(dlInfo, If(TypeOf ex Is OperationCanceledException, "Download Cancelled", ex.Message))
        End Try
    End Function

    Public Sub Close()
        If _client IsNot Nothing Then
            _client.CancelPendingRequests()
            _client.Dispose()
            _client = Nothing
        End If
    End Sub
End Class
End Namespace
