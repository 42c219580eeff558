/*
 * Holds the per-user logon options a credential view works from. The constructor copies most
 * values from a Policy and gives the rest fixed starting values. Flags it leaves unset, such as
 * HasOfflineAccount, IsOffline, IsPushThrottled and HideDevicelessLink, start false and change
 * only through the public setters. ToString renders the settings as one comma-separated line of
 * name: value pairs.
 */
using Fenrirex.WDA;
using Fenrirex.Core;
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.CredentialProvider
{
    public class UserSettings
    {
        public bool EnableSendMeAToken { get; set; }
        public bool EnableADPasswordless { get; set; }
        public int DevicelessProduct { get; set; }
        public bool DisableDevicelessAuthOffline { get; set; }
        public bool DisableWDAOnLAN { get; set; }
        public int FenrirexWDAServiceAccessTimeout { get; set; }
        public string FixedPinPhraseQuestion { get; set; }
        public bool UseDLAStoredADPassword { get; set; }
        public bool ShowADInput { get; set; }
        public bool DisplayFenrirexControls { get; set; }
        public bool ValidSSOADPasswordExists { get; set; }
        public bool HideDevicelessLink { get; set; }
        public bool CanShowAccountExpiry { get; set; }
        public bool CanShowPasswordExpiry { get; set; }
        public bool UsePasswordResetSms { get; set; }
        public bool UsePasswordResetEmail { get; set; }
        public bool UsePasswordResetAlternateEmail { get; set; }
        public bool UsePasswordResetOidc { get; set; }
        public string PasswordResetOidcClientId { get; set; }
        public string WindowsLogonOidcClientId { get; set; }
        public bool OidcIgnoreCertificateErrors { get; set; }
        public int ShowAccountExpiryDays { get; set; }
        public Dictionary<PasswordResetTypes, string> PasswordResets { get; set; }
        public List<PasswordResetTypes> ActivePasswordResets { get; set; }
        public bool HasOfflineAccount { get; set; }
        public bool IsOffline { get; set; }
        public bool IsPushThrottled { get; set; }

        /// <summary>
        /// A null policy throws at the first property read, before any setting is assigned.
        /// </summary>
        public UserSettings(Policy policy)
        {
            EnableSendMeAToken = policy.EnableSendMeAToken;
            EnableADPasswordless = policy.EnableADPasswordless;
            DevicelessProduct = policy.DevicelessProduct;
            DisableDevicelessAuthOffline = policy.DisableDevicelessAuthOffline;
            DisableWDAOnLAN = policy.DisableWDAOnLAN;
            FenrirexWDAServiceAccessTimeout = policy.FenrirexWDAServiceAccessTimeout;
            FixedPinPhraseQuestion = policy.FixedPinPhraseQuestion;
            // These four do not come from the policy: use of a stored AD password and an existing
            // SSO password start off, and the AD input and Fenrirex controls start shown.
            UseDLAStoredADPassword = false;
            ShowADInput = true;
            DisplayFenrirexControls = true;
            ValidSSOADPasswordExists = false;
            CanShowAccountExpiry = policy.EnableShowAccountExpiry;
            CanShowPasswordExpiry = policy.EnableShowPasswordExpiry;
            UsePasswordResetEmail = policy.EnablePasswordResetEmail;
            UsePasswordResetAlternateEmail = policy.EnablePasswordResetAlternateEmail;
            UsePasswordResetSms = policy.EnablePasswordResetSms;
            // ShowAccountExpiryDays is taken from the policy's NotifyAdAccountExpireDays value.
            ShowAccountExpiryDays = policy.NotifyAdAccountExpireDays;
            // Both reset collections start empty rather than null, so callers can add to them
            // without a null check.
            PasswordResets = new Dictionary<PasswordResetTypes, string>();
            ActivePasswordResets = new List<PasswordResetTypes>();
            // OIDC password reset is on only when the policy enables it and also supplies a
            // non-empty client id. With EnablePasswordResetOidc true but an empty id it stays
            // false, while the id itself is still copied on the next line.
            UsePasswordResetOidc = policy.EnablePasswordResetOidc && !String.IsNullOrEmpty(policy.PasswordResetOidcClientId);
            PasswordResetOidcClientId = policy.PasswordResetOidcClientId;
            WindowsLogonOidcClientId = policy.WindowsLogonOidcClientId;
            OidcIgnoreCertificateErrors = policy.OidcIgnoreCertificateErrors;
        }

        public override string ToString()
        {
            // The string leaves out CanShowPasswordExpiry, FixedPinPhraseQuestion, the two reset
            // collections and the offline and throttle flags, and it includes both OIDC client ids
            // as plain text.
            return $"EnableSendMeAToken: {EnableSendMeAToken}, EnableADPasswordless: {EnableADPasswordless}, DevicelessProduct: {DevicelessProduct}, DisableDevicelessAuthOffline: {DisableDevicelessAuthOffline}, " +
                $"DisableWDAOnLAN: {DisableWDAOnLAN}, FenrirexWDAServiceAccessTimeout: {FenrirexWDAServiceAccessTimeout}, UseDLAStoredADPassword: {UseDLAStoredADPassword}, " +
                $"ShowADInput: {ShowADInput}, DisplayFenrirexControls: {DisplayFenrirexControls}, ValidSSOADPasswordExists: {ValidSSOADPasswordExists}, HideDevicelessLink: {HideDevicelessLink}, " +
                $"CanShowAccountExpiry: {CanShowAccountExpiry}, UsePasswordResetSms: {UsePasswordResetSms}, UsePasswordResetEmail: {UsePasswordResetEmail}, UsePasswordResetAlternateEmail: {UsePasswordResetAlternateEmail}, " +
                $"ShowAccountExpiryDays: {ShowAccountExpiryDays}, UsePasswordResetOidc: {UsePasswordResetOidc}, PasswordResetOidcClientId: {PasswordResetOidcClientId}, WindowsLogonOidcClientId: {WindowsLogonOidcClientId}, OidcIgnoreCertificateErrors: {OidcIgnoreCertificateErrors}";
        }
    }
}
