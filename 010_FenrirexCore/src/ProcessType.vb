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
    ' The older desktop agent (022) and its service (023) have keys of their own (WinDLA).
    WinDLA = 5
    WindowsService = WinDLA
    ' The desktop agent's WPF dialogs (007) and browser logon (009) read the desktop agent's keys.
    CredentialProviderForms = WindowsDesktopAgent
    Fenrirex = WindowsDesktopAgent
    ' The credential providers (004 MFA, 003 FIDO) read the desktop agent's keys.
    CP = WindowsDesktopAgent
    FidoCredentialProvider = WindowsDesktopAgent
End Enum
