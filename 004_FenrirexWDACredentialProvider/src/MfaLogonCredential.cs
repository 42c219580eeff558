/*
 * Drives one Windows logon tile that checks a one-time code through a background service before
 * handing a password to the system. The host fills the tile through the string and bitmap getters,
 * which fetch the PIN grid, the phrase and the expiry texts over the provider's named pipe.
 * SetStringValue records the typed username that GetUsername later resolves. Connect validates the
 * code and leaves an error message or a password in instance fields, which GetSerialization turns
 * into an error status or a packed logon buffer. ReportResult then falls back to password entry,
 * switches the provider into password-reset mode or stores the password in the vault.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Interop;
using Fenrirex.Core;
using Fenrirex.WDA.CredentialProvider;
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using Fenrirex.WDA.CredentialProvider.Forms;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.CredentialProvider.Views;

namespace Fenrirex.WDA.CredentialProvider
{
    public partial class MfaLogonCredential : CredentialProviderCredential, IConnectableCredentialProviderCredential, ICredentialProviderCredential
    {
        /// <summary>
        /// Static, so every instance shares one lock; it guards the write to the provider's static
        /// timestamp in ValidateLogonAsync.
        /// </summary>
        private static readonly object _lock = new();
        /// <summary>
        /// Size value handed to Common.DrawGrid each time the PIN grid bitmap is drawn.
        /// </summary>
        private const int GridDefaultSize = 200;
        private string _sid;
        /// <summary>
        /// Set by Connect and ConnectAsync. When it is non-empty, GetSerialization returns it as
        /// status text instead of a credential; null or empty lets serialization go ahead.
        /// </summary>
        private string _errorMessage;
        private UserSettings _userSettings;
        /// <summary>
        /// Password used by the last serialization: GetSerialization stores a typed one here, and
        /// ValidateLogonAsync stores the one the service returns. ReportResult reads it to seed the
        /// password-change flow and to save it in the vault after a success.
        /// </summary>
        private string _password;
        /// <summary>
        /// Set by ValidateLogonAsync after a valid code when the service reports that pattern or
        /// PIN setup applies. GetSerialization shows the matching dialog once and then clears both
        /// flags.
        /// </summary>
        private bool _showSetPatternForm;
        private bool _showSetPinForm;
        /// <summary>
        /// Counts send-token clicks on this credential, so the link text can show how many codes
        /// were requested.
        /// </summary>
        private int _tokensSent;
        /// <summary>
        /// Raw text of the username field as captured by SetStringValue. GetUsername uses it only
        /// when the tile lacks a sid or full name.
        /// </summary>
        private string _usernameEntry;
        private string _fullUserName;
        private string _defaultDomain;
        /// <summary>
        /// Turns true on the first logon failure while passwordless sign-in is enabled. The
        /// fallback to password entry therefore happens once, and a later success saves the typed
        /// password to the vault.
        /// </summary>
        private bool _overridePasswordless;
        /// <summary>
        /// Fixed at construction from the user settings. These flags pick which deviceless values
        /// RefreshDevicelessValues is asked to refresh.
        /// </summary>
        private bool _isGrid;
        private bool _isPhrase;
        /// <summary>
        /// Last grid bitmap drawn; it stays in this field while an HBITMAP made from it goes to the
        /// host.
        /// </summary>
        private System.Drawing.Bitmap _gridBmp;
        /// <summary>
        /// Grid cap from the previous GetBitmapValue call, compared so that an unchanged cap is not
        /// redrawn. It starts null, so the first call always draws.
        /// </summary>
        private string _lastCap;
        private DateTime _lastCapDate = DateTime.MinValue;
        /// <summary>
        /// sid and fullUserName are null for an other-user tile, and GetUsername returns the full
        /// name only when both are set. DevicelessProduct 1 selects the grid, 2 the phrase, and any
        /// other value neither.
        /// </summary>
        public MfaLogonCredential(CredentialView view, string sid, string fullUserName, List<string> displayGroups, string focusField, UserSettings userSettings, string defaultDomain) : base(view, sid, displayGroups, focusField)
        {
            this._sid = sid;
            this._fullUserName = fullUserName;
            this._userSettings = userSettings;
            this._defaultDomain = defaultDomain;
            this._isGrid = (this._userSettings.DevicelessProduct == 1);
            this._isPhrase = (this._userSettings.DevicelessProduct == 2);
            
        }
        /// <summary>
        /// Handles only the imgPinGrid field; every other field id goes to the base tile icon. The
        /// grid is drawn from a cap the service generates for the resolved username. Failures are
        /// logged and returned as E_NOTIMPL with a null handle rather than thrown.
        /// </summary>
        public override int GetBitmapValue(uint dwFieldID, out IntPtr phbmp)
        {
            Common.Log.AddHeader1("GetBitmapValue (MfaLogonCredential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", true, "GetBitmapValue");

            // The view's provider is assumed to be this product's provider type; the cast throws
            // otherwise, before any try block can catch it.
            var provider = (FenrirexProvider)View.Provider;
            // List fields and types for debugging
            try
            {
                // Logging only: an out-of-range id or any other failure here is caught and does
                // not affect the bitmap returned below.
                var descriptor = View.GetFields()[(int)dwFieldID];
                Common.Log.AddText($"Got GUID field type for field: {descriptor.Descriptor.guidFieldType}", true, nameof(GetBitmapValue));
            }
            catch(Exception ex) { Common.Log.AddText($"Exception getting field guid type: {ex}", true, nameof(GetBitmapValue)); }

            if (View.GetFieldIndex("imgPinGrid") == dwFieldID)
            {
                Common.Log.AddText($"Policy.DevicelessProduct: {provider.Policy.DevicelessProduct}", true, nameof(GetBitmapValue));
                // The switch read here is the provider's policy, not the per-user _isGrid flag set
                // in the constructor.
                if (provider.Policy.DevicelessProduct == 1) // PINgrid
                {
                    Common.Log.AddText("PINgrid Deviceless is enabled.", true, nameof(GetBitmapValue));
                    try
                    {
                        var username = GetUsername();
                        var cap = "";
                        // The pipe is checked before use, so an unavailable service ends in the
                        // logged E_NOTIMPL path instead of a null dereference.
                        if (provider.NamedPipe == null)
                        {
                            throw new ApplicationException("NamedPipe object is null. Service may not be available.");
                        }
                        // With no username yet the cap stays empty, and a grid is still drawn for
                        // the empty cap.
                        if (!string.IsNullOrEmpty(username))
                        {
                            Common.Log.AddText("Getting cap for username: " + username, true, nameof(GetBitmapValue));
                            cap = provider.NamedPipe.GenerateGridCap(username);
                        }
                        
                        //Check if cap has changed.
                        if(_lastCap != null && cap == _lastCap)
                        {
                            Common.Log.AddText("Cap has not changed, returning null pointer.", true, nameof(GetBitmapValue));
                            phbmp = IntPtr.Zero;
                            return HRESULT.S_OK;
                        }
                        _lastCap = cap;
                        // The timestamp is refreshed only for a real cap, so a draw with an empty
                        // username leaves it untouched.
                        if (!string.IsNullOrEmpty(cap))
                        {
                            _lastCapDate = DateTime.Now;
                        }


                        Common.Log.AddText("Getting grid bitmap for cap: " + cap, true, nameof(GetBitmapValue));
                        _gridBmp = Common.DrawGrid(provider, cap, GridDefaultSize);
                        
                        if (_gridBmp == null)
                        {
                            throw new ApplicationException("Grid was not generated.");
                        }
                        Common.Log.AddText($"Received bitmap with width: {_gridBmp.Width}, height: {_gridBmp.Height}", true, nameof(GetBitmapValue));
                        // GetHbitmap creates a new GDI bitmap handle from the managed bitmap on
                        // each call that reaches this line.
                        phbmp = _gridBmp.GetHbitmap();
                        Common.Log.AddText("Set bitmap pointer, returning ok.", true, nameof(GetBitmapValue));
                        return HRESULT.S_OK;
                    }
                    catch (Exception ex)
                    {
                        Common.Log.AddText($"Exception getting grid bitmap. {ex}", true, nameof(GetBitmapValue));
                        phbmp = IntPtr.Zero;
                        return HRESULT.E_NOTIMPL;
                    }
                }
                else
                {
                    Common.Log.AddText("PINgrid Deviceless is NOT enabled. Returning not implemented.", true, nameof(GetBitmapValue));
                    phbmp = IntPtr.Zero;
                    return HRESULT.E_NOTIMPL;
                }
            }
            else
            {
                Common.Log.AddText("Getting underlying tile icon.", true, nameof(GetBitmapValue));
                return base.GetBitmapValue(dwFieldID, out phbmp);
            }
        }
        /// <summary>
        /// Handles the phrase, user-description and two expiry labels itself and passes every other
        /// field to the base class. A null named pipe is raised as an exception, so the catch turns
        /// it into E_NOTIMPL with an empty string.
        /// </summary>
        public override int GetStringValue(uint dwFieldID, out string ppsz)
        {
            Common.Log.AddHeader1("GetStringValue (MfaLogonCredential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", true, nameof(GetStringValue));
            // The same provider cast as in GetBitmapValue; it runs before any try block.
            var provider = (FenrirexProvider)View.Provider;
            //Check the phrase label
            if (View.GetFieldIndex("lblPinPhrase") == dwFieldID)
            {
                Common.Log.AddText($"Policy.DevicelessProduct: {provider.Policy.DevicelessProduct}", true, nameof(GetStringValue));
                if (provider.Policy.DevicelessProduct == 2) // PINphrase
                {
                    Common.Log.AddText("PINphrase Deviceless is enabled.", true, nameof(GetStringValue));
                    try
                    {
                        // A configured fixed question takes precedence and needs neither a
                        // username nor the service.
                        if(!string.IsNullOrEmpty(this._userSettings.FixedPinPhraseQuestion))
                        {
                            Common.Log.AddText("Returning fixed pin phrase question.", true, nameof(GetStringValue));
                            ppsz = this._userSettings.FixedPinPhraseQuestion;
                            return HRESULT.S_OK;
                        }

                        var username = GetUsername();
                        // Returning S_OK with an empty string keeps the label blank until a
                        // username is known, instead of reporting an error.
                        if(string.IsNullOrEmpty(username))
                        {
                            Common.Log.AddText("Username is null. Returning empty string.", true, nameof(GetStringValue));
                            ppsz = "";
                            return HRESULT.S_OK;
                        }
                        if (provider.NamedPipe == null)
                        {
                            throw new ApplicationException("NamedPipe object is null. Service may not be available.");
                        }
                        Common.Log.AddText("Getting phrase from service", true, nameof(GetStringValue));
                        var phrase = provider.NamedPipe.GeneratePhrase(username);
                        // A null phrase is raised as an exception, so the catch returns E_NOTIMPL.
                        // An empty phrase is still accepted and returned.
                        if(phrase == null)
                        {
                            throw new ApplicationException("No phrase was returned from the service.");
                        }
                        
                        _lastCapDate = DateTime.Now;
                        ppsz = phrase;
                        return HRESULT.S_OK;
                    }
                    catch (Exception ex)
                    {
                        Common.Log.AddText($"Exception getting phrase. {ex}", true, nameof(GetStringValue));
                        ppsz = string.Empty;
                        return HRESULT.E_NOTIMPL;
                    }
                }
                else
                {
                    // With the phrase disabled this label is blanked with S_OK, while the grid
                    // getter returns E_NOTIMPL for its own disabled case.
                    Common.Log.AddText("PINphrase Deviceless is NOT enabled. Returning empty string and S_OK.", true, nameof(GetStringValue));
                    ppsz = string.Empty;
                    return HRESULT.S_OK;
                }
            }
            //Check the user description label
            if (View.GetFieldIndex("lblUserDescription") == dwFieldID)
            {
                try
                {
                    // A null full name marks an other-user tile, which shows the generic
                    // other-account text.
                    ppsz = this._fullUserName == null ? Resource.OtherAccount : this._fullUserName;
                    return HRESULT.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception getting user description label. {ex}", true, nameof(GetStringValue));
                    ppsz = string.Empty;
                    return HRESULT.E_NOTIMPL;
                }
            }
            // Both expiry labels share the username and pipe checks, and the inner tests pick the
            // service call. Days map to text like this: 5 gives the days text with {days} replaced
            // by 5, 0 gives the today text, and a negative value or anything from 999 upward keeps
            // the expired text.
            if (View.GetFieldIndex("lblAccountExpiry") == dwFieldID || View.GetFieldIndex("lblPasswordExpiry") == dwFieldID)
            {
                Common.Log.AddText("Getting password expiry and account expiry label text", true, nameof(GetStringValue));
                try
                {
                    var username = GetUsername();
                    if (string.IsNullOrEmpty(username))
                    {
                        Common.Log.AddText("Username is null. Returning empty string.", true, nameof(GetStringValue));
                        ppsz = "";
                        return HRESULT.S_OK;
                    }
                    if (provider.NamedPipe == null)
                    {
                        throw new ApplicationException("NamedPipe object is null. Service may not be available.");
                    }

                    // Only one of the two inner tests can match, because the outer test already
                    // limited dwFieldID to these two labels.
                    if (View.GetFieldIndex("lblAccountExpiry") == dwFieldID)
                    {
                        var expiryDays = provider.NamedPipe.GetAccountExpiryDays(username);
                        Common.Log.AddText($"Named pipe GetAccountExpiryDays return value: {expiryDays}", true, nameof(GetStringValue));
                        ppsz = Resource.AccountExpired;
                        if (expiryDays > 0 && expiryDays < 999)
                        {
                            ppsz = Resource.AccountExpireDays.Replace("{days}", expiryDays.ToString());
                        }
                        else if (expiryDays == 0)
                        {
                            ppsz = Resource.AccountExpireToday;
                        }
                        return HRESULT.S_OK;
                    }

                    if(View.GetFieldIndex("lblPasswordExpiry") == dwFieldID)
                    {
                        Common.Log.AddText("Getting password expiry days from service.", true, nameof(GetStringValue));
                        var expiryDays = provider.NamedPipe.GetPasswordExpiryDays(username);
                        Common.Log.AddText($"Named pipe GetPasswordExpiryDays return value: {expiryDays}", true, nameof(GetStringValue));
                        ppsz = Resource.PasswordExpired;
                        if (expiryDays > 0 && expiryDays < 999)
                        {
                            ppsz = Resource.PasswordExpireDays.Replace("{days}", expiryDays.ToString());
                        }
                        else if (expiryDays == 0)
                        {
                            ppsz = Resource.PasswordExpireToday;
                        }
                        return HRESULT.S_OK;
                    }
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception getting expiry text. {ex}", true, nameof(GetStringValue));
                    ppsz = string.Empty;
                    return HRESULT.E_NOTIMPL;
                }
            }
            return base.GetStringValue(dwFieldID, out ppsz);
        }
        /// <summary>
        /// Captures the typed username so GetUsername can resolve it later, then forwards every
        /// value to the base class so its field store still sees it. A failure in the index lookup
        /// is only logged.
        /// </summary>
        public override int SetStringValue(uint dwFieldID, string psz)
        {
            Common.Log.AddHeader1("SetStringValue (MfaLogonCredential)");
            try
            {
                if (View.GetFieldIndex("txtUsername") == dwFieldID)
                {
                    this._usernameEntry = psz;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception getting txtUsername. {ex}", true, nameof(SetStringValue));
            }
            return base.SetStringValue(dwFieldID, psz);
        }
        /// <summary>
        /// Handles three links: send-token, refresh-grid and refresh-phrase. Send-token returns
        /// directly. The refresh branches fall through to the base handler after updating fields,
        /// as does any other link.
        /// </summary>
        public override int CommandLinkClicked(uint dwFieldID)
        {
            Common.Log.AddHeader1("CommandLinkClicked (MfaLogonCredential)");
            Common.Log.AddText($"Command Link clicked for dwFieldID: {dwFieldID}", true, nameof(CommandLinkClicked));

            //Check if a one-time-code send link was clicked
            if (View.GetFieldIndex("cmdSendToken") == dwFieldID)
            {
                try
                {
                    // Without a resolvable username no token can be sent, so the click is reported
                    // as E_NOTIMPL.
                    var username = this.GetUsername();
                    if (string.IsNullOrEmpty(username))
                    {
                        Common.Log.AddText("Username is null. Returning not implemented.", true, nameof(CommandLinkClicked));
                        return HRESULT.E_NOTIMPL;
                    }
                    var provider = (FenrirexProvider)View.Provider;
                    Common.Log.AddText("Sending realtime token", true, nameof(CommandLinkClicked));
                    // A null NamedPipe throws here and the catch returns E_NOTIMPL. The send
                    // result is only logged and changes neither the counter nor the label.
                    int tokenSendResult = provider.NamedPipe.SendRealTimeToken(username);
                    _tokensSent++;
                    Common.Log.AddText($"Got response from sending token: {tokenSendResult}", true, nameof(CommandLinkClicked));

                    ICredentialProviderCredentialEvents2 cpce = this.GetCredentialEvents();
                    // Field changes are batched between BeginFieldUpdates and EndFieldUpdates, so
                    // the host applies them together.
                    cpce.BeginFieldUpdates();
                    // Example: the first click shows the plain resend text, and the third shows it
                    // followed by (3). The code entry field is then shown on the selected tile.
                    cpce.SetFieldString(this, dwFieldID, _tokensSent == 1 ? Resource.ResendToken : $"{Resource.ResendToken} ({_tokensSent})");
                    uint fieldId = (uint)View.GetFieldIndex("txtOneTimeCode");
                    cpce.SetFieldState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE);
                    cpce.EndFieldUpdates();

                    return HRESULT.S_OK;

                }
                catch(Exception ex)
                {
                    Common.Log.AddText($"Exception processing Send token command link. {ex}", true, nameof(CommandLinkClicked));
                    return HRESULT.E_NOTIMPL;
                }

            }
            else
            {
                if (View.GetFieldIndex("cmdRefreshGrid") == dwFieldID)
                {
                    try
                    {
                        var username = GetUsername();
                        // With no username this branch does nothing and falls through to the base
                        // handler.
                        if (!string.IsNullOrEmpty(username))
                        {
                            ICredentialProviderCredentialEvents2 cpce = GetCredentialEvents();
                            cpce.BeginFieldUpdates();
                            // Asks for the grid only (grid flag true, phrase flag false), then
                            // makes the grid image and the code field visible.
                            RefreshDevicelessValues(cpce, true, false);
                            uint fieldId = (uint)View.GetFieldIndex("imgPinGrid");
                            cpce.SetFieldState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE);
                            fieldId = (uint)View.GetFieldIndex("txtOneTimeCode");
                            cpce.SetFieldState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE);
                            cpce.EndFieldUpdates();
                        }
                    }
                    catch (Exception ex)
                    {
                        Common.Log.AddText($"Exception processing Refresh grid command link. {ex}", true, nameof(CommandLinkClicked));
                        return HRESULT.E_NOTIMPL;
                    }
                }
                else if (View.GetFieldIndex("cmdRefreshPhrase") == dwFieldID)
                {
                    try
                    {
                        var username = GetUsername();
                        if (!string.IsNullOrEmpty(username))
                        {
                            uint fieldId = (uint)View.GetFieldIndex("lblPinPhrase");
                            ICredentialProviderCredentialEvents2 cpce = GetCredentialEvents();
                            // Reuses this class's GetStringValue for the phrase label, which
                            // fetches a fresh phrase or returns the fixed question. On failure it
                            // yields an empty string, which is still pushed to the label.
                            int result = GetStringValue(fieldId, out var phrase);
                            Common.Log.AddText($"Got result: {result} and phrase: {phrase}", true, nameof(CommandLinkClicked));

                            Common.Log.AddText($"Setting phrase for field: {fieldId}.", true, nameof(CommandLinkClicked));
                            cpce.BeginFieldUpdates();
                            cpce.SetFieldState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE);
                            result = cpce.SetFieldString(this, fieldId, phrase);
                            cpce.EndFieldUpdates();
                            Common.Log.AddText($"Got result: {result}", true, nameof(CommandLinkClicked));
                        }
                    }
                    catch (Exception ex)
                    {
                        Common.Log.AddText($"Exception processing Refresh grid command link. {ex}", true, nameof(CommandLinkClicked));
                        return HRESULT.E_NOTIMPL;
                    }
                }
            }
            return base.CommandLinkClicked(dwFieldID);
        }
        /// <summary>
        /// Each time the tile is selected with a known username, the timestamp is reset and the
        /// deviceless values are refreshed for whichever of grid or phrase the user settings chose.
        /// </summary>
        public override int SetSelected(out int pbAutoLogon)
        {
            Common.Log.AddHeader1("SetSelected (MfaLogonCredential)");
            
            if (!string.IsNullOrEmpty(GetUsername()))
            {
                _lastCapDate = DateTime.MinValue;
                RefreshDevicelessValues(null, _isGrid, _isPhrase);
            }
            return base.SetSelected(out pbAutoLogon);
        }
        /// <summary>
        /// Leaving the tile puts a provider that is in any non-default mode, such as the reset
        /// modes set by ReportResult, back to default and advises a credential change. The base
        /// class is not called, and S_OK is returned even if this fails.
        /// </summary>
        public override int SetDeselected()
        {
            Common.Log.AddHeader1("SetDeselected (MfaLogonCredential)");
            try
            {
                var provider = (FenrirexProvider)View.Provider;
                // Advising only on a real mode change avoids a credential-change notification on
                // every deselection.
                if ((int)provider.Mode != (int)ProviderMode.Default)
                {
                    Common.Log.AddText($"Setting provider mode back to ProviderMode. Default from {provider.Mode}", true, nameof(SetDeselected));
                    provider.Mode = ProviderMode.Default;
                    Common.Log.AddText("Advising that credentials have changed.", true, nameof(SetDeselected));
                    provider.AdviseCredentialsChanged();
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"An exception occured during credential deselection. {ex}", true, nameof(SetDeselected));
            }
            return HRESULT.S_OK;
        }
        /// <summary>
        /// The base call fills the status text and icon first. This method then reacts to three
        /// outcomes and always returns S_OK.
        /// </summary>
        public override int ReportResult(int ntsStatus, int ntsSubstatus, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("ReportResult (MfaLogonCredential)");
            base.ReportResult(ntsStatus, ntsSubstatus, out ppszOptionalStatusText, out pcpsiOptionalStatusIcon);
            // Logon failure with passwordless sign-in enabled, first time only: the password field
            // is shown and focused, the code and username fields lose focus, and the deviceless
            // values are refreshed, so the next attempt uses a typed password.
            if (ntsStatus == CredentialProviderCredential.STATUS_LOGON_FAILURE)
            {
                Common.Log.AddText("Got logon failure.", true, nameof(ReportResult));
                if (_userSettings.EnableADPasswordless && !this._overridePasswordless)
                {
                    Common.Log.AddText("Overriding passwordless.", true, nameof(ReportResult));
                    this._overridePasswordless = true;
                    var cpce = GetCredentialEvents();
                    cpce.BeginFieldUpdates();
                    this.SetFocusField("txtPassword");
                    uint fieldId = (uint)View.GetFieldIndex("txtPassword");
                    cpce.SetFieldState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE);
                    cpce.SetFieldInteractiveState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED);
                    fieldId = (uint)View.GetFieldIndex("txtOneTimeCode");
                    cpce.SetFieldInteractiveState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE);
                    fieldId = (uint)View.GetFieldIndex("txtUsername");
                    cpce.SetFieldInteractiveState(this, fieldId, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE);
                    RefreshDevicelessValues(cpce, this._isGrid, this._isPhrase);
                    cpce.EndFieldUpdates();
                }
            }
            else if (ntsStatus == CredentialProviderCredential.STATUS_PASSWORD_MUST_CHANGE) // The password has expired and must be changed.
            {
                Common.Log.AddText("Underlying password must change. Advise the provider to reload in password change mode.", true, nameof(ReportResult));
                var mfaView = (MfaLogonView)View;
                var provider = (FenrirexProvider)mfaView.Provider;
                // Password expired: the sid is made the view's default credential, the provider is
                // switched to a password-reset mode and given the old password, and credentials
                // are re-advised.
                mfaView.SetDefaultCredential(_sid);
                provider.Mode = ProviderMode.PasswordResetLogon;
                // With no sid (an other-user tile) there is no stored account, so the typed
                // username goes to the provider and the mode becomes the other-user variant.
                if (string.IsNullOrEmpty(this._sid))
                {
                    Common.Log.AddText("Sid is not set. Copying username to provider and setting mode to PasswordResetLogonOther.", true, nameof(ReportResult));
                    provider.Mode = ProviderMode.PasswordResetLogonOther;
                    Dictionary<int, string> results = this.GetFieldValues();
                    var index = View.GetFieldIndex("txtUsername");
                    // Reads the raw username field rather than the GetUsername result, so no
                    // default domain is added. The field index has to be present in the values, or
                    // the indexer throws.
                    provider.OtherUsername = results[index];
                    Common.Log.AddText($"Set provider.OtherUsername to {provider.OtherUsername}.", true, nameof(ReportResult));
                }

                Common.Log.AddText($"Setting old password to '{Logfile.FormatPassword(this._password, "Windows Desktop Agent")}' and advising credential change.", true, nameof(ReportResult));
                // _password holds whatever the last GetSerialization used, typed or taken from the
                // vault.
                provider.OldPassword = this._password;
                provider.AdviseCredentialsChanged();
            }
            else if (ntsStatus == HRESULT.S_OK)
            {
                Common.Log.AddText("Got logon success.", true, nameof(ReportResult));
                Common.Log.AddText($"_userSettings.ShowADInput= {_userSettings.ShowADInput},  _overridePasswordless={_overridePasswordless}", true, nameof(ReportResult));
                // Success: the username is resolved again here, and the vault save runs only when
                // it is non-empty.
                var username = this.GetUsername();
                Common.Log.AddText($"username= {username} ", true, nameof(ReportResult));
                
                if (!string.IsNullOrEmpty(username))
                {
                    // The vault save is attempted only when the AD password input is shown or the
                    // passwordless fallback was triggered. A failure is logged and does not change
                    // the S_OK result.
                    if (_userSettings.ShowADInput || this._overridePasswordless)
                    {
                        Common.Log.AddText("Saving password in vault.", true, nameof(ReportResult));
                        try
                        {
                            int result = ((FenrirexProvider)((MfaLogonView)this.View).Provider).NamedPipe.SaveVaultAdPassword(username, this._password);
                            Common.Log.AddText($"Got result from SaveVaultAdPassword set to: {result}", true, nameof(ReportResult));
                        }
                        catch (Exception ex)
                        {
                            Common.Log.AddText($"Exception saving password to vault: {ex}", true, nameof(ReportResult));
                        }
                    }
                }
            }



            return HRESULT.S_OK;
        }
        /// <summary>
        /// Builds the logon buffer from the state Connect left. Order: optional setup dialogs, then
        /// any stored error, then password choice, username splitting and packing. Any exception,
        /// or HasFields being false, ends in the final not-finished response with S_OK.
        /// </summary>
        public override int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("GetSerialization (MfaLogonCredential)");
            var mfaView = ((MfaLogonView)View);
            Common.Log.AddText($"hasFields: {HasFields()}", true, nameof(GetSerialization));
            if (HasFields()) // Ensure the credential has non-zero count non-null items.
            {
                try
                {
                    //Show the setpattern or setpin form
                    if (this._showSetPatternForm || this._showSetPinForm)
                    {
                        Common.Log.AddText("Showing Pattern or Otc Pin change forms.", true, nameof(GetSerialization));
                        var dr = (bool?)null;
                        var dr2 = (bool?)null;
                        // A dialog that is not required counts as succeeded, so only a shown
                        // dialog that is cancelled or fails can stop the logon.
                        var setPatternResult = !this._showSetPatternForm;
                        var setPinResult = !this._showSetPinForm;
                        try
                        {
                            Common.Log.AddText("Getting parent handle", true, nameof(GetSerialization));
                            var parentWindow = GetWindowHandle();
                            var provider = (FenrirexProvider)View.Provider;
                            // Resolved before the dialogs open, so both dialogs work on the same
                            // username.
                            var dialogUsername = GetUsername();
                            // The dialogs (WPF) are shown from a function of their own, so that
                            // the rest of GetSerialization runs where WPF cannot be loaded.
                            void ShowDialogs()
                            {
                            try
                            {
                                if (this._showSetPatternForm)
                                {
                                    Common.Log.AddText("Showing SetPatternDialog.", true, nameof(GetSerialization));
                                    SetPatternDialog sd = new SetPatternDialog(dialogUsername, provider.NamedPipe);
                                    new WindowInteropHelper(sd).Owner = parentWindow;
                                    // Disabling the owner window makes the dialog modal over the
                                    // logon UI, and the finally block re-enables it even if a
                                    // dialog throws.
                                    PInvoke.EnableWindow(parentWindow, false);
                                    Common.Log.AddText("Showing Pattern Dialog", true, nameof(GetSerialization));
                                    // ShowDialog returns null or false when the dialog closes
                                    // without confirming, and both count as failure.
                                    dr = sd.ShowDialog();
                                    Common.Log.AddText($"Pattern Dialog returned: {(dr.HasValue ? dr.Value.ToString() : "null")}", true, nameof(GetSerialization));
                                    setPatternResult = (dr.HasValue && dr.Value);
                                }
                                if(this._showSetPinForm)
                                {
                                    Common.Log.AddText("Showing SetPinDialog.", true, nameof(GetSerialization));
                                    SetPinDialog sd = new SetPinDialog(dialogUsername, provider.NamedPipe);
                                    new WindowInteropHelper(sd).Owner = parentWindow;
                                    PInvoke.EnableWindow(parentWindow, false);
                                    Common.Log.AddText("Showing Pin Dialog", true, nameof(GetSerialization));
                                    dr2 = sd.ShowDialog();
                                    Common.Log.AddText($"Pin Dialog returned: {(dr2.HasValue ? dr2.Value.ToString() : "null")}", true, nameof(GetSerialization));
                                    setPinResult = (dr2.HasValue && dr2.Value);
                                }
                            }
                            finally
                            {
                                PInvoke.EnableWindow(parentWindow, true);
                            }
                            }
                            ShowDialogs();
                        }
                        catch (Exception ex)
                        {
                            Common.Log.AddText($"Exception displaying dialog window: {ex}", true, nameof(GetSerialization));
                        }
                        // The flags are cleared whatever the outcome, so the dialogs appear only
                        // once per valid code check.
                        this._showSetPatternForm = false;
                        this._showSetPinForm = false;

                        // Example: if the pattern dialog is shown and cancelled, setPatternResult
                        // stays false, so no credential is returned (response value 0) and the
                        // tile stays up with refreshed deviceless values.
                        if(!setPatternResult || !setPinResult)
                        {
                            Common.Log.AddText("Pattern Dialog or Pin Dialog returned false, so refresh any deviceless tokens and redisplay credential.", true, nameof(GetSerialization));
                            RefreshDevicelessValues(null, this._isGrid, this._isPhrase);
                            pcpgsr = 0;
                            pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION() { ulAuthenticationPackage = 1234 };
                            ppszOptionalStatusText = "";
                            pcpsiOptionalStatusIcon = 0;
                            return HRESULT.S_OK;
                        }
                    }

                    // An error left by Connect or ConnectAsync is returned as status text with the
                    // error icon and no credential.
                    if (!string.IsNullOrEmpty(this._errorMessage))
                    {
                        Common.Log.AddText($"Found error message: {this._errorMessage}", true, nameof(GetSerialization));
                        pcpgsr = 0;
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION() { ulAuthenticationPackage = 1234 };
                        ppszOptionalStatusText = this._errorMessage;
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_ERROR;
                        return HRESULT.S_OK;
                    }
                    Common.Log.AddText("Try serialise the credential now", true, nameof(GetSerialization));
                    // Only fields that hold values appear in this dictionary, so checking for a
                    // key is how an empty or hidden field is detected.
                    Dictionary<int, string> results = this.GetFieldValues();
                    
                    //Get password
                    var passwordIndex = mfaView.GetFieldIndex("txtPassword");
                    string clearPassword = "";
                    // A typed password wins and is kept in _password for ReportResult. Otherwise
                    // the password the service returned during validation is used when the
                    // settings say a vault password exists. With neither, an empty password is
                    // serialised.
                    if (results.ContainsKey(passwordIndex))
                    {
                        clearPassword = results[passwordIndex];
                        this._password = clearPassword;
                        Common.Log.AddText("Using password from user entry.", true, nameof(GetSerialization));
                    }
                    else if (this._userSettings.ValidSSOADPasswordExists)
                    {
                        clearPassword = this._password;
                        Common.Log.AddText("Using password from vault..", true, nameof(GetSerialization));
                    }

                    Common.Log.AddText($"Got password {Logfile.FormatPassword(clearPassword, "Windows Desktop Agent")} to serialize...", true, nameof(GetSerialization));
                    Common.Log.AddText("Preparing to serialise credential...", true, nameof(GetSerialization));
                    pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_RETURN_CREDENTIAL_FINISHED;
                    pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();
                    string username = GetUsername();
                    
                    // The usage scenario chooses between the unlock-logon packing and the CredUI
                    // packing below.
                    var cpus = mfaView.Provider.GetCurrentUsage();
                    Common.Log.AddText($"Using username: {username}, password {Logfile.FormatPassword(clearPassword, "Windows Desktop Agent")}, usage: {cpus}", true, nameof(GetSerialization));

                    string domain = "";
                    string usernameWithoutDomain = "";
                    if (username.Contains("@"))
                    {
                        Common.Log.AddText("UPN format detected.", true, nameof(GetSerialization));
                        string[] userDomainParts = username.Split('@');
                        
                        domain = userDomainParts[1];
                        usernameWithoutDomain = userDomainParts[0];
                    }
                    else if (username.Contains(@"\"))
                    {
                        Common.Log.AddText(@"Domain\Username format detected.", true, nameof(GetSerialization));
                        string[] userDomainParts = username.Split('\\');
                        
                        domain = userDomainParts[0];
                        usernameWithoutDomain = userDomainParts[1];
                    }
                    else
                    {
                        usernameWithoutDomain = username;
                        domain = ActiveDirectoryTools.GetComputerNetBiosName();
                    }
                    // Every scenario except CredUI is serialised as an interactive unlock logon.
                    if (cpus != _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI)
                    {
                        Common.Log.AddText($"Calling KerbInteractiveUnlockLogonInit with domain: {domain}, user: {usernameWithoutDomain}, password {Logfile.FormatPassword(clearPassword, "Windows Desktop Agent")}, usage: {cpus}", true, nameof(GetSerialization));
                        // Init builds the interactive unlock logon structure for the usage
                        // scenario, and Pack flattens it into a byte buffer and reports its length
                        // in inCredSize. Both return codes are only logged.
                        uint ret = SerializationHelper.KerbInteractiveUnlockLogonInit(domain, usernameWithoutDomain, clearPassword, cpus, out var kiul);
                        
                        Common.Log.AddText($"Got KerbInteractiveUnlockLogonInit shadow result {ret}.", true, nameof(GetSerialization));
                        Common.Log.AddText($"Got shadow kiul values with length ({Marshal.SizeOf(kiul)}). {kiul}", true, nameof(GetSerialization));
                        uint inCredSize = 0;
                        ret = SerializationHelper.KerbInteractiveUnlockLogonPack(kiul, out var buffer, ref inCredSize);

                        
                        Common.Log.AddText($"Got KerbInteractiveUnlockLogonPack shadow result {ret}.", true, nameof(GetSerialization));
                        Common.Log.AddText($"Got shadow buffer: -----, inCredSize: {inCredSize}", true, nameof(GetSerialization));
                        // The serialization handed to the host is copied into COM task memory,
                        // which the host owns and frees after use.
                        IntPtr rgbSerialization2 = Marshal.AllocCoTaskMem((int)inCredSize);
                        Marshal.Copy(buffer, 0, rgbSerialization2, (int)inCredSize);


                        // The authentication package id comes from RetrieveNegotiateAuthPackage,
                        // and its return code is only logged.
                        ret = SerializationHelper.RetrieveNegotiateAuthPackage(out var authPackage);
                        Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {ret}.", true, nameof(GetSerialization));
                        Common.Log.AddText($"Got Authentication Package. {authPackage}", true, nameof(GetSerialization));

                        ppszOptionalStatusText = string.Empty;
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                        // The credential provider CLSID marks the serialization as produced by
                        // this provider.
                        pcpcs.clsidCredentialProvider = Guid.Parse(Constants.CredentialProviderComGuid);
                        pcpcs.rgbSerialization = rgbSerialization2;
                        pcpcs.cbSerialization = inCredSize;
                        pcpcs.ulAuthenticationPackage = authPackage;
                        
                        Common.Log.AddText("Returning OK", true, nameof(GetSerialization));
                        return HRESULT.S_OK;
                    }

                    // CredUI path: the whole username, domain included, is packed with
                    // CredPackAuthenticationBuffer. The WOW flag is added only when the host asked
                    // for a buffer for a 32-bit caller.
                    var flags = mfaView.Provider.GetFlags();
                    int flagsVal = 0 | (flags.HasFlag(CredentialFlag.CREDUIWIN_PACK_32_WOW) ? (int)CredentialPackFlags.CRED_PACK_WOW_BUFFER : 0);
                    Common.Log.AddText($"Calling CredPackAuthenticationBuffer with flags: {flagsVal}, domainuser: {username}, password {Logfile.FormatPassword(clearPassword, "Windows Desktop Agent")}", true, nameof(GetSerialization));

                    uint inCredSize3 = 0;
                    uint ret2 = SerializationHelper.CredPackAuthenticationBuffer(flagsVal, username, clearPassword, out var buffer3, ref inCredSize3);
                    Common.Log.AddText($"Got CredPackAuthenticationBuffer result {ret2}.", true, nameof(GetSerialization));
                    Common.Log.AddText($"Got buffer: -----, inCredSize3: {inCredSize3}", true, nameof(GetSerialization));
                    IntPtr rgbSerialization3 = Marshal.AllocCoTaskMem((int)inCredSize3);
                    Marshal.Copy(buffer3, 0, rgbSerialization3, (int)inCredSize3);

                    ret2 = SerializationHelper.RetrieveNegotiateAuthPackage(out var authPackage2);
                    Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {ret2}.", true, nameof(GetSerialization));
                    Common.Log.AddText($"Got Authentication Package. {authPackage2}", true, nameof(GetSerialization));

                    ppszOptionalStatusText = string.Empty;
                    pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;

                    pcpcs.clsidCredentialProvider = Guid.Parse(Constants.CredentialProviderComGuid);
                    pcpcs.rgbSerialization = rgbSerialization3;
                    pcpcs.cbSerialization = inCredSize3;
                    pcpcs.ulAuthenticationPackage = authPackage2;
                   
                    Common.Log.AddText("Returning OK", true, nameof(GetSerialization));
                    return HRESULT.S_OK;
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception message serialising credential: {ex}", true, nameof(GetSerialization));
                }

            }
            // Reached when there are no fields or serialization threw: no credential and no
            // status, but still S_OK.
            Common.Log.AddText("Returing CPGSR_NO_CREDENTIAL_NOT_FINISHED + E_NOTIMPL", true, nameof(GetSerialization));
            pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
            pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();
            ppszOptionalStatusText = string.Empty;
            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;
            return HRESULT.S_OK;
        }

        public override int UnAdvise()
        {
            Common.Log.AddHeader1("UnAdvise (MfaLogonCredential)");
            
            return base.UnAdvise();
        }

        /// <summary>
        /// Checks the field values before the code is validated and leaves _errorMessage for
        /// GetSerialization. It returns S_OK on every path except an exception, which returns
        /// E_NOTIMPL and keeps any earlier message.
        /// </summary>
        public int Connect(IQueryContinueWithStatus pqcws)
        {
            Common.Log.AddHeader1("Connect");

            try
            {
                var view = (MfaLogonView)this.View;
                // With no fields nothing is checked, and _errorMessage keeps its previous value.
                if (!this.HasFields())
                {
                    Common.Log.AddText("No fields found. Returning HRESULT.S_OK", true, nameof(Connect));
                    return HRESULT.S_OK;
                }
                Common.Log.AddText("Getting field values", true, nameof(Connect));
                Dictionary<int, string> results = this.GetFieldValues();

                // A typed password is required unless the settings say a vault password exists.
                if (!_userSettings.ValidSSOADPasswordExists)
                {
                    Common.Log.AddText("Getting Password", true, nameof(Connect));
                    if (!results.ContainsKey(view.GetFieldIndex("txtPassword")))
                    {
                        Common.Log.AddText("Password value not found.", true, nameof(Connect));
                        this._errorMessage = Resource.PasswordNotFound;
                        return HRESULT.S_OK;
                    }
                }

                var provider = (FenrirexProvider)view.Provider;

                var otcIndex = view.GetFieldIndex("txtOneTimeCode");
                Common.Log.AddText($"ServiceOperational {provider.ServiceOperational}", true, nameof(Connect));
                Common.Log.AddText($"DisplayFenrirexControls {this._userSettings.DisplayFenrirexControls}, sid is null: {string.IsNullOrEmpty(this._sid)}", true, nameof(Connect));
                //Normal logon with mfa.
                if(provider.ServiceOperational && this._userSettings.DisplayFenrirexControls && !results.ContainsKey(otcIndex))
                {
                    Common.Log.AddText("OTC value not found.", true, nameof(Connect));
                    this._errorMessage = Resource.OtcNotFound;
                    return HRESULT.S_OK;
                }

                // With the controls hidden no code is checked, and the logon goes through on the
                // password alone.
                if(!this._userSettings.DisplayFenrirexControls)
                {
                    Common.Log.AddText("DisplayFenrirexControls is false. No OTC provided so dont process and return valid.", true, nameof(Connect));
                    this._errorMessage = null;
                    return HRESULT.S_OK;
                }
                Common.Log.AddText("DisplayFenrirexControls is true. Continue.", true, nameof(Connect));
                Common.Log.AddText("Getting OTC", true, nameof(Connect));
                if (!results.ContainsKey(otcIndex))
                {
                    Common.Log.AddText("OTC value not found.", true, nameof(Connect));
                    // Only without the service, which hides the code field: the password alone signs
                    // in, as on a listed user's tile.
                    this._errorMessage = null;
                    return HRESULT.S_OK;
                }
                string otc = results[otcIndex];

                Common.Log.AddText("Calling ConnectAsync", true, nameof(Connect));
                // Blocks on the asynchronous check. Its status loop keeps the host's status text
                // refreshed while this thread waits.
                return this.ConnectAsync(otc, pqcws).GetAwaiter().GetResult();
            }
            catch(Exception ex)
            {
                Common.Log.AddText($"Exception during connect: {ex}", true, nameof(Connect));
                return HRESULT.E_NOTIMPL;
            }

        }
        /// <summary>
        /// Runs the validation alongside fifteen delays of 1 to 15 seconds. The delays only wake
        /// the loop about once a second to refresh the status text and ask the host whether to
        /// continue. Once they are spent, the loop just waits for validation.
        /// </summary>
        public async Task<int> ConnectAsync(string otc, IQueryContinueWithStatus pqcws)
        {
            Common.Log.AddHeader1("ConnectAsync");
            var workTasks = new List<Task>();
            var tokenSource = new CancellationTokenSource();
            int step = 1;
            Task<(bool Valid, LogonReturnCodes ReturnCode)> validateLogonTask = this.ValidateLogonAsync(otc, tokenSource);
            workTasks.Add(validateLogonTask);

            for (int j = 1; j <= 15; j++)
            {
                workTasks.Add(Task.Delay(1000 * j, tokenSource.Token));
            }

            //Set default error
            this._errorMessage = Resource.InvalidOtc;
            while (workTasks.Count > 0)
            {
                pqcws.SetStatusMessage(Resource.ConnectStatus);
                // A cancellation by the host is noticed only when some task finishes, so within
                // about a second during the first fifteen seconds.
                var task = await Task.WhenAny(workTasks);
                int cancelResult = pqcws.QueryContinue();
                Common.Log.AddText($"Got status: {cancelResult}", true, nameof(ConnectAsync));
                // On cancellation the loop stops with the invalid-code message still set, so
                // GetSerialization reports it.
                if (cancelResult != HRESULT.S_OK)
                {
                    Common.Log.AddText("Cancelling from status ....", true, nameof(ConnectAsync));
                    break;
                }
                else
                {
                    //Processing validatetask.
                    if (task == validateLogonTask)
                    {
                        Common.Log.AddText("Got work task", true, nameof(ConnectAsync));
                        // Reading Result rethrows any exception from ValidateLogonAsync, which
                        // leaves ConnectAsync and reaches the catch in Connect.
                        if(validateLogonTask.Result.Valid)
                        {
                            this._errorMessage = null;
                            break;
                        }
                        
                        var logonReturn = validateLogonTask.Result.ReturnCode;
                        // Return codes not listed here keep the invalid-code message. Example:
                        // Blocked gives the blocked-account text. The deviceless values are then
                        // refreshed before the user retries.
                        if(logonReturn == LogonReturnCodes.UsernameIncorrect)
                        {
                            this._errorMessage = Resource.AccountInvalid;
                        } else if(logonReturn == LogonReturnCodes.Blocked)
                        {
                            this._errorMessage = Resource.AccountBlocked;
                        } else if (logonReturn == LogonReturnCodes.Expired)
                        {
                            this._errorMessage = Resource.AccountExpired;
                        } else if (logonReturn == LogonReturnCodes.ServiceOperationalFailed)
                        {
                            this._errorMessage = Resource.ServiceNotAvailable;
                        }

                        //Determine if deviceless.
                        RefreshDevicelessValues(null, this._isGrid, this._isPhrase);

 
                        break;
                    }
                    // A finished delay is removed so WhenAny does not return it again.
                    workTasks.Remove(task);
                    step++;
                }
            }
            // Cancels the delays still pending after a break.
            tokenSource.Cancel();
            return HRESULT.S_OK;
        }

        /// <summary>
        /// Nothing is reset here, so the fields Connect set remain for GetSerialization.
        /// </summary>
        public int Disconnect()
        {
            Common.Log.AddHeader1("Disconnect");
            return HRESULT.S_OK;
        }

        /// <summary>
        /// Asks the service to check the code, using either the passwordless form, which also
        /// returns the AD password, or the plain check. Success and expired-password both count as
        /// valid, and then the service is asked which setup dialogs GetSerialization should show.
        /// </summary>
        public async Task<(bool Valid, LogonReturnCodes ReturnCode)> ValidateLogonAsync(string otc, CancellationTokenSource tokenSource)
        {
            Common.Log.AddHeader1("ValidateLogonAsync");
            var view = (MfaLogonView)this.View;
            var provider = (FenrirexProvider)view.Provider;
            string username = this.GetUsername();
            var returnCode = LogonReturnCodes.ServiceOperationalFailed;
            // Yields once, so ConnectAsync gets the task back and starts its status loop before
            // the blocking pipe calls run.
            await Task.Delay(1);
            Common.Log.AddText($"Checking ValidSSOADPasswordExists: {this._userSettings.ValidSSOADPasswordExists}", true, nameof(ValidateLogonAsync));
            if (this._userSettings.ValidSSOADPasswordExists)
            {
                Common.Log.AddText($"Calling NamedPipe.ValidateUserAdPasswordless with username: {username} and otc: {Logfile.FormatPassword(otc, "Windows Desktop Agent")}", true, nameof(ValidateLogonAsync));
                // The reply is comma-separated: the first part is parsed as a return-code name or
                // number, and the second is stored as the password for GetSerialization. A reply
                // with fewer than two parts throws.
                var vals = provider.NamedPipe.ValidateUserAdPasswordless(username, otc)
                    .Split(',');
                returnCode = (LogonReturnCodes)Enum.Parse(typeof(LogonReturnCodes), vals[0]);
                Common.Log.AddText($"Parsed return code: {returnCode}, password: {Logfile.FormatPassword(vals[1], "Windows Desktop Agent")}", true, nameof(ValidateLogonAsync));
                this._password = vals[1];



                //Detecting CredUI because we need to store the password after validation. 
                //Looks like there's a race condition on windows logon where it doesnt call GetSerialization with the request provided by CredUI.
                string sid;
                // All four conditions must hold: a valid code, the CredUI scenario, an empty
                // password from the service, and GetUserSid returning S_FALSE for this tile.
                if ((returnCode == LogonReturnCodes.Successful || returnCode == LogonReturnCodes.PasswordExpired) && provider.GetCurrentUsage() == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI && string.IsNullOrEmpty(this._password) && this.GetUserSid(out sid) == HRESULT.S_FALSE)
                {
                    Common.Log.AddText("Detected credUI other user. Setting last other user blank password datetime flag.", true, nameof(ValidateLogonAsync));

                    lock (_lock)
                    {
                        FenrirexProvider.LastOtherUserBlankPasswordResult = DateTime.Now;
                    }
                }
            }
            else
            {
                Common.Log.AddText($"Calling NamedPipe.ValidateUser with username: {username} and otc: {Logfile.FormatPassword(otc, "Windows Desktop Agent")}", true, nameof(ValidateLogonAsync));
                var result = provider.NamedPipe.ValidateUser(username, otc);
                // The plain check returns an integer that is cast straight to the return-code
                // enum.
                returnCode = (LogonReturnCodes)result;
                Common.Log.AddText($"Got result: {result} ", true, nameof(ValidateLogonAsync));
            }


            bool valid = returnCode == LogonReturnCodes.Successful || returnCode == LogonReturnCodes.PasswordExpired;
            if (valid)
            {
                // The reply is read as a set of flags, so either dialog, both or neither can be
                // requested.
                ApplicationProviderLibraries changeTech = (ApplicationProviderLibraries)provider.NamedPipe.DetermineChangeTechnology(username);
                if (changeTech.HasFlag(ApplicationProviderLibraries.FenrirexWindowsDesktopAgentSetPattern)) //We can show the SetPattern dialog later.
                {
                    this._showSetPatternForm = true;
                }
                if (changeTech.HasFlag(ApplicationProviderLibraries.FenrirexWindowsDesktopAgentResetAnswers)) //We can show the SetPin dialog later.
                {
                    this._showSetPinForm = true;
                }
            }
            
            return (valid, returnCode);
        }

        /// <summary>
        /// Retrieves the entered username exactly as it has been entered in the provider.
        /// </summary>
        /// <returns></returns>
        private string GetUsername()
        {
            Common.Log.AddHeader2("GetUsername");
            // A listed tile, with both sid and full name set, always uses its full name, whatever
            // was typed.
            if(_sid != null && _fullUserName != null)
            {
                Common.Log.AddText($"Using full username: {_fullUserName} and sid: {_sid}", true, nameof(GetUsername));
                return this._fullUserName;
            }

            var username = this._usernameEntry ?? "";

            var backslashParts = username.Split('\\');
            var atParts = username.Split('@');
            if (backslashParts.Length < 2 && atParts.Length < 2 && !string.IsNullOrEmpty(this._defaultDomain) && !string.IsNullOrEmpty(this._usernameEntry))
            {
                username = this._defaultDomain + "\\" + this._usernameEntry;
            }
            Common.Log.AddText("Returning username: " + username, true, nameof(GetUsername));
            return username;
            
        }
    }
}
