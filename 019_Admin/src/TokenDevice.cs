/*
 * Describes one second-factor token: its ID, its type cast from an integer without range checks,
 * its display name from Token.TokenToString, and an enabled flag.
 */
using Fenrirex;
using System;

public class TokenDevice
{
    public String tokenID { get; set; }
    public TokenTypes tokenType { get; set; }
    public String tokenNiceType { get; set; }
    public bool isEnabled { get; set; }

    public TokenDevice() { }
    public TokenDevice(string _tokenID, int _tokenType, bool _isEnabled)
    {
        this.tokenID = _tokenID;
        this.tokenType = (TokenTypes)_tokenType;
        this.tokenNiceType = Token.TokenToString(tokenType);
        this.isEnabled = _isEnabled;
    }
}
