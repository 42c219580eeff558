''' <summary>
''' Writes the parts' events through System.Diagnostics.EventLog: a message, its event data as
''' "name: value" lines under it, and the user's SID as the entry's raw data.
''' </summary>
Public Class EventLog

    Private ReadOnly _log As Diagnostics.EventLog

    Public Sub New(log As Diagnostics.EventLog)
        _log = log
    End Sub

    Public Sub WriteEntry(message As String, type As EventLogEntryType, eventId As Integer, Optional data As EventData = Nothing)
        _log.WriteEntry(Compose(message, data), type, eventId)
    End Sub

    Public Shared Sub WriteEntry(source As String, message As String, type As EventLogEntryType, eventId As Integer, Optional sid As Byte() = Nothing, Optional data As EventData = Nothing)
        Diagnostics.EventLog.WriteEntry(source, Compose(message, data), type, eventId, 0, sid)
    End Sub

    Public Shared Function SourceExists(source As String) As Boolean
        Return Diagnostics.EventLog.SourceExists(source)
    End Function

    Public Shared Sub CreateEventSource(source As String, logName As String)
        Diagnostics.EventLog.CreateEventSource(source, logName)
    End Sub

    ''' <summary>The messages of all the exceptions inside ex, a line each.</summary>
    Public Shared Function FlattenMessageText(ex As AggregateException) As String
        Return String.Join(Environment.NewLine, ex.Flatten().InnerExceptions.Select(Function(inner) inner.Message))
    End Function

    Private Shared Function Compose(message As String, data As EventData) As String
        If data Is Nothing OrElse data.Count = 0 Then Return message
        Return message & Environment.NewLine & String.Join(Environment.NewLine, data.Select(Function(item) item.Key & ": " & item.Value))
    End Function

End Class

''' <summary>Named values written with an event.</summary>
Public Class EventData
    Inherits Dictionary(Of String, String)

    Public Sub AddDomain(realm As String)
        Me("Domain") = realm
    End Sub

End Class
