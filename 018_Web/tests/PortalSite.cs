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

namespace Fenrirex.Web.Tests
{
    [CollectionDefinition("Portal")]
    public class PortalCollection : ICollectionFixture<PortalSite> { }

    /// <summary>
    /// The portal as the README starts it (tools/web.sh), on free ports and with a run folder of
    /// this test project (Mono's registry, logs), after the installer's and the administrator's
    /// part: tools/install.sh, the SMS gateway's form and a password policy, the directory set up
    /// where nothing has yet (the one tools/directory.sh runs), the portal's options and the
    /// outside servers' stand-ins (tools/servers.sh) in the global settings, and the server service's licence
    /// channel. The site is started again when a test asks for another logon technology; the
    /// accounts made are deleted and the settings changed put back at the end.
    /// </summary>
    public sealed class PortalSite : IDisposable
    {
        public const string Password = "Ssp-Pass-1", Pin = "2468";
        public const int PolicyMinLength = 10;
        static readonly string DomainDn = string.Join(",", Environment.GetEnvironmentVariable("FENRIREX_AD_DOMAIN").Split('.').Select(part => "DC=" + part));

        static readonly string Bin = Path.GetDirectoryName(typeof(PortalSite).Assembly.Location);
        readonly string _checkout = Path.GetFullPath(Path.Combine(Bin, "../../../../.."));
        readonly string _run = Guid.NewGuid().ToString("N").Substring(0, 6);
        readonly List<string> _accounts = new List<string>();
        readonly Dictionary<string, object> _original;
        readonly ServiceWire.NamedPipes.NpHost _licenceChannel = new ServiceWire.NamedPipes.NpHost("/Fenrirex/Service/LicenceChannel");
        PortalLogonTechnologies? _technology;

        /// <summary>The portal over HTTP on loopback: .../Portal/</summary>
        public readonly string Address;

        public PortalSite()
        {
            string run = Path.Combine(Bin, "run"), site = Path.Combine(_checkout, "018_Web", "src");
            Directory.CreateDirectory(run);
            File.WriteAllText(Path.Combine(run, "web.apps"), "/Portal " + site + "\n");
            int port = FreePort();
            foreach (var setting in new Dictionary<string, string> {
                ["FENRIREX_RUN"] = run, ["MONO_REGISTRY_PATH"] = Path.Combine(run, "registry"), ["FENRIREX_WEB_APPS"] = Path.Combine(run, "web.apps"),
                ["FENRIREX_HTTP_PORT"] = port.ToString(), ["FENRIREX_HTTPS_PORT"] = FreePort().ToString(), ["FENRIREX_FASTCGI_PORT"] = FreePort().ToString() })
                Environment.SetEnvironmentVariable(setting.Key, setting.Value);
            Address = $"http://127.0.0.1:{port}/Portal/";

            Shell("tools/install.sh"); // the installer's part, which tools/web.sh does again at each start
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Registry.AuthenticationServerPath))
            {
                key.SetValue("OmantelMof", 1); // the SMS gateway's form that the stand-in answers at the address the settings give
                key.Flush(); // Mono writes the file some seconds later otherwise, too late for the site
            }
            using (var policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Policies\Fenrirex\Password Policy"))
            {
                policy.SetValue("EnablePasswordPolicy", 1);
                policy.SetValue("MinLength", PolicyMinLength);
                policy.SetValue("PasswordExpiryMaximumAgeDefault", 90);
                policy.SetValue("PasswordExpiryLengthZone1", 20);
                policy.Flush();
            }
            Directory.CreateDirectory("/Fenrirex/Service");
            _licenceChannel.AddService<IWindowsServiceLicenceChannel>(new RefusingLicenceChannel());
            _licenceChannel.Open();
            Shell("tools/certificate.sh");
            // The directory as the console sets it up, and the storage of the password reset codes.
            DirectorySetUp.SetUp(Environment.GetEnvironmentVariable("FENRIREX_AD_DOMAIN"));
            using (var resetCodes = new OneTimeCodeDatabase(User.PasswordResetContainer, Singleton.Instance().GetLogfile("FenrirexOtc-{0}.log", false)))
                if (!resetCodes.DatabaseExists()) resetCodes.CreateDatabase();
            var options = new Dictionary<string, object>
            {
                ["SMTPServer1"] = "127.0.0.1", ["SMTPPort1"] = Environment.GetEnvironmentVariable("FENRIREX_SMTP_PORT"), ["SMTPFromAddress"] = "mfa@fenrirex.test",
                ["SMSProviders"] = new[] { $"18<->127.0.0.1:{Environment.GetEnvironmentVariable("FENRIREX_SMS_PORT")}<->{Environment.GetEnvironmentVariable("FENRIREX_SMS_ACCOUNT").Split(':')[1]}<->True<->False<->False<->" },
                ["SspPasswordReset"] = PasswordResetOptions.SMS | PasswordResetOptions.Email, ["SspDevicelessMfa"] = true,
                ["SspAllowResetAdPassword"] = true, ["SspAllowUnlockMasterAccount"] = true, ["SspAllowUpdateMobilePhoneNumber"] = true, ["SspAllowTokenDeviceChange"] = true,
            };
            GlobalSettings current = Singleton.Instance().GetGlobalSettingsNoCache();
            _original = options.Keys.Concat(new[] { "SspLogonTechnology" }).ToDictionary(name => name, name => typeof(GlobalSettings).GetProperty(name).GetValue(current));
            ChangeSettings(options);
        }

        /// <summary>Serves the portal with this logon technology (SspLogonTechnology), which the site reads once.</summary>
        public void Serve(PortalLogonTechnologies technology)
        {
            if (_technology == technology) return;
            ChangeSettings(new Dictionary<string, object> { ["SspLogonTechnology"] = technology });
            Shell("tools/web.sh stop && tools/web.sh start");
            _technology = technology;
        }

        /// <summary>
        /// A new directory account (password <see cref="Password"/>, mail address and mobile
        /// number) that is a Fenrirex user, as the console makes one: PINpass with PIN
        /// <see cref="Pin"/> and its codes sent by e-mail as they are asked for, PINgrid with a
        /// pattern set a week ago (past its minimum age), and PINphrase.
        /// </summary>
        public User NewUser(string name)
        {
            string account = name + "-" + _run + "-" + _accounts.Count;
            using (var users = new DirectoryEntry("LDAP://CN=Users," + DomainDn))
            using (DirectoryEntry entry = users.Children.Add("CN=" + account, "user"))
            {
                entry.Properties["sAMAccountName"].Value = account;
                entry.Properties["mail"].Value = account + "@fenrirex.test";
                entry.Properties["mobile"].Value = "+4477009" + (_accounts.Count + 10000 * (Convert.ToInt32(_run, 16) % 10)).ToString("00000");
                entry.CommitChanges();
                _accounts.Add(account);
                entry.Invoke("SetPassword", Password);
                entry.Properties["userAccountControl"].Value = 0x200;
                entry.CommitChanges();
            }
            var user = NewFenrirexUser(account);
            user.PinGridProvision(6, "1,2,3,4,5,6", true);
            user.PinPhraseProvision("", 4);
            user.PinPassProvision(Pin, false, 6);
            user.PinPassDelivery = DeliveryMethods.Email;
            user.PinPassQueueType = QueueOptions.RealTime;
            user.PinGridMIPMustChange = user.PinPhraseAnswersMustChange = user.PinPassPINMustChange = false;
            user.PinGridMIPCreationDate = DateTime.Now.AddDays(-7);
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

        /// <summary>The one message the outside servers' stand-in kept for the address (FENRIREX_MAIL_DIR or FENRIREX_SMS_DIR), once it came.</summary>
        public static string Received(string store, string address)
        {
            string folder = Path.Combine(Environment.GetEnvironmentVariable(store), address.ToLower().TrimStart('+'));
            for (int i = 0; i < 100; i++)
            {
                string message = Directory.Exists(folder) ? Directory.GetFiles(folder).OrderBy(File.GetLastWriteTimeUtc).LastOrDefault() : null;
                if (message != null && new FileInfo(message).Length > 0) return File.ReadAllText(message);
                Thread.Sleep(100);
            }
            throw new TimeoutException("Nothing came for " + address);
        }

        void Shell(string command)
        {
            using (Process script = Process.Start(new ProcessStartInfo("bash", "-c \"" + command + "\"") { WorkingDirectory = _checkout, UseShellExecute = false, RedirectStandardError = true }))
            {
                string errors = script.StandardError.ReadToEnd();
                script.WaitForExit();
                if (script.ExitCode != 0) throw new InvalidOperationException(command + " failed: " + errors);
            }
        }

        public void Dispose()
        {
            Shell("tools/web.sh stop");
            _licenceChannel.Close();
            foreach (string account in _accounts)
                using (var entry = new DirectoryEntry($"LDAP://CN={account},CN=Users,{DomainDn}"))
                    entry.DeleteTree();
            ChangeSettings(_original);
        }
    }

    /// <summary>A person's browser on the portal: its cookies, the pages' forms and their page methods.</summary>
    public sealed class Browser : IDisposable
    {
        readonly HttpClient _client;

        /// <summary>A browser, which sends Basic credentials ("account:password") with each request when given them.</summary>
        public Browser(PortalSite site, string credentials = null)
        {
            _client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer(), AllowAutoRedirect = false }) { BaseAddress = new Uri(site.Address) };
            if (credentials != null)
                _client.DefaultRequestHeaders.Authorization = new System.Net.Http.Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials)));
        }

        public HttpResponseMessage Get(string path) => _client.GetAsync(path).Result;

        /// <summary>Posts the page's form back with these fields, as the page's own view state does.</summary>
        public HttpResponseMessage PostBack(string page, params string[] fields)
        {
            string form = Get(page).Content.ReadAsStringAsync().Result;
            var values = new List<KeyValuePair<string, string>> { Pair("__VIEWSTATE", Regex.Match(form, "id=\"__VIEWSTATE\" value=\"([^\"]*)\"").Groups[1].Value) };
            for (int i = 0; i < fields.Length; i += 2)
                values.Add(Pair(fields[i], fields[i + 1]));
            return _client.PostAsync(page, new FormUrlEncodedContent(values)).Result;
        }

        static KeyValuePair<string, string> Pair(string key, string value) => new KeyValuePair<string, string>(key, value);

        /// <summary>Signs in on the login page; true when it sends the browser on to the portal.</summary>
        public bool SignIn(string account, string password) => SendsOn(PostBack("Login.aspx", "username", account, "password", password));

        /// <summary>Whether the answer to a sign-in sends the browser on to the portal.</summary>
        public static bool SendsOn(HttpResponseMessage response) =>
            response.StatusCode == HttpStatusCode.Found && response.Headers.Location.OriginalString.EndsWith("Default.aspx");

        /// <summary>Calls a page method as the pages' script does; its result, or the error's message as an exception.</summary>
        public JToken Call(string page, string method, object arguments = null)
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
