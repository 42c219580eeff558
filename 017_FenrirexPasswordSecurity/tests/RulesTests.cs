/*
 * Checks RulesEngine's password rules one call at a time, pairing a passing and a failing case for
 * each rule. Rules that log share the one Logfile field, and rules that take several passwords get
 * them through the List helper.
 */
using System.Collections.Generic;
using Xunit;

namespace Fenrirex.PasswordSecurity.Tests
{
    /// <summary>Each password rule passing and failing.</summary>
    public class RulesTests
    {
        /// <summary>
        /// One Logfile is passed to every logging rule call in this class; the tests check only
        /// return values, never what is logged.
        /// </summary>
        private readonly Logfile _log = new Logfile();

        /// <summary>
        /// Wraps passwords in a List&lt;string&gt; for the rules that take a list. List("x",
        /// "my-March-1") has two entries, and the month rule is expected true because just one of
        /// them matches.
        /// </summary>
        private static List<string> List(params string[] passwords) => new List<string>(passwords);

        [Fact]
        public void LengthRules()
        {
            // Both bounds are inclusive: four characters meet a minimum of 4, five meet a maximum
            // of 5, and six exceed it.
            Assert.True(RulesEngine.IsMinimumLength("abcd", 4));
            // Runs of spaces count once.
            Assert.False(RulesEngine.IsMinimumLength("a    b", 4));
            Assert.True(RulesEngine.IsMaximumLength("abcde", 5));
            Assert.False(RulesEngine.IsMaximumLength("abcdef", 5));
            // An empty password fails the maximum-length rule, so that rule rejects empty input as
            // well as long input.
            Assert.False(RulesEngine.IsMaximumLength("", 5));
        }

        [Fact]
        public void CharacterClassRules()
        {
            // Counts are per character class: "aBc" has two lowercase letters (a, c) but one
            // uppercase (B), so a minimum of 2 passes for Lowercase and fails for Uppercase.
            Assert.True(RulesEngine.ContainsMinimumNumberOfCharacters("aBc", 2, RulesEngine.CharacterType.Lowercase, _log));
            Assert.False(RulesEngine.ContainsMinimumNumberOfCharacters("aBc", 2, RulesEngine.CharacterType.Uppercase, _log));
            Assert.True(RulesEngine.ContainsMinimumNumberOfCharacters("a1b2", 2, RulesEngine.CharacterType.Numeric, _log));
            // '!' and '£' both count as Special, so "a!£" has two of them while "a!b" has only
            // one.
            Assert.True(RulesEngine.ContainsMinimumNumberOfCharacters("a!£", 2, RulesEngine.CharacterType.Special, _log));
            Assert.False(RulesEngine.ContainsMinimumNumberOfCharacters("a!b", 2, RulesEngine.CharacterType.Special, _log));
            // The accented é counts as Unicode, but none of the plain letters in "cafe" do.
            Assert.True(RulesEngine.ContainsMinimumNumberOfCharacters("caf\u00e9", 1, RulesEngine.CharacterType.Unicode, _log));
            Assert.False(RulesEngine.ContainsMinimumNumberOfCharacters("cafe", 1, RulesEngine.CharacterType.Unicode, _log));
        }

        [Fact]
        public void RepetitionAndSequenceRules()
        {
            // With a limit of 1, "aab" stays within it and "aaab" exceeds it; the
            // consecutive-repeat rule draws the same line between "abbc" and "abbbc".
            Assert.True(RulesEngine.IsRepeatExceeded("aaab", 1, _log));
            Assert.False(RulesEngine.IsRepeatExceeded("aab", 1, _log));
            Assert.True(RulesEngine.IsConsecutiveRepeatExceeded("abbbc", 1, _log));
            Assert.False(RulesEngine.IsConsecutiveRepeatExceeded("abbc", 1, _log));
            // Runs count in both directions: "abcd" and "9876" are four-character runs that exceed
            // 3, while the three-character "abc" does not.
            Assert.True(RulesEngine.IsSequentialCharsExceeded("xabcdx", 3, _log));
            Assert.True(RulesEngine.IsSequentialCharsExceeded("x9876x", 3, _log));
            Assert.False(RulesEngine.IsSequentialCharsExceeded("xabcx", 3, _log));
            // With a limit of 0 the same password is not flagged, so 0 does not mean that every
            // run is too many.
            Assert.False(RulesEngine.IsSequentialCharsExceeded("xabcdx", 0, _log));
            // Keyboard runs match regardless of case and in either direction: "Qwer" and "rewq"
            // exceed 3, but "qwe" does not.
            Assert.True(RulesEngine.IsTooManySequentialKeyboardCharacters("xQwerx", 3, _log));
            Assert.True(RulesEngine.IsTooManySequentialKeyboardCharacters("xrewqx", 3, _log));
            Assert.False(RulesEngine.IsTooManySequentialKeyboardCharacters("xqwex", 3, _log));
        }

        [Fact]
        public void ContentRules()
        {
            Assert.True(RulesEngine.ContainsSpaces("a b"));
            Assert.False(RulesEngine.ContainsSpaces("ab"));
            // Only the ends are checked: a final digit flags "abc9", but a digit in the middle of
            // "a1c" does not.
            Assert.True(RulesEngine.IsFirstOrLastCharNumeric("abc9"));
            Assert.False(RulesEngine.IsFirstOrLastCharNumeric("a1c"));
            Assert.True(RulesEngine.ContainsMonthOrDay(List("x", "my-March-1"), _log));
            Assert.False(RulesEngine.ContainsMonthOrDay(List("summer"), _log));
            // The password needs to hold only the name after the backslash, in any case, so
            // "JoSmith" in "xxJoSmithxx" matches "CORP\josmith".
            Assert.True(RulesEngine.IsUsernameInPassword(List("xxJoSmithxx"), @"CORP\josmith"));
            Assert.False(RulesEngine.IsUsernameInPassword(List("secret"), "jo@corp.example"));
            // A shared run of 4 ("smit") meets the limit of 4 and is flagged, while a run of 3
            // ("smi") is not.
            Assert.True(RulesEngine.IsTooManyUsernameCharactersInPassword(List("xxsmitxx"), "josmith", 4, _log));
            Assert.False(RulesEngine.IsTooManyUsernameCharactersInPassword(List("xxsmixx"), "josmith", 4, _log));
        }

        [Fact]
        public void WindowsComplexityNeedsThreeGroupsAndNoUsername()
        {
            // Three character groups are needed: "Passw0rd" has upper, lower and digit,
            // "pass-w0rd" has lower, symbol and digit, and "password1" has only two. "Pa1jsmith"
            // fails because it holds the username regardless of case, and "Pa1!" has four groups
            // yet still fails.
            Assert.True(RulesEngine.WindowsPasswordComplexity("Passw0rd", "jo", _log));
            Assert.True(RulesEngine.WindowsPasswordComplexity("pass-w0rd", "jo", _log));
            Assert.False(RulesEngine.WindowsPasswordComplexity("password1", "jo", _log));
            Assert.False(RulesEngine.WindowsPasswordComplexity("Pa1jsmith", "JSmith", _log));
            Assert.False(RulesEngine.WindowsPasswordComplexity("Pa1!", "jo", _log));
        }

        [Fact]
        public void HeuristicsGiveEveryLookAlikeReading()
        {
            // Every look-alike gives each of its readings, in ordinal order: '0' reads as both '0'
            // and 'o', '@' only as 'a', and '!' as itself, 'i' and 'l'.
            Assert.Equal(new[] { "pass0", "passo" }, RulesEngine.HeuristicMatchingCompressed("p@ss0"));
            Assert.Equal(new[] { "!t", "it", "lt" }, RulesEngine.HeuristicMatchingCompressed("!t"));
        }
    }
}
