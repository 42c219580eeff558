''' <summary>
''' Kind of authentication server: WebService at zero, IdentityServer at one.
''' </summary>
Public Enum AuthenticationServerType
    WebService = 0
    IdentityServer = 1
End Enum
