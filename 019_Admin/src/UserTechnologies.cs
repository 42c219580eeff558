/*
 * Reports which PIN technologies a user has enabled, whether grid and phrase require 2FA, and an
 * error flag; ToString prints every field on one line.
 */
using System.Web;

public class UserTechnologies
{
    public bool PinGridEnabled;
    public bool PinGridRequire2FA;
    public bool PinPhraseEnabled;
    public bool PinPhraseRequire2FA;
    public bool PinPassEnabled;
    public bool error;
    public bool EnableAlternateLogin;

    public UserTechnologies()
    {
        this.error = false;
        this.PinPhraseEnabled = false;
        this.PinGridEnabled = false;
        this.PinPassEnabled = false;
        // Both 2FA requirements start true, while the enabled flags, error and
        // EnableAlternateLogin start false.
        this.PinGridRequire2FA = true; // Default
        this.PinPhraseRequire2FA = true; // Default
    }

    public override string ToString()
    {
        return string.Format("PinGridEnabled: {0}, PinGridRequire2FA: {1}, PinPassEnabled: {2}, PinPhraseEnabled: {3}, PinPhraseRequire2FA: {4}, EnableAlternateLogin: {5}, error: {6}", PinGridEnabled, PinGridRequire2FA , PinPassEnabled, PinPhraseEnabled, PinPhraseRequire2FA, EnableAlternateLogin, error);
    }
}
