/*
 * Encrypts byte arrays with DPAPI for the current user, mixing in random entropy made on first use
 * and kept in memory, so Unprotect succeeds only on data protected while the same entropy is held.
 */
namespace Fenrirex.WDA.FidoCredentialProvider;

using System.Security.Cryptography;
using System.Text;

/// <summary>
/// Provides encryption/decryption methods for byte arrays using the DPAPI (Data Protection API):
/// https://docs.microsoft.com/en-us/dotnet/standard/security/how-to-use-data-protection
/// </summary>
public static class SecureBytes
{
    private static byte[]? _additionalEntropy;

    public static byte[] Protect(byte[] data)
    {
        return ProtectedData.Protect(data, GetEntropy(), DataProtectionScope.CurrentUser);
    }

    public static byte[] Unprotect(byte[] data)
    {
        return ProtectedData.Unprotect(data, GetEntropy(), DataProtectionScope.CurrentUser);
    }

    /// <summary>
    /// Five random bytes are drawn on the first call, and every later call returns that same array.
    /// </summary>
    private static byte[] GetEntropy()
    {
        if (_additionalEntropy is null)
        {
            // Create a strong, random entropy
            using var rng = RandomNumberGenerator.Create();
            _additionalEntropy = new byte[5];
            rng.GetBytes(_additionalEntropy);
        }
        return _additionalEntropy;
    }

    /// <summary>
    /// Each byte becomes "0x", two uppercase hex digits and a space, so {10, 255} gives "0x0A 0xFF
    /// ".
    /// </summary>
    public static string PrintValues(byte[] values)
    {
        StringBuilder sb = new();

        foreach (byte value in values)
        {
            sb.Append($"0x{value:X2} ");
        }

        return sb.ToString();
    }
}
