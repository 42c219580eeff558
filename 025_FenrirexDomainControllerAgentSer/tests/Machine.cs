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
        SetUpDirectory();
    }

    /// <summary>
    /// What the console's directory and certificate wizards do on a directory that holds no
    /// server certificate yet: the Fenrirex groups and storage, and the settings with the
    /// certificate tools/certificate.sh made and a new key secured by it.
    /// </summary>
    private static void SetUpDirectory()
    {
        var connection = Singleton.Instance().Connection;
        var settings = new GlobalSettings();
        if (connection.DirectoryConfigured()) settings.Load();
        if (!string.IsNullOrEmpty(settings.FenrirexServerCertificate)) return;

        if (!settings.LoadedBasic) settings.LoadDefaultSettings();
        using (var certificate = new AsymmetricCrypto())
        {
            certificate.FromThumbprint(File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("FENRIREX_RUN"), "server-certificate.thumbprint")).Trim());
            settings.FenrirexServerCertificate = certificate.GetBase64Cert(X509ContentType.Cert);
            settings.SecuredSymmetricKey = certificate.EncryptString(SymmetricCrypto.CreateEncryptionKeyString());
        }
        var output = new StringBuilder();
        Assert.True(connection.InitialiseDirectory(Domain, settings, output), output.ToString());
        settings.Save();
    }

    /// <summary>An entry of the directory, bound as the given account (the administrator's when none).</summary>
    internal static DirectoryEntry Entry(string dn, string account = null, string password = null) =>
        new($"LDAP://{Environment.GetEnvironmentVariable("FENRIREX_LDAP_SERVER")}/{dn}", account, password, AuthenticationTypes.Secure);
}
