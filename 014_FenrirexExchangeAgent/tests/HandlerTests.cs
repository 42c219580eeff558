/*
 * Runs the Exchange Agent's ApiHttpHandler in this process, on requests built with
 * SimpleWorkerRequest under the virtual path /owa, and captures what the handler writes. The first
 * test writes a policy and replaces Common.Policy, then reads the settings and the logo. The
 * second issues a push session cookie, sends it back under a key that was never issued, and
 * expects it rejected and expired.
 */
using System;
using System.IO;
using System.Text;
using System.Web;
using System.Web.Hosting;
using Xunit;

namespace Fenrirex.ExchangeAgent.Tests
{
    /// <summary>
    /// The handler in this process, with the request context the web host would give it: the
    /// policy's branches that need no server and a forged push session cookie.
    /// </summary>
    [Collection("Machine")]
    public class HandlerTests
    {
        /// <summary>
        /// The page is api/ plus the path, the query is passed as given, and the response goes to
        /// the writer supplied, or to a throwaway one.
        /// </summary>
        static HttpContext Context(string path, string query, TextWriter output = null) =>
            new HttpContext(new SimpleWorkerRequest("/owa", AppDomain.CurrentDomain.BaseDirectory, "api/" + path, query, output ?? new StringWriter()));

        static string Get(string path, string query = "")
        {
            var output = new StringWriter();
            var context = Context(path, query, output);
            // Wait blocks until the asynchronous handler finishes. Flush then pushes the buffered
            // response into the writer before it is read.
            new ApiHttpHandler().ProcessRequestAsync(context).Wait();
            context.Response.Flush();
            return output.ToString();
        }

        [Fact]
        public void WhenMfaIsRequiredTheSettingsAndLogoFollowThePolicyWithoutAskingTheServer()
        {
            MachineRegistry.SetPolicy(disableDeviceless: 1, requireMfa: 1, enableAdPasswordless: 0, authenticationTechnology: 1);
            // ExchangeAgentPolicy reads the registry only in its constructor, so the handler sees
            // the new policy only once it is replaced here.
            Common.Policy = new ExchangeAgentPolicy();

            // authenticationType 1 follows the policy's technology 1, and force2Fa follows
            // RequireMFA.
            Assert.Equal("{\"authenticationType\":1, \"force2Fa\":true, \"isMfaUser\":true, \"hasPassword\":false, \"isHealthMailbox\":false}", Get("getsettings", "alice"));
            Assert.Contains("Title\0PINphrase200", Encoding.ASCII.GetString(Convert.FromBase64String(Get("getlogo"))));
        }

        [Fact]
        public void AForgedPushSessionCookieIsExpired()
        {
            var account = Guid.NewGuid().ToString();
            var first = Context("dostep", "alice");
            Push.SetUpdateSession(first, account);
            HttpCookie cookie = first.Response.Cookies["signal-sessions-" + account];

            var forged = new HttpCookie(cookie.Name);
            // The forged cookie keeps the value that was issued but stores it under a key
            // SetUpdateSession never issued.
            forged.Values.Add(HttpServerUtility.UrlTokenEncode(new byte[64]), cookie.Values[0]);
            var next = Context("dostep", "alice");
            next.Request.Cookies.Add(forged);
            Assert.Null(Push.GetSession(next, account));
            // The response sends the cookie back with an expiry in the past, so that the browser
            // drops it.
            Assert.True(next.Response.Cookies[cookie.Name].Expires < DateTime.Now);
        }
    }
}
