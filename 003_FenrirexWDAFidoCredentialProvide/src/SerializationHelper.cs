/*
 * Builds the credential serialization a Windows credential provider hands back for logon, unlock
 * or password change. SerializeCredentials splits the typed username into domain and user. For
 * logon and unlock it runs KerbInteractiveUnlockLogonInit, then KerbInteractiveUnlockLogonPack,
 * and for password change it packs through CredPackAuthenticationBuffer. Both branches copy the
 * packed bytes into CoTaskMem memory and pair it with the Negotiate package id from
 * RetrieveNegotiateAuthPackage. The three helpers catch exceptions, log them and return
 * HRESULT-style codes as uint instead of throwing.
 */
using Fenrirex.Core;
using Fenrirex.WDA.CredentialProvider.Interop;
using System;
using System.Runtime.InteropServices;
using System.Text;

using static Fenrirex.WDA.FidoCredentialProvider.PInvoke;

namespace Fenrirex.WDA.FidoCredentialProvider
{
    /// <summary>
    /// Class for manipulating credential packages and cerdential providers
    /// </summary>
    public static partial class SerializationHelper
    {
        private const int S_OK = 0;
        /// <summary>
        /// unchecked is needed because 0x80004005 is above int.MaxValue; as an int it is negative,
        /// and the uint casts on return turn it back into 0x80004005.
        /// </summary>
        private const int E_FAIL = unchecked((int)0x80004005);

        /// <summary>
        /// Method for initializing KERB_INTERACTIVE_UNLOCK_LOGON structure
        /// </summary>
        /// <param name="pwzDomain">Domain Name</param>
        /// <param name="pwzUsername">User Name</param>
        /// <param name="pwzPassword">Password</param>
        /// <param name="cpus">Credential Provider usage scenario</param>
        /// <param name="kiul">Initialized structure</param>
        /// <returns>S_OK on success, else an error code</returns>
        public static uint KerbInteractiveUnlockLogonInit(string pwzDomain, string pwzUsername, string pwzPassword, _CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, out _KERB_INTERACTIVE_UNLOCK_LOGON kiul)
        {
            Common.Log.AddHeader1("KerbInteractiveUnlockLogonInit");
            int result = S_OK;
            kiul = new _KERB_INTERACTIVE_UNLOCK_LOGON();
            try
            {
                // The three strings are set before the scenario check, so an unsupported scenario
                // still leaves them filled in. KerbInteractiveUnlockLogonPack later reads their
                // Length and BufferPtr.
                kiul.Logon.LogonDomainName = new UNICODE_STRING(pwzDomain);
                kiul.Logon.UserName = new UNICODE_STRING(pwzUsername);
                kiul.Logon.Password = new UNICODE_STRING(pwzPassword);

                // Unlock maps to KerbWorkstationUnlockLogon, logon to KerbInteractiveLogon and
                // change password to message type 0. Any other scenario returns E_FAIL.
                // SerializeCredentials never passes CPUS_CHANGE_PASSWORD here.
                switch (cpus)
                {
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION:
                        kiul.Logon.MessageType = _KERB_LOGON_SUBMIT_TYPE.KerbWorkstationUnlockLogon;
                        break;
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON:
                        kiul.Logon.MessageType = _KERB_LOGON_SUBMIT_TYPE.KerbInteractiveLogon;
                        break;
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD:
                        kiul.Logon.MessageType = 0;
                        break;
                    default:
                        result = E_FAIL;
                        break;
                }
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception in KerbInteractiveUnlockLogonInit. {ex}", true, "KerbInteractiveUnlockLogonInit");
                result = E_FAIL;
            }
            return (uint)result;
        }

        /// <summary>
        /// Method for packing a KERB_INTERACTIVE_UNLOCK_LOGON structure
        /// </summary>
        /// <param name="rkiulIn">Unpacked structure</param>
        /// <param name="prgb">Packed credentials</param>
        /// <param name="pcb">Length of packed credentials</param>
        /// <returns>S_OK on success, else an errorcode</returns>
        public static uint KerbInteractiveUnlockLogonPack(_KERB_INTERACTIVE_UNLOCK_LOGON rkiulIn,
                                                          out byte[] prgb, ref uint pcb)
        {
            Common.Log.AddHeader1("KerbInteractiveUnlockLogonPack");
            int result = S_OK;
            try
            {
                // The packed layout is the struct header followed by the domain, user and password
                // bytes. Example: with header size S and lengths 10, 8 and 12, the total is S+30,
                // the user starts at S+10 and the password at S+18.
                int iStructSize = Marshal.SizeOf(rkiulIn);
                var cbDomain = rkiulIn.Logon.LogonDomainName.Length;
                var cbUsername = rkiulIn.Logon.UserName.Length;
                var cbPassword = rkiulIn.Logon.Password.Length;
                var totalStructSize = Marshal.SizeOf(rkiulIn) + cbDomain + cbUsername + cbPassword;
                _KERB_INTERACTIVE_UNLOCK_LOGON rkiulOut = new _KERB_INTERACTIVE_UNLOCK_LOGON();
                byte[] rgbNewBuffer = new byte[totalStructSize];

                // Despite its name, this is a running write cursor that moves past each string in
                // turn.
                int startOfDomainBytes = Marshal.SizeOf(rkiulIn);

                // Logon Type is Same
                rkiulOut.Logon.MessageType = rkiulIn.Logon.MessageType;

                // Length is used as a byte count, because Marshal.Copy into a byte[] copies that
                // many bytes.
                Marshal.Copy(rkiulIn.Logon.LogonDomainName.BufferPtr, rgbNewBuffer, startOfDomainBytes, cbDomain);
                startOfDomainBytes += cbDomain;
                Marshal.Copy(rkiulIn.Logon.UserName.BufferPtr, rgbNewBuffer, startOfDomainBytes, cbUsername);
                startOfDomainBytes += cbUsername;

                Marshal.Copy(rkiulIn.Logon.Password.BufferPtr, rgbNewBuffer, startOfDomainBytes, cbPassword);

                // Each buffer pointer is set to the string's offset from the start of the buffer,
                // not to a real address, so the blob does not depend on where it is later copied.
                rkiulOut.Logon.LogonDomainName.Init(cbDomain, cbDomain, new IntPtr(iStructSize));
                rkiulOut.Logon.UserName.Init(cbUsername, cbUsername, new IntPtr(iStructSize + cbDomain));
                rkiulOut.Logon.Password.Init(cbPassword, cbPassword, new IntPtr(iStructSize + cbDomain + cbUsername));

                // This must come after the Init calls so the header carries the offsets. It
                // overwrites the first SizeOf bytes of the buffer, which were left zero for it.
                Array.Copy(rkiulOut.GetBytes(), rgbNewBuffer, Marshal.SizeOf(rkiulOut));

                // pcb is set only on success. On an exception pcb keeps its incoming value and
                // prgb is an empty array.
                pcb = (uint)totalStructSize;
                prgb = rgbNewBuffer;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception in KerbInteractiveUnlockLogonPack. {ex}", true, "KerbInteractiveUnlockLogonPack");
                prgb = new byte[0];
                result = E_FAIL;
            }

            return (uint)result;
        }

        /// <summary>
        /// Method for retrieving current Authentication Package
        /// </summary>
        /// <param name="authPackage">Authentication Package</param>
        /// <returns>S_OK on success, else an errorcode</returns>
        public static uint RetrieveNegotiateAuthPackage(out uint authPackage)
        {
            Common.Log.AddHeader1("KerbInteractiveUnlockLogonPack");
            int result = E_FAIL;
            try
            {
                // The connect status in ret is overwritten by the lookup, so the method returns
                // the lookup's status (0 on success).
                uint ret = LsaConnectUntrusted(out IntPtr lsaHandle);

                // The wrapper's string field is passed by ref to LSA and disposed as soon as the
                // lookup returns.
                using (LsaStringWrapper name = new LsaStringWrapper("Negotiate"))
                {
                    ret = LsaLookupAuthenticationPackage(lsaHandle, ref name._string, out authPackage);
                }
                // The LSA handle is deregistered whatever the lookup returned.
                LsaDeregisterLogonProcess(lsaHandle);

                Common.Log.AddText($"Using authentication package id: {authPackage}", true, "RetrieveNegotiateAuthPackage");
                return ret;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception in RetrieveNegotiateAuthPackage. {ex}", true, "RetrieveNegotiateAuthPackage");
                // On an exception the package id is 0 and E_FAIL is returned.
                authPackage = 0;
                return (uint)result;
            }
        }


        /// <summary>
        /// Method for serializing credentials
        /// </summary>
        /// <param name="username">Username</param>
        /// <param name="password">Password</param>
        /// <param name="usage">Credential provider usage scenario</param>
        /// <returns>Structure with credential provider data</returns>
        public static _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION SerializeCredentials(string username, string password, _CREDENTIAL_PROVIDER_USAGE_SCENARIO usage, string credentialProviderGuid, CredentialFlag providerFlags)
        {
            Common.Log.AddText($"Using username: {username}, password {Logfile.FormatPassword(password, "")}, usage: {usage}", true, "SerializeCredentials");
            var cpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();

            string domain = "";
            string user = "";

            // '@' is checked first: "jdoe@CORP" gives user "jdoe" and domain "CORP". Only the
            // first two parts of Split are used, so "a@b@c" gives domain "b".
            if (username.Contains("@"))
            {
                Common.Log.AddText("UPN format detected.", true, "SerializeCredentials");
                var p = username.Split('@');
                domain = p[1];
                user = p[0];
            }
            else if (username.Contains("\\"))
            {
                // "CORP\jdoe" gives domain "CORP" and user "jdoe".
                Common.Log.AddText("Domain\\Username format detected.", true, "SerializeCredentials");
                var p = username.Split('\\');
                domain = p[0];
                user = p[1];
            }
            else
            {
                user = username;
                // With no separator, the local computer's NetBIOS name is used as the domain.
                domain = ActiveDirectoryTools.GetComputerNetBiosName();
            }

            if (usage != _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD)
            {
                Common.Log.AddText($"Calling KerbInteractiveUnlockLogonInit with domain: {domain}, user: {user}, password {Logfile.FormatPassword(password, "")}, usage: {usage}", true, "SerializeCredentials");
                // The result codes are only logged and execution continues. If Pack fails,
                // inCredSize stays 0, and the allocation and copy below work with zero bytes.
                uint resShadow = KerbInteractiveUnlockLogonInit(domain, user, password, usage, out _KERB_INTERACTIVE_UNLOCK_LOGON kiul);
                Common.Log.AddText($"Got KerbInteractiveUnlockLogonInit shadow result {resShadow}.", true, "SerializeCredentials");

                Common.Log.AddText($"Got shadow kiul values with length ({Marshal.SizeOf(kiul)}). {kiul}", true, "SerializeCredentials");
                uint inCredSize = 0;
                resShadow = KerbInteractiveUnlockLogonPack(kiul, out byte[] inCredBufferShadow, ref inCredSize);
                Common.Log.AddText($"Got KerbInteractiveUnlockLogonPack shadow result {resShadow}.", true, "SerializeCredentials");

                Common.Log.AddText($"Got shadow buffer: -----, inCredSize: {inCredSize}", true, "SerializeCredentials");
                // This unmanaged block is not freed here. Its pointer is stored in the returned
                // structure.
                var negch_shadow = Marshal.AllocCoTaskMem((int)inCredSize);
                Marshal.Copy(inCredBufferShadow, 0, negch_shadow, (int)inCredSize);

                resShadow = RetrieveNegotiateAuthPackage(out uint authPackage_shadow);
                Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {resShadow}.", true, "SerializeCredentials");
                Common.Log.AddText($"Got Authentication Package. {authPackage_shadow}", true, "SerializeCredentials");

                // Guid.Parse throws on a malformed string, and this method does not catch it.
                cpcs.clsidCredentialProvider = Guid.Parse(credentialProviderGuid);
                cpcs.rgbSerialization = negch_shadow;
                cpcs.cbSerialization = inCredSize;
                cpcs.ulAuthenticationPackage = authPackage_shadow;
            }
            else
            {
                // Value 2 is passed only when the provider flags include CREDUIWIN_PACK_32_WOW;
                // otherwise 0 is passed.
                var flags = 2;
                var iFlags = 0;

                if (providerFlags.HasFlag(CredentialFlag.CREDUIWIN_PACK_32_WOW))
                {
                    iFlags = flags;
                }

                Common.Log.AddText($"Calling CredPackAuthenticationBuffer with flags: {iFlags}, domainuser: {username}, password {Logfile.FormatPassword(password, "")}", true, "SerializeCredentials");
                uint inCredSize_shadow3 = 0;
                // This branch packs the original, unsplit username, so the domain and user split
                // above is not used here.
                var result = CredPackAuthenticationBuffer(iFlags,
                                                                username,
                                                                password,
                                                                out byte[] inCredBuffer_shadow3,
                                                                ref inCredSize_shadow3);
                Common.Log.AddText($"Got CredPackAuthenticationBuffer result {result}.", true, "SerializeCredentials");

                Common.Log.AddText($"Got buffer: -----, inCredSize3: {inCredSize_shadow3}", true, "SerializeCredentials");
                // Same handling as the logon branch: the packed bytes go into CoTaskMem memory
                // whose pointer goes into the result.
                var negch_shadow3 = Marshal.AllocCoTaskMem((int)inCredSize_shadow3);
                Marshal.Copy(inCredBuffer_shadow3, 0, negch_shadow3, (int)inCredSize_shadow3);

                var resShadow = RetrieveNegotiateAuthPackage(out uint authPackage_shadow3);
                Common.Log.AddText($"Got RetrieveNegotiateAuthPackage result {resShadow}.", true, "SerializeCredentials");
                Common.Log.AddText($"Got Authentication Package. {authPackage_shadow3}", true, "SerializeCredentials");

                cpcs.clsidCredentialProvider = Guid.Parse(credentialProviderGuid);
                cpcs.rgbSerialization = negch_shadow3;
                cpcs.cbSerialization = inCredSize_shadow3;
                cpcs.ulAuthenticationPackage = authPackage_shadow3;
            }

            // The structure is returned even when a step failed, since failures above are only
            // logged.
            return cpcs;
        }


        /// <summary>
        /// Method for converting a string to a byte array
        /// </summary>
        /// <param name="hex">text string</param>
        /// <returns>Byte array</returns>
        private static byte[] StringToByteArray(string hex)
        {
            // Each pair of characters is read as one hex byte: "0AFF" becomes {0x0A, 0xFF}. With
            // an odd length, the last Substring call throws, and a non-hex character makes
            // Convert.ToByte throw.
            var NumberChars = hex.Length;
            byte[] bytes = new byte[NumberChars / 2];
            for (int i = 0; i < NumberChars; i += 2)
            {
                bytes[i / 2] = Convert.ToByte(hex.Substring(i, 2), 16);
            }
            return bytes;
        }
    }
}
