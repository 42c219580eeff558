Imports System.IO
Imports Fenrirex.Common.Shared
Imports Fenrirex.Core.Models.Identity
Imports Newtonsoft.Json
Imports System.Xml


''' <summary>
''' Global settings held as one XML blob. Each property setter raises Modified on a real change.
''' ConvertXMLtoProperties reads each element independently, with default values and fallback
''' element names, and GetXMLdata writes back only the current names.
''' </summary>
Friend Class XmlBlobGlobalSettings

#Region "Properties"

    ''' <summary>
    ''' Round-tripped as written. The loader reads it like any other integer and never uses it to
    ''' choose how the other elements are parsed, so every blob is read by the same rules whatever
    ''' version it declares.
    ''' </summary>
    Private _schemaVersion As Integer
    ''' <summary>
    ''' The key is held as opaque text. Nothing in this class transforms it, so GetXMLdata writes
    ''' back exactly the string that was last loaded or assigned.
    ''' </summary>
    Private _securedSymmetricKey As String
    Private _toleranceLevel As Integer
    Private _tolerancePeriod As Integer
    ''' <summary>
    ''' The lockout and tolerance integers carry no unit and no range check. Their fallbacks come
    ''' only from ConvertXMLtoProperties, so a value assigned through a setter, even 0 or a negative
    ''' number, is saved and reloaded unchanged.
    ''' </summary>
    Private _lockoutDuration As Integer
    Private _lockoutThreshold As Integer
    Private _lockoutReset As Integer
    ''' <summary>
    ''' Each Ssp boolean from here through _sspAllowTokenDeviceChange has an alternate element name
    ''' that the loader still reads. Only the Ssp-prefixed name is written, so a single load and
    ''' save moves a blob onto the prefixed names.
    ''' </summary>
    Private _sspAllowResetAdPassword As Boolean
    Private _sspAllowUnlockMasterAccount As Boolean
    Private _sspUnlockMasterAccountOnPasswordReset As Boolean
    Private _sspAllowUpdateMobilePhoneNumber As Boolean
    Private _sspAllowTokenDeviceChange As Boolean
    ''' <summary>
    ''' Held as plain text. No URL parsing or validation happens in this class.
    ''' </summary>
    Private _sspUrl As String
    ''' <summary>
    ''' The four fields from here to _sspPasswordlessPush back properties marked Obsolete. The
    ''' attribute only affects callers, and the loader still fills each of these fields.
    ''' </summary>
    Private _sspDevicelessMfa As Boolean
    ''' <summary>
    ''' This field and _sspLogonTechnology are the two that loading fills through their property
    ''' setters instead of assigning the field directly.
    ''' </summary>
    Private _sspPasswordReset As PasswordResetOptions
    Private _sspLogonTechnology As PortalLogonTechnologies
    Private _sspPasswordlessPush As Boolean
    Private _wmpDevicelessMfa As Boolean
    Private _wmpLogonTechnology As PortalLogonTechnologies
    ''' <summary>
    ''' Neither logo field has a load default, so a blob without these elements leaves them Nothing.
    ''' </summary>
    Private _appLogoUrl As String
    Private _appLogoDescription As String
    Private _appUseBiometrics As Boolean
    Private _appOtpCopyPaste As Boolean
    Private _appTransactionValidation As Boolean
    Private _fenrirexServerCertificate As String
    Private _fenrirexIdpSigningCertificate As String
    Private _fenrirexServerTrustedRootCertificate As String
    Private _ADUsernameCustomAttribute As String
    Private _ADEmailAddressCustomAttribute As String
    Private _randomiseAdPasswordEnforced As Boolean
    Private _randomiseAdPasswordPeriod As Integer
    Private _randomiseAdPasswordLastRun As DateTime
    Private _requirePrivateMobile As Boolean
    Private _GUIDAdministrators As String
    Private _GUIDOperators As String
    Private _GUIDServers As String
    Private _GUIDPsmUsers As String
    Private _GUIDRemediationAndAlertsExclusion As String
    Private _GUIDRadius As String
    Private _GUIDADPassthrough As String
    Private _RadiusRequireAccessChallenge As Boolean
    ''' <summary>
    ''' The timeout is held as a TimeSpan in memory but persisted as a number of seconds.
    ''' </summary>
    Private _RadiusAccessChallengeTimout As TimeSpan
    Private _RadiusExtensionsEnabled As Boolean
    Private _RadiusPasswordExtensionEnabled As Boolean
    Private _RadiusAccessChallengeReplyMessage As String
    Private _RadiusDisableDeviceless As Boolean
    Private _RadiusRequirePasswordBeforePush As Boolean
    Private _RadiusEnablePushMfa As Boolean
    ''' <summary>
    ''' The SMTP server, port and sender fields are text with no host or address validation here.
    ''' After any load each of them holds a string rather than Nothing.
    ''' </summary>
    Private _SMTPServer1 As String
    ''' <summary>
    ''' A port is kept as a string, so "25" and "025" are different values to the setter, and each
    ''' is saved exactly as typed.
    ''' </summary>
    Private _SMTPPort1 As String
    Private _SMTPServer2 As String
    Private _SMTPPort2 As String
    Private _SMTPFromAddress As String
    Private _SMTPEnableSSL As Boolean
    Private _SMTPUseWindowsCredentials As Boolean
    Private _SMSSendLimit As Integer
    Private _SMSDefaultCountryCode As String
    ''' <summary>
    ''' Only an object built from empty data leaves this Nothing. ConvertXMLtoProperties replaces it
    ''' with an array, which has length zero when the blob has no items.
    ''' </summary>
    Private _emailDomains() As String
    Private _realTimeTokenLifespan As Integer
    Private _allowTemporaryAccessCode As Boolean
    Private _maxOverrideTime As Integer
    Private _maxOverrideUses As Integer
    Private _PasswordVaultEnabled As Boolean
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

    ''' <summary>
    ''' Follows the same array rules as _emailDomains, with the items stored as PsmEnabledDomains
    ''' children of a PsmEnabledDomains element.
    ''' </summary>
    Private _psmEnabledDomains() As String
    Private _psmScheduleStart As DateTime
    Private _psmScheduleRepeatCycle As RepeatCycle
    Private _psmScheduleRecur As Integer
    Private _mfaLicenceXML As String
    ''' <summary>
    ''' This field has no property. It is filled during load only so it can be merged into the
    ''' history, and it is not written back on its own.
    ''' </summary>
    Private _licenceRegistrationCode As String
    ''' <summary>
    ''' This field has no property. It is rebuilt during load and written by GetXMLdata.
    ''' </summary>
    Private _licenceRegistrationCodeHistory() As String
    Private _psmLicenceXML As String

    ''' <summary>
    ''' The grid integers are checked neither for range nor against each other. For example, a
    ''' PinGridMIPMinAge of 50 with a PinGridMIPMaxAge of 42 is stored and saved as given.
    ''' </summary>
    Private _pinGridMatrixMinNumberOfSquares As Integer
    Private _pinGridMatrixTheme As MatrixThemes
    Private _pinGridMIPHistory As Integer
    Private _pinGridMIPMaxAge As Integer
    Private _pinGridMIPMinAge As Integer
    Private _pinGridMIPMinLength As Integer
    Private _pinGridMIPComplexity As Integer
    Private _pinGridMIPMaxAdjacencies As Integer
    Private _pinGridMIPMaxCellRepeats As Integer
    Private _pinGridHASHLevel As Integer
    Private _pinGridMessagePrefix As String
    Private _PinGridMIPMinNumberOfQuadrants As Integer
    Private _pinGridMatrixFontSize As Integer
    ''' <summary>
    ''' The four quadrant colours are stored as bare integers, and this class performs no colour
    ''' conversion on them.
    ''' </summary>
    Private _pinGridMatrixColourQ1 As Integer
    Private _pinGridMatrixColourQ2 As Integer
    Private _pinGridMatrixColourQ3 As Integer
    Private _pinGridMatrixColourQ4 As Integer
    Private _pinGridMatrixBitmapSizeDPI As Integer
    Private _pinGridMatrixHTMLEmail As Boolean

    ''' <summary>
    ''' The minimum question count is not checked against _pinPhraseQuestions, so a minimum of 3
    ''' alongside a single loaded question is accepted.
    ''' </summary>
    Private _pinPhraseMinNumberOfQuestions As Integer
    Private _pinPhraseMinAnswerLength As Integer
    Private _pinPhraseQuestions() As String
    Private _pinPhraseMessagePrefix As String
    Private _pinPhraseUseMultipleQuestionsPerLogin As Boolean

    Private _pinPassMessagePrefix As String
    ''' <summary>
    ''' PinPassMinLength and PinPassPINMinLength are independent of each other, so a PIN minimum of
    ''' 8 with an overall minimum of 6 is stored without complaint.
    ''' </summary>
    Private _pinPassMinLength As Integer
    Private _pinPassPINMinLength As Integer
    Private _pinPassPINPosition As PinPositions
    Private _pinPassPINEnforced As Boolean

    Private _yubiKeyOtpPinMinLength As Integer
    Private _yubiKeyOtpPinEnforced As Boolean

    Private _yubiKeyOtpEnabled As Boolean
    Private _yubiKeyOtpOnlineEnabled As Boolean

    ''' <summary>
    ''' Both objects are held by reference, and the getters hand out the stored instance. GetXMLdata
    ''' therefore serialises whatever state the object has at save time, including edits made
    ''' through the getter that never set Modified.
    ''' </summary>
    Private _identityServerSettings As IdentityServerSettings
    Private _fidoSettings As FidoSettings

    ''' <summary>
    ''' Every property setter other than Modified's own sets this to True on a real change, and the
    ''' empty-data constructor sets it as well. A successful load otherwise assigns fields directly
    ''' and leaves it False, apart from the two enum settings that are loaded through their setters.
    ''' </summary>
    Private _Modified As Boolean

    ''' <summary>
    ''' The setter assigns without comparing values. Apart from the empty-data constructor, the code
    ''' shown sets _Modified only to True, so assigning False here is the way to clear it.
    ''' </summary>
    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set(value As Boolean)
            _Modified = value
        End Set
    End Property

    Public Property SchemaVersion() As Integer
        Get
            Return _schemaVersion
        End Get
        Set(ByVal value As Integer)
            ' Every setter follows this pattern: Modified is set only when the value actually
            ' changes, so assigning the current value again leaves the flag as it was.
            If value <> _schemaVersion Then
                _schemaVersion = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SecuredSymmetricKey() As String
        Get
            Return _securedSymmetricKey
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so changing one to
            ' the other does not set Modified.
            If value <> _securedSymmetricKey Then
                _securedSymmetricKey = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts any Integer. The fallback of 1 appears only through loading, so a 0
    ''' assigned here is saved as 0 and reloads as 0, because the element is then present and
    ''' numeric.
    ''' </summary>
    Public Property ToleranceLevel() As Integer
        Get
            Return _toleranceLevel
        End Get
        Set(ByVal value As Integer)
            If value <> _toleranceLevel Then
                _toleranceLevel = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property TolerancePeriod() As Integer
        Get
            Return _tolerancePeriod
        End Get
        Set(ByVal value As Integer)
            If value <> _tolerancePeriod Then
                _tolerancePeriod = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property LockoutDuration() As Integer
        Get
            Return _lockoutDuration
        End Get
        Set(ByVal value As Integer)
            If value <> _lockoutDuration Then
                _lockoutDuration = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property LockoutThreshold() As Integer
        Get
            Return _lockoutThreshold
        End Get
        Set(ByVal value As Integer)
            If value <> _lockoutThreshold Then
                _lockoutThreshold = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property LockoutReset() As Integer
        Get
            Return _lockoutReset
        End Get
        Set(ByVal value As Integer)
            If value <> _lockoutReset Then
                _lockoutReset = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' A blob that has only the alternate AllowResetMasterPassword element loads into this
    ''' property. The next GetXMLdata writes it as SspAllowResetAdPassword, so after one save the
    ''' alternate name is gone from the blob.
    ''' </summary>
    Public Property SspAllowResetAdPassword() As Boolean
        Get
            Return _sspAllowResetAdPassword
        End Get
        Set(ByVal value As Boolean)
            If value <> _sspAllowResetAdPassword Then
                _sspAllowResetAdPassword = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SspAllowUnlockMasterAccount() As Boolean
        Get
            Return _sspAllowUnlockMasterAccount
        End Get
        Set(ByVal value As Boolean)
            If value <> _sspAllowUnlockMasterAccount Then
                _sspAllowUnlockMasterAccount = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SspUnlockMasterAccountOnPasswordReset() As Boolean
        Get
            Return _sspUnlockMasterAccountOnPasswordReset
        End Get
        Set(ByVal value As Boolean)
            If value <> _sspUnlockMasterAccountOnPasswordReset Then
                _sspUnlockMasterAccountOnPasswordReset = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SspAllowTokenDeviceChange() As Boolean
        Get
            Return _sspAllowTokenDeviceChange
        End Get
        Set(ByVal value As Boolean)
            If value <> _sspAllowTokenDeviceChange Then
                _sspAllowTokenDeviceChange = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SspAllowUpdateMobilePhoneNumber() As Boolean
        Get
            Return _sspAllowUpdateMobilePhoneNumber
        End Get
        Set(ByVal value As Boolean)
            If value <> _sspAllowUpdateMobilePhoneNumber Then
                _sspAllowUpdateMobilePhoneNumber = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' When a blob holds only SSPURL, the value loads here and is saved back as SspUrl. When both
    ''' spellings exist, SspUrl wins and the SSPURL text is dropped at the next save.
    ''' </summary>
    Public Property SspUrl() As String
        Get
            Return _sspUrl
        End Get
        Set(ByVal value As String)
            If value <> _sspUrl Then
                _sspUrl = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Callers compile with an obsolete warning, but GetXMLdata still writes this value and the
    ''' loader still reads it, so it keeps round-tripping.
    ''' </summary>
    <Obsolete("This method is deprecated, use ApplicationSettings instead.")>
    Public Property SspDevicelessMfa() As Boolean
        Get
            Return _sspDevicelessMfa
        End Get
        Set(ByVal value As Boolean)
            If value <> _sspDevicelessMfa Then
                _sspDevicelessMfa = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The loader assigns this through the property rather than the field, so reading any value
    ''' other than the enum's zero value sets Modified on a freshly loaded object.
    ''' </summary>
    <Obsolete("This method is deprecated, use ApplicationSettings instead.")>
    Public Property SspPasswordReset() As PasswordResetOptions
        Get
            Return _sspPasswordReset
        End Get
        Set(value As PasswordResetOptions)
            If value <> _sspPasswordReset Then
                _sspPasswordReset = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is also assigned through its setter during load, so a blob whose stored value differs
    ''' from the enum's zero value leaves Modified set after construction.
    ''' </summary>
    <Obsolete("This method is deprecated, use ApplicationSettings instead.")>
    Public Property SspLogonTechnology() As PortalLogonTechnologies
        Get
            Return _sspLogonTechnology
        End Get
        Set(value As PortalLogonTechnologies)
            If value <> _sspLogonTechnology Then
                _sspLogonTechnology = value
                _Modified = True
            End If
        End Set
    End Property

    <Obsolete("This method is deprecated, use ApplicationSettings instead.")>
    Public Property SspPasswordlessPush() As Boolean
        Get
            Return _sspPasswordlessPush
        End Get
        Set(ByVal value As Boolean)
            If value <> _sspPasswordlessPush Then
                _sspPasswordlessPush = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' An absent element loads as False. Text that fails Boolean conversion leaves the field as it
    ''' was, which on a newly constructed object is also False.
    ''' </summary>
    Public Property WmpDevicelessMfa() As Boolean
        Get
            Return _wmpDevicelessMfa
        End Get
        Set(ByVal value As Boolean)
            If value <> _wmpDevicelessMfa Then
                _wmpDevicelessMfa = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property WmpLogonTechnology() As PortalLogonTechnologies
        Get
            Return _wmpLogonTechnology
        End Get
        Set(value As PortalLogonTechnologies)
            If value <> _wmpLogonTechnology Then
                _wmpLogonTechnology = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter stores any text, including relative or empty values. No URL check happens in this
    ''' class.
    ''' </summary>
    Public Property AppLogoUrl() As String
        Get
            Return _appLogoUrl
        End Get
        Set(value As String)
            If value <> _appLogoUrl Then
                _appLogoUrl = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AppLogoDescription() As String
        Get
            Return _appLogoDescription
        End Get
        Set(value As String)
            If value <> _appLogoDescription Then
                _appLogoDescription = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AppUseBiometrics() As Boolean
        Get
            Return _appUseBiometrics
        End Get
        Set(ByVal value As Boolean)
            If value <> _appUseBiometrics Then
                _appUseBiometrics = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AppOtpCopyPaste() As Boolean
        Get
            Return _appOtpCopyPaste
        End Get
        Set(ByVal value As Boolean)
            If value <> _appOtpCopyPaste Then
                _appOtpCopyPaste = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AppTransactionValidation() As Boolean
        Get
            Return _appTransactionValidation
        End Get
        Set(ByVal value As Boolean)
            If value <> _appTransactionValidation Then
                _appTransactionValidation = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The certificate text is stored and saved without any parsing, so a malformed certificate
    ''' raises no error in this class.
    ''' </summary>
    Public Property FenrirexServerCertificate() As String
        Get
            Return _fenrirexServerCertificate
        End Get
        Set(ByVal value As String)
            If value <> _fenrirexServerCertificate Then
                _fenrirexServerCertificate = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property FenrirexIdpSigningCertificate() As String
        Get
            Return _fenrirexIdpSigningCertificate
        End Get
        Set(ByVal value As String)
            If value <> _fenrirexIdpSigningCertificate Then
                _fenrirexIdpSigningCertificate = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property FenrirexServerTrustedRootCertificate() As String
        Get
            Return _fenrirexServerTrustedRootCertificate
        End Get
        Set(ByVal value As String)
            If value <> _fenrirexServerTrustedRootCertificate Then
                _fenrirexServerTrustedRootCertificate = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property ADUsernameCustomAttribute() As String
        Get
            Return _ADUsernameCustomAttribute
        End Get
        Set(ByVal value As String)
            If value <> _ADUsernameCustomAttribute Then
                _ADUsernameCustomAttribute = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property ADEmailAddressCustomAttribute() As String
        Get
            Return _ADEmailAddressCustomAttribute
        End Get
        Set(ByVal value As String)
            If value <> _ADEmailAddressCustomAttribute Then
                _ADEmailAddressCustomAttribute = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RandomiseAdPasswordEnforced() As Boolean
        Get
            Return _randomiseAdPasswordEnforced
        End Get
        Set(ByVal value As Boolean)
            If value <> _randomiseAdPasswordEnforced Then
                _randomiseAdPasswordEnforced = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RandomiseAdPasswordPeriod() As Integer
        Get
            Return _randomiseAdPasswordPeriod
        End Get
        Set(ByVal value As Integer)
            If value <> _randomiseAdPasswordPeriod Then
                _randomiseAdPasswordPeriod = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RandomiseAdPasswordLastRun() As DateTime
        Get
            Return _randomiseAdPasswordLastRun
        End Get
        Set(ByVal value As DateTime)
            ' DateTime equality compares ticks only, so the same instant with a different Kind
            ' does not set Modified.
            If value <> _randomiseAdPasswordLastRun Then
                _randomiseAdPasswordLastRun = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RequirePrivateMobile() As Boolean
        Get
            Return _requirePrivateMobile
        End Get
        Set(ByVal value As Boolean)
            If value <> _requirePrivateMobile Then
                _requirePrivateMobile = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is stored as text, so the same GUID written with and without surrounding braces
    ''' counts as a different value and sets Modified.
    ''' </summary>
    Public Property GUIDAdministrators() As String
        Get
            Return _GUIDAdministrators
        End Get
        Set(ByVal value As String)
            If value <> _GUIDAdministrators Then
                _GUIDAdministrators = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDOperators() As String
        Get
            Return _GUIDOperators
        End Get
        Set(ByVal value As String)
            If value <> _GUIDOperators Then
                _GUIDOperators = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDServers() As String
        Get
            Return _GUIDServers
        End Get
        Set(ByVal value As String)
            If value <> _GUIDServers Then
                _GUIDServers = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDPsmUsers() As String
        Get
            Return _GUIDPsmUsers
        End Get
        Set(ByVal value As String)
            If value <> _GUIDPsmUsers Then
                _GUIDPsmUsers = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDRemediationAndAlertsExclusion() As String
        Get
            Return _GUIDRemediationAndAlertsExclusion
        End Get
        Set(ByVal value As String)
            If value <> _GUIDRemediationAndAlertsExclusion Then
                _GUIDRemediationAndAlertsExclusion = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDRadius() As String
        Get
            Return _GUIDRadius
        End Get
        Set(ByVal value As String)
            If value <> _GUIDRadius Then
                _GUIDRadius = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDADPassthrough() As String
        Get
            Return _GUIDADPassthrough
        End Get
        Set(ByVal value As String)
            If value <> _GUIDADPassthrough Then
                _GUIDADPassthrough = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RadiusRequireAccessChallenge() As Boolean
        Get
            Return _RadiusRequireAccessChallenge
        End Get
        Set(ByVal value As Boolean)
            If value <> _RadiusRequireAccessChallenge Then
                _RadiusRequireAccessChallenge = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The value is persisted in seconds; see GetXMLdata and the load fallback of 60 seconds.
    ''' </summary>
    Public Property RadiusAccessChallengeTimout() As TimeSpan
        Get
            Return _RadiusAccessChallengeTimout
        End Get
        Set(ByVal value As TimeSpan)
            ' TimeSpan compares by ticks, so replacing 90 seconds with 1 minute 30 seconds is no
            ' change and leaves Modified as it was.
            If value <> _RadiusAccessChallengeTimout Then
                _RadiusAccessChallengeTimout = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RadiusExtensionsEnabled() As Boolean
        Get
            Return _RadiusExtensionsEnabled
        End Get
        Set(ByVal value As Boolean)
            If value <> _RadiusExtensionsEnabled Then
                _RadiusExtensionsEnabled = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RadiusPasswordExtensionEnabled() As Boolean
        Get
            Return _RadiusPasswordExtensionEnabled
        End Get
        Set(ByVal value As Boolean)
            If value <> _RadiusPasswordExtensionEnabled Then
                _RadiusPasswordExtensionEnabled = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RadiusAccessChallengeReplyMessage() As String
        Get
            Return _RadiusAccessChallengeReplyMessage
        End Get
        Set(ByVal value As String)
            If value <> _RadiusAccessChallengeReplyMessage Then
                _RadiusAccessChallengeReplyMessage = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RadiusDisableDeviceless() As Boolean
        Get
            Return _RadiusDisableDeviceless
        End Get
        Set(ByVal value As Boolean)
            If value <> _RadiusDisableDeviceless Then
                _RadiusDisableDeviceless = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RadiusRequirePasswordBeforePush() As Boolean
        Get
            Return _RadiusRequirePasswordBeforePush
        End Get
        Set(ByVal value As Boolean)
            If value <> _RadiusRequirePasswordBeforePush Then
                _RadiusRequirePasswordBeforePush = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RadiusEnablePushMfa() As Boolean
        Get
            Return _RadiusEnablePushMfa
        End Get
        Set(ByVal value As Boolean)
            If value <> _RadiusEnablePushMfa Then
                _RadiusEnablePushMfa = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPServer1() As String
        Get
            Return _SMTPServer1
        End Get
        Set(ByVal value As String)
            If value <> _SMTPServer1 Then
                _SMTPServer1 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPPort1() As String
        Get
            Return _SMTPPort1
        End Get
        Set(ByVal value As String)
            If value <> _SMTPPort1 Then
                _SMTPPort1 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPServer2() As String
        Get
            Return _SMTPServer2
        End Get
        Set(ByVal value As String)
            If value <> _SMTPServer2 Then
                _SMTPServer2 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPPort2() As String
        Get
            Return _SMTPPort2
        End Get
        Set(ByVal value As String)
            If value <> _SMTPPort2 Then
                _SMTPPort2 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPFromAddress() As String
        Get
            Return _SMTPFromAddress
        End Get
        Set(ByVal value As String)
            If value <> _SMTPFromAddress Then
                _SMTPFromAddress = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPEnableSSL() As Boolean
        Get
            Return _SMTPEnableSSL
        End Get
        Set(ByVal value As Boolean)
            If value <> _SMTPEnableSSL Then
                _SMTPEnableSSL = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPUseWindowsCredentials() As Boolean
        Get
            Return _SMTPUseWindowsCredentials
        End Get
        Set(ByVal value As Boolean)
            If value <> _SMTPUseWindowsCredentials Then
                _SMTPUseWindowsCredentials = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMSSendLimit() As Integer
        Get
            Return _SMSSendLimit
        End Get
        Set(ByVal value As Integer)
            If value <> _SMSSendLimit Then
                _SMSSendLimit = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMSDefaultCountryCode As String
        Get
            Return _SMSDefaultCountryCode
        End Get
        Set(value As String)
            If value <> _SMSDefaultCountryCode Then
                _SMSDefaultCountryCode = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RealTimeTokenLifespan() As Integer
        Get
            Return _realTimeTokenLifespan
        End Get
        Set(ByVal value As Integer)
            If value <> _realTimeTokenLifespan Then
                _realTimeTokenLifespan = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AllowTemporaryAccessCode() As Boolean
        Get
            Return _allowTemporaryAccessCode
        End Get
        Set(ByVal value As Boolean)
            If value <> _allowTemporaryAccessCode Then
                _allowTemporaryAccessCode = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property MaxOverrideTime() As Integer
        Get
            Return _maxOverrideTime
        End Get
        Set(ByVal value As Integer)
            If value <> _maxOverrideTime Then
                _maxOverrideTime = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PasswordVaultEnabled() As Boolean
        Get
            Return _PasswordVaultEnabled
        End Get
        Set(value As Boolean)
            If value <> _PasswordVaultEnabled Then
                _PasswordVaultEnabled = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property CloudConnectionPoint() As String
        Get
            Return _cloudConnectionPoint
        End Get
        Set(ByVal value As String)
            If value <> _cloudConnectionPoint Then
                _cloudConnectionPoint = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' After a load this holds an empty array rather than Nothing when no items exist. Whether
    ''' assigning Nothing afterwards counts as a change therefore depends on how IsArraySame
    ''' compares Nothing with an empty array.
    ''' </summary>
    Public Property PsmEnabledDomains() As String()
        Get
            Return _psmEnabledDomains
        End Get
        Set(ByVal value As String())
            ' Arrays are compared through IsArraySame rather than by reference. The getter returns
            ' the stored array itself, so editing its elements in place changes the settings
            ' without setting Modified.
            If (Not IsArraySame(Of String)(value, _psmEnabledDomains)) Then
                _psmEnabledDomains = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the caller's array reference without copying it, so later edits the caller
    ''' makes to that array change these settings directly.
    ''' </summary>
    Public Property EmailDomains() As String()
        Get
            Return _emailDomains
        End Get
        Set(ByVal value As String())
            If (Not IsArraySame(Of String)(value, _emailDomains)) Then
                _emailDomains = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AccountMfaDormantAction() As AccountAction
        Get
            Return _accountMfaDormantAction
        End Get
        Set(value As AccountAction)
            If value <> _accountMfaDormantAction Then
                _accountMfaDormantAction = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AccountAdDormantAction() As AccountAction
        Get
            Return _accountAdDormantAction
        End Get
        Set(value As AccountAction)
            If value <> _accountAdDormantAction Then
                _accountAdDormantAction = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AccountBreachedPasswordAction() As AccountAction
        Get
            Return _accountBreachedPasswordAction
        End Get
        Set(value As AccountAction)
            If value <> _accountBreachedPasswordAction Then
                _accountBreachedPasswordAction = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AccountSharedPasswordAction() As AccountAction
        Get
            Return _accountSharedPasswordAction
        End Get
        Set(value As AccountAction)
            If value <> _accountSharedPasswordAction Then
                _accountSharedPasswordAction = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertAdPasswordExpiresDays() As Integer
        Get
            Return _alertAdPasswordExpiresDays
        End Get
        Set(ByVal value As Integer)
            If value <> _alertAdPasswordExpiresDays Then
                _alertAdPasswordExpiresDays = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertDormantAdDays() As Integer
        Get
            Return _alertDormantAdDays
        End Get
        Set(ByVal value As Integer)
            If value <> _alertDormantAdDays Then
                _alertDormantAdDays = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertDormantMfaDays() As Integer
        Get
            Return _alertDormantMfaDays
        End Get
        Set(ByVal value As Integer)
            If value <> _alertDormantMfaDays Then
                _alertDormantMfaDays = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertAdPasswordExpires() As SendAlertTo
        Get
            Return _alertAdPasswordExpires
        End Get
        Set(value As SendAlertTo)
            If value <> _alertAdPasswordExpires Then
                _alertAdPasswordExpires = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertAdDormant() As SendAlertTo
        Get
            Return _alertAdDormant
        End Get
        Set(value As SendAlertTo)
            If value <> _alertAdDormant Then
                _alertAdDormant = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertMfaDormant() As SendAlertTo
        Get
            Return _alertMfaDormant
        End Get
        Set(value As SendAlertTo)
            If value <> _alertMfaDormant Then
                _alertMfaDormant = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertMfaAccountLockedOut() As SendAlertTo
        Get
            Return _alertMfaAccountLockedOut
        End Get
        Set(value As SendAlertTo)
            If value <> _alertMfaAccountLockedOut Then
                _alertMfaAccountLockedOut = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertMfaDeviceChangeOnAccount() As SendAlertTo
        Get
            Return _alertMfaDeviceChangeOnAccount
        End Get
        Set(value As SendAlertTo)
            If value <> _alertMfaDeviceChangeOnAccount Then
                _alertMfaDeviceChangeOnAccount = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertLicenceEvents() As SendAlertTo
        Get
            Return _alertLicenceEvents
        End Get
        Set(value As SendAlertTo)
            If value <> _alertLicenceEvents Then
                _alertLicenceEvents = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertBreachPassword() As SendAlertTo
        Get
            Return _alertBreachPassword
        End Get
        Set(value As SendAlertTo)
            If value <> _alertBreachPassword Then
                _alertBreachPassword = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AlertSharedPassword() As SendAlertTo
        Get
            Return _alertSharedPassword
        End Get
        Set(value As SendAlertTo)
            If value <> _alertSharedPassword Then
                _alertSharedPassword = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PsmScheduleStart() As DateTime
        Get
            Return _psmScheduleStart
        End Get
        Set(ByVal value As DateTime)
            If value <> _psmScheduleStart Then
                _psmScheduleStart = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PsmScheduleRepeatCycle() As RepeatCycle
        Get
            Return _psmScheduleRepeatCycle
        End Get
        Set(ByVal value As RepeatCycle)
            If value <> _psmScheduleRepeatCycle Then
                _psmScheduleRepeatCycle = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PsmScheduleRecur() As Integer
        Get
            Return _psmScheduleRecur
        End Get
        Set(ByVal value As Integer)
            If value <> _psmScheduleRecur Then
                _psmScheduleRecur = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property MaxOverrideUses() As Integer
        Get
            Return _maxOverrideUses
        End Get
        Set(ByVal value As Integer)
            If value <> _maxOverrideUses Then
                _maxOverrideUses = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property MfaLicenceXML() As String
        Get
            Return _mfaLicenceXML
        End Get
        Set(ByVal value As String)
            If value <> _mfaLicenceXML Then
                _mfaLicenceXML = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PsmLicenceXML() As String
        Get
            Return _psmLicenceXML
        End Get
        Set(ByVal value As String)
            If value <> _psmLicenceXML Then
                _psmLicenceXML = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixMinNumberOfSquares() As Integer
        Get
            Return _pinGridMatrixMinNumberOfSquares
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMatrixMinNumberOfSquares Then
                _pinGridMatrixMinNumberOfSquares = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixTheme() As MatrixThemes
        Get
            Return _pinGridMatrixTheme
        End Get
        Set(value As MatrixThemes)
            If value <> _pinGridMatrixTheme Then
                _pinGridMatrixTheme = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPHistory() As Integer
        Get
            Return _pinGridMIPHistory
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMIPHistory Then
                _pinGridMIPHistory = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMaxAge() As Integer
        Get
            Return _pinGridMIPMaxAge
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMIPMaxAge Then
                _pinGridMIPMaxAge = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMinAge() As Integer
        Get
            Return _pinGridMIPMinAge
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMIPMinAge Then
                _pinGridMIPMinAge = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMinLength() As Integer
        Get
            Return _pinGridMIPMinLength
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMIPMinLength Then
                _pinGridMIPMinLength = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPComplexity() As Integer
        Get
            Return _pinGridMIPComplexity
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMIPComplexity Then
                _pinGridMIPComplexity = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMaxAdjacencies() As Integer
        Get
            Return _pinGridMIPMaxAdjacencies
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMIPMaxAdjacencies Then
                _pinGridMIPMaxAdjacencies = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its backing field _pinGridMIPMaxCellRepeats and from the
    ''' element PinGridMIPMaxCellRepeats.
    ''' </summary>
    Public Property PinGridMIPMaxCellUsageInstances() As Integer
        Get
            Return _pinGridMIPMaxCellRepeats
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMIPMaxCellRepeats Then
                _pinGridMIPMaxCellRepeats = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridHASHLevel() As Integer
        Get
            Return _pinGridHASHLevel
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridHASHLevel Then
                _pinGridHASHLevel = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMessagePrefix() As String
        Get
            Return _pinGridMessagePrefix
        End Get
        Set(ByVal value As String)
            If value <> _pinGridMessagePrefix Then
                _pinGridMessagePrefix = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMinNumberOfQuadrants() As Integer
        Get
            Return _PinGridMIPMinNumberOfQuadrants
        End Get
        Set(ByVal value As Integer)
            If value <> _PinGridMIPMinNumberOfQuadrants Then
                _PinGridMIPMinNumberOfQuadrants = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixFontSize() As Integer
        Get
            Return _pinGridMatrixFontSize
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMatrixFontSize Then
                _pinGridMatrixFontSize = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ1() As Integer
        Get
            Return _pinGridMatrixColourQ1
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMatrixColourQ1 Then
                _pinGridMatrixColourQ1 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ2() As Integer
        Get
            Return _pinGridMatrixColourQ2
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMatrixColourQ2 Then
                _pinGridMatrixColourQ2 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ3() As Integer
        Get
            Return _pinGridMatrixColourQ3
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMatrixColourQ3 Then
                _pinGridMatrixColourQ3 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ4() As Integer
        Get
            Return _pinGridMatrixColourQ4
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMatrixColourQ4 Then
                _pinGridMatrixColourQ4 = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixBitmapSizeDPI() As Integer
        Get
            Return _pinGridMatrixBitmapSizeDPI
        End Get
        Set(ByVal value As Integer)
            If value <> _pinGridMatrixBitmapSizeDPI Then
                _pinGridMatrixBitmapSizeDPI = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixHTMLEmail() As Boolean
        Get
            Return _pinGridMatrixHTMLEmail
        End Get
        Set(ByVal value As Boolean)
            If value <> _pinGridMatrixHTMLEmail Then
                _pinGridMatrixHTMLEmail = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseMinNumberOfQuestions() As Integer
        Get
            Return _pinPhraseMinNumberOfQuestions
        End Get
        Set(ByVal value As Integer)
            If value <> _pinPhraseMinNumberOfQuestions Then
                _pinPhraseMinNumberOfQuestions = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseMinAnswerLength() As Integer
        Get
            Return _pinPhraseMinAnswerLength
        End Get
        Set(ByVal value As Integer)
            If value <> _pinPhraseMinAnswerLength Then
                _pinPhraseMinAnswerLength = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Assigning an empty array is allowed, but after a save and reload it comes back as the single
    ''' default question, because a list with zero items loads that way.
    ''' </summary>
    Public Property PinPhraseQuestions() As String()
        Get
            Return _pinPhraseQuestions
        End Get
        Set(ByVal value As String())
            If (Not IsArraySame(Of String)(value, _pinPhraseQuestions)) Then
                _pinPhraseQuestions = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseMessagePrefix() As String
        Get
            Return _pinPhraseMessagePrefix
        End Get
        Set(ByVal value As String)
            If value <> _pinPhraseMessagePrefix Then
                _pinPhraseMessagePrefix = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseUseMultipleQuestionsPerLogin() As Boolean
        Get
            Return _pinPhraseUseMultipleQuestionsPerLogin
        End Get
        Set(ByVal value As Boolean)
            If value <> _pinPhraseUseMultipleQuestionsPerLogin Then
                _pinPhraseUseMultipleQuestionsPerLogin = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassMessagePrefix() As String
        Get
            Return _pinPassMessagePrefix
        End Get
        Set(ByVal value As String)
            If value <> _pinPassMessagePrefix Then
                _pinPassMessagePrefix = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassMinLength() As Integer
        Get
            Return _pinPassMinLength
        End Get
        Set(ByVal value As Integer)
            If value <> _pinPassMinLength Then
                _pinPassMinLength = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINMinLength() As Integer
        Get
            Return _pinPassPINMinLength
        End Get
        Set(ByVal value As Integer)
            If value <> _pinPassPINMinLength Then
                _pinPassPINMinLength = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINPosition() As PinPositions
        Get
            Return _pinPassPINPosition
        End Get
        Set(ByVal value As PinPositions)
            If value <> _pinPassPINPosition Then
                _pinPassPINPosition = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINEnforced() As Boolean
        Get
            Return _pinPassPINEnforced
        End Get
        Set(ByVal value As Boolean)
            If value <> _pinPassPINEnforced Then
                _pinPassPINEnforced = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpPinMinLength() As Integer
        Get
            Return _yubiKeyOtpPinMinLength
        End Get
        Set(ByVal value As Integer)
            If value <> _yubiKeyOtpPinMinLength Then
                _yubiKeyOtpPinMinLength = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpPinEnforced() As Boolean
        Get
            Return _yubiKeyOtpPinEnforced
        End Get
        Set(ByVal value As Boolean)
            If value <> _yubiKeyOtpPinEnforced Then
                _yubiKeyOtpPinEnforced = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpEnabled() As Boolean
        Get
            Return _yubiKeyOtpEnabled
        End Get
        Set(ByVal value As Boolean)
            If value <> _yubiKeyOtpEnabled Then
                _yubiKeyOtpEnabled = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpOnlineEnabled() As Boolean
        Get
            Return _yubiKeyOtpOnlineEnabled
        End Get
        Set(ByVal value As Boolean)
            If value <> _yubiKeyOtpOnlineEnabled Then
                _yubiKeyOtpOnlineEnabled = value
                _Modified = True
            End If
        End Set
    End Property

    Public Property IdentityServerSettings() As IdentityServerSettings
        Get
            Return _identityServerSettings
        End Get
        Set(value As IdentityServerSettings)
            ' The shared Object.Equals handles Nothing on either side and otherwise calls the
            ' type's own Equals. Without an override that is reference identity, so assigning any
            ' new instance sets Modified. Changing members of the returned object does not set it.
            If Not Object.Equals(value, _identityServerSettings) Then
                _identityServerSettings = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' After a load this is a new instance built by Json.NET. Assigning back the object just read
    ''' from the getter is therefore no change, while assigning a separately built copy is a change
    ''' unless the type overrides Equals.
    ''' </summary>
    Public Property FidoSettings() As FidoSettings
        Get
            Return _fidoSettings
        End Get
        Set(value As FidoSettings)
            If Not Object.Equals(value, _fidoSettings) Then
                _fidoSettings = value
                _Modified = True
            End If
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Loads settings from a blob that GetXMLdata produced earlier. Nothing or an empty string
    ''' creates an object with no values read.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String)
        ' Null or empty data skips parsing altogether, so none of the fallback values in
        ' ConvertXMLtoProperties are applied. Every field keeps its type default, for example
        ' ToleranceLevel stays 0 rather than 1, and Modified is set so the object reports unsaved
        ' changes. Whitespace-only data is not caught here and goes to the parser.
        If String.IsNullOrEmpty(XMLdata) Then
            _Modified = True
        Else
            ' A parse failure escapes from here as the ApplicationException raised in
            ' ConvertXMLtoProperties. Conversion failures for single elements are caught inside
            ' and never reach the caller.
            ConvertXMLtoProperties(XMLdata)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Writes every persisted field as a child element of FenrirexLDAP. These element names must
    ''' match the ones ConvertXMLtoProperties looks up, and some of them differ from the field
    ''' names. Element order is free because the reader searches by name. Only the current names are
    ''' written, never the fallback names the reader still accepts. Modified is not cleared here.
    ''' </summary>
    Public Function GetXMLdata() As String
        Try
            ' The whole document is built in memory in this StringWriter and returned as one
            ' string, and the method writes to no file.
            Using sw As New StringWriter
                Using writer As New XmlTextWriter(sw)
                    With writer
                        ' Without indentation the whole document is written on a single line.
                        .Formatting = System.Xml.Formatting.None
                        ' The XML declaration names the StringWriter's encoding, which is UTF-16.
                        .WriteStartDocument()
                        ' Every setting is written as a direct child of this root, and list items
                        ' sit one level deeper inside their list element.
                        .WriteStartElement("FenrirexLDAP")

                        ' These element names are case-sensitive and must equal the names in the
                        ' loader's XPath queries. Renaming only one side makes that setting reload
                        ' as its fallback or stay at its default.
                        WriteXMLElement(writer, "SchemaVersion", _schemaVersion)
                        WriteXMLElement(writer, "SecuredSymmetricKey", _securedSymmetricKey)
                        ' The fields are written as they stand. An object built from empty data
                        ' therefore saves ToleranceLevel, TolerancePeriod and LockoutDuration as
                        ' 0, and reloading that blob keeps those zeros instead of the load
                        ' fallbacks 1, 3 and 5.
                        WriteXMLElement(writer, "ToleranceLevel", _toleranceLevel)
                        WriteXMLElement(writer, "TolerancePeriod", _tolerancePeriod)

                        WriteXMLElement(writer, "LockoutDuration", _lockoutDuration)
                        WriteXMLElement(writer, "LockoutThreshold", _lockoutThreshold)
                        WriteXMLElement(writer, "LockoutReset", _lockoutReset)

                        ' Only the Ssp-prefixed names are written for these flags, and this is
                        ' what moves a blob off the alternate names after one load and save.
                        WriteXMLElement(writer, "SspAllowResetAdPassword", _sspAllowResetAdPassword)
                        WriteXMLElement(writer, "SspAllowUnlockMasterAccount", _sspAllowUnlockMasterAccount)
                        WriteXMLElement(writer, "SspUnlockMasterAccountOnPasswordReset", _sspUnlockMasterAccountOnPasswordReset)
                        WriteXMLElement(writer, "SspAllowUpdateMobilePhoneNumber", _sspAllowUpdateMobilePhoneNumber)
                        WriteXMLElement(writer, "SspAllowTokenDeviceChange", _sspAllowTokenDeviceChange)
                        WriteXMLElement(writer, "SspUrl", _sspUrl)
                        ' Each enum value goes through a WriteXMLElement overload. The loader
                        ' converts the stored text back implicitly, and if that conversion fails,
                        ' the setting keeps its default or fallback on reload.
                        WriteXMLElement(writer, "SspLogonTechnology", _sspLogonTechnology)
                        WriteXMLElement(writer, "SspDevicelessMfa", _sspDevicelessMfa)
                        WriteXMLElement(writer, "SspPasswordReset", _sspPasswordReset)

                        WriteXMLElement(writer, "WmpDevicelessMfa", _wmpDevicelessMfa)
                        WriteXMLElement(writer, "WmpLogonTechnology", _wmpLogonTechnology)

                        WriteXMLElement(writer, "AppLogoUrl", _appLogoUrl)
                        WriteXMLElement(writer, "AppLogoDescription", _appLogoDescription)
                        ' The field _appUseBiometrics is stored under the element name
                        ' AppEnableBiometrics, and the reader looks for that same name.
                        WriteXMLElement(writer, "AppEnableBiometrics", _appUseBiometrics)
                        WriteXMLElement(writer, "AppOtpCopyPaste", _appOtpCopyPaste)
                        WriteXMLElement(writer, "AppTransactionValidation", _appTransactionValidation)

                        WriteXMLElement(writer, "FenrirexServerCertificate", _fenrirexServerCertificate)
                        WriteXMLElement(writer, "FenrirexIdpSigningCertificate", _fenrirexIdpSigningCertificate)
                        WriteXMLElement(writer, "FenrirexServerTrustedRootCertificate", _fenrirexServerTrustedRootCertificate)

                        WriteXMLElement(writer, "ADUsernameCustomAttribute", _ADUsernameCustomAttribute)
                        WriteXMLElement(writer, "ADEmailAddressCustomAttribute", _ADEmailAddressCustomAttribute)

                        WriteXMLElement(writer, "RandomiseAdPasswordEnforced", _randomiseAdPasswordEnforced)
                        WriteXMLElement(writer, "RandomiseAdPasswordPeriod", _randomiseAdPasswordPeriod)
                        ' Both dates are read back with GetDateFromString, whichever flag they
                        ' were written with.
                        WriteXMLElement(writer, "RandomiseAdPasswordLastRun", GetStringFromDate(_randomiseAdPasswordLastRun, False))

                        WriteXMLElement(writer, "RequirePrivateMobile", _requirePrivateMobile)

                        ' If a GUID is written as empty text, the reloaded element has no child
                        ' node, so the field stays Nothing after the round trip.
                        WriteXMLElement(writer, "GUIDAdministrators", _GUIDAdministrators)
                        WriteXMLElement(writer, "GUIDOperators", _GUIDOperators)
                        WriteXMLElement(writer, "GUIDServers", _GUIDServers)
                        WriteXMLElement(writer, "GUIDPsmUsers", _GUIDPsmUsers)
                        WriteXMLElement(writer, "GUIDRemediationAndAlertsExclusion", _GUIDRemediationAndAlertsExclusion)
                        WriteXMLElement(writer, "GUIDRadius", _GUIDRadius)
                        WriteXMLElement(writer, "GUIDADPassthrough", _GUIDADPassthrough)

                        WriteXMLElement(writer, "RadiusRequireAccessChallenge", _RadiusRequireAccessChallenge)
                        ' The timeout is stored as TotalSeconds, so 1 minute 30 seconds is written
                        ' as 90 and rebuilt on load with TimeSpan.FromSeconds.
                        WriteXMLElement(writer, "RadiusAccessChallengeTimout", _RadiusAccessChallengeTimout.TotalSeconds)
                        WriteXMLElement(writer, "RadiusExtensionsEnabled", _RadiusExtensionsEnabled)
                        WriteXMLElement(writer, "RadiusPasswordExtensionEnabled", _RadiusPasswordExtensionEnabled)
                        WriteXMLElement(writer, "RadiusAccessChallengeReplyMessage", _RadiusAccessChallengeReplyMessage)
                        WriteXMLElement(writer, "RadiusDisableDeviceless", _RadiusDisableDeviceless)
                        WriteXMLElement(writer, "RadiusRequirePasswordBeforePush", _RadiusRequirePasswordBeforePush)
                        WriteXMLElement(writer, "RadiusEnablePushMfa", _RadiusEnablePushMfa)

                        WriteXMLElement(writer, "SMTPServer1", _SMTPServer1)
                        WriteXMLElement(writer, "SMTPPort1", _SMTPPort1)
                        WriteXMLElement(writer, "SMTPServer2", _SMTPServer2)
                        WriteXMLElement(writer, "SMTPPort2", _SMTPPort2)
                        WriteXMLElement(writer, "SMTPFromAddress", _SMTPFromAddress)
                        WriteXMLElement(writer, "SMTPEnableSSL", _SMTPEnableSSL)
                        WriteXMLElement(writer, "SMTPUseWindowsCredentials", _SMTPUseWindowsCredentials)

                        WriteXMLElement(writer, "SMSSendLimit", _SMSSendLimit)
                        WriteXMLElement(writer, "SMSDefaultCountryCode", _SMSDefaultCountryCode)

                        WriteXMLElement(writer, "RealTimeTokenLifespan", _realTimeTokenLifespan)
                        ' The alternate AllowEmergencyOverride name is never written, so a blob
                        ' that carried the setting under that name holds it as
                        ' AllowTemporaryAccessCode after one save.
                        WriteXMLElement(writer, "AllowTemporaryAccessCode", _allowTemporaryAccessCode)
                        WriteXMLElement(writer, "MaxOverrideTime", _maxOverrideTime)
                        WriteXMLElement(writer, "MaxOverrideUses", _maxOverrideUses)

                        WriteXMLElement(writer, "PasswordVaultEnabled", _PasswordVaultEnabled)

                        ' Arrays go through the array overload of WriteXMLElement. The reader
                        ' expects one child element per item, named like the list, for example
                        ' EmailDomains/EmailDomains.
                        WriteXMLElement(writer, "EmailDomains", _emailDomains)
                        WriteXMLElement(writer, "CloudConnectionPoint", _cloudConnectionPoint)

                        WriteXMLElement(writer, "AccountMfaDormantAction", _accountMfaDormantAction)
                        WriteXMLElement(writer, "AccountAdDormantAction", _accountAdDormantAction)
                        ' The breached and shared password actions use the shorter element names
                        ' AccountBreachedAction and AccountSharedAction, and the reader uses those
                        ' names too.
                        WriteXMLElement(writer, "AccountBreachedAction", _accountBreachedPasswordAction)
                        WriteXMLElement(writer, "AccountSharedAction", _accountSharedPasswordAction)

                        WriteXMLElement(writer, "AlertAdPasswordExpiresDays", _alertAdPasswordExpiresDays)
                        WriteXMLElement(writer, "AlertDormantAdDays", _alertDormantAdDays)
                        WriteXMLElement(writer, "AlertDormantMfaDays", _alertDormantMfaDays)

                        WriteXMLElement(writer, "AlertAdPasswordExpires", _alertAdPasswordExpires)
                        WriteXMLElement(writer, "AlertAdDormant", _alertAdDormant)
                        WriteXMLElement(writer, "AlertMfaDormant", _alertMfaDormant)
                        WriteXMLElement(writer, "AlertMfaAccountLockedOut", _alertMfaAccountLockedOut)
                        WriteXMLElement(writer, "AlertMfaDeviceChangeOnAccount", _alertMfaDeviceChangeOnAccount)
                        WriteXMLElement(writer, "AlertLicenceEvents", _alertLicenceEvents)
                        WriteXMLElement(writer, "AlertBreachPassword", _alertBreachPassword)
                        WriteXMLElement(writer, "AlertSharedPassword", _alertSharedPassword)

                        ' Uses the same list layout as EmailDomains.
                        WriteXMLElement(writer, "PsmEnabledDomains", _psmEnabledDomains)

                        WriteXMLElement(writer, "PsmScheduleStart", GetStringFromDate(_psmScheduleStart, True))
                        WriteXMLElement(writer, "PsmScheduleRepeatCycle", _psmScheduleRepeatCycle)
                        WriteXMLElement(writer, "PsmScheduleRecur", _psmScheduleRecur)

                        ' The licence is written as a string value, and the loader reads it back
                        ' from the element's first child node. It therefore comes back intact only
                        ' while it lands as escaped text; nested markup would make that first
                        ' child an element, whose Value is Nothing.
                        WriteXMLElement(writer, "MfaLicenceXML", _mfaLicenceXML)
                        ' Only the history list is written. The single LicenceRegistrationCode
                        ' element the reader accepts is never produced, because loading already
                        ' folds that code into this list.
                        WriteXMLElement(writer, "LicenceRegistrationCodeHistory", _licenceRegistrationCodeHistory)
                        WriteXMLElement(writer, "PsmLicenceXML", _psmLicenceXML)

                        WriteXMLElement(writer, "PinGridMatrixMinNumberOfSquares", _pinGridMatrixMinNumberOfSquares)
                        WriteXMLElement(writer, "PinGridMatrixTheme", _pinGridMatrixTheme)
                        WriteXMLElement(writer, "PinGridMIPHistory", _pinGridMIPHistory)
                        WriteXMLElement(writer, "PinGridMIPMaxAge", _pinGridMIPMaxAge)
                        WriteXMLElement(writer, "PinGridMIPMinAge", _pinGridMIPMinAge)
                        WriteXMLElement(writer, "PinGridMIPMinLength", _pinGridMIPMinLength)
                        WriteXMLElement(writer, "PinGridMIPComplexity", _pinGridMIPComplexity)
                        WriteXMLElement(writer, "PinGridMIPMaxAdjacencies", _pinGridMIPMaxAdjacencies)
                        ' The property PinGridMIPMaxCellUsageInstances is saved and read under
                        ' this element name.
                        WriteXMLElement(writer, "PinGridMIPMaxCellRepeats", _pinGridMIPMaxCellRepeats)
                        WriteXMLElement(writer, "PinGridHASHLevel", _pinGridHASHLevel)
                        WriteXMLElement(writer, "PinGridMessagePrefix", _pinGridMessagePrefix)
                        WriteXMLElement(writer, "PinGridMIPMinNumberOfQuadrants", _PinGridMIPMinNumberOfQuadrants)
                        WriteXMLElement(writer, "PinGridMatrixFontSize", _pinGridMatrixFontSize)
                        WriteXMLElement(writer, "PinGridMatrixColourQ1", _pinGridMatrixColourQ1)
                        WriteXMLElement(writer, "PinGridMatrixColourQ2", _pinGridMatrixColourQ2)
                        WriteXMLElement(writer, "PinGridMatrixColourQ3", _pinGridMatrixColourQ3)
                        WriteXMLElement(writer, "PinGridMatrixColourQ4", _pinGridMatrixColourQ4)
                        WriteXMLElement(writer, "PinGridMatrixBitmapSizeDPI", _pinGridMatrixBitmapSizeDPI)
                        WriteXMLElement(writer, "PinGridMatrixHTMLEmail", _pinGridMatrixHTMLEmail)

                        WriteXMLElement(writer, "PinPhraseMinNumberOfQuestions", _pinPhraseMinNumberOfQuestions)
                        WriteXMLElement(writer, "PinPhraseMinAnswerLength", _pinPhraseMinAnswerLength)
                        WriteXMLElement(writer, "PinPhraseQuestions", _pinPhraseQuestions)
                        WriteXMLElement(writer, "PinPhraseMessagePrefix", _pinPhraseMessagePrefix)
                        WriteXMLElement(writer, "PinPhraseUseMultipleQuestionsPerLogin", _pinPhraseUseMultipleQuestionsPerLogin)

                        WriteXMLElement(writer, "PinPassMessagePrefix", _pinPassMessagePrefix)
                        WriteXMLElement(writer, "PinPassMinLength", _pinPassMinLength)
                        WriteXMLElement(writer, "PinPassPINMinLength", _pinPassPINMinLength)
                        WriteXMLElement(writer, "PinPassPINPosition", _pinPassPINPosition)
                        WriteXMLElement(writer, "PinPassPINEnforced", _pinPassPINEnforced)

                        WriteXMLElement(writer, "YubiKeyOtpPinMinLength", _yubiKeyOtpPinMinLength)
                        WriteXMLElement(writer, "YubiKeyOtpPinEnforced", _yubiKeyOtpPinEnforced)
                        WriteXMLElement(writer, "YubiKeyOtpEnabled", _yubiKeyOtpEnabled)
                        WriteXMLElement(writer, "YubiKeyOtpOnlineEnabled", _yubiKeyOtpOnlineEnabled)

                        ' The nested settings are stored as JSON text inside the element. A
                        ' Nothing object becomes the JSON literal null, which deserialises back to
                        ' Nothing.
                        WriteXMLElement(writer, "IdentityServerSettings", JsonConvert.SerializeObject(_identityServerSettings))
                        ' An object that the JSON serialiser cannot handle makes the whole of
                        ' GetXMLdata throw, rather than just skipping this element.
                        WriteXMLElement(writer, "FidoSettings", JsonConvert.SerializeObject(_fidoSettings))

                        ' WriteEndElement closes FenrirexLDAP, and WriteEndDocument would also
                        ' close any element still left open.
                        .WriteEndElement()
                        .WriteEndDocument()

                        ' Flush moves buffered output into the StringWriter before its text is
                        ' read below.
                        .Flush()
                        .Close()
                    End With

                    sw.Flush()
                    ' StringWriter keeps its buffer after the XmlTextWriter has closed it, so
                    ' ToString still returns the complete document.
                    Return sw.ToString
                End Using
            End Using
        Catch ex As Exception
            ' Any failure here, including failures from WriteXMLElement or JSON serialisation,
            ' reaches the caller as a plain Exception that carries only the inner message.
            Throw New Exception("An unexpected error occurred in GetXMLString. " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills the backing fields from a saved settings document. Each setting is read inside its own
    ''' Try, so a missing or unconvertible element never stops the others from loading. Most fields
    ''' are assigned directly rather than through their property setters. A field whose element is
    ''' absent and which has no fallback keeps the value it already has, which after construction is
    ''' its type default (0, False or Nothing).
    ''' </summary>
    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)

        Dim sr As StringReader
        Dim xml As XmlDocument

        ' Parsing is the one step whose failure aborts the whole load. Once the document exists, a
        ' bad value affects only its own setting.
        Try
            sr = New StringReader(XMLString)
            xml = New XmlDocument
            ' Without a resolver, loading never fetches external DTDs or entities referenced in
            ' the blob.
            xml.XmlResolver = Nothing
            ' Loading from a TextReader ignores the encoding named in the XML declaration, so the
            ' UTF-16 declaration that GetXMLdata writes causes no mismatch when the blob is parsed
            ' from a .NET string.
            xml.Load(sr)
        Catch ex As Exception
            ' Malformed XML, including whitespace-only input, ends up here. The constructor then
            ' throws ApplicationException with the parser's message, and no settings object is
            ' created.
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        If xml Is Nothing Then
            Exit Sub
        End If

        ' The node and nodes variables are shared by every block below. Each block that reads node
        ' assigns it first, so a value found for one setting never leaks into the next.
        Dim nodes As XmlNodeList
        Dim node As XmlNode

        Try
            ' "//Name/node()" returns the first child of the first Name element anywhere in the
            ' document, so the root element's name and the order of elements do not matter. An
            ' empty element such as <SchemaVersion/> has no child node and is treated exactly like
            ' a missing one. The element text is converted implicitly to the field's type. Text
            ' that cannot be converted throws into the Catch.
            node = xml.SelectSingleNode("//SchemaVersion/node()")
            ' If the first child is an XML comment or a nested element rather than text,
            ' node.Value gives the comment text or Nothing instead of the element's text.
            If node IsNot Nothing Then
                ' Non-numeric text throws, and the Catch sets 0, the same value as an absent
                ' element.
                _schemaVersion = node.Value
            Else
                ' Because an absent element also gives 0, a blob that declares SchemaVersion 0
                ' cannot be told apart from one that lacks the element.
                _schemaVersion = 0
            End If
        Catch ex As Exception
            _schemaVersion = 0
        End Try

        Try
            ' The key is stored as the raw element text. If it is absent the field keeps Nothing,
            ' and no conversion is applied here.
            node = xml.SelectSingleNode("//SecuredSymmetricKey/node()")
            If node IsNot Nothing Then
                _securedSymmetricKey = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            ' If absent or unconvertible, ToleranceLevel becomes 1 and TolerancePeriod becomes 3.
            node = xml.SelectSingleNode("//ToleranceLevel/node()")
            If node IsNot Nothing Then
                ' Integer fields take their text through VB conversion: "3" gives 3, while "abc"
                ' or a value beyond Integer range throws, and the Catch applies the fallback.
                _toleranceLevel = node.Value
            Else
                _toleranceLevel = 1
            End If
        Catch ex As Exception
            _toleranceLevel = 1
        End Try

        Try
            node = xml.SelectSingleNode("//TolerancePeriod/node()")
            If node IsNot Nothing Then
                ' Fractional text is rounded rather than rejected. VB rounds half to even, so
                ' "2.5" gives 2 and "3.5" gives 4, and only non-numeric or out-of-range text
                ' reaches the fallback.
                _tolerancePeriod = node.Value
            Else
                _tolerancePeriod = 3
            End If
        Catch ex As Exception
            _tolerancePeriod = 3
        End Try

        Try
            ' If absent or unconvertible, LockoutDuration becomes 5, LockoutThreshold 3 and
            ' LockoutReset 1.
            node = xml.SelectSingleNode("//LockoutDuration/node()")
            If node IsNot Nothing Then
                _lockoutDuration = node.Value
            Else
                _lockoutDuration = 5
            End If
        Catch ex As Exception
            _lockoutDuration = 5
        End Try

        Try
            node = xml.SelectSingleNode("//LockoutThreshold/node()")
            If node IsNot Nothing Then
                _lockoutThreshold = node.Value
            Else
                _lockoutThreshold = 3
            End If
        Catch ex As Exception
            _lockoutThreshold = 3
        End Try

        Try
            node = xml.SelectSingleNode("//LockoutReset/node()")
            If node IsNot Nothing Then
                _lockoutReset = node.Value
            Else
                _lockoutReset = 1
            End If
        Catch ex As Exception
            _lockoutReset = 1
        End Try

        Try
            node = xml.SelectSingleNode("//SspAllowResetAdPassword/node()")
            ' Boolean text converts through VB rules: "True" and "1" give True, "False" and "0"
            ' give False, and text such as "yes" throws.
            If node Is Nothing Then
                ' AllowResetMasterPassword is consulted only when the Ssp-prefixed element is
                ' absent, so if both are present the prefixed one wins. If neither name is present
                ' the value is False.
                node = xml.SelectSingleNode("//AllowResetMasterPassword/node()")
                If node Is Nothing Then
                    _sspAllowResetAdPassword = False
                Else
                    _sspAllowResetAdPassword = node.Value
                End If
            Else
                ' Besides True and False, any non-zero numeric text such as "2" also converts to
                ' True.
                _sspAllowResetAdPassword = node.Value
            End If
        Catch ex As Exception
            _sspAllowResetAdPassword = True
        End Try

        Try
            node = xml.SelectSingleNode("//SspAllowUnlockMasterAccount/node()")
            If node Is Nothing Then
                ' AllowUnlockMasterAccount is used only when SspAllowUnlockMasterAccount is
                ' missing. If both are missing the value is False.
                node = xml.SelectSingleNode("//AllowUnlockMasterAccount/node()")
                If node Is Nothing Then
                    _sspAllowUnlockMasterAccount = False
                Else
                    _sspAllowUnlockMasterAccount = node.Value
                End If
            Else
                _sspAllowUnlockMasterAccount = node.Value
            End If
        Catch ex As Exception
            _sspAllowUnlockMasterAccount = True
        End Try

        Try
            node = xml.SelectSingleNode("//SspUnlockMasterAccountOnPasswordReset/node()")
            If node Is Nothing Then
                ' UnlockMasterAccountOnPasswordReset is the fallback name here. If neither name is
                ' present the value is False.
                node = xml.SelectSingleNode("//UnlockMasterAccountOnPasswordReset/node()")
                If node Is Nothing Then
                    _sspUnlockMasterAccountOnPasswordReset = False
                Else
                    _sspUnlockMasterAccountOnPasswordReset = node.Value
                End If
            Else
                _sspUnlockMasterAccountOnPasswordReset = node.Value
            End If
        Catch ex As Exception
            _sspUnlockMasterAccountOnPasswordReset = True
        End Try

        Try
            node = xml.SelectSingleNode("//SspAllowUpdateMobilePhoneNumber/node()")
            If node Is Nothing Then
                ' AllowUpdateMobilePhoneNumber is the fallback name. If neither name is present
                ' the value is False.
                node = xml.SelectSingleNode("//AllowUpdateMobilePhoneNumber/node()")
                If node Is Nothing Then
                    _sspAllowUpdateMobilePhoneNumber = False
                Else
                    _sspAllowUpdateMobilePhoneNumber = node.Value
                End If
            Else
                _sspAllowUpdateMobilePhoneNumber = node.Value
            End If
        Catch ex As Exception
            _sspAllowUpdateMobilePhoneNumber = True
        End Try

        Try
            node = xml.SelectSingleNode("//SspAllowTokenDeviceChange/node()")
            If node Is Nothing Then
                ' AllowTokenDeviceChange is the fallback name. If neither name is present the
                ' value is False.
                node = xml.SelectSingleNode("//AllowTokenDeviceChange/node()")
                If node Is Nothing Then
                    _sspAllowTokenDeviceChange = False
                Else
                    _sspAllowTokenDeviceChange = node.Value
                End If
            Else
                _sspAllowTokenDeviceChange = node.Value
            End If
        Catch ex As Exception
            _sspAllowTokenDeviceChange = True
        End Try

        Try
            node = xml.SelectSingleNode("//SspUrl/node()")
            If node Is Nothing Then
                ' XPath names are case-sensitive, so SSPURL is a separate element from SspUrl and
                ' is tried only when SspUrl is missing. If neither is present the URL stays as it
                ' was.
                node = xml.SelectSingleNode("//SSPURL/node()")
                If node IsNot Nothing Then
                    _sspUrl = node.Value
                End If
            Else
                _sspUrl = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//SspDevicelessMfa/node()")
            ' An absent element gives False. Text that fails to convert leaves the field as it
            ' was.
            If node Is Nothing Then
                _sspDevicelessMfa = False
            Else
                _sspDevicelessMfa = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//SspPasswordReset/node()")
            If node IsNot Nothing Then
                ' An absent element, or text that fails to convert, skips the setter, so the
                ' enum's zero value stays and Modified is not touched.
                SspPasswordReset = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//SspLogonTechnology/node()")
            If node IsNot Nothing Then
                ' Same as SspPasswordReset: there is no fallback, and a missing or unconvertible
                ' value leaves both the field and Modified untouched.
                SspLogonTechnology = node.Value
            End If
        Catch ex As Exception
        End Try
        Try
            node = xml.SelectSingleNode("//SspPasswordlessPush/node()")
            If node IsNot Nothing Then
                ' If the element is absent, the field stays unchanged (False after construction).
                _sspPasswordlessPush = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//WmpDevicelessMfa/node()")
            If node Is Nothing Then
                _wmpDevicelessMfa = False
            Else
                _wmpDevicelessMfa = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//WmpLogonTechnology/node()")
            If node Is Nothing Then
                ' An absent element gives PortalLogonTechnologies.Windows. Enum text that fails to
                ' convert throws, and the field keeps its current value.
                _wmpLogonTechnology = PortalLogonTechnologies.Windows
            Else
                _wmpLogonTechnology = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AppLogoUrl/node()")
            If node IsNot Nothing Then
                _appLogoUrl = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AppLogoDescription/node()")
            If node IsNot Nothing Then
                _appLogoDescription = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AppEnableBiometrics/node()")
            If node Is Nothing Then
                ' An absent element gives True, and AppOtpCopyPaste below does the same, while
                ' AppTransactionValidation falls back to False.
                _appUseBiometrics = True
            Else
                _appUseBiometrics = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AppOtpCopyPaste/node()")
            If node Is Nothing Then
                _appOtpCopyPaste = True
            Else
                _appOtpCopyPaste = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AppTransactionValidation/node()")
            If node Is Nothing Then
                _appTransactionValidation = False
            Else
                _appTransactionValidation = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//FenrirexServerCertificate/node()")
            If node Is Nothing Then
                ' OnlineVaultCertificate is tried only when FenrirexServerCertificate is absent.
                ' The certificate text is stored exactly as found and is not parsed here.
                node = xml.SelectSingleNode("//OnlineVaultCertificate/node()")
                If node IsNot Nothing Then
                    _fenrirexServerCertificate = node.Value
                End If
            Else
                _fenrirexServerCertificate = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            ' The IdP signing certificate has no fallback name. If it is absent the field keeps
            ' Nothing.
            node = xml.SelectSingleNode("//FenrirexIdpSigningCertificate/node()")
            If node IsNot Nothing Then
                _fenrirexIdpSigningCertificate = node.Value
            End If
        Catch ex As Exception
        End Try


        Try
            node = xml.SelectSingleNode("//FenrirexServerTrustedRootCertificate/node()")
            If node Is Nothing Then
                ' OnlineVaultTrustedRootCertificate is the fallback name, used only when the new
                ' name is absent.
                node = xml.SelectSingleNode("//OnlineVaultTrustedRootCertificate/node()")
                If node IsNot Nothing Then
                    _fenrirexServerTrustedRootCertificate = node.Value
                End If
            Else
                _fenrirexServerTrustedRootCertificate = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//ADUsernameCustomAttribute/node()")
            If node IsNot Nothing Then
                ' An attribute name saved as an empty string reloads as Nothing, because an
                ' element with empty text has no child node for this query to return.
                _ADUsernameCustomAttribute = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//ADEmailAddressCustomAttribute/node()")
            If node IsNot Nothing Then
                _ADEmailAddressCustomAttribute = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//RandomiseAdPasswordEnforced/node()")
            If node IsNot Nothing Then
                _randomiseAdPasswordEnforced = node.Value
            Else
                _randomiseAdPasswordEnforced = False
            End If
        Catch ex As Exception
            _randomiseAdPasswordEnforced = False
        End Try

        Try
            node = xml.SelectSingleNode("//RandomiseAdPasswordPeriod/node()")
            ' An absent or unconvertible RandomiseAdPasswordPeriod gives 0.
            If node IsNot Nothing Then
                _randomiseAdPasswordPeriod = node.Value
            Else
                _randomiseAdPasswordPeriod = 0
            End If
        Catch ex As Exception
            _randomiseAdPasswordPeriod = 0
        End Try

        Try
            node = xml.SelectSingleNode("//RandomiseAdPasswordLastRun/node()")
            If node IsNot Nothing Then
                ' An absent element leaves DateTime.MinValue. The text must be in a form
                ' GetDateFromString accepts.
                _randomiseAdPasswordLastRun = GetDateFromString(node.Value)
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//RequirePrivateMobile/node()")
            If node IsNot Nothing Then
                _requirePrivateMobile = node.Value
            Else
                _requirePrivateMobile = False
            End If
        Catch ex As Exception
            _requirePrivateMobile = False
        End Try

        Try
            node = xml.SelectSingleNode("//GUIDAdministrators/node()")
            ' Group GUIDs are kept as plain text with no format check. An absent element leaves
            ' Nothing.
            If node IsNot Nothing Then
                _GUIDAdministrators = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//GUIDOperators/node()")
            If node IsNot Nothing Then
                _GUIDOperators = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//GUIDServers/node()")
            If node IsNot Nothing Then
                _GUIDServers = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//GUIDPsmUsers/node()")
            If node Is Nothing Then
                ' GUIDPasswordPolicy fills GUIDPsmUsers only when GUIDPsmUsers itself is absent.
                node = xml.SelectSingleNode("//GUIDPasswordPolicy/node()")
                If node IsNot Nothing Then
                    _GUIDPsmUsers = node.Value
                End If
            Else
                _GUIDPsmUsers = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//GUIDRemediationAndAlertsExclusion/node()")
            If node Is Nothing Then
                ' GUIDExcluded is the fallback name for the exclusion group.
                node = xml.SelectSingleNode("//GUIDExcluded/node()")
                If node IsNot Nothing Then
                    _GUIDRemediationAndAlertsExclusion = node.Value
                End If
            Else
                _GUIDRemediationAndAlertsExclusion = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//GUIDRadius/node()")
            If node IsNot Nothing Then
                _GUIDRadius = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//GUIDADPassthrough/node()")
            If node IsNot Nothing Then
                _GUIDADPassthrough = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            ' The RADIUS flags default to False when absent or unconvertible, and the reply
            ' message defaults to an empty string.
            node = xml.SelectSingleNode("//RadiusRequireAccessChallenge/node()")
            If node IsNot Nothing Then
                _RadiusRequireAccessChallenge = node.Value
            Else
                _RadiusRequireAccessChallenge = False
            End If
        Catch ex As Exception
            _RadiusRequireAccessChallenge = False
        End Try

        Try
            node = xml.SelectSingleNode("//RadiusAccessChallengeTimout/node()")
            ' Negative text such as "-5" is accepted and yields a negative TimeSpan, and nothing
            ' here rejects it.
            If node IsNot Nothing Then
                ' The element text is converted to a number of seconds, so "90" gives 1 minute 30
                ' seconds. Absent or unconvertible text gives the 60-second value.
                _RadiusAccessChallengeTimout = TimeSpan.FromSeconds(node.Value)
            Else
                _RadiusAccessChallengeTimout = TimeSpan.FromSeconds(60)
            End If
        Catch ex As Exception
            ' A number too large for TimeSpan overflows inside FromSeconds and takes this same
            ' 60-second fallback, as non-numeric text does.
            _RadiusAccessChallengeTimout = TimeSpan.FromSeconds(60)
        End Try

        Try
            node = xml.SelectSingleNode("//RadiusExtensionsEnabled/node()")
            If node IsNot Nothing Then
                _RadiusExtensionsEnabled = node.Value
            Else
                _RadiusExtensionsEnabled = False
            End If
        Catch ex As Exception
            _RadiusExtensionsEnabled = False
        End Try

        Try
            node = xml.SelectSingleNode("//RadiusPasswordExtensionEnabled/node()")
            If node IsNot Nothing Then
                _RadiusPasswordExtensionEnabled = node.Value
            Else
                _RadiusPasswordExtensionEnabled = False
            End If
        Catch ex As Exception
            _RadiusPasswordExtensionEnabled = False
        End Try

        Try
            node = xml.SelectSingleNode("//RadiusAccessChallengeReplyMessage/node()")
            If node IsNot Nothing Then
                _RadiusAccessChallengeReplyMessage = node.Value
            Else
                _RadiusAccessChallengeReplyMessage = String.Empty
            End If
        Catch ex As Exception
            _RadiusAccessChallengeReplyMessage = String.Empty
        End Try

        Try
            node = xml.SelectSingleNode("//RadiusDisableDeviceless/node()")
            If node IsNot Nothing Then
                _RadiusDisableDeviceless = node.Value
            Else
                _RadiusDisableDeviceless = False
            End If
        Catch ex As Exception
            _RadiusDisableDeviceless = False
        End Try

        Try
            node = xml.SelectSingleNode("//RadiusRequirePasswordBeforePush/node()")
            If node IsNot Nothing Then
                _RadiusRequirePasswordBeforePush = node.Value
            Else
                _RadiusRequirePasswordBeforePush = False
            End If
        Catch ex As Exception
            _RadiusRequirePasswordBeforePush = False
        End Try

        Try
            node = xml.SelectSingleNode("//RadiusEnablePushMfa/node()")
            If node IsNot Nothing Then
                _RadiusEnablePushMfa = node.Value
            Else
                _RadiusEnablePushMfa = False
            End If
        Catch ex As Exception
            _RadiusEnablePushMfa = False
        End Try

        Try
            ' The SMTP server, port and sender address default to empty strings. Ports are kept as
            ' text and are not range-checked here.
            node = xml.SelectSingleNode("//SMTPServer1/node()")
            If node IsNot Nothing Then
                _SMTPServer1 = node.Value
            Else
                ' Because every SMTP text field falls back to String.Empty, none of them is
                ' Nothing after a load. AppLogoUrl and SMSDefaultCountryCode, by contrast, stay
                ' Nothing when absent.
                _SMTPServer1 = String.Empty
            End If
        Catch ex As Exception
            _SMTPServer1 = String.Empty
        End Try

        Try
            node = xml.SelectSingleNode("//SMTPPort1/node()")
            If node IsNot Nothing Then
                _SMTPPort1 = node.Value
            Else
                _SMTPPort1 = String.Empty
            End If
        Catch ex As Exception
            _SMTPPort1 = String.Empty
        End Try

        Try
            node = xml.SelectSingleNode("//SMTPServer2/node()")
            If node IsNot Nothing Then
                _SMTPServer2 = node.Value
            Else
                _SMTPServer2 = String.Empty
            End If
        Catch ex As Exception
            _SMTPServer2 = String.Empty
        End Try

        Try
            node = xml.SelectSingleNode("//SMTPPort2/node()")
            If node IsNot Nothing Then
                _SMTPPort2 = node.Value
            Else
                _SMTPPort2 = String.Empty
            End If
        Catch ex As Exception
            _SMTPPort2 = String.Empty
        End Try

        Try
            node = xml.SelectSingleNode("//SMTPFromAddress/node()")
            If node Is Nothing Then
                _SMTPFromAddress = String.Empty
            Else
                _SMTPFromAddress = node.Value
            End If
        Catch ex As Exception
            _SMTPFromAddress = String.Empty
        End Try

        Try
            ' SSL and Windows credentials both default to False when absent or unconvertible.
            node = xml.SelectSingleNode("//SMTPEnableSSL/node()")
            If node Is Nothing Then
                _SMTPEnableSSL = False
            Else
                _SMTPEnableSSL = node.Value
            End If
        Catch ex As Exception
            _SMTPEnableSSL = False
        End Try

        Try
            node = xml.SelectSingleNode("//SMTPUseWindowsCredentials/node()")
            If node Is Nothing Then
                _SMTPUseWindowsCredentials = False
            Else
                _SMTPUseWindowsCredentials = node.Value
            End If
        Catch ex As Exception
            _SMTPUseWindowsCredentials = False
        End Try


        Try
            node = xml.SelectSingleNode("//SMSSendLimit/node()")
            If node Is Nothing Then
                ' An absent or unconvertible SMSSendLimit gives 5.
                _SMSSendLimit = 5
            Else
                _SMSSendLimit = node.Value
            End If
        Catch ex As Exception
            _SMSSendLimit = 5
        End Try

        Try
            node = xml.SelectSingleNode("//SMSDefaultCountryCode/node()")
            If node IsNot Nothing Then
                ' The country code has no default. If absent it stays Nothing.
                _SMSDefaultCountryCode = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//RealTimeTokenLifespan/node()")
            If node Is Nothing Then
                ' An absent or unconvertible RealTimeTokenLifespan gives 15.
                _realTimeTokenLifespan = 15
            Else
                _realTimeTokenLifespan = node.Value
            End If
        Catch ex As Exception
            _realTimeTokenLifespan = 15
        End Try

        Try
            node = xml.SelectSingleNode("//AllowTemporaryAccessCode/node()")
            If node Is Nothing Then
                ' AllowEmergencyOverride is the fallback name. If neither name is present the
                ' value stays False.
                node = xml.SelectSingleNode("//AllowEmergencyOverride/node()")
                If node IsNot Nothing Then
                    _allowTemporaryAccessCode = node.Value
                End If
            Else
                _allowTemporaryAccessCode = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            ' MaxOverrideTime, MaxOverrideUses and PasswordVaultEnabled have no fallback. If
            ' absent they stay 0, 0 and False.
            node = xml.SelectSingleNode("//MaxOverrideTime/node()")
            If node IsNot Nothing Then
                _maxOverrideTime = node.Value
            End If
        Catch ex As Exception

        End Try

        Try
            node = xml.SelectSingleNode("//MaxOverrideUses/node()")
            If node IsNot Nothing Then
                _maxOverrideUses = node.Value
            End If
        Catch ex As Exception

        End Try

        Try
            node = xml.SelectSingleNode("//PasswordVaultEnabled/node()")
            If node IsNot Nothing Then
                _PasswordVaultEnabled = node.Value
            End If
        Catch ex As Exception

        End Try

        Try
            ' Each item is a child element with the same name as its parent list. An absent list
            ' yields zero nodes, so the field becomes an empty array rather than staying Nothing.
            ' Items keep their document order, and duplicates are kept.
            nodes = xml.SelectNodes("//EmailDomains/EmailDomains")
            If nodes IsNot Nothing Then
                Dim EmailDomains As New List(Of String)
                If nodes.Count > 0 Then
                    For Each node In nodes
                        ' InnerText is used here instead of node(), so an empty item element
                        ' inside the list is kept as an empty string rather than skipped.
                        EmailDomains.Add(node.InnerText)
                    Next
                End If
                ' The new array replaces the old one outright and goes straight into the field, so
                ' Modified is untouched and nothing is merged with earlier values.
                _emailDomains = EmailDomains.ToArray()
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//CloudConnectionPoint/node()")
            ' An absent CloudConnectionPoint gives an empty string.
            If node Is Nothing Then
                _cloudConnectionPoint = String.Empty
            Else
                _cloudConnectionPoint = node.Value
            End If
        Catch ex As Exception
            _cloudConnectionPoint = String.Empty
        End Try

        Try
            ' The account actions, alert day counts and alert targets have no defaults. If absent
            ' they keep the enum's zero value or 0 days.
            node = xml.SelectSingleNode("//AccountMfaDormantAction/node()")
            If node IsNot Nothing Then
                _accountMfaDormantAction = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AccountAdDormantAction/node()")
            If node IsNot Nothing Then
                _accountAdDormantAction = node.Value
            End If
        Catch ex As Exception

        End Try

        Try
            node = xml.SelectSingleNode("//AccountBreachedAction/node()")
            If node IsNot Nothing Then
                _accountBreachedPasswordAction = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AccountSharedAction/node()")
            If node IsNot Nothing Then
                _accountSharedPasswordAction = node.Value
            End If
        Catch ex As Exception
        End Try


        Try
            node = xml.SelectSingleNode("//AlertAdPasswordExpiresDays/node()")
            If node IsNot Nothing Then
                _alertAdPasswordExpiresDays = node.Value
            End If
        Catch ex As Exception

        End Try

        Try
            node = xml.SelectSingleNode("//AlertDormantAdDays/node()")
            If node IsNot Nothing Then
                _alertDormantAdDays = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AlertDormantMfaDays/node()")
            If node IsNot Nothing Then
                _alertDormantMfaDays = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AlertAdPasswordExpires/node()")
            If node Is Nothing Then
                ' SendExpireAlertTo is used only when AlertAdPasswordExpires is absent.
                node = xml.SelectSingleNode("//SendExpireAlertTo/node()")
                If node IsNot Nothing Then
                    _alertAdPasswordExpires = node.Value
                End If
            Else
                _alertAdPasswordExpires = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AlertAdDormant/node()")
            If node IsNot Nothing Then
                _alertAdDormant = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AlertMfaDormant/node()")
            If node IsNot Nothing Then
                _alertMfaDormant = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AlertMfaAccountLockedOut/node()")
            If node IsNot Nothing Then
                _alertMfaAccountLockedOut = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AlertMfaDeviceChangeOnAccount/node()")
            If node IsNot Nothing Then
                _alertMfaDeviceChangeOnAccount = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AlertLicenceEvents/node()")
            If node IsNot Nothing Then
                _alertLicenceEvents = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AlertBreachPassword/node()")
            If node Is Nothing Then
                ' SendBreachedAlertTo is the fallback name for the breached-password alert.
                node = xml.SelectSingleNode("//SendBreachedAlertTo/node()")
                If node IsNot Nothing Then
                    _alertBreachPassword = node.Value
                End If
            Else
                _alertBreachPassword = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//AlertSharedPassword/node()")
            If node Is Nothing Then
                ' SendSharedAlertTo is the fallback name for the shared-password alert.
                node = xml.SelectSingleNode("//SendSharedAlertTo/node()")
                If node IsNot Nothing Then
                    _alertSharedPassword = node.Value
                End If
            Else
                _alertSharedPassword = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            ' Uses the same list shape and empty-list behaviour as EmailDomains.
            nodes = xml.SelectNodes("//PsmEnabledDomains/PsmEnabledDomains")
            If nodes IsNot Nothing Then
                Dim psmEnabledDomains As New List(Of String)
                If nodes.Count > 0 Then
                    For Each node In nodes
                        psmEnabledDomains.Add(node.InnerText)
                    Next
                End If
                _psmEnabledDomains = psmEnabledDomains.ToArray()
            End If
        Catch ex As Exception
        End Try

        Try
            ' If PsmScheduleStart is absent, SelectSingleNode returns Nothing, reading .Value
            ' throws, and the Catch leaves the date at its current value, DateTime.MinValue after
            ' construction.
            _psmScheduleStart = GetDateFromString(xml.SelectSingleNode("//PsmScheduleStart/node()").Value)
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//PsmScheduleRepeatCycle/node()")
            If node IsNot Nothing Then
                ' There is no fallback, so a blob without PsmScheduleRepeatCycle leaves the enum
                ' member whose value is 0.
                _psmScheduleRepeatCycle = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//PsmScheduleRecur/node()")
            If node Is Nothing Then
                ' PsmScheduleRecure, spelled with a trailing e, is tried only when
                ' PsmScheduleRecur is absent.
                node = xml.SelectSingleNode("//PsmScheduleRecure/node()")
                If node IsNot Nothing Then
                    _psmScheduleRecur = node.Value
                End If
            Else
                _psmScheduleRecur = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//MfaLicenceXML/node()")
            If node Is Nothing Then
                ' LicenceXML is the fallback name. The licence text is stored as found and not
                ' validated here.
                node = xml.SelectSingleNode("//LicenceXML/node()")
                If node IsNot Nothing Then
                    ' A licence found only under LicenceXML is saved back as MfaLicenceXML by the
                    ' next GetXMLdata, so one save drops the alternate name.
                    _mfaLicenceXML = node.Value
                End If
            Else
                _mfaLicenceXML = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            ' The XPath name test is exact, so LicenceRegistrationCodeHistory elements never match
            ' this query, even though their name starts with the same text.
            node = xml.SelectSingleNode("//LicenceRegistrationCode/node()")
            ' An absent code becomes an empty string, which the history merge below skips.
            ' GetXMLdata never writes this element, so a blob it produced always gives an empty
            ' code here and the history alone carries the code.
            If node Is Nothing Then
                _licenceRegistrationCode = String.Empty
            Else
                _licenceRegistrationCode = node.Value
            End If
            node = xml.SelectSingleNode("//LicenceRegistrationCode/node()")
        Catch ex As Exception
            _licenceRegistrationCode = String.Empty
        End Try

        Try
            ' This must run after LicenceRegistrationCode has been read, because the merge below
            ' depends on _licenceRegistrationCode. The items are LicenceRegistrationCodeHistory
            ' children of a LicenceRegistrationCodeHistory element, kept in document order.
            nodes = xml.SelectNodes("//LicenceRegistrationCodeHistory/LicenceRegistrationCodeHistory")
            If nodes IsNot Nothing Then
                Dim licenceRegistrationCodeHistory As New List(Of String)
                If nodes.Count > 0 Then
                    For Each node In nodes
                        ' History items are read with InnerText, so an empty item stays in the
                        ' list as an empty string next to the real codes.
                        licenceRegistrationCodeHistory.Add(node.InnerText)
                    Next
                End If

                ' The current code is inserted at the front only if it is non-empty and not
                ' already in the list. With code B and history A, C the result is B, A, C. With
                ' code A the list stays A, C, and an empty code adds nothing.
                If Not String.IsNullOrEmpty(_licenceRegistrationCode) AndAlso
                    Not licenceRegistrationCodeHistory.Contains(_licenceRegistrationCode) Then
                    ' List.Contains compares strings ordinally and case-sensitively, so a code
                    ' that differs from an entry only in letter case is inserted as a new first
                    ' item.
                    licenceRegistrationCodeHistory.Insert(0, _licenceRegistrationCode)
                End If

                _licenceRegistrationCodeHistory = licenceRegistrationCodeHistory.ToArray
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//PsmLicenceXML/node()")
            If node Is Nothing Then
                ' PPALicenceXML is the fallback name for the PSM licence.
                node = xml.SelectSingleNode("//PPALicenceXML/node()")
                If node IsNot Nothing Then
                    ' A PSM licence found only under PPALicenceXML is written back as
                    ' PsmLicenceXML, so one save moves it to that name.
                    _psmLicenceXML = node.Value
                End If
            Else
                _psmLicenceXML = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            ' Grid-matrix fallbacks when an element is absent or unconvertible are:
            ' MinNumberOfSquares 6, MaxAge 42, MinAge 2, MinLength 6, Complexity 15,
            ' MaxAdjacencies 3, MaxCellRepeats 2, HASHLevel 4, MinNumberOfQuadrants 1, FontSize
            ' 30, BitmapSizeDPI 250 and HTMLEmail True.
            node = xml.SelectSingleNode("//PinGridMatrixMinNumberOfSquares/node()")
            If node Is Nothing Then
                _pinGridMatrixMinNumberOfSquares = 6
            Else
                _pinGridMatrixMinNumberOfSquares = node.Value
            End If
        Catch ex As Exception
            _pinGridMatrixMinNumberOfSquares = 6
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMatrixTheme/node()")
            If node Is Nothing Then
                ' The theme falls back to MatrixThemes.White when absent or unconvertible, and it
                ' is not part of the grid fallback list above.
                _pinGridMatrixTheme = MatrixThemes.White
            Else
                _pinGridMatrixTheme = node.Value
            End If
        Catch ex As Exception
            _pinGridMatrixTheme = MatrixThemes.White
        End Try

        Try
            ' PinGridMIPHistory alone among the grid settings has no fallback value. If absent it
            ' stays 0.
            node = xml.SelectSingleNode("//PinGridMIPHistory/node()")
            If node IsNot Nothing Then
                _pinGridMIPHistory = node.Value
            End If
        Catch ex As Exception
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMIPMaxAge/node()")
            If node Is Nothing Then
                _pinGridMIPMaxAge = 42
            Else
                _pinGridMIPMaxAge = node.Value
            End If
        Catch ex As Exception
            _pinGridMIPMaxAge = 42
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMIPMinAge/node()")
            If node Is Nothing Then
                _pinGridMIPMinAge = 2
            Else
                _pinGridMIPMinAge = node.Value
            End If
        Catch ex As Exception
            _pinGridMIPMinAge = 2
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMIPMinLength/node()")
            If node Is Nothing Then
                _pinGridMIPMinLength = 6
            Else
                _pinGridMIPMinLength = node.Value
            End If
        Catch ex As Exception
            _pinGridMIPMinLength = 6
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMIPComplexity/node()")
            If node Is Nothing Then
                _pinGridMIPComplexity = 15
            Else
                _pinGridMIPComplexity = node.Value
            End If
        Catch ex As Exception
            _pinGridMIPComplexity = 15
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMIPMaxAdjacencies/node()")
            If node Is Nothing Then
                _pinGridMIPMaxAdjacencies = 3
            Else
                _pinGridMIPMaxAdjacencies = node.Value
            End If
        Catch ex As Exception
            _pinGridMIPMaxAdjacencies = 3
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMIPMaxCellRepeats/node()")
            If node Is Nothing Then
                _pinGridMIPMaxCellRepeats = 2
            Else
                _pinGridMIPMaxCellRepeats = node.Value
            End If
        Catch ex As Exception
            _pinGridMIPMaxCellRepeats = 2
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMessagePrefix/node()")
            If node Is Nothing Then
                ' An absent or unconvertible grid prefix gives String.Empty, so this prefix is
                ' never Nothing after a load.
                _pinGridMessagePrefix = String.Empty
            Else
                _pinGridMessagePrefix = node.Value
            End If
        Catch ex As Exception
            _pinGridMessagePrefix = String.Empty
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridHASHLevel/node()")
            If node Is Nothing Then
                _pinGridHASHLevel = 4
            Else
                _pinGridHASHLevel = node.Value
            End If
        Catch ex As Exception
            _pinGridHASHLevel = 4
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMIPMinNumberOfQuadrants/node()")
            If node Is Nothing Then
                _PinGridMIPMinNumberOfQuadrants = 1
            Else
                _PinGridMIPMinNumberOfQuadrants = node.Value
            End If
        Catch ex As Exception
            _PinGridMIPMinNumberOfQuadrants = 1
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMatrixFontSize/node()")
            If node Is Nothing Then
                _pinGridMatrixFontSize = 30
            Else
                _pinGridMatrixFontSize = node.Value
            End If
        Catch ex As Exception
            _pinGridMatrixFontSize = 30
        End Try

        Try
            ' The four quadrant colours fall back to 0.
            node = xml.SelectSingleNode("//PinGridMatrixColourQ1/node()")
            If node Is Nothing Then
                _pinGridMatrixColourQ1 = 0
            Else
                _pinGridMatrixColourQ1 = node.Value
            End If
        Catch ex As Exception
            _pinGridMatrixColourQ1 = 0
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMatrixColourQ2/node()")
            If node Is Nothing Then
                _pinGridMatrixColourQ2 = 0
            Else
                _pinGridMatrixColourQ2 = node.Value
            End If
        Catch ex As Exception
            _pinGridMatrixColourQ2 = 0
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMatrixColourQ3/node()")
            If node Is Nothing Then
                _pinGridMatrixColourQ3 = 0
            Else
                _pinGridMatrixColourQ3 = node.Value
            End If
        Catch ex As Exception
            _pinGridMatrixColourQ3 = 0
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMatrixColourQ4/node()")
            If node Is Nothing Then
                _pinGridMatrixColourQ4 = 0
            Else
                _pinGridMatrixColourQ4 = node.Value
            End If
        Catch ex As Exception
            _pinGridMatrixColourQ4 = 0
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMatrixBitmapSizeDPI/node()")
            If node Is Nothing Then
                _pinGridMatrixBitmapSizeDPI = 250
            Else
                _pinGridMatrixBitmapSizeDPI = node.Value
            End If
        Catch ex As Exception
            _pinGridMatrixBitmapSizeDPI = 250
        End Try

        Try
            node = xml.SelectSingleNode("//PinGridMatrixHTMLEmail/node()")
            If node Is Nothing Then
                _pinGridMatrixHTMLEmail = True
            Else
                _pinGridMatrixHTMLEmail = node.Value
            End If
        Catch ex As Exception
            _pinGridMatrixHTMLEmail = True
        End Try

        Try
            ' If absent or unconvertible, PinPhraseMinNumberOfQuestions becomes 1 and
            ' PinPhraseMinAnswerLength becomes 6.
            node = xml.SelectSingleNode("//PinPhraseMinNumberOfQuestions/node()")
            If node Is Nothing Then
                _pinPhraseMinNumberOfQuestions = 1
            Else
                _pinPhraseMinNumberOfQuestions = node.Value
            End If
        Catch ex As Exception
            _pinPhraseMinNumberOfQuestions = 1
        End Try

        Try
            node = xml.SelectSingleNode("//PinPhraseMinAnswerLength/node()")
            If node Is Nothing Then
                _pinPhraseMinAnswerLength = 6
            Else
                _pinPhraseMinAnswerLength = node.Value
            End If
        Catch ex As Exception
            _pinPhraseMinAnswerLength = 6
        End Try

        Try
            ' Unlike the other lists, PinPhraseQuestions never ends up as an empty array. When no
            ' question items are found, the list becomes the single question "your Codeword".
            nodes = xml.SelectNodes("//PinPhraseQuestions/PinPhraseQuestions")
            ' When nothing matches, SelectNodes returns an empty list, so the default question
            ' comes from the Else branch below.
            If nodes IsNot Nothing Then
                Dim pinPhraseQuestions As New List(Of String)
                If nodes.Count > 0 Then
                    For Each node In nodes
                        pinPhraseQuestions.Add(node.InnerText)
                    Next
                Else
                    pinPhraseQuestions.Add("your Codeword")
                End If

                _pinPhraseQuestions = pinPhraseQuestions.ToArray
            End If
        Catch ex As Exception
            ' A failed read gives the same one-question array as an empty list.
            _pinPhraseQuestions = New String() {"your Codeword"}
        End Try

        Try
            node = xml.SelectSingleNode("//PinPhraseMessagePrefix/node()")
            If node Is Nothing Then
                ' The PinPhrase and PinPass prefixes fall back to String.Empty in the same way, so
                ' none of the three message prefixes is Nothing after a load.
                _pinPhraseMessagePrefix = String.Empty
            Else
                _pinPhraseMessagePrefix = node.Value
            End If
        Catch ex As Exception
            _pinPhraseMessagePrefix = String.Empty
        End Try

        Try
            node = xml.SelectSingleNode("//PinPhraseUseMultipleQuestionsPerLogin/node()")
            If node Is Nothing Then
                _pinPhraseUseMultipleQuestionsPerLogin = False
            Else
                _pinPhraseUseMultipleQuestionsPerLogin = node.Value
            End If
        Catch ex As Exception
            _pinPhraseUseMultipleQuestionsPerLogin = False
        End Try

        Try
            node = xml.SelectSingleNode("//PinPassMessagePrefix/node()")
            If node Is Nothing Then
                _pinPassMessagePrefix = String.Empty
            Else
                _pinPassMessagePrefix = node.Value
            End If
        Catch ex As Exception
            _pinPassMessagePrefix = String.Empty
        End Try

        Try
            ' PinPass fallbacks are MinLength 6, PINMinLength 4, PINPosition Last and PINEnforced
            ' True.
            node = xml.SelectSingleNode("//PinPassMinLength/node()")
            If node Is Nothing Then
                _pinPassMinLength = 6
            Else
                _pinPassMinLength = node.Value
            End If
        Catch ex As Exception
            _pinPassMinLength = 6
        End Try

        Try
            node = xml.SelectSingleNode("//PinPassPINMinLength/node()")
            If node Is Nothing Then
                _pinPassPINMinLength = 4
            Else
                _pinPassPINMinLength = node.Value
            End If
        Catch ex As Exception
            _pinPassPINMinLength = 4
        End Try

        Try
            node = xml.SelectSingleNode("//PinPassPINPosition/node()")
            If node Is Nothing Then
                _pinPassPINPosition = PinPositions.Last
            Else
                _pinPassPINPosition = node.Value
            End If
        Catch ex As Exception
            _pinPassPINPosition = PinPositions.Last
        End Try

        Try
            node = xml.SelectSingleNode("//PinPassPINEnforced/node()")
            If node Is Nothing Then
                _pinPassPINEnforced = True
            Else
                _pinPassPINEnforced = node.Value
            End If
        Catch ex As Exception
            _pinPassPINEnforced = True
        End Try


        Try
            ' YubiKey fallbacks are a PIN minimum length of 4, PIN enforced True, and both OTP
            ' switches False.
            node = xml.SelectSingleNode("//YubiKeyOtpPinMinLength/node()")
            If node Is Nothing Then
                _yubiKeyOtpPinMinLength = 4
            Else
                _yubiKeyOtpPinMinLength = node.Value
            End If
        Catch ex As Exception
            _yubiKeyOtpPinMinLength = 4
        End Try

        Try
            node = xml.SelectSingleNode("//YubiKeyOtpPinEnforced/node()")
            If node Is Nothing Then
                _yubiKeyOtpPinEnforced = True
            Else
                _yubiKeyOtpPinEnforced = node.Value
            End If
        Catch ex As Exception
            _yubiKeyOtpPinEnforced = True
        End Try

        Try
            node = xml.SelectSingleNode("//YubiKeyOtpEnabled/node()")
            If node Is Nothing Then
                _yubiKeyOtpEnabled = False
            Else
                _yubiKeyOtpEnabled = node.Value
            End If
        Catch ex As Exception
            _yubiKeyOtpEnabled = False
        End Try

        Try
            node = xml.SelectSingleNode("//YubiKeyOtpOnlineEnabled/node()")
            If node Is Nothing Then
                _yubiKeyOtpOnlineEnabled = False
            Else
                _yubiKeyOtpOnlineEnabled = node.Value
            End If
        Catch ex As Exception
            _yubiKeyOtpOnlineEnabled = False
        End Try

        Try
            ' Text that is not valid JSON for IdentityServerSettings throws, and the Catch sets
            ' the field to Nothing rather than keeping an earlier object. An absent element also
            ' gives Nothing.
            node = xml.SelectSingleNode("//IdentityServerSettings/node()")
            If node IsNot Nothing Then
                ' With default settings, Json.NET ignores JSON members that have no matching
                ' property, so extra members do not fail the read. A member whose value cannot be
                ' converted to the property's type does throw and lands in the Catch.
                _identityServerSettings = JsonConvert.DeserializeObject(Of IdentityServerSettings)(node.Value)
            Else
                _identityServerSettings = Nothing
            End If
        Catch ex As Exception
            _identityServerSettings = Nothing
        End Try

        Try
            ' Missing or unreadable FidoSettings JSON leaves the field as Nothing, the same as
            ' IdentityServerSettings.
            node = xml.SelectSingleNode("//FidoSettings/node()")
            If node IsNot Nothing Then
                _fidoSettings = JsonConvert.DeserializeObject(Of FidoSettings)(node.Value)
            Else
                _fidoSettings = Nothing
            End If
        Catch ex As Exception
            _fidoSettings = Nothing
        End Try

    End Sub

End Class
