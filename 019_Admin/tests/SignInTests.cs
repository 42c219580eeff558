/*
 * Checks who the admin portal lets in, first in password mode and then in one-time-code mode. Each
 * test asks the shared AdminSite to serve the mode it needs, then opens a fresh Browser with its
 * own cookies.
 */
using System;
using System.Net;
using System.Net.Http;
using Fenrirex.Core;
using Xunit;

namespace Fenrirex.Web.Admin.Tests
{
    /// <summary>Who gets in, in both sign-in modes.</summary>
    [Collection("Admin")]
    public class SignInTests
    {
        readonly AdminSite _site;
        public SignInTests(AdminSite site) => _site = site;

        [Fact]
        public void OnlyMembersOfTheAdministratorsOrOperatorsRoleGetIn()
        {
            _site.Serve(PortalLogonTechnologies.Password);
            string operatorAccount = _site.NewAccount("operator", Roles.Operators), other = _site.NewAccount("other");
            using (var browser = new Browser(_site))
            {
                // Without a session the portal answers with a redirect instead of the page.
                Assert.Equal(HttpStatusCode.Found, browser.Get("Default.aspx").StatusCode);
                Assert.Contains("/Admin/Login.aspx", Assert.Throws<HttpRequestException>(() => browser.Call("GetDomains")).Message);
                // An account in neither role is flagged as an error before any password is tried.
                Assert.True((bool)browser.Call("GetTechnologies", new { username = other }, "Login.aspx")["error"]);
                Assert.False(browser.SignIn(other, AdminSite.Password));
                Assert.False(browser.SignIn(operatorAccount, "Wrong-Pass-1"));
                Assert.False(browser.SignIn("nobody-" + Guid.NewGuid().ToString("N").Substring(0, 8), AdminSite.Password));
                Assert.True(browser.SignIn(operatorAccount, AdminSite.Password));
                Assert.Equal("Operator", (string)browser.Call("GetSettings")["Role"]);

                // The session stays open after this removal, yet the next call is denied, so role
                // membership is checked on each call and not only at sign-in.
                AdminSite.AddToRole(operatorAccount, Roles.Operators, remove: true);
                Assert.Contains("Access is Denied", Assert.Throws<HttpRequestException>(() => browser.Call("GetDomains")).Message);

                browser.Call("Logout");
                Assert.Equal(HttpStatusCode.Found, browser.Get("Default.aspx").StatusCode);
            }
        }

        [Fact]
        public void InPinModeAnAdministratorSignsInWithAPasscodeAndUnknownNamesGetStableTechnologies()
        {
            // The user is prepared and saved before Serve switches to Otc, which restarts the
            // site. Its emergency override code "Override-9" is what the password field takes in
            // this mode.
            User admin = _site.NewUser("pinadmin", Roles.Administrators);
            admin.Enabled = true;
            admin.EnableEmergencyOverride(TemporaryAccessCodeExpiryMethods.nLoginsOrTimePeriod, false, "Override-9");
            admin.Save();
            _site.Serve(PortalLogonTechnologies.Otc);
            using (var browser = new Browser(_site))
            {
                Assert.Equal("Otc", (string)browser.Call("GetLoginSettings", new { isAlternate = false }, "Login.aspx")["PinTechnology"]);
                var unknown = new { username = "nobody-" + Guid.NewGuid().ToString("N").Substring(0, 8) };
                var technologies = browser.Call("GetTechnologies", unknown, "Login.aspx");
                Assert.False((bool)technologies["error"]);
                // Asking twice for the same unknown name must give identical answers, so an
                // unknown name gets the same technologies each time.
                Assert.Equal(technologies.ToString(), browser.Call("GetTechnologies", unknown, "Login.aspx").ToString());

                Assert.False(browser.SignIn(admin.AccountName, "Override-0"));
                Assert.True(browser.SignIn(admin.AccountName, "Override-9"));
                Assert.Equal("Administrator", (string)browser.Call("GetSettings")["Role"]);
            }
        }
    }
}
