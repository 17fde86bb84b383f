Public Class DownloadProgressChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Gets how many bytes has been stored 
    ''' </summary>
    Public Property ReceivedSize As Long
        Get
            Return _receivedSize
        End Get
        Private Set(value As Long)
            _receivedSize = value
        End Set
    End Property
    Private _receivedSize As Long


    ''' <summary>
    ''' Get the Total file size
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
    ''' Gets the Current DownloadSpeed 
    ''' </summary>
    Public Property DownloadSpeed As Integer
        Get
            Return _downloadSpeed
        End Get
        Private Set(value As Integer)
            _downloadSpeed = value
        End Set
    End Property
    Private _downloadSpeed As Integer

    Public Sub New(receivedSize As Long, totalSize As Long, downloadSpeed As Integer)
        Me.ReceivedSize = receivedSize
        Me.TotalSize = totalSize
        Me.DownloadSpeed = downloadSpeed
    End Sub
End Class
