''' <summary>
''' The agent service (RunningAgent) pointed at the web service's site on this machine as wda.sh
''' points it, where the console made the member a PinGrid user. The password vault is off, so the
''' agent keeps a logon's password in memory to sign in to the server with.
''' </summary>
Public Class ServerAgent
    Inherits ConsoleUser

    Private _agent As RunningAgent

    ''' <summary>The app's logo as the console sets it, for the phone's enrolment link.</summary>
    Friend Const Logo = "https://logo.example/fenrirex.png?size=64", LogoDescription = "Fenrirex & Co"

    Public Sub New()
        Site.ChangeSettings(New Dictionary(Of String, Object) From {{"PasswordVaultEnabled", False}, {"AppLogoUrl", Logo}, {"AppLogoDescription", LogoDescription}})
        Start(True)
    End Sub

    ''' <summary>Starts the service against the site (online) or a server where nothing listens (offline).</summary>
    Friend Sub Start(online As Boolean)
        _agent?.Dispose()
        ' A server named localhost alone is taken without asking it, so offline names another.
        _agent = If(online, New RunningAgent("localhost", Environ("FENRIREX_HTTPS_PORT")), New RunningAgent("127.0.0.1", "1"))
    End Sub

    Public Overrides Sub Dispose()
        _agent?.Dispose()
        MyBase.Dispose()
    End Sub

End Class
