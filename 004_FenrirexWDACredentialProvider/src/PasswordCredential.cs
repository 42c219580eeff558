/*
 * Implements a password tile for the Windows credential provider framework. It supplies label
 * text, including account and password expiry days read over the provider's named pipe, and
 * records the typed username. GetSerialization turns the typed password into a packed logon
 * buffer. Three side flows work by changing the shared provider's Mode and then calling
 * AdviseCredentialsChanged: a forgot-password display group whose Connect step asks the service to
 * send a reset code, an OIDC browser logon whose "custom.otc" claim becomes a reset code, and a
 * password-must-change reload started from ReportResult. The _isInForgotPassword and _errorMessage
 * fields carry state from CommandLinkClicked and Connect into GetSerialization. For connectable
 * credentials the framework calls Connect before GetSerialization, and that order matters here.
 */
using Fenrirex.Core;
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.CredentialProvider.Oidc;
using Fenrirex.WDA.CredentialProvider.Views;
using IdentityModel.OidcClient;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Threading;
using System.Threading.Tasks;
using static Fenrirex.WDA.CredentialProvider.Interop.PasswordChangeNotification;
namespace Fenrirex.WDA.CredentialProvider
{
    /// <summary>
    /// Adds field-specific behaviour on top of the shared credential base. Implementing the
    /// connectable interface makes the framework call Connect and Disconnect around serialization,
    /// and the forgot-password flow depends on those calls.
    /// </summary>
    public class PasswordCredential : CredentialProviderCredential, IConnectableCredentialProviderCredential
    {
        /// <summary>
        /// E_NOTIMPL as a signed int. The unchecked cast is required because 0x80004001 is larger
        /// than int.MaxValue. The field and command-link handlers return it after catching an
        /// exception.
        /// </summary>
        private const int ResultNotImplemented = unchecked((int)0x80004001);

        /// <summary>
        /// SID of the tile's user. When it is null, GetUsername falls back to the typed entry and
        /// ReportResult picks ChangePasswordLogon; an empty SID also selects ChangePasswordLogon.
        /// </summary>
        private string _sid;
        /// <summary>
        /// Error text set by Connect, ConnectAsync or RequestPasswordResetCode. While it is
        /// non-empty, GetSerialization reports it instead of serializing. ConnectAsync clears it
        /// before sending, and the cancel link clears it too.
        /// </summary>
        private string _errorMessage;
        private UserSettings _userSettings;
        /// <summary>
        /// Password from the last GetSerialization that reached the password branch. ReportResult
        /// hands it to the provider as OldPassword when the password must change.
        /// </summary>
        private string _password;
        /// <summary>
        /// Raw text of txtUsername, captured in SetStringValue. GetUsername uses it only when the
        /// tile lacks a SID or a full user name.
        /// </summary>
        private string _usernameEntry;
        private string _fullUserName;
        private string _defaultDomain;
        /// <summary>
        /// True while the forgot-password group is shown. Connect does nothing unless it is set,
        /// and it sends GetSerialization down the reset-code path instead of serializing a
        /// password.
        /// </summary>
        private bool _isInForgotPassword;

        /// <summary>
        /// Static, so all instances of this class in the process share one BrowserLogon. The first
        /// reset-link click creates and loads it, and later clicks reuse the loaded object.
        /// </summary>
        private static BrowserLogon _browserLogon;

        public PasswordCredential(CredentialView view, string sid, string fullUserName, List<string> displayGroups, string focusField, UserSettings userSettings, string defaultDomain)
            : base(view, sid, displayGroups, focusField)
        {
            _sid = sid;
            _fullUserName = fullUserName;
            _userSettings = userSettings;
            _defaultDomain = defaultDomain;
            _isInForgotPassword = false;
        }

        public override int Advise(ICredentialProviderCredentialEvents pcpce)
        {
            // Runs first so the base has received the events sink before the lines below ask for
            // it.
            base.Advise(pcpce);
            try
            {
                // Enable password reveal on the password field
                ICredentialProviderCredentialEvents2 eventsControl = GetCredentialEvents();
                int dfieldIdFocus = View.GetFieldIndex("txtPassword");
                eventsControl.SetFieldOptions(this, (uint)dfieldIdFocus, CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_ENABLE_PASSWORD_REVEAL);
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception in Advise (PasswordCredential). {ex}");
            }

            // Returns S_OK even when enabling password reveal failed, so a missing reveal option
            // does not stop the tile from working.
            return HRESULT.S_OK;
        }

        public override int GetStringValue(uint dwFieldID, out string ppsz)
        {
            Common.Log.AddHeader1("GetStringValue (PasswordCredential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}");

            // Only the user description and the two expiry labels are computed here; every other
            // field falls through to the base implementation at the end.
            if (View.GetFieldIndex("lblUserDescription") == dwFieldID)
            {
                try
                {
                    // A null full user name marks the generic tile, which shows the other-account
                    // caption.
                    ppsz = _fullUserName == null ? Resource.OtherAccount : _fullUserName;
                    return HRESULT.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception getting user description label. {ex}");
                    ppsz = string.Empty;
                    return ResultNotImplemented;
                }
            }
            else if (View.GetFieldIndex("lblAccountExpiry") == dwFieldID ||
              View.GetFieldIndex("lblPasswordExpiry") == dwFieldID)
            {
                try
                {
                    string username = GetUsername();

                    // With no username, for example on the generic tile before anything is typed,
                    // both expiry labels come back blank and the service is not queried.
                    if (string.IsNullOrEmpty(username))
                    {
                        Common.Log.AddText("Username is null. Returning empty string.");
                        ppsz = "";
                        return HRESULT.S_OK;
                    }

                    // If the cast fails or the pipe is missing, the exception lands in the catch
                    // below, which returns empty text with the not-implemented code.
                    FenrirexProvider provider = (FenrirexProvider)View.Provider;
                    if (provider.NamedPipe == null)
                    {
                        throw new ApplicationException("NamedPipe object is null. Service may not be available.");
                    }

                    if (View.GetFieldIndex("lblAccountExpiry") == dwFieldID)
                    {
                        int days = provider.NamedPipe.GetAccountExpiryDays(username);
                        Common.Log.AddText($"Named pipe GetAccountExpiryDays return value: {days}");

                        // Starts from the expired text and overrides it. Tracing the values: 12
                        // days puts "12" in place of {days}; 0 gives the "today" text; a negative
                        // value or any value of 999 or more keeps the expired text.
                        ppsz = Resource.AccountExpired;
                        if (days > 0 && days < 999)
                        {
                            ppsz = Resource.AccountExpireDays.Replace("{days}", days.ToString());
                        }
                        else if (days == 0)
                        {
                            ppsz = Resource.AccountExpireToday;
                        }

                        return HRESULT.S_OK;
                    }
                    else if (View.GetFieldIndex("lblPasswordExpiry") == dwFieldID)
                    {
                        Common.Log.AddText("Getting password expiry days from service.");
                        int days = provider.NamedPipe.GetPasswordExpiryDays(username);
                        Common.Log.AddText($"Named pipe GetPasswordExpiryDays return value: {days}");

                        ppsz = Resource.PasswordExpired;
                        // Same thresholds as the account label: 1 to 998 days fills in {days}, 0
                        // gives "today", and anything else keeps the expired text.
                        if (days > 0 && days < 999)
                        {
                            ppsz = Resource.PasswordExpireDays.Replace("{days}", days.ToString());
                        }
                        else if (days == 0)
                        {
                            ppsz = Resource.PasswordExpireToday;
                        }

                        return HRESULT.S_OK;
                    }
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception getting expiry text. {ex}");
                    ppsz = string.Empty;
                    return ResultNotImplemented;
                }
            }

            return base.GetStringValue(dwFieldID, out ppsz);
        }

        /// <summary>
        /// The username is recorded first, and the base call always follows, so the base stores the
        /// value even if recording fails.
        /// </summary>
        public override int SetStringValue(uint dwFieldID, string psz)
        {
            Common.Log.AddHeader1("SetStringValue (PasswordCredential)");

            try
            {
                // Capture username entered
                if (View.GetFieldIndex("txtUsername") == dwFieldID)
                {
                    _usernameEntry = psz;
                    Common.Log.AddText("Got username entered as: " + psz);
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception getting txtUsername. {ex}");
            }

            return base.SetStringValue(dwFieldID, psz);
        }

        public override int GetComboBoxValueCount(uint dwFieldID, out uint pcItems, out uint pdwSelectedItem)
        {
            Common.Log.AddHeader1("GetComboBoxValueCount (Password Credential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}");

            // The list length comes from ActivePasswordResets. The selection always starts at item
            // 0, which matches the default that Connect uses when no parseable selection is read.
            pcItems = (uint)_userSettings.ActivePasswordResets.Count;
            pdwSelectedItem = 0;
            return HRESULT.S_OK;
        }

        public override int GetComboBoxValueAt(uint dwFieldID, uint dwItem, out string ppszItem)
        {
            Common.Log.AddHeader1("GetComboBoxValueAt (Password Credential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}; dwItem: {dwItem}");

            // Two-step lookup: dwItem indexes the active list, and the reset type found there is
            // the key into PasswordResets for the text shown. For example, item 1 displays the
            // PasswordResets entry for ActivePasswordResets[1].
            ppszItem = _userSettings.PasswordResets[_userSettings.ActivePasswordResets[(int)dwItem]];

            return HRESULT.S_OK;
        }

        public override int CommandLinkClicked(uint dwFieldID)
        {
            Common.Log.AddHeader1("CommandLinkClicked (PasswordCredential)");
            Common.Log.AddText($"Command Link clicked for dwFieldID: {dwFieldID}");

            if (View.GetFieldIndex("cmdStartForgotPassword") == dwFieldID)
            {
                try
                {
                    // Shows only the forgotPassword group with focus on cmbSendTo. The flag is set
                    // only after this call returns, so if ShowDisplayGroup throws, the tile stays
                    // out of forgot-password mode.
                    ShowDisplayGroup(new List<string> { "forgotPassword" }, (uint)View.GetFieldIndex("cmbSendTo"), false);
                    _isInForgotPassword = true;
                    return HRESULT.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception processing Start Forgot Password command link. {ex}");
                    return ResultNotImplemented;
                }
            }
            else if (View.GetFieldIndex("cmdStartResetPassword") == dwFieldID)
            {
                try
                {
                    Common.Log.AddText("Creating OidcPasswordReset.");

                    // Try kickoff an OIDC password reset login to get a password reset OTC
                    FenrirexProvider provider = (FenrirexProvider)View.Provider;
                    Common.Log.AddText("Calling NamedPipe.GetServerAuthority");
                    // The authority is fetched before any browser work. If the pipe call throws,
                    // the catch returns the not-implemented code and no dialog is opened.
                    string authority = provider.NamedPipe.GetServerAuthority();
                    Common.Log.AddText("Returned authority value: " + authority);

                    // The browser logon (WPF) is reached from a function of its own, so that
                    // the other links work where WPF cannot be loaded.
                    LoginResult Authenticate()
                    {
                    // Creation and Load happen only on the first click. Load is waited on
                    // synchronously because this COM method cannot return before the logon is
                    // ready.
                    if (_browserLogon == null)
                    {
                        bool ignoreCertificateErrors = _userSettings.OidcIgnoreCertificateErrors;
                        Common.Log.AddText($"Creating BrowserLogon with ignoreCertificateErrors: {ignoreCertificateErrors}");
                        _browserLogon = new BrowserLogon(ignoreCertificateErrors);

                        _browserLogon.Load().GetAwaiter().GetResult();
                    }

                    Common.Log.AddText($"Calling Authenticate with ClientId: {_userSettings.WindowsLogonOidcClientId}, Authority: {authority}");
                    IntPtr hwnd = GetWindowHandle();

                    // Blocks until the browser dialog returns. It passes the reset client id, the
                    // tile's full user name, the authority and the dialog caption, and the window
                    // handle parents the dialog.
                    return _browserLogon.Authenticate(hwnd, _userSettings.PasswordResetOidcClientId, _fullUserName, authority, Resource.DialogPasswordReset).GetAwaiter().GetResult();
                    }
                    LoginResult loginResult = Authenticate();
                    Common.Log.AddText("Authenticate returned non-null LoginValue: " + (loginResult != null));

                    // A null result or an error result leaves the provider untouched, and the
                    // method still returns S_OK.
                    if (loginResult != null)
                    {
                        if (loginResult.IsError)
                        {
                            Common.Log.AddText("Return value has error. Exiting.");
                        }
                        else
                        {
                            // Retrieve OTC
                            string otc = "";
                            // The first claim of type "custom.otc" wins. If no such claim exists,
                            // otc stays empty and the reset logon is still started with an empty
                            // code.
                            foreach (var claim in loginResult.User.Claims)
                            {
                                if (claim.Type == "custom.otc")
                                {
                                    otc = claim.Value;
                                    break;
                                }
                            }

                            // Trigger a login with the OTC
                            View.SetDefaultCredential(_sid);
                            provider.OldPassword = "";
                            provider.PasswordResetCode = otc;
                            provider.Mode = ProviderMode.ResetOidcLogon;
                            provider.AdviseCredentialsChanged();
                        }
                    }

                    return HRESULT.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception processing Start Reset Password command link. {ex}");
                    return ResultNotImplemented;
                }
            }
            else if (View.GetFieldIndex("cmdCancelForgotPassword") == dwFieldID)
            {
                try
                {
                    // Restores the display groups given at construction, with focus on the
                    // password field. Clearing _errorMessage stops an earlier send failure from
                    // blocking the next GetSerialization.
                    ShowDisplayGroup(DisplayGroups, (uint)View.GetFieldIndex("txtPassword"), false);

                    _isInForgotPassword = false;
                    _errorMessage = null;

                    return HRESULT.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception processing Cancel command link. {ex}");
                    return ResultNotImplemented;
                }
            }

            return base.CommandLinkClicked(dwFieldID);
        }

        public override int SetDeselected()
        {
            Common.Log.AddHeader1("SetDeselected (PasswordCredential)");

            try
            {
                // When we deselect revert back to the original mode
                FenrirexProvider provider = (FenrirexProvider)View.Provider;
                // The mode is reset only when it differs from Default, so deselecting a tile that
                // is already in Default mode does not trigger another enumeration.
                if (provider.Mode != ProviderMode.Default)
                {
                    Common.Log.AddText($"Setting provider mode back to ProviderMode. Default from {provider.Mode}");
                    provider.Mode = ProviderMode.Default;

                    Common.Log.AddText("Advising that credentials have changed.");
                    provider.AdviseCredentialsChanged();
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"An exception occured during credential deselection. {ex}");
            }

            return HRESULT.S_OK;
        }
        public override int ReportResult(int ntsStatus, int ntsSubstatus, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("ReportResult (PasswordCredential)");
            // The base fills both out parameters first; this override only adds the must-change
            // handling and keeps whatever text and icon the base produced.
            base.ReportResult(ntsStatus, ntsSubstatus, out ppszOptionalStatusText, out pcpsiOptionalStatusIcon);

            if (ntsStatus == STATUS_PASSWORD_MUST_CHANGE)
            {
                Common.Log.AddText("Underlying password must change. Advise the provider to reload in password change mode.");
                PasswordLogonView passwordLogonView = (PasswordLogonView)View;
                FenrirexProvider provider = (FenrirexProvider)passwordLogonView.Provider;

                passwordLogonView.SetDefaultCredential(_sid);
                // _password holds the value from the last password serialization. It is null if no
                // serialization reached that branch.
                provider.OldPassword = _password;
                // A null or empty SID (the generic tile) selects ChangePasswordLogon; a known SID
                // selects ChangePassword.
                provider.Mode = string.IsNullOrEmpty(_sid) ? ProviderMode.ChangePasswordLogon : ProviderMode.ChangePassword;
                provider.AdviseCredentialsChanged();
            }
            return HRESULT.S_OK;
        }


        public override int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("GetSerialization (PasswordCredential)");

            PasswordLogonView passwordLogonView = (PasswordLogonView)View;
            Common.Log.AddText($"hasFields: {HasFields()}");
            // Serializes only in forgot-password mode or when HasFields reports true. Otherwise
            // control goes straight to the fallback at the end of the method.
            if (_isInForgotPassword || HasFields() == true)
            {
                try
                {
                    // An error may have been detected on send one time passcode
                    if (!string.IsNullOrEmpty(_errorMessage))
                    {
                        Common.Log.AddText("Found error message: " + _errorMessage);
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION
                        {
                            ulAuthenticationPackage = 1234u
                        };
                        ppszOptionalStatusText = _errorMessage;
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_ERROR;
                        return HRESULT.S_OK;
                    }
                    else if (_isInForgotPassword)
                    {
                        // Reached after Connect succeeded in forgot-password mode. The provider is
                        // switched to ResetCodeLogon with an empty OldPassword and told to
                        // enumerate again.
                        Common.Log.AddText("Preparing PasswordResetLogon credential finished.");
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_FINISHED;
                        ppszOptionalStatusText = "";
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION
                        {
                            ulAuthenticationPackage = 1234u
                        };
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                        View.SetDefaultCredential(_sid);
                        FenrirexProvider provider = (FenrirexProvider)passwordLogonView.Provider;
                        provider.OldPassword = "";
                        provider.Mode = ProviderMode.ResetCodeLogon;
                        provider.AdviseCredentialsChanged();
                    }
                    else
                    {
                        Common.Log.AddText("Try serialise the credential now");

                        Dictionary<int, string> fieldValues = GetFieldValues();

                        int dfieldIdPassword = View.GetFieldIndex("txtPassword");
                        string password = "";
                        // If the password field is missing from the map, the password stays an
                        // empty string. The value is also stored in _password for ReportResult.
                        if (fieldValues.ContainsKey(dfieldIdPassword))
                        {
                            password = fieldValues[dfieldIdPassword];
                            _password = password;
                        }
                        Common.Log.AddText("Got password " + Logfile.FormatPassword(password, "Windows Desktop Agent") + " to serialize...");

                        Common.Log.AddText("Preparing to serialise credential...");
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_RETURN_CREDENTIAL_FINISHED;
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();
                        string domainUser = GetUsername();
                        _CREDENTIAL_PROVIDER_USAGE_SCENARIO credUsage = passwordLogonView.Provider.GetCurrentUsage();

                        Common.Log.AddText($"Using username: {domainUser}, password {Logfile.FormatPassword(password, "Windows Desktop Agent")}, usage: {credUsage}");

                        string domain = "";
                        string user = "";
                        if (domainUser.Contains("@"))
                        {
                            Common.Log.AddText("UPN format detected.");
                            string[] splitDomainUser = domainUser.Split('@');
                            domain = splitDomainUser[1];
                            user = splitDomainUser[0];
                        }
                        else if (domainUser.Contains(@"\"))
                        {
                            Common.Log.AddText(@"Domain\Username format detected.");
                            string[] splitDomainUser = domainUser.Split('\\');
                            domain = splitDomainUser[0];
                            user = splitDomainUser[1];
                        }
                        else
                        {
                            // A bare name is paired with the computer's NetBIOS name, so it is
                            // treated as a local account.
                            user = domainUser;
                            domain = ActiveDirectoryTools.GetComputerNetBiosName();
                        }

                        uint credSource;
                        // In the CredUI scenario, the unsplit domainUser string is packed with
                        // CredPackAuthenticationBuffer. Every other scenario builds a
                        // KERB_INTERACTIVE_UNLOCK_LOGON from the split user and domain.
                        if (credUsage == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI)
                        {
                            const int credPackWowBuffer = 2;
                            CredentialFlag providerFlags = passwordLogonView.Provider.GetFlags();
                            int credFlags = 0;
                            // Flag value 2 is passed only when the caller's flags request 32-bit
                            // WOW packing; otherwise the flags stay 0.
                            if (providerFlags.HasFlag(CredentialFlag.CREDUIWIN_PACK_32_WOW))
                            {
                                credFlags = credPackWowBuffer;
                            }

                            Common.Log.AddText($"Calling CredPackAuthenticationBuffer with flags: {credFlags}, domainuser: {domainUser}, password {Logfile.FormatPassword(password, "Windows Desktop Agent")}");
                            uint credSize = 0;
                            credSource = SerializationHelper.CredPackAuthenticationBuffer(credFlags, domainUser, password, out byte[] retPtr, ref credSize);
                            Common.Log.AddText($"Got CredPackAuthenticationBuffer result {credSource}.");
                            Common.Log.AddText($"Got buffer: -----, inCredSize3: {credSize}");

                            // The packed buffer is copied into unmanaged memory allocated with
                            // AllocCoTaskMem because the serialization struct carries a raw pointer
                            // and byte count; credSize from the pack call sets both the allocation
                            // and the copy length.
                            IntPtr out3 = Marshal.AllocCoTaskMem((int)credSize);
                            Marshal.Copy(retPtr, 0, out3, (int)credSize);

                            // The negotiate package id fills ulAuthenticationPackage, so the
                            // framework knows which package consumes the buffer.
                            credSource = SerializationHelper.RetrieveNegotiateAuthPackage(out uint authPackage);
                            Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {credSource}.");
                            Common.Log.AddText("Got Authentication Package. " + authPackage);

                            ppszOptionalStatusText = string.Empty;
                            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                            // The provider's CLSID, parsed from the constant, identifies this
                            // provider as the owner of the serialization.
                            pcpcs.clsidCredentialProvider = Guid.Parse(Constants.CredentialProviderComGuid);
                            pcpcs.rgbSerialization = out3;
                            pcpcs.cbSerialization = credSize;
                            pcpcs.ulAuthenticationPackage = authPackage;

                            Common.Log.AddText("Returning OK");
                            return HRESULT.S_OK;
                        }
                        else
                        {
                            Common.Log.AddText($"Calling KerbInteractiveUnlockLogonInit with domain: {domain}, user: {user}, password {Logfile.FormatPassword(password, "Windows Desktop Agent")}, usage: {credUsage}");
                            // The split domain and user, the password and the usage scenario go
                            // into the unlock-logon structure, which is packed into bytes next.
                            credSource = SerializationHelper.KerbInteractiveUnlockLogonInit(domain, user, password, credUsage, out PInvoke._KERB_INTERACTIVE_UNLOCK_LOGON kiul);
                            Common.Log.AddText($"Got KerbInteractiveUnlockLogonInit shadow result {credSource}.");
                            Common.Log.AddText($"Got shadow kiul values with length ({Marshal.SizeOf(kiul)}). {kiul}");

                            // Pack KIUL into Authentication Buffer
                            uint inCredSize = 0;
                            credSource = SerializationHelper.KerbInteractiveUnlockLogonPack(kiul, out byte[] retPtr, ref inCredSize);
                            Common.Log.AddText($"Got KerbInteractiveUnlockLogonPack shadow result {credSource}.");
                            Common.Log.AddText($"Got shadow buffer: -----, inCredSize: {inCredSize}");

                            // As in the CredUI branch, the packed bytes are copied into CoTaskMem
                            // memory of exactly inCredSize bytes. The struct then carries that
                            // pointer and that count.
                            IntPtr out3 = Marshal.AllocCoTaskMem((int)inCredSize);
                            Marshal.Copy(retPtr, 0, out3, (int)inCredSize);

                            credSource = SerializationHelper.RetrieveNegotiateAuthPackage(out uint authPackage);
                            Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {credSource}.");
                            Common.Log.AddText("Got Authentication Package. " + authPackage);

                            ppszOptionalStatusText = string.Empty;
                            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                            pcpcs.clsidCredentialProvider = Guid.Parse(Constants.CredentialProviderComGuid);
                            pcpcs.rgbSerialization = out3;
                            pcpcs.cbSerialization = inCredSize;
                            pcpcs.ulAuthenticationPackage = authPackage;

                            Common.Log.AddText("Returning OK");
                            return HRESULT.S_OK;
                        }
                    }
                }
                catch(Exception ex)
                {
                    Common.Log.AddText($"Exception message serialising credential: {ex}");
                }
            }

            // Reached when neither flag holds, when an exception was caught, and after the
            // forgot-password branch, which has no return of its own. In those cases the caller
            // receives the values set here.
            Common.Log.AddText("Returing CPGSR_NO_CREDENTIAL_NOT_FINISHED + E_NOTIMPL");
            pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
            pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();
            ppszOptionalStatusText = string.Empty;
            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;
            return HRESULT.S_OK;
        }

        public int Connect(IQueryContinueWithStatus pqcws)
        {
            Common.Log.AddHeader1("Connect");

            try
            {
                // Connect matters only for the forgot-password flow. For a normal password tile it
                // returns at once.
                if (!_isInForgotPassword)
                {
                    // Labels only need connect for forgot password
                    Common.Log.AddText("Not in password forgotten mode. Returning HRESULT.S_OK");
                    return HRESULT.S_OK;
                }

                PasswordLogonView passwordLogonView = (PasswordLogonView)View;
                Dictionary<int, string> fieldValues = GetFieldValues();

                int fieldId = passwordLogonView.GetFieldIndex("txtUsername");
                // TryGetValue leaves username null when the field is absent. ConnectAsync later
                // replaces an empty name with the tile's full user name.
                fieldValues.TryGetValue(fieldId, out string username);

                fieldId = passwordLogonView.GetFieldIndex("cmbSendTo");
                fieldValues.TryGetValue(fieldId, out string selectedItem);

                // Default if no value selected by user
                PasswordResetTypes passwordResetType = _userSettings.ActivePasswordResets[0];
                if (int.TryParse(selectedItem, out int iSelectedItem))
                {
                    passwordResetType = _userSettings.ActivePasswordResets[iSelectedItem];
                }
                Common.Log.AddText($"Got password reset type: {passwordResetType}");

                // Blocks this COM call until the send finishes or the user cancels, so
                // GetSerialization sees the final _errorMessage.
                ConnectAsync(pqcws, username, passwordResetType).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception during send one time code connect: {ex}");
                // Any exception becomes the generic error text, which GetSerialization then shows
                // in place of a credential.
                _errorMessage = Resource.UnexpectedError;
            }

            return HRESULT.S_OK;
        }

        /// <summary>
        /// Runs the pipe request on a pool thread alongside four delays of 500, 1000, 1500 and 2000
        /// ms. The loop therefore wakes about every half second for the first two seconds to
        /// refresh the status text and poll QueryContinue. Once the delays are used up, it waits on
        /// the work task alone.
        /// </summary>
        private async Task<int> ConnectAsync(IQueryContinueWithStatus pqcws, string username, PasswordResetTypes resetType)
        {
            Common.Log.AddHeader1("ConnectAsync");
            Common.Log.AddText($"Got username: {username}, resetType: {resetType}");

            List<Task> tasks = new List<Task>();
            var tokenSource = new CancellationTokenSource();
            int step = 1;

            // An empty username falls back to the tile's full user name.
            if (string.IsNullOrEmpty(username))
            {
                Common.Log.AddText("Detected that username was not entered. Setting username to " + _fullUserName + " from SID.");
                username = _fullUserName;
            }

            // Create work task
            Task<bool> workTask = Task.Run(() =>
            {
                return RequestPasswordResetCode(username, resetType, tokenSource);
            });
            tasks.Add(workTask);

            // Create dummy tasks for progress display
            for (int i = 1; i < 5; i++)
            {
                tasks.Add(Task.Delay(500 * i, tokenSource.Token));
            }

            // Cleared before the loop, so only errors from this attempt count.
            // RequestPasswordResetCode may set it from the worker thread before the check below.
            _errorMessage = null;

            while (tasks.Count > 0)
            {
                pqcws.SetStatusMessage(Resource.SendingResetCode + " ...");

                Task task = await Task.WhenAny(tasks.ToArray());

                int status = pqcws.QueryContinue();
                Common.Log.AddText($"Got status: {status}");
                // Any result other than S_OK means the user cancelled. Leaving forgot-password
                // mode stops GetSerialization from switching to reset-code mode, and the loop
                // exits without waiting for the work task.
                if (status != HRESULT.S_OK)
                {
                    Common.Log.AddText("Cancelling from status ....");
                    _isInForgotPassword = false;
                    break;
                }

                // First work package completed. Break.
                if (task == workTask)
                {
                    Common.Log.AddText($"Completed send code. Got result: {workTask.Result}");
                    if (_errorMessage != null || workTask.Result)
                    {
                        break;
                    }
                    else
                    {
                        _errorMessage = Resource.ResetCodeNotSent;
                        break;
                    }
                }

                // A finished delay is removed so the next WhenAny waits only on the tasks still
                // pending.
                tasks.Remove(task);
                step++;
            }

            // Terminate any left Tasks
            tokenSource.Cancel();
            return HRESULT.S_OK;
        }

        public int Disconnect()
        {
            Common.Log.AddHeader1("Disconnect");
            return HRESULT.S_OK;
        }

        /// <summary>
        /// Runs on the pool thread. On an exception it sets the generic error and returns false,
        /// and ConnectAsync keeps that error because _errorMessage is then non-null.
        /// </summary>
        private bool RequestPasswordResetCode(string username, PasswordResetTypes resetType, CancellationTokenSource tokenSource)
        {
            Common.Log.AddHeader1("RequestPasswordResetCode");
            Common.Log.AddText($"Got username: {username}, resetType: {resetType}");

            try
            {
                FenrirexProvider provider = (FenrirexProvider)View.Provider;

                Common.Log.AddText($"Calling SendPasswordResetCode with username: {username}, resetType: {resetType}");
                bool result = provider.NamedPipe.SendPasswordResetCode(username, resetType);
                Common.Log.AddText($"Got result: {result}");

                return result;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception during SendPasswordResetCode: {ex}");
                _errorMessage = Resource.UnexpectedError;
            }

            return false;
        }

        private string GetUsername()
        {
            Common.Log.AddHeader2("GetUsername");

            // A tile with both a SID and a full name always uses the full name, whatever was
            // typed.
            if (_sid != null && _fullUserName != null)
            {
                Common.Log.AddText("Using full username: " + _fullUserName  + " and sid: " + _sid);
                return _fullUserName;
            }

            string username = _usernameEntry ?? "";

            string[] splitDomainUserBackslash = username.Split('\\');
            string[] splitDomainUserAt = username.Split('@');
            // Split returns a single element when the separator is absent, so Length below 2 on
            // both splits means the entry has no domain part.
            bool requiredAddDomain = splitDomainUserBackslash.Length < 2 && splitDomainUserAt.Length < 2;

            var defaultDomain = _defaultDomain;
            if (requiredAddDomain && !string.IsNullOrEmpty(defaultDomain) && !string.IsNullOrEmpty(_usernameEntry))
            {
                username = $@"{defaultDomain}\{_usernameEntry}";
            }
            Common.Log.AddText("Returning username: " + username);

            return username;
        }
    }
}
