''' <summary>
''' Credential kind: Unknown at zero as the default, Fido2 at one.
''' </summary>
Public Enum CredentialTypes
    Unknown = 0
    Fido2 = 1
End Enum
