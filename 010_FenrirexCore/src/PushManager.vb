' Bridges synchronous callers to the asynchronous PushServer for device pairing, ping, update and
' push authentication. Each call builds a fresh PushServer from the push domain and proxy timeouts
' read from the Singleton settings at that moment. The public methods log their inputs, catch
' failures, write them to the Windows event log and return Nothing or False instead of throwing.
' Push authentications register a CancellationTokenSource in a dictionary keyed by domain, pairing
' id and "AuthenticatePush", so a later push for the same key, CancelPush or CancelPushAll can
' cancel the one in flight. The constructor must run InitialiseLog first because every method
' writes to the log it sets.
Imports System.Text
Imports System.Threading
Imports Fenrirex.Common.Logging
Imports Fenrirex.Push
Imports Fenrirex.Core.Licensing

Public Class PushManager

    ''' <summary>
    ''' The {0} placeholder is not filled in this class; the string goes unformatted to
    ''' Singleton.GetLogfile.
    ''' </summary>
    Private Const LogfileName As String = "PushManager-{0}.log"

    ''' <summary>
    ''' Guards every read and write of _cancellations, because AuthenticateInternalAsync
    ''' continuations and the cancel methods can reach the dictionary from different threads. Being
    ''' Shared, it serialises that work across all PushManager instances.
    ''' </summary>
    Private Shared ReadOnly _cancellationLock As Object = New Object()
    ''' <summary>
    ''' Maps "{domain}/{pairingId}/AuthenticatePush" to the source whose token went to the push in
    ''' flight for that key. There is at most one entry per key, because AuthenticateInternalAsync
    ''' removes and cancels any earlier one before adding its own. Entries for pushes that timed out
    ''' stay until replaced or cancelled, and by then may refer to a disposed source.
    ''' </summary>
    Private _cancellations As New Dictionary(Of String, CancellationTokenSource)
    Private _log As Logfile

    Public Sub New()
        ' Must come before the header below: InitialiseLog assigns _log, and a failure there
        ' throws ApplicationException out of the constructor.
        InitialiseLog()
        _log.AddHeader1("PushManager constructor")
    End Sub

    Public Function AwaitPairConfirmation(host As String,
                                          messageId As String,
                                          serverParameters As KeySetupParameters) As PairResult

        _log.AddHeader1("AwaitPairConfirmation")
        _log.AddText($"Received Values    messageId: {messageId}", True, "AwaitPairConfirmation")

        Try
            Dim globalSettings = Singleton.Instance().GetGlobalSettings()
            Dim processSettings = Singleton.Instance().GetProcessSettings()
            Dim pushDomain = globalSettings.GetPushDomain()

            Dim pushServer = New PushServer(_log, processSettings.PushWebProxyTimeout, processSettings.PushWebProxyPingTimeout)
            ' GetAwaiter().GetResult() blocks this thread until the confirmation arrives and
            ' rethrows any failure unwrapped, so the Catch below sees the original exception
            ' rather than an AggregateException.
            Return pushServer.AwaitConfirmation(host, messageId, pushDomain, serverParameters).GetAwaiter().GetResult()

        Catch ex As Exception
            _log.AddText($"An unexpected error occurred in AwaitPairConfirmation. {ex}", True, "AwaitPairConfirmation")
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"The pairing request could not be processed at this time: {ex.Message}", EventLogEntryType.Error, 4065)
        End Try

        ' Reached only after a failure, so callers get Nothing instead of a PairResult.
        Return Nothing
    End Function

    Public Function FinalisePairValues(host As String,
                                       messageId As String,
                                       valuesData As Dictionary(Of String, String),
                                       sharedKey As Byte()) As String

        _log.AddHeader1("FinalisePairValues")
        _log.AddText($"Received Values    messageId: {messageId}", True, "FinalisePairValues")

        Try
            Dim globalSettings = Singleton.Instance().GetGlobalSettings()
            Dim processSettings = Singleton.Instance().GetProcessSettings()
            Dim pushDomain = globalSettings.GetPushDomain()

            Dim pushServer = New PushServer(_log, processSettings.PushWebProxyTimeout, processSettings.PushWebProxyPingTimeout)
            ' Same blocking pattern as AwaitPairConfirmation; here sharedKey arrives as raw bytes,
            ' whereas the device methods decode it from Base64.
            Return pushServer.FinaliseValues(host, messageId, pushDomain, valuesData, sharedKey).GetAwaiter().GetResult()

        Catch ex As Exception
            _log.AddText($"An unexpected error occurred in FinalisePairValues. {ex}", True, "FinalisePairValues")
            EventLog.WriteEntry(EventLogs.FenrirexServerService, $"The pairing request could not be finalised at this time: {ex.Message}", EventLogEntryType.Error, 4066)
        End Try

        Return Nothing
    End Function

    Public Function PingDevice(device As Device) As Boolean

        _log.AddHeader1("PingDevice")
        ' The device fields are read outside the Try, so a Nothing device throws
        ' NullReferenceException to the caller instead of returning False.
        _log.AddText($"Received Values           PairingId: {device.PairingId}", True, "PingDevice")
        _log.AddText($"                 PushNotificationId: {device.PushNotificationId}", True, "PingDevice")

        Try
            Dim globalSettings = Singleton.Instance().GetGlobalSettings()
            Dim processSettings = Singleton.Instance().GetProcessSettings()
            Dim pushDomain = globalSettings.GetPushDomain()
            Dim mfaLicenceDetails = Singleton.Instance().GetLicenceManager().GetLicenceDetails(LicenceProducts.Mfa)

            Dim pushServer = New PushServer(_log, processSettings.PushWebProxyTimeout, processSettings.PushWebProxyPingTimeout)
            ' The host is resolved per device from its pairing id, unlike the pairing methods,
            ' which receive it from their caller.
            Dim host = CloudConnectionPoint.GetCcpProxyHost(device.PairingId, device)

            _log.AddText($"Calling PingDevice for domain {pushDomain} and host {host}", True, "PingDevice")
            ' SharedKey is stored as Base64; an invalid string makes FromBase64String throw
            ' FormatException, which lands in the Catch and yields False. The MFA licence key is
            ' passed along with the ping.
            Dim result = pushServer.PingDevice(host, device.PairingId, pushDomain, device.PushNotificationId, Convert.FromBase64String(device.SharedKey), mfaLicenceDetails.LicenceKey).GetAwaiter().GetResult()
            _log.AddText($"Returning result: {result}", True, "PingDevice")

            Return result

        Catch pushException As Exception
            _log.AddText($"An unexpected error occurred in PingDevice. {pushException}", True, "PingDevice")
            EventLog.WriteEntry(EventLogs.FenrirexServerService, $"A ping request to a device failed: {pushException.Message}", EventLogEntryType.Error, 4067)
            Return False
        End Try

    End Function

    Public Function UpdateDevice(device As Device, values As Dictionary(Of String, String), silent As Boolean) As Boolean

        _log.AddHeader1("UpdateDevice")
        _log.AddText($"Received Values           PairingId: {device.PairingId}", True, "UpdateDevice")
        _log.AddText($"                 PushNotificationId: {device.PushNotificationId}", True, "UpdateDevice")
        _log.AddText($"                             silent: {silent}", True, "UpdateDevice")

        Try
            Dim globalSettings = Singleton.Instance().GetGlobalSettings()
            Dim processSettings = Singleton.Instance().GetProcessSettings()
            Dim pushDomain = globalSettings.GetPushDomain()
            Dim mfaLicenceDetails = Singleton.Instance().GetLicenceManager().GetLicenceDetails(LicenceProducts.Mfa)

            Dim pushServer = New PushServer(_log, processSettings.PushWebProxyTimeout, processSettings.PushWebProxyPingTimeout)
            Dim host = CloudConnectionPoint.GetCcpProxyHost(device.PairingId, device)

            _log.AddText($"Calling UpdateDevice for domain {pushDomain} and host {host}", True, "UpdateDevice")
            ' Same flow as PingDevice, with the silent flag and the values dictionary handed on
            ' unchanged.
            Dim result = pushServer.UpdateDevice(host, device.PairingId, pushDomain, device.PushNotificationId, Convert.FromBase64String(device.SharedKey), mfaLicenceDetails.LicenceKey, silent, values).GetAwaiter().GetResult()
            _log.AddText($"Returning result: {result}", True, "UpdateDevice")
            Return result

        Catch pushException As Exception
            _log.AddText($"An unexpected error occurred in UpdateDevice. {pushException}", True, "UpdateDevice")
            EventLog.WriteEntry(EventLogs.FenrirexServerService, $"An update request to a device failed: {pushException.Message}", EventLogEntryType.Error, 4068)
            Return False
        End Try

    End Function


    Public Function AuthenticatePush(device As Device,
                                     silent As Boolean,
                                     values As Dictionary(Of String, String)) As PushAuthenticationResult

        _log.AddHeader1("AuthenticatePush")
        _log.AddText($"Received Values           PairingId: {device.PairingId}", True, "AuthenticatePush")
        _log.AddText($"                 PushNotificationId: {device.PushNotificationId}", True, "AuthenticatePush")
        _log.AddText($"                             silent: {silent}", True, "AuthenticatePush")

        Try
            Dim globalSettings = Singleton.Instance().GetGlobalSettings()
            Dim processSettings = Singleton.Instance().GetProcessSettings()
            Dim pushDomain = globalSettings.GetPushDomain()
            Dim mfaLicenceDetails = Singleton.Instance().GetLicenceManager().GetLicenceDetails(LicenceProducts.Mfa)

            Dim pushServer = New PushServer(_log, processSettings.PushWebProxyTimeout, processSettings.PushWebProxyTimeout)

            _log.AddText($"Calling AuthenticatePush for domain {pushDomain}", True, "AuthenticatePush")
            ' The source lives only for this call: AuthenticateInternalAsync registers it in
            ' _cancellations, and the Using disposes it once the result is back. If the push timed
            ' out, its entry stays registered, so a later cancel can meet a disposed source. That
            ' is why AuthenticateInternalAsync and CancelPushAll catch ObjectDisposedException.
            Using cancellationTokenSource = New CancellationTokenSource()
                ' Blocks until the single device answers. An ApplicationException from
                ' AuthenticateInternalAsync surfaces here unwrapped and is caught below, so the
                ' method returns Nothing.
                Dim result = AuthenticateInternalAsync(pushServer, device, pushDomain, mfaLicenceDetails.LicenceKey, values, silent, cancellationTokenSource).GetAwaiter().GetResult()
                _log.AddText($"Returning result: {result}", True, "AuthenticatePush")

                Return result
            End Using

        Catch pushException As Exception
            _log.AddText($"An unexpected error occurred in AuthenticatePush. {pushException}", True, "AuthenticatePush")
            EventLog.WriteEntry(EventLogs.FenrirexServerService, $"A push request to a device failed: {pushException.Message}", EventLogEntryType.Error, 4069)
        End Try

        Return Nothing
    End Function

    Public Function CancelPush(messageId As String) As Boolean

        _log.AddHeader1("CancelPush")
        _log.AddText($"Received Values           messageId: {messageId}", True, "CancelPush")

        Try
            Dim pushDomain = Singleton.Instance().GetGlobalSettings().GetPushDomain()
            ' Matches the key AuthenticateInternalAsync builds from a device's PairingId, so only
            ' a push whose PairingId equals messageId is found. For example, domain "d" and
            ' messageId "p1" give "d/p1/AuthenticatePush".
            Dim queryKey = $"{pushDomain}/{messageId}/AuthenticatePush"

            SyncLock _cancellationLock
                Dim cancellation As CancellationTokenSource = Nothing

                ' The entry is removed even when it was already cancelled, and True is returned
                ' only when this call itself signals the cancel. If Cancel throws on a disposed
                ' source, the outer Catch handles it and the method returns False.
                If _cancellations.TryGetValue(queryKey, cancellation) Then
                    _cancellations.Remove(queryKey)
                    _log.AddText($"CancelPush is cancelling existing request for key: {queryKey}", True, "CancelPush")

                    If Not cancellation.IsCancellationRequested Then
                        ' A source from AuthenticatePushAllAsync is shared by all of that user's
                        ' device pushes, so this stops every one of them, not just the matching
                        ' device.
                        cancellation.Cancel()
                        Return True
                    End If
                End If
            End SyncLock

        Catch pushException As Exception
            _log.AddText($"An unexpected error occurred in AuthenticatePush. {pushException}", True, "CancelPush")
            EventLog.WriteEntry(EventLogs.FenrirexServerService, $"An exception occurred cancelling a device push: {pushException.Message}", EventLogEntryType.Error, 4306)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Cancels the registered push of each enabled, paired device of the account and reports
    ''' whether at least one cancel was signalled.
    ''' </summary>
    Public Function CancelPushAll(accountName As String) As Boolean

        _log.AddHeader1("CancelPushAll")
        _log.AddText($"Received Values           accountName: {accountName}", True, "CancelPushAll")

        Dim success As Boolean = False

        Try
            Dim pushDomain = Singleton.Instance().GetGlobalSettings().GetPushDomain()

            _log.AddText($"Loading user for account {accountName}", True, "CancelPushAll")
            Dim user As New User(accountName)
            ' Reloads protected data on every call, unlike AuthenticatePushAllAsync, which loads
            ' it only when LoadedProtected is False.
            user.LoadProtected()

            _log.AddText($"Loading devices for user.", True, "CancelPushAll")

            ' The query is deferred, so Count and For Each each re-evaluate it. The filter matches
            ' the one in AuthenticatePushAllAsync, so the same keys are rebuilt here.
            Dim onlineDevices = user.Devices.Where(Function(d) d.Enabled AndAlso d.PairingId IsNot Nothing)
            _log.AddText($"Found {onlineDevices.Count} valid devices for user.", True, "CancelPushAll")

            For Each device In onlineDevices
                Dim queryKey = $"{pushDomain}/{device.PairingId}/AuthenticatePush"

                SyncLock _cancellationLock
                    Dim cancellation As CancellationTokenSource = Nothing

                    ' Each device gets its own lock pass. An ObjectDisposedException is caught per
                    ' device so the loop goes on. With three devices pushed together under one
                    ' shared source, the first key cancels it; the other two entries are removed
                    ' but skipped because cancellation is already requested, and success stays
                    ' True.
                    If _cancellations.TryGetValue(queryKey, cancellation) Then
                        _cancellations.Remove(queryKey)
                        _log.AddText($"CancelPushAll is cancelling existing request for key: {queryKey}", True, "CancelPushAll")

                        If Not cancellation.IsCancellationRequested Then
                            Try
                                cancellation.Cancel()
                                success = True
                            Catch disposedException As ObjectDisposedException
                                _log.AddText($"Existing request for key {queryKey} had already finished.", True, "CancelPushAll")
                            End Try
                        End If
                    End If
                End SyncLock
            Next

        Catch pushException As Exception
            _log.AddText($"An unexpected error occurred in AuthenticatePush. {pushException}", True, "CancelPushAll")
            EventLog.WriteEntry(EventLogs.FenrirexServerService, $"An exception occurred cancelling all device pushes: {pushException.Message}", EventLogEntryType.Error, 4307)
        End Try

        Return success
    End Function

    Private Sub InitialiseLog()

        Try
            ' Registering the FenrirexCore source under the Application log lets the later
            ' EventLog.WriteEntry calls for that source succeed.
            If Not EventLog.SourceExists(EventLogs.FenrirexCore) Then
                EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
            End If

            ' _log is assigned once per instance, and the header and folder line are written only
            ' at that time.
            If _log Is Nothing Then
                _log = Singleton.Instance().GetLogfile(LogfileName, False)
                _log.AddHeader1("Push Manager Log")
                _log.AddText($"   LoggingFolder    : {_log.LogFilePath}", True, "InitialiseLog")
                _log.AddLineBlank()
            End If

        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, $"An unexpected error occurred initialising the push log file.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 4073)
            ' Rethrown so construction fails rather than leaving _log as Nothing, since every
            ' method writes to it without a check.
            Throw New ApplicationException("An unexpected error occurred initialising the log file.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the push to every enabled, paired device of the user at once, returns the first result
    ''' that completes normally, then cancels the rest.
    ''' </summary>
    Public Async Function AuthenticatePushAllAsync(user As User, values As Dictionary(Of String, String), silent As Boolean) As Task(Of PushAuthenticationResult)

        _log.AddHeader1("AuthenticatePushAllAsync")
        _log.AddText($"Received Values                  user: {user}", True, "AuthenticatePushAllAsync")
        _log.AddText($"                               silent: {silent}", True, "AuthenticatePushAllAsync")

        Try
            Dim globalSettings = Singleton.Instance().GetGlobalSettings()
            Dim processSettings = Singleton.Instance().GetProcessSettings()
            Dim pushDomain = globalSettings.GetPushDomain()
            Dim licenceManager = Singleton.Instance().GetLicenceManager()
            Dim mfaLicenceDetails = licenceManager.GetLicenceDetails(LicenceProducts.Mfa)

            ' Protected data is loaded only if the caller has not already done so.
            If Not user.LoadedProtected Then
                _log.AddText($"Loading protected data for {user}", True, "AuthenticatePushAllAsync")
                user.LoadProtected()
            End If

            _log.AddText($"Loading devices for user.", True, "AuthenticatePushAllAsync")

            Dim onlineDevices = user.Devices.Where(Function(d) d.Enabled AndAlso d.PairingId IsNot Nothing)
            _log.AddText($"Found {onlineDevices.Count} valid devices for user.", True, "AuthenticatePushAllAsync")

            ' Count re-runs the query. Nothing is returned both here and after failures, so
            ' callers cannot tell "no devices" from an error by the result alone.
            If onlineDevices.Count = 0 Then
                _log.AddText($"No online devices found. Returning empty result.", True, "AuthenticatePushAllAsync")
                Return Nothing
            End If

            Dim pushServer = New PushServer(_log, processSettings.PushWebProxyTimeout, processSettings.PushWebProxyTimeout)

            ' Try to remove latency from original call. Allows server time to receive previous pong.
            Dim exampleHost = CloudConnectionPoint.GetCcpProxyHost("", onlineDevices(0))
            ' The host comes from the first online device, using an empty pairing id. The location
            ' lookup is awaited before any push starts, and it receives the same values dictionary
            ' that every device task is given afterwards.
            Await pushServer.AddLocationFromIpAddressAsync(exampleHost, pushDomain, values).ConfigureAwait(False)

            Dim authenticationTasks = New List(Of Task(Of PushAuthenticationResult))()
            ' One source is shared by all device tasks, so AuthenticateInternalAsync registers it
            ' under every device's key. Cancelling through any of those keys, or the Cancel below,
            ' stops all of them.
            Dim taskCancellationSource = New CancellationTokenSource()

            Try
                For Each device In onlineDevices
                    ' Each task starts at once. AuthenticateInternalAsync rethrows every exception
                    ' as ApplicationException, so a superseded, cancelled or failed push shows up
                    ' as a Faulted task rather than a Canceled one.
                    authenticationTasks.Add(AuthenticateInternalAsync(pushServer, device, pushDomain, mfaLicenceDetails.LicenceKey, values, silent, taskCancellationSource))
                Next

                ' WhenAny also returns a task that faulted or was cancelled, so such tasks are
                ' skipped while other devices are still pending. If every task fails, reading
                ' Result on the last one throws an AggregateException, which is handled by the
                ' first Catch below.
                Dim completedTask = Await Task.WhenAny(authenticationTasks.ToArray()).ConfigureAwait(False)
                ' Trace with three devices: the first finished task faulted, so it is removed
                ' (count 3 to 2) and WhenAny waits again. The next task ran to completion, so the
                ' loop ends. A completed result wins even if its TimedOut flag is set.
                Do While completedTask.Status <> TaskStatus.RanToCompletion AndAlso authenticationTasks.Count > 1
                    authenticationTasks.Remove(completedTask)
                    completedTask = Await Task.WhenAny(authenticationTasks.ToArray()).ConfigureAwait(False)
                Loop
                authenticationTasks.Remove(completedTask)
                _log.AddText($"A push authentication task completed with result {completedTask.Result}.", True, "AuthenticatePushAllAsync")
                ' Clearing the list only drops the references to the losing tasks, which are still
                ' running; the Cancel below is what stops them.
                authenticationTasks.Clear()

                _log.AddText("Signalling cancel on the cancellation token source.", True, "AuthenticatePushAllAsync")
                ' Running tasks observe this through the token each one passed to
                ' PushServer.AuthenticatePush.
                If Not taskCancellationSource.IsCancellationRequested Then taskCancellationSource.Cancel()

                _log.AddText("Returning push authentication result.", True, "AuthenticatePushAllAsync")
                Return completedTask.Result

            Finally
                ' The shared source is disposed even on success, while losing tasks may still be
                ' unwinding. Their entries in _cancellations can therefore hold a disposed source,
                ' which the ObjectDisposedException catches elsewhere handle.
                If taskCancellationSource IsNot Nothing Then
                    taskCancellationSource.Dispose()
                End If
            End Try

        Catch aggregateException As AggregateException
            ' Collects every inner failure, one line each, so the event log entry lists the
            ' failure of each device.
            Dim exMessage = New StringBuilder
            Dim exToString = New StringBuilder

            For Each ex In aggregateException.InnerExceptions
                exMessage.AppendLine(ex.Message)
                exToString.AppendLine(ex.ToString)
            Next

            _log.AddText($"An unexpected aggregate error occurred in AuthenticatePush. {exToString}", True, "AuthenticatePushAllAsync")
            EventLog.WriteEntry(EventLogs.FenrirexServerService, $"A push request to a device failed: {exMessage.ToString()}", EventLogEntryType.Error, 4072)

        Catch pushException As Exception
            _log.AddText($"An unexpected error occurred in AuthenticatePush. {pushException}", True, "AuthenticatePushAllAsync")
            EventLog.WriteEntry(EventLogs.FenrirexServerService, $"A push request to a device failed: {pushException.Message}", EventLogEntryType.Error, 4071)
        End Try

        _log.AddText($"Returning empty push authentication result.", True, "AuthenticatePushAllAsync")
        Return Nothing
    End Function

    ''' <summary>
    ''' Registers the given source under this device's key, sends one push with that source's token,
    ''' and unregisters the source when the answer did not time out.
    ''' </summary>
    Private Async Function AuthenticateInternalAsync(pushServer As PushServer,
                                                     device As Device,
                                                     domain As String,
                                                     accessKey As String,
                                                     values As Dictionary(Of String, String),
                                                     silent As Boolean,
                                                     cancellationTokenSource As CancellationTokenSource) As Task(Of PushAuthenticationResult)

        _log.AddHeader2("AuthenticateInternalAsync")
        _log.AddText($"Received Values           PairingId: {device.PairingId}", True, "AuthenticateInternalAsync")
        _log.AddText($"                             domain: {domain}", True, "AuthenticateInternalAsync")
        _log.AddText($"                                tag: {device.PushNotificationId}", True, "AuthenticateInternalAsync")
        _log.AddText($"                          accesskey: {If(String.IsNullOrEmpty(accessKey), "", "********")}", True, "AuthenticateInternalAsync")
        _log.AddText($"                             silent: {silent}", True, "AuthenticateInternalAsync")

        ' Same key format that CancelPush and CancelPushAll rebuild.
        Dim queryKey As String = $"{domain}/{device.PairingId}/AuthenticatePush"

        Try
            SyncLock _cancellationLock
                Dim cancellation As CancellationTokenSource = Nothing

                ' A newer push for the same key supersedes the older one: the old source is
                ' removed and cancelled first, which also keeps the Add below from meeting a
                ' duplicate key. Cancel can throw ObjectDisposedException when the older caller
                ' has already disposed its source.
                If _cancellations.TryGetValue(queryKey, cancellation) Then
                    _cancellations.Remove(queryKey)
                    _log.AddText($"AuthenticateInternalAsync is cancelling existing request for key: {queryKey}", True, "AuthenticateInternalAsync")

                    If Not cancellation.IsCancellationRequested Then
                        Try
                            cancellation.Cancel()
                        Catch disposedException As ObjectDisposedException
                            _log.AddText($"Existing request for key {queryKey} had already finished.", True, "AuthenticateInternalAsync")
                        End Try
                    End If
                End If

                _cancellations.Add(queryKey, cancellationTokenSource)

            End SyncLock
        Catch cancelException As Exception
            ' Registration failures are only logged; the push still goes out, but it then cannot
            ' be cancelled through _cancellations.
            _log.AddText($"Exception occurred in AuthenticateInternal cancelling or adding key {queryKey}. Code will continue. {cancelException}", True, "AuthenticateInternalAsync")
        End Try

        Try
            _log.AddText($"Getting cloud connection point host", True, "AuthenticateInternalAsync")
            Dim host = CloudConnectionPoint.GetCcpProxyHost(device.PairingId, device)

            _log.AddText($"Calling PushServer AuthenticatePush for host {host}", True, "AuthenticateInternalAsync")
            Dim result = Await pushServer.AuthenticatePush(host, device.PairingId, domain, device.PushNotificationId, Convert.FromBase64String(device.SharedKey), accessKey, silent, values, cancellationTokenSource.Token).ConfigureAwait(False)

            _log.AddText($"Received PushServer AuthenticatePush response", True, "AuthenticateInternalAsync")

            ' A timed out push keeps its entry, so the cancel methods can still find it and the
            ' next push for this key can replace it.
            If Not result.TimedOut Then
                _log.AddText($"Removing cancellation for result: {result}", True, "AuthenticateInternalAsync")
                SyncLock _cancellationLock
                    Dim registered As CancellationTokenSource = Nothing
                    ' The identity check keeps this older call from removing a newer call's
                    ' source, registered under the same key after this push started.
                    If _cancellations.TryGetValue(queryKey, registered) AndAlso registered Is cancellationTokenSource Then
                        _cancellations.Remove(queryKey)
                    End If
                End SyncLock
            End If

            _log.AddText($"Returning AuthenticatePush result: {result}", True, "AuthenticateInternalAsync")
            Return result
        Catch ex As Exception
            _log.AddText($"Exception occurred calling pushServer.AuthenticatePush. {ex}", True, "AuthenticateInternalAsync")
            ' Wrapping turns every failure, cancellation included, into ApplicationException.
            ' Callers of the task see it as faulted, and AuthenticatePush receives it from
            ' GetResult.
            Throw New ApplicationException($"Exception occurred calling pushServer.AuthenticatePush. {ex.Message}", ex)
        End Try
    End Function

End Class
