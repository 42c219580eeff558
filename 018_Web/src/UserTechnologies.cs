/// <summary>
/// Records which logon technologies a user has enabled. A new instance starts with every technology
/// off, error false, EnableAlternateLogin false, and a second factor required for PinGrid and
/// PinPhrase. ToString lists all seven flags as "Name: value" pairs.
/// </summary>
public class UserTechnologies
{
    public UserTechnologies()
    {
        this.error = false;
        this.PinPhraseEnabled = false;
        this.PinGridEnabled = false;
        this.PinPassEnabled = false;
        this.PinGridRequire2FA = true;
        this.PinPhraseRequire2FA = true;
    }

	public override string ToString()
	{
		return $"PinGridEnabled: {PinGridEnabled}, PinGridRequire2FA: {PinGridRequire2FA}, PinPassEnabled: {PinPassEnabled}, PinPhraseEnabled: {PinPhraseEnabled}, PinPhraseRequire2FA: {PinPhraseRequire2FA}, EnableAlternateLogin: {EnableAlternateLogin}, error: {error}";
    }

    public bool PinGridEnabled;
    public bool PinGridRequire2FA;
    public bool PinPhraseEnabled;
    public bool PinPhraseRequire2FA;
    public bool PinPassEnabled;
    public bool error;
    public bool EnableAlternateLogin;
}
