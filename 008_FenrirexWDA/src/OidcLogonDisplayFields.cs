namespace Fenrirex.WDA;

/// <summary>
/// Bit flags, each a distinct power of two, that can be combined with OR.
/// </summary>
public enum OidcLogonDisplayFields
{
    None = 0,
    Offline = 1,
    ShowAccountExpiry = 2,
    ShowPasswordExpiry = 4,
    EnablePasswordResetSms = 8,
    EnablePasswordResetEmail = 0x10,
    EnablePasswordResetAlternateEmail = 0x20,
    HasOfflineAccount = 0x40,
    ADPassword = 0x80,
    Browser = 0x100,
    // The credential provider's (004) names for the same bits; DisplayHtmlError is a bit the
    // service never sets.
    TileShowPassword = Browser,
    TileShowADPassword = ADPassword,
    OnDeviceAccountExpire = ShowAccountExpiry,
    OnDevicePasswordExpire = ShowPasswordExpiry,
    HasOffineAccount = HasOfflineAccount,
    DisplayOffline = Offline,
    DisplayHtmlError = 0x200
}
