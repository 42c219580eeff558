/*
 * Holds a password policy as plain values for the admin portal. It is built either from a
 * comma-separated key:value string or from a PasswordSecurityPolicy object, which also brings its
 * dynamic expiry settings along as a PasswordExpirySettings. Unlike PasswordCheckResult, every
 * value here is non-nullable, and the string form requires each listed key.
 */
using Fenrirex.PasswordSecurity;
using System;
using System.Collections.Generic;

public class PasswordPolicySettings
{
    public Boolean EnablePasswordPolicy;
    public int OverridePasswordCheckforNewAccounts;
    public Boolean DisableFailSafe;
    public Boolean DisableSharedPasswordProtection;
    public Boolean DisableOnlineBreachDatabase;
    public Boolean DisableCustomBlacklist;
    public int MinLength;
    public int MaxLength;
    public int MinLowerCaseChars;
    public int MinUpperCaseChars;
    public int MinNumericChars;
    public int MinSpecialChars;
    public int MinUnicodeChars;
    public int MaxRepeatingChars;
    public int MaxConsecutiveRepeatingChars;
    public int MaxSequentialChars;
    public Boolean AllowUsername;
    public int MaxAllowedUsernameCharacters;
    public int MaxSequentialKeyBoardChars;
    public Boolean DisallowMonthAndDay;
    public Boolean DisallowSpaces;
    public Boolean DisableHeuristics;
    public PasswordExpirySettings PasswordExpirySettings;

    public PasswordPolicySettings()
    {

    }

    /// <summary>
    /// Each of the twenty keys read below must be present, or the dictionary indexer throws
    /// KeyNotFoundException; extra keys are ignored. PasswordExpirySettings is built only by the
    /// policy-object constructor and stays null here.
    /// </summary>
    public PasswordPolicySettings(String values)
    {
        string[] parameters = values.Split(',');
        Dictionary<string, string> settings = new Dictionary<string, string>();
        foreach (string s in parameters)
        {
            // Splitting on ':' keeps only the text between the first and second colon as the
            // value. An item with no colon throws when kv[1] is read, and a repeated key throws in
            // Add.
            string[] kv = s.Split(':');
            settings.Add(kv[0], kv[1]);
        }

        EnablePasswordPolicy = Convert.ToBoolean(settings["EnablePasswordPolicy"]);
        // Convert.ToInt32 parses text such as "0" or "3" and throws FormatException on non-numeric
        // text; the Boolean keys need "True" or "False", in any case.
        OverridePasswordCheckforNewAccounts = Convert.ToInt32(settings["OverridePasswordCheckforNewAccounts"]);
        AllowUsername = Convert.ToBoolean(settings["AllowUsername"]);
        DisableSharedPasswordProtection = Convert.ToBoolean(settings["DisableSharedPasswordProtection"]);
        DisableOnlineBreachDatabase = Convert.ToBoolean(settings["DisableOnlineBreachDatabase"]);
        DisableCustomBlacklist = Convert.ToBoolean(settings["DisableCustomBlacklist"]);
        DisallowMonthAndDay = Convert.ToBoolean(settings["DisallowMonthAndDay"]);
        DisallowSpaces = Convert.ToBoolean(settings["DisallowSpaces"]);
        MaxAllowedUsernameCharacters = Convert.ToInt32(settings["MaxAllowedUsernameCharacters"]);
        MaxLength = Convert.ToInt32(settings["MaxLength"]);
        MaxRepeatingChars = Convert.ToInt32(settings["MaxRepeatingChars"]);
        MaxConsecutiveRepeatingChars = Convert.ToInt32(settings["MaxConsecutiveRepeatingChars"]);
        MaxSequentialChars = Convert.ToInt32(settings["MaxSequentialChars"]);
        // This key is spelled with a capital B.
        MaxSequentialKeyBoardChars = Convert.ToInt32(settings["MaxSequentialKeyBoardChars"]);
        MinLength = Convert.ToInt32(settings["MinLength"]);
        MinLowerCaseChars = Convert.ToInt32(settings["MinLowerCaseChars"]);
        MinNumericChars = Convert.ToInt32(settings["MinNumericChars"]);
        MinSpecialChars = Convert.ToInt32(settings["MinSpecialChars"]);
        MinUnicodeChars = Convert.ToInt32(settings["MinUnicodeChars"]);
        MinUpperCaseChars = Convert.ToInt32(settings["MinUpperCaseChars"]);
    }
    public PasswordPolicySettings(PasswordSecurityPolicy passwordPolicySettings)
    {
        EnablePasswordPolicy = passwordPolicySettings.EnablePasswordPolicy;
        OverridePasswordCheckforNewAccounts = passwordPolicySettings.OverridePasswordCheckforNewAccounts;
        AllowUsername = passwordPolicySettings.AllowUsername;
        DisableSharedPasswordProtection = passwordPolicySettings.DisableSharedPasswordProtection;
        DisableOnlineBreachDatabase = passwordPolicySettings.DisableOnlineBreachDatabase;
        DisableCustomBlacklist = passwordPolicySettings.DisableCustomBlacklist;
        // The policy object spells this property DisallowMonthandDay, with a lowercase "and".
        DisallowMonthAndDay = passwordPolicySettings.DisallowMonthandDay;
        DisallowSpaces = passwordPolicySettings.DisallowSpaces;
        MaxAllowedUsernameCharacters = passwordPolicySettings.MaxAllowedUsernameCharacters;
        MaxLength = passwordPolicySettings.MaxLength;
        MaxRepeatingChars = passwordPolicySettings.MaxRepeatingChars;
        MaxConsecutiveRepeatingChars = passwordPolicySettings.MaxConsecutiveRepeatingChars;
        MaxSequentialChars = passwordPolicySettings.MaxSequentialChars;
        MaxSequentialKeyBoardChars = passwordPolicySettings.MaxSequentialKeyBoardChars;
        MinLength = passwordPolicySettings.MinLength;
        MinLowerCaseChars = passwordPolicySettings.MinLowerCaseChars;
        MinNumericChars = passwordPolicySettings.MinNumericChars;
        MinSpecialChars = passwordPolicySettings.MinSpecialChars;
        MinUnicodeChars = passwordPolicySettings.MinUnicodeChars;
        MinUpperCaseChars = passwordPolicySettings.MinUpperCaseChars;
        // The PasswordExpirySettings constructor reads the zone arrays of DynamicPasswordExpiry at
        // once, so a null DynamicPasswordExpiry or a null zone array makes this line throw.
        this.PasswordExpirySettings = new PasswordExpirySettings(passwordPolicySettings.DynamicPasswordExpiry);
    }
}
