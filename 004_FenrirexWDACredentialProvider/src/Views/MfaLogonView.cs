/*
 * Builds the logon tiles for a credential provider that combines a password with a second factor.
 * AddFields registers every field once and tags most of them with a display group name.
 * CreateCredential then chooses, for each tile index, which of those groups are shown and which
 * field gets focus. The list of groups depends on a UserSettings object. For the extra
 * username-entry tile it comes from provider policy alone; for a known user it comes from policy
 * refined by a named-pipe query to the service. The groups, focus field, settings and domain are
 * all handed to a new MfaLogonCredential.
 */
using Fenrirex.WDA.CredentialProvider.EmbeddedResources;
using Fenrirex.WDA.CredentialProvider.Interop;
using static Fenrirex.WDA.CredentialProvider.Common;
using System;
using System.Collections.Generic;
using System.Linq;
namespace Fenrirex.WDA.CredentialProvider.Views
{
    /// <summary>
    /// One tile per known user sid, plus one more tile where the user types a username.
    /// </summary>
    public class MfaLogonView : CredentialView
    {
        public MfaLogonView(CredentialProvider provider, List<string> sids, List<string> usernames) : base(provider, true, sids, usernames)
        {
            Log.AddHeader1("MfaLogonView Constructor");
            Log.AddText("Got sids: " + string.Join(",", sids));
            // The extra tile is the username-entry tile. With two sids there are three tiles:
            // indexes 0 and 1 map to Sids, and index 2 maps to no sid.
            CredentialCount = sids.Count + 1;
        }
        /// <summary>
        /// The displayGroup strings given here must match the group names that CreateCredential
        /// adds, character for character. A misspelt name on either side means that group is never
        /// switched on.
        /// </summary>
        public override void AddFields()
        {
            Log.AddHeader1("AddFields");
            // Logo image, shown on the tile while it is not selected.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE,
                "Icon",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_DESELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                defaultValue: "",
                guidFieldType: Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LOGO),
                options: CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);

            // Grid image. Its group is added only when DevicelessProduct is 1.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE,
                "",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                displayGroup: "PinGridDeviceless",
                name: "imgPinGrid");

            // Account expiry notice. Its group is added only when the service is operational, the
            // controls are displayed and CanShowAccountExpiry survived the checks in
            // GetDisplayFields.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT,
                "",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                displayGroup: "accountExpiry",
                name: "lblAccountExpiry",
                defaultValue: "",
                guidFieldType: Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));

            // Password expiry notice, switched on by the same conditions as the account expiry
            // label, but keyed on CanShowPasswordExpiry.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT,
                "",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                displayGroup: "passwordExpiry",
                name: "lblPasswordExpiry",
                defaultValue: "",
                guidFieldType: Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));

            // Phrase label. Its group is added only when DevicelessProduct is 2.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT,
                "Phrase",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                displayGroup: "PinPhraseDeviceless",
                name: "lblPinPhrase",
                defaultValue: "",
                guidFieldType: Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));

            // Username box. Only the username-entry tile adds "showUsername", so known-user tiles
            // never show it.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_EDIT_TEXT,
                Resource.Username,      //User Name
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                 displayGroup: "showUsername",
                 name: "txtUsername");

            // Password box. It is shown whenever the service is down, passwordless is off, or no
            // valid SSO password is known.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT,
                Resource.Password,      //Password
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                displayGroup: "Password",
                name: "txtPassword",
                guidFieldType: Guid.Parse(CPFG_LOGON_PASSWORD_GUID));

            // One-time code box. It carries the same logon password GUID as txtPassword.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT,
                Resource.OneTimeCode,      //One-time code
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                displayGroup: "OneTimeCode",
                name: "txtOneTimeCode",
                guidFieldType: Guid.Parse(CPFG_LOGON_PASSWORD_GUID));

            // Submit button, registered with no display group.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON,
                Resource.Submit,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                 name: "btnSubmit");

            // Read-only command link. Its group is added only when EnableSendMeAToken is set.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK,
                Resource.SendToken,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY,
                displayGroup: "SendToken",
                name: "cmdSendToken",
                defaultValue: Resource.SendToken);

            // Refresh links for the grid and the phrase are added only on the username-entry tile,
            // and only for the matching DevicelessProduct.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK,
                Resource.RefreshGrid,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY,
                displayGroup: "RefreshGrid",
                name: "cmdRefreshGrid",
                defaultValue: Resource.RefreshGrid);

            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK,
                Resource.RefreshPhrase,
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_READONLY,
                displayGroup: "RefreshPhrase",
                name: "cmdRefreshPhrase",
                defaultValue: Resource.RefreshPhrase);

            // Hidden small text, carrying the label GUID.
            AddField(
                _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SMALL_TEXT,
                "Fenrirex Credential Provider",
                _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_HIDDEN,
                _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                defaultValue: "Fenrirex Credential Provider",
                guidFieldType: Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL));

            // Description text, shown on the tile while it is not selected.
            AddField(
                 _CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT,
                 "Fenrirex Credential Provider",
                 _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_DESELECTED_TILE,
                 _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE,
                 name: "lblUserDescription",
                 defaultValue: "Fenrirex Credential Provider");
        }

        /// <summary>
        /// Returns null instead of throwing if anything fails while the credential is built. The
        /// exception is logged first.
        /// </summary>
        public override ICredentialProviderCredential CreateCredential(int dwIndex)
        {
            Log.AddHeader1("CreateCredential");
            Log.AddText($"dwIndex: {dwIndex}");
            try
            {
                // Any index at or past the end of Sids gives a null sid, which selects the
                // username-entry tile. With Sids = [a, b], dwIndex 2 gives null.
                var sid = Sids.Count > 0 && dwIndex < Sids.Count ? Sids[dwIndex] : null;
                var p = (FenrirexProvider)Provider;
                UserSettings userSettings;

                string domainName = null;
                string username = null;
                // Focus can later be moved to txtUsername or txtPassword, depending on the tile
                // and the settings.
                var initialFocusField = "txtOneTimeCode";               //By default, focus OTC field. 
                if (sid == null)    //user entry
                {
                    Log.AddText("Creating MfaCredential for null sid");
                    userSettings = GetDefaultSettingsFromPolicy();
                    // The domain is filled in only for the username-entry tile, taken from the
                    // process environment and upper-cased. Known-user tiles pass a null domain.
                    domainName = Environment.UserDomainName.ToUpper();
                    initialFocusField = "txtUsername";
                }
                else
                {
                    Log.AddText("Creating MfaCredential for sid: " + sid);
                    // Usernames is indexed with the same dwIndex as Sids, so the two lists must
                    // stay in the same order and have the same length.
                    username = Usernames[dwIndex];
                    userSettings = GetUserSettings(username);
                    // A known user without passwordless must type a password, so focus starts
                    // there instead of on the code box.
                    if (!userSettings.EnableADPasswordless) //Passwordless disabled 
                    {
                        initialFocusField = "txtPassword";
                    }
                }

                var displayGroups = new List<string>();
                p.GetCurrentUsage();

                if (sid == null)
                {
                    displayGroups.Add("showUsername");
                }

                // Every second-factor group is gated here. If the service is not operational, or
                // the settings hide the controls, none of them appear and only the username and
                // password groups are possible.
                if (p.ServiceOperational && userSettings.DisplayFenrirexControls)
                {
                    Log.AddText("Calculating deviceless display groups.");
                    displayGroups.Add("OneTimeCode");

                    //allow send me a token deviceless feature
                    if (userSettings.EnableSendMeAToken)
                    {
                        displayGroups.Add("SendToken");
                    }

                    //display the grid
                    if (userSettings.DevicelessProduct == 1)
                    {
                        displayGroups.Add("PinGridDeviceless");
                    }
                    //display the phrase
                    if (userSettings.DevicelessProduct == 2)
                    {
                        displayGroups.Add("PinPhraseDeviceless");
                    }

                    // Refresh links appear only on the username-entry tile.
                    if (sid == null)
                    {

                        //deviceless button to refresh the grid
                        if (userSettings.DevicelessProduct == 1)
                        {
                            displayGroups.Add("RefreshGrid");
                        }

                        //deviceless button to refresh the phrase
                        if (userSettings.DevicelessProduct == 2)
                        {
                            displayGroups.Add("RefreshPhrase");
                        }
                    }

                    Log.AddText("Showing notification messages.");
                    //allow us to show account expiry notification messages
                    if (userSettings.CanShowAccountExpiry)
                    {
                        displayGroups.Add("accountExpiry");
                    }
                    //allow us to show password expiry notification messages
                    if (userSettings.CanShowPasswordExpiry)
                    {
                        displayGroups.Add("passwordExpiry");
                    }
                }

                // The password group is added if any of the three conditions fails. For example, a
                // known user with passwordless enabled but ValidSSOADPasswordExists false gets
                // Password, and focus moves to txtPassword. The username-entry tile keeps focus on
                // txtUsername.
                if (!p.ServiceOperational || !userSettings.EnableADPasswordless || !userSettings.ValidSSOADPasswordExists)
                {
                    displayGroups.Add("Password");
                    if (sid != null)
                    {
                        initialFocusField = "txtPassword";
                    }
                }

                Log.AddText($"Returning new MfaLogonCredential object with DisplayGroups:[{string.Join(",", displayGroups)}], focusField: {initialFocusField}.");
                return new MfaLogonCredential(this, sid, username, displayGroups, initialFocusField, userSettings, domainName);
            }
            catch (Exception ex)
            {
                Log.AddText($"An exception occurred returning a credential. {ex}");
                return null;
            }
        }

        /// <summary>
        /// Settings for the username-entry tile, where no user is known yet. They start from policy
        /// and are then adjusted for passwordless and for a recent blank-password result.
        /// </summary>
        private UserSettings GetDefaultSettingsFromPolicy()
        {
            Log.AddHeader2("GetDefaultSettingsFromPolicy");
            var p = (FenrirexProvider)Provider;

            var displaySettings = new UserSettings(p.Policy);

            // With passwordless on, an SSO password is assumed to exist. This keeps the Password
            // group off the tile unless the next check undoes it.
            if (displaySettings.EnableADPasswordless)
            {
                Log.AddText($"EnableADPasswordless is set to TRUE. Disable AD Input and assume SSOADPassword exists.");
                displaySettings.ShowADInput = false;
                displaySettings.ValidSSOADPasswordExists = true;
            }

            // Applies only in the CredUI scenario, and only if the last blank-password result is
            // under 60 seconds old. For example, a result from 30 seconds ago sets
            // ValidSSOADPasswordExists back to false, so CreateCredential adds the Password group.
            // One from 90 seconds ago leaves the passwordless assumption in place.
            if (!displaySettings.ShowADInput && p.GetCurrentUsage() == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI && DateTime.Now - FenrirexProvider.LastOtherUserBlankPasswordResult < TimeSpan.FromSeconds(60))
            {
                Log.AddText($"Detected recent credUI blank password. Showing AD Input and setting ValidSSOADPasswordExists to FALSE.");
                displaySettings.ShowADInput = true;
                displaySettings.ValidSSOADPasswordExists = false;
            }

            // Expiry notices are always switched off for the username-entry tile, whatever the
            // policy says.
            displaySettings.CanShowAccountExpiry = false;
            displaySettings.CanShowPasswordExpiry = false;

            return displaySettings;
        }

        /// <summary>
        /// Settings for a known user. They start from policy, are narrowed by the service's answer
        /// in GetDisplayFields, and end with a final passwordless check.
        /// </summary>
        private UserSettings GetUserSettings(string username)
        {
            Log.AddHeader2("GetUserSettings");

            var settings = new UserSettings(((FenrirexProvider)Provider).Policy);

            try
            {
                GetDisplayFields(username, settings);

                if (settings.DisplayFenrirexControls)
                {
                    Log.AddText("DisplayFenrirexControls is TRUE.");
                    // With passwordless on and AD input not requested by the service, an SSO
                    // password is treated as valid.
                    if (settings.EnableADPasswordless && !settings.ShowADInput)
                    {
                        settings.ValidSSOADPasswordExists = true;
                    }
                }
            }
            catch (Exception ex)
            {
                // If the service query fails, the controls and the send-token link are forced on.
                // The rest of the settings stay as they were when the exception was thrown.
                Log.AddText($"Exception getting display fields. {ex}");
                settings.EnableSendMeAToken = true;
                settings.DisplayFenrirexControls = true;
            }

            Log.AddText($"DisplayFenrirexControls: {settings.DisplayFenrirexControls}, " +
                $"EnableADPasswordless: {settings.EnableADPasswordless}, ShowADInput: {settings.ShowADInput}, ValidSSOADPasswordExists: {settings.ValidSSOADPasswordExists}");

            // This runs after the try/catch, so it applies even when GetDisplayFields threw.
            if (settings.EnableADPasswordless && settings.ValidSSOADPasswordExists)
            {
                Log.AddText($"SSO Password is enabled and valid SSO Password exists. Disable AD Input.");
                settings.ShowADInput = false;
            }
            else
            {
                Log.AddText($"No SSO password exists or SSO is disabled.");
            }

            Log.AddText($"DisplayFields completed. Got userSettings: {settings}");
            return settings;
        }

        /// <summary>
        /// Turns the bit flags returned by the service into UserSettings fields. Each flag-driven
        /// field is first reset to false, or to true for HideDevicelessLink, and is then set only
        /// if its bit is present.
        /// </summary>
        private void GetDisplayFields(string username, UserSettings userSettings)
        {
            Log.AddHeader2("GetDisplayFields");
            var p = (FenrirexProvider)Provider;
            // With the service down, the controls and passwordless are both disabled.
            // CreateCredential then adds the Password group through its ServiceOperational check.
            if (!p.ServiceOperational)
            {
                userSettings.DisplayFenrirexControls = false;
                userSettings.EnableADPasswordless = false;
                return;
            }

            Log.AddText("Getting displayfields value for username: " + username);
            DisplayFields retCode;
            retCode = (DisplayFields)p.NamedPipe.DetermineDisplayFields(username);
            Log.AddText($"Got retCode {retCode} from DetermineDisplayFields.");
            // Off returns early. The controls and AD input are turned on, while
            // HideDevicelessLink, EnableSendMeAToken and the expiry flags keep their policy
            // values.
            if (retCode == DisplayFields.Off)
            {
                Log.AddText("DetermineDisplayFields is 0 (Off). FAIL Safe and ensure user must enter an AD Password + MFA");
                userSettings.DisplayFenrirexControls = true;
                userSettings.ShowADInput = true;
                return;
            }

            userSettings.DisplayFenrirexControls = false; //Only set to true if DisplayFields.OTC is specified.
            if (retCode.HasFlag(DisplayFields.OTC))
            {
                userSettings.DisplayFenrirexControls = true;
            }

            userSettings.HideDevicelessLink = true;
            if (retCode.HasFlag(DisplayFields.DevicelessOtpLink))
            {
                userSettings.HideDevicelessLink = false;
            }

            userSettings.EnableSendMeAToken = false;
            if (retCode.HasFlag(DisplayFields.SendMeATokenLink))
            {
                userSettings.EnableSendMeAToken = true;
            }

            userSettings.ShowADInput = false;
            if (retCode.HasFlag(DisplayFields.ADPassword))
            {
                userSettings.ShowADInput = true;
            }

            // The expiry flags can only be narrowed here, never widened. If policy has
            // CanShowAccountExpiry false, it stays false even when the ShowAccountExpiry bit is
            // set. If policy has it true, it stays true only when the bit is present.
            if (userSettings.CanShowAccountExpiry && !retCode.HasFlag(DisplayFields.ShowAccountExpiry))
            {
                userSettings.CanShowAccountExpiry = false;
            }

            if (userSettings.CanShowPasswordExpiry && !retCode.HasFlag(DisplayFields.ShowPasswordExpiry))
            {
                userSettings.CanShowPasswordExpiry = false;
            }
        }
    }
}
