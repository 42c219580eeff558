using Fenrirex.PasswordSecurity;
using System;
using System.Linq;

/// <summary>
/// Flattened copy of the dynamic expiry rules for serialisation to the client.
/// </summary>
public class PasswordExpirySettings
{
    public Int32?[] PasswordExpiryLengthZone;
    public Int32?[] PasswordExpiryMaximumAgeZone;
    public Int32? PasswordExpiryMaximumAgeDefault;
    public Int32? PasswordExpiryNeverExpiresLength;
    public Boolean DefaultExpiryEnabled;
    public Boolean DynamicExpiryEnabled;

    public PasswordExpirySettings()
    {

    }

    public PasswordExpirySettings(DynamicPasswordExpiry passwordExpiry)
    {
        // Null entries are dropped, so positions in the zone arrays shift; [5, null, 10] becomes
        // [5, 10] and no longer lines up index for index with an array that lost a different slot.
        this.PasswordExpiryLengthZone = passwordExpiry.PasswordExpiryLengthZone.Where(x => x.HasValue).ToArray();
        this.PasswordExpiryMaximumAgeZone = passwordExpiry.PasswordExpiryMaximumAgeZone.Where(x => x.HasValue).ToArray();
        this.PasswordExpiryMaximumAgeDefault = passwordExpiry.PasswordExpiryMaximumAgeDefault;
        this.PasswordExpiryNeverExpiresLength = passwordExpiry.PasswordExpiryNeverExpiresLength;
        this.DefaultExpiryEnabled = passwordExpiry.DefaultExpiryEnabled;
        this.DynamicExpiryEnabled = passwordExpiry.DynamicExpiryEnabled;
    }
}
