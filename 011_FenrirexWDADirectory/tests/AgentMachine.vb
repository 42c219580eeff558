Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Every test class is in this collection, and its fixture sets up what the agent's installer and
''' group policy set on a desktop, in Mono's machine registry pointed at a folder of this test
''' project: the agent's program folder and certificate (tools/certificate.sh), and one
''' Authentication Server at a port where nothing listens.
''' </summary>
<CollectionDefinition("Agent")>
Public Class AgentCollection
    Implements ICollectionFixture(Of AgentMachine)
End Class

Public Class AgentMachine
    Public Const PolicyKey = "SOFTWARE\Policies\Fenrirex\Windows Desktop Agent"

    Public Sub New()
        Dim run = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run")
        If IO.Directory.Exists(run) Then IO.Directory.Delete(run, True)
        IO.Directory.CreateDirectory(run)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(run, "registry"))
        Dim checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
        Using certificate = Process.Start(New ProcessStartInfo("bash", $"{checkout}/tools/certificate.sh ""Windows Desktop Agent Cert""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            certificate.WaitForExit()
        End Using
        Dim unused As New TcpListener(IPAddress.Loopback, 0)
        unused.Start()
        unused.Stop()
        Using settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Fenrirex\Windows Desktop Agent"),
              policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(PolicyKey)
            settings.SetValue("ProgramFolder", run & "/")
            policy.SetValue("FenrirexServerNames", "localhost")
            policy.SetValue("FenrirexServerPort", CType(unused.LocalEndpoint, IPEndPoint).Port.ToString())
        End Using
        Common.InitialiseLog()
    End Sub
End Class
