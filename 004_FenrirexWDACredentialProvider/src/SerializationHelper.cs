/*
 * Builds and serializes the logon data handed back through the credential provider interfaces.
 * KerbInteractiveUnlockLogonInit fills a _KERB_INTERACTIVE_UNLOCK_LOGON from domain, user name and
 * password, and picks the message type from the usage scenario. KerbInteractiveUnlockLogonPack
 * then flattens that structure into one byte array, with the strings placed after the header.
 * RetrieveNegotiateAuthPackage looks up the LSA id of the Negotiate package, and
 * CredPackAuthenticationBuffer wraps the CredUI packing call. Each method reports success as 0 and
 * failure as E_FAIL cast to uint, and the methods with a catch block log the exception instead of
 * throwing.
 */
using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Runtime.InteropServices;
using System.Text;
using static Fenrirex.WDA.CredentialProvider.PInvoke;
using Fenrirex.WDA;
using Fenrirex.WDA.CredentialProvider.Views;

namespace Fenrirex.WDA.CredentialProvider
{
    public static class SerializationHelper
    {
        public static uint KerbInteractiveUnlockLogonInit(string pwzDomain, string pwzUsername,
                                                          string pwzPassword,
                                                          _CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus,

                                                          out _KERB_INTERACTIVE_UNLOCK_LOGON kiul)
        {
            Common.Log.AddHeader1("KerbInteractiveUnlockLogonInit");

            // Starts as success; only the unsupported-scenario branch and the catch block change
            // it.
            int s = 0;

            // Assigned before the try so the out parameter is set even when a later step throws.
            kiul = new _KERB_INTERACTIVE_UNLOCK_LOGON();
            try
            {
                // Initializing each UNICODE_STRING structure
                kiul.Logon.LogonDomainName = new UNICODE_STRING(pwzDomain);
                kiul.Logon.UserName = new UNICODE_STRING(pwzUsername);
                kiul.Logon.Password = new UNICODE_STRING(pwzPassword);

                switch (cpus)
                {
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION:
                        kiul.Logon.MessageType = _KERB_LOGON_SUBMIT_TYPE.KerbWorkstationUnlockLogon;
                        break;

                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON:
                        kiul.Logon.MessageType = _KERB_LOGON_SUBMIT_TYPE.KerbInteractiveLogon;
                        break;

                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI:
                        // Credential UI scenarios leave the message type as zero rather than one
                        // of the Kerberos submit types.
                        kiul.Logon.MessageType = 0;
                        break;

                    default:
                        // Any other scenario returns E_FAIL but still hands back kiul with the
                        // three strings already set.
                        s = HRESULT.E_FAIL;
                        break;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception in KerbInteractiveUnlockLogonInit. {ex}", true, "KerbInteractiveUnlockLogonInit");
                s = HRESULT.E_FAIL;

            }

            return (uint)s;
        }

        public static uint KerbInteractiveUnlockLogonPack(
            _KERB_INTERACTIVE_UNLOCK_LOGON rkiulIn,
            out byte[] prgb,
            ref uint pcb)
        {
            Common.Log.AddHeader1("KerbInteractiveUnlockLogonPack");

            int s = 0;

            try
            {
                int cbLogon = Marshal.SizeOf<_KERB_INTERACTIVE_UNLOCK_LOGON>(rkiulIn);
                ushort cbDomain = rkiulIn.Logon.LogonDomainName.Length;
                ushort cbUsername = rkiulIn.Logon.UserName.Length;
                ushort cbPassword = rkiulIn.Logon.Password.Length;

                // allocate space for the output
                int cb = Marshal.SizeOf<_KERB_INTERACTIVE_UNLOCK_LOGON>(rkiulIn) + cbDomain + cbUsername + cbPassword;

                _KERB_INTERACTIVE_UNLOCK_LOGON kiulOut;
                kiulOut = new _KERB_INTERACTIVE_UNLOCK_LOGON();
                byte[] rgb = new byte[cb];

                int offset = Marshal.SizeOf<_KERB_INTERACTIVE_UNLOCK_LOGON>(rkiulIn);
                kiulOut.Logon.MessageType = rkiulIn.Logon.MessageType;

                // Strings are copied back to back right after the header, in domain, user name,
                // password order, reading Length bytes from each source's native buffer.
                Marshal.Copy(rkiulIn.Logon.LogonDomainName.BufferPtr, rgb, offset, cbDomain);
                offset += cbDomain;

                Marshal.Copy(rkiulIn.Logon.UserName.BufferPtr, rgb, offset, cbUsername);
                offset += cbUsername;

                Marshal.Copy(rkiulIn.Logon.Password.BufferPtr, rgb, offset, cbPassword);

                // The output strings get offsets from the start of the array in place of pointers,
                // so the packed form does not depend on where the array lives. With the sizes
                // above, the user name sits at header+8 and the password at header+18.
                kiulOut.Logon.LogonDomainName.Init(cbDomain, cbDomain, new IntPtr(cbLogon));
                kiulOut.Logon.UserName.Init(cbUsername, cbUsername, new IntPtr(cbLogon + cbDomain));
                kiulOut.Logon.Password.Init(cbPassword, cbPassword, new IntPtr(cbLogon + cbDomain + cbUsername));

                // The header is written last, after its offsets are set, and fills the first
                // header-size bytes ahead of the string data.
                Array.Copy(kiulOut.GetBytes(), rgb, Marshal.SizeOf<_KERB_INTERACTIVE_UNLOCK_LOGON>(kiulOut));
                pcb = (uint)cb;
                prgb = rgb;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception in KerbInteractiveUnlockLogonPack. {ex}", true, "KerbInteractiveUnlockLogonPack");
                // On failure the caller gets an empty array, and pcb keeps whatever value it came
                // in with.
                prgb = new byte[] { };
                s = HRESULT.E_FAIL;
            }
            return (uint)s;
        }

        public static uint RetrieveNegotiateAuthPackage(out uint authPackage)
        {
            Common.Log.AddHeader1("KerbInteractiveUnlockLogonPack");

            int s = HRESULT.E_FAIL;

            try
            {
                uint ret;
                IntPtr lsaHandle;
                // The status this method returns is that of the package lookup, not of this
                // connect call.
                ret = PInvoke.LsaConnectUntrusted(out lsaHandle);

                // The wrapper is disposed when the lookup returns, before the LSA handle is
                // released.
                using (LsaStringWrapper wrapper = new LsaStringWrapper("Negotiate"))
                {
                    ret = PInvoke.LsaLookupAuthenticationPackage(lsaHandle, ref wrapper._string, out authPackage);
                }

                PInvoke.LsaDeregisterLogonProcess(lsaHandle);

                Common.Log.AddText($"Using authentication package id: {authPackage}", true, "RetrieveNegotiateAuthPackage");

                return ret;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception in RetrieveNegotiateAuthPackage. {ex}", true, "RetrieveNegotiateAuthPackage");
                // authPackage is zero whenever an exception is caught.
                authPackage = 0;
                return (uint)s;
            }
        }
        /// <summary>
        /// Packs user name and password for CredUI (credui CredPackAuthenticationBuffer); dwFlags 2
        /// packs for a 32-bit caller. Returns 0, or E_FAIL with an empty buffer.
        /// </summary>
        public static uint CredPackAuthenticationBuffer(int dwFlags, string pszUserName, string pszPassword, out byte[] pPackedCredentials, ref uint pcbPackedCredentials)
        {
            Common.Log.AddHeader1("CredPackAuthenticationBuffer");
            if (PInvoke.CredPackAuthenticationBuffer(dwFlags, pszUserName, pszPassword, out pPackedCredentials, ref pcbPackedCredentials))
                return 0;

            pPackedCredentials = new byte[] { };
            return unchecked((uint)0x80004005);
        }

        /// <summary>
        /// Parses a hex string two digits at a time, so "0aff" gives { 0x0A, 0xFF }. An odd length
        /// makes the last Substring call throw.
        /// </summary>
        static byte[] StringToByteArray(string hex)
        {
            int NumberChars = hex.Length;
            byte[] bytes = new byte[NumberChars / 2];
            for (int i = 0; i < NumberChars; i += 2)
                bytes[i / 2] = Convert.ToByte(hex.Substring(i, 2), 16);
            return bytes;
        }
    }
}
