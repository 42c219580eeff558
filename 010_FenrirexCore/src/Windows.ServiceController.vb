' Declares three service contracts: licence validity and usage counts per product, RADIUS
' authentication with a connection test, and notices when token hardware is added, removed or
' enabled or disabled.
Imports System.ServiceProcess

Public Interface IWindowsServiceLicenceChannel
    Function IsLicenceValid(ByVal product As Core.LicenceProducts) As Boolean
    Function GetUsageCount(ByVal product As Core.LicenceProducts) As Tuple(Of Integer, Integer)
    Function UpdateUsageCount(ByVal product As Core.LicenceProducts) As Tuple(Of Integer, Integer)
End Interface

Public Interface IWindowsServiceAuthenticationChannel
    ''' <summary>
    ''' The result carries the RADIUS code, a password expiry date string, an AD password and a
    ''' must-change flag.
    ''' </summary>
    Function AuthenticateRadius(ByVal accountName As String, ByVal passcode As String, ByVal IPAddress As String, ByVal sourceIPAddress As String) As Core.RadiusReturnData
    Function TestConnection() As Boolean
End Interface

Public Interface IWindowsServiceCmsEventsChannel
    ''' <summary>
    ''' Only this call takes an account name; the removal and enable notices identify the hardware
    ''' by device id and type alone.
    ''' </summary>
    Sub TokenHardwareAdded(ByVal accountName As String, ByVal deviceId As String, ByVal deviceType As Fenrirex.DeviceTypes, ByVal enabled As Boolean)
    Sub TokenHardwareRemoved(ByVal deviceId As String, ByVal deviceType As Fenrirex.DeviceTypes)
    Sub TokenHardwareEnabled(ByVal deviceId As String, ByVal deviceType As Fenrirex.DeviceTypes, ByVal enabled As Boolean)
End Interface
