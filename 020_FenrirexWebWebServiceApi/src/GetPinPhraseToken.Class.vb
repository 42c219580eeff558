Imports System.IO
Imports Fenrirex.Core

 
''' <summary>
''' Handler that always issues a PIN phrase token, without reading the "type" query value.
''' </summary>
Public Class GetPinPhraseToken
    Implements System.Web.IHttpHandler

    Private Const LogfileName As String = "FenrirexGetPinPhraseToken-{0}.log"  'File name of logfile. {0} will have a full date/timestamp put in when used

    Private Shared _log As Logfile  'Logger 

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        ' The log must exist before the header call. A failed setup leaves _log as Nothing,
        ' and the next line throws.
        InitialiseLog()
        _log.AddHeader1("ProcessRequest")

        ProcessToken.GetPinPhraseToken(context, _log)

    End Sub

    ''' <summary>
    ''' A new instance serves each request, but _log is Shared, so all instances still write to
    ''' one log.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Private Sub InitialiseLog()

        ' Setup errors go to the log file if it exists, otherwise to the event log with id 3509,
        ' and are swallowed, so the request carries on.
        Try

            If _log Is Nothing Then

                'Use the singleton class to get the logfile object
                _log = Singleton.Instance.GetLogfile(LogfileName, False)

                'Some initial trace information
                _log.AddHeader1("Fenrirex Web Service API")

                _log.AddText("Registry Information:", True)
                _log.AddText("   LoggingEnabled   : " & _log.Enabled.ToString, True)
                _log.AddText("   LoggingFolder    : " & _log.LogFilePath, True)

                _log.AddLineBlank()
                _log.AddLineBlank()

            End If

            'setup an event log
            If EventLog.SourceExists(Core.EventLogs.FenrirexWebServiceAPI) = False Then EventLog.CreateEventSource(Core.EventLogs.FenrirexWebServiceAPI, "Application")

        Catch ex As Exception
            'need to deal with this here because normal error handler depends on log file to exist - which it may not.
            If _log IsNot Nothing Then
                _log.AddText("An unexpected error occurred initialising the log files." & vbCrLf & ex.Message, True)
            Else
                EventLog.WriteEntry(Core.EventLogs.FenrirexWebServiceAPI, "An unexpected error occurred initialising the log files." & vbCrLf & ex.Message, EventLogEntryType.Error, 3509)
            End If

        End Try

    End Sub

End Class
