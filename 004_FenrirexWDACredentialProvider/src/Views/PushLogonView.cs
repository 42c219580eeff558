/*
 * Lays out the push-logon tile's fields and builds one credential for each tile. For each tile it
 * picks the display groups that appear, the field that gets focus and whether the tile logs on
 * with no typing. For a known user, CreateCredential gets settings from GetUserSettings, which
 * starts from policy and lets GetDisplayFields narrow them by the agent service's answers over the
 * named pipe. The typed-username tile uses policy alone. The group names given in AddFields must
 * match the strings CreateCredential adds, since those names decide which fields a tile shows.
 */
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.CredentialProvider.Views
{
    /// <summary>
    /// Sign-in tile view for push approval: the password (unless a stored one serves), a one-time
    /// code where push cannot be used, expiry labels and the forgot-password and reset links.
    /// </summary>
    public class PushLogonView : CredentialView
    {
        /// <summary>
        /// CreateCredential reads sids and usernames by the same index, so the two lists must line
        /// up entry for entry.
        /// </summary>
        public PushLogonView(CredentialProvider provider, List<string> sids, List<string> usernames)
            : base(provider, true, sids, usernames)
        {
            Common.Log.AddHeader1("PushLogonView Constructor");
            Common.Log.AddText("Got sids: " + string.Join(",", sids), true, ".ctor");

            // One tile for each known SID plus one where the user types a username.
            CredentialCount = sids.Count + 1;
        }

        /// <summary>
        /// Each field gets a label, a display group (the fifth argument, such as accountExpiry) and
        /// a name (such as txtPassword) that other code finds it by. The trailing GUIDs are the
        /// Windows CPFG field kinds that tell the logon UI which field is the logo, a provider
        /// label or the logon password.
        /// </summary>
        public override void AddFields()
        {
            Common.Log.AddHeader1("AddFields");
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE, "Icon", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_DESELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, null, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LOGO));
            // Both expiry labels start with empty text and show only when CreateCredential adds
            // their groups.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, "", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "accountExpiry", "lblAccountExpiry", null, "", null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, "", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "passwordExpiry", "lblPasswordExpiry", null, "", null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_EDIT_TEXT, Resource.Username, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "showUsername", "txtUsername");
            // Belongs to the Password group, which CreateCredential leaves out when a stored AD
            // password lets the user log on without typing one.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.Password, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "Password", "txtPassword", null, null, null, Guid.Parse(CPFG_LOGON_PASSWORD_GUID));
            // Shown only through the OneTimeCode group, which is added for tiles that cannot use
            // push.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.OneTimeCode, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "OneTimeCode", "txtOneTimeCode");
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON, Resource.Submit, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, "btnSubmit");
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK, Resource.ForgotPassword, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY, "forgotPasswordLink", "cmdStartForgotPassword", null, Resource.ForgotPassword);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK, Resource.ResetPassword, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY, "resetPasswordLink", "cmdStartResetPassword", null, Resource.ResetPassword);
            // The reset-code label, the destination combo box (which starts with an empty list)
            // and the cancel link share the forgotPassword group, which CreateCredential does not
            // add when it builds a tile.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, Resource.SendResetCode, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "forgotPassword", "lblSendResetCode", null, Resource.SendResetCode, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMBOBOX, Resource.ResetCodeDestination, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "forgotPassword", "cmbSendTo", null, null, new List<string>());
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK, Resource.Cancel, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY, "forgotPassword", "cmdCancelForgotPassword", null, Resource.Cancel);
            // Hidden label with the provider's name; the field below shows the same text on the
            // deselected tile.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SMALL_TEXT, "Fenrirex Credential Provider", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, "Fenrirex Credential Provider", null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, "Fenrirex Credential Provider", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_DESELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, "lblUserDescription", null, "Fenrirex Credential Provider");
        }

        /// <summary>
        /// Builds one tile; the index after the last SID is the tile for a typed username. The
        /// credential asks for a one-time code instead of a push where it has no SID, the service
        /// is offline, the user cancelled a push or pushes are throttled; the tile logs on as soon
        /// as it is selected when no password need be typed.
        /// </summary>
        public override ICredentialProviderCredential CreateCredential(int dwIndex)
        {
            Common.Log.AddHeader1("CreateCredential");
            Common.Log.AddText($"dwIndex: {dwIndex}", true, "CreateCredential");

            try
            {
                // Example: with two SIDs, CredentialCount is 3, so index 2 gives a null sid and
                // the typed-username tile. When Sids is empty, every index gives a null sid.
                string sid = Sids.Count > 0 && dwIndex < Sids.Count ? Sids[dwIndex] : null;
                var fenrirexProvider = (FenrirexProvider)Provider;
                UserSettings userSettings;
                string domain = null;
                string username = null;
                string focusField = "txtPassword";

                if (sid == null)
                {
                    Common.Log.AddText("Creating PushCredential for null sid", true, "CreateCredential");
                    userSettings = GetDefaultSettingsFromPolicy();
                    // The typed-username tile gets the machine's domain name in upper case and
                    // puts focus on the username box.
                    domain = Environment.UserDomainName.ToUpper();
                    focusField = "txtUsername";
                }
                else
                {
                    Common.Log.AddText("Creating PushCredential for sid: " + sid, true, "CreateCredential");
                    // Usernames is indexed like Sids, so this username belongs to the same tile as
                    // the SID.
                    username = Usernames[dwIndex];
                    userSettings = GetUserSettings(username);
                }

                var displayGroups = new List<string>();
                if (sid == null)
                {
                    // Only the typed-username tile shows the username box.
                    displayGroups.Add("showUsername");
                }

                // otcStep is true when this tile cannot use push: it has no known user, the
                // service is offline, a push was cancelled in this provider, or pushes are
                // throttled.
                var otcStep = sid == null || userSettings.IsOffline || fenrirexProvider.Mode == ProviderMode.PushCancelled || userSettings.IsPushThrottled;
                // The code box is added only while the service works and the settings allow the
                // controls. Focus moves to it only on a known user's tile, so the typed-username
                // tile keeps focus on the username box.
                if (fenrirexProvider.ServiceOperational && userSettings.DisplayFenrirexControls && otcStep)
                {
                    displayGroups.Add("OneTimeCode");
                    if (sid != null)
                    {
                        focusField = "txtOneTimeCode";
                    }
                }

                // Offline users and the CREDUI scenario get no expiry labels and no reset links.
                if (!userSettings.IsOffline && fenrirexProvider.GetCurrentUsage() != _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI)
                {
                    if (userSettings.CanShowAccountExpiry)
                    {
                        displayGroups.Add("accountExpiry");
                    }
                    if (userSettings.CanShowPasswordExpiry)
                    {
                        displayGroups.Add("passwordExpiry");
                    }
                    // An OIDC reset takes precedence: when it is on, the SMS and email resets get
                    // no link and are not added to ActivePasswordResets, even if their settings
                    // are on.
                    if (userSettings.UsePasswordResetOidc)
                    {
                        displayGroups.Add("resetPasswordLink");
                    }
                    else if (userSettings.UsePasswordResetSms || userSettings.UsePasswordResetEmail || userSettings.UsePasswordResetAlternateEmail)
                    {
                        // ActivePasswordResets receives the reset kinds this tile offers, added in
                        // SMS, email, alternate email order.
                        displayGroups.Add("forgotPasswordLink");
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

                // Worked case: a known user with the service online and no cancel or throttle
                // gives otcStep false, so autoLogin starts true. It stays true only if the service
                // is operational, passwordless is enabled and a valid SSO AD password exists.
                // Otherwise the password box is shown and autoLogin is cleared.
                var autoLogin = !otcStep;
                if (!fenrirexProvider.ServiceOperational || !userSettings.EnableADPasswordless || !userSettings.ValidSSOADPasswordExists)
                {
                    displayGroups.Add("Password");
                    autoLogin = false;
                }

                Common.Log.AddText($"Returning new PushCredential object with DisplayGroups:[{string.Join(",", displayGroups)}], focusField: {focusField}, autoLogin: {autoLogin}.", true, "CreateCredential");
                return new PushCredential(this, sid, username, displayGroups, focusField, userSettings, domain, autoLogin);
            }
            catch (Exception ex)
            {
                // Any failure is logged and gives a null credential instead of an exception.
                Common.Log.AddText($"An exception occurred returning a credential. {ex}", true, "CreateCredential");
                return null;
            }
        }

        /// <summary>
        /// Settings for the tile with no user yet: policy alone, with no expiry to show.
        /// </summary>
        private UserSettings GetDefaultSettingsFromPolicy()
        {
            Common.Log.AddHeader2("GetDefaultSettingsFromPolicy");

            // No user is known yet, so the service is not asked anything.
            var userSettings = new UserSettings(((FenrirexProvider)Provider).Policy);
            // Expiry labels need a user, so both are switched off whatever the policy says.
            userSettings.CanShowAccountExpiry = false;
            userSettings.CanShowPasswordExpiry = false;

            // Reset choices get only the bare kind as their label, since there is no user whose
            // phone number or email could be shown.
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
                // A missing resource string becomes empty, so the label is never null.
                userSettings.PasswordResets.Add(Core.PasswordResetTypes.AlternateEmail, Resource.AlternateEmail ?? "");
            }

            return userSettings;
        }

        /// <summary>
        /// Policy narrowed by the service's answer for the user. If asking fails, the controls and
        /// the AD password are both asked for.
        /// </summary>
        private UserSettings GetUserSettings(string username)
        {
            Common.Log.AddHeader2("GetUserSettings");

            var userSettings = new UserSettings(((FenrirexProvider)Provider).Policy);
            try
            {
                GetDisplayFields(username, userSettings);

                // ValidSSOADPasswordExists is set only when the controls show, passwordless is
                // enabled and the service did not ask for the AD password. Otherwise it keeps
                // whatever value UserSettings starts with.
                if (userSettings.DisplayFenrirexControls && userSettings.EnableADPasswordless && !userSettings.ShowADInput)
                {
                    userSettings.ValidSSOADPasswordExists = true;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception getting display fields. {ex}", true, "GetUserSettings");
                // Any pipe or parsing failure falls back to showing the controls and the AD
                // password box and to hiding account expiry. Password expiry and the reset
                // switches keep whatever values they held when the failure happened.
                userSettings.DisplayFenrirexControls = true;
                userSettings.ShowADInput = true;
                userSettings.CanShowAccountExpiry = false;
            }

            Common.Log.AddText($"DisplayFields completed. Got userSettings: {userSettings}", true, "GetUserSettings");
            return userSettings;
        }

        private void GetDisplayFields(string username, UserSettings userSettings)
        {
            Common.Log.AddHeader2("GetDisplayFields");

            var provider = (FenrirexProvider)Provider;
            // With the service down, every service-backed feature is turned off and the pipe is
            // never called. Password expiry is left as policy set it.
            if (!provider.ServiceOperational)
            {
                userSettings.DisplayFenrirexControls = false;
                userSettings.EnableADPasswordless = false;
                userSettings.CanShowAccountExpiry = false;
                userSettings.UsePasswordResetSms = false;
                userSettings.UsePasswordResetEmail = false;
                userSettings.UsePasswordResetAlternateEmail = false;
                userSettings.UsePasswordResetOidc = false;
                return;
            }

            Common.Log.AddText("Getting DeterminePushLogonDisplayFields value for username: " + username, true, "GetDisplayFields");
            // The service answers with flags. This single call decides the controls, the AD input,
            // the offline state, the offline account and which expiry and reset features the
            // service permits.
            var retCode = (PushLogonDisplayFields)provider.NamedPipe.DeterminePushLogonDisplayFields(username);
            Common.Log.AddText($"Got retCode {retCode} from DeterminePushLogonDisplayFields.", true, "GetDisplayFields");

            // None fails safe: the controls and the AD password are both asked for.
            userSettings.DisplayFenrirexControls = retCode == PushLogonDisplayFields.None || retCode.HasFlag(PushLogonDisplayFields.Otc);
            userSettings.ShowADInput = retCode == PushLogonDisplayFields.None || retCode.HasFlag(PushLogonDisplayFields.ADPassword);
            userSettings.HasOfflineAccount = retCode.HasFlag(PushLogonDisplayFields.HasOfflineAccount);

            // Offline mode turns off every reset, OIDC included, and skips the throttle query.
            // Only online users cost a second pipe call, to IsPushThrottled.
            if (retCode.HasFlag(PushLogonDisplayFields.Offline))
            {
                Common.Log.AddText("Service is in offline mode, so we cannot do password resets or push.", true, "GetDisplayFields");
                userSettings.UsePasswordResetSms = false;
                userSettings.UsePasswordResetEmail = false;
                userSettings.UsePasswordResetAlternateEmail = false;
                userSettings.UsePasswordResetOidc = false;
                userSettings.IsOffline = true;
            }
            else
            {
                userSettings.IsPushThrottled = provider.NamedPipe.IsPushThrottled(username);
            }

            // Each feature stays on only if policy and the service both allow it. Policy on with
            // the service flag missing turns the feature off, and a service flag cannot turn on a
            // feature that policy left off. The OIDC reset has no service flag here; only the
            // offline branch clears it.
            if (userSettings.CanShowAccountExpiry && !retCode.HasFlag(PushLogonDisplayFields.ShowAccountExpiry))
            {
                userSettings.CanShowAccountExpiry = false;
            }
            if (userSettings.CanShowPasswordExpiry && !retCode.HasFlag(PushLogonDisplayFields.ShowPasswordExpiry))
            {
                userSettings.CanShowPasswordExpiry = false;
            }
            if (userSettings.UsePasswordResetSms && !retCode.HasFlag(PushLogonDisplayFields.EnablePasswordResetSms))
            {
                userSettings.UsePasswordResetSms = false;
            }
            if (userSettings.UsePasswordResetEmail && !retCode.HasFlag(PushLogonDisplayFields.EnablePasswordResetEmail))
            {
                userSettings.UsePasswordResetEmail = false;
            }
            if (userSettings.UsePasswordResetAlternateEmail && !retCode.HasFlag(PushLogonDisplayFields.EnablePasswordResetAlternateEmail))
            {
                userSettings.UsePasswordResetAlternateEmail = false;
            }

            // Destinations are fetched once for all reset kinds, and only when at least one kind
            // is still on.
            if (userSettings.UsePasswordResetSms || userSettings.UsePasswordResetEmail || userSettings.UsePasswordResetAlternateEmail)
            {
                Common.Log.AddText("Getting PasswordResetValues for username: " + username, true, "GetDisplayFields");
                var passwordResetDestinations = provider.NamedPipe.GetPasswordResetValues(username);
                if (userSettings.UsePasswordResetSms)
                {
                    // The service's answer is indexed 0 for the mobile number, 1 for the email and
                    // 2 for the alternate email. Each label is the formatted destination followed
                    // by the kind in brackets.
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
        }
    }
}
