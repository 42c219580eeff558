/*
 * Result data of one assertion, held in a serializable struct. ToString logs the sizes of the byte
 * arrays rather than their contents, together with the key and the presence and verification
 * flags.
 */
using System;

namespace Fenrirex.WDA.Models;

[Serializable]
public struct AssertionDetail
{
    public string PublicKey { get; set; }
    public byte[] ClientDataHash { get; set; }
    public byte[] AuthData { get; set; }
    public byte[] Signature { get; set; }
    public bool UserPresence { get; set; }
    public bool UserVerification { get; set; }
    public DateTime Created { get; set; }

    public override string ToString()
    {
        // Null arrays count as 0 bytes, so logging a partly filled detail does not throw.
        int hashLength = ClientDataHash == null ? 0 : ClientDataHash.Length;
        int dataLength = AuthData == null ? 0 : AuthData.Length;
        int signLength = Signature == null ? 0 : Signature.Length;
        return "AssertionDetail (PublicKey: " + PublicKey + ", ClientDataHash: " + hashLength + " bytes, AuthData: " + dataLength + " bytes," + "Signature: " + signLength + " bytes, UserPresence: " + UserPresence + ", UserVerification " + UserVerification + ")";
    }
}
