Imports System.IO
Imports Fenrirex.Core


''' <summary>
''' Single entry point that picks the token kind from the "type" query string and hands the
''' request to ProcessToken.
''' </summary>
Public Class GetToken
    Implements System.Web.IHttpHandler

    Private Const LogfileName As String = "FenrirexGetToken-{0}.log"  'File name of logfile. {0} will have a full date/timestamp put in when used

    Private Shared _log As Logfile  'Logger 

    ''' <summary>
    ''' InitialiseLog must run first. If it fails, its error is rethrown and the request ends
    ''' before the header call below.
    ''' </summary>
    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        InitialiseLog()
        _log.AddHeader1("ProcessRequest")

        Dim tokenType As String = context.Request.QueryString("type")

        ' A missing or empty type falls back to a PIN grid token.
        If String.IsNullOrEmpty(tokenType) Then
            tokenType = "pingrid"
        End If

        ' The type is lowercased first, so "PinGrid" and "pingrid" both match.
        Select Case tokenType.ToLower
            Case "pingrid"
                ProcessToken.GetPinGridToken(context, _log)
            Case "pinphrase"
                ProcessToken.GetPinPhraseToken(context, _log)
            Case "pinpass"
                ProcessToken.GetPinPassToken(context, _log)
            Case Else
                ' Any other type value ends the request with a plain Exception, and no token
                ' is written.
                Throw New Exception("Token type was not pingrid, pinphrase or pinpass.")
        End Select

    End Sub

    ''' <summary>
    ''' True lets ASP.NET reuse one instance for many requests, so per-request data must not be
    ''' kept in fields.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Private Sub InitialiseLog()

        ' Failures are written to the event log with id 3509 and then rethrown.
        Try

            'setup an event log
            Try
                If EventLog.SourceExists(Core.EventLogs.FenrirexWebServiceAPI) = False Then EventLog.CreateEventSource(Core.EventLogs.FenrirexWebServiceAPI, "Application")
            Catch
                ' Event source setup is optional; carry on so the logfile is still created.
            End Try

            ' _log is Shared, so the file and its opening trace are set up once per
            ' application domain, not once per request.
            If _log Is Nothing Then

                'Use the singleton class to get the logfile object
                _log = Singleton.Instance.GetLogfile(LogfileName, False)

                'Some initial trace information
                _log.AddHeader1("Fenrirex Web Service API")

                ' Logs whether logging is on and where the file is written, to help trace
                ' setup problems.
                _log.AddText("Registry Information:", True)
                _log.AddText("   LoggingEnabled   : " & _log.Enabled.ToString, True)
                _log.AddText("   LoggingFolder    : " & _log.LogFilePath, True)

                _log.AddLineBlank()
                _log.AddLineBlank()

            End If

        Catch ex As Exception
            'need to deal with this here because normal error handler depends on log file to exist - which it doesnt any more.
            EventLog.WriteEntry(Core.EventLogs.FenrirexWebServiceAPI, "An unexpected error occurred initialising the log files." & vbCrLf & ex.Message, EventLogEntryType.Error, 3509)
            Throw

        End Try

    End Sub

End Class
