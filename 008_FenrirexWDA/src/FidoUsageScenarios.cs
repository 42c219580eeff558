/*
 * Scenarios in which a security-key logon can run; Invalid is zero, the default value.
 */
namespace Fenrirex.WDA;

public enum FidoUsageScenarios
{
    Invalid,
    Logon,
    UnlockWorkstation,
    ChangePassword,
    CredUi,
    Plap
}
