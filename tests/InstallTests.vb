Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>The installers of the built exe, run through System.Configuration.Install as installutil runs them.</summary>
Public Class InstallTests

    <Fact>
    Public Sub InstallsAndUninstallsTheServiceUnderItsOwnName()
        ' installutil's way: every type of the exe marked RunInstaller(True), under one parent.
        Dim host As New Installer()
        host.Context = New InstallContext()
        For Each type In GetType(MonService).Assembly.GetTypes()
            If type.GetCustomAttributes(GetType(RunInstallerAttribute), False).Cast(Of RunInstallerAttribute)().Any(Function(a) a.RunInstaller) Then
                host.Installers.Add(CType(Activator.CreateInstance(type), Installer))
            End If
        Next
        Dim state As New Hashtable()
        host.Install(state)
        host.Commit(state)
        host.Uninstall(state)

        Dim installer = host.Installers.OfType(Of MyProjectInstaller)().Single().Installers.OfType(Of ServiceProcess.ServiceInstaller)().Single()
        Assert.Equal(New MonService().ServiceName, installer.ServiceName)
    End Sub

End Class
