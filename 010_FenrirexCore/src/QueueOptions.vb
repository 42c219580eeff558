''' <summary>
''' Queue mode: None at zero as the default, then RealTime, then PreSend.
''' </summary>
Public Enum QueueOptions
    None
    RealTime
    PreSend
End Enum
