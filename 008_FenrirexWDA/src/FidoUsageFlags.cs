/*
 * Usage modes returned by DetermineUsage on the Fido2 channel; None is zero.
 */
namespace Fenrirex.WDA;

public enum FidoUsageFlags
{
    None,
    Mfa,
    Psm
}
