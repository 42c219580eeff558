Public Enum PushLogonReturnCodes
    ''' <summary>
    ''' InvalidAccount is 0, so an unset push result reads as InvalidAccount.
    ''' </summary>
    InvalidAccount = 0                  'No Push Phone is registered
    Accept = 1
    Reject = 2
    Timeout = 3
    NoPushDevices = 4                   'Pull Phones are registered but not available
    AccountRelatedErrors = 5            'Not used
    ServiceNotAvailable = 6
    RequestInvalid = 7                  'Not used
    ' The desktop agent's names (002): the same outcome under its name, or a code of its own.
    Succeeded = Accept
    AuthenticationError = Reject
    AccountRelatedError = AccountRelatedErrors
    DatabaseRelatedError = ServiceNotAvailable
    GeneralError = 8
    ' The credential provider's names (004): the same outcome under its name.
    Accepted = Accept
    ErrorGeneric = GeneralError
End Enum
