namespace Fenrirex.WDA.FidoCredentialProvider;

using System;

using Fenrirex;

/// <summary>
/// Policy store of user selection
/// </summary>
public class Policy
{
    /// <summary>
    /// Windows Server 2016 build string, kept alongside the policy values.
    /// </summary>
    private const string WindowsServer2016Version = "10.0.14393.0";

    #region Properties

    /// <summary>
    /// Disable the Security Key tile
    /// </summary>
    public bool DisableSecurityKey { get; set; }

    /// <summary>
    /// Disable Windows Username/Password tile
    /// </summary>
    public bool DisableWindowsUsernamePasswordLogons { get; set; }

    /// <summary>
    /// Disable the Windows SmartCard logons
    /// </summary>
    public bool DisableWindowsSmartCardLogons { get; set; }

    /// <summary>
    /// Disable Windows Hello for Business pin logons
    /// </summary>
    public bool DisableWindowsHello4bPinLogons { get; set; }

    /// <summary>
    /// Disable Windows Hello for Business Fingerprint logons
    /// </summary>
    public bool DisableWindowsHello4bFingerprintLogons { get; set; }

    /// <summary>
    /// Disable Windows Hello for Business Face logons
    /// </summary>
    public bool DisableWindowsHello4bFaceLogons { get; set; }

    /// <summary>
    /// Disable Windows Hello for Business Trusted Signal Device logons
    /// </summary>
    public bool DisableWindowsHello4bTrustedSignalLogons { get; set; }

    /// <summary>
    /// Disable Picture Password Logons
    /// </summary>
    public bool DisablePicturePasswordLogons { get; set; }

    /// <summary>
    /// Disable Iris Logons
    /// </summary>
    public bool DisableIrisLogons { get; set; }

    /// <summary>
    /// Disable Cloud Experience (MyApos) Logons
    /// </summary>
    public bool DisableCloudExperienceLogons { get; set; }

    /// <summary>
    /// Disable FIDO2 tile in login screen
    /// </summary>
    public bool DisableFido2Logons { get; set; }

    /// <summary>
    /// Disable Custom tile in login screen 
    /// </summary>
    public string DisableCustomLogons { get; set; }

    /// <summary>
    /// Disable Fenrirex MyID multi-factor logons
    /// </summary>
    public bool DisableMyIdMultiFactorLogons { get; set; }

    /// <summary>
    /// Disable Fenrirex MyID fido logons
    /// </summary>
    public bool DisableMyIdFidoLogons { get; set; }

    /// <summary>
    /// Disable Windows Default change password
    /// </summary>
    public bool DisableWindowsDefaultChangePassword { get; set; }

    /// <summary>
    /// Disable Windows Smart Card change password
    /// </summary>
    public bool DisableWindowsSmartCardChangePassword { get; set; }

    /// <summary>
    /// Enable Temporary Access Code
    /// </summary>
    public bool EnableTemporaryAccessCode { get; set; }

    #endregion

    #region Public methods

    /// <summary>
    /// Load the policies (settings) from the registry
    /// </summary>
    public void Load()
    {
        // Policy values are logged after the try block so they still appear in the log when
        // loading fails part way.
        Common.Log.AddHeader1("Load");

        // Any failure stops loading at that point. Properties not yet read keep their earlier
        // values, which are false or null on a new instance.
        try
        {
            // Values are read from the machine policy path that administrators set, not from a
            // per-user preference key.
            Registry rk = new("Software\\Policies\\Fenrirex\\Windows Desktop Agent");

            // A flag is on only when the DWORD reads exactly 1. A missing value falls back to
            // false, and 0, 2 or any other number also leave the flag off.
            DisableWindowsUsernamePasswordLogons = rk.GetValue("DisableWindowsUsernamePasswordLogons", RegistryValueKind.DWord, false).ToString() == "1";

            DisableWindowsSmartCardLogons = rk.GetValue("DisableWindowsSmartCardLogons", RegistryValueKind.DWord, false).ToString() == "1";

            DisableWindowsDefaultChangePassword = rk.GetValue("DisableWindowsDefaultChangePassword", RegistryValueKind.DWord, false).ToString() == "1";

            DisableWindowsSmartCardChangePassword = rk.GetValue("DisableWindowsSmartCardChangePassword", RegistryValueKind.DWord, false).ToString() == "1";

            DisableWindowsHello4bPinLogons = rk.GetValue("DisableWindowsHello4bPinLogons", RegistryValueKind.DWord, false).ToString() == "1";

            DisableWindowsHello4bFingerprintLogons = rk.GetValue("DisableWindowsHello4bFingerprintLogons", RegistryValueKind.DWord, false).ToString() == "1";

            DisableWindowsHello4bFaceLogons = rk.GetValue("DisableWindowsHello4bFaceLogons", RegistryValueKind.DWord, false).ToString() == "1";
            
            DisableWindowsHello4bTrustedSignalLogons = rk.GetValue("DisableWindowsHello4bTrustedSignalLogons", RegistryValueKind.DWord, false).ToString() == "1";

            DisablePicturePasswordLogons = rk.GetValue("DisablePicturePasswordLogons", RegistryValueKind.DWord, false).ToString() == "1";

            DisableIrisLogons = rk.GetValue("DisableIrisLogons", RegistryValueKind.DWord, false).ToString() == "1";

            DisableCloudExperienceLogons = rk.GetValue("DisableCloudExperienceLogons", RegistryValueKind.DWord, false).ToString() == "1";
            
            DisableFido2Logons = rk.GetValue("DisableFido2Logons", RegistryValueKind.DWord, false).ToString() == "1";
            
            // Unlike the other policies this one is kept as raw text, with no 0/1 comparison. It
            // is logged below without interpretation.
            DisableCustomLogons = rk.GetValue("DisableCustomLogons", RegistryValueKind.String, false).ToString();

            DisableMyIdMultiFactorLogons = rk.GetValue("DisableMyIdMultiFactorLogons", RegistryValueKind.DWord, false).ToString() == "1";
            
            DisableMyIdFidoLogons = rk.GetValue("DisableMyIdFidoLogons", RegistryValueKind.DWord, false).ToString() == "1";

            // This is the only positive switch. The same exactly-1 rule applies, so it is off
            // unless explicitly set to 1.
            EnableTemporaryAccessCode = rk.GetValue("EnableTemporaryAccessCode", RegistryValueKind.DWord, false).ToString() == "1";
        }
        catch (Exception ex)
        {
            Common.Log.AddText($"Unexpected exception loading policy. {ex}", true, "Load");
        }

        Common.Log.AddText($"DisableWindowsUsernamePasswordLogons: {DisableWindowsUsernamePasswordLogons}", true, "Load");
        Common.Log.AddText($"DisableWindowsSmartCardLogons: {DisableWindowsSmartCardLogons}", true, "Load");
        Common.Log.AddText($"DisableWindowsDefaultChangePassword: {DisableWindowsDefaultChangePassword}", true, "Load");
        Common.Log.AddText($"DisableWindowsSmartCardChangePassword: {DisableWindowsSmartCardChangePassword}", true, "Load");
        Common.Log.AddText($"DisableWindowsHello4bPinLogons: {DisableWindowsHello4bPinLogons}", true, "Load");
        Common.Log.AddText($"DisableWindowsHello4bFingerprintLogons: {DisableWindowsHello4bFingerprintLogons}", true, "Load");
        Common.Log.AddText($"DisableWindowsHello4bFaceLogons: {DisableWindowsHello4bFaceLogons}", true, "Load");
        Common.Log.AddText($"DisableWindowsHello4bTrustedSignalLogons: {DisableWindowsHello4bTrustedSignalLogons}", true, "Load");
        Common.Log.AddText($"DisablePicturePasswordLogons: {DisablePicturePasswordLogons}", true, "Load");
        Common.Log.AddText($"DisableIrisLogons: {DisableIrisLogons}", true, "Load");
        Common.Log.AddText($"DisableCloudExperienceLogons: {DisableCloudExperienceLogons}", true, "Load");
        Common.Log.AddText($"DisableFido2Logons: {DisableFido2Logons}", true, "Load");
        // Concatenation rather than interpolation keeps a null value printing as empty text.
        Common.Log.AddText("DisableCustomLogons: " + DisableCustomLogons, true, "Load");
        Common.Log.AddText($"DisableMyIdMultiFactorLogons: {DisableMyIdMultiFactorLogons}", true, "Load");
        Common.Log.AddText($"DisableMyIdFidoLogons: {DisableMyIdFidoLogons}", true, "Load");
        Common.Log.AddText($"EnableTemporaryAccessCode: {EnableTemporaryAccessCode}", true, "Load");
    }
    #endregion
}
