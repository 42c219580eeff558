// Stand-in for AD FS, doing its part for one additional-authentication adapter and no more: loads
// the adapter, reads its metadata, hands it its configuration (OnAuthenticationPipelineLoad), then
// runs one sign-in for the user named by the identity claim: IsAvailableForUser, BeginAuthentication
// (the page the browser would show is printed), and, with the passcode the user typed, the form's
// fields are posted back as proof data to TryEndAuthentication (OnError when it throws); the claims
// it issues are checked against the metadata's methods and printed.
//
//   mono AdfsExample.exe ASSEMBLY TYPE UPN [PASSCODE] [--config FILE]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security.Claims;
using System.Text.RegularExpressions;
using Microsoft.IdentityServer.Web.Authentication.External;

namespace Fenrirex.Stubs.AdfsAuthentication.Example
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            var positional = new List<string>();
            string configFile = null;
            for (var i = 0; i < args.Length; i++)
            {
                if (args[i] == "--config") configFile = args[++i];
                else positional.Add(args[i]);
            }
            if (positional.Count < 3)
            {
                Console.Error.WriteLine("usage: AdfsExample ASSEMBLY TYPE UPN [PASSCODE] [--config FILE]");
                return 2;
            }

            var type = Assembly.LoadFrom(positional[0]).GetType(positional[1], true);
            var adapter = (IAuthenticationAdapter)Activator.CreateInstance(type);
            using (var config = configFile == null ? (Stream)new MemoryStream() : File.OpenRead(configFile))
            using (var host = new AdfsHost(adapter, config))
            {
                var metadata = host.Metadata;
                Console.WriteLine($"adapter: {type.FullName} \"{metadata.AdminName}\"");
                Console.WriteLine($"  friendly names: {string.Join("; ", metadata.FriendlyNames.Select(n => $"{n.Key}: {n.Value}"))}");
                Console.WriteLine($"  methods: {string.Join(" ", metadata.AuthenticationMethods)}");
                Console.WriteLine($"  identity claims: {string.Join(" ", metadata.IdentityClaims)} (required: {metadata.RequiresIdentity})");

                var available = host.IsAvailableForUser(positional[2]);
                Console.WriteLine($"IsAvailableForUser({positional[2]}): {available}");
                if (!available) return 1;

                Console.WriteLine("BeginAuthentication page:");
                Console.WriteLine(host.BeginAuthentication());
                if (positional.Count < 4) return 0;

                var page = host.TryEndAuthentication(positional[3]);
                if (host.Claims.Length == 0)
                {
                    Console.WriteLine("TryEndAuthentication page:");
                    Console.WriteLine(page);
                    return 1;
                }
                Console.WriteLine("TryEndAuthentication claims:");
                foreach (var claim in host.Claims)
                    Console.WriteLine($"  {claim.Type} = {claim.Value}");
                return 0;
            }
        }
    }

    /// <summary>
    /// AD FS with one adapter loaded, running one sign-in at a time. Each step returns the page the
    /// browser is sent. AD FS also hands the adapter the browser's HTTP request; this host has none
    /// and hands null (the adapter only logs the request's fields).
    /// </summary>
    public sealed class AdfsHost : IDisposable
    {
        private const string AuthenticationMethodClaim = "http://schemas.microsoft.com/ws/2008/06/identity/claims/authenticationmethod";

        private readonly IAuthenticationAdapter _adapter;
        private readonly int _lcid;
        private Claim _identityClaim;
        private string _page = "";

        public AdfsHost(IAuthenticationAdapter adapter, Stream config, int lcid = 1033)
        {
            _adapter = adapter;
            _lcid = lcid;
            Metadata = adapter.Metadata;
            adapter.OnAuthenticationPipelineLoad(new MethodConfigData(config));
        }

        public IAuthenticationAdapterMetadata Metadata { get; }
        public AuthenticationContext Context { get; private set; }
        public Claim[] Claims { get; private set; } = new Claim[0];

        /// <summary>Starts a sign-in: primary authentication has named the user by the claim the metadata asks for.</summary>
        public bool IsAvailableForUser(string identity)
        {
            _identityClaim = new Claim(Metadata.IdentityClaims[0], identity);
            Context = new AuthenticationContext(_lcid);
            Claims = new Claim[0];
            return _adapter.IsAvailableForUser(_identityClaim, Context);
        }

        public string BeginAuthentication()
        {
            return _page = Render(_adapter.BeginAuthentication(_identityClaim, null, Context));
        }

        /// <summary>
        /// The user types the passcode into the page's text field and submits the form: its named
        /// fields become the proof data. Null together with claims ends the sign-in; the claims
        /// must be among the metadata's methods. Otherwise the page shown is the adapter's, or
        /// OnError's when the adapter throws ExternalAuthenticationException.
        /// </summary>
        public string TryEndAuthentication(string passcode)
        {
            var proofData = new ProofData();
            foreach (var field in FillForm(_page, passcode))
                proofData.Properties[field.Key] = field.Value;

            IAdapterPresentation presentation;
            try
            {
                presentation = _adapter.TryEndAuthentication(Context, proofData, null, out var claims);
                if (presentation == null)
                {
                    foreach (var claim in claims.Where(c => c.Type == AuthenticationMethodClaim && !Metadata.AuthenticationMethods.Contains(c.Value)))
                        throw new InvalidOperationException($"The adapter issued the authentication method {claim.Value}, which its metadata does not list.");
                    Claims = claims;
                    return _page = "";
                }
            }
            catch (ExternalAuthenticationException ex)
            {
                presentation = _adapter.OnError(null, ex);
            }
            return _page = Render(presentation);
        }

        public void Dispose()
        {
            _adapter.OnAuthenticationPipelineUnload();
        }

        private string Render(IAdapterPresentation presentation)
        {
            var form = presentation as IAdapterPresentationForm;
            return $"<html><head><title>{WebUtility.HtmlEncode(presentation.GetPageTitle(_lcid))}</title>{form?.GetFormPreRenderHtml(_lcid)}</head>\n<body>\n" +
                   $"{form?.GetFormHtml(_lcid).Replace("%AuthMethod%", _adapter.GetType().FullName).Replace("%Context%", Context.ActivityId)}\n</body></html>";
        }

        /// <summary>The form's named inputs as a browser posts them: text and password fields get the passcode.</summary>
        private static Dictionary<string, string> FillForm(string page, string passcode)
        {
            var fields = new Dictionary<string, string>();
            foreach (Match input in Regex.Matches(page, @"<input\b[^>]*>", RegexOptions.IgnoreCase))
            {
                var attributes = Regex.Matches(input.Value, @"([\w-]+)\s*=\s*""([^""]*)""").Cast<Match>()
                    .ToDictionary(m => m.Groups[1].Value.ToLowerInvariant(), m => WebUtility.HtmlDecode(m.Groups[2].Value));
                if (!attributes.TryGetValue("name", out var name)) continue;
                var type = attributes.TryGetValue("type", out var t) ? t.ToLowerInvariant() : "text";
                fields[name] = type == "text" || type == "password" ? passcode : attributes.TryGetValue("value", out var v) ? v : "";
            }
            return fields;
        }
    }

    public sealed class AuthenticationContext : IAuthenticationContext
    {
        public AuthenticationContext(int lcid)
        {
            Lcid = lcid;
        }

        public Dictionary<string, object> Data { get; } = new Dictionary<string, object>();
        public int Lcid { get; }
        public string ActivityId { get; } = Guid.NewGuid().ToString();
    }

    public sealed class ProofData : IProofData
    {
        public Dictionary<string, object> Properties { get; } = new Dictionary<string, object>();
    }

    public sealed class MethodConfigData : IAuthenticationMethodConfigData
    {
        public MethodConfigData(Stream data)
        {
            Data = data;
        }

        public Stream Data { get; }
    }
}
