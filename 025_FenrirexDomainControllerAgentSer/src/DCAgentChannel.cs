using System.Diagnostics;
using Fenrirex.Core;
using Fenrirex.DomainControllerAgent.COM;
using Fenrirex.PasswordSecurity;

namespace Fenrirex.DomainControllerAgent.Service;

/// <summary>
/// The agent's pipe channel for the DC component: checks a new password against the password
/// security policy the service loaded, and puts a changed password in the user's secure vault.
/// While the policy disables the agent, every password is accepted and the vault is left alone.
/// </summary>
public class DCAgentChannel : FenrirexDCAgentCOM.IFenrirexDCAgent
{
    private static readonly object Lock = new();
    private static PasswordCheck _passwordCheck;

    /// <summary>
    /// Called after the service reloads the password security policy: the next check is made
    /// with the new policy.
    /// </summary>
    public static void Reset()
    {
        lock (Lock)
        {
            _passwordCheck = null;
        }
    }

    public bool PasswordFilter(string accountName, string fullName, string password, bool setOperation)
    {
        var log = Service.Log;
        log.AddHeader1(nameof(PasswordFilter));
        log.AddText($"accountName: {accountName}, fullName: {fullName}, setOperation: {setOperation}", true, [nameof(PasswordFilter)]);
        if (Service.DomainControllerAgentPolicyValues?.DisableDomainControllerAgent == true)
        {
            log.AddText("The agent is disabled by policy: accepted.", true, [nameof(PasswordFilter)]);
            return true;
        }

        try
        {
            PasswordCheck passwordCheck;
            lock (Lock)
            {
                passwordCheck = _passwordCheck ??= new PasswordCheck(Service.PasswordSecurityPolicyValues, LicenceCheckMode.Basic, log);
            }

            var results = passwordCheck.IsPasswordValid(accountName, ActiveDirectoryTools.GetComputerDnsDomainName(), password, false, false, PasswordCheckMode.ChangingPassword);
            // Without the PSM licence no rule of the policy runs, and the domain's own password
            // policy alone decides.
            var accepted = results.ValidLicence != true || results.IsPasswordValid;
            log.AddText($"ValidLicence: {results.ValidLicence}, IsPasswordValid: {results.IsPasswordValid}, accepted: {accepted}", true, [nameof(PasswordFilter)]);
            return accepted;
        }
        catch (Exception ex)
        {
            log.AddText($"Error checking the password: {ex}", true, [nameof(PasswordFilter)]);
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, $"An error occurred checking the new password of {accountName}. The password was accepted.{Environment.NewLine}{ex.Message}",
                EventLogEntryType.Error, 3408);
            return true;
        }
    }

    public bool PasswordChangeNotify(string accountName, string password)
    {
        var log = Service.Log;
        log.AddHeader1(nameof(PasswordChangeNotify));
        log.AddText($"accountName: {accountName}", true, [nameof(PasswordChangeNotify)]);
        if (Service.DomainControllerAgentPolicyValues?.DisableDomainControllerAgent == true)
        {
            log.AddText("The agent is disabled by policy: the vault is not updated.", true, [nameof(PasswordChangeNotify)]);
            return false;
        }

        try
        {
            using var user = new User($"{ActiveDirectoryTools.GetComputerDnsDomainName()}\\{accountName}");
            user.LoadBasic();
            // The domain controller has just set this password, so it is not validated again.
            var updated = user.LoadedBasic && user.SetOnlineVaultAdPassword(password, true);
            log.AddText($"LoadedBasic: {user.LoadedBasic}, vault updated: {updated}", true, [nameof(PasswordChangeNotify)]);
            return updated;
        }
        catch (Exception ex)
        {
            log.AddText($"Error updating the vault: {ex}", true, [nameof(PasswordChangeNotify)]);
            EventLog.WriteEntry(EventLogs.FenrirexDCAService, $"An error occurred updating the secure vault of {accountName}.{Environment.NewLine}{ex.Message}",
                EventLogEntryType.Error, 3409);
            return false;
        }
    }
}
