' Holds the global settings as typed private fields, fills them from an XML string and exposes
' each one through a read/write property. The constructor passes a non-empty string to
' ConvertXMLtoProperties. For an empty string it skips parsing, leaves every field at its type
' default and sets the dirty flag. Parsing finds each setting by element name anywhere in the
' document and converts the value of that element's first child node. A missing element or a
' failed conversion either gives a fixed default or leaves the field as it was, depending on the
' setting. Parsing writes fields directly, so a freshly loaded object reports Modified as False.
' Each property setter raises Modified only when the new value differs from the stored one.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Fenrirex.Core

''' <summary>
''' An XML Blob for storing Global settings
''' </summary>
Public Class XMLBlobGlobalSettings

#Region "Variables"

    ''' <summary>
    ''' Stays 0 when the document has no SchemaVersion element or its text cannot be converted with
    ''' CInt.
    ''' </summary>
    Private _schemaVersion As Integer

    'Account Policies
    'HIPS Settings
    Private _toleranceLevel As Integer
    ''' <summary>
    ''' Both tolerance values get a fixed default while loading (1 for the level, 3 for the period)
    ''' when their element is missing or not an integer.
    ''' </summary>
    Private _tolerancePeriod As Integer
    'Lockout Settings
    Private _lockoutDuration As Integer
    ''' <summary>
    ''' Lockout defaults applied during loading are 5 for the duration, 3 for the threshold and 1
    ''' for the reset value.
    ''' </summary>
    Private _lockoutThreshold As Integer
    Private _lockoutReset As Integer

    'Master Account Settings
    Private _allowResetMasterPassword As Boolean
    ''' <summary>
    ''' The three master-account switches all load as False unless their element holds text that
    ''' CBool accepts as True.
    ''' </summary>
    Private _allowUnlockMasterAccount As Boolean
    Private _unlockMasterAccountOnPasswordReset As Boolean

    'User Profile Modification Settings
    Private _allowUpdateMobilePhoneNumber As Boolean
    ''' <summary>
    ''' Loaded with CBool and defaulting to False, like the phone-number switch above.
    ''' </summary>
    Private _allowTokenDeviceChange As Boolean

    'SSL Certificates
    Private _fenrirexServerCertificate As String
    ''' <summary>
    ''' Held as the raw text of the element. When neither the current nor the fallback element name
    ''' is present, it stays Nothing, as the server certificate field does.
    ''' </summary>
    Private _fenrirexServerTrustedRootCertificate As String

    'Account Settings
    Private _ADUsernameCustomAttribute As String

    'Account Lifecycle
    Private _randomiseAdPasswordEnforced As Boolean
    ''' <summary>
    ''' Loads as 0 when its element is missing or not an integer.
    ''' </summary>
    Private _randomiseAdPasswordPeriod As Integer
    ''' <summary>
    ''' Starts as DateTime.MinValue, the Date default. It keeps that value whenever the
    ''' RandomiseAdPasswordLastRun element is missing or Core.Common.GetDateFromString throws.
    ''' </summary>
    Private _randomiseAdPasswordLastRun As DateTime

    'Secure Group GUIDs
    Private _GUIDAdministrators As String
    ''' <summary>
    ''' Each group GUID is kept exactly as the element's text, with no format check. A missing
    ''' element leaves the field Nothing.
    ''' </summary>
    Private _GUIDOperators As String
    Private _GUIDServers As String
    Private _GUIDRadius As String
    Private _GUIDADPassthrough As String

    'SMTP Server Settings
    Private _SMTPServer1 As String
    ''' <summary>
    ''' Ports are held as strings, not integers, so neither loading nor the setters check that they
    ''' are numeric. A value such as "25a" is stored unchanged.
    ''' </summary>
    Private _SMTPPort1 As String
    Private _SMTPServer2 As String
    Private _SMTPPort2 As String
    ''' <summary>
    ''' The only SMTP string with a loading fallback: String.Empty when the element is missing.
    ''' </summary>
    Private _SMTPFromAddress As String
    Private _SMTPEnableSSL As Boolean
    ''' <summary>
    ''' Both SMTP switches load as False when absent or unreadable.
    ''' </summary>
    Private _SMTPUseWindowsCredentials As Boolean

    'SMS Server Settings
    Private _SMSSendLimit As Integer
    ''' <summary>
    ''' No default is substituted, so this stays Nothing when the element is absent.
    ''' </summary>
    Private _SMSDefaultCountryCode As String

    'SSP Settings
    Private _SSPURL As String

    'Advanced Tokens
    Private _realTimeTokenLifespan As Integer

    'PasswordVault
    Private _allowEmergencyOverride As Boolean
    ''' <summary>
    ''' These PasswordVault values have no fallback branch. A missing or unconvertible element
    ''' leaves them at 0 or False.
    ''' </summary>
    Private _maxOverrideTime As Integer
    Private _maxOverrideUses As Integer
    Private _PasswordVaultEnabled As Boolean

    'Licensing
    Dim _licenceXML As String
    ''' <summary>
    ''' Class-level Dim declares a Private field. This field is set only while parsing, to the
    ''' element text or String.Empty, and is then used to put the current code at the front of the
    ''' history array.
    ''' </summary>
    Dim _licenceRegistrationCode As String
    ''' <summary>
    ''' After parsing this array always has at least one entry, "Default" when nothing else is
    ''' known. After an empty-string construction it is Nothing.
    ''' </summary>
    Dim _licenceRegistrationCodeHistory() As String
    Dim _PPAlicenceXML As String
    ''' <summary>
    ''' Stays Nothing when its element is absent. Its companion licence XML field behaves the same
    ''' way.
    ''' </summary>
    Dim _PPAlicenceRegistrationCode As String

    'Grid Matrix
    Private _pinGridMatrixMinNumberOfSquares As Integer
    ''' <summary>
    ''' Cast straight from an integer. CType on an enum does not check range, so a number that
    ''' matches no MatrixThemes member is still stored.
    ''' </summary>
    Private _pinGridMatrixTheme As MatrixThemes
    'MIP Controls
    Private _pinGridMIPHistory As Integer
    ''' <summary>
    ''' Unlike its MIP neighbours it has no loading default: absent or non-numeric text leaves 0.
    ''' </summary>
    Private _pinGridMIPMaxAge As Integer
    Private _pinGridMIPMinAge As Integer
    Private _pinGridMIPMinLength As Integer
    Private _pinGridMIPComplexity As Integer
    Private _pinGridMIPMaxAdjacencies As Integer
    ''' <summary>
    ''' Loaded from the PinGridMIPMaxCellRepeats element but exposed through the
    ''' PinGridMIPMaxCellUsageInstances property, so the XML name and the property name differ.
    ''' </summary>
    Private _pinGridMIPMaxCellRepeats As Integer
    'HASH Controls
    Private _pinGridHASHLevel As Integer
    'Messaging
    Private _pinGridMessagePrefix As String
    'Advanced Grid Matrix Settings
    Private _PinGridMIPMinNumberOfQuadrants As Integer
    ''' <summary>
    ''' Loading defaults: 1 for the quadrant minimum, 30 for the font size, 0 for each of the four
    ''' colours, 250 for the bitmap DPI and True for the HTML email switch.
    ''' </summary>
    Private _pinGridMatrixFontSize As Integer
    Private _pinGridMatrixColourQ1 As Integer
    Private _pinGridMatrixColourQ2 As Integer
    Private _pinGridMatrixColourQ3 As Integer
    Private _pinGridMatrixColourQ4 As Integer
    Private _pinGridMatrixBitmapSizeDPI As Integer
    Private _pinGridMatrixHTMLEmail As Boolean

    'Phrase Book
    Private _pinPhraseMinNumberOfQuestions As Integer
    ''' <summary>
    ''' Loading defaults: 1 question and an answer length of 6.
    ''' </summary>
    Private _pinPhraseMinAnswerLength As Integer
    ''' <summary>
    ''' After parsing this holds at least one question. With no PinPhraseQuestions entries it holds
    ''' the single entry "your Codeword".
    ''' </summary>
    Private _pinPhraseQuestions() As String
    Private _pinPhraseMessagePrefix As String
    ''' <summary>
    ''' Loads as False unless the element's text converts to True.
    ''' </summary>
    Private _pinPhraseUseMultipleQuestionsPerLogin As Boolean

    'PinPass
    Private _pinPassMessagePrefix As String
    ''' <summary>
    ''' Loading defaults: 6 for the overall length and 4 for the PIN part.
    ''' </summary>
    Private _pinPassMinLength As Integer
    Private _pinPassPINMinLength As Integer
    ''' <summary>
    ''' Cast from an integer without range checking, the same as the matrix theme. It falls back to
    ''' FourthOfFour only when the element is missing or not numeric.
    ''' </summary>
    Private _pinPassPINPosition As PINPositions
    ''' <summary>
    ''' One of the few Booleans that load as True when their element is absent.
    ''' </summary>
    Private _pinPassPINEnforced As Boolean


    ''' <summary>
    ''' Dirty flag, False by default. An empty-string construction or any setter call that changes a
    ''' value sets it to True. Parsing never sets it.
    ''' </summary>
    Private _Modified As Boolean

#End Region

#Region "Properties"

    ''' <summary>
    ''' Unlike every other setter, this one assigns without comparing first, so callers can lower
    ''' the flag back to False as well as raise it.
    ''' </summary>
    Public Property Modified() As Boolean
        Get
            Return _Modified
        End Get
        Set(ByVal Value As Boolean)
            _Modified = Value
        End Set
    End Property

    ''' <summary>
    ''' Every setter below follows the same pattern: compare with the stored value, and only when
    ''' they differ store it and set _Modified. Assigning an equal value leaves the flag alone.
    ''' </summary>
    Public Property SchemaVersion() As Integer
        Get
            Return _schemaVersion
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _schemaVersion Then
                _schemaVersion = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from the ToleranceLevel element. It is 1 when the element is absent, empty or its
    ''' text fails CInt.
    ''' </summary>
    Public Property ToleranceLevel() As Integer
        Get
            Return _toleranceLevel
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _toleranceLevel Then
                _toleranceLevel = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from TolerancePeriod, with 3 as the fallback for a missing or non-integer value.
    ''' </summary>
    Public Property TolerancePeriod() As Integer
        Get
            Return _tolerancePeriod
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _tolerancePeriod Then
                _tolerancePeriod = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from LockoutDuration, with 5 as the fallback.
    ''' </summary>
    Public Property LockoutDuration() As Integer
        Get
            Return _lockoutDuration
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _lockoutDuration Then
                _lockoutDuration = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from LockoutThreshold, with 3 as the fallback.
    ''' </summary>
    Public Property LockoutThreshold() As Integer
        Get
            Return _lockoutThreshold
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _lockoutThreshold Then
                _lockoutThreshold = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from LockoutReset, with 1 as the fallback.
    ''' </summary>
    Public Property LockoutReset() As Integer
        Get
            Return _lockoutReset
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _lockoutReset Then
                _lockoutReset = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with CBool. CBool accepts "True" and "False" in any case, and numeric text ("0" is
    ''' False, any other number is True). Other text, such as "yes", throws; the error is caught and
    ''' the field becomes False.
    ''' </summary>
    Public Property AllowResetMasterPassword() As Boolean
        Get
            Return _allowResetMasterPassword
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _allowResetMasterPassword Then
                _allowResetMasterPassword = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as False when absent or unreadable.
    ''' </summary>
    Public Property AllowUnlockMasterAccount() As Boolean
        Get
            Return _allowUnlockMasterAccount
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _allowUnlockMasterAccount Then
                _allowUnlockMasterAccount = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as False when absent or unreadable.
    ''' </summary>
    Public Property UnlockMasterAccountOnPasswordReset() As Boolean
        Get
            Return _unlockMasterAccountOnPasswordReset
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _unlockMasterAccountOnPasswordReset Then
                _unlockMasterAccountOnPasswordReset = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as False when absent or unreadable.
    ''' </summary>
    Public Property AllowTokenDeviceChange() As Boolean
        Get
            Return _allowTokenDeviceChange
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _allowTokenDeviceChange Then
                _allowTokenDeviceChange = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as False when absent or unreadable.
    ''' </summary>
    Public Property AllowUpdateMobilePhoneNumber() As Boolean
        Get
            Return _allowUpdateMobilePhoneNumber
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _allowUpdateMobilePhoneNumber Then
                _allowUpdateMobilePhoneNumber = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' VB's = on strings treats Nothing and "" as equal. Assigning "" while the field is Nothing,
    ''' or the reverse, therefore neither stores the value nor sets Modified. This holds for every
    ''' String property here.
    ''' </summary>
    Public Property FenrirexServerCertificate() As String
        Get
            Return _fenrirexServerCertificate
        End Get
        Set(ByVal Value As String)
            If Not Value = _fenrirexServerCertificate Then
                _fenrirexServerCertificate = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from its current element name first and from OnlineVaultTrustedRootCertificate only
    ''' when that name is missing.
    ''' </summary>
    Public Property FenrirexServerTrustedRootCertificate() As String
        Get
            Return _fenrirexServerTrustedRootCertificate
        End Get
        Set(ByVal Value As String)
            If Not Value = _fenrirexServerTrustedRootCertificate Then
                _fenrirexServerTrustedRootCertificate = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Left Nothing when the ADUsernameCustomAttribute element is absent; no default string is
    ''' substituted.
    ''' </summary>
    Public Property ADUsernameCustomAttribute() As String
        Get
            Return _ADUsernameCustomAttribute
        End Get
        Set(ByVal Value As String)
            If Not Value = _ADUsernameCustomAttribute Then
                _ADUsernameCustomAttribute = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as False when absent or unreadable.
    ''' </summary>
    Public Property RandomiseAdPasswordEnforced() As Boolean
        Get
            Return _randomiseAdPasswordEnforced
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _randomiseAdPasswordEnforced Then
                _randomiseAdPasswordEnforced = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as 0 when absent or non-numeric.
    ''' </summary>
    Public Property RandomiseAdPasswordPeriod() As Integer
        Get
            Return _randomiseAdPasswordPeriod
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _randomiseAdPasswordPeriod Then
                _randomiseAdPasswordPeriod = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date comparison with = looks only at ticks. A value that differs only in DateTimeKind counts
    ''' as equal and leaves both the field and Modified unchanged.
    ''' </summary>
    Public Property RandomiseAdPasswordLastRun() As DateTime
        Get
            Return _randomiseAdPasswordLastRun
        End Get
        Set(ByVal Value As DateTime)
            If Not Value = _randomiseAdPasswordLastRun Then
                _randomiseAdPasswordLastRun = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Left Nothing when the GUIDAdministrators element is missing.
    ''' </summary>
    Public Property GUIDAdministrators() As String
        Get
            Return _GUIDAdministrators
        End Get
        Set(ByVal Value As String)
            If Not Value = _GUIDAdministrators Then
                _GUIDAdministrators = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Left Nothing when the GUIDOperators element is missing.
    ''' </summary>
    Public Property GUIDOperators() As String
        Get
            Return _GUIDOperators
        End Get
        Set(ByVal Value As String)
            If Not Value = _GUIDOperators Then
                _GUIDOperators = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Left Nothing when the GUIDServers element is missing.
    ''' </summary>
    Public Property GUIDServers() As String
        Get
            Return _GUIDServers
        End Get
        Set(ByVal Value As String)
            If Not Value = _GUIDServers Then
                _GUIDServers = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Left Nothing when the GUIDRadius element is missing.
    ''' </summary>
    Public Property GUIDRadius() As String
        Get
            Return _GUIDRadius
        End Get
        Set(ByVal Value As String)
            If Not Value = _GUIDRadius Then
                _GUIDRadius = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Left Nothing when the GUIDADPassthrough element is missing.
    ''' </summary>
    Public Property GUIDADPassthrough() As String
        Get
            Return _GUIDADPassthrough
        End Get
        Set(ByVal Value As String)
            If Not Value = _GUIDADPassthrough Then
                _GUIDADPassthrough = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' No loading default, so Nothing when the element is absent.
    ''' </summary>
    Public Property SMTPServer1() As String
        Get
            Return _SMTPServer1
        End Get
        Set(ByVal Value As String)
            If Not Value = _SMTPServer1 Then
                _SMTPServer1 = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Text only: the setter compares strings, so "025" and "25" count as different values and the
    ''' change sets Modified.
    ''' </summary>
    Public Property SMTPPort1() As String
        Get
            Return _SMTPPort1
        End Get
        Set(ByVal Value As String)
            If Not Value = _SMTPPort1 Then
                _SMTPPort1 = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' No loading default, so Nothing when the element is absent.
    ''' </summary>
    Public Property SMTPServer2() As String
        Get
            Return _SMTPServer2
        End Get
        Set(ByVal Value As String)
            If Not Value = _SMTPServer2 Then
                _SMTPServer2 = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held as a string like the first port, with no numeric check.
    ''' </summary>
    Public Property SMTPPort2() As String
        Get
            Return _SMTPPort2
        End Get
        Set(ByVal Value As String)
            If Not Value = _SMTPPort2 Then
                _SMTPPort2 = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' After parsing this is never Nothing, because a missing element gives String.Empty.
    ''' </summary>
    Public Property SMTPFromAddress() As String
        Get
            Return _SMTPFromAddress
        End Get
        Set(ByVal Value As String)
            If Not Value = _SMTPFromAddress Then
                _SMTPFromAddress = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as False when absent or unreadable.
    ''' </summary>
    Public Property SMTPEnableSSL() As Boolean
        Get
            Return _SMTPEnableSSL
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _SMTPEnableSSL Then
                _SMTPEnableSSL = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as False when absent or unreadable.
    ''' </summary>
    Public Property SMTPUseWindowsCredentials() As Boolean
        Get
            Return _SMTPUseWindowsCredentials
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _SMTPUseWindowsCredentials Then
                _SMTPUseWindowsCredentials = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from SMSSendLimit, with 5 as the fallback.
    ''' </summary>
    Public Property SMSSendLimit() As Integer
        Get
            Return _SMSSendLimit
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _SMSSendLimit Then
                _SMSSendLimit = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing when the element is absent.
    ''' </summary>
    Public Property SMSDefaultCountryCode() As String
        Get
            Return _SMSDefaultCountryCode
        End Get
        Set(ByVal Value As String)
            If Not Value = _SMSDefaultCountryCode Then
                _SMSDefaultCountryCode = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing when the element is absent; the text is not checked as a URL.
    ''' </summary>
    Public Property SSPURL() As String
        Get
            Return _SSPURL
        End Get
        Set(ByVal Value As String)
            If Not Value = _SSPURL Then
                _SSPURL = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded from RealTimeTokenLifespan, with 15 as the fallback.
    ''' </summary>
    Public Property RealTimeTokenLifespan() As Integer
        Get
            Return _realTimeTokenLifespan
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _realTimeTokenLifespan Then
                _realTimeTokenLifespan = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' No loading default: absent or unreadable text leaves False.
    ''' </summary>
    Public Property AllowEmergencyOverride() As Boolean
        Get
            Return _allowEmergencyOverride
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _allowEmergencyOverride Then
                _allowEmergencyOverride = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' No loading default: absent or non-numeric text leaves 0.
    ''' </summary>
    Public Property MaxOverrideTime() As Integer
        Get
            Return _maxOverrideTime
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _maxOverrideTime Then
                _maxOverrideTime = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' No loading default: absent or unreadable text leaves False.
    ''' </summary>
    Public Property PasswordVaultEnabled() As Boolean
        Get
            Return _PasswordVaultEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _PasswordVaultEnabled Then
                _PasswordVaultEnabled = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' No loading default: absent or non-numeric text leaves 0.
    ''' </summary>
    Public Property MaxOverrideUses() As Integer
        Get
            Return _maxOverrideUses
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _maxOverrideUses Then
                _maxOverrideUses = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The stored value is the Value of the element's first child. Licence markup must therefore
    ''' sit in the element as escaped text or CDATA. If it sits there as child elements, that first
    ''' child is an element whose Value is Nothing, and this property becomes Nothing.
    ''' </summary>
    Public Property LicenceXML() As String
        Get
            Return _licenceXML
        End Get
        Set(ByVal Value As String)
            If Not Value = _licenceXML Then
                _licenceXML = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The change check is left to Common.IsNestedArraySame. The getter returns the stored array
    ''' itself, so editing its elements changes this object without setting Modified.
    ''' </summary>
    Public Property LicenceRegistrationCodeHistory() As String()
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

    ''' <summary>
    ''' Read the same way as LicenceXML, from the first child node of PPALicenceXML, with no
    ''' default.
    ''' </summary>
    Public Property PPALicenceXML() As String
        Get
            Return _PPAlicenceXML
        End Get
        Set(ByVal Value As String)
            If Not Value = _PPAlicenceXML Then
                _PPAlicenceXML = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing when the PPALicenceRegistrationCode element is absent.
    ''' </summary>
    Public Property PPALicenceRegistrationCode() As String
        Get
            Return _PPAlicenceRegistrationCode
        End Get
        Set(ByVal Value As String)
            If Not Value = _PPAlicenceRegistrationCode Then
                _PPAlicenceRegistrationCode = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 6 as the fallback.
    ''' </summary>
    Public Property PinGridMatrixMinNumberOfSquares() As Integer
        Get
            Return _pinGridMatrixMinNumberOfSquares
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMatrixMinNumberOfSquares Then
                _pinGridMatrixMinNumberOfSquares = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enum values compare by their underlying integer. The loading fallback is
    ''' MatrixThemes.Greyscale.
    ''' </summary>
    Public Property PinGridMatrixTheme() As MatrixThemes
        Get
            Return _pinGridMatrixTheme
        End Get
        Set(ByVal Value As MatrixThemes)
            If Not Value = _pinGridMatrixTheme Then
                _pinGridMatrixTheme = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The only MIP value with no loading default, so it is 0 when absent.
    ''' </summary>
    Public Property PinGridMIPHistory() As Integer
        Get
            Return _pinGridMIPHistory
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMIPHistory Then
                _pinGridMIPHistory = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 42 as the fallback.
    ''' </summary>
    Public Property PinGridMIPMaxAge() As Integer
        Get
            Return _pinGridMIPMaxAge
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMIPMaxAge Then
                _pinGridMIPMaxAge = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 2 as the fallback.
    ''' </summary>
    Public Property PinGridMIPMinAge() As Integer
        Get
            Return _pinGridMIPMinAge
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMIPMinAge Then
                _pinGridMIPMinAge = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 6 as the fallback.
    ''' </summary>
    Public Property PinGridMIPMinLength() As Integer
        Get
            Return _pinGridMIPMinLength
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMIPMinLength Then
                _pinGridMIPMinLength = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 15 as the fallback.
    ''' </summary>
    Public Property PinGridMIPComplexity() As Integer
        Get
            Return _pinGridMIPComplexity
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMIPComplexity Then
                _pinGridMIPComplexity = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 3 as the fallback.
    ''' </summary>
    Public Property PinGridMIPMaxAdjacencies() As Integer
        Get
            Return _pinGridMIPMaxAdjacencies
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMIPMaxAdjacencies Then
                _pinGridMIPMaxAdjacencies = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Backed by _pinGridMIPMaxCellRepeats and read from the PinGridMIPMaxCellRepeats element, with
    ''' 2 as the fallback.
    ''' </summary>
    Public Property PinGridMIPMaxCellUsageInstances() As Integer
        Get
            Return _pinGridMIPMaxCellRepeats
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMIPMaxCellRepeats Then
                _pinGridMIPMaxCellRepeats = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 4 as the fallback.
    ''' </summary>
    Public Property PinGridHASHLevel() As Integer
        Get
            Return _pinGridHASHLevel
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridHASHLevel Then
                _pinGridHASHLevel = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as "" rather than Nothing when absent. An empty element &lt;PinGridMessagePrefix/&gt;
    ''' also gives "", because it has no child node.
    ''' </summary>
    Public Property PinGridMessagePrefix() As String
        Get
            Return _pinGridMessagePrefix
        End Get
        Set(ByVal Value As String)
            If Not Value = _pinGridMessagePrefix Then
                _pinGridMessagePrefix = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 1 as the fallback.
    ''' </summary>
    Public Property PinGridMIPMinNumberOfQuadrants() As Integer
        Get
            Return _PinGridMIPMinNumberOfQuadrants
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _PinGridMIPMinNumberOfQuadrants Then
                _PinGridMIPMinNumberOfQuadrants = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 30 as the fallback.
    ''' </summary>
    Public Property PinGridMatrixFontSize() As Integer
        Get
            Return _pinGridMatrixFontSize
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMatrixFontSize Then
                _pinGridMatrixFontSize = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each of the four quadrant colours is a plain Integer with 0 as its loading fallback; no
    ''' colour conversion happens in this class.
    ''' </summary>
    Public Property PinGridMatrixColourQ1() As Integer
        Get
            Return _pinGridMatrixColourQ1
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMatrixColourQ1 Then
                _pinGridMatrixColourQ1 = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ2() As Integer
        Get
            Return _pinGridMatrixColourQ2
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMatrixColourQ2 Then
                _pinGridMatrixColourQ2 = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ3() As Integer
        Get
            Return _pinGridMatrixColourQ3
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMatrixColourQ3 Then
                _pinGridMatrixColourQ3 = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixColourQ4() As Integer
        Get
            Return _pinGridMatrixColourQ4
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMatrixColourQ4 Then
                _pinGridMatrixColourQ4 = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 250 as the fallback.
    ''' </summary>
    Public Property PinGridMatrixBitmapSizeDPI() As Integer
        Get
            Return _pinGridMatrixBitmapSizeDPI
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinGridMatrixBitmapSizeDPI Then
                _pinGridMatrixBitmapSizeDPI = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as True when the element is absent or its text fails CBool.
    ''' </summary>
    Public Property PinGridMatrixHTMLEmail() As Boolean
        Get
            Return _pinGridMatrixHTMLEmail
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _pinGridMatrixHTMLEmail Then
                _pinGridMatrixHTMLEmail = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 1 as the fallback.
    ''' </summary>
    Public Property PinPhraseMinNumberOfQuestions() As Integer
        Get
            Return _pinPhraseMinNumberOfQuestions
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinPhraseMinNumberOfQuestions Then
                _pinPhraseMinNumberOfQuestions = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 6 as the fallback.
    ''' </summary>
    Public Property PinPhraseMinAnswerLength() As Integer
        Get
            Return _pinPhraseMinAnswerLength
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinPhraseMinAnswerLength Then
                _pinPhraseMinAnswerLength = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same array comparison as the licence history, and its getter also returns the
    ''' stored array itself. After parsing it holds at least one entry.
    ''' </summary>
    Public Property PinPhraseQuestions() As String()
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

    ''' <summary>
    ''' Loads as String.Empty when absent.
    ''' </summary>
    Public Property PinPhraseMessagePrefix() As String
        Get
            Return _pinPhraseMessagePrefix
        End Get
        Set(ByVal Value As String)
            If Not Value = _pinPhraseMessagePrefix Then
                _pinPhraseMessagePrefix = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as False when absent or unreadable.
    ''' </summary>
    Public Property PinPhraseUseMultipleQuestionsPerLogin() As Boolean
        Get
            Return _pinPhraseUseMultipleQuestionsPerLogin
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _pinPhraseUseMultipleQuestionsPerLogin Then
                _pinPhraseUseMultipleQuestionsPerLogin = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as String.Empty when absent.
    ''' </summary>
    Public Property PinPassMessagePrefix() As String
        Get
            Return _pinPassMessagePrefix
        End Get
        Set(ByVal Value As String)
            If Not Value = _pinPassMessagePrefix Then
                _pinPassMessagePrefix = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 6 as the fallback.
    ''' </summary>
    Public Property PinPassMinLength() As Integer
        Get
            Return _pinPassMinLength
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinPassMinLength Then
                _pinPassMinLength = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loaded with 4 as the fallback.
    ''' </summary>
    Public Property PinPassPINMinLength() As Integer
        Get
            Return _pinPassPINMinLength
        End Get
        Set(ByVal Value As Integer)
            If Not Value = _pinPassPINMinLength Then
                _pinPassPINMinLength = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Enum compared by its underlying integer. The loading fallback is PINPositions.FourthOfFour.
    ''' </summary>
    Public Property PinPassPINPosition() As PINPositions
        Get
            Return _pinPassPINPosition
        End Get
        Set(ByVal Value As PINPositions)
            If Not Value = _pinPassPINPosition Then
                _pinPassPINPosition = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Loads as True when absent or unreadable.
    ''' </summary>
    Public Property PinPassPINEnforced() As Boolean
        Get
            Return _pinPassPINEnforced
        End Get
        Set(ByVal Value As Boolean)
            If Not Value = _pinPassPINEnforced Then
                _pinPassPINEnforced = Value
                _Modified = True
            End If
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' A non-empty string is parsed. An empty one skips parsing, leaves every field at its type
    ''' default (0, False, Nothing, DateTime.MinValue) and marks the object modified. Passing
    ''' Nothing raises NullReferenceException on the Length check. Malformed XML surfaces as the
    ''' ApplicationException thrown while parsing.
    ''' </summary>
    Public Sub New(ByVal XMLdata As String)
        If XMLdata.Length > 0 Then
            ConvertXMLtoProperties(XMLdata)
        Else
            ' This is the only place construction raises the flag. An object built from XML starts
            ' with Modified as False, even when defaults were filled in.
            _Modified = True
        End If
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Parses the string once, then fills each setting in its own Try block, so a missing element
    ''' or bad value affects only that setting. Each lookup has the form //Name/node(): the first
    ''' element called Name anywhere in the document, then its first child node. For
    ''' &lt;Name&gt;5&lt;/Name&gt; that child is the text node "5". An empty element &lt;Name/&gt;
    ''' has no child, so the default branch runs.
    ''' </summary>
    Private Sub ConvertXMLtoProperties(ByVal XMLString As String)

        'Create and load the xml document
        Dim myStringReader As StringReader
        Dim myXMLDocument As XmlDocument
        Try
            myStringReader = New StringReader(XMLString)
            myXMLDocument = New XmlDocument
            ' XmlDocument.Load reads the whole string at once. Text with no root element, or with
            ' unclosed tags, fails here before any field is touched.
            myXMLDocument.Load(myStringReader)
        Catch ex As Exception
            ' Only the original message text is carried into the new ApplicationException; the
            ' original exception is not attached as its inner exception.
            Throw New ApplicationException("Error processing XML properties: " & ex.Message)
        End Try

        If myXMLDocument Is Nothing Then Exit Sub

        Dim myNode As XmlNode
        ' myNode is reassigned at the start of each block that uses it, so one block's lookup
        ' never feeds the next block's value.
        Dim myNodeList As XmlNodeList

        Try
            myNode = myXMLDocument.SelectSingleNode("//SchemaVersion/node()")
            If Not myNode Is Nothing Then
                ' CInt rounds fractional text to the nearest integer, with ties going to the even
                ' one: "2.5" gives 2 and "3.5" gives 4. Text that is not a number throws
                ' InvalidCastException, which the catch below turns into 0.
                _schemaVersion = CInt(myNode.Value)
            Else
                _schemaVersion = 0
            End If
        Catch ex As Exception
            ' Catch branches assign the same default as the missing-element branch, so absent
            ' values and unreadable values end up alike wherever both branches exist.
            _schemaVersion = 0
        End Try

        'Account Policies
        Try
            'HIPS User Settings
            myNode = myXMLDocument.SelectSingleNode("//ToleranceLevel/node()")
            If Not myNode Is Nothing Then
                ' A value outside Integer range, such as "3000000000", raises OverflowException,
                ' and the catch turns it into the default 1.
                _toleranceLevel = CInt(myNode.Value)
            Else
                _toleranceLevel = 1
            End If
        Catch ex As Exception
            _toleranceLevel = 1
        End Try
        Try
            'HIPS User Settings
            myNode = myXMLDocument.SelectSingleNode("//TolerancePeriod/node()")
            If Not myNode Is Nothing Then
                _tolerancePeriod = CInt(myNode.Value)
            Else
                _tolerancePeriod = 3
            End If
        Catch ex As Exception
            _tolerancePeriod = 3
        End Try

        Try
            'Lockout Settings
            myNode = myXMLDocument.SelectSingleNode("//LockoutDuration/node()")
            If Not myNode Is Nothing Then
                _lockoutDuration = CInt(myNode.Value)
            Else
                _lockoutDuration = 5
            End If
        Catch ex As Exception
            _lockoutDuration = 5
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//LockoutThreshold/node()")
            If Not myNode Is Nothing Then
                _lockoutThreshold = CInt(myNode.Value)
            Else
                _lockoutThreshold = 3
            End If
        Catch ex As Exception
            _lockoutThreshold = 3
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//LockoutReset/node()")
            If Not myNode Is Nothing Then
                _lockoutReset = CInt(myNode.Value)
            Else
                _lockoutReset = 1
            End If
        Catch ex As Exception
            _lockoutReset = 1
        End Try

        Try
            'Master Account Settings
            myNode = myXMLDocument.SelectSingleNode("//AllowResetMasterPassword/node()")
            If Not myNode Is Nothing Then
                ' CBool("1") gives True and CBool("0") gives False, so numeric flags load as well
                ' as "True" and "False".
                _allowResetMasterPassword = CBool(myNode.Value)
            Else
                _allowResetMasterPassword = False
            End If
        Catch ex As Exception
            _allowResetMasterPassword = False
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//AllowUnlockMasterAccount/node()")
            If Not myNode Is Nothing Then
                _allowUnlockMasterAccount = CBool(myNode.Value)
            Else
                _allowUnlockMasterAccount = False
            End If
        Catch ex As Exception
            _allowUnlockMasterAccount = False
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//UnlockMasterAccountOnPasswordReset/node()")
            If Not myNode Is Nothing Then
                _unlockMasterAccountOnPasswordReset = CBool(myNode.Value)
            Else
                _unlockMasterAccountOnPasswordReset = False
            End If
        Catch ex As Exception
            _unlockMasterAccountOnPasswordReset = False
        End Try

        'User Profile Modification Settings
        Try
            'Mobile Phone Number Update Settings
            myNode = myXMLDocument.SelectSingleNode("//AllowUpdateMobilePhoneNumber/node()")
            If Not myNode Is Nothing Then
                _allowUpdateMobilePhoneNumber = CBool(myNode.Value)
            Else
                _allowUpdateMobilePhoneNumber = False
            End If
        Catch ex As Exception
            _allowUpdateMobilePhoneNumber = False
        End Try
        Try
            'Token Device Change Settings
            myNode = myXMLDocument.SelectSingleNode("//AllowTokenDeviceChange/node()")
            If Not myNode Is Nothing Then
                _allowTokenDeviceChange = CBool(myNode.Value)
            Else
                _allowTokenDeviceChange = False
            End If
        Catch ex As Exception
            _allowTokenDeviceChange = False
        End Try

        'Cryptography
        Try
            'Fenrirex Server Certificate
            myNode = myXMLDocument.SelectSingleNode("//FenrirexServerCertificate/node()")
            ' The new key name wins when both keys are present, and OnlineVaultCertificate is read
            ' only when FenrirexServerCertificate is absent. With neither key present the field
            ' stays Nothing.
            If myNode Is Nothing Then

                'Fall back to the old key name
                myNode = myXMLDocument.SelectSingleNode("//OnlineVaultCertificate/node()")
                If Not myNode Is Nothing Then
                    _fenrirexServerCertificate = myNode.Value
                End If
            Else
                _fenrirexServerCertificate = myNode.Value
            End If

        Catch ex As Exception
        End Try
        ' Uses the same precedence as the server certificate: the current name first,
        ' OnlineVaultTrustedRootCertificate only when the current name is missing, and Nothing
        ' when neither exists.
        Try
            'Fenrirex Server Trusted Root Certificate
            myNode = myXMLDocument.SelectSingleNode("//FenrirexServerTrustedRootCertificate/node()")
            If myNode Is Nothing Then

                'Fall back to the old key name
                myNode = myXMLDocument.SelectSingleNode("//OnlineVaultTrustedRootCertificate/node()")
                If Not myNode Is Nothing Then
                    _fenrirexServerTrustedRootCertificate = myNode.Value
                End If
            Else
                _fenrirexServerTrustedRootCertificate = myNode.Value
            End If
        Catch ex As Exception
        End Try

        'Account Settings
        Try
            ' No default here. An absent element leaves Nothing, and the empty Catch keeps
            ' whatever was there before.
            myNode = myXMLDocument.SelectSingleNode("//ADUsernameCustomAttribute/node()")
            If Not myNode Is Nothing Then
                _ADUsernameCustomAttribute = myNode.Value
            End If
        Catch ex As Exception
        End Try

        'Account Lifecycle
        Try
            myNode = myXMLDocument.SelectSingleNode("//RandomiseAdPasswordEnforced/node()")
            If Not myNode Is Nothing Then
                _randomiseAdPasswordEnforced = CBool(myNode.Value)
            Else
                _randomiseAdPasswordEnforced = False
            End If
        Catch ex As Exception
            _randomiseAdPasswordEnforced = False
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//RandomiseAdPasswordPeriod/node()")
            If Not myNode Is Nothing Then
                ' 0 is used both when the element is missing and when its text fails CInt.
                _randomiseAdPasswordPeriod = CInt(myNode.Value)
            Else
                _randomiseAdPasswordPeriod = 0
            End If
        Catch ex As Exception
            _randomiseAdPasswordPeriod = 0
        End Try
        Try
            ' No null check is made here. When the element is missing, SelectSingleNode returns
            ' Nothing, reading .Value throws NullReferenceException, and the empty Catch keeps
            ' DateTime.MinValue. Any exception from Core.Common.GetDateFromString is swallowed the
            ' same way.
            _randomiseAdPasswordLastRun = Core.Common.GetDateFromString(myXMLDocument.SelectSingleNode("//RandomiseAdPasswordLastRun/node()").Value)
        Catch ex As Exception
        End Try

        ' The five group GUID blocks store raw text with no default and no validation. Each
        ' missing element leaves its field Nothing.
        Try
            'Administrator Group GUID
            myNode = myXMLDocument.SelectSingleNode("//GUIDAdministrators/node()")
            If Not myNode Is Nothing Then
                _GUIDAdministrators = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            'Operators Group GUID
            myNode = myXMLDocument.SelectSingleNode("//GUIDOperators/node()")
            If Not myNode Is Nothing Then
                _GUIDOperators = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            'Servers Group GUID
            myNode = myXMLDocument.SelectSingleNode("//GUIDServers/node()")
            If Not myNode Is Nothing Then
                _GUIDServers = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            'RADIUS Server Connectivity Group GUID
            myNode = myXMLDocument.SelectSingleNode("//GUIDRadius/node()")
            If Not myNode Is Nothing Then
                _GUIDRadius = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            'AD Passthrough Connectivity Group GUID
            myNode = myXMLDocument.SelectSingleNode("//GUIDADPassthrough/node()")
            If Not myNode Is Nothing Then
                _GUIDADPassthrough = myNode.Value
            End If
        Catch ex As Exception
        End Try

        ' The server and port blocks have no Else branch, so a missing element leaves the field
        ' Nothing rather than an empty string.
        Try
            'SMTP Settings
            myNode = myXMLDocument.SelectSingleNode("//SMTPServer1/node()")
            If Not myNode Is Nothing Then
                _SMTPServer1 = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            'SMTP Settings
            myNode = myXMLDocument.SelectSingleNode("//SMTPPort1/node()")
            If Not myNode Is Nothing Then
                _SMTPPort1 = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            'SMTP Settings
            myNode = myXMLDocument.SelectSingleNode("//SMTPServer2/node()")
            If Not myNode Is Nothing Then
                _SMTPServer2 = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            'SMTP Settings
            myNode = myXMLDocument.SelectSingleNode("//SMTPPort2/node()")
            If Not myNode Is Nothing Then
                _SMTPPort2 = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            'SMTP Settings
            myNode = myXMLDocument.SelectSingleNode("//SMTPFromAddress/node()")
            ' The from address is the one SMTP string given a fallback, String.Empty, on both the
            ' missing and the error path.
            If Not myNode Is Nothing Then
                _SMTPFromAddress = myNode.Value
            Else
                _SMTPFromAddress = String.Empty
            End If
        Catch ex As Exception
            _SMTPFromAddress = String.Empty
        End Try
        Try
            'SMTP Settings
            myNode = myXMLDocument.SelectSingleNode("//SMTPEnableSSL/node()")
            If Not myNode Is Nothing Then
                _SMTPEnableSSL = CBool(myNode.Value)
            Else
                _SMTPEnableSSL = False
            End If
        Catch ex As Exception
            _SMTPEnableSSL = False
        End Try
        Try
            'SMTP Settings
            myNode = myXMLDocument.SelectSingleNode("//SMTPUseWindowsCredentials/node()")
            If Not myNode Is Nothing Then
                _SMTPUseWindowsCredentials = CBool(myNode.Value)
            Else
                _SMTPUseWindowsCredentials = False
            End If
        Catch ex As Exception
            _SMTPUseWindowsCredentials = False
        End Try

        Try
            'SMS Server Settings
            myNode = myXMLDocument.SelectSingleNode("//SMSSendLimit/node()")
            If Not myNode Is Nothing Then
                ' Non-numeric or out-of-range text falls back to 5, the same value used for a
                ' missing element.
                _SMSSendLimit = CInt(myNode.Value)
            Else
                _SMSSendLimit = 5
            End If
        Catch ex As Exception
            _SMSSendLimit = 5
        End Try
        Try
            'SMS Server Settings
            myNode = myXMLDocument.SelectSingleNode("//SMSDefaultCountryCode/node()")
            If Not myNode Is Nothing Then
                _SMSDefaultCountryCode = myNode.Value
            End If
        Catch ex As Exception
        End Try

        Try
            'SSP Settings
            myNode = myXMLDocument.SelectSingleNode("//SSPURL/node()")
            If Not myNode Is Nothing Then
                _SSPURL = myNode.Value
            End If
        Catch ex As Exception
        End Try

        Try
            'Advanced Tokens
            myNode = myXMLDocument.SelectSingleNode("//RealTimeTokenLifespan/node()")
            If Not myNode Is Nothing Then
                ' Missing or unreadable text falls back to 15.
                _realTimeTokenLifespan = CInt(myNode.Value)
            Else
                _realTimeTokenLifespan = 15
            End If
        Catch ex As Exception
            _realTimeTokenLifespan = 15
        End Try

        ' The four PasswordVault blocks have no Else branch and empty Catch blocks. A missing or
        ' bad value keeps the field's initial False or 0.
        Try
            'PasswordVault Settings
            myNode = myXMLDocument.SelectSingleNode("//AllowEmergencyOverride/node()")
            If Not myNode Is Nothing Then
                _allowEmergencyOverride = CBool(myNode.Value)
            End If
        Catch ex As Exception
        End Try
        Try
            'PasswordVault Settings
            myNode = myXMLDocument.SelectSingleNode("//MaxOverrideTime/node()")
            If Not myNode Is Nothing Then
                _maxOverrideTime = CInt(myNode.Value)
            End If
        Catch ex As Exception
        End Try
        Try
            'PasswordVault Settings
            myNode = myXMLDocument.SelectSingleNode("//MaxOverrideUses/node()")
            If Not myNode Is Nothing Then
                _maxOverrideUses = CInt(myNode.Value)
            End If
        Catch ex As Exception
        End Try

        Try
            'PasswordVault Settings
            myNode = myXMLDocument.SelectSingleNode("//PasswordVaultEnabled/node()")
            If Not myNode Is Nothing Then
                _PasswordVaultEnabled = CBool(myNode.Value)
            End If
        Catch ex As Exception
        End Try

        Try
            'License XML Blob
            myNode = myXMLDocument.SelectSingleNode("//LicenceXML/node()")
            If Not myNode Is Nothing Then
                ' A CDATA section or escaped text inside LicenceXML is returned as one string by
                ' the text node's Value.
                _licenceXML = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            ' Must stay before the history block, which reads _licenceRegistrationCode to decide
            ' what to put first. A missing element gives String.Empty, which the history step then
            ' skips.
            myNode = myXMLDocument.SelectSingleNode("//LicenceRegistrationCode/node()")
            If myNode Is Nothing Then
                _licenceRegistrationCode = String.Empty
            Else
                _licenceRegistrationCode = myNode.Value
            End If
            myNode = myXMLDocument.SelectSingleNode("//LicenceRegistrationCode/node()")
        Catch ex As Exception
            _licenceRegistrationCode = String.Empty
        End Try

        Try
            'Licence Registration Code History
            myNodeList = myXMLDocument.SelectNodes("//LicenceRegistrationCodeHistory/LicenceRegistrationCodeHistory")
            Dim codeHistory As New List(Of String)
            If myNodeList.Count > 0 Then
                For Each n As XmlNode In myNodeList
                    codeHistory.Add(n.InnerText)
                Next
            End If
            ' Worked example: history ["A","B"] with current code "C" becomes ["C","A","B"]. With
            ' current code "A" it stays ["A","B"]. Contains is case-sensitive, so "a" would be
            ' inserted as a new first entry.
            If Not String.IsNullOrEmpty(_licenceRegistrationCode) Then
                If Not codeHistory.Contains(_licenceRegistrationCode) Then
                    codeHistory.Insert(0, _licenceRegistrationCode)
                End If
            End If
            ' With no history entries and no current code the result is ["Default"], so the array
            ' is never empty after parsing.
            If codeHistory.Count = 0 Then
                codeHistory.Add("Default")
            End If
            _licenceRegistrationCodeHistory = codeHistory.ToArray
        Catch ex As Exception
            ' An exception anywhere in the block above discards the partial list and leaves only
            ' "Default", even if a current code was read.
            Dim buf As New List(Of String)
            buf.Add("Default")
            _licenceRegistrationCodeHistory = buf.ToArray
        End Try

        Try
            'Premium Password Assurance Licence XML Blob
            myNode = myXMLDocument.SelectSingleNode("//PPALicenceXML/node()")
            ' Stays Nothing when PPALicenceXML is absent; the same first-child rule as LicenceXML
            ' applies.
            If Not myNode Is Nothing Then
                _PPAlicenceXML = myNode.Value
            End If
        Catch ex As Exception
        End Try
        Try
            'Premium Password Assurance Licence Registration Code 
            myNode = myXMLDocument.SelectSingleNode("//PPALicenceRegistrationCode/node()")
            If Not myNode Is Nothing Then
                _PPAlicenceRegistrationCode = myNode.Value
            End If
        Catch ex As Exception
        End Try

        'Grid Matrix
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMatrixMinNumberOfSquares/node()")
            If Not myNode Is Nothing Then
                ' Non-numeric text falls back to 6, the same as a missing element.
                _pinGridMatrixMinNumberOfSquares = CInt(myNode.Value)
            Else
                _pinGridMatrixMinNumberOfSquares = 6
            End If
        Catch ex As Exception
            _pinGridMatrixMinNumberOfSquares = 6
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMatrixTheme/node()")
            If Not myNode Is Nothing Then
                ' CType from Integer to an enum does not check that the number is a defined
                ' member, so 99 would be stored as it is. Only a missing element or non-integer
                ' text falls back to Greyscale.
                _pinGridMatrixTheme = CType(CInt(myNode.Value), MatrixThemes)
            Else
                _pinGridMatrixTheme = MatrixThemes.Greyscale
            End If
        Catch ex As Exception
            _pinGridMatrixTheme = MatrixThemes.Greyscale
        End Try
        'MIP Controls
        Try
            ' No Else branch and an empty Catch, so missing or bad text leaves 0, unlike the other
            ' MIP values that get fixed defaults.
            myNode = myXMLDocument.SelectSingleNode("//PinGridMIPHistory/node()")
            If Not myNode Is Nothing Then
                _pinGridMIPHistory = CInt(myNode.Value)
            End If
        Catch ex As Exception
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMIPMaxAge/node()")
            If Not myNode Is Nothing Then
                ' Missing or non-numeric text gives 42.
                _pinGridMIPMaxAge = CInt(myNode.Value)
            Else
                _pinGridMIPMaxAge = 42
            End If
        Catch ex As Exception
            _pinGridMIPMaxAge = 42
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMIPMinAge/node()")
            If Not myNode Is Nothing Then
                _pinGridMIPMinAge = CInt(myNode.Value)
            Else
                _pinGridMIPMinAge = 2
            End If
        Catch ex As Exception
            _pinGridMIPMinAge = 2
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMIPMinLength/node()")
            If Not myNode Is Nothing Then
                _pinGridMIPMinLength = CInt(myNode.Value)
            Else
                _pinGridMIPMinLength = 6
            End If
        Catch ex As Exception
            _pinGridMIPMinLength = 6
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMIPComplexity/node()")
            If Not myNode Is Nothing Then
                _pinGridMIPComplexity = CInt(myNode.Value)
            Else
                _pinGridMIPComplexity = 15
            End If
        Catch ex As Exception
            _pinGridMIPComplexity = 15
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMIPMaxAdjacencies/node()")
            If Not myNode Is Nothing Then
                _pinGridMIPMaxAdjacencies = CInt(myNode.Value)
            Else
                _pinGridMIPMaxAdjacencies = 3
            End If
        Catch ex As Exception
            _pinGridMIPMaxAdjacencies = 3
        End Try
        Try
            ' The element name read here is PinGridMIPMaxCellRepeats, while the public property is
            ' PinGridMIPMaxCellUsageInstances.
            myNode = myXMLDocument.SelectSingleNode("//PinGridMIPMaxCellRepeats/node()")
            If Not myNode Is Nothing Then
                _pinGridMIPMaxCellRepeats = CInt(myNode.Value)
            Else
                _pinGridMIPMaxCellRepeats = 2
            End If
        Catch ex As Exception
            _pinGridMIPMaxCellRepeats = 2
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMessagePrefix/node()")
            If Not myNode Is Nothing Then
                ' An element that exists but is empty has no child node, so it also takes the ""
                ' branch and the prefix is never Nothing after parsing.
                _pinGridMessagePrefix = myNode.Value
            Else
                _pinGridMessagePrefix = ""
            End If
        Catch ex As Exception
            _pinGridMessagePrefix = ""
        End Try
        'HASH Controls
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridHASHLevel/node()")
            If Not myNode Is Nothing Then
                ' Missing or non-numeric text gives 4.
                _pinGridHASHLevel = CInt(myNode.Value)
            Else
                _pinGridHASHLevel = 4
            End If
        Catch ex As Exception
            _pinGridHASHLevel = 4
        End Try

        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMIPMinNumberOfQuadrants/node()")
            If Not myNode Is Nothing Then
                ' Missing or non-numeric text gives 1.
                _PinGridMIPMinNumberOfQuadrants = CInt(myNode.Value)
            Else
                _PinGridMIPMinNumberOfQuadrants = 1
            End If
        Catch ex As Exception
            _PinGridMIPMinNumberOfQuadrants = 1
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMatrixFontSize/node()")
            If Not myNode Is Nothing Then
                ' Missing or non-numeric text gives 30.
                _pinGridMatrixFontSize = CInt(myNode.Value)
            Else
                _pinGridMatrixFontSize = 30
            End If
        Catch ex As Exception
            _pinGridMatrixFontSize = 30
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMatrixColourQ1/node()")
            If Not myNode Is Nothing Then
                ' The four quadrant colour blocks each fall back to 0 and store the integer as
                ' read, with no range check.
                _pinGridMatrixColourQ1 = CInt(myNode.Value)
            Else
                _pinGridMatrixColourQ1 = 0
            End If
        Catch ex As Exception
            _pinGridMatrixColourQ1 = 0
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMatrixColourQ2/node()")
            If Not myNode Is Nothing Then
                _pinGridMatrixColourQ2 = CInt(myNode.Value)
            Else
                _pinGridMatrixColourQ2 = 0
            End If
        Catch ex As Exception
            _pinGridMatrixColourQ2 = 0
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMatrixColourQ3/node()")
            If Not myNode Is Nothing Then
                _pinGridMatrixColourQ3 = CInt(myNode.Value)
            Else
                _pinGridMatrixColourQ3 = 0
            End If
        Catch ex As Exception
            _pinGridMatrixColourQ3 = 0
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMatrixColourQ4/node()")
            If Not myNode Is Nothing Then
                _pinGridMatrixColourQ4 = CInt(myNode.Value)
            Else
                _pinGridMatrixColourQ4 = 0
            End If
        Catch ex As Exception
            _pinGridMatrixColourQ4 = 0
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMatrixBitmapSizeDPI/node()")
            If Not myNode Is Nothing Then
                ' Missing or non-numeric text gives 250.
                _pinGridMatrixBitmapSizeDPI = CInt(myNode.Value)
            Else
                _pinGridMatrixBitmapSizeDPI = 250
            End If
        Catch ex As Exception
            _pinGridMatrixBitmapSizeDPI = 250
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinGridMatrixHTMLEmail/node()")
            If Not myNode Is Nothing Then
                ' Missing or unreadable text gives True.
                _pinGridMatrixHTMLEmail = CBool(myNode.Value)
            Else
                _pinGridMatrixHTMLEmail = True
            End If
        Catch ex As Exception
            _pinGridMatrixHTMLEmail = True
        End Try

        'Phrase Book
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinPhraseMinNumberOfQuestions/node()")
            If Not myNode Is Nothing Then
                ' Missing or non-numeric text gives 1.
                _pinPhraseMinNumberOfQuestions = CInt(myNode.Value)
            Else
                _pinPhraseMinNumberOfQuestions = 1
            End If
        Catch ex As Exception
            _pinPhraseMinNumberOfQuestions = 1
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinPhraseMinAnswerLength/node()")
            If Not myNode Is Nothing Then
                ' Missing or non-numeric text gives 6.
                _pinPhraseMinAnswerLength = CInt(myNode.Value)
            Else
                _pinPhraseMinAnswerLength = 6
            End If
        Catch ex As Exception
            _pinPhraseMinAnswerLength = 6
        End Try
        Try
            ' Reads PinPhraseQuestions elements nested inside a PinPhraseQuestions element, in
            ' document order, so two entries give a two-item array. When none are found, the
            ' single question "your Codeword" is used instead.
            myNodeList = myXMLDocument.SelectNodes("//PinPhraseQuestions/PinPhraseQuestions")
            Dim SecurityQuestions As New List(Of String)
            If myNodeList.Count > 0 Then
                For Each n As XmlNode In myNodeList
                    SecurityQuestions.Add(n.InnerText)
                Next
            Else
                SecurityQuestions.Add("your Codeword")
            End If
            _pinPhraseQuestions = SecurityQuestions.ToArray
        Catch ex As Exception
            ' ReDim with upper bound 0 creates a one-element array, which matches the result for a
            ' document with no questions.
            ReDim _pinPhraseQuestions(0)
            _pinPhraseQuestions(0) = "your Codeword"
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinPhraseMessagePrefix/node()")
            If Not myNode Is Nothing Then
                ' Stored as the text node's value, with no trimming.
                _pinPhraseMessagePrefix = myNode.Value
            Else
                _pinPhraseMessagePrefix = String.Empty
            End If
        Catch ex As Exception
            _pinPhraseMessagePrefix = String.Empty
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinPhraseUseMultipleQuestionsPerLogin/node()")
            If Not myNode Is Nothing Then
                ' Missing or unreadable text gives False.
                _pinPhraseUseMultipleQuestionsPerLogin = CBool(myNode.Value)
            Else
                _pinPhraseUseMultipleQuestionsPerLogin = False
            End If
        Catch ex As Exception
            _pinPhraseUseMultipleQuestionsPerLogin = False
        End Try

        'PinPass
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinPassMessagePrefix/node()")
            If Not myNode Is Nothing Then
                ' Missing text gives String.Empty, so this prefix is never Nothing after parsing.
                _pinPassMessagePrefix = myNode.Value
            Else
                _pinPassMessagePrefix = String.Empty
            End If
        Catch ex As Exception
            _pinPassMessagePrefix = String.Empty
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinPassMinLength/node()")
            If Not myNode Is Nothing Then
                ' Missing or non-numeric text gives 6.
                _pinPassMinLength = CInt(myNode.Value)
            Else
                _pinPassMinLength = 6
            End If
        Catch ex As Exception
            _pinPassMinLength = 6
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinPassPINMinLength/node()")
            If Not myNode Is Nothing Then
                ' Missing or non-numeric text gives 4.
                _pinPassPINMinLength = CInt(myNode.Value)
            Else
                _pinPassPINMinLength = 4
            End If
        Catch ex As Exception
            _pinPassPINMinLength = 4
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinPassPINPosition/node()")
            If Not myNode Is Nothing Then
                ' Cast without checking that the integer is a defined PINPositions member. A
                ' missing element or non-integer text gives FourthOfFour.
                _pinPassPINPosition = CType(CInt(myNode.Value), PINPositions)
            Else
                _pinPassPINPosition = PINPositions.FourthOfFour
            End If
        Catch ex As Exception
            _pinPassPINPosition = PINPositions.FourthOfFour
        End Try
        Try
            myNode = myXMLDocument.SelectSingleNode("//PinPassPINEnforced/node()")
            If Not myNode Is Nothing Then
                ' Missing or unreadable text gives True, so the PIN check is on unless the
                ' document turns it off.
                _pinPassPINEnforced = CBool(myNode.Value)
            Else
                _pinPassPINEnforced = True
            End If
        Catch ex As Exception
            _pinPassPINEnforced = True
        End Try

    End Sub

#End Region

End Class
