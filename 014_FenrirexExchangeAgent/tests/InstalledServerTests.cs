using System;
using System.Diagnostics;
using System.DirectoryServices;
using System.IO;
using System.Linq;
using System.Net.Http;
using Fenrirex.Core;
using Fenrirex.Tests;
using Xunit;

namespace Fenrirex.ExchangeAgent.Tests
{
    /// <summary>
    /// The agent's site beside the web service's (/Services), as tools/web.sh serves them, on a run
    /// folder (Mono's registry) of their own: with the installer's settings (tools/install.sh), not
    /// MachineRegistry's. The directory that tools/directory.sh runs is set up as the console does,
    /// and holds a new Fenrirex user, deleted at the end.
    /// </summary>
    public sealed class InstalledServer : IDisposable
    {
        static readonly string Domain = Environment.GetEnvironmentVariable("FENRIREX_AD_DOMAIN");
        readonly string _checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."));
        readonly string _entry;
        public readonly string Account, Address;

        public InstalledServer()
        {
            string run = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "installed");
            Directory.CreateDirectory(run);
            File.WriteAllText(Path.Combine(run, "web.apps"), $"/Services {_checkout}/020_FenrirexWebWebServiceApi/src\n/owa {_checkout}/014_FenrirexExchangeAgent/src\n");
            int port = DirectorySetUp.FreePort();
            Address = $"http://127.0.0.1:{port}/owa/api/";
            foreach (var setting in new[] { ("FENRIREX_RUN", run), ("FENRIREX_WEB_APPS", Path.Combine(run, "web.apps")), ("FENRIREX_HTTP_PORT", port.ToString()),
                ("FENRIREX_HTTPS_PORT", DirectorySetUp.FreePort().ToString()), ("FENRIREX_FASTCGI_PORT", DirectorySetUp.FreePort().ToString()) })
                Environment.SetEnvironmentVariable(setting.Item1, setting.Item2);
            Shell("tools/certificate.sh");
            DirectorySetUp.SetUp(Domain);
            string name = "owa-" + Guid.NewGuid().ToString("N").Substring(0, 6);
            _entry = $"LDAP://CN={name},CN=Users," + string.Join(",", Domain.Split('.').Select(part => "DC=" + part));
            using (var users = new DirectoryEntry(_entry.Replace($"CN={name},", "")))
            using (DirectoryEntry entry = users.Children.Add("CN=" + name, "user"))
            {
                entry.Properties["sAMAccountName"].Value = name;
                entry.CommitChanges();
            }
            Account = Environment.GetEnvironmentVariable("FENRIREX_AD_NETBIOS") + "\\" + name;
            using (var user = new User(Account))
            {
                user.LoadProtected();
                user.Enabled = true;
                user.Create();
            }
            Shell("tools/web.sh start");
        }

        void Shell(string command)
        {
            using (Process script = Process.Start(new ProcessStartInfo("bash", command) { WorkingDirectory = _checkout, UseShellExecute = false }))
            {
                script.WaitForExit();
                if (script.ExitCode != 0) throw new InvalidOperationException(command + " failed");
            }
        }

        public void Dispose()
        {
            Shell("tools/web.sh stop");
            using (var entry = new DirectoryEntry(_entry)) entry.DeleteTree();
        }
    }

    /// <summary>The logon settings of a Fenrirex user (014-J1), the server found where the installer's settings name it.</summary>
    [Collection("Machine")]
    public class InstalledServerTests : IClassFixture<InstalledServer>
    {
        readonly InstalledServer _server;

        public InstalledServerTests(InstalledServer server) => _server = server;

        [Fact]
        public void AFenrirexUserIsAnMfaUser()
        {
            using (var client = new HttpClient())
                Assert.Contains("\"isMfaUser\":true", client.GetStringAsync(_server.Address + "getsettings?" + Uri.EscapeDataString(_server.Account)).Result);
        }
    }
}
