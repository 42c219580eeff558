Public Enum LicenceProducts
    ''' <summary>
    ''' Unknown is 0, the default; licence calls take one product each.
    ''' </summary>
    Unknown = 0
    Psm = 1
    Mfa = 2
    ' The server service's names for the two products.
    SecurityManagement = Psm
    AuthenticationServer = Mfa
End Enum
