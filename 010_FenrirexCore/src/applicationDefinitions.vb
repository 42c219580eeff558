' Declares the WCF contract for RADIUS authentication and the enums that select emergency-override
' expiry and self-service password-reset channels.
Imports System.ServiceModel

<ServiceContract>
Public Interface IWindowsServiceAuthentication
    <OperationContract>
    Function AuthenticateRadius(ByVal accountName As String, ByVal passcode As String, IPAddress As String, sourceIPAddress As String) As RadiusReturnData
End Interface

Public Enum EmergencyOverrideExpiryMethods
    nLoginsOrTimePeriod
    nLogins
    TimePeriod
End Enum

<Flags>
Public Enum SspPasswordResetOptions
    None = 0
    SMS = 1
    Email = 2
    AlternateEmail = 4
End Enum
