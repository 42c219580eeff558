''' <summary>
''' Two grant types: Code at zero as the default, ClientCredential at one.
''' </summary>
Public Enum GrantTypes
    Code
    ClientCredential
End Enum
