using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.DirectoryServices;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Sockets;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Fenrirex.Core;
using Fenrirex.Tests;
using static Fenrirex.Tests.DirectorySetUp;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Fenrirex.Web.Admin.Tests
{
    [CollectionDefinition("Admin")]
    public class AdminCollection : ICollectionFixture<AdminSite> { }

    /// <summary>
    /// The admin portal as the README starts it (tools/web.sh), on free ports and with a run folder
    /// of this test project (Mono's registry, logs), after the installer's and the console's part:
    /// tools/install.sh, the directory set up where nothing has yet (the one tools/directory.sh
    /// runs), and the mail server's stand-in (tools/servers.sh) in the global settings; the server
    /// service's licence channel answers as an unlicensed server does. The site is
    /// started again when a test asks for another logon technology; the accounts made are deleted
    /// and the settings changed put back at the end.
    /// </summary>
    public sealed class AdminSite : IDisposable
    {
        public const string Password = "Wmp-Pass-1", Pin = "2468";
        public static readonly string Domain = Environment.GetEnvironmentVariable("FENRIREX_AD_DOMAIN");
        static readonly string DomainDn = string.Join(",", Domain.Split('.').Select(part => "DC=" + part));

        readonly string _checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."));
        readonly string _run = Guid.NewGuid().ToString("N").Substring(0, 6);
        readonly List<string> _accounts = new List<string>();
        readonly Dictionary<string, object> _original;
        readonly ServiceWire.NamedPipes.NpHost _licenceChannel = new ServiceWire.NamedPipes.NpHost("/Fenrirex/Service/LicenceChannel");
        PortalLogonTechnologies? _technology;

        /// <summary>The portal over HTTP on loopback: .../Admin/</summary>
        public readonly string Address;

        public AdminSite()
        {
            string run = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run"), site = Path.Combine(_checkout, "019_Admin", "src");
            Directory.CreateDirectory(run);
            File.WriteAllText(Path.Combine(run, "web.apps"), "/Admin " + site + "\n");
            int port = FreePort();
            foreach (var setting in new Dictionary<string, string> {
                ["FENRIREX_RUN"] = run, ["MONO_REGISTRY_PATH"] = Path.Combine(run, "registry"), ["FENRIREX_WEB_APPS"] = Path.Combine(run, "web.apps"),
                ["FENRIREX_HTTP_PORT"] = port.ToString(), ["FENRIREX_HTTPS_PORT"] = FreePort().ToString(), ["FENRIREX_FASTCGI_PORT"] = FreePort().ToString() })
                Environment.SetEnvironmentVariable(setting.Key, setting.Value);
            Address = $"http://127.0.0.1:{port}/Admin/";

            Shell("tools/install.sh"); // the installer's part, which tools/web.sh does again at each start
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Policies\Fenrirex\Password Policy"))
            {
                key.SetValue("EnablePasswordPolicy", 1); // the password policy as its group policy sets it
                key.Flush();
            }
            Directory.CreateDirectory("/Fenrirex/Service");
            _licenceChannel.AddService<IWindowsServiceLicenceChannel>(new RefusingLicenceChannel());
            _licenceChannel.Open();
            Shell("tools/certificate.sh");
            DirectorySetUp.SetUp(Domain);
            var options = new Dictionary<string, object> {
                ["SMTPServer1"] = "127.0.0.1", ["SMTPPort1"] = Environment.GetEnvironmentVariable("FENRIREX_SMTP_PORT"), ["SMTPFromAddress"] = "mfa@fenrirex.test" };
            GlobalSettings current = Singleton.Instance().GetGlobalSettingsNoCache();
            _original = options.Keys.Concat(new[] { "WmpLogonTechnology" }).ToDictionary(name => name, name => typeof(GlobalSettings).GetProperty(name).GetValue(current));
            ChangeSettings(options);
        }

        /// <summary>Serves the portal with this logon technology (WmpLogonTechnology), which the site reads once.</summary>
        public void Serve(PortalLogonTechnologies technology)
        {
            if (_technology == technology) return;
            ChangeSettings(new Dictionary<string, object> { ["WmpLogonTechnology"] = technology });
            Shell("tools/web.sh stop && tools/web.sh start");
            _technology = technology;
        }

        /// <summary>A new directory account (password <see cref="Password"/>, mail address), in the role if one is given, as the console adds members.</summary>
        public string NewAccount(string name, Roles role = Roles.None)
        {
            string account = name + "-" + _run + "-" + _accounts.Count;
            using (var users = new DirectoryEntry("LDAP://CN=Users," + DomainDn))
            using (DirectoryEntry entry = users.Children.Add("CN=" + account, "user"))
            {
                entry.Properties["sAMAccountName"].Value = account;
                entry.Properties["givenName"].Value = name;
                entry.Properties["sn"].Value = "Run" + _run + _accounts.Count;
                entry.Properties["mail"].Value = account + "@fenrirex.test";
                entry.CommitChanges();
                _accounts.Add(account);
                entry.Invoke("SetPassword", Password);
                entry.Properties["userAccountControl"].Value = 0x200;
                entry.CommitChanges();
            }
            if (role != Roles.None)
                AddToRole(account, role);
            return account;
        }

        /// <summary>Makes the account a member of the role's group, the one whose GUID the settings keep, as an administrator does in the directory.</summary>
        public static void AddToRole(string account, Roles role, bool remove = false)
        {
            GlobalSettings settings = Singleton.Instance().GetGlobalSettingsNoCache();
            var guid = new Guid(role == Roles.Administrators ? settings.GUIDAdministrators : settings.GUIDOperators);
            string filter = "(objectGUID=" + string.Concat(guid.ToByteArray().Select(b => "\\" + b.ToString("X2"))) + ")";
            using (var root = new DirectoryEntry("LDAP://" + DomainDn))
            using (var searcher = new DirectorySearcher(root) { Filter = filter })
            using (DirectoryEntry group = searcher.FindOne().GetDirectoryEntry())
                group.Invoke(remove ? "Remove" : "Add", $"LDAP://CN={account},CN=Users,{DomainDn}");
        }

        /// <summary>
        /// A new directory account that is a Fenrirex user, as the console makes one: enabled and
        /// always valid, PINpass with PIN <see cref="Pin"/> and its codes sent by e-mail as they are
        /// asked for, PINgrid (6 squares) and PINphrase.
        /// </summary>
        public User NewUser(string name, Roles role = Roles.None)
        {
            string account = NewAccount(name, role);
            var user = Reload(account);
            user.Create();
            user.LoadProtected();
            user.Enabled = true;
            user.ValidFrom = new DateTime(1753, 1, 1);
            user.ValidTo = new DateTime(9998, 12, 31);
            user.PinGridProvision(6, "", true);
            user.PinPhraseProvision("", 4);
            user.PinPassProvision(Pin, false, 6);
            user.PinPassDelivery = DeliveryMethods.Email;
            user.PinPassQueueType = QueueOptions.RealTime;
            user.PinGridMIPMustChange = user.PinPhraseAnswersMustChange = user.PinPassPINMustChange = false;
            user.Save();
            return Reload(account);
        }

        /// <summary>The user read again from the directory.</summary>
        public static User Reload(string account)
        {
            var user = new User(account);
            user.LoadProtected();
            return user;
        }

        /// <summary>The last message the mail server's stand-in kept for the address, once it came.</summary>
        public static string Mail(string address)
        {
            string folder = Path.Combine(Environment.GetEnvironmentVariable("FENRIREX_MAIL_DIR"), address.ToLower());
            for (int i = 0; i < 100; i++)
            {
                string message = Directory.Exists(folder) ? Directory.GetFiles(folder).OrderBy(File.GetLastWriteTimeUtc).LastOrDefault() : null;
                if (message != null && new FileInfo(message).Length > 0) return File.ReadAllText(message);
                Thread.Sleep(100);
            }
            throw new TimeoutException("No mail came for " + address);
        }

        void Shell(string command)
        {
            using (Process script = Process.Start(new ProcessStartInfo("bash", "-c \"" + command + "\"") { WorkingDirectory = _checkout, UseShellExecute = false }))
            {
                script.WaitForExit();
                if (script.ExitCode != 0) throw new InvalidOperationException(command + " failed");
            }
        }

        public void Dispose()
        {
            Shell("tools/web.sh stop");
            foreach (string account in _accounts)
                using (var entry = new DirectoryEntry($"LDAP://CN={account},CN=Users,{DomainDn}"))
                    entry.DeleteTree();
            ChangeSettings(_original);
            _licenceChannel.Dispose();
        }
    }

    /// <summary>A person's browser on the portal: its cookies, the login form and the pages' page methods.</summary>
    public sealed class Browser : IDisposable
    {
        readonly HttpClient _client;

        public Browser(AdminSite site) =>
            _client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer(), AllowAutoRedirect = false }) { BaseAddress = new Uri(site.Address) };

        public HttpResponseMessage Get(string path) => _client.GetAsync(path).Result;

        /// <summary>Signs in on the login page as its form posts back; true when it sends the browser on to the portal.</summary>
        public bool SignIn(string account, string password)
        {
            string form = Get("Login.aspx").Content.ReadAsStringAsync().Result;
            var fields = new FormUrlEncodedContent(new Dictionary<string, string> {
                ["__VIEWSTATE"] = Regex.Match(form, "id=\"__VIEWSTATE\" value=\"([^\"]*)\"").Groups[1].Value,
                ["username"] = account, ["password"] = password });
            HttpResponseMessage response = _client.PostAsync("Login.aspx", fields).Result;
            return response.StatusCode == HttpStatusCode.Found && response.Headers.Location.OriginalString.EndsWith("Default.aspx");
        }

        /// <summary>Calls a page method as the pages' script does; its result, or the error's message as an exception.</summary>
        public JToken Call(string method, object arguments = null, string page = "Default.aspx")
        {
            var body = new StringContent(JsonConvert.SerializeObject(arguments ?? new { }), Encoding.UTF8, "application/json");
            using (HttpResponseMessage response = _client.PostAsync(page + "/" + method, body).Result)
            {
                string text = response.Content.ReadAsStringAsync().Result;
                if (!response.IsSuccessStatusCode)
                    throw new HttpRequestException((int)response.StatusCode + " " + (text.StartsWith("{") ? (string)JObject.Parse(text)["Message"] : text));
                return JObject.Parse(text)["d"];
            }
        }

        public void Dispose() => _client.Dispose();
    }
}
