<Flags()>
Public Enum ApplicationProviderLibraries
    None = 0
    PinGrid = 1
    PinPhrase = 2
    PinPass = 4
    YubiKeyOtp = 8
    Push = 16
    Fido = 32
    ''' <summary>
    ''' All is its own bit, 256, not the OR of 1 to 32, which is 63.
    ''' </summary>
    All = 256
    ' The desktop agent's names (002): the same library under its name, or one of its own.
    PinGridLib = PinGrid
    PinPassLib = PinPass
    PinPhraseLib = PinPhrase
    Phrase = PinPhrase
    APPROVEME_PUSH = Push
    OATH = 64
    ' The older desktop agent's name (023).
    YubiKey = YubiKeyOtp
    ' The credential provider's names (004) for the technologies whose secret the user must set
    ' again (the service's DetermineChangeTechnology): the PinGrid pattern, the PinPass PIN.
    FenrirexWindowsDesktopAgentSetPattern = PinGrid
    FenrirexWindowsDesktopAgentResetAnswers = PinPass
End Enum
