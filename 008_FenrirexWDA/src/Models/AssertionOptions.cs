/*
 * Relying party plus the existing credentials a device may assert with.
 */
using Fenrirex.WDA.Models;
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.Models;

[Serializable]
public struct AssertionOptions
{
    public FidoCredentialRp RelyingParty { get; set; }
    public List<AssertionCredential> ExistingCredentials { get; set; }

    public override string ToString()
    {
        // RelyingParty must be set here, as its Id is read without a null check; a null list
        // prints an empty count.
        return "AssertionOptions (ExistingCredentials: " + ExistingCredentials?.Count + ", RelyingParty: " + RelyingParty.Id + ")";
    }
}
