' Abstract base for a credential, holding an enabled flag, a type and a last-used date; each
' subclass returns its identifier as bytes.
Namespace Models
    Public MustInherit Class Credential
        Public Property Enabled As Boolean
        Public Property CredentialType As CredentialTypes
        Public Property LastUsed As Date
        Public MustOverride Function GetId() As Byte()
    End Class
End Namespace
