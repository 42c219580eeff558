/*
 * Checks candidate passwords against single policy rules, each a static predicate with no link to
 * the others: length, character classes, ascending or descending code runs, repeated characters,
 * keyboard runs, month and weekday names, username fragments, and numeric-only changes from a hash
 * kept in HashDatabase. The return sense differs between methods: the Is...Exceeded, Contains...
 * and IsTooMany... checks return true on a violation, while IsMinimumLength,
 * WindowsPasswordComplexity and DisallowNumericOnlyChanges return true when the password passes.
 * Methods that wrap their work in try write any exception to the Logfile and the Windows event log
 * and then return false. HeuristicMatchingCompressed expands look-alike characters through
 * DefaultHeuristics into every spelling, and the checks that take a List<string> return true if
 * any entry matches. The only state filled at run time is the month and day name cache, built on
 * the first ContainsMonthOrDay call.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Fenrirex.Core;
using System.Text;
using System.Globalization;

namespace Fenrirex.PasswordSecurity
{
    public class RulesEngine
    {
        /// <summary>
        /// Selects the character class that ContainsMinimumNumberOfCharacters counts; a value
        /// outside these five matches no case there and gives false.
        /// </summary>
        public enum CharacterType
        {
            Lowercase = 1,
            Uppercase = 2,
            Numeric = 3,
            Special = 4,
            Unicode = 5
        }

        /// <summary>
        /// Upper-cased month and weekday names; null until the first ContainsMonthOrDay call fills
        /// it, then reused for the life of the process.
        /// </summary>
        private static List<string> _restrictedMonthandDays;
        /// <summary>
        /// Returns true when the password, after runs of spaces are collapsed, is at least
        /// policyValue long; null or empty is always false.
        /// </summary>
        public static bool IsMinimumLength(string password, int policyValue)
        {
            if (string.IsNullOrEmpty(password))
                return false;

            var workingPassword = password;

            //get rid of any duplicate spaces.
            while (workingPassword.Contains("  "))
            {
                // Repeated until no double space is left, so a run of any length shrinks to one
                // space: "a    b" becomes "a b" and measures 3, not 6.
                workingPassword = workingPassword.Replace("  ", " ");
            }

            return (workingPassword.Length >= policyValue);
        }

        /// <summary>
        /// An empty or null password fails even if policyValue is zero or negative.
        /// </summary>
        public static bool IsMaximumLength(string password, int policyValue)
        {
            return (string.IsNullOrEmpty(password)) ? false : (password.Length <= policyValue);
        }
        /// <summary>
        /// Treats an empty or null password as true; for a one-character password the same
        /// character is tested as both first and last.
        /// </summary>
        public static bool IsFirstOrLastCharNumeric(string password)
        {
            return (string.IsNullOrEmpty(password)) ? true : char.IsDigit(Convert.ToChar(password.Substring(0, 1))) || char.IsDigit(Convert.ToChar(password.Substring(password.Length - 1, 1)));
        }

        /// <summary>
        /// Returns true when more than policyValue characters in a row step up, or step down, by
        /// one code each; policyValue 0 turns the check off.
        /// </summary>
        public static bool IsSequentialCharsExceeded(string password, int policyValue, Logfile log)
        {
            if (string.IsNullOrEmpty(password))
                return false;

            if (policyValue == 0)
                return false;

            int sequentialCounter = 1;

            try
            {
                // Encoding.ASCII turns each non-ASCII character into '?', so such characters take
                // part in runs only as that byte.
                var workingPassword = System.Text.Encoding.ASCII.GetBytes(password);

                for (int i = 0; i < workingPassword.Length - 1; i++)
                {
                    // The counter holds the length of the current ascending run; with policyValue
                    // 3, "abcd" reaches 4 on 'd' and returns true, while "abc" stops at 3 and
                    // passes.
                    if (workingPassword[i] + 1 == workingPassword[i + 1])
                    {
                        sequentialCounter++;
                        if (sequentialCounter > policyValue)
                            return true;
                    }
                    else
                        sequentialCounter = 1;
                }

                // The counter is reset so that an ascending run at the end of the first pass does
                // not carry into the descending pass, which finds runs such as "dcba" or "321".
                sequentialCounter = 1;
                for (int i = 0; i < workingPassword.Length - 1; i++)
                {
                    if (workingPassword[i] - 1 == workingPassword[i + 1])
                    {
                        sequentialCounter++;
                        if (sequentialCounter > policyValue)
                            return true;
                    }
                    else
                        sequentialCounter = 1;
                }
            }
            catch (Exception ex)
            {
                // Falling through to return false after logging means a failed check does not
                // reject the password.
                log.AddText("An exception occurred: " + ex.ToString(), true, "IsSequentialCharsExceeded");

                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity,
                        "An unexpected error occurred checking MaximumSequentialCharsExceeded." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3409);
            }

            return false;
        }

        public static bool ContainsSpaces(string password)
        {
            return (string.IsNullOrEmpty(password)) ? false : password.Contains(" ");
        }

        /// <summary>
        /// Returns true if any entry in passwords contains a month or weekday name,
        /// case-insensitively, in the invariant culture or in the culture current at the first
        /// call.
        /// </summary>
        public static bool ContainsMonthOrDay(List<string> passwords, Logfile log)
        {
            if (passwords.Count == 0)
                return false;

            // The name list is built once; a later change of CurrentCulture does not add that
            // culture's names.
            if (_restrictedMonthandDays == null)
            {
                _restrictedMonthandDays = new List<string>();

                // Names from both cultures go into one list, and the Contains tests keep a name
                // that appears in both from being stored twice.
                List<CultureInfo> cultures = new List<CultureInfo>() { CultureInfo.InvariantCulture, CultureInfo.CurrentCulture };

                foreach (var culture in cultures)
                {
                    for (int i = 1; i <= 12; i++)
                    {
                        // The year and day are fixed so that only the month varies; "MMMM" gives
                        // the full month name in the given culture.
                        var month = new DateTime(2000, i, 1).ToString("MMMM", culture).ToUpper();
                        if (!_restrictedMonthandDays.Contains(month))
                            _restrictedMonthandDays.Add(month);
                    }

                    for (int i = 1; i <= 7; i++)
                    {
                        // January 1 to 7 of 2000 fall on seven different weekdays, so "dddd"
                        // yields each full weekday name once.
                        var day = new DateTime(2000, 1, i).ToString("dddd", culture).ToUpper();
                        if (!_restrictedMonthandDays.Contains(day))
                            _restrictedMonthandDays.Add(day);
                    }
                }
            }

            try
            {
                foreach (var password in passwords)
                {
                    foreach (var item in _restrictedMonthandDays)
                    {
                        // Each password is compared as upper case against the stored names, so
                        // "myjanuary1" matches "JANUARY".
                        if (password.ToUpper().Contains(item.ToUpper()) == true)
                            return true;
                    }
                }
            }
            catch (Exception ex)
            {
                log.AddText("An exception occurred: " + ex.ToString(), true, "ContainsMonthOrDay");

                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity,
                        "An unexpected error occurred checking DisallowMonthandDays." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3410);
            }

            return false;
        }

        /// <summary>
        /// Returns true if the bare account name appears, ignoring case, in any entry of passwords;
        /// an empty username or empty list gives false.
        /// </summary>
        public static bool IsUsernameInPassword(List<string> passwords, string username)
        {
            if (string.IsNullOrEmpty(username))
                return false;

            if (passwords.Count == 0)
                return false;

            if (username.Contains(@"\"))
            {
                // For the form "DOMAIN\name" only the part after the first backslash is kept.
                username = username.Split('\\')[1];
            }
            else if (username.Contains("@"))
            {
                // For the form "name@domain" only the part before the first '@' is kept; a name
                // holding both signs is cut at the backslash only.
                username = username.Split('@')[0];
            }

            foreach (var password in passwords)
            {
                if (password.ToUpper().Contains(username.ToUpper()) == true)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Returns true if any single character occurs more than policyValue + 1 times anywhere in
        /// the password; policyValue 0 turns the check off.
        /// </summary>
        public static bool IsRepeatExceeded(string password, int policyValue, Logfile log)
        {
            if (string.IsNullOrEmpty(password))
                return false;

            if (policyValue == 0)
                return false;

            try
            {
                //count the char occurrences.
                Dictionary<char, int> charCount = new Dictionary<char, int>(password.Length);
                // Every occurrence counts, adjacent or not, and characters are compared by exact
                // code, so 'a' and 'A' are counted apart.
                char[] array = password.ToCharArray();
                foreach (char c in array)
                {
                    if (!charCount.ContainsKey(c))
                    {
                        charCount[c] = 0;
                    }
                    charCount[c]++;
                }

                foreach (var item in charCount)
                {
                    // The number of repeats is the count minus the first occurrence; with
                    // policyValue 2, "aaab" has 2 repeats and passes, while "aaaab" has 3 and
                    // returns true.
                    if (item.Value - 1 > policyValue)
                        return true;
                }
            }
            catch (Exception ex)
            {
                log.AddText("An exception occurred: " + ex.ToString(), true, "IsRepeatExceeded");

                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity,
                        "An unexpected error occurred checking IsRepeatExceeded." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3411);
            }

            return false;
        }

        //If your password is at least six characters long and has characters from three of the five groups
        //  - Uppercase letters of European languages(A through Z)
        //  - Lowercase letters of European languages(a through z)
        //  - Base 10 digits(0 through 9)
        //  - Non - alphanumeric characters(special characters):(~!@#$%^&*_-+=`|\(){}[]:;"'<>,.?/)
        //  - Any Unicode character that is categorized as an alphabetic character but is not uppercase or lowercase.This includes
        //   Unicode characters from Asian languages.
        public static bool WindowsPasswordComplexity(string password, string username, Logfile log)
        {
            // The password is written to the log only through Logfile.FormatPassword, as in the
            // other logged checks.
            log.AddHeader2("WindowsPasswordComplexity");
            log.AddText("password: " + Logfile.FormatPassword(password), true, "WindowsPasswordComplexity");

            int rule = 0;

            if (string.IsNullOrEmpty(password))
            {
                log.AddText("WindowsPasswordComplexity failed. Password is empty. Return: False", true, "WindowsPasswordComplexity");
                log.AddLineBlank();
                return false;
            }

            if (password.Length < 6)
            {
                log.AddText("WindowsPasswordComplexity failed. Password is less than 6 characters. Return: False", true, "WindowsPasswordComplexity");
                log.AddLineBlank();
                return false;
            }

            // The username test applies only to names longer than three characters and is
            // case-insensitive, so user "bob" in "Bob12345" does not fail here.
            if ((!string.IsNullOrEmpty(username)) && username.Length > 3)
            {
                if (password.ToLower().Contains(username.ToLower()) == true)
                {
                    log.AddText("WindowsPasswordComplexity failed. Username exists in password. Return: False", true, "WindowsPasswordComplexity");
                    log.AddLineBlank();
                    return false;
                }
            }

            // Upper, lower and digit are always tested; "Abcdef1" reaches three groups here and
            // passes without the special or Unicode tests.
            if (password.Any(char.IsUpper))
            {
                rule++;
                log.AddText("Password contains uppercase char/(s)", true, "WindowsPasswordComplexity");
            }
            if (password.Any(char.IsLower))
            {
                rule++;
                log.AddText("Password contains lowercase char/(s)", true, "WindowsPasswordComplexity");
            }
            if (password.Any(char.IsDigit))
            {
                rule++;
                log.AddText("Password contains numeric char/(s)", true, "WindowsPasswordComplexity");
            }

            // The special and Unicode groups are tested only while fewer than three groups are
            // found, since more groups cannot change the result; "abcdef1!" reaches three through
            // the special list.
            if (rule < 3)
            {
                string specialChars = @"~!@#$%^&*_-+=`|\(){}[]:;""'<>,.?/";
                foreach (char item in specialChars)
                {
                    if (password.Contains(item))
                    {
                        rule++;
                        log.AddText("Password contains special char/(s)", true, "WindowsPasswordComplexity");
                        break;
                    }
                }

                if (rule < 3)
                {
                    for (int i = 0; i < password.Length; i++)
                    {
                        // This Unicode group counts any char.IsSymbol character or any code above
                        // 159, so accented Latin letters are counted here as well.
                        if (char.IsSymbol(password[i]) || password[i] > 159)
                        {
                            rule++;
                            log.AddText("Password contains unicode char/(s)", true, "WindowsPasswordComplexity");
                            break;
                        }
                    }
                }
            }

            // Three groups out of the five are enough; the count can go past three only when
            // upper, lower and digit are all present.
            if (rule >= 3)
            {
                log.AddText("WindowsPasswordComplexity Return: True", true, "WindowsPasswordComplexity");
                log.AddLineBlank();
                return true;
            }
            else
            {
                log.AddText("WindowsPasswordComplexity Return: False", true, "WindowsPasswordComplexity");
                log.AddLineBlank();
                return false;
            }
        }

        /// <summary>
        /// Returns true when some character appears policyValue + 2 times in a row; with
        /// policyValue 1, "aa" passes and "aaa" returns true. policyValue 0 turns the check off.
        /// </summary>
        public static bool IsConsecutiveRepeatExceeded(string password, int policyValue, Logfile log)
        {
            if (string.IsNullOrEmpty(password))
                return false;

            if (policyValue == 0)
                return false;

            try
            {
                // Only distinct characters are tried, so each run string is built once per
                // character value.
                var characterArray = password.Distinct();

                foreach (var c in characterArray)
                {
                    // A run of policyValue + 2 copies of the character; the password contains it
                    // only if its own run is at least that long.
                    var array = new string(c, policyValue + 2);

                    if (password.Contains(array))
                        return true;
                }
            }
            catch (Exception ex)
            {
                log.AddText("An exception occurred: " + ex.ToString(), true, "IsConsecutiveRepeatExceeded");

                EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity, "An unexpected error occurred checking IsConsecutiveRepeatExceeded." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3435);
            }

            return false;
        }

        /// <summary>
        /// Counts the characters of the given CharacterType in the password and returns true when
        /// the count is at least policyValue; a policyValue of zero or less passes any non-empty
        /// password.
        /// </summary>
        public static bool ContainsMinimumNumberOfCharacters(string password, int policyValue, CharacterType type, Logfile log)
        {
            log.AddHeader2("ContainsMinimumNumberOfCharacters");
            log.AddText("password: " + Logfile.FormatPassword(password), true, "ContainsMinimumNumberOfCharacters");
            log.AddText("policyValue: " + policyValue.ToString(), true, "ContainsMinimumNumberOfCharacters");
            log.AddText("type: " + type.ToString(), true, "ContainsMinimumNumberOfCharacters");
            if (string.IsNullOrEmpty(password))
            {
                log.AddText("ContainsMinimumNumberOfCharacters Return: False", true, "ContainsMinimumNumberOfCharacters");
                log.AddLineBlank();
                return false;
            }

            int count = 0;

            try
            {
                bool result;
                // Each case counts and returns directly, so reaching the lines after the switch
                // means either an unmatched type or an exception.
                switch (type)
                {
                    case CharacterType.Lowercase:
                        for (int i = 0; i < password.Length; i++)
                        {
                            if (char.IsLower(password[i]))
                                count++;
                        }
                        result = count >= policyValue;
                        log.AddText("Return: " + result.ToString(), true, "ContainsMinimumNumberOfCharacters");
                        log.AddLineBlank();
                        return result;
                    case CharacterType.Uppercase:
                        for (int i = 0; i < password.Length; i++)
                        {
                            if (char.IsUpper(password[i]))
                                count++;

                        }
                        result = count >= policyValue;
                        log.AddText("Return: " + result.ToString(), true, "ContainsMinimumNumberOfCharacters");
                        log.AddLineBlank();
                        return result;
                    case CharacterType.Numeric:
                        for (int i = 0; i < password.Length; i++)
                        {
                            if (char.IsDigit(password[i]))
                                count++;

                        }
                        result = count >= policyValue;
                        log.AddText("ContainsMinimumNumberOfCharacters Return: " + result.ToString(), true, "ContainsMinimumNumberOfCharacters");
                        log.AddLineBlank();
                        return result;
                    case CharacterType.Special:
                        // These characters are added because char.IsPunctuation does not report
                        // symbol characters such as '$', '+' or '<'.
                        string specialChars = "£$^+=|`~<>";
                        for (int i = 0; i < password.Length; i++)
                        {
                            if (char.IsPunctuation(password[i]) || specialChars.Contains(password[i]))
                                count++;
                        }
                        result = count >= policyValue;
                        log.AddText("Return: " + result.ToString(), true, "ContainsMinimumNumberOfCharacters");
                        log.AddLineBlank();
                        return result;
                    case CharacterType.Unicode:
                        for (int i = 0; i < password.Length; i++)
                        {
                            // Uses the same test as the Unicode group in
                            // WindowsPasswordComplexity: any symbol character or any code above
                            // 159.
                            if (char.IsSymbol(password[i]) || password[i] > 159)
                                count++;
                        }
                        result = count >= policyValue;
                        log.AddText("ContainsMinimumNumberOfCharacters Return: " + result.ToString(), true, "ContainsMinimumNumberOfCharacters");
                        log.AddLineBlank();
                        return result;
                }
            }
            catch (Exception ex)
            {
                log.AddText("An exception occurred: " + ex.ToString(), true, "ContainsMinimumNumberOfCharacters");

                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity,
                        "An unexpected error occurred checking MinimumCharacter." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3412);
            }

            // Reached for an undefined CharacterType value or after an exception, both of which
            // give false.
            log.AddText("ContainsMinimumNumberOfCharacters Return: False", true, "ContainsMinimumNumberOfCharacters");
            log.AddLineBlank();
            return false;
        }

        /// <summary>
        /// Returns false only when the new password's NTLM hash matches a numeric variation of the
        /// hash stored for this user's GUID; every path that cannot compare returns true, and a
        /// database that exists but fails to load throws instead.
        /// </summary>
        public static bool DisallowNumericOnlyChanges(User user, string password, Logfile log)
        {
            log.AddHeader2("DisallowNumericOnlyChanges");
            log.AddText("dnsDomain: " + user.DomainDns, true, "DisallowNumericOnlyChanges");
            log.AddText("accountname: " + user.AccountName, true, "DisallowNumericOnlyChanges");
            log.AddText("password: " + Logfile.FormatPassword(password), true, "DisallowNumericOnlyChanges");

            if (string.IsNullOrEmpty(user.AccountName))
            {
                log.AddText("accountname is empty. DisallowNumericOnlyChanges Return: False", true, "DisallowNumericOnlyChanges");
                log.AddLineBlank();
                return false;
            }

            if (string.IsNullOrEmpty(password))
            {
                log.AddText("password is empty. DisallowNumericOnlyChanges Return: False", true, "DisallowNumericOnlyChanges");
                log.AddLineBlank();
                return false;
            }

            // A password with no digit cannot be a numeric-only change, so it passes before the
            // database is touched.
            if (password.Any(c => char.IsDigit(c)) == false)
            {
                log.AddText("Password does not contain numeric values. DisallowNumericOnlyChanges Return: True", true, "DisallowNumericOnlyChanges");
                log.AddLineBlank();
                return true;
            }

            log.AddText(string.Format("ExistsAD: {0}", user.ExistsAD), true, "DisallowNumericOnlyChanges");

            // Accounts not found in AD have no stored hash and pass.
            if (!user.ExistsAD)
            {
                log.AddText("User is not an AD account and therefore doesn't exist in HASH db. DisallowNumericOnlyChanges Return: True", true, "DisallowNumericOnlyChanges");
                log.AddLineBlank();
                return true;
            }

            log.AddText("Opening HashDatabase", true, "DisallowNumericOnlyChanges");

            // The using block disposes the database on every return and on the throw inside it.
            using (var hashDatabase = new Fenrirex.Core.HashDatabase(user.DomainDns, log))
            {
                log.AddText("HashDatabase open. Checking Existence.", true, "DisallowNumericOnlyChanges");

                if (hashDatabase.DatabaseExists())
                {
                    log.AddText("Load Hash Database", true, "DisallowNumericOnlyChanges");
                    hashDatabase.Load();

                    if (hashDatabase.Loaded)
                    {
                        log.AddText("GetUserHash for GUID: " + user.AccountGuid, true, "DisallowNumericOnlyChanges");
                        // An empty hash means no earlier password is recorded for this user, so
                        // there is nothing to compare.
                        var hash = hashDatabase.GetUserHash(user.AccountGuid);

                        if (string.IsNullOrEmpty(hash))
                        {
                            log.AddText("No user HASH exists. DisallowNumericOnlyChanges Return: True", true, "DisallowNumericOnlyChanges");
                            log.AddLineBlank();
                            return true;
                        }

                        log.AddText("User HASH found.", true, "DisallowNumericOnlyChanges");

                        // Candidate hashes are collected first and compared once at the end; since
                        // the password holds a digit, at least ten are always added.
                        var objNTLMHashMgr = new MD4();
                        var potentialPasswordHASHes = new List<string>();
                        // Each pass starts from fresh copies of the password, so only one
                        // position, or one two-digit pair, differs from the new password in any
                        // candidate.
                        for (int i = 0; i < password.Length; i++)
                        {
                            StringBuilder sb = new StringBuilder(password);
                            StringBuilder sb3 = new StringBuilder(password);

                            var c = Convert.ToChar(password.Substring(i, 1));

                            if (char.IsDigit(c))
                            {
                                // All ten digits are tried at this position, including the one
                                // already there, so the list also holds the hash of the new
                                // password itself and reusing the stored password is rejected.
                                for (int x = 0; x < 10; x++)
                                {
                                    sb[i] = Convert.ToChar(x.ToString());
                                    potentialPasswordHASHes.Add(objNTLMHashMgr.GetNtlmPasswordHash(sb.ToString()));
                                }

                                try
                                {
                                    // When the digit is the last character, Substring(i + 1, 1)
                                    // throws and the empty catch skips the pair step, so the last
                                    // digit only gets the single-digit candidates.
                                    if (char.IsDigit(Convert.ToChar(password.Substring(i + 1, 1))))
                                    {
                                        var passwordSegmentInt = Convert.ToInt32(password.Substring(i, 2));
                                        var plusOne = passwordSegmentInt + 1;
                                        var minusOne = passwordSegmentInt - 1;

                                        // The two digits are read as a number and replaced by its
                                        // value plus one and minus one: in "pass19" the pair 19
                                        // gives "pass20" and "pass18", and in "pass09" the pair 09
                                        // gives "pass10" and "pass08".
                                        if (plusOne >= 10)
                                        {
                                            sb3[i] = Convert.ToChar(plusOne.ToString().Substring(0, 1));
                                            sb3[i + 1] = Convert.ToChar(plusOne.ToString().Substring(1, 1));
                                        }
                                        else
                                        {
                                            sb3[i] = Convert.ToChar("0");
                                            sb3[i + 1] = Convert.ToChar(plusOne.ToString());
                                        }

                                        if (sb3.ToString() != password)
                                            potentialPasswordHASHes.Add(objNTLMHashMgr.GetNtlmPasswordHash(sb3.ToString()));

                                        // A pair whose value minus one is zero or less gets no
                                        // minus-one candidate, so "01" yields only "02". Both
                                        // positions are overwritten, so reusing sb3 after the
                                        // plus-one value leaves no trace of it.
                                        if (minusOne > 0)
                                        {
                                            if (minusOne >= 10)
                                            {
                                                sb3[i] = Convert.ToChar(minusOne.ToString().Substring(0, 1));
                                                sb3[i + 1] = Convert.ToChar(minusOne.ToString().Substring(1, 1));
                                            }
                                            else
                                            {
                                                sb3[i] = Convert.ToChar("0");
                                                sb3[i + 1] = Convert.ToChar(minusOne.ToString());
                                            }

                                            if (sb3.ToString() != password)
                                                potentialPasswordHASHes.Add(objNTLMHashMgr.GetNtlmPasswordHash(sb3.ToString()));
                                        }
                                    }
                                }
                                catch (Exception)
                                {
                                    //do nothing
                                }
                            }
                        }

                        // A trailing digit may have been appended to the stored password, so the
                        // password without its last character is added as a candidate too:
                        // "summer7" adds "summer".
                        if (char.IsDigit(Convert.ToChar(password.Substring(password.Length - 1, 1))))
                        {
                            potentialPasswordHASHes.Add(objNTLMHashMgr.GetNtlmPasswordHash(password.Substring(0, password.Length - 1)));

                            log.AddText("Adding Pwd for user removing last digit. Pwd = " + Logfile.FormatPassword(password.Substring(0, password.Length - 1)), true, "DisallowNumericOnlyChanges");
                        }

                        log.AddText(string.Format("potentialpasswordHASHes count = {0}", potentialPasswordHASHes.Count), true, "DisallowNumericOnlyChanges");

                        if (potentialPasswordHASHes.Count > 0)
                        {
                            // The comparison is an exact string match, so GetUserHash and
                            // GetNtlmPasswordHash must return the same text form for a match to be
                            // found.
                            if (potentialPasswordHASHes.Contains(hash))
                            {
                                log.AddText("HASH found in derived HASHes. Password is invalid. DisallowNumericOnlyChanges Return: False", true, "DisallowNumericOnlyChanges");
                                log.AddLineBlank();
                                return false;
                            }
                        }
                    }
                    else
                    {
                        log.AddText("Hash database could not be loaded.", true, "DisallowNumericOnlyChanges");

                        EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity, "Password Hash Database could not be loaded for check DisallowNumericOnlyChanges.", EventLogEntryType.Error, 343);
                        // Throws rather than returning, so the caller has to handle a database
                        // that exists but cannot be loaded.
                        throw new ApplicationException("Password Hash Database could not be loaded for check DisallowNumericOnlyChanges.");
                    }
                }
                else
                {
                    log.AddText("HashDB doesn't exists. Return: True", true, "DisallowNumericOnlyChanges");
                    log.AddLineBlank();
                    return true;
                }
            }

            log.AddText("DisallowNumericOnlyChanges Return: True", true, "DisallowNumericOnlyChanges");
            log.AddLineBlank();
            return true;
        }

        /// <summary>
        /// Maps a character to the characters it may stand for; HeuristicMatchingCompressed builds
        /// one spelling per choice. Some entries list the character itself, such as '!' in "!il",
        /// and others replace it outright, such as '$' with "s". The dictionary is public and
        /// static, so a change to it affects every later call.
        /// </summary>
        public static Dictionary<char, string> DefaultHeuristics = new Dictionary<char, string>
        {
            { '!', "!il" },
            { '$', "s" },
            { '@', "a" },
            { '1', "1il" },
            { '5', "5s" },
            { '3', "3e" },
            { '0', "0o" }
        };

        /// <summary>
        /// Returns every spelling of input in which each mapped character is replaced by one of its
        /// alternatives; the result count is the product of the alternative counts, so "5!" gives 2
        /// × 3 = 6 strings. Empty input returns one empty string.
        /// </summary>
        public static List<string> HeuristicMatchingCompressed(string input)
        {
            // The list starts with one empty builder; every character is appended to every builder
            // so all spellings grow in step.
            List<StringBuilder> inputBuilderList = new List<StringBuilder>() { new StringBuilder() };

            char[] chars = input.ToCharArray();
            var _heuristics = DefaultHeuristics;

            foreach (char c in chars)
            {
                if (_heuristics.ContainsKey(c))
                {
                    var additionalChars = _heuristics[c].ToCharArray();
                    int additionalCharsLessOne = additionalChars.Length - 1;

                    //Force exponential growth of builders by duplicating entire input, essentially multiplying existing by new base
                    if (additionalChars.Length > 1)
                    {
                        // Copies are made from a snapshot so the list grows to exactly n times its
                        // size for n alternatives; for "5!", the '!' step turns ["5","s"] into
                        // ["5","s","5","s","5","s"].
                        var currentList = CopyStringBuilders(inputBuilderList);
                        for (int appendCount = 0; appendCount < additionalCharsLessOne; appendCount++)
                            inputBuilderList.AddRange(CopyStringBuilders(currentList));
                    }

                    for (int builderIndex = 0; builderIndex < inputBuilderList.Count; builderIndex++)
                    {
                        var builder = inputBuilderList[builderIndex];

                        // The list is split into n equal blocks, one per alternative: with six
                        // builders and "!il", stepSize is 2, so builders 0 to 1 get '!', 2 to 3
                        // get 'i' and 4 to 5 get 'l', giving "5!", "s!", "5i", "si", "5l", "sl".
                        int stepSize = inputBuilderList.Count / additionalChars.Length; //normal/current segment size /count of hueristics
                        // Integer division maps each builder index to its block, which is the
                        // index of the alternative to append; with one alternative stepSize equals
                        // the list size and every builder gets it.
                        int currentChar = builderIndex / stepSize; //this equate to the next character in the additionalChars index
                        builder.Append(additionalChars[currentChar]); //append appropriate character
                    }
                }
                else
                {
                    //Not found in hueristic set, append to all current iterations
                    foreach (var builder in inputBuilderList)
                        builder.Append(c);
                }
            }

            // Converts each builder to its finished string, keeping the builder order.
            List<string> hueristicInputs = inputBuilderList.Select<StringBuilder, string>(builder => builder.ToString()).ToList();
            return hueristicInputs;
        }

        /// <summary>
        /// Keys written out row by row; every window of policyValue + 1 characters of this string
        /// counts as a keyboard run, including windows that cross from one row into the next, such
        /// as "890q".
        /// </summary>
        static string _keyboardSequence = @"01234567890qwertyuiop[]asdfghjkl;'#\zxcvbnm,./";

        /// <summary>
        /// Returns true when the lower-cased password contains any window of policyValue + 1
        /// characters from the keyboard sequence, read forwards or backwards.
        /// </summary>
        public static bool IsTooManySequentialKeyboardCharacters(string password, int policyValue, Logfile log)
        {
            log.AddHeader2("IsTooManySequentialKeyboardCharacters");
            log.AddText("policyValue: " + policyValue.ToString(), true, "IsTooManySequentialKeyboardCharacters");
            log.AddText("password: " + Logfile.FormatPassword(password), true, "IsTooManySequentialKeyboardCharacters");

            if (string.IsNullOrEmpty(password))
            {
                log.AddText("IsTooManySequentialKeyboardCharacters Return: False", true, "IsTooManySequentialKeyboardCharacters");
                log.AddLineBlank();
                return false;
            }

            int i = 0;
            // Lower-casing lets "QWER" match, while upper-case shifted characters such as '!'
            // never appear in the sequence.
            password = password.ToLower();

            try
            {
                List<string> inputArray = new List<string>();

                while (i < _keyboardSequence.Length)
                {
                    // The window must fit in the sequence; with policyValue 3 the windows are
                    // "0123", "1234" and so on up to "m,./". With policyValue 0 each window is one
                    // character, so any password holding a listed key returns true.
                    if (i + policyValue < _keyboardSequence.Length)
                    {
                        inputArray.Add(_keyboardSequence.Substring(i, policyValue + 1));
                        Console.WriteLine(_keyboardSequence.Substring(i, policyValue + 1));
                    }
                    i++;
                }

                foreach (string input in inputArray)
                {
                    // A reversed window is also matched, so "rewq" is caught by the window "qwer".
                    if (password.Contains(input) == true || password.Contains(ReverseString(input)) == true)
                    {
                        log.AddText("IsTooManySequentialKeyboardCharacters Return: True", true, "IsTooManySequentialKeyboardCharacters");
                        log.AddLineBlank();
                        return true;
                    }
                }
            }
            catch (Exception ex)
            {
                log.AddText("An exception occurred: " + ex.ToString(), true, "IsTooManySequentialKeyboardCharacters");

                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity,
                        "An unexpected error occurred checking MaximumSequentialKeyboardCharsExceeded." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3413);
            }

            log.AddText("IsTooManySequentialKeyboardCharacters Return: False", true, "IsTooManySequentialKeyboardCharacters");
            log.AddLineBlank();
            return false;
        }

        /// <summary>
        /// Builds the reverse by copying characters from the end of s to the start of a new array.
        /// </summary>
        static string ReverseString(string s)
        {
            char[] charArray = new char[s.Length];

            int first = 0;

            for (int last = s.Length - 1; last >= 0; last--)
                charArray[first++] = s[last];

            return new string(charArray);
        }

        /// <summary>
        /// Returns true when any policyValue-long substring of username appears, ignoring case, in
        /// any entry of passwords; an empty username returns true and an empty list returns false.
        /// </summary>
        public static bool IsTooManyUsernameCharactersInPassword(List<string> passwords, string username, int policyValue, Logfile log)
        {
            log.AddHeader2("IsTooManyUsernameCharactersInPassword");
            log.AddText("username: " + username, true, "IsTooManyUsernameCharactersInPassword");
            log.AddText("passwords count: " + passwords.Count.ToString(), true, "IsTooManyUsernameCharactersInPassword");

            if (passwords.Count == 0)
            {
                log.AddText("IsTooManyUsernameCharactersInPassword Return: False", true, "IsTooManyUsernameCharactersInPassword");
                log.AddLineBlank();
                return false;
            }

            // An empty username returns true here, unlike in IsUsernameInPassword, where it
            // returns false.
            if (string.IsNullOrEmpty(username))
            {
                log.AddText("IsTooManyUsernameCharactersInPassword Return: True", true, "IsTooManyUsernameCharactersInPassword");
                log.AddLineBlank();
                return true;
            }

            var i = 0;

            try
            {
                List<string> inputArray = new List<string>();

                while (i < username.Length)
                {
                    // Takes every window of exactly policyValue characters: for "jsmith" and 3,
                    // "jsm", "smi", "mit" and "ith". A policyValue longer than the name yields no
                    // windows and the check returns false; policyValue 0 yields empty windows,
                    // which every password contains.
                    if ((i + policyValue > username.Length) == false)
                    {
                        inputArray.Add(username.Substring(i, policyValue));
                        Console.WriteLine(username.Substring(i, policyValue));
                    }
                    i++;
                }

                foreach (string password in passwords)
                {
                    foreach (string input in inputArray)
                    {
                        // The username is used as given, with any domain part, unlike
                        // IsUsernameInPassword, which strips it.
                        if (password.ToUpper().Contains(input.ToUpper()))
                        {
                            log.AddText("Return: True", true, "IsTooManyUsernameCharactersInPassword");
                            log.AddLineBlank();
                            return true;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                log.AddText(string.Format("An exception occurred: {0}", ex), true, "IsTooManyUsernameCharactersInPassword");

                System.Diagnostics.EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity,
                        "An unexpected error occurred checking MaximumAllowedUsernameCharacters." + Environment.NewLine + ex.Message, EventLogEntryType.Error, 3414);
            }

            log.AddText("IsTooManyUsernameCharactersInPassword Return: False", true, "IsTooManyUsernameCharactersInPassword");
            log.AddLineBlank();
            return false;
        }

        /// <summary>
        /// Makes new builders holding the same text, so later appends to one copy do not change the
        /// builders it was copied from; adding the same builder objects again would make all copies
        /// share one text.
        /// </summary>
        private static List<StringBuilder> CopyStringBuilders(List<StringBuilder> inputs)
        {
            var copies = new List<StringBuilder>();
            foreach (var b in inputs)
                copies.Add(new StringBuilder(b.ToString()));
            return copies;
        }
    }

    /// <summary>
    /// Flags values combine by bit; names with equal values are aliases, so BreachAndBlacklist is
    /// Local plus Shared, and a value can be tested with HasFlag.
    /// </summary>
    [Flags]
    public enum PasswordCheckMode
    {
        None = 0,
        Local = 1,
        StringBased = 1,
        Shared = 2,
        HashDatabase = 2,
        Remote = 4,
        BreachAndBlacklist = 3,
        // The names the portals pass: every check, as the desktop agent asks with 7.
        PasswordOrPassphrase = 7,
        ChangingPassword = 7
    }

    /// <summary>
    /// Not a flags enum; Full, Live and ApplyOnline share the value 2, so they compare equal and
    /// cannot be told apart at run time.
    /// </summary>
    public enum LicenceCheckMode
    {
        None = 0,
        Basic = 1,
        Full = 2,
        // The names the portals and the web service pass: the licence as the server service sees it.
        Live = 2,
        ApplyOnline = 2
    }
}
