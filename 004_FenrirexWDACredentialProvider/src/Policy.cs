/*
 * Reads the logon screen's group policy into properties: the inherited agent values first through
 * base.Load, then the provider's own flags and strings from one policy key. Flags go through
 * IsSet, and a missing string value becomes an empty string. Several inherited values are given
 * again under the names the provider uses, and the TimeSpan timeouts are cut to whole seconds (2.9
 * seconds reads as 2). Until Load runs, every property keeps its type default (false, or a null
 * string), so Load must be called before anything reads them.
 */
using Microsoft.Win32;

namespace Fenrirex.WDA.CredentialProvider
{
    /// <summary>
    /// The group policy of the logon screen: the agent's policy (011), which the service reads from
    /// the same key, under the names and units the provider uses, and the values only the provider
    /// reads: which other sign-in providers to hide, tile texts, and the password reset and browser
    /// logon switches. A flag is on only when its DWORD reads 1.
    /// </summary>
    public class Policy : Fenrirex.WDA.Directory.DesktopLoginAgentPolicy
    {
        /// <summary>
        /// Relative key path that Load opens through the Registry type, both for the provider's own
        /// values and for the string lookups.
        /// </summary>
        private const string PolicyPath = "Software\\Policies\\Fenrirex\\Windows Desktop Agent";

        /// <summary>
        /// These flags name the built-in and other sign-in and password-change providers to hide;
        /// each stays false until Load sets it.
        /// </summary>
        public bool DisableWindowsUsernamePasswordLogons { get; set; }
        public bool DisableWindowsSmartCardLogons { get; set; }
        public bool DisableWindowsHello4bPinLogons { get; set; }
        public bool DisableWindowsHello4bFingerprintLogons { get; set; }
        public bool DisableWindowsHello4bFaceLogons { get; set; }
        public bool DisableWindowsHello4bTrustedSignalLogons { get; set; }
        public bool DisablePicturePasswordLogons { get; set; }
        public bool DisableIrisLogons { get; set; }
        public bool DisableCloudExperienceLogons { get; set; }
        public bool DisableFido2Logons { get; set; }
        public bool DisableWindowsDefaultChangePassword { get; set; }
        public bool DisableWindowsSmartCardChangePassword { get; set; }
        /// <summary>
        /// Comma-separated CLSIDs of further providers to hide.
        /// </summary>
        public string DisableCustomLogons { get; set; }
        public bool DisableMyIdMultiFactorLogons { get; set; }
        public bool DisableMyIdFidoLogons { get; set; }
        /// <summary>
        /// The PinPhrase question every tile shows; empty to ask the service for one.
        /// </summary>
        public string FixedPinPhraseQuestion { get; set; }
        public bool EnableShowAccountExpiry { get; set; }
        public bool EnableShowPasswordExpiry { get; set; }
        public bool EnablePasswordResetAlternateEmail { get; set; }
        public bool EnablePasswordResetOidc { get; set; }
        public string PasswordResetOidcClientId { get; set; }
        public string WindowsLogonOidcClientId { get; set; }
        public bool OidcIgnoreCertificateErrors { get; set; }

        /// <summary>
        /// Gives the inherited EnableAdPasswordless under the capitalisation the provider's code
        /// uses; both names read the same value.
        /// </summary>
        public bool EnableADPasswordless => EnableAdPasswordless;
        /// <summary>
        /// 1 PinGrid, 2 PinPhrase.
        /// </summary>
        public int DevicelessProduct => DevicelessOtpAuthProvider;
        /// <summary>
        /// Same inherited value as DisableOfflineDevicelessOtpAuth, under the provider's name.
        /// </summary>
        public bool DisableDevicelessAuthOffline => DisableOfflineDevicelessOtpAuth;
        /// <summary>
        /// Attempts, about a second each, to reach the agent service.
        /// </summary>
        public new int FenrirexWDAServiceAccessTimeout => (int)base.FenrirexWDAServiceAccessTimeout.TotalSeconds;
        /// <summary>
        /// Seconds.
        /// </summary>
        public new int PushAuthenticationTimeout => (int)base.PushAuthenticationTimeout.TotalSeconds;

        /// <summary>
        /// Hides the base Load rather than overriding it, so a call through a
        /// DesktopLoginAgentPolicy reference runs only the inherited half. Logging is set up first,
        /// then base.Load fills the inherited values that the closing log line reports, such as
        /// DisableMFA and DisablePSM.
        /// </summary>
        public new void Load()
        {
            Fenrirex.WDA.Directory.Common.InitialiseLog();
            base.Load();

            var rk = new Registry(PolicyPath);
            DisableWindowsUsernamePasswordLogons = IsSet(rk, "DisableWindowsUsernamePasswordLogons");
            DisableWindowsSmartCardLogons = IsSet(rk, "DisableWindowsSmartCardLogons");
            DisableWindowsHello4bPinLogons = IsSet(rk, "DisableWindowsHello4bPinLogons");
            DisableWindowsHello4bFingerprintLogons = IsSet(rk, "DisableWindowsHello4bFingerprintLogons");
            DisableWindowsHello4bFaceLogons = IsSet(rk, "DisableWindowsHello4bFaceLogons");
            DisableWindowsHello4bTrustedSignalLogons = IsSet(rk, "DisableWindowsHello4bTrustedSignalLogons");
            DisablePicturePasswordLogons = IsSet(rk, "DisablePicturePasswordLogons");
            DisableIrisLogons = IsSet(rk, "DisableIrisLogons");
            DisableCloudExperienceLogons = IsSet(rk, "DisableCloudExperienceLogons");
            DisableFido2Logons = IsSet(rk, "DisableFido2Logons");
            DisableWindowsDefaultChangePassword = IsSet(rk, "DisableWindowsDefaultChangePassword");
            DisableWindowsSmartCardChangePassword = IsSet(rk, "DisableWindowsSmartCardChangePassword");
            // A missing string value comes back as the empty default, so DisableCustomLogons and
            // the other string properties are non-null after Load. DisableCustomLogons keeps the
            // raw comma-separated text, unsplit.
            DisableCustomLogons = rk.GetValue("DisableCustomLogons", RegistryValueKind.String, "").ToString();
            DisableMyIdMultiFactorLogons = IsSet(rk, "DisableMyIdMultiFactorLogons");
            DisableMyIdFidoLogons = IsSet(rk, "DisableMyIdFidoLogons");
            FixedPinPhraseQuestion = rk.GetValue("FixedPinPhraseQuestion", RegistryValueKind.String, "").ToString();
            EnableShowAccountExpiry = IsSet(rk, "EnableShowAccountExpiry");
            EnableShowPasswordExpiry = IsSet(rk, "EnableShowPasswordExpiry");
            EnablePasswordResetAlternateEmail = IsSet(rk, "EnablePasswordResetAlternateEmail");
            EnablePasswordResetOidc = IsSet(rk, "EnablePasswordResetOidc");
            PasswordResetOidcClientId = rk.GetValue("PasswordResetOidcClientId", RegistryValueKind.String, "").ToString();
            WindowsLogonOidcClientId = rk.GetValue("WindowsLogonOidcClientId", RegistryValueKind.String, "").ToString();
            OidcIgnoreCertificateErrors = IsSet(rk, "OidcIgnoreCertificateErrors");
            Common.Log.AddText($"Policy loaded. DisableMFA: {DisableMFA}, DisablePSM: {DisablePSM}, DevicelessProduct: {DevicelessProduct}, DisableCustomLogons: {DisableCustomLogons}", true, "Load");
        }

        /// <summary>
        /// Compares the value's text, so only a stored 1 turns a flag on. A missing value reads as
        /// the default 0 and gives false, and so do 2 and every other number.
        /// </summary>
        private static bool IsSet(Registry rk, string name)
        {
            return rk.GetValue(name, RegistryValueKind.DWord, 0).ToString() == "1";
        }
    }
}
