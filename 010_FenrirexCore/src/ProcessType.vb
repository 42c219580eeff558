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
End Enum
