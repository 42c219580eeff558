/*
 * Shared helpers for the credential provider: one static log that every caller writes to, the GUID
 * constants FenrirexProvider.Filter compares against, flag-to-text formatting for logging, and
 * byte and SecureString utilities. DrawGrid fetches its settings over the provider's named pipe on
 * the first call, then caches them in static state for all later calls in the process. DrawGrid,
 * PrintArray and StructureToByteArray log any exception and return a fallback instead of throwing:
 * null, partial text or an empty array.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using Fenrirex.Core;
using Fenrirex.PinGrid;

namespace Fenrirex.WDA.CredentialProvider
{
    public static class Common
    {
        /// <summary>
        /// Null until the first successful DrawGrid fetch, then reused by every later call. Indices
        /// 0 to 3 go to the GridGraphics constructor and index 4 is read for blank grids, so the
        /// list needs at least five entries.
        /// </summary>
        private static List<int> _gridSettings;
        /// <summary>
        /// Process-wide log shared by every class here, created lazily by InitialiseLog.
        /// </summary>
        public static Logfile Log;

        /// <summary>
        /// Runs on first use of Common, so Log exists before any helper here writes to it.
        /// </summary>
        static Common()
        {
            InitialiseLog();
        }

        public static void InitialiseLog()
        {
            /* Helper method to log using custom templates. */
            if (Log == null)
            {
                // Created only while Log is null, so calls from the static constructor and from
                // FenrirexProvider's constructor end up sharing one log.
                Log = Singleton.Instance().GetLogfile("CredentialProvider-{0}", false);
            }
        }

        /// <summary>
        /// GUIDs matched against the CLSID array that Windows passes to FenrirexProvider.Filter; a
        /// listed provider is disallowed when its policy switch is on.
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
        public const string CLSID_CFidoProvider = "F8A1793B-7873-4046-B2A7-1F318747F427";
        public const string CLSID_MyIdFidoProvider = "00005c42-0000-0000-a080-00005a0a0000";

        /// <summary>
        /// HRESULTs the password change credential returns.
        /// </summary>
        public const int S_OK = 0;
        /// <summary>
        /// As an unsigned number this exceeds int.MaxValue, so unchecked is needed to store it in
        /// an int, where it becomes negative with the high failure bit set.
        /// </summary>
        public const int E_NOTIMPL = unchecked((int)0x80004001);


        /// <summary>
        /// Return CREDUIWIN_FLAGS as friendly strings.
        /// </summary>
        /// <param name="value">CREDUIWIN_FLAGS enum.</param>
        /// <returns>Friendly string with entries that apply.</returns>
        public static string GetCredentialFlagsAsText(CredentialFlag value)
        {
            // Names are added in the fixed order of the checks below. For example,
            // CREDUIWIN_SECURE_PROMPT plus CREDUIWIN_CHECKBOX gives
            // "CREDUIWIN_CHECKBOX,CREDUIWIN_SECURE_PROMPT", and no matching bits gives an empty
            // string.
            var list = new List<string>();
            if (value.HasFlag(CredentialFlag.CREDUIWIN_GENERIC))
                list.Add(nameof(CredentialFlag.CREDUIWIN_GENERIC));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_CHECKBOX))
                list.Add(nameof(CredentialFlag.CREDUIWIN_CHECKBOX));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_AUTHPACKAGE_ONLY))
                list.Add(nameof(CredentialFlag.CREDUIWIN_AUTHPACKAGE_ONLY));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_IN_CRED_ONLY))
                list.Add(nameof(CredentialFlag.CREDUIWIN_IN_CRED_ONLY));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_ENUMERATE_ADMINS))
                list.Add(nameof(CredentialFlag.CREDUIWIN_ENUMERATE_ADMINS));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_ENUMERATE_CURRENT_USER))
                list.Add(nameof(CredentialFlag.CREDUIWIN_ENUMERATE_CURRENT_USER));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_SECURE_PROMPT))
                list.Add(nameof(CredentialFlag.CREDUIWIN_SECURE_PROMPT));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_PREPROMPTING))
                list.Add(nameof(CredentialFlag.CREDUIWIN_PREPROMPTING));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_INTERNAL_NOPACK_AAD_AUTHORITY))
                list.Add(nameof(CredentialFlag.CREDUIWIN_INTERNAL_NOPACK_AAD_AUTHORITY));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_PACK_32_WOW))
                list.Add(nameof(CredentialFlag.CREDUIWIN_PACK_32_WOW));
            if (value.HasFlag(CredentialFlag.CREDUIWIN_INTERNAL_HELLO_SMARTCARD))
                list.Add(nameof(CredentialFlag.CREDUIWIN_INTERNAL_HELLO_SMARTCARD));

            return string.Join(",", list);
        }

        public static void AppendChars(this SecureString src, char[] chars)
        {
            // Characters are appended in array order; a null array throws before anything is
            // appended.
            foreach (var ch in chars)
            {
                src.AppendChar(ch);
            }
        }

        /// <summary>
        /// Draws a grid and writes this to a bit map to pass to the login screen.
        /// </summary>
        public static Bitmap DrawGrid(FenrirexProvider provider, string cap, int size)
        {
            Log.AddHeader1("DrawGrid");

            // Any exception, such as a pipe failure or a settings list shorter than five entries,
            // is logged and turns into a null bitmap, so callers must handle a missing image.
            try
            {
                /* Default back up if this is the first time we are asking
                 * the grid to draw, otherwise used cached values for performance. */
                if (_gridSettings == null)
                {
                    Log.AddText("Getting grid colors", true, "DrawGrid");
                    // If this call throws, the field stays null and the next DrawGrid call asks
                    // the pipe again.
                    _gridSettings = provider.NamedPipe.GetGridSettings();
                }

                var coreSettingsFirstEntry = _gridSettings[4];

                if (string.IsNullOrEmpty(cap))
                {
                    Log.AddText("CAP is empty.", true, "DrawGrid");

                    // A positive value draws with the cached settings; zero or negative falls
                    // through to the hard-coded default grid with 6 below.
                    if (coreSettingsFirstEntry > 0)
                    {
                        Log.AddText("Coresettings contains valid data. Generating a blank grid.", true, "DrawGrid");
                        /* Generate a blank grid if no value is supplied. */
                        return (new GridGraphics(GridGraphics.MatrixThemes.RingLarge, size, _gridSettings[0],
                            _gridSettings[1], _gridSettings[2], _gridSettings[3])).GenerateMatrix(coreSettingsFirstEntry, 2f, Log);
                    }

                    Log.AddText("Core settings is empty so generate a blank grid using manually inserted default values.", true, "DrawGrid");
                    /* Generate a blank grid if no value is supplied. */
                    return (new GridGraphics(size)).GenerateMatrix(6, Log);

                }

                var graph = new GridGraphics(GridGraphics.MatrixThemes.RingLarge, size, _gridSettings[0],
                    _gridSettings[1], _gridSettings[2], _gridSettings[3]);

                Log.AddText("Calling GenerateMatrix()", true, "DrawGrid");
                return (graph.GenerateMatrix(cap, Log));
            }
            catch (Exception ex)
            {
                Log.AddText($"An exception occurred in DrawGrid: {ex}", true);
                return null;
            }
        }

        public static string PrintArray(this byte[] bytes)
        {
            // The output starts with a newline, then rows of up to 16 comma-separated two-digit
            // hex bytes, each row led by a space. For the 17 bytes 0x00 to 0x10, the first row
            // ends at "0F" and the second is " 10"; an empty array gives just the newline.
            var sb = new StringBuilder();
            var column = 0;
            sb.AppendLine();
            try
            {
                foreach (var b in bytes)
                {
                    if (column == 0)
                        sb.Append(" ");
                    if (column > 0)
                        sb.Append(",");

                    column++;
                    var hex = b.ToString("X");
                    // ToString("X") drops leading zeros, so 0x0A would print as "A"; padding keeps
                    // every byte two characters wide.
                    if (hex.Length == 1)
                        sb.Append("0");

                    sb.Append(hex);
                    if (column == 16)
                    {
                        column = 0;
                        sb.AppendLine();
                    }
                }
            }
            catch (Exception ex)
            {
                // A null array throws on enumeration and is logged here, and the leading newline
                // is still returned.
                Log.AddText($"An exception occurred in PrintArray: {ex}", true);
            }

            return sb.ToString();
        }

        public static byte[] StructureToByteArray(object obj)
        {
            try
            {
                // Marshal.SizeOf measures the unmanaged layout, which can differ from the managed
                // size, so the array matches what native code would see.
                var len = Marshal.SizeOf(obj);
                var arr = new byte[len];
                var ptr = Marshal.AllocHGlobal(len);
                // fDeleteOld is false because the buffer was just allocated and holds no earlier
                // structure to release.
                Marshal.StructureToPtr(obj, ptr, false);
                Marshal.Copy(ptr, arr, 0, len);
                Marshal.FreeHGlobal(ptr);

                return arr;
            }
            catch (Exception ex)
            {
                Log.AddText($"An exception occurred in StructureToByteArray: {ex}", true);
                // On failure callers get an empty array rather than null.
                return new byte[0];
            }
        }
    }
}
