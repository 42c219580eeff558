/*
 * Checks whether a password's NTLM hash appears in an offline breached-password store on disk,
 * split into .bin files named by the first three hex digits of the hash. A constructor picks a
 * Full or Min subfolder under the given path and sets DatabaseType. PasswordExists hashes each
 * password and calls HashExists, which turns the hex hash into bytes and scans the matching file
 * record by record. While DatabaseType is None, every lookup throws.
 */
using Fenrirex.Core;
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace Fenrirex.PasswordSecurity
{
    public class OfflineBreachDatabase
    {

        public enum OfflineDbType
        {
            None = 0,
            Min = 1,
            Full = 2
        }

        /// <summary>
        /// Getter-only, so only the constructors can change it; it stays None when no usable folder
        /// is found.
        /// </summary>
        public OfflineDbType DatabaseType { get; } = OfflineDbType.None;

        /// <summary>
        /// The chosen Full or Min subfolder, ending in a separator; it is not set while
        /// DatabaseType is None.
        /// </summary>
        private string _databasePath;

        public OfflineBreachDatabase(string databasePath)
        {
            // A null or empty path leaves DatabaseType at None without touching the file system.
            if (string.IsNullOrEmpty(databasePath))
            {
                DatabaseType = OfflineDbType.None;
            }
            else
            {
                databasePath = Common.PathWithSlash(databasePath);

                // Full is preferred, and Min is checked only when the Full subfolder is absent.
                var fullFolderExists = Directory.Exists($"{databasePath}Full{Path.DirectorySeparatorChar}");
                if (fullFolderExists == true)
                {
                    _databasePath = $"{databasePath}Full{Path.DirectorySeparatorChar}";
                    DatabaseType = OfflineDbType.Full;
                }
                else
                {
                    var minFolderExists = Directory.Exists($"{databasePath}Min{Path.DirectorySeparatorChar}");
                    if (minFolderExists == true)
                    {
                        _databasePath = $"{databasePath}Min{Path.DirectorySeparatorChar}";
                        DatabaseType = OfflineDbType.Min;
                    }
                }
            }
        }

        /// <summary>
        /// Looks only for the requested subfolder; if it is absent, DatabaseType stays None and
        /// lookups throw.
        /// </summary>
        public OfflineBreachDatabase(string databasePath, OfflineDbType type)
        {
            databasePath = Common.PathWithSlash(databasePath);

            if (type == OfflineDbType.None)
                throw new ArgumentOutOfRangeException("type", OfflineDbType.None, $"The database type of {OfflineDbType.None} can not be specified for the constructor.");

            if (type == OfflineDbType.Full)
            {
                var fullFolderExists = Directory.Exists($"{databasePath}Full{Path.DirectorySeparatorChar}");
                if (fullFolderExists == true)
                {
                    _databasePath = $"{databasePath}Full{Path.DirectorySeparatorChar}";
                    DatabaseType = OfflineDbType.Full;
                }
            }
            else if (type == OfflineDbType.Min)
            {
                var minFolderExists = Directory.Exists($"{databasePath}Min{Path.DirectorySeparatorChar}");
                if (minFolderExists == true)
                {
                    _databasePath = $"{databasePath}Min{Path.DirectorySeparatorChar}";
                    DatabaseType = OfflineDbType.Min;
                }
            }
            
        }

        public bool PasswordExists(string password)
        {
            string hash;

            // The MD4 helper returns the NTLM hash as a hex string, the form HashExists parses.
            using (MD4 md4 = new MD4())
            {
                hash = md4.GetNtlmPasswordHash(password);
            }

            return HashExists(hash);
        }

        /// <summary>
        /// Stops at the first password found; an empty list returns false.
        /// </summary>
        public bool PasswordExists(List<string> passwords)
        {
            foreach (var password in passwords)
            {
                if (PasswordExists(password))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns true if the hash is found in the environment's offline breached password database
        /// </summary>
        /// <param name="hash">NTLM password hash</param>
        public bool HashExists(string hash)
        {
            if (DatabaseType == OfflineDbType.None) throw new ApplicationException("Offline Breach Database not found.");

            // The first three hex characters pick the file, and only the first eight bytes of the
            // hash take part in the comparison: three as the header and five as the suffix.
            var databaseFile = $"{_databasePath}{hash.Substring(0, 3)}.bin";
            byte[] hashBytes = StringToByteArray(hash);
            byte[] searchHeader = hashBytes.Take(3).ToArray();
            byte[] searchSuffix = hashBytes.Skip(3).Take(5).ToArray();

            using (FileStream inputStream = File.OpenRead(databaseFile))
            {
                byte[] blockTerminator = new byte[] { 255, 255, 255, 255, 255 };
                byte[] currentHeader = new byte[3];

                bool matchHeader = false;
                bool firstRecord = true;

                byte[] suffix = new byte[5];

                // Records are read until Read returns 0 at the end of the file.
                while (inputStream.Read(suffix, 0, suffix.Length) > 0)
                {
                    // The first record decides the layout. A block terminator means blocks of
                    // 5-byte suffixes, each block preceded by a 3-byte header. Anything else means
                    // every record is 7 bytes, compared with the hash bytes at index 1 to 7.
                    if (firstRecord == true)
                    {
                        // First record in database
                        if (suffix.SequenceEqual(blockTerminator))
                        {
                            matchHeader = true;
                        }
                        else
                        {
                            var tempBytes = suffix;
                            // Expand the array and read in the other two bytes
                            suffix = new byte[7];
                            Array.Copy(tempBytes, 0, suffix, 0, 5);
                            inputStream.Read(suffix, 5, 2);
                            searchSuffix = hashBytes.Skip(1).Take(7).ToArray();
                            // In the 7-byte layout the header is fixed to the search header, so
                            // only the suffix comparison decides a match.
                            currentHeader = searchHeader;

                        }
                        firstRecord = false;
                    }

                    // In the 7-byte layout matchHeader stays false, so this branch applies only to
                    // the block layout.
                    if (matchHeader == true && suffix.SequenceEqual(blockTerminator))
                    {
                        // Read the header that follows the block terminator
                        inputStream.Read(currentHeader, 0, 3);
                    }
                    else
                    {
                        if (searchHeader.SequenceEqual(currentHeader) && searchSuffix.SequenceEqual(suffix))
                        {
                            // we have a match!!!
                            return true;
                        }
                    }
                }

                return false;
            }
        }

        /// <summary>
        /// Returns a byte array from the supplied hexidecimal digit string
        /// </summary>
        /// <param name="hex">Hexidecimal digit string</param>
        private static byte[] StringToByteArray(string hex)
        {
            // Each byte takes two hex digits; for example, "1f" gives (1 << 4) + 15 = 31.
            if (hex.Length % 2 == 1)
                throw new Exception("The binary key cannot have an odd number of digits");

            byte[] arr = new byte[hex.Length >> 1];

            for (int i = 0; i < hex.Length >> 1; ++i)
            {
                arr[i] = (byte)((GetHexVal(hex[i << 1]) << 4) + (GetHexVal(hex[(i << 1) + 1])));
            }

            return arr;
        }

        /// <summary>
        /// Returns an integer value from the supplied hexidecimal character
        /// </summary>
        /// <param name="hex">Hexidecimal character</param>
        private static int GetHexVal(char hex)
        {
            int val = (int)hex;
            // Maps '0'-'9' (codes below 58) by subtracting 48, 'A'-'F' (below 97) by subtracting
            // 55 and 'a'-'f' by subtracting 87; for example, 'b' is 98 - 87 = 11.
            return val - (val < 58 ? 48 : (val < 97 ? 55 : 87));
        }

    }
}
