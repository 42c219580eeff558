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
        // A zone whose length is not set is dropped from both arrays, so the remaining entries stay
        // paired by position; a zone with a length but no maximum age keeps a null maximum age.
        Int32?[] lengthZone = passwordExpiry.PasswordExpiryLengthZone;
        this.PasswordExpiryLengthZone = lengthZone.Where(x => x.HasValue).ToArray();
        this.PasswordExpiryMaximumAgeZone = passwordExpiry.PasswordExpiryMaximumAgeZone.Where((x, i) => i < lengthZone.Length && lengthZone[i].HasValue).ToArray();
        this.PasswordExpiryMaximumAgeDefault = passwordExpiry.PasswordExpiryMaximumAgeDefault;
        this.PasswordExpiryNeverExpiresLength = passwordExpiry.PasswordExpiryNeverExpiresLength;
        this.DefaultExpiryEnabled = passwordExpiry.DefaultExpiryEnabled;
        this.DynamicExpiryEnabled = passwordExpiry.DynamicExpiryEnabled;
    }
}
