// Stand-in for IIS Windows authentication, which nginx + fastcgi-mono-server4 lack. In a site whose
// Web.config says <authentication mode="Windows">, this HTTP module signs a request in from HTTP
// Basic credentials, checked by an LDAP bind against the directory (DirectorySignIn), and sets the
// request's user as IIS would: a WindowsPrincipal whose identity is named DOMAIN\account, carries
// the account's directory groups as GroupSid claims, and answers IsInRole from them. A request
// without credentials stays anonymous, as under IIS with anonymous access on; wrong credentials get
// 401, and every 401 of such a site carries the Basic challenge, so a client retries signed in.
// In every site that loads it, it also gives the process the network identity that IIS's worker
// process carries on Windows, its default credentials (which Mono leaves empty): the directory
// identity of tools/directory.env, FENRIREX_LDAP_USER and FENRIREX_LDAP_PASSWORD.
using System;
using System.Collections.Generic;
using System.Net;
using System.Security.Claims;
using System.Security.Principal;
using System.Text;
using System.Web;
using System.Web.Configuration;

namespace WindowsSignIn
{
    public class WindowsSignInModule : IHttpModule
    {
        public void Init(HttpApplication application)
        {
            CredentialCache.DefaultNetworkCredentials.UserName = Environment.GetEnvironmentVariable("FENRIREX_LDAP_USER");
            CredentialCache.DefaultNetworkCredentials.Password = Environment.GetEnvironmentVariable("FENRIREX_LDAP_PASSWORD");
            var section = (AuthenticationSection)WebConfigurationManager.GetSection("system.web/authentication");
            if (section == null || section.Mode != AuthenticationMode.Windows)
                return;
            application.AuthenticateRequest += (sender, e) => Authenticate(application);
            application.PreSendRequestHeaders += (sender, e) => Challenge(application.Context);
        }

        public void Dispose() { }

        static void Authenticate(HttpApplication application)
        {
            HttpContext context = application.Context;
            string header = context.Request.Headers["Authorization"];
            if (header == null || !header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase))
                return;
            string pair;
            try { pair = Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6).Trim())); }
            catch (FormatException) { pair = ""; }
            int colon = pair.IndexOf(':');
            DirectoryIdentity identity = colon < 0 ? null : DirectorySignIn.SignIn(pair.Substring(0, colon), pair.Substring(colon + 1));
            if (identity == null)
            {
                context.Response.StatusCode = 401;
                application.CompleteRequest();
                return;
            }
            context.User = new DirectoryPrincipal(identity);
        }

        static void Challenge(HttpContext context)
        {
            if (context.Response.StatusCode == 401)
                context.Response.AppendHeader("WWW-Authenticate", "Basic realm=\"" + context.Request.Url.Host + "\"");
        }
    }

    /// <summary>The signed-in account: DOMAIN\account, with its groups' SIDs and names.</summary>
    public class DirectoryIdentity : WindowsIdentity
    {
        readonly string name;
        readonly HashSet<string> groups = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        // The token is no Unix user, so Mono's own WindowsPrincipal finds no Unix groups for it.
        public DirectoryIdentity(string name, IDictionary<string, string> groupNamesBySid)
            : base(new IntPtr(-1), "Basic", WindowsAccountType.Normal, true)
        {
            this.name = name;
            foreach (var group in groupNamesBySid)
            {
                AddClaim(new Claim(ClaimTypes.GroupSid, group.Key));
                groups.Add(group.Key);
                groups.Add(group.Value);
                groups.Add(group.Value.Substring(group.Value.IndexOf('\\') + 1));
            }
        }

        public override string Name => name;

        /// <summary>True for a group's SID, its DOMAIN\name or its name alone.</summary>
        public bool IsMember(string group) => group != null && groups.Contains(group);
    }

    public class DirectoryPrincipal : WindowsPrincipal
    {
        public DirectoryPrincipal(DirectoryIdentity identity) : base(identity) { }

        public override bool IsInRole(string role) => ((DirectoryIdentity)Identity).IsMember(role);

        public override bool IsInRole(SecurityIdentifier sid) => sid != null && IsInRole(sid.Value);
    }
}
