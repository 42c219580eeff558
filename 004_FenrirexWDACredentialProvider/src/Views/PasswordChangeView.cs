/*
 * Builds the tile for changing or resetting a password and decides, for each provider mode, which
 * of its fields a tile shows. AddFields reads the provider's current Mode to prefill the username
 * and old password and to pick the initial focus, so the mode must already be set when fields are
 * added. CreateCredential maps the same mode to a list of display-group names; for
 * LogonCredential_PasswordResetSet it also queries the named pipe. It passes that list, with the
 * stored reset code, to a PasswordChangeCredential.
 */
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.CredentialProvider.Views
{
    public class PasswordChangeView : CredentialView
    {
        /// <summary>
        /// Set at construction and passed unchanged to every credential this view creates.
        /// </summary>
        private string _resetCode;

        public PasswordChangeView(
            CredentialProvider provider,
            List<string> sids,
            List<string> usernames,
            string resetCode
        ) : base(provider, true, sids, usernames)
        {
            Common.Log.AddHeader1("PasswordChangeView Constructor");
            Common.Log.AddText("Got sids: " + string.Join(",", sids), true, ".ctor");
            Common.Log.AddText("Got usernames: " + string.Join(",", usernames), true, ".ctor");
            Common.Log.AddText("Got reset code: " + (resetCode is null ? "(null)" : "(set)"), true, ".ctor");

            // With no known accounts, one tile is still needed so a username can be typed. When
            // sids are present, the count is left as the base constructor set it.
            if (sids.Count == 0)
            {
                Common.Log.AddText("No sids found. Setting credential count to 1 for other user mode.", true, ".ctor");
                CredentialCount = 1;
            }

            _resetCode = resetCode;
        }

        public override void AddFields()
        {
            Common.Log.AddHeader1("AddFields");

            var fenrirexProvider = (FenrirexProvider)Provider;

            // At most one of these three is true, because each compares Mode with a different
            // value.
            bool changePassword = fenrirexProvider.Mode == ProviderMode.PasswordResetLogon;
            bool resetCode = fenrirexProvider.Mode == ProviderMode.ResetCodeLogon;
            bool changeOtherPassword = fenrirexProvider.Mode == ProviderMode.PasswordResetLogonOther;

            // Other tiles may show their icon as selected, so show a blank icon for this tile, highlight in cred.Connect()
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE,
                "Icon",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_BOTH,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                null,
                null,
                null,
                null,
                null,
                Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LOGO)
            );


            // Shown through showPasswordCannotChange, the fallback group that CreateCredential
            // uses whenever changePassword ends up false.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT,
                Resource.PasswordCannotBeChanged,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_BOTH,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                "showPasswordCannotChange",
                "lblPasswordChange",
                null,
                Resource.PasswordCannotBeChanged
            );

            // Shares showResetCode with txtResetCode, so the "code sent" message and the code box
            // appear together.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT,
                Resource.ResetCodeSent,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_BOTH,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                "showResetCode",
                "lblResetCodeSent",
                null,
                Resource.ResetCodeSent
            );


            // Prefilled with the provider's OtherUsername only in PasswordResetLogonOther;
            // CreateCredential also writes that name with SetValue for the sid-less tile.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_EDIT_TEXT,
                Resource.Username,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                "showUsername",
                "txtUsername",
                null,
                changeOtherPassword ? fenrirexProvider.OtherUsername : null
            );

            // Starts unfocused in ResetCodeLogon and focused in every other mode.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT,
                Resource.ResetCode,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                resetCode ? _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE : _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED,
                "showResetCode",
                "txtResetCode"
            );

            // Prefilled with the provider's OldPassword in PasswordResetLogon and
            // PasswordResetLogonOther, and focused unless the mode is PasswordResetLogon.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT,
                Resource.OldPassword,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                changePassword ? _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE : _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED,
                "showOldPassword",
                "txtOldPassword",
                null,
                (changePassword || changeOtherPassword) ? fenrirexProvider.OldPassword : null
            );

            // In PasswordResetLogon focus goes to the new password instead, since the old password
            // is already filled in.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT,
                Resource.NewPassword,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                changePassword ? _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED : _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                "showChangePassword",
                "txtNewPassword"
            );

            // Shares showChangePassword with txtNewPassword, so both boxes show or hide together.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT,
                Resource.ConfirmPassword,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                "showChangePassword",
                "txtConfirmPassword"
            );

            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON,
                Resource.Submit,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY
            );

            // Appears only when CreateCredential adds showMfa, which happens only in
            // LogonCredential_PasswordResetSet when the pipe reports ChangeMfaLink.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK,
                Resource.ChangeDevice,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY,
                "showMfa",
                "cmdChangeDevice",
                null,
                Resource.ChangeDevice
            );

            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SMALL_TEXT,
                Resource.CredentialProviderDescription,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                null,
                null,
                null,
                Resource.CredentialProviderDescription,
                null,
                Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL)
            );
        }

        /// <summary>
        /// Sets local flags from the provider mode and then turns them into display groups.
        /// Example: ResetCodeLogon gives [showChangePassword, showResetCode], and
        /// PasswordResetLogonOther gives [showChangePassword, showOldPassword, showUsername].
        /// </summary>
        public override ICredentialProviderCredential CreateCredential(int dwIndex)
        {
            Common.Log.AddHeader1("CreateCredential");

            // An index past the sid list, such as the single tile made when no sids exist, gets a
            // null sid.
            string sid = Sids.Count > 0 && dwIndex < Sids.Count ? Sids[dwIndex] : null;

            var fenrirexProvider = (FenrirexProvider)Provider;

            bool changePassword = false;
            bool displayOldPassword = false;
            bool expireMfa = false;
            bool showChangeDevice = false;
            bool showUsername = false;
            string username = "";

            if (sid is null)
            {
                Common.Log.AddText($"Creating PasswordChangeCredential for null sid. Provider mode is: {fenrirexProvider.Mode}.", true, "CreateCredential");

                // Only this mode supplies a username for the sid-less tile; in other modes that
                // tile keeps the empty username.
                if (fenrirexProvider.Mode == ProviderMode.PasswordResetLogonOther)
                {
                    Common.Log.AddText("Setting fullUsername and txtUsername to " + fenrirexProvider.OtherUsername, true, "CreateCredential");
                    username = fenrirexProvider.OtherUsername;
                    SetValue(GetFieldIndex("txtUsername"), username);
                }
            }
            else
            {
                Common.Log.AddText($"Adding sid {sid}. Provider mode is: {fenrirexProvider.Mode}.", true, "CreateCredential");
                username = Usernames[dwIndex];
            }

            switch (fenrirexProvider.Mode)
            {
                case ProviderMode.LogonCredential_PasswordResetSet:

                    Common.Log.AddText("Setting username " + username + " for sid " + sid, true, "CreateCredential");
                    // This case writes the tile's username into txtUsername and also turns on
                    // showUsername so it is visible.
                    SetValue(GetFieldIndex("txtUsername"), username);

                    showUsername = true;

                    // When the service is down the pipe is skipped and every flag stays false. The
                    // tile then shows only the cannot-change message and the username.
                    if (fenrirexProvider.ServiceOperational)
                    {
                        Common.Log.AddText("Getting passwordDisplayfields value for username: " + username, true, "CreateCredential");
                        var retCode = (PasswordDisplayFields)fenrirexProvider.NamedPipe.DeterminePasswordDisplayFields(username);
                        Common.Log.AddText($"Got retCode {retCode} from DeterminePasswordDisplayFields.", true, "CreateCredential");

                        changePassword = retCode.HasFlag(PasswordDisplayFields.AllowPasswordChange);
                        // The old password box appears exactly when the server allows a change.
                        displayOldPassword = changePassword;
                        showChangeDevice = retCode.HasFlag(PasswordDisplayFields.ChangeMfaLink);
                    }

                    break;
                case ProviderMode.PasswordResetLogon:

                    changePassword = true;
                    displayOldPassword = true;
                    break;
                case ProviderMode.PasswordResetLogonOther:

                    // sid is cleared even when the tile came from a known account, so the
                    // credential is built for the typed-in other user.
                    sid = null;
                    changePassword = true;
                    displayOldPassword = true;
                    showUsername = true;
                    break;
                case ProviderMode.ResetCodeLogon:

                    // A reset code takes the place of the old password: this gives the change
                    // boxes plus the reset code box, and no old password box.
                    changePassword = true;
                    expireMfa = true;

                    break;
                case ProviderMode.ResetOidcLogon:

                    // Same as ResetCodeLogon but without the reset code group, so only
                    // showChangePassword is added.
                    changePassword = true;
                    expireMfa = false;
                    break;
            }

            // Modes not matched by the switch leave every flag false and fall back to the
            // showPasswordCannotChange group.
            List<string> displayGroups = new();

            if (changePassword)
            {
                displayGroups.Add("showChangePassword");

                if (displayOldPassword)
                    displayGroups.Add("showOldPassword");

                // expireMfa is true only in ResetCodeLogon, and it matters only when a change is
                // allowed.
                if (expireMfa)
                    displayGroups.Add("showResetCode");
            }
            else
            {
                displayGroups.Add("showPasswordCannotChange");
            }

            if (showChangeDevice)
            {
                displayGroups.Add("showMfa");
            }

            if (showUsername)
            {
                displayGroups.Add("showUsername");
            }

            Common.Log.AddText("Creating PasswordChangeCredential with displayGroups:[ " + string.Join(", ", displayGroups) + "]", true, "CreateCredential");
            // The reset code stored by the constructor is passed through unchanged.
            return new PasswordChangeCredential(this, sid, username, displayGroups, _resetCode);
        }
    }
}
