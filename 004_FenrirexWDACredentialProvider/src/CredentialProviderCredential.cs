/*
 * Abstract base for one credential tile that answers the host's per-field queries by delegating to
 * a shared CredentialView and records user input in a dictionary keyed by field index. The
 * constructors fix the view and SID, and optionally the display groups and focus field that the
 * view uses when GetFieldState asks whether a field is shown or focused. Advise captures the
 * events sink; ShowDisplayGroup and GetWindowHandle use it afterwards to push field state changes
 * or obtain an owner window, so they depend on Advise having supplied an
 * ICredentialProviderCredentialEvents2. Subclasses provide GetSerialization and can read collected
 * input through GetFieldValue. ReportResult maps logon NTSTATUS codes to status text.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.CredentialProvider.Views;

namespace Fenrirex.WDA.CredentialProvider;

public abstract class CredentialProviderCredential : ICredentialProviderCredential2
{
    /// <summary>
    /// NTSTATUS codes that ReportResult compares against to choose a status message.
    /// </summary>
    public const int STATUS_LOGON_FAILURE = unchecked((int)0xc000006d);
    public const int STATUS_LOGON_SUCCESS = unchecked((int)0x00000000);
    public const int STATUS_PASSWORD_MUST_CHANGE = unchecked((int)0xc0000224);
    public const int STATUS_ACCOUNT_EXPIRED = unchecked((int)0xc0000193);
    public const int STATUS_ACCOUNT_DISABLED = unchecked((int)0xc0000072);
    public const int STATUS_ACCOUNT_RESTRICTION = unchecked((int)0xc000006e);
    public const int STATUS_ACCOUNT_LOCKED_OUT = unchecked((int)0xc0000234);

    private readonly CredentialView _view;
    private string _sid;
    /// <summary>
    /// Text from SetStringValue, and combo box selections stored as decimal strings, keyed by field
    /// ID.
    /// </summary>
    private Dictionary<int, string> _fieldValues;
    /// <summary>
    /// Loaded once from the embedded resource and reused by later GetBitmapValue calls.
    /// </summary>
    private Bitmap _tileIcon;
    private ICredentialProviderCredentialEvents2 _credentialEvents;
    /// <summary>
    /// Stays null when the two-argument constructor is used; it is passed to the view as is.
    /// </summary>
    private List<string> _displayGroups;
    private string _focusField;

    public CredentialProviderCredential(CredentialView view, string sid)
    {
        _view = view;
        _sid = sid;
        _fieldValues = [];
    }

    public CredentialProviderCredential(CredentialView view, string sid, string displayGroup)
    {
        _view = view;
        _sid = sid;
        _fieldValues = [];
        _displayGroups = [displayGroup];
    }

    public CredentialProviderCredential(CredentialView view, string sid, List<string> displayGroups)
    {
        _view = view;
        _sid = sid;
        _fieldValues = [];
        _displayGroups = displayGroups;
    }

    public CredentialProviderCredential(CredentialView view, string sid, List<string> displayGroups, string focusField)
    {
        _view = view;
        _sid = sid;
        _fieldValues = [];
        _displayGroups = displayGroups;
        _focusField = focusField;
    }

    public List<string> DisplayGroups => _displayGroups;

    public CredentialView View => _view;

    public virtual int Advise(ICredentialProviderCredentialEvents pcpce)
    {
        Common.Log.AddHeader1("Advise");

        try
        {
            // Only the version 2 events interface is stored; a sink that supports only the
            // original interface leaves _credentialEvents null.
            if (pcpce is ICredentialProviderCredentialEvents2 pcpce2)
            {
                this._credentialEvents = pcpce2;
            }
        }
        catch (Exception ex)
        {
            Common.Log.AddText("Exception in Advise: " + ex.Message, methodName: "Advise");
        }

        return 0;
    }

    public virtual int UnAdvise()
    {
        Common.Log.AddHeader1("UnAdvise");
        return 0;
    }

    public IntPtr GetWindowHandle()
    {
        // Uses the sink stored by Advise to obtain a window handle from the host.
        _credentialEvents.OnCreatingWindow(out nint hwnd);

        Common.Log.AddText($"Returning hwnd pointer to phwndOwner {hwnd}", methodName: "GetWindowHandle");

        return hwnd;
    }

    public virtual int SetSelected(out int pbAutoLogon)
    {
        Common.Log.AddHeader1("SetSelected");

        // This tile never asks to log on automatically when selected.
        pbAutoLogon = 0;

        return 0;
    }

    public virtual int SetDeselected()
    {
        Common.Log.AddHeader1("SetDeselected");
        return 0;
    }

    public abstract int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon);

    public virtual ICredentialProviderCredentialEvents2 GetCredentialEvents() => _credentialEvents;

    public virtual int GetFieldState(uint dwFieldID, out _CREDENTIAL_PROVIDER_FIELD_STATE pcpfs, out _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE pcpfis)
    {
        Common.Log.AddHeader1("GetFieldState (CredentialProviderCredential)");

        Common.Log.AddText($"dwFieldID: {dwFieldID}", methodName: "GetFieldState");

        // Visibility and interactivity come from the view, which receives this tile's display
        // groups and current focus field.
        _view.GetFieldState((int)dwFieldID, _displayGroups, _focusField, out pcpfs, out pcpfis);

        Common.Log.AddText($"Got fieldstate with pcpfs: {pcpfs}, pcpfis: {pcpfis}", methodName: "GetFieldState");

        return 0;
    }

    public virtual int GetStringValue(uint dwFieldID, out string ppsz)
    {
        Common.Log.AddHeader1("GetStringValue");

        Common.Log.AddText($"dwFieldID: {dwFieldID}", methodName: "GetStringValue");

        ppsz = _view.GetStringValue((int)dwFieldID);

        return 0;
    }

    public virtual int GetBitmapValue(uint dwFieldID, out nint phbmp)
    {
        Common.Log.AddHeader1("GetBitmapValue");

        Common.Log.AddText($"dwFieldID: {dwFieldID}", methodName: "GetBitmapValue");

        try
        {
            // A failure to load the icon is only logged, so the method still returns success with
            // a zero handle.
            LoadTileIcon();
        }
        catch (Exception ex)
        {
            Common.Log.AddText("Error: " + ex.ToString(), methodName: "GetBitmapValue");
        }

        // GetHbitmap creates a new GDI bitmap on each call from the cached image.
        phbmp = _tileIcon?.GetHbitmap() ?? IntPtr.Zero;

        return 0;
    }

    public virtual Dictionary<int, string> GetFieldValues() => _fieldValues;

    public virtual string GetFieldValue(int index)
    {
        // Index -1 and indices never written both yield null.
        if (index == -1 || !_fieldValues.ContainsKey(index))
        {
            Common.Log.AddText($"Value not found for index: {index}. Returning null", methodName: "GetFieldValue");

            return null;
        }

        return _fieldValues[index];
    }

    public virtual void LoadTileIcon()
    {
        if (_tileIcon == null)
        {
            string resourceName = "Fenrirex.WDA.CredentialProvider.tile-icon.bmp";

            // The icon is an embedded manifest resource of this assembly; any failure reading it
            // propagates to the caller.
            Stream resource = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName);

            _tileIcon = (Bitmap)Image.FromStream(resource);
        }
    }

    public virtual int GetCheckboxValue(uint dwFieldID, out int pbChecked, out string ppszLabel)
    {
        Common.Log.AddHeader1("GetCheckboxValue");

        Common.Log.AddText($"dwFieldID: {dwFieldID}", methodName: "GetCheckboxValue");

        // Both the checked state and the label come from the view, not from values the user has
        // set.
        pbChecked = _view.GetValue((int)dwFieldID);
        ppszLabel = _view.GetLabel((int)dwFieldID);

        return 0;
    }

    public virtual int GetSubmitButtonValue(uint dwFieldID, out uint pdwAdjacentTo)
    {
        Common.Log.AddHeader1("GetSubmitButtonValue");

        Common.Log.AddText($"dwFieldID: {dwFieldID}", methodName: "GetSubmitButtonValue");

        string fieldName = _view.GetForField((int)dwFieldID);

        // Without a ForField name the button sits beside the preceding field, e.g. submit field 5
        // → adjacent to 4; with a name the view's index for that field is used.
        pdwAdjacentTo = string.IsNullOrEmpty(fieldName) ? (uint)dwFieldID - 1 : (uint)_view.GetFieldIndex(fieldName);

        Common.Log.AddText($"Returning submit pdwAdjacentTo: {pdwAdjacentTo}", methodName: "GetSubmitButtonValue");

        return 0;
    }

    public virtual int GetComboBoxValueCount(uint dwFieldID, out uint pcItems, out uint pdwSelectedItem)
    {
        Common.Log.AddHeader1("GetComboBoxValueCount");

        Common.Log.AddText($"dwFieldID: {dwFieldID}", methodName: "GetComboBoxValueCount");

        pcItems = (uint)_view.GetComboBoxValueCount((int)dwFieldID);
        // The first item is always reported as selected.
        pdwSelectedItem = 0;

        return 0;
    }

    public virtual int GetComboBoxValueAt(uint dwFieldID, uint dwItem, out string ppszItem)
    {
        Common.Log.AddHeader1("GetComboBoxValueAt");

        Common.Log.AddText($"dwFieldID: {dwFieldID}; dwItem: {dwItem}", methodName: "GetComboBoxValueAt");

        ppszItem = _view.GetComboBoxValueAt((int)dwFieldID, (int)dwItem);

        return 0;
    }

    public virtual int SetStringValue(uint dwFieldID, string psz)
    {
        // Each call overwrites the previous value for that field.
        _fieldValues[(int)dwFieldID] = psz;

        return 0;
    }

    public virtual int SetCheckboxValue(uint dwFieldID, int bChecked)
    {
        Common.Log.AddHeader1("SetCheckboxValue");

        Common.Log.AddText($"dwFieldID: {dwFieldID}; bChecked: {bChecked}", methodName: "SetCheckboxValue");

        // The new checkbox state is only logged; nothing is stored in _fieldValues.
        return 0;
    }

    public virtual int SetComboBoxSelectedValue(uint dwFieldID, uint dwSelectedItem)
    {
        Common.Log.AddHeader1("SetComboBoxSelectedValue");

        Common.Log.AddText($"dwFieldID: {dwFieldID}; dwSelectedItem: {dwSelectedItem}", methodName: "SetComboBoxSelectedValue");

        // The selected item index is stored as text, e.g. item 2 → "2".
        _fieldValues[(int)dwFieldID] = dwSelectedItem.ToString();

        return 0;
    }

    public virtual int CommandLinkClicked(uint dwFieldID)
    {
        Common.Log.AddHeader1("CommandLinkClicked");

        Common.Log.AddText($"dwFieldID: {dwFieldID}", methodName: "CommandLinkClicked");

        return 0;
    }

    public virtual bool HasFields()
    {
        Common.Log.AddHeader1("HasFields");

        // True once any field has received a value through SetStringValue or
        // SetComboBoxSelectedValue.
        return _fieldValues.Values.Count > 0 ;
    }

    public virtual void SetFocusField(string fieldName)
    {
        Common.Log.AddHeader1("SetFocusField");

        Common.Log.AddText("fieldName: " + fieldName, methodName: "SetFocusField");

        // The new focus field affects later GetFieldState calls and the next ShowDisplayGroup with
        // setFocus.
        this._focusField = fieldName;
    }

    public virtual void ShowDisplayGroup(List<string> displayGroups, uint? submitAdjacentTo = null, bool setFocus = false)
    {
        Common.Log.AddHeader1("ShowDisplayGroup");

        Common.Log.AddText($"displayGroups:[{string.Join(", ", displayGroups)}], submitAdjacentTo {submitAdjacentTo}", methodName: "ShowDisplayGroup");
 
        ICredentialProviderCredentialEvents2 events = GetCredentialEvents();

        List<CredentialField> fields = _view.GetFields();

        // The position of a field in the view's list is used as its field ID.
        uint fieldIndex = 0;

        // All state changes below are grouped between BeginFieldUpdates and EndFieldUpdates.
        events.BeginFieldUpdates();

        Common.Log.AddText($"Beginning field update with {fields.Count} field count", methodName: "ShowDisplayGroup");

        foreach (CredentialField field in fields)
        {
            Common.Log.AddText($"Field with index {fieldIndex} has displaygroup: {(string.IsNullOrEmpty(field.DisplayGroup) ? "Null or Empty" : field.DisplayGroup)}", methodName: "ShowDisplayGroup");

            // Fields without a display group are always shown, e.g. groups ["otp"] show fields in
            // "otp" or with no group and hide those in "password".
            bool show = displayGroups.Contains(field.DisplayGroup) || string.IsNullOrEmpty(field.DisplayGroup);

            // Shown fields get their declared state rather than a fixed visible state.
            events.SetFieldState(this, fieldIndex, show ? field.State : _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN);

            string stateStr = show ? field.State.ToString() : "(Hidden)";

            Common.Log.AddText($"Setting field state for index {fieldIndex} to {stateStr}", methodName: "ShowDisplayGroup");

            if (setFocus)
            {
                // Each field gets its declared interactive state unless its name matches
                // _focusField, which is set to focused instead.
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE state = field.InteractiveState;

                if (!string.IsNullOrEmpty(_focusField))
                {
                    if (field.FieldName == _focusField)
                    {
                        state = _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED;
                    }
                }
                
                events.SetFieldInteractiveState(this, fieldIndex, state);
            }

            if (submitAdjacentTo.HasValue)
            {
                // Every submit button is moved next to the given field, not only the first one.
                if (field.Descriptor.cpft == _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON)
                {
                    Common.Log.AddText($"Setting adjacent field to {submitAdjacentTo.Value}", methodName: "ShowDisplayGroup");

                    events.SetFieldSubmitButton(this, fieldIndex, submitAdjacentTo.Value);
                }
            }

            fieldIndex++;
        }

        Common.Log.AddText("Ending field update", methodName: "ShowDisplayGroup");

        events.EndFieldUpdates();
    }

    public virtual int ReportResult(int ntsStatus, int ntsSubstatus, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
    {
        Common.Log.AddHeader1("ReportResult");

        Common.Log.AddText($"ntsStatus: {ntsStatus}, ntsSubstatus: {ntsSubstatus}", methodName: "ReportResult");

        pcpsiOptionalStatusIcon = default;

        if (ntsStatus == STATUS_LOGON_SUCCESS)
        {
            Common.Log.AddText("ntsStatus is STATUS_LOGON_SUCCESS", methodName: "ReportResult");

            // Success produces an empty status text rather than null.
            ppszOptionalStatusText = "";
        }
        else if (ntsStatus == STATUS_LOGON_FAILURE)
        {
            Common.Log.AddText("ntsStatus is STATUS_LOGON_FAILURE", methodName: "ReportResult");

            ppszOptionalStatusText = Resource.LogonFailure;
        }
        else if (ntsStatus == STATUS_PASSWORD_MUST_CHANGE)
        {
            Common.Log.AddText("ntsStatus is STATUS_PASSWORD_MUST_CHANGE", methodName: "ReportResult");

            ppszOptionalStatusText = Resource.PasswordMustChange;
        }
        else if (ntsStatus == STATUS_ACCOUNT_DISABLED)
        {
            Common.Log.AddText("ntsStatus is STATUS_ACCOUNT_DISABLED", methodName: "ReportResult");

            ppszOptionalStatusText = Resource.AccountDisabled;
        }
        else if (ntsStatus == STATUS_ACCOUNT_EXPIRED)
        {
            Common.Log.AddText("ntsStatus is STATUS_ACCOUNT_EXPIRED", methodName: "ReportResult");

            ppszOptionalStatusText = Resource.AccountExpired;
        }
        else if (ntsStatus == STATUS_ACCOUNT_RESTRICTION)
        {
            Common.Log.AddText("ntsStatus is STATUS_ACCOUNT_RESTRICTION", methodName: "ReportResult");

            ppszOptionalStatusText = Resource.AccountRestricted;
        }
        else if (ntsStatus == STATUS_ACCOUNT_LOCKED_OUT)
        {
            Common.Log.AddText("ntsStatus is STATUS_ACCOUNT_LOCKED_OUT", methodName: "ReportResult");

            // The locked-out status is shown with the AccountInvalid resource text.
            ppszOptionalStatusText = Resource.AccountInvalid;
        }
        else
        {
            // Any unrecognised status, including all substatus details, produces this fixed text.
            ppszOptionalStatusText = "Unknown logon error.";

            Common.Log.AddText($"Unknown result: ntsStatus: {ntsStatus}; ntsSubstatus: {ntsSubstatus}", methodName: "ReportResult");
        }

        return 0;
    }

    public virtual int GetUserSid(out string sid)
    {
        Common.Log.AddHeader1("GetUserSid");

        if (string.IsNullOrEmpty(_sid))
        {
            Common.Log.AddText("Returning null SID.", methodName: "GetUserSid");

            sid = null;
            // Returns 1, which is S_FALSE, with a null SID when the tile has no SID.
            return 1;
        }

        sid = _sid;

        Common.Log.AddText("Returning sid: " + sid, methodName: "GetUserSid");

        return 0;
    }
}
