/*
 * Starts the Exchange Agent handler under nginx and fastcgi-mono-server4 through tools/web.sh,
 * once for the whole test class, and sends it HTTP requests. The fixture finds the checkout,
 * writes a web.apps file, picks loopback ports, sets the push policy and starts the site, and
 * Dispose stops it. The tests then check the handler's answers while the server it names cannot be
 * reached.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Text;
using Xunit;

namespace Fenrirex.ExchangeAgent.Tests
{
    /// <summary>
    /// The handler's site served as the README starts it (tools/web.sh: nginx and
    /// fastcgi-mono-server4), on ports of its own, with the push technology in its policy.
    /// </summary>
    public sealed class ExchangeAgentSite : IDisposable
    {
        readonly string _checkout;
        /// <summary>
        /// Settings handed only to each web.sh child process, on top of the environment it
        /// inherits; this process's own environment is left as it is.
        /// </summary>
        readonly Dictionary<string, string> _environment = new Dictionary<string, string>();
        public readonly HttpClient Client;

        public ExchangeAgentSite()
        {
            _checkout = AppDomain.CurrentDomain.BaseDirectory;
            // BaseDirectory ends in a slash, and GetDirectoryName of "/a/b/" is "/a/b", so without
            // TrimEnd the loop would stay on the same folder.
            while (!File.Exists(Path.Combine(_checkout, "tools", "web.sh")))
                _checkout = Path.GetDirectoryName(_checkout.TrimEnd('/'));
            // tools/env.sh keeps Mono's registry in $FENRIREX_RUN/registry: the folder MachineRegistry names.
            string run = AppDomain.CurrentDomain.BaseDirectory;
            string apps = Path.Combine(run, "web.apps");
            // One line per site, path then folder; only /owa is listed, so the server's web API is
            // not served.
            File.WriteAllText(apps, "/owa " + Path.Combine(_checkout, "014_FenrirexExchangeAgent", "src") + "\n");
            int port = MachineRegistry.ClosedPort();
            _environment["FENRIREX_RUN"] = run;
            _environment["FENRIREX_WEB_APPS"] = apps;
            _environment["FENRIREX_HTTP_PORT"] = port.ToString();
            // HTTPS and FastCGI also get ports of their own, so the site's listeners do not clash
            // with ports already in use.
            _environment["FENRIREX_HTTPS_PORT"] = MachineRegistry.ClosedPort().ToString();
            _environment["FENRIREX_FASTCGI_PORT"] = MachineRegistry.ClosedPort().ToString();
            MachineRegistry.SetPolicy(disableDeviceless: 0, requireMfa: 0, enableAdPasswordless: 0, authenticationTechnology: 3);
            WebSh("start");
            Client = new HttpClient { BaseAddress = new Uri($"http://127.0.0.1:{port}/owa/api/") };
        }

        void WebSh(string command)
        {
            var start = new ProcessStartInfo("bash", "tools/web.sh " + command) { WorkingDirectory = _checkout, UseShellExecute = false };
            foreach (var pair in _environment)
                start.EnvironmentVariables[pair.Key] = pair.Value;
            using (var process = Process.Start(start))
            {
                process.WaitForExit();
                // A failed start throws here, which fails the fixture and with it every test of
                // the class.
                if (process.ExitCode != 0)
                    throw new InvalidOperationException($"tools/web.sh {command} exited with {process.ExitCode}");
            }
        }

        public string Get(string pathAndQuery) => Client.GetStringAsync(pathAndQuery).Result;

        public void Dispose()
        {
            Client.Dispose();
            WebSh("stop");
        }
    }

    /// <summary>Requests to the running handler; the server's web API isn't served.</summary>
    [Collection("Machine")]
    public class SiteTests : IClassFixture<ExchangeAgentSite>
    {
        readonly ExchangeAgentSite _site;

        public SiteTests(ExchangeAgentSite site) => _site = site;

        /// <summary>
        /// The logos are PNGs; ASCII decoding leaves their text chunk readable as keyword, NUL,
        /// then text, which the logo test matches.
        /// </summary>
        static string PngTitle(string base64) => Encoding.ASCII.GetString(Convert.FromBase64String(base64));

        [Fact]
        public void SettingsAnswerTheHealthMailboxAtOnceAndAUserTheServerDoesNotKnowIsNoMfaUser()
        {
            // The health mailbox's answer has no authenticationType, unlike the second answer,
            // whose 3 is the technology the fixture set in the policy.
            Assert.Equal("{\"force2Fa\":false, \"isMfaUser\":false, \"hasPassword\":false, \"isHealthMailbox\":true}", _site.Get("getsettings?HealthMailbox0a1b"));
            Assert.Equal("{\"authenticationType\":3, \"force2Fa\":false, \"isMfaUser\":false, \"hasPassword\":false, \"isHealthMailbox\":false}", _site.Get("getsettings?alice%40fenrirex.test"));
        }

        [Fact]
        public void TheLogosOfThePolicysTechnologyAndOfTheOneTimeCodeAreServed()
        {
            Assert.Contains("Title\0pushcrop200", PngTitle(_site.Get("getlogo")));
            Assert.Contains("Title\0pushotpcrop200", PngTitle(_site.Get("getpushotplogo")));
        }

        [Fact]
        public void AChallengeIsAskedOfTheServerAndItsFailureReturned()
        {
            // The named server's port has no listener, so the challenge request fails and the
            // handler's answer carries that failure.
            Assert.Contains("refused", _site.Get("gettoken?accountName=alice"));
        }
    }
}
