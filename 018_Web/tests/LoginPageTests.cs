/*
 * Drives the login page's page methods and its challenge handler through a Browser on the shared
 * PortalSite. Each test serves the site in Auto mode and makes its own user with NewUser.
 */
using System.Linq;
using System.Net;
using System.Net.Http;
using Fenrirex.Core;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Fenrirex.Web.Tests
{
    /// <summary>What the login page asks before a user signs in: its settings and a user's technologies, and the challenge images.</summary>
    [Collection("Portal")]
    public class LoginPageTests
    {
        readonly PortalSite _site;
        public LoginPageTests(PortalSite site) => _site = site;

        [Fact]
        public void TheLoginPageAnswersAUsersTechnologiesAndStableMadeUpOnesForAnUnknownName()
        {
            _site.Serve(PortalLogonTechnologies.Auto);
            User user = _site.NewUser("tech");
            using (var browser = new Browser(_site))
            {
                JToken settings = browser.Call("Login.aspx", "GetLoginSettings", new { isAlternate = false });
                Assert.Equal("Auto", (string)settings["PinTechnology"]);
                // The alternate form of the login settings reports Password even while the site
                // serves Auto.
                Assert.Equal("Password", (string)browser.Call("Login.aspx", "GetLoginSettings", new { isAlternate = true })["PinTechnology"]);

                JToken known = browser.Call("Login.aspx", "GetTechnologies", new { username = user.AccountName });
                Assert.False((bool)known["error"]);
                Assert.True((bool)known["PinGridEnabled"] && (bool)known["PinPhraseEnabled"] && (bool)known["PinPassEnabled"]);

                // Not one of the four: the answer for a name the directory lacks is made up, the same each time.
                string[] unknown = Enumerable.Range(0, 4).Select(i => browser.Call("Login.aspx", "GetTechnologies", new { username = "nobody-" + i }).ToString()).ToArray();
                Assert.All(unknown, answer => Assert.Contains("\"error\": false", answer));
                // Asking again for the same four names must give exactly the same texts in the
                // same order.
                Assert.Equal(unknown, Enumerable.Range(0, 4).Select(i => browser.Call("Login.aspx", "GetTechnologies", new { username = "nobody-" + i }).ToString()));
                // Four identical answers would pass both checks above, so this check requires at
                // least two different made-up answers.
                Assert.NotEqual(1, unknown.Distinct().Count());
            }
        }

        [Fact]
        public void AUsersPinGridChallengeIsServedAsAnImage()
        {
            _site.Serve(PortalLogonTechnologies.Auto);
            User user = _site.NewUser("grid");
            using (var browser = new Browser(_site))
            using (HttpResponseMessage response = browser.Get("GetToken.ashx?type=pingrid&accountName=" + user.AccountName))
            {
                Assert.Equal(HttpStatusCode.OK, response.StatusCode);
                Assert.Equal("image/png", response.Content.Headers.ContentType.MediaType);
                // The body must start with the first four bytes of the PNG signature, so an error
                // page sent with an image content type would fail here.
                Assert.Equal(new byte[] { 0x89, (byte)'P', (byte)'N', (byte)'G' }, response.Content.ReadAsByteArrayAsync().Result.Take(4));
            }
        }
    }
}
