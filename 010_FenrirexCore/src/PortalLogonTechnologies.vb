Imports System.Xml.Serialization

''' <summary>
''' Not Flags: each value 0 to 10 names exactly one technology.
''' </summary>
Public Enum PortalLogonTechnologies
    None = 0
    Pattern = 1
    Phrase = 2
    Otc = 3
    Windows = 4
    Auto = 5
    Password = 6
    Push = 7
    YubikeyOtp = 8
    Fido2 = 9
    Certificate = 10
    ' The server service's name for a portal without logon.
    Off = None
End Enum
