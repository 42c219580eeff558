/*
 * Builds the password sign-in tile for a credential provider: one credential per known account SID
 * plus one extra where the user types a username. AddFields declares every tile control with a
 * group name, and CreateCredential picks which groups a credential shows. It bases that choice on
 * a UserSettings object that starts from the provider's policy. For a known user, GetUserSettings
 * narrows those settings with flags and reset destinations fetched over the provider's named pipe;
 * the username-entry tile uses policy defaults with expiry display turned off. The finished
 * groups, focus field and settings go into a new PasswordCredential.
 */
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.CredentialProvider.Views
{
    public class PasswordLogonView : CredentialView
    {
        public PasswordLogonView(CredentialProvider provider, List<string> sids, List<string> usernames)
            : base(provider, true, sids, usernames)
        {
            Common.Log.AddHeader1("PasswordLogonView Constructor");
            Common.Log.AddText("Got sids: " + String.Join(",", sids), true);

            // One credential per SID plus one more; CreateCredential gives any index at or past
            // the end of Sids a null SID, so the last index becomes the username-entry credential.
            // With 2 SIDs, the count is 3 and index 2 is that tile.
            this.CredentialCount = sids.Count + 1;
        }

        public override void AddFields()
        {
            Common.Log.AddHeader1("AddFields");
            // The fifth argument is the display group that CreateCredential matches against:
            // "default", "showUsername", "accountExpiry", "passwordExpiry", "forgotPasswordLink"
            // and "resetPasswordLink" are added there. The "forgotPassword" controls are not added
            // by CreateCredential. Fields given a null group have no group to match.
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE, "Icon", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_DESELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "default", null, null, null, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LOGO));
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, "", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "accountExpiry", "lblAccountExpiry", null, "", null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, "", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "passwordExpiry", "lblPasswordExpiry", null, "", null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_EDIT_TEXT, Resource.Username, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "showUsername", "txtUsername");
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.Password, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "default", "txtPassword", null, null, null, Guid.Parse(CPFG_LOGON_PASSWORD_GUID), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_ENABLE_PASSWORD_REVEAL);
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON, Resource.Submit, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, "btnSubmit");
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK, Resource.ForgotPassword, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY, "forgotPasswordLink", "cmdStartForgotPassword", null, Resource.ForgotPassword);
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK, Resource.ResetPassword, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY, "resetPasswordLink", "cmdStartResetPassword", null, Resource.ResetPassword);
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, Resource.SendResetCode, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "forgotPassword", "lblSendResetCode", null, Resource.SendResetCode, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));
            // The combo box starts with an empty option list; the reset destinations gathered in
            // UserSettings.PasswordResets are not placed here by this class.
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMBOBOX, Resource.ResetCodeDestination, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "forgotPassword", "cmbSendTo", null, null, new List<string>());
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK, Resource.Cancel, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY, "forgotPassword", "cmdCancelForgotPassword", null, Resource.Cancel);
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SMALL_TEXT, "Fenrirex Credential Provider", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, "Fenrirex Credential Provider", null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));
            this.AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, "Fenrirex Credential Provider", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_DESELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, "lblUserDescription", null, "Fenrirex Credential Provider");
        }

        public override ICredentialProviderCredential CreateCredential(int dwIndex)
        {
            Common.Log.AddHeader1("CreateCredential");
            Common.Log.AddText($"dwIndex: {dwIndex}", true);

            try
            {
                // An index beyond the SID list, or an empty list, means no known account. For
                // example, with an empty Sids list and CredentialCount of 1, index 0 takes this
                // path.
                string sid = ((Sids.Count > 0) && (dwIndex < Sids.Count)) ? Sids[dwIndex] : null;
                FenrirexProvider provider = (FenrirexProvider)Provider;
                UserSettings userSettings;
                string domain = null;
                string username = null;
                string focusField = "txtPassword";
                // The username-entry tile has no account to look up yet, so it uses policy
                // defaults and focuses the username box. A known user already has a name, so focus
                // goes to the password box.
                if (sid == null)
                {
                    Common.Log.AddText("Creating PasswordCredential for null sid", true);
                    userSettings = GetDefaultSettingsFromPolicy();
                    // The domain is only pre-filled for the username-entry tile, taken from the
                    // current process's user domain in upper case; known users pass a null domain.
                    domain = Environment.UserDomainName.ToUpper();
                    focusField = "txtUsername";
                }
                else
                {
                    Common.Log.AddText("Creating PasswordCredential for sid: " + sid, true);
                    username = Usernames[dwIndex];
                    userSettings = GetUserSettings(username);
                }

                // "default" holds the icon and the password box, so every credential shows them.
                var displayGroups = new List<string>();
                displayGroups.Add("default");
                if (sid == null)
                {
                    displayGroups.Add("showUsername");
                }
                // In the CREDUI scenario, expiry labels and reset links are left out, so those
                // credentials show only the base fields.
                if (provider.GetCurrentUsage() != _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI)
                {
                    if (userSettings.CanShowAccountExpiry)
                    {
                        displayGroups.Add("accountExpiry");
                    }
                    if (userSettings.CanShowPasswordExpiry)
                    {
                        displayGroups.Add("passwordExpiry");
                    }
                    // OIDC reset wins over the code-based resets: when it is on, the SMS and email
                    // options are not checked. In that case the forgot-password link is not shown
                    // and ActivePasswordResets gets nothing here.
                    if (userSettings.UsePasswordResetOidc)
                    {
                        displayGroups.Add("resetPasswordLink");
                    }
                    else if (userSettings.UsePasswordResetSms || userSettings.UsePasswordResetEmail || userSettings.UsePasswordResetAlternateEmail)
                    {
                        displayGroups.Add("forgotPasswordLink");
                        // ActivePasswordResets records which reset kinds the credential offers.
                        // The parallel PasswordResets entries with their display labels are filled
                        // in GetDefaultSettingsFromPolicy or GetDisplayFields.
                        if (userSettings.UsePasswordResetSms)
                        {
                            userSettings.ActivePasswordResets.Add(Core.PasswordResetTypes.SMS);
                        }
                        if (userSettings.UsePasswordResetEmail)
                        {
                            userSettings.ActivePasswordResets.Add(Core.PasswordResetTypes.Email);
                        }
                        if (userSettings.UsePasswordResetAlternateEmail)
                        {
                            userSettings.ActivePasswordResets.Add(Core.PasswordResetTypes.AlternateEmail);
                        }
                    }
                }

                Common.Log.AddText($"Returning new PasswordCredential object with DisplayGroups:[{String.Join(",", displayGroups)}], focusField: {focusField}.", true);
                return new PasswordCredential(this, sid, username, displayGroups, focusField, userSettings, domain);
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"An exception occurred returning a credential. {ex}", true);
                return null;
            }
        }

        private UserSettings GetDefaultSettingsFromPolicy()
        {
            Common.Log.AddHeader2("GetDefaultSettingsFromPolicy");

            UserSettings userSettings = new UserSettings(((FenrirexProvider)Provider).Policy);

            // No account is known for this tile, so there are no expiry dates to show, whatever
            // the policy says.
            userSettings.CanShowAccountExpiry = false;
            userSettings.CanShowPasswordExpiry = false;

            // Without a user, destinations cannot be looked up, so each enabled reset kind is
            // labelled with its resource name alone.
            if (userSettings.UsePasswordResetSms)
            {
                userSettings.PasswordResets.Add(Core.PasswordResetTypes.SMS, Resource.Sms);
            }
            if (userSettings.UsePasswordResetEmail)
            {
                userSettings.PasswordResets.Add(Core.PasswordResetTypes.Email, Resource.Email);
            }
            if (userSettings.UsePasswordResetAlternateEmail)
            {
                userSettings.PasswordResets.Add(Core.PasswordResetTypes.AlternateEmail, Resource.AlternateEmail ?? "");
            }

            return userSettings;
        }

        private UserSettings GetUserSettings(string username)
        {
            Common.Log.AddHeader2("GetUserSettings");

            UserSettings userSettings = new UserSettings(((FenrirexProvider)Provider).Policy);

            // If the service lookup throws partway through, account expiry, email and SMS resets
            // are switched off. Other values, such as password expiry, alternate email and OIDC,
            // keep whatever they held when the exception happened.
            try
            {
                GetDisplayFields(username, userSettings);
            }
            catch (Exception ex)
            {
                Fenrirex.WDA.CredentialProvider.Common.Log.AddText($"Exception getting display fields. {ex}", true);

                userSettings.CanShowAccountExpiry = false;
                userSettings.UsePasswordResetEmail = false;
                userSettings.UsePasswordResetSms = false;
            }

            Fenrirex.WDA.CredentialProvider.Common.Log.AddText($"DisplayFields completed. Got userSettings: {userSettings}", true);

            return userSettings;
        }

        /// <summary>
        /// Applies the service's answer as a mask over the policy. An option stays on only if
        /// policy enabled it and the returned flags allow it; options can be turned off here but
        /// never on.
        /// </summary>
        private void GetDisplayFields(string username, UserSettings userSettings)
        {
            Common.Log.AddHeader2("GetDisplayFields");

            FenrirexProvider provider = (FenrirexProvider)Provider;
            // With the service down, everything except password-expiry display is cleared. The
            // method returns before calling the pipe, so PasswordResets stays empty.
            if (!provider.ServiceOperational)
            {
                userSettings.CanShowAccountExpiry = false;
                userSettings.UsePasswordResetEmail = false;
                userSettings.UsePasswordResetSms = false;
                userSettings.UsePasswordResetAlternateEmail = false;
                userSettings.UsePasswordResetOidc = false;
                return;
            }

            Common.Log.AddText("Getting DeterminePasswordLogonDisplayFields value for username: " + username, true);
            // The pipe returns a number cast to the PasswordLogonDisplayFields flags enum; each
            // option below is tested against its own bit.
            var retCode = (PasswordLogonDisplayFields)provider.NamedPipe.DeterminePasswordLogonDisplayFields(username);
            Common.Log.AddText($"Got retCode {retCode} from DeterminePasswordLogonDisplayFields.", true);

            // Offline is matched by equality, not as a flag. It clears every reset kind, including
            // OIDC, which the flag checks below never touch, while the expiry checks still run
            // against the same value.
            if (retCode == PasswordLogonDisplayFields.Offline)
            {
                Common.Log.AddText("Service is in offline mode, so we cannot do password resets.", true);
                userSettings.UsePasswordResetSms = false;
                userSettings.UsePasswordResetEmail = false;
                userSettings.UsePasswordResetAlternateEmail = false;
                userSettings.UsePasswordResetOidc = false;
            }
            if (userSettings.CanShowAccountExpiry && !retCode.HasFlag(PasswordLogonDisplayFields.ShowAccountExpiry))
            {
                userSettings.CanShowAccountExpiry = false;
            }
            if (userSettings.CanShowPasswordExpiry && !retCode.HasFlag(PasswordLogonDisplayFields.ShowPasswordExpiry))
            {
                userSettings.CanShowPasswordExpiry = false;
            }
            // Example: policy enables SMS and email, and the service returns only
            // EnablePasswordResetEmail. SMS is cleared here, email stays on, and only the email
            // destination is fetched below.
            if (userSettings.UsePasswordResetSms && !retCode.HasFlag(PasswordLogonDisplayFields.EnablePasswordResetSms))
            {
                userSettings.UsePasswordResetSms = false;
            }
            if (userSettings.UsePasswordResetEmail && !retCode.HasFlag(PasswordLogonDisplayFields.EnablePasswordResetEmail))
            {
                userSettings.UsePasswordResetEmail = false;
            }
            if (userSettings.UsePasswordResetAlternateEmail && !retCode.HasFlag(PasswordLogonDisplayFields.EnablePasswordResetAlternateEmail))
            {
                userSettings.UsePasswordResetAlternateEmail = false;
            }

            // Destinations are only requested when at least one code-based reset survived the
            // mask, which avoids a second pipe call otherwise.
            if (userSettings.UsePasswordResetSms || userSettings.UsePasswordResetEmail || userSettings.UsePasswordResetAlternateEmail)
            {
                Common.Log.AddText("Getting PasswordResetValues for username: " + username, true);
                // The returned values are read by position: index 0 is the mobile number, 1 the
                // email, 2 the alternate email. Each one is only read when its reset kind is still
                // enabled.
                var passwordResetDestinations = provider.NamedPipe.GetPasswordResetValues(username);
                if (userSettings.UsePasswordResetSms)
                {
                    // The label shown for a reset is the destination formatted by the Core helper,
                    // followed by the reset kind in brackets.
                    userSettings.PasswordResets.Add(Core.PasswordResetTypes.SMS, Core.Common.FormatMobileNumberForReset(passwordResetDestinations[0]) + " (" + Resource.Sms + ")");
                }
                if (userSettings.UsePasswordResetEmail)
                {
                    userSettings.PasswordResets.Add(Core.PasswordResetTypes.Email, Core.Common.FormatEmailNumberForReset(passwordResetDestinations[1]) + " (" + Resource.Email + ")");
                }
                if (userSettings.UsePasswordResetAlternateEmail)
                {
                    userSettings.PasswordResets.Add(Core.PasswordResetTypes.AlternateEmail, Core.Common.FormatEmailNumberForReset(passwordResetDestinations[2]) + " (" + Resource.AlternateEmail + ")");
                }
            }            

            // Only three of the settings are written to this log line; password expiry, alternate
            // email and OIDC are not included.
            Common.Log.AddText($"DisplayFields EnableShowAccountExpiry: {userSettings.CanShowAccountExpiry}, EnablePasswordResetEmail: {userSettings.UsePasswordResetEmail}, EnablePasswordResetSms: {userSettings.UsePasswordResetSms}", true);
        }
    }
}
