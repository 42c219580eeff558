''' <summary>
''' Keeps one shared instance per process that caches Logfile objects by name and configures them
''' from a ProcessSettings. Instance creates the object on first use from default ProcessSettings.
''' Initialise replaces it with one built from the given settings, so calling it before the first
''' use decides which settings new log files get. Replacing the instance also drops the log cache,
''' since _logs belongs to the old object. The same _lock guards both instance creation and the log
''' cache.
''' </summary>
Public Class Singleton
	Private Shared _instance As Singleton = Nothing
	Private Shared ReadOnly _lock As New Object()

	Private Shared _lastUpdate As Date
	Private _logs As Dictionary(Of String, Logfile)
	Private _developmentMode As Boolean
	Private _processSettings As ProcessSettings

	Public Sub New(processSettings As ProcessSettings)
		_processSettings = processSettings
		Try
			If EventLog.SourceExists(EventLogs.FenrirexCore) = False Then
				EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
			End If

			_developmentMode = Debugger.IsAttached

			If _developmentMode Then
				EventLog.WriteEntry(EventLogs.FenrirexCore, "Fenrirex is running in development mode.",
								   EventLogEntryType.Warning, 2527)
			End If

			_lastUpdate = Nothing

		Catch exp As Exception
			' Startup errors are logged instead of thrown, so construction still returns an
			' instance.
			EventLog.WriteEntry(EventLogs.FenrirexCore, $"An exception occurred initialising shared memory.{Environment.NewLine}{exp}",
							   EventLogEntryType.Error, 3537)
		End Try
	End Sub

	Public Shared Function Instance() As Singleton
		SyncLock _lock
			If _instance Is Nothing Then
				_instance = New Singleton(New ProcessSettings())
			End If

			Return _instance
		End SyncLock
	End Function

	Public Shared Sub Initialise(settings As ProcessSettings)
		SyncLock _lock
			_instance = New Singleton(settings)
		End SyncLock
	End Sub

	Public Function GetLogfile(logFileName As String, Optional overwrite As Boolean = False) As Logfile
		SyncLock _lock
			If _logs Is Nothing Then
				_logs = New Dictionary(Of String, Logfile)()
			End If

			Dim logEntry As Logfile = Nothing

			_logs.TryGetValue(logFileName, logEntry)

			If logEntry Is Nothing Then

				' With no logging folder, a parameterless Logfile is used. Otherwise logFileName
				' serves as a format string whose {0} receives the unpadded year, month, day,
				' hour, minute and second digits.
				If String.IsNullOrEmpty(_processSettings.LoggingFolder) Then
					logEntry = New Logfile()
				Else
					Dim timestamp = DateTime.Now
					Dim fullPath As String = String.Format(logFileName,
					   String.Format("{0}{1}{2}{3}{4}{5}", timestamp.Year, timestamp.Month, timestamp.Day, timestamp.Hour, timestamp.Minute, timestamp.Second))

					logEntry = New Logfile(fullPath, _processSettings.LoggingFolder, _processSettings.LoggingEnabled, overwrite)
					logEntry.SafeLog = True
				End If

				logEntry.AddVersion()
				' The cache is keyed by the unformatted name, so later calls return this same
				' file, and overwrite only takes effect on the first call.
				_logs.Add(logFileName, logEntry)
			End If

			Return logEntry
		End SyncLock
	End Function
End Class
