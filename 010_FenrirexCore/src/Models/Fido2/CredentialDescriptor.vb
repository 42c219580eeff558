Namespace Models.Fido2
Public Class CredentialDescriptor

    ''' <summary>
    ''' Only "public-key" is supported
    ''' </summary>
    Public Property Type As CredentialType

    ''' <summary>
    ''' The unique id of the credential.
    ''' </summary>
    Public Property Id As Byte()

    ''' <summary>
    ''' Only relevant when the authenticator is "external"
    ''' </summary>
    Public Property Transports As AuthenticatorTransport()

    ''' <summary>
    ''' Type defaults to PublicKey and Id stays Nothing until assigned.
    ''' </summary>
    Public Sub New()
        Type = CredentialType.PublicKey
    End Sub

    ''' <summary>
    ''' Unlike the three-argument constructor, this one does not check id, so Nothing is stored as
    ''' given.
    ''' </summary>
    Public Sub New(id As Byte())
        Type = CredentialType.PublicKey
        Me.Id = id
    End Sub

    Public Sub New(type As CredentialType, id As Byte(), Optional transports As AuthenticatorTransport() = Nothing)
        ' Transports may be Nothing, but id may not.
        If (id Is Nothing) Then
            Throw New ArgumentNullException("id")
        End If
        Me.Type = type
        Me.Id = id
        Me.Transports = transports
    End Sub


    ''' <summary>
    ''' Id is left out of the text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("PublicKeyCredentialDescriptor (Type: {0})", Me.Type)
    End Function
End Class
End Namespace
