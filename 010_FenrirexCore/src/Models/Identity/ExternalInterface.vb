' Models the settings of external sign-in providers through an abstract base with scheme,
' provider, display name and claim mapping, plus Apple, Google and Microsoft subtypes that fix the
' provider type through the base constructor. Scheme and Provider have private setters and are set
' only in the constructor. The JsonConstructor overloads therefore let Newtonsoft.Json rebuild
' them, taking the scheme from the JSON while the subtype fixes the provider. GetNextScheme picks
' a scheme name not yet used in the global settings.
Imports Newtonsoft.Json

Namespace Models.Identity
Public Class AppleExternalSettings
    Inherits ExternalSettings

    Public Property ClientId As String

    Public Property KeyId As String

    Public Property TeamId As String

    Public Sub New()
        ' The parameterless form uses the fixed scheme "Apple", which GetNextScheme would also
        ' return for the first Apple entry.
        MyBase.New(ExternalProviderType.Apple, "Apple")
    End Sub

    <JsonConstructor>
    Public Sub New(scheme As String)
        MyBase.New(ExternalProviderType.Apple, scheme)
    End Sub
End Class

Public MustInherit Class ExternalSettings

    Private _scheme As String

    Private _provider As ExternalProviderType

    Public Property Enabled As Boolean

    Public Property Scheme As String
        Get
            Return _scheme
        End Get
        Private Set(value As String)
            _scheme = value
        End Set
    End Property

    Public Property Provider As ExternalProviderType
        Get
            Return _provider
        End Get
        Private Set(value As ExternalProviderType)
            _provider = value
        End Set
    End Property

    Public Property Name As String

    Public Property Attribute As String

    Public Property Claim As String

    Public Sub New(provider As ExternalProviderType, scheme As String)
        Me.Provider = provider
        Me.Scheme = scheme
    End Sub

    Public Overridable Function GetSupportedClaims() As Dictionary(Of String, String)
        ' Maps standard claim type URIs to short names; subtypes may override this to offer other
        ' claims.
        Return New Dictionary(Of String, String) From {
            {"http://schemas.xmlsoap.org/ws/2005/05/identity/claims/nameidentifier", "nameidentifier"},
            {"http://schemas.xmlsoap.org/ws/2005/05/identity/claims/name", "name"},
            {"http://schemas.xmlsoap.org/ws/2005/05/identity/claims/givenname", "givenname"},
            {"http://schemas.xmlsoap.org/ws/2005/05/identity/claims/surname", "surname"},
            {"http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress", "emailaddress"}
        }
    End Function

    Public Overrides Function ToString() As String
        If Name Is Nothing Then
            Return "(No Name)"
        Else
            Return Name
        End If
    End Function

    Public Shared Function GetNextScheme(type As ExternalProviderType) As String
        Dim gs As GlobalSettings = Singleton.Instance().GetGlobalSettingsNoCache()
        Dim index As Integer = 0
        For Each es As ExternalSettings In gs.ExternalSettingsValues
            If (es.Provider = type) Then
                index += 1
            End If
        Next
        ' When there is no entry of this provider yet, the bare type name becomes the scheme, for
        ' example "Google".
        If (index = 0) Then
            Return type.ToString()
        End If
        Dim found As Boolean = True
        Dim newId As String = $"{type}{index}"
        ' Starts at the count of existing entries and bumps the suffix, rescanning from the start,
        ' until no scheme matches. With schemes Google and Google2 present the count is 2, Google2
        ' is taken, and so Google3 is returned.
        While found
            found = False
            For Each es As ExternalSettings In gs.ExternalSettingsValues
                If (es.Scheme = newId) Then
                    index += 1
                    newId = $"{type}{index}"
                    found = True
                    Exit For
                End If
            Next
        End While
        Return newId
    End Function
End Class

Public Class GoogleExternalSettings
    Inherits ExternalSettings

    Public Property ClientId As String

    Public Property ClientSecret As String

    <JsonConstructor>
    Public Sub New(scheme As String)
        MyBase.New(ExternalProviderType.Google, scheme)
    End Sub
End Class

Public Class MicrosoftExternalSettings
    Inherits ExternalSettings

    Public Property ClientId As String

    Public Property ClientSecret As String

    <JsonConstructor>
    Public Sub New(scheme As String)
        MyBase.New(ExternalProviderType.Microsoft, scheme)
    End Sub
End Class
End Namespace
