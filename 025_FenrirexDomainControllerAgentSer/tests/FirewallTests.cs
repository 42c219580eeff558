using System.Diagnostics;
using System.Net;
using Xunit;

namespace Fenrirex.DomainControllerAgent.Service.Tests;

/// <summary>
/// The firewall step of the agent's timer run, as the README's start runs it: the servers
/// its policy names are let through to this machine's event log, in the rules the Windows
/// Firewall's stand-in keeps in the run folder.
/// </summary>
[Collection("Machine")]
public class FirewallTests
{
    private const string PolicyKey = @"SOFTWARE\Policies\Fenrirex\Domain Controller Agent";

    [Fact]
    public void TheStartedAgentLetsThePolicysServersReachTheEventLogOnItsFirstTimerRun()
    {
        var rules = Path.Combine(Machine.Folder, "firewall.rules");
        File.Delete(rules);
        using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(PolicyKey))
        {
            key.SetValue("FenrirexServerNames", "localhost");
            key.SetValue("FenrirexServerPort", Fenrirex.Tests.DirectorySetUp.FreePort().ToString());
            key.Flush();
        }

        // The agent's run folder is this test's, where its registry is.
        var start = new ProcessStartInfo(Path.Combine(Machine.Root, "025_FenrirexDomainControllerAgentSer", "dca.sh")) { UseShellExecute = false };
        start.EnvironmentVariables["FENRIREX_RUN"] = Machine.Folder;
        using var agent = Process.Start(start);
        try
        {
            // The first timer run comes 30 seconds after the start; the endpoint mapper's rule is written last.
            for (var i = 0; i < 90 && !(File.Exists(rules) && File.ReadAllText(rules).Contains("\tServiceName=RPCSS\t")); i++) Thread.Sleep(1000);
        }
        finally
        {
            agent.Kill();
            agent.WaitForExit();
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(PolicyKey, false);
        }

        var eventLog = File.ReadAllLines(rules).Single(rule => rule.Contains("\tServiceName=eventlog\t"));
        Assert.Contains("\tAction=Allow\t", eventLog);
        var addresses = eventLog.Split('\t').Single(field => field.StartsWith("RemoteAddresses=")).Substring(16).Split(',');
        Assert.Contains("127.0.0.1", addresses);
        Assert.All(addresses, address => Assert.True(IPAddress.IsLoopback(IPAddress.Parse(address))));
    }
}
