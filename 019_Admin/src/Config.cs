/*
 * Builds the portal's display and login settings for one request. The PIN technology and the
 * deviceless challenge switch come from the global settings. The title, display text, password
 * label and expiry-meter flag can be overridden by appSettings in the site root web.config. The
 * Windows-authentication flag comes from the current request's user, so construction needs
 * HttpContext.Current to be set.
 */
using Fenrirex.Core;
using System.Security.Principal;
using System.Web;

public class Config
{
    /// <summary>
    /// Kept as a field so the GetConfigValue helpers can read appSettings after the constructor has
    /// opened it.
    /// </summary>
    private System.Configuration.Configuration _rootWebConfig;
    public string PinTechnology;
    public bool WebBasedChallengeEnabled;
    public string PasswordLabelText;
    public bool ShowPasswordExpiryMeter;
    // Returned in response
    public bool IsValid;
    public bool IsWindowsAuthentication;
    public string Title;
    public string DisplayText;
    public string LogoPath;
    public Config()
    {
        var globalSettings = Singleton.Instance().GetGlobalSettings();
        this.WebBasedChallengeEnabled = globalSettings.WmpDevicelessMfa;
        this.PinTechnology = globalSettings.WmpLogonTechnology.ToString();
        this.Title = "Fenrirex Web Management Portal";
        this.DisplayText = "Fenrirex Web Management Portal";
        this.PasswordLabelText = "Password";


        // read web config
        _rootWebConfig = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration("~/");
        // With no appSettings entries, every text keeps the default set above and
        // ShowPasswordExpiryMeter stays false.
        if (_rootWebConfig.AppSettings.Settings.Count > 0)
        {
            if (GetConfigValue("Title") != null)
            {
                Title = GetConfigValue("Title");
            }
            if (GetConfigValue("DisplayText") != null)
            {
                DisplayText = GetConfigValue("DisplayText");
            }
            if (GetConfigValue("PasswordLabelText") != null)
            {
                PasswordLabelText = GetConfigValue("PasswordLabelText");
            }
            if (GetConfigValue("ShowPasswordExpiryMeter") != null)
            {
                // bool.TryParse ignores case, so "True" or "true" turns the meter on, while a
                // value such as "yes" leaves it false.
                ShowPasswordExpiryMeter = GetBooleanConfigValue("ShowPasswordExpiryMeter");
            }
        }

        IsWindowsAuthentication = HttpContext.Current.User is WindowsPrincipal;

        IsValid = true;
    }
    private string GetConfigValue(string key)
    {
        try
        {
            // A missing key yields null: the collection indexer returns null, reading Value on it
            // throws, and the catch turns that into the null return below.
            return _rootWebConfig.AppSettings.Settings[key].Value;
        }
        catch
        { }
        return null;
    }

    private bool GetBooleanConfigValue(string key)
    {
        return GetBooleanConfigValue(key, false);
    }
    private bool GetBooleanConfigValue(string key, bool defaultValue)
    {
        var value = defaultValue;
        bool.TryParse(GetConfigValue(key), out value);
        return value;
    }
    private int GetIntegerConfigValue(string key, int defaultValue)
    {
        var value = defaultValue;
        int.TryParse(GetConfigValue(key), out value);
        return value;
    }
    public enum PINtechnologies
    {
        PINgrid,
        PINphrase,
        PINpass
    }
}
