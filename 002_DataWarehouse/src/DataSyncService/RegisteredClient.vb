Namespace DataSyncService
''' <summary>
''' One connected client's machine name, IP address, duplex callback channel and connection time.
''' </summary>
Public Class RegisteredClient
    Public Property SystemName As String
    Public Property IPAddress As String
    Public Property CallBack As IService1DuplexCallback
    Public Property ConnectedAt As Date
End Class
End Namespace
