using System;
using System.Collections.Generic;
using System.Linq;
using Fenrirex.Core;

namespace Fenrirex.PasswordSecurity
{
    /// <summary>
    /// Runs the password security policy's rules on a password and reports each rule in a
    /// CheckResults: true where the password passes a rule, false where it fails, null where the
    /// rule is off or was not run. The PSM licence is checked first; without it no rule runs and
    /// the password is not valid.
    /// </summary>
    public class PasswordCheck
    {
        private readonly PasswordSecurityPolicy _policy;
        private readonly LicenceCheckMode _licenceCheckMode;
        private readonly Logfile _log;

        public PasswordCheck(PasswordSecurityPolicy policy, LicenceCheckMode licenceCheckMode, Logfile log)
        {
            _policy = policy ?? throw new ArgumentNullException(nameof(policy));
            _licenceCheckMode = licenceCheckMode;
            _log = log ?? throw new ArgumentNullException(nameof(log));
        }

        /// <summary>
        /// mode picks the groups of rules: Local (the string rules and the offline breach
        /// database), Shared (the hash database: a password another account uses, a numeric-only
        /// change). Remote names the online breach service, which nothing here serves, so it is
        /// left unchecked. forceAllLocalChecks adds the heuristic (look-alike character) forms of
        /// the password to the rules that search it; verbose writes each rule's result to the log.
        /// </summary>
        public CheckResults IsPasswordValid(string accountName, string dnsDomain, string password, bool verbose, bool forceAllLocalChecks, PasswordCheckMode mode)
        {
            _log.AddHeader1("PasswordCheck.IsPasswordValid");
            _log.AddText($"accountName: {accountName}, dnsDomain: {dnsDomain}, mode: {mode}", true, "IsPasswordValid");

            var results = new CheckResults { ValidLicence = IsLicenceValid() };
            if (results.ValidLicence != true)
                return results;

            results.PolicyEnabled = _policy.EnablePasswordPolicy;
            if (!_policy.EnablePasswordPolicy)
            {
                results.IsPasswordValid = true;
                return results;
            }

            results.PasswordProvided = !string.IsNullOrEmpty(password);
            results.AccountNameProvided = !string.IsNullOrEmpty(accountName);
            if (results.PasswordProvided == false)
                return results;

            // The rules that search the password also search its look-alike forms ("p@ss" as "pass").
            var passwords = forceAllLocalChecks && !_policy.DisableHeuristics
                ? RulesEngine.HeuristicMatchingCompressed(password)
                : new List<string> { password };

            if (mode.HasFlag(PasswordCheckMode.Local))
                RunLocalChecks(results, accountName, password, passwords);
            if (mode.HasFlag(PasswordCheckMode.Shared))
                RunSharedChecks(results, accountName, dnsDomain, password);

            var outcomes = new bool?[]
            {
                results.MinLength, results.MaxLength, results.MinLowerCaseChars, results.MinUpperCaseChars,
                results.MinNumericChars, results.MinSpecialChars, results.MinUnicodeChars, results.MaxRepeatingChars,
                results.MaxConsecutiveRepeatingChars, results.MaxSequentialChars, results.MaxSequentialKeyboardChars,
                results.AllowUsername, results.MaxAllowedUsernameCharacters, results.DisallowMonthAndDay,
                results.DisallowSpaces, results.DisallowFirstOrLastNumeric, results.OfflineBreachDatabase,
                results.SharedPasswordProtection, results.DisallowNumericOnlyChanges
            };
            results.IsPasswordValid = !outcomes.Contains(false);

            if (verbose)
            {
                foreach (var property in typeof(CheckResults).GetProperties())
                    _log.AddText($"{property.Name}: {property.GetValue(results)}", true, "IsPasswordValid");
            }
            _log.AddText($"IsPasswordValid: {results.IsPasswordValid}", true, "IsPasswordValid");
            return results;
        }

        /// <summary>
        /// True when every answer given (empty ones are questions left unanswered) has at least
        /// minimumLength characters.
        /// </summary>
        public static bool BasicAnswerCheck(IEnumerable<string> answers, int minimumLength, Logfile log)
        {
            var tooShort = answers.Where(answer => !string.IsNullOrEmpty(answer) && answer.Trim().Length < minimumLength).Count();
            log.AddText($"BasicAnswerCheck: {tooShort} answers shorter than {minimumLength} characters.", true, "BasicAnswerCheck");
            return tooShort == 0;
        }

        private void RunLocalChecks(CheckResults results, string accountName, string password, List<string> passwords)
        {
            var p = _policy;
            if (p.MinLength > 0) results.MinLength = RulesEngine.IsMinimumLength(password, p.MinLength);
            if (p.MaxLength > 0) results.MaxLength = RulesEngine.IsMaximumLength(password, p.MaxLength);
            if (p.MinLowerCaseChars > 0) results.MinLowerCaseChars = RulesEngine.ContainsMinimumNumberOfCharacters(password, p.MinLowerCaseChars, RulesEngine.CharacterType.Lowercase, _log);
            if (p.MinUpperCaseChars > 0) results.MinUpperCaseChars = RulesEngine.ContainsMinimumNumberOfCharacters(password, p.MinUpperCaseChars, RulesEngine.CharacterType.Uppercase, _log);
            if (p.MinNumericChars > 0) results.MinNumericChars = RulesEngine.ContainsMinimumNumberOfCharacters(password, p.MinNumericChars, RulesEngine.CharacterType.Numeric, _log);
            if (p.MinSpecialChars > 0) results.MinSpecialChars = RulesEngine.ContainsMinimumNumberOfCharacters(password, p.MinSpecialChars, RulesEngine.CharacterType.Special, _log);
            if (p.MinUnicodeChars > 0) results.MinUnicodeChars = RulesEngine.ContainsMinimumNumberOfCharacters(password, p.MinUnicodeChars, RulesEngine.CharacterType.Unicode, _log);
            if (p.MaxRepeatingChars > 0) results.MaxRepeatingChars = !RulesEngine.IsRepeatExceeded(password, p.MaxRepeatingChars, _log);
            if (p.MaxConsecutiveRepeatingChars > 0) results.MaxConsecutiveRepeatingChars = !RulesEngine.IsConsecutiveRepeatExceeded(password, p.MaxConsecutiveRepeatingChars, _log);
            if (p.MaxSequentialChars > 0) results.MaxSequentialChars = !RulesEngine.IsSequentialCharsExceeded(password, p.MaxSequentialChars, _log);
            if (p.MaxSequentialKeyBoardChars > 0) results.MaxSequentialKeyboardChars = !RulesEngine.IsTooManySequentialKeyboardCharacters(password, p.MaxSequentialKeyBoardChars, _log);
            if (!p.AllowUsername) results.AllowUsername = !RulesEngine.IsUsernameInPassword(passwords, accountName);
            if (p.MaxAllowedUsernameCharacters > 0) results.MaxAllowedUsernameCharacters = !RulesEngine.IsTooManyUsernameCharactersInPassword(passwords, accountName, p.MaxAllowedUsernameCharacters, _log);
            if (p.DisallowMonthandDay) results.DisallowMonthAndDay = !RulesEngine.ContainsMonthOrDay(passwords, _log);
            if (p.DisallowSpaces) results.DisallowSpaces = !RulesEngine.ContainsSpaces(password);
            if (p.DisallowFirstOrLastNumeric) results.DisallowFirstOrLastNumeric = !RulesEngine.IsFirstOrLastCharNumeric(password);

            if (!p.DisableOfflineBreachDatabase)
            {
                try
                {
                    // The breach database's Full or Min folder sits in the program folder.
                    var breachDatabase = new OfflineBreachDatabase(Common.GetProgramFolder());
                    if (breachDatabase.DatabaseType != OfflineBreachDatabase.OfflineDbType.None)
                        results.OfflineBreachDatabase = !breachDatabase.PasswordExists(passwords);
                }
                catch (Exception ex)
                {
                    _log.AddText($"Offline breach database not checked: {ex.Message}", true, "RunLocalChecks");
                }
            }
        }

        private void RunSharedChecks(CheckResults results, string accountName, string dnsDomain, string password)
        {
            if (_policy.DisableSharedPasswordProtection && !_policy.DisallowNumericOnlyChanges)
                return;

            var account = string.IsNullOrEmpty(dnsDomain) || accountName.Contains("\\") || accountName.Contains("@")
                ? accountName
                : $"{dnsDomain}\\{accountName}";
            using (var user = new User(account))
            {
                user.LoadBasic();
                if (_policy.DisallowNumericOnlyChanges)
                    results.DisallowNumericOnlyChanges = RulesEngine.DisallowNumericOnlyChanges(user, password, _log);

                if (!_policy.DisableSharedPasswordProtection)
                {
                    using (var hashDatabase = new HashDatabase(user.DomainDns, _log))
                    using (var md4 = new MD4())
                    {
                        if (hashDatabase.DatabaseExists())
                        {
                            hashDatabase.Load();
                            if (hashDatabase.Loaded)
                            {
                                // The user's own stored hash is the current password, not another account's.
                                var hash = md4.GetNtlmPasswordHash(password);
                                results.SharedPasswordProtection = hash == hashDatabase.GetUserHash(user.AccountGuid) || !hashDatabase.HashExists(hash);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Basic asks this process's licence manager; the other modes ask the server service over
        /// its licence pipe. Any failure counts as no licence.
        /// </summary>
        private bool IsLicenceValid()
        {
            try
            {
                if (_licenceCheckMode == LicenceCheckMode.Basic)
                    return Singleton.Instance().GetLicenceManager().LicenceValidated(LicenceProducts.Psm);

                using (var licenceClient = Singleton.Instance().GetWindowsServiceLicenceChannel())
                    return licenceClient.Proxy.IsLicenceValid(LicenceProducts.Psm);
            }
            catch (Exception ex)
            {
                _log.AddText($"The PSM licence could not be checked: {ex.Message}", true, "IsLicenceValid");
                return false;
            }
        }
    }
}
