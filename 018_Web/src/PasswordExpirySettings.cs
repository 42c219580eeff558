using System.Linq;
using Fenrirex.PasswordSecurity;

/// <summary>
/// Password expiry rules for the policy view; the parameterless form leaves every value null or
/// false.
/// </summary>
public class PasswordExpirySettings
{
    public PasswordExpirySettings()
    {
    }

    public PasswordExpirySettings(DynamicPasswordExpiry passwordExpiry)
    {
        // A null source leaves all fields at defaults, so the zone arrays stay null rather than
        // empty.
        if (passwordExpiry != null)
        {
            // A zone whose length is not set is dropped from both zone arrays, as the expiry check
            // skips it, so the remaining entries stay paired by position; a zone with a length but
            // no maximum age keeps a null maximum age.
            var lengthZone = passwordExpiry.PasswordExpiryLengthZone;
            this.PasswordExpiryLengthZone = lengthZone
                .Where(x => x.HasValue).ToArray();
            this.PasswordExpiryMaximumAgeZone = passwordExpiry.PasswordExpiryMaximumAgeZone
                .Where((x, i) => i < lengthZone.Length && lengthZone[i].HasValue).ToArray();
            this.PasswordExpiryMaximumAgeDefault = passwordExpiry.PasswordExpiryMaximumAgeDefault;
            this.PasswordExpiryNeverExpiresLength = passwordExpiry.PasswordExpiryNeverExpiresLength;
            this.DefaultExpiryEnabled = passwordExpiry.DefaultExpiryEnabled;
            this.DynamicExpiryEnabled = passwordExpiry.DynamicExpiryEnabled;
        }
    }

    public int?[] PasswordExpiryLengthZone;
    public int?[] PasswordExpiryMaximumAgeZone;
    public int? PasswordExpiryMaximumAgeDefault;
    public int? PasswordExpiryNeverExpiresLength;
    public bool DefaultExpiryEnabled;
    public bool DynamicExpiryEnabled;
}
