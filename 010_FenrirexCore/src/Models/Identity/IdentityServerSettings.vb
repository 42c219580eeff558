' Groups the host, port, OIDC authority and SAML naming values of one identity server instance and
' compares them field by field. Empty is the default value with every string Nothing. IsEmpty
' compares against Empty through the overridden Equals, and ToString uses IsEmpty to print the
' word Empty instead of the fields.
Namespace Models.Identity

    ''' <summary>
    ''' A structure containing the (web) location identifers of a specific IdentityServer instance
    ''' </summary>
    Public Structure IdentityServerSettings

        Public Property IdpFqdn As String

        Public Property IdpPort As String

        Public Property OidcAuthority As String

        Public Property SamlHost As String

        Public Property SamlName As String

        Public Property SamlDescription As String

        ''' <summary>
        ''' A fresh default structure, so all six strings are Nothing.
        ''' </summary>
        Public Shared ReadOnly Property Empty() As IdentityServerSettings = New IdentityServerSettings

        Public Function IsEmpty() As Boolean
            ' VB string comparison treats Nothing and "" as equal, so settings whose strings are
            ' all "" also count as empty.
            Return Equals(Empty)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False

            Try
                ' An object of any other type makes CType throw InvalidCastException, which the
                ' Catch turns into False.
                Dim isObj As IdentityServerSettings = CType(obj, IdentityServerSettings)

                ' All six fields must match for equality; the first difference returns False.
                If isObj.IdpFqdn <> IdpFqdn Then Return False
                If isObj.IdpPort <> IdpPort Then Return False
                If isObj.OidcAuthority <> OidcAuthority Then Return False
                If isObj.SamlHost <> SamlHost Then Return False
                If isObj.SamlName <> SamlName Then Return False
                If isObj.SamlDescription <> SamlDescription Then Return False

                Return True

            Catch ex As Exception
                Return False
            End Try

        End Function

        Public Overrides Function ToString() As String
            If IsEmpty() Then
                Return "Empty"
            End If

            ' SamlDescription is left out of this text although Equals compares it, so two unequal
            ' settings can print the same.
            Return $"{NameOf(IdentityServerSettings)}: ({NameOf(IdpFqdn)}: {IdpFqdn}, {NameOf(IdpPort)}: {IdpPort}, {NameOf(OidcAuthority)}: {OidcAuthority}, {NameOf(SamlHost)}: {SamlHost}, {NameOf(SamlName)}: {SamlName})"
        End Function


    End Structure

End Namespace
