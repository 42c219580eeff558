' Builds the client data for a Fido2 request from three parts: a type word chosen from
' ClientDataType, a fresh random Base64Url challenge and an origin. ToString renders them as
' quoted name/value text, and ToClientDataHash hashes that text. Each constructor makes a new
' challenge, so every instance carries its own.
Imports Fenrirex
Imports System.Text

Public Enum ClientDataType
    Create = 0
    [Get] = 1
End Enum

''' <summary>
''' Defines how to serialized data is generated for Fido2
''' </summary>
Public Class ClientDataCollection
    Private _Type As String
    Private _Challenge As String
    Private _Origin As String

    Public Property Type As String
        Get
            Return _Type
        End Get
        Private Set(value As String)
            _Type = value
        End Set
    End Property

    Public Property Challenge As String
        Get
            Return _Challenge
        End Get
        Private Set(value As String)
            _Challenge = value
        End Set
    End Property

    Public Property Origin As String
        Get
            Return _Origin
        End Get
        Private Set(value As String)
            _Origin = value
        End Set
    End Property

    Public Sub New(dataType As ClientDataType)
        ' Any value other than Create maps to "get".
        Me.Type = If(dataType = ClientDataType.Create, "create", "get")
        Me.Challenge = GetChallenge()
        ' Origin is the four-letter text "null", not Nothing, so ToString prints a value.
        Me.Origin = "null"
    End Sub

    Public Sub New(dataType As ClientDataType, clientOrigin As String)
        Me.Type = If(dataType = ClientDataType.Create, "create", "get")
        Me.Challenge = GetChallenge()
        Me.Origin = clientOrigin

    End Sub


    Public Overrides Function ToString() As String
        Return $"'Type':'{Type}','Challenge':'{Challenge}',Origin':'{Origin}'"
    End Function

    Public Function ToClientDataHash() As Byte()
        ' The hash covers the exact ToString text, so any change to that format changes the hash.
        Return SymmetricCrypto.GetHashBytesSha256(ToString)
    End Function

    ''' <summary>
    ''' Overridable. Both constructors call it, so an override runs before a derived class's own
    ''' constructor body has set its fields.
    ''' </summary>
    Public Overridable Function GetChallenge() As String
        Return Base64UrlEncode(SymmetricCrypto.GetRandomBytes(16))
    End Function

    Public Shared Function Base64UrlEncode(inputBytes As Byte()) As String
        ' If 16 random bytes come back, they make 24 Base64 characters ending in "==". Swapping +
        ' and / for - and _ and dropping the padding leaves 22 URL-safe characters.
        Return System.Convert.ToBase64String(inputBytes) _
            .Replace("+"c, "-"c) _
            .Replace("/"c, "_"c) _
            .Replace("=", "")
    End Function
End Class
