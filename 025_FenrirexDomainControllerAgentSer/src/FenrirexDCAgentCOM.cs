namespace Fenrirex.DomainControllerAgent.COM;

/// <summary>
/// The DC component's side of the agent: the password filter on the domain controller asks the
/// agent's pipe, "/DomainControllerAgent/Service", through this contract.
/// </summary>
public static class FenrirexDCAgentCOM
{
    public interface IFenrirexDCAgent
    {
        /// <summary>
        /// Asked before a password is set (setOperation, an administrator's reset) or changed:
        /// true lets the new password through.
        /// </summary>
        bool PasswordFilter(string accountName, string fullName, string password, bool setOperation);

        /// <summary>
        /// Told after a password was set or changed: the user's secure vault gets the new
        /// password. True when the vault was updated.
        /// </summary>
        bool PasswordChangeNotify(string accountName, string password);
    }
}
