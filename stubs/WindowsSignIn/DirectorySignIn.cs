// Part of the stand-in for IIS Windows authentication: checks an account's password against the
// directory with an LDAP bind, over Mono's Novell.Directory.Ldap, and reads the account's groups
// (tokenGroups, nested groups included). The server and the account that finds users are those of
// the directory stand-in (tools/directory.env): FENRIREX_LDAP_SERVER (host name, default localhost;
// LDAP on port 389), FENRIREX_LDAP_USER and FENRIREX_LDAP_PASSWORD.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Principal;
using System.Text;
using Novell.Directory.Ldap;

namespace WindowsSignIn
{
    public static class DirectorySignIn
    {
        /// <summary>
        /// The account's identity when the password is right, else null. The account may be given
        /// as DOMAIN\account, account@dns.domain or account alone.
        /// </summary>
        public static DirectoryIdentity SignIn(string account, string password)
        {
            if (string.IsNullOrEmpty(account) || string.IsNullOrEmpty(password))
                return null; // an LDAP bind with an empty password is an anonymous bind
            string domain = null;
            int slash = account.IndexOf('\\'), at = account.LastIndexOf('@');
            if (slash >= 0) { domain = account.Substring(0, slash); account = account.Substring(slash + 1); }
            else if (at >= 0) { domain = account.Substring(at + 1); account = account.Substring(0, at); }

            // One connection, re-bound for each check: connecting and disconnecting each time races
            // the LDAP library's reader thread, whose failure ends the whole web server.
            string serviceUser = Setting("FENRIREX_LDAP_USER", ""), servicePassword = Setting("FENRIREX_LDAP_PASSWORD", "");
            lock (Lock)
            {
                if (_service == null) _service = Connect(serviceUser, servicePassword);
                try { return SignIn(_service, serviceUser, servicePassword, account, domain, password); }
                catch (LdapException e) when (e.ResultCode != LdapException.INVALID_CREDENTIALS) { _service = null; throw; }
            }
        }

        static readonly object Lock = new object();
        static LdapConnection _service;

        static DirectoryIdentity SignIn(LdapConnection service, string serviceUser, string servicePassword, string account, string domain, string password)
        {
            LdapEntry root = service.Read("", new[] { "defaultNamingContext", "configurationNamingContext" });
            string baseDn = root.getAttribute("defaultNamingContext").StringValue;
            string dnsDomain = string.Join(".", baseDn.Split(',').Select(part => part.Substring(part.IndexOf('=') + 1)));
            string netBios = Search(service, "CN=Partitions," + root.getAttribute("configurationNamingContext").StringValue,
                "(&(objectClass=crossRef)(nCName=" + Escape(baseDn) + "))", "nETBIOSName").First().getAttribute("nETBIOSName").StringValue;
            if (domain != null && !domain.Equals(netBios, StringComparison.OrdinalIgnoreCase) && !domain.Equals(dnsDomain, StringComparison.OrdinalIgnoreCase))
                return null;

            LdapEntry user = Search(service, baseDn, "(&(objectClass=user)(sAMAccountName=" + Escape(account) + "))", "sAMAccountName").FirstOrDefault();
            if (user == null)
                return null;
            try
            {
                service.Bind(LdapConnection.Ldap_V3, user.DN, password);
            }
            catch (LdapException e) when (e.ResultCode == LdapException.INVALID_CREDENTIALS)
            {
                return null;
            }
            finally
            {
                service.Bind(LdapConnection.Ldap_V3, serviceUser, servicePassword);
            }

            var groups = new Dictionary<string, string>();
            LdapAttribute tokenGroups = service.Read(user.DN, new[] { "tokenGroups" }).getAttribute("tokenGroups");
            sbyte[][] sids = tokenGroups == null ? new sbyte[0][] : tokenGroups.ByteValueArray;
            if (sids.Length > 0)
            {
                string filter = "(|" + string.Concat(sids.Select(sid => "(objectSid=" + EscapeBytes(sid) + ")")) + ")";
                foreach (LdapEntry group in Search(service, baseDn, filter, "sAMAccountName", "objectSid"))
                {
                    string sid = new SecurityIdentifier((byte[])(Array)group.getAttribute("objectSid").ByteValue, 0).Value;
                    string prefix = sid.StartsWith("S-1-5-32-") ? "BUILTIN" : netBios;
                    groups[sid] = prefix + "\\" + group.getAttribute("sAMAccountName").StringValue;
                }
            }
            return new DirectoryIdentity(netBios + "\\" + user.getAttribute("sAMAccountName").StringValue, groups);
        }

        static LdapConnection Connect(string bindName, string password)
        {
            var connection = new LdapConnection();
            connection.Connect(Setting("FENRIREX_LDAP_SERVER", "localhost"), 389);
            try
            {
                connection.Bind(LdapConnection.Ldap_V3, bindName, password);
            }
            catch
            {
                connection.Disconnect();
                throw;
            }
            return connection;
        }

        static List<LdapEntry> Search(LdapConnection connection, string baseDn, string filter, params string[] attributes)
        {
            var entries = new List<LdapEntry>();
            LdapSearchResults results = connection.Search(baseDn, LdapConnection.SCOPE_SUB, filter, attributes, false);
            while (results.hasMore())
            {
                try { entries.Add(results.next()); }
                catch (LdapReferralException) { } // a referral to another partition is no entry
            }
            return entries;
        }

        static string Setting(string name, string fallback)
        {
            string value = Environment.GetEnvironmentVariable(name);
            return string.IsNullOrEmpty(value) ? fallback : value;
        }

        // RFC 4515: a filter value escapes \ * ( ) and NUL; binary values are escaped byte by byte.
        static string Escape(string value)
        {
            var text = new StringBuilder();
            foreach (char c in value)
                text.Append(c == '\\' || c == '*' || c == '(' || c == ')' || c == '\0' ? "\\" + ((int)c).ToString("x2") : c.ToString());
            return text.ToString();
        }

        static string EscapeBytes(sbyte[] value) => string.Concat(value.Select(b => "\\" + ((byte)b).ToString("x2")));
    }
}
