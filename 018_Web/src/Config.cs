/*
 * Builds the portal's display and logon options each time it is constructed. It starts from the
 * global settings held by the core singleton, plus built-in text, logo and user guide defaults. It
 * then overrides those defaults from the appSettings of the site's root web.config, and last
 * records whether the current request's user is a Windows principal. The private helpers read one
 * appSetting as text or as a parsed bool or int, falling back to null or a default when the key is
 * absent or unparsable.
 */
using System.Configuration;
using System.Runtime.CompilerServices;
using System.Security.Principal;
using System.Web;
using System.Web.UI;
using Fenrirex.Core;

public class Config
{
	public Config()
	{
        var settings = Fenrirex.Core.Singleton.Instance().GetGlobalSettings();
        this.WebBasedChallengeEnabled = settings.SspDevicelessMfa;
        this.PasswordResetOption = settings.SspPasswordReset;
        this.PinTechnology = settings.SspLogonTechnology.ToString();
        this.Title = "Fenrirex Self Service Portal";
        this.DisplayText = "Fenrirex Self Service Portal";
        this.LogoPath = "/assets/img/logo-colour-transparent.png";
        this.UserGuideUrl = "https://docs.example/download/self-service-portal-user-guide-v40/";

        // "~/" opens the application's root web.config. The object must be stored before any
        // GetConfigValue call, because every helper reads from this field.
        this._rootWebConfig = System.Web.Configuration.WebConfigurationManager.OpenWebConfiguration("~/");

        // With no appSettings entries at all, every override is skipped and the defaults above
        // stand; PasswordLabelText then stays null.
        if (this._rootWebConfig.AppSettings.Settings.Count > 0)
        {
            if (this.GetConfigValue("Title") != null)
            {
                this.Title = this.GetConfigValue("Title");
            }
            if (this.GetConfigValue("DisplayText") != null)
            {
                this.DisplayText = this.GetConfigValue("DisplayText");
            }
            if (this.GetConfigValue("LogoPath") != null)
            {
                this.LogoPath = this.GetConfigValue("LogoPath");
            }
            if(this.GetConfigValue("PasswordLabelText") != null)
            {
                this.PasswordLabelText = this.GetConfigValue("PasswordLabelText");
            }
            if (this.GetConfigValue("UserGuideUrl") != null)
            {
                this.UserGuideUrl = this.GetConfigValue("UserGuideUrl");
            }
            // Presence is tested first, so an absent key leaves the field false. A present value
            // that bool.TryParse rejects, such as "yes", also gives false, while "true" in any
            // letter case gives true.
            if (this.GetConfigValue("ShowPasswordExpiryMeter") != null)
            {
                this.ShowPasswordExpiryMeter = this.GetBooleanConfigValue("ShowPasswordExpiryMeter");
            }
        }
        
        // HttpContext.Current is null outside a request, so the constructor can only complete
        // while a request is being handled.
        this.IsWindowsAuthentication = HttpContext.Current.User is WindowsPrincipal;
        this.IsValid = true;
    }

    public string PinTechnology;

    public bool WebBasedChallengeEnabled;
   
    public enum PINtechnologies
    {
        PINgrid,
        PINphrase,
        PINpass
    }

    public Fenrirex.Core.PasswordResetOptions PasswordResetOption;

    public string PasswordLabelText;

    public bool IsValid;

    public bool IsWindowsAuthentication;

    public string Title;

    public string DisplayText;

    public string LogoPath;

    public string UserGuideUrl;

    public bool ShowPasswordExpiryMeter;

    private Configuration _rootWebConfig;

    private string GetConfigValue(string key)
    {
        string result;
        try
        {
            // The indexer gives null for a missing key, so reading Value throws; the catch turns
            // that, or any other failure, into a null result.
            result = this._rootWebConfig.AppSettings.Settings[key].Value;
        }
        catch
        {
            result = null;
        }
        return result;
    }

    private bool GetBooleanConfigValue(string key)
    {
        return this.GetBooleanConfigValue(key, false);
    }

    private bool GetBooleanConfigValue(string key, bool defaultValue)
    {
        var result = defaultValue;
        if (!bool.TryParse(this.GetConfigValue(key), out result))
            result = defaultValue;
        return result;
    }

    private int GetIntegerConfigValue(string key, int defaultValue)
    {
        var result = defaultValue;
        if (!int.TryParse(this.GetConfigValue(key), out result))
            result = defaultValue;
        return result;
    }
}
