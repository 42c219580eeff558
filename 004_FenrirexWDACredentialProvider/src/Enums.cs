/*
 * Defines the option sets and states used across the credential provider. Bit-flag sets choose
 * which fields and links a tile shows, and a mode enum covers the password reset, push and OIDC
 * flows. The rest cover the agent service status, CredUI-style flags and the authentication
 * factors in use. Flag values combine by bitwise OR and are tested with HasFlag or a mask.
 */
using System;
using System.Resources;
using System.Security.Cryptography;

namespace Fenrirex.WDA.CredentialProvider
{
    /// <summary>
    /// Each member is a separate bit, so a configuration can hold several at once: OTC | ADPassword
    /// | ShowPasswordExpiry is 0x29. Off is zero, so HasFlag(Off) is true for every value.
    /// </summary>
    [Flags]
    public enum DisplayFields
    {
        Off = 0x00000000,
        OTC = 0x00000001,
        DevicelessOtpLink = 0x00000002,
        SendMeATokenLink = 0x00000004,
        ADPassword = 0x00000008,
        ShowAccountExpiry = 0x00000010,
        ShowPasswordExpiry = 0x00000020

    }
    [Flags]
    public enum PasswordDisplayFields
    {
        None = 0x00000000,
        AllowPasswordChange = 0x00000001,
        ChangeMfaLink = 0x00000002
    }
    /// <summary>
    /// These six bits match the first six members of PushLogonDisplayFields, so a value cast
    /// between the two keeps the same meaning for those bits.
    /// </summary>
    [Flags]
    public enum PasswordLogonDisplayFields
    {
        None = 0x00000000,
        Offline = 0x00000001,
        ShowAccountExpiry = 0x00000002,
        ShowPasswordExpiry = 0x00000004,
        EnablePasswordResetSms = 0x00000008,
        EnablePasswordResetEmail = 0x00000010,
        EnablePasswordResetAlternateEmail = 0x00000020
    }
    /// <summary>
    /// Members are single bits. HasOfflineAccount through EnablePasswordResetOidc extend the
    /// password logon set up to 0x200.
    /// </summary>
    public enum PushLogonDisplayFields
    {
        None = 0x00000000,
        Offline = 0x00000001,
        ShowAccountExpiry = 0x00000002,
        ShowPasswordExpiry = 0x00000004,
        EnablePasswordResetSms = 0x00000008,
        EnablePasswordResetEmail = 0x00000010,
        EnablePasswordResetAlternateEmail = 0x00000020,
        HasOfflineAccount = 0x00000040,
        ADPassword = 0x00000080,
        Otc = 0x00000100,
        EnablePasswordResetOidc = 0x00000200
    }

    /// <summary>
    /// Members take implicit values from Default = 0 up to OidcCompleted = 7. The aliases below
    /// reuse those numbers rather than adding new ones.
    /// </summary>
    public enum ProviderMode
    {
        Default,
        PasswordResetLogon,
        ResetCodeLogon,
        PasswordResetLogonOther,
        PushCancelled,
        ResetOidcLogon,
        OidcCancelled,
        OidcCompleted,
        // The names other credentials give the same modes: the password change a tile asks for
        // after a logon whose password must change (with the user's SID, or for another user),
        // and the change-password scenario's own mode.
        ChangePassword = PasswordResetLogon,
        ADAutoSignIn = PasswordResetLogon,
        ChangePasswordLogon = PasswordResetLogonOther,
        NewPassword = PasswordResetLogonOther,
        Change = PasswordResetLogonOther,
        /// <summary>
        /// This alias equals Default (0), the value a new or zero-initialized ProviderMode already
        /// holds.
        /// </summary>
        LogonCredential_PasswordResetSet = Default
    }

    /// <summary>
    /// The agent service's ServiceOperational answer once its global settings are loaded.
    /// </summary>
    public enum ServiceStatus
    {
        /// <summary>
        /// No member is zero, so default(ServiceStatus) and any other status number fall outside
        /// the named values. Enum.IsDefined tells them apart.
        /// </summary>
        Operational = 1
    }
    // Based on CREDUIWIN_*
    [Flags]
    public enum CredentialFlag : uint
    {
        CREDUIWIN_GENERIC = 0x00000001,
        CREDUIWIN_CHECKBOX = 0x00000002,
        CREDUIWIN_AUTHPACKAGE_ONLY = 0x00000010,
        CREDUIWIN_IN_CRED_ONLY = 0x00000020,
        CREDUIWIN_ENUMERATE_ADMINS = 0x00000100,
        CREDUIWIN_ENUMERATE_CURRENT_USER = 0x00000200,
        CREDUIWIN_SECURE_PROMPT = 0x00001000,
        CREDUIWIN_PREPROMPTING = 0x00002000,
        CREDUIWIN_INTERNAL_NOPACK_AAD_AUTHORITY = 0x00040000,
        CREDUIWIN_PACK_32_WOW = 0x10000000,
        CREDUIWIN_INTERNAL_HELLO_SMARTCARD = 0x80000000
    }

    /// <summary>
    /// Factors combine as bits, so Mfa | Push is 5. None (0) means no factor is set.
    /// </summary>
    [Flags]
    public enum UsageFlags
    {
        None = 0x00000000,
        Mfa = 0x00000001,
        Psm = 0x00000002,
        Push = 0x00000004,
        Oidc = 0x00000008
    }
}
