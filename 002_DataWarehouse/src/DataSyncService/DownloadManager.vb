Imports System.Net
Imports System.IO
Imports System.IO.Compression
Imports SevenZip
Imports Newtonsoft.Json
Imports System.ComponentModel

Namespace DataSyncService
''' <summary>
''' Queues files and downloads them one at a time through WebClient, raising events for start,
''' progress, completion, errors and the end of the batch.
''' </summary>
Public Class DownloadManager

    ''' <summary>
    ''' Within DownloadManager the name FileInfo resolves to this nested type rather than
    ''' System.IO.FileInfo; URL is the source and LocalFile the destination path.
    ''' </summary>
    Public Class FileInfo
        Public Property FileNumber As Integer
        Public Property TotalFiles As Integer
        Public Property URL As String
        Public Property LocalFile As String
        Public Property EntId As Integer
        Public Property CatId As Integer
        Public Property AddedOn As Date
        Public Property CompletedOn As Date
    End Class

    ''' <summary>
    ''' Progress is -1 instead of a percentage when the file's catid is -1, and downloadspeed
    ''' arrives as preformatted text.
    ''' </summary>
    Public Event DownloadProgressChanged(ByVal filename As String, ByVal progress As Integer, ByVal entid As Integer, ByVal catid As Integer, ByVal totaldownloads As Integer, ByVal completeddownloads As Integer, ByVal errordownloads As Integer, ByVal downloadspeed As String)
    Public Event DownloadCompleted(ByVal filename As String, ByVal totaldownloads As Integer, ByVal completeddownloads As Integer, ByVal entid As Integer, ByVal catid As Integer, ByVal filenumber As Integer, ByVal totalfiles As Integer, ByVal avrgspeed As String)
    Public Event DownloadError(ByVal filename As String, ByVal Message As String)
    Public Event TotalDownloadCompleted(ByVal totaldownloads As Integer, ByVal completeddownloads As Integer, ByVal errordownloads As Integer)
    Public Event DownloadBegin(ByVal filename As String, ByVal totaldownloads As Integer, ByVal completeddownloads As Integer, ByVal entid As Integer, ByVal catid As Integer, ByVal filenumber As Integer, ByVal totalfiles As Integer)

    ''' <summary>
    ''' DownloadFile takes files from this queue, and the completion handler checks that it is empty
    ''' to detect the end of the batch.
    ''' </summary>
    Private _downloadUrls As New Queue(Of FileInfo)


    ''' <summary>
    ''' Each DownloadFiles call resets these counters, and the event handlers increment them.
    ''' </summary>
    Public TotalDownloads As Integer = 0
    Public CompletedDownloads As Integer = 0
    Public ErrorDownloads As Integer = 0
    Private ActiveDownloads As Integer = 0
    ''' <summary>
    ''' Times only the current file: it starts before each request and is reset in the completion
    ''' handler.
    ''' </summary>
    Private sw As New Stopwatch

    Public Sub DownloadFiles(files As IEnumerable(Of FileInfo))
        _downloadUrls.Clear()
        TotalDownloads = files.Count
        CompletedDownloads = 0
        ErrorDownloads = 0
        For Each f In files
            _downloadUrls.Enqueue(f)
        Next

        ' DownloadFile runs on the caller's thread, so DownloadFiles returns only after every
        ' queued file has been attempted.
        DownloadFile()
    End Sub

    Private Sub DownloadFile()

        While _downloadUrls.Count > 0
            Try
                Using client As New WebClient


                    Dim f = _downloadUrls.Dequeue

                    AddHandler client.DownloadProgressChanged, AddressOf client_DownloadProgressChanged
                    AddHandler client.DownloadFileCompleted, AddressOf client_DownloadFileCompleted


                    client.Headers.Add(HttpRequestHeader.Referer, "LanleVel Data Server")
                    ' The query string is sent with the request and also carries the file's
                    ' details to both handlers, which read them back from the sender.
                    client.QueryString.Add("file", f.LocalFile)
                    client.QueryString.Add("entid", f.EntId)
                    client.QueryString.Add("catid", f.CatId)
                    client.QueryString.Add("filenumber", f.FileNumber)
                    client.QueryString.Add("totalfiles", f.TotalFiles)
                    ' Starts at 0 and is replaced with the total byte count by the progress
                    ' handler; if no progress event arrives, the average speed is computed from 0.
                    client.QueryString.Add("filesize", "0")

                    RaiseEvent DownloadBegin(f.LocalFile, TotalDownloads, CompletedDownloads, f.EntId, f.CatId, f.FileNumber, f.TotalFiles)


                    ActiveDownloads = 1
                    sw.Start()

                    ' Wait blocks until the transfer ends, so at most one download is active; a
                    ' failed transfer makes Wait throw into the Catch below.
                    client.DownloadFileTaskAsync(New Uri(f.URL), f.LocalFile).Wait()

                End Using
            Catch ex As Exception
                ' Errors are logged and the loop carries on with the next queued file.
                WriteToEventLog(ex.ToString, EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
            End Try
        End While

    End Sub

    Private Sub client_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Try
            ' Only error-free transfers count as completed; failures are counted further down.
            If e.Error Is Nothing Then CompletedDownloads += 1
            ActiveDownloads = 0
            Dim elapsed = sw.ElapsedMilliseconds
            sw.Reset()

            Dim filename As String, entid As Integer, catid As Integer, filenumber As Integer, totalfiles As Integer, filesize As Long
            Using client = CType(sender, WebClient)
                filename = client.QueryString("file")
                entid = CType(client.QueryString("entid"), Integer)
                catid = CType(client.QueryString("catid"), Integer)
                filenumber = CType(client.QueryString("filenumber"), Integer)
                totalfiles = CType(client.QueryString("totalfiles"), Integer)
                filesize = CType(client.QueryString("filesize"), Long)
            End Using

            ' Bytes divided by seconds, then by 1024: 2,048,000 bytes in 2,000 ms gives 2048000 /
            ' 2 / 1024 = 1000, shown as "1000 kbps".
            Dim avrgspeedN As Double = filesize / (elapsed / 1000) / 1024
            Dim avrgspeed As String = avrgspeedN.ToString("#") & " kbps"



            If e.Error Is Nothing Then RaiseEvent DownloadCompleted(filename, TotalDownloads, CompletedDownloads, entid, catid, filenumber, totalfiles, avrgspeed)

            If e.Error IsNot Nothing Then
                ErrorDownloads += 1
                RaiseEvent DownloadError(filename, e.Error.ToString)
            End If


            ' With the queue empty and ActiveDownloads reset above, this fires after the handler
            ' for the last queued file.
            If _downloadUrls.Count = 0 And ActiveDownloads = 0 Then
                RaiseEvent TotalDownloadCompleted(TotalDownloads, CompletedDownloads, ErrorDownloads)
            End If
        Catch ex As Exception
            ' An exception inside this handler is logged and counted as an error download rather
            ' than raised.
            ErrorDownloads += 1
            WriteToEventLog(ex.ToString, EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
        End Try

    End Sub

    Private Sub client_DownloadProgressChanged(sender As Object, e As System.Net.DownloadProgressChangedEventArgs)

        Dim filename As String, entid As Integer, catid As Integer

        Dim client As WebClient = CType(sender, WebClient)

        filename = client.QueryString("file")
        entid = CType(client.QueryString("entid"), Integer)
        catid = CType(client.QueryString("catid"), Integer)

        client.QueryString.Set("filesize", e.TotalBytesToReceive)

        Dim f As String = "{0} kbps"
        Dim downloadSpeed As String
        ' Kilobytes received per second since the request started: 524,288 bytes after 2 s gives
        ' 512 / 2 = 256, formatted as "256.00 kbps".
        Dim speed As Double = (e.BytesReceived / 1024D) / sw.Elapsed.TotalSeconds
        downloadSpeed = String.Format(f, speed.ToString("0.00"))
        Dim _progress As Integer = -1
        If Not catid = "-1" Then
            _progress = e.ProgressPercentage
        End If

        RaiseEvent DownloadProgressChanged(filename, _progress, entid, catid, TotalDownloads, CompletedDownloads, ErrorDownloads, downloadSpeed)

    End Sub



End Class
End Namespace
