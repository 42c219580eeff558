''' <summary>
''' Numbers kinds of stored data from 1; each kind except FenrirexEnabled is followed by its
''' Protected variant, so plain kinds get odd values and protected variants get even ones.
''' </summary>
Public Enum LDAPdataType
    GlobalSettings = 1
    GlobalSettingsProtected
    CoreUser
    CoreUserProtected
    PinGridUser
    PinGridUserProtected
    PinPhraseUser
    PinPhraseUserProtected
    PinPassUser
    PinPassUserProtected
    FenrirexEnabled
End Enum
''' <summary>
''' Off is 0, the enum's default value, so an unassigned variable of this type means no provider.
''' </summary>
Public Enum DevicelessOtpAuthProviders
    Off
    PinGrid
    PinPhrase
End Enum
