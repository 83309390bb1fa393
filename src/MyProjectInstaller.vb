Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' Found by the install tool through RunInstaller(True); registers one service that starts
''' automatically and runs as LocalSystem.
''' </summary>
<RunInstaller(True)> Public Class MyProjectInstaller
    Inherits Installer

    Private monServiceInstaller As System.ServiceProcess.ServiceInstaller
    Private monProcessInstaller As System.ServiceProcess.ServiceProcessInstaller

    Public Sub New()
        MyBase.New()

        'Instantiate installers for process and services. 

        monProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        monServiceInstaller = New System.ServiceProcess.ServiceInstaller()

        'The service runs under the system account. 

        monProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem

        'The service is started automatically.

        monServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic

        'ServiceName must equal those on ServiceBase derived classes. 

        monServiceInstaller.ServiceName = "vtp-manager"
        ' Both names must stay equal to the ServiceName set in MonService, or the installed
        ' service will not match the one that runs.
        monServiceInstaller.DisplayName = "vtp-manager"

        'Add installers to collection. Order is not important.

        Installers.Add(monServiceInstaller)
        Installers.Add(monProcessInstaller)
    End Sub
End Class
