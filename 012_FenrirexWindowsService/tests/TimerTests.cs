/*
 * Runs the service's scheduled pass against the directory, no licence installed, and checks what
 * it leaves behind. The first test builds a fresh Service for each portal logon technology and
 * calls its private background callback once through reflection, then reads the authentication
 * mode back from the two installed Web.config files and looks for the pass's events. The second
 * starts the service as installed by script, waits for the expired one-time code to vanish, then
 * stops the process named in its lock file. Each test restores what it changed, in finally blocks
 * or through TestDirectory's Dispose.
 */
using System;
using System.Diagnostics;
using System.DirectoryServices;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Xml;
using Fenrirex.Core;
using Xunit;

namespace Fenrirex.WindowsService.Tests
{
    /// <summary>The scheduler's pass against the directory, no licence installed.</summary>
    [Collection("Machine")]
    public class TimerTests
    {
        /// <summary>
        /// Finds a non-public instance method of Service by name and calls it; an exception thrown
        /// inside reaches the test wrapped in a TargetInvocationException.
        /// </summary>
        private static void Run(Service service, string method, params object[] arguments)
        {
            typeof(Service).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(service, arguments);
        }

        /// <summary>
        /// Reads the mode attribute of the first system.web/authentication element anywhere in the
        /// file; a file without it fails the test with a NullReferenceException rather than an
        /// assertion.
        /// </summary>
        private static string AuthenticationMode(string path)
        {
            XmlDocument document = new XmlDocument();
            document.Load(path);
            return document.SelectSingleNode("//system.web/authentication").Attributes["mode"].Value;
        }

        [Fact]
        public void APassKeepsTheInstalledPortalsInLineAndFindsThePrimaryServer()
        {
            // Taken before anything changes, so that the event lookups below count only what this
            // run logged.
            DateTime since = DateTime.Now.AddSeconds(-1);
            // The installed layout: links to the Web.config files of the portals tools/web.sh serves.
            string portal = Path.Combine(Fenrirex.Core.Common.GetProgramFolder(), "wwwroot", "Web.config");
            string admin = Path.Combine(Fenrirex.Core.Common.GetProgramFolder(), "wwwroot", "Admin", "Web.config");
            // Both texts are read before the try, so the finally block can write back exactly what
            // was there even after a failed assertion.
            string portalText = File.ReadAllText(portal), adminText = File.ReadAllText(admin);
            try
            {
                // Nested inside the try, so the directory is cleaned up and the settings are saved
                // back before the files are restored.
                using (TestDirectory directory = new TestDirectory())
                {
                    // A server whose name sorts first joins the servers group, so it is the primary.
                    DirectoryEntry computer = directory.AddComputer("aaa");
                    using (DirectorySearcher searcher = Singleton.Instance().GetDomainControllerManager().GetDomainSearcher(MachineRegistry.Domain))
                    {
                        // The servers group is found by the GUID kept in the global settings,
                        // which ActiveDirectoryTools turns into the filter's form.
                        searcher.Filter = "(objectGUID=" + ActiveDirectoryTools.GetLDAPFilterStringFromGUID(new Guid(directory.Settings.GUIDServers)) + ")";
                        // FindOne returns null when no group matches, which ends the test here
                        // with a NullReferenceException.
                        DirectoryEntry group = searcher.FindOne().GetDirectoryEntry();
                        group.Properties["member"].Add(computer.Properties["distinguishedName"].Value);
                        group.CommitChanges();
                    }
                    // Windows runs first and Password second, so the second pass has to rewrite
                    // files the first pass has just set, showing that each pass brings them in
                    // line with the current settings.
                    foreach (PortalLogonTechnologies technology in new[] { PortalLogonTechnologies.Windows, PortalLogonTechnologies.Password })
                    {
                        // Both portals get the same technology; SaveSettings writes it and reloads
                        // uncached, so the new Service reads the value just stored.
                        directory.Settings.SspLogonTechnology = directory.Settings.WmpLogonTechnology = technology;
                        directory.SaveSettings();
                        Service service = new Service();
                        service.InitialiseLog();
                        // An explicit one-element array passes a single null argument, where a
                        // bare null would become the params array itself.
                        Run(service, "ServiceBackgroundCallback", new object[] { null });

                        // Windows logon must give Windows authentication in both files, and
                        // Password logon must give Forms.
                        string mode = technology == PortalLogonTechnologies.Windows ? "Windows" : "Forms";
                        Assert.Equal(mode, AuthenticationMode(portal));
                        Assert.Equal(mode, AuthenticationMode(admin));
                    }
                    // An event of id 1958 logged since the start must name the test computer's
                    // host name, its cn plus the test domain.
                    Assert.Contains(MachineRegistry.Events(1958, since), message => message.Contains(computer.Properties["cn"].Value + ".fenrirex.test"));
                    Assert.NotEmpty(MachineRegistry.Events(1968, since));
                    // RADIUS settings are the MFA licence's: none are written without it.
                    Assert.Null(new Registry().GetValue("RadiusExtensionsEnabled", Microsoft.Win32.RegistryValueKind.DWord, null));
                }
            }
            finally
            {
                // Runs even after a failed assertion, putting back both portal configurations as
                // they were read.
                File.WriteAllText(portal, portalText);
                File.WriteAllText(admin, adminText);
            }
        }

        [Fact]
        public void TheServiceStartedAsInstalledIsThePrimaryAndPurgesExpiredOneTimeCodes()
        {
            using (TestDirectory directory = new TestDirectory())
            using (User expired = directory.AddUser("otc"))
            using (User valid = directory.AddUser("otcvalid"))
            using (OneTimeCodeDatabase database = new OneTimeCodeDatabase("AD Password Reset", new Logfile()))
            using (DirectorySearcher searcher = Singleton.Instance().GetDomainControllerManager().GetDomainSearcher(MachineRegistry.Domain))
            {
                // The servers group holds this machine as its start names it (tools/domain.sh), the
                // computer dc1, as the console's directory set-up run the same way leaves it.
                searcher.Filter = "(objectGUID=" + ActiveDirectoryTools.GetLDAPFilterStringFromGUID(new Guid(directory.Settings.GUIDServers)) + ")";
                // The same lookup as in the first test, by the servers group's GUID from the
                // settings.
                DirectoryEntry group = searcher.FindOne().GetDirectoryEntry();
                searcher.Filter = "(&(objectCategory=computer)(dNSHostName=dc1." + MachineRegistry.Domain + "))";
                object server = searcher.FindOne().Properties["distinguishedName"][0];
                // Records whether this test added the membership, so that the finally block
                // removes only a membership it created and leaves one already present.
                bool added = !group.Properties["member"].Contains(server);
                if (added) group.Properties["member"].Add(server);
                group.CommitChanges();
                // The database is created only when missing, and creating it must succeed.
                if (!database.DatabaseExists()) Assert.True(database.CreateDatabase());
                database.Load();
                // A lifetime of minus one minute makes a code that has already expired when the
                // service starts.
                database.CreateOneTimeCode(expired, TimeSpan.FromMinutes(-1));
                string code = database.CreateOneTimeCode(valid, TimeSpan.FromHours(1));
                try
                {
                    // Its first pass comes 10 seconds after its start.
                    MachineRegistry.Script("012_FenrirexWindowsService/service.sh");
                    // The expired code's entry is searched by the account's GUID as its cn; the
                    // valid code's entry must survive the purge.
                    searcher.Filter = "(cn=" + expired.AccountGuid + ")";
                    // Polls up to 600 times at 100 ms, about a minute, and stops as soon as the
                    // search finds nothing.
                    for (int i = 0; i < 600 && searcher.FindOne() != null; i++) Thread.Sleep(100);
                    // If the loop ran out of polls, the entry is still there and the test fails
                    // here.
                    Assert.Null(searcher.FindOne());
                    Assert.True(database.CheckOneTimeCode(valid, code));
                }
                finally
                {
                    // The lock file holds the started service's process id; int.Parse throws if it
                    // holds anything else, and without the file nothing is stopped.
                    string lockFile = Path.Combine(MachineRegistry.Run, "012.lock");
                    if (File.Exists(lockFile))
                        using (Process service = Process.GetProcessById(int.Parse(File.ReadAllText(lockFile).Trim())))
                        {
                            // Sends the kill command's default signal, then gives the process up
                            // to 30 seconds to exit before the directory is cleaned up.
                            Process.Start("kill", service.Id.ToString()).WaitForExit();
                            service.WaitForExit(30000);
                        }
                    // The group is committed whether or not a member was removed.
                    if (added) group.Properties["member"].Remove(server);
                    group.CommitChanges();
                    // Only the valid code's entry is removed here, because the service has already
                    // purged the expired one.
                    database.RemoveEntry(valid);
                }
            }
        }
    }
}
