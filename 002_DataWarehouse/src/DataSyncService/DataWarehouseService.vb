Imports System.ServiceModel
Imports System.ServiceProcess

Namespace DataSyncService
''' <summary>
''' The Windows service "CI Library Warehouse". It hosts one DataSyncService instance on the
''' endpoint that App.config names (system.serviceModel).
''' </summary>
Public Class DataWarehouseService
    Inherits ServiceBase

    Private myService As DataSyncService
    Private myHost As ServiceHost

    Public Sub New()
        Me.ServiceName = "CI Library Warehouse"
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New DataWarehouseService)
    End Sub

    ''' <summary>
    ''' The first argument ("-rd" removes all data and exits) is handed to the service class.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        myService = New DataSyncService(If(args.Length > 0, args(0), ""))
        myHost = New ServiceHost(myService)
        myHost.Open()
        WriteToEventLog("Listening on " & String.Join(", ", myHost.Description.Endpoints.Select(Function(ep) ep.Address.ToString)), EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
    End Sub

    Protected Overrides Sub OnStop()
        If myHost IsNot Nothing Then
            Try
                myHost.Close(TimeSpan.FromSeconds(5))
            Catch ex As Exception
                myHost.Abort()
            End Try
        End If
        If myService IsNot Nothing Then myService.Dispose()
        WriteToEventLog("Service stopped", EventLogEntryType.Information, "CI Library Warehouse", "LanleVel Service", False)
    End Sub
End Class
End Namespace
