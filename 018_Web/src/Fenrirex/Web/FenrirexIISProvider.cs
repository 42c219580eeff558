using System;
using System.Collections.Specialized;
using System.Diagnostics;
using System.Web.Security;
using Fenrirex.Core;

namespace Fenrirex.Web
{
    /// <summary>
    /// Provides a membership provider for the Self Service Portal.
    /// </summary>
    public sealed class FenrirexIISProvider : MembershipProvider
    {
        #region " Private Fields "

        private const string LogfileName = "FenrirexSSP-{0}.log";
        private const int ResetCodeLength = 6;
        private static Logfile _log;
        private string _applicationName;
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

        #endregion " Private Fields "

        #region " Public Members "

        /// <summary>
        /// The name of the application using the custom membership provider.
        /// </summary>
        /// <value></value>
        /// <returns>The name of the application using the custom membership provider.</returns>
        public override string ApplicationName
        {
            get { return _applicationName; }
            set { _applicationName = value; }
        }

        /// <summary>
        /// Indicates whether the membership provider is configured to allow users to reset their passwords.
        /// </summary>
        /// <value></value>
        /// <returns>true if the membership provider supports password reset; otherwise, false. The default is true.</returns>
        public override bool EnablePasswordReset
        {
            get { return _enablePasswordReset; }
        }

        /// <summary>
        /// Indicates whether the membership provider is configured to allow users to retrieve their passwords.
        /// </summary>
        /// <value></value>
        /// <returns>true if the membership provider is configured to support password retrieval; otherwise, false. The default is false.</returns>
        public override bool EnablePasswordRetrieval
        {
            get { return _enablePasswordRetrieval; }
        }

        /// <summary>
        /// Gets the number of invalid password or password-answer attempts allowed before the membership user is locked out.
        /// </summary>
        /// <value></value>
        /// <returns>The number of invalid password or password-answer attempts allowed before the membership user is locked out.</returns>
        public override int MaxInvalidPasswordAttempts
        {
            get { return _maxInvalidPasswordAttempts; }
        }

        /// <summary>
        /// Gets the minimum number of special characters that must be present in a valid password.
        /// </summary>
        /// <value></value>
        /// <returns>The minimum number of special characters that must be present in a valid password.</returns>
        public override int MinRequiredNonAlphanumericCharacters
        {
            get { return _minRequiredNonAlphanumericCharacters; }
        }

        /// <summary>
        /// Gets the minimum length required for a password.
        /// </summary>
        /// <value></value>
        /// <returns>The minimum length required for a password. </returns>
        public override int MinRequiredPasswordLength
        {
            get { return _minRequiredPasswordLength; }
        }

        /// <summary>
        /// Gets the number of minutes in which a maximum number of invalid password or password-answer attempts are allowed before the membership user is locked out.
        /// </summary>
        /// <value></value>
        /// <returns>The number of minutes in which a maximum number of invalid password or password-answer attempts are allowed before the membership user is locked out.</returns>
        public override int PasswordAttemptWindow
        {
            get { return _passwordAttemptWindow; }
        }

        /// <summary>
        /// Indicates the format for storing passwords in the membership data store.
        /// </summary>
        /// <value></value>
        /// <returns>One of the <see cref="T:System.Web.Security.MembershipPasswordFormat" /> values indicating the format for storing passwords in the data store.</returns>
        public override MembershipPasswordFormat PasswordFormat
        {
            get { return _passwordFormat; }
        }

        /// <summary>
        /// Gets the regular expression used to evaluate a password.
        /// </summary>
        /// <value></value>
        /// <returns>A regular expression used to evaluate a password.</returns>
        public override string PasswordStrengthRegularExpression
        {
            get { return _passwordStrengthRegularExpression; }
        }

        /// <summary>
        /// Indicates whether the membership provider is configured to require the user to answer a password question for password reset and retrieval.
        /// </summary>
        /// <value></value>
        /// <returns>true if a password answer is required for password reset and retrieval; otherwise, false. The default is true.</returns>
        public override bool RequiresQuestionAndAnswer
        {
            get { return _requiresQuestionAndAnswer; }
        }

        /// <summary>
        /// Gets a value indicating whether the membership provider is configured to require a unique e-mail address for each user name.
        /// </summary>
        /// <value></value>
        /// <returns>true if the membership provider requires a unique e-mail address; otherwise, false. The default is true.</returns>
        public override bool RequiresUniqueEmail
        {
            get { return _requiresUniqueEmail; }
        }

        /// <summary>
        /// Initializes the provider.
        /// </summary>
        /// <param name="name">The friendly name of the provider.</param>
        /// <param name="config">A collection of the name/value pairs representing the provider-specific attributes specified in the configuration for this provider.</param>
        /// <exception cref="T:System.ArgumentNullException">The name of the provider is null.</exception>
        /// <exception cref="T:System.InvalidOperationException">An attempt is made to call <see cref="M:System.Configuration.Provider.ProviderBase.Initialize(System.String,System.Collections.Specialized.NameValueCollection)" /> on a provider after the provider has already been initialized.</exception>
        /// <exception cref="T:System.ArgumentException">The name of the provider has a length of zero.</exception>
        public override void Initialize( string name, NameValueCollection config )
        {
            // call base class
            base.Initialize( name, config );

            // load log object
            try 
            {
                //if the event log has not been created, create it
                if ( !EventLog.SourceExists( EventLogs.FenrirexSSP ) )
                    EventLog.CreateEventSource( EventLogs.FenrirexSSP, "Application" );
    
            }
            catch {} // fail silently

            try
            {
                // create the singleton log object
                if ( _log == null )
                    _log = Singleton.Instance().GetLogfile(LogfileName, false);
            }
            catch { _log = new Logfile(); } // fail silently, with a log that writes nothing

            // default the name if none was given
            if ( name == null || name.Length == 0 )
                name = "FenrirexSSP";

            // determine provider configuration settings
            _enablePasswordReset = false;
            _enablePasswordRetrieval = false;
            _maxInvalidPasswordAttempts = 3;
            _minRequiredNonAlphanumericCharacters = 3;
            _minRequiredPasswordLength = 6;
            _passwordAttemptWindow = 5;
            _passwordFormat = MembershipPasswordFormat.Hashed;
            _passwordStrengthRegularExpression = "";
            _requiresQuestionAndAnswer = false;
            _requiresUniqueEmail = false;
        }
            
        /// <summary>
        /// These methods are not available via the Microsoft Administration Tool or this custom membership provider.
        /// </summary>
        public override bool ChangePassword( string username, string oldPassword, string newPassword )
        {
            throw new NotSupportedException();
        }
        
        public override bool ChangePasswordQuestionAndAnswer( string username, string password, string newPasswordQuestion, string newPasswordAnswer )
        {
            throw new NotSupportedException();
        }
        
        public override MembershipUser CreateUser( string username, string password, string email, string passwordQuestion, string passwordAnswer, bool isApproved, object providerUserKey, out MembershipCreateStatus status )
        {
            throw new NotSupportedException();
        }
        
        public override bool DeleteUser( string username, bool deleteAllRelatedData )
        {
            throw new NotSupportedException();
        }
        
        public override MembershipUserCollection FindUsersByEmail( string emailToMatch, int pageIndex, int pageSize, out int totalRecords )
        {
            totalRecords = 0;
            return null;
        }
        
        public override MembershipUserCollection FindUsersByName( string usernameToMatch, int pageIndex, int pageSize, out int totalRecords )
        {
            throw new NotSupportedException();
        }
        
        public override MembershipUserCollection GetAllUsers( int pageIndex, int pageSize, out int totalRecords )
        {
            throw new NotSupportedException();
        }
        
        public override int GetNumberOfUsersOnline()
        {
            throw new NotSupportedException();
        }
        
        public override string GetPassword( string username, string answer )
        {
            throw new NotSupportedException();
        }
        
        public override MembershipUser GetUser(object providerUserKey, bool userIsOnline)  
        {
            throw new NotSupportedException();
        }

        public override MembershipUser GetUser( string username, bool userIsOnline )
        {
            throw new NotSupportedException();
        }

        public override string GetUserNameByEmail( string email )
        {
            throw new NotSupportedException();
        }

        public override string ResetPassword( string username, string answer )
        {
            throw new NotSupportedException();
        }

        public override bool UnlockUser( string userName )
        {
            throw new NotSupportedException();
        }

        public override void UpdateUser( MembershipUser user )
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Verifies that the specified user name and passcode are valid.
        /// </summary>
        /// <param name="username">The user to validate.</param>
        /// <param name="passcode">The passcode of the user.</param>
        /// <returns>true if the user was validated successfully; otherwise, false. </returns>
        public override bool ValidateUser(string username, string passcode)
        {
            // Log input parameters
            _log.AddHeader1("ValidateUser");
            _log.AddText("Received Values              username: " + username, true);
            _log.AddText("                             passcode: " + (string.IsNullOrEmpty(passcode) ? string.Empty : "********"), true);

            // Verify that the username is not null or empty
            if (string.IsNullOrEmpty(username))
                throw new ArgumentNullException("username", "Value cannot be empty");

            // Get global settings
            var globalSettings = Singleton.Instance().GetGlobalSettings();
            var alternateLogin = System.Web.HttpContext.Current.Request.QueryString["al"] != null;

            Fenrirex.Core.LogonReturnCodes authResponse;

            // create the user object
            using (var user = Common.GetCurrentUser(username))
            {
                // Check SSP Logon Technology
                if (globalSettings.SspLogonTechnology == PortalLogonTechnologies.Password |
                    alternateLogin)
                {
                    try
                    {
                        // Ensure the user is authorised to use alternate login
                        if (alternateLogin)
                        {
                            _log.AddText("Validating Alternate Login", true);
                            if (!Common.CanUseAlternateLogin(user))
                                throw new ApplicationException("User is not authorised for alternate login.");
                        }
                    }
                    catch (Exception ex)
                    {
                        _log.AddText(string.Format("An error occurred loading and validating {0} to the Self Service Portal.{1}{2}", username, System.Environment.NewLine, ex), true);
                        EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred loading and validating " + username + " to the Self Service Portal." + System.Environment.NewLine + ex.Message, EventLogEntryType.Error, 3725);
                        return false;
                    }

                    // check if passcode is a password reset code
                    if (globalSettings.SspPasswordReset != PasswordResetOptions.None &&
                        passcode.Length == ResetCodeLength && Common.IsDigitsOnly(passcode))
                    {
                        #region " Password Reset Verify "
                        try
                        {
                            _log.AddText("Validating Password Reset Code.", true);

                            // authenticate user locally
                            var authenticate = new Authenticate(_log, globalSettings);
                            _log.AddText("Calling VerifyOneTimeCode", true);
                            authResponse = authenticate.VerifyOneTimeCode(user, passcode);
                            _log.AddText("authResponse: " + authResponse, true);

                            // return results
                            if (authResponse == Fenrirex.Core.LogonReturnCodes.Success)
                            {
                                _log.AddText(string.Format("User {0} was authenticated to the Self Service Portal via a password reset code with response {1}.", user, authResponse), true);
                                EventLog.WriteEntry(EventLogs.FenrirexSSP, string.Format("User {0} was authenticated to the Self Service Portal via a password reset code with response {1}.", user, authResponse), EventLogEntryType.Information, 1724, user.AccountSid);
                                return true;
                            }

                            // Return false
                            _log.AddText(string.Format("User {0} failed to authenticate to the Self Service Portal via password reset code. ({1}).", user, authResponse), true);
                            EventLog.WriteEntry( EventLogs.FenrirexSSP, string.Format("User {0} failed to authenticate to the Self Service Portal via password reset code. ({1}).", user, authResponse), EventLogEntryType.Warning, 2723, user.AccountSid );
                            return false;

                        }
                        catch (Exception ex)
                        {
                            _log.AddText(string.Format("An error occurred applying a password reset code for {0}{1}{2}", user, System.Environment.NewLine, ex), true);
                            EventLog.WriteEntry(EventLogs.FenrirexSSP, string.Format("An error occurred applying a password reset code for {0}{1}{2}", user, System.Environment.NewLine, ex.Message), EventLogEntryType.Error, 3724, user.AccountSid );
                            return false;
                        }
                        #endregion
                    }
                    else
                    {
                        #region " Password Verify "
                        try
                        {
                            _log.AddText("Validating AD credentials (Password Mode).", true);

                            // verify the AD password
                            if (user.ValidateADPassword(passcode) == AbstractEngine.ValidateCredentialResults.ValidCredentials)
                            {
                                _log.AddText("User was successfully authenticated to the Self Service Portal via Active Directory.", true);
                                EventLog.WriteEntry(EventLogs.FenrirexSSP, string.Format("The user account {0} was successfully authenticated to the Self Service Portal via Active Directory.", user), EventLogEntryType.Information, 1722, user.AccountSid );

                                _log.AddText($"Fenrirex user exists: {user.Exists}", true);

                                // verify user is ok to access the SSP
                                if (user.Exists)
                                {
                                    // check for PSM user
                                    if (user.PsmOnly)
                                    {
                                        // check the PSM users group
                                        if (globalSettings.PsmUsersGroupEnabled)
                                        {
                                            // check PSM user
                                            var psmRole = new Role(Fenrirex.Core.Roles.PSM);
                                            if (!psmRole.IsUserInRole(user.AccountName, user.Realm))
                                            {
                                                // The account is not authorised.  Add entry to log file
                                                _log.AddText("The account " + username + " is not authorised to access the Self Service Portal as the account is not a valid Fenrirex user.", true);
                                                EventLog.WriteEntry( EventLogs.FenrirexSSP, "The account " + username + " is not authorised to access the Self Service Portal as the account is not a valid Fenrirex user.", EventLogEntryType.Warning, 2652 );
                                                // deny access
                                                return false;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Update the password in the password vault, skip syncing
                                        _log.AddText("Attempting to update the Password Vault.", true);
                                        user.SetOnlineVaultAdPassword(passcode, true);
                                    }
                                }
                                else
                                {
                                    // create PSM user
                                    if (!string.IsNullOrEmpty(globalSettings.PsmLicenceXML))
                                    {
                                        // check the PSM users group
                                        var psmRoleCheck = false;
                                        if (globalSettings.PsmUsersGroupEnabled)
                                        {
                                            // check PSM user
                                            var psmRole = new Role(Fenrirex.Core.Roles.PSM);
                                            psmRoleCheck = psmRole.IsUserInRole(user.AccountName, user.Realm);
                                        }
                                        else
                                            psmRoleCheck = true; // no group configured

                                        // create PSM user
                                        if (psmRoleCheck)
                                        {
                                            user.PsmOnly = true;

                                            _log.AddText($"Creating user: {user}", true);
                                            user.Create();
                                            _log.AddText("User created", true);
                                        }
                                        else
                                        {
                                            // The account is not authorised.  Add entry to log file
                                            _log.AddText("The account " + username + " is not authorised to access the Self Service Portal as the account is not a valid Fenrirex user.", true);
                                            EventLog.WriteEntry( EventLogs.FenrirexSSP, "The account " + username + " is not authorised to access the Self Service Portal as the account is not a valid Fenrirex user.", EventLogEntryType.Warning, 2653 );
                                            // deny access
                                            return false;
                                        }
                                    }
                                }

                                return true;
                            }

                            // return false
                            _log.AddText(string.Format("The user account {0} failed to authenticate via Active Directory.", user), true);
                            EventLog.WriteEntry( EventLogs.FenrirexSSP, string.Format("The user account {0} failed to authenticate to the Self Service Portal via Active Directory.", user), EventLogEntryType.Warning, 2722, user.AccountSid );
                            return false;
                        }
                        catch (Exception ex)
                        {
                            _log.AddText(string.Format("An error occurred validating AD credentials.{0}{1}", System.Environment.NewLine, ex), true);
                            EventLog.WriteEntry(EventLogs.FenrirexSSP, string.Format("An error occurred during authentication of the user account {0} to the Self Service Portal via Active Directory.{1}{2}", user, System.Environment.NewLine, ex.Message), EventLogEntryType.Error, 3723, user.AccountSid);
                            return false;
                        }
                        #endregion
                    }
                }
                else
                {
                    // authenticate modes
                    #region " Authenticate Token "
                    try
                        {
                            // authenticate user locally
                            var authenticate = new Authenticate(_log, globalSettings);
                            _log.AddText("Calling VerifyTransaction",  true);
                            authResponse = authenticate.VerifyTransaction(user, passcode, string.Empty).Item1;
                            _log.AddText("authResponse: " + authResponse, true);
                        }
                        catch (Exception ex)
                        {
                            _log.AddText(string.Format("An error occurred during authentication.{0}{1}", System.Environment.NewLine, ex), true);
                            if (ex.InnerException != null)
                                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred during authentication to the Self Service Portal. The user account " + username + " was denied access." + System.Environment.NewLine + ex.Message + System.Environment.NewLine + ex.InnerException.Message, EventLogEntryType.Error, 3721);
                            else
                                EventLog.WriteEntry(EventLogs.FenrirexSSP, "An error occurred during authentication to the Self Service Portal. The user account " + username + " was denied access." + System.Environment.NewLine + ex.Message, EventLogEntryType.Error, 3720);
                            return false;
                        }

                        // return true/false according to pass/fail code
                        if (authResponse == Fenrirex.Core.LogonReturnCodes.Success)
                        {
                            _log.AddText(string.Format("The user account {0} was successfully authenticated to the Self Service Portal via the Fenrirex server ({1}).", user, authResponse), true);
                            EventLog.WriteEntry(EventLogs.FenrirexSSP, string.Format("The user account {0} was successfully authenticated to the Self Service Portal via the Fenrirex server ({1}).", user, authResponse), EventLogEntryType.Information, 1720, user.AccountSid);
                            return true;
                        }

                        // The supplied credentials are invalid.  Add entry to log file
                        _log.AddText(string.Format("The user account {0} failed to authenticate to the Self Service Portal via the Fenrirex server ({1}).", user, authResponse), true);
                        EventLog.WriteEntry(EventLogs.FenrirexSSP, string.Format("The user account {0} failed to authenticate to the Self Service Portal via the Fenrirex server ({1}).", user, authResponse), EventLogEntryType.Warning, 2720, user.AccountSid);
                        // deny access
                        return false;
                    #endregion

                } // end authentication modes
            }
        }

        #endregion " Public Members "

    }
}
