Namespace Push
Public Enum PushResponse As Integer
    ''' <summary>
    ''' Values are implicit from zero; reordering members changes their stored numbers.
    ''' </summary>
    Confirm
    Reject
    RejectNotRequested
    Throttled
End Enum
End Namespace
