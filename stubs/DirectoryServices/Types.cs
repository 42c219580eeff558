// Stand-in for System.DirectoryServices (see Ldap.cs): the enums and the exception.
using System.Runtime.InteropServices;

namespace System.DirectoryServices
{
    [Flags]
    public enum AuthenticationTypes { Secure = 1, ServerBind = 512 }

    public enum SearchScope { Base = 0, OneLevel = 1, Subtree = 2 }

    /// <summary>A directory error: ErrorCode is the HRESULT ADSI gives, ExtendedErrorMessage the server's text.</summary>
    public class DirectoryServicesCOMException : COMException
    {
        internal DirectoryServicesCOMException(string message, int hresult, string extendedErrorMessage, Exception inner = null)
            : base(message, inner)
        {
            HResult = hresult;
            ExtendedErrorMessage = extendedErrorMessage;
        }

        public string ExtendedErrorMessage { get; }
    }

    /// <summary>A large integer (LDAP Integer8) as a DirectoryEntry's property holds it, ADSI's
    /// IADsLargeInteger: read through HighPart and LowPart; written back as its number. Search
    /// results hold the number itself, as ADSI gives them.</summary>
    public sealed class LargeInteger
    {
        internal LargeInteger(long value) { Value = value; }
        internal long Value { get; }
        public int HighPart => (int)(Value >> 32);
        public int LowPart => unchecked((int)Value);
        public override string ToString() => Value.ToString(Globalization.CultureInfo.InvariantCulture);
    }
}
