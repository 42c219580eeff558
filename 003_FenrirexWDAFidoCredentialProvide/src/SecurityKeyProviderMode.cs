namespace Fenrirex.WDA.FidoCredentialProvider
{
    /// <summary>
    /// What the provider's tiles are for: logon with the key, the change-password screen, the
    /// password capture after a key logon (for the tile's user, or for a typed username), the
    /// password reset after an access code, and registering or removing a key.
    /// </summary>
    public enum SecurityKeyProviderMode
    {
        LogonMode,
        PasswordChangeMode,
        PasswordLogonCaptureMode,
        PasswordLogonCaptureOtherMode,
        PasswordLogonResetMode,
        SecurityKeyRegisterMode,
        SecurityKeyRemoveMode
    }
}
