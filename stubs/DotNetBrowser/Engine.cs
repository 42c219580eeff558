// Stand-in for DotNetBrowser's engine and browser: an engine made from its options holds one
// profile whose network settings carry the certificate check; a browser navigates over HTTP.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Security;
using System.Threading.Tasks;
using DotNetBrowser.Browser;
using DotNetBrowser.Handlers;
using DotNetBrowser.Navigation;
using DotNetBrowser.Navigation.Handlers;
using DotNetBrowser.Net.Certificates;
using DotNetBrowser.Net.Handlers;

namespace DotNetBrowser.Handlers
{
    public class Handler<TParameters, TResponse>
    {
        private readonly Func<TParameters, TResponse> _handle;

        public Handler(Func<TParameters, TResponse> handle)
        {
            _handle = handle;
        }

        public TResponse Handle(TParameters parameters) => _handle(parameters);
    }
}

namespace DotNetBrowser.Engine
{
    public enum RenderingMode
    {
        HardwareAccelerated,
        OffScreen
    }

    public sealed class EngineOptions
    {
        public RenderingMode RenderingMode { get; private set; }
        public string LicenseKey { get; private set; }

        public sealed class Builder
        {
            public RenderingMode RenderingMode { get; set; }
            public string LicenseKey { get; set; }

            public EngineOptions Build() => new EngineOptions { RenderingMode = RenderingMode, LicenseKey = LicenseKey };
        }
    }

    public interface IEngine : IDisposable
    {
        IProfiles Profiles { get; }
        IBrowser CreateBrowser();
    }

    public interface IProfiles
    {
        IProfile Default { get; }
    }

    public interface IProfile
    {
        INetwork Network { get; }
    }

    public interface INetwork
    {
        Handler<VerifyCertificateParameters, VerifyCertificateResponse> VerifyCertificateHandler { get; set; }
    }

    public static class EngineFactory
    {
        public static IEngine Create(EngineOptions options) => new Engine(options);
    }

    internal sealed class Engine : IEngine, IProfiles, IProfile, INetwork
    {
        private readonly List<IBrowser> _browsers = new List<IBrowser>();

        internal Engine(EngineOptions options)
        {
            // The options are kept but never read: no license key is checked and the rendering
            // mode changes nothing, unlike DotNetBrowser, whose engine checks the license and
            // starts Chromium.
            Options = options;
        }

        internal EngineOptions Options { get; }
        public IProfiles Profiles => this;
        public IProfile Default => this;
        public INetwork Network => this;
        public Handler<VerifyCertificateParameters, VerifyCertificateResponse> VerifyCertificateHandler { get; set; }

        public IBrowser CreateBrowser()
        {
            var browser = new Browser.Browser(this);
            _browsers.Add(browser);
            return browser;
        }

        public void Dispose() => _browsers.ForEach(b => b.Dispose());
    }
}

namespace DotNetBrowser.Browser
{
    public interface IBrowser : IDisposable
    {
        INavigation Navigation { get; }
    }

    internal sealed class Browser : IBrowser, INavigation
    {
        private const int MaxRedirects = 20;
        private readonly HttpClient _client;

        internal Browser(Engine.Engine engine)
        {
            var handler = new HttpClientHandler { AllowAutoRedirect = false, UseCookies = true, CookieContainer = new CookieContainer() };
            // Without a handler only certificates that pass the system's checks are taken.
            handler.ServerCertificateCustomValidationCallback = (request, certificate, chain, errors) =>
                engine.VerifyCertificateHandler == null
                    ? errors == SslPolicyErrors.None
                    : engine.VerifyCertificateHandler.Handle(new VerifyCertificateParameters(request.RequestUri.Host, errors)).IsValid;
            _client = new HttpClient(handler);
        }

        public INavigation Navigation => this;
        public Handler<StartNavigationParameters, StartNavigationResponse> StartNavigationHandler { get; set; }
        public event Action<string> Navigated;

        /// <summary>
        /// Loads the address and every redirect after it, each one offered to the start handler
        /// first; ends at the first page that is not a redirect, or at a failure.
        /// </summary>
        public Task<NavigationResult> LoadUrl(string url) => Task.Run(async () =>
        {
            for (int i = 0; i <= MaxRedirects; i++)
            {
                // The handler's response is thrown away, so it can't stop a navigation the way
                // DotNetBrowser's StartNavigationResponse.Ignore does, and StartNavigationResponse
                // here offers only Start.
                StartNavigationHandler?.Handle(new StartNavigationParameters(url));
                HttpResponseMessage response;
                try
                {
                    // Pages are only fetched over HTTP, with no rendering or script, so a redirect
                    // made by script or a meta refresh is not followed as it would be in
                    // DotNetBrowser.
                    response = await _client.GetAsync(url).ConfigureAwait(false);
                }
                catch (HttpRequestException)
                {
                    return new NavigationResult(url, NavigationStatus.Failed);
                }
                using (response)
                {
                    Navigated?.Invoke(url);
                    if ((int)response.StatusCode / 100 != 3 || response.Headers.Location == null)
                    {
                        return new NavigationResult(url, response.IsSuccessStatusCode ? NavigationStatus.Success : NavigationStatus.Failed);
                    }
                    url = new Uri(new Uri(url), response.Headers.Location).AbsoluteUri;
                }
            }
            return new NavigationResult(url, NavigationStatus.Failed);
        });

        public void Dispose() => _client.Dispose();
    }
}

namespace DotNetBrowser.Navigation
{
    public interface INavigation
    {
        Handler<StartNavigationParameters, StartNavigationResponse> StartNavigationHandler { get; set; }
        event Action<string> Navigated;
        Task<NavigationResult> LoadUrl(string url);
    }

    public enum NavigationStatus
    {
        Success,
        Failed
    }

    public sealed class NavigationResult
    {
        internal NavigationResult(string url, NavigationStatus status)
        {
            Url = url;
            Status = status;
        }

        public string Url { get; }
        public NavigationStatus Status { get; }

        public override string ToString() => $"{Status}: {Url}";
    }
}

namespace DotNetBrowser.Navigation.Handlers
{
    public sealed class StartNavigationParameters
    {
        internal StartNavigationParameters(string url)
        {
            Url = url;
        }

        public string Url { get; }
    }

    public sealed class StartNavigationResponse
    {
        public static StartNavigationResponse Start() => new StartNavigationResponse();
    }
}

namespace DotNetBrowser.Net.Certificates
{
    /// <summary>
    /// Only two of DotNetBrowser's error kinds exist here: VerifyCertificateParameters turns a name
    /// mismatch into CommonNameInvalid and turns chain errors or a missing certificate into
    /// AuthorityInvalid.
    /// </summary>
    public enum CertificateVerifyError
    {
        CommonNameInvalid,
        AuthorityInvalid
    }
}

namespace DotNetBrowser.Net.Handlers
{
    public sealed class VerifyCertificateParameters
    {
        internal VerifyCertificateParameters(string hostName, SslPolicyErrors errors)
        {
            HostName = hostName;
            var verifyErrors = new List<CertificateVerifyError>();
            if (errors.HasFlag(SslPolicyErrors.RemoteCertificateNameMismatch)) verifyErrors.Add(CertificateVerifyError.CommonNameInvalid);
            if (errors.HasFlag(SslPolicyErrors.RemoteCertificateChainErrors) || errors.HasFlag(SslPolicyErrors.RemoteCertificateNotAvailable)) verifyErrors.Add(CertificateVerifyError.AuthorityInvalid);
            VerifyErrors = verifyErrors;
        }

        public string HostName { get; }
        public IEnumerable<CertificateVerifyError> VerifyErrors { get; }
    }

    public sealed class VerifyCertificateResponse
    {
        internal bool IsValid { get; private set; }

        public static VerifyCertificateResponse Valid() => new VerifyCertificateResponse { IsValid = true };
        public static VerifyCertificateResponse Invalid() => new VerifyCertificateResponse();
    }
}
