Imports System.[Data]
Imports System.ServiceModel
Imports Fenrirex.Core
Imports Fenrirex.WinDLA.Directory
Imports System.Environment
Imports System.Threading.Tasks
Imports System.Web

''' <summary>
''' One service object handles every client call, and WCF runs those calls one at a time. The
''' _authenticate instance and the logging calls below are therefore shared across all callers but
''' never run by two requests at once. A slow blocking call, such as the GetAwaiter().GetResult()
''' waits further down, holds up every other request until it finishes.
''' </summary>
<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Single, InstanceContextMode:=InstanceContextMode.Single)>
Public Class DesktopLoginAgentHost
    Implements IFenrirexWinDLA

    ''' <summary>
    ''' Created once in the constructor and reused by every operation for the lifetime of the single
    ''' service instance. It handles local account checks, online and offline authentication, token
    ''' and challenge retrieval, password storage and grid rendering.
    ''' </summary>
    Private _authenticate As Authenticate

    Public Sub New()
        ' Must be assigned before any operation runs, because each method dereferences
        ' _authenticate without a null check.
        _authenticate = New Authenticate()
        Log.AddHeader1("New Windows Desktop Logon Agent Host.")
    End Sub

    ''' <summary>
    ''' Returns the PINpass minimum PIN length from the shared global settings. It has no per-user
    ''' lookup. Any failure while reading the settings, including a failure inside the Directory
    ''' singleton, makes it return 4 instead of throwing back to the WCF client.
    ''' </summary>
    Public Function GetMinimumPINPassPinCodeLength() As Integer Implements IFenrirexWinDLA.GetMinimumPINPassPinCodeLength
        Log.AddHeader1("GetMinimumPINPassPinCodeLength")
        Dim returnValue As Integer

        Try
            Log.AddText("Getting global settings.", True)
            ' Reads the settings through the shared Directory singleton, so every operation sees
            ' the same policy object, not a per-call copy built here.
            Dim gpoSettings = Directory.Singleton.Instance().GetGlobalSettings()
            Log.AddText($"GetMinimumPINPassPinCodeLength = {gpoSettings.PinPassPINMinLength}", True)
            returnValue = gpoSettings.PinPassPINMinLength

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetMinimumPINPassPinCodeLength.{NewLine}{ex}. Return default value [4]", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred in GetMinimumPINPassPinCodeLength.{NewLine}{ex.Message}", EventLogEntryType.Error, 3886)
            ' This fallback is the only value returned on error, so a caller cannot tell a real
            ' policy of 4 from a failed read.
            returnValue = 4
        End Try

        Log.AddText($"Returning GetMinimumPINPassPinCodeLength: {returnValue.ToString()}", True)
        Log.AddText("GetMinimumPINPassPinCodeLength complete.", True)
        Log.AddLineBlank()
        Return returnValue
    End Function


    ''' <summary>
    ''' Resolves the minimum PINgrid pattern size in squares. A global value of 6 or 0 is treated as
    ''' "not overridden" and defers to the user's own value. Any other global value wins outright.
    ''' Examples: global 8 returns 8 without loading the user; global 0 with a user value of 9
    ''' returns 9; global 6 with a user value of 0 returns 6.
    ''' </summary>
    Public Function GetMinimumPatternSize(ByVal accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.GetMinimumPatternSize
        Log.AddHeader1("GetMinimumPatternSize")
        Log.AddText("Received values    accountName: " & accountAndDomainName, True)
        Dim userPacket As DLAUser
        Dim returnValue As Integer

        Try
            Log.AddText("Getting global settings", True)
            Dim gpoSettings = Directory.Singleton.Instance().GetGlobalSettings()
            ' Or is not short-circuiting here, but both operands only read a property, so
            ' evaluating both has no side effect.
            If gpoSettings.PinGridMatrixMinNumberOfSquares = 6 Or gpoSettings.PinGridMatrixMinNumberOfSquares = 0 Then

                Log.AddText("Loading DLA user", True)
                ' The user record is loaded only on this branch, so an unknown account only
                ' matters when the global setting defers to the user.
                userPacket = New DLAUser(accountAndDomainName)
                userPacket.Load()
                Log.AddText($"User {userPacket.ToString()} loaded", True)
                Log.AddText($"GetMinimumPatternSize: {userPacket.PinGridMatrixNumberOfSquares}", True)

                ' A user value of 0 means no size has been set for the user, so the method falls
                ' back to the standard 6.
                If userPacket.PinGridMatrixNumberOfSquares = 0 Then
                    returnValue = 6
                Else
                    returnValue = userPacket.PinGridMatrixNumberOfSquares
                End If

            Else
                Log.AddText($"GetMinimumPatternSize: {gpoSettings.PinGridMatrixMinNumberOfSquares}", True)
                returnValue = gpoSettings.PinGridMatrixMinNumberOfSquares
            End If

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetMinimumPatternSize. {ex}. Return default value: 6", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred in GetMinimumPatternSize.{NewLine}{ex.Message}", EventLogEntryType.Error, 3887)
            ' The same fallback of 6 applies when the settings read, the user load or the logging
            ' throws.
            returnValue = 6
        End Try

        Log.AddText($"Returning GetMinimumPatternSize: {returnValue.ToString()}", True)
        Log.AddText("GetMinimumPatternSize complete.", True)
        Log.AddLineBlank()

        Return returnValue
    End Function


    ''' <summary>
    ''' Builds a bit-coded answer telling the caller which credentials must be changed. 1 means a
    ''' PINgrid pattern change is required and 4 means a PINpass PIN change is required, and the two
    ''' can combine. Example: a user enabled for both with both must-change flags set yields 1 + 4 =
    ''' 5. A user with neither yields 0, and any failure returns -1.
    ''' </summary>
    Public Function DetermineChangeTechnology(ByVal accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.DetermineChangeTechnology
        Log.AddHeader1("DetermineChangeTechnology")
        Log.AddText("Received values    accountName: " & accountAndDomainName, True)

        Dim returnValue As Integer
        Try
            Log.AddText("Loading DLA user", True)
            Dim userPacket As DLAUser = New DLAUser(accountAndDomainName)
            userPacket.Load()
            Log.AddText($"User {userPacket.ToString()} loaded", True)
            Log.AddText($"User is provisioned for APL: {userPacket.APL}", True)
            ' The must-change flag counts only when the product is enabled for the user. A
            ' must-change flag on a disabled product adds nothing.
            If userPacket.PinGridEnabled = True Then
                Log.AddText("User is provisioned for PINgrid", True)
                If userPacket.PinGridMIPMustChange = True Then
                    Log.AddText("PINgrid pattern change is required", True)
                    ' returnValue starts at 0, the Integer default, so these additions build a sum
                    ' of independent bits, not a running count.
                    returnValue += 1
                End If
            End If

            If userPacket.PinPassEnabled = True Then
                Log.AddText("User is provisioned for PINpass", True)
                If userPacket.PinPassPINMustChange = True Then
                    Log.AddText("PINpass PIN change is required", True)
                    returnValue += 4
                End If
            End If

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in DetermineChangeTechnology. {ex}. Return error value [-1]", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred in DetermineChangeTechnology.{NewLine}{ex.Message}", EventLogEntryType.Error, 3888)
            ' Returns straight from the Catch, so the closing log lines below are skipped on this
            ' path.
            Return -1
        End Try

        Log.AddText($"Returning DetermineChangeTechnology code: {returnValue}", True)
        Log.AddText("DetermineChangeTechnology complete.", True)
        Log.AddLineBlank()

        Return returnValue
    End Function


    ''' <summary>
    ''' Returns the user's APL value as an Integer. It comes straight from the loaded user record,
    ''' and the three enabled checks only write log lines. When the user cannot be loaded, or any
    ''' other error occurs, it returns 0.
    ''' </summary>
    Public Function GetProvisionedProductPerUser(ByVal accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.GetProvisionedProductPerUser
        Log.AddHeader1("GetProvisionedProductPerUser")
        Log.AddText("Received values    accountName: " & accountAndDomainName, True)

        Dim returnValue As Integer
        Try
            Log.AddText("Loading DLA user", True)
            Dim userPacket As DLAUser = New DLAUser(accountAndDomainName)
            userPacket.Load()
            Log.AddText($"User {userPacket.ToString()} loaded", True)
            Log.AddText($"APL: {userPacket.APL}", True)
            userPacket.ToString()
            If userPacket.PinGridEnabled() = True Then
                Log.AddText("User is provisioned for PINgrid", True)
            End If
            If userPacket.PinPhraseEnabled() = True Then
                Log.AddText("User is provisioned for PINphrase", True)
            End If
            If userPacket.PinPassEnabled() = True Then
                Log.AddText("User is provisioned for PINpass", True)
            End If

            ' The result is APL itself. The PinGrid, PinPhrase and PinPass checks above do not
            ' change it.
            returnValue = userPacket.APL

        Catch ex As Exception
            ' if an unexpected condition arose or the user is not known to Fenrirex. Return 0 to skip all Fenrirex
            Log.AddText($"An unexpected error occurred in GetProvisionedProductPerUser. {ex}. Return default value [0]", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred in GetProvisionedProductPerUser. {NewLine}{ex.Message}", EventLogEntryType.Error, 3889)
            returnValue = 0
        End Try

        Log.AddText($"Returning GetProvisionedProductPerUser: {returnValue}", True)
        Log.AddText("GetProvisionedProductPerUser complete.", True)
        Log.AddLineBlank()

        Return returnValue
    End Function

    ''' <summary>
    ''' Chooses the grid size for a PINgrid pattern change. A global minimum other than 6 or 0 is
    ''' returned as is. Otherwise the user's own square count is used, but only for a user that
    ''' exists and has PINgrid enabled. Example: global 0 with an enabled user whose value is 7
    ''' returns 7, while global 0 with a missing or non-PINgrid user returns 6.
    ''' </summary>
    Public Function GetUserPatternChangeGridSize(ByVal accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.GetUserPatternChangeGridSize
        Log.AddHeader1("GetUserPatternChangeGridSize")
        Log.AddText("Received values    accountName: " & accountAndDomainName, True)

        Dim returnValue As Integer

        Try
            Log.AddText("Getting global settings", True)
            Dim gpoSettings = Directory.Singleton.Instance().GetGlobalSettings()
            If gpoSettings.PinGridMatrixMinNumberOfSquares = 6 Or gpoSettings.PinGridMatrixMinNumberOfSquares = 0 Then

                Log.AddText("Loading DLA user", True)
                Dim userPacket As DLAUser = New DLAUser(accountAndDomainName)
                userPacket.Load()
                Log.AddText($"User {userPacket.ToString()} loaded", True)

                ' Unlike GetMinimumPatternSize, a user value of 0 is not replaced here. An
                ' existing PINgrid user with 0 squares gets 0 back.
                If userPacket.Exists = True AndAlso userPacket.PinGridEnabled = True Then
                    Log.AddText("GetUserPatternChangeGridSize = " & userPacket.PinGridMatrixNumberOfSquares, True)
                    returnValue = userPacket.PinGridMatrixNumberOfSquares
                Else
                    Log.AddText("User doesn't exist or is not a PINgrid enabled user. Returning 6", True)
                    returnValue = 6
                End If 'userpacket.exists
            Else
                Log.AddText("Loading DLA global settings. GetUserPatternChangeGridSize = " & gpoSettings.PinGridMatrixMinNumberOfSquares, True)
                returnValue = gpoSettings.PinGridMatrixMinNumberOfSquares
            End If 'gpoSettings.PinGridMatrixMinNumberOfSquares
        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetUserPatternChangeGridSize. {ex}. Return default value: 6", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred in GetUserPatternChangeGridSize.{NewLine}{ex.Message}", EventLogEntryType.Error, 3890)
            returnValue = 6
        End Try

        Log.AddText("Returning GetUserPatternChangeGridSize: " & returnValue.ToString(), True)
        Log.AddText("GetUserPatternChangeGridSize complete.", True)
        Log.AddLineBlank()
        Return returnValue
    End Function


    ''' <summary>
    ''' Changes a user's PINgrid pattern through the authentication servers and returns a
    ''' ComplexityCheckReturnCodes value as an Integer. The order is an offline check, then local
    ''' length checks, then the server call. Each early exit returns before any server is contacted.
    ''' An exception leaves the initial ServerUnavailable in complexityCode, so callers see that
    ''' code on unexpected failures too.
    ''' </summary>
    Public Function PINgridChangePattern(accountAndDomainName As String, matrixSize As Integer, pattern As String) As Integer Implements IFenrirexWinDLA.PINgridChangePattern
        Log.AddHeader1("PINgridChangePattern")
        Log.AddText($"Received values    accountName     : {accountAndDomainName}", True)
        Log.AddText($"                   matrixSize      : {matrixSize}", True)
        Log.AddText($"                   Pattern         : {Logfile.FormatPassword(pattern, "WinDLA")}", True)

        ' Preset to the failure code so the final Return still produces ServerUnavailable if
        ' anything below throws before a server reply is assigned.
        Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.ServerUnavailable
        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True)
            Dim currentStatus = Directory.Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True)
            ' The shared Directory singleton holds the last known server status. Offline
            ' short-circuits with ServerUnavailable, because a pattern change needs a live server.
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to change PINgird pattern when Offline. Returning ServerUnavailable", True)
                Log.AddLineBlank()
                Return ComplexityCheckReturnCodes.ServerUnavailable
            End If 'currentStatus=0


            ' Test pattern is comply before changing
            Log.AddText("Testing pattern change compliancy.", True)

            ' The pattern string must be at least 10 characters. A null or empty pattern is caught
            ' by the first test, so .Length is never read on Nothing.
            If String.IsNullOrEmpty(pattern) OrElse pattern.Length < 10 Then
                Log.AddText("Pattern entered does not comply to minimum length requirements. Returning InvalidLength", True)
                Log.AddLineBlank()
                Return ComplexityCheckReturnCodes.InvalidLength
            End If


            ' The grid must be at least 6 squares per side. Both length failures share the
            ' InvalidLength code, so the caller cannot tell which one failed.
            If matrixSize < 6 Then
                Log.AddText("Grid size specified does not comply to minimum Grid size requirements. Returning InvalidLength", True)
                Log.AddLineBlank()
                Return ComplexityCheckReturnCodes.InvalidLength
            End If

            Dim changePinTask As Task(Of Tuple(Of ComplexityCheckReturnCodes, AuthenticationServerStatus)) = _authenticate.ChangeUserPatternAsync(accountAndDomainName, matrixSize, pattern)
            ' Blocks the single service thread until the change completes. GetResult rethrows the
            ' task's own exception, not an AggregateException, and the Catch below handles it.
            Dim responseTuple = changePinTask.GetAwaiter().GetResult()
            ' Item2 records which kind of server actually served the request. It is only used to
            ' choose the event log message on success.
            Dim serverStatus As AuthenticationServerStatus = responseTuple.Item2
            complexityCode = responseTuple.Item1
            Log.AddText($"complexityCode: {complexityCode}", True)
            Log.AddText($"serverStatus: {serverStatus}", True)

            Select Case complexityCode
                Case ComplexityCheckReturnCodes.Succeeded
                    Log.AddText("Pattern change successful", True)
                    ' A success through any other reported status writes no event log entry, only
                    ' the trace line above.
                    If serverStatus = AuthenticationServerStatus.OnlineServer Then
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} successfully changed pattern using an online server.", EventLogEntryType.Information, 1553)
                    ElseIf serverStatus = AuthenticationServerStatus.ExternalAccessServer Then
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} successfully changed pattern using an external server.", EventLogEntryType.Information, 1551)
                    End If


                ' ServerUnavailable is expected when neither the online nor the external server
                ' could be reached. It is traced but not event-logged, unlike the other failure
                ' codes.
                Case ComplexityCheckReturnCodes.ServerUnavailable
                    ' after running the two aspects, assume ServerUnavailable as being the worst case in terms of no online and no external
                    Log.AddText("Online Server and external server unavailable.", True)

                Case Else
                    Log.AddText($"Online Server and external server connection failed ({complexityCode}).", True)
                    EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to change pattern for {accountAndDomainName} with return code {complexityCode.ToString()}", EventLogEntryType.Warning, 2555)

            End Select


        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in PINgridChangePattern. {ex.ToString()}.", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred in PINgridChangePattern. {NewLine}{ex.Message}", EventLogEntryType.Error, 3891)
        End Try

        Log.AddText($"Returning PINgridChangePattern: {complexityCode}", True)
        Log.AddLineBlank()
        ' CInt turns the enum into the integer the service contract returns.
        Return CInt(complexityCode)
    End Function

    ''' <summary>
    ''' Asks the online or external server to send the user a real-time token and returns a
    ''' RadiusReturnCodes value as an Integer. An empty account name is rejected locally with
    ''' AccountRelatedErrors. Offline status returns ServiceNotAvailable at once. An exception also
    ''' ends with ServiceNotAvailable, because that is the preset value.
    ''' </summary>
    Public Function SendRealTimeToken(ByVal accountName As String) As Integer Implements IFenrirexWinDLA.SendRealTimeToken
        Log.AddHeader1("SendRealTimeToken")
        Log.AddText("Received values        accountName: " & accountName, True)

        If String.IsNullOrEmpty(accountName) Then
            Log.AddText("No accountName specified, returning AccountRelatedErrors.", True)
            Log.AddText("SendRealTimeToken complete.", True)
            Log.AddLineBlank()
            ' ExtendedRadiusReturnCodes is a separate enum, and it converts implicitly to the
            ' Integer return type here.
            Return ExtendedRadiusReturnCodes.AccountRelatedErrors
        End If


        ' The preset makes a thrown exception report ServiceNotAvailable rather than a stale or
        ' success value.
        Dim sendRealTimeTokenReturnCode As RadiusReturnCodes = RadiusReturnCodes.ServiceNotAvailable

        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True)
            Dim currentStatus = Directory.Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True)
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to send realtime token when Offline. Returning ServiceNotAvailable", True)
                Log.AddLineBlank()
                Return CInt(RadiusReturnCodes.ServiceNotAvailable)
            End If


            ' transparently use the source
            Log.AddText("Sending token via Online or External servers.", True)
            ' The Authenticate helper picks the online or external server itself. This method only
            ' learns afterwards, from Item2, which one was used.
            Dim sendRealTimeTokenTask As Task(Of Tuple(Of RadiusReturnCodes, AuthenticationServerStatus)) = _authenticate.SendRealTimeTokenOnlineAsync(accountName)
            Dim responseTuple = sendRealTimeTokenTask.GetAwaiter().GetResult()

            Dim serverStatus As AuthenticationServerStatus = responseTuple.Item2
            sendRealTimeTokenReturnCode = responseTuple.Item1

            ' Every branch here only logs. The returned code is exactly what the server call
            ' produced.
            Select Case sendRealTimeTokenReturnCode
                Case RadiusReturnCodes.Succeeded
                    If serverStatus = AuthenticationServerStatus.OnlineServer Then
                        Log.AddText("Token sent via Online Server.", True)
                    ElseIf serverStatus = AuthenticationServerStatus.ExternalAccessServer Then
                        Log.AddText("Token sent via External Access Server.", True)
                    End If

                Case RadiusReturnCodes.ServiceNotAvailable
                    Log.AddText("Online or external server was not available.", True)

                Case Else
                    Log.AddText($"Online or external server connection failed ({sendRealTimeTokenReturnCode}).", True)

            End Select


        Catch ex As Exception
            Log.AddText("An unexpected error occurred in SendRealTimeToken." & ex.ToString() & ".", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An unexpected error occurred in SendRealTimeToken." & Environment.NewLine & ex.Message, EventLogEntryType.Error, 3892)
        End Try

        Log.AddText("Returning SendRealTimeToken: " & CInt(sendRealTimeTokenReturnCode), True)
        Log.AddText("SendRealTimeToken complete.", True)
        Log.AddLineBlank()
        Return CInt(sendRealTimeTokenReturnCode)
    End Function

    ''' <summary>
    ''' Authenticates a desktop logon with a one-time passcode and returns a RadiusReturnCodes value
    ''' as an Integer. The checks run in a fixed order: empty account, local SAM account, missing
    ''' passcode, then offline or online authentication chosen by server status. Offline uses the
    ''' cached user record. Online calls the servers and, on success, refreshes the local cache for
    ''' later offline logons. An exception anywhere in the main Try leaves ServiceNotAvailable.
    ''' </summary>
    Public Function ValidateUser(accountAndDomainName As String, passcode As String) As Integer Implements IFenrirexWinDLA.ValidateUser
        Log.AddHeader1("ValidateUser")
        Log.AddText($"Received values         accountName: {accountAndDomainName}", True)
        Log.AddText($"                           passcode: {Logfile.FormatPassword(passcode, "WinDLA")}", True)

        If String.IsNullOrEmpty(accountAndDomainName) Then
            'No account name specified
            Log.AddText("No accountName specified. Return AccountRelatedErrors.", True)
            Log.AddLineBlank()
            Return ExtendedRadiusReturnCodes.AccountRelatedErrors
        End If

        ' A local SAM account succeeds before the passcode is even examined, and nothing is cached
        ' or event-logged for it.
        If _authenticate.IsValidLocalSAMAccount(accountAndDomainName) Then
            Log.AddText("We have a successful local SAM Account logon. Return Succeeded.", True)
            Log.AddLineBlank()
            Return CInt(RadiusReturnCodes.Succeeded)
        End If


        Log.AddText("Getting shared GPO settings from Singleton.", True)
        ' The policy is read before the passcode check because AllowUsernameAndPasswordNonOTP
        ' decides whether an empty passcode may continue. It is also reused for the offline and
        ' non-Fenrirex decisions below.
        Dim gpoSettings = Directory.Singleton.Instance().GetDesktopLoginAgentPolicyValues()
        ' An empty passcode is rejected only when non-OTP logons are not allowed. With that policy
        ' on, the empty passcode goes on to authentication, which can still fail.
        If String.IsNullOrEmpty(passcode) And gpoSettings.AllowUsernameAndPasswordNonOTP = False Then
            ' the user has not provided a passcode and they can't skip DLA to the system logon UI
            Log.AddText("No passcode specified. Return InvalidPIN.", True)
            Log.AddLineBlank()
            Return CInt(RadiusReturnCodes.InvalidPIN)
        End If

        ' Stays ServiceNotAvailable on the offline branch when offline logons are disabled, and
        ' whenever the Try below throws.
        Dim retCode As RadiusReturnCodes = RadiusReturnCodes.ServiceNotAvailable
        Try

            Log.AddText("Getting Authentication Server Status from Singleton.", True)
            Dim currentStatus = Directory.Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True)

            If currentStatus = AuthenticationServerStatus.Offline Then

                Log.AddText("Authenticating Offline.", True)
                Log.AddText($"DisableOfflineLogons: {gpoSettings.DisableOfflineLogons}", True)
                ' With offline logons disabled, nothing is attempted and ServiceNotAvailable is
                ' returned.
                If gpoSettings.DisableOfflineLogons Then
                    Log.AddText("Offline logins have been disabled.", True)
                Else
                    ' Do auth process here
                    Log.AddText("Using local system for logon.", True)
                    Dim userPacket As DLAUser

                    Try
                        Log.AddText("Loading DLA user", True)
                        userPacket = New DLAUser(accountAndDomainName)
                        userPacket.Load()
                        Log.AddText($"User {userPacket.ToString()} loaded", True)

                    Catch ex As Exception
                        Log.AddText($"Unexpected error occurred loading user. {vbCrLf}{ex}", True)
                        ' A load failure returns AccountRelatedErrors directly, skipping the
                        ' closing log lines. It is not converted into InvalidAccount, so the
                        ' non-Fenrirex allowance below never applies to it.
                        Return CInt(ExtendedRadiusReturnCodes.AccountRelatedErrors)
                    End Try

                    ' Offline authentication checks the passcode against the locally cached user
                    ' data.
                    retCode = _authenticate.AuthenticateUserLocal(userPacket, passcode)
                    Log.AddText($"AuthenticateUserLocal retCode: {retCode}", True)

                    Select Case retCode
                        ' MultipleSessionsNotAllowed is logged as a success, but retCode is not
                        ' rewritten, so the caller still receives that distinct code.
                        Case RadiusReturnCodes.Succeeded, RadiusReturnCodes.MultipleSessionsNotAllowed
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} successfully authenticated offline using local system desktop logon engine.", EventLogEntryType.Information, 1552)
                            Log.AddText($"{accountAndDomainName} successfully authenticated offline using local system desktop logon engine.", True)

                        Case RadiusReturnCodes.InvalidAccount
                            Log.AddText("Fenrirex User does not exist.", True)
                            If gpoSettings.AllowUsernameAndPasswordNonOTP = True Then
                                ' return success to let the user skip DLA to the system logon screen
                                Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP allows non-Fenrirex users to login using the local server. Return success for OTC authentication", True)
                                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} is not an Fenrirex user however Allow Username And Password for non-Fenrirex users is allowed using the local server. Return success for OTC authentication.", EventLogEntryType.Information, 1558)
                                ' Only this branch turns a failure into Succeeded. The passcode
                                ' was not verified for a non-Fenrirex user, and the caller is
                                ' expected to fall through to the normal system logon.
                                retCode = RadiusReturnCodes.Succeeded
                            Else
                                Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP disallows non-Fenrirex users to login using the local system.", True)
                                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} is not an Fenrirex user and Allow Username And Password for non-Fenrirex users is not allowed using the local server. Returning invalid logon attempt.", EventLogEntryType.Warning, 2562)
                            End If

                        Case RadiusReturnCodes.InvalidPIN
                            ' the user has entered a wrong passcode
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName}. Invalid Passcode was supplied using local server.", EventLogEntryType.Warning, 2550)
                            Log.AddText($"Failed to authenticate user {accountAndDomainName}. Invalid Passcode was supplied using local server.", True)

                        Case Else
                            ' any other unknown condition arose so reject the logon attempt with failsafe mechanism 
                            ' that demands login using directory password
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName}. Invalid Passcode was supplied to local system desktop logon engine.", EventLogEntryType.Warning, 2554)
                            Log.AddText("Offline Login complete failure.", True)
                    End Select
                End If

            Else
                ' Do auth Process here
                Log.AddText("Authenticating against online servers.", True)

                ' Online authentication goes to the online or external server. Item2 names the
                ' kind of server that answered and is used only in the log and event text.
                Dim authenticateUserTask As Task(Of Tuple(Of RadiusReturnCodes, AuthenticationServerStatus)) = _authenticate.AuthenticateUserOnlineAsync(accountAndDomainName, passcode)
                Dim responseTuple = authenticateUserTask.GetAwaiter().GetResult()
                Dim status As AuthenticationServerStatus = responseTuple.Item2
                retCode = responseTuple.Item1
                Log.AddText($"retCode: {retCode}", True)
                Log.AddText($"status: {status}", True)

                Select Case retCode
                    Case RadiusReturnCodes.Succeeded, RadiusReturnCodes.MultipleSessionsNotAllowed
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} successfully authenticated to an {status} server.", EventLogEntryType.Information, 1550)
                        Log.AddText($"{accountAndDomainName} successfully authenticated to an {status} server.", True)

                        Log.AddText($"DisableOfflineLogons: {gpoSettings.DisableOfflineLogons}", True)
                        ' The local cache exists only to support offline logons, so when those are
                        ' disabled nothing is written after a successful online logon.
                        If gpoSettings.DisableOfflineLogons Then
                            Log.AddText("Offline Logons are disabled, nothing to record locally.", True)
                        Else

                            Try
                                Log.AddText("Loading DLA user", True)
                                Dim userPacket = New DLAUser(accountAndDomainName)
                                userPacket.Load()
                                Log.AddText($"User {userPacket.ToString()} loaded", True)

                                Log.AddText("Calling UpdateCacheEntryFromDirectory()", True)
                                ' Refreshes the cached user entry from the directory after a good
                                ' online logon. Without this step the next offline logon would
                                ' check against stale data.
                                userPacket.UpdateCacheEntryFromDirectory()

                                Dim loginDate As DateTime = DateTime.UtcNow
                                Dim lastLoginsArray = userPacket.LastLogins
                                ' Builds the message stored with the login record from the current
                                ' UTC time and the user's previous logins.
                                Dim message As String = Fenrirex.PinGrid.Engine.GetMessage(loginDate, lastLoginsArray)
                                Log.AddText($"message: {message}", True)

                                Log.AddText("Running RecordValidLogin", True)
                                ' Any exception from loading, refreshing or recording is only
                                ' traced. The logon result stays a success, because the cache
                                ' update is best effort.
                                userPacket.RecordValidLogin(message)
                            Catch ex As Exception
                                Log.AddText($"Unexpected error occurred processing the user {accountAndDomainName}: {ex}", True)
                            End Try

                        End If 'disableofflinelogons

                    Case RadiusReturnCodes.InvalidAccount
                        ' Authenticate against the pam-ad backup, if the configured setting allows it.
                        Log.AddText("Fenrirex User does not exist.", True)
                        If gpoSettings.AllowUsernameAndPasswordNonOTP = True Then
                            ' return success to let the user skip DLA to the system logon screen
                            Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP allows non-Fenrirex users to login. Returning Succeeded", True)
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} is not an Fenrirex user however Allow Username And Password for non-Fenrirex users is allowed. Return Succeeded for OTC authentication.", EventLogEntryType.Information, 1555)
                            ' Mirrors the offline rule. A user unknown to the servers is passed
                            ' through as Succeeded only when policy allows non-OTP logons.
                            ' Otherwise InvalidAccount is returned unchanged.
                            retCode = RadiusReturnCodes.Succeeded
                        Else
                            ' user does not exist in Fenrirex as it was not found with the online or external server
                            ' if we are here it was decided that we cannot skip DLA to the system logon screen
                            ' therefore return access denied as the user is certainly a failure
                            Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP disallows non-Fenrirex users to login. Returning InvalidAccount", True)
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} is not an Fenrirex user and Allow Username And Password for non-Fenrirex users is not allowed. Returning invalid logon attempt.", EventLogEntryType.Warning, 2559)
                        End If

                    Case RadiusReturnCodes.InvalidPIN
                        Log.AddText($"Invalid Passcode was supplied to an {status} server.", True)
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName}. Invalid Passcode was supplied to an {status} server.", EventLogEntryType.Warning, 2550)

                    ' ServiceNotAvailable here means the status said a server was reachable but
                    ' the call could not reach one. The server status was not Offline when read
                    ' above.
                    Case RadiusReturnCodes.ServiceNotAvailable
                        Log.AddText($"Failed to authenticate user {accountAndDomainName}. An Authentication Server could not be contacted.", True)
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName}. An Authentication Server could not be contacted, see previous event log entries for further information.", EventLogEntryType.Warning, 2557)

                    Case Else
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName} to an {status} server. Error code: {retCode.ToString()}", EventLogEntryType.Warning, 2550)
                End Select

            End If


        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in ValidateUser: {ex}", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred in ValidateUser:{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3894)

        End Try


        Log.AddText($"Returning ValidateUser code: {retCode}", True)
        Log.AddText("ValidateUser complete.", True)
        Log.AddLineBlank()
        ' Every path that reaches here returns the final retCode. That includes the
        ' InvalidAccount-to-Succeeded rewrite and the ServiceNotAvailable preset.
        Return CInt(retCode)

    End Function

    ''' <summary>
    ''' Produces the PINgrid challenge image for a user as a byte array, scaled by DPISize. First it
    ''' obtains a CAP string, either from the local cache when offline or from the servers
    ''' otherwise. It then passes the CAP to GenerateGridFromCAP. Nothing is returned when the
    ''' account is empty, when offline logons are disabled while offline, or when no CAP could be
    ''' obtained.
    ''' </summary>
    Public Function GenerateGrid(accountAndDomainName As String, DPISize As Integer) As Byte() Implements IFenrirexWinDLA.GenerateGrid
        Log.AddHeader1("GenerateGrid")
        Log.AddText("Received values    accountName: " & accountAndDomainName, True)
        Log.AddText("                   DPISize    : " & DPISize, True)

        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("accountName not specified. No grid generated.", True)
            Log.AddLineBlank()
            Return Nothing
        End If


        Dim grid As Byte() = Nothing
        ' Starts empty, so either source failing to supply a CAP leads to the single "not
        ' available" handling below.
        Dim cap As String = String.Empty

        Log.AddText("Getting Authentication Server Status", True)

        Dim currentStatus = Directory.Singleton.Instance().GetAuthenticationServerStatus()
        Log.AddText($"currentStatus: {currentStatus}", True)

        ' Unlike the other methods, this status read is outside any Try, so an exception from the
        ' singleton here reaches the WCF caller.
        If currentStatus = AuthenticationServerStatus.Offline Then
            'working offline mode. 

            Log.AddText("Working offline", True)
            Log.AddText("Getting shared GPO settings from Singleton.", True)
            Dim gpoSettings = Directory.Singleton.Instance().GetDesktopLoginAgentPolicyValues()
            ' The cache may only be used for offline logons, so with offline logons disabled no
            ' grid is produced while offline.
            If gpoSettings.DisableOfflineLogons Then
                Log.AddText("Offline Logons are disabled by policy.", True)
                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "Unable to generate a PINgrid login grid as no Fenrirex Authentication Servers are available and Offline logons are disabled via policy.", EventLogEntryType.Warning, 2895)

                Log.AddText("Returning Nothing", True)
                Log.AddLineBlank()
                Return Nothing
            End If


            Log.AddText("Calling GetPINgridCAPFromCache", True)
            ' The offline path takes the CAP from cached user data, with no server involved.
            cap = _authenticate.GetPINgridCAPFromCache(accountAndDomainName)
            If Not String.IsNullOrEmpty(cap) Then
                Log.AddText("PINgrid CAP generated from cached information.", True)
            End If

        Else
            'working online or externalAccessServer mode. Try contacting the Authentication Server
            Log.AddText("Using an Fenrirex Authentication Server", True)
            Try
                ' Requests the PINgrid token from the online or external server, blocking until it
                ' arrives. A null or empty reply means no server supplied one.
                Dim responseTuple = _authenticate.GetPinTokenOnlineAsync(ApplicationProviderLibraries.PinGrid, accountAndDomainName).GetAwaiter().GetResult()
                Dim returnMessage = responseTuple.Item1
                Dim serverStatus As AuthenticationServerStatus = responseTuple.Item2
                Log.AddText("Fenrirex server response: " & responseTuple.Item1, True)

                If Not String.IsNullOrEmpty(returnMessage) Then
                    cap = returnMessage
                    Log.AddText("CAP has been set from online source.", True)
                Else
                    Log.AddText("No online Fenrirex Servers detected.", True)
                End If

            Catch ex As Exception
                ' A server exception is logged and swallowed. cap stays empty and the check below
                ' reports the missing information.
                Log.AddText($"Unexpected error occurred accessing online servers for generating PINgrid grid. {ex}", True)
                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred accessing online servers for generating PINgrid grid.{NewLine}{ex.Message}", EventLogEntryType.Error, 3864)
            End Try
        End If 'end currentStatus

        Log.AddText($"CAP: {cap}", True)
        ' Both sources meet here. An empty CAP returns Nothing to the caller instead of an empty
        ' image.
        If String.IsNullOrEmpty(cap) Then
            Log.AddText("Unable to generate a PINgrid login grid as the required user information is not available.", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "Unable to generate a PINgrid login grid as the required user information is not available.", EventLogEntryType.Error, 3895)
        Else
            Log.AddText("Calling GenerateGridFromCAP", True)
            grid = _authenticate.GenerateGridFromCAP(cap, DPISize)
        End If
        Log.AddText("Returning bytes", True)
        Log.AddLineBlank()

        Return grid
    End Function

    ''' <summary>
    ''' Produces the PINphrase challenge text for a user. The flow matches GenerateGrid: cached data
    ''' when offline, subject to the offline-logon policy, or a PinPhrase token request to the
    ''' servers otherwise. Every failure path returns an empty string, not Nothing, so callers
    ''' should test for empty.
    ''' </summary>
    Public Function GeneratePhrase(accountAndDomainName As String) As String Implements IFenrirexWinDLA.GeneratePhrase
        Log.AddHeader1("GeneratePhrase")
        Log.AddText("Received values         accountName: " & accountAndDomainName, True)

        If String.IsNullOrEmpty(accountAndDomainName) Then
            Log.AddText("accountName not specified. Returning empty string.", True)
            Log.AddLineBlank()
            Return String.Empty
        End If

        Dim phrase As String = String.Empty

        ' This status read is outside any Try, so a failure here propagates to the caller instead
        ' of producing an empty phrase.
        Dim currentStatus = Directory.Singleton.Instance().GetAuthenticationServerStatus()
        Log.AddText($"currentStatus: {currentStatus}", True)
        If currentStatus = AuthenticationServerStatus.Offline Then
            'working locally

            Log.AddText("Working offline", True)
            Log.AddText("Getting shared GPO settings from Singleton.", True)
            Dim gpoSettings = Directory.Singleton.Instance().GetDesktopLoginAgentPolicyValues()
            If gpoSettings.DisableOfflineLogons Then
                Log.AddText("Offline Logons are disabled by policy.", True)
                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "Unable to generate a PINphrase login challenge as no Fenrirex Authentication Servers are available and Offline logons are disabled via policy.", EventLogEntryType.Warning, 2896)
                Log.AddText("Returning empty string", True)
                Log.AddLineBlank()
                Return String.Empty
            End If

            Log.AddText("Calling GetPINphraseFromLocalSource.", True)
            ' Offline phrase generation uses the cached user data only.
            phrase = _authenticate.GetPINphraseFromCache(accountAndDomainName)

            If Not String.IsNullOrEmpty(phrase) Then
                Log.AddText("PINphrase logon challenge generated from cached information.", True)
            End If

        Else
            'working with a live source
            Log.AddText("Using an Fenrirex Authenticaiton Server", True)
            Try
                ' Passes PinPhrase rather than PinGrid to the same token request used by
                ' GenerateGrid, so the server returns phrase text instead of a CAP.
                Dim phraseTuple = _authenticate.GetPinTokenOnlineAsync(ApplicationProviderLibraries.PinPhrase, accountAndDomainName).GetAwaiter().GetResult()
                Dim returnMessage = phraseTuple.Item1
                Dim serverStatus As AuthenticationServerStatus = phraseTuple.Item2
                Log.AddText("Fenrirex server response: " & returnMessage, True)

                If Not String.IsNullOrEmpty(returnMessage) Then
                    phrase = returnMessage
                    Log.AddText("Phrase has been set from online source.", True)
                Else
                    Log.AddText("No online Fenrirex Servers detected.", True)
                End If

            Catch ex As Exception
                Log.AddText($"Unexpected error occurred accessing online servers for generating PINphrase challenge question. {ex}", True)
                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred accessing online servers for generating PINphrase challenge question.{NewLine}{ex.Message}", EventLogEntryType.Error, 3866)
            End Try
        End If

        Log.AddText($"Phrase: {phrase}", True)
        ' An empty phrase is returned as is. It is only logged and event-logged here, so the
        ' caller must treat empty as "no challenge available".
        If String.IsNullOrEmpty(phrase) Then
            Log.AddText("Unable to generate a PINphrase logon challenge as the required user information is not available.", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "Unable to generate a PINphrase logon challenge as the required user information is not available.", EventLogEntryType.Error, 3897)
        End If

        Log.AddText("Returning Phrase", True)
        Log.AddLineBlank()
        Return phrase
    End Function

    ''' <summary>
    ''' Returns True only when the shared status is OnlineServer. ExternalAccessServer and Offline
    ''' both give False, and a failure to read the status also gives False.
    ''' </summary>
    Public Function WorkstationOnLan() As Boolean Implements IFenrirexWinDLA.WorkstationOnLan
        Log.AddHeader1("WorkstationOnLan")
        Try
            Dim currentStatus = Directory.Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True)
            Dim response As Boolean = currentStatus = AuthenticationServerStatus.OnlineServer
            Log.AddText($"Returning: {response}", True)
            Log.AddLineBlank()
            Return response

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred. {ex}. Returning 0.", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred.{NewLine}{ex.Message}", EventLogEntryType.Error, 4401)

            Log.AddLineBlank()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stores a user's AD password through the online servers and returns a RadiusReturnCodes value
    ''' as an Integer. A missing account or password and an offline status both return
    ''' ServiceNotAvailable without contacting a server. Succeeded means the store call finished
    ''' without throwing, and any exception is reported as InvalidAccount.
    ''' </summary>
    Public Function SaveVaultAdPassword(accountAndDomainName As String, password As String) As Integer Implements IFenrirexWinDLA.SaveVaultAdPassword
        Log.AddHeader1("SaveVaultAdPassword")
        Log.AddText("Received Values     accountName: " & accountAndDomainName, True)
        Log.AddText("                       password: " & Logfile.FormatPassword(password, "WinDLA"), True)

        ' Or evaluates both tests, which is harmless because IsNullOrEmpty has no side effects and
        ' accepts Nothing.
        If String.IsNullOrEmpty(accountAndDomainName) Or String.IsNullOrEmpty(password) Then
            Log.AddText("Unabled to save new password to the Online Vault when Offline. Returning ServerUnavailable", True)
            Log.AddLineBlank()
            Return RadiusReturnCodes.ServiceNotAvailable
        End If

        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True)
            Dim currentStatus = Directory.Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True)
            If currentStatus = AuthenticationServerStatus.Offline Then

                Log.AddLineBlank()
                Return RadiusReturnCodes.ServiceNotAvailable
            End If


            Log.AddText("Running StoreAdPassword", True)
            ' Blocks until the server store completes. The task's result is not inspected, so only
            ' an exception counts as failure.
            _authenticate.StoreAdPassword(accountAndDomainName, password).GetAwaiter().GetResult()

            Log.AddText("Returning Succeeded", True)
            Log.AddLineBlank()
            Return RadiusReturnCodes.Succeeded

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred saving AD password for the account {accountAndDomainName}: {ex}", True)
            Log.AddText("Returning InvalidAccount", True)
            Log.AddLineBlank()
            Return RadiusReturnCodes.InvalidAccount
        End Try

    End Function

#Region "PAM Functionality"

    ''' <summary>
    ''' Authenticates with a passcode and also returns the user's AD password, so the logon can
    ''' finish without the user typing it. The result is one string from FormatReturnString that
    ''' pairs the return code with the plain-text password, or "" when none is available. Offline,
    ''' the password comes from the local vault in the cached user record. Online, the server
    ''' returns it encrypted to this machine's certificate, and the method decrypts it here. A
    ''' recovered password is then kept in the offline vault or in a memory cache.
    ''' </summary>
    Public Function ValidateUserAdPasswordless(accountAndDomainName As String, passcode As String) As String Implements IFenrirexWinDLA.ValidateUserAdPasswordless
        ' Assigned only on the online path, from the server reply. The vault-saving step at the
        ' end depends on it naming an online or external server.
        Dim status As AuthenticationServerStatus
        Log.AddHeader1("ValidateUserAdPasswordless")
        Log.AddText($"Received values         accountName: {accountAndDomainName}", True)
        Log.AddText($"                           passcode: {Logfile.FormatPassword(passcode, "WinDLA")}", True)

        If String.IsNullOrEmpty(accountAndDomainName) Then
            'No account name specified
            Log.AddText("No accountName specified. Return AccountRelatedErrors.", True)
            Log.AddLineBlank()
            ' Every early return wraps its code with an empty password through FormatReturnString,
            ' keeping the reply format the same on all paths.
            Return Directory.Common.FormatReturnString(ExtendedRadiusReturnCodes.AccountRelatedErrors, "")
        End If

        If _authenticate.IsValidLocalSAMAccount(accountAndDomainName) Then
            Log.AddText("We have a successful local SAM Account logon. Return Succeeded.", True)
            Log.AddLineBlank()
            Return Directory.Common.FormatReturnString(RadiusReturnCodes.Succeeded, "")
        End If


        Log.AddText("Getting shared GPO settings from Singleton.", True)
        Dim gpoSettings = Directory.Singleton.Instance().GetDesktopLoginAgentPolicyValues()
        ' Same passcode rule as ValidateUser. An empty passcode continues only when policy allows
        ' non-OTP logons.
        If String.IsNullOrEmpty(passcode) And gpoSettings.AllowUsernameAndPasswordNonOTP = False Then
            ' the user has not provided a passcode and they can't skip DLA to the system logon UI
            Log.AddText("No passcode specified. Return InvalidPIN.", True)
            Log.AddLineBlank()
            Return Directory.Common.FormatReturnString(RadiusReturnCodes.InvalidPIN, "")
        End If

        Dim cypherTextPassword As String = String.Empty
        Dim plainTextPassword As String = String.Empty

        ' Holds the certificate whose public part goes to the server and whose private key later
        ' decrypts the reply. Every return after this line disposes it, either directly or in the
        ' Finally of the decryption step.
        Dim rsaEngine As New AsymmetricCrypto

        Log.AddText("Getting global settings", True)
        Dim gpoGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings()

        Log.AddText("Loading Desktop Logon Agent Cert", True)
        Dim base64certificate As String
        Try
            ' With no trusted root certificate in the global settings, the certificate is found by
            ' friendly name. Otherwise it is taken from the configured Base64 root chain.
            If String.IsNullOrEmpty(gpoGlobalSettings.FenrirexServerTrustedRootCertificate) Then
                Log.AddText("Fenrirex Server Trusted Root Certificate NOT specified", True)
                rsaEngine.FromFriendlyName("Fenrirex Desktop Logon Agent Cert")
            Else
                Log.AddText("Fenrirex Server Trusted Root Certificate IS specified", True)
                rsaEngine.FromBase64RootCertChain(gpoGlobalSettings.FenrirexServerTrustedRootCertificate)
            End If
            ' The certificate is exported in Cert form, which is the public certificate only,
            ' Base64-encoded, and sent to the server so the server can encrypt the password for
            ' this machine.
            base64certificate = rsaEngine.GetBase64Cert(System.Security.Cryptography.X509Certificates.X509ContentType.Cert)

            ' Without a certificate the server could not encrypt the password, so the method stops
            ' with DatabaseRelatedError before any authentication is tried.
            If String.IsNullOrEmpty(base64certificate) Then
                Log.AddText("Base64 certificate not available. Returning DatabaseRelatedError.", True)
                rsaEngine.Dispose()
                Log.AddLineBlank()
                Return Directory.Common.FormatReturnString(ExtendedRadiusReturnCodes.DatabaseRelatedError, "")
            End If
        Catch ex As Exception
            Log.AddText($"Error: {ex.Message}", True)
            Log.AddText("Error loading certificate. Returning DatabaseRelatedError.", True)
            rsaEngine.Dispose()
            Log.AddLineBlank()
            Return Directory.Common.FormatReturnString(ExtendedRadiusReturnCodes.DatabaseRelatedError, "")
        End Try

        ' Declared outside the Try so the vault-saving step after it can reach whichever user
        ' record was loaded. It stays Nothing if no load succeeded.
        Dim userPacket As DLAUser = Nothing
        Dim retCode As RadiusReturnCodes = RadiusReturnCodes.ServiceNotAvailable
        Try
            Log.AddText("Getting Authentication Server Status from Singleton.", True)
            Dim currentStatus = Directory.Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True)

            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Authenticating Passwordless Offline.", True)
                Log.AddText($"DisableOfflineLogons: {gpoSettings.DisableOfflineLogons}", True)
                If gpoSettings.DisableOfflineLogons Then
                    Log.AddText("Offline logins have been disabled.", True)
                Else
                    ' Do auth process here
                    Log.AddText("Using local system for logon.", True)
                    Try
                        Log.AddText("Loading DLA user", True)
                        userPacket = New DLAUser(accountAndDomainName)
                        userPacket.Load()
                        Log.AddText($"User {userPacket.ToString()} loaded", True)

                    Catch ex As Exception
                        Log.AddText($"Unexpected error occurred loading user. {ex}", True)
                        ' Disposes the crypto engine before this early return, because the Finally
                        ' that disposes it further down is never reached from here.
                        rsaEngine.Dispose()
                        Return Directory.Common.FormatReturnString(ExtendedRadiusReturnCodes.AccountRelatedErrors, "")
                    End Try

                    retCode = _authenticate.AuthenticateUserLocal(userPacket, passcode)
                    Log.AddText("AuthenticateUserLocal retCode: " & retCode.ToString(), True)

                    Select Case retCode
                        Case RadiusReturnCodes.Succeeded, RadiusReturnCodes.MultipleSessionsNotAllowed
                            ' Offline success reads the stored AD password straight from the
                            ' cached user record. In this case no decryption step is needed later.
                            plainTextPassword = userPacket.GetADpassword()
                            Log.AddText($"plainTextPassword: {Logfile.FormatPassword(plainTextPassword, "WinDLA")}", True)
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} successfully authenticated offline passwordless using local system desktop logon engine.", EventLogEntryType.Information, 1552)
                            Log.AddText($"{accountAndDomainName} successfully authenticated offline passwordless using local system desktop logon engine.", True)

                        Case RadiusReturnCodes.InvalidAccount
                            Log.AddText("Fenrirex User does not exist.", True)
                            If gpoSettings.AllowUsernameAndPasswordNonOTP = True Then
                                ' return success to let the user skip DLA to the system logon screen
                                Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP allows non-Fenrirex users to login using the local server. Return success for OTP authentication", True)
                                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} is not an Fenrirex user however Allow Username And Password for non-Fenrirex users is allowed using the local server. Return success for OTP authentication.", EventLogEntryType.Information, 1558)
                                retCode = RadiusReturnCodes.Succeeded
                            Else
                                Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP disallows non-Fenrirex users to login using the local system.", True)
                                EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} is not an Fenrirex user and Allow Username And Password for non-Fenrirex users is not allowed using the local server. Returning invalid logon attempt.", EventLogEntryType.Warning, 2562)
                            End If

                        Case RadiusReturnCodes.InvalidPIN
                            ' the user has entered a wrong passcode
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless. Invalid Passcode was supplied using local server.", EventLogEntryType.Warning, 2550)

                        Case Else
                            ' any other unknown condition arose so reject the logon attempt with failsafe mechanism 
                            ' that demands login using directory password
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless. Invalid Passcode was supplied to local system desktop logon engine.", EventLogEntryType.Warning, 2554)
                            Log.AddText("Offline Login complete failure.", True)
                    End Select
                End If

            Else
                ' Do auth Process here
                Log.AddText("Authenticating against online servers.", True)

                ' The online call returns a raw string instead of an enum. The code is parsed out
                ' with GetReturnCode and the encrypted password taken from the text after the
                ' first comma.
                Dim authenticateUserAdPasswordlessTask As Task(Of Tuple(Of String, AuthenticationServerStatus)) = _authenticate.AuthenticateUserOnlineAdPasswordlessAsync(accountAndDomainName, passcode, base64certificate)
                Dim returnTuple = authenticateUserAdPasswordlessTask.GetAwaiter().GetResult()

                status = returnTuple.Item2
                Dim authenticateUserAdPasswordlessResponse = returnTuple.Item1
                Log.AddText($"authenticateUserAdPasswordlessResponse: {authenticateUserAdPasswordlessResponse}", True)
                Log.AddText("Calling GetReturnCode", True)
                retCode = Directory.Common.GetReturnCode(authenticateUserAdPasswordlessResponse)
                Log.AddText($"retCode: {retCode}", True)
                Log.AddText($"status: {status}", True)
                ' Only the second comma-separated field is kept. For example, a reply "A,B" yields
                ' cypherTextPassword "B". A reply with no comma leaves it empty, and decryption is
                ' then skipped.
                If Not String.IsNullOrEmpty(authenticateUserAdPasswordlessResponse) AndAlso authenticateUserAdPasswordlessResponse.Contains(",") Then
                    cypherTextPassword = authenticateUserAdPasswordlessResponse.Split(New Char() {","c})(1)
                End If

                Log.AddText($"cypherTextPassword: {cypherTextPassword}", True)

                Select Case retCode
                    Case RadiusReturnCodes.Succeeded, RadiusReturnCodes.MultipleSessionsNotAllowed
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} successfully authenticated using passwordless to an {status} server.", EventLogEntryType.Information, 1551)
                        Log.AddText($"{accountAndDomainName} successfully authenticated using passwordless to an {status} server.", True)

                        Log.AddText($"DisableOfflineLogons: {gpoSettings.DisableOfflineLogons}", True)
                        If gpoSettings.DisableOfflineLogons Then
                            Log.AddText("Offline Logons are disabled, nothing to record locally.", True)
                        Else
                            Try
                                Log.AddText("Loading DLA user", True)
                                ' Loads the user into the shared userPacket variable, not a local
                                ' one, so the vault-saving step can write the password to this
                                ' record.
                                userPacket = New DLAUser(accountAndDomainName)
                                userPacket.Load()
                                Log.AddText($"User {userPacket.ToString()} loaded", True)

                                Log.AddText("Calling UpdateCacheEntryFromDirectory()", True)
                                userPacket.UpdateCacheEntryFromDirectory()

                                Dim loginDate As DateTime = DateTime.UtcNow
                                Dim lastLoginsArray = userPacket.LastLogins
                                Dim message As String = Fenrirex.PinGrid.Engine.GetMessage(loginDate, lastLoginsArray)
                                Log.AddText($"message: {message}", True)

                                Log.AddText("Running RecordValidLogin", True)
                                ' Cache-update failures are only traced. They do not change
                                ' retCode, and they can leave userPacket as Nothing, which the
                                ' vault step checks for.
                                userPacket.RecordValidLogin(message)
                            Catch ex As Exception
                                Log.AddText($"Unexpected error occurred processing the user {accountAndDomainName}: {ex}", True)
                            End Try

                        End If 'disableofflinelogons

                    Case RadiusReturnCodes.InvalidAccount
                        ' Authenticate against the pam-ad backup, if the configured setting allows it.
                        Log.AddText("Fenrirex User does not exist.", True)
                        If gpoSettings.AllowUsernameAndPasswordNonOTP = True Then
                            ' return success to let the user skip DLA to the system logon screen
                            Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP allows non-Fenrirex users to login. Returning Succeeded", True)
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} is not an Fenrirex user however Allow Username And Password for non-Fenrirex users is allowed. Return Succeeded for OTP authentication.", EventLogEntryType.Information, 1555)
                            ' A non-Fenrirex user allowed by policy gets Succeeded with no
                            ' password. Nothing was received to decrypt, so the reply carries an
                            ' empty password.
                            retCode = RadiusReturnCodes.Succeeded
                        Else
                            ' user does not exist in Fenrirex as it was not found with the online or external server
                            ' if we are here it was decided that we cannot skip DLA to the system logon screen
                            ' therefore return access denied as the user is certainly a failure
                            Log.AddText("gpoSettings.AllowUsernameAndPasswordNonOTP disallows non-Fenrirex users to login. Returning InvalidAccount", True)
                            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"{accountAndDomainName} is not an Fenrirex user and Allow Username And Password for non-Fenrirex users is not allowed. Returning invalid logon attempt.", EventLogEntryType.Warning, 2559)
                        End If

                    Case RadiusReturnCodes.InvalidPIN
                        Log.AddText($"Invalid Passcode was supplied to an {status} server.", True)
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless. Invalid Passcode was supplied to an {status} server.", EventLogEntryType.Warning, 2551)

                    Case RadiusReturnCodes.ServiceNotAvailable
                        Log.AddText($"Failed to authenticate user {accountAndDomainName}. An Authentication Server could not be contacted.", True)
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless. An Authentication Server could not be contacted, see previous event log entries for further information.", EventLogEntryType.Warning, 2557)

                    Case Else
                        EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"Failed to authenticate user {accountAndDomainName} using passwordless to an {status} server. Error code ({retCode})", EventLogEntryType.Warning, 2551)

                End Select

            End If

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in ValidateUserAdPasswordless: {ex}", True)
            EventLog.WriteEntry("Fenrirex Windows Desktop Logon Agent", $"An unexpected error occurred in ValidateUserAdPasswordless:{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3894)

        End Try

        Try
            ' Decryption runs only when no password came from the offline vault and the server
            ' sent encrypted text. For the offline path this block does nothing.
            If String.IsNullOrEmpty(plainTextPassword) And Not String.IsNullOrEmpty(cypherTextPassword) Then
                Log.AddText("Reload Certificate From Store", True)
                ' Reloads the certificate from the store before decrypting, so decryption uses the
                ' store's copy and its private key.
                rsaEngine.ReloadCertificateFromStore()
                Log.AddText("Certificate reloaded", True)

                plainTextPassword = rsaEngine.DecryptString(cypherTextPassword)

                Log.AddText("Password decrypted", True)
                Log.AddText($"Password: {Logfile.FormatPassword(plainTextPassword, "WinDLA")}", True)
            End If
        Catch ex As Exception
            ' A decryption failure is logged and leaves plainTextPassword empty. The return code
            ' is not changed, so a success code can come back with no password.
            Log.AddText($"Error decrypting password: {ex.Message}", True)
        Finally
            ' Runs on every path through this block, so the engine is released whether decryption
            ' ran, was skipped, or threw.
            rsaEngine.Dispose()
        End Try

        Try
            If String.IsNullOrEmpty(plainTextPassword) Then
                Log.AddText("Skipping save password to Offline Password Vault as there is no password.", True)
            Else
                ' Saving happens only after a server reply. Offline logons have nothing new to
                ' store.
                If status = AuthenticationServerStatus.OnlineServer OrElse status = AuthenticationServerStatus.ExternalAccessServer Then

                    ' The password goes into the user's offline vault only when the vault is
                    ' enabled and offline logons are allowed. Otherwise it is kept in the
                    ' in-memory cache instead, keyed by account name.
                    If gpoGlobalSettings.PasswordVaultEnabled = True And gpoSettings.DisableOfflineLogons = False Then
                        Log.AddText($"Calling SetOfflineVaultAdPassword({Logfile.FormatPassword(plainTextPassword, "WinDLA")})", True)
                        ' userPacket can be Nothing here if the post-logon user load failed. In
                        ' that case the vault write is skipped, though the log line after it still
                        ' reports completion.
                        If userPacket IsNot Nothing Then
                            userPacket.SetOfflineVaultAdPassword(plainTextPassword)
                        End If
                        Log.AddText("AD Password save to Offline Password Vault complete.", True)
                    Else
                        Log.AddText("Calling AddCredentialsToMemoryCache()", True)
                        _authenticate.AddCredentialsToMemoryCache(accountAndDomainName, plainTextPassword)
                    End If
                End If
            End If
        Catch ex As Exception
            Log.AddText($"Error saving AD Password to Offline Password Vault: {ex}", True)
        End Try

        Log.AddText($"Returning ValidateUserAdPasswordless: {retCode}, {Logfile.FormatPassword(plainTextPassword, "WinDLA")}", True)
        Log.AddLineBlank()
        ' The code and any recovered password travel together in one formatted string. The caller
        ' must split them apart, and the password is empty whenever none was obtained.
        Return Directory.Common.FormatReturnString(retCode, plainTextPassword)
    End Function

    ''' <summary>
    ''' Reports whether an encrypted AD password is stored for the user. The result is False when
    ''' the password vault is disabled globally, and also when the user record cannot be loaded,
    ''' since returnValue keeps its default in both cases.
    ''' </summary>
    Public Function AdPasswordExistsInVault(accountAndDomainName As String) As Boolean Implements IFenrirexWinDLA.AdPasswordExistsInVault
        Log.AddHeader1("AdPasswordExistsInVault")
        Log.AddText($"Received values         accountName: {accountAndDomainName}", True)
        Log.AddText("Getting global settings", True)

        ' Check to see if the user has a password saved into the user state file.
        Dim returnValue As Boolean
        ' This settings read is outside the Try, so a failure here propagates to the caller.
        ' Within this file, DetermineDisplayFields is the caller that can receive it.
        Dim gpoGlobalSettings = Directory.Singleton.Instance().GetGlobalSettings()
        Log.AddText($"Password Vault Enabled: {gpoGlobalSettings.PasswordVaultEnabled}", True)

        If gpoGlobalSettings.PasswordVaultEnabled = True Then
            Try
                Log.AddText("Loading DLA user", True)
                Dim userPacket = New DLAUser(accountAndDomainName)
                userPacket.Load()
                Log.AddText($"User {userPacket.ToString()} loaded", True)
                Log.AddText($"EncryptedADpasswordExists: {userPacket.AdPasswordExistsInVault}", True)
                returnValue = userPacket.AdPasswordExistsInVault

            Catch ex As Exception
                Log.AddText($"Error. Unexpected error occurred loading user.{Environment.NewLine}{ex}", True)
            End Try
        End If

        Log.AddText("Return: " & returnValue, True)
        Log.AddLineBlank()
        Return returnValue
    End Function

#End Region

    ''' <summary>
    ''' Feature to determine if authentication interfaces be visible or not
    ''' </summary>
    ''' <returns></returns>
    Public Function ServiceOperational() As Integer Implements IFenrirexWinDLA.ServiceOperational
        ' Returns 1 once the Directory singleton holds global settings, and 2 before that. This
        ' lets the caller hide the authentication UI until the service can actually read policy.
        Log.AddHeader1("ServiceOperational")

        Log.AddText("checking if global settings have been created yet...", True)
        ' Only checks that the settings exist. Server reachability is not considered here.
        Dim areSettingsLoaded As Boolean = Directory.Singleton.Instance().HasGlobalSettings()
        Log.AddText("DLASettings Loaded: " + areSettingsLoaded.ToString(), True)

        Dim rCode As Integer
        If areSettingsLoaded Then
            rCode = 1 'service ready
        Else
            rCode = 2
        End If

        Log.AddText("Returning ServiceOperational: " & rCode, True)
        Log.AddLineBlank()
        Return rCode

    End Function

    ''' <summary>
    ''' Feature to determine which UI elements will be displayed based on the current GPO settings
    ''' and the current status of the DLA and Authentication Servers.
    ''' </summary>
    ''' <param name="accountAndDomainName"></param>
    ''' <returns></returns>
    Public Function DetermineDisplayFields(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.DetermineDisplayFields
        ' Computes a bit mask of DisplayFields telling the logon UI what to show. OTC is always
        ' included, and the deviceless OTP link, the send-a-token link and the AD password field
        ' are added according to policy, server status and vault state. Example: online with a
        ' deviceless provider set, send-a-token enabled and AD passwordless disabled gives 1 + 2 +
        ' 4 + 8 = 15. The one exception is DisableDLAonLAN with an online server, which returns
        ' ADPassword (8) alone.
        Log.AddHeader1("DetermineDisplayFields")
        Log.AddText($"Received values       accountName: {accountAndDomainName}", True)
        Log.AddText("Getting shared GPO settings from Singleton.", True)
        Dim gpoSettings = Directory.Singleton.Instance().GetDesktopLoginAgentPolicyValues()
        Log.AddText($"GPO DisableDLAonLAN: {gpoSettings.DisableDLAonLAN}", True)
        Log.AddText($"GPO DisableOfflineDevicelessOtpAuth: {gpoSettings.DisableOfflineDevicelessOtpAuth}", True)
        Log.AddText($"GPO EnableSendMeAToken: {gpoSettings.EnableSendMeAToken}", True)

        Dim currentStatus As AuthenticationServerStatus
        ' The server status is fetched only when one of these three policies needs it. Each later
        ' test of currentStatus is guarded by the same flag that caused the fetch, so an unread
        ' status is never compared.
        If gpoSettings.DisableDLAonLAN OrElse gpoSettings.DisableOfflineDevicelessOtpAuth OrElse gpoSettings.EnableSendMeAToken Then
            Log.AddText("Checking Authentication Server status", True)
            currentStatus = Directory.Singleton.Instance().GetAuthenticationServerStatus()
            Log.AddText($"currentStatus: {currentStatus}", True)
        End If
        ' On the LAN with this policy set, only the AD password field is shown and the OTC field
        ' is not added.
        If gpoSettings.DisableDLAonLAN AndAlso currentStatus = AuthenticationServerStatus.OnlineServer Then
            Log.AddText("DisableDLAonLAN is true and AuthenticationServerStatus is Online. Turning DLA Components off.", True)
            Try
                Log.AddText("Loading DLA user", True)
                ' The user load on this path only writes a log line, and its failure is swallowed.
                ' The return value does not depend on it.
                Dim userPacket = New DLAUser(accountAndDomainName)
                userPacket.Load()
                Log.AddText($"User {userPacket.ToString()} loaded", True)
            Catch ex As Exception
                Log.AddText($"Error: {ex}", True)
            End Try
            Log.AddText($"DetermineDisplayFields complete. Return value: {DisplayFields.ADPassword}", True)
            Log.AddLineBlank()
            Return DisplayFields.ADPassword
        End If
        Log.AddText("WorkstationOnLan is false or DisableDLAonLAN is false. Turning Fenrirex DLA on.", True)
        ' OTC is the base value that every result below starts from.
        Dim returnValue = CInt(DisplayFields.OTC)
        Log.AddText($"GPO DevicelessOtpAuthProvider: {gpoSettings.DevicelessOtpAuthProvider}", True)
        If gpoSettings.DevicelessOtpAuthProvider > 0 Then
            Log.AddText("Device-less OTP authentication is enabled. Determining whether or not we display the link.", True)
            ' The deviceless link is hidden only when both conditions hold, meaning the policy
            ' forbids it offline and the workstation is offline. Online or external status keeps
            ' it.
            If gpoSettings.DisableOfflineDevicelessOtpAuth AndAlso currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("DisableOfflineDevicelessOtpAuth is true and Workstation is offline. Disable Device-less OTP authentication link.", True)
            Else
                Log.AddText("Enable Device-less OTP authentication link.", True)
                returnValue += CInt(DisplayFields.DevicelessOtpLink)
            End If
        End If

        ' Send-a-token needs a server, so it is offered for online and external status but never
        ' while offline.
        If gpoSettings.EnableSendMeAToken AndAlso Not currentStatus = AuthenticationServerStatus.Offline Then
            Log.AddText("Enable Send me a Token Link", True)
            returnValue += CInt(DisplayFields.SendMeATokenLink)
        End If

        Log.AddText($"GPO EnableAdPasswordless: {gpoSettings.EnableAdPasswordless}", True)
        If gpoSettings.EnableAdPasswordless Then
            Dim offlineVaultCertExists = Directory.Common.OfflineVaultCertExists()
            Log.AddText($"OfflineVaultCertExists: {offlineVaultCertExists}", True)
            If offlineVaultCertExists Then
                Log.AddText("Check to see if the accountExists and that the user has a saved password.", True)
                ' An empty name or the "Other user" tile means the account is not known yet. The
                ' password field is hidden on the assumption that the vault holds the password.
                If String.IsNullOrEmpty(accountAndDomainName) OrElse accountAndDomainName.Contains("Other user") Then
                    Log.AddText("Accountname is empty. Assuming there is a password in the vault for the unknown user.", True)
                ElseIf AdPasswordExistsInVault(accountAndDomainName) Then
                    Log.AddText("A password is in the vault for the user.", True)
                Else
                    ' because if the username is filled out the password could be in the user state file
                    Log.AddText("A password was not found in the vault for the user. Showing the AD Password field.", True)
                    returnValue += CInt(DisplayFields.ADPassword)
                End If

            Else
                ' There is no certificate, we cannot save password so always show the password field.
                Log.AddText("offlineVaultCertExists is false. Display AD Password field.", True)
                ' Without the offline vault certificate no AD password can be saved for later, so
                ' the password field is always shown.
                returnValue += CInt(DisplayFields.ADPassword)
            End If
        Else
            Log.AddText("EnableAdPasswordless is false. Display AD Password field.", True)
            returnValue += CInt(DisplayFields.ADPassword)
        End If
        Log.AddText($"DetermineDisplayFields complete. Return value: {returnValue}", True)

        Log.AddLineBlank()

        Return returnValue
    End Function

    ''' <summary>
    ''' Values are distinct powers of two, so DetermineDisplayFields can add them like bit flags
    ''' without two combinations giving the same sum. Off (0) is never added.
    ''' </summary>
    Private Enum DisplayFields
        Off = 0
        OTC = 1
        DevicelessOtpLink = 2
        SendMeATokenLink = 4
        ADPassword = 8
    End Enum


End Class
