' Holds one download's numeric ids plus its status, speed and progress as text.
Namespace DataSyncService
Public Class DownloadItem
    Property EntId As ULong
    Property CatId As ULong
    Property Status As String
    Property DownloadSpeed As String
    Property Progress As String
End Class
End Namespace
