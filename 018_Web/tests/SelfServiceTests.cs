/*
 * Signs a newly made user in with the directory password, calls the self-service methods of
 * Default.aspx through Browser.Call, and checks each change by reading the account back with
 * PortalSite.Reload or a DirectoryEntry. Each test makes its own account, so the tests share no
 * user state, only the one PortalSite of the Portal collection. A refused call surfaces as an
 * HttpRequestException from Browser.Call, and the tests then reload the user to show the stored
 * values are unchanged.
 */
using System;
using System.DirectoryServices;
using System.Linq;
using System.Net.Http;
using Fenrirex.Core;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Fenrirex.Web.Tests
{
    /// <summary>
    /// The page methods of the self-service page, each through a signed-in browser
    /// and read back from the directory. Without a licence the page hides the licensed options;
    /// these tests call the methods behind that check, as the page's script would.
    /// </summary>
    [Collection("Portal")]
    public class SelfServiceTests
    {
        readonly PortalSite _site;
        public SelfServiceTests(PortalSite site) => _site = site;

        /// <summary>
        /// Serves Password logon first; Serve restarts the site only when the technology differs
        /// from the one last served. The sign-in must send the browser on to the portal, or the
        /// test stops here.
        /// </summary>
        Browser SignedIn(User user)
        {
            _site.Serve(PortalLogonTechnologies.Password);
            var browser = new Browser(_site);
            Assert.True(browser.SignIn(user.AccountName, PortalSite.Password));
            return browser;
        }

        [Fact]
        public void ThePageShowsTheUserAndHidesTheLicensedOptionsWithoutALicence()
        {
            User user = _site.NewUser("display");
            using (Browser browser = SignedIn(user))
            {
                JToken settings = browser.Call("Default.aspx", "GetDisplaySettings");
                Assert.Equal(user.AccountName, (string)settings["AccountName"]);
                Assert.Equal(user.MobileNumber, (string)settings["MobileNumber"]);
                Assert.True((bool)settings["PinGridEnabled"] && (bool)settings["PinPhraseEnabled"] && (bool)settings["PinPassEnabled"]);
                Assert.True((bool)settings["ShowMobileNumber"]);
                // Each licensed flag is checked by name, and the name is passed as the message so
                // that a failure says which flag was true.
                foreach (string licensed in new[] { "HasPsmLicence", "HasMfaLicence", "ShowUpdateWindowsPassword", "ShowUnlockWindowsAccount", "ShowPinGridDevices", "ShowPinGridMIP", "ShowPinPhrase", "ShowPinPassPin" })
                    Assert.False((bool)settings[licensed], licensed);
            }
        }

        [Fact]
        public void TheUserChangesThePinThePatternAndTheAnswersAndAPinOrAnswerThePolicyRefusesIsNotKept()
        {
            User user = _site.NewUser("pins");
            using (Browser browser = SignedIn(user))
            {
                browser.Call("Default.aspx", "PINpassUpdatePIN", new { pin = "97531" });
                browser.Call("Default.aspx", "PINgridUpdateMIP", new { mip = "0,9,20,3,33,14" });
                // The new answers are built from the stored ones, each with "answer " in front, so
                // there are exactly as many as the user already has.
                string[] answers = PortalSite.Reload(user.AccountName).GetPinPhraseAnswers().Select(a => "answer " + a).ToArray();
                browser.Call("Default.aspx", "UpdatePINphraseAnswers", new { answers });

                User changed = PortalSite.Reload(user.AccountName);
                Assert.Equal("97531", changed.PinPassPIN);
                // The pattern is sent as zero-based cells and expected stored one-based:
                // 0,9,20,3,33,14 is hashed as 1,10,21,4,34,15, each cell plus one, with the user's
                // salt and the configured hash level.
                Assert.Equal(PinGrid.Engine.GetMIPHash("1,10,21,4,34,15", changed.UserSalt, Singleton.Instance().GetGlobalSettings().PinGridHASHLevel, new Logfile()), changed.PinGridMIP);
                Assert.Equal(answers, changed.GetPinPhraseAnswers());

                // A two-digit PIN and a single two-letter answer are both refused, and the reload
                // that follows must still show the earlier PIN and answers.
                Assert.Throws<HttpRequestException>(() => browser.Call("Default.aspx", "PINpassUpdatePIN", new { pin = "12" }));
                Assert.Throws<HttpRequestException>(() => browser.Call("Default.aspx", "UpdatePINphraseAnswers", new { answers = new[] { "ab" } }));
                changed = PortalSite.Reload(user.AccountName);
                Assert.Equal("97531", changed.PinPassPIN);
                Assert.Equal(answers, changed.GetPinPhraseAnswers());
            }
        }

        [Fact]
        public void TheUserChangesTheMobileNumber()
        {
            User user = _site.NewUser("mobile");
            using (Browser browser = SignedIn(user))
                browser.Call("Default.aspx", "UpdateMobileNumber", new { number = "+447700900999" });
            Assert.Equal("+447700900999", PortalSite.Reload(user.AccountName).MobileNumber);
        }

        [Fact]
        public void TheUserChangesTheWindowsPasswordAndUnlocksTheAccount()
        {
            User user = _site.NewUser("windows");
            using (Browser browser = SignedIn(user))
            {
                browser.Call("Default.aspx", "WindowsPasswordChange", new { password = "Changed-Pass-2" });
                using (var entry = new DirectoryEntry(user.DirectoryEntry.Path))
                {
                    // Locks the account directly in the directory by setting lockoutTime to the
                    // current file time, so the unlock call that follows has a lockout to clear.
                    entry.Properties["lockoutTime"].Value = DateTime.UtcNow.ToFileTimeUtc().ToString();
                    entry.CommitChanges();
                }
                browser.Call("Default.aspx", "WindowsAccountUnlock");
            }
            // After the unlock, lockoutTime must read back as 0.
            using (var entry = new DirectoryEntry(user.DirectoryEntry.Path))
                Assert.Equal("0", entry.Properties["lockoutTime"].Value.ToString());
            // Samba still takes the old password for an hour ("old password allowed period").
            Assert.True(Binds(user, "Changed-Pass-2"));
            // The new password must also work through the portal's own login page, in a browser
            // with no session yet.
            using (var browser = new Browser(_site))
                Assert.True(browser.SignIn(user.AccountName, "Changed-Pass-2"));
        }

        /// <summary>Whether the directory takes the password in a bind of the account's own.</summary>
        static bool Binds(User user, string password)
        {
            // Binds as the account itself with ServerBind. Reading NativeObject forces the bind,
            // and a refused password raises DirectoryServicesCOMException, which is reported as
            // false.
            using (var entry = new DirectoryEntry(user.DirectoryEntry.Path, user.ToAdFormat(), password, AuthenticationTypes.ServerBind))
            {
                try { return entry.NativeObject != null; }
                catch (DirectoryServicesCOMException) { return false; }
            }
        }

        [Fact]
        public void TheUserAddsDisablesAndDeletesATokenDevice()
        {
            User user = _site.NewUser("devices");
            using (Browser browser = SignedIn(user))
            {
                browser.Call("Default.aspx", "AddTokenDevice", new { isEnabled = true, tokenType = "Android", tokenID = "phone-1" });
                Device device = PortalSite.Reload(user.AccountName).Devices.Single();
                // Compares type, id and enabled flag as one tuple, so a failure shows all three
                // values together.
                Assert.Equal((DeviceTypes.Android, "phone-1", true), (device.DeviceType, device.DeviceId, device.Enabled));

                browser.Call("Default.aspx", "EnableTokenDevice", new { enabled = false, tokenID = "phone-1" });
                Assert.False(PortalSite.Reload(user.AccountName).Devices.Single().Enabled);

                // The YubiKey add with id "short" is refused; after the delete, Devices must be
                // empty, which also shows the refused add stored nothing.
                Assert.Throws<HttpRequestException>(() => browser.Call("Default.aspx", "AddTokenDevice", new { isEnabled = true, tokenType = "YubiKey", tokenID = "short" }));
                browser.Call("Default.aspx", "DeleteTokenDevice", new { tokenID = "phone-1" });
                Assert.Empty(PortalSite.Reload(user.AccountName).Devices);
            }
        }

        [Fact]
        public void ThePasswordPolicyIsShownAndWithoutALicenceNoRuleIsChecked()
        {
            User user = _site.NewUser("policy");
            using (Browser browser = SignedIn(user))
            {
                JToken policy = browser.Call("Default.aspx", "GetPasswordPolicy");
                Assert.True((bool)policy["EnablePasswordPolicy"]);
                Assert.Equal(PortalSite.PolicyMinLength, (int)policy["MinLength"]);
                Assert.Equal(90, (int)policy["PasswordExpirySettings"]["PasswordExpiryMaximumAgeDefault"]);
                // The single zone length written to the registry comes back as a one-element
                // array.
                Assert.Equal(new[] { 20 }, policy["PasswordExpirySettings"]["PasswordExpiryLengthZone"].ToObject<int[]>());

                JToken check = browser.Call("Default.aspx", "CheckPasswordPolicy", new { password = "short", forceAllChecks = true });
                // Every property of the check result must be null, even for a short password with
                // forceAllChecks set.
                Assert.All(check.Children<JProperty>(), rule => Assert.Equal(JTokenType.Null, rule.Value.Type));
            }
        }
    }
}
