/*
 * Shows the OIDC login page in an off-screen DotNetBrowser view and turns the redirect into a
 * LoginResult. The constructor builds the engine and browser and hooks navigation. Once content is
 * rendered, Initialise prepares the authorize request and loads its start URL. Every navigation
 * then passes through NavigationStarting, which on the loopback redirect exchanges the response,
 * writes the result to BrowserState and closes the window. Errors at each stage are logged and
 * written to BrowserState.Error instead of being thrown, and closing disposes the browser and
 * engine.
 */
using System;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using IdentityModel.Client;
using IdentityModel.OidcClient;

using DotNetBrowser;
using DotNetBrowser.Browser;
using DotNetBrowser.Engine;
using DotNetBrowser.Handlers;
using DotNetBrowser.Navigation;
using DotNetBrowser.Navigation.Handlers;
using DotNetBrowser.Net.Handlers;
using DotNetBrowser.Net.Certificates;

using IdentityModel.OidcClient.Browser;

using Common = Fenrirex.WDA.CredentialProvider.Oidc.Common;
using System.Net.Http;
using System.Linq;

namespace Fenrirex.WDA.CredentialProvider.Oidc;

public partial class MainWindow : Window
{
    private OidcClientOptions? _options;
    private BrowserOptions _browserOptions;
    private OidcClient _client;
    private AuthorizeState _state;

    private readonly DotNetBrowser.Browser.IBrowser _browser;
    private readonly IEngine _engine;

    public MainWindow()
    {
        try
        {
            // https://dotnetbrowser-support.teamdev.com/support/solutions/articles/9000192295-tutorial-using-net-browser-in-external-application
            var options = new EngineOptions.Builder
            {
                RenderingMode = RenderingMode.OffScreen,
                // https://dotnetbrowser-support.teamdev.com/support/solutions/articles/9000166678-how-to-apply-license-key-to-dotnetbrowser
                LicenseKey = "YOUR_DOTNETBROWSER_LICENSE_KEY"
            }
            .Build();

            _engine = EngineFactory.Create(options);
            Common.Log.AddText($"Got BrowserState.IgnoreCertificateErrors: {BrowserState.IgnoreCertificateErrors}");
            // A custom check is installed only when the flag is set. A host that ends with an
            // entry of HttpUtil.SecureDomains passes only if the engine reported no verify errors,
            // and any other host is accepted. For example, with a hypothetical entry
            // "example.com", host "login.example.com" with one error is rejected.
            if (BrowserState.IgnoreCertificateErrors)
            {
                _engine.Profiles.Default.Network.VerifyCertificateHandler = new Handler<VerifyCertificateParameters, VerifyCertificateResponse>(p =>
                {
                    Common.Log.AddText("Validating certificate for hostname: " + p.HostName);
                    foreach (var s in HttpUtil.SecureDomains)
                    {
                        if (p.HostName.EndsWith(s))
                        {
                            var retValue = p.VerifyErrors.Count() == 0;
                            Common.Log.AddText( $"Returning result for {p.HostName} which was found in the secure domains list.  Result valid: {retValue}" );
                            return retValue ? VerifyCertificateResponse.Valid() : VerifyCertificateResponse.Invalid();
                        }
                    }

                    return VerifyCertificateResponse.Valid();
                });
            }

            _browser = _engine.CreateBrowser();
            // The handler blocks on NavigationStarting so that the response is processed before
            // navigation goes on. Every navigation, including the redirect, is allowed to start.
            _browser.Navigation.StartNavigationHandler = new Handler<StartNavigationParameters, StartNavigationResponse>(p =>
            {
                NavigationStarting(p.Url).GetAwaiter().GetResult();
                return StartNavigationResponse.Start();
            });

            InitializeComponent();

            Title = BrowserState.Title;

            // The view can be attached only after InitializeComponent has created browserView.
            browserView.InitializeFrom( _browser );
        }
        catch (Exception ex)
        {
            Common.Log.AddText($"An exception occurred creating the main window. {ex}");
            BrowserState.Error = $"An exception occurred creating the main window. " + ex.Message;
        }
    }

    /// <summary>
    /// An event handler has to be async void, and Initialise catches its own exceptions.
    /// </summary>
    private async void Window_ContentRendered(object sender, EventArgs e)
    {
        await Initialise();
    }

    private async Task Initialise()
    {
        Common.Log.AddHeader2("Initialise");

        try
        {
            _options = new OidcClientOptions
            {
                Authority = BrowserState.Authority!,
                ClientId = BrowserState.ClientId!,
                Scope = "openid profile rest_api_external",
                RedirectUri = "http://127.0.0.1/pkce",
                Browser = new EmbeddedBrowser(),
                Policy = new Policy
                {
                    RequireIdentityTokenSignature = false
                }
            };

            var util = HttpUtil.Create(false, Common.Log);

            _client = new OidcClient(_options);
            _options.BackchannelHandler = util.GetHttpHandler();

            Common.Log.AddText("Preparing login.");
            // The username is passed as an extra parameter on the authorize request that
            // PrepareLoginAsync builds.
            _state = await _client.PrepareLoginAsync(new Parameters {{ "username", BrowserState.Username}});

            // Setting _browserOptions is what allows IsBrowserNavigatingToRedirectUri to match, so
            // any redirect seen before this point is ignored.
            _browserOptions = new BrowserOptions(_state.StartUrl, _options.RedirectUri)
            {
                Timeout = TimeSpan.FromSeconds(300),
                DisplayMode = DisplayMode.Visible
            };

            Common.Log.AddText( "Navigating to url " + _state.StartUrl + " using LoadUrlAsync");

            var result = await _browser.Navigation.LoadUrl(_state.StartUrl);

            Common.Log.AddText($"Got result: {result}");
        }
        catch (Exception ex)
        {
            Common.Log.AddText($"Unexpected error in Initialise: {ex}");
            BrowserState.Error = $"Unexpected error initialising browser. " + ex.Message;
        }
    }

    private async Task NavigationStarting(string url)
    {
        Common.Log.AddHeader2("NavigationStarting");

        if (String.IsNullOrEmpty(url))
        {
            return;
        }

        try
        {
            Common.Log.AddText($"Checking url: {url} starts with: {_browserOptions.EndUrl} ");
            // A malformed url throws here and ends up in the catch below, which records the error.
            if (IsBrowserNavigatingToRedirectUri(new Uri(url)))
            {
                var data = new Uri(url).AbsoluteUri;

                LoginResult result = await _client.ProcessResponseAsync(data, _state);

                Common.Log.AddText($"Setting browser state LoginResult: {result}");
                BrowserState.LoginResult = result;
                // The result is stored even when it is an error, so the caller gets its error
                // details as well as this message.
                if (result.IsError)
                {
                    BrowserState.Error = "Error processing login result";
                }

                // The navigation handler may run off the window's thread, and Close must run on
                // the dispatcher thread, so the call is marshalled there when needed.
                if (Dispatcher.CheckAccess())
                {
                    Common.Log.AddText("Closing browser window.");
                    Close();
                }
                else
                {
                    Dispatcher.Invoke(() =>
                    {
                        Close();
                    }, DispatcherPriority.Normal);
                }
            }
        }
        catch (Exception ex)
        {
            Common.Log.AddText($"Unexpected error in NavigationStarting: {ex}");
            BrowserState.Error = $"Unexpected error navigating to the login page. " + ex.Message;
        }
    }

    private bool IsBrowserNavigatingToRedirectUri(Uri uri)
    {
        if (_browserOptions == null)
        {
            return false;
        }

        return uri.AbsoluteUri.StartsWith("http://127.0.0.1");
    }

    private void Window_Closing(object sender, CancelEventArgs e)
    {
        // The browser is disposed before the engine, in the reverse order of their creation.
        _browser?.Dispose();
        _engine?.Dispose();
    }
}
