Public Enum PushTokenTypes
    ''' <summary>
    ''' Zero, the default of an unset value, means biometrics are off.
    ''' </summary>
    BiometricDisabled = 0
    BiometricEnabled = 1
    ' The names Core gives the two push seeds: the request-behaviour seed, then the legacy TOTP one.
    Primary = 0
    FenriRexPushRequestBehavior = 0
    Secondary = 1
    LegacyPushTOTPBehavior = 1
    ' The desktop agent's names (011) for the same two seeds.
    Approve = 0
    Deny = 1
End Enum
