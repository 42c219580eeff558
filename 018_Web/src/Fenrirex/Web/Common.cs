using System;
using System.Reflection;
using Fenrirex.Core;
using Fenrirex.PasswordSecurity;

namespace Fenrirex.Web
{
    public class Common
    {
        /// <summary>
        /// Log file name
        /// </summary>
        public const string LogfileName = "FenrirexWeb-{0}.log";
        private static PasswordSecurityPolicy _passwordGPO;
        private static PasswordCheck _passwordCheck;

        /// <summary>
        /// Get the current user object.
        /// </summary>
        /// <returns>Returns a User object.</returns>
        public static User GetCurrentUser()
        {
            var user = new User(System.Web.HttpContext.Current.User.Identity.Name);
            user.LoadProtected();
            return user;
        }

        /// <summary>
        /// Get a protected user object.
        /// </summary>
        /// <param name="username">The account name of the user to return.</param>
        /// <returns>Returns a User object.</returns>
        public static User GetCurrentUser(string username)
        {
            var user = new User(username);
            user.LoadProtected();
            return user;
        }
          
        /// <summary>
        /// Get the logon technologies for a user.
        /// </summary>
        /// <param name="username">The username.</param>
        /// <returns>Returns user technologies.</returns>
        public static UserTechnologies GetUserTechnologies(string username)
        {
            if (string.IsNullOrEmpty(username))
                throw new ArgumentNullException("username");

            // Get global settings
            var globalSettings = Singleton.Instance().GetGlobalSettings();

            // Create the user technologies object
            var userTechnologies = new UserTechnologies();

            // Check the logon technology
            if (!IsAutoTechnology(globalSettings.SspLogonTechnology))
                throw new ApplicationException("Cannot get user technologies for the given mode.");

            // Get user object
            var id = GetCurrentUser(username);

            // Check if the user exists
            var userExists = id.Exists;

            // Check the users settings
            userTechnologies.PinGridEnabled = id.PinGridEnabled();
            userTechnologies.PinGridRequire2FA = id.PinGridRequire2FA || !globalSettings.SspDevicelessMfa;
            userTechnologies.PinPhraseEnabled = id.PinPhraseEnabled();
            userTechnologies.PinPhraseRequire2FA = id.PinPhraseRequire2FA || !globalSettings.SspDevicelessMfa;
            userTechnologies.PinPassEnabled = id.PinPassEnabled();
            userTechnologies.EnableAlternateLogin = CanUseAlternateLogin(id);

            // Randomise the users settings if they do not exist
            var machineUsername = SymmetricCrypto.GetHashBytes(username + GetMachineKey());
            if (!userExists)
            {
                userTechnologies.PinGridEnabled = machineUsername[0] % 2 == 0;
                userTechnologies.PinGridRequire2FA = (machineUsername[1] % 2 == 0) || !globalSettings.SspDevicelessMfa;
                userTechnologies.PinPhraseEnabled = machineUsername[2] % 2 == 0;
                userTechnologies.PinPhraseRequire2FA = (machineUsername[3] % 2 == 0) || !globalSettings.SspDevicelessMfa;
                userTechnologies.PinPassEnabled = machineUsername[4] % 2 == 0;
                userTechnologies.EnableAlternateLogin = machineUsername[5] % 2 == 0;
            }

            // Return user technologies
            return userTechnologies;
        }

        /// <summary>
        /// Get the password policy settings.
        /// </summary>
        /// <returns>Returns the password policy settings.</returns>
        public static PasswordPolicySettings GetPasswordPolicy()
        {
            var log = Singleton.Instance().GetLogfile(LogfileName, false);

            if (_passwordGPO == null)
            {
                _passwordGPO = new PasswordSecurityPolicy(log);
                _passwordGPO.Load();
            }

            try
            {
                return new PasswordPolicySettings(_passwordGPO);
            }
            catch (Exception ex)
            {
                log.AddText($"Error loading Password Policy Settings. {ex}", true);
                throw new ApplicationException("Error loading Password Policy Settings.", ex);
            }
        }
        
        /// <summary>
        /// Check the password against the password policy.
        /// </summary>
        /// <param name="accountName">The accountname.</param>
        /// <param name="password">The password.</param>
        /// <param name="verbose">Use verbose checking.</param>
        /// <param name="forceAllLocalChecks">Force all local (non-Web API) checks.</param>
        /// <returns>Returns the result.</returns>
        public static PasswordCheckResult CheckPasswordPolicy(string accountName, string password,
            bool verbose, bool forceAllLocalChecks)
        {
            var log = Singleton.Instance().GetLogfile(LogfileName, false);

            if (_passwordGPO == null)
            {
                log.AddText("Creating and calling GPOSettings.Load", true);
                _passwordGPO = new PasswordSecurityPolicy(log);
                _passwordGPO.Load();
            }

            if (_passwordCheck == null)
            {
                log.AddText("Creating PasswordCheck object", true);
                _passwordCheck = new PasswordCheck(_passwordGPO, LicenceCheckMode.ApplyOnline,
                    log);
            }

            string domainName;
            using (var user = new User(accountName))
            {
                user.LoadBasic();
                accountName = user.AccountName;
                domainName = Singleton.Instance().GetDomainControllerManager()
                    .GetDnsDomainNameFromNetBios(user.Realm);
            }

            log.AddText("accountName: " + accountName, true);
            log.AddText("domainName: " + domainName, true);

            var passwordCheckResult = _passwordCheck.IsPasswordValid(accountName, domainName,
                password, verbose, forceAllLocalChecks, PasswordCheckMode.ChangingPassword);

            return new PasswordCheckResult(passwordCheckResult);
        }

        /// <summary>
        /// Return true is a string contains only digits.
        /// </summary>
        /// <param name="str">The string to test.</param>
        /// <returns>Returns if the string contains only digits.</returns>
        public static bool IsDigitsOnly(string str)
        {
            foreach (var c in str)
            {
                if (c < '0' || c > '9')
                    return false;
            }

            return true;
        }
        
        /// <summary>
        /// Check if the user is able to use alternate login.
        /// </summary>
        /// <param name="user">The user.</param>
        /// <returns>Returns if the alternate login can be used.</returns>
        public static bool CanUseAlternateLogin(User user)
        {
            // check hardware tokens
            foreach (var tokenId in user.TokenIDs)
            {
                var arrayId = tokenId.Replace(" ", "").Split(':');
                if (arrayId[0] == "1")
                    return false;
            }
            
            var globalSettings = Singleton.Instance().GetGlobalSettings();
            var gridPass = (user.PinGridRequire2FA || !globalSettings.SspDevicelessMfa) &&
                            user.PinGridDelivery == DeliveryMethods.Email;
            var gridSms =
                (user.PinPhraseRequire2FA || !globalSettings.SspDevicelessMfa) &&
                 user.PinPhraseDelivery == DeliveryMethods.Email;
            var gridCode = user.PinPassDelivery == DeliveryMethods.Email;

            if (!user.PinGridEnabled())
                gridPass = true;
            if (!user.PinPhraseEnabled())
                gridSms = true;
            if (!user.PinPassEnabled())
                gridCode = true;
            
            return gridPass & gridSms & gridCode && !user.EmergencyOverrideEnabled;
        }
        
        /// <summary>
        /// Returns if the logon technology is auto.
        /// </summary>
        /// <param name="technology">The logon technology.</param>
        /// <returns>Returns if the logon technology is auto.</returns>
        private static bool IsAutoTechnology(PortalLogonTechnologies technology)
        {
            return technology == PortalLogonTechnologies.Auto;
        }
        
        /// <summary>
        /// Get the local IIS machine key.
        /// </summary>
        /// <returns>Returns the machine key.</returns>
        private static string GetMachineKey()
        {
            var fieldInfo = typeof(System.Web.HttpRuntime).GetField("s_autogenKeys", 
                BindingFlags.Static | BindingFlags.NonPublic);
            // Mono's HttpRuntime has no such field: its machine key section holds the site's
            // validation key (64 bytes, made at start unless <machineKey> sets one).
            var autogeneratedKeys = (byte[])(fieldInfo != null ? fieldInfo.GetValue(null) :
                typeof(System.Web.Configuration.MachineKeySection).GetMethod("GetValidationKey", BindingFlags.Instance | BindingFlags.NonPublic)
                    .Invoke(System.Web.Configuration.WebConfigurationManager.GetSection("system.web/machineKey"), null));

            var keyLength = 64;
            var virtualHashKeyBytes = new byte[keyLength];
            
            Buffer.BlockCopy(autogeneratedKeys, 0, virtualHashKeyBytes, 0, keyLength);
            
            var hashCode = StringComparer.InvariantCultureIgnoreCase.GetHashCode(
                System.Web.HttpRuntime.AppDomainAppVirtualPath);
            virtualHashKeyBytes[0] = (byte)( hashCode        & 0xFF);
            virtualHashKeyBytes[1] = (byte)((hashCode >>  8) & 0xFF);
            virtualHashKeyBytes[2] = (byte)((hashCode >> 16) & 0xFF);
            virtualHashKeyBytes[3] = (byte)((hashCode >> 24) & 0xFF);
            
            return Convert.ToBase64String(virtualHashKeyBytes);
        }
    }
}
