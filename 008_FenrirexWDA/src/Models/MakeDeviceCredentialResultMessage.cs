/*
 * Public key and id of a newly made credential, both as strings; ToString prints both in full.
 */
using System;

namespace Fenrirex.WDA.Models;

[Serializable]
public class MakeDeviceCredentialResultMessage
{
    public string PublicKey { get; set; }
    public string CredentialId { get; set; }

    public MakeDeviceCredentialResultMessage()
    {
    }

    public override string ToString()
    {
        return $"{"MakeDeviceCredentialResultMessage"} (PublicKey: {PublicKey}, CredentialId: {CredentialId})";
    }
}
