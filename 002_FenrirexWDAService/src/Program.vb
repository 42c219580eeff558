' Entry point that makes sure the event log source exists, then builds a generic host. The host
' runs the Service class as a Windows service under ServiceName and blocks in Run until it shuts
' down.
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting

Module Program
    Private Const ServiceName As String = "FenrirexWDA"
    Private Const DisplayName As String = "Fenrirex Windows Desktop Agent"
    Private Const Description As String = "This service manages Password changes and Multi-Factor Authentication logons to Windows. If this service is disabled or stopped logons to this computer may not be possible."


    <STAThread>
    Sub Main(args As String())
        ' Creating an event source needs administrative rights. The source is made once in the
        ' Application log, and later runs skip it.
        If Not EventLog.SourceExists(DisplayName) Then
            EventLog.CreateEventSource(DisplayName, "Application")
        End If
        Dim builder As HostApplicationBuilder = Host.CreateApplicationBuilder(args)
            builder.Services.AddWindowsService(Sub(options)
                                                   options.ServiceName = ServiceName
                                               End Sub)
        builder.Services.AddHostedService(Of Service)()

        Dim appHost As IHost = builder.Build()
        appHost.Run()
    End Sub
End Module
