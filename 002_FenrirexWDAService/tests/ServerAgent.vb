Imports System.Diagnostics
Imports System.IO

''' <summary>
''' The agent service started as the README starts it (wda.sh), its policy pointing it at the web
''' service's site on this machine, where the console made the member a PinGrid user.
''' </summary>
Public Class ServerAgent
    Inherits ConsoleUser

    Private _service As Process

    Public Sub New()
        Start(True)
    End Sub

    ''' <summary>Starts the service against the site (online) or a server where nothing listens (offline).</summary>
    Friend Sub Start(online As Boolean)
        [Stop]()
        Using policy = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Policies\Fenrirex\Windows Desktop Agent")
            If online Then
                ' wda.sh's own: the web service on this machine.
                policy.DeleteValue("FenrirexServerNames", False)
            Else
                ' A server named localhost alone is taken without asking it, so offline names another.
                policy.SetValue("FenrirexServerNames", "127.0.0.1")
                policy.SetValue("FenrirexServerPort", "1")
            End If
            policy.Flush()
        End Using
        Dim checkout = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
        _service = Process.Start(New ProcessStartInfo("bash", Path.Combine(checkout, "002_FenrirexWDAService/wda.sh")) With {.UseShellExecute = False})
        Dim started = Stopwatch.StartNew()
        While New ServiceNamedPipe().ServiceOperational() = 0
            If _service.HasExited OrElse started.Elapsed > TimeSpan.FromSeconds(90) Then Throw New TimeoutException("The agent service did not open its pipe.")
            Threading.Thread.Sleep(500)
        End While
    End Sub

    Private Sub [Stop]()
        If _service Is Nothing Then Return
        If Not _service.HasExited Then _service.Kill()
        _service.WaitForExit()
    End Sub

    Public Overrides Sub Dispose()
        [Stop]()
        MyBase.Dispose()
    End Sub

End Class
