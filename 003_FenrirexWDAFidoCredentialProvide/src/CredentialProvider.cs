/*
 * Base classes for a Windows credential provider, reached by LogonUI through COM interop.
 * CredentialProvider stores the usage scenario and flags from SetUsageScenario and the SIDs and
 * qualified user names from SetUserArray. In GetCredentialCount it asks the subclass for a
 * CredentialView built from them, and field descriptors, field options and credentials are then
 * served from that view. CredentialProviderCredential is one tile: it reads layout, strings,
 * checkbox and combo data from the view, keeps the user's entered values by field index, and uses
 * the events object saved in Advise to show or hide display groups and to get an owner window.
 * Subclasses supply the view, the supported scenarios, the initialisation and GetSerialization.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.FidoCredentialProvider.PropertyKeys;
using Fenrirex.WDA.FidoCredentialProvider.Views;

namespace Fenrirex.WDA.FidoCredentialProvider
{
    /// <summary>
    /// State builds up as LogonUI calls arrive: scenario and flags in SetUsageScenario, accounts in
    /// SetUserArray, and the view in GetCredentialCount. Every descriptor and credential query
    /// reads that last view.
    /// </summary>
    public abstract class CredentialProvider : ICredentialProvider, ICredentialProviderSetUserArray, ICredentialProviderCredentialWithFieldOptions
    {
        // Built-in CLSIDs for credential providers
        public const string CLSID_CDefaultProvider = "6f45dc1e-5384-457a-bc13-2cd81b0d28ed";
        public const string CLSID_CDefaultProviderWin8 = "60b78e88-ead8-445c-9cfd-0b87f74ea6cd";
        public const string CLSID_CSmartCardProviderWin8 = "8fd7e19c-3bf7-489b-a72c-846ab3678c96";
        public const string CLSID_CWinHello4bPinProvider = "D6886603-9D2F-4EB2-B667-1971041FA96B";
        public const string CLSID_CWinHello4bFingerprintProvider = "BEC09223-B018-416D-A0AC-523971B639F5";
        public const string CLSID_CWinHello4bFaceProvider = "8AF662BF-65A0-4D0A-A540-A338A999D36F";
        public const string CLSID_CWinHello4bTrustedSignalProvider = "27FBDB57-B613-4AF2-9D7E-4FA7A66C21AD";
        public const string CLSID_CPicturePasswordProvider = "2135f72a-90b5-4ed3-a7f1-8bb705ac276a";
        public const string CLSID_CIrisProvider = "C885AA15-1764-4293-B82A-0586ADD46B35";
        public const string CLSID_CloudExperienceProvider = "C5D7540A-CD51-453B-B22B-05305BA03F07";
        public const string CLSID_CFido2Provider = "F8A1793B-7873-4046-B2A7-1F318747F427";
        public const string CLSID_CGlobalProtectProvider = "25CA8579-1BD8-469c-B9FC-6AC45A161C18";
        public const string CLSID_CPulseSecureProvider = "07AA0886-CC8D-4e19-A410-1C75AF686E62";
        public const string CLSID_MyIdMultiFactorProvider = "00006d49-0000-0000-b090-00006b0b0000";
        public const string WindowsPasswordProviderComGuid = @"60b78e88-ead8-445c-9cfd-0b87f74ea6cd";

        /// <summary>
        /// _sids and _usernames are filled together by SetUserArray, so index i of one belongs with
        /// index i of the other. Both are cleared on each SetUserArray call and passed as the same
        /// list objects to GetCredentialView.
        /// </summary>
        private readonly List<string> _sids = new List<string>();
        private readonly List<string> _usernames = new List<string>();
        /// <summary>
        /// Sink and context saved by Advise; AdviseCredentialsChanged passes the context back
        /// unchanged.
        /// </summary>
        private ICredentialProviderEvents _pcpe;
        private ulong _upAdviseContext;
        private CredentialView _view;
        private _CREDENTIAL_PROVIDER_USAGE_SCENARIO _cpus;
        private CredentialFlag _flags;
        private CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS _accountOptions;


        protected abstract CredentialView GetCredentialView(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags, List<string> sids, List<string> usernames);
        protected abstract bool IsSupported(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags);
        protected abstract void Initialize(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags);

        /// <summary>
        /// The scenario and flags are stored before the support check. A rejected scenario returns
        /// E_NOTIMPL and skips Initialize, but GetCurrentUsage and GetFlags still report the
        /// rejected values.
        /// </summary>
        public virtual int SetUsageScenario(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, uint dwFlags)
        {
            Common.Log.AddHeader1("SetUsageScenario");
            Common.Log.AddText($"cpus: {cpus}; dwFlags: {dwFlags}", true, "SetUsageScenario");

            _cpus = cpus;
            // Cast without validation, so flag bits that CredentialFlag does not name are carried
            // through as they are.
            _flags = (CredentialFlag)dwFlags;

            if (IsSupported(cpus, _flags) == false)
                return (int)HRESULT.E_NOTIMPL;

            Initialize(cpus, _flags);

            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// Logs the authentication package and accepts any serialization without storing it.
        /// </summary>
        public virtual int SetSerialization(ref _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs)
        {
            Common.Log.AddHeader1("SetSerialization");
            Common.Log.AddText($"ulAuthenticationPackage: {pcpcs.ulAuthenticationPackage}", true, "SetSerialization");
            return (int)HRESULT.S_OK;
        }

        public virtual int Advise(ICredentialProviderEvents pcpe, ulong upAdviseContext)
        {
            Common.Log.AddHeader1("Advise");
            Common.Log.AddText($"upAdviseContext: {upAdviseContext}", true, "Advise");

            // A null sink leaves any earlier sink and context in place, and the call still returns
            // S_OK.
            if (pcpe != null)
            {
                _pcpe = pcpe;
                _upAdviseContext = upAdviseContext;
                Marshal.AddRef(Marshal.GetIUnknownForObject(pcpe));
            }
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// Dropping the sink makes later AdviseCredentialsChanged calls do nothing. UnAdvise is
        /// forwarded to the view only if GetCredentialCount has made one, and _view itself is kept.
        /// </summary>
        public virtual int UnAdvise()
        {
            Common.Log.AddHeader1("UnAdvise");
            if (_pcpe != null)
            {
                _pcpe = null;
            }

            if (_view != null)
            {
                _view.UnAdvise();
            }
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// LogonUI answers CredentialsChanged by enumerating again, which rebuilds _view through
        /// GetCredentialCount. Before Advise or after UnAdvise this does nothing.
        /// </summary>
        public virtual void AdviseCredentialsChanged()
        {
            if (_pcpe != null)
            {
                _pcpe.CredentialsChanged(_upAdviseContext);
            }
        }

        public virtual CredentialFlag GetFlags()
        {
            return _flags;
        }

        /// <summary>
        /// The descriptor methods read _view, which is only assigned in GetCredentialCount; without
        /// a view no descriptors are reported.
        /// </summary>
        public virtual int GetFieldDescriptorCount(out uint pdwCount)
        {
            pdwCount = (uint)(_view?.DescriptorCount ?? 0);
            return (int)HRESULT.S_OK;
        }

        public virtual int GetFieldDescriptorAt(uint dwIndex, [Out] IntPtr ppcpfd)
        {
            // With no view the null-conditional gives null, and null != true, so both a missing
            // view and an index the view rejects return E_INVALIDARG.
            if (_view?.GetField((int)dwIndex, ppcpfd) != true)
                return (int)HRESULT.E_INVALIDARG;

            return (int)HRESULT.S_OK;
        }

        public virtual int GetFieldOptions(uint dwIndex, out CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS cpcfo)
        {
            Common.Log.AddHeader1("GetFieldOptions");
            Common.Log.AddText($"dwIndex: {dwIndex}", true, "GetFieldOptions");
            // With no view the options fall back to default, the enum's zero value, and the call
            // still succeeds.
            cpcfo = _view?.GetFieldOptions((int)dwIndex) ?? default;
            return (int)HRESULT.S_OK;
        }

        public virtual _CREDENTIAL_PROVIDER_USAGE_SCENARIO GetCurrentUsage()
        {
            return _cpus;
        }

        public virtual CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS GetAccountOptions()
        {
            return _accountOptions;
        }

        public virtual int GetCredentialCount(out uint pdwCount, out uint pdwDefault, out int pbAutoLogonWithDefault)
        {
            Common.Log.AddHeader1("GetCredentialCount");

            // The view is rebuilt on every call from the current scenario, flags and account
            // lists, and replaces the previous one, including a previous non-null view when the
            // subclass now returns null.
            _view = GetCredentialView(_cpus, _flags, _sids, _usernames);
            if (_view == null)
            {
                Common.Log.AddText("Null view returned. Exiting.", true, "GetCredentialCount");
                // A null view reports zero credentials with S_OK, so no tiles are shown; _view is
                // now null and the descriptor calls report nothing either.
                pdwCount = 0;
                pdwDefault = 0;
                pbAutoLogonWithDefault = 0;
                return (int)HRESULT.S_OK;
            }

            Common.Log.AddText($"Displaying user default credential: {_view.DefaultCredential}", true, "GetCredentialCount");
            pdwCount = (uint)_view.CredentialCount;
            pdwDefault = (uint)_view.DefaultCredential;
            // Auto-logon is off on both return paths, even when a default credential is named.
            pbAutoLogonWithDefault = 0;
            Common.Log.AddText($"Returning pdwCount: {pdwCount}, pdwDefault: {pdwDefault}, pbAutoLogonWithDefault: {pbAutoLogonWithDefault}", true, "GetCredentialCount");
            return (int)HRESULT.S_OK;
        }

        public virtual int GetCredentialAt(uint dwIndex, out ICredentialProviderCredential ppcpc)
        {
            Common.Log.AddHeader1("GetCredentialAt");
            Common.Log.AddText($"dwIndex: {dwIndex}", true, "GetCredentialAt");
            // Needs _view from an earlier GetCredentialCount. A null credential from the view is
            // reported as E_NOTIMPL.
            ppcpc = _view.CreateCredential((int)dwIndex);
            if (ppcpc == null)
                return (int)HRESULT.E_NOTIMPL;
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// Replaces the cached accounts with LogonUI's users. The provider ID is only logged, and
        /// the account options are kept for GetAccountOptions.
        /// </summary>
        public virtual int SetUserArray(ICredentialProviderUserArray users)
        {
            Common.Log.AddHeader1("SetUserArray");

            users.GetCount(out uint count);
            CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS options = default;
            users.GetAccountOptions(ref options);
            _accountOptions = options;

            Common.Log.AddText($"count: {count}; options: {options}", true, "SetUserArray");

            Common.Log.AddText("Clearing sid and username array.", true, "SetUserArray");
            _sids.Clear();
            _usernames.Clear();

            try
            {
                for (uint i = 0; i < count; i++)
                {
                    // GetAt sits outside the inner try, so a failure there goes to the outer catch
                    // and ends the loop, keeping the users already read. A failure in the per-user
                    // calls skips only that user, because both Add calls come after every read.
                    ICredentialProviderUser user = default;
                    users.GetAt(i, ref user);
                    try
                    {
                        Guid providerId = default;
                        user.GetProviderID(ref providerId);
                        string sid = default;
                        user.GetSid(ref sid);
                        var key = Identity.QualifiedUserName;
                        // Copies the format ID and property ID of Identity.QualifiedUserName into
                        // the interop key struct that GetStringValue takes.
                        var key2 = new _tagpropertykey();
                        key2.fmtid = key.FormatId;
                        key2.pid = (uint)key.PropertyId;
                        string username = default;
                        user.GetStringValue(ref key2, ref username);

                        Common.Log.AddText($"providerId: {providerId}, sid: {sid}, PKEY_Identity_QualifiedUserName: {username}", true, "SetUserArray");

                        _sids.Add(sid);
                        _usernames.Add(username);
                    }
                    catch (Exception ex)
                    {
                        Common.Log.AddText("EXCEPTION: " + ex.Message, true, "SetUserArray");
                    }
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText("EXCEPTION: " + ex.Message, true, "SetUserArray");
            }

            // Returns S_OK even when reading the users failed part way.
            return (int)HRESULT.S_OK;
        }
    }

    /// <summary>
    /// One tile: layout and display text come from the shared CredentialView, while values the user
    /// types or selects are kept per instance in _fieldValues.
    /// </summary>
    public abstract class CredentialProviderCredential : ICredentialProviderCredential2
    {
        /// <summary>
        /// Status for failed logon
        /// </summary>
        public const int STATUS_LOGON_FAILURE = unchecked((int)0xC000006D);

        /// <summary>
        /// Status for successful logon
        /// </summary>
        public const int STATUS_LOGON_SUCCESS = (int)HRESULT.S_OK;

        /// <summary>
        /// Status indicating that the password must be changed before logon
        /// </summary>
        public const int STATUS_PASSWORD_MUST_CHANGE = unchecked((int)0xC0000224);

        /// <summary>
        /// Status indicating that the account has expired
        /// </summary>
        public const int STATUS_ACCOUNT_EXPIRED = unchecked((int)0xC0000193);

        /// <summary>
        /// Status indicating that the account has been disabled
        /// </summary>
        public const int STATUS_ACCOUNT_DISABLED = unchecked((int)0xC0000072);

        /// <summary>
        /// Status indicating that the account has been restricted
        /// </summary>
        public const int STATUS_ACCOUNT_RESTRICTION = unchecked((int)0xC000006E);

        /// <summary>
        /// Status indicating that the account has has been locked
        /// </summary>
        public const int STATUS_ACCOUNT_LOCKED_OUT = unchecked((int)0xC0000234);

        private readonly CredentialView _view;
        private string _sid;
        /// <summary>
        /// Maps field index to value. SetStringValue stores the text as given;
        /// SetComboBoxSelectedValue stores the item index as text, so item 2 becomes "2".
        /// </summary>
        private Dictionary<int, string> _fieldValues;
        /// <summary>
        /// Loaded on first need by LoadTileIcon or replaced through SetTileIcon; GetBitmapValue
        /// makes a new HBITMAP from it on each call.
        /// </summary>
        private Bitmap _tileIcon;

        /// <summary>
        /// Set in Advise only when the events object also implements the Events2 interface.
        /// GetWindowHandle and ShowDisplayGroup use it, so they depend on such an Advise having
        /// happened first.
        /// </summary>
        private ICredentialProviderCredentialEvents2? _credentialEvents;
        private List<string>? _displayGroups;
        private string? _focusField;

        public abstract int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr,
            out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs,
            out string ppszOptionalStatusText,
            out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon);

        /// <summary>
        /// The constructors differ only in which of _displayGroups and _focusField they set. The
        /// list overloads store the caller's list itself, so later changes by the caller show
        /// through DisplayGroups.
        /// </summary>
        public CredentialProviderCredential(CredentialView view, string sid)
        {
            _view = view;
            _sid = sid;
            _fieldValues = new Dictionary<int, string>();
        }
        
        public CredentialProviderCredential(CredentialView view, string sid, string displayGroup)
        {
            _view = view;
            _sid = sid;
            _fieldValues = new Dictionary<int, string>();
            _displayGroups = new List<string>() { displayGroup };
        }

        public CredentialProviderCredential(CredentialView view, string sid, List<string> displayGroups)
        {
            _view = view;
            _sid = sid;
            _fieldValues = new Dictionary<int, string>();
            _displayGroups = displayGroups;
        }

        public CredentialProviderCredential(CredentialView view, string sid, List<string> displayGroups, string focusField)
        {
            _view = view;
            _sid = sid;
            _fieldValues = new Dictionary<int, string>();
            _displayGroups = displayGroups;
            _focusField = focusField;
        }

        public List<string>? DisplayGroups {
            get { return _displayGroups; }
        }

        public CredentialView View
        {
            get { return _view; }
        }

        public virtual int Advise(ICredentialProviderCredentialEvents pcpce)
        {
            Common.Log.AddHeader1("Advise");
            try
            {
                // The type test queries the COM object for the wider interface. An events object
                // without it leaves _credentialEvents at its earlier value (null at first), and
                // Advise still returns S_OK.
                if (pcpce is ICredentialProviderCredentialEvents2 events2)
                {
                    _credentialEvents = events2;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText("Exception in Advise: " + ex.Message, true, "Advise");
            }

            return (int)HRESULT.S_OK;
        }

        public virtual int UnAdvise()
        {
            Common.Log.AddHeader1("UnAdvise");
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// OnCreatingWindow supplies the window that should own any UI this tile shows, and that
        /// handle is returned as is.
        /// </summary>
        public IntPtr GetWindowHandle()
        {
            _credentialEvents.OnCreatingWindow(out IntPtr phwndOwner);
            Common.Log.AddText($"Returning hwnd pointer to phwndOwner {phwndOwner}", true, "GetWindowHandle");
            return phwndOwner;
        }

        public virtual int SetSelected(out int pbAutoLogon)
        {
            Common.Log.AddHeader1("SetSelected");
            // Selecting the tile never asks for auto-logon.
            pbAutoLogon = 0;
            return (int)HRESULT.S_OK;
        }

        public virtual int SetDeselected()
        {
            Common.Log.AddHeader1("SetDeselected");
            return (int)HRESULT.S_OK;
        }

        public virtual ICredentialProviderCredentialEvents2 GetCredentialEvents()
        {
            return _credentialEvents;
        }

        public virtual int GetFieldState(uint dwFieldID,
            out _CREDENTIAL_PROVIDER_FIELD_STATE pcpfs,
            out _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE pcpfis)
        {
            Common.Log.AddHeader1("GetFieldState (CredentialProviderCredential)");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", true, "GetFieldState");
            // The view gets this tile's display groups and focus field together with the index, so
            // tiles sharing one view can report different states for the same field.
            _view.GetFieldState((int)dwFieldID, _displayGroups, _focusField, out pcpfs, out pcpfis);
            Common.Log.AddText($"Got fieldstate with pcpfs: {pcpfs}, pcpfis: {pcpfis}", true, "GetFieldState");
            return (int)HRESULT.S_OK;
        }

        public virtual int GetStringValue(uint dwFieldID, out string ppsz)
        {
            Common.Log.AddHeader1("GetStringValue");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", true, "GetStringValue");
            // The text comes from the view, not from _fieldValues, so values stored by
            // SetStringValue are not returned here.
            ppsz = _view.GetStringValue((int)dwFieldID);
            return (int)HRESULT.S_OK;
        }

        public virtual int GetBitmapValue(uint dwFieldID, out IntPtr phbmp)
        {
            Common.Log.AddHeader1("GetBitmapValue");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", true, "GetBitmapValue");
            // A failure to load the icon is logged, and the field then gets a zero handle instead
            // of failing the call.
            try
            {
                LoadTileIcon();
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Error: {ex}", true, "GetBitmapValue");
            }
            phbmp = _tileIcon?.GetHbitmap() ?? IntPtr.Zero;
            return (int)HRESULT.S_OK;
        }

        public virtual Dictionary<int, string> GetFieldValues()
        {
            return _fieldValues;
        }

        public virtual string GetFieldValue(int index)
        {
            // -1 is handled the same as an index that was never set: both log and return null.
            if (index == -1 || _fieldValues.ContainsKey(index) == false)
            {
                Common.Log.AddText($"Value not found for index: {index}. Returning null", true, "GetFieldValue");
                return null;
            }

            return _fieldValues[index];
        }
        
        public virtual void LoadTileIcon()
        {
            if (_tileIcon == null)
            {
                // A namespace-qualified embedded resource name. If the resource is absent, the
                // stream is null and FromStream throws, which GetBitmapValue catches and logs.
                var resourceName = "Fenrirex.WDA.FidoCredentialProvider.tile-icon-security-key.bmp";
                var stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName);
                _tileIcon = (Bitmap)System.Drawing.Image.FromStream(stream);
            }
        }

        public virtual void SetTileIcon(Bitmap value)
        {
            _tileIcon = value;
        }

        public virtual int GetCheckboxValue(uint dwFieldID, out int pbChecked, out string ppszLabel)
        {
            Common.Log.AddHeader1("GetCheckboxValue");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", true, "GetCheckboxValue");
            // The view's value is cast to int, where nonzero means checked. SetCheckboxValue
            // stores nothing, so a toggle by the user does not change what is reported here.
            pbChecked = (int)_view.GetValue((int)dwFieldID);
            ppszLabel = _view.GetLabel((int)dwFieldID);
            return (int)HRESULT.S_OK;
        }

        public virtual int GetSubmitButtonValue(uint dwFieldID, out uint pdwAdjacentTo)
        {
            Common.Log.AddHeader1("GetSubmitButtonValue");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", true, "GetSubmitButtonValue");
            var adjacentField = _view.GetForField((int)dwFieldID);
            // When the view names no adjacent field, the button sits next to the field just before
            // it, so a submit button at index 4 attaches to 3. Otherwise the named field's index
            // is looked up in the view.
            pdwAdjacentTo = string.IsNullOrEmpty(adjacentField)
                ? (dwFieldID - 1)
                : (uint)_view.GetFieldIndex(adjacentField);
            Common.Log.AddText($"Returning submit pdwAdjacentTo: {pdwAdjacentTo}", true, "GetSubmitButtonValue");
            return (int)HRESULT.S_OK;
        }

        public virtual int GetComboBoxValueCount(uint dwFieldID, out uint pcItems, out uint pdwSelectedItem)
        {
            Common.Log.AddHeader1("GetComboBoxValueCount");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", true, "GetComboBoxValueCount");
            pcItems = _view.GetComboBoxValueCount((int)dwFieldID);
            // The selected item is reported as 0 whatever SetComboBoxSelectedValue stored.
            pdwSelectedItem = 0;
            return (int)HRESULT.S_OK;
        }

        public virtual int GetComboBoxValueAt(uint dwFieldID, uint dwItem, out string ppszItem)
        {
            Common.Log.AddHeader1("GetComboBoxValueAt");
            Common.Log.AddText($"dwFieldID: {dwFieldID}; dwItem: {dwItem}", true, "GetComboBoxValueAt");
            ppszItem = _view.GetComboBoxValueAt((int)dwFieldID, (int)dwItem);
            return (int)HRESULT.S_OK;
        }

        public virtual int SetStringValue(uint dwFieldID, string psz)
        {
            // Overwrites any earlier value for the index. Null is stored as given, and nothing is
            // logged.
            _fieldValues[(int)dwFieldID] = psz;
            return (int)HRESULT.S_OK;
        }

        public virtual int SetCheckboxValue(uint dwFieldID, int bChecked)
        {
            Common.Log.AddHeader1("SetCheckboxValue");
            Common.Log.AddText($"dwFieldID: {dwFieldID}; bChecked: {bChecked}", true, "SetCheckboxValue");
            return (int)HRESULT.S_OK;
        }

        public virtual int SetComboBoxSelectedValue(uint dwFieldID, uint dwSelectedItem)
        {
            Common.Log.AddHeader1("SetComboBoxSelectedValue");
            Common.Log.AddText($"dwFieldID: {dwFieldID}; dwSelectedItem: {dwSelectedItem}", true, "SetComboBoxSelectedValue");
            _fieldValues[(int)dwFieldID] = dwSelectedItem.ToString();
            return (int)HRESULT.S_OK;
        }

        public virtual int CommandLinkClicked(uint dwFieldID)
        {
            Common.Log.AddHeader1("CommandLinkClicked");
            Common.Log.AddText($"dwFieldID: {dwFieldID}", true, "CommandLinkClicked");
            return (int)HRESULT.S_OK;
        }

        /// <summary>
        /// True once any field value has been set, even if every stored value is null or empty.
        /// </summary>
        public virtual bool HasFields()
        {
            Common.Log.AddHeader1("HasFields");
            return _fieldValues.Values.Count > 0;
        }

        public virtual void SetFocusField(string fieldName)
        {
            Common.Log.AddHeader1("SetFocusField");
            Common.Log.AddText($"fieldName: {fieldName}", true, "SetFocusField");
            // Used by later GetFieldState calls, and by ShowDisplayGroup when setFocus is true.
            _focusField = fieldName;
        }

        /// <summary>
        /// Sends new states for every field of the view between BeginFieldUpdates and
        /// EndFieldUpdates. A field with no display group, or whose group is in displayGroups,
        /// keeps its own state; any other field is hidden. For example, with groups ["pin"], a
        /// field in "pin" shows, one in "password" is hidden and one with no group shows; a null
        /// list hides every grouped field.
        /// </summary>
        public virtual void ShowDisplayGroup(List<string>? displayGroups, uint? submitAdjacentTo = null, bool setFocus = false)
        {
            Common.Log.AddHeader1("ShowDisplayGroup");
            Common.Log.AddText($"displayGroups:[{string.Join(", ", displayGroups ?? new List<string>())}], submitAdjacentTo {submitAdjacentTo}", true,
                "ShowDisplayGroup");

            var events2 = GetCredentialEvents();
            var fields = _view.GetFields();

            // fieldIndex counts in the order GetFields enumerates, so that order has to match the
            // field IDs LogonUI uses.
            uint fieldIndex = 0;
            events2.BeginFieldUpdates();

            Common.Log.AddText($"Beginning field update with {fields.Count} field count", true, "ShowDisplayGroup");

            foreach (var field in fields)
            {
                Common.Log.AddText($"Field with index {fieldIndex} has displaygroup: {(string.IsNullOrEmpty(field.DisplayGroup) ? "Null or Empty" : field.DisplayGroup)}", true, "ShowDisplayGroup");
                var wasDisplayGrouped = displayGroups?.Contains(field.DisplayGroup) == true
                                        || string.IsNullOrEmpty(field.DisplayGroup);
                events2.SetFieldState(this, fieldIndex,
                    wasDisplayGrouped
                        ? field.State
                        : _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN);

                var state = wasDisplayGrouped
                    ? field.State.ToString()
                    : "(Hidden)";
                Common.Log.AddText($"Setting field state for index {fieldIndex} to {state}", true, "ShowDisplayGroup");

                // With setFocus every field's interactive state is sent again. A field whose name
                // equals _focusField gets CPFIS_FOCUSED, and each of the others keeps its own
                // state; if no focus field is set, all of them keep their own.
                if (setFocus)
                {
                    var interactiveState = field.InteractiveState;
                    if (string.IsNullOrEmpty(_focusField) == false)
                    {
                        if (field.FieldName == _focusField)
                        {
                            interactiveState = _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED;
                        }
                    }

                    events2.SetFieldInteractiveState(this, fieldIndex, interactiveState);
                }

                // Only submit-button fields are moved, and only when a target index is given; each
                // such field is attached to that same index.
                if (submitAdjacentTo.HasValue && field.Descriptor.cpft == _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON)
                {
                    Common.Log.AddText($"Setting adjacent field to {submitAdjacentTo.Value}", true, "ShowDisplayGroup");
                    events2.SetFieldSubmitButton(this, fieldIndex, submitAdjacentTo.Value);
                }

                fieldIndex++;
            }
            Common.Log.AddText("Ending field update", true, "ShowDisplayGroup");
            events2.EndFieldUpdates();
        }

        /// <summary>
        /// Maps the logon NTSTATUS to status text: success gives empty text, and any code not
        /// matched gives a fixed English message. The status icon is CPSI_NONE on every path, and
        /// the substatus is only logged.
        /// </summary>
        public virtual int ReportResult(int ntsStatus, int ntsSubstatus, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("ReportResult");
            Common.Log.AddText($"ntsStatus: {ntsStatus}, ntsSubstatus: {ntsSubstatus}", true, "ReportResult");

            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;

            if (ntsStatus == (int)HRESULT.S_OK)
            {
                Common.Log.AddText("ntsStatus is STATUS_LOGON_SUCCESS", true, "ReportResult");
                ppszOptionalStatusText = "";
            }
            else if (ntsStatus == STATUS_LOGON_FAILURE)
            {
                Common.Log.AddText("ntsStatus is STATUS_LOGON_FAILURE", true, "ReportResult");
                ppszOptionalStatusText = Resource.LogonFailure;
            }
            else if (ntsStatus == STATUS_PASSWORD_MUST_CHANGE)
            {
                Common.Log.AddText("ntsStatus is STATUS_PASSWORD_MUST_CHANGE", true, "ReportResult");
                ppszOptionalStatusText = Resource.PasswordMustChange;
            }
            else if (ntsStatus == STATUS_ACCOUNT_DISABLED)
            {
                Common.Log.AddText("ntsStatus is STATUS_ACCOUNT_DISABLED", true, "ReportResult");
                ppszOptionalStatusText = Resource.AccountDisabled;
            }
            else if (ntsStatus == STATUS_ACCOUNT_EXPIRED)
            {
                Common.Log.AddText("ntsStatus is STATUS_ACCOUNT_EXPIRED", true, "ReportResult");
                ppszOptionalStatusText = Resource.AccountExpired;
            }
            else if (ntsStatus == STATUS_ACCOUNT_RESTRICTION)
            {
                Common.Log.AddText("ntsStatus is STATUS_ACCOUNT_RESTRICTION", true, "ReportResult");
                ppszOptionalStatusText = Resource.AccountRestricted;
            }
            else if (ntsStatus == STATUS_ACCOUNT_LOCKED_OUT)
            {
                Common.Log.AddText("ntsStatus is STATUS_ACCOUNT_LOCKED_OUT", true, "ReportResult");
                ppszOptionalStatusText = Resource.AccountInvalid;
            }
            else
            {
                ppszOptionalStatusText = "Unknown logon error.";
                Common.Log.AddText($"Unknown result: ntsStatus: {ntsStatus}; ntsSubstatus: {ntsSubstatus}", true, "ReportResult");
            }

            return (int)HRESULT.S_OK;
        }

        public virtual int GetUserSid(out string sid)
        {
            Common.Log.AddHeader1("GetUserSid");
            // A null or empty SID returns S_FALSE with a null sid; otherwise the SID given at
            // construction is returned with S_OK.
            if (string.IsNullOrEmpty(_sid))
            {
                Common.Log.AddText("Returning null SID.", true, "GetUserSid");
                sid = null;
                return (int)HRESULT.S_FALSE;
            }

            sid = _sid;
            Common.Log.AddText("Returning sid: " + sid, true, "GetUserSid");
            return (int)HRESULT.S_OK;
        }
    }
}
