using Fenrirex.DomainControllerAgent.COM;
using ServiceWire.NamedPipes;
using Xunit;

namespace Fenrirex.DomainControllerAgent.Service.Tests;

/// <summary>
/// The service as the Generic Host runs it: started, it loads its policies and
/// opens the DC component's pipe; stopped, it closes it. And the agent's policy it loads.
/// </summary>
[Collection("Machine")]
public class ServiceTests
{
    private const string PolicyKey = @"SOFTWARE\Policies\Fenrirex\Domain Controller Agent";

    [Fact]
    public async Task TheStartedServiceAnswersTheDCComponentOverItsPipeUntilItStops()
    {
        var service = new Service();
        await service.StartAsync(CancellationToken.None);
        try
        {
            for (var i = 0; i < 100 && !File.Exists(Machine.Pipe); i++) Thread.Sleep(100);
            using var client = new NpClient<FenrirexDCAgentCOM.IFenrirexDCAgent>(new NpEndPoint(Machine.Pipe, 5000));

            // The licensing stand-in refuses the PSM licence, so no rule of the policy runs and
            // the domain's own password policy decides; nor is there an MFA licence for the vault.
            Assert.True(client.Proxy.PasswordFilter("Administrator", "Administrator", "a", false));
            Assert.False(client.Proxy.PasswordChangeNotify("Administrator", Environment.GetEnvironmentVariable("FENRIREX_LDAP_PASSWORD")));
        }
        finally
        {
            await service.StopAsync(CancellationToken.None);
        }

        // A connection the closing host had already taken may still be accepted; the next is refused.
        Exception refused = null;
        for (var i = 0; i < 5 && refused == null; i++)
            refused = Record.Exception(() => new NpClient<FenrirexDCAgentCOM.IFenrirexDCAgent>(new NpEndPoint(Machine.Pipe, 1000)).Dispose());
        Assert.IsType<TimeoutException>(refused?.GetBaseException());
    }

    [Fact]
    public void ThePolicyKeepsValidServerNamesAndCapsItsTimes_AndTheServerManagerGetsThem()
    {
        using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(PolicyKey))
        {
            key.SetValue("DisableDomainControllerAgent", 1);
            key.SetValue("FenrirexServerNames", " server1.fenrirex.test, ,server1.fenrirex.test,not a name");
            key.SetValue("FenrirexServerRefreshTime", 5000);
            key.SetValue("FenrirexServerPort", "8444");
        }

        try
        {
            var policy = new DomainControllerAgentPolicy(new Logfile());
            policy.Load();
            var serverManagerPolicy = policy.ToAuthenticationServerManagerPolicy();

            Assert.True(policy.DisableDomainControllerAgent);
            Assert.Equal(["server1.fenrirex.test"], serverManagerPolicy.FenrirexServerNames);
            Assert.Equal(8444, serverManagerPolicy.FenrirexServerPort);
            Assert.Equal(TimeSpan.FromMinutes(1440), serverManagerPolicy.FenrirexServerRefreshTime);
            Assert.Equal(TimeSpan.FromSeconds(5), serverManagerPolicy.FenrirexServerAccessTimeout);
        }
        finally
        {
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(PolicyKey, false);
        }
    }
}
