''' <summary>
''' The event ids the logins write to the event log: information 156x, warnings 256x, errors 356x,
''' beside the numbers the other entries use.
''' </summary>
Public Enum EventLogEventIDs
    PinPassLogin_SuccessMFA = 1560
    PinPassLogin_SuccessRadiusMFA = 1561
    PinPassLogin_SuccessToken = 1562
    PinPassLogin_SuccessRadiusToken = 1563
    PushLogin_Accepted = 1564
    PushLogin_Success = 1565
    PushLogin_SuccessBio = 1566
    PushLogin_SuccessRadiusBio = 1567
    PushLogin_SuccessToken = 1568
    PinPassLogin_FailBiometricRequired = 2560
    PinPassLogin_FailRadius = 2561
    PinPassLogin_FailRadiusMFA = 2562
    PushLogin_FailBiometricRequired = 2563
    PushLogin_Throttled = 2564
    PushUser_Fail = 2565
    PushUser_FailRadius = 2566
    PinPassLogin_Error = 3560
    PinPassLogin_ErrorRadius = 3561
    PushLogin_Error = 3562
    PushLogin_Exception = 3563
    PushLogin_ExceptionRadius = 3564
    PushUser_Error = 3565
    PushUser_ErrorRadius = 3566
    UserNoTokens = 3567
    RadiusUserNoTokens = 3568
End Enum

''' <summary>The event ids of entries written for a kind of task rather than one event.</summary>
Public Enum TaskCategories
    XmlParsing = 2569
End Enum
