using System;
using System.Runtime.InteropServices;
using System.Security;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    /// <summary>
    /// The ordinal comparison of two secure strings that the security key dialog's PIN check calls;
    /// both are read through a BSTR that is zeroed and freed afterwards.
    /// </summary>
    internal static class SecureStringExtensions
    {
        public static bool EqualsOrdinal(this SecureString value, SecureString other)
        {
            if (value.Length != other.Length)
            {
                return false;
            }

            IntPtr first = Marshal.SecureStringToBSTR(value);
            IntPtr second = Marshal.SecureStringToBSTR(other);
            try
            {
                for (int i = 0; i < value.Length; i++)
                {
                    if (Marshal.ReadInt16(first, i * 2) != Marshal.ReadInt16(second, i * 2))
                    {
                        return false;
                    }
                }
                return true;
            }
            finally
            {
                Marshal.ZeroFreeBSTR(first);
                Marshal.ZeroFreeBSTR(second);
            }
        }
    }
}
