' Credential type whose zero default is Invalid, with PublicKey at one.
Namespace Models.Fido2

Public Enum CredentialType
    Invalid
    PublicKey
End Enum
End Namespace
