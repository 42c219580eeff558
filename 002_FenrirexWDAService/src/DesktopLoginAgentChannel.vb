' Exposes the desktop login agent's account queries and credential-change operations through
' IFenrirexWinDLA, each method taking an account-and-domain string and answering with an integer
' code. Every account-based method first passes the name through
' Authenticate.CheckModifyForMspUniqueId, then reads shared global settings from
' Singleton.Instance() and/or loads a DLAUser, or asks the authentication service to make a
' change. Errors are caught inside each method, written to the trace log and the Windows event log
' under a distinct event id, and turned into a fixed default or error code, so callers get a
' number rather than an exception. The change methods check the Singleton's server status before
' doing any work and refuse while it is Offline.
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices
Imports System.Security.Principal
Imports Fenrirex.Core
Imports Fenrirex.WDA.Directory
Imports Singleton = Fenrirex.WDA.Directory.Singleton
Imports Yubico.YubiKey
Imports Yubico.YubiKey.Piv
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class DesktopLoginAgentChannel
	Implements IFenrirexWinDLA


#Region "ShowDevice"

	''' <summary>
	''' Minimum version thresholds kept as dotted text; MinimumPushThrottleVersion has four parts
	''' while the others have three, so any comparison must treat them as versions, not plain
	''' strings.
	''' </summary>
	Private Const MinimumShowDeviceVersion As String = "4.0.1744"
	Private Const MinimumSupportPsmVersion As String = "4.0.1745"
	Private Const MinimumModifyDeviceVersion As String = "4.0.1746"
	Private Const MinimumPasswordLogonVersion As String = "4.1.1200"
	Private Const MinimumPushVersion As String = "4.2.1000"
	Private Const MinimumPushThrottleVersion As String = "4.2.1031.0"
	Private Const MinimumOathVersion As String = "4.3.1000"

	''' <summary>
	''' Lifetime in seconds for entries in the two quick caches below; each entry stores its
	''' DateTime next to its cached string.
	''' </summary>
	Private Const QuickCacheTtlSeconds As Integer = 3
	''' <summary>
	''' Shared across every channel instance, as are both dictionaries; Dictionary is not safe for
	''' concurrent writers, so reads and writes of the caches belong under this lock.
	''' </summary>
	Private Shared ReadOnly _lock As New Object()
	Private Shared _quickCacheGrid As New Dictionary(Of String, Tuple(Of DateTime, String))()
	Private Shared _quickCachePhrase As New Dictionary(Of String, Tuple(Of DateTime, String))()

#End Region

#Region "Constructor"

	''' <summary>
	''' Keeps no per-instance state and only writes a log header, so creating several channels costs
	''' nothing beyond that.
	''' </summary>
	Public Sub New()

		Log.AddHeader1("DesktopLoginAgentHost Constructor")

	End Sub

#End Region

#Region "GetMinimumPINPassPinCodeLength"

	''' <summary>
	''' Returns the global PINpass minimum PIN length as stored, with no range check; any exception
	''' while reading settings gives 4 and writes event 3886.
	''' </summary>
	Public Function GetMinimumPINPassPinCodeLength() As Integer Implements IFenrirexWinDLA.GetMinimumPINPassPinCodeLength

		Log.AddHeader1("GetMinimumPINPassPinCodeLength")

		Dim minimumPINPassPin As Integer
		Try

			Log.AddText("Getting global settings.", True, "GetMinimumPINPassPinCodeLength")
			Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

			Log.AddText(String.Format("GetMinimumPINPassPinCodeLength: {0}", globalSettings.PinPassPINMinLength), True, "GetMinimumPINPassPinCodeLength")
			minimumPINPassPin = globalSettings.PinPassPINMinLength

		Catch ex As Exception

			Log.AddText(String.Format("An unexpected error occurred in GetMinimumPINPassPinCodeLength.{0}{1}. Return default value [4]", Environment.NewLine, ex), True, "GetMinimumPINPassPinCodeLength")
			EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("An unexpected error occurred in GetMinimumPINPassPinCodeLength.{0}{1}", Environment.NewLine, ex.Message), EventLogEntryType.[Error], 3886)
			minimumPINPassPin = 4
		End Try

		Log.AddText(String.Format("Returning GetMinimumPINPassPinCodeLength: {0}", minimumPINPassPin), True, "GetMinimumPINPassPinCodeLength")
		Log.AddText("GetMinimumPINPassPinCodeLength complete.", True, "GetMinimumPINPassPinCodeLength")
		Log.AddLineBlank()

		Return minimumPINPassPin

	End Function

#End Region

#Region "GetMinimumPatternSize"

	Public Function GetMinimumPatternSize(
			accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.GetMinimumPatternSize

		Log.AddHeader1("GetMinimumPatternSize")
		Log.AddText("Received values    accountName: " + accountAndDomainName, True, "GetMinimumPatternSize")

		' Runs outside the Try, so an exception from this rewrite reaches the caller instead of
		' the default of 6.
		accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

		Dim minimumPatternSize As Integer
		Try

			Log.AddText("Getting global settings", True, "GetMinimumPatternSize")
			Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

			' PinGridMatrixMinNumberOfSquares is an Integer, so comparing it with Nothing tests
			' for 0. A global value of 6 or 0 hands the decision to the per-user setting, and any
			' other value wins outright. For example, global 8 returns 8 without loading the user,
			' while global 0 with a user value of 7 returns 7.
			If globalSettings.PinGridMatrixMinNumberOfSquares = 6 Or
				globalSettings.PinGridMatrixMinNumberOfSquares = Nothing Then

				Log.AddText("Loading DLA user", True, "GetMinimumPatternSize")
				' Uses the user's value without checking Exists or PinGridEnabled, unlike
				' GetUserPatternChangeGridSize.
				Dim user As New DLAUser(accountAndDomainName)
				user.Load()
				Log.AddText(String.Format("User {0} loaded", user), True, "GetMinimumPatternSize")

				Log.AddText(String.Format("GetMinimumPatternSize: {0}", user.PinGridMatrixNumberOfSquares), True, "GetMinimumPatternSize")
				' A stored 0 means no per-user size, so the default of 6 stands in; a user value
				' of 0 therefore never leaves this method.
				If user.PinGridMatrixNumberOfSquares = 0 Then
					minimumPatternSize = 6
				Else
					minimumPatternSize = user.PinGridMatrixNumberOfSquares
				End If

			Else
				Log.AddText(String.Format("GetMinimumPatternSize: {0}", globalSettings.PinGridMatrixMinNumberOfSquares), True, "GetMinimumPatternSize")
				minimumPatternSize = globalSettings.PinGridMatrixMinNumberOfSquares

			End If

		Catch ex As Exception

			Log.AddText(String.Format("An unexpected error occurred in GetMinimumPatternSize. {0}. Return default value: 6", ex), True, "GetMinimumPatternSize")
			EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("An unexpected error occurred in GetMinimumPatternSize.{0}{1}", Environment.NewLine, ex.Message), EventLogEntryType.[Error], 3887)
			' Same fallback as the unset case, so a caller cannot tell an error from a default
			' grid; event 3887 records the difference.
			minimumPatternSize = 6
		End Try

		Log.AddText(String.Format("Returning GetMinimumPatternSize: {0}", minimumPatternSize), True, "GetMinimumPatternSize")
		Log.AddText("GetMinimumPatternSize complete.", True, "GetMinimumPatternSize")
		Log.AddLineBlank()

		Return minimumPatternSize

	End Function

#End Region

#Region "DetermineChangeTechnology"

	''' <summary>
	''' Checks through all technologies and returns a code which indicates which technology has to change
	''' 
	''' The bit value indicates which technology has to change
	''' 
	''' 1 = PINgrid
	''' 4 = PINpass
	''' 8 = Yubikey OTP
	''' 
	''' Add part values together to return a combination, i.e. 13: PINgrid, PINpass, Yubikey OTP
	''' 
	''' </summary>
	''' <param name="accountAndDomainName">Account name and domain name to change all technologies</param>
	Public Function DetermineChangeTechnology(
			accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.DetermineChangeTechnology

		Log.AddHeader1("DetermineChangeTechnology")
		Log.AddText("Received values    accountName: " + accountAndDomainName, True, "DetermineChangeTechnology")

		' The rewritten name is used for the user load below, so the flags come from the record
		' that name resolves to.
		accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

		' Starts at 0, which is the result when nothing must change or no technology is enabled.
		Dim mustChangeTechCode As Integer
		Try

			Log.AddText("Loading DLA user", True, "DetermineChangeTechnology")
			Dim user As New DLAUser(accountAndDomainName)
			user.Load()
			Log.AddText(String.Format("User {0} loaded", user), True, "DetermineChangeTechnology")

			Log.AddText(String.Format("User is provisioned for APL: {0}", user.APL), True, "DetermineChangeTechnology")

			' Each technology counts only when it is both enabled and flagged for change. Each
			' adds a distinct power of two at most once, so the sum acts as a bitwise OR: PINgrid
			' plus Yubikey OTP gives 1 + 8 = 9, and all three give 13. The value 2 is never set
			' here.
			If user.PinGridEnabled Then

				Log.AddText("User is provisioned for PINgrid", True, "DetermineChangeTechnology")
				If user.PinGridMIPMustChange Then
					Log.AddText("PINgrid pattern change is required", True, "DetermineChangeTechnology")
					mustChangeTechCode += 1
				End If

			End If

			If user.PinPassEnabled Then

				Log.AddText("User is provisioned for PINpass", True, "DetermineChangeTechnology")
                If user.PinPassPINMustChange Then
					Log.AddText("PINpass PIN change is required", True, "DetermineChangeTechnology")
                    mustChangeTechCode += 4
                End If

			End If

			If user.YubiKeyOtpEnabled Then

				Log.AddText("User is provisioned for Yubikey OTP", True, "DetermineChangeTechnology")
				If user.YubiKeyOtpPinMustChange Then
					Log.AddText("Yubikey OTP PIN change is required", True, "DetermineChangeTechnology")
					mustChangeTechCode += 8
                End If

            End If


		Catch ex As Exception

			Log.AddText(String.Format("An unexpected error occurred in DetermineChangeTechnology. {0}. Return error value [-1]", ex), True, "DetermineChangeTechnology")
			EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("An unexpected error occurred in DetermineChangeTechnology.{0}{1}", Environment.NewLine, ex.Message), EventLogEntryType.[Error], 3888)
			' -1 cannot arise from the bit sum, so callers can test for it separately from any
			' combination of flags.
			Return -1 'error
		End Try

		Log.AddText(String.Format("Returning DetermineChangeTechnology code: {0}", mustChangeTechCode), True, "DetermineChangeTechnology")
		Log.AddText("DetermineChangeTechnology complete.", True, "DetermineChangeTechnology")
		Log.AddLineBlank()

		Return mustChangeTechCode

	End Function

#End Region

#Region "GetAPLPerUser"

	Public Function GetProvisionedProductPerUser(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.GetProvisionedProductPerUser

		Log.AddHeader1("GetProvisionedProductPerUser")
		Log.AddText("Received values    accountName: " + accountAndDomainName, True, "GetProvisionedProductPerUser")

		accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

		Dim provisionedProducts As Integer
		Try

			Log.AddText("Loading DLA user", True, "GetProvisionedProductPerUser")
			Dim user As New DLAUser(accountAndDomainName)
			user.Load()
			Log.AddText(String.Format("User {0} loaded", user), True, "GetProvisionedProductPerUser")
			Log.AddText(String.Format("APL: {0}", user.APL), True, "GetProvisionedProductPerUser")

			' These checks only add log lines; the result comes solely from user.APL.
			If user.PinGridEnabled Then
				Log.AddText("User is provisioned for PINgrid", True, "GetProvisionedProductPerUser")
			End If

			If user.PinPhraseEnabled Then
				Log.AddText("User is provisioned for PINphrase", True, "GetProvisionedProductPerUser")
			End If

			If user.PinPassEnabled Then
				Log.AddText("User is provisioned for PINpass", True, "GetProvisionedProductPerUser")
			End If

			' The APL value is passed on unchanged; its meaning is defined by DLAUser, not here.
			provisionedProducts = user.APL

		Catch ex As Exception

			Log.AddText(String.Format("An unexpected error occurred in GetProvisionedProductPerUser. {0}. Return default value [0]", ex), True, "GetProvisionedProductPerUser")
			EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("An unexpected error occurred in GetProvisionedProductPerUser. {0}{1}", Environment.NewLine, ex.Message), EventLogEntryType.[Error], 3889)
			' A failure returns 0, which looks the same as an APL of 0 to the caller; event 3889
			' is the only trace of the error.
			provisionedProducts = 0
		End Try

		Log.AddText(String.Format("Returning GetProvisionedProductPerUser: {0}", provisionedProducts), True, "GetProvisionedProductPerUser")
		Log.AddText("GetProvisionedProductPerUser complete.", True, "GetProvisionedProductPerUser")
		Log.AddLineBlank()

		Return provisionedProducts

	End Function

#End Region

#Region "GetUserPatternChangeGridSize"

	Public Function GetUserPatternChangeGridSize(accountAndDomainName As String) As Integer Implements IFenrirexWinDLA.GetUserPatternChangeGridSize

		Log.AddHeader1("GetUserPatternChangeGridSize")
		Log.AddText("Received values    accountName: " + accountAndDomainName, True, "GetUserPatternChangeGridSize")

		accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)
		Dim patternChangeGridSize As Integer

		Try

			Log.AddText("Getting global settings", True, "GetUserPatternChangeGridSize")
			Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

			' Same test as in GetMinimumPatternSize: a global value of 6, or 0 when unset, defers
			' to the user, and any other global value is returned directly.
			If globalSettings.PinGridMatrixMinNumberOfSquares = 6 Or
				globalSettings.PinGridMatrixMinNumberOfSquares = Nothing Then

				Log.AddText("Loading DLA user", True, "GetUserPatternChangeGridSize")
				Dim user As New DLAUser(accountAndDomainName)
				user.Load()
				Log.AddText(String.Format("User {0} loaded", user), True, "GetUserPatternChangeGridSize")

				' Unlike GetMinimumPatternSize, the user value is used only when the record exists
				' and PINgrid is enabled. A stored 0 is returned as 0 instead of being replaced by
				' 6, so global 0 with an enabled user holding 0 returns 0.
				If user.Exists AndAlso user.PinGridEnabled() Then
					Log.AddText("GetUserPatternChangeGridSize = " & user.PinGridMatrixNumberOfSquares, True, "GetUserPatternChangeGridSize")
					patternChangeGridSize = user.PinGridMatrixNumberOfSquares
				Else
					Log.AddText("User doesn't exist or is not a PINgrid enabled user. Returning 6", True, "GetUserPatternChangeGridSize")
					patternChangeGridSize = 6
				End If

			Else
				Log.AddText("Loading DLA global settings. GetUserPatternChangeGridSize = " & globalSettings.PinGridMatrixMinNumberOfSquares, True, "GetUserPatternChangeGridSize")
				patternChangeGridSize = globalSettings.PinGridMatrixMinNumberOfSquares

			End If

		Catch ex As Exception

			Log.AddText(String.Format("An unexpected error occurred in GetUserPatternChangeGridSize. {0}. Return default value: 6", ex), True, "GetUserPatternChangeGridSize")
			EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("An unexpected error occurred in GetUserPatternChangeGridSize.{0}{1}", Environment.NewLine, ex.Message), EventLogEntryType.[Error], 3890)
			patternChangeGridSize = 6 'return 6 by default in case there is an error
		End Try

		Log.AddText("Returning GetUserPatternChangeGridSize: " + patternChangeGridSize.ToString, True, "GetUserPatternChangeGridSize")
		Log.AddText("GetUserPatternChangeGridSize complete.", True, "GetUserPatternChangeGridSize")
		Log.AddLineBlank()

		Return patternChangeGridSize

	End Function

#End Region

#Region "PINgridChangePattern"

	Public Function PINgridChangePattern(
			accountAndDomainName As String,
			matrixSize As Integer,
			pattern As String) As Integer Implements IFenrirexWinDLA.PINgridChangePattern

		Log.AddHeader1("PINgridChangePattern")

		Log.AddText("Received values    accountName     : " + accountAndDomainName, True, "PINgridChangePattern")
        Log.AddText("                   matrixSize      : " & matrixSize, True, "PINgridChangePattern")
        Log.AddText("                   Pattern         : ********", True, "PINgridChangePattern")

		accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

		' Starts as ServerUnavailable so that the exception path, which does not assign it,
		' reports ServerUnavailable to the caller.
		Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.ServerUnavailable

		Try

			Log.AddText("Getting Authentication Server Status from Singleton.", True, "PINgridChangePattern")
			Dim currentStatus As AuthenticationServerStatus = Singleton.Instance.GetAuthenticationServerStatus
            Log.AddText("currentStatus: " + currentStatus.ToString, True, "PINgridChangePattern")

            ' Refuses while Offline before any input check, so an offline agent never reports
            ' InvalidLength for a short pattern.
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to change PINgrid pattern when Offline. Returning ServerUnavailable", True, "PINgridChangePattern")
                Log.AddLineBlank()
                Return ComplexityCheckReturnCodes.ServerUnavailable
            End If

			Log.AddText("Testing pattern change compliancy.", True, "PINgridChangePattern")
			' Patterns under 10 characters, or empty or Nothing, are rejected locally. A grid size
			' under 6 returns the same InvalidLength code, so the caller cannot tell the two
			' apart.
			If String.IsNullOrEmpty(pattern) OrElse pattern.Length < 10 Then
				Log.AddText("Pattern entered does not comply to minimum length requirements. Returning InvalidLength", True, "PINgridChangePattern")
				Log.AddLineBlank()
				Return ComplexityCheckReturnCodes.InvalidLength
			End If

			If matrixSize < 6 Then
				Log.AddText("Grid size specified does not comply to minimum Grid size requirements. Returning InvalidLength", True, "PINgridChangePattern")
				Log.AddLineBlank()
				Return ComplexityCheckReturnCodes.InvalidLength
			End If

			Log.AddText("Loading DLA user", True, "PINgridChangePattern")
			Dim user As New DLAUser(accountAndDomainName)
            user.Load()
            Log.AddText(String.Format("User {0} loaded", user), True, "PINgridChangePattern")

			' A missing user or one without PINgrid gets AccountRelatedError before the service is
			' contacted.
			If user.Exists AndAlso user.PinGridEnabled() Then
				Log.AddText("Got MIP: ********", True, "PINgridChangePattern")
			Else
                Log.AddText("User doesn't exist or is not a PINgrid enabled user. Returning AccountRelatedError", True, "PINgridChangePattern")
                Return ComplexityCheckReturnCodes.AccountRelatedError
            End If

            ' Sends the new pattern together with the user's stored MIP. GetAwaiter().GetResult()
            ' blocks this thread until the async change finishes and rethrows any fault as its
            ' original exception, which the Catch below handles. Item1 is the complexity result
            ' and Item2 is the server status that handled it.
            Dim result = Authenticate.ChangeUserPatternAsync(accountAndDomainName, matrixSize, pattern, user.PinGridMIP).GetAwaiter().GetResult()
            complexityCode = result.Item1
            Log.AddText("complexityCode: " + complexityCode.ToString, True, "PINgridChangePattern")
            Log.AddText("serverStatus: " + result.Item2.ToString, True, "PINgridChangePattern")

            ' PatternChanged marks success. Events 1553 or 1551 are written only for an Online or
            ' ExternalAAA server; success through any other status is logged to the trace only.
            If complexityCode = ComplexityCheckReturnCodes.PatternChanged Then
                Log.AddText("Pattern change successful", True, "PINgridChangePattern")
                If result.Item2 = AuthenticationServerStatus.Online Then
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("{0} successfully changed pattern using an online server.", accountAndDomainName), EventLogEntryType.[Information], 1553)
                Else
                    If result.Item2 = AuthenticationServerStatus.ExternalAAA Then
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("{0} successfully changed pattern using an external server.", accountAndDomainName), EventLogEntryType.[Information], 1551)
                    End If
                End If
            ElseIf complexityCode = ComplexityCheckReturnCodes.ServerUnavailable Then
                Log.AddText("Online Server and external server unavailable.", True, "PINgridChangePattern")
            Else
                Log.AddText(String.Format("Online Server and external server connection failed ({0}).", complexityCode), True, "PINgridChangePattern")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("Failed to change pattern for {0} with return code {1}", accountAndDomainName, complexityCode), EventLogEntryType.Warning, 2555)
            End If

		Catch ex As Exception

			Log.AddText(String.Format("An unexpected error occurred in PINgridChangePattern. {0}.", ex.ToString), True, "PINgridChangePattern")
			EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("An unexpected error occurred in PINgridChangePattern. {0}{1}", Environment.NewLine, ex.Message), EventLogEntryType.[Error], 3891)
		End Try

		Log.AddText(String.Format("Returning PINgridChangePattern: {0}", complexityCode), True, "PINgridChangePattern")
		Log.AddLineBlank()

		' The enum is returned as its underlying Integer to satisfy the interface signature.
		Return complexityCode

	End Function

#End Region

#Region "PINpassChangePin"

    Public Function PINPassChangePin(
			accountAndDomainName As String,
			pin As String) As Integer Implements IFenrirexWinDLA.PINpassChangePin

		Log.AddHeader1("PINpassChangePin")
		Log.AddText("Received values    accountAndDomainName: " + accountAndDomainName, True, "PINPassChangePin")
        Log.AddText("Received values                     pin: ********", True, "PINPassChangePin")

		accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

		' Defaults to ServerUnavailable for the same reason as in PINgridChangePattern: the Catch
		' leaves it unchanged.
		Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.ServerUnavailable

		Try

			Log.AddText("Getting Authentication Server Status from Singleton.", True, "PINPassChangePin")
			Dim currentStatus As AuthenticationServerStatus = Singleton.Instance.GetAuthenticationServerStatus
            Log.AddText("currentStatus: " + currentStatus.ToString, True, "PINPassChangePin")

            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to change PINpass PIN when Offline. Returning ServerUnavailable", True, "PINPassChangePin")
                Log.AddLineBlank()
                Return ComplexityCheckReturnCodes.ServerUnavailable
            End If

			Log.AddText("Loading DLA user", True, "PINPassChangePin")
            Dim user As New DLAUser(accountAndDomainName)
            user.Load()
            Log.AddText(String.Format("User {0} loaded", user), True, "PINPassChangePin")

            ' Requires an existing PINpass-enabled user. No length or content check is done on the
            ' new PIN here, so any complexity rule is applied by ChangePinPassPinAsync and
            ' reported through Item1.
            If user.Exists AndAlso user.PinPassEnabled Then
                Log.AddText("Got PIN: ********", True, "PINPassChangePin")
            Else
                Log.AddText("User doesn't exist or is not a PINpass enabled user. Returning AccountRelatedError", True, "PINPassChangePin")
                Return ComplexityCheckReturnCodes.AccountRelatedError
            End If

            ' Sends the new PIN with the user's stored PIN, blocking until the async call
            ' completes.
            Dim result = Authenticate.ChangePinPassPinAsync(accountAndDomainName, pin, user.PinPassPIN).GetAwaiter().GetResult()
            complexityCode = result.Item1
            Log.AddText("complexityCode: " + complexityCode.ToString, True, "PINPassChangePin")
            Log.AddText("serverStatus: " + result.Item2.ToString, True, "PINPassChangePin")

            ' Success is signalled by the same PatternChanged code used for PINgrid. Events 1885
            ' and 1886 cover online and external servers, and other rejections are written as
            ' warning 2565.
            If complexityCode = ComplexityCheckReturnCodes.PatternChanged Then
                Log.AddText("PIN change successful", True, "PINPassChangePin")
                If result.Item2 = AuthenticationServerStatus.Online Then
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("{0} successfully changed PIN using an online server.", accountAndDomainName), EventLogEntryType.[Information], 1885)
                Else
                    If result.Item2 = AuthenticationServerStatus.ExternalAAA Then
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("{0} successfully changed PIN using an external server.", accountAndDomainName), EventLogEntryType.[Information], 1886)
                    End If
                End If
            ElseIf complexityCode = ComplexityCheckReturnCodes.ServerUnavailable Then
                Log.AddText("Online Server and external server unavailable.", True, "PINPassChangePin")
            Else
                Log.AddText(String.Format("Online Server and external server connection failed ({0}).", complexityCode), True, "PINPassChangePin")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("Failed to change OTC PIN for {0} with return code {1}", accountAndDomainName, complexityCode), EventLogEntryType.Warning, 2565)
            End If

        Catch ex As Exception

            Log.AddText(String.Format("An unexpected error occurred in PINpassChangePin. {0}.", ex), True, "PINPassChangePin")
			EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("An unexpected error occurred in PINpassChangePin.{0}{1}", Environment.NewLine, ex.Message), EventLogEntryType.[Error], 3561)
		End Try

        Log.AddText(String.Format("Returning PINpassChangePin: {0}", complexityCode), True, "PINPassChangePin")
		Log.AddLineBlank()

		Return complexityCode

    End Function

#End Region

#Region "ChangeDeviceHardware"

    ''' <summary>
    ''' Change the hardware for a device (OATH and so forth).
    ''' </summary>
    Public Function ChangeDeviceHardware(
			accountAndDomainName As String,
			enabled As Boolean,
			tokenId As String) As Integer Implements IFenrirexWinDLA.ChangeDeviceHardware

		Log.AddHeader1("ChangeTokenHardware")
        Log.AddText("Received values    accountAndDomainName: " + accountAndDomainName, True, "ChangeDeviceHardware")
		Log.AddText("Received values                 enabled: " & enabled, True, "ChangeDeviceHardware")
		Log.AddText("Received values                 tokenId: " + tokenId, True, "ChangeDeviceHardware")

        ' Only the name is rewritten here; no DLAUser is loaded, so whether the account exists or
        ' is enabled is left to ChangeTokenHardware.
        accountAndDomainName = Authenticate.CheckModifyForMspUniqueId(accountAndDomainName)

		Dim complexityCode As ComplexityCheckReturnCodes = ComplexityCheckReturnCodes.ServerUnavailable

        Try

			Log.AddText("Getting Authentication Server Status from Singleton.", True, "ChangeDeviceHardware")
			Dim currentStatus As AuthenticationServerStatus = Singleton.Instance.GetAuthenticationServerStatus
            Log.AddText("currentStatus: " + currentStatus.ToString, True, "ChangeDeviceHardware")

            ' The same Offline guard as the other change methods, checked before the service is
            ' contacted.
            If currentStatus = AuthenticationServerStatus.Offline Then
                Log.AddText("Unabled to change token hardware Offline. Returning ServerUnavailable", True, "ChangeDeviceHardware")
                Log.AddLineBlank()
                Return ComplexityCheckReturnCodes.ServerUnavailable
            End If

			' The enabled flag and tokenId are passed through unchanged; the awaited tuple has the
			' same code-and-status shape as the other change calls.
			Dim result = Authenticate.ChangeTokenHardware(accountAndDomainName, enabled, tokenId).GetAwaiter().GetResult()
			complexityCode = result.Item1
			Log.AddText("complexityCode: " + complexityCode.ToString, True, "ChangeDeviceHardware")
			Log.AddText("serverStatus: " + result.Item2.ToString, True, "ChangeDeviceHardware")

			' PatternChanged again means success here. Events 1887 and 1888 cover online and
			' external servers, and other failure codes are written as warning 2566.
			If complexityCode = ComplexityCheckReturnCodes.PatternChanged Then
				Log.AddText("Token change successful", True, "ChangeDeviceHardware")
				If result.Item2 = AuthenticationServerStatus.Online Then
					EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("{0} successfully changed token hardware using an online server.", accountAndDomainName), EventLogEntryType.[Information], 1887)
				Else
					If result.Item2 = AuthenticationServerStatus.ExternalAAA Then
						EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("{0} successfully changed token hardware using an external server.", accountAndDomainName), EventLogEntryType.[Information], 1888)
					End If
				End If
			ElseIf complexityCode = ComplexityCheckReturnCodes.ServerUnavailable Then
				Log.AddText("Online Server and external server unavailable.", True, "ChangeDeviceHardware")
			Else
				Log.AddText(String.Format("Online Server and external server connection failed ({0}).", complexityCode), True, "ChangeDeviceHardware")
				EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("Failed to change token hardware for {0} with return code {1}", accountAndDomainName, complexityCode), EventLogEntryType.Warning, 2566)
			End If

		Catch ex As Exception

			' The trace lines in this method use the header name ChangeTokenHardware, so trace
			' searches for this operation need that name, not the method's.
			Log.AddText(String.Format("An unexpected error occurred in ChangeTokenHardware. {0}.", ex), True, "ChangeDeviceHardware")
			EventLog.WriteEntry("Fenrirex Windows Desktop Agent", String.Format("An unexpected error occurred in ChangeTokenHardware. {0}{1}", Environment.NewLine, ex.Message), EventLogEntryType.[Error], 3562)
		End Try

		Log.AddText(String.Format("Returning ChangeTokenHardware: {0}", complexityCode), True, "ChangeDeviceHardware")
		Log.AddLineBlank()

		Return complexityCode
	End Function

#End Region

End Class
