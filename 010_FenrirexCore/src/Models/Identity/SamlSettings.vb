' Holds the settings of a SAML service provider, and SAML subclasses inherit them. The constructor
' fixes the base type to Saml. The overridable DoClaimsMapping builds the default assertion
' content from the signed-in principal. MicrosoftSamlSettings presets these properties in its own
' constructor and replaces the mapping.
Namespace Models.Identity

    ''' <summary>
    ''' Settings to connect to the Security Assertion Markup Language authorization service
    ''' </summary>
    Public Class SamlSettings
        Inherits ServiceSettings

        Public Property Name As String

        Public Property Description As String

        Public Property AssertionConsumerServiceUrl As String

        Public Property SingleLogoutServiceUrl As String

        Public Property ArtifactResolutionServiceUrl As String

        Public Property NameIDFormat As String

        Public Property AuthnContext As String

        Public Property SignAssertion As Boolean

        Public Property WantAuthnRequestSigned As Boolean

        Public Property EnableSha1Support As Boolean

        ''' <summary>
        ''' Stays Nothing unless a subclass or caller assigns a list.
        ''' </summary>
        Public Property PartnerCertificates As List(Of String)

        Public Sub New()
            ' Subclasses such as MicrosoftSamlSettings run this first, so their Type is always
            ' Saml.
            MyBase.New(ServiceType.Saml)
        End Sub

        ''' <summary>
        ''' Do claims mapping
        ''' </summary>
        ''' <returns></returns>
        Public Overridable Function DoClaimsMapping(value As System.Security.Claims.ClaimsPrincipal, user As User) As SamlClaimsMappingResult

            'Add claims:
            Dim cms As New SamlClaimsMappingResult With
            {
                .SubjectName = value?.Identity?.Name,    'Default
                .Claims = New List(Of (String, String)) From
                {
                    ("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress", value?.FindFirst("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/emailaddress")?.Value),
                    ("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/givenname", value?.FindFirst("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/givenname")?.Value),
                    ("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/surname", value?.FindFirst("http://schemas.xmlsoap.org/ws/2005/05/identity/claims/surname")?.Value)
                }
            }
            ' The null-conditional chains never throw. If value is Nothing, SubjectName is Nothing
            ' and all three claim pairs are still present with Nothing values, and a claim the
            ' principal lacks gives its pair a Nothing value. The result therefore always holds
            ' exactly three pairs. The user parameter is not used here.
            Return cms
        End Function

    End Class

End Namespace
