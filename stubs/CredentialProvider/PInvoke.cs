// Stand-in for the native calls the credential providers (003, 004) make: the LSA package lookup
// (secur32 LsaConnectUntrusted / LsaLookupAuthenticationPackage / LsaDeregisterLogonProcess),
// credui CredPackAuthenticationBuffer and user32 EnableWindow, with the Kerberos logon structures
// (ntsecapi.h) they fill. No Windows DLL is called: CredPackAuthenticationBuffer packs the credential
// as a KERB_INTERACTIVE_UNLOCK_LOGON whose string buffers hold offsets from the start of the bytes,
// the layout a host unpacks; the package ids are this stand-in's own.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace Fenrirex.WDA.CredentialProvider.Interop
{
    public class PInvoke
    {
        protected PInvoke() { }

        private const uint STATUS_SUCCESS = 0;
        private const uint STATUS_NO_SUCH_PACKAGE = 0xC00000FE;

        /// <summary>
        /// The packages this stand-in knows; a package's id is its place in the list.
        /// </summary>
        private static readonly string[] AuthenticationPackages = { "Negotiate", "Kerberos", "MICROSOFT_AUTHENTICATION_PACKAGE_V1_0" };

        private static readonly HashSet<IntPtr> DisabledWindows = new HashSet<IntPtr>();

        public enum _KERB_LOGON_SUBMIT_TYPE
        {
            KerbInteractiveLogon = 2,
            KerbWorkstationUnlockLogon = 7
        }

        /// <summary>
        /// Length and MaximumLength count bytes. The string constructor copies the text to unmanaged
        /// memory, which BufferPtr then points at; in a packed buffer BufferPtr is an offset instead.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct UNICODE_STRING
        {
            public ushort Length;
            public ushort MaximumLength;
            public IntPtr BufferPtr;

            public UNICODE_STRING(string s)
            {
                Length = (ushort)((s ?? "").Length * 2);
                MaximumLength = (ushort)(Length + 2);
                BufferPtr = Marshal.StringToHGlobalUni(s ?? "");
            }

            public void Init(ushort length, ushort maximumLength, IntPtr buffer)
            {
                Length = length;
                MaximumLength = maximumLength;
                BufferPtr = buffer;
            }
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct _KERB_INTERACTIVE_LOGON
        {
            public _KERB_LOGON_SUBMIT_TYPE MessageType;
            public UNICODE_STRING LogonDomainName;
            public UNICODE_STRING UserName;
            public UNICODE_STRING Password;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct LUID
        {
            public uint LowPart;
            public int HighPart;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct _KERB_INTERACTIVE_UNLOCK_LOGON
        {
            public _KERB_INTERACTIVE_LOGON Logon;
            public LUID LogonId;

            /// <summary>
            /// The structure's own bytes, as it lies in memory.
            /// </summary>
            public byte[] GetBytes()
            {
                var size = Marshal.SizeOf(this);
                var bytes = new byte[size];
                var memory = Marshal.AllocHGlobal(size);
                try
                {
                    Marshal.StructureToPtr(this, memory, false);
                    Marshal.Copy(memory, bytes, 0, size);
                }
                finally
                {
                    Marshal.FreeHGlobal(memory);
                }
                return bytes;
            }
        }

        /// <summary>
        /// LSA_STRING: an ANSI string, Length counting bytes.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct LSA_STRING
        {
            public ushort Length;
            public ushort MaximumLength;
            public IntPtr Buffer;
        }

        /// <summary>
        /// Holds an LSA_STRING over unmanaged memory until disposed.
        /// </summary>
        public sealed class LsaStringWrapper : IDisposable
        {
            public LSA_STRING _string;

            public LsaStringWrapper(string value)
            {
                _string.Length = (ushort)Encoding.ASCII.GetByteCount(value);
                _string.MaximumLength = (ushort)(_string.Length + 1);
                _string.Buffer = Marshal.StringToHGlobalAnsi(value);
            }

            public void Dispose()
            {
                if (_string.Buffer != IntPtr.Zero)
                {
                    Marshal.FreeHGlobal(_string.Buffer);
                    _string.Buffer = IntPtr.Zero;
                }
            }
        }

        public static uint LsaConnectUntrusted(out IntPtr LsaHandle)
        {
            LsaHandle = new IntPtr(1);
            return STATUS_SUCCESS;
        }

        public static uint LsaLookupAuthenticationPackage(IntPtr LsaHandle, ref LSA_STRING PackageName, out uint AuthenticationPackage)
        {
            var name = Marshal.PtrToStringAnsi(PackageName.Buffer, PackageName.Length);
            var index = Array.IndexOf(AuthenticationPackages, name);
            AuthenticationPackage = index < 0 ? 0 : (uint)index;
            return index < 0 ? STATUS_NO_SUCH_PACKAGE : STATUS_SUCCESS;
        }

        public static uint LsaDeregisterLogonProcess(IntPtr LsaHandle)
        {
            return STATUS_SUCCESS;
        }

        /// <summary>
        /// Packs user name and password for the Negotiate package: an interactive logon whose domain
        /// is the part before a backslash, if any. With CRED_PACK_WOW_BUFFER the pointers are 4 bytes
        /// wide, as a 32-bit caller reads them.
        /// </summary>
        public static bool CredPackAuthenticationBuffer(int dwFlags, string pszUserName, string pszPassword, out byte[] pPackedCredentials, ref uint pcbPackedCredentials)
        {
            var domain = "";
            var user = pszUserName ?? "";
            var backslash = user.IndexOf('\\');
            if (backslash >= 0)
            {
                domain = user.Substring(0, backslash);
                user = user.Substring(backslash + 1);
            }

            var pointerSize = (dwFlags & (int)CredentialPackFlags.CRED_PACK_WOW_BUFFER) != 0 ? 4 : IntPtr.Size;
            pPackedCredentials = PackUnlockLogon(_KERB_LOGON_SUBMIT_TYPE.KerbInteractiveLogon, domain, user, pszPassword ?? "", pointerSize);
            pcbPackedCredentials = (uint)pPackedCredentials.Length;
            return true;
        }

        /// <summary>
        /// KERB_INTERACTIVE_UNLOCK_LOGON, then the domain, user name and password characters. The
        /// message type is padded to a pointer's width, each UNICODE_STRING is two pointers wide and
        /// the LogonId (8 bytes, zero) closes the structure.
        /// </summary>
        private static byte[] PackUnlockLogon(_KERB_LOGON_SUBMIT_TYPE messageType, string domain, string user, string password, int pointerSize)
        {
            var texts = new[] { domain, user, password }.Select(Encoding.Unicode.GetBytes).ToArray();
            var offset = pointerSize + texts.Length * 2 * pointerSize + 8;
            var packed = new byte[offset + texts.Sum(text => text.Length)];
            BitConverter.GetBytes((int)messageType).CopyTo(packed, 0);

            for (var i = 0; i < texts.Length; i++)
            {
                var at = pointerSize + i * 2 * pointerSize;
                BitConverter.GetBytes((ushort)texts[i].Length).CopyTo(packed, at);
                BitConverter.GetBytes((ushort)texts[i].Length).CopyTo(packed, at + 2);
                (pointerSize == 8 ? BitConverter.GetBytes((long)offset) : BitConverter.GetBytes(offset)).CopyTo(packed, at + pointerSize);
                texts[i].CopyTo(packed, offset);
                offset += texts[i].Length;
            }

            return packed;
        }

        /// <summary>
        /// Returns whether the window was disabled before; there are no windows here, so only that
        /// state is kept.
        /// </summary>
        public static bool EnableWindow(IntPtr hWnd, bool bEnable)
        {
            lock (DisabledWindows)
            {
                var wasDisabled = DisabledWindows.Contains(hWnd);
                if (bEnable)
                    DisabledWindows.Remove(hWnd);
                else
                    DisabledWindows.Add(hWnd);
                return wasDisabled;
            }
        }
    }
}

// The providers import the same class under their own namespaces. A static using reaches only the
// members a class declares itself, so their projects also import Interop.PInvoke statically
// (<Using Include="Fenrirex.WDA.CredentialProvider.Interop.PInvoke" Static="true" />).
namespace Fenrirex.WDA.CredentialProvider
{
    public sealed class PInvoke : Interop.PInvoke { private PInvoke() { } }
}

namespace Fenrirex.WDA.FidoCredentialProvider
{
    public sealed class PInvoke : Fenrirex.WDA.CredentialProvider.Interop.PInvoke { private PInvoke() { } }
}
