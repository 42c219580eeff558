/*
 * Membership provider that decides who may sign in to the Web Management Portal; ValidateUser is
 * the only member that does real work. Initialize fixes the policy properties to constants and
 * sets up the shared log. Most other members throw NotSupportedException. ValidateUser chooses a
 * path from the global logon technology. Password mode checks the password against AD, refreshes
 * the vault copy, and then requires the Administrators or Operators role. Every other mode checks
 * the passcode through Core.Authenticate.VerifyTransaction, accepts Success or PasswordExpired,
 * and applies the same role check. Each outcome is written to the log file and to the Windows
 * event log with its own event id.
 */
using System;
using System.Collections.Specialized;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Diagnostics;

using Fenrirex.Core;

using System.Security.Cryptography;
using System.Web.Configuration;

namespace Fenrirex.Web.Admin
{
    /// <summary>
    /// Membership provider that validates access to the Web Management Portal
    /// </summary>
    public sealed class WebManagementProvider : MembershipProvider
    {
        /// <summary>
        /// Static, so it is shared by all provider instances. Initialize sets it and ValidateUser
        /// uses it without a null check, so Initialize must run before the first validation.
        /// </summary>
        private static Logfile _log;

        // Private fields
        private string _applicationName;
        /// <summary>
        /// The fields from here down back the standard MembershipProvider policy properties.
        /// Initialize assigns all of them as constants; none is read from the config collection.
        /// </summary>
        private bool _enablePasswordReset;
        private bool _enablePasswordRetrieval;
        private int _maxInvalidPasswordAttempts;
        private int _minRequiredNonAlphanumericCharacters;
        private int _minRequiredPasswordLength;
        private int _passwordAttemptWindow;
        private MembershipPasswordFormat _passwordFormat;
        private string _passwordStrengthRegularExpression;
        private bool _requiresQuestionAndAnswer;
        private bool _requiresUniqueEmail;

        /// <summary>
        /// The only property with a setter. Initialize never assigns _applicationName, so it stays
        /// null unless a caller sets it.
        /// </summary>
        public override string ApplicationName
        {
            get { return _applicationName; }
            set { _applicationName = value; }
        }    

        public override bool EnablePasswordReset
        {
            get { return _enablePasswordReset; }
        }

        public override bool EnablePasswordRetrieval
        {
            get { return _enablePasswordRetrieval; }
        }
  

        public override int MaxInvalidPasswordAttempts
        {
            get { return _maxInvalidPasswordAttempts; }
        }

        public override int MinRequiredNonAlphanumericCharacters
        {
            get { return _minRequiredNonAlphanumericCharacters; }
        }

        public override int MinRequiredPasswordLength
        {
            get { return _minRequiredPasswordLength; }
        }
 
        public override int PasswordAttemptWindow
        {
            get { return _passwordAttemptWindow; }
        }

        public override MembershipPasswordFormat PasswordFormat
        {
            get { return _passwordFormat; }
        }

        public override string PasswordStrengthRegularExpression
        {
            get { return _passwordStrengthRegularExpression; }
        }

        public override bool RequiresQuestionAndAnswer
        {
            get { return _requiresQuestionAndAnswer; }
        }

        public override bool RequiresUniqueEmail
        {
            get { return _requiresUniqueEmail; }
        }

        public override void Initialize(string name, NameValueCollection config)
        {
            // base.Initialize records the provider name and description. The ProviderBase contract
            // makes a second call on the same instance throw.
            base.Initialize(name, config);

            // Event source and log setup failures are swallowed, so the provider still loads; a
            // failed event source check still leaves the log to be set up, and a log that cannot
            // be set up is one that writes nothing, which ValidateUser can still call.
            try
            {
                //Verify if the event log exists
                if (!EventLog.SourceExists(EventLogs.FenrirexWMP))
                    EventLog.CreateEventSource(EventLogs.FenrirexWMP, "Application");
            }
            catch { }

            // Because of the null check, the log file is fetched only by the first instance that
            // gets here; later instances keep that shared object.
            try
            {
                if (_log == null)
                    _log = Fenrirex.Core.Singleton.Instance().GetLogfile(Common.LogfileName, false);

            }
            catch { _log = new Logfile(); }

            // Initialize default values.
            if (name == null || name.Length == 0)
                name = "FenrirexWMP";

            // Fixed values that are only reported through the properties above. ValidateUser reads
            // none of them, so changing one here changes what callers see but not how logons are
            // checked.
            _enablePasswordReset = false;
            _enablePasswordRetrieval = false;
            // For example, callers are told 3 invalid attempts are allowed within a
            // PasswordAttemptWindow of 5.
            _maxInvalidPasswordAttempts = 3;
            _minRequiredNonAlphanumericCharacters = 3;
            _minRequiredPasswordLength = 6;
            _passwordAttemptWindow = 5;
            // Reported as Hashed, although this class never compares stored passwords. Checking is
            // left to AD or to Core.Authenticate.
            _passwordFormat = MembershipPasswordFormat.Hashed;
            _passwordStrengthRegularExpression = "";
            _requiresQuestionAndAnswer = false;
            _requiresUniqueEmail = false;

        }

        #region PASSWORD CONTROLS NOT SUPPORTED
        /// <summary>
        /// Users cannot be changed or created through this provider; each of these calls throws.
        /// </summary>
        public override bool ChangePassword(string username, string oldPassword, string newPassword)
        {
            throw new NotSupportedException();
        }


        public override bool ChangePasswordQuestionAndAnswer(string username, string password, string newPasswordQuestion, string newPasswordAnswer)
        {
            throw new NotSupportedException();

        }

        public override MembershipUser CreateUser(string username, string password, string email, string passwordQuestion, string passwordAnswer, bool isApproved, object providerUserKey, out MembershipCreateStatus status)
        {
            throw new NotSupportedException();
        }

        #endregion

        #region PROVIDER CONTROLS NOT SUPPORTED

        public override bool DeleteUser(string username, bool deleteAllRelatedData)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Unlike the members around it, this one does not throw. It reports zero records and
        /// returns a null collection, so any caller has to handle null.
        /// </summary>
        public override MembershipUserCollection FindUsersByEmail(string emailToMatch, int pageIndex, int pageSize, out int totalRecords)
        {
            totalRecords = 0;
            return null;
        }

        public override MembershipUserCollection FindUsersByName(string usernameToMatch, int pageIndex, int pageSize, out int totalRecords)
        {
            throw new NotSupportedException();
        }

        public override MembershipUserCollection GetAllUsers(int pageIndex, int pageSize, out int totalRecords)
        {
            throw new NotSupportedException();
        }
 

        public override int GetNumberOfUsersOnline()
        {
            throw new NotSupportedException();
        }

        public override string GetPassword(string username, string answer)
        {
            throw new NotSupportedException();
        }

        public override MembershipUser GetUser(object providerUserKey, bool userIsOnline)
        {
            throw new NotSupportedException();
        }
 
        public override MembershipUser GetUser(string username, bool userIsOnline)
        {
            throw new NotSupportedException();
        }

        public override string GetUserNameByEmail(string email)
        {
            throw new NotSupportedException();
        }

        public override string ResetPassword(string username, string answer)
        {
            throw new NotSupportedException();
        }

        public override bool UnlockUser(string userName)
        {
            throw new NotSupportedException();
        }


        public override void UpdateUser(MembershipUser user)
        {
            throw new NotSupportedException();
        }

        #endregion

        /// <summary>
        /// This method checks the supplied username and passcode and returns true if the user is authenticated
        /// and is authorised to use the Web Management Portal.
        /// </summary>
        /// <param name="username">The username to validate.</param>
        /// <param name="passcode">The passcode to validate.</param>
        /// <returns>True if the username and passcode are valid and the user has access rights to the portal</returns>
        public override bool ValidateUser(string username, string passcode)
        {
            #region Log
            // Logging happens before the username check, so a call with an empty username still
            // leaves a header and a blank username line in the log.
            _log.AddHeader1("ValidateUser");
            _log.AddText("Received Values              username: " + username, true);
            // The passcode itself is never written, only whether it was empty.
            _log.AddText("                             passcode: " + (String.IsNullOrEmpty(passcode) ? "<empty>" : "********"), true);
            #endregion

            //Add checks for null
            if (String.IsNullOrEmpty(username))
                throw new ArgumentNullException("username", "Value cannot be empty");


            // The logon technology picks the branch. Password goes to the AD check; every other
            // value, including Auto, Pattern, Phrase and Otc, goes to the PIN branch below.
            GlobalSettings globalSettings = Fenrirex.Core.Singleton.Instance().GetGlobalSettings();

            #region PASSWORD MODE
            //PASSWORD MODE
            if (globalSettings.WmpLogonTechnology == PortalLogonTechnologies.Password)
            {
                // Declared outside the try so that the validation block and its catch can reach
                // it.
                Core.User currentUser = null;

                #region GET FENRIREX USER
                try
                {
                    // If loading the user throws, access is denied with event 3726 and no AD check
                    // is attempted.
                    currentUser = Common.GetCurrentUser(username);
                }
                catch (Exception ex)
                {
                    #region Log
                    _log.AddText(String.Format("An error occurred loading and validating {0} to the Web Management Portal.{1}{2}",
                      username, Environment.NewLine, ex), true);
                    EventLog.WriteEntry(EventLogs.FenrirexWMP,
                         "An error occurred loading and validating " + username + " to the Web Management Portal." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3726);
                    #endregion

                    return false;
                }
                #endregion

                #region VALIDATE PASSWORD

                // Exceptions from the AD check, the vault update or the role check all land in the
                // catch below and become a false result with event 3728.
                try
                {
                    #region Log
                    // Everything from here on runs only when the user loaded without error.
                    _log.AddText("Validating AD credentials (Password Mode).", true);
                    #endregion

                    //Verify the credentials against AD
                    if (currentUser.ValidateADPassword(passcode) == AbstractEngine.ValidateCredentialResults.Success)
                    {
                        #region Log
                        _log.AddText("User was successfully authenticated via Active Directory.", true);
                        // Exists says whether the account is known to Fenrirex. It decides the
                        // vault update below and does not affect whether the logon succeeds.
                        _log.AddText(string.Format("Fenrirex user exists: {0}", currentUser.Exists), true);
                        #endregion

                        //If they exist and have AD valid credentials them update the password vault to the new password

                        #region We are using a valid password so update the vault
                        if (currentUser.Exists)
                        {
                            // The vault is updated only for existing Fenrirex users. It runs
                            // before the role check, so a user whose AD password is correct but
                            // who lacks the role still has the vault refreshed.
                            _log.AddText("Attempting to update password vault as we have a valid password.", true);
                            currentUser.SetOnlineVaultAdPassword(passcode, true);
                        }
                        #endregion

                        #region IS THE USER AND AUTHORISED TO LOGIN
                        //The AD credentials validated, now make sure the user has the valid rights to the Web Management Portal
                        bool failed = true;
                        // failed starts as true, so it can only become false when a role check
                        // succeeds. Operators is checked only when the Administrators check
                        // returns false.
                        try
                        {
                            //Verify that they are in a group that allows them to use the Web Management Portal
                            failed = !(currentUser.IsAccountInRole(Core.Roles.Administrators) || currentUser.IsAccountInRole(Core.Roles.Operators));
                        }
                        catch (Exception ex)
                        {
                            EventLog.WriteEntry(EventLogs.FenrirexWMP,
                                          "An error occurred verifying access rights via the Web Management Portal." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3727);
                            // This rethrow stays inside the outer try, so it does not leave the
                            // method: the outer catch also logs event 3728 and returns false.
                            throw ex;
                        }

                        // Authenticated but in neither role: an informational event 1725 carrying
                        // the account SID is written and access is refused.
                        if (failed)
                        {
                            #region Log
                            _log.AddText(string.Format("The user account {0} was successfully authenticated but was not authorised to access the Web Management Portal via the Fenrirex server.", currentUser), true);
                            EventLog.WriteEntry(EventLogs.FenrirexWMP,
                                String.Format("The user account {0} was successfully authenticated but was not authorised access the Web Management Portal via the Fenrirex server.", currentUser), EventLogEntryType.Information, 1725, currentUser.AccountSid);
                            #endregion

                            return false;
                        }


                        #region Log
                        // Success is recorded as event 1726. Returning true is what lets the login
                        // page call RedirectFromLoginPage.
                        _log.AddText(string.Format("The user account {0} was successfully authenticated and authorised to the Web Management Portal via the Fenrirex server.", currentUser), true);
                        EventLog.WriteEntry(EventLogs.FenrirexWMP,
                             String.Format("The user account {0} was successfully authenticated and authorised to the Web Management Portal via the Fenrirex server.", currentUser), EventLogEntryType.Information, 1726, currentUser.AccountSid);
                        #endregion
                        #endregion

                        return true;
                    }
                    else
                    {
                        #region Log
                        // Any AD result other than Success counts as a failed logon and is
                        // recorded as warning 2724.
                        _log.AddText(string.Format("The user account {0} failed to authenticate to the Web Management Portal via the Fenrirex server.", currentUser), true);
                        EventLog.WriteEntry(EventLogs.FenrirexWMP,
                            String.Format("The user account {0} failed to authenticate to the Web Management Portal via the Fenrirex server.", currentUser), EventLogEntryType.Warning, 2724, currentUser.AccountSid);
                        #endregion
                        return false;
                    }
                }
                catch (Exception ex)
                {
                    #region Log
                     // The full exception goes to the log file, while the event log gets only the
                     // message.
                     _log.AddText(string.Format("An error occurred validating AD credentials.{0}{1}", Environment.NewLine, ex), true);
                    EventLog.WriteEntry(EventLogs.FenrirexWMP,
                        String.Format("An error occurred during authentication of the user account {0} to the Web Management Portal via Active Directory.{1}{2}",
                            currentUser, Environment.NewLine, ex.Message), EventLogEntryType.Error, 3728, currentUser.AccountSid);
                    #endregion

                    return false;
                }
                #endregion

            }
            #endregion
            #region PIN MODE
            else
            {
                // PIN MODE

                Core.User currentUser = null;
                // Assigned only inside the try below; every catch path returns, so it always holds
                // a value when the check after the try runs.
                LogonReturnCodes  authResponse;

                #region VALIDATE PIN

                #region Set user object
                try
                {
                    currentUser = Common.GetCurrentUser(username);

                    // A new Authenticate is built on every call, using the shared log and the
                    // global settings read above.
                    var auth = new Core.Authenticate(_log, globalSettings);
                    _log.AddText("Calling VerifyTransaction", true);
                    // The third argument is passed as empty. Only Item1 of the returned tuple, the
                    // logon code, is used.
                    authResponse = auth.VerifyTransaction(currentUser, passcode, String.Empty).Item1;

                    _log.AddText("authResponse: " + authResponse.ToString(), true);
                }
                catch (Exception ex)
                {
                    _log.AddText(string.Format("An error occurred during authentication.{0}{1}", Environment.NewLine, ex), true);
                    // When there is an inner exception its message is added to the event, and the
                    // event id changes from 3731 to 3730 so the two cases can be told apart.
                    if (ex.InnerException != null)
                        EventLog.WriteEntry(EventLogs.FenrirexWMP,
                                          "An error occurred during authentication to the Web Management Portal. The user account " + username +
                                          " was denied access." + Environment.NewLine + ex.Message + Environment.NewLine + ex.InnerException.Message,
                                      EventLogEntryType.Error, 3730);
                    else
                        EventLog.WriteEntry(EventLogs.FenrirexWMP,
                                          "An error occurred during authentication to the Web Management Portal. The user account " + username +
                                          " was denied access." + Environment.NewLine + ex.Message,
                                      EventLogEntryType.Error, 3731);

                    return false;
                }
                #endregion

                // PasswordExpired counts as a successful logon here. A user whose password has
                // expired but who holds a portal role still gets in.
                if (authResponse == LogonReturnCodes.PasswordExpired || authResponse == LogonReturnCodes.Success)
                {
                    #region IS THE USER AND AUTHORISED TO LOGIN
                    //The credentials validated, now make sure the user has the valid rights to the Web Management Portal
                    var failed = true;
                    // Same role rule as in Password mode: membership in either Administrators or
                    // Operators is enough.
                    try
                    {
                        //Verify that they are in a group that allows them to use the Web Management Portal
                        failed = !(currentUser.IsAccountInRole(Core.Roles.Administrators) || currentUser.IsAccountInRole(Core.Roles.Operators));
                    }
                    catch (Exception ex)
                    {
                        EventLog.WriteEntry(EventLogs.FenrirexWMP,
                                      "An error occurred verifying access rights via the Web Management Portal." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3732);
                        // This rethrow is outside any try, so the exception leaves ValidateUser.
                        // Unlike in Password mode, a role-check error here is not turned into
                        // false; only event 3732 is written first.
                        throw ex;
                    }
                    
                    // The denial is recorded as event 1727. It includes authResponse, so the entry
                    // shows whether the code was Success or PasswordExpired.
                    if (failed)
                    {
                        #region Log
                        _log.AddText(string.Format("The user account {0} was successfully authenticated but was not authorised to access the Web Management Portal via the Fenrirex server ({1}).", currentUser, authResponse), true);
                        EventLog.WriteEntry(EventLogs.FenrirexWMP,
                            String.Format("The user account {0} was successfully authenticated but was not authorised access the Web Management Portal via the Fenrirex server ({1}).", currentUser, authResponse), EventLogEntryType.Information, 1727, currentUser.AccountSid);
                        #endregion

                        return false;
                    }


                    #region Log
                    // The grant is recorded as event 1728, together with the logon code.
                    _log.AddText(string.Format("The user account {0} was successfully authenticated and authorised to the Web Management Portal via the Fenrirex server ({1}).", currentUser, authResponse), true);
                    EventLog.WriteEntry(EventLogs.FenrirexWMP,
                         String.Format("The user account {0} was successfully authenticated and authorised to the Web Management Portal via the Fenrirex server ({1}).", currentUser, authResponse), EventLogEntryType.Information, 1728, currentUser.AccountSid);
                    #endregion
                    #endregion

                    return true;
                }
                else
                {
                    #region Log
                    // Any other logon code is treated as a failure and recorded as warning 2725,
                    // with the code's name in the text.
                    _log.AddText(string.Format("The user account {0} failed to authenticate to the Web Management Portal via the Fenrirex server ({1}).", currentUser, authResponse), true);
                    EventLog.WriteEntry(EventLogs.FenrirexWMP,
                        String.Format("The user account {0} failed to authenticate to the Web Management Portal via the Fenrirex server ({1}).", currentUser, authResponse), EventLogEntryType.Warning, 2725, currentUser.AccountSid);
                    #endregion
                    return false;
                }
                #endregion
            }
            #endregion
        }
    }
}
