''' <summary>
''' The kinds of device a user registers. Stored as numbers (the first ones as in TokenTypes),
''' so never renumber members; the other names of a kind share its number.
''' </summary>
Public Enum DeviceTypes
    Unspecified = 0
    Unknown = 0
    WindowsDesktop = 1
    PCDesktop = 1
    WindowsDevice = 1
    WindowsStore = 2
    WindowsPhone = 3
    Android = 4
    AppAndroid = 4
    BiometricFingerPrint = 4
    AppleiOS = 5
    iPhone = 5
    Ios = 5
    Apple_iOS = 5
    AppIos = 5
    BiometricIris = 5
    AppleMacOS = 6
    macOS = 6
    BlackBerry = 7
    YubiKey = 8
    YubikeyHardware = 8
    OathAuthenticator = 9
    Oath = 9
    OathPassword = 9
    SecurityKey = 10
    StandaloneCredential = 10
    MobileDevice = 11
    SyncedCredential = 11
    Yoti = 12
End Enum
