/*
 * Flattens a core user account into a settable object for the admin portal. It copies names,
 * mobile details, lock and enable state, emergency override data, and the provisioning and policy
 * flags of the grid, phrase and PIN-plus-password technologies. The copying constructor also turns
 * the account's colon-separated token strings into TokenDevice objects. It stores them both as a
 * list and as a string made by Common.ToJSON. The parameterless constructor leaves every property
 * at its default.
 */
using Fenrirex.Web.Admin;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Script.Serialization;

public class DataUser
{
    public string AccountName { get; set; }
    public string FirstName { get; set; }
    public string LastName { get; set; }


    public int GridRows { get; set; }
    public int GridCols { get; set; }
    public string MobileNumber { get; set; }
    public bool MobilePrivate { get; set; }
    public bool Disabled { get; set; }
    public bool LockedOut { get; set; }
    public string RemoteSeed { get; set; }
    public bool EnableRemoteSeed { get; set; }
    public bool EmergencyOverrideEnabled { get; set; }
    public string EmergencyOverrideCode { get; set; }
    public string EmergencyOverrideExpiryMethod { get; set; }
    public bool EmergencyOverrideUseADpassword { get; set; }

    //GridMIP
    public bool PinGridProvisioned { get; set; }
    public bool PinGridEnabled { get; set; }
    public bool PinGridMIPMustChange { get; set; }
    public bool PinGridMIPNeverExpires { get; set; }
    public bool PinGridEnable2FA { get; set; }
    public bool PinGridRequire2FA { get; set; }
    public string PinGridMIPWH { get; set; }

    //PhraseMIP    
    public int PinPhraseMinAnswerLength { get; set; }
    public bool PinPhraseProvisioned { get; set; }
    public bool PinPhraseEnabled { get; set; }
    public bool PinPhraseAnswersMustChange { get; set; }
    public bool PinPhraseEnable2FA { get; set; }
    public bool PinPhraseRequire2FA { get; set; }
    public int PinPhraseCodeLength { get; set; }

    //Pin+Pass        
    public bool PinPassProvisioned { get; set; }
    public bool PinPassEnabled { get; set; }
    public bool PinPassPINMustChange { get; set; }
    public bool PinPassPINisADpassword { get; set; }
    public bool PinPassPINOn { get; set; }
    public int PinPassOTPLength { get; set; }
    public int PinPassTokensPerMessage { get; set; }

    //Pin+Pass TranscactionSigning        
    public string TokenIDS { get; set; }
    public List<TokenDevice> Devices { get; set; }

    public DataUser()
    {
    }
    public DataUser(Fenrirex.Core.User user)
    {
        this.AccountName = user.AccountName;
        this.FirstName = user.FirstName;
        this.LastName = user.LastName;

        // The grid is square: rows and columns both take the single squares count, so a count of 5
        // gives a 5 by 5 grid.
        this.GridCols = user.PinGridMatrixNumberOfSquares;
        this.GridRows = user.PinGridMatrixNumberOfSquares;
        this.MobileNumber = user.MobileNumber;
        this.MobilePrivate = user.MobilePrivate;

        // Inverted, because the core account exposes an Enabled flag and this object a Disabled
        // one.
        this.Disabled = !user.Enabled;
        this.LockedOut = user.IsLockedOut();
        this.RemoteSeed = user.GetUserRemoteSeed();
        this.EnableRemoteSeed = user.EnableRemoteSeed;
        this.EmergencyOverrideEnabled = user.EmergencyOverrideEnabled;
        this.EmergencyOverrideUseADpassword = user.EmergencyOverrideUseADpassword;
        this.EmergencyOverrideCode = user.EmergencyOverrideCode;
        this.EmergencyOverrideExpiryMethod = user.EmergencyOverrideExpiryMethod.ToString();

        this.PinGridProvisioned = user.PinGridProvisioned;
        this.PinGridEnabled = user.PinGridEnabled();
        this.PinGridMIPMustChange = user.PinGridMIPMustChange;
        this.PinGridMIPNeverExpires = user.PinGridMIPNeverExpires;
        this.PinGridEnable2FA = user.PinGridEnable2FA;
        this.PinGridRequire2FA = user.PinGridRequire2FA;
        // The same count goes on both sides, so 5 becomes "5x5".
        this.PinGridMIPWH = string.Format("{0}x{1}", user.PinGridMatrixNumberOfSquares, user.PinGridMatrixNumberOfSquares);

        this.PinPhraseProvisioned = user.PinPhraseProvisioned;
        this.PinPhraseEnabled = user.PinPhraseEnabled();
        this.PinPhraseAnswersMustChange = user.PinPhraseAnswersMustChange;
        this.PinPhraseEnable2FA = user.PinPhraseEnable2FA;
        this.PinPhraseRequire2FA = user.PinPhraseRequire2FA;
        this.PinPhraseCodeLength = user.PinPhraseCodeLength;

        this.PinPassProvisioned = user.PinPassProvisioned;
        this.PinPassEnabled = user.PinPassEnabled();
        this.PinPassPINisADpassword = user.PinPassPINisADpassword;
        this.PinPassPINMustChange = user.PinPassPINMustChange;
        // True only when the PIN is not the AD password and a PIN is stored; an AD-password PIN,
        // or an empty or null PIN, gives false.
        this.PinPassPINOn = ((user.PinPassPINisADpassword == false) && ((string.IsNullOrEmpty(user.PinPassPIN) == false)));
        this.PinPassOTPLength = user.PinPassOTPLength;
        this.PinPassTokensPerMessage = user.PinPassTokensPerMessage;
        // Any failure while splitting or converting a token entry, such as too few parts or a
        // non-numeric type, surfaces as one generic exception with a fixed message.
        try
        {
            char[] delimiterChars = { ':' };

            var TokenIDs = user.TokenIDs;

            List<TokenDevice> Devices = new List<TokenDevice>();

            // When the account has no token list, TokenIDS and Devices stay null rather than
            // empty.
            if (TokenIDs != null)
            {
                foreach (var TokenID in TokenIDs)
                {
                    // Each entry is read as enabled:type:id, so "1:3:ABC" gives an enabled device
                    // of type 3 with ID "ABC".
                    var temp = TokenID.Split(delimiterChars);

                    Boolean isEnabled;
                    // Only the exact text "1" counts as enabled; "0" or any other text gives
                    // false.
                    if (temp[0] == "1")
                    {
                        isEnabled = true;
                    } 
                    else
                    {
                        isEnabled = false;
                    }

                    // Convert.ToInt32 throws on text that is not a whole number, and the catch
                    // below reports it.
                    var tokenType = Convert.ToInt32(temp[1]);

                    // create device object to use in 2FA Devictype list
                    Devices.Add(new TokenDevice(temp[2], tokenType, isEnabled));
                }
                // Set the device objects back to the parent object
                this.TokenIDS = Common.ToJSON(Devices);
                this.Devices = Devices;
            }
        } catch
        {
            throw new Exception("There was an error retrieving the tokenIDs from the account");
        }
    }
}
