' Stand-in for the JRE's java.exe running the maker's manager.jar and stopprocessus.jar, which
' are not to be had. "-jar …manager.jar …" keeps running until stopped and records its process id
' beside this exe; "-jar …stopprocessus.jar" ends the manager stand-in so recorded. Only the end of
' the jar's path is read: the service joins it to its folder with a backslash, no separator here.

Module Java

    Function Main(ByVal args() As String) As Integer
        ' The service names this exe with backslashes, which are no separators to Mono.
        Dim pidFile As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, "/"c)), "manager.pid")
        Dim jar As String = If(args.Length >= 2 AndAlso args(0) = "-jar", args(1), "")

        If jar.EndsWith("manager.jar", StringComparison.OrdinalIgnoreCase) Then
            File.WriteAllText(pidFile, CStr(Process.GetCurrentProcess().Id))
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        ElseIf jar.EndsWith("stopprocessus.jar", StringComparison.OrdinalIgnoreCase) Then
            If File.Exists(pidFile) Then
                Try
                    Process.GetProcessById(CInt(File.ReadAllText(pidFile))).Kill()
                Catch ex As ArgumentException
                    ' the manager stand-in has already ended
                End Try
                File.Delete(pidFile)
            End If
            Return 0
        End If

        Console.Error.WriteLine("Error: Unable to access jarfile " & jar)
        Return 1
    End Function

End Module
