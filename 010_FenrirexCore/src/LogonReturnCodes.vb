''' <summary>
''' Sparse numbers: 3, 4, 6 have no member; AccessChallenge matches RADIUS 11.
''' </summary>
Public Enum LogonReturnCodes
    Succeeded = 0
    Success = Succeeded
    InvalidAccount = 1
    InvalidPIN = 2
    AccountExpired = 5
    AccountBlocked = 7
    ServiceNotAvailable = 8
    ServiceFailures = 9
    NumberofRetriesExceeded = 10
    AccessChallenge = 11
    NextLogonStringSupplied = 12
    RequireMIPChange = 13
    DatabaseRelatedError = 95       'Very Important
    AccountRelatedErrors = 111
    ' The desktop agent's names (002, 011): the same outcome under its name, or a code of its own.
    Allowed = Succeeded
    AuthenticationSuccessful = Succeeded
    PASSTHROUGH = Succeeded
    IncorrectPassword = InvalidPIN
    PasswordIncorrect = InvalidPIN
    ServerError = ServiceNotAvailable
    ServerAuthenticationError = ServiceNotAvailable
    CommunicationError = ServiceNotAvailable
    ErrorOccured = ServiceNotAvailable
    AccountRelatedError = AccountRelatedErrors
    SucceededPasswordExpired = 14
    PasswordExpiresNow = 15
    PasswordDoesNotMatchPolicy = 16
    TokenNotAvailable = 17
    Push_Failed = 18
    YubiKey_Failed = 19
    PlugInProviderError = 20
    NoMatch = 21
    UserNotRegistered = 22
    SystemError = 96
    UnknownError = 97
    ' The credential providers' names (004): the same outcome under its name.
    Successful = Succeeded
    Accepted = Succeeded
    PasswordExpired = SucceededPasswordExpired
    PasswordNeedsChange = SucceededPasswordExpired
    UsernameIncorrect = InvalidAccount
    AccountInvalid = InvalidAccount
    Blocked = AccountBlocked
    Expired = AccountExpired
    ServiceOperationalFailed = ServiceNotAvailable
End Enum
