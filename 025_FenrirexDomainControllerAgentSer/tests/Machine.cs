using System.DirectoryServices;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Fenrirex.Core;
using Xunit;

namespace Fenrirex.DomainControllerAgent.Service.Tests;

/// <summary>
/// Every test class is in this collection, so the tests run one at a time. Its fixture points
/// Mono's machine registry at a folder of this test project, makes the folder of the agent's pipe,
/// starts the agent's process settings (Service.InitialiseProcess) and sets up the directory that
/// tools/directory.sh runs where nothing has yet.
/// </summary>
[CollectionDefinition("Machine")]
public class MachineCollection : ICollectionFixture<Machine>
{
}

public class Machine
{
    internal static readonly string Domain = Environment.GetEnvironmentVariable("FENRIREX_AD_DOMAIN") ?? "fenrirex.test";
    internal static readonly string DomainDn = "DC=" + Domain.Replace(".", ",DC=");
    internal const string Pipe = "/DomainControllerAgent/Service";
    internal static readonly string Folder = Path.GetDirectoryName(typeof(Machine).Assembly.Location);

    /// <summary>The checkout: the folder above this test's that holds the agent's start script.</summary>
    internal static readonly string Root = Path.GetFullPath(Path.Combine(Folder, "../../../../.."));

    public Machine()
    {
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Folder, "registry"));
        Directory.CreateDirectory(Path.GetDirectoryName(Pipe));
        Service.InitialiseProcess();
        Fenrirex.Tests.DirectorySetUp.SetUp(Domain);
    }

    /// <summary>An entry of the directory, bound as the given account (the administrator's when none).</summary>
    internal static DirectoryEntry Entry(string dn, string account = null, string password = null) =>
        new($"LDAP://{Environment.GetEnvironmentVariable("FENRIREX_LDAP_SERVER")}/{dn}", account, password, AuthenticationTypes.Secure);
}
