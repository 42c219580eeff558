/*
 * Gathers values the admin page needs: licence flags for the Psm and Mfa products, the emergency
 * override permission, PIN length rules, the starting grid size, the four grid quadrant colours as
 * HTML strings, and the password expiry meter flag from Config. Fields the constructor does not
 * assign, such as Name, Role, TokenTypes and TimeZones, keep their default values.
 */
using Fenrirex.Core;
using Fenrirex.Core.Licensing;
using System;
using System.Collections.Generic;
using System.Drawing;

public class Settings
{
    public string Name;
    public string Role;
    public bool AllowEmergencyOverride;
    public List<Tuple<string, string>> TokenTypes;
    public List<Tuple<string, string>> EmergencyOverrideExpiryMethods;
    public List<Tuple<string, string, double>> TimeZones;
    public TimeZone TimeZone;
    public int NewRows;
    public int NewCols;
    public String Color1;
    public String Color2;
    public String Color3;
    public String Color4;
    public Int32 PinGridMipMinLength;
    public Int32 PinPhraseMinAnswerLength;
    public Int32 PinPassPINMinLength;
    public Boolean PinPassPINEnforced;
    public Boolean HasPsmLicence;
    public Boolean HasMfaLicence;
    public Boolean EnablePasswordPolicy;
    public Boolean ShowPasswordExpiryMeter;
    public bool IsWindowsAuthentication;

    public Settings()
    {

    }

    public Settings(GlobalSettings settings, LicenceManager licenceManager, Config webConfig)
    {
        HasPsmLicence = licenceManager.HasLicence(LicenceProducts.Psm);
        HasMfaLicence = licenceManager.HasLicence(LicenceProducts.Mfa);

        AllowEmergencyOverride = settings.AllowTemporaryAccessCode;
        // Both sides take the minimum squares count, so new grids start square; for example, 4
        // gives 4 by 4.
        NewCols = settings.PinGridMatrixMinNumberOfSquares;
        NewRows = settings.PinGridMatrixMinNumberOfSquares;
        // Each colour is a packed ARGB integer. ColorTranslator.ToHtml drops the alpha and gives
        // "#RRGGBB", so 0xFF336699 becomes "#336699".
        Color1 = ColorTranslator.ToHtml(Color.FromArgb(settings.PinGridMatrixColourQ1));
        Color2 = ColorTranslator.ToHtml(Color.FromArgb(settings.PinGridMatrixColourQ2));
        Color3 = ColorTranslator.ToHtml(Color.FromArgb(settings.PinGridMatrixColourQ3));
        Color4 = ColorTranslator.ToHtml(Color.FromArgb(settings.PinGridMatrixColourQ4));
        PinGridMipMinLength = settings.PinGridMIPMinLength;
        PinPhraseMinAnswerLength = settings.PinPhraseMinAnswerLength;
        PinPassPINMinLength = settings.PinPassPINMinLength;
        PinPassPINEnforced = settings.PinPassPINEnforced;
        ShowPasswordExpiryMeter = webConfig.ShowPasswordExpiryMeter;
    }
}
