/*
 * Service-supplied inputs for making a credential: relying party, user, client data hash as a
 * string, and credential ids to exclude.
 */
using System;
using System.Collections.Generic;

namespace Fenrirex.WDA.Models;

[Serializable]
public class MakeCredentialOptions
{
    public List<string> ExcludedCredentials { get; set; }
    public FidoCredentialRp FidoCredentialRp { get; set; }
    public FidoCredentialUser FidoCredentialUser { get; set; }
    public string ClientDataHash { get; set; }
}
