Imports System.IO
Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' Every test class is in this collection, and its fixture does what the agent's installer does on
''' a desktop, in Mono's machine registry pointed at a folder of this test project: the agent's
''' program folder and its certificate (tools/certificate.sh), and the process and its log set up as
''' the service (023) sets them up.
''' </summary>
<CollectionDefinition("Agent")>
Public Class AgentCollection
    Implements ICollectionFixture(Of AgentMachine)
End Class

Public Class AgentMachine
    Public Const PolicyKey = "SOFTWARE\Policies\Fenrirex\WinDLA"

    Public Sub New()
        Dim run = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run")
        If IO.Directory.Exists(run) Then IO.Directory.Delete(run, True)
        IO.Directory.CreateDirectory(run)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(run, "registry"))
        Dim checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
        Using certificate = Process.Start(New ProcessStartInfo("bash", $"{checkout}/tools/certificate.sh ""Fenrirex Desktop Logon Agent Cert""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            certificate.WaitForExit()
        End Using
        Using settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Fenrirex\WinDLA")
            settings.SetValue("ProgramFolder", run & "/")
        End Using
        Core.Singleton.Initialise(New ProcessSettings(ProcessType.WinDLA))
        Common.InitialiseLog()
    End Sub
End Class
