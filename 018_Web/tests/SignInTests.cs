using System;
using System.Net;
using System.Text.RegularExpressions;
using Fenrirex.Core;
using Xunit;

namespace Fenrirex.Web.Tests
{
    /// <summary>Signing in and out (018-J1, J10) and the password reset by a code (J3), with their error paths.</summary>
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
                Assert.Equal(HttpStatusCode.Found, browser.Get("Default.aspx").StatusCode);
                Assert.True(browser.SignIn(user.AccountName, PortalSite.Password));
                Assert.Equal(HttpStatusCode.OK, browser.Get("Default.aspx").StatusCode);
                Assert.Equal(user.AccountName, (string)browser.Call("Default.aspx", "GetDisplaySettings")["AccountName"]);

                browser.Call("Default.aspx", "Logout");
                Assert.Equal(HttpStatusCode.Found, browser.Get("Default.aspx").StatusCode);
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
                browser.Get("GetToken.ashx?type=pinpass&accountName=" + user.AccountName);
                string code = Regex.Replace(Regex.Match(PortalSite.Received("FENRIREX_MAIL_DIR", user.MailAddress), @"(\d ?){6}\s*$", RegexOptions.Multiline).Value, @"\s", "");

                Assert.False(browser.SignIn(user.AccountName, PortalSite.Password));
                Assert.True(browser.SignIn(user.AccountName, PortalSite.Pin + code));
            }
        }

        [Fact]
        public void AUserWhoseCodesComeByEmailMaySignInWithTheDirectoryPasswordInstead()
        {
            _site.Serve(PortalLogonTechnologies.Auto);
            User byEmail = _site.NewUser("alternate"), other = _site.NewUser("notalternate");
            byEmail.PinGridEnable2FA = byEmail.PinPhraseEnable2FA = true;
            byEmail.PinGridRequire2FA = byEmail.PinPhraseRequire2FA = true;
            byEmail.PinGridDelivery = byEmail.PinPhraseDelivery = DeliveryMethods.Email;
            byEmail.Save();
            using (var browser = new Browser(_site))
            {
                Assert.True((bool)browser.Call("Login.aspx", "GetTechnologies", new { username = byEmail.AccountName })["EnableAlternateLogin"]);
                Assert.False(Browser.SendsOn(browser.PostBack("Login.aspx?al=1&u=" + other.AccountName, "username", other.AccountName, "password", PortalSite.Password)));
                Assert.True(Browser.SendsOn(browser.PostBack("Login.aspx?al=1&u=" + byEmail.AccountName, "username", byEmail.AccountName, "password", PortalSite.Password)));
            }
        }

        [Fact]
        public void AResetCodeSentBySmsOrByEmailSignsTheUserInOnceAndAnExpiredOneDoesNot()
        {
            _site.Serve(PortalLogonTechnologies.Password);
            foreach (var (type, store, pattern) in new[] { ("SMS", "FENRIREX_SMS_DIR", @"passcode is (\d{6})"), ("Email", "FENRIREX_MAIL_DIR", @"code is <b>(\d{6})") })
            {
                User user = _site.NewUser("reset");
                string expired, code;
                using (var resetCodes = new OneTimeCodeDatabase(User.PasswordResetContainer, new Logfile()))
                {
                    resetCodes.Load();
                    expired = resetCodes.CreateOneTimeCode(user, TimeSpan.FromMinutes(-1));
                }
                using (var browser = new Browser(_site))
                {
                    Assert.Contains("status-getuser", browser.Get("Reset.aspx").Content.ReadAsStringAsync().Result);
                    Assert.Contains("status-failed", Reset(browser, user, type, expired));
                    Assert.Contains("status-getcode", Reset(browser, user, type, ""));
                    code = Regex.Match(PortalSite.Received(store, type == "SMS" ? user.MobileNumber : user.MailAddress), pattern).Groups[1].Value;

                    Assert.True(Browser.SendsOn(browser.PostBack("Reset.aspx", "username", user.AccountName, "type-select", type, "code", code)));
                    Assert.Equal(HttpStatusCode.OK, browser.Get("Default.aspx").StatusCode);
                }
                using (var browser = new Browser(_site))
                    Assert.Contains("status-failed", Reset(browser, user, type, code));
            }
        }

        static string Reset(Browser browser, User user, string type, string code) =>
            browser.PostBack("Reset.aspx", "username", user.AccountName, "type-select", type, "code", code).Content.ReadAsStringAsync().Result;
    }
}
