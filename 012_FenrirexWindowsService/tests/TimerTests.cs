using System;
using System.DirectoryServices;
using System.IO;
using System.Reflection;
using System.Xml;
using Fenrirex.Core;
using Xunit;

namespace Fenrirex.WindowsService.Tests
{
    /// <summary>The scheduler's pass against the directory (012-J4 to J8, J13), no licence installed.</summary>
    [Collection("Machine")]
    public class TimerTests
    {
        private static readonly string Site = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "wwwroot");

        private static void Run(Service service, string method, params object[] arguments)
        {
            typeof(Service).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(service, arguments);
        }

        private static string WebConfig(params string[] folders)
        {
            string folder = Path.Combine(Site, Path.Combine(folders));
            Directory.CreateDirectory(folder);
            string path = Path.Combine(folder, "Web.config");
            File.WriteAllText(path, "<configuration><system.web><authentication mode=\"Windows\" /></system.web></configuration>");
            return path;
        }

        private static string AuthenticationMode(string path)
        {
            XmlDocument document = new XmlDocument();
            document.Load(path);
            return document.SelectSingleNode("//system.web/authentication").Attributes["mode"].Value;
        }

        [Fact]
        public void APassKeepsThePortalsInLineAndFindsThePrimaryServer()
        {
            DateTime since = DateTime.Now.AddSeconds(-1);
            string portal = WebConfig();
            string admin = WebConfig("Admin");
            try
            {
                using (TestDirectory directory = new TestDirectory())
                {
                    directory.Settings.SspLogonTechnology = PortalLogonTechnologies.Password;
                    directory.Settings.WmpLogonTechnology = PortalLogonTechnologies.Auto;
                    directory.SaveSettings();
                    // A server whose name sorts first joins the servers group, so it is the primary.
                    DirectoryEntry computer = directory.AddComputer("aaa");
                    using (DirectorySearcher searcher = Singleton.Instance().GetDomainControllerManager().GetDomainSearcher(MachineRegistry.Domain))
                    {
                        searcher.Filter = "(objectGUID=" + ActiveDirectoryTools.GetLDAPFilterStringFromGUID(new Guid(directory.Settings.GUIDServers)) + ")";
                        DirectoryEntry group = searcher.FindOne().GetDirectoryEntry();
                        group.Properties["member"].Add(computer.Properties["distinguishedName"].Value);
                        group.CommitChanges();
                    }

                    Service service = new Service();
                    service.InitialiseLog();
                    Run(service, "ServiceBackgroundCallback", new object[] { null });

                    Assert.Equal("Forms", AuthenticationMode(portal));
                    Assert.Equal("Forms", AuthenticationMode(admin));
                    Assert.Contains(MachineRegistry.Events(1958, since), message => message.Contains(computer.Properties["cn"].Value + ".fenrirex.test"));
                    Assert.NotEmpty(MachineRegistry.Events(1968, since));
                    // RADIUS settings are the MFA licence's: none are written without it.
                    Assert.Null(new Registry().GetValue("RadiusExtensionsEnabled", Microsoft.Win32.RegistryValueKind.DWord, null));
                }
            }
            finally
            {
                Directory.Delete(Site, true);
            }
        }

        [Fact]
        public void APrimaryServerPurgesExpiredOneTimeCodes()
        {
            using (TestDirectory directory = new TestDirectory())
            using (User expired = directory.AddUser("otc"))
            using (User valid = directory.AddUser("otcvalid"))
            using (OneTimeCodeDatabase database = new OneTimeCodeDatabase("AD Password Reset", new Logfile()))
            {
                if (!database.DatabaseExists()) Assert.True(database.CreateDatabase());
                database.Load();
                database.CreateOneTimeCode(expired, TimeSpan.FromMinutes(-1));
                string code = database.CreateOneTimeCode(valid, TimeSpan.FromHours(1));

                Service service = new Service();
                service.InitialiseLog();
                Run(service, "DoOneTimeCodeDatabaseWork", Common.GetApplicationLog(Service.Log));

                using (DirectorySearcher searcher = Singleton.Instance().GetDomainControllerManager().GetDomainSearcher(MachineRegistry.Domain))
                {
                    searcher.Filter = "(cn=" + expired.AccountGuid + ")";
                    Assert.Null(searcher.FindOne());
                }
                Assert.True(database.CheckOneTimeCode(valid, code));
                database.RemoveEntry(valid);
            }
        }
    }
}
