''' <summary>
''' Holds the timeouts, domain server lists and logging options for one kind of process, filled in
''' when the object is constructed. The constructor makes sure the event log source exists and
''' applies SetDefaults. It then takes a product key and a policy key from GetRegistryPaths and runs
''' the loaders the process type calls for against each key. Every loader overwrites only the
''' properties whose registry values read and pass its checks, so anything else keeps its default.
''' Loader errors are written to the event log as warnings rather than thrown, so construction
''' always finishes.
''' </summary>
Public Class ProcessSettings

#Region "Properties"
	Public Property RadiusInteropTimeout As TimeSpan
	Public Property AuthenticationChannelTimeout As TimeSpan
	Public Property LicenceChannelTimeout As TimeSpan
	Public Property DomainControllerRefreshTime As TimeSpan
	Public Property DomainAccessTimeout As TimeSpan
	Public Property PushWebProxyTimeout As TimeSpan
	Public Property PushWebProxyPingTimeout As TimeSpan

	Public Property DomainGCs As String()
	Public Property DomainDCs As String()
	Public Property LoggingEnabled As Boolean
	Public Property LoggingFolder As String = String.Empty
	Public Property ProgramFolder As String = String.Empty
	''' <summary>
	''' Assigned only by the constructor through its backing field, so it always matches the
	''' registry paths that were read.
	''' </summary>
	Public ReadOnly Property ProcessType As ProcessType

#End Region

#Region "Constructors"

	Public Sub New()
		' With no argument, the settings are loaded as for an AuthenticationServer process.
		Me.New(ProcessType.AuthenticationServer)
	End Sub

	Public Sub New(ByVal [type] As ProcessType)
		_ProcessType = [type]

		' The source has to exist before any loader below calls EventLog.WriteEntry.
		If EventLog.SourceExists(EventLogs.FenrirexCore) = False Then
			EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
		End If

		'load defaults
		SetDefaults()

		' Item1 is the product key and Item2 the policy key; both can be Nothing.
		Dim paths = GetRegistryPaths([type])

		If String.IsNullOrEmpty(paths.Item1) = False Then

			LoadProgramFolderSettings(paths.Item1)
			LoadLoggingSettings(paths.Item1)

			' For an ExchangeAgent, the product key supplies program folder, logging and policy
			' values, and its policy key then supplies logging values only.
			If [type] = ProcessType.AuthenticationServer Or [type] = ProcessType.AdfsAgent Or [type] = ProcessType.ExchangeAgent Then
				LoadPolicyInfo(paths.Item1)
			End If
		End If

		If String.IsNullOrEmpty(paths.Item2) = False Then
			' LoggingEnabled is only ever set to True by the loader, so enabling logging in either
			' key turns it on. A non-empty LoggingFolder from the policy key replaces the one read
			' from the product key.
			If [type] <> ProcessType.WindowsDesktopAgent Then
				LoadLoggingSettings(paths.Item2)
			End If

			If [type] = ProcessType.WindowsDesktopAgent Or [type] = ProcessType.DomainControllerAgent Then
				LoadPolicyInfo(paths.Item2)
			End If
		End If

	End Sub

	''' <summary>
	''' Returns (product key, policy key). AuthenticationServer has no policy key, and an unlisted
	''' type gives (Nothing, Nothing), so the constructor then loads nothing beyond the defaults.
	''' </summary>
	Public Function GetRegistryPaths(ByVal [type] As ProcessType) As (String, String)
		Dim primary As String = Nothing, secondary As String = Nothing

		Select Case [type]
			Case ProcessType.AuthenticationServer
				primary = "SOFTWARE\Fenrirex\Authentication Server"
				secondary = Nothing

			Case ProcessType.AdfsAgent
				primary = "SOFTWARE\Fenrirex\ADFS Agent"
				secondary = "SOFTWARE\Policies\Fenrirex\ADFS Agent"

			Case ProcessType.DomainControllerAgent
				primary = "SOFTWARE\Fenrirex\Domain Controller Agent"
				secondary = "SOFTWARE\Policies\Fenrirex\Domain Controller Agent"

			Case ProcessType.ExchangeAgent
				primary = "SOFTWARE\Fenrirex\Exchange Agent"
				secondary = "SOFTWARE\Policies\Fenrirex\Exchange Agent"

			Case ProcessType.WindowsDesktopAgent
				primary = "SOFTWARE\Fenrirex\Windows Desktop Agent"
				secondary = "SOFTWARE\Policies\Fenrirex\Windows Desktop Agent"
		End Select

		Return (primary, secondary)
	End Function

	''' <summary>
	''' Nothing in the server lists means that no servers were configured.
	''' </summary>
	Private Sub SetDefaults()
		DomainGCs = Nothing
		DomainDCs = Nothing

		RadiusInteropTimeout = TimeSpan.FromSeconds(150)
		AuthenticationChannelTimeout = TimeSpan.FromSeconds(30)
		LicenceChannelTimeout = TimeSpan.FromSeconds(120)

		RadiusInteropTimeout = TimeSpan.FromSeconds(150)
		DomainControllerRefreshTime = TimeSpan.FromMinutes(60)
		DomainAccessTimeout = TimeSpan.FromSeconds(15)
		PushWebProxyTimeout = TimeSpan.FromSeconds(120)
		PushWebProxyPingTimeout = TimeSpan.FromSeconds(15)
	End Sub

	Private Sub LoadProgramFolderSettings(path As String)
		Dim reg As New Registry(path)

		' Cleared before reading, so a failed or empty read leaves ProgramFolder empty rather than
		' stale.
		ProgramFolder = ""

		Try
			Dim temp = reg.GetValue("ProgramFolder", Microsoft.Win32.RegistryValueKind.String, Nothing).ToString()

			If String.IsNullOrEmpty(temp) = False Then ProgramFolder = Common.PathWithSlash(temp)

		Catch exp As Exception
			EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred loading program folder values. {exp}",
							  EventLogEntryType.Warning, 2540)
		End Try

	End Sub

	Private Sub LoadLoggingSettings(path As String)
		Dim reg As New Registry(path)

		Try
			' The null-conditional keeps a missing value from throwing, and LoggingFolder keeps
			' its current value.
			Dim temp = reg.GetValue("LoggingFolder", Microsoft.Win32.RegistryValueKind.String, Nothing)?.ToString()

			If String.IsNullOrEmpty(temp) = False Then LoggingFolder = temp

			' A non-zero DWord converts to True, and CBool(Nothing) is False. Either value name
			' can enable logging, but nothing here switches it back off.
			Dim loggingEnabled1 = CBool(reg.GetValue("LoggingEnabled", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
			Dim loggingEnabled2 = CBool(reg.GetValue("EnableDebugLogging", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
			If loggingEnabled1 OrElse loggingEnabled2 Then LoggingEnabled = True

		Catch exp As Exception
			' Read failures under a policy key are not reported, because policy keys are often
			' absent.
			If path.Contains("Policies") = False Then
				EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred loading logging values. {exp}",
							  EventLogEntryType.Warning, 2538)
			End If
		End Try

	End Sub

	Private Sub LoadPolicyInfo(ByVal path As String)

		Dim reg As New Registry(path)

		' If the key is missing, every policy-driven property keeps its current value.
		If reg.KeyPathExists = True Then

			Dim refreshMinutes As Integer = Nothing,
				radiusSeconds As Integer = Nothing,
				pushSeconds As Integer = Nothing,
				accessSeconds As Integer = Nothing

			Try
				Dim temp = reg.GetValue("DomainGCs", Microsoft.Win32.RegistryValueKind.String, Nothing).ToString()
				Dim tempList As New List(Of String)

				' Entries are trimmed, lower-cased and de-duplicated, e.g. "
				' GC1.Example.com,gc1.example.com ," yields only "gc1.example.com"; empty pieces
				' are skipped.
				For Each dns In temp.Split(","c)
					Dim item = dns.Trim().ToLower()

					If String.IsNullOrEmpty(item) = False AndAlso tempList.Contains(item) = False Then
						If Common.IsValidDnsName(item) Then
							tempList.Add(item)
						Else
							EventLog.WriteEntry(EventLogs.FenrirexCore, $"Invalid DNS entry for DomainGCs in registry: {item}",
										   EventLogEntryType.Warning, 2546)
						End If
					End If
				Next

				' The array is replaced only when at least one valid name was found; otherwise it
				' keeps its previous value.
				If tempList.Count > 0 Then
					DomainGCs = tempList.ToArray()
				End If

			Catch exp As Exception
				EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred loading Global Catalog values. {exp}",
							  EventLogEntryType.Warning, 2534)
			End Try

			Try
				Dim temp = reg.GetValue("DomainDCs", Microsoft.Win32.RegistryValueKind.String, Nothing).ToString()
				Dim tempList As New List(Of String)

				For Each dns In temp.Split(","c)
					Dim item = dns.Trim().ToLower()

					If String.IsNullOrEmpty(item) = False AndAlso tempList.Contains(item) = False Then
						If Common.IsValidDnsName(item) Then
							tempList.Add(item.ToLower())
						Else
							EventLog.WriteEntry(EventLogs.FenrirexCore, $"Invalid DNS entry for DomainDCs in registry: {item}",
										   EventLogEntryType.Warning, 2537)
						End If
					End If
				Next

				If tempList.Count > 0 Then
					DomainDCs = tempList.ToArray()
				End If


			Catch exp As Exception
				EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred loading Domain Controller values. {exp}",
							  EventLogEntryType.Warning, 2535)
			End Try

			Try
				' -1 leaves the current refresh time untouched, 0 maps to 60 minutes, and anything
				' above 9999 is capped, e.g. 20000 becomes 9999 minutes.
				refreshMinutes = CInt(reg.GetValue("DomainControllerRefreshTime", Microsoft.Win32.RegistryValueKind.DWord, 60))

				If refreshMinutes <> -1 Then

					If refreshMinutes = 0 Then
						'set default value of 60 minutes
						refreshMinutes = 60

					ElseIf refreshMinutes > 9999 Then
						'cap at 9999 minutes
						refreshMinutes = 9999

					End If

					DomainControllerRefreshTime = TimeSpan.FromMinutes(refreshMinutes)
				End If

			Catch exp As Exception
				EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred determining the Domain Controller Refresh Time. {exp}",
							  EventLogEntryType.Warning, 2536)
			End Try

			Try
				'radius interop timeout in seconds. Default of 150, if value is -1 default is used
				radiusSeconds = CInt(reg.GetValue("RadiusInteropTimeout", Microsoft.Win32.RegistryValueKind.DWord, 150))
				' Same scheme in seconds: 0 becomes 150 s and 12000 becomes 9999 s.
				If radiusSeconds <> -1 Then

					If radiusSeconds = 0 Then
						'set default value of 150 seconds
						radiusSeconds = 150

					ElseIf radiusSeconds > 9999 Then
						'cap at 9999 seconds
						radiusSeconds = 9999

					End If

					RadiusInteropTimeout = TimeSpan.FromSeconds(radiusSeconds)

				End If
			Catch exp As Exception
				EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred determining the RadiusInterop Timeout. {exp}",
							  EventLogEntryType.Warning, 2497)
			End Try

			Try
				'web proxy timeout in seconds. Default of 120, if value is -1 default is used
				pushSeconds = CInt(reg.GetValue("PushWebProxyTimeout", Microsoft.Win32.RegistryValueKind.DWord, 120))
				' Same scheme again: 0 becomes 120 s, larger values are capped at 9999 s, and -1
				' keeps the current value.
				If pushSeconds <> -1 Then

					If pushSeconds = 0 Then
						'set default value of 120 seconds
						pushSeconds = 120

					ElseIf pushSeconds > 9999 Then
						'cap at 9999 seconds
						pushSeconds = 9999

					End If

					PushWebProxyTimeout = TimeSpan.FromSeconds(pushSeconds)

				End If
			Catch exp As Exception
				EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred determining the PushWebProxy Timeout. {exp}",
							  EventLogEntryType.Warning, 2497)
			End Try

			Try
				accessSeconds = CInt(reg.GetValue("DomainAccessTimeout", Microsoft.Win32.RegistryValueKind.DWord, 15))
				If accessSeconds <> -1 Then

					' Values above 120 are clamped, e.g. 300 gives 120 s; any other value except
					' -1 is used as given.
					If accessSeconds > 120 Then
						'set max value of 120 seconds
						DomainAccessTimeout = TimeSpan.FromSeconds(120)
					Else
						DomainAccessTimeout = TimeSpan.FromSeconds(accessSeconds)
					End If
				End If

			Catch exp As Exception
				EventLog.WriteEntry(EventLogs.FenrirexCore, $"An error occurred determining the Domain Access Timeout. {exp}",
							  EventLogEntryType.Warning, 2537)
			End Try
		End If

	End Sub

#End Region

End Class
