/*
 * Serves an admin web page whose static page methods let operators and administrators view and
 * change directory user accounts: authentication settings, emergency override, token devices, PIN
 * secrets and one-time-code checks. Every page method first calls InitialiseLog, which fills the
 * static _log shared by all requests; CheckAccess and the minute helper write to _log without
 * initialising it, so that call must come first. Methods that act on another account call
 * CheckAccess, which throws unless the caller is in Operators or Administrators. They then load a
 * User by its "domain\account" name inside a using block, change it and call Save(false). Failures
 * mostly reach the caller as ApplicationException, often after a Windows event log entry under the
 * EventLogs.FenrirexWMP source.
 */
namespace Fenrirex.Web.Admin
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Web;
	using System.Web.UI;
	using System.Web.Services;
	using Fenrirex.Core;
	using Fenrirex.Core.Licensing;
	using Fenrirex.PasswordSecurity;

    public partial class Default : System.Web.UI.Page
    {
        #region Variables

        /// <summary>
        /// Created on first use by InitialiseLog and then shared by every request and thread for
        /// the lifetime of the app domain.
        /// </summary>
        private static Logfile _log;

        /// <summary>
        /// One instance shared by all requests; GetSettings passes it into each Settings object it
        /// builds.
        /// </summary>
        public static Config SiteConfig = new Config();

        #endregion
        #region Default EventHandlers

        /// <summary>
        /// Runs on every render, but the event log entry is written only on a first, non-postback
        /// load, so each fresh page load records one access by the signed-in account.
        /// </summary>
        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            
            if (!Page.IsPostBack)
            {
                // The source must exist before WriteEntry can use it; it is registered once under
                // the Application log and then reused by every event log write in this class.
                if (!System.Diagnostics.EventLog.SourceExists(EventLogs.FenrirexWMP))
                    System.Diagnostics.EventLog.CreateEventSource(EventLogs.FenrirexWMP, "Application");
                // Event ID 1610 marks a successful portal access; the other writes here use 1609,
                // 2650, 3640, 3641 and 3642 to tell their cases apart.
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexWMP,
                    "The user account \"" + System.Web.HttpContext.Current.User.Identity.Name + "\" has successfully accessed the Web Management Portal.",
                    System.Diagnostics.EventLogEntryType.Information, 1610);
            }
        }

        #endregion

        /// <summary>
        /// Builds the page's start-up settings from global settings, licences and the caller's
        /// identity. No CheckAccess call is made here, so a caller outside both groups gets Role
        /// "None" instead of an error.
        /// </summary>
        [WebMethod]
        public static Settings GetSettings()
        {
            InitialiseLog();
            _log.AddHeader1("GetSettings");

            GlobalSettings globalSettings = Singleton.Instance().GetGlobalSettings();
            LicenceManager licenceManager = Singleton.Instance().GetLicenceManager();
            Settings settings = new Settings(globalSettings, licenceManager, SiteConfig);
            AbstractConnection connection = Singleton.Instance().Connection;

            // The password policy is loaded only when the PSM product is licensed; otherwise
            // EnablePasswordPolicy keeps whatever value the Settings constructor gave it.
            if (licenceManager.HasLicence(LicenceProducts.Psm))
            {
                PasswordSecurityPolicy passwordSecurityPolicy = new PasswordSecurityPolicy(_log);
                passwordSecurityPolicy.Load();
                settings.EnablePasswordPolicy = passwordSecurityPolicy.EnablePasswordPolicy;
            }

            System.Security.Principal.IIdentity identity = HttpContext.Current.User.Identity;
            User currentUser = Common.GetCurrentUser(identity.Name);
            settings.Name = identity.Name;

            _log.AddText(string.Format("user: {0}", currentUser), true);

            // Administrators is tested first, so an account that is in both groups is reported as
            // "Administrator".
            if (currentUser.IsAccountInRole(Roles.Administrators))
            {
                settings.Role = "Administrator";
            }
            else if (currentUser.IsAccountInRole(Roles.Operators))
            {
                settings.Role = "Operator";
            }
            else
            {
                settings.Role = "None";
            }

            // Each pair is display text, then a value. AddTokenDevice parses its tokenType
            // argument case-insensitively as a TokenTypes name, so a value only works there if it
            // matches a name in that enum.
            settings.TokenTypes = new List<Tuple<string, string>>() {
                Tuple.Create("Android", "Android"),
                Tuple.Create("Apple (iPhone/iPad/iPod)", "AppleiOS"),
                Tuple.Create("YubiKey", "YubiKey")
            };
            settings.TokenTypes.Add(Tuple.Create("Windows Desktop", "WindowsDesktop"));
            settings.TokenTypes.Add(Tuple.Create("Windows Store", "WindowsStore"));

            // UpdateUser parses the chosen value case-insensitively into
            // TemporaryAccessCodeExpiryMethods. A value with no matching name makes it throw "An
            // invalid Emergency Override Expiry Type was provided."
            settings.EmergencyOverrideExpiryMethods = new List<Tuple<string, string>>() {
                Tuple.Create("Number of logins or time period", "nLoginsOrTimePeriod"),
                Tuple.Create("Number of logins", "nLogins"),
                Tuple.Create("Time Period", "TimePeriod"),
            };

            var timeZones = TimeZoneInfo.GetSystemTimeZones();
            settings.TimeZones = new List<Tuple<string, string, double>>(timeZones.Count);
            // Each entry is Id, display name and base offset in milliseconds. For example, a
            // UTC+05:30 zone gives 5.5 × 3600000 = 19800000. BaseUtcOffset ignores daylight
            // saving.
            foreach (TimeZoneInfo z in timeZones)
                settings.TimeZones.Add(Tuple.Create(z.Id, z.DisplayName, z.BaseUtcOffset.TotalMilliseconds));

            // This is the server's own local zone, whatever zone the client is in.
            settings.TimeZone = TimeZone.CurrentTimeZone;

            // True only when the request principal is a WindowsPrincipal, as with Windows
            // authentication; any other principal type gives false.
            settings.IsWindowsAuthentication = HttpContext.Current.User is System.Security.Principal.WindowsPrincipal;

            return settings;
        }

        /// <summary>
        /// Returns the domain names known to the shared connection as an array, but only after the
        /// role check passes.
        /// </summary>
        [WebMethod]
        public static string[] GetDomains()
        {
            InitialiseLog();
            _log.AddHeader1("GetDomains");

            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);
            return connection.GetDomains().ToArray();
        }

        [WebMethod]
        public static string[] GetRealms()
        {
            InitialiseLog();
            _log.AddHeader1("GetRealms");

            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);
            // Realms come from RealmManager, not from the connection; the connection is fetched
            // only so it can be passed to the access check.
            return RealmManager.GetRealms().ToArray();
        }

        [WebMethod]
        public static PasswordPolicySettings GetPasswordPolicy()
        {
            InitialiseLog();
            _log.AddHeader1("GetPasswordPolicy");

            return Common.GetPasswordPolicy();
        }

        [WebMethod]
        public static PasswordCheckResult CheckPasswordPolicy(string domain, string account, string password, bool forceAllChecks)
        {
            InitialiseLog();
            _log.AddHeader1("CheckPasswordPolicy");

            // The call passes account before domain and a fixed false as the fourth argument;
            // forceAllChecks is passed through unchanged.
            return Common.CheckPasswordPolicy(account, domain, password, false, forceAllChecks);
        }

        /// <summary>
        /// Resets the Active Directory password of domain\account to the given value after the role
        /// check. The outcome is written to the log file and to the event log.
        /// </summary>
        [WebMethod]
        public static void WindowsPasswordChange(string domain, string account, string password)
        {
            InitialiseLog();
            _log.AddHeader1("WindowsPasswordChange");

            try
            {
                AbstractConnection connection = Singleton.Instance().Connection;
                CheckAccess(connection);

                // Only LoadBasic is called before the reset, whereas the other methods here use
                // LoadProtected.
                using (User user = new User(domain + "\\" + account))
                {
                    user.LoadBasic();
                    user.ResetAdPassword(password, false, false);
                }

                // The success messages name the calling portal user taken from HttpContext, not
                // the target account whose password changed.
                _log.AddText("The Windows Password for user account \"" + System.Web.HttpContext.Current.User.Identity.Name + "\" has been successfully updated via the Web Management Portal.", true);
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexWMP,
                    "The Windows Password for user account \"" + System.Web.HttpContext.Current.User.Identity.Name + "\" has been successfully updated via the Web Management Portal.",
                    System.Diagnostics.EventLogEntryType.Information, 1609);
            }
            catch (Exception ex)
            {
                _log.AddText(string.Format("An error occurred updating the Windows Password for user account \"{0}\" via the Web Management Portal.{1}{2}", 
                    System.Web.HttpContext.Current.User.Identity.Name, Environment.NewLine, ex.ToString()), true);
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexWMP,
                    "An error occurred updating the Windows Password for user account \"" +
                    System.Web.HttpContext.Current.User.Identity.Name + "\" via the Web Management Portal." + Environment.NewLine + ex.Message,
                    System.Diagnostics.EventLogEntryType.Error, 3642);
                // Any failure, including access denial from CheckAccess, is written to the log
                // file with its full text and as event 3642 with its message before it is
                // rethrown.
                throw ex;
            }
        }

        /// <summary>
        /// Returns one DataUser per row of the users table. Columns 0, 1 and 2 hold account name,
        /// first name and last name, and an empty table gives an empty list.
        /// </summary>
        [WebMethod]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public static List<DataUser> GetUsers(string domain, string search)
        {
            InitialiseLog();
            _log.AddHeader1("GetUsers");

            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);
            string[,] users = connection.GetUsersTable(domain, search, AbstractConnection.Products.MFA);
            List<DataUser> results = new List<DataUser>();
            int len = users.GetLength(0);
            for (int i = 0; i < len; i++)
            {
                DataUser dataUser = new DataUser();
                dataUser.AccountName = users[i, 0];
                dataUser.FirstName = users[i, 1];
                dataUser.LastName = users[i, 2];
                results.Add(dataUser);
            }
            return results;
        }

        /// <summary>
        /// Runs the same query and reads the same three columns as GetUsers, but returns each row
        /// as a three-element string array instead of a DataUser.
        /// </summary>
        [WebMethod]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public static List<string[]> GetUserAccounts(string domain, string search)
        {
            InitialiseLog();
            _log.AddHeader1("GetUserAccounts");

            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);
            string[,] users = connection.GetUsersTable(domain, search, AbstractConnection.Products.MFA);
            List<string[]> results = new List<string[]>();
            int len = users.GetLength(0);
            for (int i = 0; i < len; i++)
            {
                string[] dataUser = new string[3];
                dataUser[0] = users[i, 0];
                dataUser[1] = users[i, 1];
                dataUser[2] = users[i, 2];
                results.Add(dataUser);
            }
            return results;
        }

        [WebMethod]
        [System.Web.Script.Services.ScriptMethod(ResponseFormat = System.Web.Script.Services.ResponseFormat.Json)]
        public static DataUser GetUser(string domain, string account)
        {
            InitialiseLog();
            _log.AddHeader1("GetUser");

            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);
            // The DataUser is built before the using block disposes the loaded User.
            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                return new DataUser(user);
            }
        }

        /// <summary>
        /// Copies the editable fields of dataUser onto the stored user and saves once, at the end.
        /// Any exception thrown part-way through, such as a short emergency code, skips
        /// Save(false), so this call saves none of its changes.
        /// </summary>
        [WebMethod]
        public static void UpdateUser(string domain, string account, DataUser dataUser)
        {
            InitialiseLog();
            _log.AddHeader1("UpdateUser");

            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);
            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                user.MobileNumber = (dataUser.MobileNumber);
                user.MobilePrivate = dataUser.MobilePrivate;
                // The client sends a Disabled flag, which is inverted here into Enabled.
                user.Enabled = !dataUser.Disabled;
                user.EnableRemoteSeed = dataUser.EnableRemoteSeed;

                // This method can only clear a lockout, never set one. BadLogins is reset to null
                // when the stored user is locked out and the client has LockedOut false. A
                // LockedOut of true for an unlocked user changes nothing.
                if (user.IsLockedOut() && !dataUser.LockedOut)
                {
                    user.BadLogins = null;
                }

                if (dataUser.PinGridEnabled)
                    user.EnablePinGrid(false);
                else
                    user.DisablePinGrid(false);
                user.PinGridMIPMustChange = dataUser.PinGridMIPMustChange;
                user.PinGridMIPNeverExpires = dataUser.PinGridMIPNeverExpires;
                user.PinGridEnable2FA = dataUser.PinGridEnable2FA;
                user.PinGridRequire2FA = dataUser.PinGridRequire2FA;

                if (dataUser.EmergencyOverrideEnabled)
                {
                    user.EmergencyOverrideEnabled = true;

                    // A null code is treated as empty so the length check below cannot throw on
                    // null.
                    if (dataUser.EmergencyOverrideCode == null)
                        dataUser.EmergencyOverrideCode = "";
                    // Codes shorter than six characters are rejected unless the AD password is
                    // used instead. For example, "12345" with EmergencyOverrideUseADpassword false
                    // throws, while "" with it true passes.
                    if (dataUser.EmergencyOverrideCode.Length < 6 && !dataUser.EmergencyOverrideUseADpassword)
                        throw new System.ApplicationException("The Emergency Override Code must be at least 6 characters long.");

                    user.EmergencyOverrideUseADpassword = dataUser.EmergencyOverrideUseADpassword;

                    try
                    {
                        // The parse ignores case, so "timeperiod" matches TimePeriod. A null,
                        // empty or unknown name throws from Enum.Parse, and the catch turns it
                        // into the ApplicationException below.
                        user.EmergencyOverrideExpiryMethod = (TemporaryAccessCodeExpiryMethods)System.Enum.Parse(typeof(TemporaryAccessCodeExpiryMethods),
                           dataUser.EmergencyOverrideExpiryMethod, true);
                    }
                    catch
                    {
                        throw new System.ApplicationException("An invalid Emergency Override Expiry Type was provided.");
                    }

                    user.EmergencyOverrideCode = dataUser.EmergencyOverrideCode;

                }
                else
                {
                    // Turning the override off also clears the AD-password flag and the stored
                    // code, so enabling it again needs a new code or the AD option.
                    user.EmergencyOverrideEnabled = false;
                    user.EmergencyOverrideUseADpassword = false;
                    user.EmergencyOverrideCode = string.Empty;
                }

                if (dataUser.PinPhraseEnabled)
                    user.EnablePinPhrase(false);
                else
                    user.DisablePinPhrase(false);
                user.PinPhraseAnswersMustChange = dataUser.PinPhraseAnswersMustChange;
                user.PinPhraseEnable2FA = dataUser.PinPhraseEnable2FA;
                user.PinPhraseRequire2FA = dataUser.PinPhraseRequire2FA;
                user.PinPhraseCodeLength = dataUser.PinPhraseCodeLength;

                if (dataUser.PinPassEnabled)
                    user.EnablePinPass(false);
                else
                    user.DisablePinPass(false);
                user.PinPassPINMustChange = dataUser.PinPassPINMustChange;
                user.PinPassPINisADpassword = dataUser.PinPassPINisADpassword;
                user.PinPassOTPLength = dataUser.PinPassOTPLength;
                user.PinPassTokensPerMessage = dataUser.PinPassTokensPerMessage;
                // When the PIN is off and not tied to the AD password, the stored PIN is
                // overwritten with an empty value.
                if (!dataUser.PinPassPINOn && !dataUser.PinPassPINisADpassword)
                    user.SetPinPassPIN("", true);

                user.Save(false);
            }
        }

        /// <summary>
        /// Verifies a one-time code for domain\account. It returns normally only on
        /// LogonReturnCodes.Successful; every other result becomes an ApplicationException.
        /// </summary>
        [WebMethod]
        public static void ValidateUser(string domain, string account, string OTC)
        {
            InitialiseLog();
            _log.AddHeader1("ValidateUser");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            // Get update the user.
            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                // Logging is switched off on this logfile before it is handed to Authenticate.
                Logfile logfile = Singleton.Instance().GetLogfile("FenrirexWebAdmin-{0}.log", false);
                logfile.Enabled = false;
                GlobalSettings globalSettings = Singleton.Instance().GetGlobalSettings();
                // Only Item1 of the returned tuple, the return code, is used; the third argument
                // is passed as an empty string.
                LogonReturnCodes retCode = (new Authenticate(logfile, globalSettings)).VerifyTransaction(user, OTC, string.Empty).Item1;

                try
                {
                    // The switch throws inside the try, so every failure reason is written as
                    // warning event 2650 with its message before it is rethrown to the caller.
                    switch (retCode)
                    {
                        case LogonReturnCodes.InvalidAccount:
                            throw new System.ApplicationException("User account not found.");

                        case LogonReturnCodes.InvalidPIN:
                            throw new System.ApplicationException("Invalid One Time Code.");

                        case LogonReturnCodes.AccountExpired:
                            throw new System.ApplicationException("Account expired.");

                        case LogonReturnCodes.AccountBlocked:
                            throw new System.ApplicationException("Account disabled, locked out or not valid at this time.");

                        case LogonReturnCodes.ServiceNotAvailable:
                            throw new System.ApplicationException("Authentication halted due to a licence issue.");

                        case LogonReturnCodes.DatabaseRelatedError:
                            throw new System.ApplicationException("A directory related error occurred.");

                        case LogonReturnCodes.Successful:
                            return; // alles gut

                        // Codes not listed above are treated as failures, never as success.
                        default:
                            // some error we are unaccustomed too just to be safe fail authentication
                            throw new System.ApplicationException("An unknown error occurred.");
                    }
                }
                catch (Exception e)
                {
                    System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexWMP,
                        "OTC validation failed failed for account " + domain + "\\" + account + "." + Environment.NewLine +
                        "Reason: " + e.Message, System.Diagnostics.EventLogEntryType.Warning, 2650);
                    throw e;
                }
            }
        }

        /// <summary>
        /// Returns the text of the current PINphrase challenge for the account. A user who is not
        /// provisioned gets an explanatory string rather than an exception.
        /// </summary>
        [WebMethod]
        public static string GetPinPhraseToken(string domain, string account)
        {
            InitialiseLog();
            _log.AddHeader1("GetPinPhraseToken");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                GlobalSettings globalSettings = Singleton.Instance().GetGlobalSettings();
                if (user.PinPhraseProvisioned)
                {
                    string challenge = string.Empty;
                    // The message comes from the current local time and the user's recent
                    // PINphrase logins. GenerateChallengeMessage combines it with the code length,
                    // the user seed, the global questions and the user's answers to produce the
                    // prompt text.
                    string msgStr = PinPhrase.Engine.GetMessage(DateTime.Now, user.PinPhraseLastLogins, _log);
                    string challengeMsg = PinPhrase.Engine.GenerateChallengeMessage(user.PinPhraseCodeLength, msgStr, user.UserSeed, globalSettings.PinPhraseQuestions,
                        user.PinPhraseAnswers, globalSettings.PinPhraseUseMultipleQuestionsPerLogin);
                    
                    // challengeMsg is appended directly after "the"; no space is added here.
                    return "Please provide the" + challengeMsg + ".";
                }
                else
                {
                    return "The user is not Provisioned for PINphrase";
                }
            }
        }

        /// <summary>
        /// Sends a token for each authentication method that qualifies, then saves the user once.
        /// Any failure is logged and replaced by a generic error.
        /// </summary>
        [WebMethod]
        public static void sendToken(string domain, string account)
        {
            InitialiseLog();
            _log.AddHeader1("sendToken");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                // This check comes after loading, so a missing account stops here before any token
                // is sent.
                if (!user.Exists)
                    throw new System.ApplicationException("Unable to send a Token as the specified user account does not exist.");

                Message msg = new Message();

                try
                {
                    // PINgrid
                    if (user.PinGridEnabled() && user.PinGridEnable2FA)
                    {
                        // PINgrid and PINphrase need both the method and its 2FA flag enabled,
                        // while PINpass only needs to be enabled. All three also need a PreSend or
                        // RealTime queue type; any other queue type sends nothing here.
                        if ((user.PinGridQueueType == Fenrirex.Core.QueueOptions.PreSend) || (user.PinGridQueueType == Fenrirex.Core.QueueOptions.RealTime))
                            msg.SendToken(user, ApplicationProviderLibraries.PinGrid);
                    }

                    // PINphrase
                    if (user.PinPhraseEnabled() && user.PinPhraseEnable2FA)
                    {
                        if ((user.PinPhraseQueueType == Fenrirex.Core.QueueOptions.PreSend) || (user.PinPhraseQueueType == Fenrirex.Core.QueueOptions.RealTime))
                            msg.SendToken(user, ApplicationProviderLibraries.PinPhrase);
                    }

                    // PINpass
                    if (user.PinPassEnabled())
                    {
                        if ((user.PinPassQueueType == Fenrirex.Core.QueueOptions.PreSend) || (user.PinPassQueueType == Fenrirex.Core.QueueOptions.RealTime))
                            msg.SendToken(user, ApplicationProviderLibraries.PinPass);
                    }
                    // The batches sent are kept on the user, as the console keeps them.
                    user.Save(false);
                    // done, everything went smoothly
                }
                catch (Exception e)
                {
                    // The underlying reason goes only to event 3641; the caller gets a generic
                    // message naming the account, with no inner exception attached.
                    System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexWMP,
                        "An error occurred sending a Token to account " + domain + "\\" + account + "." + Environment.NewLine +
                        "Reason: " + e.Message, System.Diagnostics.EventLogEntryType.Error, 3641);
                    throw new System.ApplicationException("Failed to send a Token to account " + domain + "\\" + account + " at this time. Please check the Event Log.");
                }
            }
        }

        /// <summary>
        /// Stores a new PINgrid pattern, given as comma-separated positions, for domain\account
        /// after the role check.
        /// </summary>
        [WebMethod]
        public static void PINgridUpdateMIP(string domain, string account, string mip)
        {
            InitialiseLog();
            _log.AddHeader1("PINgridUpdateMIP");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            // Check new value is valid screen coordinates
            string[] intarr = mip.Split(",".ToCharArray());
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            foreach (string s in intarr)
            {
                sb.Append(Convert.ToInt32(s) + 1);
                sb.Append(",");
            }
            // Removes the trailing comma. Split always yields at least one item, so the builder is
            // never empty at this point.
            sb.Remove(sb.Length - 1, 1);


            // Get update the user.
            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                try
                {
                    user.SetPinGridMIP(sb.ToString(), true);
                    user.Save(false);
                }
                catch (Exception e)
                {
                    // Only the message survives this rewrap; the original exception type and its
                    // stack trace are dropped.
                    throw new System.ApplicationException(e.Message);
                }
            }
        }

        /// <summary>
        /// Sets a new PINphrase codeword for domain\account and saves it after the role check.
        /// </summary>
        [WebMethod]
        public static void PINphraseResetCodeword(string domain, string account, string codeword)
        {
            InitialiseLog();
            _log.AddHeader1("PINphraseResetCodeword");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            // Get update the user.
            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                try
                {
                    user.SetPinPhraseCodeword(codeword);
                    user.Save(false);
                }
                catch (Exception e)
                {
                    // As in PINgridUpdateMIP, only the original message is passed on.
                    throw new System.ApplicationException(e.Message);
                }
            }
        }

        /// <summary>
        /// Sets a new PINpass PIN for domain\account and saves it after the role check; errors are
        /// rewrapped keeping only their message.
        /// </summary>
        [WebMethod]
        public static void PINpassUpdatePIN(string domain, string account, string pin)
        {
            InitialiseLog();
            _log.AddHeader1("PINpassUpdatePIN");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            // Get update the user.
            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                try
                {
                    user.SetPinPassPIN(pin, false);
                    user.Save(false);
                }
                catch (Exception e)
                {
                    throw new System.ApplicationException(e.Message);
                }
            }
        }

        /// <summary>
        /// Registers a hardware or app token for domain\account as a manual registration, enabled
        /// or not as the caller asks.
        /// </summary>
        [WebMethod]
        public static void AddTokenDevice(string domain, string account, string tokenID, bool enabled, string tokenType)
        {
            InitialiseLog();
            _log.AddHeader1("AddTokenDevice");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            // Get update the user.
            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                // The parse ignores case. An unknown tokenType throws ArgumentException before
                // anything is added.
                TokenTypes t = (TokenTypes)Enum.Parse(typeof(TokenTypes), tokenType, true);
                // The TokenTypes value is cast to DeviceTypes, so the cast depends on the two
                // enums' underlying numbers. The remote seed is passed only when remote seeding is
                // enabled; otherwise an empty string is passed.
                user.AddTokenHardware(enabled, (DeviceTypes)t, tokenID, TokenRegistrationType.Manual, user.EnableRemoteSeed ? user.GetUserRemoteSeed() : string.Empty, false);
                user.Save(false);
            }
        }

        /// <summary>
        /// Removes the token with the given ID from domain\account and saves the user.
        /// </summary>
        [WebMethod]
        public static void DeleteTokenDevice(string domain, string account, string tokenID)
        {
            InitialiseLog();
            _log.AddHeader1("DeleteTokenDevice");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            // Get update the user.
            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                user.RemoveTokenHardware(tokenID);
                user.Save(false);
            }
        }

        /// <summary>
        /// Turns the token with the given ID on or off for domain\account and saves the user.
        /// </summary>
        [WebMethod]
        public static void EnableTokenDevice(string domain, string account, bool enabled, string tokenID)
        {
            InitialiseLog();
            _log.AddHeader1("EnableTokenDevice");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            // Get update the user.
            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();
                user.TokenHardwareEnabled(enabled, tokenID);
                user.Save(false);
            }
        }

        /// <summary>
        /// Produces the two-part verification code for one matrix line of a named device. It serves
        /// only lines whose parity matches the server's current minute shifted by
        /// clientServerTimeDiff.
        /// </summary>
        [WebMethod]
        public static Tuple<string, string> GenerateMatrixLine(string domain, string account, string device, int line, int clientServerTimeDiff)
        {
            InitialiseLog();
            _log.AddHeader1("GenerateMatrixLine");

            // Check current user has access rights.
            AbstractConnection connection = Singleton.Instance().Connection;
            CheckAccess(connection);

            // Check the requested line is correct as per even/odd currentMinute
            if (GetServerCurrentMinuteModulus(clientServerTimeDiff) == 0)    // 0 = even
            {
                if (line % 2 != 0)
                    throw new System.ApplicationException("The line requested is not available for the current minute.");
            }
            else
            {
                if (line % 2 == 0)
                    throw new System.ApplicationException("The line requested is not available for the current minute.");
            }

            using (User user = new User(domain + "\\" + account))
            {
                user.LoadProtected();

                // The AppleiOS default is never used for a result, because an unmatched device
                // throws below.
                TokenTypes tt = TokenTypes.AppleiOS;
                bool found = false;
                // Each token ID is colon-separated, with the type name in field 1 and the device
                // ID in field 2. The loop does not stop at a match, so the last matching entry
                // sets the type. An entry with fewer than three fields throws
                // IndexOutOfRangeException.
                foreach (string s in user.TokenIDs)
                {
                    string[] tok = s.Split(":".ToCharArray());
                    if (tok[2] == device)
                    {
                        // This parse is case-sensitive, unlike the one in AddTokenDevice.
                        tt = (TokenTypes)Enum.Parse(typeof(TokenTypes), tok[1]);
                        found = true;
                    }
                }

                if (!found)
                    throw new System.ApplicationException("An invalid token was specified.");

                string challenge = "";
                string seed = "";
                // Without remote seeding, an empty seed is passed to the engine.
                if (user.EnableRemoteSeed)
                {
                    seed = user.GetUserRemoteSeed();
                }

                string a = PinGrid.Engine.GenerateVerificationCode(line, user.PinGridMatrixNumberOfSquares, clientServerTimeDiff, (DeviceTypes)tt, device, seed, _log);
                string[] arr = a.Split(",".ToCharArray());

                // Only the first two comma-separated fields of the engine's result are returned; a
                // result with fewer than two throws IndexOutOfRangeException.
                return Tuple.Create(arr[0], arr[1]);
            }
        }

        /// <summary>
        /// Returns the current UTC time as milliseconds since the Unix epoch, rounded by
        /// Convert.ToInt64. For example, one second after the epoch gives 1000.
        /// </summary>
        [WebMethod]
        public static long GetServerTime()
        {
            InitialiseLog();
            _log.AddHeader1("GetServerTime");

            return Convert.ToInt64(DateTime.Now.ToUniversalTime().Subtract(
              new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds);
        }

        #region Private methods
        
        /// <summary>
        /// Throws unless the calling account is in Operators or Administrators. It writes to _log,
        /// so InitialiseLog must already have run.
        /// </summary>
        private static void CheckAccess(AbstractConnection connection)
        {
            _log.AddHeader2("CheckAccess");

            // Starts as denied; only a successful role lookup can clear it.
            bool denyAccess = true;

            try
            {
                User user = Common.GetCurrentUser(System.Web.HttpContext.Current.User.Identity.Name);
                denyAccess = !user.IsAccountInRole(Roles.Operators) && !user.IsAccountInRole(Roles.Administrators);
            }
            catch (Exception e)
            {
                // A lookup failure is logged as event 3640 and rethrown, so it reaches the caller
                // as that exception, not as the access-denied message.
                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexWMP,
                    "An error occurred verifying access rights via the Web Management Portal." + Environment.NewLine +
                    e.Message, System.Diagnostics.EventLogEntryType.Error, 3640);
                throw e;
            }

            if (denyAccess)
            {
                Page page = new Page();
                throw new System.ApplicationException("Access is Denied. The user account " + page.User.Identity.Name +
                    string.Format(" is not a member of the {0} or {1} group.", DirectoryGroups.Operators, DirectoryGroups.Administrators));
            }
        }


        #region logout

        /// <summary>
        /// Signs the caller out of forms authentication, abandons the session and sends back an
        /// empty forms cookie. Errors are logged and rethrown with the original as the inner
        /// exception.
        /// </summary>
        [WebMethod]
        public static void Logout()
        {
            InitialiseLog();
            _log.AddHeader1("Logout");
            try
            {
                System.Web.Security.FormsAuthentication.SignOut();
                HttpContext.Current.Session.Abandon();
                // clear authentication cookie
                HttpCookie cookie1 = new HttpCookie(System.Web.Security.FormsAuthentication.FormsCookieName, "");
                // An expiry a year in the past makes the browser delete the cookie it holds under
                // that name.
                cookie1.Expires = DateTime.Now.AddYears(-1);
                HttpContext.Current.Response.Cookies.Add(cookie1);
            }
            catch (Exception e)
            {
                _log.AddText("An error occurred during logout." + Environment.NewLine + e.ToString(), true);
                throw new System.ApplicationException("An error occurred during logout.", e);
            }
        }

        #endregion
        #endregion
        #region Helpers

        /// <summary>
        /// Returns the parity of the server minute plus clientServerTimeDiff: 0 for even, 1 for
        /// odd, or -1 when the sum is negative and odd.
        /// </summary>
        private static int GetServerCurrentMinuteModulus(int clientServerTimeDiff)
        {
            _log.AddHeader2("GetServerCurrentMinuteModulus");

            // Get numbers after the second ':'
            int currentMinute = Convert.ToInt32(DateTime.Now.ToString().Split(":".ToCharArray())[1]);
            currentMinute = (currentMinute + clientServerTimeDiff) % 2;

            return currentMinute;
        }

        /// <summary>
        /// Sets the shared _log on the first call; later calls reuse the same logfile.
        /// </summary>
        private static void InitialiseLog()
        {
            if (_log == null)
            {
                _log = Singleton.Instance().GetLogfile("FenrirexWebAdmin-{0}.log", false);
            }
        }

        #endregion
    }
}
