' Offline YubiKey status codes, numbered explicitly; zero is YubiKeyNoError, so an unset value
' reads as that.
Namespace Yubikey.Offline
Public Enum ErrorStatusTypes
    YubiKeyNoError = 0
    YubiKeyWrongOTPLengthException = 1
    YubiKeyInvalidOTPCharacterException = 2
    YubiKeyCRCException = 3
    YubiKeyReplayException = 4
End Enum
End Namespace
