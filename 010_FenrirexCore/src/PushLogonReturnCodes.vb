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
End Enum
