using Fenrirex.Core;
using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.FidoCredentialProvider.Views
{
    /// <summary>
    /// This class provides a view for the logon screen when the user wants to update the windows password
    /// (after being forced by the system, a new setting or the IPassportCredentialProviderPrivate interface method
    /// </summary>
    public class PasswordCaptureView : CredentialView
    {
        private string _sid = null;
        private bool _update;

        /// <summary>
        /// This view shows a single tile, with count 1 and default index 0, for the account given
        /// by defaultSid. The update flag chooses between the change form and the single-password
        /// capture form.
        /// </summary>
        public PasswordCaptureView(CredentialProvider provider, List<string> sids, List<string> usernames, string defaultSid, bool update) : base(provider, true, sids, usernames)
        {
            Common.Log.AddText($"update: {update}", true, ".ctor");
            CredentialCount = 1;
            DefaultCredential = 0;
            _sid = defaultSid;
            _update = update;
        }

        /// <summary>
        /// Method for adding credential fields
        /// </summary>
        public override void AddFields()
        {
            Common.Log.AddHeader1("AddFields");
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE, "Icon", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_BOTH, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, null, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LOGO), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);

            // "capturePassword" and "updatePassword" match the type string chosen in
            // CreateCredential. Capture uses this one password field, while update uses the old,
            // new and confirm fields.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.Password, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED, "capturePassword", "txtPassword", null, null, null, Guid.Parse(CPFG_LOGON_PASSWORD_GUID), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.OldPassword, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "updatePassword", "txtOldPassword", null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.NewPassword, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "updatePassword", "txtNewPassword", null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.ConfirmPassword, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "updatePassword", "txtConfirmPassword", null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON, Resource.Submit, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);

            // The label is hidden on the tile but still carries the provider name as its value.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, Resource.SecurityKeyProviderName, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, Resource.SecurityKeyProviderName, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
        }

        /// <summary>
        /// Method for providing a password update credentialprovidercredential
        /// </summary>
        /// <param name="dwIndex">Index in list</param>
        /// <returns>LogonPasswordCaptureCredential object</returns>
        public override ICredentialProviderCredential CreateCredential(int dwIndex)
        {
            Common.Log.AddHeader1("CreateCredential");
            Common.Log.AddText("Adding sid " + _sid, true, "CreateCredential");

            string username = null;
            // The cast throws InvalidCastException at run time unless Provider is a
            // SecurityKeyProvider.
            SecurityKeyProvider skp = (SecurityKeyProvider)Provider;
            // With no sid, there is no entry in Usernames to use, so the provider's OtherUsername
            // is taken instead.
            if (_sid == null)
            {
                Common.Log.AddText("Creating LogonPasswordCaptureCredential for null sid.", true, "CreateCredential");
                username = skp.OtherUsername;
            }
            else
            {
                Common.Log.AddText("Creating LogonPasswordCaptureCredential for sid: " + _sid, true, "CreateCredential");
                // The username is taken at the position of defaultSid in the sid list (the first
                // where it is not listed), since the single tile always has dwIndex 0.
                username = Usernames[Math.Max(Sids.IndexOf(_sid), 0)];
            }

            Common.Log.AddText("Adding sid " + (_sid == null ? "(null)" : _sid), true, "CreateCredential");

            // This string must match the field group names used in AddFields.
            string type_ = (_update) ? "updatePassword" : "capturePassword";
            return new LogonPasswordCaptureCredential(this, _sid, username, _update, type_);
        }
    }
}
