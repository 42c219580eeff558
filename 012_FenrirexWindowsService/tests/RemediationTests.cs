/*
 * Builds a test directory with users, a hash database and an on-disk breach database, runs the
 * service's scheduled password work, and checks the account flags, Application log events, pruned
 * hashes and schedule it leaves. A second test shows breached-password work fails without the
 * breach database. A third sets a short maximum password age in the machine registry and waits for
 * the expiry alert mail.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Fenrirex.Core;
using Fenrirex.PasswordSecurity;
using Fenrirex.ServiceCores;
using Xunit;

namespace Fenrirex.WindowsService.Tests
{
    /// <summary>
    /// Password remediation. The service runs it only with a PSM licence, which
    /// none is here; the tests begin behind that check.
    /// </summary>
    [Collection("Machine")]
    public class RemediationTests
    {
        /// <summary>
        /// Uses the same MD4 NTLM hash that ProcessBlankPasswords computes for the empty string, so
        /// the stored entries compare equal to what Remediation looks for.
        /// </summary>
        private static string Hash(string password)
        {
            using (MD4 md4 = new MD4())
            {
                return md4.GetNtlmPasswordHash(password);
            }
        }

        /// <summary>
        /// An offline breach database in the program folder's Min folder holding the one hash,
        /// with an empty file for the prefix of each other hash looked up.
        /// </summary>
        private static string BreachDatabase(string breached, params string[] others)
        {
            // Every file goes under Min in the program folder and is named by a hash's first three
            // hex characters.
            string folder = Path.Combine(Fenrirex.Core.Common.GetProgramFolder(), "Min");
            Directory.CreateDirectory(folder);
            // If another hash shares the breached hash's three-character prefix, its empty file is
            // overwritten by the breached file written afterwards.
            foreach (string hash in others)
            {
                File.WriteAllBytes(Path.Combine(folder, hash.Substring(0, 3) + ".bin"), new byte[0]);
            }
            // Parses the first 16 hex characters into 8 bytes, two characters per byte; a hash
            // starting "a1b2" gives 161 then 178.
            byte[] bytes = Enumerable.Range(0, 8).Select(i => Convert.ToByte(breached.Substring(i * 2, 2), 16)).ToArray();
            // The file holds five 255 bytes followed by those 8 bytes, 13 bytes in all.
            File.WriteAllBytes(Path.Combine(folder, breached.Substring(0, 3) + ".bin"), new byte[] { 255, 255, 255, 255, 255 }.Concat(bytes).ToArray());
            return folder;
        }

        [Fact]
        public void ScheduledWorkRemediatesSharedBreachedAndBlankPasswords()
        {
            // One second back, so an event from the same second still passes the TimeGenerated
            // check in Events.
            DateTime since = DateTime.Now.AddSeconds(-1);
            string shared = Hash("Shared-Password-1"), breached = Hash("Breached-Password-1"), blankHash = Hash(string.Empty), ownHash = Hash("Own-Password-1");
            // Only the folder path is kept, so the finally block can delete it even when an
            // assertion fails.
            string breachDatabase = BreachDatabase(breached, shared, blankHash, ownHash);
            try
            {
                using (TestDirectory directory = new TestDirectory())
                using (User shared1 = directory.AddUser("shared1"), shared2 = directory.AddUser("shared2"), leaked = directory.AddUser("leaked"), blank = directory.AddUser("blank"), own = directory.AddUser("own"))
                using (HashDatabase database = directory.AddHashDatabase())
                {
                    directory.Settings.PsmEnabledDomains = new[] { MachineRegistry.Domain };
                    // Blank passwords always get AccountAction.None from ProcessBlankPasswords, so
                    // they need no setting here.
                    directory.Settings.AccountSharedPasswordAction = AccountAction.DisableAccount;
                    directory.Settings.AccountBreachedPasswordAction = AccountAction.DisableAccount;
                    // The final assertion checks what a non-repeating schedule leaves behind.
                    directory.Settings.PsmScheduleRepeatCycle = RepeatCycle.Disabled;
                    directory.SaveSettings();
                    // shared1 and shared2 hold one hash, so grouping counts it twice and both are
                    // shared. leaked matches the breach file, blank matches the empty-password
                    // hash, and own matches nothing.
                    database.AddUserHash(shared1.AccountGuid, shared, true);
                    database.AddUserHash(shared2.AccountGuid, shared, true);
                    database.AddUserHash(leaked.AccountGuid, breached, true);
                    database.AddUserHash(blank.AccountGuid, blankHash, true);
                    database.AddUserHash(own.AccountGuid, ownHash, true);
                    // A random GUID matches no directory account, so GetUserGuids cannot find it
                    // and SyncHashDatabase should remove the entry.
                    string deleted = Guid.NewGuid().ToString();
                    database.AddUserHash(deleted, Hash("Deleted-Password-1"), true);

                    Service service = new Service();
                    // The log must be initialised before Service.Log is passed to
                    // GetApplicationLog and Remediation.
                    service.InitialiseLog();
                    EventLog eventLog = Common.GetApplicationLog(Service.Log);
                    Remediation remediation = new Remediation(directory.Settings, Singleton.Instance().GetDomainControllerManager(), eventLog, Service.Log);
                    service.DoSharedBreachedBlankPasswordRemediationWork(directory.Settings, remediation, eventLog, DateTime.Now);

                    // Bit 2 of userAccountControl is the AD disabled flag, which Remediate sets
                    // through EnabledAD = false for DisableAccount.
                    Assert.Equal(2, TestDirectory.UserAccountControl(shared1) & 2);
                    Assert.Equal(2, TestDirectory.UserAccountControl(shared2) & 2);
                    Assert.Equal(2, TestDirectory.UserAccountControl(leaked) & 2);
                    // The finding for BlankPassword is "BlankPassword" with "Password" replaced by
                    // " password", then lowercased: "blank password".
                    Assert.Contains(MachineRegistry.Events(2115, since), message => message.Contains(blank.AccountName) && message.Contains("blank password"));
                    // With AccountAction.None, Remediate neither changes nor saves the account, so
                    // it stays enabled.
                    Assert.Equal(0, TestDirectory.UserAccountControl(blank) & 2);
                    Assert.Equal(0, TestDirectory.UserAccountControl(own) & 2);
                    Assert.False(database.GetUserHashes().ContainsKey(deleted));
                    // A schedule that does not repeat runs no more.
                    Assert.Equal(DateTime.MaxValue.Year, Singleton.Instance().GetGlobalSettingsNoCache().PsmScheduleStart.Year);
                }
            }
            finally
            {
                Directory.Delete(breachDatabase, true);
            }
        }

        /// <summary>
        /// This test expects no Min folder under the program folder; the other test's finally
        /// deletes it.
        /// </summary>
        [Fact]
        public void BreachedPasswordsNeedTheBreachDatabase()
        {
            using (TestDirectory directory = new TestDirectory())
            using (User leaked = directory.AddUser("leaked"))
            using (HashDatabase database = directory.AddHashDatabase())
            {
                directory.Settings.PsmEnabledDomains = new[] { MachineRegistry.Domain };
                database.AddUserHash(leaked.AccountGuid, Hash("Breached-Password-1"), true);
                Remediation remediation = new Remediation(directory.Settings, Singleton.Instance().GetDomainControllerManager(), new EventLog(new System.Diagnostics.EventLog("Application")), new Logfile());

                // The breach database is opened before any domain is processed, so the call throws
                // before any account is touched.
                Assert.Equal("Offline Breach Database not found.", Assert.Throws<ApplicationException>(() => remediation.ProcessBreachedPasswords()).Message);
            }
        }

        [Fact]
        public void MidnightWorkAlertsThePasswordsAboutToExpire()
        {
            // The fixture points MONO_REGISTRY_PATH at the run folder, so this key is written in
            // the test's own registry.
            const string policy = @"SOFTWARE\Policies\Fenrirex\Password Policy";
            using (var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(policy))
            {
                key.SetValue("PasswordExpiryMaximumAgeDefault", 3);
            }
            try
            {
                using (TestDirectory directory = new TestDirectory())
                using (User user = directory.AddUser("expiring"))
                {
                    directory.Settings.PsmEnabledDomains = new[] { MachineRegistry.Domain };
                    directory.Settings.AlertAdPasswordExpires = SendAlertTo.User;
                    // The test expects the alert to say three days, which is within the 14 alert
                    // days. ProcessExpiredPasswordsDormantAdAccounts therefore sends the expiring
                    // alert instead of forcing a change at next logon.
                    directory.Settings.AlertAdPasswordExpiresDays = 14;
                    directory.Settings.SMTPServer1 = "127.0.0.1";
                    directory.Settings.SMTPPort1 = Environment.GetEnvironmentVariable("FENRIREX_SMTP_PORT");
                    directory.Settings.SMTPFromAddress = "mfa@fenrirex.test";
                    directory.SaveSettings();
                    Remediation remediation = new Remediation(directory.Settings, Singleton.Instance().GetDomainControllerManager(), new EventLog(new System.Diagnostics.EventLog("Application")), new Logfile());

                    remediation.ProcessExpiredPasswordsDormantAdAccounts();

                    string mailbox = Path.Combine(Environment.GetEnvironmentVariable("FENRIREX_MAIL_DIR"), user.MailAddress.ToLower());
                    // Waits up to 100 × 100 ms, about ten seconds, for the mail to reach the
                    // user's folder.
                    for (int i = 0; i < 100 && !(Directory.Exists(mailbox) && Directory.GetFiles(mailbox).Length > 0); i++)
                    {
                        Thread.Sleep(100);
                    }
                    // Single also requires exactly one mail in that folder.
                    Assert.Contains("expires in 3 days", File.ReadAllText(Directory.GetFiles(mailbox).Single()));
                }
            }
            finally
            {
                // With false, no error is thrown if the key is already gone.
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(policy, false);
            }
        }
    }
}
