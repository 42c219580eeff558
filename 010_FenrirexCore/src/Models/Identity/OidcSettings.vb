' Holds the settings of an OpenID Connect client. The constructor passes ServiceType.Oidc to the
' base, and the base's private setter keeps that type fixed.
Namespace Models.Identity

    ''' <summary>
    ''' Settings to connect to the OpenId Connect authorization service
    ''' </summary>
    Public Class OidcSettings
        Inherits ServiceSettings

        Public Property ClientSecret As String

        Public Property RedirectUri As String

        Public Property PostLogoutRedirectUri As String

        Public Property GrantType As GrantTypes

        ''' <summary>
        ''' Not initialized here, so it is Nothing until a caller assigns a list.
        ''' </summary>
        Public Property Scopes As List(Of String)

        Public Property Role As Roles

        Public Property AddPasswordResetCodeClaim As Boolean

        Public Sub New()
            MyBase.New(ServiceType.Oidc)
        End Sub

    End Class

End Namespace
