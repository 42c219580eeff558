' Service kind: None at zero as the default, then Oidc, then Saml.
Imports System.Xml.Serialization

Namespace Models.Identity
Public Enum ServiceType
    None
    Oidc
    Saml
End Enum
End Namespace
