Imports System.ServiceModel

Namespace DataSyncService
''' <summary>
''' Contract of the service. A client registers first; the callback channel it registers with
''' receives the progress of the long jobs, which is why those run as one-way calls; the short ones
''' answer when they are done.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, CallbackContract:=GetType(IService1DuplexCallback))>
Public Interface IDataSync
    <OperationContract()> Function Register(systemName As String) As String
    <OperationContract(IsOneWay:=True)> Sub CachedRefresh()
    <OperationContract()> Sub Disconnect(systemName As String)
    <OperationContract()> Sub Logout()
    <OperationContract(IsOneWay:=True)> Sub GetData()
    <OperationContract(IsOneWay:=True)> Sub Download(status As String, status_schema As String)
    <OperationContract(IsOneWay:=True)> Sub CancelDownload()
    <OperationContract()> Sub SetCatalogStatus(catalog_ids As String, status_number As Integer)
    <OperationContract()> Function GetSettings() As Dictionary(Of String, String)
    <OperationContract()> Sub SaveSettings(mysettings As Dictionary(Of String, String))
    <OperationContract(IsOneWay:=True)> Sub RemoveCatalogs(catalogs As String, force As Boolean)
    <OperationContract(IsOneWay:=True)> Sub RepairData(arg As String)
    <OperationContract()> Sub MakeBusy()
    <OperationContract()> Function CheckDeprecation() As String
    <OperationContract()> Function CheckDeprecationInfo() As String
    <OperationContract()> Function SignIn(data As String) As Boolean
End Interface

''' <summary>
''' Calls the service makes on a registered client.
''' </summary>
Public Interface IService1DuplexCallback
    <OperationContract(IsOneWay:=True)> Sub ImportProgress(entid As String, catid As String, progress As Integer, filename As String)
    <OperationContract(IsOneWay:=True)> Sub TotalProgress(current As Integer, total As Integer, filename As String, entid As String, catid As String, status As String)
    <OperationContract(IsOneWay:=True)> Sub ImportsComplete(total As Integer)
    <OperationContract(IsOneWay:=True)> Sub PushData(xml As String, schema As String)
    <OperationContract(IsOneWay:=True)> Sub isBusy(busy As Boolean)
    <OperationContract(IsOneWay:=True)> Sub BusyMessage(message As String)
    <OperationContract(IsOneWay:=True)> Sub DownloadProgress(entid As String, catid As String, progress As Integer, filename As String, speed As String)
End Interface
End Namespace
