using System;
using System.IO;
using System.Net;
using System.Text.RegularExpressions;
using Fenrirex.Core;
using Fenrirex.WindowsService;
using Xunit;

namespace Fenrirex.Web.Tests
{
    /// <summary>Signing in and out, from the site's folder address and in Windows mode too, and the password reset by a code, with their error paths.</summary>
    [Collection("Portal")]
    public class SignInTests
    {
        readonly PortalSite _site;
        public SignInTests(PortalSite site) => _site = site;

        [Fact]
        public void AUserSignsInWithTheDirectoryPasswordAndSignsOut()
        {
            _site.Serve(PortalLogonTechnologies.Password);
            User user = _site.NewUser("signin");
            using (var browser = new Browser(_site))
            {
                // The README's address, the site's folder, serves its default page, as IIS does.
                Assert.EndsWith("Login.aspx?ReturnUrl=%2fPortal%2f", browser.Get("").Headers.Location.OriginalString);
                // Posting the form at the address that carries ReturnUrl sends the browser back to
                // /Portal/ instead of to Default.aspx.
                Assert.Equal("/Portal/", browser.PostBack("Login.aspx?ReturnUrl=%2fPortal%2f", "username", user.AccountName, "password", PortalSite.Password).Headers.Location.OriginalString);
                Assert.Equal(HttpStatusCode.OK, browser.Get("").StatusCode);
                Assert.Equal(user.AccountName, (string)browser.Call("Default.aspx", "GetDisplaySettings")["AccountName"]);

                browser.Call("Default.aspx", "Logout");
                // After Logout the default page redirects again, so the session no longer counts
                // as signed in.
                Assert.Equal(HttpStatusCode.Found, browser.Get("Default.aspx").StatusCode);
            }
        }

        /// <summary>
        /// Windows mode: with SspLogonTechnology Windows the server service's pass switches the installed
        /// portal's Web.config (a link to this site's) to Windows authentication, the running site takes
        /// it up, and a user signs in with Basic DOMAIN\account. The file is put back as it was.
        /// </summary>
        [Fact]
        public void InWindowsModeAUserSignsInWithHisDirectoryAccount()
        {
            User user = _site.NewUser("windowsmode");
            // Keeps the installed Web.config text so that the finally block can write it back
            // whether the test passes or fails.
            string config = Path.Combine(Fenrirex.Core.Common.GetProgramFolder(), "wwwroot", "Web.config"), text = File.ReadAllText(config);
            try
            {
                _site.Serve(PortalLogonTechnologies.Windows);
                var service = new Service();
                service.InitialiseLog();
                // Must run after Serve has stored SspLogonTechnology Windows, because it is given
                // settings read fresh with GetGlobalSettingsNoCache.
                service.DoSspIisConfigurationWork(Singleton.Instance().GetGlobalSettingsNoCache(), Singleton.Instance().GetLicenceManager(), Service.ApplicationLog);
                // Sends the name as ToAdFormat gives it, with the password, as Basic credentials
                // on every request, so no login form is posted.
                using (var browser = new Browser(_site, user.ToAdFormat() + ":" + PortalSite.Password))
                {
                    Assert.Equal(HttpStatusCode.OK, browser.Get("").StatusCode);
                    Assert.Equal(user.AccountName, (string)browser.Call("Default.aspx", "GetDisplaySettings")["AccountName"]);
                }
            }
            finally
            {
                File.WriteAllText(config, text);
                // Serving Password again restarts the site, so later tests do not run in Windows
                // mode.
                _site.Serve(PortalLogonTechnologies.Password);
            }
        }

        [Fact]
        public void AWrongPasswordOrAnEmptyFieldKeepsTheUserOut()
        {
            _site.Serve(PortalLogonTechnologies.Password);
            User user = _site.NewUser("wrong");
            using (var browser = new Browser(_site))
            {
                Assert.False(browser.SignIn(user.AccountName, "Not-The-Password-1"));
                // An empty password and an empty name are each refused, and at the end
                // Default.aspx must still redirect.
                Assert.False(browser.SignIn(user.AccountName, ""));
                Assert.False(browser.SignIn("", PortalSite.Password));
                Assert.Equal(HttpStatusCode.Found, browser.Get("Default.aspx").StatusCode);
            }
        }

        [Fact]
        public void AUserSignsInWithAPasscodeSentByEmail()
        {
            _site.Serve(PortalLogonTechnologies.Auto);
            User user = _site.NewUser("passcode");
            using (var browser = new Browser(_site))
            {
                // Requesting the pinpass challenge makes the site send a code to the user's mail
                // address; the response itself is ignored.
                browser.Get("GetToken.ashx?type=pinpass&accountName=" + user.AccountName);
                // Takes six digits at the end of a line, each optionally followed by a space, then
                // strips the whitespace: "1 2 3 4 5 6" at a line end gives "123456".
                string code = Regex.Replace(Regex.Match(PortalSite.Received("FENRIREX_MAIL_DIR", user.MailAddress), @"(\d ?){6}\s*$", RegexOptions.Multiline).Value, @"\s", "");

                Assert.False(browser.SignIn(user.AccountName, PortalSite.Password));
                // In Auto mode the directory password alone is refused; the password field must
                // carry the PIN followed by the code, 2468 and then the six digits.
                Assert.True(browser.SignIn(user.AccountName, PortalSite.Pin + code));
            }
        }

        [Fact]
        public void AUserWhoseCodesComeByEmailMaySignInWithTheDirectoryPasswordInstead()
        {
            _site.Serve(PortalLogonTechnologies.Auto);
            User byEmail = _site.NewUser("alternate"), other = _site.NewUser("notalternate");
            // Only this user gets PINgrid and PINphrase as required second factors delivered by
            // e-mail; the other user keeps what NewUser set.
            byEmail.PinGridEnable2FA = byEmail.PinPhraseEnable2FA = true;
            byEmail.PinGridRequire2FA = byEmail.PinPhraseRequire2FA = true;
            byEmail.PinGridDelivery = byEmail.PinPhraseDelivery = DeliveryMethods.Email;
            byEmail.Save();
            using (var browser = new Browser(_site))
            {
                Assert.True((bool)browser.Call("Login.aspx", "GetTechnologies", new { username = byEmail.AccountName })["EnableAlternateLogin"]);
                // The al=1 login takes the directory password only for the user changed above; the
                // same post for the other user does not sign in.
                Assert.False(Browser.SendsOn(browser.PostBack("Login.aspx?al=1&u=" + other.AccountName, "username", other.AccountName, "password", PortalSite.Password)));
                Assert.True(Browser.SendsOn(browser.PostBack("Login.aspx?al=1&u=" + byEmail.AccountName, "username", byEmail.AccountName, "password", PortalSite.Password)));
            }
        }

        [Fact]
        public void AResetCodeSentBySmsOrByEmailSignsTheUserInOnceAndAnExpiredOneDoesNot()
        {
            _site.Serve(PortalLogonTechnologies.Password);
            // Runs the whole flow once for each delivery type, paired with the folder its message
            // lands in and the pattern that picks the six-digit code out of that message.
            foreach (var (type, store, pattern) in new[] { ("SMS", "FENRIREX_SMS_DIR", @"passcode is (\d{6})"), ("Email", "FENRIREX_MAIL_DIR", @"code is <b>(\d{6})") })
            {
                User user = _site.NewUser("reset");
                string expired, code;
                using (var resetCodes = new OneTimeCodeDatabase(User.PasswordResetContainer, new Logfile()))
                {
                    resetCodes.Load();
                    // A code made with a negative lifetime has already expired when it is created.
                    expired = resetCodes.CreateOneTimeCode(user, TimeSpan.FromMinutes(-1));
                }
                using (var browser = new Browser(_site))
                {
                    Assert.Contains("status-getuser", browser.Get("Reset.aspx").Content.ReadAsStringAsync().Result);
                    Assert.Contains("status-failed", Reset(browser, user, type, expired));
                    // An empty code moves the page to the code step and makes the site send the
                    // code that is read next.
                    Assert.Contains("status-getcode", Reset(browser, user, type, ""));
                    // Received reads the newest file in the address's folder, and each pass makes
                    // a new user, so each pass reads its own message.
                    code = Regex.Match(PortalSite.Received(store, type == "SMS" ? user.MobileNumber : user.MailAddress), pattern).Groups[1].Value;

                    Assert.True(Browser.SendsOn(browser.PostBack("Reset.aspx", "username", user.AccountName, "type-select", type, "code", code)));
                    Assert.Equal(HttpStatusCode.OK, browser.Get("Default.aspx").StatusCode);
                }
                // A fresh browser posting the code that already worked gets status-failed, so a
                // reset code signs a user in only once.
                using (var browser = new Browser(_site))
                    Assert.Contains("status-failed", Reset(browser, user, type, code));
            }
        }

        static string Reset(Browser browser, User user, string type, string code) =>
            browser.PostBack("Reset.aspx", "username", user.AccountName, "type-select", type, "code", code).Content.ReadAsStringAsync().Result;
    }
}
