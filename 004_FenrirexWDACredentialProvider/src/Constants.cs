/*
 * Holds the fixed identifiers and result codes shared across the credential provider: its own COM
 * class GUID and display name, string GUIDs named after other credential providers, and COM
 * HRESULT values stored as signed integers.
 */
namespace Fenrirex.WDA.CredentialProvider
{
    internal static class Constants
    {
        /// <summary>
        /// C# cannot declare a const Guid, so the GUIDs here are kept as strings in the 8-4-4-4-12
        /// form.
        /// </summary>
        public const string CredentialProviderComGuid = "00006d49-0000-0000-b090-00006b0b0000";
        public const string CredentialProviderDescription = "Fenrirex Credential Provider";
        /// <summary>
        /// Letter case differs among these GUIDs. Guid parsing ignores case, but a plain string
        /// comparison against them would not.
        /// </summary>
        public const string CLSID_CDefaultProvider = "6f45dc1e-5384-457a-bc13-2cd81b0d28ed";
        public const string CLSID_CDefaultProviderWin8 = "60b78e88-ead8-445c-9cfd-0b87f74ea6cd";
        public const string CLSID_CSmartCardProviderWin8 = "8fd7e19c-3bf7-489b-a72c-846ab3678c96";
        public const string CLSID_CWinHello4bPinProvider = "D6886603-9D2F-4EB2-B667-1971041FA96B";
        public const string CLSID_CWinHello4bFingerprintProvider = "BEC09223-B018-416D-A0AC-523971B639F5";
        public const string CLSID_CWinHello4bFaceProvider = "8AF662BF-65A0-4D0A-A540-A338A999D36F";
        public const string CLSID_CWinHello4bTrustedSignalProvider = "27FBDB57-B613-4AF2-9D7E-4FA7A66C21AD";
        public const string CLSID_CPicturePasswordProvider = "2135f72a-90b5-4ed3-a7f1-8bb705ac276a";
        public const string CLSID_CIrisProvider = "C885AA15-1764-4293-B82A-0586ADD46B35";
        public const string CLSID_CloudExperienceProvider = "C5D7540A-CD51-453B-B22B-05305BA03F07";
        public const string CLSID_CFido2Provider = "F8A1793B-7873-4046-B2A7-1F318747F427";
        public const string CLSID_CGlobalProtectProvider = "25CA8579-1BD8-469c-B9FC-6AC45A161C18";
        public const string CLSID_CPulseSecureProvider = "07AA0886-CC8D-4e19-A410-1C75AF686E62";
        public const string CLSID_MyIdFidoProvider = "00005c42-0000-0000-a080-00005a0a0000";

        /// <summary>
        /// Success codes are zero or positive. S_FALSE (1) is still a success, so a check for S_OK
        /// and a check on the sign treat it differently.
        /// </summary>
        public static class HRESULT
        {
            public const int S_OK = 0;
            public const int S_FALSE = 1;
            /// <summary>
            /// The failure codes have the high bit set and exceed int.MaxValue, so unchecked
            /// reinterprets them as negative ints: 0x80070005 becomes -2147024891.
            /// </summary>
            public const int E_ACCESSDENIED = unchecked((int)0x80070005);
            public const int E_FAIL = unchecked((int)0x80004005);
            public const int E_INVALIDARG = unchecked((int)0x80070057);
            public const int E_OUTOFMEMORY = unchecked((int)0x8007000E);
            public const int E_POINTER = unchecked((int)0x80004003);
            public const int E_UNEXPECTED = unchecked((int)0x8000FFFF);
            public const int E_ABORT = unchecked((int)0x80004004);
            public const int E_HANDLE = unchecked((int)0x80070006);
            public const int E_NOINTERFACE = unchecked((int)0x80004002);
            public const int E_NOTIMPL = unchecked((int)0x80004001);
        }
    }
}
