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
End Enum
