' Holds the directory-wide configuration (portal, SMTP, SMS, alerting, licensing, RADIUS and the
' PinGrid, PINphrase, PinPass and YubiKey OTP options) as one mutable object that an
' ActiveDirectoryConnection fills and persists. Nearly every setter compares the new value with
' the stored one and raises the shared Modified flag only on a real change, and Save and SaveBasic
' write only when that flag is set. Loading happens in two stages: basic settings first, then
' protected settings, which may fail and leave LoadedProtected unset. Callers must Load (or
' LoadDefaultSettings) before saving, since both save methods refuse to run until LoadedBasic is
' true.
Imports System.Security.Cryptography
Imports Fenrirex.Core.Models.Identity
Imports Fenrirex.PinGrid

''' <summary>
''' Settings container whose state is pushed to and pulled from the directory only through the
''' ActiveDirectoryConnection passed to it, so all persistence goes through _connection.
''' </summary>
Public Class GlobalSettings

    ''' <summary>
    ''' Schema version that LoadDefaultSettings stamps onto fresh settings through SetSchemaVersion,
    ''' which also marks the object as modified so the version is written on the next save.
    ''' </summary>
    Public Const LatestSchemaVersion As Integer = 10
    ''' <summary>
    ''' Inclusive bounds enforced by the PinPassMinLength setter: 6, 7 and 8 are accepted, 5 and 9
    ''' throw ArgumentOutOfRangeException.
    ''' </summary>
    Private Const PinPassMinLengthMinimum As Integer = 6
    Private Const PinPassMinLengthMaximum As Integer = 8
    ''' <summary>
    ''' Inclusive bounds for PinPassPINMinLength; any value from 4 to 100 passes, 3 or 101 throws.
    ''' </summary>
    Private Const PinPassPINMinLengthMinimum As Integer = 4
    Private Const PinPassPINMinLengthMaximum As Integer = 100
    ''' <summary>
    ''' Inclusive bounds for PinPhraseMinAnswerLength, 6 to 20 characters.
    ''' </summary>
    Private Const PinPhraseMinAnswerLengthMinimum As Integer = 6
    Private Const PinPhraseMinAnswerLengthMaximum As Integer = 20

    ''' <summary>
    ''' Inclusive bounds for YubiKeyOtpPinMinLength, 4 to 100 characters.
    ''' </summary>
    Private Const YubiKeyOtpPinMinLengthMinimum As Integer = 4
    Private Const YubiKeyOtpPinMinLengthMaximum As Integer = 100

    ''' <summary>
    ''' Uses the connection held by the Singleton, so this form depends on that instance having a
    ''' connection before construction.
    ''' </summary>
    Public Sub New()
        Try
            ' Registers the event source under the Application log if it is absent; any failure
            ' here, such as lacking rights to create a source, is swallowed so construction still
            ' succeeds without it.
            If Not (EventLog.SourceExists(EventLogs.FenrirexCore)) Then EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
        Catch ex As Exception

        End Try
        Me._connection = Singleton.Instance().Connection
    End Sub

    ''' <summary>
    ''' Lets the caller supply the connection directly instead of going through the Singleton; a
    ''' missing connection is rejected before anything else happens.
    ''' </summary>
    Public Sub New(connection As ActiveDirectoryConnection)
        If connection Is Nothing Then Throw New ArgumentNullException("connection")
        Try
            If Not (EventLog.SourceExists(EventLogs.FenrirexCore)) Then EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
        Catch ex As Exception

        End Try
        Me._connection = connection
    End Sub

    ''' <summary>
    ''' True once any setter, list method or Set method has stored a changed value; only Load and
    ''' Reset clear it, and the save methods read it to decide whether to write.
    ''' </summary>
    Public ReadOnly Property Modified As Boolean
        Get
            Return Me._Modified
        End Get
    End Property

    ''' <summary>
    ''' Set by Reset when the protected stage loaded, or when it was denied access; stays false
    ''' after a cryptographic failure and after LoadDefaultSettings, which makes the next Load run
    ''' Reset again.
    ''' </summary>
    Public ReadOnly Property LoadedProtected As Boolean
        Get
            Return Me._LoadedProtected
        End Get
    End Property

    ''' <summary>
    ''' Set once the basic stage has loaded (by Reset or LoadDefaultSettings); both save methods
    ''' throw while it is false.
    ''' </summary>
    Public ReadOnly Property LoadedBasic As Boolean
        Get
            Return Me._LoadedBasic
        End Get
    End Property

    Public ReadOnly Property SchemaVersion As Integer
        Get
            Return Me._SchemaVersion
        End Get
    End Property

#Region " Synchronised Settings "

    ''' <summary>
    ''' Like the other string setters, this relies on the Visual Basic &lt;&gt; operator, which
    ''' treats Nothing and an empty string as equal, so replacing Nothing with "" leaves Modified
    ''' unchanged.
    ''' </summary>
    Public Property SecuredSymmetricKey As String
        Get
            Return Me._securedSymmetricKey
        End Get
        Set(value As String)
            If value <> Me._securedSymmetricKey Then
                Me._securedSymmetricKey = value
                Me._Modified = True
            End If
        End Set
    End Property

#Region " Self Service Portal "

    ''' <summary>
    ''' No range check is applied to the tolerance and lockout numbers below apart from
    ''' LockoutReset; any integer is stored.
    ''' </summary>
    Public Property ToleranceLevel As Integer
        Get
            Return Me._toleranceLevel
        End Get
        Set(value As Integer)
            If value <> Me._toleranceLevel Then
                Me._toleranceLevel = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property TolerancePeriod As Integer
        Get
            Return Me._tolerancePeriod
        End Get
        Set(value As Integer)
            If value <> Me._tolerancePeriod Then
                Me._tolerancePeriod = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property LockoutDuration As Integer
        Get
            Return Me._lockoutDuration
        End Get
        Set(value As Integer)
            If value <> Me._lockoutDuration Then
                Me._lockoutDuration = value
                Me._Modified = True
            End If
        End Set
    End Property
    Public Property LockoutThreshold As Integer
        Get
            Return Me._lockoutThreshold
        End Get
        Set(value As Integer)
            If value <> Me._lockoutThreshold Then
                Me._lockoutThreshold = value
                Me._Modified = True
            End If
        End Set
    End Property
    Public Property LockoutReset As Integer
        Get
            Return Me._lockoutReset
        End Get
        Set(value As Integer)
            ' Zero is coerced to 1 before the comparison, so setting 0 when the value is already 1
            ' records no change; negative numbers are stored as given.
            If value = 0 Then value = 1
            If value <> Me._lockoutReset Then
                Me._lockoutReset = value
                Me._Modified = True
            End If
        End Set
    End Property




    Public Property SspAllowResetAdPassword As Boolean
        Get
            Return Me._sspAllowResetAdPassword
        End Get
        Set(value As Boolean)
            If value <> Me._sspAllowResetAdPassword Then
                Me._sspAllowResetAdPassword = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SspAllowUnlockMasterAccount As Boolean
        Get
            Return Me._sspAllowUnlockMasterAccount
        End Get
        Set(value As Boolean)
            If value <> Me._sspAllowUnlockMasterAccount Then
                Me._sspAllowUnlockMasterAccount = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SspUnlockMasterAccountOnPasswordReset As Boolean
        Get
            Return Me._sspUnlockMasterAccountOnPasswordReset
        End Get
        Set(value As Boolean)
            If value <> Me._sspUnlockMasterAccountOnPasswordReset Then
                Me._sspUnlockMasterAccountOnPasswordReset = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SspAllowUpdateMobilePhoneNumber As Boolean
        Get
            Return Me._sspAllowUpdateMobilePhoneNumber
        End Get
        Set(value As Boolean)
            If value <> Me._sspAllowUpdateMobilePhoneNumber Then
                Me._sspAllowUpdateMobilePhoneNumber = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SspAllowTokenDeviceChange As Boolean
        Get
            Return Me._sspAllowTokenDeviceChange
        End Get
        Set(value As Boolean)
            If value <> Me._sspAllowTokenDeviceChange Then
                Me._sspAllowTokenDeviceChange = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SspUrl As String
        Get
            Return Me._sspUrl
        End Get
        Set(value As String)
            If value <> Me._sspUrl Then
                Me._sspUrl = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Still stored and change-tracked like the other settings even though the attribute steers
    ''' callers elsewhere; the same holds for the three obsolete properties after it.
    ''' </summary>
    <Obsolete("This method is deprecated, use ApplicationSettings instead.")>
    Public Property SspDevicelessMfa As Boolean
        Get
            Return Me._sspDevicelessMfa
        End Get
        Set(value As Boolean)
            If value <> Me._sspDevicelessMfa Then
                Me._sspDevicelessMfa = value
                Me._Modified = True
            End If
        End Set
    End Property

    <Obsolete("This method is deprecated, use ApplicationSettings instead.")>
    Public Property SspPasswordReset As PasswordResetOptions
        Get
            Return Me._sspPasswordReset
        End Get
        Set(value As PasswordResetOptions)
            If value <> Me._sspPasswordReset Then
                Me._sspPasswordReset = value
                Me._Modified = True
            End If
        End Set
    End Property

    <Obsolete("This method is deprecated, use ApplicationSettings instead.")>
    Public Property SspLogonTechnology As PortalLogonTechnologies
        Get
            Return Me._sspLogonTechnology
        End Get
        Set(value As PortalLogonTechnologies)
            If value <> Me._sspLogonTechnology Then
                Me._sspLogonTechnology = value
                Me._Modified = True
            End If
        End Set
    End Property

    <Obsolete("This method is deprecated, use ApplicationSettings instead.")>
    Public Property SspPasswordlessPush As Boolean
        Get
            Return Me._sspPasswordlessPush
        End Get
        Set(value As Boolean)
            If value <> Me._sspPasswordlessPush Then
                Me._sspPasswordlessPush = value
                Me._Modified = True
            End If
        End Set
    End Property

#End Region

#Region " Web Management Portal "

    Public Property WmpDevicelessMfa As Boolean
        Get
            Return Me._wmpDevicelessMfa
        End Get
        Set(value As Boolean)
            If value <> Me._wmpDevicelessMfa Then
                Me._wmpDevicelessMfa = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property WmpLogonTechnology As PortalLogonTechnologies
        Get
            Return Me._wmpLogonTechnology
        End Get
        Set(value As PortalLogonTechnologies)
            If value <> Me._wmpLogonTechnology Then
                Me._wmpLogonTechnology = value
                Me._Modified = True
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Replaces the whole list reference; whether the new list counts as a change is decided by
    ''' Common.IsArraySame. Use AddApplication, RemoveApplication and UpdateApplication for single
    ''' entries.
    ''' </summary>
    Public Property Applications As List(Of ApplicationSettings)
        Get
            Return _applications
        End Get
        Set(value As List(Of ApplicationSettings))
            If Not Common.IsArraySame(value, _applications) Then
                _applications = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same whole-list replacement as Applications, keyed elsewhere in this class by Scheme rather
    ''' than ClientId.
    ''' </summary>
    Public Property ExternalSettingsValues As List(Of ExternalSettings)
        Get
            Return _externalSettingsValues
        End Get
        Set(value As List(Of ExternalSettings))
            If Not Common.IsArraySame(value, _externalSettingsValues) Then
                _externalSettingsValues = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AppLogoUrl As String
        Get
            Return Me._appLogoUrl
        End Get
        Set(value As String)
            If value <> Me._appLogoUrl Then
                Me._appLogoUrl = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AppLogoDescription As String
        Get
            Return Me._appLogoDescription
        End Get
        Set(value As String)
            If value <> Me._appLogoDescription Then
                Me._appLogoDescription = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AppUseBiometrics As Boolean
        Get
            Return Me._appUseBiometrics
        End Get
        Set(value As Boolean)
            If value <> Me._appUseBiometrics Then
                Me._appUseBiometrics = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AppOtpCopyPaste As Boolean
        Get
            Return Me._appOtpCopyPaste
        End Get
        Set(value As Boolean)
            If value <> Me._appOtpCopyPaste Then
                Me._appOtpCopyPaste = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AppTransactionValidation As Boolean
        Get
            Return Me._appTransactionValidation
        End Get
        Set(value As Boolean)
            If value <> Me._appTransactionValidation Then
                Me._appTransactionValidation = value
                Me._Modified = True
            End If
        End Set
    End Property


    Public Property FenrirexServerCertificate As String
        Get
            Return Me._fenrirexServerCertificate
        End Get
        Set(value As String)
            If value <> Me._fenrirexServerCertificate Then
                Me._fenrirexServerCertificate = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property FenrirexIdpSigningCertificate As String
        Get
            Return Me._fenrirexIdpSigningCertificate
        End Get
        Set(value As String)
            If value <> Me._fenrirexIdpSigningCertificate Then
                Me._fenrirexIdpSigningCertificate = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property FenrirexServerTrustedRootCertificate As String
        Get
            Return Me._fenrirexServerTrustedRootCertificate
        End Get
        Set(value As String)
            If value <> Me._fenrirexServerTrustedRootCertificate Then
                Me._fenrirexServerTrustedRootCertificate = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property ADUsernameCustomAttribute As String
        Get
            Return Me._adUsernameCustomAttribute
        End Get
        Set(value As String)
            If value <> Me._adUsernameCustomAttribute Then
                Me._adUsernameCustomAttribute = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property ADEmailAddressCustomAttribute As String
        Get
            Return Me._adEmailAddressCustomAttribute
        End Get
        Set(value As String)
            If value <> Me._adEmailAddressCustomAttribute Then
                Me._adEmailAddressCustomAttribute = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property RandomiseAdPasswordEnforced As Boolean
        Get
            Return Me._randomiseAdPasswordEnforced
        End Get
        Set(value As Boolean)
            If value <> Me._randomiseAdPasswordEnforced Then
                Me._randomiseAdPasswordEnforced = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property RandomiseAdPasswordPeriod As Integer
        Get
            Return Me._randomiseAdPasswordPeriod
        End Get
        Set(value As Integer)
            If value <> Me._randomiseAdPasswordPeriod Then
                Me._randomiseAdPasswordPeriod = value
                Me._Modified = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Date.Compare checks the exact tick value, so any difference, even below a second, counts as
    ''' a change.
    ''' </summary>
    Public Property RandomiseAdPasswordLastRun As Date
        Get
            Return Me._randomiseAdPasswordLastRun
        End Get
        Set(value As Date)
            If Date.Compare(value, Me._randomiseAdPasswordLastRun) <> 0 Then
                Me._randomiseAdPasswordLastRun = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' OTPs will only be sent to numbers that are designated as mobile numbers.
    ''' </summary>
    Public Property RequirePrivateMobile As Boolean
        Get
            Return Me._requirePrivateMobile
        End Get
        Set(value As Boolean)
            If value <> Me._requirePrivateMobile Then
                Me._requirePrivateMobile = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The GUID strings below hold group identifiers; an empty value for the Radius, PsmUsers,
    ''' RemediationAndAlertsExclusion and ADPassthrough groups is what the matching ...Enabled
    ''' properties report as disabled.
    ''' </summary>
    Public Property GUIDAdministrators As String
        Get
            Return Me._GUIDAdministrators
        End Get
        Set(value As String)
            If value <> Me._GUIDAdministrators Then
                Me._GUIDAdministrators = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property GUIDOperators As String
        Get
            Return Me._GUIDOperators
        End Get
        Set(value As String)
            If value <> Me._GUIDOperators Then
                Me._GUIDOperators = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property GUIDServers As String
        Get
            Return Me._GUIDServers
        End Get
        Set(value As String)
            If value <> Me._GUIDServers Then
                Me._GUIDServers = value
                Me._Modified = True
            End If
        End Set
    End Property
    Public Property GUIDRadius As String
        Get
            Return Me._GUIDRadius
        End Get
        Set(value As String)
            If value <> Me._GUIDRadius Then
                Me._GUIDRadius = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property GUIDPsmUsers As String
        Get
            Return Me._GUIDPsmUsers
        End Get
        Set(value As String)
            If value <> Me._GUIDPsmUsers Then
                Me._GUIDPsmUsers = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property GUIDRemediationAndAlertsExclusion As String
        Get
            Return Me._GUIDRemediationAndAlertsExclusion
        End Get
        Set(value As String)
            If value <> Me._GUIDRemediationAndAlertsExclusion Then
                Me._GUIDRemediationAndAlertsExclusion = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property GUIDADPassthrough As String
        Get
            Return Me._GUIDADPassthrough
        End Get
        Set(value As String)
            If value <> Me._GUIDADPassthrough Then
                Me._GUIDADPassthrough = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SMTPServer1 As String
        Get
            Return Me._SMTPServer1
        End Get
        Set(value As String)
            If value <> Me._SMTPServer1 Then
                Me._SMTPServer1 = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SMTPServer2 As String
        Get
            Return Me._SMTPServer2
        End Get
        Set(value As String)
            If value <> Me._SMTPServer2 Then
                Me._SMTPServer2 = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Ports are kept as strings, so "25" and "025" count as different values; LoadDefaultSettings
    ''' sets both ports to "25".
    ''' </summary>
    Public Property SMTPPort1 As String
        Get
            Return Me._SMTPPort1
        End Get
        Set(value As String)
            If value <> Me._SMTPPort1 Then
                Me._SMTPPort1 = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SMTPPort2 As String
        Get
            Return Me._SMTPPort2
        End Get
        Set(value As String)
            If value <> Me._SMTPPort2 Then
                Me._SMTPPort2 = value
                Me._Modified = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Validates only when the value actually changes: an empty string, Nothing or a string passing
    ''' User.IsEmailAddressFormat is stored; anything else throws and leaves the old address in
    ''' place.
    ''' </summary>
    Public Property SMTPFromAddress As String
        Get
            Return Me._SMTPFromAddress
        End Get
        Set(value As String)
            If value <> Me._SMTPFromAddress Then
                ' Or does not short-circuit, so the email format check is also called for empty
                ' input; the result for that case is accepted anyway because IsNullOrEmpty is
                ' true.
                If String.IsNullOrEmpty(value) Or User.IsEmailAddressFormat(value) Then
                    Me._SMTPFromAddress = value
                    Me._Modified = True
                Else
                    Throw New ApplicationException("The string """ & value & """ is not a valid email address format.")
                End If
            End If
        End Set
    End Property

    Public Property SMTPEnableSSL As Boolean
        Get
            Return Me._SMTPEnableSSL
        End Get
        Set(value As Boolean)
            If value <> Me._SMTPEnableSSL Then
                Me._SMTPEnableSSL = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SMTPUseWindowsCredentials As Boolean
        Get
            Return Me._SMTPUseWindowsCredentials
        End Get
        Set(value As Boolean)
            If value <> Me._SMTPUseWindowsCredentials Then
                Me._SMTPUseWindowsCredentials = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SMTPUsername As String
        Get
            Return Me._SMTPUsername
        End Get
        Set(value As String)
            If value <> Me._SMTPUsername Then
                Me._SMTPUsername = value
                Me._Modified = True
            End If
        End Set
    End Property


    Public Property SMTPPassword As String
        Get
            Return Me._SMTPPassword
        End Get
        Set(value As String)
            If value <> Me._SMTPPassword Then
                Me._SMTPPassword = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting this array also changes what SMSEnabled reports, since that property reads only the
    ''' first entry.
    ''' </summary>
    Public Property SMSProviders As String()
        Get
            Return Me._SMSProviders
        End Get
        Set(value As String())
            If Not Common.IsArraySame(value, Me._SMSProviders) Then
                Me._SMSProviders = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Derived from the first provider entry only: Nothing, an empty array or an empty first string
    ''' all give False.
    ''' </summary>
    Public ReadOnly Property SMSEnabled As Boolean
        Get
            If Me._SMSProviders Is Nothing Then Return False
            If Me._SMSProviders.Length = 0 Then Return False
            If String.IsNullOrEmpty(Me._SMSProviders(0)) Then Return False
            ' Parses the first character of the first provider as a number; for example "1abc"
            ' gives True and "0abc" gives False. A first character that is not a digit makes CInt
            ' throw InvalidCastException.
            Return CInt(Left(Me._SMSProviders(0), 1)) > 0
        End Get
    End Property

    Public Property SMSSendLimit As Integer
        Get
            Return Me._SMSSendLimit
        End Get
        Set(value As Integer)
            If value <> Me._SMSSendLimit Then
                Me._SMSSendLimit = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property SMSDefaultCountryCode As String
        Get
            Return Me._SMSDefaultCountryCode
        End Get
        Set(value As String)
            If value <> Me._SMSDefaultCountryCode Then
                Me._SMSDefaultCountryCode = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property RealTimeTokenLifespan As Integer
        Get
            Return Me._realTimeTokenLifespan
        End Get
        Set(value As Integer)
            If value <> Me._realTimeTokenLifespan Then
                Me._realTimeTokenLifespan = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AllowTemporaryAccessCode As Boolean
        Get
            Return Me._allowTemporaryAccessCode
        End Get
        Set(value As Boolean)
            If value <> Me._allowTemporaryAccessCode Then
                Me._allowTemporaryAccessCode = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property MaxOverrideTime As Integer
        Get
            Return Me._maxOverrideTime
        End Get
        Set(value As Integer)
            If value <> Me._maxOverrideTime Then
                Me._maxOverrideTime = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property MaxOverrideUses As Integer
        Get
            Return Me._maxOverrideUses
        End Get
        Set(value As Integer)
            If value <> Me._maxOverrideUses Then
                Me._maxOverrideUses = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property PasswordVaultEnabled As Boolean
        Get
            Return Me._passwordVaultEnabled
        End Get
        Set(value As Boolean)
            If value <> Me._passwordVaultEnabled Then
                Me._passwordVaultEnabled = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property EmailDomains As String()
        Get
            Return Me._emailDomains
        End Get
        Set(value As String())
            If Not Common.IsArraySame(value, Me._emailDomains) Then
                Me._emailDomains = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property CloudConnectionPoint As String
        Get
            Return Me._cloudConnectionPoint
        End Get
        Set(value As String)
            If value <> Me._cloudConnectionPoint Then
                Me._cloudConnectionPoint = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AccountMfaDormantAction As AccountAction
        Get
            Return _accountMfaDormantAction
        End Get
        Set(value As AccountAction)
            If value <> _accountMfaDormantAction Then
                _accountMfaDormantAction = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AccountAdDormantAction As AccountAction
        Get
            Return _accountAdDormantAction
        End Get
        Set(value As AccountAction)
            If value <> _accountAdDormantAction Then
                _accountAdDormantAction = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AccountBreachedPasswordAction As AccountAction
        Get
            Return _accountBreachedPasswordAction
        End Get
        Set(value As AccountAction)
            If value <> _accountBreachedPasswordAction Then
                _accountBreachedPasswordAction = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AccountSharedPasswordAction As AccountAction
        Get
            Return _accountSharedPasswordAction
        End Get
        Set(value As AccountAction)
            If value <> _accountSharedPasswordAction Then
                _accountSharedPasswordAction = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertAdPasswordExpiresDays As Integer
        Get
            Return _alertAdPasswordExpiresDays
        End Get
        Set(value As Integer)
            If value <> _alertAdPasswordExpiresDays Then
                _alertAdPasswordExpiresDays = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertDormantAdDays As Integer
        Get
            Return _alertDormantAdDays
        End Get
        Set(value As Integer)
            If value <> _alertDormantAdDays Then
                _alertDormantAdDays = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertDormantMfaDays As Integer
        Get
            Return _alertDormantMfaDays
        End Get
        Set(value As Integer)
            If value <> _alertDormantMfaDays Then
                _alertDormantMfaDays = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertAdPasswordExpires As SendAlertTo
        Get
            Return _alertAdPasswordExpires
        End Get
        Set(value As SendAlertTo)
            If value <> _alertAdPasswordExpires Then
                _alertAdPasswordExpires = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertAdDormant As SendAlertTo
        Get
            Return _alertAdDormant
        End Get
        Set(value As SendAlertTo)
            If value <> _alertAdDormant Then
                _alertAdDormant = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertMfaDormant As SendAlertTo
        Get
            Return _alertMfaDormant
        End Get
        Set(value As SendAlertTo)
            If value <> _alertMfaDormant Then
                _alertMfaDormant = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertMfaAccountLockedOut As SendAlertTo
        Get
            Return _alertMfaAccountLockedOut
        End Get
        Set(value As SendAlertTo)
            If value <> _alertMfaAccountLockedOut Then
                _alertMfaAccountLockedOut = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertMfaDeviceChangeOnAccount As SendAlertTo
        Get
            Return _alertMfaDeviceChangeOnAccount
        End Get
        Set(value As SendAlertTo)
            If value <> _alertMfaDeviceChangeOnAccount Then
                _alertMfaDeviceChangeOnAccount = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertLicenceEvents As SendAlertTo
        Get
            Return _alertLicenceEvents
        End Get
        Set(value As SendAlertTo)
            If value <> _alertLicenceEvents Then
                _alertLicenceEvents = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertBreachPassword As SendAlertTo
        Get
            Return _alertBreachPassword
        End Get
        Set(value As SendAlertTo)
            If value <> _alertBreachPassword Then
                _alertBreachPassword = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property AlertSharedPassword As SendAlertTo
        Get
            Return _alertSharedPassword
        End Get
        Set(value As SendAlertTo)
            If value <> _alertSharedPassword Then
                _alertSharedPassword = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property PsmEnabledDomains As String()
        Get
            Return Me._psmEnabledDomains
        End Get
        Set(value As String())
            If Not Common.IsArraySame(value, Me._psmEnabledDomains) Then
                Me._psmEnabledDomains = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property PsmScheduleStart As Date
        Get
            Return Me._psmScheduleStart
        End Get
        Set(value As Date)
            If Date.Compare(value, Me._psmScheduleStart) <> 0 Then
                Me._psmScheduleStart = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property PsmScheduleRepeatCycle As RepeatCycle
        Get
            Return Me._psmScheduleRepeatCycle
        End Get
        Set(value As RepeatCycle)
            If value <> Me._psmScheduleRepeatCycle Then
                Me._psmScheduleRepeatCycle = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property PsmScheduleRecur As Integer
        Get
            Return Me._psmScheduleRecur
        End Get
        Set(value As Integer)
            If value <> Me._psmScheduleRecur Then
                Me._psmScheduleRecur = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property MfaLicenceXML As String
        Get
            Return Me._mfaLicenceXML
        End Get
        Set(value As String)
            If value <> Me._mfaLicenceXML Then
                Me._mfaLicenceXML = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property MfaActivationCode As String
        Get
            Return Me._mfaActivationCode
        End Get
        Set(value As String)
            If value <> Me._mfaActivationCode Then
                Me._mfaActivationCode = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property PsmLicenceXML As String
        Get
            Return Me._psmLicenceXML
        End Get
        Set(value As String)
            If value <> Me._psmLicenceXML Then
                Me._psmLicenceXML = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property PsmActivationCode As String
        Get
            Return Me._psmActivationCode
        End Get
        Set(value As String)
            If value <> Me._psmActivationCode Then
                Me._psmActivationCode = value
                Me._Modified = True
            End If
        End Set
    End Property

#Region " Settings Used in Many Services "

    ''' <summary>
    ''' Read-only to callers; SetDirectoryId is the only way to change it, and GetPushDomain builds
    ''' on it.
    ''' </summary>
    Public ReadOnly Property DirectoryID As String
        Get
            Return Me._DirectoryID
        End Get
    End Property

    ''' <summary>
    ''' Read-only to callers; SetXml changes it and marks the object as modified when the text
    ''' differs.
    ''' </summary>
    Public ReadOnly Property Xml As String
        Get
            Return Me._Xml
        End Get
    End Property

#End Region

#End Region

#Region " OTP Settings "

#Region " OTP - PinGrid "

    Public Property PinGridMatrixMinNumberOfSquares As Integer
        Get
            Return _PinGridMatrixMinNumberOfSquares
        End Get
        Set(value As Integer)
            If value <> _PinGridMatrixMinNumberOfSquares Then
                _PinGridMatrixMinNumberOfSquares = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixTheme As MatrixThemes
        Get
            Return _PinGridMatrixTheme
        End Get
        Set(value As MatrixThemes)
            If value <> _PinGridMatrixTheme Then
                _PinGridMatrixTheme = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPHistory As Integer
        Get
            Return _PinGridMIPHistory
        End Get
        Set(value As Integer)
            If value <> _PinGridMIPHistory Then
                _PinGridMIPHistory = value
                _Modified = True
            End If
            ' Repeats the assignment made inside the If; on an unchanged value it rewrites the
            ' same number, so Modified is still raised only on a real change.
            _PinGridMIPHistory = value
        End Set
    End Property

    Public Property PinGridMIPMaxAge As Integer
        Get
            Return _PinGridMIPMaxAge
        End Get
        Set(value As Integer)
            If value <> _PinGridMIPMaxAge Then
                _PinGridMIPMaxAge = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMinAge As Integer
        Get
            Return _PinGridMIPMinAge
        End Get
        Set(value As Integer)
            If value <> _PinGridMIPMinAge Then
                _PinGridMIPMinAge = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMinLength As Integer
        Get
            Return _PinGridMIPMinLength
        End Get
        Set(value As Integer)
            If value <> _PinGridMIPMinLength Then
                _PinGridMIPMinLength = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPComplexity As Integer
        Get
            Return _PinGridMIPComplexity
        End Get
        Set(value As Integer)
            If value <> _PinGridMIPComplexity Then
                _PinGridMIPComplexity = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMaxAdjacencies As Integer
        Get
            Return _PinGridMIPMaxAdjacencies
        End Get
        Set(value As Integer)
            If value <> _PinGridMIPMaxAdjacencies Then
                _PinGridMIPMaxAdjacencies = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMaxCellUsageInstances As Integer
        Get
            Return _PinGridMIPMaxCellUsageInstances
        End Get
        Set(value As Integer)
            If value <> _PinGridMIPMaxCellUsageInstances Then
                _PinGridMIPMaxCellUsageInstances = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridHASHLevel As Integer
        Get
            Return _PinGridHASHLevel
        End Get
        Set(value As Integer)
            If value <> _PinGridHASHLevel Then
                _PinGridHASHLevel = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMessagePrefix As String
        Get
            Return Me._PinGridMessagePrefix
        End Get
        Set(value As String)
            If value <> Me._PinGridMessagePrefix Then
                Me._PinGridMessagePrefix = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMinNumberOfQuadrants As Integer
        Get
            Return _PinGridMIPMinNumberOfQuadrants
        End Get
        Set(value As Integer)
            If value <> _PinGridMIPMinNumberOfQuadrants Then
                _PinGridMIPMinNumberOfQuadrants = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixFontSize As Integer
        Get
            Return _PinGridMatrixFontSize
        End Get
        Set(value As Integer)
            If value <> _PinGridMatrixFontSize Then
                _PinGridMatrixFontSize = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ1 As Integer
        Get
            Return _PinGridMatrixColourQ1
        End Get
        Set(value As Integer)
            If value <> _PinGridMatrixColourQ1 Then
                _PinGridMatrixColourQ1 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ2 As Integer
        Get
            Return _PinGridMatrixColourQ2
        End Get
        Set(value As Integer)
            If value <> _PinGridMatrixColourQ2 Then
                _PinGridMatrixColourQ2 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ3 As Integer
        Get
            Return _PinGridMatrixColourQ3
        End Get
        Set(value As Integer)
            If value <> _PinGridMatrixColourQ3 Then
                _PinGridMatrixColourQ3 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ4 As Integer
        Get
            Return _PinGridMatrixColourQ4
        End Get
        Set(value As Integer)
            If value <> _PinGridMatrixColourQ4 Then
                _PinGridMatrixColourQ4 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixBitmapSizeDPI As Integer
        Get
            Return _PinGridMatrixBitmapSizeDPI
        End Get
        Set(value As Integer)
            If value <> _PinGridMatrixBitmapSizeDPI Then
                _PinGridMatrixBitmapSizeDPI = value
                _Modified = True
            End If
        End Set
    End Property


    Public Property PinGridMatrixHTMLEmail As Boolean
        Get
            Return _PinGridMatrixHTMLEmail
        End Get
        Set(value As Boolean)
            If value <> _PinGridMatrixHTMLEmail Then
                _PinGridMatrixHTMLEmail = value
                _Modified = True
            End If
        End Set
    End Property

#End Region

#Region " OTP - PINphrase "

    ''' <summary>
    ''' Depends on PinPhraseQuestions already being set, so questions must be assigned first; the
    ''' accepted range is 1 up to the current question count, for example 1 to 3 with three
    ''' questions.
    ''' </summary>
    Public Property PinPhraseMinNumberOfQuestions As Integer
        Get
            Return _PinPhraseMinNumberOfQuestions
        End Get
        Set(value As Integer)
            If PinPhraseQuestions Is Nothing Then Throw New ArgumentOutOfRangeException("PinPhraseQuestions must be set before setting PinPhraseMinNumberOfQuestions.")
            If value < 1 Then Throw New ArgumentOutOfRangeException("PinPhraseMinNumberOfQuestions cannot be less than 1.")
            ' The bound is checked only here at assignment time; later shrinking the question list
            ' does not revisit a value stored earlier.
            If value > PinPhraseQuestions.Length Then Throw New ArgumentOutOfRangeException($"PinPhraseMinNumberOfQuestions cannot be greater than the number of questions ({PinPhraseQuestions.Length})")
            If value <> _PinPhraseMinNumberOfQuestions Then
                _PinPhraseMinNumberOfQuestions = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Validated against PinPhraseMinAnswerLengthMinimum and Maximum before the change check, so an
    ''' out-of-range value throws even if it equals the stored one.
    ''' </summary>
    Public Property PinPhraseMinAnswerLength As Integer
        Get
            Return _PinPhraseMinAnswerLength
        End Get
        Set(value As Integer)
            If value < PinPhraseMinAnswerLengthMinimum Then Throw New ArgumentOutOfRangeException($"PinPhraseMinAnswerLength cannot be less than {PinPhraseMinAnswerLengthMinimum} characters.")
            If value > PinPhraseMinAnswerLengthMaximum Then Throw New ArgumentOutOfRangeException($"PinPhraseMinAnswerLength cannot be greater than {PinPhraseMinAnswerLengthMaximum} characters.")
            If value <> _PinPhraseMinAnswerLength Then
                _PinPhraseMinAnswerLength = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Every assignment passes through PinPhraseUpgradeQuestions first, so old-style entries gain
    ''' an id prefix before being compared and stored.
    ''' </summary>
    Public Property PinPhraseQuestions As String()
        Get
            Return _PinPhraseQuestions
        End Get
        Set(value As String())
            ' The upgrade rewrites the caller's array in place and may raise Modified by itself,
            ' even when IsArraySame later finds the arrays equal.
            value = PinPhraseUpgradeQuestions(value)
            If Not Common.IsArraySame(value, _PinPhraseQuestions) Then
                _PinPhraseQuestions = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseMessagePrefix As String
        Get
            Return Me._PinPhraseMessagePrefix
        End Get
        Set(value As String)
            If value <> Me._PinPhraseMessagePrefix Then
                Me._PinPhraseMessagePrefix = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The stored value can differ from the one given: it becomes true only when there is more than
    ''' one question.
    ''' </summary>
    Public Property PinPhraseUseMultipleQuestionsPerLogin As Boolean
        Get
            Return _PinPhraseUseMultipleQuestionsPerLogin
        End Get
        Set(value As Boolean)
            If value <> _PinPhraseUseMultipleQuestionsPerLogin Then
                ' Example: setting True with a single question stores False, yet Modified is still
                ' raised because True differed from the previous False.
                _PinPhraseUseMultipleQuestionsPerLogin = value And _PinPhraseQuestions.Length > 1
                _Modified = True
            End If
        End Set
    End Property

#End Region

#Region " OTP - PinPass "

    Public Property PinPassMessagePrefix As String
        Get
            Return Me._PinPassMessagePrefix
        End Get
        Set(value As String)
            If value <> Me._PinPassMessagePrefix Then
                Me._PinPassMessagePrefix = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Throws for values outside 6 to 8 before comparing, so an invalid length never reaches the
    ''' stored field.
    ''' </summary>
    Public Property PinPassMinLength As Integer
        Get
            Return _PinPassMinLength
        End Get
        Set(value As Integer)
            If value < PinPassMinLengthMinimum Then Throw New ArgumentOutOfRangeException($"PinPassMinLength cannot be less than {PinPassMinLengthMinimum} characters.")
            If value > PinPassMinLengthMaximum Then Throw New ArgumentOutOfRangeException($"PinPassMinLength cannot be greater than {PinPassMinLengthMaximum} characters.")
            If value <> _PinPassMinLength Then
                _PinPassMinLength = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Accepts 4 to 100; the check runs before the change comparison.
    ''' </summary>
    Public Property PinPassPINMinLength As Integer
        Get
            Return _PinPassPINMinLength
        End Get
        Set(value As Integer)
            If value < PinPassPINMinLengthMinimum Then Throw New ArgumentOutOfRangeException($"PinPassPINMinLength cannot be less than {PinPassPINMinLengthMinimum} characters.")
            If value > PinPassPINMinLengthMaximum Then Throw New ArgumentOutOfRangeException($"PinPassPINMinLength cannot be greater than {PinPassPINMinLengthMaximum} characters.")
            If value <> _PinPassPINMinLength Then
                _PinPassPINMinLength = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINPosition As PinPositions
        Get
            Return _PinPassPINPosition
        End Get
        Set(value As PinPositions)
            If value <> _PinPassPINPosition Then
                _PinPassPINPosition = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINEnforced As Boolean
        Get
            Return _PinPassPINEnforced
        End Get
        Set(value As Boolean)
            If value <> _PinPassPINEnforced Then
                _PinPassPINEnforced = value
                _Modified = True
            End If
        End Set
    End Property

#End Region

#Region " OTP - YubiKey OTP "

    ''' <summary>
    ''' Accepts 4 to 100; the check runs before the change comparison, as in the PinPass setters.
    ''' </summary>
    Public Property YubiKeyOtpPinMinLength As Integer
        Get
            Return _yubiKeyOtpPinMinLength
        End Get
        Set(value As Integer)
            If value < YubiKeyOtpPinMinLengthMinimum Then Throw New ArgumentOutOfRangeException($"YubiKeyOtpPinMinLength cannot be less than {YubiKeyOtpPinMinLengthMinimum} characters.")
            If value > YubiKeyOtpPinMinLengthMaximum Then Throw New ArgumentOutOfRangeException($"YubiKeyOtpPinMinLength cannot be greater than {YubiKeyOtpPinMinLengthMaximum} characters.")
            If value <> _yubiKeyOtpPinMinLength Then
                _yubiKeyOtpPinMinLength = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpPinEnforced As Boolean
        Get
            Return _yubiKeyOtpPinEnforced
        End Get
        Set(value As Boolean)
            If value <> _yubiKeyOtpPinEnforced Then
                _yubiKeyOtpPinEnforced = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpEnabled As Boolean
        Get
            Return _yubiKeyOtpEnabled
        End Get
        Set(value As Boolean)
            If value <> _yubiKeyOtpEnabled Then
                _yubiKeyOtpEnabled = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpOnlineEnabled As Boolean
        Get
            Return _yubiKeyOtpOnlineEnabled
        End Get
        Set(value As Boolean)
            If value <> _yubiKeyOtpOnlineEnabled Then
                _yubiKeyOtpOnlineEnabled = value
                _Modified = True
            End If
        End Set
    End Property

#End Region

#End Region

#Region " RADIUS Settings "

    Public Property RadiusRequireAccessChallenge As Boolean
        Get
            Return Me._RadiusRequireAccessChallenge
        End Get
        Set(value As Boolean)
            If value <> Me._RadiusRequireAccessChallenge Then
                Me._RadiusRequireAccessChallenge = value
                Me._Modified = True
            End If
        End Set
    End Property



    ''' <summary>
    ''' Range is checked on TotalSeconds, so fractional spans count: 0.5 seconds is rejected, 1 and
    ''' 900 are accepted, 900.5 is rejected.
    ''' </summary>
    Public Property RadiusAccessChallengeTimout As TimeSpan
        Get
            Return Me._RadiusAccessChallengeTimout
        End Get
        Set(value As TimeSpan)
            If value.TotalSeconds < 1 Then Throw New ArgumentOutOfRangeException("RadiusAccessChallengeTimout cannot be less than 1 second.")
            If value.TotalSeconds > 900 Then Throw New ArgumentOutOfRangeException("RadiusAccessChallengeTimout cannot be greater than 900 seconds.")
            If value <> Me._RadiusAccessChallengeTimout Then
                Me._RadiusAccessChallengeTimout = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property RadiusExtensionsEnabled As Boolean
        Get
            Return Me._RadiusExtensionsEnabled
        End Get
        Set(value As Boolean)
            If value <> Me._RadiusExtensionsEnabled Then
                Me._RadiusExtensionsEnabled = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property RadiusPasswordExtensionEnabled As Boolean
        Get
            Return Me._RadiusPasswordExtensionEnabled
        End Get
        Set(value As Boolean)
            If value <> Me._RadiusPasswordExtensionEnabled Then
                Me._RadiusPasswordExtensionEnabled = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property RadiusAccessChallengeReplyMessage As String
        Get
            Return Me._RadiusAccessChallengeReplyMessage
        End Get
        Set(value As String)
            If value <> Me._RadiusAccessChallengeReplyMessage Then
                Me._RadiusAccessChallengeReplyMessage = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property RadiusDisableDeviceless As Boolean
        Get
            Return Me._RadiusDisableDeviceless
        End Get
        Set(value As Boolean)
            If value <> Me._RadiusDisableDeviceless Then
                Me._RadiusDisableDeviceless = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property RadiusRequirePasswordBeforePush As Boolean
        Get
            Return Me._RadiusRequirePasswordBeforePush
        End Get
        Set(value As Boolean)
            If value <> Me._RadiusRequirePasswordBeforePush Then
                Me._RadiusRequirePasswordBeforePush = value
                Me._Modified = True
            End If
        End Set
    End Property

    Public Property RadiusEnablePushMfa As Boolean
        Get
            Return Me._RadiusEnablePushMfa
        End Get
        Set(value As Boolean)
            If value <> Me._RadiusEnablePushMfa Then
                Me._RadiusEnablePushMfa = value
                Me._Modified = True
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Compares with value.Equals, so a null value causes a NullReferenceException rather than
    ''' clearing the settings; IdentityServerSettings and FidoSettings follow the same pattern.
    ''' </summary>
    Public Property CmsSettings As CmsSettings
        Get
            Return _cmsSettings
        End Get
        Set(value As CmsSettings)
            If Not value.Equals(Me._cmsSettings) Then
                Me._cmsSettings = value
                Me._Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Has no field of its own: it reports whether GUIDRadius is non-empty. Setting True does
    ''' nothing, and setting False clears GUIDRadius and raises Modified; a group can only be turned
    ''' on by assigning its GUID.
    ''' </summary>
    Public Property RadiusFilterEnabled As Boolean
        Get
            Return Not String.IsNullOrEmpty(GUIDRadius)
        End Get
        Set(value As Boolean)
            ' Returns early for True and for an already empty GUID, so clearing an empty group
            ' does not mark a change.
            If value OrElse String.IsNullOrEmpty(GUIDRadius) Then Return
            _GUIDRadius = String.Empty
            Me._Modified = True
        End Set
    End Property

    ''' <summary>
    ''' Same derived pattern as RadiusFilterEnabled, backed by GUIDPsmUsers.
    ''' </summary>
    Public Property PsmUsersGroupEnabled As Boolean
        Get
            Return Not String.IsNullOrEmpty(GUIDPsmUsers)
        End Get
        Set(ByVal value As Boolean)
            If value OrElse String.IsNullOrEmpty(GUIDPsmUsers) Then Return
            _GUIDPsmUsers = String.Empty
            _Modified = True
        End Set
    End Property

    ''' <summary>
    ''' Same derived pattern as RadiusFilterEnabled, backed by GUIDRemediationAndAlertsExclusion.
    ''' </summary>
    Public Property PsmRemediationAndAlertsExclusionGroupEnabled As Boolean
        Get
            Return Not String.IsNullOrEmpty(GUIDRemediationAndAlertsExclusion)
        End Get
        Set(ByVal value As Boolean)
            If value OrElse String.IsNullOrEmpty(GUIDRemediationAndAlertsExclusion) Then Return
            _GUIDRemediationAndAlertsExclusion = String.Empty
            _Modified = True
        End Set
    End Property

    ''' <summary>
    ''' Same derived pattern as RadiusFilterEnabled, backed by GUIDADPassthrough.
    ''' </summary>
    Public Property ADPassthroughEnabled As Boolean
        Get
            Return Not String.IsNullOrEmpty(GUIDADPassthrough)
        End Get
        Set(value As Boolean)
            If value OrElse String.IsNullOrEmpty(GUIDADPassthrough) Then Return
            _GUIDADPassthrough = String.Empty
            _Modified = True
        End Set
    End Property

    Public Property IdentityServerSettings As IdentityServerSettings
        Get
            Return _identityServerSettings
        End Get
        Set(value As IdentityServerSettings)
            If Not value.Equals(_identityServerSettings) Then
                _identityServerSettings = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property FidoSettings As FidoSettings
        Get
            Return _fidoSettings
        End Get
        Set(value As FidoSettings)
            If Not value.Equals(_fidoSettings) Then
                _fidoSettings = value
                _Modified = True
            End If
        End Set
    End Property

#Region " Methods "

    ''' <summary>
    ''' Reloads only when a stage is missing, then clears Modified; a fully loaded object keeps its
    ''' in-memory values, and any unsaved edits are discarded from the change flag without being
    ''' reverted.
    ''' </summary>
    Public Overridable Sub Load()
        ' After a cryptographic failure LoadedProtected stays false, so each later Load calls
        ' Reset again and reloads the basic settings too.
        If Me.LoadedBasic = False OrElse Me.LoadedProtected = False Then Me.Reset()
        Me._Modified = False
    End Sub

    ''' <summary>
    ''' Always reloads from the connection, overwriting in-memory values, including any applied by
    ''' LoadDefaultSettings.
    ''' </summary>
    Public Overridable Sub Reset()
        ' The basic stage must succeed: any exception here propagates and leaves LoadedBasic
        ' unchanged.
        Me._connection.LoadGlobalSettingsBasic(Me)
        Me._LoadedBasic = True
        Try
            ' The protected stage is attempted separately so that a missing key or denied access
            ' does not stop the basic settings from loading.
            Me._connection.LoadGlobalSettingsProtected(Me)
            Me._LoadedProtected = True
        Catch ex As CryptographicException
            ' Just swallow it - Asymmetric key not present.
        Catch ex As UnauthorizedAccessException
            ' Just swallow it - Access denied.
            Me._LoadedProtected = True
        End Try
        ' Cleared after loading so that values written while loading are not counted as pending
        ' changes.
        Me._Modified = False
    End Sub

    ''' <summary>
    ''' Saves just define the basic settings without enabling the secured settings to be accessed.
    ''' </summary>
    Public Sub SaveBasic()
        ' Writes through SaveGlobalSettingsBasic only when something changed; the Modified flag is
        ' not cleared here, so a second call writes again.
        If Me.LoadedBasic = False Then Throw New ApplicationException("Object must be loaded before it can be saved.")
        If Me._Modified Then Me._connection.SaveGlobalSettingsBasic(Me)
    End Sub

#Region " Custom methods for manipulating arrays "

    ''' <summary>
    ''' ClientId acts as the unique key: adding a second application with the same ClientId throws
    ''' and leaves the list unchanged.
    ''' </summary>
    Public Sub AddApplication(value As ApplicationSettings)
        If _applications.Find(Function(appsettings) appsettings.ClientId = value.ClientId) IsNot Nothing Then Throw New ApplicationException($"Application with this client id:{value.ClientId} already exists in the collection.")
        _applications.Add(value)
        _Modified = True
    End Sub

    Public Sub RemoveApplication(value As ApplicationSettings)
        ' Matches by ClientId alone, removing every entry with that id, and raises Modified only
        ' when at least one was removed.
        If _applications.RemoveAll(Function(application) application.ClientId = value.ClientId) > 0 Then _Modified = True
    End Sub

    ''' <summary>
    ''' Replaces the entry in place, keeping its position in the list, so order-dependent consumers
    ''' see the same ordering.
    ''' </summary>
    Public Sub UpdateApplication(value As ApplicationSettings)
        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
        Dim i = Applications.FindIndex(Function(appsettings) appsettings.ClientId = value.ClientId)
        ' FindIndex returns -1 when no ClientId matches, which is turned into an
        ' ApplicationException instead of an index error.
        If i = -1 Then Throw New ApplicationException($"Application with client id:{value.ClientId} was not found.")
        Applications.RemoveAt(i)
        Applications.Insert(i, value)
        _Modified = True
    End Sub

    ''' <summary>
    ''' Returns Nothing when no application has the ClientId; an empty or missing id throws instead.
    ''' </summary>
    Public Function GetApplication(clientId As String) As ApplicationSettings
        If String.IsNullOrEmpty(clientId) Then Throw New ArgumentNullException(NameOf(clientId))
        Return Applications.Find(Function(appsettings) appsettings.ClientId = clientId)
    End Function

    ''' <summary>
    ''' Scheme acts as the unique key for external identity settings, mirroring ClientId for
    ''' applications.
    ''' </summary>
    Public Sub AddExternalSettings(value As ExternalSettings)
        If _externalSettingsValues.Find(Function(externalsettings) externalsettings.Scheme = value.Scheme) IsNot Nothing Then
            Throw New ApplicationException($"External Identity settings with this scheme:{value.Scheme} already exists in the collection.")
        Else
            _externalSettingsValues.Add(value)
            _Modified = True
        End If
    End Sub

    ''' <summary>
    ''' Refuses to remove a scheme still listed in any application's ExternalSchemes, so
    ''' applications never reference a removed scheme through this method.
    ''' </summary>
    Public Sub RemoveExternalSettings(value As ExternalSettings)
        Dim applicationnames = String.Empty
        For Each application As ApplicationSettings In Applications
            If application.ExternalSchemes IsNot Nothing AndAlso application.ExternalSchemes.Contains(value.Scheme) Then
                ' Each name is prepended with a trailing ", ", for example applications A then B
                ' give "B, A, ", and the Substring below trims the last two characters to "B, A".
                applicationnames = $"{application.ClientName}, {applicationnames}"
            End If
        Next

        If Not String.IsNullOrEmpty(applicationnames) Then
            Throw New ApplicationException($"Unable to delete the External Identity ""{value.Name}"" as it is in use by the following Applications:{vbCrLf}{applicationnames.Substring(0, applicationnames.Length - 2)}")
        End If

        ' Removal matches on Scheme only and raises Modified only when something was removed.
        If _externalSettingsValues.RemoveAll(Function(externalsettings) externalsettings.Scheme = value.Scheme) > 0 Then _Modified = True
    End Sub

    ''' <summary>
    ''' Replaces the matching scheme in place, preserving the list order, and throws when no entry
    ''' has that scheme.
    ''' </summary>
    Public Sub UpdateExternalSettings(value As ExternalSettings)
        If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
        Dim i = _externalSettingsValues.FindIndex(Function(externalsettings) externalsettings.Scheme = value.Scheme)
        If i = -1 Then Throw New ApplicationException($"External Identity settings with this scheme {value.Scheme} do exists in the collection and cannot be updated.")
        _externalSettingsValues.RemoveAt(i)
        _externalSettingsValues.Insert(i, value)
        _Modified = True
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Saves both the basic and secured connections.
    ''' </summary>
    Public Sub Save()
        ' Same guard as SaveBasic but writes through SaveGlobalSettings; the Modified flag is left
        ' set afterwards.
        If Me.LoadedBasic = False Then Throw New ApplicationException("Object must be loaded before it can be saved.")
        If Me._Modified Then Me._connection.SaveGlobalSettings(Me)
    End Sub

    ''' <summary>
    ''' Converts old-style questions, which lack the "&lt;-&gt;" separator, to the id&lt;-&gt;text
    ''' form using the array index as the id, for example {"Favourite pet?"} becomes
    ''' {"0&lt;-&gt;Favourite pet?"}. Entries that already contain the separator are left as they
    ''' are.
    ''' </summary>
    Private Function PinPhraseUpgradeQuestions(value As String()) As String()
        Try
            If value.Count > 0 Then
                For count = 0 To value.Count - 1
                    If value(count).Contains("<->") = False Then
                        value(count) = count.ToString & "<->" & value(count)
                        Me._Modified = True
                    End If
                Next
            End If
        Catch ex As Exception

        End Try
        Return value
    End Function

    ''' <summary>
    ''' Duplicate check compares question text case-insensitively, ignoring the id part; new
    ''' questions get a fresh 32-character GUID id in "N" format rather than an index.
    ''' </summary>
    Public Sub PinPhraseAddQuestion(question As String)
        For Each item In PinPhraseQuestions
            If Split(item, "<->")(1).ToUpper = question.ToUpper Then Throw New ApplicationException("Unable to add the Phrase question """ & question & """ as it already exists.")
        Next
        Dim temp As New List(Of String)
        temp.AddRange(PinPhraseQuestions)
        temp.Add(Guid.NewGuid.ToString("N") & "<->" & question)
        ' Assigned through the property so the upgrade step and the change check run on the new
        ' array.
        PinPhraseQuestions = temp.ToArray
    End Sub

    ''' <summary>
    ''' Refuses when only one question is left; otherwise drops every entry whose text exactly
    ''' matches, with a case-sensitive comparison, and reassigns through the property.
    ''' </summary>
    Public Sub PinPhraseRemoveQuestion(question As String)
        If PinPhraseQuestions.Length = 1 Then Throw New ApplicationException("Unable to remove the last PINphrase question.")
        Dim temp As New List(Of String)
        For count = 0 To PinPhraseQuestions.Length - 1
            If Split(PinPhraseQuestions(count), "<->")(1) <> question Then temp.Add(PinPhraseQuestions(count))
        Next
        PinPhraseQuestions = temp.ToArray
    End Sub

    ''' <summary>
    ''' Keeps each question's id part and swaps only the text, so stored answers keyed by id stay
    ''' attached. The duplicate check is case-insensitive, so changing only the letter case of an
    ''' existing question throws.
    ''' </summary>
    Public Sub PinPhraseEditQuestion(oldQuestion As String, newQuestion As String)
        For Each item In PinPhraseQuestions
            If Split(item, "<->")(1).ToUpper = newQuestion.ToUpper Then Throw New ApplicationException("Unable to update the Phrase question to """ & newQuestion & """ as it already exists.")
        Next
        Dim temp As New List(Of String)
        For count = 0 To PinPhraseQuestions.Length - 1
            If Split(PinPhraseQuestions(count), "<->")(1) = oldQuestion Then
                temp.Add(Split(PinPhraseQuestions(count), "<->")(0) & "<->" & newQuestion)
            Else
                temp.Add(PinPhraseQuestions(count))
            End If
        Next
        PinPhraseQuestions = temp.ToArray
    End Sub

    ''' <summary>
    ''' Returns only the text after "&lt;-&gt;", for example "0&lt;-&gt;your Codeword" yields "your
    ''' Codeword"; entries without a separator make the index fail and are skipped by the empty
    ''' catch.
    ''' </summary>
    Public Function PinPhraseGetQuestions() As String()
        Dim temp As New List(Of String)
        For count = 0 To PinPhraseQuestions.Length - 1
            Try
                temp.Add(Split(PinPhraseQuestions(count), "<->")(1))
            Catch ex As Exception

            End Try
        Next
        Return temp.ToArray
    End Function

    ''' <summary>
    ''' Marks the object as modified only when the version really changes, which is how
    ''' LoadDefaultSettings ensures the version is saved.
    ''' </summary>
    Public Sub SetSchemaVersion(value As Integer)
        If value <> Me._SchemaVersion Then
            Me._SchemaVersion = value
            Me._Modified = True
        End If
    End Sub

    Public Sub SetDirectoryId(value As String)
        If value <> Me._DirectoryID Then
            Me._DirectoryID = value
            Me._Modified = True
        End If
    End Sub

    ''' <summary>
    ''' Lower-cases the directory id and prefixes it, for example an id of "ABC" gives "domain-abc";
    ''' a Nothing DirectoryID throws NullReferenceException.
    ''' </summary>
    Public Function GetPushDomain() As String
        Return String.Format("domain-{0}", DirectoryID.ToLower)
    End Function

    Public Sub SetXml(value As String)
        If value <> Me._Xml Then
            Me._Xml = value
            Me._Modified = True
        End If
    End Sub

    ''' <summary>
    ''' Writes fields directly, bypassing setter validation and change tracking; only the schema
    ''' version goes through a Set method, which is what raises Modified so a following Save writes
    ''' the defaults.
    ''' </summary>
    Public Sub LoadDefaultSettings()

        Me.SetSchemaVersion(GlobalSettings.LatestSchemaVersion)
        Me._toleranceLevel = 1
        Me._tolerancePeriod = 3
        Me._lockoutDuration = 2
        ' The lockout threshold default is taken from the LatestSchemaVersion constant, so the two
        ' stay equal as long as this assignment remains.
        Me._lockoutThreshold = GlobalSettings.LatestSchemaVersion
        Me._lockoutReset = 1

        Me._sspAllowResetAdPassword = True
        Me._sspAllowUnlockMasterAccount = True
        Me._sspUnlockMasterAccountOnPasswordReset = True
        Me._sspAllowUpdateMobilePhoneNumber = True
        Me._sspAllowTokenDeviceChange = True
        ' The portal URL default uses https on port 14443 with this computer's fully qualified
        ' name, resolved when defaults are applied.
        Me._sspUrl = $"https://{ActiveDirectoryTools.GetComputerFQDN()}:14443/"

        Me._wmpDevicelessMfa = True
        Me._wmpLogonTechnology = PortalLogonTechnologies.Auto

        Me._appLogoUrl = String.Empty
        Me._appLogoDescription = String.Empty
        Me._appUseBiometrics = True
        Me._appOtpCopyPaste = True
        Me._appTransactionValidation = False

        Me._fenrirexServerCertificate = String.Empty
        Me._fenrirexIdpSigningCertificate = String.Empty
        Me._fenrirexServerTrustedRootCertificate = String.Empty

        Me._adUsernameCustomAttribute = String.Empty
        Me._randomiseAdPasswordEnforced = False
        Me._randomiseAdPasswordPeriod = 0
        Me._requirePrivateMobile = False

        Me._GUIDAdministrators = String.Empty
        Me._GUIDOperators = String.Empty
        Me._GUIDServers = String.Empty
        Me._GUIDRadius = String.Empty
        Me._GUIDPsmUsers = String.Empty
        Me._GUIDADPassthrough = String.Empty

        Me._RadiusRequireAccessChallenge = False
        Me._RadiusAccessChallengeTimout = TimeSpan.FromSeconds(60)
        Me._RadiusExtensionsEnabled = False
        Me._RadiusPasswordExtensionEnabled = False
        Me._RadiusAccessChallengeReplyMessage = String.Empty
        Me._RadiusDisableDeviceless = True
        Me._RadiusRequirePasswordBeforePush = False
        Me._RadiusEnablePushMfa = True

        Me._SMTPServer1 = String.Empty
        Me._SMTPServer2 = String.Empty
        Me._SMTPPort1 = "25"
        Me._SMTPPort2 = "25"
        Me._SMTPFromAddress = String.Empty
        Me._SMTPEnableSSL = False
        Me._SMTPUseWindowsCredentials = False
        Me._SMTPUsername = String.Empty
        Me._SMTPPassword = String.Empty

        ' No SMS provider and no email domain are configured by default; SMSEnabled reports False
        ' for this Nothing array.
        Me._SMSProviders = Nothing
        Me._SMSSendLimit = 5
        Me._SMSDefaultCountryCode = String.Empty

        Me._realTimeTokenLifespan = 15
        Me._allowTemporaryAccessCode = True
        Me._maxOverrideTime = 24
        Me._maxOverrideUses = 3

        Me._passwordVaultEnabled = False

        Me._cloudConnectionPoint = "uk{16}.ccp.cloudservice.example"
        Me._sspPasswordlessPush = True
        Me._emailDomains = Nothing
        Me._accountMfaDormantAction = AccountAction.None
        Me._accountAdDormantAction = AccountAction.None
        Me._accountBreachedPasswordAction = AccountAction.None
        Me._accountSharedPasswordAction = AccountAction.None
        Me._alertAdPasswordExpiresDays = GlobalSettings.LatestSchemaVersion
        Me._alertDormantAdDays = 180
        Me._alertDormantMfaDays = 180
        Me._alertAdPasswordExpires = SendAlertTo.None
        Me._alertAdDormant = SendAlertTo.Administrators
        Me._alertMfaDormant = SendAlertTo.Administrators
        Me._alertMfaAccountLockedOut = SendAlertTo.None
        Me._alertMfaDeviceChangeOnAccount = SendAlertTo.None
        Me._alertLicenceEvents = SendAlertTo.Administrators
        Me._alertBreachPassword = SendAlertTo.Administrators
        Me._alertSharedPassword = SendAlertTo.Administrators
        Me._psmEnabledDomains = Nothing
        Me._psmScheduleStart = #12/31/9999 11:59:59 PM#
        Me._psmScheduleRepeatCycle = RepeatCycle.Daily
        Me._psmScheduleRecur = 0

        Me._mfaLicenceXML = String.Empty
        Me._mfaActivationCode = String.Empty
        Me._psmLicenceXML = String.Empty
        Me._psmActivationCode = String.Empty
        Me._securedSymmetricKey = String.Empty

        ' Pin Grid settings
        Me._PinGridMatrixMinNumberOfSquares = 6
        Me._PinGridMatrixTheme = MatrixThemes.White
        Me._PinGridMIPHistory = 24
        Me._PinGridMIPMaxAge = 42
        Me._PinGridMIPMinAge = 2
        Me._PinGridMIPMinLength = 6
        Me._PinGridMIPComplexity = 15
        Me._PinGridMIPMaxAdjacencies = 3
        Me._PinGridMIPMaxCellUsageInstances = 2
        Me._PinGridHASHLevel = 4
        Me._PinGridMessagePrefix = String.Empty
        Me._PinGridMIPMinNumberOfQuadrants = 2
        Me._PinGridMatrixFontSize = 30
        Me._PinGridMatrixColourQ1 = GridGraphics.MatrixColourQuadrant1Default
        Me._PinGridMatrixColourQ2 = GridGraphics.MatrixColourQuadrant2Default
        Me._PinGridMatrixColourQ3 = GridGraphics.MatrixColourQuadrant3Default
        Me._PinGridMatrixColourQ4 = GridGraphics.MatrixColourQuadrant4Default
        Me._PinGridMatrixBitmapSizeDPI = 250
        Me._PinGridMatrixHTMLEmail = True
        ' pin Phrase settings
        Me._PinPhraseMinNumberOfQuestions = 1
        Me._PinPhraseMinAnswerLength = 6
        ' The single default question already carries the "0<->" prefix, the same form
        ' PinPhraseUpgradeQuestions would produce for index 0.
        Me._PinPhraseQuestions = New String() {"0<->your Codeword"}
        Me._PinPhraseMessagePrefix = String.Empty
        Me._PinPhraseUseMultipleQuestionsPerLogin = False
        ' pin Pass settings
        Me._PinPassMessagePrefix = String.Empty
        Me._PinPassMinLength = 6
        Me._PinPassPINMinLength = 4
        Me._PinPassPINPosition = PinPositions.Prefix ' Set default value to have the most security.
        Me._PinPassPINEnforced = True ' On by default to have the most security.

        Me._yubiKeyOtpPinMinLength = 4
        Me._yubiKeyOtpPinEnforced = True
        Me._yubiKeyOtpEnabled = False
        Me._yubiKeyOtpOnlineEnabled = False


        ' Marks basic settings as loaded so Save and SaveBasic are allowed, while LoadedProtected
        ' stays false; calling Load afterwards would therefore run Reset and replace these
        ' defaults with stored values.
        Me._LoadedBasic = True
        Me._LoadedProtected = False

    End Sub

#Region " Private Fields "

    ''' <summary>
    ''' Set once by a constructor and used by Reset, Save and SaveBasic for all reads and writes.
    ''' </summary>
    Private _connection As ActiveDirectoryConnection

    Private _securedSymmetricKey As String

    Private _toleranceLevel As Integer
    Private _tolerancePeriod As Integer
    Private _lockoutDuration As Integer
    Private _lockoutThreshold As Integer
    Private _lockoutReset As Integer

    Private _sspAllowResetAdPassword As Boolean
    Private _sspAllowUnlockMasterAccount As Boolean
    Private _sspUnlockMasterAccountOnPasswordReset As Boolean
    Private _sspAllowUpdateMobilePhoneNumber As Boolean
    Private _sspAllowTokenDeviceChange As Boolean
    Private _sspUrl As String
    Private _sspDevicelessMfa As Boolean
    Private _sspPasswordReset As PasswordResetOptions
    Private _sspLogonTechnology As PortalLogonTechnologies
    Private _sspPasswordlessPush As Boolean

    Private _wmpDevicelessMfa As Boolean
    Private _wmpLogonTechnology As PortalLogonTechnologies

    ''' <summary>
    ''' Lists are not created by the constructors or LoadDefaultSettings; the Add, Remove and Update
    ''' methods assume they have been assigned first.
    ''' </summary>
    Private _applications As List(Of ApplicationSettings)
    Private _externalSettingsValues As List(Of ExternalSettings)
    Private _appLogoUrl As String
    Private _appLogoDescription As String
    Private _appUseBiometrics As Boolean
    Private _appOtpCopyPaste As Boolean
    Private _appTransactionValidation As Boolean

    Private _fenrirexServerCertificate As String
    Private _fenrirexIdpSigningCertificate As String
    Private _fenrirexServerTrustedRootCertificate As String

    Private _adUsernameCustomAttribute As String
    Private _adEmailAddressCustomAttribute As String
    Private _randomiseAdPasswordEnforced As Boolean
    Private _randomiseAdPasswordPeriod As Integer
    Private _randomiseAdPasswordLastRun As Date
    Private _requirePrivateMobile As Boolean

    Private _GUIDAdministrators As String
    Private _GUIDOperators As String
    Private _GUIDServers As String
    Private _GUIDRadius As String
    Private _GUIDPsmUsers As String
    Private _GUIDRemediationAndAlertsExclusion As String
    Private _GUIDADPassthrough As String

    Private _RadiusRequireAccessChallenge As Boolean
    Private _RadiusAccessChallengeTimout As TimeSpan
    Private _RadiusExtensionsEnabled As Boolean
    Private _RadiusPasswordExtensionEnabled As Boolean
    Private _RadiusAccessChallengeReplyMessage As String
    Private _RadiusDisableDeviceless As Boolean
    Private _RadiusRequirePasswordBeforePush As Boolean
    Private _RadiusEnablePushMfa As Boolean

    Private _SMTPServer1 As String
    Private _SMTPServer2 As String
    Private _SMTPPort1 As String
    Private _SMTPPort2 As String
    Private _SMTPFromAddress As String
    Private _SMTPEnableSSL As Boolean
    Private _SMTPUseWindowsCredentials As Boolean
    Private _SMTPUsername As String
    Private _SMTPPassword As String

    Private _SMSProviders As String()
    Private _SMSSendLimit As Integer
    Private _SMSDefaultCountryCode As String

    Private _realTimeTokenLifespan As Integer
    Private _allowTemporaryAccessCode As Boolean
    Private _maxOverrideTime As Integer
    Private _maxOverrideUses As Integer

    Private _passwordVaultEnabled As Boolean
    Private _emailDomains As String()

    Private _cloudConnectionPoint As String

    Private _accountMfaDormantAction As AccountAction
    Private _accountAdDormantAction As AccountAction
    Private _accountBreachedPasswordAction As AccountAction
    Private _accountSharedPasswordAction As AccountAction
    Private _alertAdPasswordExpiresDays As Integer
    Private _alertDormantAdDays As Integer
    Private _alertDormantMfaDays As Integer

    Private _alertAdPasswordExpires As SendAlertTo
    Private _alertAdDormant As SendAlertTo
    Private _alertMfaDormant As SendAlertTo
    Private _alertMfaAccountLockedOut As SendAlertTo
    Private _alertMfaDeviceChangeOnAccount As SendAlertTo
    Private _alertLicenceEvents As SendAlertTo
    Private _alertBreachPassword As SendAlertTo
    Private _alertSharedPassword As SendAlertTo

    Private _psmEnabledDomains As String()
    Private _psmScheduleStart As Date
    Private _psmScheduleRepeatCycle As RepeatCycle
    Private _psmScheduleRecur As Integer

    Private _LicenceKeyHistory As String()

    Private _mfaLicenceXML As String
    Private _mfaActivationCode As String
    Private _psmLicenceXML As String
    Private _psmActivationCode As String

#Region " Pin Grid "

    'Minimum number of squares in the matrix, the size will grow as needed.
    Private _PinGridMatrixMinNumberOfSquares As Integer
    Private _PinGridMatrixTheme As MatrixThemes

    Private _PinGridMIPHistory As Integer
    Private _PinGridMIPMaxAge As Integer
    Private _PinGridMIPMinAge As Integer
    Private _PinGridMIPMinLength As Integer

    Private _PinGridMIPComplexity As Integer
    Private _PinGridMIPMaxAdjacencies As Integer
    Private _PinGridMIPMaxCellUsageInstances As Integer

    'This represents how many times each challenge segment row is "hashed" for
    'compatibility with other PinGrid systems and to hide patterns within the
    'challenge.
    Private _PinGridHASHLevel As Integer

    Private _PinGridMessagePrefix As String
    'This is the number of quadrants forced to be part of the any new password.
    Private _PinGridMIPMinNumberOfQuadrants As Integer
    Private _PinGridMatrixFontSize As Integer
    Private _PinGridMatrixColourQ1 As Integer
    Private _PinGridMatrixColourQ2 As Integer
    Private _PinGridMatrixColourQ3 As Integer
    Private _PinGridMatrixColourQ4 As Integer
    Private _PinGridMatrixBitmapSizeDPI As Integer

    Private _PinGridMatrixHTMLEmail As Boolean

#End Region

#Region " Pin Phrase "

    Private _PinPhraseMinNumberOfQuestions As Integer
    Private _PinPhraseMinAnswerLength As Integer

    ''' <remarks>Old style questions did not contain the GUID and are stored in the
    ''' database as Question (e.g. "Favourite pet?"). New style questions will
    ''' have both the GUID and the ItemText separated by a special sequence
    ''' "<->" and stored in the database as GUID<->Question (e.g.
    ''' "{3E3926DD-3A21-4c6e-9BC3-074BA1FED81C}<->Favourite pet?")</remarks>
    Private _PinPhraseQuestions As String()
    Private _PinPhraseMessagePrefix As String
    Private _PinPhraseUseMultipleQuestionsPerLogin As Boolean

#End Region

#Region " Pin Pass "

    Private _PinPassMessagePrefix As String
    Private _PinPassMinLength As Integer
    Private _PinPassPINMinLength As Integer
    Private _PinPassPINPosition As PinPositions
    Private _PinPassPINEnforced As Boolean

#End Region

#Region " Yubikey OTP "

    Private _yubiKeyOtpPinMinLength As Integer
    Private _yubiKeyOtpPinEnforced As Boolean
    Private _yubiKeyOtpEnabled As Boolean
    Private _yubiKeyOtpOnlineEnabled As Boolean

#End Region

    Private _cmsSettings As CmsSettings

    Private _identityServerSettings As IdentityServerSettings

    Private _fidoSettings As FidoSettings

    ''' <summary>
    ''' Shared change flag raised by every setter and Set method on a real change and cleared only
    ''' by Load and Reset.
    ''' </summary>
    Private _Modified As Boolean
    Private _LoadedProtected As Boolean
    Private _LoadedBasic As Boolean

    ''' <summary>
    ''' Changed only through SetSchemaVersion.
    ''' </summary>
    Private _SchemaVersion As Integer
    Private _DirectoryID As String

    Private _Xml As String

#End Region

End Class
