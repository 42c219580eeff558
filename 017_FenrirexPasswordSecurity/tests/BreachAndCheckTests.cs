/*
 * Tests the offline breach database against small files written into a fresh temporary folder,
 * plus PasswordCheck's licence gate and its answer-length check. Each test instance gets its own
 * GUID-named folder, which Dispose deletes. The database file is named from the first three hex
 * digits of the hash of "password", the file looked up for that password.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace Fenrirex.PasswordSecurity.Tests
{
    /// <summary>The offline breach database and the password check with its licence.</summary>
    [Collection("Machine")]
    public class BreachAndCheckTests : IDisposable
    {
        // The NTLM hash of "password".
        private const string PasswordHash = "88710D362516B0F75D6E48043025A8D9";
        /// <summary>
        /// Five 0xFF bytes mark the start of each block in a Full file.
        /// </summary>
        private static readonly byte[] Terminator = { 255, 255, 255, 255, 255 };
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "breach-" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            if (Directory.Exists(_folder)) Directory.Delete(_folder, true);
        }

        private void WriteDatabaseFile(string type, params byte[][] parts)
        {
            Directory.CreateDirectory(Path.Combine(_folder, type));
            File.WriteAllBytes(Path.Combine(_folder, type, PasswordHash.Substring(0, 3) + ".bin"), parts.SelectMany(part => part).ToArray());
        }

        /// <summary>
        /// Two hex digits per byte: "8846F7" gives 0x88, 0x46, 0xF7.
        /// </summary>
        private static byte[] Bytes(string hex) => Enumerable.Range(0, hex.Length / 2).Select(i => Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray();

        [Fact]
        public void BreachedPasswordsAreFoundInTheirBlock()
        {
            // Blocks: a terminator, the first three hash bytes, then five-byte suffixes.
            WriteDatabaseFile("Full", Terminator, Bytes("8846F7"), Bytes("0000000001"), Bytes("EAEE8FB117"), Terminator, Bytes("884700"), Bytes("1122334455"));
            var database = new OfflineBreachDatabase(_folder);

            Assert.Equal(OfflineBreachDatabase.OfflineDbType.Full, database.DatabaseType);
            Assert.True(database.PasswordExists("password"));
            // Found: block 884700 holds suffix 1122334455; the rest of the hash is zeros and still
            // matches.
            Assert.True(database.HashExists("88470011223344550000000000000000"));
            // Not found: 0000000000 is not among block 8846F7's suffixes, 0000000001 and
            // EAEE8FB117.
            Assert.False(database.HashExists("8846F700000000000000000000000000"));
            // Not found either: 0000000001 is stored, but under 8846F7, so a suffix only counts
            // inside its own block.
            Assert.False(database.HashExists("88470000000000010000000000000000"));
        }

        [Fact]
        public void TheMinDatabaseHoldsFlatRecords()
        {
            // Without a leading terminator each record is hash bytes one to seven.
            WriteDatabaseFile("Min", Bytes("0102030405060A"), Bytes("46F7EAEE8FB117"));

            var database = new OfflineBreachDatabase(_folder, OfflineBreachDatabase.OfflineDbType.Min);

            Assert.Equal(OfflineBreachDatabase.OfflineDbType.Min, database.DatabaseType);
            // Matches the second record, 46F7EAEE8FB117: the hash of "password" after its first
            // byte 88, seven bytes long.
            Assert.True(database.PasswordExists("password"));
            // Asking for the Full type where only a Min folder exists does not give a Full
            // database.
            Assert.False(new OfflineBreachDatabase(_folder, OfflineBreachDatabase.OfflineDbType.Full).DatabaseType == OfflineBreachDatabase.OfflineDbType.Full);
        }

        [Fact]
        public void WithoutADatabaseLookupsAreRefused()
        {
            var database = new OfflineBreachDatabase(_folder);

            Assert.Equal(OfflineBreachDatabase.OfflineDbType.None, database.DatabaseType);
            // With no Full or Min folder the type is None, and a lookup throws rather than
            // answering false.
            Assert.Throws<ApplicationException>(() => database.HashExists(PasswordHash));
        }

        [Fact]
        public void WithoutALicenceNoPasswordPasses()
        {
            // No server service answers the licence pipe here; a short wait keeps the test quick.
            Core.Singleton.Initialise(new Core.ProcessSettings { LicenceChannelTimeout = TimeSpan.FromSeconds(1) });
            var policy = new PasswordSecurityPolicy(new Logfile()) { EnablePasswordPolicy = true, MinLength = 4 };
            var check = new PasswordCheck(policy, LicenceCheckMode.Live, new Logfile());

            // Live mode asks the licence pipe, which gets no answer within the one-second timeout;
            // IsPasswordValid returns before any rule, so MinLength stays null though the
            // passphrase is long enough to pass it.
            var results = check.IsPasswordValid("jo", "example.com", "a long passphrase", true, true, PasswordCheckMode.ChangingPassword);

            Assert.False(results.ValidLicence);
            Assert.False(results.IsPasswordValid);
            Assert.Null(results.MinLength);
        }

        [Fact]
        public void AnswersMustHaveTheMinimumLength()
        {
            // "blue" has 4 characters and "Rex" 3, both at least 3; the empty and null answers
            // count as unanswered and are skipped.
            Assert.True(PasswordCheck.BasicAnswerCheck(new[] { "blue", "", null, "Rex" }, 3, new Logfile()));
            // " ab " is trimmed to "ab", 2 characters, below 3.
            Assert.False(PasswordCheck.BasicAnswerCheck(new[] { "blue", " ab " }, 3, new Logfile()));
        }
    }
}
