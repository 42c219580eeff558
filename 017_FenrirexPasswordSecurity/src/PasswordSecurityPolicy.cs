using Fenrirex.PasswordSecurity;
using Microsoft.Win32;
using System;

namespace Fenrirex.PasswordSecurity
{
    /// <summary>
    /// This class obtains the password policy from registry settings set via Group Policy.
    /// </summary>
    public class PasswordSecurityPolicy
    {
        /// <summary>
        /// The log is either created by this instance or shared with the caller, and every setting
        /// read during Load is written to it, so it must be set before Load is called. Both
        /// constructors guarantee that.
        /// </summary>
        private Logfile _log;
        /// <summary>
        /// Policy explicitly disables shared password protection.
        /// </summary>
        public bool DisableSharedPasswordProtection;
        /// <summary>
        /// Policy explicity disables (online) Breached Password Database protection.
        /// </summary>
        public bool DisableOnlineBreachDatabase;
        /// <summary>
        /// Policy explicity disables (offline) Breached Password Database protection.
        /// </summary>
        public bool DisableOfflineBreachDatabase;
        /// <summary>
        /// Policy explicity disables (offline) Custom Blacklist Database protection.
        /// </summary>
        public bool DisableCustomBlacklist;
        /// <summary>
        /// Policy minimum password length configures how many characters are minimum for password strings.
        /// </summary>
        public int MinLength;
        /// <summary>
        /// Policy maximum password length configures how many characters are maximum for password strings.
        /// </summary>
        public int MaxLength;
        /// <summary>
        /// Policy minimum number of lower case characters enforces a minimum requirement for lower case characters in the password.
        /// </summary>
        public int MinLowerCaseChars;
        /// <summary>
        /// Policy minimum number of upper case characters enforces a minimum requirement for upper case characters in the password.
        /// </summary>
        public int MinUpperCaseChars;
        /// <summary>
        /// Policy minimum number of numeric characters enforces a minimum requirement for numeric characters in the password.
        /// </summary>
        public int MinNumericChars;
        /// <summary>
        /// Policy minimum number of special chars enforces a minimum requirement for special characters in the password.
        /// </summary>
        public int MinSpecialChars;
        /// <summary>
        /// Policy minimum number of unicode chars enforces a minimum requirement for unicode characters in the password.
        /// </summary>
        public int MinUnicodeChars;
        /// <summary>
        /// Policy maximum number of repeating chars configures how many repeating characters are allowed in password strings.
        /// </summary>
        public int MaxRepeatingChars;
        /// <summary>
        /// Policy maximum number of consecutive repeating chars configures how many consecutive repeating characters are allowed in password strings.
        /// </summary>
        public int MaxConsecutiveRepeatingChars;
        /// <summary>
        /// Policy maximum number of sequential chars configures how many sequential characters are allowed in password strings.
        /// </summary>
        public int MaxSequentialChars;
        /// <summary>
        /// Policy Allow Username determines whether the login username is allowed to be used in the password.
        /// </summary>
        public bool AllowUsername;
        /// <summary>
        /// Policy Maximum Allowed Username Characters is the maximum number of username characters
        /// that is allowed in the new password.
        /// </summary>
        public int MaxAllowedUsernameCharacters;
        /// <summary>
        /// Policy maximum number of sequential letters on a keyboard restricts the number of sequential keyboard characters allowed in
        /// the password.
        /// </summary>
        public int MaxSequentialKeyBoardChars;
        /// <summary>
        /// Policy, when Enabled, disallows the current month and current day to be present in the password.
        /// </summary>
        public bool DisallowMonthandDay;
        /// <summary>
        /// Policy, when Enabled, disallows spaces anywhere in the password.
        /// </summary>
        public bool DisallowSpaces;
        /// <summary>
        /// Policy, when Enabled, disables Heuristics detection.
        /// </summary>
        public bool DisableHeuristics;
        /// <summary>
        /// Policy, when Enabled, turns on the Password Policy checks.
        /// </summary>
        public bool EnablePasswordPolicy;
        /// <summary>
        /// Policy, when Enabled, disallows password changes that consist of numeric only changes.
        /// </summary>
        public bool DisallowNumericOnlyChanges;
        /// <summary>
        /// Policy, when Enabled, disallows a leading or tailing numeric to the password change or creation.
        /// </summary>
        public bool DisallowFirstOrLastNumeric;
        /// <summary>
        /// Policy EnablePassphrases, when Disabled (0), turns passphrases off; a non-zero value enables passphrases.
        /// </summary>
        public int EnablePassphrases;
        /// <summary>
        /// Policy OverridePasswordCheckforNewAccounts, when nonzero integer (greater than zero), 
        /// overrides password policy for a newly created account [for this number of seconds]. This is useful for account provisioning software,
        /// such as Microsoft ILM/FIM, that sets a temporary random password on account creation and immediately resets the password.
        /// </summary>
        public int OverridePasswordCheckforNewAccounts;
        /// <summary>
        /// Policy Dynamic Password Expiration.
        /// </summary>
        public DynamicPasswordExpiry DynamicPasswordExpiry;
        /// <summary>
        /// Policy ExceptionPolicyEnableWindowsPasswordComplexity turns the windows password complexity feature on when sensitive accounts are updated or created.
        /// </summary>
        public bool ExceptionPolicyEnableWindowsPasswordComplexity;
        /// <summary>
        /// Policy ExceptionPolicyMinLength sets the minimum length of passwords that are used for sensitive accounts.
        /// </summary>
        public int ExceptionPolicyMinLength;
        /// <summary>
        /// Policy ExceptionMaximumPasswordAge sets the maximum age of the passwords used for sensitive accounts
        /// </summary>
        public int ExceptionMaximumPasswordAge;
        /// <summary>
        /// OS Policy GroupPolicyRefreshTime, in minutes.
        /// </summary>
        public int GroupPolicyRefreshTime;
        /// <summary>
        /// Loaded returns true if the Policy instance has been loaded from the Group Policy
        /// registry paths.
        /// </summary>
        public bool Loaded = false;

        /// <summary>
        /// This creates a private log and writes the version entry to it. It suits standalone use
        /// where no other component has opened a log yet.
        /// </summary>
        public PasswordSecurityPolicy()
        {
            //Create Log File
            _log = new Logfile();
            _log.AddVersion();
        }
        /// <summary>
        /// This shares the caller's log so policy output lands in the same file, next to the
        /// caller's own entries. No version entry is added here, because the owner of the log is
        /// expected to have written it.
        /// </summary>
        public PasswordSecurityPolicy(Logfile log)
        {

            // A null log would only fail later, inside Load at the first AddText call. Rejecting
            // it here makes the failure point at the caller instead.
            if (log == null) throw new ArgumentNullException(nameof(log));

            //Reference Log File
            _log = log;
        }

        /// <summary>
        /// This reads every policy value from the registry and logs each one. If the policy key is
        /// absent, nothing inside the if block runs. In that case every field keeps its C# default
        /// (0 or false, so MinLength is 0 rather than 8), DynamicPasswordExpiry stays null, and
        /// Loaded stays false. Callers should check Loaded before trusting the values.
        /// </summary>
        public void Load()
        {
            // The header groups this load's entries in the log, so separate loads can be told
            // apart.
            _log.AddHeader1("GPOSettingsPasswordPolicy Load");


            // All settings up to GroupPolicyRefreshTime are read through this instance. Anything
            // added to that group must come before the line that reassigns reg.
            Registry reg = new Registry("HKEY_LOCAL_MACHINE\\SOFTWARE\\Policies\\Fenrirex\\Password Policy");

            // This guards the whole read. A missing key skips every setting rather than filling in
            // defaults, so the defaults shown below only apply when the key exists.
            if (reg.KeyPathExists)
            {
                // Each setting sits in its own try so that one missing or badly typed value does
                // not stop the rest from loading. The catch assigns the same default that was
                // passed to GetValue, so the logged value is the one actually in effect.
                // Convert.ToBoolean on an int gives true for any nonzero DWORD and false for 0.
                // The catch runs on any exception, including a failed cast, and it always logs
                // "Not Set" even when a value is present but unreadable.
                try { DisableSharedPasswordProtection = Convert.ToBoolean((int)reg.GetValue("DisableSharedPasswordProtection", RegistryValueKind.DWord, false)); _log.AddText("Policy                 DisableSharedPasswordProtection: " + DisableSharedPasswordProtection.ToString(), true, "Load"); }
                catch { DisableSharedPasswordProtection = false; _log.AddText("Policy                 DisableSharedPasswordProtection: Not Set. Using default value " + DisableSharedPasswordProtection.ToString(), true, "Load"); }

                try { DisableOnlineBreachDatabase = Convert.ToBoolean((int)reg.GetValue("DisableOnlineBreachDatabase", RegistryValueKind.DWord, false)); _log.AddText("Policy                 DisableOnlineBreachDatabase: " + DisableOnlineBreachDatabase.ToString(), true, "Load"); }
                catch { DisableOnlineBreachDatabase = false; _log.AddText("Policy                 DisableOnlineBreachDatabase: Not Set. Using default value " + DisableOnlineBreachDatabase.ToString(), true, "Load"); }

                try { DisableOfflineBreachDatabase = Convert.ToBoolean((int)reg.GetValue("DisableOfflineBreachDatabase", RegistryValueKind.DWord, false)); _log.AddText("Policy                 DisableOfflineBreachDatabase: " + DisableOfflineBreachDatabase.ToString(), true, "Load"); }
                catch { DisableOfflineBreachDatabase = false; _log.AddText("Policy                 DisableOfflineBreachDatabase: Not Set. Using default value " + DisableOfflineBreachDatabase.ToString(), true, "Load"); }

                try { DisableCustomBlacklist = Convert.ToBoolean((int)reg.GetValue("DisableCustomBlacklist", RegistryValueKind.DWord, false)); _log.AddText("Policy                 DisableCustomBlacklist: " + DisableCustomBlacklist.ToString(), true, "Load"); }
                catch { DisableCustomBlacklist = false; _log.AddText("Policy                 DisableCustomBlacklist: Not Set. Using default value " + DisableCustomBlacklist.ToString(), true, "Load"); }

                try { DisallowNumericOnlyChanges = Convert.ToBoolean((int)reg.GetValue("DisallowNumericOnlyChanges", RegistryValueKind.DWord, false)); _log.AddText($"Policy                 DisallowNumericOnlyChanges: {DisallowNumericOnlyChanges}", true, "Load"); }
                catch { DisallowNumericOnlyChanges = false; _log.AddText($"Policy                 DisallowNumericOnlyChanges: Not Set. Using default value {DisallowNumericOnlyChanges}", true, "Load"); }

                try { DisallowFirstOrLastNumeric = Convert.ToBoolean((int)reg.GetValue("DisallowFirstOrLastNumeric", RegistryValueKind.DWord, false)); _log.AddText($"Policy                 DisallowFirstOrLastNumeric: {DisallowFirstOrLastNumeric}", true, "Load"); }
                catch { DisallowFirstOrLastNumeric = false; _log.AddText($"Policy                 DisallowFirstOrLastNumeric: Not Set. Using default value {DisallowFirstOrLastNumeric}", true, "Load"); }

                // This stays an int rather than a bool, so a value other than 0 or 1 reaches the
                // checking code unchanged. Zero, the default, means passphrases are off.
                try { EnablePassphrases = (int)reg.GetValue("EnablePassphrases", RegistryValueKind.DWord, 0); _log.AddText($"Policy                 EnablePassphrases: {EnablePassphrases}", true, "Load"); }
                catch { EnablePassphrases = 0; _log.AddText($"Policy                 EnablePassphrases: Not Set. Using default value {EnablePassphrases}", true, "Load"); }


                // When MinLength is unset, 8 is used, and MaxLength below falls back to 127. These
                // two reads are independent of each other. Nothing here checks that MinLength is
                // at most MaxLength, or that the character minimums fit within MaxLength.
                try { MinLength = (int)reg.GetValue("MinLength", RegistryValueKind.DWord, 8); _log.AddText("Policy                 MinLength: " + MinLength.ToString(), true, "Load"); }
                catch { MinLength = 8; _log.AddText("Policy                 MinLength: Not Set. Using default value " + MinLength.ToString(), true, "Load"); }

                try { MaxLength = (int)reg.GetValue("MaxLength", RegistryValueKind.DWord, 127); _log.AddText("Policy                 MaxLength: " + MaxLength.ToString(), true, "Load"); }
                catch { MaxLength = 127; _log.AddText("Policy                 MaxLength: Not Set. Using default value " + MaxLength.ToString(), true, "Load"); }

                // This and the following counts fall back to 0. The same number is used both as
                // the GetValue default and in the catch, so the two paths agree.
                try { MinLowerCaseChars = (int)reg.GetValue("MinLowerCaseChars", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MinLowerCaseChars: " + MinLowerCaseChars.ToString(), true, "Load"); }
                catch { MinLowerCaseChars = 0; _log.AddText("Policy                 MinLowerCaseChars: Not Set. Using default value " + MinLowerCaseChars.ToString(), true, "Load"); }


                try { MinUpperCaseChars = (int)reg.GetValue("MinUpperCaseChars", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MinUpperCaseChars: " + MinUpperCaseChars.ToString(), true, "Load"); }
                catch { MinUpperCaseChars = 0; _log.AddText("Policy                 MinUpperCaseChars: Not Set. Using default value " + MinUpperCaseChars.ToString(), true, "Load"); }


                try { MinNumericChars = (int)reg.GetValue("MinNumericChars", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MinNumericChars: " + MinNumericChars.ToString(), true, "Load"); }
                catch { MinNumericChars = 0; _log.AddText("Policy                 MinNumericChars: Not Set. Using default value " + MinNumericChars.ToString(), true, "Load"); }


                try { MinSpecialChars = (int)reg.GetValue("MinSpecialChars", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MinSpecialChars: " + MinSpecialChars.ToString(), true, "Load"); }
                catch { MinSpecialChars = 0; _log.AddText("Policy                 MinSpecialChars: Not Set. Using default value " + MinSpecialChars.ToString(), true, "Load"); }


                try { MinUnicodeChars = (int)reg.GetValue("MinUnicodeChars", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MinUnicodeChars: " + MinUnicodeChars.ToString(), true, "Load"); }
                catch { MinUnicodeChars = 0; _log.AddText("Policy                 MinUnicodeChars: Not Set. Using default value " + MinUnicodeChars.ToString(), true, "Load"); }


                // The repetition and sequence limits also fall back to 0. What 0 means for each
                // limit is decided by the checking code, not here.
                try { MaxRepeatingChars = (int)reg.GetValue("MaxRepeatingChars", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MaxRepeatingChars: " + MaxRepeatingChars.ToString(), true, "Load"); }
                catch { MaxRepeatingChars = 0; _log.AddText("Policy                 MaxRepeatingChars: Not Set. Using default value " + MaxRepeatingChars.ToString(), true, "Load"); }


                try { MaxConsecutiveRepeatingChars = (int)reg.GetValue("MaxConsecutiveRepeatingChars", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MaxConsecutiveRepeatingChars: " + MaxConsecutiveRepeatingChars.ToString(), true, "Load"); }
                catch { MaxConsecutiveRepeatingChars = 0; _log.AddText("Policy                 MaxConsecutiveRepeatingChars: Not Set. Using default value " + MaxConsecutiveRepeatingChars.ToString(), true, "Load"); }


                try { MaxSequentialChars = (int)reg.GetValue("MaxSequentialChars", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MaxSequentialChars: " + MaxSequentialChars.ToString(), true, "Load"); }
                catch { MaxSequentialChars = 0; _log.AddText("Policy                 MaxSequentialChars: Not Set. Using default value " + MaxSequentialChars.ToString(), true, "Load"); }


                // By default the username is not allowed. MaxAllowedUsernameCharacters below is
                // read regardless of this flag, so the two arrive together and it is up to the
                // checking code how they combine.
                try { AllowUsername = Convert.ToBoolean((int)reg.GetValue("AllowUsername", RegistryValueKind.DWord, false)); _log.AddText("Policy                 AllowUsername: " + AllowUsername.ToString(), true, "Load"); }
                catch { AllowUsername = false; _log.AddText("Policy                 AllowUsername: Not Set. Using default value " + AllowUsername.ToString(), true, "Load"); }


                try { MaxAllowedUsernameCharacters = (int)reg.GetValue("MaxAllowedUsernameCharacters", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MaxAllowedUsernameCharacters: " + MaxAllowedUsernameCharacters.ToString(), true, "Load"); }
                catch { MaxAllowedUsernameCharacters = 0; _log.AddText("Policy                 MaxAllowedUsernameCharacters: Not Set. Using default value " + MaxAllowedUsernameCharacters.ToString(), true, "Load"); }

                try { MaxSequentialKeyBoardChars = (int)reg.GetValue("MaxSequentialKeyBoardChars", RegistryValueKind.DWord, 0); _log.AddText("Policy                 MaxSequentialKeyBoardChars: " + MaxSequentialKeyBoardChars.ToString(), true, "Load"); }
                catch { MaxSequentialKeyBoardChars = 0; _log.AddText("Policy                 MaxSequentialKeyBoardChars: Not Set. Using default value " + MaxSequentialKeyBoardChars.ToString(), true, "Load"); }

                try { DisallowMonthandDay = Convert.ToBoolean((int)reg.GetValue("DisallowMonthandDay", RegistryValueKind.DWord, false)); _log.AddText("Policy                 DisallowMonthandDay: " + DisallowMonthandDay.ToString(), true, "Load"); }
                catch { DisallowMonthandDay = false; _log.AddText("Policy                 DisallowMonthandDay: Not Set. Using default value " + DisallowMonthandDay.ToString(), true, "Load"); }

                try { DisallowSpaces = Convert.ToBoolean((int)reg.GetValue("DisallowSpaces", RegistryValueKind.DWord, false)); _log.AddText("Policy                 DisallowSpaces: " + DisallowSpaces.ToString(), true, "Load"); }
                catch { DisallowSpaces = false; _log.AddText("Policy                 DisallowSpaces: Not Set. Using default value " + DisallowSpaces.ToString(), true, "Load"); }

                try { DisableHeuristics = Convert.ToBoolean((int)reg.GetValue("DisableHeuristics", RegistryValueKind.DWord, false)); _log.AddText("Policy                 DisableHeuristics: " + DisableHeuristics.ToString(), true, "Load"); }
                catch { DisableHeuristics = false; _log.AddText("Policy                 DisableHeuristics: Not Set. Using default value " + DisableHeuristics.ToString(), true, "Load"); }

                // The exception-policy settings apply to sensitive accounts. The two numeric ones
                // log "off (0)" rather than the bare number when unset, so 0 is reported as the
                // disabled state.
                try { ExceptionPolicyEnableWindowsPasswordComplexity = Convert.ToBoolean((int)reg.GetValue("ExceptionPolicyEnableWindowsPasswordComplexity", RegistryValueKind.DWord, false)); _log.AddText("Policy                 ExceptionPolicyEnableWindowsPasswordComplexity: " + ExceptionPolicyEnableWindowsPasswordComplexity.ToString(), true, "Load"); }
                catch { ExceptionPolicyEnableWindowsPasswordComplexity = false; _log.AddText("Policy                 ExceptionPolicyEnableWindowsPasswordComplexity: Not Set. Using default value " + ExceptionPolicyEnableWindowsPasswordComplexity.ToString(), true, "Load"); }

                try { ExceptionPolicyMinLength = (int)reg.GetValue("ExceptionPolicyMinLength", RegistryValueKind.DWord, 0); _log.AddText("Policy                 ExceptionPolicyMinLength: " + ExceptionPolicyMinLength.ToString(), true, "Load"); }
                catch { ExceptionPolicyMinLength = 0; _log.AddText("Policy                 ExceptionPolicyMinLength: Not Set. Using default value off (0)", true, "Load"); }

                try { ExceptionMaximumPasswordAge = (int)reg.GetValue("ExceptionMaximumPasswordAge", RegistryValueKind.DWord, 0); _log.AddText("Policy                 ExceptionMaximumPasswordAge: " + ExceptionMaximumPasswordAge.ToString(), true, "Load"); }
                catch { ExceptionMaximumPasswordAge = 0; _log.AddText("Policy                 ExceptionMaximumPasswordAge: Not Set. Using default value off (0)", true, "Load"); }

                // This is read like every other flag and defaults to false. The other settings are
                // still loaded and logged when it is off, so the log shows the full configuration
                // either way.
                try { EnablePasswordPolicy = Convert.ToBoolean((int)reg.GetValue("EnablePasswordPolicy", RegistryValueKind.DWord, false)); _log.AddText("Policy                 EnablePasswordPolicy: " + EnablePasswordPolicy.ToString(), true, "Load"); }
                catch { EnablePasswordPolicy = false; _log.AddText("Policy                 EnablePasswordPolicy: Not Set. Using default value " + EnablePasswordPolicy.ToString(), true, "Load"); }

                // The value is logged with the unit "seconds". For example, 60 gives a newly
                // created account one minute in which policy checks are skipped, and 0 means no
                // override.
                try { OverridePasswordCheckforNewAccounts = (int)reg.GetValue("OverridePasswordCheckforNewAccounts", RegistryValueKind.DWord, 0); _log.AddText("Policy                 OverridePasswordCheckforNewAccounts: " + OverridePasswordCheckforNewAccounts.ToString() + " seconds", true, "Load"); }
                catch { OverridePasswordCheckforNewAccounts = 0; _log.AddText("Policy                 OverridePasswordCheckforNewAccounts: Not Set. Using default value " + OverridePasswordCheckforNewAccounts.ToString() + " seconds", true, "Load"); }

                // This reassigns reg to the Windows system policy key, so it must remain after
                // every read from the Fenrirex key. Unlike the others, this value is requested as
                // a String with an int default, and the result is then cast to int. Any failure in
                // that sequence, including the key being absent, lands in the catch and yields 90
                // minutes.
                try { reg = new Registry("HKEY_LOCAL_MACHINE\\Software\\Policies\\Microsoft\\Windows\\System"); GroupPolicyRefreshTime = (int)reg.GetValue("GroupPolicyRefreshTime", RegistryValueKind.String, 90); _log.AddText("OS Policy              GroupPolicyRefreshTime: " + GroupPolicyRefreshTime.ToString() + " minutes", true, "Load"); }
                catch { GroupPolicyRefreshTime = 90; _log.AddText("OS Policy              GroupPolicyRefreshTime: Not set. Using default value " + GroupPolicyRefreshTime.ToString() + " minutes", true, "Load"); }


                // This is created only when the policy key exists. It receives the same log, so
                // its entries appear under this load's header.
                DynamicPasswordExpiry = new DynamicPasswordExpiry(_log);
                // This runs after all the fields above are set. If it throws, the exception leaves
                // Load before Loaded is set, so the instance still reports itself as not loaded.
                DynamicPasswordExpiry.Load();

                // This is set last, so true means every read above completed, including the
                // dynamic expiry load.
                Loaded = true;
            }
            // These lines run whether or not the key existed, so the log always closes the
            // section. "Load Complete." therefore does not by itself mean that any values were
            // read.
            _log.AddText("Load Complete.", true, "Load");
            _log.AddLineBlank();
        }
    }
}
