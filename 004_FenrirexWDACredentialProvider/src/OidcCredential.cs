using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using Fenrirex.Core;
using Fenrirex.WDA.CredentialProvider.Forms;
using Microsoft.Win32;
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using PInvoke = Fenrirex.WDA.CredentialProvider.Interop.PInvoke;
using Fenrirex.WDA.CredentialProvider.Views;
using Fenrirex.WDA.CredentialProvider.Interop;
using IdentityModel.Client;
using Fenrirex.WDA.CredentialProvider.Oidc;
using IdentityModel.OidcClient;

namespace Fenrirex.WDA.CredentialProvider
{
    /// <summary>
    /// Credential for web based logons.
    /// </summary>
    public class OidcCredential : CredentialProviderCredential, IConnectableCredentialProviderCredential
    {
        #region Variables

        private static readonly object _lock = new();

        /// <summary>
        /// Security identifier for the domain user, represents the domain account the credential is linked to.  Can be null if a non-domain user.
        /// </summary>
        private string _sid;

        /// <summary>
        /// Nullable insert for any error message retrieved from the Service or through other designated methods that wish to communicate back to the user.
        /// </summary>
        private string _errorMessage;

        /// <summary>
        /// Settings retrieved from the Windows Logon Service, these allow the administrator to manage the appearance of the Credential Provider useing the Management Console
        /// </summary>
        private UserSettings _userSettings;

        /// <summary>
        /// Password of the user, determined through pass-through authentication or retrieved from the vault if enabled.
        /// </summary>
        private string _password;

        /// <summary>
        /// Allows user to enter a password for auto-login.
        /// </summary>
        private string _vaultPassword;

        /// <summary>
        /// Username entered by the user into Username box (if using shared device credential view - this should be not null, otherwise will be null).
        /// </summary>
        private string _usernameEntry;

        /// <summary>
        /// Username of the user, determined by the _sid (domain user) or by the _usernameEntry (shared device login).
        /// </summary>
        private string _fullUserName;

        /// <summary>
        /// Default domain to include as part of the username value (eg. mydomain\username).
        /// </summary>
        private string _defaultDomain;

        /// <summary>
        /// Indicates whether user has changed provider mode and default provider must be overriden (Only applies when EnableADPasswordless = false).
        /// </summary>
        private bool _overridePasswordless;

        /// <summary>
        /// Indicates whether to autologin user or not
        /// </summary>
        private bool _autoLogin;

        /// <summary>
        /// Current step of the form
        /// </summary>
        private ProviderStep _providerStep;

        /// <summary>
        /// Indicates if the signin was cancelled or not.
        /// </summary>
        private bool _hasCancelled;

        /// <summary>
        /// Browser logons can re-use logon instance throughout provider life.
        /// </summary>
        private static BrowserLogon _browserLogon;

        #endregion

        #region Constructor

        /// <summary>
        /// Password means the browser flow has not finished. Serialize means the next
        /// GetSerialization should build or report a result.
        /// </summary>
        private enum ProviderStep
        {
            Password = 0,
            Serialize = 1,
        }

        /// <summary>
        /// Update constructor for OidcCredential.
        /// </summary>
        /// <param name="view">( containing the layout, fields, etc )</param>
        /// <param name="sid">Security identifier for the user - only populated when a domain user.</param>
        /// <param name="fullUserName">Full username of the user.</param>
        /// <param name="displayGroups">List of additional display Groups that engage Displayfield visibility.</param>
        /// <param name="focusField">The provided field that requires focus on initial loading.</param>
        /// <param name="userSettings">(service settings for the user)</param>
        public OidcCredential (CredentialView view, string sid, string fullUserName, List<string> displayGroups, string focusField, UserSettings userSettings, string defaultDomain, bool autoLogin) : base (view, sid, displayGroups, focusField)
        {
            Common.Log.AddHeader1("OidcCredential Constructor");
            Common.Log.AddText($"Got sid: {sid??"null"}, autoLogin: {autoLogin}", debugOnly: true, caller: ".ctor");

            _sid = sid;
            _fullUserName = fullUserName;
            _userSettings = userSettings;
            _defaultDomain = defaultDomain;

            // Every new credential starts at the password step, so nothing is serialized before
            // Connect runs.
            _providerStep = ProviderStep.Password;
            _autoLogin = autoLogin;
        }

        #endregion

        #region Provider implementation of ICredentialProviderCredential

        /// <summary>
        /// Overrides the base Advise method to handle additional field changes (setting password char dynamically for Object Swap functionality)
        /// </summary>
        /// <param name="pcpce">( Object containing display name, description text, credential identifier GUID, additional options, etc )</param>
        /// <returns>int status code</returns>
        public override int Advise ( ICredentialProviderCredentialEvents pcpce )
        {
            // The base Advise runs first so the event sink exists before GetCredentialEvents is
            // used. A failure enabling password reveal is only logged, and S_OK is still returned.
            base.Advise(pcpce);
            try
            {
                ICredentialProviderCredentialEvents2 cpce = GetCredentialEvents();
                int fieldId = View.GetFieldIndex("txtPassword");
                cpce.SetFieldOptions(this, (uint)fieldId, CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_ENABLE_PASSWORD_REVEAL);
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception in {nameof(Advise)} ({nameof(OidcCredential)}). {ex}", debugOnly: true, caller: nameof(Advise));
            }
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// </summary>
        /// <param name="dwFieldID">Get string value. Required for expiry days.</param>
        /// <param name="ppsz"></param>
        /// <returns>int</returns>
        public override int GetStringValue(uint dwFieldID, out string ppsz)
        {
            Common.Log.AddHeader1("GetStringValue (OidcCredential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", debugOnly: true, caller: nameof(GetStringValue));

            if (View.GetFieldIndex("lblUserDescription") == dwFieldID)
            {
                try
                {
                    // A tile without a known user shows the generic "other account" text instead
                    // of a name.
                    ppsz = _fullUserName is null ? Resource.OtherAccount : _fullUserName;
                    return (int)HRESULT.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception getting user description label. {ex}", debugOnly: true, caller: nameof(GetStringValue));
                    ppsz = string.Empty;
                    return (int)HRESULT.E_NOTIMPL;
                }
            }
            else if (View.GetFieldIndex("lblAccountExpiry") == dwFieldID || View.GetFieldIndex("lblPasswordExpiry") == dwFieldID)
            {
                try
                {
                    string username = GetUsername();
                    // With no username yet, for example on an empty shared-device tile, the label
                    // is blank and the service is not called.
                    if (string.IsNullOrEmpty(username))
                    {
                        Common.Log.AddText("Username is null. Returning empty string.", debugOnly: true, caller: nameof(GetStringValue));
                        ppsz = "";
                    }
                    else
                    {
                        //Obtain NamedPipe object.
                        FenrirexProvider provider = (FenrirexProvider)View.Provider;
                        // Without a pipe the throw is caught below. The label becomes empty and
                        // E_NOTIMPL is returned, so the tile still renders.
                        if (provider.NamedPipe == null)
                        {
                            throw new ApplicationException("NamedPipe object is null. Service may not be available.");
                        }
                        if (View.GetFieldIndex("lblAccountExpiry") == dwFieldID)
                        {
                            int days = provider.NamedPipe.GetAccountExpiryDays(username);
                            Common.Log.AddText($"Named pipe GetAccountExpiryDays return value: {days}", debugOnly: true, caller: nameof(GetStringValue));
                            ppsz = Resource.AccountExpired;
                            // Only 1 to 998 days shows a count. For example, 5 becomes
                            // AccountExpireDays with "{days}" replaced by "5". Exactly 0 shows the
                            // "today" text, and negative values or 999 and above keep the expired
                            // text.
                            if (days > 0 && days < 999)
                            {
                                ppsz = Resource.AccountExpireDays.Replace("{days}", days.ToString());
                            }
                            else if (days == 0)
                            {
                                ppsz = Resource.AccountExpireToday;
                            }
                        }
                        else
                        {
                            Common.Log.AddText("Getting password expiry days from service.", debugOnly: true, caller: nameof(GetStringValue));
                            int days = provider.NamedPipe.GetPasswordExpiryDays(username);
                            Common.Log.AddText($"Named pipe GetPasswordExpiryDays return value: {days}", debugOnly: true, caller: nameof(GetStringValue));
                            ppsz = Resource.PasswordExpired;
                            // This uses the same ranges as account expiry: 1 to 998 shows the
                            // count, 0 shows today, and anything else shows expired.
                            if (days > 0 && days < 999)
                            {
                                ppsz = Resource.PasswordExpireDays.Replace("{days}", days.ToString());
                            }
                            else if (days == 0)
                            {
                                ppsz = Resource.PasswordExpireToday;
                            }
                        }
                    }
                    return (int)HRESULT.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception getting expiry text. {ex}", debugOnly: true, caller: nameof(GetStringValue));
                    ppsz = string.Empty;
                    return (int)HRESULT.E_NOTIMPL;
                }
            }
            return base.GetStringValue(dwFieldID, out ppsz);
        }

        /// <summary>
        /// Captures entered username for click event (so it can be combined with default domain - if set).
        /// </summary>
        /// <param name="dwFieldID">Field ID the text entered against.</param>
        /// <param name="psz">Text entered by user.</param>
        /// <returns>HResult success.</returns>
        public override int SetStringValue(uint dwFieldID, string psz)
        {
            Common.Log.AddHeader1("SetStringValue (OidcCredential)");

            try
            {
                if (View.GetFieldIndex("txtUsername") == dwFieldID)
                {
                    // The raw entry is kept. The domain is added later in GetUsername, not here.
                    _usernameEntry = psz;
                    Common.Log.AddText("Got username entered as: " + psz, debugOnly: true, caller: nameof(SetStringValue));
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception getting txtUsername. {ex}", debugOnly: true, caller: nameof(SetStringValue));
            }
            // The base still records the value, so GetFieldValues sees it as well.
            return base.SetStringValue(dwFieldID, psz);
        }

        /// <summary>
        /// Indicates that a command link on the credential has been clicked, with the dwFieldId
        /// </summary>
        /// <param name="dwFieldID"></param>
        /// <returns></returns>
        public override int CommandLinkClicked(uint dwFieldID)
        {
            Common.Log.AddHeader1("CommandLinkClicked (OidcCredential)");
            Common.Log.AddText($"Command Link clicked for dwFieldID: {dwFieldID}", debugOnly: true, caller: nameof(CommandLinkClicked));

            return base.CommandLinkClicked(dwFieldID);
        }

        /// <summary>
        /// Select the credential and sets up the display to meet default expectations.
        /// </summary>
        /// <param name="pbAutoLogon">Whether to automatically log the user into Windows on selecting the credential</param>
        /// <returns>HResult success.</returns>
        public override int SetSelected(out int pbAutoLogon)
        {
            Common.Log.AddHeader1("SetSelected (OidcCredential)");

            // LogonUI auto-submits the tile on selection only when the constructor was given
            // autoLogin.
            pbAutoLogon = _autoLogin ? 1 : 0;
            Common.Log.AddText("Setting selected values for sid: " + (_sid is null ? "null" : _sid), debugOnly: true, caller: nameof(SetSelected));
            Common.Log.AddText($"Autologin is {_autoLogin}. Returning pbAutoLogon: {pbAutoLogon}", debugOnly: true, caller: nameof(SetSelected));
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// Provides an opportunity for the credentials or Credential Provider to show an appropriate banner or message based on the NTSTATUS recorded (logon failed attempts and rejections as examples)
        /// </summary>
        /// <param name="ntsStatus">NTSTATUS code detailing status.</param>
        /// <param name="ntsSubstatus">NTSTATUS sub-code detailing status</param>
        /// <param name="ppszOptionalStatusText">Text of any message that should be shown to the user</param>
        /// <param name="pcpsiOptionalStatusIcon">Optional icon to accompany the message</param>
        /// <returns>HResult success.</returns>
        public override int ReportResult(int ntsStatus, int ntsSubstatus, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("ReportResult (OidcCredential)");

            base.ReportResult(ntsStatus, ntsSubstatus, out ppszOptionalStatusText, out pcpsiOptionalStatusIcon);

            // After a failed logon the vault password is discarded, so the next serialization must
            // use what the user types.
            if (ntsStatus == STATUS_LOGON_FAILURE)
            {
                Common.Log.AddText("Got logon failure. Setting vault password to null.", debugOnly: true, caller: nameof(ReportResult));
                _vaultPassword = null;

                // In passwordless mode a failure switches the tile once to password entry.
                // _overridePasswordless stops this from repeating and also enables saving the
                // password to the vault on the next success.
                if (_userSettings.EnableADPasswordless && !_overridePasswordless)
                {
                    Common.Log.AddText("Overriding passwordless.", debugOnly: true, caller: nameof(ReportResult));
                    _overridePasswordless = true;

                    // This means that the change in provider mode has been selected, so update the GUI accordingly.
                    ICredentialProviderCredentialEvents2 cpce = GetCredentialEvents();
                    // The field changes are batched between Begin and EndFieldUpdates, so LogonUI
                    // applies them together.
                    cpce.BeginFieldUpdates();

                    SetFocusField("txtPassword");
                    //Display password box.
                    uint fieldId = (uint)View.GetFieldIndex("txtPassword");
                    cpce.SetFieldState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE);
                    cpce.SetFieldInteractiveState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED);

                    fieldId = (uint)View.GetFieldIndex("txtUsername");
                    cpce.SetFieldInteractiveState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE);

                    cpce.EndFieldUpdates();
                }
            }
            else if (ntsStatus == STATUS_PASSWORD_MUST_CHANGE)
            {
                Common.Log.AddText("Underlying password must change. Advise the provider to reload in password change mode.", debugOnly: true, caller: nameof(ReportResult));
                OidcLogonView view = (OidcLogonView)View;
                FenrirexProvider provider = (FenrirexProvider)view.Provider;

                // The password that just failed with must-change is handed over as the old
                // password for the change flow. Without a SID, the provider falls back to the
                // plain change mode.
                view.SetDefaultCredential(_sid);
                provider.OldPassword = _password;
                provider.Mode = string.IsNullOrEmpty(_sid) ? ProviderMode.Change : ProviderMode.ADAutoSignIn;
                provider.AdviseCredentialsChanged();
            }
            else if (ntsStatus == (int)NTStatusCode.STATUS_SUCCESS)
            {
                Common.Log.AddText("Got logon success.", debugOnly: true, caller: nameof(ReportResult));
                Common.Log.AddText($"_userSettings.ShowADInput= {_userSettings.ShowADInput},  _overridePasswordless={_overridePasswordless}", debugOnly: true, caller: nameof(ReportResult));

                string username = GetUsername();
                Common.Log.AddText("username= " + username + " ", debugOnly: true, caller: nameof(ReportResult));

                if (!string.IsNullOrEmpty(username))
                {
                    //Only save password for registration based authentication - AD Passwordless will target /authendpoint instead.
                    if (_userSettings.ShowADInput || _overridePasswordless)
                    {
                        Common.Log.AddText("Saving password in vault.", debugOnly: true, caller: nameof(ReportResult));
                        try
                        {
                            FenrirexProvider provider = (FenrirexProvider)((OidcLogonView)View).Provider;
                            int result = provider.NamedPipe.SaveVaultAdPassword(username, _password);
                            Common.Log.AddText($"Got result from {nameof(provider.NamedPipe.SaveVaultAdPassword)} set to: {result}", debugOnly: true, caller: nameof(ReportResult));
                        }
                        catch (Exception ex)
                        {
                            Common.Log.AddText($"Exception saving password to vault: {ex}", debugOnly: true, caller: nameof(ReportResult));
                        }
                    }
                }
            }
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// Retrieves the credentials, usually from the fields, that is stored after a GetSerialization call.
        /// </summary>
        /// <param name="pcpgsr">Returns the credential has been serialized and is now ready for submission to LSA for evaluation, or, it was not serialized, so the user is expected to provider further credential input (or the serialization failed)</param>
        /// <param name="pcpcs">Contains the information needed to logon with this credential. This should be left as is if the method indicates the serialization has occurred</param>
        /// <param name="ppszOptionalStatusText">Text to use for the status banner</param>
        /// <param name="pcpsiOptionalStatusIcon">Icon to use for the status banner</param>
        /// <returns>int status code</returns>
        public override int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("GetSerialization (OidcCredential)");
            OidcLogonView view = (OidcLogonView)View;

            Common.Log.AddText($"hasFields: {HasFields()}, providerStep: {_providerStep}", debugOnly: true, caller: nameof(GetSerialization));
            // Serialization is attempted only once Connect has moved past the password step, when
            // fields hold input, or after a cancel. Every other path drops to the NOT_FINISHED
            // reply at the end, so LogonUI keeps the tile open.
            if (_providerStep != ProviderStep.Password || HasFields() || _hasCancelled)
            {
                try
                {
                    if (!string.IsNullOrEmpty(_errorMessage))
                    {
                        Common.Log.AddText("Found error message: " + _errorMessage, debugOnly: true, caller: nameof(GetSerialization));

                        // NOT_FINISHED with an error icon leaves the tile in place and shows
                        // _errorMessage. The placeholder package value only fills the struct,
                        // since no credential is returned.
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION()
                        {
                            ulAuthenticationPackage = 1234,
                        };
                        ppszOptionalStatusText = _errorMessage;
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_ERROR;
                        return (int)HRESULT.S_OK;
                    }
                    else if(_hasCancelled)
                    {
                        Common.Log.AddText("Oidc login has been cancelled. Preparing to restart ", debugOnly: true, caller: nameof(GetSerialization));
                        // The flag is cleared before answering, so the next GetSerialization does
                        // not repeat the cancel path.
                        _hasCancelled = false;
                        // FINISHED with no credential ends this attempt. The provider is then
                        // switched to OidcCancelled and asked to re-enumerate, so a fresh tile
                        // replaces this one.
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_FINISHED;
                        ppszOptionalStatusText = "";
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION()
                        {
                            ulAuthenticationPackage = 1234,
                        };
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                        View.SetDefaultCredential(_sid);
                        var provider = (FenrirexProvider)view.Provider;
                        provider.Mode = ProviderMode.OidcCancelled;
                        provider.AdviseCredentialsChanged();
                    }
                    else if (_providerStep == ProviderStep.Serialize)
                    {
                        Common.Log.AddText($"Try serialise the credential now",   debugOnly: true, caller: nameof(GetSerialization));
                        Dictionary<int, string> formValues = GetFieldValues();

                        int selectedInputFieldId = View.GetFieldIndex("txtPassword");
                        // Ensure the fieldvalues are not accessed through the vault and instead entered by accesible input field on the form.
                        if (formValues.ContainsKey(selectedInputFieldId) || string.IsNullOrEmpty(_vaultPassword))
                        {
                            _password = formValues[selectedInputFieldId];
                            Common.Log.AddText("Using password from user entry.", debugOnly: true, caller: nameof(GetSerialization));
                        }
                        else if (_userSettings.ValidSSOADPasswordExists)
                        {
                            //In this case not visible use the vault password.
                            _password = _vaultPassword;
                            Common.Log.AddText("Using password from vault.", debugOnly: true, caller: nameof(GetSerialization));
                        }

                        Common.Log.AddText("Got password " + Logfile.FormatPassword(_password) + " to serialize...", debugOnly: true, caller: nameof(GetSerialization));

                        Common.Log.AddText("Preparing to serialise credential...", debugOnly: true, caller: nameof(GetSerialization));
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_RETURN_CREDENTIAL_FINISHED;
                        pcpcs = default;

                        string username = GetUsername();
                        var credentialProviderUsageScenario = view.Provider.GetCurrentUsage();
                        Common.Log.AddText($"Using username: {username}, password {Logfile.FormatPassword(_password)}, usage: {credentialProviderUsageScenario}", debugOnly: true, caller: nameof(GetSerialization));

                        string[] split = username.Split('\\');
                        string domainName = split.Length > 1 ? split[0] : string.Empty, usern = split.Length > 1 ? split[1] : username;

                        // Logon and unlock need a Kerberos interactive unlock logon structure.
                        // Only the CredUI scenario takes the generic buffer packed further down.
                        if (credentialProviderUsageScenario != _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI)
                        {
                            Common.Log.AddText($"Calling KerbInteractiveUnlockLogonInit with domain: {domainName}, user: {usern}, password {Logfile.FormatPassword(_password)}, usage: {credentialProviderUsageScenario}", debugOnly: true, caller: nameof(GetSerialization));

                            uint inCredSize = 0;
                            byte[] inCredBuffer = { };
                            uint packageId = 0;
                            PInvoke._KERB_INTERACTIVE_UNLOCK_LOGON kiul;

                            // The unlock logon is built with the current usage scenario, so logon
                            // and unlock produce different message types from the same inputs.
                            uint shadowResult = SerializationHelper.KerbInteractiveUnlockLogonInit(domainName, usern, _password, credentialProviderUsageScenario, out kiul);
                            Common.Log.AddText($"Got KerbInteractiveUnlockLogonInit shadow result {shadowResult}.", debugOnly: true, caller: nameof(GetSerialization));

                            Common.Log.AddText($"Got shadow kiul values with length ({Marshal.SizeOf<PInvoke._KERB_INTERACTIVE_UNLOCK_LOGON>(kiul)}). {kiul}", debugOnly: true, caller: nameof(GetSerialization));

                            // Packing turns the structure into one contiguous byte buffer.
                            // inCredSize comes back holding its length, which the copy and
                            // cbSerialization below both rely on.
                            shadowResult = SerializationHelper.KerbInteractiveUnlockLogonPack(kiul, out inCredBuffer, ref inCredSize);
                            Common.Log.AddText($"Got KerbInteractiveUnlockLogonPack shadow result {shadowResult}.", debugOnly: true, caller: nameof(GetSerialization));
                            Common.Log.AddText($"Got shadow buffer: -----, inCredSize: {inCredSize}", debugOnly: true, caller: nameof(GetSerialization));

                            // The packed bytes are copied into unmanaged memory because the
                            // serialization struct carries a raw pointer. The size passed here
                            // must equal cbSerialization.
                            nint inCredBufferPtr = Marshal.AllocCoTaskMem((int)inCredSize);
                            Marshal.Copy(inCredBuffer, 0, inCredBufferPtr, (int)inCredSize);

                            // The package id from the Negotiate lookup goes into
                            // ulAuthenticationPackage, so LSA routes the buffer to that package.
                            shadowResult = SerializationHelper.RetrieveNegotiateAuthPackage(out packageId);
                            Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {shadowResult}.", debugOnly: true, caller: nameof(GetSerialization));
                            Common.Log.AddText($"Got Authentication Package. {packageId}", debugOnly: true, caller: nameof(GetSerialization));

                            ppszOptionalStatusText = string.Empty;
                            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                            // This is the same fixed class id as the CredUI branch. Both
                            // serialization paths must report the same provider.
                            pcpcs.clsidCredentialProvider = Guid.Parse(Constants.CredentialProviderComGuid);
                            pcpcs.rgbSerialization = inCredBufferPtr;
                            pcpcs.cbSerialization = inCredSize;
                            pcpcs.ulAuthenticationPackage = packageId;

                            Common.Log.AddText("Returning OK", debugOnly: true, caller: nameof(GetSerialization));
                            return (int)HRESULT.S_OK;
                        }

                        // The WOW packing flag is passed only when the caller asked for 32-bit
                        // packing. Otherwise the flags stay 0 and the buffer is packed natively.
                        int flag = (int)CredentialPackFlags.CRED_PACK_WOW_BUFFER;
                        CredentialFlag credentialFlag = view.Provider.GetFlags();
                        int credentialProduceFlagExtended = 0;
                        if (credentialFlag.HasFlag(CredentialFlag.CREDUIWIN_PACK_32_WOW))
                        {
                            credentialProduceFlagExtended = flag;
                        }

                        Common.Log.AddText($"Calling CredPackAuthenticationBuffer with flags: {credentialProduceFlagExtended}, domainuser: {username}, password {Logfile.FormatPassword(_password)}", debugOnly: true, caller: nameof(GetSerialization));
                        uint inCredSize3 = 0;
                        uint result = SerializationHelper.CredPackAuthenticationBuffer(credentialProduceFlagExtended, username, _password, out var inCredBuffer3, ref inCredSize3);
                        Common.Log.AddText($"Got CredPackAuthenticationBuffer result {result}.", debugOnly: true, caller: nameof(GetSerialization));
                        Common.Log.AddText($"Got buffer: -----, inCredSize3: {inCredSize3}", debugOnly: true, caller: nameof(GetSerialization));

                        // Allocate the buffer against provision made by CredPackAuthenticationBuffer
                        nint inCredBufferPtr3 = Marshal.AllocCoTaskMem((int)inCredSize3);
                        Marshal.Copy(inCredBuffer3, 0, inCredBufferPtr3, (int)inCredSize3);

                        result = SerializationHelper.RetrieveNegotiateAuthPackage(out uint packageId2);
                        Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {result}.", debugOnly: true, caller: nameof(GetSerialization));
                        Common.Log.AddText($"Got Authentication Package. {packageId2}", debugOnly: true, caller: nameof(GetSerialization));
                        ppszOptionalStatusText = string.Empty;
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                        pcpcs.clsidCredentialProvider = Guid.Parse(Constants.CredentialProviderComGuid);
                        pcpcs.rgbSerialization = inCredBufferPtr3;
                        pcpcs.cbSerialization = inCredSize3;
                        pcpcs.ulAuthenticationPackage = packageId2;

                        Common.Log.AddText("Returning OK", debugOnly: true, caller: nameof(GetSerialization));
                        return (int)HRESULT.S_OK;
                    }
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception message serialising credential: {ex}", debugOnly: true, caller: nameof(GetSerialization));
                }
            }

            Common.Log.AddText("Returing CPGSR_NO_CREDENTIAL_NOT_FINISHED + HRESULT.S_OK", debugOnly: true, caller: nameof(GetSerialization));
            pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
            pcpcs = default;
            ppszOptionalStatusText = string.Empty;
            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;
            return (int)HRESULT.S_OK;
        }

        #endregion

        #region IConnectableCredentialProviderCredential

        /// <summary>
        /// Processes the request to start a connect operation, such as sending OTC.
        /// </summary>
        /// <param name="pqcws"></param>
        /// <returns>HResult success.</returns>
        public int Connect(IQueryContinueWithStatus pqcws)
        {
            Common.Log.AddHeader1("Connect");

            try
            {
                OidcLogonView view = (OidcLogonView)View;
                Dictionary<int, string> formValues = GetFieldValues();

                Common.Log.AddText($"Provider step is {_providerStep}.", debugOnly: true, caller: nameof(Connect));

                // With the controls hidden there is no browser flow, so Connect goes straight to
                // serialization.
                if (!_userSettings.DisplayFenrirexControls)
                {
                    Common.Log.AddText("DisplayFenrirexControls is false. Dont process further, set step to serialize and return valid.", debugOnly: true, caller: nameof(Connect));
                    //This is necessary when the government warning window is displayed.  In this case there is no need to send OTC or anything.
                    _providerStep = ProviderStep.Serialize;
                    return (int)HRESULT.S_OK;
                }

                FenrirexProvider provider = (FenrirexProvider)View.Provider;
                // Once the browser flow has completed, a repeated Connect only serializes and
                // never reopens the browser.
                if (provider.Mode == ProviderMode.OidcCompleted)
                {
                    Common.Log.AddText("Provider mode is OidcCompleted. Dont process further, set step to serialize and return valid.", debugOnly: true, caller: nameof(Connect));
                    _providerStep = ProviderStep.Serialize;
                    return (int)HRESULT.S_OK;
                }

                // The username stays null when the form has no username field. The browser step
                // then falls back to _fullUserName.
                formValues.TryGetValue(view.GetFieldIndex("txtUsername"), out var username);

                // Sometimes BrowserLogon can detect if the browser is unavailable and we can check the server status to determine if it is online again - this would then trigger credentials changed.
                if (_userSettings.IsOffline)
                {
                    Common.Log.AddText("Server is offline. Perform a check to see if that has changed and if so, advise credentials have changed.", debugOnly: true, caller: nameof(Connect));
                    Common.Log.AddText("Getting DetermineOidcLogonDisplayFields value for username: " + username, debugOnly: true, caller: nameof(Connect));

                    OidcLogonDisplayFields displayFields = (OidcLogonDisplayFields)provider.NamedPipe.DetermineOidcLogonDisplayFields(username);
                    Common.Log.AddText($"Got retCode {displayFields} from DetermineOidcLogonDisplayFields.", debugOnly: true, caller: nameof(Connect));
                    if (displayFields == (OidcLogonDisplayFields.DisplayOffline) || displayFields.HasFlag(OidcLogonDisplayFields.DisplayHtmlError))
                    {
                        _errorMessage = Resource.BrowserLogonOffline;
                        _providerStep = ProviderStep.Serialize;
                        return (int)HRESULT.S_OK;
                    }
                    else
                    {
                        Common.Log.AddText("Server has come online. Advise that credentials have changed.", debugOnly: true, caller: nameof(Connect));

                        View.SetDefaultCredential(_sid);
                        provider.Mode = ProviderMode.Default;
                        provider.AdviseCredentialsChanged();
                    }
                }

                // Connect is a synchronous COM call, so it blocks until the browser loop below
                // finishes.
                ConnectStartOidcBrowserAsync(pqcws, username).GetAwaiter().GetResult();
                return (int)HRESULT.S_OK;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception during send one time code connect: {ex}", debugOnly: true, caller: nameof(Connect));
                // Any failure becomes the generic error, which GetSerialization then shows on the
                // tile.
                _errorMessage = Resource.UnexpectedError;
            }
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// Polls for completion of Oidc transaction.
        /// </summary>
        /// <param name="pqcws">LogonUI callback interface to update status message.</param>
        /// <returns>int HRESULT</returns>
        private async Task<int> ConnectStartOidcBrowserAsync(IQueryContinueWithStatus pqcws, string username)
        {
            Common.Log.AddHeader1("ConnectStartOidcBrowserAsync");

            Common.Log.AddText("Got username: " + username, debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));
            List<Task> tasks = new List<Task>();
            CancellationTokenSource tokenSource = new CancellationTokenSource();
            int step = 1;

            //This is the start of the chain of methods required to fetch and interact with the browser flow.
            //All calls are required to be in this context to receive the result back from utilising the Task class.

            if (string.IsNullOrEmpty(username))
            {
                Common.Log.AddText("Detected that username was not entered. Setting username to " + _fullUserName + " from SID.", debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));
                username = _fullUserName;
            }

            FenrirexProvider provider = (FenrirexProvider)View.Provider;
            Common.Log.AddText($"Calling NamedPipe.GetServerAuthority", debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));
            string authority = provider.NamedPipe.GetServerAuthority();
            Common.Log.AddText("Returned authority value: " + authority, debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));

            // The BrowserLogon is static and created once for the provider's life. Its
            // certificate-error setting is fixed by whichever credential creates it first.
            if (_browserLogon == null)
            {
                bool ignoreCertificateErrors = _userSettings.OidcIgnoreCertificateErrors;
                Common.Log.AddText($"Creating BrowserLogon with ignoreCertificateErrors: {ignoreCertificateErrors}", debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));
                _browserLogon = new BrowserLogon(ignoreCertificateErrors);
                await _browserLogon.Load();
            }

            // The blocking browser logon runs off this thread, so the loop can keep refreshing
            // status and polling QueryContinue.
            Task<bool> workTask = Task.Run(() =>
            {
                return StartOidcRequest(username, authority);
            }, tokenSource.Token);
            tasks.Add(workTask);

            int timeout = provider.Policy.PushAuthenticationTimeout;
            Common.Log.AddText($"Starting long running tasks up to timeout of {timeout} seconds.", debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));
            // Each delay ends one second after the previous one, from 1 up to timeout−1 seconds.
            // For example, a timeout of 60 adds 59 delays. Each completion wakes the loop to
            // redraw status and check for cancellation.
            for (int i = 1; i < timeout; i++)
            {
                //Hit test the group of tasks every second to update the status message.
                tasks.Add(Task.Delay(1000 * i, tokenSource.Token));
            }

            // Earlier results are cleared so a previous error or cancel does not leak into this
            // attempt.
            _errorMessage = null;
            _hasCancelled = false;
            while (tasks.Count > 0)
            {
                pqcws.SetStatusMessage(Resource.BrowserLogon ?? "");
                Task task = await Task.WhenAny(tasks.ToArray());

                //Query Continue is a way to determine if the user has closed the tile, so as not to hang or produce an exception.  Just check if not S_OK and break back out again to end the Connect process
                int query = pqcws.QueryContinue();
                Common.Log.AddText($"Got status: {query}", debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));
                // A non-S_OK reply means the user left the tile. The attempt is marked cancelled
                // so GetSerialization restarts the tile.
                if (query != (int)HRESULT.S_OK)
                {
                    Common.Log.AddText("Cancelling oidc logon....", debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));
                    _hasCancelled = true;
                    break;
                }

                if (task == workTask)
                {
                    Common.Log.AddText($"Completed work task. Got result: {workTask.Result}", debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));
                    // An error set by StartOidcRequest takes precedence. The step is left
                    // unchanged and the result is ignored.
                    if (_errorMessage != null)
                    {
                        break;
                    }

                    // A false result is handled like a cancel. True marks the provider
                    // OidcCompleted so later Connect calls skip the browser.
                    if (!workTask.Result)
                    {
                        _hasCancelled = true;
                    }
                    else
                    {
                        provider.Mode = ProviderMode.OidcCompleted;
                    }

                    _providerStep = ProviderStep.Serialize;
                    break;
                }

                // Only finished delay tasks are removed. The work task stays in the list until it
                // completes.
                tasks.Remove(task);
                step++;
            }

            //Need to cancel remaining tasks otherwise program will hang.
            Common.Log.AddText("Cancelling any remaining tasks ...", debugOnly: true, caller: nameof(ConnectStartOidcBrowserAsync));
            // Cancelling the token ends the pending delays and releases their timers.
            tokenSource.Cancel();
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// Disconnects.
        /// </summary>
        /// <returns>HResult success.</returns>
        public int Disconnect()
        {
            Common.Log.AddHeader1("Disconnect");
            return (int)HRESULT.S_OK;
        }

        #endregion

        #region Private

        /// <summary>
        /// Blocking oidc logon starter... returns if the browser workflow was successful.  Most work in this method is deferred to other libraries.
        /// </summary>
        /// <returns></returns>
        private bool StartOidcRequest(string username, string authority)
        {
            Common.Log.AddHeader1("StartOidcRequest");

            Common.Log.AddText($"Got username: {username}, authority: {authority}", debugOnly: true, caller: nameof(StartOidcRequest));
            try
            {
                Common.Log.AddText($"Calling Authenticate with ClientId: {_userSettings.WindowsLogonOidcClientId}, Authority: {authority}", debugOnly: true, caller: nameof(StartOidcRequest));

                IntPtr windowHandle = GetWindowHandle();
                // This blocks the worker thread while the browser dialog, parented to the logon
                // window, is shown.
                LoginResult loginResult = _browserLogon.Authenticate(windowHandle, _userSettings.WindowsLogonOidcClientId, username, authority, Resource.BrowserLogon).GetAwaiter().GetResult();
                Common.Log.AddText($"Authenticate returned non-null LoginValue: {loginResult != null}", debugOnly: true, caller: nameof(StartOidcRequest));

                if (loginResult is not null)
                {
                    if (loginResult.IsError)
                    {
                        Common.Log.AddText("Return value has error. Setting error message.", debugOnly: true, caller: nameof(StartOidcRequest));
                        // A login error from the browser sets the message that the Connect loop
                        // checks, and returns false.
                        _errorMessage = Resource.BrowserLogonError;
                    }
                    else
                    {
                        var provider = (FenrirexProvider)View.Provider;
                        Common.Log.AddText($"Calling OidcAuthenticate with username: {username}, accessToken: {Logfile.FormatPassword(loginResult.AccessToken)}", debugOnly: true, caller: nameof(StartOidcRequest));
                        string retVal = provider.NamedPipe.OidcAuthenticate(username, loginResult.AccessToken);     //Returns account expiry and password change status codes.
                        Common.Log.AddText($"Got result from {nameof(provider.NamedPipe.OidcAuthenticate)}: {retVal}", debugOnly: true, caller: nameof(StartOidcRequest));

                        // The service replies "code,password". Fewer than two parts, or a code
                        // that Enum.Parse rejects (the throw is caught below), makes this return
                        // false.
                        var retVals = retVal.Split(',');
                        if (retVals.Length > 1)
                        {
                            LogonReturnCodes retCode = (LogonReturnCodes)Enum.Parse(typeof(LogonReturnCodes), retVals[0]);
                            Common.Log.AddText($"Parsed return code: {retCode}, password: {Logfile.FormatPassword(retVals[1])}", debugOnly: true, caller: nameof(StartOidcRequest));

                            // PasswordNeedsChange also counts as success, so the stored password
                            // is serialized and ReportResult can switch to the change flow when
                            // LSA reports that it must change.
                            if (retCode == LogonReturnCodes.Success || retCode == LogonReturnCodes.PasswordNeedsChange)
                            {
                                _vaultPassword = retVals[1];
                                Common.Log.AddText("Return code is succeeded. StartOidcRequest returning true.", debugOnly: true, caller: nameof(StartOidcRequest));
                                return true;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception processing StartOidcRequest. {ex}", debugOnly: true, caller: nameof(StartOidcRequest));
            }

            Common.Log.AddText("StartOidcRequest returning false.", debugOnly: true, caller: nameof(StartOidcRequest));
            return false;
        }

        /// <summary>
        /// Gets the correct username from either the SID if set, or from _fullUsername otherwise.  If username doesn't have any backslashes, attempts to attach _defaultDomain value.
        /// </summary>
        /// <returns>Username.</returns>
        private string GetUsername()
        {
            Common.Log.AddHeader2("GetUsername");

            // A known domain user with a SID uses the stored name as given. The typed entry is
            // used only for shared-device tiles.
            if (_sid != null && _fullUserName != null)
            {
                Common.Log.AddText("Using full username: " + _fullUserName + " and sid: " + _sid, debugOnly: true, caller: nameof(GetUsername));
                return _fullUserName;
            }

            string username = _usernameEntry ?? "";
            string[] basicSplit = username.Split('\\');
            string[] atSplit = username.Split('@');

            //Attach default domain if not set and not upn.
            if (basicSplit.Length < 2 && atSplit.Length < 2 && !string.IsNullOrEmpty(_defaultDomain) && !string.IsNullOrEmpty(_usernameEntry))
            {
                username = _defaultDomain + @"\" + _usernameEntry;
            }

            Common.Log.AddText("Returning username: " + username, debugOnly: true, caller: nameof(GetUsername));
            return username;
        }

        #endregion
    }
}
