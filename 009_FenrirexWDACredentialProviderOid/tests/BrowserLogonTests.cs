using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using DotNetBrowser.Engine;
using DotNetBrowser.Handlers;
using DotNetBrowser.Navigation.Handlers;
using IdentityModel.Client;
using IdentityModel.OidcClient;
using Xunit;

namespace Fenrirex.WDA.CredentialProvider.Oidc.Tests
{
    /// <summary>
    /// The identity provider's stand-in (stubs/identityprovider) on a free port of localhost, with Mono's
    /// machine registry in a folder of this test project; stopped when the tests are done.
    /// </summary>
    public sealed class IdentityProvider : IDisposable
    {
        private readonly Process _server;

        public IdentityProvider()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "registry"));
            var unused = new TcpListener(IPAddress.Loopback, 0);
            unused.Start();
            Authority = $"http://localhost:{((IPEndPoint)unused.LocalEndpoint).Port}";
            unused.Stop();
            string checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."));
            _server = Process.Start(new ProcessStartInfo("python3", $"{checkout}/stubs/identityprovider/identityprovider.py --port {new Uri(Authority).Port}")
            {
                UseShellExecute = false,
                RedirectStandardError = true
            });
            while (!_server.StandardError.ReadLine().Contains(" on "))
            {
            }
            Task.Run(() => _server.StandardError.ReadToEnd());
        }

        public string Authority { get; }

        public void Dispose()
        {
            _server.Kill();
            _server.WaitForExit();
        }
    }

    /// <summary>
    /// The sign-in at the identity provider that MainWindow does for BrowserLogon.Authenticate,
    /// step by step as MainWindow takes them: its client options and back-channel handler,
    /// the login prepared with the username, the browser (the DotNetBrowser stand-in) loading the
    /// authorize address, and the first address that begins with http://127.0.0.1 (the redirect to
    /// http://127.0.0.1/pkce) caught at the start of its navigation and handed to
    /// ProcessResponseAsync. MainWindow itself is a WPF window, which Mono
    /// cannot load.
    /// </summary>
    public class BrowserLogonTests : IClassFixture<IdentityProvider>
    {
        private readonly IdentityProvider _provider;

        public BrowserLogonTests(IdentityProvider provider)
        {
            _provider = provider;
        }

        private async Task<LoginResult> SignIn(string username)
        {
            var options = new OidcClientOptions
            {
                Authority = _provider.Authority,
                ClientId = "windows-logon",
                Scope = "openid profile rest_api_external",
                RedirectUri = "http://127.0.0.1/pkce",
                Policy = new Policy { RequireIdentityTokenSignature = false }
            };
            var client = new OidcClient(options);
            options.BackchannelHandler = HttpUtil.Create(false, Common.Log).GetHttpHandler();
            AuthorizeState state = await client.PrepareLoginAsync(new Parameters { { "username", username } });

            LoginResult result = null;
            using (IEngine engine = EngineFactory.Create(new EngineOptions.Builder { RenderingMode = RenderingMode.OffScreen }.Build()))
            {
                var browser = engine.CreateBrowser();
                browser.Navigation.StartNavigationHandler = new Handler<StartNavigationParameters, StartNavigationResponse>(p =>
                {
                    if (p.Url.StartsWith("http://127.0.0.1"))
                    {
                        result = client.ProcessResponseAsync(new Uri(p.Url).AbsoluteUri, state).GetAwaiter().GetResult();
                    }
                    return StartNavigationResponse.Start();
                });
                await browser.Navigation.LoadUrl(state.StartUrl);
            }
            return result;
        }

        [Fact]
        public async Task TheUserNamedIsSignedInAndGetsAnAccessToken()
        {
            LoginResult result = await SignIn(@"FENRIREX\alice");

            Assert.False(result.IsError, result.Error);
            Assert.False(string.IsNullOrEmpty(result.AccessToken));
            Assert.Equal(@"FENRIREX\alice", result.User.Claims.Single(c => c.Type == "name").Value);
        }

        [Fact]
        public async Task ASignInWithNoUserComesBackAsAnError()
        {
            LoginResult result = await SignIn("");

            Assert.True(result.IsError);
            Assert.Equal("login_required", result.Error);
        }
    }
}
