/*
 * One stored credential offered to a device for assertion: its id, public key and a salt.
 */
using System;

namespace Fenrirex.WDA.Models;

[Serializable]
public struct AssertionCredential
{
    public byte[] Salt { get; set; }
    public string PublicKey { get; set; }
    public string CredentialId { get; set; }
}
