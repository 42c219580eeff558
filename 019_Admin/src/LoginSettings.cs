/*
 * Reads the portal logon technology, as text, and the deviceless MFA switch from the global
 * settings when constructed.
 */
using Fenrirex.Core;
using System.Web;

public class LoginSettings
{
    public bool WebBasedChallengeEnabled;
    public string PinTechnology;
    public LoginSettings()
    {
        var globalSettings = Singleton.Instance().GetGlobalSettings();
        this.PinTechnology = globalSettings.WmpLogonTechnology.ToString();
        this.WebBasedChallengeEnabled = globalSettings.WmpDevicelessMfa;
    }
}
