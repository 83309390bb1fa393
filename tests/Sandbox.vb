''' <summary>
''' A folder of the test's own holding a JRE (the java.exe stand-in in bin), a PostgreSQL folder
''' with bin and a manager folder, all three with spaces in their names, an event log and the lock
''' file, with the registry of the whole test run pointed at by MONO_REGISTRY_PATH.
''' </summary>
Friend Class Sandbox
    Implements IDisposable

    Public Shared ReadOnly Output As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "vtp-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Jre As String = Path.Combine(Root, "jre 8")
    Public ReadOnly Postgre As String = Path.Combine(Root, "pgsql 15")
    Public ReadOnly Manager As String = Path.Combine(Root, "vtp manager")
    Public ReadOnly ManagerPidFile As String = Path.Combine(Jre, "bin", "manager.pid")
    Private ReadOnly LockFile As String = Path.Combine(Root, "service.lock")
    Private ReadOnly EventLogFolder As String = Path.Combine(Root, "eventlog")
    Private servicePid As Integer

    Shared Sub New()
        ' Read once by Mono, at the first use of the registry in this process.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "vtp-registry-" & Guid.NewGuid().ToString("N")))
    End Sub

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Jre, "bin"))
        Directory.CreateDirectory(Path.Combine(Postgre, "bin"))
        Directory.CreateDirectory(Manager)
        File.Copy(Path.Combine(Output, "java.exe"), Path.Combine(Jre, "bin", "java.exe"))
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE", False)
    End Sub

    ''' <summary>Writes the values under HKLM\key; Nothing leaves a value out.</summary>
    Public Sub SetPaths(ByVal key As String, ByVal jreChemin As String, ByVal postgreChemin As String, ByVal vtpChemin As String)
        Using values = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key)
            If jreChemin IsNot Nothing Then values.SetValue("jre-chemin", jreChemin)
            If postgreChemin IsNot Nothing Then values.SetValue("postgre-chemin", postgreChemin)
            If vtpChemin IsNot Nothing Then values.SetValue("vtp-chemin", vtpChemin)
        End Using
    End Sub

    ''' <summary>Starts the built service as its users do, and returns its process id.</summary>
    Public Function StartService() As Integer
        Dim start As New ProcessStartInfo("mono-service", "-l:" & LockFile & " " & Path.Combine(Output, "WindowsServiceTutorial.exe"))
        start.UseShellExecute = False
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH")
        start.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & EventLogFolder
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Process.Start(start).WaitForExit()
        Assert.True(WaitFor(Function() File.Exists(LockFile) AndAlso File.ReadAllText(LockFile).Trim() <> "", 20), "no lock file")
        servicePid = CInt(File.ReadAllText(LockFile))
        Return servicePid
    End Function

    ''' <summary>True once an event log entry holds the text.</summary>
    Public Function Logged(ByVal text As String) As Boolean
        Return Directory.Exists(EventLogFolder) AndAlso Directory.GetFiles(EventLogFolder, "*.log", SearchOption.AllDirectories).Any(Function(f) File.ReadAllText(f).Contains(text))
    End Function

    ''' <summary>The process id that the manager stand-in recorded, or 0.</summary>
    Public Function ManagerPid() As Integer
        Return If(File.Exists(ManagerPidFile), CInt(File.ReadAllText(ManagerPidFile)), 0)
    End Function

    Public Shared Function IsRunning(ByVal pid As Integer) As Boolean
        ' An ended process that no one has reaped yet keeps its folder but has no command line.
        Try
            Return pid > 0 AndAlso File.ReadAllText("/proc/" & pid & "/cmdline") <> ""
        Catch ex As IOException
            Return False ' ended and reaped
        End Try
    End Function

    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > deadline Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

    Public Shared Sub Signal(ByVal pid As Integer, ByVal name As String)
        Process.Start("kill", "-" & name & " " & pid).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each pid In {servicePid, ManagerPid()}
            If IsRunning(pid) Then
                Signal(pid, "KILL")
                WaitFor(Function() Not IsRunning(pid), 10)
            End If
        Next
        Directory.Delete(Root, True)
    End Sub
End Class
