// Stand-in for the Windows credential-provider interfaces, enums and structs (credentialprovider.h,
// Windows SDK) that the credential providers (003, 004) implement and call, as plain C# with no COM:
// the host calls the interfaces directly. Members and parameter forms are the ones the providers use;
// enum values and struct layouts follow the SDK.
using System;
using System.Runtime.InteropServices;

namespace Fenrirex.WDA.CredentialProvider.Interop
{
    public enum _CREDENTIAL_PROVIDER_USAGE_SCENARIO
    {
        CPUS_INVALID = 0,
        CPUS_LOGON,
        CPUS_UNLOCK_WORKSTATION,
        CPUS_CHANGE_PASSWORD,
        CPUS_CREDUI,
        CPUS_PLAP
    }

    public enum _CREDENTIAL_PROVIDER_FIELD_TYPE
    {
        CPFT_INVALID = 0,
        CPFT_LARGE_TEXT,
        CPFT_SMALL_TEXT,
        CPFT_COMMAND_LINK,
        CPFT_EDIT_TEXT,
        CPFT_PASSWORD_TEXT,
        CPFT_TILE_IMAGE,
        CPFT_CHECKBOX,
        CPFT_COMBOBOX,
        CPFT_SUBMIT_BUTTON
    }

    public enum _CREDENTIAL_PROVIDER_FIELD_STATE
    {
        CPFS_HIDDEN = 0,
        CPFS_DISPLAY_IN_SELECTED_TILE,
        CPFS_DISPLAY_IN_DESELECTED_TILE,
        CPFS_DISPLAY_IN_BOTH
    }

    public enum _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE
    {
        CPFIS_NONE = 0,
        CPFIS_READONLY,
        CPFIS_DISABLED,
        CPFIS_FOCUSED
    }

    public enum _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE
    {
        CPGSR_NO_CREDENTIAL_NOT_FINISHED = 0,
        CPGSR_NO_CREDENTIAL_FINISHED,
        CPGSR_RETURN_CREDENTIAL_FINISHED,
        CPGSR_RETURN_NO_CREDENTIAL_FINISHED
    }

    public enum _CREDENTIAL_PROVIDER_STATUS_ICON
    {
        CPSI_NONE = 0,
        CPSI_ERROR,
        CPSI_WARNING,
        CPSI_SUCCESS
    }

    [Flags]
    public enum CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS
    {
        CPAO_NONE = 0,
        CPAO_EMPTY_LOCAL = 0x1,
        CPAO_EMPTY_CONNECTED = 0x2
    }

    public enum CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS
    {
        CPCFO_NONE = 0,
        CPCFO_ENABLE_PASSWORD_REVEAL = 0x1
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct _CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR
    {
        public uint dwFieldID;
        public _CREDENTIAL_PROVIDER_FIELD_TYPE cpft;
        [MarshalAs(UnmanagedType.LPWStr)]
        public string pszLabel;
        public Guid guidFieldType;
    }

    /// <summary>
    /// rgbSerialization points at cbSerialization bytes packed for the package ulAuthenticationPackage.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION
    {
        public uint ulAuthenticationPackage;
        public Guid clsidCredentialProvider;
        public uint cbSerialization;
        public IntPtr rgbSerialization;
    }

    /// <summary>
    /// PROPERTYKEY.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct _tagpropertykey
    {
        public Guid fmtid;
        public uint pid;
    }

    public interface ICredentialProvider
    {
        int SetUsageScenario(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, uint dwFlags);
        int SetSerialization(ref _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs);
        int Advise(ICredentialProviderEvents pcpe, ulong upAdviseContext);
        int UnAdvise();
        int GetFieldDescriptorCount(out uint pdwCount);
        /// <summary>
        /// ppcpfd points at a pointer-sized slot; the provider writes there the address of a
        /// _CREDENTIAL_PROVIDER_FIELD_DESCRIPTOR it allocated.
        /// </summary>
        int GetFieldDescriptorAt(uint dwIndex, [Out] IntPtr ppcpfd);
        int GetCredentialCount(out uint pdwCount, out uint pdwDefault, out int pbAutoLogonWithDefault);
        int GetCredentialAt(uint dwIndex, out ICredentialProviderCredential ppcpc);
    }

    public interface ICredentialProviderSetUserArray
    {
        int SetUserArray(ICredentialProviderUserArray users);
    }

    /// <summary>
    /// The providers implement this on the provider object, per field descriptor.
    /// </summary>
    public interface ICredentialProviderCredentialWithFieldOptions
    {
        int GetFieldOptions(uint dwFieldID, out CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS pcpcfo);
    }

    /// <summary>
    /// rgclsidProviders holds cProviders GUIDs and rgbAllow as many 4-byte BOOLs; the filter clears
    /// the BOOLs of the providers it hides.
    /// </summary>
    public interface ICredentialProviderFilter
    {
        int Filter(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, uint dwFlags, IntPtr rgclsidProviders, IntPtr rgbAllow, uint cProviders);
        int UpdateRemoteCredential(ref _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcsIn, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcsOut);
    }

    public interface ICredentialProviderCredential
    {
        int Advise(ICredentialProviderCredentialEvents pcpce);
        int UnAdvise();
        int SetSelected(out int pbAutoLogon);
        int SetDeselected();
        int GetFieldState(uint dwFieldID, out _CREDENTIAL_PROVIDER_FIELD_STATE pcpfs, out _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE pcpfis);
        int GetStringValue(uint dwFieldID, out string ppsz);
        int GetBitmapValue(uint dwFieldID, out IntPtr phbmp);
        int GetCheckboxValue(uint dwFieldID, out int pbChecked, out string ppszLabel);
        int GetSubmitButtonValue(uint dwFieldID, out uint pdwAdjacentTo);
        int GetComboBoxValueCount(uint dwFieldID, out uint pcItems, out uint pdwSelectedItem);
        int GetComboBoxValueAt(uint dwFieldID, uint dwItem, out string ppszItem);
        int SetStringValue(uint dwFieldID, string psz);
        int SetCheckboxValue(uint dwFieldID, int bChecked);
        int SetComboBoxSelectedValue(uint dwFieldID, uint dwSelectedItem);
        int CommandLinkClicked(uint dwFieldID);
        int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs,
            out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon);
        int ReportResult(int ntsStatus, int ntsSubstatus, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon);
    }

    public interface ICredentialProviderCredential2 : ICredentialProviderCredential
    {
        /// <summary>
        /// S_FALSE with a null SID for a tile tied to no user.
        /// </summary>
        int GetUserSid(out string sid);
    }

    /// <summary>
    /// The host calls Connect before GetSerialization, and the credential reports progress and asks
    /// whether to go on through pqcws.
    /// </summary>
    public interface IConnectableCredentialProviderCredential : ICredentialProviderCredential
    {
        int Connect(IQueryContinueWithStatus pqcws);
        int Disconnect();
    }

    public interface IQueryContinueWithStatus
    {
        /// <summary>
        /// S_OK to go on, S_FALSE once the user has cancelled.
        /// </summary>
        int QueryContinue();
        int SetStatusMessage(string psz);
    }

    public interface ICredentialProviderEvents
    {
        /// <summary>
        /// Asks the host to enumerate the provider's credentials again.
        /// </summary>
        int CredentialsChanged(ulong upAdviseContext);
    }

    public interface ICredentialProviderCredentialEvents
    {
        int SetFieldState(ICredentialProviderCredential pcpc, uint dwFieldID, _CREDENTIAL_PROVIDER_FIELD_STATE cpfs);
        int SetFieldInteractiveState(ICredentialProviderCredential pcpc, uint dwFieldID, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE cpfis);
        int SetFieldString(ICredentialProviderCredential pcpc, uint dwFieldID, string psz);
        /// <summary>
        /// For 004's PinGrid image, which its missing RefreshDevicelessValues renews on the tile.
        /// </summary>
        int SetFieldBitmap(ICredentialProviderCredential pcpc, uint dwFieldID, IntPtr hbmp);
        int SetFieldSubmitButton(ICredentialProviderCredential pcpc, uint dwFieldID, uint dwAdjacentTo);
        /// <summary>
        /// The window that the host's UI runs in, to own the provider's dialogs.
        /// </summary>
        int OnCreatingWindow(out IntPtr phwndOwner);
    }

    public interface ICredentialProviderCredentialEvents2 : ICredentialProviderCredentialEvents
    {
        int BeginFieldUpdates();
        int EndFieldUpdates();
        int SetFieldOptions(ICredentialProviderCredential credential, uint fieldID, CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS options);
    }

    public interface ICredentialProviderUserArray
    {
        int GetAccountOptions(ref CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS credentialProviderAccountOptions);
        int GetCount(out uint userCount);
        int GetAt(uint userIndex, ref ICredentialProviderUser user);
    }

    public interface ICredentialProviderUser
    {
        int GetSid(ref string sid);
        int GetProviderID(ref Guid providerID);
        /// <summary>
        /// The providers ask for PKEY_Identity_QualifiedUserName (PropertyKeys.Identity).
        /// </summary>
        int GetStringValue(ref _tagpropertykey key, ref string stringValue);
    }

    /// <summary>
    /// HRESULT values. HResult and HResults are the names other files of the providers use.
    /// </summary>
    public class HRESULT
    {
        protected HRESULT() { }

        public const int S_OK = 0;
        public const int S_FALSE = 1;
        public const int E_NOTIMPL = unchecked((int)0x80004001);
        public const int E_FAIL = unchecked((int)0x80004005);
        public const int E_INVALIDARG = unchecked((int)0x80070057);
    }

    public sealed class HResult : HRESULT { private HResult() { } }

    public sealed class HResults : HRESULT { private HResults() { } }

    /// <summary>
    /// NTSTATUS values that ReportResult receives.
    /// </summary>
    public static class NTStatusCode
    {
        public const int STATUS_SUCCESS = 0;
    }

    /// <summary>
    /// dwFlags of CredPackAuthenticationBuffer (wincred.h).
    /// </summary>
    [Flags]
    public enum CredentialPackFlags
    {
        CRED_PACK_WOW_BUFFER = 0x2
    }

    /// <summary>
    /// Imported by 004's PasswordCredential with a static using; none of its members is used.
    /// </summary>
    public static class PasswordChangeNotification
    {
    }
}
