<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The service run as its users run it, under mono-service.</summary>
Public Class ServiceTests

    Private Const Started As String = "Le démarrage de manager.jar a été effectué et a réussi."

    <Fact>
    Public Sub StartLaunchesTheManagerAndStopEndsIt()
        Using box As New Sandbox()
            box.SetPaths("SOFTWARE\evbevel-vtp", box.Jre, box.Postgre, box.Manager)
            Dim service = box.StartService()

            Assert.True(Sandbox.WaitFor(Function() box.Logged(Started), 30), "no start entry")
            Dim manager = box.ManagerPid()
            Assert.True(Sandbox.IsRunning(manager), "no manager stand-in runs")

            Sandbox.Signal(service, "TERM")
            Assert.True(Sandbox.WaitFor(Function() box.Logged("L'arrêt de manager.jar a été effectué et a réussi."), 30), "no stop entry")
            Assert.True(Sandbox.WaitFor(Function() Not Sandbox.IsRunning(manager), 10), "the manager stand-in still runs")
        End Using
    End Sub

    <Fact>
    Public Sub MissingPathEndsTheServiceWithoutStartingJava()
        Using box As New Sandbox()
            ' jre-chemin left out, vtp-chemin naming no folder.
            box.SetPaths("SOFTWARE\evbevel-vtp", Nothing, box.Postgre, Path.Combine(box.Root, "nowhere"))
            Dim service = box.StartService()

            Assert.True(Sandbox.WaitFor(Function() box.Logged("Impossible de démarrer manager.jar, "), 30), "no error entry")
            Assert.True(Sandbox.WaitFor(Function() Not Sandbox.IsRunning(service), 10), "the service still runs")
            Assert.False(File.Exists(box.ManagerPidFile), "java.exe was started")
        End Using
    End Sub

    <Fact>
    Public Sub Wow6432NodeValuesComeBeforeThePlainKey()
        Using box As New Sandbox()
            Dim plainManager = Path.Combine(box.Root, "plain")
            Directory.CreateDirectory(plainManager)
            ' The Wow6432Node key has no jre-chemin, so that one comes from the plain key.
            box.SetPaths("SOFTWARE\Wow6432Node\evbevel-vtp", Nothing, box.Postgre, box.Manager)
            ' The plain key's postgre-chemin names no folder and its vtp-chemin differs, so a
            ' start that used either would show in the logged command.
            box.SetPaths("SOFTWARE\evbevel-vtp", box.Jre, Path.Combine(box.Root, "nowhere"), plainManager)
            box.StartService()

            Assert.True(Sandbox.WaitFor(Function() box.Logged(Started), 30), "no start entry")
            ' The command joins paths with backslashes, and box.Manager in it proves the
            ' Wow6432Node value won.
            Assert.True(box.Logged("Commande utilisée : " & box.Jre & "\bin\java.exe -jar """ & box.Manager & "\manager.jar"" "))
        End Using
    End Sub

End Class
