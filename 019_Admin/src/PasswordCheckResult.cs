/*
 * Carries the outcome of each password rule as a nullable flag. It is filled either from a
 * comma-separated key:value string or from a CheckResults object. Both constructors follow the
 * same rules: a flag is set only when its source reports it, so null means the rule was not
 * reported. The online breach flag depends on the offline breach setting. Several values land in
 * fields whose names start with Disable although their keys do not; the value is copied as is, not
 * inverted.
 */
using Fenrirex.PasswordSecurity;
using System;
using System.Collections.Generic;

public class PasswordCheckResult
{
    public Boolean? AllowUsername;
    // Shared Password Protection
    public Boolean? DisableSharedPasswordProtection;
    // Downloaded Offline Breach Database is ticked
    public Boolean? DisableOnlineBreachDatabase;
    // Check against a list of known bad passwords disallowed
    public Boolean? DisableCustomBlacklist;
    public Boolean? DisallowMonthAndDay;
    public Boolean? DisallowSpaces;
    public Boolean? MaxAllowedUsernameCharacters; // AllowUsername comparison check
    public Boolean? MaxRepeatingChars;
    public Boolean? MaxConsecutiveRepeatingChars;
    public Boolean? MaxLength;
    public Boolean? MaxSequentialChars;
    public Boolean? MaxSequentialKeyBoardChars;
    public Boolean? MinLength;
    public Boolean? MinLowerCaseChars;
    public Boolean? MinNumericChars;
    public Boolean? MinSpecialChars;
    public Boolean? MinUnicodeChars;
    public Boolean? MinUpperCaseChars;
    public Boolean? DisallowNumericOnlyChanges;
    public Boolean? DisallowFirstOrLastNumeric;

    // Exception Policy
    public Boolean? ExceptionPolicyMinLength;
    public Boolean? ExceptionPolicyEnableWindowsPasswordComplexity;

    public PasswordCheckResult()
    {

    }

    /// <summary>
    /// The values string must hold at least one key:value pair, and a null string throws on Split.
    /// </summary>
    public PasswordCheckResult(String values)
    {
        // Pairs are split on commas and then on colons, so "MinLength:True,DisallowSpaces:False"
        // gives two entries; only the text between the first and second colon becomes the value.
        string[] parameters = values.Split(',');
        Dictionary<string, string> settings = new Dictionary<string, string>();
        foreach (string s in parameters)
        {
            string[] kv = s.Split(':');
            // Dictionary.Add throws on a repeated key. An item with no colon, including the one an
            // empty input string produces, throws when kv[1] is read. Keys are matched
            // case-sensitively.
            settings.Add(kv[0], kv[1]);
        }

        // Convert.ToBoolean accepts only "True" or "False", in any case, and throws
        // FormatException on other text such as "1" or "yes".
        if (settings.ContainsKey("AllowUsername")) { AllowUsername = Convert.ToBoolean(settings["AllowUsername"]); }

        // Shared Password Protection
        if (settings.ContainsKey("SharedPasswordProtection")) { DisableSharedPasswordProtection = Convert.ToBoolean(settings["SharedPasswordProtection"]); }

        // Downloaded Offline Breach Database is ticked
        if (settings.ContainsKey("OfflinePasswordBlacklist"))
        {
            // When the offline breach setting is present and true, the online value is copied if
            // present. When it is present and false, the flag is forced to false whatever the
            // online value says. For example,
            // "OfflinePasswordBlacklist:False,OnlineBreachDatabase:True" leaves
            // DisableOnlineBreachDatabase false.
            if (Convert.ToBoolean(settings["OfflinePasswordBlacklist"]))
            {
                if (settings.ContainsKey("OnlineBreachDatabase")) { DisableOnlineBreachDatabase = Convert.ToBoolean(settings["OnlineBreachDatabase"]); }
            }
            else
            { DisableOnlineBreachDatabase = false; }
        }
        else if (settings.ContainsKey("OnlineBreachDatabase"))
        {
            // With no offline setting, the online value is taken on its own.
            DisableOnlineBreachDatabase = Convert.ToBoolean(settings["OnlineBreachDatabase"]);
        }

        // Check against a list of known bad passwords disallowed
        if (settings.ContainsKey("CustomBlacklist")) { DisableCustomBlacklist = Convert.ToBoolean(settings["CustomBlacklist"]); }

        if (settings.ContainsKey("DisallowMonthAndDay")) { DisallowMonthAndDay = Convert.ToBoolean(settings["DisallowMonthAndDay"]); }
        if (settings.ContainsKey("DisallowSpaces")) { DisallowSpaces = Convert.ToBoolean(settings["DisallowSpaces"]); }
        if (settings.ContainsKey("MaxAllowedUsernameCharacters")) { MaxAllowedUsernameCharacters = Convert.ToBoolean(settings["MaxAllowedUsernameCharacters"]); }
        if (settings.ContainsKey("MaxRepeatingChars")) { MaxRepeatingChars = Convert.ToBoolean(settings["MaxRepeatingChars"]); }
        if (settings.ContainsKey("MaxConsecutiveRepeatingChars")) { MaxConsecutiveRepeatingChars = Convert.ToBoolean(settings["MaxConsecutiveRepeatingChars"]); }
        if (settings.ContainsKey("MaxLength")) { MaxLength = Convert.ToBoolean(settings["MaxLength"]); }
        if (settings.ContainsKey("MaxSequentialChars")) { MaxSequentialChars = Convert.ToBoolean(settings["MaxSequentialChars"]); }
        // The key is read with a lowercase b, although the field spells it KeyBoard.
        if (settings.ContainsKey("MaxSequentialKeyboardChars")) { MaxSequentialKeyBoardChars = Convert.ToBoolean(settings["MaxSequentialKeyboardChars"]); }
        if (settings.ContainsKey("MinLength")) { MinLength = Convert.ToBoolean(settings["MinLength"]); }
        if (settings.ContainsKey("MinLowerCaseChars")) { MinLowerCaseChars = Convert.ToBoolean(settings["MinLowerCaseChars"]); }
        if (settings.ContainsKey("MinNumericChars")) { MinNumericChars = Convert.ToBoolean(settings["MinNumericChars"]); }
        if (settings.ContainsKey("MinSpecialChars")) { MinSpecialChars = Convert.ToBoolean(settings["MinSpecialChars"]); }
        if (settings.ContainsKey("MinUnicodeChars")) { MinUnicodeChars = Convert.ToBoolean(settings["MinUnicodeChars"]); }
        if (settings.ContainsKey("MinUpperCaseChars")) { MinUpperCaseChars = Convert.ToBoolean(settings["MinUpperCaseChars"]); }
        if (settings.ContainsKey("DisallowNumericOnlyChanges")) { DisallowNumericOnlyChanges = Convert.ToBoolean(settings["DisallowNumericOnlyChanges"]); }
        if (settings.ContainsKey("DisallowFirstOrLastNumeric")) { DisallowFirstOrLastNumeric = Convert.ToBoolean(settings["DisallowFirstOrLastNumeric"]); }

        // Exception policy flags follow the same present-or-null rule as the other flags.
        if (settings.ContainsKey("ExceptionPolicyMinLength")) { ExceptionPolicyMinLength = Convert.ToBoolean(settings["ExceptionPolicyMinLength"]); }
        if (settings.ContainsKey("ExceptionPolicyEnableWindowsPasswordComplexity")) { ExceptionPolicyEnableWindowsPasswordComplexity = Convert.ToBoolean(settings["ExceptionPolicyEnableWindowsPasswordComplexity"]); }
    }
    /// <summary>
    /// Mirrors the string constructor field for field: it reads each nullable property of
    /// CheckResults and assigns only those that have a value.
    /// </summary>
    public PasswordCheckResult(CheckResults result)
    {
        if (result.AllowUsername.HasValue) { AllowUsername = result.AllowUsername.Value; }

        // Shared Password Protection
        if (result.SharedPasswordProtection.HasValue) { DisableSharedPasswordProtection = result.SharedPasswordProtection.Value; }

        // Downloaded Offline Breach Database is ticked
        if (result.OfflineBreachDatabase.HasValue)
        {
            // Uses the same offline-before-online order as the string form. An offline value of
            // false sets the online flag to false, true lets the online value through, and no
            // offline value leaves the online value to decide alone.
            if (result.OfflineBreachDatabase.Value)
            {
                if (result.OnlineBreachDatabase.HasValue) { DisableOnlineBreachDatabase = result.OnlineBreachDatabase.Value; }
            }
            else
            { DisableOnlineBreachDatabase = false; }
        }
        else if (result.OnlineBreachDatabase.HasValue)
        {
            DisableOnlineBreachDatabase = result.OnlineBreachDatabase.Value;
        }

        // Check against a list of known bad passwords disallowed
        if (result.CustomBlacklist.HasValue) { DisableCustomBlacklist = result.CustomBlacklist.Value; }

        if (result.DisallowMonthAndDay.HasValue) { DisallowMonthAndDay = result.DisallowMonthAndDay.Value; }
        if (result.DisallowSpaces.HasValue) { DisallowSpaces = result.DisallowSpaces.Value; }
        if (result.MaxAllowedUsernameCharacters.HasValue) { MaxAllowedUsernameCharacters = result.MaxAllowedUsernameCharacters.Value; }
        if (result.MaxRepeatingChars.HasValue) { MaxRepeatingChars = result.MaxRepeatingChars.Value; }
        if (result.MaxConsecutiveRepeatingChars.HasValue) { MaxConsecutiveRepeatingChars = result.MaxConsecutiveRepeatingChars.Value; }
        if (result.MaxLength.HasValue) { MaxLength = result.MaxLength.Value; }
        if (result.MaxSequentialChars.HasValue) { MaxSequentialChars = result.MaxSequentialChars.Value; }
        // CheckResults spells this property with a lowercase b; the result is stored in the
        // KeyBoard field.
        if (result.MaxSequentialKeyboardChars.HasValue) { MaxSequentialKeyBoardChars = result.MaxSequentialKeyboardChars.Value; }
        if (result.MinLength.HasValue) { MinLength = result.MinLength.Value; }
        if (result.MinLowerCaseChars.HasValue) { MinLowerCaseChars = result.MinLowerCaseChars.Value; }
        if (result.MinNumericChars.HasValue) { MinNumericChars = result.MinNumericChars.Value; }
        if (result.MinSpecialChars.HasValue) { MinSpecialChars = result.MinSpecialChars.Value; }
        if (result.MinUnicodeChars.HasValue) { MinUnicodeChars = result.MinUnicodeChars.Value; }
        if (result.MinUpperCaseChars.HasValue) { MinUpperCaseChars = result.MinUpperCaseChars.Value; }
        if (result.DisallowNumericOnlyChanges.HasValue) { DisallowNumericOnlyChanges = result.DisallowNumericOnlyChanges.Value; }
        if (result.DisallowFirstOrLastNumeric.HasValue) { DisallowFirstOrLastNumeric = result.DisallowFirstOrLastNumeric.Value; }

        if (result.ExceptionPolicyMinLength.HasValue) { ExceptionPolicyMinLength = result.ExceptionPolicyMinLength.Value; }
        if (result.ExceptionPolicyEnableWindowsPasswordComplexity.HasValue) { ExceptionPolicyEnableWindowsPasswordComplexity = result.ExceptionPolicyEnableWindowsPasswordComplexity.Value; }
    }
}
