using System;
using System.Text;
using Org.BouncyCastle.Crypto.Digests;

namespace Fenrirex.PasswordSecurity
{
    /// <summary>
    /// The NTLM password hash: MD4 of the password's UTF-16LE bytes, as the breach databases and the
    /// password hash database store it (32 upper-case hex digits). Neither .NET nor Mono has MD4,
    /// so BouncyCastle's digest does the work.
    /// </summary>
    public class MD4 : IDisposable
    {
        private readonly MD4Digest _digest = new MD4Digest();

        public string GetNtlmPasswordHash(string password)
        {
            byte[] input = Encoding.Unicode.GetBytes(password ?? string.Empty);
            byte[] hash = new byte[_digest.GetDigestSize()];
            _digest.BlockUpdate(input, 0, input.Length);
            _digest.DoFinal(hash, 0);
            return BitConverter.ToString(hash).Replace("-", string.Empty);
        }

        public void Dispose()
        {
            _digest.Reset();
        }
    }
}
