' Holds a flat set of global configuration values parsed from one XML string and tracks whether
' any of them has changed since loading. The constructor passes non-empty XML to
' ConvertXmlToProperties, which loads it into an XmlDocument and fills the backing fields directly
' from their elements. Because it skips the property setters, Modified stays False after a load.
' Each setter afterwards compares the new value with the stored one and raises the shared Modified
' flag only on a real change; arrays and the two nested settings objects use their own
' comparisons. Those two nested objects are stored in the XML as JSON text and turned into objects
' with Newtonsoft.Json.
Imports System.IO
Imports System.Xml
Imports Fenrirex.core
Imports Fenrirex.Core.Models.Identity
Imports Newtonsoft.Json

''' <summary>
''' All state lives in private fields except the two public settings fields, which callers can
''' assign directly without going through a setter and therefore without touching Modified.
''' </summary>
Public Class XmlBlobGlobalSettings
    ''' <summary>
    ''' The parser supplies 0 when no SchemaVersion value is found; nothing in this class interprets
    ''' the number, it is only stored and compared.
    ''' </summary>
    Private _schemaVersion As Integer
    Private _toleranceLevel As Integer
    Private _tolerancePeriod As Integer
    ''' <summary>
    ''' The three lockout values are plain integers with parse defaults of 5, 3 and 1 respectively;
    ''' their units are not fixed by this class and no range is enforced when they are set.
    ''' </summary>
    Private _lockoutDuration As Integer
    Private _lockoutThreshold As Integer
    Private _lockoutReset As Integer
    Private _allowResetMasterPassword As Boolean
    Private _allowUnlockMasterAccount As Boolean
    Private _unlockMasterAccountOnPasswordReset As Boolean
    Private _allowUpdateMobilePhoneNumber As Boolean
    Private _allowTokenDeviceChange As Boolean
    ''' <summary>
    ''' The parse call for this field names both FenrirexServerCertificate and
    ''' OnlineVaultCertificate; the trusted root certificate below is read the same way with its own
    ''' pair of element names.
    ''' </summary>
    Private _fenrirexServerCertificate As String
    Private _fenrirexServerTrustedRootCertificate As String
    Private _ADUsernameCustomAttribute As String
    Private _randomiseAdPasswordEnforced As Boolean
    Private _randomiseAdPasswordPeriod As Integer
    ''' <summary>
    ''' The parser passes Date.MinValue as the default, so a blob without this element yields the
    ''' earliest representable date rather than an empty value.
    ''' </summary>
    Private _randomiseAdPasswordLastRun As Date
    Private _GUIDAdministrators As String
    Private _GUIDOperators As String
    Private _GUIDServers As String
    Private _GUIDRadius As String
    Private _GUIDADPassthrough As String
    ''' <summary>
    ''' Ports are held as String, not Integer, so no numeric check happens in this class; an empty
    ''' or non-numeric port is stored and returned exactly as given.
    ''' </summary>
    Private _SMTPServer1 As String
    Private _SMTPPort1 As String
    Private _SMTPServer2 As String
    Private _SMTPPort2 As String
    Private _SMTPFromAddress As String
    Private _SMTPEnableSSL As Boolean
    Private _SMTPUseWindowsCredentials As Boolean
    Private _SMSSendLimit As Integer
    Private _SMSDefaultCountryCode As String
    Private _SSPURL As String
    Private _realTimeTokenLifespan As Integer
    Private _allowTemporaryAccessCode As Boolean
    Private _maxOverrideTime As Integer
    Private _maxOverrideUses As Integer
    Private _PasswordVaultEnabled As Boolean
    ''' <summary>
    ''' Licence payloads are kept as raw strings and their content is never parsed or checked by
    ''' this class.
    ''' </summary>
    Private _licenceXML As String
    ''' <summary>
    ''' Read from the LicenceRegistrationCode element but exposed by no property; within this class
    ''' its only role is to seed the history array during parsing.
    ''' </summary>
    Private _licenceRegistrationCode As String
    ''' <summary>
    ''' After a parse this array always holds at least one entry: the current registration code,
    ''' earlier codes, or the literal Default.
    ''' </summary>
    Private _licenceRegistrationCodeHistory As String()
    Private _PPAlicenceXML As String
    Private _PPAlicenceRegistrationCode As String
    Private _MFAlicenceXML As String
    Private _PSMlicenceXML As String
    Private _pinGridMatrixMinNumberOfSquares As Integer
    ''' <summary>
    ''' Filled through CInt on the element text, so any integer can land here, including one that
    ''' matches no MatrixThemes member.
    ''' </summary>
    Private _pinGridMatrixTheme As MatrixThemes
    Private _pinGridMIPHistory As Integer
    Private _pinGridMIPMaxAge As Integer
    Private _pinGridMIPMinAge As Integer
    Private _pinGridMIPMinLength As Integer
    Private _pinGridMIPComplexity As Integer
    Private _pinGridMIPMaxAdjacencies As Integer
    ''' <summary>
    ''' Exposed as PinGridMIPMaxCellUsageInstances but read from the PinGridMIPMaxCellRepeats
    ''' element, so a rename on either side must keep the property, the field and the element path
    ''' in step.
    ''' </summary>
    Private _pinGridMIPMaxCellRepeats As Integer
    Private _pinGridHASHLevel As Integer
    Private _pinGridMessagePrefix As String
    Private _pinGridMIPMinNumberOfQuadrants As Integer
    Private _pinGridMatrixFontSize As Integer
    Private _pinGridMatrixColourQ1 As Integer
    Private _pinGridMatrixColourQ2 As Integer
    Private _pinGridMatrixColourQ3 As Integer
    Private _pinGridMatrixColourQ4 As Integer
    Private _pinGridMatrixBitmapSizeDPI As Integer
    Private _pinGridMatrixHTMLEmail As Boolean
    Private _pinPhraseMinNumberOfQuestions As Integer
    Private _pinPhraseMinAnswerLength As Integer
    ''' <summary>
    ''' Parsing guarantees at least one entry, the literal your Codeword, when no questions are
    ''' stored.
    ''' </summary>
    Private _pinPhraseQuestions As String()
    Private _pinPhraseMessagePrefix As String
    Private _pinPhraseUseMultipleQuestionsPerLogin As Boolean
    Private _pinPassMessagePrefix As String
    Private _pinPassMinLength As Integer
    Private _pinPassPINMinLength As Integer
    ''' <summary>
    ''' Filled the same way as the matrix theme: CInt on the element text, with PinPositions.Start
    ''' when the element is missing or its text will not convert.
    ''' </summary>
    Private _pinPassPINPosition As PinPositions
    Private _pinPassPINEnforced As Boolean
    Private _yubiKeyOtpPinMinLength As Integer
    Private _yubiKeyOtpPinEnforced As Boolean
    Private _MFALicenceExists As Boolean
    Private _PSMLicenceExists As Boolean
    Private _cloudConnectionPoint As String
    Private _appEnableBiometrics As Boolean
    Private _appOtpCopyPaste As Boolean
    Private _appTransactionValidation As Boolean
    Private _appLogoUrl As String
    Private _appLogoDescription As String
    Private _sspAllowTokenDeviceChange As Boolean
    ''' <summary>
    ''' Being public, this field and _fidoSettings can be assigned directly, which skips the
    ''' setter's comparison and leaves Modified unchanged.
    ''' </summary>
    Public _identityServerSettings As IdentityServerSettings
    Public _fidoSettings As FidoSettings
    ''' <summary>
    ''' Starts False. It is written only by the setters, by the constructor's empty-input branch and
    ''' by the Modified property itself; parsing never writes it.
    ''' </summary>
    Private _Modified As Boolean

#Region "Properties"

    ''' <summary>
    ''' The only member that can put the flag back to False, for example after a caller has stored
    ''' the values. It does no comparison, so assigning True when the flag is already True has no
    ''' further effect.
    ''' </summary>
    Public Property Modified As Boolean
        Get
            Return _Modified
        End Get
        Set(ByVal Value As Boolean)
            _Modified = Value
        End Set
    End Property

    ''' <summary>
    ''' Every scalar setter has this shape: store and mark Modified only when the value differs.
    ''' Writing 3 over an existing 3 leaves the flag as it was, while writing 4 raises it and it
    ''' stays raised until the Modified property is set back.
    ''' </summary>
    Public Property SchemaVersion As Integer
        Get
            Return _schemaVersion
        End Get
        Set(ByVal Value As Integer)
            If Value <> _schemaVersion Then
                _schemaVersion = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parse default is 1. Like every integer property here, zero and negative values are
    ''' accepted without checks.
    ''' </summary>
    Public Property ToleranceLevel As Integer
        Get
            Return _toleranceLevel
        End Get
        Set(ByVal Value As Integer)
            If Value <> _toleranceLevel Then
                _toleranceLevel = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property TolerancePeriod As Integer
        Get
            Return _tolerancePeriod
        End Get
        Set(ByVal Value As Integer)
            If Value <> _tolerancePeriod Then
                _tolerancePeriod = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property LockoutDuration As Integer
        Get
            Return _lockoutDuration
        End Get
        Set(ByVal Value As Integer)
            If Value <> _lockoutDuration Then
                _lockoutDuration = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property LockoutThreshold As Integer
        Get
            Return _lockoutThreshold
        End Get
        Set(ByVal Value As Integer)
            If Value <> _lockoutThreshold Then
                _lockoutThreshold = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property LockoutReset As Integer
        Get
            Return _lockoutReset
        End Get
        Set(ByVal Value As Integer)
            If Value <> _lockoutReset Then
                _lockoutReset = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean setters raise Modified only on a real flip; assigning False to a field already False
    ''' from a missing element changes nothing.
    ''' </summary>
    Public Property AllowResetMasterPassword As Boolean
        Get
            Return _allowResetMasterPassword
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _allowResetMasterPassword Then
                _allowResetMasterPassword = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AllowUnlockMasterAccount As Boolean
        Get
            Return _allowUnlockMasterAccount
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _allowUnlockMasterAccount Then
                _allowUnlockMasterAccount = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property UnlockMasterAccountOnPasswordReset As Boolean
        Get
            Return _unlockMasterAccountOnPasswordReset
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _unlockMasterAccountOnPasswordReset Then
                _unlockMasterAccountOnPasswordReset = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AllowTokenDeviceChange As Boolean
        Get
            Return _allowTokenDeviceChange
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _allowTokenDeviceChange Then
                _allowTokenDeviceChange = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AllowUpdateMobilePhoneNumber As Boolean
        Get
            Return _allowUpdateMobilePhoneNumber
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _allowUpdateMobilePhoneNumber Then
                _allowUpdateMobilePhoneNumber = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' String setters use VB's &lt;&gt; operator, which treats Nothing and an empty string as
    ''' equal. A field parsed as Nothing therefore stays unmodified when set to an empty string, and
    ''' vice versa, and the stored value keeps whichever of the two it already had.
    ''' </summary>
    Public Property FenrirexServerCertificate As String
        Get
            Return _fenrirexServerCertificate
        End Get
        Set(ByVal Value As String)
            If Value <> _fenrirexServerCertificate Then
                _fenrirexServerCertificate = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property FenrirexServerTrustedRootCertificate As String
        Get
            Return _fenrirexServerTrustedRootCertificate
        End Get
        Set(ByVal Value As String)
            If Value <> _fenrirexServerTrustedRootCertificate Then
                _fenrirexServerTrustedRootCertificate = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Parsed with Nothing as the default; the string is stored as given, and nothing in this class
    ''' checks it against any attribute.
    ''' </summary>
    Public Property ADUsernameCustomAttribute As String
        Get
            Return _ADUsernameCustomAttribute
        End Get
        Set(ByVal Value As String)
            If Value <> _ADUsernameCustomAttribute Then
                _ADUsernameCustomAttribute = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored independently of RandomiseAdPasswordPeriod and RandomiseAdPasswordLastRun; this class
    ''' keeps no rule tying the three together.
    ''' </summary>
    Public Property RandomiseAdPasswordEnforced As Boolean
        Get
            Return _randomiseAdPasswordEnforced
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _randomiseAdPasswordEnforced Then
                _randomiseAdPasswordEnforced = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RandomiseAdPasswordPeriod As Integer
        Get
            Return _randomiseAdPasswordPeriod
        End Get
        Set(ByVal Value As Integer)
            If Value <> _randomiseAdPasswordPeriod Then
                _randomiseAdPasswordPeriod = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Dates are compared by full value, time part included, so setting the same day with a
    ''' different time counts as a change and raises Modified.
    ''' </summary>
    Public Property RandomiseAdPasswordLastRun As Date
        Get
            Return _randomiseAdPasswordLastRun
        End Get
        Set(ByVal Value As Date)
            If Value <> _randomiseAdPasswordLastRun Then
                _randomiseAdPasswordLastRun = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Group identifiers are held as plain strings; no format is validated here, so any text,
    ''' including an empty string, is accepted.
    ''' </summary>
    Public Property GUIDAdministrators As String
        Get
            Return _GUIDAdministrators
        End Get
        Set(ByVal Value As String)
            If Value <> _GUIDAdministrators Then
                _GUIDAdministrators = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDOperators As String
        Get
            Return _GUIDOperators
        End Get
        Set(ByVal Value As String)
            If Value <> _GUIDOperators Then
                _GUIDOperators = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDServers As String
        Get
            Return _GUIDServers
        End Get
        Set(ByVal Value As String)
            If Value <> _GUIDServers Then
                _GUIDServers = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDRadius As String
        Get
            Return _GUIDRadius
        End Get
        Set(ByVal Value As String)
            If Value <> _GUIDRadius Then
                _GUIDRadius = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property GUIDADPassthrough As String
        Get
            Return _GUIDADPassthrough
        End Get
        Set(ByVal Value As String)
            If Value <> _GUIDADPassthrough Then
                _GUIDADPassthrough = Value
                _Modified = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' The primary and secondary server and port pairs are four independent strings; setting a
    ''' server does not clear or check its port.
    ''' </summary>
    Public Property SMTPServer1 As String
        Get
            Return _SMTPServer1
        End Get
        Set(ByVal Value As String)
            If Value <> _SMTPServer1 Then
                _SMTPServer1 = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPPort1 As String
        Get
            Return _SMTPPort1
        End Get
        Set(ByVal Value As String)
            If Value <> _SMTPPort1 Then
                _SMTPPort1 = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPServer2 As String
        Get
            Return _SMTPServer2
        End Get
        Set(ByVal Value As String)
            If Value <> _SMTPServer2 Then
                _SMTPServer2 = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPPort2 As String
        Get
            Return _SMTPPort2
        End Get
        Set(ByVal Value As String)
            If Value <> _SMTPPort2 Then
                _SMTPPort2 = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parser defaults this to String.Empty while the server names default to Nothing; because
    ''' the setter compares with &lt;&gt;, the two defaults behave the same on later assignment.
    ''' </summary>
    Public Property SMTPFromAddress As String
        Get
            Return _SMTPFromAddress
        End Get
        Set(ByVal Value As String)
            If Value <> _SMTPFromAddress Then
                _SMTPFromAddress = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPEnableSSL As Boolean
        Get
            Return _SMTPEnableSSL
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _SMTPEnableSSL Then
                _SMTPEnableSSL = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMTPUseWindowsCredentials As Boolean
        Get
            Return _SMTPUseWindowsCredentials
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _SMTPUseWindowsCredentials Then
                _SMTPUseWindowsCredentials = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parse default is 5; any integer, zero included, is accepted on set.
    ''' </summary>
    Public Property SMSSendLimit As Integer
        Get
            Return _SMSSendLimit
        End Get
        Set(ByVal Value As Integer)
            If Value <> _SMSSendLimit Then
                _SMSSendLimit = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMSDefaultCountryCode As String
        Get
            Return _SMSDefaultCountryCode
        End Get
        Set(ByVal Value As String)
            If Value <> _SMSDefaultCountryCode Then
                _SMSDefaultCountryCode = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SSPURL As String
        Get
            Return _SSPURL
        End Get
        Set(ByVal Value As String)
            If Value <> _SSPURL Then
                _SSPURL = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parse default is 15; the unit is not fixed by this class.
    ''' </summary>
    Public Property RealTimeTokenLifespan As Integer
        Get
            Return _realTimeTokenLifespan
        End Get
        Set(ByVal Value As Integer)
            If Value <> _realTimeTokenLifespan Then
                _realTimeTokenLifespan = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parse call names both AllowTemporaryAccessCode and AllowEmergencyOverride, with False as
    ''' the default; how the two paths are weighed is decided inside SelectSingleNodeValue.
    ''' </summary>
    Public Property AllowTemporaryAccessCode As Boolean
        Get
            Return _allowTemporaryAccessCode
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _allowTemporaryAccessCode Then
                _allowTemporaryAccessCode = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' MaxOverrideTime and MaxOverrideUses both default to 0 on parse and are not checked against
    ''' each other or against AllowTemporaryAccessCode.
    ''' </summary>
    Public Property MaxOverrideTime As Integer
        Get
            Return _maxOverrideTime
        End Get
        Set(ByVal Value As Integer)
            If Value <> _maxOverrideTime Then
                _maxOverrideTime = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PasswordVaultEnabled As Boolean
        Get
            Return _PasswordVaultEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _PasswordVaultEnabled Then
                _PasswordVaultEnabled = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property MaxOverrideUses As Integer
        Get
            Return _maxOverrideUses
        End Get
        Set(ByVal Value As Integer)
            If Value <> _maxOverrideUses Then
                _maxOverrideUses = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each licence string is compared as a whole, so any change to its text, even whitespace,
    ''' raises Modified.
    ''' </summary>
    Public Property LicenceXML As String
        Get
            Return _licenceXML
        End Get
        Set(ByVal Value As String)
            If Value <> _licenceXML Then
                _licenceXML = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property MFALicenceXML As String
        Get
            Return _MFAlicenceXML
        End Get
        Set(ByVal Value As String)
            If Value <> _MFAlicenceXML Then
                _MFAlicenceXML = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PSMLicenceXML As String
        Get
            Return _PSMlicenceXML
        End Get
        Set(ByVal Value As String)
            If Value <> _PSMlicenceXML Then
                _PSMlicenceXML = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Equality is delegated to Common.IsNestedArraySame instead of &lt;&gt;. The caller's array
    ''' reference itself is stored, not a copy, so editing its elements later changes this object
    ''' without passing through the setter or setting Modified.
    ''' </summary>
    Public Property LicenceRegistrationCodeHistory As String()
        Get
            Return _licenceRegistrationCodeHistory
        End Get
        Set(ByVal Value As String())
            If Not Common.IsNestedArraySame(Value, _licenceRegistrationCodeHistory) Then
                _licenceRegistrationCodeHistory = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PPALicenceXML As String
        Get
            Return _PPAlicenceXML
        End Get
        Set(ByVal Value As String)
            If Value <> _PPAlicenceXML Then
                _PPAlicenceXML = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the main registration code, this one has a public property and no history list.
    ''' </summary>
    Public Property PPALicenceRegistrationCode As String
        Get
            Return _PPAlicenceRegistrationCode
        End Get
        Set(ByVal Value As String)
            If Value <> _PPAlicenceRegistrationCode Then
                _PPAlicenceRegistrationCode = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixMinNumberOfSquares As Integer
        Get
            Return _pinGridMatrixMinNumberOfSquares
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMatrixMinNumberOfSquares Then
                _pinGridMatrixMinNumberOfSquares = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enum values are compared by their underlying integers, so an undefined number differs from
    ''' every named member and is stored without complaint.
    ''' </summary>
    Public Property PinGridMatrixTheme As MatrixThemes
        Get
            Return _pinGridMatrixTheme
        End Get
        Set(ByVal Value As MatrixThemes)
            If Value <> _pinGridMatrixTheme Then
                _pinGridMatrixTheme = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPHistory As Integer
        Get
            Return _pinGridMIPHistory
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMIPHistory Then
                _pinGridMIPHistory = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Age values are not cross-checked, so a minimum age above the maximum age is accepted.
    ''' </summary>
    Public Property PinGridMIPMaxAge As Integer
        Get
            Return _pinGridMIPMaxAge
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMIPMaxAge Then
                _pinGridMIPMaxAge = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMinAge As Integer
        Get
            Return _pinGridMIPMinAge
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMIPMinAge Then
                _pinGridMIPMinAge = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMinLength As Integer
        Get
            Return _pinGridMIPMinLength
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMIPMinLength Then
                _pinGridMIPMinLength = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPComplexity As Integer
        Get
            Return _pinGridMIPComplexity
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMIPComplexity Then
                _pinGridMIPComplexity = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMaxAdjacencies As Integer
        Get
            Return _pinGridMIPMaxAdjacencies
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMIPMaxAdjacencies Then
                _pinGridMIPMaxAdjacencies = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its field and from the XML element it is read from; see the
    ''' field note.
    ''' </summary>
    Public Property PinGridMIPMaxCellUsageInstances As Integer
        Get
            Return _pinGridMIPMaxCellRepeats
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMIPMaxCellRepeats Then
                _pinGridMIPMaxCellRepeats = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridHASHLevel As Integer
        Get
            Return _pinGridHASHLevel
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridHASHLevel Then
                _pinGridHASHLevel = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The three message prefixes, for PIN grid, phrase and pass, each default to String.Empty on
    ''' parse and are independent of one another.
    ''' </summary>
    Public Property PinGridMessagePrefix As String
        Get
            Return _pinGridMessagePrefix
        End Get
        Set(ByVal Value As String)
            If Value <> _pinGridMessagePrefix Then
                _pinGridMessagePrefix = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMinNumberOfQuadrants As Integer
        Get
            Return _pinGridMIPMinNumberOfQuadrants
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMIPMinNumberOfQuadrants Then
                _pinGridMIPMinNumberOfQuadrants = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixFontSize As Integer
        Get
            Return _pinGridMatrixFontSize
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMatrixFontSize Then
                _pinGridMatrixFontSize = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The four quadrant colours are plain integers defaulting to 0; no colour conversion happens
    ''' here.
    ''' </summary>
    Public Property PinGridMatrixColourQ1 As Integer
        Get
            Return _pinGridMatrixColourQ1
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMatrixColourQ1 Then
                _pinGridMatrixColourQ1 = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ2 As Integer
        Get
            Return _pinGridMatrixColourQ2
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMatrixColourQ2 Then
                _pinGridMatrixColourQ2 = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ3 As Integer
        Get
            Return _pinGridMatrixColourQ3
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMatrixColourQ3 Then
                _pinGridMatrixColourQ3 = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ4 As Integer
        Get
            Return _pinGridMatrixColourQ4
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMatrixColourQ4 Then
                _pinGridMatrixColourQ4 = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The parse default is 250; no lower or upper bound is applied.
    ''' </summary>
    Public Property PinGridMatrixBitmapSizeDPI As Integer
        Get
            Return _pinGridMatrixBitmapSizeDPI
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinGridMatrixBitmapSizeDPI Then
                _pinGridMatrixBitmapSizeDPI = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixHTMLEmail As Boolean
        Get
            Return _pinGridMatrixHTMLEmail
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _pinGridMatrixHTMLEmail Then
                _pinGridMatrixHTMLEmail = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseMinNumberOfQuestions As Integer
        Get
            Return _pinPhraseMinNumberOfQuestions
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinPhraseMinNumberOfQuestions Then
                _pinPhraseMinNumberOfQuestions = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseMinAnswerLength As Integer
        Get
            Return _pinPhraseMinAnswerLength
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinPhraseMinAnswerLength Then
                _pinPhraseMinAnswerLength = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handled like the licence history: compared through Common.IsNestedArraySame, with the
    ''' caller's array stored by reference.
    ''' </summary>
    Public Property PinPhraseQuestions As String()
        Get
            Return _pinPhraseQuestions
        End Get
        Set(ByVal Value As String())
            If Not Common.IsNestedArraySame(Value, _pinPhraseQuestions) Then
                _pinPhraseQuestions = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseMessagePrefix As String
        Get
            Return _pinPhraseMessagePrefix
        End Get
        Set(ByVal Value As String)
            If Value <> _pinPhraseMessagePrefix Then
                _pinPhraseMessagePrefix = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseUseMultipleQuestionsPerLogin As Boolean
        Get
            Return _pinPhraseUseMultipleQuestionsPerLogin
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _pinPhraseUseMultipleQuestionsPerLogin Then
                _pinPhraseUseMultipleQuestionsPerLogin = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassMessagePrefix As String
        Get
            Return _pinPassMessagePrefix
        End Get
        Set(ByVal Value As String)
            If Value <> _pinPassMessagePrefix Then
                _pinPassMessagePrefix = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' PinPassMinLength and PinPassPINMinLength default to 6 and 4 on parse; the class does not
    ''' require one to exceed the other.
    ''' </summary>
    Public Property PinPassMinLength As Integer
        Get
            Return _pinPassMinLength
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinPassMinLength Then
                _pinPassMinLength = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINMinLength As Integer
        Get
            Return _pinPassPINMinLength
        End Get
        Set(ByVal Value As Integer)
            If Value <> _pinPassPINMinLength Then
                _pinPassPINMinLength = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINPosition As PinPositions
        Get
            Return _pinPassPINPosition
        End Get
        Set(ByVal Value As PinPositions)
            If Value <> _pinPassPINPosition Then
                _pinPassPINPosition = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassPINEnforced As Boolean
        Get
            Return _pinPassPINEnforced
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _pinPassPINEnforced Then
                _pinPassPINEnforced = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' At parse time this value is taken from YubiKeyOtpPinMinLength, with the PinPass PIN length
    ''' element also named in the call and 4 as the final default. After loading, the two properties
    ''' are separate, and setting one does not touch the other.
    ''' </summary>
    Public Property YubiKeyOtpPinMinLength As Integer
        Get
            Return _yubiKeyOtpPinMinLength
        End Get
        Set(ByVal Value As Integer)
            If Value <> _yubiKeyOtpPinMinLength Then
                _yubiKeyOtpPinMinLength = Value
                _Modified = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Read the same way as the length above, pairing YubiKeyOtpPinEnforced with PinPassPINEnforced
    ''' and defaulting to True.
    ''' </summary>
    Public Property YubiKeyOtpPinEnforced As Boolean
        Get
            Return _yubiKeyOtpPinEnforced
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _yubiKeyOtpPinEnforced Then
                _yubiKeyOtpPinEnforced = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to String.Empty on parse; stored as plain text with no URL check.
    ''' </summary>
    Public Property CloudConnectionPoint As String
        Get
            Return _cloudConnectionPoint
        End Get
        Set(ByVal Value As String)
            If Value <> _cloudConnectionPoint Then
                _cloudConnectionPoint = Value
                _Modified = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' The three app flags all default to False on parse and are independent of one another.
    ''' </summary>
    Public Property AppEnableBiometrics As Boolean
        Get
            Return _appEnableBiometrics
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _appEnableBiometrics Then
                _appEnableBiometrics = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AppOtpCopyPaste As Boolean
        Get
            Return _appOtpCopyPaste
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _appOtpCopyPaste Then
                _appOtpCopyPaste = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property AppTransactionValidation As Boolean
        Get
            Return _appTransactionValidation
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _appTransactionValidation Then
                _appTransactionValidation = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The logo URL and description default to String.Empty and are not validated.
    ''' </summary>
    Public Property AppLogoUrl As String
        Get
            Return _appLogoUrl
        End Get
        Set(ByVal Value As String)
            If Value <> _appLogoUrl Then
                _appLogoUrl = Value
                _Modified = True
            End If
        End Set
    End Property
    Public Property AppLogoDescription As String
        Get
            Return _appLogoDescription
        End Get
        Set(ByVal Value As String)
            If Value <> _appLogoDescription Then
                _appLogoDescription = Value
                _Modified = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Separate from AllowTokenDeviceChange; each has its own element and its own flag.
    ''' </summary>
    Public Property SspAllowTokenDeviceChange As Boolean
        Get
            Return _sspAllowTokenDeviceChange
        End Get
        Set(ByVal Value As Boolean)
            If Value <> _sspAllowTokenDeviceChange Then
                _sspAllowTokenDeviceChange = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The incoming value is the receiver of Equals, so callers must pass an instance and not
    ''' Nothing. Whether an object with equal content counts as unchanged depends on how
    ''' IdentityServerSettings defines Equals.
    ''' </summary>
    Public Property IdentityServerSettings As IdentityServerSettings
        Get
            Return _identityServerSettings
        End Get
        Set(ByVal Value As IdentityServerSettings)
            If Not Value.Equals(_identityServerSettings) Then
                _identityServerSettings = Value
                _Modified = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' The same rule as IdentityServerSettings: Value must be an instance, and change detection
    ''' rests on FidoSettings.Equals.
    ''' </summary>
    Public Property FidoSettings As FidoSettings
        Get
            Return _fidoSettings
        End Get
        Set(ByVal Value As FidoSettings)
            If Not Value.Equals(_fidoSettings) Then
                _fidoSettings = Value
                _Modified = True
            End If
        End Set
    End Property
#End Region

#Region "ConstructClass"
    ''' <summary>
    ''' XMLdata must not be Nothing, since Length is read on it. An empty string skips parsing
    ''' entirely, so every field keeps its type default: ToleranceLevel is 0 rather than the 1 that
    ''' parsing XML without that element would give, and PinPhraseQuestions is Nothing rather than a
    ''' one-entry array.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String)
        If XMLdata.Length > 0 Then
            ConvertXmlToProperties(XMLdata)
        Else
            ' Only the empty-input path starts with Modified True; a parsed blob starts False.
            _Modified = True
        End If
    End Sub
#End Region

#Region "ClassMethods"
    ''' <summary>
    ''' XPath expressions begin with //, so each picks the first matching element anywhere in the
    ''' document in document order. The /node() step selects that element's first child node,
    ''' normally its text, so an element with no content finds no node at all.
    ''' </summary>
    Private Sub ConvertXmlToProperties(ByVal XMLString As String)
        Dim sr As StringReader
        Dim doc As XmlDocument
        Dim node As XmlNode

        ' load the raw data into an XML document
        Try
            sr = New StringReader(XMLString)
            doc = New XmlDocument
            doc.Load(sr)
        Catch ex As Exception
            ' Any load failure, including malformed XML, is rethrown as ApplicationException
            ' carrying only the original message; the original exception is not attached.
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        ' parse the raw data
        If Not doc Is Nothing Then
            ' Most string fields take this Nothing default, but several use String.Empty; the
            ' stored difference does not show up in the setters' <> comparisons.
            Dim defaultString As String = Nothing

            ' The last argument of each call is the default for that field, and its type matches
            ' the field being filled.
            _schemaVersion = doc.SelectSingleNodeValue("//SchemaVersion/node()", 0)
            _toleranceLevel = doc.SelectSingleNodeValue("//ToleranceLevel/node()", 1)
            _tolerancePeriod = doc.SelectSingleNodeValue("//TolerancePeriod/node()", 3)
            _lockoutDuration = doc.SelectSingleNodeValue("//LockoutDuration/node()", 5)
            _lockoutThreshold = doc.SelectSingleNodeValue("//LockoutThreshold/node()", 3)
            _lockoutReset = doc.SelectSingleNodeValue("//LockoutReset/node()", 1)
            _allowResetMasterPassword = doc.SelectSingleNodeValue("//AllowResetMasterPassword/node()", False)
            _allowUnlockMasterAccount = doc.SelectSingleNodeValue("//AllowUnlockMasterAccount/node()", False)
            _unlockMasterAccountOnPasswordReset = doc.SelectSingleNodeValue("//UnlockMasterAccountOnPasswordReset/node()", False)
            _allowUpdateMobilePhoneNumber = doc.SelectSingleNodeValue("//AllowUpdateMobilePhoneNumber/node()", False)
            _allowTokenDeviceChange = doc.SelectSingleNodeValue("//AllowTokenDeviceChange/node()", False)
            ' This call passes two paths before the default, the second naming the OnlineVault
            ' element; how the pair is resolved lives inside SelectSingleNodeValue.
            _fenrirexServerCertificate = doc.SelectSingleNodeValue("//FenrirexServerCertificate/node()", "//OnlineVaultCertificate/node()", defaultString)
            _fenrirexServerTrustedRootCertificate = doc.SelectSingleNodeValue("//FenrirexServerTrustedRootCertificate/node()", "//OnlineVaultTrustedRootCertificate/node()", defaultString)
            _ADUsernameCustomAttribute = doc.SelectSingleNodeValue("//ADUsernameCustomAttribute/node()", defaultString)
            _randomiseAdPasswordEnforced = doc.SelectSingleNodeValue("//RandomiseAdPasswordEnforced/node()", False)
            _randomiseAdPasswordPeriod = doc.SelectSingleNodeValue("//RandomiseAdPasswordPeriod/node()", 0)
            ' The default is Date.MinValue, which a consumer can test for to tell that no run was
            ' recorded in the blob.
            _randomiseAdPasswordLastRun = doc.SelectSingleNodeValue("//RandomiseAdPasswordLastRun/node()", Date.MinValue)
            _GUIDAdministrators = doc.SelectSingleNodeValue("//GUIDAdministrators/node()", defaultString)
            _GUIDOperators = doc.SelectSingleNodeValue("//GUIDOperators/node()", defaultString)
            _GUIDServers = doc.SelectSingleNodeValue("//GUIDServers/node()", defaultString)
            _GUIDRadius = doc.SelectSingleNodeValue("//GUIDRadius/node()", defaultString)
            _GUIDADPassthrough = doc.SelectSingleNodeValue("//GUIDADPassthrough/node()", defaultString)
            _SMTPServer1 = doc.SelectSingleNodeValue("//SMTPServer1/node()", defaultString)
            _SMTPPort1 = doc.SelectSingleNodeValue("//SMTPPort1/node()", defaultString)
            _SMTPServer2 = doc.SelectSingleNodeValue("//SMTPServer2/node()", defaultString)
            _SMTPPort2 = doc.SelectSingleNodeValue("//SMTPPort2/node()", defaultString)
            _SMTPFromAddress = doc.SelectSingleNodeValue("//SMTPFromAddress/node()", String.Empty)
            _SMTPEnableSSL = doc.SelectSingleNodeValue("//SMTPEnableSSL/node()", False)
            _SMTPUseWindowsCredentials = doc.SelectSingleNodeValue("//SMTPUseWindowsCredentials/node()", False)
            _SMSSendLimit = doc.SelectSingleNodeValue("//SMSSendLimit/node()", 5)
            _SMSDefaultCountryCode = doc.SelectSingleNodeValue("//SMSDefaultCountryCode/node()", defaultString)
            _SSPURL = doc.SelectSingleNodeValue("//SSPURL/node()", defaultString)
            _realTimeTokenLifespan = doc.SelectSingleNodeValue("//RealTimeTokenLifespan/node()", 15)
            ' The second path names the AllowEmergencyOverride element, so blobs that use either
            ' element name reach this one field.
            _allowTemporaryAccessCode = doc.SelectSingleNodeValue("//AllowTemporaryAccessCode/node()", "//AllowEmergencyOverride/node()", False)
            _maxOverrideTime = doc.SelectSingleNodeValue("//MaxOverrideTime/node()", 0)
            _maxOverrideUses = doc.SelectSingleNodeValue("//MaxOverrideUses/node()", 0)
            _PasswordVaultEnabled = doc.SelectSingleNodeValue("//PasswordVaultEnabled/node()", False)
            _licenceXML = doc.SelectSingleNodeValue("//LicenceXML/node()", defaultString)
            _MFAlicenceXML = doc.SelectSingleNodeValue("//MfaLicenceXML/node()", defaultString)
            _PSMlicenceXML = doc.SelectSingleNodeValue("//PsmLicenceXML/node()", defaultString)
            ' Read before the history so the current code can be merged into that list below.
            _licenceRegistrationCode = doc.SelectSingleNodeValue("//LicenceRegistrationCode/node()", String.Empty)
            Try
                ' The repeated name matches child elements nested under a parent of the same name;
                ' every such child in the document is returned in document order, not only the
                ' first.
                Dim xmlNodeListHistory As XmlNodeList = doc.SelectNodes("//LicenceRegistrationCodeHistory/LicenceRegistrationCodeHistory")
                Dim licenceRegCodeHistory As List(Of String) = New List(Of String)

                ' get the values if there are history values stored
                If xmlNodeListHistory.Count > 0 Then
                    For Each historyNode As XmlNode In xmlNodeListHistory
                        licenceRegCodeHistory.Add(historyNode.InnerText)
                    Next
                End If

                ' make sure the currently used regCode is in the list (may not be if user create a new
                ' license file
                If Not String.IsNullOrEmpty(_licenceRegistrationCode) AndAlso Not licenceRegCodeHistory.Contains(_licenceRegistrationCode) Then
                    licenceRegCodeHistory.Insert(0, _licenceRegistrationCode)
                End If

                ' make sure there is at least one value in the array
                If licenceRegCodeHistory.Count = 0 Then
                    licenceRegCodeHistory.Add("Default")
                End If

                ' convert our list into an array
                _licenceRegistrationCodeHistory = licenceRegCodeHistory.ToArray()
            Catch ex As Exception
                ' Any failure in the history block discards everything gathered, including the
                ' current code, and falls back to the single entry Default.
                Dim defaultCode As List(Of String) = New List(Of String)
                defaultCode.Add("Default")
                _licenceRegistrationCodeHistory = defaultCode.ToArray()
            End Try
            _PPAlicenceXML = doc.SelectSingleNodeValue("//PPALicenceXML/node()", defaultString)
            _PPAlicenceRegistrationCode = doc.SelectSingleNodeValue("//PPALicenceRegistrationCode/node()", defaultString)
            _pinGridMatrixMinNumberOfSquares = doc.SelectSingleNodeValue("//PinGridMatrixMinNumberOfSquares/node()", 6)
            Try
                ' Numeric text such as 2 converts and is stored even if no theme has that number.
                ' Text such as abc makes CInt throw, which is caught and gives
                ' MatrixThemes.Default, and a missing element gives the same Default.
                node = doc.SelectSingleNode("//PinGridMatrixTheme/node()")
                If Not node Is Nothing Then
                    _pinGridMatrixTheme = CInt(node.Value)
                Else
                    _pinGridMatrixTheme = MatrixThemes.Default
                End If
            Catch ex As Exception
                _pinGridMatrixTheme = MatrixThemes.Default
            End Try
            _pinGridMIPHistory = doc.SelectSingleNodeValue("//PinGridMIPHistory/node()", 0)
            ' The PIN grid policy defaults are history 0, maximum age 42, minimum age 2, minimum
            ' length 6, complexity 15, maximum adjacencies 3 and maximum cell repeats 2; none is
            ' checked against the others at load.
            _pinGridMIPMaxAge = doc.SelectSingleNodeValue("//PinGridMIPMaxAge/node()", 42)
            _pinGridMIPMinAge = doc.SelectSingleNodeValue("//PinGridMIPMinAge/node()", 2)
            _pinGridMIPMinLength = doc.SelectSingleNodeValue("//PinGridMIPMinLength/node()", 6)
            _pinGridMIPComplexity = doc.SelectSingleNodeValue("//PinGridMIPComplexity/node()", 15)
            _pinGridMIPMaxAdjacencies = doc.SelectSingleNodeValue("//PinGridMIPMaxAdjacencies/node()", 3)
            _pinGridMIPMaxCellRepeats = doc.SelectSingleNodeValue("//PinGridMIPMaxCellRepeats/node()", 2)
            _pinGridMessagePrefix = doc.SelectSingleNodeValue("//PinGridMessagePrefix/node()", String.Empty)
            ' The hash level defaults to 4 and the minimum quadrant count to 1; neither is
            ' range-checked.
            _pinGridHASHLevel = doc.SelectSingleNodeValue("//PinGridHASHLevel/node()", 4)
            _pinGridMIPMinNumberOfQuadrants = doc.SelectSingleNodeValue("//PinGridMIPMinNumberOfQuadrants/node()", 1)
            _pinGridMatrixFontSize = doc.SelectSingleNodeValue("//PinGridMatrixFontSize/node()", 30)
            _pinGridMatrixColourQ1 = doc.SelectSingleNodeValue("//PinGridMatrixColourQ1/node()", 0)
            _pinGridMatrixColourQ2 = doc.SelectSingleNodeValue("//PinGridMatrixColourQ2/node()", 0)
            _pinGridMatrixColourQ3 = doc.SelectSingleNodeValue("//PinGridMatrixColourQ3/node()", 0)
            _pinGridMatrixColourQ4 = doc.SelectSingleNodeValue("//PinGridMatrixColourQ4/node()", 0)
            _pinGridMatrixBitmapSizeDPI = doc.SelectSingleNodeValue("//PinGridMatrixBitmapSizeDPI/node()", 250)
            ' This boolean defaults to True, unlike most flags here, so a blob lacking the element
            ' turns HTML email on.
            _pinGridMatrixHTMLEmail = doc.SelectSingleNodeValue("//PinGridMatrixHTMLEmail/node()", True)
            _pinPhraseMinNumberOfQuestions = doc.SelectSingleNodeValue("//PinPhraseMinNumberOfQuestions/node()", 1)
            _pinPhraseMinAnswerLength = doc.SelectSingleNodeValue("//PinPhraseMinAnswerLength/node()", 6)
            Try
                ' Question text comes from InnerText, so any markup nested inside a question
                ' element is flattened to its text.
                Dim xmlNodes As XmlNodeList = doc.SelectNodes("//PinPhraseQuestions/PinPhraseQuestions")
                Dim newStr As List(Of String) = New List(Of String)
                If xmlNodes.Count > 0 Then
                    For Each questionNode As XmlNode In xmlNodes
                        newStr.Add(questionNode.InnerText)
                    Next
                Else
                    ' With no stored questions a single default question is supplied, so the array
                    ' is never empty after a successful parse.
                    newStr.Add("your Codeword")
                End If
                _pinPhraseQuestions = newStr.ToArray
            Catch ex As Exception
                ' ReDim with upper bound 0 creates a one-element array, the same shape the
                ' no-questions branch produces.
                ReDim _pinPhraseQuestions(0)
                _pinPhraseQuestions(0) = "your Codeword"
            End Try
            _pinPhraseMessagePrefix = doc.SelectSingleNodeValue("//PinPhraseMessagePrefix/node()", String.Empty)
            _pinPhraseUseMultipleQuestionsPerLogin = doc.SelectSingleNodeValue("//PinPhraseUseMultipleQuestionsPerLogin/node()", False)
            _pinPassMessagePrefix = doc.SelectSingleNodeValue("//PinPassMessagePrefix/node()", String.Empty)
            _pinPassMinLength = doc.SelectSingleNodeValue("//PinPassMinLength/node()", 6)
            _pinPassPINMinLength = doc.SelectSingleNodeValue("//PinPassPINMinLength/node()", 4)
            Try
                ' The same pattern as the matrix theme: numeric text is cast into the enum, and a
                ' missing element or unconvertible text falls back to PinPositions.Start.
                node = doc.SelectSingleNode("//PinPassPINPosition/node()")
                If Not node Is Nothing Then
                    _pinPassPINPosition = CInt(node.Value)
                Else
                    _pinPassPINPosition = PinPositions.Start
                End If
            Catch ex As Exception
                _pinPassPINPosition = PinPositions.Start
            End Try
            ' Defaults to True when absent, like the HTML email flag.
            _pinPassPINEnforced = doc.SelectSingleNodeValue("//PinPassPINEnforced/node()", True)
            ' The default 4 matches the PinPass PIN length default above, so a blob lacking both
            ' elements gives the same minimum for both.
            _yubiKeyOtpPinMinLength = doc.SelectSingleNodeValue("//YubiKeyOtpPinMinLength/node()", "//PinPassPINMinLength/node()", 4)
            _yubiKeyOtpPinEnforced = doc.SelectSingleNodeValue("//YubiKeyOtpPinEnforced/node()", "//PinPassPINEnforced/node()", True)
            _cloudConnectionPoint = doc.SelectSingleNodeValue("//CloudConnectionPoint/node()", String.Empty)
            _appEnableBiometrics = doc.SelectSingleNodeValue("//AppEnableBiometrics/node()", False)
            _appOtpCopyPaste = doc.SelectSingleNodeValue("//AppOtpCopyPaste/node()", False)
            _appTransactionValidation = doc.SelectSingleNodeValue("//AppTransactionValidation/node()", False)
            _appLogoUrl = doc.SelectSingleNodeValue("//AppLogoUrl/node()", String.Empty)
            _appLogoDescription = doc.SelectSingleNodeValue("//AppLogoDescription/node()", String.Empty)
            _sspAllowTokenDeviceChange = doc.SelectSingleNodeValue("//SspAllowTokenDeviceChange/node()", False)
            ' this may well be null if settings are the default ones i.e. xml is empty
            Try
                ' The element's first child holds JSON text, which Newtonsoft deserializes into
                ' the settings object. A missing element and a deserialization error both leave
                ' the field Nothing, so code reading IdentityServerSettings must allow for
                ' Nothing.
                node = doc.SelectSingleNode("//IdentityServerSettings/node()")
                If Not node Is Nothing Then
                    _identityServerSettings = JsonConvert.DeserializeObject(Of IdentityServerSettings)(node.Value)
                Else
                    _identityServerSettings = Nothing
                End If
            Catch ex As Exception
                _identityServerSettings = Nothing
            End Try
            Try
                ' Handled like the identity server settings: JSON text becomes the object, and
                ' absence or any error leaves Nothing.
                node = doc.SelectSingleNode("//FidoSettings/node()")
                If Not node Is Nothing Then
                    _fidoSettings = JsonConvert.DeserializeObject(Of FidoSettings)(node.Value)
                Else
                    _fidoSettings = Nothing
                End If
            Catch ex As Exception
                _fidoSettings = Nothing
            End Try
        End If
    End Sub
#End Region

End Class
