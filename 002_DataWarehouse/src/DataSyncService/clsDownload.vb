' Downloads catalog archives and changed data files from a remote server into the local data
' folder, one file at a time, and reports progress and completion through events, client callbacks
' and the shared status table. PrepareDownloadFiles resets the counters, builds one list of
' DownloadFileInfo entries, and passes it to DownloadFiles, which queues it and blocks on each
' download in turn. The myHttp handlers update the counters, the stopwatch and status rows as each
' file finishes or fails. ProgressCompleted is raised once the queue has drained, on cancellation,
' or at once when nothing needs downloading.
Imports System.Threading
Imports System.Net
Imports System.IO

Namespace DataSyncService
Public Class clsDownload
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive its DownloadFinished, ErrorOccurred
    ''' and ProgressChanged events.
    ''' </summary>
    Private WithEvents myHttp As clsHttpClient
    ''' <summary>
    ''' Holds the entries not yet started; DownloadFiles dequeues before each download, so it is
    ''' already empty while the last file runs.
    ''' </summary>
    Private _downloadUrls As New Queue(Of DownloadFileInfo)
    Public TotalDownloads As Integer = 0
    Public CompletedDownloads As Integer = 0
    Public ErrorDownloads As Integer = 0
    Public CatalogFileSize As Long = 0
    Public DataFileSize As Long = 0
    Public TotalFileSize As Long = 0
    ''' <summary>
    ''' Only ever 0 or 1: DownloadBeginHandler sets it to 1 and the finish and error handlers set it
    ''' back to 0.
    ''' </summary>
    Private ActiveDownloads As Integer = 0
    Private TotalCatalogs As Integer = 0
    Private CompletedCatalogs As Integer = 0
    ''' <summary>
    ''' Counts progress events since the status table was last written; myHttp_ProgressChanged
    ''' resets it after each write.
    ''' </summary>
    Private counter As Integer = 0
    ''' <summary>
    ''' Times a single file: started in DownloadBeginHandler, read and reset in the finish handler
    ''' to get the average speed.
    ''' </summary>
    Private sw As New Stopwatch
    ''' <summary>
    ''' Serialises writes to the status rows in myHttp_ProgressChanged.
    ''' </summary>
    Public locker As Object = New Object()
    ''' <summary>
    ''' Replaced with a new source for every file in DownloadFile, so its token covers only the
    ''' current download.
    ''' </summary>
    Public cancellationTokenSource As System.Threading.CancellationTokenSource


    ''' <summary>
    ''' Makes sure the data folder exists and creates the HTTP and XML helpers only when they are
    ''' still Nothing, so existing instances are reused.
    ''' </summary>
    Public Sub New()
        clsFiles.CreateDataFolder()
        If myHttp Is Nothing Then myHttp = New clsHttpClient
        If myXML Is Nothing Then myXML = New clsXML
    End Sub

    ''' <summary>
    ''' Reports the counts gathered so far through ProgressCompleted when preparation is cancelled
    ''' in the catalog loop.
    ''' </summary>
    Private Sub CancelDownloadLoop()
        TotalDownloadCompletedHandler()
    End Sub

    Public Event ProgressCompleted(ByVal completed As Integer, ByVal errors As Integer)
    Public Event CatalogDownloadCompleted(ByVal catid As String)
    Public Event DataDownloadCompleted(ByVal entid As String, ByVal LocalFile As String)

    ''' <summary>
    ''' Resets all counters, queues a full re-download of every catalog zip, and queues for each
    ''' data set only the remote files whose checksum differs from the local copy, then downloads
    ''' everything in a single blocking pass.
    ''' </summary>
    Public Sub PrepareDownloadFiles(ByVal _catalogs As PMCatalog(), ByVal _catalogsdata As PMCatalog())
        Try
            counter = 0
            CompletedDownloads = 0
            ErrorDownloads = 0
            CompletedCatalogs = 0
            ' Counts catalogs and data sets together; the finish handler adds one per catalog zip
            ' and one per data set's last file, so all succeeding brings CompletedCatalogs up to
            ' this total.
            TotalCatalogs = _catalogs.Count + _catalogsdata.Count
            CatalogFileSize = 0
            DataFileSize = 0
            TotalFileSize = 0

            Dim downloadurls As New List(Of DownloadFileInfo)
            For Each mycat In _catalogs

                WriteToBusy("Preparing Catalog Files for " & mycat.CatName)
                WriteToEventLog("Preparing Catalog Files for " & mycat.CatName)

                Dim linktype As String = "data"
                If My.MySettings.Default.useTestServers Then
                    linktype = "dev/data"
                End If

                Dim myfilename As String = $"{mycat.CatId}.zip"
                ' Relative path of the form linktype/EntId/hash/Catalogs/CatId.zip; it is joined
                ' to s3_server below, while the local copy goes under data_path\EntId\Catalogs.
                Dim myurl As String = $"{linktype}/{mycat.EntId}/{EnterpriseHash(mycat.EntId)}/Catalogs/{myfilename}"
                Dim myfile As String = $"{data_path}\{mycat.EntId}\Catalogs\{myfilename}"
                Dim myremoteurl As String = $"{s3_server}/{myurl}"

                ' Clears the error marker left by an earlier failure and removes the old zip, so
                ' each catalog is always downloaded again.
                clsFiles.DeleteFile(myfile & ".err")
                If File.Exists(myfile) Then
                    clsFiles.DeleteFile(myfile)
                End If
                Dim mydl As New DownloadFileInfo With {
                    .URL = myremoteurl,
                    .LocalFile = myfile,
                    .EntId = mycat.EntId,
                    .CatId = mycat.CatId,
                    .AddedOn = Date.UtcNow,
                    .CompletedOn = Nothing,
                    .FileNumber = 1,
                    .TotalFiles = 1,
                    .FileSize = GetRemoteFileSize(myremoteurl)
                }
                CatalogFileSize += mydl.FileSize
                downloadurls.Add(mydl)

                WriteToEventLog($"{mycat.CatName} Catalog Download Size: {FormatBytes(mydl.FileSize)}")

                ' Checked after each catalog, so cancelling stops preparation before any download
                ' starts.
                If isCancelled Then
                    CancelDownloadLoop()
                    CancelFinished()
                    Exit Sub
                End If
            Next

            For Each mycat In _catalogsdata
                WriteToBusy("Preparing Data Files for " & mycat.CatName)
                WriteToEventLog("Preparing Data Files for " & mycat.CatName)

                ' The local and remote listings feed both the delete list and the compare step, so
                ' both are read before anything is deleted.
                Dim localdatatable As DataTable = myXML.GetLocalFiles(mycat.EntId, data_path)
                Dim remotedatatable As DataTable = myXML.GetRemoteFiles(mycat.EntId)

                Dim deletefiles As List(Of String) = myXML.GetDeleteFiles(localdatatable, remotedatatable)
                If deletefiles.Count <> 0 Then
                    WriteToEventLog($"Deleting {deletefiles.Count} old Files for {mycat.CatName}")
                    clsFiles.DeleteFiles(deletefiles)
                End If

                WriteToEventLog("Comparing Data Files for " & mycat.CatName)
                Dim filedatatable As DataTable = myXML.GetComparedFiles(localdatatable, remotedatatable)
                If filedatatable.Rows.Count = 0 Then
                    WriteToEventLog($"No Files During Compare")
                Else
                    Dim FileNo As Integer = 0
                    Dim DownloadSize As Long = 0
                    For Each d As DataRow In filedatatable.Rows
                        ' The filename column holds the remote relative path; it forms the URL,
                        ' and only its last part is used for the local name under the path column.
                        Dim myfile As String = d("filename")
                        Dim myfilename As String = Path.GetFileName(myfile)
                        Dim mylocalfile As String = $"{data_path}\{d("path")}\{myfilename}"
                        Dim myremoteurl As String = $"{s3_server}/{myfile}"
                        ' Rejects rows whose path column would resolve outside data_path, for
                        ' example one containing "..", before any file is touched.
                        If Not IsInsideDataPath(mylocalfile) Then
                            WriteToEventLog($"Skipping file outside data folder: {mylocalfile}", EventLogEntryType.Warning)
                            Continue For
                        End If
                        clsFiles.DeleteFile(mylocalfile & ".err")
                        Dim mychecksum = d("checksum")
                        ' Compares case-insensitively, so an upper-case checksum still matches a
                        ' lower-case MD5 string; matching files are left alone and not queued.
                        If Not String.Equals(GetMD5(mylocalfile), mychecksum.ToString, StringComparison.OrdinalIgnoreCase) Then
                            ' Counts only queued files, so numbering runs 1..n across the files
                            ' actually downloaded for this set.
                            FileNo += 1
                            Dim mydl As New DownloadFileInfo With {
                                .URL = myremoteurl,
                                .LocalFile = mylocalfile,
                                .EntId = mycat.EntId,
                                .CatId = mycat.CatId,
                                .AddedOn = Date.UtcNow,
                                .CompletedOn = Nothing,
                                .FileNumber = FileNo,
                                .TotalFiles = filedatatable.Rows.Count,
                                .FileSize = Convert.ToInt64(d("filesize"))
                            }
                            DataFileSize += mydl.FileSize
                            DownloadSize += mydl.FileSize

                            downloadurls.Add(mydl)
                            If isCancelled Then
                                CancelFinished()
                                Exit Sub
                            End If
                        End If
                    Next

                    ' TotalFiles counts the files queued for this set, the last FileNo in the list, so
                    ' its last file still ends the set when some rows were skipped.
                    For Each queued In downloadurls.Skip(downloadurls.Count - FileNo)
                        ' With 5 rows of which 2 already match, FileNo ends at 3, so Skip(count -
                        ' 3) reaches exactly this set's three entries, which were appended last,
                        ' and sets each to 3; with FileNo 0 the Skip yields nothing.
                        queued.TotalFiles = FileNo
                    Next
                    WriteToEventLog($"{mycat.CatName} Download Size: {FormatBytes(DownloadSize)}")

                    If isCancelled Then
                        CancelFinished()
                        Exit Sub
                    End If
                End If
            Next

            ' With nothing queued, no download events will follow, so ProgressCompleted(0, 0) is
            ' raised here instead.
            If downloadurls.Count <> 0 Then
                TotalFileSize = CatalogFileSize + DataFileSize
                Dim totalsize As String = FormatBytes(TotalFileSize)
                Dim catalogsize As String = FormatBytes(CatalogFileSize)
                Dim datasize As String = FormatBytes(DataFileSize)
                WriteToEventLog($"Catalog Download Size: {catalogsize}{vbNewLine}Data Download Size: {datasize}{vbNewLine}Total Size: {totalsize}")
                If m_callbackList.Count > 0 Then BroadcastToAllClients(Sub(cb) cb.BusyMessage("Estimated Download Size: " & totalsize))
                ' Returns only after the whole queue has been processed.
                DownloadFiles(downloadurls)
            Else
                RaiseEvent ProgressCompleted(0, 0)
            End If

        Catch ex As Exception
            ' An exception during preparation is logged and ends the call without starting
            ' downloads or raising ProgressCompleted.
            WriteToEventLog(ex.ToString, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Resolves both paths to full form and adds a trailing separator to the base, so C:\data2\x is
    ''' not taken as inside C:\data; an empty data_path resolves to the drive root, and any path
    ''' error yields False.
    ''' </summary>
    Private Function IsInsideDataPath(ByVal localfile As String) As Boolean
        Try
            Dim basefolder As String = Path.GetFullPath(If(String.IsNullOrEmpty(data_path), "\", data_path)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullfile As String = Path.GetFullPath(localfile)
            Return fullfile.StartsWith(basefolder, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads Content-Length from a HEAD response; a missing header converts to 0, and any request
    ''' error is logged as a warning and also gives 0.
    ''' </summary>
    Private Function GetRemoteFileSize(ByVal myurl As String) As Long
        WriteToEventLog("Getting Remote File Size for " & myurl)
        Dim fs As Long = 0
        Try
            With System.Net.WebRequest.Create(myurl)
                .Method = "HEAD"
                Using myres As System.Net.WebResponse = .GetResponse()
                    fs = Convert.ToInt64(myres.Headers.Get("Content-Length"))
                End Using
            End With
        Catch ex As Exception
            WriteToEventLog("Error getting remote file size for " & myurl & vbNewLine & vbNewLine & ex.Message, EventLogEntryType.Warning)
        End Try

        WriteToEventLog($"URL: {myurl}{vbNewLine}Filesize: {FormatBytes(fs)}")
        Return fs
    End Function

#Region "Downloading Files"

    ''' <summary>
    ''' Replaces the queue contents with the given list and downloads one entry per pass;
    ''' CancelDownload clears the queue, which ends the loop.
    ''' </summary>
    Private Sub DownloadFiles(ByVal files As List(Of DownloadFileInfo))
        _downloadUrls.Clear()
        TotalDownloads = files.Count
        For Each dlInfo In files
            _downloadUrls.Enqueue(dlInfo)
        Next

        While _downloadUrls.Count > 0
            Dim dlInfo = _downloadUrls.Dequeue()
            DownloadFile(dlInfo)
        End While
    End Sub

    ''' <summary>
    ''' Escapes the URL, hands the entry to myHttp, and blocks on the download task; an exception,
    ''' including one thrown out of Wait, is logged and the loop moves on to the next entry.
    ''' </summary>
    Private Sub DownloadFile(ByRef myfile As DownloadFileInfo)
        Try
            cancellationTokenSource = New System.Threading.CancellationTokenSource()
            myfile.URL = EscapeURL(myfile.URL)
            myHttp.FileInfo = myfile
            DownloadBeginHandler(myfile)
            ' A value of 0 is passed when the speed limit setting is off.
            Dim speedlimit As Integer = 0
            If My.MySettings.Default.EnableSpeedLimit Then
                speedlimit = My.MySettings.Default.SpeedLimit
            End If
            myHttp.StartDownload(New Uri(myfile.URL).ToString, myfile.LocalFile, cancellationTokenSource.Token, speedlimit).Wait()
            If isCancelled Then CancelDownload()
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the last segment from AbsoluteUri and appends the decoded file name from LocalPath
    ''' re-encoded with EscapeDataString, so only the file name follows that method's encoding
    ''' rules.
    ''' </summary>
    Private Function EscapeURL(ByVal value As String) As String
        Dim myuri As New Uri(value)
        Dim lastsegment = Uri.EscapeDataString(IO.Path.GetFileName(myuri.LocalPath))
        Dim mystr = myuri.AbsoluteUri.Remove(myuri.AbsoluteUri.Length - myuri.Segments.Last.Length)
        Return $"{mystr}{lastsegment}"
    End Function

    ''' <summary>
    ''' Counts every entry still queued as an error and empties the queue, so DownloadFiles stops
    ''' after the current file and the totals are reported once.
    ''' </summary>
    Private Sub CancelDownload()
        WriteToEventLog("Downloads Cancelled")
        ErrorDownloads += _downloadUrls.Count
        _downloadUrls.Clear()
        TotalDownloadCompletedHandler()
    End Sub

    ''' <summary>
    ''' Reports the file's position within its set, for example 2 of 7, to clients, marks a download
    ''' as active and starts timing it.
    ''' </summary>
    Private Sub DownloadBeginHandler(ByVal dlInfo As DownloadFileInfo)
        Dim myfilename As String = IO.Path.GetFileNameWithoutExtension(dlInfo.LocalFile)
        If m_callbackList.Count > 0 Then callback.TotalProgress(dlInfo.FileNumber, dlInfo.TotalFiles, myfilename, dlInfo.EntId, dlInfo.CatId, "Downloading")
        ActiveDownloads = 1
        sw.Start()
    End Sub

    Private Sub TotalDownloadCompletedHandler()
        WriteToEventLog($"Total Downloads Completed{vbNewLine}{vbNewLine}Errors: {ErrorDownloads}{vbNewLine}Total: {CompletedDownloads}/{TotalDownloads}")
        RaiseEvent ProgressCompleted(CompletedDownloads, ErrorDownloads)
    End Sub

    ''' <summary>
    ''' Records the completion and the average speed, raises the catalog or data event, and advances
    ''' the set count only for a catalog or a data set's last file; the batch total is reported when
    ''' nothing is queued or active.
    ''' </summary>
    Private Sub myHttp_DownloadFinishedHandler(ByVal dlInfo As DownloadFileInfo) Handles myHttp.DownloadFinished
        Try
            CompletedDownloads += 1
            ActiveDownloads = 0
            Dim MilliSeconds As Long = sw.ElapsedMilliseconds
            ' 5,000,000 bytes in 2,500 ms is 2.5 s, giving 2,000,000 B/s, shown as "1.91 MB/s";
            ' the 0.001 s floor avoids dividing by zero for a 0 ms timing.
            Dim avgspeed = Convert.ToInt64((dlInfo.FileSize / Math.Max(MilliSeconds / 1000, 0.001)))
            Dim progressspeed As String = FormatBytes(avgspeed) & "/s"
            sw.Reset()

            Dim myfilename As String = IO.Path.GetFileNameWithoutExtension(dlInfo.LocalFile)
            Dim ts As TimeSpan = TimeSpan.FromMilliseconds(CDbl(MilliSeconds))
            WriteToEventLog($"Download Completed: {dlInfo.LocalFile}{vbNewLine}{vbNewLine}Total: {CompletedDownloads}/{TotalDownloads}{vbNewLine}EntID: {dlInfo.EntId}{vbNewLine}CatID: {dlInfo.CatId}{vbNewLine}Average Speed: {progressspeed}{vbNewLine}Total Size: {FormatBytes(dlInfo.FileSize)}{vbNewLine}Time Elapsed: {ts.Minutes} Minutes, {ts.Seconds} Seconds, {ts.Milliseconds} Milliseconds")
            ' Entries with CatId "0" take the data-file branch; any other CatId is treated as a
            ' catalog zip.
            If dlInfo.CatId = "0" Then
                ' Floors the share of the set completed: file 3 of 8 gives 37.5, reported as 37.
                Dim progress As Integer = Convert.ToInt32(Math.Floor(dlInfo.FileNumber / dlInfo.TotalFiles * 100))
                If m_callbackList.Count > 0 AndAlso callback IsNot Nothing Then callback.DownloadProgress(dlInfo.EntId, dlInfo.CatId, progress, myfilename, progressspeed)
                myHttp_ProgressChanged(dlInfo, progress, progressspeed)
                ' The extension match is case-sensitive, so only lower-case .7z or .zip files
                ' raise DataDownloadCompleted.
                If IO.Path.GetExtension(dlInfo.LocalFile) = ".7z" Or IO.Path.GetExtension(dlInfo.LocalFile) = ".zip" Then
                    RaiseEvent DataDownloadCompleted(dlInfo.EntId, dlInfo.LocalFile)
                End If
                ' Earlier files of a data set stop here, so the set is counted once, on its last
                ' file.
                If dlInfo.FileNumber <> dlInfo.TotalFiles Then Exit Sub
            Else
                RaiseEvent CatalogDownloadCompleted(dlInfo.CatId)
            End If
            CompletedCatalogs += 1
            myHttp_ProgressChanged(dlInfo, 100, progressspeed)
            If m_callbackList.Count > 0 AndAlso callback IsNot Nothing Then callback.TotalProgress(CompletedCatalogs, TotalCatalogs, myfilename, dlInfo.EntId, dlInfo.CatId, "Downloaded")
            ' Because the last entry is dequeued before it downloads, this holds once that last
            ' file finishes; analytics are submitted before the totals are reported.
            If _downloadUrls.Count = 0 And ActiveDownloads = 0 Then
                If Not myAnalytics Is Nothing AndAlso myAnalytics.Submit() Then
                    WriteToEventLog("Submitted Installed Analytics")
                Else
                    WriteToEventLog("Failed to submit Installed Analytics")
                End If
                TotalDownloadCompletedHandler()
            End If

        Catch ex As Exception
            WriteToEventLog($"Error in DownloadFinishedHandler: {ex.ToString}", EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Counts the failure, writes the message to a .err marker beside the target, deletes the
    ''' partial file and marks the status row as Error; the next PrepareDownloadFiles removes that
    ''' marker.
    ''' </summary>
    Private Sub myHttp_ErrorOccurred(ByVal dlInfo As DownloadFileInfo, ByVal message As String) Handles myHttp.ErrorOccurred
        ErrorDownloads += 1
        ActiveDownloads = 0
        WriteToEventLog($"Error Downloading: {dlInfo.LocalFile}{vbNewLine}Error Message: {message}", EventLogEntryType.Warning)
        Try
            File.WriteAllText(dlInfo.LocalFile & ".err", message)
            clsFiles.DeleteFile(dlInfo.LocalFile)
            UpdateStatusGUI(dlInfo.CatId, dlInfo.EntId)
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error)
        End Try
        ' A failed last file ends the batch as a finished one does.
        If _downloadUrls.Count = 0 Then TotalDownloadCompletedHandler()
    End Sub

    ''' <summary>
    ''' Marks only the first status row matching the catalog and enterprise; an empty table or no
    ''' match leaves it unchanged.
    ''' </summary>
    Private Sub UpdateStatusGUI(ByVal catid As String, ByVal entid As String)
        Try
            If ds.status.Rows.Count = 0 Then Exit Sub
            Dim rows As DataRow() = ds.status.Select($"CAT_ID='{catid}' And ENT_ID='{entid}'")
            If rows.Count = 0 Then Exit Sub

            Dim row As DataRow = rows.First
            If Not row Is Nothing Then
                row("status") = "Error"
            End If
        Catch ex As Exception
            WriteToEventLog(ex.ToString, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Also called directly by the finish handler with 100, so the last state of each set is always
    ''' written to its status row.
    ''' </summary>
    Private Sub myHttp_ProgressChanged(ByVal dlInfo As DownloadFileInfo, ByVal progressPercentage As Double?, ByVal progressSpeed As String) Handles myHttp.ProgressChanged
        counter += 1

        ' The status table is written only at 100% or on every 10th event, which limits lock and
        ' callback traffic. A Nothing percentage makes writeStatus Nothing, and that counts as False.
        Dim writeStatus As Boolean? = progressPercentage = 100
        ' Ten events at 40% leave writeStatus False until counter reaches 10, which makes it True;
        ' a write then resets counter to 0.
        writeStatus = If(counter >= 10, True, writeStatus)

        If writeStatus Then
            SyncLock locker
                Try
                    If ds.status.Rows.Count = 0 Then Exit Sub
                    Dim rows As DataRow() = ds.status.Select($"CAT_ID='{dlInfo.CatId}' And ENT_ID='{dlInfo.EntId}'")
                    If rows.Count <> 0 Then
                        Dim row As DataRow = rows.First
                        If Not row Is Nothing Then
                            row("status") = "Downloading"
                            row("downloadspeed") = progressSpeed
                            ' A value of -1 updates speed and status but leaves the stored
                            ' progress unchanged.
                            If progressPercentage <> -1 Then row("progress") = progressPercentage.ToString
                            If m_callbackList.Count > 0 Then callback.DownloadProgress(dlInfo.EntId, dlInfo.CatId, Convert.ToInt32(progressPercentage), dlInfo.LocalFile, progressSpeed)
                        End If
                    End If

                Catch ex As Exception
                    WriteToEventLog(ex.ToString, EventLogEntryType.Error)
                End Try
            End SyncLock
            counter = 0
        End If

    End Sub

    ''' <summary>
    ''' Chooses the largest unit the value reaches, with two decimals: 1,536 gives "1.50 KB" and
    ''' 1,048,576 gives "1.00 MB"; negative values and formatting errors give an empty string.
    ''' </summary>
    Public Function FormatBytes(ByVal BytesCaller As Long) As String
        Try
            Select Case BytesCaller
                Case Is >= 1099511627776
                    Return FormatNumber(BytesCaller / 1099511627776, 2) & " TB" ' TB
                Case 1073741824 To 1099511627775
                    Return FormatNumber(BytesCaller / 1073741824, 2) & " GB" ' GB
                Case 1048576 To 1073741823
                    Return FormatNumber(BytesCaller / 1048576, 2) & " MB" ' MB
                Case 1024 To 1048575
                    Return FormatNumber(BytesCaller / 1024, 2) & " KB" ' KB
                Case 0 To 1023
                    Return FormatNumber(BytesCaller, 2) & " bytes" ' bytes
                Case Else
                    Return ""
            End Select
        Catch
            Return ""
        End Try
    End Function

#End Region

End Class
End Namespace
