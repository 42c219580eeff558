/*
 * Holds the per-rule outcome of a password check as nullable flags, where null means no value was
 * given for that rule. One constructor parses a comma-separated "Key:Value" string; the other
 * copies from a CheckResults object. Both apply the same dependency between the offline and online
 * breach flags, so a rule added to one constructor needs the same handling in the other.
 */
using System;
using System.Collections.Generic;
using Fenrirex.PasswordSecurity;

public class PasswordCheckResult
{
	public PasswordCheckResult()
	{
	}

	/// <summary>
	/// Input looks like "AllowUsername:True,MinLength:False". Each item is split on ':' and only
	/// the first two parts are used, so "a:b:c" stores "b". An item without ':', including an empty
	/// input, throws IndexOutOfRangeException, and a repeated key makes Dictionary.Add throw
	/// ArgumentException. Keys are case-sensitive.
	/// </summary>
	public PasswordCheckResult(string values)
	{
		string[] valuesArray = values.Split(',');
		Dictionary<string, string> resultValues = new Dictionary<string, string>();

		foreach (var item in valuesArray)
		{
			string[] keyValueArray = item.Split(':');
			resultValues.Add(keyValueArray[0], keyValueArray[1]);
		}

		// Convert.ToBoolean accepts only true or false text, in any letter case, and throws
		// FormatException for anything else, such as "1".
		if (resultValues.ContainsKey("AllowUsername"))
			this.AllowUsername = Convert.ToBoolean(resultValues["AllowUsername"]);

		// The key is "SharedPasswordProtection", but the value goes to
		// DisableSharedPasswordProtection. CustomBlacklist and MaxSequentialKeyboardChars are
		// likewise mapped to differently named fields below, so senders must use these key
		// strings, not the field names.
		if (resultValues.ContainsKey("SharedPasswordProtection"))
			this.DisableSharedPasswordProtection = Convert.ToBoolean(resultValues["SharedPasswordProtection"]);

        // The online breach value depends on the offline one. If OfflinePasswordBlacklist is
        // present and false, DisableOnlineBreachDatabase is forced false; if it is true or absent,
        // OnlineBreachDatabase is copied when present. So
        // "OfflinePasswordBlacklist:False,OnlineBreachDatabase:True" gives false, while
        // "OnlineBreachDatabase:True" alone gives true.
        if (resultValues.ContainsKey("OfflinePasswordBlacklist"))
        {
            if (Convert.ToBoolean(resultValues["OfflinePasswordBlacklist"]))
            {
                if (resultValues.ContainsKey("OnlineBreachDatabase"))
                    this.DisableOnlineBreachDatabase = Convert.ToBoolean(resultValues["OnlineBreachDatabase"]);
            }
            else
            {
                this.DisableOnlineBreachDatabase = false;
            }
        }
        else if (resultValues.ContainsKey("OnlineBreachDatabase"))
            this.DisableOnlineBreachDatabase = Convert.ToBoolean(resultValues["OnlineBreachDatabase"]);

        if (resultValues.ContainsKey("DisallowMonthAndDay"))
			this.DisallowMonthAndDay = Convert.ToBoolean(resultValues["DisallowMonthAndDay"]);

		if (resultValues.ContainsKey("DisallowSpaces"))
			this.DisallowSpaces = Convert.ToBoolean(resultValues["DisallowSpaces"]);

		if (resultValues.ContainsKey("CustomBlacklist"))
			this.DisableCustomBlacklist = Convert.ToBoolean(resultValues["CustomBlacklist"]);

		// Every Max and Min entry is parsed as a boolean here, unlike the int fields of the same
		// names in PasswordPolicySettings.
		if (resultValues.ContainsKey("MaxAllowedUsernameCharacters"))
			this.MaxAllowedUsernameCharacters = Convert.ToBoolean(resultValues["MaxAllowedUsernameCharacters"]);

		if (resultValues.ContainsKey("MaxRepeatingChars"))
			this.MaxRepeatingChars = Convert.ToBoolean(resultValues["MaxRepeatingChars"]);

		if (resultValues.ContainsKey("MaxConsecutiveRepeatingChars"))
			this.MaxConsecutiveRepeatingChars = Convert.ToBoolean(resultValues["MaxConsecutiveRepeatingChars"]);

		if (resultValues.ContainsKey("MaxLength"))
			this.MaxLength = Convert.ToBoolean(resultValues["MaxLength"]);

		if (resultValues.ContainsKey("MaxSequentialChars"))
			this.MaxSequentialChars = Convert.ToBoolean(resultValues["MaxSequentialChars"]);

		if (resultValues.ContainsKey("MaxSequentialKeyboardChars"))
			this.MaxSequentialKeyBoardChars = Convert.ToBoolean(resultValues["MaxSequentialKeyboardChars"]);

		if (resultValues.ContainsKey("MinLength"))
			this.MinLength = Convert.ToBoolean(resultValues["MinLength"]);

		if (resultValues.ContainsKey("MinLowerCaseChars"))
			this.MinLowerCaseChars = Convert.ToBoolean(resultValues["MinLowerCaseChars"]);

		if (resultValues.ContainsKey("MinNumericChars"))
			this.MinNumericChars = Convert.ToBoolean(resultValues["MinNumericChars"]);

		if (resultValues.ContainsKey("MinSpecialChars"))
			this.MinSpecialChars = Convert.ToBoolean(resultValues["MinSpecialChars"]);

        if (resultValues.ContainsKey("MinUnicodeChars"))
            this.MinUnicodeChars = Convert.ToBoolean(resultValues["MinUnicodeChars"]);

        if (resultValues.ContainsKey("MinUpperCaseChars"))
			this.MinUpperCaseChars = Convert.ToBoolean(resultValues["MinUpperCaseChars"]);

        if (resultValues.ContainsKey("DisallowNumericOnlyChanges"))
            this.DisallowNumericOnlyChanges = Convert.ToBoolean(resultValues["DisallowNumericOnlyChanges"]);

        if (resultValues.ContainsKey("DisallowFirstOrLastNumeric"))
            this.DisallowFirstOrLastNumeric = Convert.ToBoolean(resultValues["DisallowFirstOrLastNumeric"]);

        if (resultValues.ContainsKey("ExceptionPolicyMinLength"))
            this.ExceptionPolicyMinLength = Convert.ToBoolean(resultValues["ExceptionPolicyMinLength"]);

        if (resultValues.ContainsKey("ExceptionPolicyEnableWindowsPasswordComplexity"))
            this.ExceptionPolicyEnableWindowsPasswordComplexity = Convert.ToBoolean(resultValues["ExceptionPolicyEnableWindowsPasswordComplexity"]);
    }


    /// <summary>
    /// Same mapping as the string constructor, but from a CheckResults object: each non-null
    /// property is copied, and null ones leave the field null. The offline flag here is read from
    /// OfflineBreachDatabase.
    /// </summary>
    public PasswordCheckResult(CheckResults result)
    {
        if(result.AllowUsername != null)
            this.AllowUsername = result.AllowUsername.Value;

        if (result.SharedPasswordProtection != null)
            this.DisableSharedPasswordProtection = result.SharedPasswordProtection.Value;

        // Same dependency as in the string constructor: OfflineBreachDatabase false forces false,
        // while true or null lets a non-null OnlineBreachDatabase through.
        if (result.OfflineBreachDatabase != null)
        {
            if (result.OfflineBreachDatabase.Value)
            {
                if (result.OnlineBreachDatabase != null)
                    this.DisableOnlineBreachDatabase = result.OnlineBreachDatabase.Value;
            }
            else
            {
                this.DisableOnlineBreachDatabase = false;
            }
        } 
        else if (result.OnlineBreachDatabase != null)
            this.DisableOnlineBreachDatabase = result.OnlineBreachDatabase.Value;

        // These assignments run in a different order from the string constructor; that has no
        // effect, since each field is assigned at most once.
        if (result.CustomBlacklist != null)
            this.DisableCustomBlacklist = result.CustomBlacklist.Value;

        if (result.DisallowMonthAndDay != null)
            this.DisallowMonthAndDay = result.DisallowMonthAndDay.Value;

        if (result.DisallowSpaces != null)
            this.DisallowSpaces = result.DisallowSpaces.Value;

        if (result.MaxAllowedUsernameCharacters != null)
            this.MaxAllowedUsernameCharacters = result.MaxAllowedUsernameCharacters.Value;

        if (result.MaxRepeatingChars != null)
            this.MaxRepeatingChars = result.MaxRepeatingChars.Value;

        if (result.MaxConsecutiveRepeatingChars != null)
            this.MaxConsecutiveRepeatingChars = result.MaxConsecutiveRepeatingChars.Value;

        if (result.MaxLength != null)
            this.MaxLength = result.MaxLength.Value;

        if (result.MaxSequentialChars != null)
            this.MaxSequentialChars = result.MaxSequentialChars.Value;

        if (result.MaxSequentialKeyboardChars != null)
            this.MaxSequentialKeyBoardChars = result.MaxSequentialKeyboardChars.Value;

        if (result.MinLength != null)
            this.MinLength = result.MinLength.Value;

        if (result.MinLowerCaseChars != null)
            this.MinLowerCaseChars = result.MinLowerCaseChars.Value;

        if (result.MinNumericChars != null)
            this.MinNumericChars = result.MinNumericChars.Value;

        if (result.MinSpecialChars != null)
            this.MinSpecialChars = result.MinSpecialChars.Value;

        if (result.MinUnicodeChars != null)
            this.MinUnicodeChars = result.MinUnicodeChars.Value;

        if (result.MinUpperCaseChars != null)
            this.MinUpperCaseChars = result.MinUpperCaseChars.Value;

        if (result.DisallowNumericOnlyChanges != null)
            this.DisallowNumericOnlyChanges = result.DisallowNumericOnlyChanges.Value;

        if (result.DisallowFirstOrLastNumeric != null)
            this.DisallowFirstOrLastNumeric = result.DisallowFirstOrLastNumeric.Value;

        if (result.ExceptionPolicyMinLength != null)
            this.ExceptionPolicyMinLength = result.ExceptionPolicyMinLength.Value;

        if(result.ExceptionPolicyEnableWindowsPasswordComplexity != null)
            this.ExceptionPolicyEnableWindowsPasswordComplexity = result.ExceptionPolicyEnableWindowsPasswordComplexity.Value;
    }

    /// <summary>
    /// Every field stays null unless a constructor found a value for it; the parameterless
    /// constructor leaves all of them null.
    /// </summary>
    public bool? AllowUsername;
	public bool? DisableSharedPasswordProtection;
	public bool? DisableOnlineBreachDatabase;
	public bool? DisableCustomBlacklist;
	public bool? DisallowMonthAndDay;
	public bool? DisallowSpaces;
	public bool? MaxAllowedUsernameCharacters;
	public bool? MaxRepeatingChars;
	public bool? MaxConsecutiveRepeatingChars;
	public bool? MaxLength;
	public bool? MaxSequentialChars;
	public bool? MaxSequentialKeyBoardChars;
	public bool? MinLength;
	public bool? MinLowerCaseChars;
	public bool? MinNumericChars;
	public bool? MinSpecialChars;
	public bool? MinUnicodeChars;
	public bool? MinUpperCaseChars;
	public bool? DisallowNumericOnlyChanges;
	public bool? DisallowFirstOrLastNumeric;
	public bool? ExceptionPolicyMinLength;
	public bool? ExceptionPolicyEnableWindowsPasswordComplexity;
}
