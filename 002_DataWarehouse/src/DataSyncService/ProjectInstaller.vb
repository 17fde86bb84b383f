' Registers the program as a Windows service that runs under LocalSystem. The constructor
' configures both installers, and an after-install handler starts the service immediately instead
' of waiting for the delayed automatic start at boot.
Imports System.ComponentModel

Namespace DataSyncService
''' <summary>
''' Lets installer tools find this class and run its constructor during install.
''' </summary>
<RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Configuration.Install.Installer
    Dim process As ServiceProcess.ServiceProcessInstaller, service As ServiceProcess.ServiceInstaller
    Public Sub New()
        process = New ServiceProcess.ServiceProcessInstaller()
        With process
            .Account = ServiceProcess.ServiceAccount.LocalSystem
        End With

        service = New ServiceProcess.ServiceInstaller()
        With service
            .ServiceName = "CI Library Warehouse"
            .StartType = ServiceProcess.ServiceStartMode.Automatic
            .Description = "Manages data for CI Library Warehouse"
            .DelayedAutoStart = True


            AddHandler .AfterInstall, AddressOf ProjectInstaller_AfterInstall
        End With

        Me.Installers.Add(process)
        Me.Installers.Add(service)
    End Sub

    Private Sub ProjectInstaller_AfterInstall()
        ' Reuses the configured service name, so the controller targets the service that was just
        ' registered.
        Using sc As New ServiceProcess.ServiceController(service.ServiceName)
            sc.Start()
        End Using
    End Sub

End Class
End Namespace
