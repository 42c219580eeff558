using Fenrirex.Core;
using ServiceWire.NamedPipes;
using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Linq;
using System.Security.Principal;
using System.Text;

namespace Fenrirex.WDA
{
    /// <summary>
    /// Shared static helpers. The static constructor sets up the log, so every method may call Log
    /// without checking for null.
    /// </summary>
    public static class Common
    {
        /// <summary>
        /// The name of the Fenrirex named pipe channel that the MyIDAgent listens to
        /// </summary>
        public const string NamedPipeDesktopLoginAgentChannelName = "/Fenrirex/Service/DesktopLoginAgentChannel";

        /// <summary>
        /// The name of the Fenrirex FIDO2 channel service that the MyIDAgent listens to
        /// </summary>
        public const string NamedPipeDesktopFido2ChannelName = "/Fenrirex/Service/DesktopFido2Channel";

        /// <summary>
        /// The default named pipes timeout.
        /// </summary>
        public const int DesktopLoginAgentChannelPipeConnectTimeoutMilliseconds = 3000;

        /// <summary>
        /// The named pipe Fido2Channel timeout.
        /// </summary>
        public const int Fido2ChannelPipeConnectTimeoutMilliseconds = 3000;

        /// <summary>
        /// The registry key name for the FIDO credential provider
        /// </summary>
        public const string FidoCredentialProviderRegistryKeyName = "{00005c42-0000-0000-a080-00005a0a0000}";

        /// <summary>
        /// The registry key name for the Fenrirex credential provider
        /// </summary>
        public const string FenrirexCredentialProviderRegistryKeyName = "{00006d49-0000-0000-b090-00006b0b0000}";

        /// <summary>
        /// What is the relaying party called
        /// </summary>
        public const string RelyingPartyServerName = "MyID Authentication Server";

        /// <summary>
        /// Salt of 32 zero bytes
        /// </summary>
        public static readonly byte[] EmptySalt = Enumerable.Repeat<byte>(0, 32).ToArray();

        /// <summary>
        /// The service log
        /// </summary>
        public static Logfile Log;

        /// <summary>
        /// end point for Fenrirex service
        /// </summary>
        private static NpEndPoint _fido2ChannelEndpoint;

        /// <summary>
        /// a thread locker
        /// </summary>
        private static readonly object _lock = new object();

        /// <summary>
        /// Cstr
        /// </summary>
        static Common()
        {
            // This runs before any member is first used, because each helper writes to Log on
            // entry.
            InitialiseLog();
        }

        /// <summary>
        /// Inits the log file
        /// </summary>
        public static void InitialiseLog()
        {
            // This only creates the log once. Later calls keep the existing Logfile.
            if (Log == null)
            {
                Log = Singleton.Instance().GetLogfile("WDA-{0}");
            }
        }

        /// <summary>
        /// Gets the Fido2 channel end point
        /// </summary>
        /// <returns></returns>
        public static NpEndPoint GetFido2ChannelEndpoint()
        {
            // The endpoint is created on first use and cached. Every later client is built on the
            // same NpEndPoint instance.
            Log.AddHeader1("GetFido2ChannelEndpoint");

            if (_fido2ChannelEndpoint == null)
            {
                string msg = "Getting named pipe: " + NamedPipeDesktopFido2ChannelName;
                Log.AddText(msg);

                // The lock only guards the assignment. The null check above it runs outside the
                // lock.
                lock (_lock)
                {
                    // The connect timeout is in milliseconds. 3000 gives a client three seconds to
                    // reach the service pipe.
                    _fido2ChannelEndpoint = new NpEndPoint(NamedPipeDesktopFido2ChannelName, Fido2ChannelPipeConnectTimeoutMilliseconds);
                }
            }

            return _fido2ChannelEndpoint;
        }

        /// <summary>
        /// Gets the named pipe FIDO2 client
        /// </summary>
        /// <returns></returns>
        public static NpClient<IWindowsServiceFido2Channel> GetFido2NamedPipeClient()
        {
            // Each call returns a new client over the shared endpoint. The caller owns the client
            // and disposes it.
            Log.AddHeader1("GetFido2NamedPipeClient");

            return new NpClient<IWindowsServiceFido2Channel>(GetFido2ChannelEndpoint());
        }

        /// <summary>
        /// Gets the name by using the SID passed
        /// </summary>
        /// <param name="sid"></param>
        /// <returns></returns>
        public static string GetNameFromSid(SecurityIdentifier sid)
        {
            Log.AddHeader1("GetNameFromSid");

            try
            {
                NTAccount acct = (NTAccount)sid.Translate(typeof(NTAccount));
                return acct.ToString();
            }
            catch (IdentityNotMappedException)
            {
                // Mono translates well-known SIDs only: a domain account's name comes from the directory.
                using (var searcher = new DirectorySearcher(new DirectoryEntry("LDAP://" + ActiveDirectoryTools.GetComputerDomainDistinguishedName())) { Filter = "(objectSid=" + sid.Value + ")" })
                {
                    SearchResult account = searcher.FindOne();
                    if (account == null) throw;
                    return Singleton.Instance().GetDomainControllerManager().GetNetBiosDomainNameFromDns(ActiveDirectoryTools.GetDNSdomainFromLDAPpath(account.Path)) + "\\" + account.Properties["sAMAccountName"][0];
                }
            }
        }

        /// <summary>
        /// Gets the name by using the SID passed
        /// </summary>
        /// <param name="sid"></param>
        /// <returns></returns>
        public static string GetNameFromSid(string sid)
        {
            Log.AddHeader1("GetNameFromSid");

            // The SecurityIdentifier constructor throws ArgumentException when the string is not
            // valid SDDL SID syntax.
            return GetNameFromSid(new SecurityIdentifier(sid));
        }

        /// <summary>
        /// Gets the relying party from the uri
        /// </summary>
        /// <param name="uri"></param>
        /// <returns></returns>
        public static string RelyingPartyFromUri(Uri uri)
        {
            Log.AddHeader1("RelyingPartyFromUri");

            return uri.Host;
        }

        /// <summary>
        /// Get the Origin from the URI
        /// </summary>
        /// <param name="uri"></param>
        /// <returns></returns>
        public static string OriginFromUri(Uri uri)
        {
            // The origin is scheme, host and port only, with no path, query or trailing slash.
            Log.AddHeader1("OriginFromUri");

            StringBuilder url = new StringBuilder();
            url.Append(uri.Scheme);
            url.Append("://");
            url.Append(uri.Host);

            if (!uri.IsDefaultPort)
            {
                url.Append(':');
                url.Append(uri.Port);
            }

            return url.ToString();
        }

        /// <summary>
        /// Encodes the certificate base64 string
        /// </summary>
        /// <param name="base64Cert"></param>
        /// <returns></returns>
        public static string EncodeBase64Certificate(string base64Cert)
        {
            // This converts standard base64 to the URL-safe alphabet without padding. For example,
            // "ab+/cd==" becomes "ab-_cd".
            Log.AddHeader1("EncodeBase64Certificate");

            // Have to split on '=' to remove padding bytes
            base64Cert = base64Cert.Split('=')[0];
        
            // Have to replace '+' and '/' with another character, causes 403 response.
            base64Cert = base64Cert.Replace('+', '-');
            // The replacements happen after the padding is removed. The order does not matter here
            // because '=' is never substituted.
            base64Cert = base64Cert.Replace('/', '_');

            return base64Cert;
        }

        /// <summary>
        /// Converts the check results names you use in MyID to what they should be for the agent
        /// </summary>
        /// <param name="keyPairs"></param>
        /// <returns></returns>
        public static Dictionary<string, string> ConvertCheckResults(Dictionary<string, string> keyPairs)
        {
            // Only the keys listed below are copied, and some are renamed. Any other input key is
            // dropped, and a key missing from the input is also missing from the output.
            Log.AddHeader1("ConvertCheckResults");

            Dictionary<string, string> convertedResults = new Dictionary<string, string>();

            // Values are passed through unchanged as strings. Only the offline breach value is
            // parsed.
            if (keyPairs.ContainsKey("AllowUsername"))
            {
                convertedResults.Add("AllowUsername", keyPairs["AllowUsername"]);
            }
            if (keyPairs.ContainsKey("SharedPasswordProtection"))
            {
                convertedResults.Add("DisableSharedPasswordProtection", keyPairs["SharedPasswordProtection"]);
            }
            if (keyPairs.ContainsKey("OfflineBreachDatabase"))
            {
                // Convert.ToBoolean accepts only "True" or "False" in any case, plus surrounding
                // whitespace. Any other value throws FormatException, and a null value gives
                // false.
                Log.AddText($"OfflineBreachDatabase found. Value {Convert.ToBoolean(keyPairs["OfflineBreachDatabase"])}");

                // check the offline based database
                if (Convert.ToBoolean(keyPairs["OfflineBreachDatabase"]))
                {
                    // When the offline check passed, the online result is copied only if the input
                    // has one. No DisableOfflineBreachDatabase entry is written in this case.
                    if (keyPairs.ContainsKey("OnlineBreachDatabase"))
                    {
                        Log.AddText($"OnlineBreachDatabase found. Value {Convert.ToBoolean(keyPairs["OnlineBreachDatabase"])}");

                        convertedResults.Add("DisableOnlineBreachDatabase", keyPairs["OnlineBreachDatabase"]);
                    }
                }
                else
                {
                    // When the offline check failed, the online flag is forced to "false". The
                    // offline value is forwarded whatever the input's online key holds.
                    Log.AddText("Offline check failed, don't need to look at a cloud check");

                    // offline check failed so no need to check the online check
                    convertedResults.Add("DisableOnlineBreachDatabase", "false");
                    convertedResults.Add("DisableOfflineBreachDatabase", keyPairs["OfflineBreachDatabase"]);
                }
            }
            else // if there is no offline check, just check the online one if it's there
            {
                if (keyPairs.ContainsKey("OnlineBreachDatabase"))
                {
                    convertedResults.Add("DisableOnlineBreachDatabase", keyPairs["OnlineBreachDatabase"]);
                }
            }
            if (keyPairs.ContainsKey("DisallowMonthAndDay"))
            {
                convertedResults.Add("DisallowMonthAndDay", keyPairs["DisallowMonthAndDay"]);
            }
            if (keyPairs.ContainsKey("DisallowSpaces"))
            {
                convertedResults.Add("DisallowSpaces", keyPairs["DisallowSpaces"]);
            }
            if (keyPairs.ContainsKey("LocalPasswordBlacklist"))
            {
                // Both LocalPasswordBlacklist and CustomBlacklist map to DisableCustomBlacklist.
                // When the input holds both, a "false" from either is kept, so a failed check still shows.
                convertedResults.Add("DisableCustomBlacklist", keyPairs["LocalPasswordBlacklist"]);
            }
            if (keyPairs.ContainsKey("MaxAllowedUsernameCharacters"))
            {
                convertedResults.Add("MaxAllowedUsernameCharacters", keyPairs["MaxAllowedUsernameCharacters"]);
            }
            if (keyPairs.ContainsKey("MaxRepeatingChars"))
            {
                convertedResults.Add("MaxRepeatingChars", keyPairs["MaxRepeatingChars"]);
            }
            if (keyPairs.ContainsKey("MaxConsecutiveRepeatingChars"))
            {
                convertedResults.Add("MaxConsecutiveRepeatingChars", keyPairs["MaxConsecutiveRepeatingChars"]);
            }
            if (keyPairs.ContainsKey("MaxLength"))
            {
                convertedResults.Add("MaxLength", keyPairs["MaxLength"]);
            }
            if (keyPairs.ContainsKey("MaxSequentialChars"))
            {
                convertedResults.Add("MaxSequentialChars", keyPairs["MaxSequentialChars"]);
            }
            if (keyPairs.ContainsKey("MaxSequentialKeyboardChars"))
            {
                // The output key spells "KeyBoard" with a capital B, which differs from the input
                // key.
                convertedResults.Add("MaxSequentialKeyBoardChars", keyPairs["MaxSequentialKeyboardChars"]);
            }
            if (keyPairs.ContainsKey("MinLength"))
            {
                convertedResults.Add("MinLength", keyPairs["MinLength"]);
            }
            if (keyPairs.ContainsKey("MinLowerCaseChars"))
            {
                convertedResults.Add("MinLowerCaseChars", keyPairs["MinLowerCaseChars"]);
            }
            if (keyPairs.ContainsKey("MinSpecialChars"))
            {
                convertedResults.Add("MinSpecialChars", keyPairs["MinSpecialChars"]);
            }
            if (keyPairs.ContainsKey("MinUnicodeChars"))
            {
                convertedResults.Add("MinUnicodeChars", keyPairs["MinUnicodeChars"]);
            }
            if (keyPairs.ContainsKey("MinUpperCaseChars"))
            {
                convertedResults.Add("MinUpperCaseChars", keyPairs["MinUpperCaseChars"]);
            }
            if (keyPairs.ContainsKey("MinNumericChars"))
            {
                convertedResults.Add("MinNumericChars", keyPairs["MinNumericChars"]);
            }
            if (keyPairs.ContainsKey("DisallowNumericOnlyChanges"))
            {
                convertedResults.Add("DisallowNumericOnlyChanges", keyPairs["DisallowNumericOnlyChanges"]);
            }
            if (keyPairs.ContainsKey("DisallowFirstOrLastNumeric"))
            {
                convertedResults.Add("DisallowFirstOrLastNumeric", keyPairs["DisallowFirstOrLastNumeric"]);
            }
            if (keyPairs.ContainsKey("ExceptionPolicyMinLength"))
            {
                convertedResults.Add("ExceptionPolicyMinLength", keyPairs["ExceptionPolicyMinLength"]);
            }
            if (keyPairs.ContainsKey("ExceptionPolicyEnableWindowsPasswordComplexity"))
            {
                convertedResults.Add("ExceptionPolicyEnableWindowsPasswordComplexity", keyPairs["ExceptionPolicyEnableWindowsPasswordComplexity"]);
            }
            if (keyPairs.ContainsKey("CustomBlacklist"))
            {
                if (!convertedResults.TryGetValue("DisableCustomBlacklist", out string localResult) || localResult.ToLower() != "false")
                {
                    convertedResults["DisableCustomBlacklist"] = keyPairs["CustomBlacklist"];
                }
            }

            Log.AddText($"Returning results. Count {convertedResults.Keys.Count}");

            return convertedResults;
        }

        /// <summary>
        /// Is a credential provider registered?
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public static bool IsCredentialProviderRegistered(string key)
        {
            // Any failure while reading the registry is logged and reported as false, so this
            // method never throws.
            Log.AddHeader2("IsCredentialProviderRegistered");

            try
            {
                // The key is a credential provider CLSID in braces, such as
                // FidoCredentialProviderRegistryKeyName, appended under the Credential Providers
                // path.
                Registry reg = new Registry(@"HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Authentication\Credential Providers\" + key);
                bool result = reg.KeyPathExists;
                Log.AddText($"Returning {result} for key {key}.");
 
                return result;
            }
            catch (Exception e)
            {
                Log.AddText("Error in IsCredentialProviderRegistered. " + e.Message);
            }

            return false;
        }
    }
}
