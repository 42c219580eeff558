Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' The test classes share one collection, so they run one at a time (the service's pipes are one
''' socket path per machine), and its fixture points the run folder, Mono's machine registry and
''' event log at folders of this test project before any test reads them.
''' </summary>
<CollectionDefinition("Agent")>
Public Class AgentCollection
    Implements ICollectionFixture(Of TestMachine)
End Class

Public Class TestMachine
    Public Sub New()
        Dim run = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run")
        If Directory.Exists(run) Then Directory.Delete(run, True)
        Environment.SetEnvironmentVariable("FENRIREX_RUN", run)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(run, "registry"))
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(run, "eventlog"))
    End Sub
End Class

''' <summary>
''' The agent service started as the README starts it (wda.sh runs its Sub Main), from a shell whose
''' NIS domain is the machine's own "(none)" as a user's is, with the group policy a test machine
''' has: safe-mode logons enabled and the one Authentication Server at a port where nothing
''' listens. Stopped when the class's tests are done.
''' </summary>
Public Class RunningAgent
    Implements IDisposable

    Private ReadOnly _service As Process

    Public Sub New()
        Me.New("localhost", RunningSite.FreePort().ToString())
    End Sub

    ''' <summary>The agent with its Authentication Server at this name and port.</summary>
    Friend Sub New(serverName As String, serverPort As String)
        Using policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Fenrirex\Windows Desktop Agent")
            policy.SetValue("FenrirexServerNames", serverName)
            policy.SetValue("FenrirexServerPort", serverPort)
            policy.SetValue("EnableOTPinSafeMode", 1)
        End Using
        Dim checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
        _service = Process.Start(New ProcessStartInfo("unshare", $"--uts sh -c ""domainname '(none)' && exec bash {checkout}/002_FenrirexWDAService/wda.sh""") With {.UseShellExecute = False})
        ' ServiceOperational answers 1 or 2 from the service; the client's own fallback is 0.
        Dim started = Stopwatch.StartNew()
        While New ServiceNamedPipe().ServiceOperational() = 0
            If _service.HasExited OrElse started.Elapsed > TimeSpan.FromSeconds(90) Then Throw New TimeoutException("The agent service did not open its pipe.")
            Threading.Thread.Sleep(500)
        End While
        ' Mono writes a process's registry changes to disk 3 seconds after they are made.
        Threading.Thread.Sleep(4000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _service.HasExited Then _service.Kill()
        _service.WaitForExit()
    End Sub

End Class
