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
    Browser = 0x100
}
