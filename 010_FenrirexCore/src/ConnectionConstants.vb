''' <summary>
''' Where the agents find the authentication server: the site folders of the web service and the
''' identity service, the ports, and the keyword of the server's service connection point.
''' </summary>
Public Class ConnectionConstants
    Public Const Services As String = "Services"
    ''' <summary>The folder of the current API inside Services; older servers answer under wsapi.asmx/.</summary>
    Public Const ServicesApiFolder As String = "api/"
    Public Const Idp As String = "Idp"
    Public Const HttpPort As Integer = 80
    Public Const HttpsPort As Integer = 443
    ''' <summary>The identity service's own port while it runs under a debugger.</summary>
    Public Const IdpSslPort As Integer = 44369
    Public Const AuthenticationServerObjectGuid As String = ActiveDirectoryConnection.FenrirexServerServiceConnectionPointGuid
End Class
