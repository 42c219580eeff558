using System;
using System.Diagnostics;
using System.DirectoryServices;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using Fenrirex.Core;
using Fenrirex.Tests;
using Xunit;

namespace Fenrirex.ExchangeAgent.Tests
{
    /// <summary>
    /// The agent's site beside the web service's (/Services), as tools/web.sh serves them, with the
    /// installer's settings (tools/install.sh names the server: this machine's web service), not
    /// MachineRegistry's. The directory is set up as the console does, and holds a new account that
    /// is a Fenrirex user with a paired phone and push on. The account is deleted and the closed port
    /// put back at the end.
    /// </summary>
    public sealed class InstalledServer : IDisposable
    {
        public const string Password = "Owa-Pass-1";
        static readonly string DomainDn = string.Join(",", Environment.GetEnvironmentVariable("FENRIREX_AD_DOMAIN").Split('.').Select(part => "DC=" + part));
        readonly string _checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../..")), _name = "owa-" + Guid.NewGuid().ToString("N").Substring(0, 6);
        public readonly string Account;
        public readonly HttpClient Client;

        public InstalledServer()
        {
            string run = AppDomain.CurrentDomain.BaseDirectory, apps = Path.Combine(run, "web.apps");
            File.WriteAllText(apps, $"/Services {_checkout}/020_FenrirexWebWebServiceApi/src\n/owa {_checkout}/014_FenrirexExchangeAgent/src\n");
            int port = MachineRegistry.ClosedPort();
            foreach (var setting in new[] { ("FENRIREX_RUN", run), ("MONO_EVENTLOG_TYPE", "local:" + Path.Combine(run, "eventlog")), ("FENRIREX_WEB_APPS", apps), ("FENRIREX_HTTP_PORT", port.ToString()),
                ("FENRIREX_HTTPS_PORT", MachineRegistry.ClosedPort().ToString()), ("FENRIREX_FASTCGI_PORT", MachineRegistry.ClosedPort().ToString()) })
                Environment.SetEnvironmentVariable(setting.Item1, setting.Item2);
            // As on a new machine: the installer names the server.
            using (var settings = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Registry.AuthenticationServerPath))
            {
                settings.DeleteValue("FenrirexServerNames", false);
                settings.Flush();
            }
            MachineRegistry.SetPolicy(disableDeviceless: 0, requireMfa: 0, enableAdPasswordless: 0, authenticationTechnology: 3);

            Shell("tools/certificate.sh");
            DirectorySetUp.SetUp(Environment.GetEnvironmentVariable("FENRIREX_AD_DOMAIN"));
            using (var users = new DirectoryEntry("LDAP://CN=Users," + DomainDn))
            using (DirectoryEntry entry = users.Children.Add("CN=" + _name, "user"))
            {
                entry.Properties["sAMAccountName"].Value = _name;
                entry.CommitChanges();
                entry.Invoke("SetPassword", Password);
                entry.Properties["userAccountControl"].Value = 0x200;
                entry.CommitChanges();
            }
            Account = Environment.GetEnvironmentVariable("FENRIREX_AD_NETBIOS") + "\\" + _name;
            using (var user = DirectorySetUp.NewFenrirexUser(Account))
            {
                user.AddTokenHardware(new Device { Enabled = true, DeviceType = DeviceTypes.Android, DeviceId = Guid.NewGuid().ToString("N"),
                                                   RegistrationType = TokenRegistrationType.Paired, PairingId = "pairing-" + _name });
                user.EnablePush();
                user.Save(true);
            }
            Shell("tools/web.sh start");
            Client = new HttpClient { BaseAddress = new Uri($"http://127.0.0.1:{port}/owa/api/") };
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
            Client.Dispose();
            Shell("tools/web.sh stop");
            MachineRegistry.SetValues(Registry.AuthenticationServerPath, "FenrirexServerPort", MachineRegistry.ClosedPort().ToString());
            using (var entry = new DirectoryEntry($"LDAP://CN={_name},CN=Users,{DomainDn}"))
                entry.DeleteTree();
        }
    }

    /// <summary>The agent's jobs that ask the server, found where the installer's settings name it.</summary>
    [Collection("Machine")]
    public class InstalledServerTests : IClassFixture<InstalledServer>
    {
        readonly InstalledServer _server;

        public InstalledServerTests(InstalledServer server) => _server = server;

        /// <summary>The logon settings of a Fenrirex user.</summary>
        [Fact]
        public void AFenrirexUserIsAnMfaUser()
        {
            Assert.Contains("\"isMfaUser\":true", _server.Client.GetStringAsync("getsettings?" + Uri.EscapeDataString(_server.Account)).Result);
        }

        /// <summary>Posts a step as the logon page does, with the client's cookies (one browser).</summary>
        string Step(string flow) =>
            _server.Client.PostAsync("dostep?" + Uri.EscapeDataString(_server.Account), new StringContent(flow, Encoding.UTF8)).Result.Content.ReadAsStringAsync().Result;

        static string FirstStep(string password) => "{\"flowStep\":\"\", \"flowStepUser\":\"\", \"flowStepData\":\"" + password + "\"}";

        /// <summary>
        /// The push sign-in: the first step has the server check the AD password. A browser
        /// with no push session goes on to the one-time code and is given a session; its next sign-in
        /// goes on to push, which the server starts and which stops at Core's MFA licence key (none here).
        /// </summary>
        [Fact]
        public void TheNextSignInFromTheSameBrowserGoesOnToPush()
        {
            Assert.Contains("\"flowError\":\"Invalid user or password\"", Step(FirstStep("Not-The-Password-1")));
            Assert.StartsWith("{\"flowError\":\"\", \"flowStep\":\"otc\"", Step(FirstStep(InstalledServer.Password)));
            string push = Step(FirstStep(InstalledServer.Password));
            Assert.StartsWith("{\"flowError\":\"\", \"flowStep\":\"push\"", push);

            // The page posts the answer back as the next step. The event is this step's, not one an earlier run left.
            DateTime since = DateTime.Now;
            Assert.Contains("\"flowError\":\"Invalid password\"", Step(push));
            var stopped = new System.Diagnostics.EventLog("Application").Entries.Cast<EventLogEntry>().Last(entry => entry.InstanceId == 4071 && entry.TimeGenerated >= since);
            Assert.Equal("A push request to a device failed: Object reference not set to an instance of an object", stopped.Message);
        }

        /// <summary>Where the policy asks for the AD password, a first step with none is refused.</summary>
        [Fact]
        public void AFirstStepWithoutAPasswordIsRefused()
        {
            Assert.Contains("\"flowError\":\"Invalid user or password\"", Step(FirstStep("")));
        }
    }
}
