namespace Fenrirex.WDA.CredentialProvider
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using System.Security.Claims;
    using System.Threading;
    using System.Threading.Tasks;
    using IdentityModel.OidcClient;
    using Interop;
    using Oidc;
    using Views;
    using EmbeddedResources;
    using Fenrirex.Core;

    /// <summary>
    /// This is the one time password credential class, used when Fenrirex OTC logon experience has been set.
    /// </summary>
    public class PushCredential : CredentialProviderCredential, IConnectableCredentialProviderCredential
    {
        /// <summary>
        /// Change Password step flag.
        /// </summary>
        private enum ProviderStep
        {
            /// <summary>
            /// Password step.
            /// </summary>
            Password,

            /// <summary>
            /// OTC, or password change step.
            /// </summary>
            Otc,

            /// <summary>
            /// Serialize step.
            /// </summary>
            Serialize,

            /// <summary>
            /// Password reset step (forgotten passowrd).
            /// </summary>
            PasswordReset
        }

        /// <summary>
        /// The current sid for this credential.
        /// </summary>
        private readonly string _sid;

        /// <summary>
        /// For control over error messages, after connect. No UI can be displayed from connect as no HWND available, so
        /// we set some class level variables to allow for connect to set UI.
        /// </summary>
        private string _errorMessage;

        /// <summary>
        /// The user object from the parent provider.
        /// </summary>
        private readonly UserSettings _userSettings;

        private static readonly object _lock = new object();

        /// <summary>
        /// The password, typically for pass through but also in other cases.
        /// </summary>
        private string _password;

        /// <summary>
        /// The username which has been manually entered.
        /// </summary>
        private string _usernameEntry;

        /// <summary>
        /// Store the username, from SID, if an existing sid detected.
        /// </summary>
        private readonly string _fullUserName;

        /// <summary>
        /// The output of the machine domain flag. If this is different to the username entered via SSO, a warning needs to be displayed.
        /// </summary>
        private readonly string _defaultDomain;

        /// <summary>
        /// Temporarily allow password, even if a passwordless type.
        /// </summary>
        private bool _overridePasswordless;

        /// <summary>
        /// Whether to autologin, if autologin is true, this will cause the logon button to be shown, however it must also be set for autologin via the provider to actually autologin.
        /// </summary>
        private readonly bool _autoLogin;

        /// <summary>
        /// The actions of the credential, based on provider step.
        /// </summary>
        private ProviderStep _providerStep;

        /// <summary>
        /// Indicates whether a user has clicked cancel. This is used if the credential is switching view.
        /// </summary>
        private bool _hasCancelled;

        /// <summary>
        /// Store the browser instance, as 'BrowserLogon' contains the browser and various other objects we want to reuse.
        /// </summary>
        private static BrowserLogon _browserLogon;

        /// <summary>
        /// Initializes a new instance of the <see cref="PushCredential"/> class.
        /// </summary>
        /// <param name="view">
        /// The view that contains the bitmaps to display on tiles.
        /// </param>
        /// <param name="sid">
        /// The sid of the user from originating tile.
        /// </param>
        /// <param name="fullUserName">Fullusername. This is used when password reset is initiated.</param>
        /// <param name="displayGroups">The display GROUP to display first.</param>
        /// <param name="focusField">The display group field to focus on.</param>
        /// <param name="userSettings">User Settings for the logon ui.</param>
        /// <param name="defaultDomain">Default domain.</param>
        /// <param name="autoLogin">AutoLogin flag, to determine whether to autologin.</param>
        public PushCredential(CredentialView view, string sid, string fullUserName, List<string> displayGroups, string focusField, UserSettings userSettings, string defaultDomain, bool autoLogin)
            : base(view, sid, displayGroups, focusField)
        {
            Common.Log.AddHeader1("PushCredential Constructor");
            Common.Log.AddText($"Got sid: {sid ?? "null"}, autoLogin: {autoLogin}");

            this._sid = sid;
            this._fullUserName = fullUserName;
            this._userSettings = userSettings;
            this._defaultDomain = defaultDomain;
            this._providerStep = ProviderStep.Password;
            this._autoLogin = autoLogin;

            var p = (FenrirexProvider)view.Provider;

            // Any one of these forces the one-time-code step, so push is never offered: no sid (an
            // "other user" tile), offline, a push the user already cancelled, or push throttled.
            if (this._sid == null || this._userSettings.IsOffline || p.Mode == ProviderMode.PushCancelled || this._userSettings.IsPushThrottled)
            {
                Common.Log.AddText($"Setting providerStep to Otc. IsOffline: {this._userSettings.IsOffline}, Mode: {p.Mode}, IsPushThrottled:{this._userSettings.IsPushThrottled}");

                this._providerStep = ProviderStep.Otc;
            }
        }

        /// <summary>
        /// Register an event handler when a command link is clicked.
        /// </summary>
        /// <param name="pcpce">The pointer that contains the effective memory location to the event handler implementation.</param>
        /// <returns>A Windows provided HResult.</returns>
        public override int Advise(ICredentialProviderCredentialEvents pcpce)
        {
            // The base implementation stores the credential events handler. The current implementation has access to the events handler to use.
            base.Advise(pcpce);

            try
            {
                // Allow the password to be revealed.
                ICredentialProviderCredentialEvents2 pcpce2 = this.GetCredentialEvents();
                // GetFieldIndex returns a signed index and is cast to uint here; a missing field
                // would give a wrapped value rather than an error.
                var fieldIndex = (uint)this.View.GetFieldIndex("txtPassword");

                // Failure here is only logged, so a view without txtPassword still advises
                // successfully, just without the reveal option.
                pcpce2.SetFieldOptions(this, fieldIndex, CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_ENABLE_PASSWORD_REVEAL);
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception in Advise (PushCredential). {ex}");
            }

            return (int)HResults.S_OK;
        }

        /// <summary>
        /// Gets the individual string field for the specified field identifier.
        /// </summary>
        /// <param name="dwFieldID">The field ID whose string value tile is being requested.</param>
        /// <param name="ppsz">The string value for the specified field.</param>
        /// <returns>A Windows provided HResult.</returns>
        public override int GetStringValue(uint dwFieldID, out string ppsz)
        {
            Common.Log.AddHeader1("GetStringValue (PushCredential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}");

            if (this.View.GetFieldIndex("lblUserDescription") == dwFieldID)
            {
                try
                {
                    // Tiles built without a full user name show the generic other-account text.
                    ppsz = this._fullUserName == null ? Resource.OtherAccount : this._fullUserName;

                    return (int)HResults.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception getting user description label. {ex}");

                    ppsz = string.Empty;

                    return (int)HResults.E_FAIL;
                }
            }

            // Both expiry labels share one lookup path, and the flags are kept so the branch below
            // can tell which query to run.
            var firstCheck = this.View.GetFieldIndex("lblAccountExpiry") == dwFieldID;
            var secondCheck = this.View.GetFieldIndex("lblPasswordExpiry") == dwFieldID;

            if (firstCheck || secondCheck)
            {
                try
                {
                    string username = this.GetUsername();

                    // With no username there is nothing to ask the service about, so the label is
                    // blanked and S_OK is returned instead of an error.
                    if (string.IsNullOrEmpty(username))
                    {
                        Common.Log.AddText("Username is null. Returning empty string.");
                        ppsz = "";

                        return (int)HResults.S_OK;
                    }

                    var fenrirexProvider = (FenrirexProvider)this.View.Provider;

                    if (fenrirexProvider.NamedPipe == null)
                    {
                        // Throwing here routes a missing pipe through the catch below, so the
                        // label ends up empty with E_FAIL.
                        throw new ApplicationException("NamedPipe object is null. Service may not be available.");
                    }

                    if (firstCheck)
                    {
                        var returnValue = fenrirexProvider.NamedPipe.GetAccountExpiryDays(username);
                        Common.Log.AddText($"Named pipe GetAccountExpiryDays return value: {returnValue}");

                        // The expired text is the fallback for any value outside 1 to 998 other
                        // than 0. A negative value and 999 or above both show "expired". For
                        // example, 5 shows the days text with "{days}" replaced by "5", and 0
                        // shows the expires-today text.
                        ppsz = Resource.AccountExpired;

                        if (returnValue > 0 && returnValue < 999)
                        {
                            ppsz = Resource.AccountExpireDays.Replace(
                                "{days}",
                                returnValue.ToString());
                        }
                        else if (returnValue == 0)
                        {
                            ppsz = Resource.AccountExpireToday;
                        }

                        return (int)HResults.S_OK;
                    }

                    if (secondCheck)
                    {
                        Common.Log.AddText("Getting password expiry days from service.");

                        var returnValue = fenrirexProvider.NamedPipe.GetPasswordExpiryDays(username);
                        Common.Log.AddText($"Named pipe GetPasswordExpiryDays return value: {returnValue}");

                        // Same range as the account label: 1 to 998 gives a day count, 0 gives
                        // "today", and anything else, 999 included, shows as expired.
                        ppsz = Resource.PasswordExpired;

                        if (returnValue > 0 && returnValue < 999)
                        {
                            ppsz = Resource.PasswordExpireDays.Replace(
                                "{days}",
                                returnValue.ToString());
                        }
                        else if (returnValue == 0)
                        {
                            ppsz = Resource.PasswordExpireToday;
                        }

                        return (int)HResults.S_OK;
                    }
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception getting expiry text. {ex}");

                    ppsz = string.Empty;

                    return (int)HResults.E_FAIL;
                }
            }

            // No matches. Return the text at the field index.
            return base.GetStringValue(dwFieldID, out ppsz);
        }

        /// <summary>
        /// Sets the individual string field for the specified field identifier.
        /// </summary>
        /// <param name="dwFieldID">The field ID whose value is being reported.</param>
        /// <param name="psz">The string value for the specified field.</param>
        /// <returns>A Windows provided HR result code.</returns>
        public override int SetStringValue(uint dwFieldID, string psz)
        {
            Common.Log.AddHeader1("SetStringValue (PushCredential)");

            try
            {
                // The entry is cached here because GetUsername reads _usernameEntry rather than
                // the field values. The base call below still stores the value for GetFieldValues.
                if (this.View.GetFieldIndex("txtUsername") == dwFieldID)
                {
                    this._usernameEntry = psz;

                    Common.Log.AddText("Got username entered as: " + psz);
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception getting txtUsername. {ex}");
            }

            return base.SetStringValue(dwFieldID, psz);
        }

        /// <summary>
        /// Gets the combo box count.
        /// </summary>
        /// <param name="dwFieldID">The field id of the cmbbox itself</param>
        /// <param name="pcItems">Output, the selected item in the box.</param>
        /// <param name="pdwSelectedItem">Output, the item passed to the combo box.</param>
        /// <returns>HResult</returns>
        public override int GetComboBoxValueCount(uint dwFieldID, out uint pcItems, out uint pdwSelectedItem)
        {
            Common.Log.AddHeader1("GetComboBoxValueCount (Password Credential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}");

            // As only one password reset type may be configured, even if no combo actually shown, the count will return 1.
            pcItems = (uint)this._userSettings.ActivePasswordResets.Count;
            pdwSelectedItem = 0;

            return (int)HResults.S_OK;
        }

        /// <summary>
        /// Gets the combo box values to show at a particular index.
        /// </summary>
        /// <param name="dwFieldID">The field id of the cmbbox itself</param>
        /// <param name="dwItem">Input, the index of the item to return in the combo box</param>
        /// <param name="ppszItem">The string to return.</param>
        /// <returns>HResult</returns>
        public override int GetComboBoxValueAt(uint dwFieldID, uint dwItem, out string ppszItem)
        {
            Common.Log.AddHeader1("GetComboBoxValueAt (Password Credential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}; dwItem: {dwItem}");

            // dwItem indexes the active list, and the value found there is a key into
            // PasswordResets. Item 1 with active list [A, B] shows PasswordResets[B]. An index out
            // of range throws, because this method has no catch.
            ppszItem = this._userSettings.PasswordResets[this._userSettings.ActivePasswordResets[(int)dwItem]];

            return (int)HResults.S_OK;
        }

        /// <summary>
        /// Called when a user clicks on a command link.
        /// </summary>
        /// <param name="dwFieldID">The ID of the clicked connect.</param>
        /// <returns>
        /// An HResult code.
        /// </returns>
        public override int CommandLinkClicked(uint dwFieldID)
        {
            Common.Log.AddHeader1("CommandLinkClicked (PushCredential)");
            Common.Log.AddText($"Command Link clicked for dwFieldID: {dwFieldID}");

            int ret;

            if (this.View.GetFieldIndex("cmdStartForgotPassword") == dwFieldID)
            {
                try
                {
                    // The forgot-password group is shown with focus on the send-to combo. The step
                    // is changed only after that succeeds, so a failure leaves the step as it was.
                    this.ShowDisplayGroup(new List<string> { "forgotPassword" }, (uint)this.View.GetFieldIndex("cmbSendTo"));
                    this._providerStep = ProviderStep.PasswordReset;
                    ret = (int)HResults.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception processing Start Forgot Password command link. {ex}");
                    ret = (int)HResults.E_FAIL;
                }
            }
            else if (this.View.GetFieldIndex("cmdStartResetPassword") == dwFieldID)
            {
                try
                {
                    Common.Log.AddText("Creating OidcPasswordReset.");

                    var fenrirexProvider = (FenrirexProvider)((PushLogonView)this.View).Provider;
                    Common.Log.AddText("Calling NamedPipe.GetServerAuthority");
                    string authority = fenrirexProvider.NamedPipe.GetServerAuthority();
                    Common.Log.AddText("Returned authority value: " + authority);


                    // The browser logon (WPF) is reached from a function of its own, so that
                    // the other links work where WPF cannot be loaded.
                    LoginResult Authenticate()
                    {
                    // Store the instance as we need this for an interactive registration process.
                    if (_browserLogon == null)
                    {
                        bool ignoreCertificateErrors = this._userSettings.OidcIgnoreCertificateErrors;
                        Common.Log.AddText($"Creating BrowserLogon with ignoreCertificateErrors: {ignoreCertificateErrors}");
                        _browserLogon = new BrowserLogon(ignoreCertificateErrors);
                        // Load and Authenticate are blocked on synchronously because
                        // CommandLinkClicked has to return an HRESULT to LogonUI.
                        _browserLogon.Load().GetAwaiter().GetResult();
                    }

                    Common.Log.AddText("Calling Authenticate with ClientId: " + this._userSettings.WindowsLogonOidcClientId + ", Authority: " + authority);

                    var windowHandle = this.GetWindowHandle();

                    // The reset client id and this tile's full user name are passed. For an
                    // other-user tile _fullUserName can be null.
                    return _browserLogon.Authenticate(
                                    windowHandle,
                                    this._userSettings.PasswordResetOidcClientId,
                                    this._fullUserName,
                                    authority,
                                    Resource.DialogPasswordReset).GetAwaiter().GetResult();
                    }
                    LoginResult loginResult = Authenticate();


                    Common.Log.AddText($"Authenticate returned non-null LoginValue: {loginResult != null}");

                    // On return, update the claims string and refresh token before setting the mode and advising credentials have changed.
                    if (loginResult != null)
                    {
                        if (loginResult.IsError)
                        {
                            Common.Log.AddText("Return value has error. Exiting.");
                        }
                        else
                        {
                             // If no "custom.otc" claim is present, an empty reset code is still
                             // handed to the provider.
                             string otc="";
                             foreach (Claim claim in loginResult.User.Claims)
                             {
                                 if (claim.Type == "custom.otc")
                                 {
                                     otc = claim.Value;
                                     break;
                                 }
                             }
                             // The default credential is set before the mode changes, so after
                             // AdviseCredentialsChanged the re-enumeration selects this same user
                             // in ResetOidcLogon mode.
                             this.View.SetDefaultCredential(this._sid);
                             fenrirexProvider.OldPassword = "";
                             fenrirexProvider.PasswordResetCode=otc;
                             fenrirexProvider.Mode = ProviderMode.ResetOidcLogon;
                             fenrirexProvider.AdviseCredentialsChanged();
                        }
                    }

                    ret = (int)HResults.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception processing Start Reset Password command link. {ex}");
                    ret = (int)HResults.E_FAIL;
                }
            }
            else if (this.View.GetFieldIndex("cmdCancelForgotPassword") == dwFieldID)
            {
                try
                {
                    // Cancel puts back the groups the credential was built with and clears any
                    // connect error, so a stale message is not returned by the next
                    // GetSerialization.
                    this.ShowDisplayGroup(this.DisplayGroups, (uint)this.View.GetFieldIndex("txtPassword"));
                    this._providerStep = ProviderStep.Password;
                    this._errorMessage = null;
                    ret = (int)HResults.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception processing Cancel command link. {ex}");
                    ret = (int)HResults.E_FAIL;
                }
            }
            else
            {
                return base.CommandLinkClicked(dwFieldID);
            }

            return ret;
        }

        /// <summary>
        /// Gets a value indicating whether the credential provider wants Logon to automatically call GetSerialization.
        /// </summary>
        /// <param name="pbAutoLogon">Value indicating if Logon should automatically call GetSerialization.</param>
        /// <returns>An HResult code.</returns>
        public override int SetSelected(out int pbAutoLogon)
        {
            Common.Log.AddHeader1("SetSelected (PushCredential)");

            // Returning 1 makes LogonUI call GetSerialization straight away when the tile is
            // selected. That call falls through to "not finished" unless a step, fields or a
            // cancel allow serialization.
            pbAutoLogon = this._autoLogin ? 1 : 0;

            Common.Log.AddText("Setting selected values for sid: " + (this._sid == null ? "null" : this._sid));
            Common.Log.AddText($"Autologin is {this._autoLogin}. Returning pbAutoLogon: {pbAutoLogon}");

            return (int)HResults.S_OK;
        }

        /// <summary>
        /// Performs logon processing for the credential.
        /// </summary>
        /// <param name="ntsStatus">A value that receives the NTSTATUS facility code, which is the high word of the result code. A non-zero value indicates that the facility caused the error. The facility is installation and version specific.</param>
        /// <param name="ntsSubstatus">A value that receives the NTSTATUS exception code, which is the low word of the result code. The value indicates the specific error that occurred. The error value is specific to the value that is returned in the ntsStatus parameter. For example, the STATUS_ACCESS_VIOLATION code has different meanings, depending on the reported exception.</param>
        /// <param name="ppszOptionalStatusText">A pointer to the LogonUI provided LSA_UNICODE_STRING structure, which allows the credential provider to receive any text it needs to display in the status area.</param>
        /// <param name="pcpsiOptionalStatusIcon">Receives a value indicating the location of the status icon that is displayed in the logon UI, if any.</param>
        /// <returns>An HResult code.</returns>
        public override int ReportResult(int ntsStatus, int ntsSubstatus, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("ReportResult (PushCredential)");

            // The base result is reported first. The branches below only add side effects and
            // never change the output values.
            base.ReportResult(ntsStatus, ntsSubstatus, out ppszOptionalStatusText, out pcpsiOptionalStatusIcon);

            if (ntsStatus == STATUS_LOGON_FAILURE)
            {
                Common.Log.AddText("Got logon failure.");

                // A passwordless attempt that fails at logon gets one fallback to a typed
                // password. _overridePasswordless stops this from repeating, and on success it
                // makes the password get stored in the vault.
                if (this._userSettings.EnableADPasswordless && !this._overridePasswordless)
                {
                    Common.Log.AddText("Overriding passwordless.");

                    this._overridePasswordless = true;

                    // Hides the special AD less fields, shows password.
                    ICredentialProviderCredentialEvents2 credentialEvents = this.GetCredentialEvents();
                    // Begin and End bracket the state changes so LogonUI applies them together.
                    // EndFieldUpdates has to be reached or later updates may be held back.
                    credentialEvents.BeginFieldUpdates();

                    this.SetFocusField("txtPassword");

                    var fieldIndex = (uint)this.View.GetFieldIndex("txtPassword");

                    credentialEvents.SetFieldState(this, fieldIndex, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE);

                    credentialEvents.SetFieldInteractiveState(this, fieldIndex, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED);

                    fieldIndex = (uint)this.View.GetFieldIndex("txtOneTimeCode");

                    credentialEvents.SetFieldInteractiveState(this, fieldIndex, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE);

                    fieldIndex = (uint)this.View.GetFieldIndex("txtUsername");

                    credentialEvents.SetFieldInteractiveState(this, fieldIndex, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE);

                    credentialEvents.EndFieldUpdates();
                }
            }

            // This is for smart card passwords which must be changed.
            else if (ntsStatus == STATUS_PASSWORD_MUST_CHANGE)
            {
                Common.Log.AddText("Underlying password must change. Advise the provider to reload in password change mode.");

                PushLogonView logonView = (PushLogonView)this.View;
                var fenrirexProvider = (FenrirexProvider)logonView.Provider;

                // The same reload pattern is used: set the default credential, the mode and the
                // old password, then advise, so the provider reopens for this sid in
                // change-password mode.
                logonView.SetDefaultCredential(this._sid);

                // Send over the new password after validating and confirming.
                fenrirexProvider.OldPassword = this._password;
                // A tile with no sid cannot change a known account's password, so it falls back to
                // the new-password mode.
                fenrirexProvider.Mode = string.IsNullOrEmpty(this._sid) ? ProviderMode.NewPassword : ProviderMode.ChangePassword;

                fenrirexProvider.AdviseCredentialsChanged();
            }

            // Cleanup the logon process by sending the password off to encrypt.
            else if (ntsStatus == 0)
            {
                Common.Log.AddText("Got logon success.");

                Common.Log.AddText($"_userSettings.ShowADInput= {_userSettings.ShowADInput},  _overridePasswordless={_overridePasswordless}");

                var username = this.GetUsername();
                Common.Log.AddText("username= " + username + " ");

                // The password is stored only when it came from AD input or the passwordless
                // override, and failures are only logged so a successful logon is never reported
                // as failed.
                if (!string.IsNullOrEmpty(username))
                {
                    if (this._userSettings.ShowADInput || this._overridePasswordless)
                    {
                        Common.Log.AddText("Saving password in vault.");

                        try
                        {
                            var fenrirexProvider = (FenrirexProvider)((PushLogonView)this.View).Provider;
                            int ret = fenrirexProvider.NamedPipe.SaveVaultAdPassword(username, this._password);
                            Common.Log.AddText($"Got result from SaveVaultAdPassword set to: {ret}");
                        }
                        catch (Exception e)
                        {
                            Common.Log.AddText($"Exception saving password to vault: {e}");
                        }

                    }
                }
            }

            return (int)HResults.S_OK;
        }

		/// <summary>
        /// Gets the serialization.
        /// </summary>
        /// <param name="pcpgsr">GetSerializationResponse.</param>
        /// <param name="pcpcs">The credential provider credential, as well as information and authentication flags.</param>
        /// <param name="ppszOptionalStatusText">The status message to display.</param>
        /// <param name="pcpsiOptionalStatusIcon">The optional credential status icon.</param>
        /// <returns>An HResult code.</returns>
        public override int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("GetSerialization (PushCredential)");

            // This is the main view object.
            PushLogonView logonView = (PushLogonView)this.View;

            Common.Log.AddText($"hasFields: {this.HasFields()}, providerStep: {this._providerStep}");

            // The Password step serializes nothing unless the tile has fields or a cancel is
            // pending. A bare auto-logon call therefore drops to the not-finished return at the
            // end.
            if (this._providerStep != ProviderStep.Password || this.HasFields() || this._hasCancelled)
            {
                try
                {
                    // Handle any errors from connect.
                    if (!string.IsNullOrEmpty(this._errorMessage))
                    {
                        Common.Log.AddText("Found error message: " + this._errorMessage);

                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;

                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION
                        {
                            ulAuthenticationPackage = 1234u
                        };

                        ppszOptionalStatusText = this._errorMessage;

                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_ERROR;

                        return (int)HResults.S_OK;
                    }

                    if (this._hasCancelled)
                    {
                        Common.Log.AddText("Push has been cancelled. Preparing to restart ");

                        // For returning the cancel.
                        this._hasCancelled = false;

                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_FINISHED;

                        ppszOptionalStatusText = "";

                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION
                        {
                            ulAuthenticationPackage = 1234u
                        };

                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                        this.View.SetDefaultCredential(this._sid);

                        // Restart the provider in push cancelled mode.
                        var fenrirexProvider = (FenrirexProvider)logonView.Provider;
                        // Setting PushCancelled makes the new PushCredential start at the OTC step
                        // (see constructor), so the user enters a code rather than getting another
                        // push.
                        fenrirexProvider.Mode = ProviderMode.PushCancelled;
                        fenrirexProvider.AdviseCredentialsChanged();
                    }

                    else if (this._providerStep == ProviderStep.PasswordReset)
                    {
                        Common.Log.AddText("Preparing PasswordResetLogon credential finished.");

                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_FINISHED;

                        ppszOptionalStatusText = "";

                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION
                        {
                            ulAuthenticationPackage = 1234u
                        };

                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                        this.View.SetDefaultCredential(this._sid);

                        // Restart the provider in reset code logon mode.
                        var fenrirexProvider = (FenrirexProvider)logonView.Provider;
                        fenrirexProvider.OldPassword = "";
                        // After a code has been sent, the provider is reloaded in reset-code mode.
                        // OldPassword is blanked so no earlier password is carried over.
                        fenrirexProvider.Mode = ProviderMode.ResetCodeLogon;
                        fenrirexProvider.AdviseCredentialsChanged();
                    }

                    // Pass the serialization restart.
                    else if (this._providerStep == ProviderStep.Serialize)
                    {
                        Common.Log.AddText("Try serialise the credential now");

                        // We have the username.
                        // We need to get the password.
                        var fieldValues = this.GetFieldValues();

                        // Get the password value, entered by the user.
                        var passwordIndex = this.View.GetFieldIndex("txtPassword");
                        var passwordValue = "";

                        // A typed password takes priority. Only if the field is absent is the
                        // password returned by the service (push or passwordless validation) used.
                        // If neither applies, an empty password is serialized.
                        if (fieldValues.ContainsKey(passwordIndex))
                        {
                            passwordValue = fieldValues[passwordIndex];
                            this._password = passwordValue;

                            Common.Log.AddText($"Using password from user entry.");
                        }

                        // If the user didn't enter a password, get from Fenrirex.
                        else if (this._userSettings.ValidSSOADPasswordExists)
                        {
                            passwordValue = this._password;
                            Common.Log.AddText($"Using password from vault..");
                        }

                        Common.Log.AddText("Got password " + Logfile.FormatPassword(passwordValue, "Windows Desktop Agent") + " to serialize...");

                        Common.Log.AddText("Preparing to serialise credential...");

                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_RETURN_CREDENTIAL_FINISHED;

                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();

                        var username = this.GetUsername();

                        // Get the current usage scenario.
                        var currentUsage = logonView.Provider.GetCurrentUsage();

                        Common.Log.AddText($"Using username: {username}, password {Logfile.FormatPassword(passwordValue, "Windows Desktop Agent")}, usage: {currentUsage}");

                        var domain = string.Empty;
                        var user = string.Empty;

                        // The UPN is checked first, so "a@b" splits into user "a" and domain "b".
                        // Only the first two parts of either split are used, so "x\y\z" gives
                        // domain "x" and user "y". A bare name gets the computer's NetBIOS name as
                        // its domain.
                        if (username.Contains("@"))
                        {
                            Common.Log.AddText("UPN format detected.");

                            var parts = username.Split('@');
                            domain = parts[1];
                            user = parts[0];
                        }
                        else if (username.Contains(@"\"))
                        {
                            Common.Log.AddText(@"Domain\Username format detected.");

                            var parts = username.Split('\\');
                            domain = parts[0];
                            user = parts[1];
                        }
                        else
                        {
                            user = username;
                            domain = ActiveDirectoryTools.GetComputerNetBiosName();
                        }

                        // Detect the logon type.
                        if (currentUsage != _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI)
                        {
                            Common.Log.AddText($"Calling KerbInteractiveUnlockLogonInit with domain: {domain}, user: {user}, password {Logfile.FormatPassword(passwordValue, "Windows Desktop Agent")}, usage: {currentUsage}");

                            // Interactive Unlock Logon
                            var result = SerializationHelper.KerbInteractiveUnlockLogonInit(domain, user, passwordValue, currentUsage, out var kiul);

                            // Interactive logon / unlock logon:
                            Common.Log.AddText($"Got KerbInteractiveUnlockLogonInit shadow result {result}.");
                            Common.Log.AddText($"Got shadow kiul values with length ({Marshal.SizeOf(kiul)}). {kiul}");

                            var inCredSize = 0u;
                            result = SerializationHelper.KerbInteractiveUnlockLogonPack(kiul, out var bytes, ref inCredSize);

                            Common.Log.AddText($"Got KerbInteractiveUnlockLogonPack shadow result {result}.");
                            Common.Log.AddText($"Got shadow buffer: -----, inCredSize: {inCredSize}");

                            // The buffer is allocated with AllocCoTaskMem and handed to LogonUI
                            // through pcpcs. This method does not free it, and the result codes
                            // above are only logged.
                            IntPtr rgbSerialization = Marshal.AllocCoTaskMem((int)inCredSize);
                            Marshal.Copy(bytes, 0, rgbSerialization, (int)inCredSize);

                            result = SerializationHelper.RetrieveNegotiateAuthPackage(out var authPackage);
                            Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {result}.");
                            Common.Log.AddText($"Got Authentication Package. {authPackage}");

                            ppszOptionalStatusText = string.Empty;
                            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                            // This is the class id the serialization reports as its provider. It
                            // must match the registered provider for LogonUI to accept the
                            // credential.
                            pcpcs.clsidCredentialProvider = Guid.Parse(Constants.CredentialProviderComGuid);
                            pcpcs.rgbSerialization = rgbSerialization;
                            pcpcs.cbSerialization = inCredSize;
                            pcpcs.ulAuthenticationPackage = authPackage;
                            Common.Log.AddText("Returning OK");
                            return (int)HResults.S_OK;
                        }
                        else
                        {
                            var credPackAuthenticationBufferFlags = 2;
                            var credentialFlags = logonView.Provider.GetFlags();

                            var flags = 0;
                            // Flag value 2 is passed only when CredUI asks for a 32-bit WOW
                            // packing. Otherwise the flags are 0.
                            if (credentialFlags.HasFlag(CredentialFlag.CREDUIWIN_PACK_32_WOW))
                            {
                                flags = credPackAuthenticationBufferFlags;
                            }

                            Common.Log.AddText($"Calling CredPackAuthenticationBuffer with flags: {flags}, domainuser: {username}, password {Logfile.FormatPassword(passwordValue, "Windows Desktop Agent")}");

                            var credUIinCredSize = 0u;
                            var result = SerializationHelper.CredPackAuthenticationBuffer(flags, username, passwordValue, out var bytes, ref credUIinCredSize);

                            Common.Log.AddText($"Got CredPackAuthenticationBuffer result {result}.");
                            Common.Log.AddText($"Got buffer: -----, inCredSize3: {credUIinCredSize}");

                            IntPtr rgbSerialization = Marshal.AllocCoTaskMem((int)credUIinCredSize);
                            Marshal.Copy(bytes, 0, rgbSerialization, (int)credUIinCredSize);

                            result = SerializationHelper.RetrieveNegotiateAuthPackage(out var authPackage);
                            Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {result}.");
                            Common.Log.AddText($"Got Authentication Package. {authPackage}");

                            ppszOptionalStatusText = string.Empty;
                            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                            pcpcs.clsidCredentialProvider = Guid.Parse(Constants.CredentialProviderComGuid);
                            pcpcs.rgbSerialization = rgbSerialization;
                            pcpcs.cbSerialization = credUIinCredSize;
                            pcpcs.ulAuthenticationPackage = authPackage;
                            Common.Log.AddText("Returning OK");
                            return (int)HResults.S_OK;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any exception falls through to the not-finished return below, so LogonUI
                    // keeps the tile rather than getting an error HRESULT.
                    Common.Log.AddText($"Exception message serialising credential: {ex}");
                }
            }

            // Always return found and no error from serialization.
            // Failure to do so may cause the provider to not show up.
            Common.Log.AddText("Returing CPGSR_NO_CREDENTIAL_NOT_FINISHED + HRESULT.S_OK");

            pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
            pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();
            ppszOptionalStatusText = string.Empty;
            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;

            return (int)HResults.S_OK;
        }

        /// <summary>
        /// Save user input and set up the credential.
        /// </summary>
        /// <param name="pqcws">Credential Provider Query Continue with status interface.</param>
        /// <returns>An HResult code.</returns>
        public int Connect(IQueryContinueWithStatus pqcws)
        {
            Common.Log.AddHeader1("Connect");

            try
            {
                PushLogonView logonView = (PushLogonView)this.View;

                // Get field values from the user
                var fieldValues = this.GetFieldValues();

                Common.Log.AddText($"Provider step is {this._providerStep}.");

                if (!this._userSettings.DisplayFenrirexControls)
                {
                    Common.Log.AddText("DisplayFenrirexControls is false. Dont process further, set step to serialize and return valid.");
                    // Without these controls there is no push or OTC to run, so the tile goes
                    // straight to serializing the typed fields.
                    this._providerStep = ProviderStep.Serialize;

                    return (int)HResults.S_OK;
                }

                fieldValues.TryGetValue(logonView.GetFieldIndex("txtUsername"), out string username);

                // Start forgot password attempt.
                if (this._providerStep == ProviderStep.PasswordReset)
                {
                    Common.Log.AddText("In password forgotten mode.");

                    // Get the selected option - if any.
                    fieldValues.TryGetValue(logonView.GetFieldIndex("cmbSendTo"), out var passwordResetOptionValue);

                    // The first active reset type is the default when the combo value is missing
                    // or not an integer. An empty active list throws here and turns into the
                    // unexpected-error message.
                    var passwordResetType = this._userSettings.ActivePasswordResets[0];
                    if (int.TryParse(passwordResetOptionValue, out var value))
                    {
                        passwordResetType = this._userSettings.ActivePasswordResets[value];
                    }

                    Common.Log.AddText($"Got password reset type: {passwordResetType}");

                    this.ConnectResetPasswordAsync(
                        pqcws,
                        username,
                        passwordResetType).GetAwaiter().GetResult();

                    return (int)HResults.S_OK;
                }

                if (this._providerStep == ProviderStep.Otc)
                {
                    Common.Log.AddText("In one time code mode.");

                    fieldValues.TryGetValue(logonView.GetFieldIndex("txtPassword"), out string password);
                    fieldValues.TryGetValue(logonView.GetFieldIndex("txtOneTimeCode"), out string otc);

                    // A missing field gives null, but an empty code is still sent for validation.
                    if (otc == null)
                    {
                        Common.Log.AddText("OTC value not found.");

                        this._errorMessage = Resource.OtcNotFound;
                        return (int)HResults.S_OK;
                    }

                    // Validate in AD and move to serialize, or return error. 
                    this.ConnectOtcAsync(otc, pqcws).GetAwaiter().GetResult();

                    return (int)HResults.S_OK;
                }

                // Push starts only for accounts known to work offline while online. Otherwise the
                // step stays Password and GetSerialization reports not finished.
                if (this._userSettings.HasOfflineAccount && !this._userSettings.IsOffline)
                {
                    fieldValues.TryGetValue(logonView.GetFieldIndex("txtPassword"), out string password);

                    this.ConnectStartPushAsync(pqcws, username, password).GetAwaiter().GetResult();
                }
            }
            catch (Exception ex)
            {
                // Connect always returns S_OK. Failures reach the UI only through _errorMessage,
                // which GetSerialization shows, because Connect has no window to show them in.
                Common.Log.AddText($"Exception during send one time code connect: {ex}");
                this._errorMessage = Resource.UnexpectedError;
            }

            return (int)HResults.S_OK;
        }

        /// <summary>
        /// OTC typically shows just after push has been sent and accepted. Start the credential arbitration and serialize if successful.
        /// </summary>
        /// <param name="otc">String from user entry, OTC typically.</param>
        /// <param name="pqcws">To update the UI with arbitrate progress. (Handled in Connect).</param>
        /// <returns>An integer.</returns>
        public async Task<int> ConnectOtcAsync(string otc, IQueryContinueWithStatus pqcws)
        {
            Common.Log.AddHeader1("ConnectOtcAsync");

            var tasks = new List<Task>();
            var tokenSource = new CancellationTokenSource();

            // Stop LogonUI deadlock.
            var step = 1;

            // Start the long running progress of connecting.
            var validateLogonTask = this.ValidateLogonAsync(otc, tokenSource);
            tasks.Add(validateLogonTask);

            // Fifteen delays at 1 to 15 seconds wake the loop once a second, so QueryContinue is
            // polled and a user cancel is noticed while validation is still running. After the
            // last delay only the validation task is left to wait on.
            for (var i = 1; i <= 15; i++)
            {
                tasks.Add(Task.Delay(1000 * i, tokenSource.Token));
            }

            // The message starts as invalid-code so that a cancel or an unrecognised failure
            // leaves an error. Only success clears it.
            this._errorMessage = Resource.InvalidOtc;

            while (tasks.Count > 0)
            {
                pqcws.SetStatusMessage(Resource.ConnectStatus);

                var task = await Task.WhenAny(tasks.ToArray());

                // Status is checked before the result, so a cancel wins even when validation
                // finished in the same wake-up.
                var status = pqcws.QueryContinue();
                Common.Log.AddText($"Got status: {status}");

                // Cancel just stops the control and allows user to select credentials again.
                if (status != (int)HResults.S_OK)
                {
                    Common.Log.AddText("Cancelling from status ....");
                    break;
                }

                // Work can either complete or error.
                if (task == validateLogonTask)
                {
                    Common.Log.AddText("Got work task");

                    // Success
                    if (validateLogonTask.Result.Item1)
                    {
                        this._errorMessage = null;
                        Common.Log.AddText("Setting provider step to serialize");
                        this._providerStep = ProviderStep.Serialize;

                        break;
                    }

                    // Typically return message types, not expected usually as the OTC entry is required.
                    LogonReturnCodes logonReturnCode = validateLogonTask.Result.Item2;
                    if (logonReturnCode == LogonReturnCodes.AccountInvalid)
                    {
                        this._errorMessage = Resource.AccountInvalid;
                        break;
                    }

                    if (logonReturnCode == LogonReturnCodes.AccountBlocked)
                    {
                        this._errorMessage = Resource.AccountBlocked;
                        break;
                    }

                    if (logonReturnCode == LogonReturnCodes.AccountExpired)
                    {
                        this._errorMessage = Resource.AccountExpired;
                        break;
                    }

                    if (logonReturnCode == LogonReturnCodes.ServiceNotAvailable)
                    {
                        this._errorMessage = Resource.ServiceNotAvailable;
                        break;
                    }

                    break;
                }

                // Remove any remaining delays - these are now irrelevant.
                tasks.Remove(task);
                step++;
            }

            // Stop any remaining process, and return HResult.
            tokenSource.Cancel();

            // Let the engine handle the return value from work.
            return (int)HResults.S_OK;
        }

        /// <summary>
        /// Called when a password reset is required.
        /// </summary>
        /// <param name="pqcws">Query for status.</param>
        /// <param name="username">The username address.</param>
        /// <param name="resetType">The reset type.</param>
        /// <returns>An integer.</returns>
        private async Task<int> ConnectResetPasswordAsync(IQueryContinueWithStatus pqcws, string username, PasswordResetTypes resetType)
        {
            Common.Log.AddHeader1("ConnectResetPasswordAsync");
            Common.Log.AddText($"Got username: {username}, resetType: {resetType}");


            var tasks = new List<Task>();
            var tokenSource = new CancellationTokenSource();

            // Stop LogonUI deadlock.
            var step = 1;

            if (string.IsNullOrEmpty(username))
            {
                Common.Log.AddText("Detected that username was not entered. Setting username to "+this._fullUserName+" from SID.");
                username = this._fullUserName;
            }

            // Start the long running progress of connecting.
            var workTask = Task.Run(() => this.RequestPasswordResetCode(username, resetType), tokenSource.Token);
            tasks.Add(workTask);

            // Four delays at 0.5 to 2 seconds poll for a cancel. After that the loop waits only on
            // the send.
            for (var i = 1; i < 5; i++)
            {
                tasks.Add(Task.Delay(500 * i, tokenSource.Token));
            }

            this._errorMessage = null;

            while (tasks.Count > 0)
            {
                pqcws.SetStatusMessage(Resource.SendingResetCode + " ...");

                var task = await Task.WhenAny(tasks.ToArray());
                var status = pqcws.QueryContinue();
                Common.Log.AddText($"Got status: {status}");

                // Cancel just stops the control and allows user to select credentials again.
                if (status != (int)HResults.S_OK)
                {
                    Common.Log.AddText("Cancelling from reset password ....");
                    // A cancel returns to the password step, so the next GetSerialization does not
                    // reload into reset-code mode.
                    this._providerStep = ProviderStep.Password;
                    break;
                }

                // Work can either complete or error.
                if (task == workTask)
                {
                    Common.Log.AddText($"Completed send code. Got result: {workTask.Result}");

                    // An error already set by RequestPasswordResetCode is kept. A plain false
                    // result becomes the not-sent message.
                    if (this._errorMessage != null || workTask.Result)
                    {
                        break;
                    }

                    this._errorMessage = Resource.ResetCodeNotSent;
                    break;
                }

                // Remove any remaining delays - these are now irrelevant.
                tasks.Remove(task);
                step++;
            }

            // Stop any remaining process, and return HResult.
            tokenSource.Cancel();

            // Let the engine handle the return value from work.
            return (int)HResults.S_OK;
        }

        /// <summary>
        /// Prepare and start a request push authentication logic.
        /// </summary>
        /// <param name="pqcws">Query for status.</param>
        /// <param name="username">The username account.</param>
        /// <param name="password">The password.</param>
        /// <returns>An integer.</returns>
        private async Task<int> ConnectStartPushAsync(IQueryContinueWithStatus pqcws, string username, string password)
        {
            Common.Log.AddHeader1("ConnectStartPushAsync");

            Common.Log.AddText("Got username: " + username + ", password: " + Logfile.FormatPassword(password, "Windows Desktop Agent"));

            var tasks = new List<Task>();
            var tokenSource = new CancellationTokenSource();

            // Stop LogonUI deadlock.
            var step = 1;

            if (string.IsNullOrEmpty(username))
            {
                Common.Log.AddText("Detected that username was not entered. Setting username to "+this._fullUserName+" from SID.");
                username = this._fullUserName;
            }

            // Start the long running progress of connecting.
            var workTask = Task.Run(() => this.StartPushRequest(username, password), tokenSource.Token);
            tasks.Add(workTask);

            // This should be set via the service, but the time is also limited by the API connection.
            var timeout = ((FenrirexProvider)this.View.Provider).Policy.PushAuthenticationTimeout;

            Common.Log.AddText($"Starting long running tasks up to timeout of {timeout} seconds.");

            for (var i = 1; i < timeout; i++)
            {
                tasks.Add(Task.Delay(1000 * i, tokenSource.Token));
            }

            this._errorMessage = null;

            // Reset the cancel flag.
            this._hasCancelled = false;

            while (tasks.Count > 0)
            {
                pqcws.SetStatusMessage(Resource.SendingPush ?? "");

                var task = await Task.WhenAny(tasks.ToArray());

                var status = pqcws.QueryContinue();
                Common.Log.AddText($"Got status: {status}");

                // Cancel just stops the control and allows user to select credentials again.
                if (status != (int)HResults.S_OK)
                {
                    Common.Log.AddText("Cancelling from push ....");

                    this._hasCancelled = true;
                    break;
                }

                // Work can either complete or error.
                if (task == workTask)
                {
                    Common.Log.AddText($"Completed send code. Got result: {workTask.Result}");

                    // Failure due to return message
                    if (this._errorMessage != null)
                    {
                        break;
                    }

                    // Typical user cancel path, when clicking cancel in the native small dialog.
                    if (workTask.Result != PushLogonReturnCodes.Accepted)
                    {
                        this._hasCancelled = true;
                        break;
                    }

                    // Normal progression, serialize with the returned credentials.
                    this._providerStep = ProviderStep.Serialize;
                    break;
                }

                // Remove any remaining delays - these are now irrelevant.
                tasks.Remove(task);
                step++;
            }

            Common.Log.AddText("Cancelling any remaining tasks ...");

            // Stop any remaining process, and return HResult.
            tokenSource.Cancel();

            // Let the engine handle the return value from work.
            return (int)HResults.S_OK;
        }

        /// <summary>
        /// Connect Step 1 - Initiate push logon, validate.
        /// </summary>
        /// <param name="otc">A string value.</param>
        /// <param name="tokenSource">Cancellation token.</param>
        /// <returns>A boolean value.</returns>
        public async Task<(bool, LogonReturnCodes)> ValidateLogonAsync(string otc, CancellationTokenSource tokenSource)
        {
            Common.Log.AddHeader1("ValidateLogonAsync");

            // A reference to the main logon view.
            var logonView = (PushLogonView)this.View;

            // The main provider.
            var provider = ((FenrirexProvider)logonView.Provider);

            // The username to validate.
            var username = this.GetUsername();

            var returnCode = LogonReturnCodes.ServiceNotAvailable;

            // The task runner needs an await.
            await Task.Delay(1);

            Common.Log.AddText($"Checking ValidSSOADPasswordExists: {this._userSettings.ValidSSOADPasswordExists}");

            // Validate the logon session for passwordless enabled accounts.
            if (this._userSettings.ValidSSOADPasswordExists)
            {
                Common.Log.AddText("Calling NamedPipe.ValidateUserAdPasswordless with username: " + username + " and otc: " + Logfile.FormatPassword(otc, "Windows Desktop Agent"));

                // The reply is expected as "code,password". A reply without a comma throws at
                // results[1], and an unknown code throws in Enum.Parse. ConnectOtcAsync then sees
                // a faulted task.
                var results = provider.NamedPipe.ValidateUserAdPasswordless(username, otc).Split(',');

                returnCode = (LogonReturnCodes)Enum.Parse(typeof(LogonReturnCodes), results[0]);

                Common.Log.AddText($"Parsed return code: {returnCode}, password: {Logfile.FormatPassword(results[1], "Windows Desktop Agent")}");

                this._password = results[1];

                // A CredUI other-user logon accepted with an empty password records the time in a
                // process-wide static field. The lock guards writes from concurrent credentials.
                if ((returnCode == LogonReturnCodes.Accepted || returnCode == LogonReturnCodes.PasswordExpired) &&
                    provider.GetCurrentUsage() == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI &&
                    string.IsNullOrEmpty(this._password) &&
                    this.GetUserSid(out string _) == 1)
                {
                    Common.Log.AddText("Detected credUI other user. Setting last other user blank password datetime flag.");

                    lock (_lock)
                    {
                        FenrirexProvider.LastOtherUserBlankPasswordResult = DateTime.Now;
                    }
                }
            }
            else
            {
                Common.Log.AddText("Calling NamedPipe.ValidateUser with username: " + username + " and otc: " + Logfile.FormatPassword(otc, "Windows Desktop Agent"));
                var ret = (int)provider.NamedPipe.ValidateUser(username, otc);
                returnCode = (LogonReturnCodes)ret;

                Common.Log.AddText($"Got result: {ret} ");
            }

            // An expired password still counts as success so serialization proceeds. Windows then
            // reports that the password must change, which ReportResult handles.
            return (returnCode == LogonReturnCodes.Accepted || returnCode == LogonReturnCodes.PasswordExpired, returnCode);
        }

        /// <summary>
        /// Cancels and disconnects a credential from its events callback.
        /// </summary>
        /// <returns>An HResult code.</returns>
        public int Disconnect()
        {
            Common.Log.AddHeader1("Disconnect");

            return (int)HResults.S_OK;
        }

        /****** Private methods ***********/

        /// <summary>
        /// Initiate AD reset code.
        /// </summary>
        /// <param name="username">The username.</param>
        /// <param name="resetType">The reset type.</param>
        /// <returns>A boolean value.</returns>
        private bool RequestPasswordResetCode(string username, PasswordResetTypes resetType)
        {
            Common.Log.AddHeader1("RequestPasswordResetCode");
            Common.Log.AddText($"Got username: {username}, resetType: {resetType}");

            try
            {
                var fenrirexProvider = (FenrirexProvider)this.View.Provider;

                Common.Log.AddText($"Calling SendPasswordResetCode with username: {username}, resetType: {resetType}");

                bool result = fenrirexProvider.NamedPipe.SendPasswordResetCode(username, resetType);

                Common.Log.AddText($"Got result: {result}");

                return result;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception during SendPasswordResetCode: {ex}");
                this._errorMessage = Resource.UnexpectedError;
            }

            return false;
        }

        /// <summary>
        /// Initiate push request.
        /// </summary>
        /// <param name="username">The username for the logon session.</param>
        /// <param name="password">The password for the logon session.</param>
        /// <returns>A PushLogonReturnCode value, which gets sent to the arbitration engine.</returns>
        private PushLogonReturnCodes StartPushRequest(string username, string password)
        {
            Common.Log.AddHeader1("StartPushRequest");

            Common.Log.AddText("Got username: " + username + ", password: " + Logfile.FormatPassword(password, "Windows Desktop Agent"));

            try
            {
                var fenrirexProvider = (FenrirexProvider)this.View.Provider;

                Common.Log.AddText("Calling StartPushRequest with username: " + username + ", password: " + Logfile.FormatPassword(password, "Windows Desktop Agent") + "");

                var result = fenrirexProvider.NamedPipe.StartPushAuthentication(username, password);

                Common.Log.AddText("Got result from StartPushAuthentication: " + result?.Split(',')[0]);

                // A null reply throws here and turns into ErrorGeneric through the catch, with the
                // unexpected-error message set.
                var results = result.Split(',');
                if (results.Length > 1)
                {
                    var returnCode = (PushLogonReturnCodes)Enum.Parse(typeof(PushLogonReturnCodes), results[0]);

                    Common.Log.AddText($"Parsed return code: {returnCode}, password: {Logfile.FormatPassword(results[1], "Windows Desktop Agent")}");

                    // Connect will send this to the validate step and validate against AD.
                    this._password = results[1];

                    return returnCode;
                }

                Common.Log.AddText("Return code could not be parsed. Returning RequestInvalid.");

                return PushLogonReturnCodes.RequestInvalid;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception during StartPushRequest: {ex}");
                this._errorMessage = Resource.UnexpectedError;
            }

            return PushLogonReturnCodes.ErrorGeneric;
        }

        /// <summary>
        /// Properly split username and domain into parts, so that validation can occur correctly.
        /// </summary>
        /// <returns>A username string to pass to validate logon request.</returns>
        private string GetUsername()
        {
            Common.Log.AddHeader2("GetUsername");

            // A known user tile always uses its stored name. A typed entry is used only on
            // other-user tiles.
            if (this._sid != null && this._fullUserName != null)
            {
                Common.Log.AddText("Using full username: " + this._fullUserName + " and sid: " + this._sid);
                return this._fullUserName;
            }

            // Username format domain\user or just user.
            string username = this._usernameEntry ?? "";

            var hasDomainSlash = username.Split('\\');
            var hasUPN = username.Split('@');

            // Add supplied domain, these are cleaned up in validation.
            if (hasDomainSlash.Length < 2 && hasUPN.Length < 2 &&
                !string.IsNullOrEmpty(this._defaultDomain) &&
                !string.IsNullOrEmpty(this._usernameEntry))
            {
                username = this._defaultDomain + "\\" + this._usernameEntry;
            }

            Common.Log.AddText("Returning username: " + username);

            return username;
        }
    }
}
