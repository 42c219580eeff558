using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography;

namespace Fenrirex.WDA
{
    /// <summary>
    /// These helpers read SecureString contents through a BSTR and zero the unmanaged copy
    /// afterwards.
    /// </summary>
    public static class SecureStringExtensions
    {
        /// <summary>
        /// Constant for comparing 2 strings
        /// </summary>
        private const int CSTR_EQUAL = 2;

        /// <summary>
        /// Import compare with 2 lpStrings
        /// </summary>
        /// <param name="lpString1"></param>
        /// <param name="cchCount1"></param>
        /// <param name="lpString2"></param>
        /// <param name="cchCount2"></param>
        /// <param name="bIgnoreCase"></param>
        /// <returns></returns>
        [DllImport("kernel32")]
        private static extern int CompareStringOrdinal(System.IntPtr lpString1, int cchCount1, System.IntPtr lpString2, int cchCount2, bool bIgnoreCase);

        /// <summary>
        /// Import compare with 1 lpString
        /// </summary>
        /// <param name="lpString1"></param>
        /// <param name="cchCount1"></param>
        /// <param name="lpString2"></param>
        /// <param name="cchCount2"></param>
        /// <param name="bIgnoreCase"></param>
        /// <returns></returns>
        [DllImport("kernel32")]
        private static extern int CompareStringOrdinal(System.IntPtr lpString1, int cchCount1, [MarshalAs(UnmanagedType.LPWStr)] string lpString2, int cchCount2, bool bIgnoreCase);

        /// <summary>
        /// Gets the Byte array (unicode string) from the secure string passed. 
        /// Makes sure ZeroFreeBSTR is called to cleanup the Marshalled string
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="data"></param>
        /// <param name="func"></param>
        /// <returns></returns>
        public static T Process<T>(this SecureString data, System.Func<byte[], T> func)
        {
            // Only the low byte of each UTF-16 character is kept, so each character becomes one
            // byte. For example, "Ab" gives { 0x41, 0x62 }.
            byte[] rawData = null;
            nint unmanagedString = Marshal.SecureStringToBSTR(data);
            int i = 0;
            GCHandle pin = default;
            try
            {
                // The array is pinned so the GC cannot move it and leave unzeroed copies behind.
                rawData = new byte[data.Length];
                pin = GCHandle.Alloc(rawData, GCHandleType.Pinned);
                for (; i < rawData.Length; i++)
                {
                    rawData[i] = Marshal.ReadByte(unmanagedString, i * 2);
                }
                // The buffer is zeroed once func returns, so func must not keep or return a
                // reference to the array.
                return func(rawData);
            }
            finally
            {
                // This runs even when func throws, so the BSTR is always cleared and freed.
                Marshal.ZeroFreeBSTR(unmanagedString);
                if (rawData is byte[])
                    Array.Clear(rawData, 0, rawData.Length);
                if (pin.IsAllocated)
                    pin.Free();
            }
        }

        /// <summary>
        /// Verifies that the secure string passed is numeric
        /// </summary>
        /// <param name="value"></param>
        /// <returns>true the secure string is numeric, otherwise false</returns>
        public static bool IsNumeric(this SecureString value)
        {
            // A null or empty value counts as not numeric. The method returns before any unmanaged
            // copy is made.
            if (value == null || value.Length == 0)
            {
                return false;
            }

            nint unmanagedString = Marshal.SecureStringToBSTR(value);

            int i = 0;
            try
            {
                for (; i < value.Length; i++)
                {
                    // The offset i * 2 steps over the UTF-16 characters and reads the low byte of
                    // each.
                    byte b = Marshal.ReadByte(unmanagedString, i * 2);
                    if (b < '0' || b > '9')
                    {
                        return false;
                    }
                }
                // Every character was checked. A single non-digit ends the loop early and returns
                // false.
                return true;
            }
            finally
            {
                Marshal.ZeroFreeBSTR(unmanagedString);
            }
        }

        /// <summary>
        /// Gets the Byte array (unicode string) from the secure string passed. 
        /// Makes sure ZeroFreeBSTR is called to cleanup the Marshalled string
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public static byte[] GetBytes(this SecureString data)
        {
            // Unlike Process, this returns the array without clearing it. The caller owns
            // the plaintext bytes and must zero them.
            nint unmanagedString = Marshal.SecureStringToBSTR(data);
            try
            {
                var rawData = new byte[data.Length];
                for (int i = 0; i < rawData.Length; i++)
                {
                    rawData[i] = Marshal.ReadByte(unmanagedString, i * 2);
                }
                return rawData;
            }
            finally
            {
                // Only the BSTR is zeroed here. The returned array still holds the data.
                Marshal.ZeroFreeBSTR(unmanagedString);
            }
        }
    }
}
