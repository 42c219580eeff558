/*
 * Serves the self-service page for a signed-in user. The page render checks authentication on
 * first load, and static page methods called from the browser read or change the current user's
 * record. GetDisplaySettings combines the global settings, the licences, the user record and the
 * HidePasswordOptions query value into one DisplaySettings object that says which sections to
 * show, and fills the device and PINphrase tables through the private helpers. The update methods
 * load the current user through Common.GetCurrentUser, apply one change and save it; errors go to
 * the Windows event log, and in most methods to the log file too, and are then rethrown. All
 * methods share one static log, created lazily by InitialiseLog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Diagnostics;

using Fenrirex.PasswordSecurity;
using System.Web;
using System.Web.Services;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.Security;
using Fenrirex.Core;

namespace Fenrirex.Web
{
    /// <summary>
    /// Page methods are static, so they keep no page instance state; the only shared state is in
    /// the static fields below.
    /// </summary>
    public class Default : System.Web.UI.Page
    {
        /// <summary>
        /// Created once per application domain and shared by every request; GetDisplaySettings
        /// passes it into each DisplaySettings it builds.
        /// </summary>
        public static Config WebConfig = new Config();
        /// <summary>
        /// Shared by every request and page method; it stays null until InitialiseLog runs, so each
        /// method that writes to it calls InitialiseLog first.
        /// </summary>
        private static Logfile _log;

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);

            InitialiseLog();
            _log.AddHeader1("OnPreRender");

            // The event source setup and the authentication check run only on the first load of
            // the page; postbacks skip both.
            if (!Page.IsPostBack)
            {
                // Every EventLog.WriteEntry in this class writes under this source, so it is
                // registered in the Application log here if it does not exist yet.
                if (!EventLog.SourceExists(EventLogs.FenrirexSSP))
                {
                    EventLog.CreateEventSource(EventLogs.FenrirexSSP, "Application");
                }

                // An unauthenticated request gets event 3605 and an exception instead of the
                // rendered page.
                if (!HttpContext.Current.User.Identity.IsAuthenticated)
                {
                    EventLog.WriteEntry(EventLogs.FenrirexSSP, "Unable to load SSP web page as the user has not been authenticated.", EventLogEntryType.Error, 3605);
                    throw new ApplicationException("Unable to load the Self Service Portal web page as the user has not been authenticated.");
                }
            }
        }

        /// <summary>
        /// Returns a single object telling the client which sections to show and which values to
        /// prefill for the signed-in user.
        /// </summary>
        [WebMethod]
        public static DisplaySettings GetDisplaySettings()
        {
            InitialiseLog();
            _log.AddHeader1("GetDisplaySettings");

            GlobalSettings globalSettings;
            bool shouldChange = false;

            // If the global settings cannot be read, the whole call stops: the full exception goes
            // to the log file and event 3600, and the caller gets only a generic message.
            try
            {
                globalSettings = Singleton.Instance().GetGlobalSettings();
            }
            catch (Exception ex)
            {
                _log.AddText(String. Format("An error occurred loading the Global Settings{0}{1}", Environment.NewLine, ex), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred loading the Global Settings via the Self Service Portal." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3600);
                throw new ApplicationException("Unable to load the Self Service Portal web page as an application error has occurred on the server.");
            }

            Fenrirex.Core.Licensing.LicenceManager lm = Singleton.Instance().GetLicenceManager();

            // The assignments below add the per-user values to this object.
            DisplaySettings settings = new DisplaySettings(globalSettings, lm, WebConfig);

            // check licences
            bool HasPasswordLicence = lm.HasLicence(LicenceProducts.Psm);
            bool HasTokenLicence = lm.HasLicence(LicenceProducts.Mfa);
            // The account options need either licence; the token features check the Mfa licence
            // alone.
            bool HasAnyLicences = HasPasswordLicence || HasTokenLicence;

            // if the password option is enabled in the query string, always hide password options
            string hidePasswordOptionsQuery = HttpContext.Current.Request.QueryString["HidePasswordOptions"];
            bool hidePasswordOptionsFromQuery = false;
            // TryParse leaves the flag false when the parameter is missing or is not a boolean, so
            // only a value such as "true" or "True" hides the options.
            bool.TryParse(hidePasswordOptionsQuery, out hidePasswordOptionsFromQuery);
            // This call sits outside the try below, so a failure here reaches the caller without
            // the event 3608 handling.
            User user = Common.GetCurrentUser();

            try
            {
                settings.AccountName = user.AccountName;
                settings.FirstName = user.FirstName;
                settings.LastName = user.LastName;
                // Stays empty unless the user has remote seeding enabled.
                settings.RemoteSeed = "";
                // The grid is square: the same count sets both the columns and the rows.
                settings.GridCols = user.PinGridMatrixNumberOfSquares;
                settings.GridRows = user.PinGridMatrixNumberOfSquares;
                settings.PinPassOtpLength = user.PinPassOTPLength;

                if (user.EnableRemoteSeed)
                {
                    settings.RemoteSeed = user.GetUserRemoteSeed();
                }

                // Enabled techs
                settings.PinGridEnabled = user.PinGridEnabled();
                settings.PinPhraseEnabled = user.PinPhraseEnabled();
                settings.PinPassEnabled = user.PinPassEnabled();

                // Must Change
                if (settings.PinGridEnabled && user.PinGridMIPMustChange) { shouldChange = true; }
                if (settings.PinPhraseEnabled && user.PinPhraseAnswersMustChange) { shouldChange = true; }
                if (settings.PinPassEnabled && user.PinPassPINMustChange) { shouldChange = true; }
                settings.MustChangePassCode = shouldChange;


                // A pending change, or the query flag, hides every account and device option, so
                // only the technology sections can remain visible.
                if (hidePasswordOptionsFromQuery || shouldChange)
                {
                    settings.ShowUpdateWindowsPassword = false;
                    settings.ShowUnlockWindowsAccount = false;
                    settings.ShowMobileNumber = false;
                    settings.ShowPinGridDevices = false;
                }
                else
                {
                    // External users never get the Windows password or unlock options, whatever
                    // the global settings say.
                    settings.ShowUpdateWindowsPassword = globalSettings.SspAllowResetAdPassword && HasAnyLicences && !user.ExternalUser;
                    settings.ShowUnlockWindowsAccount = globalSettings.SspAllowUnlockMasterAccount && HasAnyLicences && !user.ExternalUser;
                    // The mobile number option needs an existing user and the global setting, but
                    // no licence.
                    settings.ShowMobileNumber = user.Exists && globalSettings.SspAllowUpdateMobilePhoneNumber;
                    
                    // check if device options are visible
                    settings.ShowPinGridDevices = user.Exists && globalSettings.SspAllowTokenDeviceChange && HasTokenLicence;
                }
                

                // Check if password policy is enabled
                if (settings.ShowUpdateWindowsPassword && lm.HasLicence(LicenceProducts.Psm))
                {
                    PasswordPolicySettings passwordPolicySettings = Common.GetPasswordPolicy();
                    settings.EnablePasswordPolicy = passwordPolicySettings.EnablePasswordPolicy;
                }

                if (settings.ShowMobileNumber)
                {
                    settings.MobileNumber = user.MobileNumber;
                }

                // Check if PINgrid options are visible
                settings.ShowPinGridMIP = settings.PinGridEnabled && HasTokenLicence;
                if (shouldChange)
                {
                    settings.ShowPinGridMIP = user.PinGridMIPMustChange && settings.PinGridEnabled && HasTokenLicence;
                }

                // Check if PINphrase options are visible
                settings.ShowPinPhrase = settings.PinPhraseEnabled && HasTokenLicence;
                if (shouldChange)
                {
                    settings.ShowPinPhrase = user.PinPhraseAnswersMustChange && settings.PinPhraseEnabled && HasTokenLicence;
                }

                // Check if PINpass options are visible
                settings.ShowPinPassPin = settings.PinPassEnabled && HasTokenLicence;
                // The set-PIN option needs a separate PINpass PIN, meaning one that is not the AD
                // password, and a PIN already stored.
                settings.ShowSetPINpassPIN = settings.PinPassEnabled && !user.PinPassPINisADpassword && !String.IsNullOrEmpty(user.PinPassPIN) && HasTokenLicence;
                settings.PinPassPINisADpassword = user.PinPassPINisADpassword;

                if (shouldChange)
                {
                    // In the must-change case, both PINpass flags depend only on the PIN
                    // must-change flag and on PINpass being enabled, and the set-PIN option is
                    // shown exactly when the PIN section is.
                    settings.ShowPinPassPin = user.PinPassPINMustChange && settings.PinPassEnabled;
                    settings.ShowSetPINpassPIN = settings.ShowPinPassPin;
                }

                // Check if device options are visible
                if (user.Exists && globalSettings.SspAllowTokenDeviceChange && HasTokenLicence)
                {
                    // Each pair holds a label and the value sent for it.
                    settings.TokenTypes = new List<Tuple<string, string>>() { 
                        Tuple.Create("Android", "Android"),
                        Tuple.Create("Apple (iPhone/iPad/iPod)","AppleiOS"),
                        Tuple.Create("YubiKey", "YubiKey"),
                        Tuple.Create("Windows Desktop", "WindowsDesktop"),
                        Tuple.Create("Windows Store", "WindowsStore") };
                    try
                    {
                        // A null TokenIDs array throws here and lands in the empty catch, which
                        // leaves ShowAddNewTokenDevice and Devices unset.
                        string[] currentDevices = user.TokenIDs;
                        int numTokens = currentDevices.GetLength(0);
                        // Adding is offered while fewer than nine devices exist: 8 registered
                        // devices shows the option and 9 hides it.
                        settings.ShowAddNewTokenDevice = numTokens < 9;
                        // An entry with fewer than three parts makes GetDevicesTable throw into
                        // the same empty catch, so the whole table is dropped rather than partly
                        // filled.
                        settings.Devices = GetDevicesTable(currentDevices);
                    }
                    catch
                    {
                        // there are no devices - don't do anything
                    }
                }

                // Check if PINphrase questions require answering
                if (settings.ShowPinPhrase)
                {
                    // Filled only when the PINphrase section is shown; a failure in it reaches the
                    // catch below and aborts the whole call.
                    settings.QuestionsAnswers = GetQuestionAnswerTable();
                }


                return settings;
            }
            catch (Exception e1)
            {
                // Any failure while building the settings is logged in full to the file, becomes
                // event 3608 with the message only, and reaches the caller as a generic
                // ApplicationException.
                _log.AddText(String.Format("An error occurred getting display settings.{0}{1}", Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred getting display settings for user account " + HttpContext.Current.User.Identity.Name + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3608);
                throw new ApplicationException("Unable to load display settings due to an unknown error. Contact support or check the event log.");
            }
        }

        /// <summary>
        /// Lets the browser fetch the password policy without building the full display settings.
        /// </summary>
        [WebMethod]
        public static PasswordPolicySettings GetPasswordPolicy()
        {
           InitialiseLog();
           _log.AddHeader1("GetPasswordPolicy");

           return Common.GetPasswordPolicy();
        }

        [WebMethod]
        public static PasswordCheckResult CheckPasswordPolicy(string password, bool forceAllChecks)
        {
            InitialiseLog();
            _log.AddHeader1("CheckPasswordPolicy");

            // The check always runs against the signed-in name, not a name sent by the client; the
            // third argument is fixed to false.
            return Common.CheckPasswordPolicy(HttpContext.Current.User.Identity.Name, password, false, forceAllChecks);
        }

        [WebMethod]
        public static void PINpassUpdatePIN(string pin)
        {
            InitialiseLog();
            _log.AddHeader1("PINpassUpdatePIN");

            // Any exception from SetPinPassPIN or Save is logged as event 3609 and rethrown to the
            // caller.
            try
            {
                User user = Common.GetCurrentUser();

                // create the new pin if it passes validation
                user.SetPinPassPIN(pin, false);
                user.Save(false);

                _log.AddText(String.Format("The PINpass PIN for user account {0} has been successfully updated via the Self Service Portal.", user), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, String.Format("The PINpass PIN for user account {0} has been successfully updated via the Self Service Portal.", user), EventLogEntryType.Information, 1604, user.AccountSid);
            }
            catch (Exception e1)
            {
                _log.AddText(String.Format("An error occurred updating the PINpass PIN for user account {0}{1}{2}", HttpContext.Current.User.Identity.Name, Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred updating the PINpass PIN for user account " + HttpContext.Current.User.Identity.Name + " via the Self Service Portal." + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3609);
                throw e1;
            }
        }

        [WebMethod]
        public static void PINgridUpdateMIP(string mip)
        {
            InitialiseLog();
            _log.AddHeader1("PINgridUpdateMIP");
            
            try
            {
                // Updates MIP from 1,2,3,4,5,6 to 2,3,4,5,6,7
                string[] oldMip = mip.Split(",".ToCharArray());

                StringBuilder newObj = new StringBuilder();

                foreach (string number in oldMip)
                {
                    newObj.Append(Convert.ToInt32(number) + 1);
                    newObj.Append(",");
                }
                // get rid of last ,.
                newObj.Remove(newObj.Length-1,1);

                User user = Common.GetCurrentUser();

                // create the new PINgrid MIP if it passes validation
                user.SetPinGridMIP(newObj.ToString(), false);
                user.Save(false);

                _log.AddText(String.Format("The PINgrid Pattern for user account {0} has been successfully updated via the Self Service Portal.", user), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, String.Format("The PINgrid Pattern for user account {0} has been successfully updated via the Self Service Portal.", user), EventLogEntryType.Information, 1600, user.AccountSid);
            }
            catch (Exception e1)
            {
                _log.AddText(String.Format("An error occurred updating the PINgrid Pattern for user account {0}{1}{2}", HttpContext.Current.User.Identity.Name, Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred updating the PINgrid Pattern for user account " + HttpContext.Current.User.Identity.Name + " via the Self Service Portal." + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3604);
                throw e1;
            }
            
        }

        [WebMethod]
        public static void UpdateMobileNumber(string number)
        {
            InitialiseLog();
            _log.AddHeader1("UpdateMobileNumber");

            try
            {
                // The global setting is read again on every call, so the update is refused while
                // it is off even if the client still shows the field.
                if (!Singleton.Instance().GetGlobalSettings().SspAllowUpdateMobilePhoneNumber)
                {
                    throw new ApplicationException("AllowUpdateMobilePhoneNumber not enabled.");
                }

                User user = Common.GetCurrentUser();
                // The number is stored exactly as it was sent; this method does no format check.
                user.MobileNumber = number;
                user.Save(false);

                _log.AddText("The Mobile / Cellular phone number for user account " + HttpContext.Current.User.Identity.Name + " has been successfully updated", true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "The Mobile / Cellular phone number for user account " + HttpContext.Current.User.Identity.Name + " has been successfully updated via the Self Service Portal.", EventLogEntryType.Information, 1606);
            }
            catch (Exception e1)
            {
                _log.AddText(String.Format("An error occurred updating the Mobile / Cellular phone number for user account {0}{1}{2}", HttpContext.Current.User.Identity.Name, Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred updating the Mobile / Cellular phone number for user account " + HttpContext.Current.User.Identity.Name + " via the Self Service Portal." + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3612);
                throw e1;
            }

        }

        [WebMethod]
        public static void WindowsPasswordChange(string password)
        {
            InitialiseLog();
            _log.AddHeader1("WindowsPasswordChange");

            try
            {
                // Like the mobile number update, this checks the global setting on the server for
                // every call.
                if (!Singleton.Instance().GetGlobalSettings().SspAllowResetAdPassword)
                {
                    throw new ApplicationException("AllowResetAdPassword not enabled.");
                }

                User user = Common.GetCurrentUser();
                user.ResetAdPassword(password, false, false);

                // If the MustChangePasswordAtNextLogon flag is set, turn it off.
                if (user.MustChangePasswordAtNextLogonAD)
                {
                    user.MustChangePasswordAtNextLogonAD = false;
                    user.Save(false);
                }

                _log.AddText("The Windows Password for user account " + HttpContext.Current.User.Identity.Name + " has been successfully updated via the Self Service Portal.", true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "The Windows Password for user account " + HttpContext.Current.User.Identity.Name + " has been successfully updated via the Self Service Portal.", EventLogEntryType.Information, 1602);
            }
            catch (Exception e1)
            {

                _log.AddText(String.Format("An error occurred updating the Windows Password for user account {0} via the Self Service Portal.{1}{2}", HttpContext.Current.User.Identity.Name, Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred updating the Windows Password for user account " + HttpContext.Current.User.Identity.Name + " via the Self Service Portal." + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3602);
                throw e1;
            }
        }

        [WebMethod]
        public static void WindowsAccountUnlock()
        {
            InitialiseLog();
            _log.AddHeader1("WindowsAccountUnlock");

            try
            {
                // The unlock is refused when the global setting is off, whatever the client shows.
                if (!Singleton.Instance().GetGlobalSettings().SspAllowUnlockMasterAccount)
                {
                    throw new ApplicationException("AllowUnlockMasterAccount not enabled.");
                }

                User user = Common.GetCurrentUser();
                user.UnlockAdUserAccount();
                user.Save(false);

                _log.AddText("The Windows Account for user account " + HttpContext.Current.User.Identity.Name + " has been successfully unlocked via the Self Service Portal.", true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "The Windows Account for user account " + HttpContext.Current.User.Identity.Name + " has been successfully unlocked via the Self Service Portal.", EventLogEntryType.Information, 1603);
            }
            catch (Exception e1)
            {
                _log.AddText(String.Format("An error occurred unlocking the Windows Account for user account {0} via the Self Service Portal.{1}{2}", HttpContext.Current.User.Identity.Name, Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred unlocking the Windows Account for user account " + HttpContext.Current.User.Identity.Name + " via the Self Service Portal" + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3603);
                throw e1;
            }
        }

            

        [WebMethod]
        public static void UpdatePINphraseAnswers(string[] answers)
        {
            InitialiseLog();
            _log.AddHeader1("UpdatePINphraseAnswers");

            try
            {
                User user = Common.GetCurrentUser();

                // Require a minimum of 3 characters in each answer
                if (PasswordCheck.BasicAnswerCheck(answers, 3, _log))
                {
                    user.SetPinPhraseAnswers(answers, false);
                    user.Save(false);
                }
                else
                {
                    // This throw happens inside the try, so a short answer is logged as event 3613
                    // like any other failure.
                    throw new ApplicationException("Each PINphrase answer must contain at least 3 characters.");
                }
                _log.AddText("The PINphrase answers for user account " + HttpContext.Current.User.Identity.Name + " have been successfully updated via the Self Service Portal.", true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "The PINphrase answers for user account " + HttpContext.Current.User.Identity.Name + " have been successfully updated via the Self Service Portal.", EventLogEntryType.Information, 1607);
            }
            catch (Exception e1)
            {
                _log.AddText(String.Format("An error occurred updating the PINphrase answers for user account {0} via the Self Service Portal.{1}{2}", HttpContext.Current.User.Identity.Name, Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred updating the PINphrase answers for user account " + HttpContext.Current.User.Identity.Name + " via the Self Service Portal." + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3613);
                throw e1;
            }
        }

        [WebMethod]
        public static void AddTokenDevice(bool isEnabled, string tokenType, string tokenID)
        {
            InitialiseLog();
            _log.AddHeader1("AddTokenDevice");

            try
            {
                // Adding, enabling and deleting devices each check this same global setting.
                if (!Singleton.Instance().GetGlobalSettings().SspAllowTokenDeviceChange)
                {
                    throw new ApplicationException("AllowTokenDeviceChange not enabled.");
                }

                User user = Common.GetCurrentUser();
                // tokenType is matched against the TokenTypes names, ignoring case, and then cast
                // to DeviceTypes by numeric value. An unknown name throws ArgumentException, which
                // is logged as event 3612.
                TokenTypes tt = (TokenTypes)Enum.Parse(typeof(TokenTypes), tokenType, true);
                // The registration is marked Manual, and the user's remote seed is passed only
                // when remote seeding is enabled; otherwise an empty string is passed.
                user.AddTokenHardware(isEnabled, (DeviceTypes)tt, tokenID, TokenRegistrationType.Manual, user.EnableRemoteSeed ? user.GetUserRemoteSeed() : string.Empty, false);
                user.Save(false);
            }
            catch (Exception e1)
            {
                _log.AddText(String.Format("An error occurred adding a new device for user account {0} via the Self Service Portal.{1}{2}", HttpContext.Current.User.Identity.Name, Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred adding a new device for user account " + HttpContext.Current.User.Identity.Name + " via the Self Service Portal." + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3612);
                throw e1;
            }
        }

        [WebMethod]
        public static void EnableTokenDevice(bool enabled, string tokenID)
        {
            // This method writes nothing to the log file; a failure is recorded only as event
            // 3612.
            try
            {
                if (!Singleton.Instance().GetGlobalSettings().SspAllowTokenDeviceChange)
                {
                    throw new ApplicationException("AllowTokenDeviceChange not enabled.");
                }

                User user = Common.GetCurrentUser();
                user.TokenHardwareEnabled(enabled, tokenID);
                user.Save(false);
            }
            catch (Exception e1)
            {
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred updating a device for user account " + HttpContext.Current.User.Identity.Name + " via the Self Service Portal." + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3612);
                throw e1;
            }
        }

        [WebMethod]
        public static void DeleteTokenDevice(string tokenID)
        {
            InitialiseLog();
            _log.AddHeader1("DeleteTokenDevice");

            try
            {
                if (!Singleton.Instance().GetGlobalSettings().SspAllowTokenDeviceChange)
                {
                    throw new ApplicationException("AllowTokenDeviceChange not enabled.");
                }

                User user = Common.GetCurrentUser();
                // A failure here is written to both the log file and event 3612, then rethrown.
                user.RemoveTokenHardware(tokenID);
                user.Save(false);
            }
            catch (Exception e1)
            {
                _log.AddText(String.Format("An error occurred deleting a device for user account {0} via the Self Service Portal.{1}{2}", HttpContext.Current.User.Identity.Name, Environment.NewLine, e1), true);
                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred deleting a device for user account " + HttpContext.Current.User.Identity.Name + " via the Self Service Portal." + Environment.NewLine + e1.Message, EventLogEntryType.Error, 3612);
                throw e1;
            }
        }

        [WebMethod]
        public static void Logout()
        {
            InitialiseLog();
            _log.AddHeader1("Logout");

            try
            {
                FormsAuthentication.SignOut();
                HttpContext.Current.Session.Abandon();

                // Replaces the forms authentication cookie with an empty one that expired a year
                // ago, so the browser drops it; the session has already been abandoned.
                HttpCookie cookie1 = new HttpCookie(FormsAuthentication.FormsCookieName, "");
                cookie1.Expires = DateTime.Now.AddYears(-1);
                HttpContext.Current.Response.Cookies.Add(cookie1);
            }
            catch (Exception ex)
            {
                _log.AddText("An error occurred during logout." + Environment.NewLine + ex.ToString(), true);
                // Logout failures are wrapped in a new exception instead of being rethrown as they
                // are, and no event log entry is written for them.
                throw new ApplicationException("An error occurred during logout.", ex);
            }
        }

        /// <summary>
        /// Each entry is read as enabled:type:id; for example "1:3:ABC" gives Enabled true,
        /// TokenType from Token.TokenToString, and TokenID "ABC". Only "1" counts as enabled, and
        /// an entry with fewer than three parts throws at words[2] back to the caller.
        /// </summary>
        private static List<Device> GetDevicesTable(string[] devices)
        {
            List<Device> list = new List<Device>();

            char[] splitter = {':'};
            foreach (string line in devices)
            {
                string[] words = line.Split(splitter);

                Device device = new Device();
                device.Enabled = words[0] == "1";
                // A type part that does not parse is ignored and TokenType keeps its default, so
                // the device still appears in the list.
                try
                {
                    TokenTypes e = (TokenTypes)Convert.ToInt32(words[1]);
                    device.TokenType = Token.TokenToString(e);
                }
                catch
                {
                    //intentionally do nothing
                }
                device.TokenID = words[2];
                list.Add(device);
            }

            return list;
        }

        /// <summary>
        /// Pairs each configured question with the user's answer at the same index, wraps the
        /// question as "What is ...?", and uses the index as the id ("0", "1", ...). If the user
        /// has fewer answers than there are questions, the lookup throws; this is written to event
        /// 3610 and rethrown.
        /// </summary>
        private static List<QuestionAnswer> GetQuestionAnswerTable()
        {
            List<QuestionAnswer> list = new List<QuestionAnswer>();

            // Loaded before the try so that the catch can name the account and use its SID.
            User user = Common.GetCurrentUser();

            try
            {
                string[] questions = Singleton.Instance().GetGlobalSettings().PinPhraseGetQuestions();
                string[] answers = user.GetPinPhraseAnswers();

                int idInt = 0;
                foreach (string question in questions)
                {
                    list.Add(new QuestionAnswer(idInt.ToString(), "What is " + question + "?", answers[idInt]));
                    idInt++;
                }
            }
            catch (Exception e1)
            {
                EventLog.WriteEntry(EventLogs.FenrirexSSP, String.Format("An error occurred retrieving PINphrase details for account {0} via the Self Service Portal.{1}{2}", user, Environment.NewLine, e1.Message), EventLogEntryType.Error, 3610, user.AccountSid);
                throw e1;
            }


            return list;
        }

        /// <summary>
        /// Creates the shared log on first use; later calls keep the existing instance.
        /// </summary>
        private static void InitialiseLog()
        {
            if (_log == null)
            {
                _log = Singleton.Instance().GetLogfile("FenrirexWeb-{0}.log", false);
            }
        }

    }
}
