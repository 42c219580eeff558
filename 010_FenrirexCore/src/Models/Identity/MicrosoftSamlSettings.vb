' Presets the SAML settings for federation with Microsoft 365 and changes how claims are built for
' it. The constructor runs after the SamlSettings constructor, which has already set the type to
' Saml, and then fills in fixed URNs, the login endpoint, signing flags and a list of partner
' certificate strings. DoClaimsMapping overrides the base mapping: the subject name comes from the
' user's account GUID instead of the principal's name, and a single email claim replaces the
' base's three claims.
Imports System.Diagnostics.CodeAnalysis

Namespace Models.Identity

    ''' <summary>
    ''' Settings to connect to the Microsoft Federation service during build-in of productivity suites like Microsoft 365
    ''' </summary>
    Public Class MicrosoftSamlSettings
        Inherits SamlSettings

        Public Sub New()
            ' Name and Description are base properties; the values here are fixed for every
            ' instance.
            Me.Name = "urn:federation:MicrosoftOnline"
            Me.Description = "Microsoft 365"
            Me.SignAssertion = True
            ' The assertion consumer and single logout URLs are the same endpoint.
            Me.AssertionConsumerServiceUrl = "https://login.microsoftonline.com/login.srf"
            Me.SingleLogoutServiceUrl = "https://login.microsoftonline.com/login.srf"
            ' The persistent NameID format pairs with the subject name built in DoClaimsMapping,
            ' which stays the same for one account GUID across sign-ins.
            Me.NameIDFormat = "urn:oasis:names:tc:SAML:2.0:nameid-format:persistent"
            Me.AuthnContext = "urn:oasis:names:tc:SAML:2.0:ac:classes:PasswordProtectedTransport"
            ' Authentication requests from this partner are not required to be signed, while
            ' assertions sent to it are signed (SignAssertion above).
            Me.WantAuthnRequestSigned = False
            Me.EnableSha1Support = True     'See also: ServiceUser.ProcessSamlSettings().

            ' The base constructor never sets PartnerCertificates, so without this line it would
            ' be Nothing and the Add calls below would fail. Each instance gets its own list, and
            ' the entries are kept as the Base64 strings given.
            Me.PartnerCertificates = New List(Of String)
            'Microsoft signing public key, valid to 2025-12-21
            'az service-principal list --query "sort_by([?contains(loginUrl, 'login.microsoftonline.com')], &keyCredentials[].endDateTime)[].[appDisplayName, loginUrl, keyCredentials[].endDateTime]" --output table
            'Get-MgServicePrincipal -Filter "startswith(displayName,'Microsoft 365')" | Select-Object -ExpandProperty 'KeyCredentials'
            Me.PartnerCertificates.Add("XAAAAAEAAAAEAAAAAAgAAAMAAAABAAAAFAAAAAgiO9UTJePCpJEplY1kDj9KjvQIGQAAAAEAAAAQAAAAIisDH9rdS1Dw7MFmsw6/lhQAAAABAAAAFAAAAGzu0+Z+SSxKvrsq0SUeNhlt5oJODwAAAAEAAAAgAAAAh+vHy1kjFXRYGqSERJfFfir+SOhlWgDRJd96e/TgbEAEAAAAAQAAABAAAABHOBwn/qqplOENNhT3KQmWIAAAAAEAAAABAwAAMIIC/TCCAeWgAwIBAgIQbgDHfi3t1JNGVqwD5/7lmjANBgkqhkiG9w0BAQsFADApMScwJQYDVQQDEx5MaXZlIElEIFNUUyBTaWduaW5nIFB1YmxpYyBLZXkwHhcNMjAxMjIxMDAwMDAwWhcNMjUxMjIxMDAwMDAwWjApMScwJQYDVQQDEx5MaXZlIElEIFNUUyBTaWduaW5nIFB1YmxpYyBLZXkwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQDFT0/0/2qQurnYa0LbJHF9YYozhEH6r9mCxVDBYbewSG4tGgrWpsewQ/96pcczGMQctMvU+h2eX38Hx/f9JAIDbuRQzQlsPhQS7DDZ6WlTXU+t8d/g2C7fpSoLs4KVdJih4xyjLUWj+BK/ijsRjBt4Riw9VbJH/DdWKyoSMbECEiE+s1RtLP/eYoMmNfxyQGqWirCNqVNBTlqzYQp4dgF0foYy4ktoxwmQOVoTcIMFYp1I4pFPI7CxuMLkfK0X7aTbM7YGphvMfJxJkjrQdyI7G5d1t4DNi3zkEbBT7FGAr6qPt3Kn9ralpqJKHdpEBA9N0vNwQo5XTYIhUbPQ16IRAgMBAAGjITAfMB0GA1UdDgQWBBRs7tPmfkksSr67KtElHjYZbeaCTjANBgkqhkiG9w0BAQsFAAOCAQEAJqwMZSjQJ36x+1sty6EeLKQLQewQwPaEC47Zut+8bXed6Q8jMZ0bfa/MM7XquEcabaMZLQuKLft44YXwXXQOfQrI2qjQr3eToJFlDT9hR0rfp9wQqttDxd6Aa6RWwDTgo5oKUQCTKLHhEy8uWzScK0eGt2d7TWTaDXjRSwNq6tM7fRhZs07tKBV3xfi9EQy/mlavAMFRBVm86NSo7AsOG1IOMq03U3ooCWAXh9PdvvHNfHhH19futAnC/HeOjwRF1Qc527aBMphYFQLdiThfmfmiE/AhQqCwZ2oE7uCJhBtR+Kb1ZGhjI35pHfsSqGiFa7Kr+5ave822PDcke89Mvg==")
            'Microsoft signing public key, valid to 2026-02-18
            'az service-principal list --query "sort_by([?contains(loginUrl, 'login.microsoftonline.com')], &keyCredentials[].endDateTime)[].[appDisplayName, loginUrl, keyCredentials[].endDateTime]" --output table
            'Get-MgServicePrincipal -Filter "startswith(displayName,'Microsoft 365')" | Select-Object -ExpandProperty 'KeyCredentials'
            Me.PartnerCertificates.Add("XAAAAAEAAAAEAAAAAAgAAAMAAAABAAAAFAAAAFfRmNCHtIoIrLKmlZgWJPOVE1yQGQAAAAEAAAAQAAAAdcZRMcIWAws6fv3bRbLKbhQAAAABAAAAFAAAAKtfZ2bcvBP2Nv+n5sAB1hCkT782DwAAAAEAAAAgAAAAy4ZWt7F9LaJWTQl5FeQUJXyQUW7h+CROrXjDtrJy+GUEAAAAAQAAABAAAAAJ/CmOr/HdKJC1BrKV3dVPIAAAAAEAAAABAwAAMIIC/TCCAeWgAwIBAgIQN/GPegnT8blP2EcSdMMbBzANBgkqhkiG9w0BAQsFADApMScwJQYDVQQDEx5MaXZlIElEIFNUUyBTaWduaW5nIFB1YmxpYyBLZXkwHhcNMjEwMjE4MDAwMDAwWhcNMjYwMjE4MDAwMDAwWjApMScwJQYDVQQDEx5MaXZlIElEIFNUUyBTaWduaW5nIFB1YmxpYyBLZXkwggEiMA0GCSqGSIb3DQEBAQUAA4IBDwAwggEKAoIBAQDXdLGU2Ll5RPdDUnKQ+f/HS5qiTay2cCh9U2AS6oDM6SOxVhYGtoeJ1VPebcLnpgLfhPxzrwWoVzXSEF+VRQbnYID2Jb4khjgyEeoThk3VqrThwhahpSbBg2vo06vIOp1TS2R1BiwHKTLoB1i1IJnaIFSC3BN6pY4flXWyLQt/5ABXElv2XZLqXM9Eefj6Ji40nLIsiW4dWw3BDa/ywWW0MsiW5ojGq4vovcAgENe/4NUbju70gHP/WS5D9bW5p+OIQi7/unrlWe/h3A6jtBbbRlXYXlN+Z22uTTyyCD/W8zeXaACLvHagwEMrQePDXBZqc/iX2kI+ooZr1sC/H39RAgMBAAGjITAfMB0GA1UdDgQWBBSrX2dm3LwT9jb/p+bAAdYQpE+/NjANBgkqhkiG9w0BAQsFAAOCAQEAeqJfYHnsA9qhGttXFfFpPW4DQLh5w6JCce7vGvWINr5fr1DnQdcOr+wwjQ/tqbckAL2v6z1AqjhS78kbfegnAQDwioJZ1olYYvLOxKoa6HF+b1/p0Mlub8Zukk2n1b2lKPBBOibOasSY7gQDwlIZi7tl9nMTxUfdYK+E5Axv7DVnmUCwcnnpV5/1SFdNyW2kWO4C68rrjMOvECfwrKkbfVJM8f9krEUBuoBF8dTDv7D2ZM4Q2buC70NbfaNWUX0yFvKI0IuTqk8RBfGTRQ4fZAbhMPaykEpBu6dNjTi5YOa0lNqFGS7Ax7leCh5x9lV8elcLkXs8ySo8AOQJk0hgIw==")
            'Microsoft signing public key, valid to 2028-07-16
            Me.PartnerCertificates.Add("XAAAAAEAAAAEAAAAAAgAAAMAAAABAAAAFAAAAHeew3NY0R4C8/lCrelQrirRD3V3GQAAAAEAAAAQAAAAPrqldJp1fLkeL4S7c9ActBQAAAABAAAAFAAAAG8M5pHShE1oYsZUvfRS9+hR9+xCDwAAAAEAAAAgAAAAB7P7QW6TabeIyjqu5JdCAPVSbe9SsXVA/3OFP4HXRSoEAAAAAQAAABAAAADYxhgTdM16C7PwOtvAwqkNIAAAAAEAAAD6AgAAMIIC9jCCAd6gAwIBAgIJAKQ96FDw4zyOMA0GCSqGSIb3DQEBCwUAMCkxJzAlBgNVBAMTHkxpdmUgSUQgU1RTIFNpZ25pbmcgUHVibGljIEtleTAeFw0yMzA3MTYxODU1NTVaFw0yODA3MTYxODU1NTVaMCkxJzAlBgNVBAMTHkxpdmUgSUQgU1RTIFNpZ25pbmcgUHVibGljIEtleTCCASIwDQYJKoZIhvcNAQEBBQADggEPADCCAQoCggEBALtm2+vZtNrL+2zAKVchYm14OpGgUlMoo2chdtpIrR8GMFZV36u+Y6/w9pgqmxiYcs4BoeByfSJpk/uQT+nAo+Xjx9fHPlL9iEZnSZSq/bxUHLdObFGyfTaWMWlpLB23hFFVCacpACFJ0qPUPyDRABc2PHuN6fuR6dTamst5wrbJzollDQnUtQKxg7UqqYpM01t7kApm5vGq0SME6g5atEXz2ipDY4g/CSEfNmCiiv90gZ+JbnA0O8RKf740l3HHQx4vyVogeyOdIeicibobKunlt9dHBhxJ4bHY26cRD+K+vFkD/o5OoROhr4u4kxRRpNKl82X58bW50SOW2TpT1oUCAwEAAaMhMB8wHQYDVR0OBBYEFG8M5pHShE1oYsZUvfRS9+hR9+xCMA0GCSqGSIb3DQEBCwUAA4IBAQBNE6JD5YikgyhJtJ2ebaOPEqO+5Ea9EkJNcdehUPa7fkeVnW//jnDW4ETHf0o+ZE63vI5+7BHoTJkgyKoeUMQjVRn+bueH81nUdGjuflYlIxENTqW36wsAeqYkLGoy+tVUN9cPNtfjuEH3HkKmf+o+IPmUtPU1paUhMzTTD5FllDyeQCeIMibJVzcT7eW4u1QahUdK3YOoOL7TQK2IiEpJ1vnDqxNGY3m+FinsnO9W3lMlQYRMy+VzaDSm43gyIud92B5/YtqjcWZa8PXjNsjmErDvT4fPqiM/zn8BzRr0TSTeG11EWMgyioGSH9y+5OSoZmo2622sm8jxbAVm+BSJ")
        End Sub

        ''' <summary>
        ''' Do claims mapping
        ''' </summary>
        ''' <returns></returns>
        <SuppressMessage("Usage", "CA2208")>
        Public Overrides Function DoClaimsMapping(value As System.Security.Claims.ClaimsPrincipal, user As User) As SamlClaimsMappingResult

            'Add claims:
            'Microsoft 365 and Insurance does not like the guid (mail) as username. Use encoded guid, just like IdentityServer
            Dim aGuid As Guid = New Guid(user.AccountGuid)
            'Caution: padded base64 string to avoid error "Subject Confirmation is missing while processing a single signon response when IsPassive = true"
            Dim saTName As String = Convert.ToBase64String(aGuid.ToByteArray)
            ' The subject name is the Base64 form of the GUID's 16 bytes: 16 bytes make 6 groups
            ' of three with one byte left over, so the text is 24 characters and ends in "==".
            ' Guid.ToByteArray puts the first three parts in little-endian order, so these bytes
            ' do not follow the order of the GUID's hex text. An AccountGuid that the Guid
            ' constructor rejects makes this method throw, since nothing here catches it. The
            ' value parameter is not read at all.
            Dim cms As New SamlClaimsMappingResult With
            {
                .SubjectName = saTName,    'Default: value?.Identity?.Name
                .Claims = New List(Of (String, String)) From
                {
                    ("IDPEmail", user.MailAddress)
                }
            }
            ' Each call returns a new result holding exactly one claim, IDPEmail, set to the
            ' user's mail address, which may be Nothing.
            Return cms
        End Function

    End Class

End Namespace
