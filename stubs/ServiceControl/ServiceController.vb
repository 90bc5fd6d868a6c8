' Stand-in for System.ServiceProcess.ServiceController, which Mono does not implement on Unix
' (setting ServiceName throws). There is no service control manager here: the service runs under
' mono-service, which stops it (OnStop, then exit) on SIGTERM, so Stop sends that to this process.
' Compiled into the services that use it on non-Windows.
Namespace Global.System.ServiceProcess
    Public Class ServiceController
        Public ServiceName As String

        Public Sub [Stop]()
            Diagnostics.Process.Start("kill", "-TERM " & Diagnostics.Process.GetCurrentProcess().Id).WaitForExit()
        End Sub
    End Class
End Namespace
