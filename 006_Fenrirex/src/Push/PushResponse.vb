Namespace Push
Public Enum PushResponse As Integer
    ''' <summary>
    ''' Values are implicit from zero; reordering members changes their stored numbers.
    ''' </summary>
    Confirm
    Reject
    RejectNotRequested
    Throttled
    ''' <summary>A QR code scan the user turned down.</summary>
    QrCodeRejected
    ' The names Core reads these responses by.
    Accepted = Confirm
    Rejected = Reject
    UserRejectedPush = Reject
    Not_Requested = RejectNotRequested
    AccountLocked = Throttled
End Enum
End Namespace
