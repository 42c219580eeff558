using System;
using Fenrirex.WDA.FidoCredentialProvider.Models;

namespace Fenrirex.WDA.Models
{
    /// <summary>
    /// A logon the FIDO credential provider (003) asks the service to check with the symmetric key
    /// a security key gave (VerifyWithSymmetricKey): the account, the key's credential id, the key
    /// as XML text (the provider's Common.BytesToXml) and the PIN, which is a temporary access code
    /// once SetUseTac is called.
    /// </summary>
    [Serializable]
    public class CredentialsMessage
    {
        public ProviderType ProviderType { get; set; }
        public string Username { get; set; }
        public string CredentialId { get; set; }
        public string SymmetricKey { get; set; }
        public PinCredential PinCredential { get; set; }
        public ActionType ActionType { get; set; }
        public bool UseTac { get; set; }

        public CredentialsMessage()
        {
        }

        public CredentialsMessage(ProviderType providerType, string username, string credentialId, string symmetricKey, PinCredential pinCredential, ActionType actionType)
        {
            ProviderType = providerType;
            Username = username;
            CredentialId = credentialId;
            SymmetricKey = symmetricKey;
            PinCredential = pinCredential;
            ActionType = actionType;
        }

        public void SetUseTac()
        {
            UseTac = true;
        }
    }
}

namespace Fenrirex.WDA.FidoCredentialProvider.Models
{
    public enum ProviderType
    {
        SecurityKey
    }

    public enum ActionType
    {
        Logon
    }
}
