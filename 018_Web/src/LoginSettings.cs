/*
 * Derives the logon page's options from global settings, either for the portal's configured logon
 * technology or for one the caller names.
 */
using Fenrirex.Core;

public class LoginSettings
{
	public LoginSettings()
	{
		var settings = Fenrirex.Core.Singleton.Instance().GetGlobalSettings();
		this.PinTechnology = settings.SspLogonTechnology.ToString();
		this.WebBasedChallengeEnabled = settings.SspDevicelessMfa;
		// Password reset is offered only when a reset option is set and the logon technology is
		// Otc; any other technology gives false even with reset configured.
		this.PasswordResetEnabled = settings.SspPasswordReset != PasswordResetOptions.None && settings.SspLogonTechnology == PortalLogonTechnologies.Otc;
		this.PasswordResetOption = settings.SspPasswordReset;
	}

	public LoginSettings(PortalLogonTechnologies loginTechnology)
	{
		var settings = Fenrirex.Core.Singleton.Instance().GetGlobalSettings();
		this.PinTechnology = loginTechnology.ToString();
		// The web-based challenge is always off for an explicitly named technology, whatever
		// SspDevicelessMfa holds.
		this.WebBasedChallengeEnabled = false;
		this.PasswordResetEnabled = settings.SspPasswordReset != PasswordResetOptions.None && loginTechnology == PortalLogonTechnologies.Otc;
		this.PasswordResetOption = settings.SspPasswordReset;
	}

	public bool WebBasedChallengeEnabled;
	public bool PasswordResetEnabled;
	public string PinTechnology;
	public PasswordResetOptions PasswordResetOption;
}
