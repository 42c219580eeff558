' Holds one registered FIDO2 credential as a Credential subtype tagged Fido2, together with its
' key material, attestation data, flags and user links.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace Models.Fido2
''' <summary>
''' This supports both PublicKeyCredential and AuthenticatorResponse
''' </summary>
Public Class FidoCredential
    Inherits Credential

    Public Property Name As String

    Public Property Type As CredentialType

    Public Property Id As Byte()

    Public Property PublicKey As Byte()

    Public Property SignCount As Integer

    Public Property Transports As AuthenticatorTransport()

    Public Property BE As Boolean

    Public Property BS As Boolean

    Public Property AttestationObject As Byte()

    Public Property AttestationClientDataJson As Byte()

    Public Property DevicePublicKeys As List(Of Byte())

    Public Property UserId As Byte()

    Public Property Descriptor As CredentialDescriptor

    Public Property UserHandle As Byte()

    Public Property CredType As String

    Public Property RegDate As Date

    Public Property AaGuid As Guid

    Public Property HmacSalt As String

    Public Property EncryptedPassword As String

    ''' <summary>
    ''' Sets the inherited CredentialType so that each instance created here is tagged Fido2.
    ''' </summary>
    Public Sub New()
        Me.CredentialType = CredentialTypes.Fido2
    End Sub

    ''' <summary>
    ''' Reads BE directly, and IsDeviceBound returns its negation, so exactly one of the two is true
    ''' and BS plays no part.
    ''' </summary>
    Public Function IsSynced() As Boolean
        Return BE
    End Function

    Public Function IsDeviceBound() As Boolean
        Return Not BE
    End Function

    Public Overrides Function GetId() As Byte()
        Return Id
    End Function

    Public Overrides Function ToString() As String
        ' Convert.ToBase64String throws on a Nothing Id, so Id must be set before this is called.
        Return $"Fido2Credential (Id: {Convert.ToBase64String(Id)}, Enabled:{Me.Enabled}, Type:{Type})"
    End Function
End Class
End Namespace
