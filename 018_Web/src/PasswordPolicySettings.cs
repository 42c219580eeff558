/*
 * Carries a full password policy as plain values: the on/off switch, integer limits on length and
 * character counts, and boolean rule switches. It is built either from a comma-separated
 * "Key:Value" string, which must supply every key, or from a PasswordSecurityPolicy object, which
 * also brings the dynamic expiry settings. Neither constructor sets DisableFailSafe or
 * DisableHeuristics, so both stay false unless assigned.
 */
using System;
using System.Collections.Generic;
using Fenrirex.PasswordSecurity;

public class PasswordPolicySettings
{
    public PasswordPolicySettings()
    {
    }

    /// <summary>
    /// Items are split on ',' and then ':', using the first two parts, as in PasswordCheckResult.
    /// An item without ':' throws IndexOutOfRangeException, and a repeated key throws
    /// ArgumentException. Unlike PasswordCheckResult, every key below is read unconditionally, so a
    /// single absent key throws KeyNotFoundException.
    /// </summary>
    public PasswordPolicySettings(string values)
	{
		string[] valuesArray = values.Split(',');
		Dictionary<string, string> resultValues = new Dictionary<string, string>();

		foreach (var item in valuesArray)
		{
			string[] keyValueArray = item.Split(':');
			resultValues.Add(keyValueArray[0], keyValueArray[1]);
		}

		// Booleans need true or false text, and counts need integer text: "12" gives 12, while
		// "12.5" or an empty value makes Convert.ToInt32 throw FormatException, and a value
		// outside the Int32 range throws OverflowException.
		this.EnablePasswordPolicy = Convert.ToBoolean(resultValues["EnablePasswordPolicy"]);
		this.OverridePasswordCheckforNewAccounts = Convert.ToInt32(resultValues["OverridePasswordCheckforNewAccounts"]);
		this.AllowUsername = Convert.ToBoolean(resultValues["AllowUsername"]);
		// This key matches the field name, while PasswordCheckResult reads
		// "SharedPasswordProtection" and "CustomBlacklist", so the two string formats use
		// different key names.
		this.DisableSharedPasswordProtection = Convert.ToBoolean(resultValues["DisableSharedPasswordProtection"]);
        this.DisableOnlineBreachDatabase = Convert.ToBoolean(resultValues["DisableOnlineBreachDatabase"]);
        this.DisableCustomBlacklist = Convert.ToBoolean(resultValues["DisableCustomBlacklist"]);
		this.DisallowMonthAndDay = Convert.ToBoolean(resultValues["DisallowMonthAndDay"]);
		this.DisallowSpaces = Convert.ToBoolean(resultValues["DisallowSpaces"]);
		this.MaxAllowedUsernameCharacters = Convert.ToInt32(resultValues["MaxAllowedUsernameCharacters"]);
		this.MaxLength = Convert.ToInt32(resultValues["MaxLength"]);
		this.MaxRepeatingChars = Convert.ToInt32(resultValues["MaxRepeatingChars"]);
		this.MaxConsecutiveRepeatingChars = Convert.ToInt32(resultValues["MaxConsecutiveRepeatingChars"]);
		this.MaxSequentialChars = Convert.ToInt32(resultValues["MaxSequentialChars"]);
		this.MaxSequentialKeyBoardChars = Convert.ToInt32(resultValues["MaxSequentialKeyBoardChars"]);
		this.MinLength = Convert.ToInt32(resultValues["MinLength"]);
		this.MinLowerCaseChars = Convert.ToInt32(resultValues["MinLowerCaseChars"]);
		this.MinNumericChars = Convert.ToInt32(resultValues["MinNumericChars"]);
		this.MinSpecialChars = Convert.ToInt32(resultValues["MinSpecialChars"]);
        this.MinUnicodeChars = Convert.ToInt32(resultValues["MinUnicodeChars"]);
        this.MinUpperCaseChars = Convert.ToInt32(resultValues["MinUpperCaseChars"]);
		this.DisallowNumericOnlyChanges = Convert.ToBoolean(resultValues["DisallowNumericOnlyChanges"]);
		this.DisallowFirstOrLastNumeric = Convert.ToBoolean(resultValues["DisallowFirstOrLastNumeric"]);
		this.ExceptionPolicyMinLength = Convert.ToInt32(resultValues["ExceptionPolicyMinLength"]);
		// The string form carries no expiry data, so PasswordExpirySettings is still null when
		// this constructor finishes.
		this.ExceptionPolicyEnableWindowsPasswordComplexity = Convert.ToBoolean(resultValues["ExceptionPolicyEnableWindowsPasswordComplexity"]);
	}

	/// <summary>
	/// Copies the policy field by field; a null argument throws at the first read.
	/// </summary>
	public PasswordPolicySettings(PasswordSecurityPolicy passwordPolicySettings)
	{
		this.EnablePasswordPolicy = passwordPolicySettings.EnablePasswordPolicy;
		this.OverridePasswordCheckforNewAccounts = passwordPolicySettings.OverridePasswordCheckforNewAccounts;
		this.AllowUsername = passwordPolicySettings.AllowUsername;
		this.DisableSharedPasswordProtection = passwordPolicySettings.DisableSharedPasswordProtection;
        this.DisableOnlineBreachDatabase = passwordPolicySettings.DisableOnlineBreachDatabase;
        this.DisableCustomBlacklist = passwordPolicySettings.DisableCustomBlacklist;
		this.DisallowMonthAndDay = passwordPolicySettings.DisallowMonthandDay;
		this.DisallowSpaces = passwordPolicySettings.DisallowSpaces;
		this.MaxAllowedUsernameCharacters = passwordPolicySettings.MaxAllowedUsernameCharacters;
		this.MaxLength = passwordPolicySettings.MaxLength;
		this.MaxRepeatingChars = passwordPolicySettings.MaxRepeatingChars;
		this.MaxConsecutiveRepeatingChars = passwordPolicySettings.MaxConsecutiveRepeatingChars;
		this.MaxSequentialChars = passwordPolicySettings.MaxSequentialChars;
		this.MaxSequentialKeyBoardChars = passwordPolicySettings.MaxSequentialKeyBoardChars;
		this.MinLength = passwordPolicySettings.MinLength;
		this.MinLowerCaseChars = passwordPolicySettings.MinLowerCaseChars;
		this.MinNumericChars = passwordPolicySettings.MinNumericChars;
		this.MinSpecialChars = passwordPolicySettings.MinSpecialChars;
        this.MinUnicodeChars = passwordPolicySettings.MinUnicodeChars;
        this.MinUpperCaseChars = passwordPolicySettings.MinUpperCaseChars;
		this.ExceptionPolicyMinLength = passwordPolicySettings.ExceptionPolicyMinLength;
		this.ExceptionPolicyEnableWindowsPasswordComplexity = passwordPolicySettings.ExceptionPolicyEnableWindowsPasswordComplexity;
		this.DisallowNumericOnlyChanges = passwordPolicySettings.DisallowNumericOnlyChanges;
		this.DisallowFirstOrLastNumeric = passwordPolicySettings.DisallowFirstOrLastNumeric;
		// PasswordExpirySettings accepts a null DynamicPasswordExpiry and then leaves its arrays
		// null and its flags false, so no null check is needed here.
		this.PasswordExpirySettings = new PasswordExpirySettings(passwordPolicySettings.DynamicPasswordExpiry);
	}

    public bool EnablePasswordPolicy;
	public int OverridePasswordCheckforNewAccounts;
	public bool DisableFailSafe;
	public bool DisableSharedPasswordProtection;
	public bool DisableOnlineBreachDatabase;
	public bool DisableCustomBlacklist;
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
	public bool AllowUsername;
	public int MaxAllowedUsernameCharacters;
	public int MaxSequentialKeyBoardChars;
	public bool DisallowMonthAndDay;
	public bool DisallowSpaces;
	public bool DisallowNumericOnlyChanges;
	public bool DisallowFirstOrLastNumeric;
	public int ExceptionPolicyMinLength;
	public bool ExceptionPolicyEnableWindowsPasswordComplexity;
	public bool DisableHeuristics;
	public PasswordExpirySettings PasswordExpirySettings;
}
