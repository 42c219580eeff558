/*
 * Builds the sign-in tile layout for the OIDC logon mode and creates one credential per listed
 * account, plus an optional blank tile where any username can be typed. AddFields declares every
 * field once, each with a display-group name. CreateCredential later chooses which groups a tile
 * shows by combining provider policy, the usage scenario and per-user answers fetched over the
 * provider's named pipe. GetUserSettings and GetDisplayFields fill the UserSettings object that
 * CreateCredential reads, so whether to ask for a password or allow automatic passwordless logon
 * is settled in those helpers before the credential is constructed.
 */
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Collections.Generic;
using static System.Environment;
using System.Linq;

namespace Fenrirex.WDA.CredentialProvider.Views
{
    public class OidcLogonView : CredentialView
    {
        /// <summary>
        /// Sids and usernames are parallel lists read with the same credential index;
        /// CreateCredential reads Usernames[dwIndex] for any index that has a sid.
        /// </summary>
        public OidcLogonView(
            CredentialProvider provider,
            List<string> sids,
            List<string> usernames
        ) : base(provider, true, sids, usernames)
        {
            Common.Log.AddHeader1("OidcLogonView Constructor");
            Common.Log.AddText("Got sids: " + string.Join(",", sids), true, ".ctor");

            CREDENTIAL_PROVIDER_ACCOUNT_OPTIONS options = provider.GetAccountOptions();
            // Any non-zero account option adds one tile beyond the known sids. For example, 2 sids
            // give CredentialCount 3, and index 2 then has no sid, so CreateCredential builds the
            // blank username tile for it.
            if (options != 0)
            {
                Common.Log.AddText($"Account Options are set to {options}. Adding blank credential and setting default credential to last credential.", true, ".ctor");
                CredentialCount = sids.Count + 1;

                // The default is the index of the last sid-backed tile; with 2 sids
                // DefaultCredential is 1.
                DefaultCredential = (sids.Count - 1);
            }
        }

        /// <summary>
        /// Declares the full field set in a fixed order. The identifier strings (such as
        /// "btnSubmit") and display-group names (such as "Password") that CreateCredential uses
        /// must match the strings declared here.
        /// </summary>
        public override void AddFields()
        {
            Common.Log.AddHeader1("AddFields");

            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE,
                "Icon",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_DESELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                null,
                null,
                null,
                null,
                null,
                Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LOGO)
            );

            // Both expiry labels start empty and belong to the accountExpiry and passwordExpiry
            // groups. CreateCredential turns these groups on only when the server is not offline
            // and the usage scenario is not CredUI.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT,
                "",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                "accountExpiry",
                "lblAccountExpiry",
                null,
                "",
                null,
                Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL)
            );

            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT,
                "",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                "passwordExpiry",
                "lblPasswordExpiry",
                null,
                "",
                null,
                Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL)
            );

            // Belongs to showUsername, which only the blank tile (null sid) turns on.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_EDIT_TEXT,
                Resource.Username,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                "showUsername",
                "txtUsername"
            );

            // The password box is in the Password group and stays hidden unless CreateCredential
            // decides that passwordless logon cannot be used.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT,
                Resource.Password,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                "Password",
                "txtPassword",
                null,
                null,
                null,
                Guid.Parse(CPFG_LOGON_PASSWORD_GUID)
            );

            // Its identifier btnSubmit is looked up by CreateCredential when the password group is
            // added.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON,
                Resource.Submit,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                null,
                "btnSubmit"
            );

            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SMALL_TEXT,
                "Fenrirex Credential Provider",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                null,
                null,
                null,
                "Fenrirex Credential Provider",
                null,
                Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL)
            );

            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT,
                "Fenrirex Credential Provider",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_DESELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                null,
                "lblUserDescription",
                null,
                "Fenrirex Credential Provider",
                null,
                Guid.Empty
            );
        }

        /// <summary>
        /// Builds the credential for tile dwIndex. If anything throws, it logs the exception and
        /// returns null.
        /// </summary>
        public override ICredentialProviderCredential CreateCredential(int dwIndex)
        {
            Common.Log.AddHeader1("CreateCredential");
            Common.Log.AddText($"dwIndex: {dwIndex}", true, "CreateCredential");

            try
            {
                // An index at or past Sids.Count, such as the extra tile added by the constructor,
                // gets a null sid and becomes the blank tile.
                string sid = Sids.Count > 0 && dwIndex < Sids.Count ? Sids[dwIndex] : null;

                // The cast requires the owning provider to be a FenrirexProvider; any other type
                // throws here and falls into the catch, so the method returns null.
                var fenrirexProvider = (FenrirexProvider)Provider;

                UserSettings userSettings;
                string domain = null;
                string username = null;
                // Focus defaults to the password box for known accounts; the blank tile moves it
                // to the username box below.
                string focusedField = "txtPassword";

                if (sid is null)
                {
                    Common.Log.AddText("Creating OidcCredential for null sid", true, "CreateCredential");
                    userSettings = GetDefaultSettingsFromPolicy();
                    // The blank tile has no account yet, so the domain is taken from
                    // Environment.UserDomainName (through the static using) and upper-cased.
                    domain = UserDomainName.ToUpper();
                    focusedField = "txtUsername";
                }
                else
                {
                    Common.Log.AddText("Creating OidcCredential for sid: " + sid, true, "CreateCredential");
                    username = Usernames[dwIndex];
                    userSettings = GetUserSettings(username);
                }

                List<string> displayGroups = new();
                bool autoLogin = true;

                if (sid is null)
                {
                    displayGroups.Add("showUsername");
                }

                Common.Log.AddText($"Checking if server is offline: {userSettings.IsOffline}", true, "CreateCredential");
                // Expiry labels are skipped when the user settings report offline and in the
                // CredUI scenario. Otherwise each label appears only if its CanShow flag survived
                // GetDisplayFields.
                if (!userSettings.IsOffline && fenrirexProvider.GetCurrentUsage() != _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI)
                {
                    Common.Log.AddText($"Checking expiry display groups from user settings. CanShowAccountExpiry: {userSettings.CanShowAccountExpiry},  CanShowPasswordExpiry: {userSettings.CanShowPasswordExpiry}", true, "CreateCredential");

                    if (userSettings.CanShowAccountExpiry)
                        displayGroups.Add("accountExpiry");

                    if (userSettings.CanShowPasswordExpiry)
                        displayGroups.Add("passwordExpiry");
                }

                // If all of them are true, don't show password UI, show passwordless
                Common.Log.AddText($"Determining if we should show a password. ServiceOperational: {fenrirexProvider.ServiceOperational}, EnableAdPasswordless: {userSettings.EnableADPasswordless}, ValidSSOADPasswordExists: {userSettings.ValidSSOADPasswordExists}, ProviderMode: {fenrirexProvider.Mode}", true, "CreateCredential");
                // Cancel or miscellaneous
                if (!fenrirexProvider.ServiceOperational ||
                    !userSettings.EnableADPasswordless ||
                    !userSettings.ValidSSOADPasswordExists ||
                    fenrirexProvider.Mode == ProviderMode.OidcCancelled
                )
                {
                    // Any single failing condition forces the AD password prompt.
                    // ValidSSOADPasswordExists is only raised in GetUserSettings, so a known
                    // account shows no password box only when the pipe's flags allowed it.
                    Common.Log.AddText("Adding password display group.", true, "CreateCredential");

                    displayGroups.Add("Password");

                    // On the blank tile focus stays on txtUsername even when the password box is
                    // shown.
                    if (sid != null)
                        focusedField = "txtPassword";

                    // Set focus and dwindex
                    SetForField(GetFieldIndex("btnSubmit"), "txtPassword");

                    // autoLogin is passed to OidcCredential and stays true only when the Password
                    // group was not added.
                    autoLogin = false;
                }

                Common.Log.AddText($"Returning new OidcCredential object with DisplayGroups:[{string.Join(",", displayGroups)}], focusField: {focusedField}, autoLogin: {autoLogin}.", true, "CreateCredential");

                return new OidcCredential(
                    this,
                    sid,
                    username,
                    displayGroups,
                    focusedField,
                    userSettings,
                    domain,
                    autoLogin
                );
            }
            catch (Exception ex)
            {
                // Returning null instead of rethrowing keeps the exception inside this method.
                Common.Log.AddText($"An exception occurred returning a credential. {ex}", true, "CreateCredential");

                return null;
            }
        }

        /// <summary>
        /// Used for the blank tile, where there is no username to query. It uses the policy
        /// defaults with both expiry labels turned off.
        /// </summary>
        private UserSettings GetDefaultSettingsFromPolicy()
        {
            Common.Log.AddHeader2("GetDefaultSettingsFromPolicy");

            UserSettings userSettings = new(((FenrirexProvider)Provider).Policy)
            {
                CanShowAccountExpiry = false,
                CanShowPasswordExpiry = false
            };

            return userSettings;
        }

        /// <summary>
        /// Starts from the policy defaults and narrows them with the server's answer. It then marks
        /// an SSO AD password as valid only when Fenrirex controls are shown, passwordless is
        /// enabled and no AD password input is required. Example: a retCode with only
        /// TileShowPassword gives DisplayFenrirexControls true and ShowADInput false. With
        /// EnableADPasswordless set, the flag becomes true, and CreateCredential can leave out the
        /// password box.
        /// </summary>
        private UserSettings GetUserSettings(string username)
        {
            Common.Log.AddHeader2("GetUserSettings");

            UserSettings userSettings = new(((FenrirexProvider)Provider).Policy);

            try
            {
                GetDisplayFields(username, userSettings);

                Common.Log.AddText($"Checking if we can use passwordless. DisplayFenrirexControls: {userSettings.DisplayFenrirexControls}, EnableADPasswordless: {userSettings.EnableADPasswordless}, ShowADInput: {userSettings.ShowADInput}", true, "GetUserSettings");
                if (
                    userSettings.DisplayFenrirexControls &&
                    userSettings.EnableADPasswordless &&
                    !userSettings.ShowADInput
                )
                {
                    userSettings.ValidSSOADPasswordExists = true;
                }
            }
            catch (Exception ex)
            {
                // A pipe failure still returns the settings. Only the account expiry label is
                // turned off here, and ValidSSOADPasswordExists keeps the value the constructor
                // gave it.
                Common.Log.AddText($"Exception getting display fields. {ex}", true, "GetUserSettings");

                userSettings.CanShowAccountExpiry = false;
            }

            Common.Log.AddText($"DisplayFields completed. Got userSettings: {userSettings}", true, "GetUserSettings");

            return userSettings;
        }

        /// <summary>
        /// Translates the flags returned by DetermineOidcLogonDisplayFields into fields of the
        /// UserSettings object passed in, changing that object in place.
        /// </summary>
        private void GetDisplayFields(string username, UserSettings userSettings)
        {
            Common.Log.AddHeader2("GetDisplayFields");

            var fenrirexProvider = (FenrirexProvider)Provider;

            // Without a working service the pipe is not called; only the account expiry label is
            // cleared, and every other policy value stays as it was.
            if (!fenrirexProvider.ServiceOperational)
            {
                userSettings.CanShowAccountExpiry = false;
                return;
            }

            Common.Log.AddText("Getting DetermineOidcLogonDisplayFields value for username: " + username, true, "GetDisplayFields");
            var retCode = (OidcLogonDisplayFields)fenrirexProvider.NamedPipe.DetermineOidcLogonDisplayFields(username);
            Common.Log.AddText($"Got retCode {retCode} from DetermineOidcLogonDisplayFields.", true, "GetDisplayFields");

            if (retCode == OidcLogonDisplayFields.None)
            {
                // This should really never happen, but let's make sure that if it does, they have to enter an AD password
                Common.Log.AddText("DetermineOidcLogonDisplayFields is None. FAIL Safe and ensure user must enter an AD Password + MFA", true, "GetDisplayFields");

                userSettings.DisplayFenrirexControls = true;
                userSettings.ShowADInput = true;
            }
            else
            {
                // Each value starts false and is set only if its bit is present, so a missing bit
                // overrides any policy default.
                userSettings.DisplayFenrirexControls = false;
                if (retCode.HasFlag(OidcLogonDisplayFields.TileShowPassword))
                {
                    userSettings.DisplayFenrirexControls = true;
                }

                userSettings.ShowADInput = false;
                if (retCode.HasFlag(OidcLogonDisplayFields.TileShowADPassword))
                {
                    userSettings.ShowADInput = true;
                }
            }

            if (retCode.HasFlag(OidcLogonDisplayFields.Offline))
            {
                // User cannot do password reset since they need to contact the server,
                // which is down
                Common.Log.AddText("Service is in offline mode, so we cannot do password resets or browser login. The user will have to wait for the server to come online.", true, "GetDisplayFields");
                userSettings.UsePasswordResetSms = false;
                userSettings.UsePasswordResetEmail = false;
                userSettings.UsePasswordResetAlternateEmail = false;
                userSettings.UsePasswordResetOidc = false;

                // IsOffline is what CreateCredential reads to drop the expiry labels.
                userSettings.IsOffline = true;
            }

            // An expiry label needs both the policy permission and the matching on-device bit; if
            // either is missing, the label is hidden.
            if (userSettings.CanShowAccountExpiry && !retCode.HasFlag(OidcLogonDisplayFields.OnDeviceAccountExpire))
                userSettings.CanShowAccountExpiry = false;

            if (userSettings.CanShowPasswordExpiry && !retCode.HasFlag(OidcLogonDisplayFields.OnDevicePasswordExpire))
                userSettings.CanShowPasswordExpiry = false;

            if (retCode.HasFlag(OidcLogonDisplayFields.HasOffineAccount))
            {
                // HasOfflineAccount is only set to true here; a missing bit leaves its earlier
                // value unchanged.
                userSettings.HasOfflineAccount = true;
            }

            Common.Log.AddText($"DisplayFields EnableShowAccountExpiry: {userSettings.CanShowAccountExpiry}, HasOfflineAccount: {userSettings.HasOfflineAccount}, IsOffline {userSettings.IsOffline}", true, "GetDisplayFields");
        }
    }
}
