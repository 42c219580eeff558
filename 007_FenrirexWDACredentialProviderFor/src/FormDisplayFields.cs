/*
 * Power-of-two bit flags, combinable with bitwise OR, describing which form sections apply; None
 * sets no bit.
 */
using System;

namespace Fenrirex.WDA.CredentialProvider.Forms
{
    [Flags]
    public enum FormDisplayFields
    {
        None = 0,
        Offline = 1,
        SetPattern = 2,
        SetOtcPin = 4,
        HasRemoteSeed = 8,
        ShowDevice = 16,
        ModifyDevice = 32,
        AddDevice = 64,
        OnlinePairing = 128,
        OathSupport = 256,
        SetYubiKeyOtpPin = 512
    }
}
