Public Class DownloadCompletedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Gets the size of the file downloaded
    ''' </summary>
    Public Property DownloadedSize As Long
        Get
            Return _downloadedSize
        End Get
        Private Set(value As Long)
            _downloadedSize = value
        End Set
    End Property
    Private _downloadedSize As Long

    ''' <summary>
    ''' Gets the total size of the file
    ''' </summary>
    Public Property TotalSize As Long
        Get
            Return _totalSize
        End Get
        Private Set(value As Long)
            _totalSize = value
        End Set
    End Property
    Private _totalSize As Long

    ''' <summary>
    ''' Gets the Error which interrupted the download if any occured.
    ''' </summary>
    Public Property [Error] As Exception
        Get
            Return _error
        End Get
        Private Set(value As Exception)
            _error = value
        End Set
    End Property
    Private _error As Exception

    ''' <summary>
    ''' Gets the total time spent downloading the file
    ''' </summary>
    Public Property TotalTime As TimeSpan
        Get
            Return _totalTime
        End Get
        Private Set(value As TimeSpan)
            _totalTime = value
        End Set
    End Property
    Private _totalTime As TimeSpan

    ''' <summary>
    ''' Gets the downloaded file's absolute path.
    ''' </summary>
    Public Property DownloadedFile As IO.FileInfo
        Get
            Return _downloadedFile
        End Get
        Private Set(value As IO.FileInfo)
            _downloadedFile = value
        End Set
    End Property
    Private _downloadedFile As IO.FileInfo

    Public Sub New(downloadedFile As IO.FileInfo, downloadedSize As Long, totalSize As Long, totalTime As TimeSpan, ex As Exception)
        Me.DownloadedFile = downloadedFile
        Me.DownloadedSize = downloadedSize
        Me.TotalSize = totalSize
        Me.TotalTime = totalTime
        Me.Error = ex
    End Sub
End Class
