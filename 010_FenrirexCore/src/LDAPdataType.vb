''' <summary>
''' No member is 0, so a default-initialised field holds an unnamed value.
''' </summary>
Public Enum LDAPdataType
    GlobalSettings = 1                  'Domain Root
    GlobalSettingsProtected = 2         'Domain Root
    CoreUser = 3                        'Access to samAccountName The User Object
    CoreUserProtected = 4               'Full Control
    PinGridUser = 5                     'Self
    PinGridUserProtected = 6            'Full Control
    PinPhraseUser = 7                   'Self
    PinPhraseUserProtected = 8          'Full Control
    PinPassUser = 9                     'Self
    PinPassUserProtected = 10           'Full Control
    FenrirexEnabled = 11


    ''' <summary>
    ''' Protected variants are even up to 10; this is the only later one.
    ''' </summary>
    YubiKeyOtpUserProtected = 12
End Enum
