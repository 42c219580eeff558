Public Enum TokenRegistrationType
    ''' <summary>
    ''' Manual is 0 and the default; inserting members shifts later numbers.
    ''' </summary>
    Manual
    Offline
    [Online]
    ''' <summary>Registered by pairing with the push service.</summary>
    Paired
    ' Core's name for an online registration.
    Hosted = [Online]
    ' The desktop dialogs' name (007) for a registration whose seed the server holds.
    Seed = [Online]
End Enum
