/*
 * Builds the change-password screen's tile layout for registering or removing a security key, and
 * one credential per user. The constructor makes the tile of the provider's DefaultSid the default
 * one when that SID is listed. AddFields fills the field table once; each field's id is its
 * position in the call order. CreateCredential asks the provider for the user's first unregistered
 * key and that key's options, then picks which field groups the tile shows. The remove flag passes
 * unchanged to every credential.
 */
using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.FidoCredentialProvider.Views
{
    /// <summary>
    /// The change-password screen's tile for registering (or removing) a security key: a tile for
    /// each user, for the first inserted key not yet registered for them. It asks for the key's
    /// PIN, or for a new PIN where the key has none, or only for a touch where the key is
    /// biometric; the link enrols a fingerprint or switches to registration.
    /// </summary>
    public class SecurityKeyRegisterView : CredentialView
    {
        private readonly bool _remove;

        public SecurityKeyRegisterView(SecurityKeyProvider provider, List<string> sids, List<string> usernames, bool remove) : base(provider, sids, usernames)
        {
            _remove = remove;
            // DefaultCredential stays 0 unless the SID is found; with sids [A, B] and DefaultSid B
            // it becomes 1.
            if (provider.DefaultSid != null && sids.Contains(provider.DefaultSid))
            {
                DefaultCredential = sids.IndexOf(provider.DefaultSid);
            }
        }

        public override void AddFields()
        {
            Common.Log.AddHeader1("AddFields");
            // Ids run in call order: icon 0, label 1, insert-key text 2, txtPin 3, lblCreatePin 4,
            // txtNewPin 5, txtConfirmPin 6, submit 7, link 8. Reordering these calls renumbers
            // every later field. Fields with no display group show on every tile; the others show
            // only when the credential lists their group.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_TILE_IMAGE, "Icon", _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_BOTH, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, null, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LOGO), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_LARGE_TEXT, _remove ? Resource.RemoveKey : Resource.RegisterKey, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_BOTH, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, _remove ? Resource.RemoveKey : Resource.RegisterKey, null, Guid.Parse(CPFG_CREDENTIAL_PROVIDER_LABEL), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SMALL_TEXT, Resource.InsertSecurityKeyRegister, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "insertKey", "lblInsertKey", null, Resource.InsertSecurityKeyRegister, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.Pin, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED, "pin", "txtPin", null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            // The label, new PIN and confirm PIN fields all share the newPin group, so they appear
            // and hide together.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SMALL_TEXT, Resource.CreatePinUseKey, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "newPin", "lblCreatePin", null, Resource.CreatePinUseKey, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.NewPin, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_FOCUSED, "newPin", "txtNewPin", null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_PASSWORD_TEXT, Resource.ConfirmPin, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "newPin", "txtConfirmPin", null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_SUBMIT_BUTTON, Resource.Submit, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, null, null, null, null, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
            // This link belongs to the key group, which is added only when the key's options could
            // be read.
            AddField(_CREDENTIAL_PROVIDER_FIELD_TYPE.CPFT_COMMAND_LINK, Resource.RegisterKey, _CREDENTIAL_PROVIDER_FIELD_STATE.CPFS_DISPLAY_IN_SELECTED_TILE, _CREDENTIAL_PROVIDER_FIELD_INTERACTIVE_STATE.CPFIS_NONE, "key", "cmdRegisterKey", null, Resource.RegisterKey, null, new Guid(), CREDENTIAL_PROVIDER_CREDENTIAL_FIELD_OPTIONS.CPCFO_NONE);
        }

        public override ICredentialProviderCredential CreateCredential(int dwIndex)
        {
            Common.Log.AddHeader1("CreateCredential");

            var provider = (SecurityKeyProvider)Provider;
            // An index past the end of the lists gives a null SID and username.
            var sid = dwIndex < Sids.Count ? Sids[dwIndex] : null;
            var username = dwIndex < Usernames.Count ? Usernames[dwIndex] : null;
            var deviceInfo = provider.GetFirstUnregisteredKey(sid);
            var deviceOptions = provider.GetDeviceOptions(deviceInfo);

            string displayGroup = null;
            // With no key options, the tile only asks for a key to be inserted. A key that
            // verifies users and has a fingerprint enrolled leaves the group null, so only the
            // ungrouped fields show. Any other key shows pin if it has a PIN and newPin if not.
            if (deviceOptions == null)
            {
                displayGroup = "insertKey";
            }
            else if (!(deviceOptions.SupportsUserVerification() && deviceOptions.HasBioEnrolled()))
            {
                displayGroup = deviceOptions.HasPin() ? "pin" : "newPin";
            }

            Common.Log.AddText($"Creating RegisterSecurityKeyCredential for sid {sid ?? "(null)"} with display group {displayGroup ?? "(none)"}", true, "CreateCredential");
            var credential = new RegisterSecurityKeyCredential(this, sid, username, deviceInfo, deviceOptions, displayGroup, _remove);
            // The key group is added beside the chosen group, so a tile with a readable key shows
            // two groups, for example pin and key.
            if (deviceOptions != null)
            {
                credential.DisplayGroups.Add("key");
            }
            return credential;
        }
    }
}
