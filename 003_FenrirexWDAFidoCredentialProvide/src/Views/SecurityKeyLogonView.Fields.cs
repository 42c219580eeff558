using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.FidoCredentialProvider.Views
{
    /// <summary>
    /// The logon tile's fields and credentials as the provider asks for them: a tile for each user
    /// with a security key, taking the key's PIN (none where the key is biometric only), or a
    /// temporary access code where policy allows one and no registered key is inserted. Logon and
    /// CredUI read the same fields through CredentialFieldRegister.
    /// </summary>
    public partial class SecurityKeyLogonView
    {
        public SecurityKeyLogonViewType Type { get; private set; }

        /// <summary>
        /// True where policy allows no temporary access code, so the key is the only way in.
        /// </summary>
        public bool ForcePasswordOnly { get; private set; }

        private SecurityKeyProvider SecurityKeyProvider => (SecurityKeyProvider)Provider;

        public override void AddFields()
        {
            Common.Log.AddHeader1("AddFields");
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE, "Icon", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_BOTH, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, null, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LOGO), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_EDIT_TEXT, Resource.Username, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED, "username", CredentialFieldRegister.Username, null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.Pin, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED, "pin", CredentialFieldRegister.Password, null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.AccessCode, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED, "accessCode", CredentialFieldRegister.PinCredential, null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON, Resource.Submit, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, Resource.SecurityKeyProviderName, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, Resource.SecurityKeyProviderName, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
        }

        /// <summary>
        /// The tile for the user at dwIndex, or for a typed username past the last one.
        /// </summary>
        public override ICredentialProviderCredential CreateCredential(int dwIndex)
        {
            Common.Log.AddHeader1("CreateCredential");

            var sid = dwIndex < Sids.Count ? Sids[dwIndex] : null;
            var username = dwIndex < Usernames.Count ? Usernames[dwIndex] : null;
            var deviceInfo = SecurityKeyProvider.GetFirstRegisteredKey(sid);
            var deviceOptions = SecurityKeyProvider.GetDeviceOptions(deviceInfo);
            var emergencyAccess = deviceInfo == null && !ForcePasswordOnly;

            var displayGroups = new List<string>();
            if (sid == null)
            {
                displayGroups.Add("username");
            }
            if (emergencyAccess)
            {
                displayGroups.Add("accessCode");
            }
            else if (deviceOptions == null || !(deviceOptions.SupportsUserVerification() && deviceOptions.HasBioEnrolled()))
            {
                displayGroups.Add("pin");
            }

            Common.Log.AddText($"Creating LogonSecurityKeyCredential for sid {sid ?? "(null)"} with display groups [{string.Join(", ", displayGroups)}]", true, "CreateCredential");
            return new LogonSecurityKeyCredential(this, sid, username, deviceInfo, deviceOptions, emergencyAccess, displayGroups);
        }

        private void OnLog(LogLevel level, string message)
        {
            Common.Log.AddText(message, level == LogLevel.Debug, "SecurityKeyLogonView");
        }

        private void OnComplete(bool success, string message = null)
        {
            Common.Log.AddText($"Logon complete. Success: {success}. {message}", true, "OnComplete");
        }

        private void OnComplete(CommandResult result)
        {
            Common.Log.AddText($"Logon complete. Result: {result.Result}. {(result.Data.TryGetValue("error", out var error) ? error : "")}", true, "OnComplete");
        }
    }

    public enum SecurityKeyLogonViewType
    {
        Logon
    }

    public enum LogLevel
    {
        Debug
    }

    /// <summary>
    /// The names of the logon tile's fields.
    /// </summary>
    public static class CredentialFieldRegister
    {
        public const string Username = "txtUsername";
        /// <summary>
        /// The key's PIN.
        /// </summary>
        public const string Password = "txtPin";
        /// <summary>
        /// The temporary access code.
        /// </summary>
        public const string PinCredential = "txtEmergencyAccessCode";
    }

    public enum CommandResultCode
    {
        FAILURE,
        SUCCESS
    }

    /// <summary>
    /// How a logon run by the view ended; Data carries an "error" text on failure.
    /// </summary>
    public class CommandResult
    {
        public CommandResultCode Result { get; set; }
        public Dictionary<string, object> Data { get; set; } = new Dictionary<string, object>();
    }

    public enum ServiceReference
    {
        SECURITYKEY_LOGON
    }

    /// <summary>
    /// A CredUI security-key logon as Common.SendCredUIRequest sends it: the account, the key's
    /// credential id, the symmetric key (Password) and the PIN, used only with usePin.
    /// </summary>
    public class SksLogonFormData
    {
        public string UsernameField { get; set; }
        public string CredentialId { get; set; }
        public string Password { get; set; }
        public bool usePin { get; set; }
        public PinCredential pinCredential { get; set; }
    }
}
