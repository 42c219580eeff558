' External providers: None at zero, then Google, Microsoft and Apple.
Imports System.Data.Common
Imports System.Xml.Serialization

Namespace Models.Identity
Public Enum ExternalProviderType
    None = 0
    Google = 1
    Microsoft = 2
    Apple = 3
End Enum
End Namespace
