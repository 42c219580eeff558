' Loads the agent's group-policy settings from two HKLM policy keys into properties and records
' whether anything changed since the previous load. Load is the entry point, and it delegates to
' ReadRegistryKeys. That method reads each value in a fixed order: it saves the old property
' value, reads and normalizes the new one (defaults, caps, list parsing, one OS-version override),
' logs it, and then folds the comparison into _PolicyChanged. A read that throws never escapes;
' each setting falls back to a default or to its prior value. ToAuthenticationServerManagerPolicy
' then copies the connection-related subset into a separate policy object, so it should run after
' Load.
Imports Fenrirex.Common
Imports Fenrirex.Core

Public Class DesktopLoginAgentPolicy
    ''' <summary>
    ''' Compared by exact string equality with the text of Environment.OSVersion.Version. Its only
    ''' use is to force DevicelessOtpAuthProvider from 1 to 0 on a matching machine.
    ''' </summary>
    Private Const WindowsServer2016Version As String = "10.0.14393.0"
    ''' <summary>
    ''' Cleared at the start of each Load and set True at the first differing value, so it
    ''' reports only the changes found by the latest Load.
    ''' </summary>
    Private _PolicyChanged As Boolean
    'OS Policy
    Private _DevicelessOtpAuthProvider As Integer
    'Registry Policy
    Private _EnableSendMeAToken As Boolean
    ''' <summary>
    ''' Like the other Boolean settings read with no fallback assignment, this keeps whatever it
    ''' held before Load when the registry read throws.
    ''' </summary>
    Private _AllowUsernameAndPasswordNonOTP As Boolean
    ''' <summary>
    ''' Holds the validated, de-duplicated host names parsed from a comma-separated string, or
    ''' Nothing when no usable entry remains or the read fails. It is never an empty array after
    ''' Load.
    ''' </summary>
    Private _FenrirexServerNames As String()
    ''' <summary>
    ''' After Load this is never 0. An empty, zero or unreadable value becomes 14443.
    ''' </summary>
    Private _FenrirexServerPort As Integer
    ''' <summary>
    ''' Set to String.Empty when the read fails, so after a failed read it is empty rather than
    ''' Nothing.
    ''' </summary>
    Private _ExternalAccessServerAddress As String
    ''' <summary>
    ''' Built from minutes. Load caps it at 1440 minutes and uses 60 minutes when the read throws.
    ''' </summary>
    Private _FenrirexServerRefreshTime As TimeSpan
    ''' <summary>
    ''' Built from seconds. Load caps it at 120 seconds and uses 15 seconds when the read throws.
    ''' </summary>
    Private _DomainAccessTimeout As TimeSpan
    ''' <summary>
    ''' Built from minutes. Load turns 0 into 15 minutes, caps it at 9999 minutes, and uses 15
    ''' minutes when the read throws.
    ''' </summary>
    Private _DomainControllerRefreshTime As TimeSpan
    ''' <summary>
    ''' Parsed the same way as FenrirexServerNames, and the same goes for DomainGCs. Each is either
    ''' Nothing or a non-empty array of distinct names that passed IsValidDnsName.
    ''' </summary>
    Private _DomainDCs As String()
    Private _DomainGCs As String()
    ''' <summary>
    ''' Built from seconds. Load caps it at 999 seconds and uses 45 seconds when the read throws.
    ''' </summary>
    Private _FenrirexWDAServiceAccessTimeout As TimeSpan
    ''' <summary>
    ''' Built from seconds. Load caps it at 60 seconds and uses 15 seconds when the read throws.
    ''' </summary>
    Private _FenrirexServerAccessTimeout As TimeSpan
    ''' <summary>
    ''' Built from seconds. Load caps it at 60 seconds and uses 8 seconds when the read throws.
    ''' </summary>
    Private _ExternalAccessServerTimeout As TimeSpan
    ''' <summary>
    ''' Built from seconds. Load caps it at 30 seconds and uses 4 seconds when the read throws.
    ''' </summary>
    Private _OfflineAccessTimeout As TimeSpan
    Private _DisableWDAOnLAN As Boolean
    Private _EnableOTPinSafeMode As Boolean
    Private _AllowLocalSAMAccounts As Boolean
    Private _DisableOfflineLogons As Boolean
    Private _DisableOfflineDevicelessOtpAuth As Boolean
    ''' <summary>
    ''' Counted in hours, judging by the log text. Load replaces 0 or a failed read with 24.
    ''' </summary>
    Private _OfflineADsyncSchedule As Integer
    Private _DisableMFA As Boolean
    Private _DisablePSM As Boolean
    ''' <summary>
    ''' Unlike most Boolean settings, this is reset to False when its read throws instead of keeping
    ''' its earlier value.
    ''' </summary>
    Private _EnableAdPasswordless As Boolean
    ''' <summary>
    ''' Read from the Windows system policy key rather than the agent key. It is built from minutes,
    ''' and 90 is used when the value is empty or unreadable.
    ''' </summary>
    Private _GroupPolicyRefreshTime As TimeSpan
    Private _EnablePasswordResetEmail As Boolean
    Private _EnablePasswordResetSms As Boolean
    Private _NotifyAdAccountExpireDays As Integer
    Private _NotifyAdPasswordExpireDays As Integer
    Private _DisableMFACredentialPrompting As Boolean
    ''' <summary>
    ''' Built from seconds. Load caps it at 300 seconds and uses 120 seconds when the read throws.
    ''' DevicePairTimeout follows the same rules.
    ''' </summary>
    Private _PushAuthenticationTimeout As TimeSpan
    Private _DevicePairTimeout As TimeSpan
    'MSP Registry policy
    Private _MspUniqueIdKeyName As String
    Private _MspUniqueIdKeyValue As String

    ''' <summary>
    ''' Compares against the values this instance held before Load. On a fresh instance those
    ''' are type defaults, so the first Load reports True unless a caller preset the properties.
    ''' For example, FenrirexServerPort starts at 0 and Load never leaves it at 0.
    ''' </summary>
    Public ReadOnly Property PolicyChanged As Boolean
        Get
            Return _PolicyChanged
        End Get
    End Property
    ''' <summary>
    ''' Every property here is a plain pass-through to its field. The defaults, caps and list
    ''' parsing are applied only inside ReadRegistryKeys, so a value assigned directly through a
    ''' setter is stored unchecked.
    ''' </summary>
    Public Property DevicelessOtpAuthProvider As Integer
        Set(value As Integer)
            _DevicelessOtpAuthProvider = value
        End Set
        Get
            Return _DevicelessOtpAuthProvider
        End Get
    End Property
    Public Property EnableSendMeAToken As Boolean
        Set(value As Boolean)
            _EnableSendMeAToken = value
        End Set
        Get
            Return _EnableSendMeAToken
        End Get
    End Property
    Public Property AllowUsernameAndPasswordNonOTP As Boolean
        Set(value As Boolean)
            _AllowUsernameAndPasswordNonOTP = value
        End Set
        Get
            Return _AllowUsernameAndPasswordNonOTP
        End Get
    End Property
    Public Property FenrirexServerNames As String()
        Set(value As String())
            _FenrirexServerNames = value
        End Set
        Get
            Return _FenrirexServerNames
        End Get
    End Property
    Public Property FenrirexServerPort As Integer
        Set(value As Integer)
            _FenrirexServerPort = value
        End Set
        Get
            Return _FenrirexServerPort
        End Get
    End Property
    Public Property ExternalAccessServerAddress As String
        Set(value As String)
            _ExternalAccessServerAddress = value
        End Set
        Get
            Return _ExternalAccessServerAddress
        End Get
    End Property
    Public Property FenrirexServerRefreshTime As TimeSpan
        Set(value As TimeSpan)
            _FenrirexServerRefreshTime = value
        End Set
        Get
            Return _FenrirexServerRefreshTime
        End Get
    End Property
    Public Property DomainAccessTimeout As TimeSpan
        Set(value As TimeSpan)
            _DomainAccessTimeout = value
        End Set
        Get
            Return _DomainAccessTimeout
        End Get
    End Property
    Public Property DomainControllerRefreshTime As TimeSpan
        Set(value As TimeSpan)
            _DomainControllerRefreshTime = value
        End Set
        Get
            Return _DomainControllerRefreshTime
        End Get
    End Property
    Public Property DomainDCs As String()
        Set(value As String())
            _DomainDCs = value
        End Set
        Get
            Return _DomainDCs
        End Get
    End Property
    Public Property DomainGCs As String()
        Set(value As String())
            _DomainGCs = value
        End Set
        Get
            Return _DomainGCs
        End Get
    End Property
    Public Property FenrirexWDAServiceAccessTimeout As TimeSpan
        Set(value As TimeSpan)
            _FenrirexWDAServiceAccessTimeout = value
        End Set
        Get
            Return _FenrirexWDAServiceAccessTimeout
        End Get
    End Property
    Public Property FenrirexServerAccessTimeout As TimeSpan
        Set(value As TimeSpan)
            _FenrirexServerAccessTimeout = value
        End Set
        Get
            Return _FenrirexServerAccessTimeout
        End Get
    End Property
    Public Property ExternalAccessServerTimeout As TimeSpan
        Set(value As TimeSpan)
            _ExternalAccessServerTimeout = value
        End Set
        Get
            Return _ExternalAccessServerTimeout
        End Get
    End Property
    Public Property OfflineAccessTimeout As TimeSpan
        Set(value As TimeSpan)
            _OfflineAccessTimeout = value
        End Set
        Get
            Return _OfflineAccessTimeout
        End Get
    End Property

    Public Property DisableWDAOnLAN As Boolean
        Set(value As Boolean)
            _DisableWDAOnLAN = value
        End Set
        Get
            Return _DisableWDAOnLAN
        End Get
    End Property
    Public Property EnableOTPinSafeMode As Boolean
        Set(value As Boolean)
            _EnableOTPinSafeMode = value
        End Set
        Get
            Return _EnableOTPinSafeMode
        End Get
    End Property
    Public Property AllowLocalSAMAccounts As Boolean
        Set(value As Boolean)
            _AllowLocalSAMAccounts = value
        End Set
        Get
            Return _AllowLocalSAMAccounts
        End Get
    End Property
    Public Property DisableOfflineLogons As Boolean
        Set(value As Boolean)
            _DisableOfflineLogons = value
        End Set
        Get
            Return _DisableOfflineLogons
        End Get
    End Property
    Public Property DisableOfflineDevicelessOtpAuth As Boolean
        Set(value As Boolean)
            _DisableOfflineDevicelessOtpAuth = value
        End Set
        Get
            Return _DisableOfflineDevicelessOtpAuth
        End Get
    End Property
    Public Property OfflineADsyncSchedule As Integer
        Set(value As Integer)
            _OfflineADsyncSchedule = value
        End Set
        Get
            Return _OfflineADsyncSchedule
        End Get
    End Property
    Public Property DisableMFA As Boolean
        Set(value As Boolean)
            _DisableMFA = value
        End Set
        Get
            Return _DisableMFA
        End Get
    End Property
    Public Property DisablePSM As Boolean
        Set(value As Boolean)
            _DisablePSM = value
        End Set
        Get
            Return _DisablePSM
        End Get
    End Property
    Public Property EnableAdPasswordless As Boolean
        Set(value As Boolean)
            _EnableAdPasswordless = value
        End Set
        Get
            Return _EnableAdPasswordless
        End Get
    End Property
    Public Property GroupPolicyRefreshTime As TimeSpan
        Set(value As TimeSpan)
            _GroupPolicyRefreshTime = value
        End Set
        Get
            Return _GroupPolicyRefreshTime
        End Get
    End Property
    Public Property EnablePasswordResetEmail As Boolean
        Set(value As Boolean)
            _EnablePasswordResetEmail = value
        End Set
        Get
            Return _EnablePasswordResetEmail
        End Get
    End Property
    Public Property EnablePasswordResetSms As Boolean
        Set(value As Boolean)
            _EnablePasswordResetSms = value
        End Set
        Get
            Return _EnablePasswordResetSms
        End Get
    End Property
    Public Property NotifyAdAccountExpireDays As Integer
        Set(value As Integer)
            _NotifyAdAccountExpireDays = value
        End Set
        Get
            Return _NotifyAdAccountExpireDays
        End Get
    End Property
    Public Property NotifyAdPasswordExpireDays As Integer
        Set(value As Integer)
            _NotifyAdPasswordExpireDays = value
        End Set
        Get
            Return _NotifyAdPasswordExpireDays
        End Get
    End Property
    Public Property DisableMFACredentialPrompting As Boolean
        Set(value As Boolean)
            _DisableMFACredentialPrompting = value
        End Set
        Get
            Return _DisableMFACredentialPrompting
        End Get
    End Property
    Public Property PushAuthenticationTimeout As TimeSpan
        Set(value As TimeSpan)
            _PushAuthenticationTimeout = value
        End Set
        Get
            Return _PushAuthenticationTimeout
        End Get
    End Property
    Public Property DevicePairTimeout As TimeSpan
        Set(value As TimeSpan)
            _DevicePairTimeout = value
        End Set
        Get
            Return _DevicePairTimeout
        End Get
    End Property
    Public Property MspUniqueIdKeyName As String
        Set(value As String)
            _MspUniqueIdKeyName = value
        End Set
        Get
            Return _MspUniqueIdKeyName
        End Get
    End Property
    Public Property MspUniqueIdKeyValue As String
        Set(value As String)
            _MspUniqueIdKeyValue = value
        End Set
        Get
            Return _MspUniqueIdKeyValue
        End Get
    End Property
    ''' <summary>
    ''' Leaves every field at its type default: False, 0, Nothing or TimeSpan.Zero. These defaults
    ''' are what the first Load compares against.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Can be called repeatedly. Each call re-reads every setting and recomputes PolicyChanged
    ''' against the values left by the previous call.
    ''' </summary>
    Public Sub Load()
        Log.AddHeader1("GPOSettingsDLA Load")
        ReadRegistryKeys()
    End Sub

    ''' <summary>
    ''' Each block follows one template: save the current value, read and normalize inside Try, log,
    ''' then compare. A later comparison runs only while _PolicyChanged is still False. The blocks
    ''' write through the public properties, so the saved old value is the value exposed to callers.
    ''' </summary>
    Private Sub ReadRegistryKeys()
        Log.AddHeader2("ReadRegistryKeys")
        _PolicyChanged = False
        ' Every read up to the OS-policy section goes through this handle. The variable is
        ' reassigned to a different key near the end, so any new agent setting must be read before
        ' that point.
        Dim reg As New Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Fenrirex\Windows Desktop Agent")

        'Read Policy DisableMFA
        Dim oldValueBool As Boolean = DisableMFA
        ' Nothing is assigned in the Catch branch here, so a throwing read leaves DisableMFA at
        ' its previous value. The change check below then sees no difference for this setting.
        Try
            ' The value returned as Object is converted implicitly to Boolean. If GetValue hands
            ' back Nothing, VB converts it to False without throwing; any nonzero DWORD becomes
            ' True.
            DisableMFA = reg.GetValue("DisableMFA", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy                           DisableMFA: {DisableMFA}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                           DisableMFA: Not Set. Using default value {DisableMFA}", True, NameOf(ReadRegistryKeys))
        End Try
        ' Comparing after normalization means only an effective change counts. For example, a
        ' value that was never set and was already at its fallback last time leaves the flag
        ' untouched.
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> DisableMFA
        End If

        'Read Policy DisablePSM
        oldValueBool = DisablePSM
        Try
            DisablePSM = reg.GetValue("DisablePSM", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy                           DisablePSM: {DisablePSM}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                           DisablePSM: Not Set. Using default value {DisablePSM}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> DisablePSM
        End If

        'Read Policy DisableMFACredentialPrompting
        oldValueBool = DisableMFACredentialPrompting
        Try
            DisableMFACredentialPrompting = reg.GetValue("DisableMFACredentialPrompting", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy        DisableMFACredentialPrompting: {DisableMFACredentialPrompting}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy        DisableMFACredentialPrompting: Not Set. Using default value {DisableMFACredentialPrompting}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> DisableMFACredentialPrompting
        End If

        'Read Policy PasswordResetEmail
        oldValueBool = EnablePasswordResetEmail
        Try
            EnablePasswordResetEmail = reg.GetValue("EnablePasswordResetEmail", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy             EnablePasswordResetEmail: {EnablePasswordResetEmail}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy             EnablePasswordResetEmail: Not Set. Using default value {EnablePasswordResetEmail}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> EnablePasswordResetEmail
        End If

        'Read Policy EnablePasswordResetSms
        oldValueBool = EnablePasswordResetSms
        Try
            EnablePasswordResetSms = reg.GetValue("EnablePasswordResetSms", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy               EnablePasswordResetSms: {EnablePasswordResetSms}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy               EnablePasswordResetSms: Not Set. Using default value {EnablePasswordResetSms}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> EnablePasswordResetSms
        End If

        'Read Policy NotifyAdAccountExpireDays
        Dim oldValueInt32 As Int32 = NotifyAdAccountExpireDays
        Try
            NotifyAdAccountExpireDays = reg.GetValue("NotifyAdAccountExpireDays", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy            NotifyAdAccountExpireDays: {NotifyAdAccountExpireDays}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            ' Unlike most blocks, this Catch logs no ERROR line, and the setting keeps its
            ' previous value. NotifyAdPasswordExpireDays below behaves the same way.
            Log.AddText($"Policy            NotifyAdAccountExpireDays: Not Set. Using default value {NotifyAdAccountExpireDays}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueInt32 <> NotifyAdAccountExpireDays
        End If

        'Read Policy NotifyAdPasswordExpireDays
        oldValueInt32 = NotifyAdPasswordExpireDays
        Try
            NotifyAdPasswordExpireDays = reg.GetValue("NotifyAdPasswordExpireDays", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy           NotifyAdPasswordExpireDays: {NotifyAdPasswordExpireDays}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"Policy           NotifyAdPasswordExpireDays: Not Set. Using default value {NotifyAdPasswordExpireDays}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueInt32 <> NotifyAdPasswordExpireDays
        End If

        'Read Policy DevicelessOtpAuthProvider
        oldValueInt32 = DevicelessOtpAuthProvider
        Try
            DevicelessOtpAuthProvider = reg.GetValue("DevicelessOtpAuthProvider", RegistryValueKind.DWord, Nothing)
            ' The OS version is read and logged only when the registry read succeeded. A throwing
            ' read jumps straight to the Catch and skips the version check.
            Dim versionString As String = Convert.ToString(Environment.OSVersion.Version)
            Log.AddText($"                                 OS Version: {versionString}", True, NameOf(ReadRegistryKeys))
            ' Only the value 1 is overridden, and only on an exact version-string match. For
            ' example, a policy value of 2 on that version, or 1 on any other version, passes
            ' through unchanged.
            If DevicelessOtpAuthProvider = 1 AndAlso versionString = WindowsServer2016Version Then
                Log.AddText("Windows Server 2016 found with DevicelessOtpAuthProvider = 1. Setting DevicelessOtpAuthProvider to 0.", True, NameOf(ReadRegistryKeys))
                ' Besides the text log, this writes a Warning entry to the Windows event log so
                ' the override is visible outside the agent's own log.
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "Windows Server 2016 found policy with DevicelessOtpAuthProvider = 1. Setting value DevicelessOtpAuthProvider to 0.", EventLogEntryType.Warning, 2571)
                DevicelessOtpAuthProvider = 0
            End If
            Log.AddText($"Policy            DevicelessOtpAuthProvider: {DevicelessOtpAuthProvider}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            ' A failed read forces 0 here instead of keeping the previous value. Two consecutive
            ' failures therefore report no change for this setting, while a failure after a
            ' nonzero value reports one.
            DevicelessOtpAuthProvider = 0
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy            DevicelessOtpAuthProvider: Not Set. Using default value {DevicelessOtpAuthProvider}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueInt32 <> DevicelessOtpAuthProvider
        End If

        'Read Policy EnableSendMeAToken
        oldValueBool = EnableSendMeAToken
        Try
            EnableSendMeAToken = reg.GetValue("EnableSendMeAToken", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy                   EnableSendMeAToken: {EnableSendMeAToken}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                   EnableSendMeAToken: Not Set. Using default value {EnableSendMeAToken}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> EnableSendMeAToken
        End If

        'Read Policy EnableADPasswordless
        oldValueBool = EnableAdPasswordless
        Try
            ' The registry value name is spelled EnableADPasswordless, with a different case from
            ' the property, and the log text follows the registry spelling.
            EnableAdPasswordless = reg.GetValue("EnableADPasswordless", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy                 EnableADPasswordless: {EnableAdPasswordless}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            EnableAdPasswordless = False
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                 EnableADPasswordless: Not Set. Using default value {EnableAdPasswordless}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> EnableAdPasswordless
        End If

        'Read Policy AllowUsernameAndPasswordNonOTP
        oldValueBool = AllowUsernameAndPasswordNonOTP
        Try
            AllowUsernameAndPasswordNonOTP = reg.GetValue("AllowUsernameAndPasswordNonOTP", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy       AllowUsernameAndPasswordNonOTP: {AllowUsernameAndPasswordNonOTP.ToString()}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy       AllowUsernameAndPasswordNonOTP: Not Set. Using default value {AllowUsernameAndPasswordNonOTP.ToString()}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> AllowUsernameAndPasswordNonOTP
        End If

        'Read Policy FenrirexServerNames
        Dim oldValueStringArray As String() = FenrirexServerNames
        Try
            ' Calling ToString on a Nothing result throws a NullReferenceException, which the
            ' Catch turns into FenrirexServerNames = Nothing. An unset value and an unreadable one
            ' therefore end in the same state.
            Dim fenrirexServerNameValue As String = reg.GetValue("FenrirexServerNames", RegistryValueKind.String, Nothing).ToString()
            Log.AddText($"Policy                FenrirexServerNames: {fenrirexServerNameValue}", True, NameOf(ReadRegistryKeys))

            ' Split the comma separated list into a list of strings
            Dim dnsEntries As New List(Of String)
            ' StringSplitOptions.None keeps empty pieces. They are discarded one by one in the
            ' loop below after trimming, so input such as " , ,host" still yields one entry.
            Dim dnsStringList As String() = fenrirexServerNameValue.Split(New Char() {","c}, StringSplitOptions.None)
            For Each dnsEntry In dnsStringList
                Dim dnsString As String = dnsEntry.Trim()
                ' The duplicate check uses List.Contains with default string equality, which is
                ' case-sensitive. "DC1" and "dc1" both survive if both are valid. The check runs
                ' before validation, so an invalid name that appears twice is warned about twice,
                ' because it is never added to the list.
                If Not String.IsNullOrEmpty(dnsString) AndAlso Not dnsEntries.Contains(dnsString) Then
                    ' For example, "srv1.corp.local, ,srv1.corp.local,srv2.corp.local" reduces to
                    ' two entries, srv1 then srv2, provided both pass IsValidDnsName. Input order
                    ' is preserved.
                    If (Core.Common.IsValidDnsName(dnsString)) Then
                        dnsEntries.Add(dnsString)
                    Else
                        Log.AddText($"WARNING - Invalid DNS entry: {dnsString}", True, NameOf(ReadRegistryKeys))
                    End If
                End If
            Next

            ' Collapsing an empty result to Nothing keeps the property to two shapes, Nothing or a
            ' non-empty array, which is what the array comparison below receives.
            If dnsEntries.Count > 0 Then
                FenrirexServerNames = dnsEntries.ToArray()
            Else
                FenrirexServerNames = Nothing
            End If
        Catch ex As Exception
            ' Any exception in the parse, not only a missing value, discards the whole list rather
            ' than keeping part of it.
            FenrirexServerNames = Nothing
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                FenrirexServerNames: Not Set. Using default value Nothing", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            ' IsArraySame decides whether the list differs from the saved one; its result is
            ' negated to mean changed.
            _PolicyChanged = Not Core.Common.IsArraySame(oldValueStringArray, FenrirexServerNames)
        End If

        'Read Policy FenrirexServerPort
        oldValueInt32 = FenrirexServerPort
        Try
            ' The port is read as a string, not a DWORD. Its text goes through CInt below, so a
            ' non-numeric value such as "abc" throws and lands in the Catch.
            Dim portValue As String = reg.GetValue("FenrirexServerPort", RegistryValueKind.String, Nothing).ToString()
            ' An empty string maps to 0 here, so it falls into the same 14443 replacement as an
            ' explicit "0". For example, "8443" becomes 8443, while "" and "0" both end as 14443.
            FenrirexServerPort = If(String.IsNullOrEmpty(portValue), 0, CInt(portValue))
            ' The 0 check also catches the empty-string case from the line above, so both log the
            ' Not Set message.
            If FenrirexServerPort = 0 Then
                FenrirexServerPort = 14443
                Log.AddText($"Policy                 FenrirexServerPort: Not Set. Using default value {FenrirexServerPort}", True, NameOf(ReadRegistryKeys))
            Else
                Log.AddText($"Policy                 FenrirexServerPort: {FenrirexServerPort}", True, NameOf(ReadRegistryKeys))
            End If
        Catch ex As Exception
            ' A missing or unparsable value ends here, so the port is never left at 0 after Load.
            FenrirexServerPort = 14443
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                 FenrirexServerPort: Not Set. Using default value {FenrirexServerPort}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueInt32 <> FenrirexServerPort
        End If

        'Read Policy ExternalAccessServerAddress
        Dim oldValueString As String = ExternalAccessServerAddress
        Try
            ' If GetValue returns Nothing, ToString throws and the Catch sets the address to
            ' String.Empty. An empty registry string is stored as it is.
            ExternalAccessServerAddress = reg.GetValue("ExternalAccessServerAddress", RegistryValueKind.String, Nothing).ToString()
            Log.AddText($"Policy          ExternalAccessServerAddress: {ExternalAccessServerAddress}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            ' Assigning String.Empty instead of Nothing keeps the later <> comparison consistent
            ' when the value stays unreadable across loads. In VB string comparison, Nothing and
            ' "" compare equal anyway.
            ExternalAccessServerAddress = String.Empty
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy          ExternalAccessServerAddress: Not Set. Using default value {ExternalAccessServerAddress}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueString <> ExternalAccessServerAddress
        End If

        'Read Policy FenrirexServerRefreshTime
        Dim oldValueTimeSpan As TimeSpan = FenrirexServerRefreshTime
        Try
            ' The third argument, 60, is the fallback passed to GetValue. CInt then converts the
            ' returned object before it becomes minutes.
            FenrirexServerRefreshTime = TimeSpan.FromMinutes(CInt(reg.GetValue("FenrirexServerRefreshTime", RegistryValueKind.DWord, 60)))
            ' Only an upper cap is applied. For example, a policy value of 2000 yields 1440
            ' minutes, and the change check below sees the capped value, so 2000 after an earlier
            ' 1440 counts as no change.
            If FenrirexServerRefreshTime > TimeSpan.FromMinutes(24 * 60) Then
                Log.AddText("Limiting FenrirexServerRefreshTime to 1440 minutes", True, NameOf(ReadRegistryKeys))
                FenrirexServerRefreshTime = TimeSpan.FromMinutes(24 * 60)
            End If
            Log.AddText($"Policy          FenrirexServerRefreshTime: {FenrirexServerRefreshTime.TotalMinutes} minutes", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            FenrirexServerRefreshTime = TimeSpan.FromMinutes(60)
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy          FenrirexServerRefreshTime: Not Set. Using default value {FenrirexServerRefreshTime.TotalMinutes} minutes", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            ' TimeSpan.Compare returns 0 only for equal durations, so any nonzero result marks a
            ' change. The same test is used for every TimeSpan setting below.
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, FenrirexServerRefreshTime) <> 0
        End If

        'Read Policy DomainAccessTimeout
        oldValueTimeSpan = DomainAccessTimeout
        Try
            ' The fallback argument 15 is in seconds here because the result goes through
            ' FromSeconds, unlike the minute-based refresh times.
            DomainAccessTimeout = TimeSpan.FromSeconds(CInt(reg.GetValue("DomainAccessTimeout", RegistryValueKind.DWord, 15)))
            ' The log line is written before the cap is applied. A value of 300 is logged as 300
            ' seconds, then followed by the limiting message, and 120 seconds is stored.
            Log.AddText($"Policy                  DomainAccessTimeout: {DomainAccessTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
            If DomainAccessTimeout > TimeSpan.FromSeconds(2 * 60) Then
                Log.AddText("Limiting DomainAccessTimeout to 120 seconds", True, NameOf(ReadRegistryKeys))
                DomainAccessTimeout = TimeSpan.FromSeconds(2 * 60)
            End If
        Catch ex As Exception
            DomainAccessTimeout = TimeSpan.FromSeconds(15)
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                  DomainAccessTimeout: Not Set. Using default value {DomainAccessTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, DomainAccessTimeout) <> 0
        End If

        'Read Policy DomainControllerRefreshTime
        oldValueTimeSpan = DomainControllerRefreshTime
        Try
            DomainControllerRefreshTime = TimeSpan.FromMinutes(CInt(reg.GetValue("DomainControllerRefreshTime", RegistryValueKind.DWord, 15)))
            ' An explicit 0 is replaced by the same 15 minutes used as the fallback, so a zero
            ' interval never reaches callers.
            If DomainControllerRefreshTime.TotalMilliseconds = 0 Then
                DomainControllerRefreshTime = TimeSpan.FromMinutes(15)
                Log.AddText($"Policy          DomainControllerRefreshTime: Forcing default value {DomainControllerRefreshTime.TotalMinutes} minutes", True, NameOf(ReadRegistryKeys))
            ElseIf DomainControllerRefreshTime > TimeSpan.FromMinutes(9999) Then
                DomainControllerRefreshTime = TimeSpan.FromMinutes(9999)
                Log.AddText($"Policy          DomainControllerRefreshTime: Limited value to {DomainControllerRefreshTime.TotalMinutes} minutes", True, NameOf(ReadRegistryKeys))
            Else
                Log.AddText($"Policy          DomainControllerRefreshTime: {DomainControllerRefreshTime.TotalMinutes} minutes", True, NameOf(ReadRegistryKeys))
            End If

        Catch ex As Exception
            ' The fallback matches the zero replacement above, so unset, zero and unreadable all
            ' end as 15 minutes.
            DomainControllerRefreshTime = TimeSpan.FromMinutes(15)
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy          DomainControllerRefreshTime: Not Set. Using default value {DomainControllerRefreshTime.TotalMinutes} minutes", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, DomainControllerRefreshTime) <> 0
        End If

        'Read Policy FenrirexWDAServiceAccessTimeout
        oldValueTimeSpan = FenrirexWDAServiceAccessTimeout
        Try
            ' The fallback is 45 seconds, the cap is 999 seconds, and the value is logged before
            ' capping.
            FenrirexWDAServiceAccessTimeout = TimeSpan.FromSeconds(CInt(reg.GetValue("FenrirexWDAServiceAccessTimeout", RegistryValueKind.DWord, 45)))
            Log.AddText($"Policy    FenrirexWDAServiceAccessTimeout: {FenrirexWDAServiceAccessTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
            If FenrirexWDAServiceAccessTimeout > TimeSpan.FromSeconds(999) Then
                Log.AddText("Limiting FenrirexWDAServiceAccessTimeout to 999 seconds", True, NameOf(ReadRegistryKeys))
                FenrirexWDAServiceAccessTimeout = TimeSpan.FromSeconds(999)
            End If
        Catch ex As Exception
            FenrirexWDAServiceAccessTimeout = TimeSpan.FromSeconds(45)
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy    FenrirexWDAServiceAccessTimeout: Not Set. Using default value {FenrirexWDAServiceAccessTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, FenrirexWDAServiceAccessTimeout) <> 0
        End If

        'Read Policy FenrirexServerAccessTimeout
        oldValueTimeSpan = FenrirexServerAccessTimeout
        Try
            ' The fallback is 15 seconds and the cap is 60 seconds. For example, 90 is logged as
            ' read and then stored as 60.
            FenrirexServerAccessTimeout = TimeSpan.FromSeconds(CInt(reg.GetValue("FenrirexServerAccessTimeout", RegistryValueKind.DWord, 15)))
            Log.AddText($"Policy        FenrirexServerAccessTimeout: {FenrirexServerAccessTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
            If FenrirexServerAccessTimeout > TimeSpan.FromSeconds(60) Then
                Log.AddText("Limiting FenrirexServerAccessTimeout to 60 seconds", True, NameOf(ReadRegistryKeys))
                FenrirexServerAccessTimeout = TimeSpan.FromSeconds(60)
            End If
        Catch ex As Exception
            FenrirexServerAccessTimeout = TimeSpan.FromSeconds(15)
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy        FenrirexServerAccessTimeout: Not Set. Using default value {FenrirexServerAccessTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, FenrirexServerAccessTimeout) <> 0
        End If

        'Read Policy ExternalAccessServerTimeout
        oldValueTimeSpan = ExternalAccessServerTimeout
        Try
            ' The fallback is 8 seconds and the cap is 60 seconds, with the same log-then-cap
            ' order as the timeouts above.
            ExternalAccessServerTimeout = TimeSpan.FromSeconds(CInt(reg.GetValue("ExternalAccessServerTimeout", RegistryValueKind.DWord, 8)))
            Log.AddText($"Policy          ExternalAccessServerTimeout: {ExternalAccessServerTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
            If ExternalAccessServerTimeout > TimeSpan.FromSeconds(60) Then
                Log.AddText("Limiting ExternalAccessServerTimeout to 60 seconds", True, NameOf(ReadRegistryKeys))
                ExternalAccessServerTimeout = TimeSpan.FromSeconds(60)
            End If
        Catch ex As Exception
            ExternalAccessServerTimeout = TimeSpan.FromSeconds(8)
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy          ExternalAccessServerTimeout: Not Set. Using default value {ExternalAccessServerTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, ExternalAccessServerTimeout) <> 0
        End If

        'Read Policy OfflineAccessTimeout
        oldValueTimeSpan = OfflineAccessTimeout
        Try
            ' The fallback is 4 seconds and the cap is 30 seconds. For example, 45 is stored as
            ' 30.
            OfflineAccessTimeout = TimeSpan.FromSeconds(CInt(reg.GetValue("OfflineAccessTimeout", RegistryValueKind.DWord, 4)))
            Log.AddText($"Policy                 OfflineAccessTimeout: {OfflineAccessTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
            If OfflineAccessTimeout > TimeSpan.FromSeconds(30) Then
                Log.AddText("Limiting OfflineAccessTimeout to 30 seconds", True, NameOf(ReadRegistryKeys))
                OfflineAccessTimeout = TimeSpan.FromSeconds(30)
            End If
        Catch ex As Exception
            OfflineAccessTimeout = TimeSpan.FromSeconds(4)
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                 OfflineAccessTimeout: Not Set. Using default value {OfflineAccessTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, OfflineAccessTimeout) <> 0
        End If

        'Read Policy DomainDCs
        oldValueStringArray = DomainDCs
        Try
            ' Same parsing as FenrirexServerNames. Entries are trimmed, blanks and
            ' case-sensitive duplicates are dropped, invalid names are warned about, and the
            ' result is Nothing when nothing remains.
            Dim dcNameValue As String = reg.GetValue("DomainDCs", RegistryValueKind.String, Nothing).ToString()
            Log.AddText($"Policy                            DomainDCs: {dcNameValue}", True, NameOf(ReadRegistryKeys))

            ' Split the comma separated list into a list of strings
            Dim dnsEntries As New List(Of String)
            Dim dnsStringList As String() = dcNameValue.Split(New Char() {","c}, StringSplitOptions.None)
            For Each dnsEntry In dnsStringList
                Dim dnsString As String = dnsEntry.Trim()
                If Not String.IsNullOrEmpty(dnsString) AndAlso Not dnsEntries.Contains(dnsString) Then
                    If (Core.Common.IsValidDnsName(dnsString)) Then
                        dnsEntries.Add(dnsString)
                    Else
                        Log.AddText($"WARNING - Invalid DNS entry: {dnsString}", True, NameOf(ReadRegistryKeys))
                    End If
                End If
            Next

            If dnsEntries.Count > 0 Then
                DomainDCs = dnsEntries.ToArray()
            Else
                DomainDCs = Nothing
            End If
        Catch ex As Exception
            DomainDCs = Nothing
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                            DomainDCs: Not Set. Using default value Nothing", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            ' Same negated IsArraySame test as for FenrirexServerNames, applied to the parsed
            ' domain controller list.
            _PolicyChanged = Not Core.Common.IsArraySame(oldValueStringArray, DomainDCs)
        End If

        'Read Policy DomainGCs
        oldValueStringArray = DomainGCs
        Try
            ' Parsed exactly like DomainDCs. An unset value throws at ToString and yields Nothing.
            Dim gcNameValue As String = reg.GetValue("DomainGCs", RegistryValueKind.String, Nothing).ToString()
            Log.AddText($"Policy                            DomainGCs: {gcNameValue}", True, NameOf(ReadRegistryKeys))

            ' Split the comma separated list into a list of strings
            Dim dnsEntries As New List(Of String)
            Dim dnsStringList As String() = gcNameValue.Split(New Char() {","c}, StringSplitOptions.None)
            For Each dnsEntry In dnsStringList
                Dim dnsString As String = dnsEntry.Trim()
                If Not String.IsNullOrEmpty(dnsString) AndAlso Not dnsEntries.Contains(dnsString) Then
                    If (Core.Common.IsValidDnsName(dnsString)) Then
                        dnsEntries.Add(dnsString)
                    Else
                        Log.AddText($"WARNING - Invalid DNS entry: {dnsString}", True, NameOf(ReadRegistryKeys))
                    End If
                End If
            Next

            If dnsEntries.Count > 0 Then
                DomainGCs = dnsEntries.ToArray()
            Else
                DomainGCs = Nothing
            End If
        Catch ex As Exception
            DomainGCs = Nothing
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                            DomainGCs: Not Set. Using default value Nothing", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = Not Core.Common.IsArraySame(oldValueStringArray, DomainGCs)
        End If

        'Read Policy DisableWDAOnLAN
        oldValueBool = DisableWDAOnLAN
        Try
            ' From here to OfflineADsyncSchedule, each Boolean keeps its previous value on a
            ' failed read, like the first group of flags.
            DisableWDAOnLAN = reg.GetValue("DisableWDAOnLAN", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy                      DisableWDAOnLAN: {DisableWDAOnLAN.ToString()}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                      DisableWDAOnLAN: Not Set. Using default value {DisableWDAOnLAN.ToString()}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> DisableWDAOnLAN
        End If

        'Read Policy EnableOTPinSafeMode
        oldValueBool = EnableOTPinSafeMode
        Try
            EnableOTPinSafeMode = reg.GetValue("EnableOTPinSafeMode", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy                  EnableOTPinSafeMode: {EnableOTPinSafeMode.ToString()}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                  EnableOTPinSafeMode: Not Set. Using default value {EnableOTPinSafeMode.ToString()}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> EnableOTPinSafeMode
        End If

        'Read Policy AllowLocalSAMAccounts
        oldValueBool = AllowLocalSAMAccounts
        Try
            AllowLocalSAMAccounts = reg.GetValue("AllowLocalSAMAccounts", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy                AllowLocalSAMAccounts: {AllowLocalSAMAccounts.ToString()}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                AllowLocalSAMAccounts: Not Set. Using default value {AllowLocalSAMAccounts.ToString()}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> AllowLocalSAMAccounts
        End If

        'Read Policy DisableOfflineLogons
        oldValueBool = DisableOfflineLogons
        Try
            DisableOfflineLogons = reg.GetValue("DisableOfflineLogons", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy                 DisableOfflineLogons: {DisableOfflineLogons.ToString()}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                 DisableOfflineLogons: Not Set. Using default value {DisableOfflineLogons.ToString()}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> DisableOfflineLogons
        End If

        'Read Policy DisableOfflineDevicelessOtpAuth
        oldValueBool = DisableOfflineDevicelessOtpAuth
        Try
            DisableOfflineDevicelessOtpAuth = reg.GetValue("DisableOfflineDevicelessOtpAuth", RegistryValueKind.DWord, Nothing)
            Log.AddText($"Policy      DisableOfflineDevicelessOtpAuth: {DisableOfflineDevicelessOtpAuth.ToString()}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy      DisableOfflineDevicelessOtpAuth: Not Set. Using default value {DisableOfflineDevicelessOtpAuth.ToString()}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueBool <> DisableOfflineDevicelessOtpAuth
        End If

        'Read Policy OfflineADsyncSchedule
        oldValueInt32 = OfflineADsyncSchedule
        Try
            ' The DWORD is converted implicitly to Integer. A Nothing result would convert to 0,
            ' which the check below treats as not set.
            OfflineADsyncSchedule = reg.GetValue("OfflineADsyncSchedule", RegistryValueKind.DWord, Nothing)
            ' 0 is treated as not configured and replaced with 24. For example, 12 stays 12, while
            ' 0 becomes 24.
            If OfflineADsyncSchedule = 0 Then
                OfflineADsyncSchedule = 24
                Log.AddText($"Policy                OfflineADsyncSchedule: Not Set. Using default value {OfflineADsyncSchedule.ToString()} hours", True, NameOf(ReadRegistryKeys))
            Else
                Log.AddText($"Policy                OfflineADsyncSchedule: {OfflineADsyncSchedule} hours", True, NameOf(ReadRegistryKeys))
            End If
        Catch ex As Exception
            ' As with the NotifyAd settings, this Catch writes no ERROR line. It only logs the
            ' fallback of 24.
            OfflineADsyncSchedule = 24
            Log.AddText($"Policy                OfflineADsyncSchedule: Not Set. Using default value {OfflineADsyncSchedule.ToString()} hours", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueInt32 <> OfflineADsyncSchedule
        End If

        'Read Policy PushAuthenticationTimeout
        oldValueTimeSpan = PushAuthenticationTimeout
        Try
            ' The fallback is 120 seconds and the cap is 300 seconds. For example, 600 is stored
            ' as 300. DevicePairTimeout below uses the same numbers.
            PushAuthenticationTimeout = TimeSpan.FromSeconds(CInt(reg.GetValue("PushAuthenticationTimeout", RegistryValueKind.DWord, 120)))
            Log.AddText($"Policy            PushAuthenticationTimeout: {PushAuthenticationTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
            If PushAuthenticationTimeout > TimeSpan.FromSeconds(5 * 60) Then
                Log.AddText("Limiting PushAuthenticationTimeout to 300 seconds", True, NameOf(ReadRegistryKeys))
                PushAuthenticationTimeout = TimeSpan.FromSeconds(5 * 60)
            End If
        Catch ex As Exception
            PushAuthenticationTimeout = TimeSpan.FromSeconds(2 * 60)
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy            PushAuthenticationTimeout: Not Set. Using default value {PushAuthenticationTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, PushAuthenticationTimeout) <> 0
        End If

        'Read Policy DevicePairTimeout
        oldValueTimeSpan = DevicePairTimeout
        Try
            ' Identical bounds to PushAuthenticationTimeout: a 120-second fallback and a
            ' 300-second cap applied after logging.
            DevicePairTimeout = TimeSpan.FromSeconds(CInt(reg.GetValue("DevicePairTimeout", RegistryValueKind.DWord, 120)))
            Log.AddText($"Policy                    DevicePairTimeout: {DevicePairTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
            If DevicePairTimeout > TimeSpan.FromSeconds(5 * 60) Then
                Log.AddText("Limiting DevicePairTimeout to 300 seconds", True, NameOf(ReadRegistryKeys))
                DevicePairTimeout = TimeSpan.FromSeconds(5 * 60)
            End If
        Catch ex As Exception
            DevicePairTimeout = TimeSpan.FromSeconds(2 * 60)
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                    DevicePairTimeout: Not Set. Using default value {DevicePairTimeout.TotalSeconds} seconds", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, DevicePairTimeout) <> 0
        End If

        ' *** MSP Registry Policies *** 
        'Read Policy MspUniqueIdKeyName
        oldValueString = MspUniqueIdKeyName
        Try
            ' A Nothing result makes ToString throw, and the Catch stores String.Empty. That value
            ' is then compared with the saved one under the same sticky rule.
            MspUniqueIdKeyName = reg.GetValue("MspUniqueIdKeyName", RegistryValueKind.String, Nothing).ToString()
            Log.AddText($"Policy                   MspUniqueIdKeyName: {MspUniqueIdKeyName}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            MspUniqueIdKeyName = String.Empty
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                   MspUniqueIdKeyName: Not Set. Using default value {MspUniqueIdKeyName}", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = oldValueString <> MspUniqueIdKeyName
        End If

        'Read Policy MspUniqueIdKeyValue
        oldValueString = MspUniqueIdKeyValue
        Try
            ' The old value for this setting stays in oldValueString, because the OS-policy block
            ' below does not reuse that variable. Its comparison is made after that block instead
            ' of here.
            MspUniqueIdKeyValue = reg.GetValue("MspUniqueIdKeyValue", RegistryValueKind.String, Nothing).ToString()
            Log.AddText($"Policy                  MspUniqueIdKeyValue: {MspUniqueIdKeyValue}", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            ' The fallback is String.Empty, matching MspUniqueIdKeyName, so a setting that stays
            ' unreadable produces no change on later loads.
            MspUniqueIdKeyValue = String.Empty
            Log.AddText($"ERROR:{ex.Message}", True, NameOf(ReadRegistryKeys))
            Log.AddText($"Policy                  MspUniqueIdKeyValue: Not Set. Using default value {MspUniqueIdKeyValue}", True, NameOf(ReadRegistryKeys))
        End Try

        ' *** OS Policies *** 
        'Read OS Policy GroupPolicyRefreshTime
        oldValueTimeSpan = GroupPolicyRefreshTime
        Try
            ' Reassigning reg inside the Try means a failure to open this key is handled by the
            ' same Catch as a failed read, falling back to 90 minutes.
            reg = New Registry("HKEY_LOCAL_MACHINE\Software\Policies\Microsoft\Windows\System")
            Dim groupRefreshValue As String = reg.GetValue("GroupPolicyRefreshTime", RegistryValueKind.String, Nothing).ToString()
            ' The text is parsed with CInt. An empty string gives 90 minutes, "30" gives 30
            ' minutes, and non-numeric text throws into the Catch, which also gives 90. No cap is
            ' applied.
            GroupPolicyRefreshTime = TimeSpan.FromMinutes(If(String.IsNullOrEmpty(groupRefreshValue), 90, CInt(groupRefreshValue)))
            Log.AddText($"OS Policy            GroupPolicyRefreshTime: {GroupPolicyRefreshTime.TotalMinutes} minutes", True, NameOf(ReadRegistryKeys))
        Catch ex As Exception
            ' This Catch logs no ERROR line. Unset, empty and invalid values are indistinguishable
            ' in the log except through the Not set message.
            GroupPolicyRefreshTime = TimeSpan.FromMinutes(90)
            Log.AddText($"OS Policy            GroupPolicyRefreshTime: Not set. Using default value {GroupPolicyRefreshTime.TotalMinutes} minutes", True, NameOf(ReadRegistryKeys))
        End Try
        If Not _PolicyChanged Then
            _PolicyChanged = TimeSpan.Compare(oldValueTimeSpan, GroupPolicyRefreshTime) <> 0
        End If
        ' *** End OS Policies *** 


        If Not _PolicyChanged Then
            ' This is the deferred check for MspUniqueIdKeyValue. It relies on oldValueString
            ' still holding that setting's pre-read value, so reusing oldValueString in the block
            ' above would make this comparison wrong.
            _PolicyChanged = oldValueString <> MspUniqueIdKeyValue
        End If
        ' Reports whether this Load found any changed value.
        Log.AddText($"Policy Changed: {PolicyChanged}", True, NameOf(ReadRegistryKeys))
    End Sub

    ''' <summary>
    ''' Builds a new object from the current property values on each call, so it reflects the most
    ''' recent Load. If called before any Load, it passes type defaults, such as port 0 and Nothing
    ''' server names.
    ''' </summary>
    Public Function ToAuthenticationServerManagerPolicy() As AuthenticationServerManagerPolicy
        Log.AddHeader1(NameOf(ToAuthenticationServerManagerPolicy))
        ' The new object receives this class's Log so its own output goes to the same log.
        Dim asmp As New AuthenticationServerManagerPolicy(Log)
        ' Only these eight connection and timeout settings are transferred. The remaining policy
        ' values stay available only through this class's properties.
        asmp.FenrirexServerNames = FenrirexServerNames
        asmp.FenrirexServerPort = FenrirexServerPort
        asmp.FenrirexServerRefreshTime = FenrirexServerRefreshTime
        asmp.FenrirexServerAccessTimeout = FenrirexServerAccessTimeout
        asmp.ExternalAccessServerTimeout = ExternalAccessServerTimeout
        asmp.OfflineAccessTimeout = OfflineAccessTimeout
        asmp.DomainAccessTimeout = DomainAccessTimeout
        asmp.ExternalAccessServerAddress = ExternalAccessServerAddress
        Log.AddText("Properties have been set.", True, NameOf(ToAuthenticationServerManagerPolicy))

        ' The caller receives a fresh instance each time. Changes made to it do not flow back into
        ' this policy object's fields.
        Return asmp
    End Function
End Class
