Public Enum PushTokenTypes
    ''' <summary>
    ''' Zero, the default of an unset value, means biometrics are off.
    ''' </summary>
    BiometricDisabled = 0
    BiometricEnabled = 1
End Enum
