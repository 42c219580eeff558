/*
 * Contract for the calls a Windows logon component makes to the service: PIN and phrase checks,
 * push and OIDC sign-in, PIN and pattern changes, password change, reset and vault storage,
 * account and password expiry, and adding, pairing, syncing or removing authentication devices.
 * Many methods return plain int codes whose meaning is set by the implementation, not by this
 * interface. Some methods take accountName and others accountAndDomainName, so callers must pass
 * the form each parameter names.
 */
using System.Collections.Generic;
using Fenrirex.Core;

namespace Fenrirex.WDA;

public interface IFenrirexWinDLA
{
    string GeneratePhrase(string accountName);
    int ValidateUser(string accountName, string PIN);
    string StartPushAuthentication(string accountAndDomainName, string password);
    string OidcAuthenticate(string accountAndDomainName, string accessToken);

    /// <summary>
    /// matrixSize and pattern are passed together; GetUserPatternChangeGridSize and
    /// GetMinimumPatternSize return per-account grid and pattern sizes.
    /// </summary>
    int PINgridChangePattern(string accountName, int matrixSize, string pattern);

    int GetUserPatternChangeGridSize(string accountName);
    int GetMinimumPatternSize(string accountName);
    bool WorkstationOnLan();
    int SendRealTimeToken(string accountName);
    int GetMinimumPINPassPinCodeLength();
    int GetProvisionedProductPerUser(string accountName);
    int DetermineChangeTechnology(string accountName);
    int ServiceOperational();
    string ValidateUserAdPasswordless(string accountName, string PIN);
    int DetermineDisplayFields(string accountName);
    int SaveVaultAdPassword(string accountName, string password);
    bool AdPasswordExistsInVault(string accountName);
    int DeterminePasswordDisplayFields(string accountName);
    /// <summary>
    /// Same signature as ValidatePassword on IWindowsServiceFido2Channel, returning results as a
    /// string dictionary.
    /// </summary>
    Dictionary<string, string> ValidatePassword(string accountName, string password);
    Dictionary<string, string> GetPasswordPolicy();
    bool UpdatePassword(string accountName, string oldPassword, string newPassword);
    string GenerateGridCap(string accountAndDomainName);
    List<int> GetGridSettings();
    List<Device> GetDevices(string accountAndDomainName);
    int PINPassChangePin(string accountName, string pin);
    int DetermineFormDisplayFields(string accountName);
    int ChangeDeviceHardware(string accountAndDomainName, bool enabled, string tokenId);
    /// <summary>
    /// Returns a plain int, while IWindowsServiceFido2Channel.DetermineUsage returns
    /// FidoUsageFlags.
    /// </summary>
    int DetermineUsage(int cpus);
    string[] GetQrCodeUrl(string accountAndDomainName, DeviceTypes deviceType, int version);
    int AddDeviceHardware(string accountAndDomainName, bool enabled, DeviceTypes tokenType, string tokenId, string remoteSeed);
    int RemoveDeviceHardware(string accountAndDomainName, string tokenId);
    int DeterminePasswordLogonDisplayFields(string accountName);
    int DeterminePushLogonDisplayFields(string accountName);
    int DetermineOidcLogonDisplayFields(string accountName);
    PairKeyParameters GetPairKeyParameters(string accountName);
    string PairDevice(string accountName, string messageId, string tokenType, bool isUpdate, string deviceId);
    bool SyncDevice(string accountName, string deviceId);
    int GetAccountExpiryDays(string accountName);
    int GetPasswordExpiryDays(string accountName);
    bool SendPasswordResetCode(string accountName, PasswordResetTypes resetOption);
    bool ResetPassword(string accountName, string resetCode, string newPassword);
    string[] GetPasswordResetValues(string accountName);
    bool IsPushThrottled(string accountName);
    string GetOathUrl(string accountName);
    int GetMinimumYubiKeyOtpPinCodeLength();
    int YubiKeyOtpChangePin(string accountName, string pin);
    string GetServerAuthority();
}
