' Reads the desktop login agent's policy values from the registry into typed properties, applies
' defaults and upper limits, and records whether anything differs from the values held before the
' read. Load is the entry point and only wraps ReadRegistryKeys in log output. ReadRegistryKeys
' handles one setting at a time in a fixed order: it saves the old value, reads and normalises the
' new one inside its own Try block, logs it, and folds the comparison into _PolicyChanged. All
' settings except GroupPolicyRefreshTime come from the WinDLA policy key, and
' GroupPolicyRefreshTime comes from the Windows System policy key. After a Load,
' ToAuthenticationServerManagerPolicy copies the server connection subset into a new
' AuthenticationServerManagerPolicy. All state lives in this instance's fields, so each change
' check compares against whatever the previous Load or a caller's setter left there.
Imports System.Collections.Generic
Imports System.DirectoryServices
Imports System.Linq
Imports Fenrirex.Core
Imports Microsoft.Win32

''' <summary>
''' Class that gets settings from Registry, GPO (using ADM) and sets the default configuration for Desktop Login Agent
''' </summary>
Public Class DesktopLoginAgentPolicy
	#Region "Properties"

	''' <summary>
	''' This flag is cleared at the start of each read, so PolicyChanged reports only changes
	''' found by the latest Load on this instance.
	''' </summary>
	Private _PolicyChanged As Boolean

	''' <summary>
	''' True when at least one setting read by ReadRegistryKeys differs from the value it held
	''' before that read. On a new instance the first Load always reports True, because
	''' FenrirexServerPort always ends up non-zero after a read while its field starts at 0.
	''' </summary>
	Public ReadOnly Property PolicyChanged() As Boolean
		Get
			Return _PolicyChanged
		End Get
	End Property

	''' <summary>
	''' Holds the DWord read as an integer. A thrown read resets it to 0, and if GetValue returns
	''' Nothing, CInt also yields 0 without throwing, so both cases end at the same value.
	''' </summary>
	Private _DevicelessOtpAuthProvider As Integer

	Public Property DevicelessOtpAuthProvider() As Integer
		Get
			Return _DevicelessOtpAuthProvider
		End Get

		Set(value As Integer)
			_DevicelessOtpAuthProvider = value
		End Set
	End Property

	''' <summary>
	''' A thrown read does not reset this flag, unlike EnableAdPasswordless. It keeps the value from
	''' the previous Load or from a caller's setter, and the log then shows that held value as the
	''' default.
	''' </summary>
	Private _EnableSendMeAToken As Boolean

	Public Property EnableSendMeAToken() As Boolean
		Get
			Return _EnableSendMeAToken
		End Get

		Set(value As Boolean)
			_EnableSendMeAToken = value
		End Set
	End Property

	Private _AllowUsernameAndPasswordNonOTP As Boolean

	Public Property AllowUsernameAndPasswordNonOTP() As Boolean
		Get
			Return _AllowUsernameAndPasswordNonOTP
		End Get

		Set(value As Boolean)
			_AllowUsernameAndPasswordNonOTP = value
		End Set
	End Property

	''' <summary>
	''' After a read this is either Nothing or a non-empty array of distinct, trimmed names that
	''' passed IsValidDnsName. ReadRegistryKeys never stores an empty array here.
	''' </summary>
	Private _FenrirexServerNames As String()

	Public Property FenrirexServerNames() As String()
		Get
			Return _FenrirexServerNames
		End Get

		Set(value As String())
			_FenrirexServerNames = value
		End Set
	End Property

	''' <summary>
	''' This is zero only before the first Load. Each read leaves it at the configured non-zero port
	''' or at 14443.
	''' </summary>
	Private _FenrirexServerPort As Integer

	Public Property FenrirexServerPort() As Integer
		Get
			Return _FenrirexServerPort
		End Get

		Set(value As Integer)
			_FenrirexServerPort = value
		End Set
	End Property

	''' <summary>
	''' Holds the registry string as returned, with no trimming. It becomes String.Empty when the
	''' read throws.
	''' </summary>
	Private _ExternalAccessServerAddress As String

	Public Property ExternalAccessServerAddress() As String
		Get
			Return _ExternalAccessServerAddress
		End Get

		Set(value As String)
			_ExternalAccessServerAddress = value
		End Set
	End Property

	''' <summary>
	''' Whole minutes after a read. The default is 60, and values above 1440 are cut to 1440. No
	''' lower bound is applied.
	''' </summary>
	Private _FenrirexServerRefreshTime As TimeSpan

	Public Property FenrirexServerRefreshTime() As TimeSpan
		Get
			Return _FenrirexServerRefreshTime
		End Get

		Set(value As TimeSpan)
			_FenrirexServerRefreshTime = value
		End Set
	End Property

	''' <summary>
	''' Whole seconds after a read. The default is 15, and values above 120 are cut to 120.
	''' </summary>
	Private _DomainAccessTimeout As TimeSpan

	Public Property DomainAccessTimeout() As TimeSpan
		Get
			Return _DomainAccessTimeout
		End Get

		Set(value As TimeSpan)
			_DomainAccessTimeout = value
		End Set
	End Property

	''' <summary>
	''' Whole minutes after a read. A configured 0 becomes 15, and anything above 9999 becomes 9999.
	''' </summary>
	Private _DomainControllerRefreshTime As TimeSpan

	Public Property DomainControllerRefreshTime() As TimeSpan
		Get
			Return _DomainControllerRefreshTime
		End Get

		Set(value As TimeSpan)
			_DomainControllerRefreshTime = value
		End Set
	End Property

	''' <summary>
	''' Same shape as _FenrirexServerNames: either Nothing or distinct, trimmed names that passed
	''' IsValidDnsName.
	''' </summary>
	Private _DomainDCs As String()

	Public Property DomainDCs() As String()
		Get
			Return _DomainDCs
		End Get

		Set(value As String())
			_DomainDCs = value
		End Set
	End Property

	''' <summary>
	''' Parsed and stored with exactly the same rules as _DomainDCs.
	''' </summary>
	Private _DomainGCs As String()

	Public Property DomainGCs() As String()
		Get
			Return _DomainGCs
		End Get

		Set(value As String())
			_DomainGCs = value
		End Set
	End Property

	''' <summary>
	''' Whole seconds after a read. The default is 45, and values above 999 are cut to 999.
	''' </summary>
	Private _FenrirexDLAServiceAccessTimeout As TimeSpan

	Public Property FenrirexDLAServiceAccessTimeout() As TimeSpan
		Get
			Return _FenrirexDLAServiceAccessTimeout
		End Get

		Set(value As TimeSpan)
			_FenrirexDLAServiceAccessTimeout = value
		End Set
	End Property

	''' <summary>
	''' Whole seconds after a read. The default is 15, and values above 60 are cut to 60.
	''' </summary>
	Private _FenrirexServerAccessTimeout As TimeSpan

	Public Property FenrirexServerAccessTimeout() As TimeSpan
		Get
			Return _FenrirexServerAccessTimeout
		End Get

		Set(value As TimeSpan)
			_FenrirexServerAccessTimeout = value
		End Set
	End Property

	''' <summary>
	''' Whole seconds after a read. The default is 8, and values above 60 are cut to 60.
	''' </summary>
	Private _ExternalAccessServerTimeout As TimeSpan

	Public Property ExternalAccessServerTimeout() As TimeSpan
		Get
			Return _ExternalAccessServerTimeout
		End Get

		Set(value As TimeSpan)
			_ExternalAccessServerTimeout = value
		End Set
	End Property

	''' <summary>
	''' Whole seconds after a read. The default is 4, and values above 30 are cut to 30.
	''' </summary>
	Private _OfflineAccessTimeout As TimeSpan

	Public Property OfflineAccessTimeout() As TimeSpan
		Get
			Return _OfflineAccessTimeout
		End Get

		Set(value As TimeSpan)
			_OfflineAccessTimeout = value
		End Set
	End Property

	''' <summary>
	''' Like the other flags read with CBool, apart from EnableAdPasswordless, this keeps its
	''' earlier value when the read throws.
	''' </summary>
	Private _DisableDLAonLAN As Boolean

	Public Property DisableDLAonLAN() As Boolean
		Get
			Return _DisableDLAonLAN
		End Get

		Set(value As Boolean)
			_DisableDLAonLAN = value
		End Set
	End Property

	Private _DisableWindowsUsernamePasswordLogons As Boolean

	Public Property DisableWindowsUsernamePasswordLogons() As Boolean
		Get
			Return _DisableWindowsUsernamePasswordLogons
		End Get

		Set(value As Boolean)
			_DisableWindowsUsernamePasswordLogons = value
		End Set
	End Property

	Private _DisableWindowsSmartCardLogons As Boolean

	Public Property DisableWindowsSmartCardLogons() As Boolean
		Get
			Return _DisableWindowsSmartCardLogons
		End Get

		Set(value As Boolean)
			_DisableWindowsSmartCardLogons = value
		End Set
	End Property

	Private _DisableWindowsLiveIDLogons As Boolean

	Public Property DisableWindowsLiveIDLogons() As Boolean
		Get
			Return _DisableWindowsLiveIDLogons
		End Get

		Set(value As Boolean)
			_DisableWindowsLiveIDLogons = value
		End Set
	End Property

	Private _EnableOTPinSafeMode As Boolean

	Public Property EnableOTPinSafeMode() As Boolean
		Get
			Return _EnableOTPinSafeMode
		End Get

		Set(value As Boolean)
			_EnableOTPinSafeMode = value
		End Set
	End Property

	Private _AllowLocalSAMAccounts As Boolean

	Public Property AllowLocalSAMAccounts() As Boolean
		Get
			Return _AllowLocalSAMAccounts
		End Get

		Set(value As Boolean)
			_AllowLocalSAMAccounts = value
		End Set
	End Property

	Private _DisableOfflineLogons As Boolean

	Public Property DisableOfflineLogons() As Boolean
		Get
			Return _DisableOfflineLogons
		End Get

		Set(value As Boolean)
			_DisableOfflineLogons = value
		End Set
	End Property

	Private _DisableOfflineDevicelessOtpAuth As Boolean

	Public Property DisableOfflineDevicelessOtpAuth() As Boolean
		Get
			Return _DisableOfflineDevicelessOtpAuth
		End Get

		Set(value As Boolean)
			_DisableOfflineDevicelessOtpAuth = value
		End Set
	End Property

	''' <summary>
	''' Hours after a read. A read of 0 and a thrown read both give 24, and any other number is kept
	''' as read.
	''' </summary>
	Private _OfflineADsyncSchedule As Integer

	Public Property OfflineADsyncSchedule() As Integer
		Get
			Return _OfflineADsyncSchedule
		End Get

		Set(value As Integer)
			_OfflineADsyncSchedule = value
		End Set
	End Property

	Private _UseLegacyFenrirexServers As Boolean

	Public Property UseLegacyFenrirexServers() As Boolean
		Get
			Return _UseLegacyFenrirexServers
		End Get

		Set(value As Boolean)
			_UseLegacyFenrirexServers = value
		End Set
	End Property

	Private _EnableAdPasswordless As Boolean

	Public Property EnableAdPasswordless() As Boolean
		Get
			Return _EnableAdPasswordless
		End Get

		Set(value As Boolean)
			_EnableAdPasswordless = value
		End Set
	End Property

	''' <summary>
	''' Whole minutes, taken from the Windows System policy key rather than the WinDLA key. It is 90
	''' when the value is empty or the read throws, and no upper limit is applied.
	''' </summary>
	Private _GroupPolicyRefreshTime As TimeSpan

	Public Property GroupPolicyRefreshTime() As TimeSpan
		Get
			Return _GroupPolicyRefreshTime
		End Get

		Set(value As TimeSpan)
			_GroupPolicyRefreshTime = value
		End Set
	End Property
	#End Region


	#Region "Public Methods"

	''' <summary>
	''' Load settings.
	''' </summary>
	Public Sub Load()
		' All reading and the change check happen inside ReadRegistryKeys, so callers should check
		' PolicyChanged only after this returns. A caller's setter values can be overwritten here,
		' except for flags whose read throws.
		Common.Log.AddHeader1("GPOSettingsDLA Load")
		ReadRegistryKeys()
		Common.Log.AddLineBlank()
	End Sub

	#End Region


	#Region "Private Methods"

	''' <summary>
	''' Read Settings From Fenrirex Registry
	''' </summary>
	''' <remarks></remarks>
	Private Sub ReadRegistryKeys()
		Common.Log.AddHeader2("ReadRegistryKeys")
		_PolicyChanged = False

		' Every setting below is read through this one key, except GroupPolicyRefreshTime, which
		' opens its own key near the end.
		Dim policyRegistry As New Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Fenrirex\WinDLA")

		' These hold each property's value before its read so that the change check can compare
		' against it. They are reused from one setting to the next; oldintegerarr stores the
		' string-array settings.
		Dim oldboolean As Boolean
		Dim oldstring As String
		Dim oldintegerarr As String()
		Dim oldint As Integer
		Dim oldTimeSpan As TimeSpan

		oldint = Me.DevicelessOtpAuthProvider
		Try
			' If GetValue returns Nothing, CInt gives 0 without throwing, which is the same value
			' the Catch sets. A value CInt cannot convert throws and lands in the Catch.
			Me.DevicelessOtpAuthProvider = CInt(policyRegistry.GetValue("DevicelessOtpAuthProvider", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy            DevicelessOtpAuthProvider: " & Me.DevicelessOtpAuthProvider, True)
		Catch ex As Exception
			Me.DevicelessOtpAuthProvider = 0
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy            DevicelessOtpAuthProvider: Not Set. Using default value " & Me.DevicelessOtpAuthProvider, True)
		End Try
		' Every comparison is guarded this way. Once one setting differs, the flag stays True and
		' later comparisons are skipped, but every later setting is still read and logged.
		If Not _PolicyChanged Then _PolicyChanged = oldint <> Me.DevicelessOtpAuthProvider

		oldboolean = Me.EnableSendMeAToken
		Try
			' CBool maps 0 to False and any other number to True, and a Nothing result also gives
			' False. If an exception occurs, the Catch leaves the property untouched, so no change
			' is recorded for it.
			Me.EnableSendMeAToken = CBool(policyRegistry.GetValue("EnableSendMeAToken", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy                   EnableSendMeAToken: " & Me.EnableSendMeAToken, True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                   EnableSendMeAToken: Not Set. Using default value " & Me.EnableSendMeAToken, True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.EnableSendMeAToken

		oldboolean = Me.EnableAdPasswordless
		Try
			' Unlike the neighbouring flags, a thrown read forces this one back to False. As a
			' result, a change from True to False is reported.
			Me.EnableAdPasswordless = CBool(policyRegistry.GetValue("EnableADPasswordless", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy                 EnableADPasswordless: " & Me.EnableAdPasswordless, True)
		Catch ex As Exception
			Me.EnableAdPasswordless = False
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                 EnableADPasswordless: Not Set. Using default value " & Me.EnableAdPasswordless, True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.EnableAdPasswordless

		oldboolean = Me.AllowUsernameAndPasswordNonOTP
		Try
			Me.AllowUsernameAndPasswordNonOTP = CBool(policyRegistry.GetValue("AllowUsernameAndPasswordNonOTP", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy       AllowUsernameAndPasswordNonOTP: " & Me.AllowUsernameAndPasswordNonOTP.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy       AllowUsernameAndPasswordNonOTP: Not Set. Using default value " & Me.AllowUsernameAndPasswordNonOTP.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.AllowUsernameAndPasswordNonOTP

		oldintegerarr = Me.FenrirexServerNames
		Try
			' If GetValue returns Nothing, the ToString call throws, and the Catch clears the list
			' to Nothing.
			Dim dns As String = policyRegistry.GetValue("FenrirexServerNames", RegistryValueKind.String, Nothing).ToString()
			Common.Log.AddText("Policy                FenrirexServerNames: " & dns, True)

			Dim validatedDnsList As New List(Of String)

			' For example, the string "srv1, ,srv1,srv2" splits into four parts. The blank part is
			' dropped after Trim and the second srv1 is skipped as a duplicate, which gives {srv1,
			' srv2} if both names pass IsValidDnsName.
			Dim dnsListArray As String() = dns.Split(New Char() {","c})
			For Each listDns As String In dnsListArray

				Dim itemDns As String = listDns.Trim

				' The duplicate check runs before validation and uses case-sensitive string
				' equality, so "SRV1" and "srv1" are both kept. An invalid name that repeats never
				' enters the list, so it is warned about once for each occurrence.
				If Not String.IsNullOrEmpty(itemDns) AndAlso Not validatedDnsList.Contains(itemDns) Then
					If Fenrirex.Core.Common.IsValidDnsName(itemDns) Then
						validatedDnsList.Add(itemDns)
					Else
						Common.Log.AddText(String.Format("WARNING - Invalid DNS entry: {0}", itemDns), True)
					End If
				End If
			Next

			' An all-blank or all-invalid string stores Nothing rather than an empty array.
			' Consumers therefore see a single "no servers" state.
			If validatedDnsList.Count > 0 Then
				Me.FenrirexServerNames = validatedDnsList.ToArray()
			Else
				Me.FenrirexServerNames = Nothing
			End If
		Catch ex As Exception
			Me.FenrirexServerNames = Nothing
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                FenrirexServerNames: Not Set. Using default value Nothing", True)
		End Try
		' Both sides are arrays or Nothing, and ToArray always builds a fresh array. For that
		' reason the contents are compared through IsArraySame rather than by reference.
		If Not _PolicyChanged Then _PolicyChanged = Not Fenrirex.Core.Common.IsArraySame(oldintegerarr, Me.FenrirexServerNames)

		oldint = Me.FenrirexServerPort
		Try
			' The port is kept as a registry string and converted with CInt. "8443" gives 8443 and
			' an empty string gives 0, while text such as "abc" throws and falls to the Catch.
			Dim port As String = policyRegistry.GetValue("FenrirexServerPort", RegistryValueKind.String, Nothing).ToString()
			Me.FenrirexServerPort = If(String.IsNullOrEmpty(port), 0, CInt(port))

			' Zero is treated as unset and is replaced by 14443. No other range check is made, so
			' any non-zero number is kept as converted.
			If Me.FenrirexServerPort = 0 Then
				Me.FenrirexServerPort = 14443
				Common.Log.AddText("Policy                 FenrirexServerPort: Not Set. Using default value " & Me.FenrirexServerPort, True)
			Else
				Common.Log.AddText("Policy                 FenrirexServerPort: " & Me.FenrirexServerPort, True)
			End If
		Catch ex As Exception
			Me.FenrirexServerPort = 14443
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                 FenrirexServerPort: Not Set. Using default value " & Me.FenrirexServerPort, True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldint = Me.FenrirexServerPort

		oldstring = Me.ExternalAccessServerAddress
		Try
			' No trimming or validation is applied. If GetValue returns Nothing, ToString throws,
			' and the Catch stores String.Empty.
			Me.ExternalAccessServerAddress = policyRegistry.GetValue("ExternalAccessServerAddress", RegistryValueKind.String, Nothing).ToString()
			Common.Log.AddText("Policy          ExternalAccessServerAddress: " & Me.ExternalAccessServerAddress, True)
		Catch ex As Exception
			Me.ExternalAccessServerAddress = String.Empty
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy          ExternalAccessServerAddress: Not Set. Using default value " & Me.ExternalAccessServerAddress, True)
		End Try
		' Visual Basic's <> treats Nothing and an empty string as equal. A move from a never-set
		' field to String.Empty therefore does not count as a change.
		If Not _PolicyChanged Then _PolicyChanged = oldstring <> Me.ExternalAccessServerAddress

		oldTimeSpan = Me.FenrirexServerRefreshTime
		Try
			' The value is read as whole minutes, and the third argument, 60, matches the Catch
			' default. For example, 2000 becomes 1440 after the check below, while 30 stays 30.
			Me.FenrirexServerRefreshTime = TimeSpan.FromMinutes(CInt(policyRegistry.GetValue("FenrirexServerRefreshTime", RegistryValueKind.DWord, 60)))
			If Me.FenrirexServerRefreshTime > TimeSpan.FromMinutes(1440) Then
				Common.Log.AddText("Limiting FenrirexServerRefreshTime to 1440 minutes", True)
				Me.FenrirexServerRefreshTime = TimeSpan.FromMinutes(1440)
			End If
			Common.Log.AddText("Policy          FenrirexServerRefreshTime: " & Me.FenrirexServerRefreshTime.TotalMinutes & " minutes", True)
		Catch ex As Exception
			Me.FenrirexServerRefreshTime = TimeSpan.FromMinutes(60)
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy          FenrirexServerRefreshTime: Not Set. Using default value " & Me.FenrirexServerRefreshTime.TotalMinutes & " minutes", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldTimeSpan = Me.FenrirexServerRefreshTime

		oldTimeSpan = Me.DomainAccessTimeout
		Try
			Me.DomainAccessTimeout = TimeSpan.FromSeconds(CInt(policyRegistry.GetValue("DomainAccessTimeout", RegistryValueKind.DWord, 15)))
			' Unlike FenrirexServerRefreshTime, the raw value is logged before the 120-second
			' limit. The log then shows the read value followed by a "Limiting" line.
			Common.Log.AddText("Policy                  DomainAccessTimeout: " & Me.DomainAccessTimeout.TotalSeconds & " seconds", True)

			' For example, 300 is logged as 300 seconds and then reduced to 120. Only the upper
			' bound is enforced, so 0 stays 0.
			If Me.DomainAccessTimeout > TimeSpan.FromSeconds(120) Then
				Common.Log.AddText("Limiting DomainAccessTimeout to 120 seconds", True)
				Me.DomainAccessTimeout = TimeSpan.FromSeconds(120)
			End If
		Catch ex As Exception
			Me.DomainAccessTimeout = TimeSpan.FromSeconds(15)
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                  DomainAccessTimeout: Not Set. Using default value " & Me.DomainAccessTimeout.TotalSeconds & " seconds", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldTimeSpan = Me.DomainAccessTimeout

		oldTimeSpan = Me.DomainControllerRefreshTime
		Try
			Me.DomainControllerRefreshTime = TimeSpan.FromMinutes(CInt(policyRegistry.GetValue("DomainControllerRefreshTime", RegistryValueKind.DWord, 15)))

			' This is the only TimeSpan setting here that rejects zero. A configured 0 becomes 15
			' minutes, and 20000 becomes 9999.
			If Me.DomainControllerRefreshTime.TotalMilliseconds = 0 Then
				Me.DomainControllerRefreshTime = TimeSpan.FromMinutes(15)
				Common.Log.AddText("Policy          DomainControllerRefreshTime: Forcing default value " & Me.DomainControllerRefreshTime.TotalMinutes & " minutes", True)
			ElseIf Me.DomainControllerRefreshTime > TimeSpan.FromMinutes(9999) Then
				Me.DomainControllerRefreshTime = TimeSpan.FromMinutes(9999)
				Common.Log.AddText("Policy          DomainControllerRefreshTime: Limited value to " & Me.DomainControllerRefreshTime.TotalMinutes & " minutes", True)
			Else
				Common.Log.AddText("Policy          DomainControllerRefreshTime: " & Me.DomainControllerRefreshTime.TotalMinutes & " minutes", True)
			End If
		Catch ex As Exception
			Me.DomainControllerRefreshTime = TimeSpan.FromMinutes(15)
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy          DomainControllerRefreshTime: Not Set. Using default value " & Me.DomainControllerRefreshTime.TotalMinutes & " minutes", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldTimeSpan = Me.DomainControllerRefreshTime

		oldTimeSpan = Me.FenrirexDLAServiceAccessTimeout
		Try
			' This follows the same log-then-limit order as DomainAccessTimeout: a configured 1500
			' is logged first and then reduced to 999.
			Me.FenrirexDLAServiceAccessTimeout = TimeSpan.FromSeconds(CInt(policyRegistry.GetValue("FenrirexDLAServiceAccessTimeout", RegistryValueKind.DWord, 45)))
			Common.Log.AddText("Policy    FenrirexDLAServiceAccessTimeout: " & Me.FenrirexDLAServiceAccessTimeout.TotalSeconds & " seconds", True)

			If Me.FenrirexDLAServiceAccessTimeout > TimeSpan.FromSeconds(999) Then
				Common.Log.AddText("Limiting FenrirexDLAServiceAccessTimeout to 999 seconds", True)
				Me.FenrirexDLAServiceAccessTimeout = TimeSpan.FromSeconds(999)
			End If
		Catch ex As Exception
			Me.FenrirexDLAServiceAccessTimeout = TimeSpan.FromSeconds(45)
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy    FenrirexDLAServiceAccessTimeout: Not Set. Using default value " & Me.FenrirexDLAServiceAccessTimeout.TotalSeconds & " seconds", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldTimeSpan = Me.FenrirexDLAServiceAccessTimeout

		oldTimeSpan = Me.FenrirexServerAccessTimeout
		Try
			' A configured 90 is logged as read and then reduced to 60 by the check below.
			Me.FenrirexServerAccessTimeout = TimeSpan.FromSeconds(CInt(policyRegistry.GetValue("FenrirexServerAccessTimeout", RegistryValueKind.DWord, 15)))
			Common.Log.AddText("Policy        FenrirexServerAccessTimeout: " & Me.FenrirexServerAccessTimeout.TotalSeconds & " seconds", True)

			If Me.FenrirexServerAccessTimeout > TimeSpan.FromSeconds(60) Then
				Common.Log.AddText("Limiting FenrirexServerAccessTimeout to 60 seconds", True)
				Me.FenrirexServerAccessTimeout = TimeSpan.FromSeconds(60)
			End If
		Catch ex As Exception
			Me.FenrirexServerAccessTimeout = TimeSpan.FromSeconds(15)
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy        FenrirexServerAccessTimeout: Not Set. Using default value " & Me.FenrirexServerAccessTimeout.TotalSeconds & " seconds", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldTimeSpan = Me.FenrirexServerAccessTimeout

		oldTimeSpan = Me.ExternalAccessServerTimeout
		Try
			' A configured 100 is logged as read and then reduced to 60 by the check below.
			Me.ExternalAccessServerTimeout = TimeSpan.FromSeconds(CInt(policyRegistry.GetValue("ExternalAccessServerTimeout", RegistryValueKind.DWord, 8)))
			Common.Log.AddText("Policy          ExternalAccessServerTimeout: " & Me.ExternalAccessServerTimeout.TotalSeconds & " seconds", True)

			If Me.ExternalAccessServerTimeout > TimeSpan.FromSeconds(60) Then
				Common.Log.AddText("Limiting ExternalAccessServerTimeout to 60 seconds", True)
				Me.ExternalAccessServerTimeout = TimeSpan.FromSeconds(60)
			End If
		Catch ex As Exception
			Me.ExternalAccessServerTimeout = TimeSpan.FromSeconds(8)
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy          ExternalAccessServerTimeout: Not Set. Using default value " & Me.ExternalAccessServerTimeout.TotalSeconds & " seconds", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldTimeSpan = Me.ExternalAccessServerTimeout

		oldTimeSpan = Me.OfflineAccessTimeout
		Try
			' A configured 45 is logged as read and then reduced to 30 by the check below.
			Me.OfflineAccessTimeout = TimeSpan.FromSeconds(CInt(policyRegistry.GetValue("OfflineAccessTimeout", RegistryValueKind.DWord, 4)))
			Common.Log.AddText("Policy                 OfflineAccessTimeout: " & Me.OfflineAccessTimeout.TotalSeconds & " seconds", True)

			If Me.OfflineAccessTimeout > TimeSpan.FromSeconds(30) Then
				Common.Log.AddText("Limiting OfflineAccessTimeout to 30 seconds", True)
				Me.OfflineAccessTimeout = TimeSpan.FromSeconds(30)
			End If
		Catch ex As Exception
			Me.OfflineAccessTimeout = TimeSpan.FromSeconds(4)
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                 OfflineAccessTimeout: Not Set. Using default value " & Me.OfflineAccessTimeout.TotalSeconds & " seconds", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldTimeSpan = Me.OfflineAccessTimeout

		oldintegerarr = Me.DomainDCs
		Try
			' This uses the same split, trim, de-duplicate and validate rules as
			' FenrirexServerNames. An empty or all-invalid list gives Nothing.
			Dim dns As String = policyRegistry.GetValue("DomainDCs", RegistryValueKind.String, Nothing).ToString()
			Common.Log.AddText("Policy                            DomainDCs: " & dns, True)

			Dim validatedDnsList As New List(Of String)

			Dim dnsListArray As String() = dns.Split(New Char() {","c})
			For Each listDns As String In dnsListArray

				Dim itemDns As String = listDns.Trim

				If Not String.IsNullOrEmpty(itemDns) AndAlso Not validatedDnsList.Contains(itemDns) Then
					If Fenrirex.Core.Common.IsValidDnsName(itemDns) Then
						validatedDnsList.Add(itemDns)
					Else
						Common.Log.AddText(String.Format("WARNING - Invalid DNS entry: {0}", itemDns), True)
					End If
				End If
			Next

			If validatedDnsList.Count > 0 Then
				Me.DomainDCs = validatedDnsList.ToArray()
			Else
				Me.DomainDCs = Nothing
			End If
		Catch ex As Exception
			Me.DomainDCs = Nothing
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                            DomainDCs: Not Set. Using default value Nothing", True)
		End Try
		' Like FenrirexServerNames, both sides are Nothing or a fresh array, so the contents are
		' compared through IsArraySame.
		If Not _PolicyChanged Then _PolicyChanged = Not Fenrirex.Core.Common.IsArraySame(oldintegerarr, Me.DomainDCs)

		oldintegerarr = Me.DomainGCs
		Try
			' DomainGCs is parsed with the same split, trim, de-duplicate and validate rules as
			' DomainDCs.
			Dim dns As String = policyRegistry.GetValue("DomainGCs", RegistryValueKind.String, Nothing).ToString()
			Common.Log.AddText("Policy                            DomainGCs: " & dns, True)

			Dim validatedDnsList As New List(Of String)

			Dim dnsListArray As String() = dns.Split(New Char() {","c})
			For Each listDns As String In dnsListArray

				Dim itemDns As String = listDns.Trim

				If Not String.IsNullOrEmpty(itemDns) AndAlso Not validatedDnsList.Contains(itemDns) Then
					If Fenrirex.Core.Common.IsValidDnsName(itemDns) Then
						validatedDnsList.Add(itemDns)
					Else
						Common.Log.AddText(String.Format("WARNING - Invalid DNS entry: {0}", itemDns), True)
					End If
				End If
			Next

			If validatedDnsList.Count > 0 Then
				Me.DomainGCs = validatedDnsList.ToArray()
			Else
				Me.DomainGCs = Nothing
			End If
		Catch ex As Exception
			Me.DomainGCs = Nothing
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                            DomainGCs: Not Set. Using default value Nothing", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not Fenrirex.Core.Common.IsArraySame(oldintegerarr, Me.DomainGCs)

		oldboolean = Me.DisableDLAonLAN
		Try
			' From here on, each flag follows the EnableSendMeAToken rule: a thrown read keeps the
			' previous value, and no change is recorded.
			Me.DisableDLAonLAN = CBool(policyRegistry.GetValue("DisableDLAonLAN", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy                      DisableDLAonLAN: " & Me.DisableDLAonLAN.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                      DisableDLAonLAN: Not Set. Using default value " & Me.DisableDLAonLAN.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.DisableDLAonLAN

		oldboolean = Me.DisableWindowsUsernamePasswordLogons
		Try
			Me.DisableWindowsUsernamePasswordLogons = CBool(policyRegistry.GetValue("DisableWindowsUsernamePasswordLogons", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy DisableWindowsUsernamePasswordLogons: " & Me.DisableWindowsUsernamePasswordLogons.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy DisableWindowsUsernamePasswordLogons: Not Set. Using default value " & Me.DisableWindowsUsernamePasswordLogons.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.DisableWindowsUsernamePasswordLogons

		oldboolean = Me.DisableWindowsSmartCardLogons
		Try
			Me.DisableWindowsSmartCardLogons = CBool(policyRegistry.GetValue("DisableWindowsSmartCardLogons", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy        DisableWindowsSmartCardLogons: " & Me.DisableWindowsSmartCardLogons.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy        DisableWindowsSmartCardLogons: Not Set. Using default value " & Me.DisableWindowsSmartCardLogons.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.DisableWindowsSmartCardLogons

		oldboolean = Me.DisableWindowsLiveIDLogons
		Try
			Me.DisableWindowsLiveIDLogons = CBool(policyRegistry.GetValue("DisableWindowsLiveIDLogons", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy           DisableWindowsLiveIDLogons: " & Me.DisableWindowsLiveIDLogons.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy           DisableWindowsLiveIDLogons: Not Set. Using default value " & Me.DisableWindowsLiveIDLogons.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.DisableWindowsLiveIDLogons

		oldboolean = Me.EnableOTPinSafeMode
		Try
			Me.EnableOTPinSafeMode = CBool(policyRegistry.GetValue("EnableOTPinSafeMode", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy                  EnableOTPinSafeMode: " & Me.EnableOTPinSafeMode.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                  EnableOTPinSafeMode: Not Set. Using default value " & Me.EnableOTPinSafeMode.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.EnableOTPinSafeMode

		oldboolean = Me.AllowLocalSAMAccounts
		Try
			Me.AllowLocalSAMAccounts = CBool(policyRegistry.GetValue("AllowLocalSAMAccounts", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy                AllowLocalSAMAccounts: " & Me.AllowLocalSAMAccounts.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                AllowLocalSAMAccounts: Not Set. Using default value " & Me.AllowLocalSAMAccounts.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.AllowLocalSAMAccounts

		oldboolean = Me.DisableOfflineLogons
		Try
			Me.DisableOfflineLogons = CBool(policyRegistry.GetValue("DisableOfflineLogons", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy                 DisableOfflineLogons: " & Me.DisableOfflineLogons.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy                 DisableOfflineLogons: Not Set. Using default value " & Me.DisableOfflineLogons.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.DisableOfflineLogons

		oldboolean = Me.DisableOfflineDevicelessOtpAuth
		Try
			Me.DisableOfflineDevicelessOtpAuth = CBool(policyRegistry.GetValue("DisableOfflineDevicelessOtpAuth", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy      DisableOfflineDevicelessOtpAuth: " & Me.DisableOfflineDevicelessOtpAuth.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy      DisableOfflineDevicelessOtpAuth: Not Set. Using default value " & Me.DisableOfflineDevicelessOtpAuth.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.DisableOfflineDevicelessOtpAuth

		oldint = Me.OfflineADsyncSchedule
		Try
			' If GetValue returns Nothing, CInt yields 0. A missing value then reaches the zero
			' check below in the same way as an explicit 0.
			Me.OfflineADsyncSchedule = CInt(policyRegistry.GetValue("OfflineADsyncSchedule", RegistryValueKind.DWord, Nothing))
			' A value of 0 hours means unset and becomes 24. Any other number, including a
			' negative one, is kept as read.
			If Me.OfflineADsyncSchedule = 0 Then
				Me.OfflineADsyncSchedule = 24
				Common.Log.AddText("Policy                OfflineADsyncSchedule: Not Set. Using default value " & Me.OfflineADsyncSchedule.ToString() & " hours", True)
			Else
				Common.Log.AddText("Policy                OfflineADsyncSchedule: " & Me.OfflineADsyncSchedule & " hours", True)
			End If
		Catch ex As Exception
			' This Catch writes no ERROR line, unlike most blocks above. A conversion failure here
			' shows up only as the default message.
			Me.OfflineADsyncSchedule = 24
			Common.Log.AddText("Policy                OfflineADsyncSchedule: Not Set. Using default value " & Me.OfflineADsyncSchedule.ToString() & " hours", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldint = Me.OfflineADsyncSchedule

		oldboolean = Me.UseLegacyFenrirexServers
		Try
			' A thrown read leaves the previous value in place. This value is also copied by
			' ToAuthenticationServerManagerPolicy, so it can carry over from an earlier Load.
			Me.UseLegacyFenrirexServers = CBool(policyRegistry.GetValue("UseLegacyFenrirexServers", RegistryValueKind.DWord, Nothing))
			Common.Log.AddText("Policy           UseLegacyFenrirexServers: " & Me.UseLegacyFenrirexServers.ToString(), True)
		Catch ex As Exception
			Common.Log.AddText("ERROR:" & ex.Message, True)
			Common.Log.AddText("Policy           UseLegacyFenrirexServers: Not Set. Using default value " & Me.UseLegacyFenrirexServers.ToString(), True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldboolean = Me.UseLegacyFenrirexServers

		'System Configuration
		oldTimeSpan = Me.GroupPolicyRefreshTime
		Try
			' The key is opened inside the Try, so any exception from opening it or from reading
			' the value ends in the 90-minute default.
			Dim registrySystem As New Registry("HKEY_LOCAL_MACHINE\Software\Policies\Microsoft\Windows\System")
			Dim strGroupPolicyRefreshTime As String = registrySystem.GetValue("GroupPolicyRefreshTime", RegistryValueKind.String, Nothing).ToString()
			' The value is read as a string. An empty string gives 90, "120" gives 120 minutes,
			' and non-numeric text throws to the Catch. A "0" is kept as zero minutes.
			Me.GroupPolicyRefreshTime = TimeSpan.FromMinutes(If(String.IsNullOrEmpty(strGroupPolicyRefreshTime), 90, CInt(strGroupPolicyRefreshTime)))
			Common.Log.AddText("OS Policy            GroupPolicyRefreshTime: " & Me.GroupPolicyRefreshTime.TotalMinutes & " minutes", True)
		Catch ex As Exception
			Me.GroupPolicyRefreshTime = TimeSpan.FromMinutes(90)
			Common.Log.AddText("OS Policy            GroupPolicyRefreshTime: Not set. Using default value " & Me.GroupPolicyRefreshTime.TotalMinutes & " minutes", True)
		End Try
		If Not _PolicyChanged Then _PolicyChanged = Not oldTimeSpan = Me.GroupPolicyRefreshTime

		' This reports the combined result of every comparison above.
		Common.Log.AddText(String.Format("Policy Changed: {0}", Me.PolicyChanged), True)
		Common.Log.AddLineBlank()
	End Sub
	#End Region

	''' <summary>
	''' Call Load first. Before any read, the copied port is 0, the server names and the address are
	''' Nothing, and every copied TimeSpan is zero.
	''' </summary>
	Public Function ToAuthenticationServerManagerPolicy() As AuthenticationServerManagerPolicy
		Common.Log.AddHeader1("ToAuthenticationServerManagerPolicy")
		'Copy required authentication service manager properties
		Dim policy As New AuthenticationServerManagerPolicy(Common.Log)
		' Only the server connection settings listed below are copied. DomainDCs, DomainGCs,
		' DomainControllerRefreshTime and FenrirexDLAServiceAccessTimeout are not passed on.
		' FenrirexServerNames may be Nothing when no valid name was configured.
		policy.FenrirexServerNames = Me.FenrirexServerNames
		' After a Load this is never 0, because ReadRegistryKeys substitutes 14443 for an unset or
		' unreadable port.
		policy.FenrirexServerPort = Me.FenrirexServerPort
		policy.FenrirexServerRefreshTime = Me.FenrirexServerRefreshTime
		policy.FenrirexServerAccessTimeout = Me.FenrirexServerAccessTimeout
		policy.ExternalAccessServerTimeout = Me.ExternalAccessServerTimeout
		policy.OfflineAccessTimeout = Me.OfflineAccessTimeout
		policy.DomainAccessTimeout = Me.DomainAccessTimeout
		policy.ExternalAccessServerAddress = Me.ExternalAccessServerAddress
		' If the last read of this flag threw, the value passed on is the one from an earlier Load
		' or from a setter.
		policy.UseLegacyFenrirexServers = Me.UseLegacyFenrirexServers

		Common.Log.AddText("Properties have been set.", True)
		Common.Log.AddLineBlank()
		' A new object is built on each call. A later Load assigns new values to this instance
		' only, so an object already returned keeps its old settings until this method is called
		' again.
		Return policy
	End Function

End Class
