Public Enum ComplexityCheckReturnCodes
    ''' <summary>
    ''' Succeeded is 0; every non-zero value names a distinct failure reason.
    ''' </summary>
    Succeeded = 0
    InvalidLength = 1
    BlockSequentialStraightLines = 2
    BlockSinglePlane = 3
    RestrictSequentialLinearAdjacencies = 4
    RestrictCellRepeatUsage = 5
    AccountRelatedError = 6
    DirectorySettingsError = 7
    HistoryUsed = 8
    ServerUnavailable = 9
    ChangedWithinLastDays = 10
    AccessDenied = 11
    ' The desktop agent's names (002): the same outcome under its name, or a code of its own.
    Success = Succeeded
    Accepted = Succeeded
    PatternChanged = Succeeded
    NoServerResponse = ServerUnavailable
    ServerError = ServerUnavailable
    GeneralFailure = 12
    InvalidObject = 13
    PasswordResetCodeInvalid = 14
    UnknownError = 15
    ' The older desktop agent's names (023): the same outcome under its name, or a code of its own.
    ServiceNotAvailable = ServerUnavailable
    InvalidOldPassword = 16
    ' The desktop dialogs' names (007): the same outcome under its name, or a code of its own.
    FailedMinimumLength = InvalidLength
    TooSoon = ChangedWithinLastDays
    Exception = GeneralFailure
    HashParameterValidationError = 17
    HashGenerationError = 18
    VaultDecryptionError = 19
    FailedContainsDigits = 20
    FailedContainsLowercase = 21
    FailedContainsPunctuation = 22
    FailedContainsUppercase = 23
End Enum
