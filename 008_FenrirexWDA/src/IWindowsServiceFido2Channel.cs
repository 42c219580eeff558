/*
 * Contract for a channel to a Windows service that works with FIDO2 security keys.
 * GetDevicesMessage lists devices as DeviceInfo entries whose Path names a device in the later
 * Path-carrying requests: options, PIN setting, credential creation and assertion. Other members
 * store, enable or remove an account's credentials, check logons, and change or validate
 * passwords.
 */
using Fenrirex.Core.Models.Fido2;
using Fenrirex.WDA.Models;
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA;

public interface IWindowsServiceFido2Channel
{
    bool IsConnected();

    DevicesMessage GetDevicesMessage();

    DeviceOptionsMessage GetDeviceOptionsMessage(string path);

    SetPinResultMessage SetPin(SetPinMessage value);

    /// <summary>
    /// options carries the device's capabilities, as returned by GetDeviceOptionsMessage, alongside
    /// the creation request.
    /// </summary>
    MakeDeviceCredentialResultMessage MakeDeviceCredential(string accountName, MakeDeviceCredentialMessage message, DeviceOptionsMessage options);

    DoAssertionResultMessage DoAssertion(string accountName, DoAssertionMessage message);

    AssertionOptions GetAssertionOptions(string accountName);

    MakeCredentialOptions GetCredentialOptions(string accountName);

    /// <summary>
    /// Takes the credential id as raw bytes, while RemoveCredential and EnableCredential take it as
    /// a string.
    /// </summary>
    bool AddCredential(string accountName, byte[] id, Guid aaGuid, byte[] publicKey, int signCount);

    bool RemoveCredential(string accountName, string id);

    bool EnableCredential(string accountName, string id, bool enabled);

    bool ValidateAccessCode(string accountName, string accessCode);

    /// <summary>
    /// Checks a security-key logon by the symmetric key: it must open the Windows password kept
    /// on the credential. With a temporary access code, checks the code as ValidateAccessCode.
    /// </summary>
    SKLogonResult VerifyWithSymmetricKey(CredentialsMessage message);

    bool UpdateWindowsPassword(string accountName, string oldPassword, string newPassword);

    bool UpdateCredentialPassword(string accountName, string credentialId, string encryptedPassword);

    /// <summary>
    /// Keyed by SID, not by account name like most other members.
    /// </summary>
    bool UserHasDeviceType(string sid, Guid aaGuid);

    bool UserHasCredentials(string sid);

    List<FidoCredential> GetUserCredentials(string accountName);

    FidoUsageFlags DetermineUsage(int cpus);

    Dictionary<string, string> GetPasswordPolicy();

    Dictionary<string, string> ValidatePassword(string accountName, string password);
}
