Imports System.Xml.Serialization

''' <summary>
''' Implicit values 0 to 4; AuthenticationServer is the default 0.
''' </summary>
Public Enum ProcessType
    AuthenticationServer
    WindowsDesktopAgent
    DomainControllerAgent
    AdfsAgent
    ExchangeAgent
    ' The desktop agent service (002) and its directory cache (011) read the desktop agent's keys.
    Service = WindowsDesktopAgent
    DirectoryMonitor = WindowsDesktopAgent
    ' The domain-controller agent service (025) reads the domain-controller agent's keys.
    DCAPService = DomainControllerAgent
End Enum
