using System;
using System.Linq;
using System.Security.Principal;
using System.Web;
using Fenrirex.Core;

namespace Fenrirex.Web.Admin
{
    public static class Common
    {
        /// <summary>
        /// Format string; {0} is filled in by the log singleton when the file is opened.
        /// </summary>
        public const string LogfileName = "FenrirexWebAdmin-{0}.log";
        /// <summary>
        /// Holds the password security settings
        /// </summary>
        private static Fenrirex.PasswordSecurity.PasswordSecurityPolicy _passwordGPO;

        /// <summary>
        ///  Holds the password checker object
        /// </summary>
        private static Fenrirex.PasswordSecurity.PasswordCheck _passwordCheck;

        /// <summary>
        /// Gets the current Fenrirex user 
        /// </summary>
        /// <returns></returns>
        public static User GetCurrentUser()
        {
            // Uses the identity of the signed-in request, so it needs a current HTTP context.
            var currentUser = new User(HttpContext.Current.User.Identity.Name);
            currentUser.LoadProtected();

            return currentUser;
        }

        public static User GetCurrentUser(string username)
        {
            var currentUser = new User(username);
            // Loads the stored user data; the User object is returned even when the account does
            // not exist, with Exists left false.
            currentUser.LoadProtected();

            return currentUser;
        }

        /// <summary>
        /// Gets a list of user technologies based upon the Client Logon technology
        /// </summary>
        /// <returns></returns>
        public static UserTechnologies GetUserTechnologies(string username)
        {
            #region Checks
            if (String.IsNullOrEmpty(username))
            {
                throw new ArgumentNullException("username");
            }
            GlobalSettings globalSettings = Core.Singleton.Instance().GetGlobalSettings();
            #endregion

            var tech = new UserTechnologies();

            if (!IsAutoTechnology(globalSettings.WmpLogonTechnology))
            {
                throw new ApplicationException("Cannot get user technologies for the given mode.");
            }

            var user = GetCurrentUser(username);

            var accountExists = user.Exists;

            tech.PinGridEnabled = user.PinGridEnabled();
            // Two factor is required whenever deviceless MFA is off, whatever the user's own
            // setting.
            tech.PinGridRequire2FA = user.PinGridRequire2FA || !globalSettings.WmpDevicelessMfa;
            tech.PinPhraseEnabled = user.PinPhraseEnabled();
            tech.PinPhraseRequire2FA = user.PinPhraseRequire2FA || !globalSettings.WmpDevicelessMfa;
            tech.PinPassEnabled = user.PinPassEnabled();
            // Only accounts that do not exist can get the alternate login flag, and only from the
            // hash below.
            tech.EnableAlternateLogin = false;

            // The hash depends on the username and this machine's key, so the same unknown name
            // gets the same options on every call on this machine.
            var hash = SymmetricCrypto.GetHashBytes(username + GetMachineKey());

            // For unknown accounts each option comes from the parity of one hash byte; for example
            // a first byte of 0x3A is even, so PinGridEnabled is true. This makes an unknown name
            // look like a real account with fixed options.
            if (accountExists == false)
            {
                tech.PinGridEnabled = hash[0] % 2 == 0;
                // Deviceless MFA being off still forces two factor here, as for real accounts.
                tech.PinGridRequire2FA = (hash[1] % 2 == 0) || !globalSettings.WmpDevicelessMfa;
                tech.PinPhraseEnabled = hash[2] % 2 == 0;
                tech.PinPhraseRequire2FA = (hash[3] % 2 == 0) || !globalSettings.WmpDevicelessMfa;
                tech.PinPassEnabled = hash[4] % 2 == 0;
                tech.EnableAlternateLogin = (hash[5] % 2 == 0);
            }


            return tech;
        }

        #region Extensions
        /// <summary>
        /// JSON Serialization extension.
        /// Automatically use ASP.NET's built in JSON serializer
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static string ToJSON(this object obj)
        {
            var serializer = new System.Web.Script.Serialization.JavaScriptSerializer();

            return serializer.Serialize(obj);
        }

        /// <summary>
        /// JSON Serialization extension.
        /// Automatically use ASP.NET's built in JSON serializer
        /// </summary>
        /// <param name="obj"></param>
        /// <param name="recursionDepth">Recursion Depth</param>
        /// <returns></returns>
        public static string ToJSON(this object obj, int recursionDepth)
        {
            var serializer = new System.Web.Script.Serialization.JavaScriptSerializer();
            // Passed to JavaScriptSerializer.RecursionLimit; a graph deeper than this throws
            // during Serialize.
            serializer.RecursionLimit = recursionDepth;
            return serializer.Serialize(obj);
        }

        #endregion

        /// <summary>
        /// Gets the Password Policy Settings 
        /// </summary> 
        /// <returns>Password policy security settings</returns>
        public static PasswordPolicySettings GetPasswordPolicy()
        {
            // The log is fetched on every call but is used only when the policy is first created.
            Logfile _log = Fenrirex.Core.Singleton.Instance().GetLogfile(LogfileName, false);
            // Not locked, so concurrent first calls may each load the policy; the last one stored
            // wins.
            if (_passwordGPO == null)
            {
                _passwordGPO = new PasswordSecurity.PasswordSecurityPolicy(_log);
                _passwordGPO.Load();
            }
            // A new settings object is built each call from the shared cached policy.
            return new PasswordPolicySettings(_passwordGPO);
        }


        /// <summary>
        /// Checks a password against the given policy
        /// </summary>
        /// <param name="accountName">Account name being tested</param>
        /// <param name="dnsDomain">DNS Domain</param>
        /// <param name="password">Password being tested</param>
        /// <param name="verbose">Verbose Logging</param>
        /// <param name="forceAllLocalChecks">Force all local checks (false - simple local, true - arduous local checks)</param>
        /// <returns></returns>
        public static PasswordCheckResult CheckPasswordPolicy(string accountName, string dnsDomain, string password, bool verbose, bool forceAllLocalChecks)
        {
            Logfile _log = Fenrirex.Core.Singleton.Instance().GetLogfile(LogfileName, false);
            //Create the password check object if it has not be defined
            if (_passwordGPO == null)
            {
                _log.AddText("Creating and calling GPOSettings.Load", true);
                _passwordGPO = new PasswordSecurity.PasswordSecurityPolicy(_log);
                _passwordGPO.Load();
            }

            if (_passwordCheck == null)
            {
                _log.AddText("Creating PasswordCheck object", true);
                // Created once with the policy current at that time and reused for all later
                // checks.
                _passwordCheck = new PasswordSecurity.PasswordCheck(_passwordGPO, PasswordSecurity.LicenceCheckMode.Full, _log);
            }
            // Every check accepts either a password or a passphrase.
            var checkMode = PasswordSecurity.PasswordCheckMode.PasswordOrPassphrase;


            PasswordCheckResult res = new PasswordCheckResult(_passwordCheck.IsPasswordValid(accountName, dnsDomain, password, verbose, forceAllLocalChecks, checkMode));
            return res;
        }

        #region Utility Methods
        private static bool IsAutoTechnology(PortalLogonTechnologies technology)
        {
            return (technology == PortalLogonTechnologies.Auto ||
                technology == PortalLogonTechnologies.Pattern  ||
                technology == PortalLogonTechnologies.Phrase  ||
                technology == PortalLogonTechnologies.Otc);
        }
        #endregion

        #region Machine Key
        /// <summary>
        /// Reads HttpRuntime's private auto generated key field by reflection, or where the field is
        /// not present (Mono) the machine key section's validation key.
        /// </summary>
        private static string GetMachineKey()
        {
            // from HttpRuntime - 
            var fieldInfo = typeof(System.Web.HttpRuntime).GetField(
                "s_autogenKeys",
                System.Reflection.BindingFlags.NonPublic |
                    System.Reflection.BindingFlags.Static
                );
            // Mono's HttpRuntime has no such field: its machine key section holds the site's
            // validation key (64 bytes, made at start unless <machineKey> sets one).
            byte[] standInKeyBytes = (byte[])(fieldInfo != null ? fieldInfo.GetValue(null) :
                typeof(System.Web.Configuration.MachineKeySection).GetMethod("GetValidationKey", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                    .Invoke(System.Web.Configuration.WebConfigurationManager.GetSection("system.web/machineKey"), null));

            // Only the first 64 bytes of the generated keys are used.
            int keyLength = 64;

            byte[] key = new byte[keyLength];
            Buffer.BlockCopy(standInKeyBytes, 0, key, 0, keyLength);
            // overlay the first bytes with the hash of the application path

            int hashAppIdHash = StringComparer.InvariantCultureIgnoreCase.GetHashCode(System.Web.HttpRuntime.AppDomainAppVirtualPath);
            // The first four bytes are replaced with the hash of the virtual path, least
            // significant byte first; for example a hash of 0x12345678 gives 0x78, 0x56, 0x34,
            // 0x12. This gives each application path on the machine its own key.
            key[0] = (byte)(hashAppIdHash & 0xff);
            key[1] = (byte)((hashAppIdHash & 0xff00) >> 8);
            key[2] = (byte)((hashAppIdHash & 0xff0000) >> 16);
            key[3] = (byte)((hashAppIdHash & 0xff000000) >> 24);


            return Convert.ToBase64String(key);
        }
        #endregion
    }
}
