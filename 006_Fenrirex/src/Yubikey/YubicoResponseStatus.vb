' Yubico response statuses numbered implicitly from zero; an unset value reads as Empty, and
' reordering members renumbers them.
Namespace Yubikey
Public Enum YubicoResponseStatus
    Empty
    Ok
    BadOtp
    ReplayedOtp
    BadSignature
    MissingParameter
    NoSuchClient
    OperationNotAllowed
    BackendError
    NotEnoughAnswers
    ReplayedRequest
End Enum
End Namespace
