/*
 * Gathers what a portal page needs to render credential options. It takes PinGrid quadrant colours
 * as HTML colour strings, PIN length rules, grid size and mobile app options from the global
 * settings, licence flags from the licence manager, and the expiry meter flag from Config. Name,
 * device, token and question data, and most Show and Enabled flags, are left empty or false by the
 * constructor, to be set on the instance afterwards.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using Fenrirex.Core;
using Fenrirex.Core.Licensing;
using Fenrirex.PinGrid;

public class DisplaySettings
{
	public DisplaySettings(GlobalSettings settings, LicenceManager licenceManager, Config webConfig)
	{
        // Each quadrant colour is a packed ARGB int. ColorTranslator.ToHtml of a colour built this
        // way gives "#RRGGBB" with alpha dropped, so -65536 (0xFFFF0000) becomes "#FF0000".
        this.Color1 = System.Drawing.ColorTranslator.ToHtml(Color.FromArgb(settings.PinGridMatrixColourQ1));
        this.Color2 = System.Drawing.ColorTranslator.ToHtml(Color.FromArgb(settings.PinGridMatrixColourQ2));
        this.Color3 = System.Drawing.ColorTranslator.ToHtml(Color.FromArgb(settings.PinGridMatrixColourQ3));
        this.Color4 = System.Drawing.ColorTranslator.ToHtml(Color.FromArgb(settings.PinGridMatrixColourQ4));
        // Computed from the four raw setting ints, not from the converted strings above.
        this.IsDefaultColors = GridGraphics.IsDefaultColors(settings.PinGridMatrixColourQ1, settings.PinGridMatrixColourQ2, settings.PinGridMatrixColourQ3, settings.PinGridMatrixColourQ4);

        this.PinGridMipMinLength = settings.PinGridMIPMinLength;
        this.PinPassPinMinLength = settings.PinPassPINMinLength;
        this.PinPassPinEnforced = settings.PinPassPINEnforced;

        // GridSize takes the minimum number of squares from settings; GridCols and GridRows are
        // not derived here and stay 0 until assigned.
        this.GridSize = settings.PinGridMatrixMinNumberOfSquares;

        // The three lists start empty rather than null, so code that fills or iterates them needs
        // no null check.
        this.TokenTypes = new List<Tuple<string, string>>();
        this.Devices = new List<Device>();
        this.QuestionsAnswers = new List<QuestionAnswer>();

        // Each licence flag is read once into a field, so an existing instance keeps the values it
        // saw at construction.
        this.HasPsmLicence = licenceManager.HasLicence(LicenceProducts.Psm);
        this.HasMfaLicence = licenceManager.HasLicence(LicenceProducts.Mfa);

        this.AppEnableBiometrics = settings.AppUseBiometrics;
        this.AppLogoDescription = settings.AppLogoDescription;
        this.AppLogoUrl = settings.AppLogoUrl;
        this.AppOtcCopyPaste = settings.AppOtpCopyPaste;
        this.AppTransactionValidation = settings.AppTransactionValidation;

        // Copied from the Config passed in, so it is false unless that instance read true from
        // web.config.
        this.ShowPasswordExpiryMeter = webConfig.ShowPasswordExpiryMeter;
    }

    public string Color1 { get; set; }
    public string Color2 { get; set; }
    public string Color3 { get; set; }
    public string Color4 { get; set; }
    public bool IsDefaultColors { get; set; }

    public string AccountName { get; set; }
	public string LastName { get; set; }
	public string FirstName { get; set; }
	public int GridSize { get; set; }
	public int GridCols { get; set; }
	public int GridRows { get; set; }

	public int PinGridMipMinLength { get; set; }
	public int PinPassPinMinLength { get; set; }
	public bool PinPassPinEnforced { get; set; }
	public int PinPassOtpLength { get; set; }

	/// <summary>
	/// Enable or disable a PinGrid Credential option
	/// </summary>
	public bool PinGridEnabled;
	/// <summary>
	/// Enable or disable a Phrase Credential option
	/// </summary>
	public bool PinPhraseEnabled;
	/// <summary>
	/// Enable or disable a PInPass Credential option
	/// </summary>
	public bool PinPassEnabled;
	public bool MustChangePassCode;

	public bool ShowUpdateWindowsPassword;
	public bool ShowUnlockWindowsAccount;
	public bool ShowMobileNumber;
	public bool ShowPinGridDevices;
	public bool ShowSetPINpassPIN;
    public bool ShowPasswordExpiryMeter;

    public string MobileNumber;
	public bool PinPassPINisADpassword;
	public bool ShowPinGridMIP;
	public bool ShowPinPhrase;
	public bool ShowPinPassPin;
	public List<Tuple<string, string>> TokenTypes;
	public bool ShowAddNewTokenDevice;
	public List<Device> Devices;
	public List<QuestionAnswer> QuestionsAnswers;

	// Show global administrator the PasswordPolicy menu
	public bool EnablePasswordPolicy;

	// Used for refresh token drop-down
	public string RemoteSeed;

	public bool HasPsmLicence;
	public bool HasMfaLicence;

    public bool AppEnableBiometrics;
    public string AppLogoDescription;
    public string AppLogoUrl;
    public bool AppOtcCopyPaste;
    public bool AppTransactionValidation;
}
