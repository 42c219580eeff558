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
            // Null entries are dropped, so the two zone arrays can end up shorter than the source
            // and of different lengths; entries that keep their place still line up only if the
            // same slots are null in both.
            this.PasswordExpiryLengthZone = passwordExpiry.PasswordExpiryLengthZone
                .Where(x => x.HasValue).ToArray();
            this.PasswordExpiryMaximumAgeZone = passwordExpiry.PasswordExpiryMaximumAgeZone
                .Where(x => x.HasValue).ToArray();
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
