/*
 * Carries the outcome of a password check as a flat set of flags, one per policy rule or account
 * condition, with no logic of its own; other code fills the properties in and reads them back.
 */
namespace Fenrirex.PasswordSecurity
{
    public class CheckResults
    {
        /// <summary>
        /// IsPasswordValid and IsInPSMGroup are plain bools, so a new instance reports false for
        /// both until something sets them.
        /// </summary>
        public bool IsPasswordValid { get; set; }
        public bool IsInPSMGroup { get; set; }
        /// <summary>
        /// Every flag from here to the end is a nullable bool, so besides true and false it can
        /// hold null; a new instance has all of them null, and a reader has to handle that third
        /// state.
        /// </summary>
        public bool? ValidLicence { get; set; }
        public bool? PolicyEnabled { get; set; }
        public bool? PasswordProvided { get; set; }
        public bool? AccountNameProvided { get; set; }
        public bool? DisallowSpaces { get; set; }
        public bool? DisallowMonthAndDay { get; set; }
        public bool? MaxSequentialKeyboardChars { get; set; }
        public bool? MaxAllowedUsernameCharacters { get; set; }
        public bool? AllowUsername { get; set; }
        public bool? MaxSequentialChars { get; set; }
        public bool? MaxRepeatingChars { get; set; }
        public bool? MaxConsecutiveRepeatingChars { get; set; }
        public bool? MinUnicodeChars { get; set; }
        public bool? MinSpecialChars { get; set; }
        public bool? MinNumericChars { get; set; }
        public bool? MinUpperCaseChars { get; set; }
        public bool? MinLowerCaseChars { get; set; }
        public bool? MaxLength { get; set; }
        public bool? MinLength { get; set; }
        public bool? DisallowNumericOnlyChanges { get; set; }
        public bool? DisallowFirstOrLastNumeric { get; set; }
        public bool? EnablePassphrases { get; set; }
        public bool? CustomBlacklist { get; set; }
        public bool? OnlineBreachDatabase { get; set; }
        public bool? OfflineBreachDatabase { get; set; }
        public bool? SharedPasswordProtection { get; set; }
        public bool? NewAccount { get; set; }
        public bool? RandomPassword { get; set; }
        public bool? InPasswordPolicyFilterGroup { get; set; }
        public bool? ExceptionPolicyEnableWindowsPasswordComplexity { get; set; }
        public bool? ExceptionPolicyMinLength { get; set; }
        public bool? OverridePasswordCheckforNewAccounts { get; set; }
    }
}
