// Stand-in for the framework's System.DirectoryServices (ADSI, which runs on Windows only; Mono's
// copy cannot serve Active Directory). This assembly, Fenrirex.Stubs.DirectoryServices, holds the
// namespaces System.DirectoryServices and System.DirectoryServices.ActiveDirectory with only the
// members that the project calls, and does the work over Mono's Novell.Directory.Ldap.
//
// Where the directory is, one setting for every path:
//   FENRIREX_LDAP_SERVER    host name of the domain controller (default "localhost"; LDAPS checks
//                           the server certificate against this name)
//   FENRIREX_LDAP_USER      the account bound with when a DirectoryEntry names none, as
//                           "user@domain", "DOMAIN\user" or a distinguished name
//   FENRIREX_LDAP_PASSWORD  its password
// Every server named in a path ("LDAP://dc1.corp/...", "LDAP://corp/...", serverless
// "LDAP://DC=...") maps onto that host: LDAP:// on port 389, GC:// on the global catalog port
// 3268, password writes over LDAPS on 636. WinNT:// paths name groups and users of the domain by
// their sAMAccountName (the local SAM of a domain controller is its domain's).
// This file: the settings, path parsing, the pooled connections, value conversion by the schema's
// attribute syntax, error mapping and the BER-encoded controls.
using System.Collections.Generic;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;
using Novell.Directory.Ldap;

namespace System.DirectoryServices
{
    /// <summary>
    /// Referrals that come back from a search are dropped here, whereas the framework's
    /// DirectorySearcher chases external referrals by default.
    /// </summary>
    internal static class LdapSettings
    {
        internal const int LdapPort = 389, LdapsPort = 636, GlobalCatalogPort = 3268;

        internal static string Server => Setting("FENRIREX_LDAP_SERVER") ?? "localhost";
        internal static string User => Setting("FENRIREX_LDAP_USER");
        internal static string Password => Setting("FENRIREX_LDAP_PASSWORD");

        private static string Setting(string name)
        {
            string value = Environment.GetEnvironmentVariable(name);
            return string.IsNullOrEmpty(value) ? null : value;
        }
    }

    /// <summary>An ADsPath split into scheme, server as written, and the unescaped DN.</summary>
    internal sealed class AdsPath
    {
        internal string Scheme = "LDAP";
        internal string Server;
        internal string Dn = "";
        internal string AccountName;   // WinNT: the last name in the path
        internal string AccountClass;  // WinNT: the ",class" suffix

        internal bool IsGlobalCatalog => Scheme == "GC";
        internal bool IsWinNT => Scheme == "WinNT";
        internal bool IsRootDse => string.Equals(Dn, "RootDSE", StringComparison.OrdinalIgnoreCase);

        internal static AdsPath Parse(string path)
        {
            var result = new AdsPath();
            if (string.IsNullOrEmpty(path)) return result;
            int colon = path.IndexOf("://", StringComparison.Ordinal);
            if (colon < 0) throw new DirectoryServicesCOMException("Unknown error (0x80005000)", unchecked((int)0x80005000), null);
            string scheme = path.Substring(0, colon);
            string rest = path.Substring(colon + 3);
            if (scheme.Equals("GC", StringComparison.OrdinalIgnoreCase)) result.Scheme = "GC";
            else if (scheme.Equals("WinNT", StringComparison.OrdinalIgnoreCase)) result.Scheme = "WinNT";
            else if (!scheme.Equals("LDAP", StringComparison.OrdinalIgnoreCase))
                throw new DirectoryServicesCOMException("Unknown error (0x80005000)", unchecked((int)0x80005000), null);

            if (result.IsWinNT)
            {
                // WinNT://DOMAIN/name,class, WinNT://./name,class or WinNT://COMPUTER,computer
                int comma = rest.LastIndexOf(',');
                if (comma >= 0) { result.AccountClass = rest.Substring(comma + 1); rest = rest.Substring(0, comma); }
                int slash = rest.LastIndexOf('/');
                result.Server = slash < 0 ? rest : rest.Substring(0, slash);
                result.AccountName = slash < 0 ? rest : rest.Substring(slash + 1);
                return result;
            }

            int separator = -1;
            for (int i = 0; i < rest.Length; i++)
            {
                if (rest[i] == '\\') { i++; continue; }
                if (rest[i] == '/') { separator = i; break; }
            }
            if (separator >= 0)
            {
                result.Server = rest.Substring(0, separator);
                result.Dn = rest.Substring(separator + 1);
            }
            else if (rest.IndexOf('=') >= 0)
                result.Dn = rest;
            else
                result.Server = rest;
            result.Dn = result.Dn.Replace("\\/", "/");
            if (result.Server == "") result.Server = null;
            return result;
        }

        internal AdsPath WithDn(string dn) => new AdsPath { Scheme = Scheme == "WinNT" ? "LDAP" : Scheme, Server = Scheme == "WinNT" ? null : Server, Dn = dn };

        internal string Build()
        {
            if (IsWinNT) return "WinNT://" + Server + (AccountName != Server ? "/" + AccountName : "") + (AccountClass != null ? "," + AccountClass : "");
            return Scheme + "://" + (Server != null ? Server + (Dn.Length > 0 ? "/" : "") : "") + Dn.Replace("/", "\\/");
        }
    }

    /// <summary>One bound connection, shared by every entry that binds with the same account.</summary>
    internal sealed class LdapSession
    {
        private static readonly Dictionary<string, LdapSession> Pool = new Dictionary<string, LdapSession>();
        private readonly LdapConnection _connection = new LdapConnection();
        private readonly string _user, _password;
        private readonly int _port;
        private readonly bool _ssl;

        private LdapSession(int port, bool ssl, string user, string password)
        {
            _port = port; _ssl = ssl; _user = user; _password = password;
        }

        // A Novell connection disconnects in its finalizer, which deadlocks when its AppDomain
        // unloads (as a test host's does): the pooled connections are closed before that.
        static LdapSession()
        {
            AppDomain.CurrentDomain.DomainUnload += (sender, e) => CloseAll();
            AppDomain.CurrentDomain.ProcessExit += (sender, e) => CloseAll();
        }

        private static void CloseAll()
        {
            lock (Pool)
            {
                foreach (LdapSession session in Pool.Values)
                    try { session._connection.Disconnect(); } catch (LdapException) { }
                Pool.Clear();
            }
        }

        internal static LdapSession Get(int port, bool ssl, string user, string password)
        {
            if (user == null) { user = LdapSettings.User; password = LdapSettings.Password; }
            string key = port + "|" + ssl + "|" + user + "|" + password;
            lock (Pool)
            {
                if (Pool.TryGetValue(key, out LdapSession session)) return session;
                if (Pool.Count >= 16) Pool.Clear();
                session = new LdapSession(port, ssl, user, password);
                session.Open();
                Pool[key] = session;
                return session;
            }
        }

        private void Open()
        {
            try
            {
                _connection.SecureSocketLayer = _ssl;
                _connection.Connect(LdapSettings.Server, _port);
                if (_user != null) _connection.Bind(LdapConnection.Ldap_V3, _user, _password ?? "");
            }
            catch (LdapException ex) { throw LdapErrors.Map(ex); }
            catch (Exception ex) when (!(ex is COMException))
            {
                throw new DirectoryServicesCOMException("The server is not operational.", unchecked((int)0x8007203A), ex.Message, ex);
            }
        }

        /// <summary>Binds again with the session's account, so a password changed since it opened is refused;
        /// a refused session leaves the pool.</summary>
        internal void Rebind()
        {
            try { Run(c => c.Bind(LdapConnection.Ldap_V3, _user, _password ?? "")); }
            catch (COMException)
            {
                lock (Pool) Pool.Remove(_port + "|" + _ssl + "|" + _user + "|" + _password);
                throw;
            }
        }

        /// <summary>Runs one operation; a dropped connection is opened again once.</summary>
        internal T Run<T>(Func<LdapConnection, T> operation)
        {
            lock (this)
            {
                try
                {
                    if (!_connection.Connected) Open();
                    return operation(_connection);
                }
                catch (LdapException ex) when (ex.ResultCode == LdapException.SERVER_DOWN || ex.ResultCode == LdapException.CONNECT_ERROR)
                {
                    try { _connection.Disconnect(); } catch (LdapException) { }
                    try { Open(); return operation(_connection); }
                    catch (LdapException again) { throw LdapErrors.Map(again); }
                }
                catch (LdapException ex) { throw LdapErrors.Map(ex); }
            }
        }

        internal void Run(Action<LdapConnection> operation) => Run<object>(c => { operation(c); return null; });

        /// <summary>All entries of a search, page by page when pageSize is set; referrals are not chased.</summary>
        internal List<LdapEntry> Search(string baseDn, int scope, string filter, string[] attributes, bool typesOnly,
            int pageSize = 0, int sizeLimit = 0, int timeLimitMs = 0, params LdapControl[] controls)
        {
            var entries = new List<LdapEntry>();
            byte[] cookie = new byte[0];
            do
            {
                var constraints = new LdapSearchConstraints { MaxResults = sizeLimit, BatchSize = 0, TimeLimit = Math.Max(timeLimitMs, 0), ReferralFollowing = false };
                var all = new List<LdapControl>(controls);
                if (pageSize > 0) all.Add(Ber.Control("1.2.840.113556.1.4.319", Ber.Sequence(Ber.Integer(pageSize), Ber.OctetString(cookie))));
                if (all.Count > 0) constraints.setControls(all.ToArray());
                var page = Run(connection =>
                {
                    var found = new List<LdapEntry>();
                    LdapSearchResults results = connection.Search(baseDn, scope, filter, attributes, typesOnly, constraints);
                    while (results.hasMore())
                    {
                        try { found.Add(results.next()); }
                        catch (LdapReferralException) { }
                        catch (LdapException ex) when (ex.ResultCode == LdapException.SIZE_LIMIT_EXCEEDED && sizeLimit > 0) { break; }
                    }
                    foreach (LdapControl control in results.ResponseControls ?? new LdapControl[0])
                        if (control.ID == "1.2.840.113556.1.4.319") return Tuple.Create(found, Ber.PagedCookie(Ber.Bytes(control.getValue())));
                    return Tuple.Create(found, new byte[0]);
                });
                entries.AddRange(page.Item1);
                cookie = page.Item2;
            } while (pageSize > 0 && cookie.Length > 0 && (sizeLimit == 0 || entries.Count < sizeLimit));
            return entries;
        }

        internal LdapEntry Read(string dn, string[] attributes, params LdapControl[] controls)
        {
            List<LdapEntry> found = Search(dn, LdapConnection.SCOPE_BASE, "(objectClass=*)", attributes, false, 0, 0, 0, controls);
            if (found.Count == 0) throw LdapErrors.NoSuchObject();
            return found[0];
        }
    }

    /// <summary>The server's RootDSE and its attribute syntaxes, read once.</summary>
    internal static class LdapDirectory
    {
        private static LdapEntry _rootDse;
        private static Dictionary<string, string> _syntaxes;

        internal static LdapEntry RootDse(LdapSession session)
        {
            if (_rootDse == null) _rootDse = session.Read("", new[] { "*" });
            return _rootDse;
        }

        internal static string RootDseValue(LdapSession session, string name) => RootDse(session).getAttribute(name)?.StringValue;

        internal static string Syntax(LdapSession session, string attribute)
        {
            if (_syntaxes == null)
            {
                var syntaxes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                foreach (LdapEntry e in session.Search(RootDseValue(session, "schemaNamingContext"), LdapConnection.SCOPE_ONE,
                    "(objectClass=attributeSchema)", new[] { "lDAPDisplayName", "attributeSyntax" }, false, 500))
                    syntaxes[e.getAttribute("lDAPDisplayName").StringValue] = e.getAttribute("attributeSyntax").StringValue;
                _syntaxes = syntaxes;
            }
            int options = attribute.IndexOf(';');
            return _syntaxes.TryGetValue(options < 0 ? attribute : attribute.Substring(0, options), out string syntax) ? syntax : null;
        }

        /// <summary>The values of an attribute as ADSI hands them over: byte[], int, long, bool, DateTime or string.</summary>
        internal static List<object> Values(LdapSession session, LdapAttribute attribute)
        {
            string syntax = attribute.Name.Length > 0 ? Syntax(session, attribute.Name) : null;
            var values = new List<object>();
            foreach (sbyte[] raw in attribute.ByteValueArray)
            {
                byte[] bytes = Ber.Bytes(raw);
                string text = syntax == "2.5.5.10" || syntax == "2.5.5.15" || syntax == "2.5.5.17" ? null : Encoding.UTF8.GetString(bytes);
                switch (syntax)
                {
                    case "2.5.5.10": case "2.5.5.15": case "2.5.5.17": values.Add(bytes); break;
                    case "2.5.5.8": values.Add(text == "TRUE"); break;
                    case "2.5.5.9": values.Add(int.Parse(text, CultureInfo.InvariantCulture)); break;
                    case "2.5.5.16": values.Add(long.Parse(text, CultureInfo.InvariantCulture)); break;
                    case "2.5.5.11":
                        values.Add(DateTime.ParseExact(text, new[] { "yyyyMMddHHmmss.0Z", "yyyyMMddHHmmss.fZ", "yyMMddHHmmssZ" },
                            CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal));
                        break;
                    default: values.Add(text); break;
                }
            }
            return values;
        }

        internal static LdapAttribute ToAttribute(string name, IEnumerable<object> values)
        {
            var attribute = new LdapAttribute(name);
            foreach (object value in values) attribute.addValue(Ber.Signed(Encode(value)));
            return attribute;
        }

        private static byte[] Encode(object value)
        {
            switch (value)
            {
                case byte[] bytes: return bytes;
                case bool flag: return Encoding.UTF8.GetBytes(flag ? "TRUE" : "FALSE");
                case DateTime time: return Encoding.UTF8.GetBytes(time.ToUniversalTime().ToString("yyyyMMddHHmmss.0Z", CultureInfo.InvariantCulture));
                default: return Encoding.UTF8.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture));
            }
        }
    }

    /// <summary>LDAP result codes as the HRESULTs and exceptions ADSI raises for those the callers tell apart;
    /// any other carries the LDAP message, and the server's text in ExtendedErrorMessage.</summary>
    internal static class LdapErrors
    {
        internal static Exception NoSuchObject() =>
            new DirectoryServicesCOMException("There is no such object on the server.", unchecked((int)0x80072030), null);

        internal static Exception Map(LdapException ex)
        {
            string message; uint hresult;
            switch (ex.ResultCode)
            {
                case LdapException.INVALID_CREDENTIALS: message = "The user name or password is incorrect."; hresult = 0x8007052E; break;
                case LdapException.INSUFFICIENT_ACCESS_RIGHTS: return new UnauthorizedAccessException("Access is denied. " + ex.LdapErrorMessage, ex);
                case LdapException.NO_SUCH_OBJECT: message = "There is no such object on the server."; hresult = 0x80072030; break;
                case LdapException.ENTRY_ALREADY_EXISTS: message = "The object already exists."; hresult = 0x80071392; break;
                case LdapException.ATTRIBUTE_OR_VALUE_EXISTS: message = "The specified directory service attribute or value already exists."; hresult = 0x8007200D; break;
                case LdapException.SERVER_DOWN: case LdapException.CONNECT_ERROR: case LdapException.UNAVAILABLE: message = "The server is not operational."; hresult = 0x8007203A; break;
                default: message = ex.Message; hresult = 0x80005000; break;
            }
            return new DirectoryServicesCOMException(message, unchecked((int)hresult), ex.LdapErrorMessage, ex);
        }

        /// <summary>A password write fails with the Win32 code at the start of the server's message ("0000052D: ...").</summary>
        internal static Exception MapPassword(DirectoryServicesCOMException ex)
        {
            string server = ex.ExtendedErrorMessage ?? "";
            if (server.Length > 8 && server[8] == ':' && uint.TryParse(server.Substring(0, 8), NumberStyles.HexNumber, null, out uint code) && code != 0 && code < 0x10000)
            {
                string message = code == 0x56 ? "The specified network password is not correct."
                    : code == 0x52D ? "The password does not meet the password policy requirements. Check the minimum password length, password complexity and password history requirements."
                    : server;
                return new DirectoryServicesCOMException(message, unchecked((int)(0x80070000 | code)), server, ex);
            }
            return ex;
        }
    }

    /// <summary>The few BER encodings the controls need.</summary>
    internal static class Ber
    {
        internal static LdapControl Control(string oid, byte[] value) => new LdapControl(oid, true, Signed(value));

        internal static byte[] Sequence(params byte[][] items) => Tagged(0x30, Concat(items));
        internal static byte[] Integer(int value)
        {
            var bytes = new List<byte>(BitConverter.GetBytes(value));
            bytes.Reverse();
            while (bytes.Count > 1 && ((bytes[0] == 0 && bytes[1] < 0x80) || (bytes[0] == 0xFF && bytes[1] >= 0x80))) bytes.RemoveAt(0);
            return Tagged(0x02, bytes.ToArray());
        }
        internal static byte[] OctetString(byte[] value) => Tagged(0x04, value);

        private static byte[] Tagged(byte tag, byte[] content)
        {
            var result = new List<byte> { tag };
            if (content.Length < 0x80) result.Add((byte)content.Length);
            else
            {
                byte[] length = BitConverter.GetBytes(content.Length);
                Array.Reverse(length);
                int skip = 0;
                while (length[skip] == 0) skip++;
                result.Add((byte)(0x80 | (4 - skip)));
                for (int i = skip; i < 4; i++) result.Add(length[i]);
            }
            result.AddRange(content);
            return result.ToArray();
        }

        private static byte[] Concat(byte[][] items)
        {
            var all = new List<byte>();
            foreach (byte[] item in items) all.AddRange(item);
            return all.ToArray();
        }

        /// <summary>The cookie of a paged-results response: SEQUENCE { INTEGER size, OCTET STRING cookie }.</summary>
        internal static byte[] PagedCookie(byte[] value)
        {
            int position = 0;
            Header(value, ref position);                 // SEQUENCE
            int size = Header(value, ref position);      // INTEGER, skipped
            position += size;
            int length = Header(value, ref position);    // OCTET STRING
            var cookie = new byte[length];
            Array.Copy(value, position, cookie, 0, length);
            return cookie;
        }

        private static int Header(byte[] value, ref int position)
        {
            position++;
            int length = value[position++];
            if (length >= 0x80)
            {
                int count = length & 0x7F;
                length = 0;
                for (int i = 0; i < count; i++) length = (length << 8) | value[position++];
            }
            return length;
        }

        internal static byte[] Bytes(sbyte[] value)
        {
            var bytes = new byte[value.Length];
            Buffer.BlockCopy(value, 0, bytes, 0, value.Length);
            return bytes;
        }

        internal static sbyte[] Signed(byte[] value)
        {
            var bytes = new sbyte[value.Length];
            Buffer.BlockCopy(value, 0, bytes, 0, value.Length);
            return bytes;
        }
    }
}
