''' <summary>The timer's tick, run on MonService itself with the start strings that OnStart sets.</summary>
Public Class WatchdogTests

    <Fact>
    Public Sub TickStartsAMissingManagerOnlyPastTheDeadline()
        Using box As New Sandbox()
            Dim service As New MonService()
            service.vIntervaleRelanceProcess = 2
            service.vChaineDemarrageManager1 = box.Jre & "\bin\java.exe"
            service.vChaineDemarrageManager2 = "-jar """ & box.Manager & "\manager.jar"" """ & box.Manager & """ """ & box.Jre & "\bin\\"" """ & box.Postgre & "\bin"""
            Dim onTimedEvent = GetType(MonService).GetMethod("OnTimedEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

            ' Missing before the deadline: nothing starts and the deadline stays.
            Dim deadline = Now.AddMinutes(1)
            service.vDateHeureProchaineFois = deadline
            onTimedEvent.Invoke(service, {Nothing})
            Assert.Equal(deadline, service.vDateHeureProchaineFois)
            Assert.False(File.Exists(box.ManagerPidFile), "started before the deadline")

            ' Missing past the deadline: started again, and the deadline moves on.
            service.vDateHeureProchaineFois = Now.AddMinutes(-1)
            onTimedEvent.Invoke(service, {Nothing})
            Assert.True(service.vDateHeureProchaineFois > Now.AddMinutes(1), "deadline not moved on")
            Dim manager = box.ManagerPid()
            Assert.True(Sandbox.IsRunning(manager), "not started again")

            ' Running past the deadline: the deadline moves on and nothing more starts.
            service.vDateHeureProchaineFois = Now.AddMinutes(-1)
            onTimedEvent.Invoke(service, {Nothing})
            Assert.True(service.vDateHeureProchaineFois > Now.AddMinutes(1), "deadline not moved on")
            Assert.Equal(manager, box.ManagerPid())
        End Using
    End Sub

End Class
