Imports System.DirectoryServices
Imports System.IO
Imports System.Net.Mail

Imports Fenrirex.Constants
Imports Fenrirex.PinPass
Imports Fenrirex.Core.Models
Imports Fenrirex.Core.Models.Fido2
Imports Fenrirex.Core.Sms

Imports Newtonsoft.Json

''' <summary>
''' Holds one account's directory attributes and its per-method sign-in state: grid pattern, phrase
''' answers, one-time-code PIN, YubiKey OTP, push, OATH, devices and credentials. It applies the
''' GlobalSettings policy rules whenever these change. Loading, saving, creating, deleting and AD
''' password work are all handed to the shared AbstractConnection with Me as the argument. Every
''' property setter raises Modified only on a real change, and loading or saving clears it. Most
''' policy-dependent members need an earlier LoadBasic or LoadProtected, because _globalsettings is
''' only filled there; without it they throw "User was not loaded.".
''' </summary>
Public Class User
    Implements IDisposable


#Region "Constants (Global)"

    ''' <summary>
    ''' Bounds that the PinPhraseCodeLength setter enforces for any non-zero length. A value of zero
    ''' bypasses them entirely.
    ''' </summary>
    Public Const PinPhraseCodeLengthMinimum As Integer = 3
    Public Const PinPhraseCodeLengthMaximum As Integer = 10

    ''' <summary>
    ''' Bounds that the PinPassOTPLength setter enforces. PinPassProvision repeats the same 6 to 8
    ''' range as literals, so both places must be changed together.
    ''' </summary>
    Public Const PinPassOTPLengthMinimum As Integer = 6
    Public Const PinPassOTPLengthMaximum As Integer = 8

    ''' <summary>
    ''' Name of the OneTimeCodeDatabase container that CreatePasswordReset opens each time it issues
    ''' a password reset code.
    ''' </summary>
    Public Const PasswordResetContainer As String = "AD Password Reset"
    ''' <summary>
    ''' Lifetime of a reset code, in minutes. The SMS text in CreatePasswordReset states ten minutes
    ''' in its literal wording, so a change here must be mirrored in that message.
    ''' </summary>
    Public Const PasswordResetValidityMinutes As Integer = 10

    ''' <summary>
    ''' Appears only in the message thrown by AddTokenHardware(Device). The count test there
    ''' compares against the literal 10, so the constant and that literal must move together.
    ''' </summary>
    Public Const AddDeviceLimit As Integer = 10

#End Region


#Region "Private Variables"

    ''' <summary>
    ''' Persistence back end taken from Singleton.Instance in every constructor. Load, save, create,
    ''' delete, rename, password change, reset and unlock all pass Me to it, so this object never
    ''' touches storage directly.
    ''' </summary>
    Private _connection As AbstractConnection
    ''' <summary>
    ''' Filled lazily by LoadBasic or LoadProtected, and left Nothing if that lookup fails. Members
    ''' that read policy values then throw "User was not loaded." instead of dereferencing it.
    ''' </summary>
    Private _globalsettings As GlobalSettings

    Private _accountName As String
    Private _UPN As String
    Private _firstName As String
    Private _lastName As String
    Private _directPath As String
    Private _accountGuid As String
    ''' <summary>
    ''' Raw SID bytes. They are passed as the last data argument of nearly every EventLog.WriteEntry
    ''' call in this class, so audit entries carry the account identity.
    ''' </summary>
    Private _accountSid As Byte()
    Private _managerDn As String

    Private _userCannotChangePasswordAd As Boolean
    Private _passwordNeverExpiresAD As Boolean
    ''' <summary>
    ''' DateTime.MinValue (written as the #00:00:00# literal) marks a password that must change at
    ''' next logon. MaxValue is written when that requirement is removed. See
    ''' MustChangePasswordAtNextLogonAD.
    ''' </summary>
    Private _passwordLastSetAD As DateTime
    Private _createdDateAD As DateTime
    ''' <summary>
    ''' Owned by this object and released in Dispose(Boolean). It is the only resource Dispose
    ''' handles.
    ''' </summary>
    Private _directoryEntry As DirectoryEntry
    Private _enabledAD As Boolean
    Private _accountExpiresAD As DateTime
    Private _enabled As Boolean

    Private _APL As ApplicationProviderLibraries
    ''' <summary>
    ''' UTC timestamps of failed logins, newest first, because RecordBadLogin inserts at index 0.
    ''' Nothing and an empty array both mean no failures. IsLockedOut trims this list and may save
    ''' it.
    ''' </summary>
    Private _badLogins As DateTime()

    Private _mobileNumber As String
    Private _mobilePrivate As Boolean
    Private _mailAddress As String
    Private _mailAddress2 As String

    Private _validFrom As DateTime
    Private _validTo As DateTime

    ''' <summary>
    ''' Holds enabled and disabled devices alike. Most device methods iterate this list without a
    ''' Nothing test, so it must be set before they run.
    ''' </summary>
    Private _devices As List(Of Device)

    ''' <summary>
    ''' Polymorphic list, serialised with TypeNameHandling.Auto in ToXML. Entries are identified by
    ''' the byte sequence returned from GetId, not by reference.
    ''' </summary>
    Private _credentials As List(Of Credential)

    Private _keySetupParameters As Fenrirex.Push.KeySetupParameters
    Private _credentialOptions As CredentialOptions
    ''' <summary>
    ''' When made by GenerateUserSeed, this is two GUID strings joined without a separator (72
    ''' characters). UserSeedAsByteArray turns it back into 32 bytes for seed derivation.
    ''' </summary>
    Private _userSeed As String
    ''' <summary>
    ''' GUID text created on the first SetPinGridMIP call for this user. It is fed to GetMIPHash
    ''' together with every later pattern.
    ''' </summary>
    Private _userSalt As String

    Private _SMSRetryQueue As DateTime()

    Private _randomiseAdPassword As Boolean

    Private _description As String
    Private _logonHours As Byte()

    ''' <summary>
    ''' Output of AsymmetricCrypto.EncryptString under the server certificate, written by
    ''' SetOnlineVaultAdPassword. It is empty when nothing is vaulted. CheckOnlineVaultAdPassword
    ''' decrypts it and re-encrypts the result for another certificate.
    ''' </summary>
    Private _onlineVaultAdPassword As String
    ''' <summary>
    ''' Length of the last AD password handled by SetOnlineVaultAdPassword, ChangeAdPassword or
    ''' ResetAdPassword. The password itself is never kept here.
    ''' </summary>
    Private _passwordLengthAD As Integer

    Private _radiusAccessChallengeSet As DateTime

    Private _psmOnly As Boolean
    Private _requireBiometricSeed As Boolean

    Private _emergencyOverrideEnabled As Boolean
    Private _emergencyOverrideExpiryMethod As TemporaryAccessCodeExpiryMethods
    Private _emergencyOverrideUseADpassword As Boolean
    Private _emergencyOverrideCode As String
    ''' <summary>
    ''' Start of the current emergency override window. It is restamped to DateTime.Now whenever
    ''' EmergencyOverrideEnabled changes value, and AuthenticateEmergencyAccess adds MaxOverrideTime
    ''' hours to it.
    ''' </summary>
    Private _emergencyOverrideSet As DateTime
    ''' <summary>
    ''' Count of successful emergency logons in the current window. AuthenticateEmergencyAccess
    ''' compares it with MaxOverrideUses and increments it on success.
    ''' </summary>
    Private _emergencyOverrideUses As Integer


    ''' <summary>
    ''' After SetPinGridMIP runs, this holds the output of GetMIPHash. The comma list in the
    ''' trailing comment shows the input format of a pattern, not the stored value.
    ''' </summary>
    Private _pinGridMIP As String '"1,2,3,4,5,6,7,8,9,0"
    Private _pinGridLastLogins As String()
    Private _pinGridMIPCreationDate As DateTime
    Private _pinGridMatrixNumberOfSquares As Integer

    ''' <summary>
    ''' Earlier pattern hashes, newest first. SetPinGridMIP caps the array at the policy history
    ''' size and checks new patterns against it for reuse.
    ''' </summary>
    Private _pinGridMIPHistory As String()
    Private _pinGridMIPMustChange As Boolean
    Private _pinGridMIPNeverExpires As Boolean
    Private _pinGridRequire2FA As Boolean
    Private _pinGridEnable2FA As Boolean
    Private _pinGridTokenBuffer As String()

    Private _pinGridTokenLifespan As Integer
    Private _pinGridDelivery As DeliveryMethods
    Private _pinGridQueueType As QueueOptions


    Private _pinPhraseLastLogins As String()
    Private _pinPhraseAnswersMustChange As Boolean
    Private _pinPhraseCodeLength As Integer
    Private _pinPhraseRequire2FA As Boolean
    Private _pinPhraseEnable2FA As Boolean
    ''' <summary>
    ''' Each entry has the form question&lt;-&gt;answer. SetPinPhraseAnswers builds these entries,
    ''' and GetPinPhraseAnswers splits them again to line the answers up with the current policy
    ''' questions.
    ''' </summary>
    Private _pinPhraseAnswers As String()
    Private _pinPhraseTokenBuffer As String()

    Private _pinPhraseTokenLifespan As Integer
    Private _pinPhraseDelivery As DeliveryMethods
    Private _pinPhraseQueueType As QueueOptions

    Private _pinPassPIN As String
    Private _pinPassLastLogins As String()
    Private _pinPassPINMustChange As Boolean
    ''' <summary>
    ''' Backing field for PinPassOTPLength. Zero means not provisioned, which is what
    ''' PinPassProvisioned tests.
    ''' </summary>
    Private _pinPassCodeLength As Integer
    Private _pinPassPINisADpassword As Boolean
    Private _pinPassTokenBuffer As String()

    Private _pinPassTokenLifespan As Integer
    Private _pinPassDelivery As DeliveryMethods
    Private _pinPassQueueType As QueueOptions
    Private _pinPassTokensPerMessage As Integer

    Private _yubiKeyOtpPin As String
    Private _yubiKeyOtpPinIsAdPassword As Boolean
    Private _yubiKeyOtpPinMustChange As Boolean
    Private _yubiKeyOtpLastLogins As String()
    Private _yubiKeyOtpProvisioned As Boolean

    Private _pushLastLogins As String()
    ''' <summary>
    ''' UTC timestamps of pushes the user marked as not requested, newest first. GetPushThrottled
    ''' discards entries older than four hours and derives the throttle from the rest.
    ''' </summary>
    Private _pushDeclinedLogins As DateTimeOffset()

    ''' <summary>
    ''' OATH counter values. Oath.Engine converts them into the shared timestamp text form in
    ''' GetLastLogins and GetLastLogonMfa.
    ''' </summary>
    Private _oathLastLogins As Int64()

#End Region


#Region "Private Constants"

    Private Const LogfileName As String = "FenrirexUser-{0}.log"

#End Region


#Region "Shared Private Variables"

    ''' <summary>
    ''' One log shared by every User instance. InitialiseLog creates it on first use, and all later
    ''' writes go to it without a Nothing test.
    ''' </summary>
    Private Shared _log As Logfile

#End Region


#Region "Public Variables"

    Public Property Realm As String
    Public Property DomainDns As String


    '''<summary>
    '''   If any parameters have been changed since the last import / export / save / load then Modified = True.
    '''   Saving, Loading & Exporting will clear the modified flag but importing will set it to True.
    '''</summary>
    Public ReadOnly Property Modified As Boolean
    ''' <summary>
    ''' The connection sets these flags while loading. LoadBasic and LoadProtected return
    ''' LoadedBasic and LoadedProtected. IsLockedOut, RecordBadLogin, RecordDeclinedPush and
    ''' SetOnlineVaultAdPassword refuse to run when the matching flag is False.
    ''' </summary>
    Public Property LoadedAd As Boolean
    Public Property LoadedBasic As Boolean
    Public Property LoadedProtected As Boolean

    ''' <summary>
    ''' ValidateADPassword needs ExistsAD. The provisioning, emergency override, vault and
    ''' enable/disable members check Exists instead, when their checkExists argument asks for it.
    ''' </summary>
    Public Property ExistsAD As Boolean
    Public Property Exists As Boolean

    ''' <summary>
    ''' For external users, the AD password check in ValidateADPassword and SetOnlineVaultAdPassword
    ''' is skipped and PsmOnly cannot be changed. ToAdFormat also writes the Realm as stored rather
    ''' than as a NetBIOS name.
    ''' </summary>
    Public Property ExternalUser As Boolean
    Public Property LastLogonAd As DateTime

    ''' <summary>
    ''' Set only by the private constructor used for the Unknown singleton. ToString checks it
    ''' before reading any other field.
    ''' </summary>
    Public ReadOnly Property IsUnknown As Boolean

#End Region


#Region "Global Singleton Objects"

    ''' <summary>
    ''' Built when the User type is first touched. That first use therefore also runs InitialiseLog
    ''' and reads Singleton.Instance.Connection, even if the caller only wanted a normal instance.
    ''' </summary>
    Private Shared _Unknown As User = New User()

    Public Shared ReadOnly Property Unknown As User
        Get
            Return _Unknown
        End Get
    End Property

#End Region


#Region "Constructors"

    '''<summary>
    '''   Private, Empty Constructor for Global Singleton Objects
    '''</summary>
    Private Sub New()

        ' The shared log must exist before anything else runs, because later members write to _log
        ' without checking it.
        InitialiseLog()

        _connection = Singleton.Instance.Connection

        ' Fixed placeholder name. This object is never loaded, so every other field keeps its
        ' default value.
        _accountName = "(Unknown user)"
        DomainDns = ""
        _IsUnknown = True

    End Sub

    ''' <summary>
    ''' Creates the object for an account name and asks the connection to fill it. Which fields end
    ''' up set depends on LoadAccountDetails.
    ''' </summary>
    Public Sub New(accountName As String)

        ' Both Nothing and the empty string are rejected before any logging or connection work
        ' happens.
        If String.IsNullOrEmpty(accountName) Then Throw New ArgumentException("Unable to create user object as an Account Name was not specified.")

        InitialiseLog()

        _connection = Singleton.Instance.Connection

        _connection.LoadAccountDetails(Me, accountName)

    End Sub

    ''' <summary>
    ''' Looks the account up through an arbitrary directory attribute and value pair, rather than by
    ''' account name.
    ''' </summary>
    Public Sub New(attribute As String, value As String)

        If String.IsNullOrEmpty(attribute) Then Throw New ArgumentNullException("attribute", "Unable to create user object as a customFields value was not specified.")
        If String.IsNullOrEmpty(value) Then Throw New ArgumentNullException("value", "Unable to create user object as a customFields value was not specified.")

        InitialiseLog()

        _connection = Singleton.Instance.Connection

        ' Assigning through the property always sets Modified to True. An object built this way
        ' therefore starts out modified, unlike one that was just loaded.
        DirectoryEntry = _connection.GetUserDirectoryEntry(Me, attribute, value)

    End Sub

#End Region

#Region "Public Directory Fields"

    ''' <summary>
    ''' The logon name of the user account. This is the legacy account name (pre-2000) format.
    ''' CN = AccountName
    ''' </summary>
    ''' <value></value>
    Public Property AccountName As String
        Get
            Return _accountName
        End Get
        Set
            ' This pattern repeats in the string setters below. String.Compare returns 0 for two
            ' Nothing values but not for Nothing against "", so changing Nothing to an empty
            ' string still sets Modified.
            If String.Compare(Value, _accountName, StringComparison.InvariantCulture) = 0 Then

            Else
                _accountName = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' User Principal Name UPN.
    ''' UID = UPN
    ''' </summary>
    ''' <returns></returns>
    Public Property UPN As String
        Get
            Return _UPN
        End Get
        Set(value As String)
            ' Uses the VB = operator, which treats Nothing and "" as equal. Unlike the
            ' String.Compare setters, this one does not mark Modified when the value moves between
            ' those two.
            If value = _UPN Then

            Else
                _UPN = value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The first name of the user account. LDAP syntax = givenName. Legacy (pre-Windows 2000) = givenName.
    ''' GN = FirstName
    ''' </summary>
    ''' <value></value>
    Public Property FirstName As String
        Get
            Return _firstName
        End Get
        Set
            If String.Compare(Value, _firstName, StringComparison.InvariantCulture) = 0 Then

            Else
                _firstName = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The last name of the user account. LDAP syntax = sn. Legacy (pre-Windows 2000) = sn.
    ''' SN = Surname
    ''' </summary>
    ''' <value></value>
    Public Property LastName As String
        Get
            Return _lastName
        End Get
        Set
            If String.Compare(Value, _lastName, StringComparison.InvariantCulture) = 0 Then

            Else
                _lastName = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The system configured directory path of the user account object. LDAP syntax = distinguishedName. Legacy (pre-Windows 2000) = distinguishedName.
    ''' </summary>
    ''' <value></value>
    Public Property DirectPath As String
        Get
            Return _directPath
        End Get
        Set
            If String.Compare(Value, _directPath, StringComparison.InvariantCulture) = 0 Then

            Else
                _directPath = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The direct path of the user account manager account.
    ''' </summary>
    ''' <value></value>
    Public Property ManagerDn As String
        Get
            Return _managerDn
        End Get
        Set
            If String.Compare(Value, _managerDn, StringComparison.InvariantCulture) = 0 Then

            Else
                _managerDn = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The SID associated with the user account. LDAP syntax = objectSid. Legacy (pre-Windows 2000) = objectSid.
    ''' </summary>
    ''' <value></value>
    Public Property AccountSid As Byte()
        Get
            Return _accountSid
        End Get
        Set
            ' Compares contents through Common.IsArraySame rather than by reference. The same
            ' helper guards every array and list setter in this class except LogonHours.
            If Common.IsArraySame(Value, _accountSid) Then

            Else
                _accountSid = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The GUID associated with the user account. LDAP syntax = objectGUID. Legacy (pre-Windows 2000) = objectGUID.
    ''' </summary>
    ''' <value></value>
    Public Property AccountGuid As String
        Get
            Return _accountGuid
        End Get
        Set
            If String.Compare(Value, _accountGuid, StringComparison.InvariantCulture) = 0 Then

            Else
                _accountGuid = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' If set, the user will not be able to change the account password.
    ''' </summary>
    ''' <value></value>
    Public Property UserCannotChangePasswordAD As Boolean
        Get
            Return _userCannotChangePasswordAd
        End Get
        Set
            ' Turning this flag on is refused silently while MustChangePasswordAtNextLogonAD is
            ' True, so the two are never both set through this property. Turning it off is always
            ' accepted.
            If Value = _userCannotChangePasswordAd Then
            Else
                If Value = True Then
                    If Me.MustChangePasswordAtNextLogonAD = True Then
                        'Trap!
                        Return
                    Else
                        _userCannotChangePasswordAd = Value
                        _Modified = True
                    End If
                Else
                    _userCannotChangePasswordAd = Value
                    _Modified = True
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' If set, the user logon password will not expire.
    ''' AD value 1 = dontExpirePasswd
    ''' AD value 65536 = DONT_EXPIRE_PASSWORD
    ''' </summary>
    ''' <value></value>
    Public Property PasswordNeverExpiresAD As Boolean
        Get
            Return _passwordNeverExpiresAD
        End Get
        Set
            If Value = _passwordNeverExpiresAD Then
            Else
                _passwordNeverExpiresAD = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Is true if the account password must be changed at next logon.
    ''' </summary>
    ''' <value></value>
    Public Property MustChangePasswordAtNextLogonAD As Boolean
        Get
            ' The literal has no date part, so it equals DateTime.MinValue. Any other
            ' PasswordLastSetAD value, including MaxValue, reads as False.
            Return _passwordLastSetAD = #00:00:00#
        End Get
        Set
            ' Setting True is ignored when PasswordNeverExpiresAD is on. Setting False stores
            ' MaxValue instead of a real change time. Both writes go through PasswordLastSetAD and
            ' so set Modified.
            If Value = True Then
                If PasswordNeverExpiresAD = False Then
                    PasswordLastSetAD = #00:00:00#
                End If
            Else
                PasswordLastSetAD = DateTime.MaxValue
            End If

        End Set
    End Property

    ''' <summary>
    ''' The last date and time the user password was changed.
    ''' </summary>
    ''' <value></value>
    Public Property PasswordLastSetAD As DateTime
        Get
            Return _passwordLastSetAD
        End Get
        Set
            If Value = _passwordLastSetAD Then
            Else
                _passwordLastSetAD = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property CreatedDateAD As DateTime
        Get
            Return _createdDateAD
        End Get
        Set
            If Value = _createdDateAD Then
            Else
                _createdDateAD = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' If set, the user logon process is enabled.
    ''' </summary>
    ''' <value></value>
    Public Property EnabledAD As Boolean
        Get
            Return _enabledAD
        End Get
        Set
            If Value = _enabledAD Then

            Else
                _enabledAD = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' SetByUser
    ''' </summary>
    ''' <value></value>
    Public Property AccountExpiresAD As DateTime
        Get
            Return _accountExpiresAD
        End Get
        Set
            If Value = _accountExpiresAD Then

            Else
                _accountExpiresAD = Value
                _Modified = True
            End If
        End Set
    End Property

#End Region


#Region "Public Variables"

    ''' <summary>
    ''' A reference to the DirectoryEntry object for the associated profile.
    ''' Only Loaded AD
    ''' </summary>
    ''' <value></value>
    Public Property DirectoryEntry As DirectoryEntry
        Get
            Return _directoryEntry
        End Get
        Set
            ' No equality test here. Every assignment sets Modified, even one that stores the same
            ' entry again.
            _directoryEntry = Value
            _Modified = True
        End Set
    End Property

    ''' <summary>
    ''' Enabled flag must always be set otherwise all SSO will be declined when logging into a trusted service.
    ''' </summary>
    ''' <value></value>
    Public Property Enabled As Boolean
        Get
            Return _enabled
        End Get
        Set
            If Value = _enabled Then

            Else
                _enabled = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Standard, PinGrid, PinPhrase
    ''' </summary>
    ''' <value></value>
    Public Property APL As ApplicationProviderLibraries
        Get
            Return _APL
        End Get
        Set
            If Value = _APL Then

            Else
                _APL = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Is a collection of bad login timestamps used for lockout tracking.
    ''' </summary>
    ''' <value></value>
    Public Property BadLogins As DateTime()
        Get
            Return _badLogins
        End Get
        Set
            If Common.IsArraySame(Value, _badLogins) Then

            Else
                _badLogins = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The user mobile number for SMS 2FA
    ''' </summary>
    ''' <value></value>
    Public Property MobileNumber As String
        Get
            Return _mobileNumber
        End Get
        Set
            If String.Compare(Value, _mobileNumber, StringComparison.InvariantCulture) = 0 Then

            Else
                _mobileNumber = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property MobilePrivate As Boolean
        Get
            Return _mobilePrivate
        End Get
        Set
            If Value = _mobilePrivate Then

            Else
                _mobilePrivate = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property MailAddress As String
        Get
            Return _mailAddress
        End Get
        Set
            If String.Compare(Value, _mailAddress, StringComparison.InvariantCulture) = 0 Then

            Else
                ' An empty or Nothing value clears the address. Any other value must pass
                ' IsEmailAddressFormat, which also accepts a semicolon-separated list. A rejected
                ' value throws and leaves the field unchanged; MailAddress2 follows the same rule.
                If IsEmailAddressFormat(Value) Or String.IsNullOrEmpty(Value) Then
                    _mailAddress = Value
                    _Modified = True
                Else
                    Throw New ApplicationException(String.Format("The string ""{0}"" is not a valid email address format.", Value))
                End If
            End If
        End Set
    End Property

    Public Property MailAddress2 As String
        Get
            Return _mailAddress2
        End Get
        Set
            If String.Compare(Value, _mailAddress2, StringComparison.InvariantCulture) = 0 Then

            Else
                If IsEmailAddressFormat(Value) Or String.IsNullOrEmpty(Value) Then
                    _mailAddress2 = Value
                    _Modified = True
                Else
                    Throw New ApplicationException(String.Format("The string ""{0}"" is not a valid email address format.", Value))
                End If
            End If
        End Set
    End Property

    Public Property ValidFrom As DateTime
        Get
            Return _validFrom
        End Get
        Set
            If Value = _validFrom Then

            Else
                _validFrom = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property ValidTo As DateTime
        Get
            Return _validTo
        End Get
        Set
            If Value = _validTo Then

            Else
                _validTo = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property Devices As List(Of Device)
        Get
            Return _devices
        End Get
        Set
            If Common.IsArraySame(Value, _devices) Then

            Else
                _devices = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property Credentials As List(Of Credential)
        Get
            Return _credentials
        End Get
        Set
            If Common.IsArraySame(Value, _credentials) Then

            Else
                _credentials = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property KeySetupParameters As Fenrirex.Push.KeySetupParameters
        Get
            Return _keySetupParameters
        End Get
        Set
            ' Equals is called on the incoming value, so assigning Nothing throws
            ' NullReferenceException. Assigning an equal value leaves Modified alone.
            If Value.Equals(_keySetupParameters) Then
            Else
                _keySetupParameters = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property CredentialOptions As CredentialOptions
        Get
            Return _credentialOptions
        End Get
        Set
            ' Same rule as KeySetupParameters: Equals is called on the new value, so Nothing
            ' cannot be assigned.
            If Value.Equals(_credentialOptions) Then
            Else
                _credentialOptions = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property UserSeed As String
        Get
            Return _userSeed
        End Get
        Set
            If String.Compare(Value, _userSeed, StringComparison.InvariantCulture) = 0 Then

            Else
                _userSeed = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property UserSalt As String
        Get
            Return _userSalt
        End Get
        Set
            If String.Compare(Value, _userSalt, StringComparison.InvariantCulture) = 0 Then

            Else
                _userSalt = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property SMSRetryQueue As DateTime()
        Get
            Return _SMSRetryQueue
        End Get
        Set
            If Common.IsArraySame(Value, _SMSRetryQueue) Then

            Else
                _SMSRetryQueue = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RandomiseAdPassword As Boolean
        Get
            Return _randomiseAdPassword
        End Get
        Set
            If Value = _randomiseAdPassword Then

            Else
                _randomiseAdPassword = Value
                _Modified = True
            End If
        End Set
    End Property


    Public Property Description As String
        Get
            Return _description
        End Get
        Set
            If String.Compare(Value, _description, StringComparison.InvariantCulture) = 0 Then

            Else
                _description = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property LogonHours As Byte()
        Get
            Return _logonHours
        End Get
        Set
            ' Compared by reference with Is, not by contents. A new array with identical bytes
            ' still counts as a change and sets Modified.
            If Value Is _logonHours Then

            Else
                _logonHours = Value
                _Modified = True
            End If
        End Set
    End Property



    Public Property LockedOut As Boolean
        Get
            ' Reading this runs IsLockedOut. That method throws unless LoadedProtected is True,
            ' and it may clear or trim BadLogins and call Save as a side effect.
            Return IsLockedOut()
        End Get
        Set
            ' Only clearing is allowed. False drops every recorded bad login at once, and True
            ' throws.
            If Value = True Then
                Throw New ArgumentException("LockedOut can only be set to False.")
            Else
                If _badLogins Is Nothing Then

                Else
                    _badLogins = Nothing
                    _Modified = True
                End If
            End If
        End Set
    End Property

    Public Property OnlineVaultAdPassword As String
        Get
            Return _onlineVaultAdPassword
        End Get
        Set
            If String.Compare(Value, _onlineVaultAdPassword, StringComparison.InvariantCulture) = 0 Then

            Else
                _onlineVaultAdPassword = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' If SetByUser, forces a PasswordChange is required.
    ''' </summary>
    ''' <value></value>
    Public Property PasswordLengthAD As Integer
        Get
            Return _passwordLengthAD
        End Get
        Set
            If _passwordLengthAD = Value Then
            Else
                _passwordLengthAD = Value
                _Modified = True
            End If
        End Set
    End Property


    Public Property PsmOnly As Boolean
        Get
            Return _psmOnly
        End Get
        Set
            ' For external users any change is ignored silently and the current value is kept.
            If _psmOnly = Value Then

            ElseIf ExternalUser Then
                ' Do not allow PSM applications for external users

            Else
                _psmOnly = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property RequireBiometricSeed As Boolean
        Get
            Return _requireBiometricSeed
        End Get
        Set
            If _requireBiometricSeed = Value Then

            Else
                _requireBiometricSeed = Value
                _Modified = True
                ' The same value is sent to apps as the rb entry of GetPairingData. A change
                ' therefore flags hosted devices to resync, but only when the protected data is
                ' loaded.
                If Me.LoadedProtected Then
                    ' Flag all active devices as out of sync
                    Me.SetDevicesMustSync()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The TimeStamp of the most recent Radius Access-ChallengeSet message. This will allow the Fenrirex.Radius.Server class to match the TimeStamp in the received Access-Challenge-Response.
    ''' </summary>
    Public Property RadiusAccessChallengeSet As DateTime
        Get
            Return _radiusAccessChallengeSet
        End Get
        Set
            If Value = _radiusAccessChallengeSet Then

            Else
                _radiusAccessChallengeSet = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' If set, Emergency Override Access is enabled.
    ''' </summary>
    ''' <value></value>
    Public Property EmergencyOverrideEnabled As Boolean
        Get
            Return _emergencyOverrideEnabled
        End Get
        Set
            If _emergencyOverrideEnabled = Value Then

            Else
                ' Any change of this flag restarts the window: the set time becomes now, the use
                ' count returns to 0 and the code is cleared. Assigning the current value again
                ' does none of this, so re-enabling an override that is already on keeps its old
                ' window and use count.
                _emergencyOverrideEnabled = Value
                _emergencyOverrideSet = DateTime.Now
                _emergencyOverrideUses = 0
                _emergencyOverrideCode = String.Empty
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates how Emergency Override access will expire.
    ''' </summary>
    ''' <value></value>
    Public Property EmergencyOverrideExpiryMethod As TemporaryAccessCodeExpiryMethods
        Get
            Return _emergencyOverrideExpiryMethod
        End Get
        Set
            If Value = _emergencyOverrideExpiryMethod Then

            Else
                _emergencyOverrideExpiryMethod = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Indicates if Emergency Override access must use the current Active Directory password or entry of a separate code.
    ''' </summary>
    ''' <value></value>
    Public Property EmergencyOverrideUseADpassword As Boolean
        Get
            Return _emergencyOverrideUseADpassword
        End Get
        Set
            If Value = _emergencyOverrideUseADpassword Then

            Else
                _emergencyOverrideUseADpassword = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property EmergencyOverrideCode As String
        Get
            Return _emergencyOverrideCode
        End Get
        Set
            If String.Compare(Value, _emergencyOverrideCode, StringComparison.InvariantCulture) = 0 Then

            Else
                _emergencyOverrideCode = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property EmergencyOverrideSet As DateTime
        Get
            Return _emergencyOverrideSet
        End Get
        Set
            If Value = _emergencyOverrideSet Then

            Else
                _emergencyOverrideSet = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property EmergencyOverrideUses As Integer
        Get
            Return _emergencyOverrideUses
        End Get
        Set
            If Value = _emergencyOverrideUses Then

            Else
                _emergencyOverrideUses = Value
                _Modified = True
            End If
        End Set
    End Property

#End Region


#Region "Public variables - PinGrid"

    ''' <summary>
    ''' True once a pattern hash is stored. An empty string counts as not provisioned.
    ''' </summary>
    Public ReadOnly Property PinGridProvisioned As Boolean
        Get
            Return Not String.IsNullOrEmpty(PinGridMIP)
        End Get
    End Property

    Public Property PinGridMIP As String '"1,2,3,4,5,6,7,8,9,0" ' Must contain a minimum of 6 elements, also random to prevent matching pattern
        Get
            Return _pinGridMIP
        End Get
        Set
            If String.Compare(Value, _pinGridMIP, StringComparison.InvariantCulture) = 0 Then

            Else
                _pinGridMIP = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridLastLogins As String()
        Get
            Return _pinGridLastLogins
        End Get
        Set
            If Common.IsArraySame(Value, _pinGridLastLogins) Then

            Else
                _pinGridLastLogins = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPCreationDate As DateTime
        Get
            Return _pinGridMIPCreationDate
        End Get
        Set
            If Value = _pinGridMIPCreationDate Then

            Else
                _pinGridMIPCreationDate = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMatrixNumberOfSquares As Integer
        Get
            Return _pinGridMatrixNumberOfSquares
        End Get
        Set
            If Value = _pinGridMatrixNumberOfSquares Then

            Else
                _pinGridMatrixNumberOfSquares = Value
                _Modified = True

                ' Grid size is sent to apps as gs in GetPairingData, so a change flags hosted
                ' devices for resync when the protected data is loaded.
                If Me.LoadedProtected Then
                    ' Flag all active devices as out of sync
                    Me.SetDevicesMustSync()
                End If
            End If
        End Set
    End Property

    Public Property PinGridMIPHistory As String()
        Get
            Return _pinGridMIPHistory
        End Get
        Set
            If Common.IsArraySame(Value, _pinGridMIPHistory) Then

            Else
                _pinGridMIPHistory = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPMustChange As Boolean
        Get
            Return _pinGridMIPMustChange
        End Get
        Set
            If Value = _pinGridMIPMustChange Then

            Else
                _pinGridMIPMustChange = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridMIPNeverExpires As Boolean
        Get
            Return _pinGridMIPNeverExpires
        End Get
        Set
            If Value = _pinGridMIPNeverExpires Then

            Else
                _pinGridMIPNeverExpires = Value
                _Modified = True
            End If
        End Set
    End Property

    Public ReadOnly Property PinGridMIPExpiryDate As DateTime
        Get

            ' A never-expiring pattern and a policy maximum age of 0 both return a fixed
            ' far-future date. Otherwise the result is the creation date plus PinGridMIPMaxAge
            ' days; for example, a maximum age of 90 expires 90 days after creation. Reaching the
            ' policy branch without loaded settings throws.
            If _pinGridMIPNeverExpires Then
                Return New DateTime(9999, 1, 1)
            Else
                If _globalsettings Is Nothing Then
                    Throw New ApplicationException("User was not loaded.")
                End If

                If _globalsettings.PinGridMIPMaxAge = 0 Then
                    Return New DateTime(9999, 1, 1)
                Else
                    Return _pinGridMIPCreationDate.AddDays(_globalsettings.PinGridMIPMaxAge)
                End If
            End If
        End Get
    End Property

    Public ReadOnly Property PinGridMIPdaysSinceLastChanged As Integer
        Get

            ' ToBinary is 0 only for a default DateTime with unspecified kind, meaning no creation
            ' date was ever recorded. That case reports 0 days instead of a count measured from
            ' year 1.
            If _pinGridMIPCreationDate.ToBinary = 0 Then
                Return 0
            Else
                ' DateDiff by day counts calendar-day boundaries crossed, not elapsed 24-hour
                ' periods. For example, 23:59 yesterday to 00:01 today gives 1.
                Return DateDiff(DateInterval.Day, _pinGridMIPCreationDate, DateTime.Now)
            End If
        End Get
    End Property

    Public Property PinGridRequire2FA As Boolean
        Get
            Return _pinGridRequire2FA
        End Get
        Set
            ' While PinGridEnable2FA is off, True is coerced to False. When enabling both, set
            ' PinGridEnable2FA before this property.
            If _pinGridEnable2FA Then
                If Value = _pinGridRequire2FA Then

                Else
                    _pinGridRequire2FA = Value
                    _Modified = True
                End If
            Else
                ' Mask property setting until functionality is enabled.
                If Value = False Then

                Else
                    _pinGridRequire2FA = False
                    _Modified = True
                End If
            End If
        End Set
    End Property

    Public Property PinGridEnable2FA As Boolean
        Get
            Return _pinGridEnable2FA
        End Get
        Set
            If Value = _pinGridEnable2FA Then

            Else
                _pinGridEnable2FA = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridTokenBuffer As String()
        Get
            Return _pinGridTokenBuffer
        End Get
        Set
            If Common.IsArraySame(Value, _pinGridTokenBuffer) Then

            Else
                _pinGridTokenBuffer = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridTokenLifespan As Integer
        Get
            Return _pinGridTokenLifespan
        End Get
        Set
            If Value = _pinGridTokenLifespan Then

            Else
                _pinGridTokenLifespan = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridDelivery As DeliveryMethods
        Get
            Return _pinGridDelivery
        End Get
        Set
            If Value = _pinGridDelivery Then

            Else
                _pinGridDelivery = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinGridQueueType As QueueOptions
        Get
            Return _pinGridQueueType
        End Get
        Set
            If Value = _pinGridQueueType Then

            Else
                _pinGridQueueType = Value
                _Modified = True
            End If
        End Set
    End Property

#End Region


#Region "Public variables - PinPhrase"

    Public ReadOnly Property PinPhraseProvisioned As Boolean
        Get
            ' Provisioned means at least one stored answer, not necessarily as many as the policy
            ' requires.
            Return (Not PinPhraseAnswers Is Nothing AndAlso PinPhraseAnswers.Length > 0)
        End Get
    End Property

    Public Property PinPhraseLastLogins As String()
        Get
            Return _pinPhraseLastLogins
        End Get
        Set
            If Common.IsArraySame(Value, _pinPhraseLastLogins) Then

            Else
                _pinPhraseLastLogins = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseAnswersMustChange As Boolean
        Get
            Return _pinPhraseAnswersMustChange
        End Get
        Set
            If Value = _pinPhraseAnswersMustChange Then

            Else
                _pinPhraseAnswersMustChange = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseCodeLength As Integer
        Get
            Return _pinPhraseCodeLength
        End Get
        Set
            ' Zero skips all validation and may be stored. Otherwise the value must lie between 3
            ' and 10 and be shorter than the shortest stored answer. With answers of lengths 4 and
            ' 6, a code length of 3 passes but 4 throws. When no answers exist, only the 3 to 10
            ' range applies.
            If Value = 0 Then
            ElseIf Value < PinPhraseCodeLengthMinimum Then
                Throw New ArgumentOutOfRangeException("PinPhraseCodeLength cannot be less than " & PinPhraseCodeLengthMinimum & " characters.")
            ElseIf Value > PinPhraseCodeLengthMaximum Then
                Throw New ArgumentOutOfRangeException("PinPhraseCodeLength cannot be greater than " & PinPhraseCodeLengthMaximum & " characters.")
            Else
                Dim shortestAnswerLength As Integer = Fenrirex.PinPhrase.Engine.GetShortestAnswerLength(PinPhraseAnswers)
                If PinPhraseAnswers IsNot Nothing AndAlso PinPhraseAnswers.Length > 0 AndAlso Value >= shortestAnswerLength Then
                    Throw New ArgumentOutOfRangeException("PinPhraseCodeLength must be less than the shortest answer which is " & shortestAnswerLength & " characters.")
                End If
            End If
            If Value = _pinPhraseCodeLength Then
            Else
                _pinPhraseCodeLength = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseRequire2FA As Boolean
        Get
            Return _pinPhraseRequire2FA
        End Get
        Set
            ' Same masking as PinGridRequire2FA: set PinPhraseEnable2FA first, or True is turned
            ' into False.
            If _pinPhraseEnable2FA Then
                If Value = _pinPhraseRequire2FA Then

                Else
                    _pinPhraseRequire2FA = Value
                    _Modified = True
                End If
            Else
                ' Mask property setting until functionality is enabled.
                If Value = False Then

                Else
                    _pinPhraseRequire2FA = False
                    _Modified = True
                End If
            End If
        End Set
    End Property

    Public Property PinPhraseEnable2FA As Boolean
        Get
            Return _pinPhraseEnable2FA
        End Get
        Set
            If Value = _pinPhraseEnable2FA Then

            Else
                _pinPhraseEnable2FA = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' List of question answers.
    ''' </summary>
    ''' <value></value>
    Public Property PinPhraseAnswers As String()
        Get
            Return _pinPhraseAnswers
        End Get
        Set
            If Common.IsArraySame(Value, _pinPhraseAnswers) Then

            Else
                _pinPhraseAnswers = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseTokenBuffer As String()
        Get
            Return _pinPhraseTokenBuffer
        End Get
        Set
            If Common.IsArraySame(Value, _pinPhraseTokenBuffer) Then

            Else
                _pinPhraseTokenBuffer = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseTokenLifespan As Integer
        Get
            Return _pinPhraseTokenLifespan
        End Get
        Set
            If Value = _pinPhraseTokenLifespan Then

            Else
                _pinPhraseTokenLifespan = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseDelivery As DeliveryMethods
        Get
            Return _pinPhraseDelivery
        End Get
        Set
            If Value = _pinPhraseDelivery Then

            Else
                _pinPhraseDelivery = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPhraseQueueType As QueueOptions
        Get
            Return _pinPhraseQueueType
        End Get
        Set
            If Value = _pinPhraseQueueType Then

            Else
                _pinPhraseQueueType = Value
                _Modified = True
            End If
        End Set
    End Property

#End Region


#Region "Public variables - PinPass"

    Public ReadOnly Property PinPassProvisioned As Boolean
        Get
            ' Provisioning is inferred from a non-zero OTP length rather than from the PinPass bit
            ' in APL.
            Return (PinPassOTPLength > 0)
        End Get
    End Property

    ''' <summary>
    ''' PIN string used by PINpass OTP system.
    ''' </summary>
    ''' <value></value>
    Public Property PinPassPIN As String
        Get
            Return _pinPassPIN
        End Get
        Set
            If String.Compare(Value, _pinPassPIN, StringComparison.InvariantCulture) = 0 Then

            Else
                _pinPassPIN = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassLastLogins As String()
        Get
            Return _pinPassLastLogins
        End Get
        Set
            If Common.IsArraySame(Value, _pinPassLastLogins) Then

            Else
                _pinPassLastLogins = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The current PIN must be changed at next logon.
    ''' </summary>
    ''' <value></value>
    Public Property PinPassPINMustChange As Boolean
        Get
            Return _pinPassPINMustChange
        End Get
        Set
            If Value = _pinPassPINMustChange Then

            Else
                _pinPassPINMustChange = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassOTPLength As Integer
        Get
            Return _pinPassCodeLength
        End Get
        Set
            ' Zero is refused while the PinPass bit is set in APL, so DisablePinPass must run
            ' before the length can be cleared. Non-zero values must fall within the 6 to 8
            ' constants.
            If Value = 0 Then
                If PinPassEnabled() Then
                    Throw New ArgumentOutOfRangeException(String.Format("PinPassOTPLength cannot be zero if the user is provisioned for {0}.", Common.NormaliseProductName(ApplicationProviderLibraries.PinPass)))
                End If
            Else
                If Value < PinPassOTPLengthMinimum Then
                    Throw New ArgumentOutOfRangeException(String.Format("PinPassOTPLength cannot be less than {0}.", PinPassOTPLengthMinimum))
                ElseIf Value > PinPassOTPLengthMaximum Then
                    Throw New ArgumentOutOfRangeException(String.Format("PinPassOTPLength cannot be greater than {0}.", PinPassOTPLengthMaximum))
                End If
            End If
            If Value = _pinPassCodeLength Then
            Else
                _pinPassCodeLength = Value
                _Modified = True

                ' The length is sent to apps as cl in GetPairingData, so a change flags hosted
                ' devices for resync when the protected data is loaded.
                If Me.LoadedProtected Then
                    ' Flag all active devices as out of sync
                    Me.SetDevicesMustSync()
                End If
            End If
        End Set
    End Property

    Public Property PinPassPINisADpassword As Boolean
        Get
            Return _pinPassPINisADpassword
        End Get
        Set
            If Value = _pinPassPINisADpassword Then

            Else
                _pinPassPINisADpassword = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassTokenBuffer As String()
        Get
            Return _pinPassTokenBuffer
        End Get
        Set
            If Common.IsArraySame(Value, _pinPassTokenBuffer) Then

            Else
                _pinPassTokenBuffer = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassTokenLifespan As Integer
        Get
            Return _pinPassTokenLifespan
        End Get
        Set
            If Value = _pinPassTokenLifespan Then

            Else
                _pinPassTokenLifespan = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassDelivery As DeliveryMethods
        Get
            Return _pinPassDelivery
        End Get
        Set
            If Value = _pinPassDelivery Then

            Else
                _pinPassDelivery = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassQueueType As QueueOptions
        Get
            Return _pinPassQueueType
        End Get
        Set
            If Value = _pinPassQueueType Then

            Else
                _pinPassQueueType = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PinPassTokensPerMessage As Integer
        Get
            Return _pinPassTokensPerMessage
        End Get
        Set
            If Value = _pinPassTokensPerMessage Then

            Else
                _pinPassTokensPerMessage = Value
                _Modified = True
            End If
        End Set
    End Property

#End Region


#Region "Public variables - YubiKey OTP"

    Public Property YubiKeyOtpPin As String
        Get
            Return _yubiKeyOtpPin
        End Get
        Set
            If String.Compare(Value, _yubiKeyOtpPin, StringComparison.InvariantCulture) = 0 Then

            Else
                _yubiKeyOtpPin = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpPinIsAdPassword As Boolean
        Get
            Return _yubiKeyOtpPinIsAdPassword
        End Get
        Set
            If Value = _yubiKeyOtpPinIsAdPassword Then

            Else
                _yubiKeyOtpPinIsAdPassword = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpPinMustChange As Boolean
        Get
            Return _yubiKeyOtpPinMustChange
        End Get
        Set
            If Value = _yubiKeyOtpPinMustChange Then
            Else
                _yubiKeyOtpPinMustChange = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpLastLogins As String()
        Get
            Return _yubiKeyOtpLastLogins
        End Get
        Set
            If Common.IsArraySame(Value, _yubiKeyOtpLastLogins) Then

            Else
                _yubiKeyOtpLastLogins = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property YubiKeyOtpProvisioned As Boolean
        Get
            Return _yubiKeyOtpProvisioned
        End Get
        Set
            If Value = _yubiKeyOtpProvisioned Then

            Else
                _yubiKeyOtpProvisioned = Value
                _Modified = True
            End If
        End Set
    End Property

#End Region


#Region "Public variables - Push"

    Public Property PushLastLogins As String()
        Get
            Return _pushLastLogins
        End Get
        Set
            If Common.IsArraySame(Value, _pushLastLogins) Then

            Else
                _pushLastLogins = Value
                _Modified = True
            End If
        End Set
    End Property

    Public Property PushDeclinedLogins As DateTimeOffset()
        Get
            Return _pushDeclinedLogins
        End Get
        Set
            If Common.IsArraySame(Value, _pushDeclinedLogins) Then

            Else
                _pushDeclinedLogins = Value
                _Modified = True
            End If
        End Set
    End Property

    ''' <summary>
    '''   Returns whether push notifications are currently throttled for this user and for how long.
    ''' </summary>
    Public Function GetPushThrottled() As (Boolean, TimeSpan)

        _log.AddHeader2("GetPushThrottled")

        ' Declines are kept for four hours. Each retained decline adds fifteen minutes of
        ' throttling, measured from the newest decline at index 0, which RecordDeclinedPush
        ' inserts first.
        Dim declinedRetention As New TimeSpan(4, 0, 0)
        Dim throttlePerDecline As New TimeSpan(0, 15, 0)
        Dim count As Integer = 0
        Dim listChanged As Boolean = False
        Dim listPushDeclinedLogins As New List(Of DateTimeOffset)

        If Me.PushDeclinedLogins Is Nothing Then
            _log.AddText("PushDeclinedLogins: Nothing", True, "GetPushThrottled")
        Else
            For Each declinedLogin As DateTimeOffset In Me.PushDeclinedLogins
                count += 1
                ' Expired declines are dropped here. If any were dropped, the trimmed array is
                ' saved at once, so calling this read-style method can write the profile.
                If declinedLogin.UtcDateTime.Add(declinedRetention) > DateTime.UtcNow Then
                    _log.AddText(String.Format("Retaining PushDeclinedLogins {0}: {1}", count, declinedLogin.UtcDateTime), True, "GetPushThrottled")
                    listPushDeclinedLogins.Add(declinedLogin)
                Else
                    _log.AddText(String.Format("Removing PushDeclinedLogins {0}: {1}", count, declinedLogin.UtcDateTime), True, "GetPushThrottled")
                    listChanged = True
                End If
            Next
        End If

        If listChanged Then
            Me.PushDeclinedLogins = listPushDeclinedLogins.ToArray
            ' Save hands the whole object to the connection and then clears Modified, so any other
            ' unsaved edits on this user are written too.
            Me.Save()
        End If

        If listPushDeclinedLogins.Count = 0 Then
            _log.AddText("listPushDeclinedLogins: 0", True, "GetPushThrottled")
            _log.AddText("Returning: False", True, "GetPushThrottled")
            _log.AddLineBlank()
            ' TimeSpan.MinValue, not TimeSpan.Zero, is the wait value in both not-throttled
            ' returns. Callers should test the Boolean before using the span.
            Return (False, TimeSpan.MinValue)
        Else
            ' Example: three retained declines give 45 minutes. If the newest was at 10:00 UTC and
            ' it is now 10:20, the method returns True with 25 minutes remaining.
            Dim totalThrottleTime As New TimeSpan(listPushDeclinedLogins.Count * throttlePerDecline.Ticks)
            _log.AddText(String.Format("totalThrottleTime: {0} minutes", totalThrottleTime.TotalMinutes), True, "GetPushThrottled")
            Dim currentTime As DateTime = DateTime.UtcNow
            ' Index 0 is the newest entry only as long as every writer of PushDeclinedLogins keeps
            ' the newest-first order.
            Dim throttledUntil As DateTime = listPushDeclinedLogins(0).UtcDateTime.Add(totalThrottleTime)
            If throttledUntil > currentTime Then
                _log.AddText("Returning: True", True, "GetPushThrottled")
                _log.AddLineBlank()
                Return (True, throttledUntil - currentTime)
            Else
                _log.AddText("Returning: False", True, "GetPushThrottled")
                _log.AddLineBlank()
                Return (False, TimeSpan.MinValue)
            End If
        End If

    End Function

#End Region


#Region "Public variables - OATH"

    Public Property OathLastLogins As Int64()
        Get
            Return _oathLastLogins
        End Get
        Set
            If Common.IsArraySame(Value, _oathLastLogins) Then

            Else
                _oathLastLogins = Value
                _Modified = True
            End If
        End Set
    End Property

#End Region


#Region "Public Functions"

    ''' <summary>
    ''' Merges last-login records from every method into one distinct list of yyyyMMddHHmm0000
    ''' strings, newest first. Grid and phrase entries are used as stored. PinPass, YubiKey and push
    ''' entries are decoded through their engines, and OATH counters are converted by Oath.Engine.
    ''' An entry that fails to decode is logged and left out, so one bad record never stops the
    ''' merge.
    ''' </summary>
    Public Function GetLastLogins() As String()

        _log.AddHeader1("GetLastLogins")

        ' The HashSet drops duplicates, so two methods recording the same minute produce a single
        ' entry.
        Dim resultCollection As HashSet(Of String) = New HashSet(Of String)

        ' Marker value recorded for a reset rather than a real MFA logon. Every source below skips
        ' it, so it never appears in the result.
        Dim dtEpoch As String = "1970010100000000"

        If PinGridLastLogins IsNot Nothing Then
            For Each entry As String In PinGridLastLogins
                If Not String.IsNullOrEmpty(entry) Then
                    If entry = dtEpoch Then
                        ' Not MFA - Skip.
                    Else
                        _log.AddText("Adding PinGridLastLogins entry: " & entry, True, "GetLastLogins")
                        resultCollection.Add(entry)
                    End If
                End If
            Next
        End If

        If PinPhraseLastLogins IsNot Nothing Then
            For Each entry As String In PinPhraseLastLogins
                If Not String.IsNullOrEmpty(entry) Then
                    If entry = dtEpoch Then
                        ' Not MFA - Skip.
                    Else
                        _log.AddText("Adding PinPhraseLastLogins entry: " & entry, True, "GetLastLogins")
                        resultCollection.Add(entry)
                    End If
                End If
            Next
        End If

        If PinPassLastLogins IsNot Nothing Then
            For Each encryptedEntry As String In PinPassLastLogins
                Dim convertedEntry As String = ""
                Try
                    convertedEntry = Engine.ConvertPinPassHexMessageToStandardMessage(encryptedEntry, 60)
                Catch ex As Exception
                    _log.AddText("Error in ConvertPinPassHexMessageToStandardMessage: " & ex.ToString, True, "GetLastLogins")
                End Try
                If Not String.IsNullOrEmpty(convertedEntry) Then
                    If convertedEntry = dtEpoch Then
                        ' Not MFA - Skip.
                    Else
                        _log.AddText("Adding converted PinPassLastLogins message: " & convertedEntry & " for entry: " & encryptedEntry, True, "GetLastLogins")
                        resultCollection.Add(convertedEntry)
                    End If
                End If
            Next
        End If

        If Me.YubiKeyOtpLastLogins IsNot Nothing Then
            For Each encryptedEntry As String In Me.YubiKeyOtpLastLogins
                Dim convertedEntry As String = ""
                Try
                    convertedEntry = Fenrirex.Yubikey.Engine.ConvertPinPassHexMessageToStandardMessage(encryptedEntry, 60)
                Catch ex As Exception
                    _log.AddText("Error in ConvertPinPassHexMessageToStandardMessage: " & ex.ToString, True, "GetLastLogins")
                End Try
                If Not String.IsNullOrEmpty(convertedEntry) Then
                    If convertedEntry = dtEpoch Then
                        ' Not MFA - Skip.
                    Else
                        _log.AddText("Adding converted YubiKeyLastLogins message: " & convertedEntry & " for entry: " & encryptedEntry, True, "GetLastLogins")
                        resultCollection.Add(convertedEntry)
                    End If
                End If
            Next
        End If

        If PushLastLogins IsNot Nothing Then
            For Each encryptedEntry As String In PushLastLogins
                Dim convertedEntry As String = ""
                Try
                    convertedEntry = Engine.ConvertPinPassHexMessageToStandardMessage(encryptedEntry, 60)
                Catch ex As Exception
                    _log.AddText("Error ConvertPinPassHexMessageToStandardMessage: " & ex.ToString, True, "GetLastLogins")
                End Try
                If Not String.IsNullOrEmpty(convertedEntry) Then
                    If convertedEntry = dtEpoch Then
                        ' Not MFA - Skip.
                    Else
                        _log.AddText("Adding converted PushLastLogins message: " & convertedEntry & " for entry: " & encryptedEntry, True, "GetLastLogins")
                        resultCollection.Add(convertedEntry)
                    End If
                End If
            Next
        End If

        If OathLastLogins IsNot Nothing Then
            For Each counter As Int64 In OathLastLogins
                Dim convertedEntry As String = ""
                Try
                    convertedEntry = Oath.Engine.ConvertCounterToStandardMessage(counter, 30, _log)
                Catch ex As Exception
                    _log.AddText("Error in ConvertCounterToStandardMessage: " & ex.ToString, True, "GetLastLogins")
                End Try
                If Not String.IsNullOrEmpty(convertedEntry) Then
                    If convertedEntry = dtEpoch Then
                        ' Not MFA - Skip.
                    Else
                        _log.AddText("Adding converted OathLastLogins message: " & convertedEntry & " for counter: " & counter, True, "GetLastLogins")
                        resultCollection.Add(convertedEntry)
                    End If
                End If
            Next
            _log.AddText("resultCollection count after Oath: " & resultCollection.Count, True, "GetLastLogins")
        End If

        ' Entries are fixed-width digit strings, so an ordinal descending sort puts them newest
        ' first without parsing any dates.
        Dim sortedEntries As String() = resultCollection.OrderByDescending(Function(entry) entry, StringComparer.Ordinal).ToArray

        _log.AddText("Returning merged list size: " & resultCollection.Count, True, "GetLastLogins")
        _log.AddLineBlank()

        Return sortedEntries

    End Function


    ''' <summary>
    '''   Return a System.DateTime which represents the most recent last logon with the specified MFA technology.
    ''' </summary>
    ''' <param name="technology"></param>
    ''' <returns></returns>
    Public Function GetLastLogonMfa(ByVal technology As ApplicationProviderLibraries) As DateTime

        ' Returns DateTime.MinValue when no usable entries exist. Otherwise it returns the newest
        ' entry parsed to minute precision, with seconds set to 0.
        _log.AddHeader1("GetLastLogonMfa")

        _log.AddText("Received Values            technology: " & technology.ToString, True, "GetLastLogonMfa")

        Dim mfaDate As DateTime

        ' All reuses GetLastLogins, whose first element is already the newest across every method.
        If technology = ApplicationProviderLibraries.All Then
            'Return Most Recent MFA Timestamp.
            Dim lastEntries() As String = Me.GetLastLogins()
            If lastEntries Is Nothing OrElse lastEntries.Length = 0 Then
                ' No entries found
                _log.AddText("No previous MFA logon entries found.", True, "GetLastLogonMfa")
                mfaDate = #00:00:00#
            Else
                Dim mostRecentEntry As String = lastEntries(0)
                _log.AddText("Most recent MFA logon entry: " & mostRecentEntry, True, "GetLastLogonMfa")
                ' Characters 1-4 give the year, 5-6 the month, 7-8 the day, 9-10 the hour and
                ' 11-12 the minute. The trailing four characters are ignored, and each piece is
                ' converted implicitly from String to Integer.
                mfaDate = New DateTime(Left(mostRecentEntry, 4), Mid(mostRecentEntry, 5, 2), Mid(mostRecentEntry, 7, 2), Mid(mostRecentEntry, 9, 2), Mid(mostRecentEntry, 11, 2), 0)
            End If

        Else
            'Return Most Recent MFA Timestamp for the specified technology.
            Dim resultCollection As HashSet(Of String) = New HashSet(Of String)

            Select Case technology

                ' Grid and phrase logins are already stored as timestamp strings, so they are
                ' copied as they are.
                Case ApplicationProviderLibraries.PinGrid
                    If Me.PinGridLastLogins IsNot Nothing Then
                        resultCollection = New HashSet(Of String)(Me.PinGridLastLogins)
                    End If

                Case ApplicationProviderLibraries.PinPhrase
                    If Me.PinPhraseLastLogins IsNot Nothing Then
                        resultCollection = New HashSet(Of String)(Me.PinPhraseLastLogins)
                    End If

                ' The PinPass result also takes in the OATH counters, so an OATH logon counts as a
                ' PinPass logon here.
                Case ApplicationProviderLibraries.PinPass
                    If Me.PinPassLastLogins IsNot Nothing Then
                        For Each encryptedEntry As String In Me.PinPassLastLogins
                            Try
                                ' Decoded entries are rendered in the same yyyyMMddHHmm0000 shape
                                ' as the stored grid entries, so every source sorts and parses the
                                ' same way.
                                resultCollection.Add(Engine.GetDateTimefromMessage(encryptedEntry, 60).ToString("yyyyMMddHHmm0000"))
                            Catch ex As Exception
                                ' Invalid entry. Ignore.
                                _log.AddText(String.Format("Failed to convert PINpass lastLogon {0}. {1}", encryptedEntry, ex.Message), True, "GetLastLogonMfa")
                            End Try
                        Next
                    End If

                    If Me.OathLastLogins IsNot Nothing Then
                        For Each counter As Int64 In Me.OathLastLogins
                            ' Unlike the decoding calls around it, this conversion is not wrapped
                            ' in Try, so an exception from it reaches the caller.
                            resultCollection.Add(Oath.Engine.ConvertCounterToStandardMessage(counter, 30, _log))
                        Next
                    End If

                Case ApplicationProviderLibraries.YubiKeyOtp
                    If Me.YubiKeyOtpLastLogins IsNot Nothing Then
                        For Each encryptedEntry As String In Me.YubiKeyOtpLastLogins
                            Try
                                resultCollection.Add(Fenrirex.Yubikey.Engine.GetDateTimefromMessage(encryptedEntry, 60).ToString("yyyyMMddHHmm0000"))
                            Catch ex As Exception
                                ' Invalid entry. Ignore.
                                _log.AddText(String.Format("Failed to convert YubiKey OTP lastLogon {0}. {1}", encryptedEntry, ex.Message), True, "GetLastLogonMfa")
                            End Try
                        Next
                    End If

                Case ApplicationProviderLibraries.Push
                    If Me.PushLastLogins IsNot Nothing Then
                        For Each encryptedEntry As String In Me.PushLastLogins
                            Try
                                resultCollection.Add(Engine.GetDateTimefromMessage(encryptedEntry, 60).ToString("yyyyMMddHHmm0000"))
                            Catch ex As Exception
                                ' Invalid entry. Ignore.
                                _log.AddText(String.Format("Failed to convert push lastLogon {0}. {1}", encryptedEntry, ex.Message), True, "GetLastLogonMfa")
                            End Try
                        Next
                    End If

                Case ApplicationProviderLibraries.PinGrid Or ApplicationProviderLibraries.PinPhrase

            End Select

            If resultCollection.Contains("1970010100000000") Then
                ' Remove MFA reset entry
                _log.AddText("Removing 1970010100000000 entry...", True, "GetLastLogonMfa")
                resultCollection.Remove("1970010100000000")
            End If

            If resultCollection.Count = 0 Then
                _log.AddText(String.Format("No previous MFA {0} logon entries found.", technology), True, "GetLastLogonMfa")
                mfaDate = #00:00:00#
            Else
                _log.AddText("Reverse sorting entries", True, "GetLastLogonMfa")

                ' Same ordinal newest-first sort as in GetLastLogins.
                Dim sortedEntries As List(Of String) = resultCollection.OrderByDescending(Function(entry) entry, StringComparer.Ordinal).ToList

                Dim mostRecentEntry As String = sortedEntries.ElementAtOrDefault(0)
                _log.AddText(String.Format("Most recent PINgrid MFA logon entry: {0}", mostRecentEntry), True, "GetLastLogonMfa")

                mfaDate = New DateTime(Left(mostRecentEntry, 4), Mid(mostRecentEntry, 5, 2), Mid(mostRecentEntry, 7, 2), Mid(mostRecentEntry, 9, 2), Mid(mostRecentEntry, 11, 2), 0)

            End If

        End If

        _log.AddText(String.Format("Returning datestamp for {0}: {1} {2}", technology, mfaDate.ToShortDateString, mfaDate.ToShortTimeString), True, "GetLastLogonMfa")
        _log.AddLineBlank()

        Return mfaDate

    End Function


    ''' <summary>
    ''' Shortcut that writes DateTime.MinValue as the password expiry date.
    ''' </summary>
    Public Function ToXML() As String
        _log.AddHeader1("ToXML")
        Return Me.ToXML(DateTime.MinValue)
    End Function

    ''' <summary>
    ''' Flattens the profile into one root XML element with a child element per field. Lists go
    ''' through XmlCommon, while devices and credentials are embedded as JSON text. This needs
    ''' _globalsettings, because PinGridMIPExpiryDate throws without it, and it needs a Devices list
    ''' that is not Nothing.
    ''' </summary>
    Public Function ToXML(ByVal passwordExpiryDateAD As DateTime) As String

        _log.AddHeader1("ToXML")

        Dim xmlString As String

        Dim jsonSettings As New JsonSerializerSettings With {
            .TypeNameHandling = TypeNameHandling.Auto
        }

        Using writer As New StringWriter
            Using xmlWriter As New System.Xml.XmlTextWriter(writer)

                _log.AddText("Start building XML document", True, "ToXML")

                ' Formatting None keeps the whole document on one line with no indentation.
                xmlWriter.Formatting = System.Xml.Formatting.None
                xmlWriter.WriteStartDocument()
                xmlWriter.WriteStartElement("FenrirexLDAP")

                XmlCommon.WriteXMLElement(xmlWriter, "AccountName", Me.AccountName)
                XmlCommon.WriteXMLElement(xmlWriter, "UPN", Me.UPN)
                XmlCommon.WriteXMLElement(xmlWriter, "FirstName", Me.FirstName)
                XmlCommon.WriteXMLElement(xmlWriter, "LastName", Me.LastName)
                XmlCommon.WriteXMLElement(xmlWriter, "DirectPath", ActiveDirectoryTools.RemoveDNSFromLDAPPath(Me.DirectPath))
                XmlCommon.WriteXMLElement(xmlWriter, "AccountGuid", Me.AccountGuid)

                ' Realm is written in NetBIOS form through the domain controller manager, not as
                ' stored on this object.
                XmlCommon.WriteXMLElement(xmlWriter, "Realm", Singleton.Instance.GetDomainControllerManager.GetNetBiosDomainNameFromDns(Me.Realm))
                XmlCommon.WriteXMLElement(xmlWriter, "Exists", Me.Exists)
                XmlCommon.WriteXMLElement(xmlWriter, "ExistsAD", Me.ExistsAD)

                XmlCommon.WriteXMLElement(xmlWriter, "Enabled", Me.Enabled)
                XmlCommon.WriteXMLElement(xmlWriter, "LogonHours", Me.LogonHours)
                ' LastLogins is the merged list from GetLastLogins, not the field of any single
                ' method.
                XmlCommon.WriteXMLElement(xmlWriter, "LastLogins", Me.GetLastLogins)

                XmlCommon.WriteXMLElement(xmlWriter, "UserCannotChangePasswordAD", Me.UserCannotChangePasswordAD)
                XmlCommon.WriteXMLElement(xmlWriter, "PasswordNeverExpiresAD", Me.PasswordNeverExpiresAD)
                XmlCommon.WriteXMLElement(xmlWriter, "PasswordLastSetAD", Common.GetStringFromDate(Me.PasswordLastSetAD))
                XmlCommon.WriteXMLElement(xmlWriter, "AccountExpiresAD", Common.GetStringFromDate(Me.AccountExpiresAD))
                XmlCommon.WriteXMLElement(xmlWriter, "PasswordExpiryDateAD", Common.GetStringFromDate(If(passwordExpiryDateAD = DateTime.MinValue, DateTime.MinValue, passwordExpiryDateAD)))

                XmlCommon.WriteXMLElement(xmlWriter, "APL", CType(Me.APL, Integer))
                XmlCommon.WriteXMLElement(xmlWriter, "ValidFrom", Common.GetStringFromDate(Me.ValidFrom))
                XmlCommon.WriteXMLElement(xmlWriter, "ValidTo", Common.GetStringFromDate(Me.ValidTo))

                XmlCommon.WriteXMLElement(xmlWriter, "RandomiseAdPassword", Me.RandomiseAdPassword)

                Dim lisSMSRetryQueue As New List(Of String)
                If Me.SMSRetryQueue IsNot Nothing Then
                    For Each entry As DateTime In Me.SMSRetryQueue
                        lisSMSRetryQueue.Add(Common.GetStringFromDate(entry, True))
                    Next
                End If
                XmlCommon.WriteXMLElement(xmlWriter, "SMSRetryQueue", lisSMSRetryQueue.ToArray)

                Dim lisBadLogins As New List(Of String)
                If Me.BadLogins IsNot Nothing Then
                    For Each entry As DateTime In Me.BadLogins
                        lisBadLogins.Add(Common.GetStringFromDate(entry, True))
                    Next
                End If
                XmlCommon.WriteXMLElement(xmlWriter, "BadLogins", lisBadLogins.ToArray)

                XmlCommon.WriteXMLElement(xmlWriter, "MobileNumber", Me.MobileNumber)
                XmlCommon.WriteXMLElement(xmlWriter, "MailAddress", Me.MailAddress)
                XmlCommon.WriteXMLElement(xmlWriter, "MailAddress2", Me.MailAddress2)

                _log.AddText("Calling GetEnabledTokenIDsForAuthentication", True, "ToXML")
                ' Item1 holds the token ids for authentication. Item2 holds the offline YubiKey
                ' entries, or Nothing when the offline database was not used.
                Dim enabledTokenIDs = Me.GetEnabledTokenIDsForAuthentication()

                XmlCommon.WriteXMLElement(xmlWriter, "TokenIDs", enabledTokenIDs.Item1)
                XmlCommon.WriteXMLElement(xmlWriter, "YubiKeyOfflineTokenIDs", enabledTokenIDs.Item2)

                XmlCommon.WriteXMLElement(xmlWriter, "TokenDetails", (From t As Device In Me.Devices Select t.ToTokenId()).ToArray)

                ' Devices use the default JSON settings. Credentials use TypeNameHandling.Auto so
                ' that subclasses such as FidoCredential can be recreated from the embedded type
                ' name.
                XmlCommon.WriteXMLElement(xmlWriter, "Devices", JsonConvert.SerializeObject(Me.Devices))

                XmlCommon.WriteXMLElement(xmlWriter, "Credentials", JsonConvert.SerializeObject(Me.Credentials, jsonSettings))

                XmlCommon.WriteXMLElement(xmlWriter, "UserSeed", Me.UserSeed)
                XmlCommon.WriteXMLElement(xmlWriter, "UserSalt", Me.UserSalt)
                XmlCommon.WriteXMLElement(xmlWriter, "EnableRemoteSeed", Me.EnableRemoteSeed)

                ' Only the presence of a vaulted password is exported, never the encrypted value.
                XmlCommon.WriteXMLElement(xmlWriter, "PasswordExistsInVault", Not (String.IsNullOrEmpty(Me.OnlineVaultAdPassword)))

                XmlCommon.WriteXMLElement(xmlWriter, "PinGridMIPMustChange", Me.PinGridMIPMustChange)
                XmlCommon.WriteXMLElement(xmlWriter, "PinGridMIPNeverExpires", Me.PinGridMIPNeverExpires)
                XmlCommon.WriteXMLElement(xmlWriter, "PinGridMIPExpiryDate", Common.GetStringFromDate(Me.PinGridMIPExpiryDate))

                XmlCommon.WriteXMLElement(xmlWriter, "PinGridRequire2FA", Me.PinGridRequire2FA)
                XmlCommon.WriteXMLElement(xmlWriter, "PinGridEnable2FA", Me.PinGridEnable2FA)

                XmlCommon.WriteXMLElement(xmlWriter, "PinGridDelivery", Me.PinGridDelivery)
                XmlCommon.WriteXMLElement(xmlWriter, "PinGridQueueType", Me.PinGridQueueType)

                ' PinGrid
                XmlCommon.WriteXMLElement(xmlWriter, "PinGridMIP", Me.PinGridMIP)
                XmlCommon.WriteXMLElement(xmlWriter, "PinGridMIPCreationDate", Common.GetStringFromDate(Me.PinGridMIPCreationDate))
                XmlCommon.WriteXMLElement(xmlWriter, "PinGridMatrixNumberOfSquares", Me.PinGridMatrixNumberOfSquares)

                ' PinPhrase
                XmlCommon.WriteXMLElement(xmlWriter, "PinPhraseRequire2FA", Me.PinPhraseRequire2FA)
                XmlCommon.WriteXMLElement(xmlWriter, "PinPhraseEnable2FA", Me.PinPhraseEnable2FA)

                XmlCommon.WriteXMLElement(xmlWriter, "PinPhraseDelivery", Me.PinPhraseDelivery)
                XmlCommon.WriteXMLElement(xmlWriter, "PinPhraseQueueType", Me.PinPhraseQueueType)

                XmlCommon.WriteXMLElement(xmlWriter, "PinPhraseAnswersMustChange", Me.PinPhraseAnswersMustChange)
                XmlCommon.WriteXMLElement(xmlWriter, "PinPhraseAnswers", Me.PinPhraseAnswers)
                XmlCommon.WriteXMLElement(xmlWriter, "PinPhraseCodeLength", Me.PinPhraseCodeLength)

                ' PinPass
                XmlCommon.WriteXMLElement(xmlWriter, "PinPassDelivery", Me.PinPassDelivery)
                XmlCommon.WriteXMLElement(xmlWriter, "PinPassQueueType", Me.PinPassQueueType)

                XmlCommon.WriteXMLElement(xmlWriter, "PinPassPIN", Me.PinPassPIN)
                XmlCommon.WriteXMLElement(xmlWriter, "PinPassPINMustChange", Me.PinPassPINMustChange)
                XmlCommon.WriteXMLElement(xmlWriter, "PinPassOTPLength", Me.PinPassOTPLength)
                XmlCommon.WriteXMLElement(xmlWriter, "PinPassPINisADpassword", Me.PinPassPINisADpassword)

                ' YubiKeyOTP
                XmlCommon.WriteXMLElement(xmlWriter, "YubiKeyOtpPin", Me.YubiKeyOtpPin)
                XmlCommon.WriteXMLElement(xmlWriter, "YubiKeyOtpPinMustChange", Me.YubiKeyOtpPinMustChange)
                XmlCommon.WriteXMLElement(xmlWriter, "YubiKeyOtpPinIsAdPassword", Me.YubiKeyOtpPinIsAdPassword)
                XmlCommon.WriteXMLElement(xmlWriter, "YubiKeyOtpProvisioned", Me.YubiKeyOtpProvisioned)

                xmlWriter.WriteEndElement()
                xmlWriter.WriteEndDocument()
                xmlWriter.Flush()
                ' The XML writer is closed before the StringWriter is read, so all buffered output
                ' is included in xmlString.
                xmlWriter.Close()

                writer.Flush()

                _log.AddText("XML document building complete", True, "ToXML")

                xmlString = writer.ToString

            End Using
        End Using

        _log.AddText(String.Format("Return Length: {0}", xmlString.Length), True, "ToXML")
        _log.AddLineBlank()

        Return xmlString

    End Function

    ''' <summary>
    ''' Returns the token ids of enabled devices. When YubiKey OTP is enabled and the Yubikeys
    ''' database exists and loads, enabled YubiKeys found in that database are moved to the second
    ''' array as storage entries. In every other case all enabled devices go in the first array and
    ''' the second is Nothing.
    ''' </summary>
    Private Function GetEnabledTokenIDsForAuthentication() As Tuple(Of String(), String())

        _log.AddHeader1("GetEnabledTokenIDsForAuthentication")

        Dim yubiKeyDb = New YubiKeyDatabase("Yubikeys", _log)
        Dim tokenIds As List(Of String) = New List(Of String)

        _log.AddText(String.Format("YubiKeyEnabled: {0}", Me.YubiKeyOtpEnabled), True, "GetEnabledTokenIDsForAuthentication")
        If Me.YubiKeyOtpEnabled AndAlso yubiKeyDb.DatabaseExists Then

            yubiKeyDb.Load()
            _log.AddText(String.Format("yubiKeyDatabase Loaded: {0}", yubiKeyDb.Loaded), True, "GetEnabledTokenIDsForAuthentication")
            If yubiKeyDb.Loaded Then

                Dim yubiKeyDeviceIds As List(Of String) = New List(Of String)

                yubiKeyDeviceIds.AddRange(Me.GetEnabledDeviceIds(DeviceTypes.YubiKey))

                ' Only enabled YubiKey ids are looked up. Item2 of the result lists the stored
                ' keys that matched.
                Dim yubiKeyTokenDetails = yubiKeyDb.GetTokenDetails(yubiKeyDeviceIds, False)

                For Each dvc As Device In Me.Devices

                    If dvc.Enabled Then

                        If dvc.DeviceType = DeviceTypes.YubiKey Then

                            ' YubiKeys found in the offline database are returned separately.
                            Dim found As Boolean = False
                            For Each storage As Fenrirex.Yubikey.Offline.YubiKeyStorage In yubiKeyTokenDetails.Item2
                                ' A device counts as offline when its DeviceId equals the PublicId
                                ' of a stored key.
                                If dvc.DeviceId = storage.PublicId Then
                                    found = True
                                    Exit For
                                End If
                            Next
                            If Not found Then
                                tokenIds.Add(dvc.ToTokenId)
                            End If

                        Else

                            tokenIds.Add(dvc.ToTokenId)

                        End If

                    End If

                Next

                Dim lisYubiKeyStorageRegistered As List(Of String) = New List(Of String)
                For Each sto As Fenrirex.Yubikey.Offline.YubiKeyStorage In yubiKeyTokenDetails.Item2
                    lisYubiKeyStorageRegistered.Add(sto.ToString)
                Next

                Return Tuple.Create(tokenIds.ToArray, lisYubiKeyStorageRegistered.ToArray)

            End If

        End If

        Dim yubiKeyStorageRegistered As String() = Nothing

        For Each dvc As Device In Me.Devices

            If dvc.Enabled Then
                tokenIds.Add(dvc.ToTokenId)
            End If

        Next

        ' No YubiKey storage entries are returned when the offline database is not used.
        Return Tuple.Create(tokenIds.ToArray, yubiKeyStorageRegistered)

    End Function

    ''' <summary>
    ''' Returns a seed derived from the user seed and either the email address or the mobile number.
    ''' It does so only when at least one of grid, phrase or PinPass uses that delivery method.
    ''' Every other case, including another delivery type, returns Nothing. The seed changes
    ''' whenever the address, the number or the user seed changes.
    ''' </summary>
    Public Function GetDeliverySeed(ByVal type As DeliveryMethods) As Byte()

        Select Case type

            Case DeliveryMethods.Email

                If Me.PinGridDelivery = DeliveryMethods.Email Or Me.PinPhraseDelivery = DeliveryMethods.Email Or Me.PinPassDelivery = DeliveryMethods.Email Then

                    Dim seed As Byte() = Token.GetSeed(UserSeedAsByteArray, Me.MailAddress)

                    Return seed

                End If

            Case DeliveryMethods.SMS

                If Me.PinGridDelivery = DeliveryMethods.SMS Or Me.PinPhraseDelivery = DeliveryMethods.SMS Or Me.PinPassDelivery = DeliveryMethods.SMS Then

                    Dim seed As Byte() = Token.GetSeed(UserSeedAsByteArray, Me.MobileNumber)
                    Return seed

                End If

        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Collects seeds for each enabled device whose type carries one. For push, each device gives
    ''' two seeds, primary then secondary. For other providers, each device gives one seed, plus a
    ''' second seed with the flag True for AppIos and AppAndroid devices. Array order follows
    ''' Devices, and the length depends on the mix of devices.
    ''' </summary>
    Public Function GetTokenSeeds(ByVal authProvider As ApplicationProviderLibraries) As Byte()()

        Dim lisSeeds As New List(Of Byte())

        ' VB gives And priority over Or, so this reads as (grid enabled and grid 2FA) or PinPass
        ' or push. When none of these holds, the result is an empty array, not Nothing.
        If Me.PinGridEnabled And Me.PinGridEnable2FA Or Me.PinPassEnabled() Or PushEnabled() Then

            For Each dvc As Device In Me.Devices

                If dvc.Enabled Then

                    If Token.TokenTypeHasSeed(dvc.DeviceType) Then
                        If authProvider = ApplicationProviderLibraries.Push Then
                            lisSeeds.Add(Token.GetPushSeed(PushTokenTypes.Primary, dvc.DeviceId, dvc.RemoteSeed))
                            lisSeeds.Add(Token.GetPushSeed(PushTokenTypes.Secondary, dvc.DeviceId, dvc.RemoteSeed))
                        Else
                            lisSeeds.Add(Token.GetSeed(dvc.DeviceType, dvc.DeviceId, False, dvc.RemoteSeed))

                            If (dvc.DeviceType = DeviceTypes.AppIos OrElse dvc.DeviceType = DeviceTypes.AppAndroid) Then
                                lisSeeds.Add(Token.GetSeed(dvc.DeviceType, dvc.DeviceId, True, dvc.RemoteSeed))
                            End If
                        End If
                    End If

                End If

            Next

        End If

        Return lisSeeds.ToArray

    End Function

    ''' <summary>
    ''' Returns only the FidoCredential entries. The result is an empty list, never Nothing, when
    ''' there are none.
    ''' </summary>
    Public Function GetFidoCredentials() As List(Of FidoCredential)

        Dim fidoCredentials As New List(Of FidoCredential)

        If (Credentials Is Nothing OrElse Credentials.Count = 0) Then

            Return fidoCredentials

        Else

            For Each cred As Credential In Credentials
                If TypeOf cred Is FidoCredential Then
                    fidoCredentials.Add(cred)
                End If
            Next

            Return fidoCredentials

        End If

    End Function

    ''' <summary>
    ''' OATH seeds are returned only while PinPass is enabled. Each enabled OATH device's RemoteSeed
    ''' is converted to bytes by Oath.Engine.
    ''' </summary>
    Public Function GetOathSeeds() As Byte()()

        Dim lisSeeds As New List(Of Byte())

        If Me.PinPassEnabled() Then

            For Each dvc As Device In Me.Devices

                If dvc.Enabled Then

                    If dvc.DeviceType = DeviceTypes.Oath Then

                        Dim seed As Byte() = Oath.Engine.ConvertSecretToBytes(dvc.RemoteSeed, True)
                        lisSeeds.Add(seed)

                    End If

                End If

            Next

        End If

        Return lisSeeds.ToArray

    End Function

    ''' <summary>
    ''' Filters Devices by type and Enabled, and returns the ids in list order.
    ''' </summary>
    Public Function GetEnabledDeviceIds(ByVal type As DeviceTypes) As String()

        _log.AddHeader1(String.Format("GetEnabledDeviceIds (type: {0})", type))

        Dim newDeviceIds As New List(Of String)

        _log.AddText(String.Format("Devices Count: {0}", Me.Devices.Count), True, "GetEnabledDeviceIds")

        For Each dvc As Device In Me.Devices

            _log.AddText(String.Format("Processing device: {0}", dvc), True, "GetEnabledDeviceIds")

            If dvc.Enabled AndAlso dvc.DeviceType = type Then
                newDeviceIds.Add(dvc.DeviceId)
            End If

        Next

        _log.AddText(String.Format("Returning newDeviceIds count: {0}", newDeviceIds.Count), True, "GetEnabledDeviceIds")
        _log.AddLineBlank()

        Return newDeviceIds.ToArray

    End Function

    ''' <summary>
    ''' Turns the seed text back into bytes. The first 36 characters always parse as one GUID (16
    ''' bytes), and a 72-character seed adds a second GUID for 32 bytes. A seed from
    ''' GenerateUserSeed therefore yields 32 bytes. A shorter or malformed seed, or Nothing, ends in
    ''' ApplicationException.
    ''' </summary>
    Private Function UserSeedAsByteArray() As Byte()

        Dim result As New List(Of Byte)

        Try

            Dim guid1 As Guid = New Guid(UserSeed.Substring(0, 36))
            result.AddRange(guid1.ToByteArray)
            If UserSeed.Length = 72 Then
                Dim guid2 As Guid = New Guid(UserSeed.Substring(36, 36))
                result.AddRange(guid2.ToByteArray)
            End If

        Catch ex As Exception
            Throw New ApplicationException("Error converting GUID based seed string to byte array.")
        End Try

        Return result.ToArray

    End Function

    ''' <summary>
    ''' Counts pattern cells as comma-separated items after dropping one trailing comma. For
    ''' example, "1,5,9," gives 3, "7" gives 1 and "" gives 0. Passing Nothing throws because Length
    ''' is read first.
    ''' </summary>
    Public Shared Function GetPinGridMIPLength(ByVal mip As String) As Integer

        If mip.Length = 0 Then
            Return 0
        ElseIf mip.Contains(",") Then
            If Right(mip, 1) = "," Then mip = mip.Remove(mip.Length - 1, 1)
            Dim values() As String = mip.Split(New Char() {","c})
            Return values.Length
        Else
            Return 1
        End If

    End Function

    ''' <summary>
    ''' Returns an array containing the PinPhrase answers based on the current policy question list.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPinPhraseAnswers() As String()

        ' The result has one slot per policy question, in policy order. Each stored answer is
        ' placed by matching its question text, and unanswered slots stay Nothing. Example:
        ' questions Q1 and Q2 with the stored answer Q2<->blue give {Nothing, "blue"}. Answers to
        ' questions no longer in the policy are dropped.
        If _globalsettings Is Nothing Then Throw New ApplicationException("User was not loaded.")

        Dim results(_globalsettings.PinPhraseQuestions.Length - 1) As String

        If _pinPhraseAnswers Is Nothing Then
        Else
            Dim orderedQuestions As New List(Of String)
            For x As Integer = 0 To _globalsettings.PinPhraseQuestions.Length - 1
                Try
                    ' The question of each policy entry is the text before the first <-> marker.
                    orderedQuestions.Add(Split(_globalsettings.PinPhraseQuestions(x), "<->")(0))
                Catch ex As Exception
                    'Ignore and discard invalid entry.
                End Try
            Next
            Dim questionFromAnswer As String
            For Each answer As String In _pinPhraseAnswers
                Try
                    questionFromAnswer = Split(answer, "<->")(0)
                    If orderedQuestions.Contains(questionFromAnswer) Then
                        results(orderedQuestions.IndexOf(questionFromAnswer)) = Split(answer, "<->")(1)
                    Else
                        'The current answer is not the correct datatype and does not contain an expected question 
                        'or contains a question not in the current loaded policy and will be discarded.
                    End If

                Catch ex As Exception
                    'Ignore and discard invalid entry.
                End Try
            Next
        End If

        Return results

    End Function

    ''' <summary>
    ''' Sets a new PinPhrase Codeword.
    ''' </summary>
    ''' <param name="codeword"></param>
    ''' <remarks></remarks>
    Public Sub SetPinPhraseCodeword(ByVal codeword As String)

        ' The codeword goes into the first question slot only and is stored with restrictions
        ' overridden, so the answer-length and answer-count rules do not apply. The answers are
        ' then flagged to change at next use.
        If _globalsettings Is Nothing Then Throw New ApplicationException("User was not loaded.")

        Dim results(_globalsettings.PinPhraseQuestions.Length - 1) As String
        results(0) = codeword
        SetPinPhraseAnswers(results, True)
        Me.PinPhraseAnswersMustChange = True

    End Sub

    ''' <summary>
    ''' Sets new PinPhrase answers. Returns an array containing the PinPhrase questions based on the current policy question list.
    ''' </summary>
    ''' <param name="answers"></param>
    ''' <remarks></remarks>
    Public Sub SetPinPhraseAnswers(ByVal answers As String(), Optional ByVal OverrideRestrictions As Boolean = False)

        ' The answers array is positional: answers(i) belongs to the i-th policy question, and
        ' empty entries are dropped. It must not be longer than the policy question list, or the
        ' index lookup below throws.
        If _globalsettings Is Nothing Then Throw New ApplicationException("User was not loaded.")

        If OverrideRestrictions Then
            ' The audit entry is written before any validation, so rejected attempts are also
            ' recorded as initiated.
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Phrase answer update for user account {0} has been initiated without restrictions.", Me), EventLogEntryType.Information, 1758, Me.AccountSid)
        Else
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Phrase answer update for user account {0} has been initiated.", Me), EventLogEntryType.Information, 1759, Me.AccountSid)
        End If

        If Not OverrideRestrictions Then 'Override used when Resetting a users PinPhrase answers and not enough questions have been answered
            For Each answer As String In answers
                If Not String.IsNullOrEmpty(answer) Then
                    If answer.Length < _globalsettings.PinPhraseMinAnswerLength Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Phrase answer update for user account {0} has been rejected.{1}The Phrase policy does not allow the use of answers shorter than {2} characters.", Me, vbNewLine, _globalsettings.PinPhraseMinAnswerLength), EventLogEntryType.Warning, 2766, Me.AccountSid)
                        Throw New ApplicationException("The Phrase policy does not allow the use of answers shorter than " & _globalsettings.PinPhraseMinAnswerLength.ToString & " characters.")
                    End If
                End If
            Next
        End If

        Dim orderedQuestions As New List(Of String)
        For x As Integer = 0 To _globalsettings.PinPhraseQuestions.Length - 1
            Try
                orderedQuestions.Add(Split(_globalsettings.PinPhraseQuestions(x), "<->")(0))
            Catch ex As Exception
                'Ignore and discard invalid entry.
            End Try
        Next

        Dim newAnswers As New List(Of String)
        For count As Integer = 0 To answers.Length - 1
            If Not String.IsNullOrEmpty(answers(count)) Then
                ' Pairs each non-empty answer with the question at the same index. For example,
                ' {"", "blue"} stores only Q2<->blue.
                newAnswers.Add(orderedQuestions(count) & "<->" & answers(count))
            End If
        Next

        If Not OverrideRestrictions Then 'Override used when Resetting a users PinPhrase answers and not enough questions have been answered
            ' Only non-empty answers count toward the minimum number of questions.
            If newAnswers.Count < _globalsettings.PinPhraseMinNumberOfQuestions Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Phrase answer update for user account {0} has been rejected.{1}The Phrase policy requires a minimum of {2} questions be answered.", Me, vbNewLine, _globalsettings.PinPhraseMinNumberOfQuestions), EventLogEntryType.Warning, 2767, Me.AccountSid)
                Throw New ApplicationException(String.Format("The PINphrase policy requires a minimum of {0} questions be answered.", _globalsettings.PinPhraseMinNumberOfQuestions))
            End If
        End If

        ' When a change is required, an identical ordered list is rejected. The comparison covers
        ' both question text and answer, entry by entry.
        If PinPhraseAnswersMustChange Then
            If PinPhraseAnswers.SequenceEqual(newAnswers) Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Phrase answer update for user account {0} has been rejected.{1}No changes were found for the Phrase answers.", Me, vbNewLine), EventLogEntryType.Warning, 2781, Me.AccountSid)
                Throw New ApplicationException("No changes were found for the Phrase answers.")
            End If
            ' Meeting a required change also clears the must-change flag.
            PinPhraseAnswers = newAnswers.ToArray
            PinPhraseAnswersMustChange = False
        Else
            PinPhraseAnswers = newAnswers.ToArray
        End If

        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The answer update for user account {0} has completed successfully.", Me), EventLogEntryType.Information, 1761, Me.AccountSid)

    End Sub

    ''' <summary>
    ''' Validates, hashes and stores a new grid pattern and keeps a history of hashes. The six-cell
    ''' floor, the grid enablement and the protected-settings checks always apply. Complexity,
    ''' reuse, minimum age and policy minimum length are skipped when overrideRestrictions is True.
    ''' </summary>
    Public Sub SetPinGridMIP(ByVal MIP As String, Optional ByVal overrideRestrictions As Boolean = False)

        If _globalsettings Is Nothing Then Throw New ApplicationException("User was not loaded.")

        Dim MIPhistory As New List(Of String)

        ' Grid based Pattern specific pre-processing checks.
        MIP = MIP.Replace(" ", "")
        ' All spaces are removed first, then one trailing comma. For example, "1, 2, 3," becomes
        ' "1,2,3".
        If MIP.EndsWith(",") Then MIP = MIP.Remove(MIP.Length - 1, 1)

        ' Six cells is a floor that applies even with overrides. It is separate from
        ' PinGridMIPMinLength, which is checked later and only without overrides.
        If GetPinGridMIPLength(MIP) < 6 Then

            ' AUT-872 - Should be configured automatically for new users.
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The specified Pattern is shorter than expected.", Me, vbNewLine), EventLogEntryType.Error, 3758, Me.AccountSid)
            Throw New ApplicationException("Unable to update Pattern at this time. Please contact your system administrator. (3758)")

        ElseIf PinGridMatrixNumberOfSquares = 0 Or Not ((Me.APL And ApplicationProviderLibraries.PinGrid) = ApplicationProviderLibraries.PinGrid) Then

            ' AUT-873 - Should be configured and added at initial enrollment.
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The user account has not been enabled for Grid.", Me, vbNewLine), EventLogEntryType.Error, 3750, Me.AccountSid)
            Throw New ApplicationException("Unable to update Pattern at this time. Please contact your system administrator. (3750)")

        ElseIf Not _globalsettings.LoadedProtected Then

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}Global settings not loaded.", Me, vbNewLine), EventLogEntryType.Error, 3761, Me.AccountSid)
            Throw New ApplicationException("Unable to update Pattern at this time. Please contact your system administrator. (3761)")

        End If

        ' Initial PIN setup where no salt was previously assigned.
        If String.IsNullOrEmpty(Me.UserSalt) Then
            ' First pattern for this user: a new salt is created and the history is discarded.
            ' Entries hashed without this salt could never equal a new hash.
            Me.UserSalt = SymmetricCrypto.CreateCryptographicallyStrongGuid().ToString
            Me.PinGridMIPHistory = Nothing
        End If

        ' The hash is computed before the checks so the reuse test compares hashes, never raw
        ' patterns.
        Dim newMIP As String = Fenrirex.PinGrid.Engine.GetMIPHash(MIP, Me.UserSalt, _globalsettings.PinGridHASHLevel, _log)

        ' Add the current entry to the pinGridMIPHistory collection.
        If Me.PinGridMIPHistory IsNot Nothing Then
            MIPhistory.AddRange(Me.PinGridMIPHistory)
        End If

        If overrideRestrictions Then

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been initiated without pattern restrictions.", Me), EventLogEntryType.Information, 1750, Me.AccountSid)

        Else

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been initiated.", Me), EventLogEntryType.Information, 1763, Me.AccountSid)

            ' PinGridMIPComplexity is a bit mask. Check 1 tests the value 1, check 2 the value 2,
            ' then 4, 8 and 16 for checks 3 to 5. A mask of 5 (1 + 4) runs only the straight-line
            ' and adjacency checks.
            Dim chkNum As Integer = 1
            For chk As Integer = 1 To 5

                If (_globalsettings.PinGridMIPComplexity And chkNum) = chkNum Then
                    Select Case chk
                        Case 1
                            If Fenrirex.PinGrid.Engine.CheckPatternComplexity(MIP, Me.PinGridMatrixNumberOfSquares, Fenrirex.PinGrid.MIPComplexity.ComplexityChecks.SequentialStraightLine, _log) Then
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The Pattern policy does not allow the use of sequential straight lines.", Me, vbNewLine), EventLogEntryType.Warning, 2750, Me.AccountSid)
                                Throw New ApplicationException("The Pattern policy does not allow the use of sequential straight lines.")
                            End If
                        Case 2
                            If Fenrirex.PinGrid.Engine.CheckPatternComplexity(MIP, Me.PinGridMatrixNumberOfSquares, Fenrirex.PinGrid.MIPComplexity.ComplexityChecks.SinglePlane, _log) Then
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The Pattern policy does not allow the use of single plane.", Me, vbNewLine), EventLogEntryType.Warning, 2751, Me.AccountSid)
                                Throw New ApplicationException("The Pattern policy does not allow the use of single plane.")
                            End If
                        Case 3
                            If Fenrirex.PinGrid.Engine.CheckPatternComplexity(MIP, Me.PinGridMatrixNumberOfSquares, Fenrirex.PinGrid.MIPComplexity.ComplexityChecks.Adjacencies, _globalsettings.PinGridMIPMaxAdjacencies, _log) Then
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The Pattern policy does not allow the use of more than {2} touching squares in a row.", Me, vbNewLine, _globalsettings.PinGridMIPMaxAdjacencies), EventLogEntryType.Warning, 2752, Me.AccountSid)
                                Throw New ApplicationException(String.Format("The Pattern policy does not allow the use of more than {0} touching squares in a row.", _globalsettings.PinGridMIPMaxAdjacencies))
                            End If
                        Case 4
                            If Fenrirex.PinGrid.Engine.CheckPatternComplexity(MIP, Me.PinGridMatrixNumberOfSquares, Fenrirex.PinGrid.MIPComplexity.ComplexityChecks.MultipleCellUsage, _globalsettings.PinGridMIPMaxCellUsageInstances, _log) Then
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The Pattern policy does not allow the use of the same square more than {2} times.", Me, vbNewLine, _globalsettings.PinGridMIPMaxCellUsageInstances), EventLogEntryType.Warning, 2753, Me.AccountSid)
                                Throw New ApplicationException(String.Format("The Pattern policy does not allow the use of the same square more than {0} times.", _globalsettings.PinGridMIPMaxCellUsageInstances))
                            End If
                        Case 5
                            If Fenrirex.PinGrid.Engine.CheckPatternComplexity(MIP, Me.PinGridMatrixNumberOfSquares, Fenrirex.PinGrid.MIPComplexity.ComplexityChecks.MinNumberofQuadrants, _globalsettings.PinGridMIPMinNumberOfQuadrants, _log) Then
                            Else
                                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The Pattern policy does not allow the use of less than {2} quardants.", Me, vbNewLine, _globalsettings.PinGridMIPMinNumberOfQuadrants), EventLogEntryType.Warning, 2782, Me.AccountSid)
                                Throw New ApplicationException(String.Format("The Pattern policy does not allow the use of less than {0} quardants.", _globalsettings.PinGridMIPMinNumberOfQuadrants))
                            End If
                    End Select
                End If
                chkNum *= 2
            Next

            ' Reuse is tested against both the stored history and the current hash.
            If MIPhistory.Contains(newMIP) Or Me.PinGridMIP = newMIP Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The specified Pattern has recently been used.", Me, vbNewLine), EventLogEntryType.Warning, 2754, Me.AccountSid)
                Throw New ApplicationException("The specified Pattern has recently been used.")
            End If

            If Not Me.PinGridMIPMustChange Then
                ' The minimum age is waived when a change is required. Otherwise a change within
                ' PinGridMIPMinAge days of creation is refused, and because the test is >=, a
                ' change exactly at the boundary is refused too.
                If Me.PinGridMIPCreationDate.AddDays(_globalsettings.PinGridMIPMinAge) >= Date.Now Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The Pattern has already been changed within the last {2} days.", Me, vbNewLine, _globalsettings.PinGridMIPMinAge), EventLogEntryType.Warning, 2755, Me.AccountSid)
                    Throw New ApplicationException(String.Format("The Pattern has already been changed within the last {0} days.", _globalsettings.PinGridMIPMinAge))
                End If
            End If

            If GetPinGridMIPLength(MIP) < _globalsettings.PinGridMIPMinLength Then
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A Pattern update for user account {0} has been rejected.{1}The specified Pattern is shorter than the required minimum length of {2} squares.", Me, vbNewLine, _globalsettings.PinGridMIPMinLength), EventLogEntryType.Warning, 2756, Me.AccountSid)
                Throw New ApplicationException(String.Format("The specified Pattern is shorter than the required minimum length of {0} squares.", _globalsettings.PinGridMIPMinLength))
            End If

        End If

        'Add current entry to the front of the collection and truncate at the maximum number of preivously used pwds.
        MIPhistory.Insert(0, Me.PinGridMIP)
        ' The current hash goes to the front, empty entries are removed, and the list is cut to
        ' the policy size. Example with a limit of 3: [h2, h1, h0] plus the current h3 becomes
        ' [h3, h2, h1].
        MIPhistory.RemoveAll(Function(str As String) String.IsNullOrEmpty(str))
        If MIPhistory.Count > _globalsettings.PinGridMIPHistory Then MIPhistory.RemoveRange(_globalsettings.PinGridMIPHistory, MIPhistory.Count - _globalsettings.PinGridMIPHistory)
        Me.PinGridMIPHistory = MIPhistory.ToArray
        Me.PinGridMIP = newMIP

        'If this is an Emergency Update then update the PwdLastSet date for the current PIN to expire the pwd immediately.
        If overrideRestrictions Then
            ' Backdating the creation date by the minimum age means the next ordinary change is
            ' not blocked by the minimum-age rule.
            Me.PinGridMIPCreationDate = Date.Now.AddDays(-_globalsettings.PinGridMIPMinAge)
        Else
            Me.PinGridMIPCreationDate = Date.Now
        End If

        If Me.PinGridMIPMustChange Then
            Me.PinGridMIPMustChange = False
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The Pattern update for user account {0} has completed successfully and will not be required to change again at next logon.", Me), EventLogEntryType.Information, 1751, Me.AccountSid)
        Else
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The Pattern update for user account {0} has completed successfully.", Me), EventLogEntryType.Information, 1752, Me.AccountSid)
        End If

    End Sub

    ''' <summary>
    ''' An empty PIN is allowed unless policy enforces one, and a non-empty PIN must reach
    ''' PinPassPINMinLength. OverrideRestrictions skips both checks but not the IsNumeric test. A
    ''' successful call always clears PinPassPINisADpassword and any pending must-change flag.
    ''' </summary>
    Public Sub SetPinPassPIN(ByVal pin As String, Optional ByVal OverrideRestrictions As Boolean = False)

        If _globalsettings Is Nothing Then Throw New ApplicationException("User was not loaded.")

        ' pin must not be Nothing, because its Length is read before any null test.
        If Not OverrideRestrictions AndAlso pin.Length = 0 AndAlso _globalsettings.PinPassPINEnforced Then

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A One Time Code PIN update for user account {0} has been rejected.{1}The policy requires a One Time Code PIN to be set and no PIN was provided.", Me, vbNewLine), EventLogEntryType.Warning, 2764, Me.AccountSid)
            Throw New ApplicationException("The policy requires a One Time Code PIN to be set and no PIN was provided.")

        ElseIf Not OverrideRestrictions AndAlso pin.Length > 0 AndAlso pin.Length < _globalsettings.PinPassPINMinLength Then

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A One Time Code PIN update for user account {0} has been rejected.{1}The specified One Time Code PIN is shorter than the required minimum length of {2} digits.", Me, vbNewLine, _globalsettings.PinPassPINMinLength), EventLogEntryType.Warning, 2765, Me.AccountSid)
            Throw New ApplicationException(String.Format("The specified One Time Code PIN is shorter than the required minimum length of {0} digits.", _globalsettings.PinPassPINMinLength))

        End If

        If Not String.IsNullOrEmpty(pin) AndAlso Not IsNumeric(pin) Then
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A One Time Code PIN update for user account {0} has been rejected.{1}The specified One Time Code PIN contains characters other than digits from 0 to 9.", Me, vbNewLine), EventLogEntryType.Warning, 2770, Me.AccountSid)
            Throw New ApplicationException("The specified One Time Code PIN contains characters other than digits from 0 to 9.")
        End If

        Me.PinPassPIN = pin
        Me.PinPassPINisADpassword = False

        If Me.PinPassPINMustChange Then
            Me.PinPassPINMustChange = False
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The One Time Code PIN update for user account {0} has completed successfully and will not be required to change again at next logon.", Me), EventLogEntryType.Information, 1760, Me.AccountSid)
        Else
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The One Time Code PIN update for user account {0} has completed successfully.", Me), EventLogEntryType.Information, 1757, Me.AccountSid)
        End If

    End Sub

    ''' <summary>
    ''' Same rules as SetPinPassPIN, applied with the YubiKey OTP policy values and flags.
    ''' </summary>
    Public Sub SetYubiKeyOtpPin(ByVal pin As String, Optional ByVal OverrideRestrictions As Boolean = False)

        If _globalsettings Is Nothing Then Throw New ApplicationException("User was not loaded.")

        If Not OverrideRestrictions AndAlso pin.Length = 0 AndAlso _globalsettings.YubiKeyOtpPinEnforced Then

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A YubiKey OTP PIN update for user account {0} has been rejected.{1}The policy requires a YubiKey OTP PIN to be set and no PIN was provided.", Me, vbNewLine), EventLogEntryType.Warning, 2763, Me.AccountSid)
            Throw New ApplicationException("The policy requires a YubiKey OTP PIN to be set and no PIN was provided.")

        ElseIf Not OverrideRestrictions AndAlso pin.Length > 0 AndAlso pin.Length < _globalsettings.YubiKeyOtpPinMinLength Then

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A YubiKey OTP PIN update for user account {0} has been rejected.{1}The specified YubiKey OTP PIN is shorter than the required minimum length of {2} digits.", Me, vbNewLine, _globalsettings.YubiKeyOtpPinMinLength), EventLogEntryType.Warning, 2790, Me.AccountSid)
            Throw New ApplicationException(String.Format("The specified YubiKey OTP PIN is shorter than the required minimum length of {0} digits.", _globalsettings.YubiKeyOtpPinMinLength))

        End If

        If Not String.IsNullOrEmpty(pin) AndAlso Not IsNumeric(pin) Then
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A YubiKey OTP PIN update for user account {0} has been rejected.{1}The specified YubiKey OTP PIN contains characters other than digits from 0 to 9.", Me, vbNewLine), EventLogEntryType.Warning, 2791, Me.AccountSid)
            Throw New ApplicationException("The specified YubiKey OTP PIN contains characters other than digits from 0 to 9.")
        End If

        Me.YubiKeyOtpPin = pin
        Me.YubiKeyOtpPinIsAdPassword = False

        If Me.YubiKeyOtpPinMustChange Then
            Me.YubiKeyOtpPinMustChange = False
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The YubiKey OTP PIN update for user account {0} has completed successfully and will not be required to change again at next logon.", Me), EventLogEntryType.Information, 1769, Me.AccountSid)
        Else
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The YubiKey OTP PIN update for user account {0} has completed successfully.", Me), EventLogEntryType.Information, 1770, Me.AccountSid)
        End If

    End Sub

    ''' <summary>
    '''   Set all current active devices as out of sync.
    ''' </summary>
    ''' <remarks>
    '''   Perform this whenever a property is changed which could impact token code calculation.
    ''' </remarks>
    Public Sub SetDevicesMustSync()
        ' Only devices with a hosted registration are flagged. Other registration types keep their
        ' current state.
        For Each d As Fenrirex.Core.Device In Me.Devices
            If d.RegistrationType = TokenRegistrationType.Hosted Then
                d.MustSync = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only Not_Requested declines are stored, newest first, and so feed GetPushThrottled. Rejected
    ''' is audited only, and other reasons are just logged. Nothing is saved here, so the caller
    ''' must call Save to keep the new timestamp.
    ''' </summary>
    Public Sub RecordDeclinedPush(ByVal reason As Fenrirex.Push.PushResponse, Optional ByVal eventData As EventData = Nothing)

        _log.AddHeader1("RecordDeclinedPush")

        If Me.LoadedProtected = False Then Throw New ApplicationException("User was not loaded.")

        If eventData Is Nothing Then
            eventData = New EventData
            ' Default event data carries only the realm.
            eventData.AddDomain(Realm)
        End If

        _log.AddText(String.Format("The user account {0} declined a Push logon attempt: {1}.", Me, reason), True, "RecordDeclinedPush")

        If reason = Fenrirex.Push.PushResponse.Not_Requested Then

            Dim lisDeclinedLogins As New List(Of DateTimeOffset)

            If Me.PushDeclinedLogins Is Nothing Then
                _log.AddText("PushDeclinedLogins Count: Nothing", True, "RecordDeclinedPush")
            Else
                _log.AddText("PushDeclinedLogins Count: " & Me.PushDeclinedLogins.Count, True, "RecordDeclinedPush")
                lisDeclinedLogins.AddRange(Me.PushDeclinedLogins)
            End If

            'Add current entry to the front of the collection.
            Dim newTimestamp As DateTimeOffset = DateTimeOffset.UtcNow
            _log.AddText(String.Format("Inserting new timestamp: {0} {1}", newTimestamp.UtcDateTime.ToLongDateString(), newTimestamp.UtcDateTime.ToLongTimeString()), True, "RecordDeclinedPush")
            lisDeclinedLogins.Insert(0, newTimestamp)
            _log.AddText("lisDeclinedLogins Count: " & lisDeclinedLogins.Count, True, "RecordDeclinedPush")
            _log.AddText("Storing new BadLogins array", True, "RecordDeclinedPush")
            Me.PushDeclinedLogins = lisDeclinedLogins.ToArray
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A push notification was Rejected as Not Requested by user {0}", Me), EventLogEntryType.Warning, 2788, Me.AccountSid, eventData)

        ElseIf reason = Fenrirex.Push.PushResponse.Rejected Then

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A push notification was Rejected by user {0}", Me), EventLogEntryType.Information, 1785, Me.AccountSid, eventData)

        Else

            _log.AddText(String.Format("Skip recording entry due to reason {0}.", reason), True, "RecordDeclinedPush")

        End If

        _log.AddHeader1("RecordDeclinedPush Complete")
        _log.AddLineBlank()

    End Sub

    ''' <summary>
    ''' Adds a failed-login timestamp unless the account is already locked. It then trims the list
    ''' to the lockout threshold and sends an alert when the count reaches it. The list is not saved
    ''' here, so callers must call Save.
    ''' </summary>
    Public Sub RecordBadLogin(Optional ByVal eventData As EventData = Nothing)

        _log.AddHeader1("RecordBadLogin")

        If Me.LoadedProtected = False Then Throw New ApplicationException("User was not loaded.")

        If eventData Is Nothing Then
            eventData = New EventData
            eventData.AddDomain(Realm)
        End If

        _log.AddText("Calling IsLockedOut", True, "RecordBadLogin")

        ' IsLockedOut may already have trimmed BadLogins and saved them before this branch runs.
        If Me.IsLockedOut Then

            _log.AddText(String.Format("The user account {0} is already locked out", Me), True, "RecordBadLogin")
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user account {0} was unable to login as it is currently locked out.", Me), EventLogEntryType.Warning, 2762, Me.AccountSid, eventData)

        Else

            _log.AddText("Processing new bad login entry", True, "RecordBadLogin")
            _log.AddText(String.Format("LockoutThreshold: {0}", _globalsettings.LockoutThreshold), True, "RecordBadLogin")
            Dim lisBadLogins As New List(Of DateTime)
            If Not Me.BadLogins Is Nothing Then
                lisBadLogins.AddRange(Me.BadLogins)
            End If

            _log.AddText("lisBadLogins Count: " & lisBadLogins.Count, True, "RecordBadLogin")

            'Add current entry to the front of the collection and truncate to our max size if necessary.
            _log.AddText(String.Format("Inserting new timestamp: {0} {1}", DateTime.UtcNow.ToLongDateString(), DateTime.UtcNow.ToLongTimeString()), True, "RecordBadLogin")
            ' Stored in UTC to match the DateTime.UtcNow comparisons in IsLockedOut.
            lisBadLogins.Insert(0, DateTime.UtcNow)
            _log.AddText("lisBadLogins Count: " & lisBadLogins.Count, True, "RecordBadLogin")
            _log.AddText(String.Format("LockoutThreshold: {0}", _globalsettings.LockoutThreshold), True, "RecordBadLogin")
            ' Example: with a threshold of 3, three stored entries become four after the insert,
            ' and the oldest is cut so three remain. A threshold of 0 empties the list instead.
            If lisBadLogins.Count > _globalsettings.LockoutThreshold Then
                _log.AddText("Too many BadLogings", True, "RecordBadLogin")
                If _globalsettings.LockoutThreshold = 0 Then
                    _log.AddText("Clearing list", True, "RecordBadLogin")
                    lisBadLogins.Clear()
                Else
                    _log.AddText("Removing list entry", True, "RecordBadLogin")
                    lisBadLogins.RemoveRange(_globalsettings.LockoutThreshold, lisBadLogins.Count - _globalsettings.LockoutThreshold)
                    _log.AddText("lisBadLogins Count: " & lisBadLogins.Count, True, "RecordBadLogin")
                End If
            Else
                _log.AddText("Number of BadLogings within LockoutThreshold", True, "RecordBadLogin")
            End If

            ' With a threshold of 3 and two earlier failures, the third failure lands here, sends
            ' the lockout alert and writes the lockout event.
            If lisBadLogins.Count = _globalsettings.LockoutThreshold Then
                _log.AddText("Senging Alert", True, "RecordBadLogin")
                Dim alerts As New AlertManager(_log)
                alerts.SendLockoutAlert(Me)
                _log.AddText(String.Format("The user account {0} has been locked out due to {1} bad login attempts.", Me, lisBadLogins.Count), True, "RecordBadLogin")
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user account {0} has been locked out due to {1} bad login attempts.", Me, lisBadLogins.Count), EventLogEntryType.Warning, 2760, Me.AccountSid, eventData)
            Else
                _log.AddText(String.Format("The user account {0} failed a login attempt number {1}.", Me, lisBadLogins.Count), True, "RecordBadLogin")
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The user account {0} failed a login attempt number {1}.", Me, lisBadLogins.Count), EventLogEntryType.Warning, 2761, Me.AccountSid, eventData)
            End If

            _log.AddText("Storing new BadLogins array", True, "RecordBadLogin")
            Me.BadLogins = lisBadLogins.ToArray

        End If

        _log.AddHeader1("RecordBadLogin Complete")
        _log.AddLineBlank()

    End Sub

    Public Sub EnablePush(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to enable Push as the specified user account does not exist.")
        If Me.PushEnabled() Then
        Else
            ' The flag is added only when absent, so += behaves as setting a single bit. Adding it
            ' a second time would carry into another flag. Every Enable method here uses the same
            ' guard.
            Me.APL += ApplicationProviderLibraries.Push
        End If
    End Sub

    Public Sub EnableFido(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to enable Fido as the specified user account does not exist.")
        If Me.FidoEnabled() Then
        Else
            Me.APL += ApplicationProviderLibraries.Fido
        End If
    End Sub

    Public Sub EnablePinGrid(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to enable PINgrid as the specified user account does not exist.")
        If Me.PinGridEnabled() Then
        Else
            Me.APL += ApplicationProviderLibraries.PinGrid
        End If
    End Sub

    Public Sub EnablePinPhrase(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to enable Phrase as the specified user account does not exist.")
        If Me.PinPhraseEnabled() Then
        Else
            Me.APL += ApplicationProviderLibraries.PinPhrase
        End If
    End Sub

    Public Sub EnablePinPass(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to enable PINpass as the specified user account does not exist.")
        If Me.PinPassEnabled() Then
        Else
            Me.APL += ApplicationProviderLibraries.PinPass
        End If
    End Sub

    Public Sub EnableYubiKeyOtp(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to enable YubiKey OTP as the specified user account does not exist.")
        If Me.YubiKeyOtpEnabled() Then
        Else
            Me.APL += ApplicationProviderLibraries.YubiKeyOtp
        End If
    End Sub

    Public Sub DisablePush(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to disable Push as the specified user account does not exist.")
        If Me.PushEnabled() Then
            ' The flag is subtracted only when set, so -= behaves as clearing that single bit.
            ' Every Disable method here uses the same guard.
            Me.APL -= ApplicationProviderLibraries.Push
        End If
    End Sub

    Public Sub DisableFido(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to disable Fido as the specified user account does not exist.")
        If Me.FidoEnabled() Then
            Me.APL -= ApplicationProviderLibraries.Fido
        End If
    End Sub

    Public Sub DisablePinGrid(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to disable PINgrid as the specified user account does not exist.")
        If Me.PinGridEnabled() Then
            Me.APL -= ApplicationProviderLibraries.PinGrid
        End If
    End Sub

    Public Sub DisablePinPhrase(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to disable Phrase as the specified user account does not exist.")
        If Me.PinPhraseEnabled() Then
            Me.APL -= ApplicationProviderLibraries.PinPhrase
        End If
    End Sub

    Public Sub DisablePinPass(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to disable One Time Code as the specified user account does not exist.")
        If Me.PinPassEnabled() Then
            Me.APL -= ApplicationProviderLibraries.PinPass
        End If
    End Sub

    Public Sub DisableYubiKeyOtp(Optional ByVal checkExists As Boolean = False)
        If checkExists AndAlso Not Me.Exists Then Throw New ApplicationException("Unable to disable YubiKey OTP as the specified user account does not exist.")
        If Me.YubiKeyOtpEnabled() Then
            Me.APL -= ApplicationProviderLibraries.YubiKeyOtp
        End If
    End Sub

    ''' <summary>
    ''' Turns the override on and records how it expires and how the user authenticates.
    ''' EmergencyOverrideEnabled is set first because a change of that flag clears the code; the
    ''' code is written afterwards so it survives.
    ''' </summary>
    Public Sub EnableEmergencyOverride(ByVal EmergencyOverrideExpiryMethod As TemporaryAccessCodeExpiryMethods, ByVal UseADpassword As Boolean, ByVal EmergencyOverrideCode As String)

        If Not Me.Exists Then Throw New ApplicationException("Unable to enable Emergency Override as the specified user account does not exist.")

        Me.EmergencyOverrideEnabled = True
        Me.EmergencyOverrideExpiryMethod = EmergencyOverrideExpiryMethod
        Me.EmergencyOverrideUseADpassword = UseADpassword

        ' Valid values are taken as 0 up to the number of enum members minus 1.
        Dim maxVal As Integer = [Enum].GetValues(GetType(TemporaryAccessCodeExpiryMethods)).Length
        If EmergencyOverrideExpiryMethod > maxVal - 1 Then Throw New ApplicationException("An invalid value was provided for EmergencyOverrideExpiryMethod.")

        If UseADpassword Then
            'Clean out current Emergency Override code if an adpwd is going to be used
            Me.EmergencyOverrideCode = String.Empty
        Else
            ' A separate code needs at least six characters. When UseADpassword is True, the code
            ' argument is not used.
            If EmergencyOverrideCode.Length < 6 Then
                Throw New ApplicationException("An Emergency Override code must be at least 6 digits / characters long.")
            End If
            Me.EmergencyOverrideCode = EmergencyOverrideCode
        End If

    End Sub

    ''' <summary>
    ''' Each of these Enabled functions tests one bit of APL by masking, so any mix of methods can
    ''' be on at once.
    ''' </summary>
    Public Function PinGridEnabled() As Boolean
        Return ((Me.APL And ApplicationProviderLibraries.PinGrid) = ApplicationProviderLibraries.PinGrid)
    End Function

    Public Function PinPhraseEnabled() As Boolean
        Return ((Me.APL And ApplicationProviderLibraries.PinPhrase) = ApplicationProviderLibraries.PinPhrase)
    End Function

    Public Function PinPassEnabled() As Boolean
        Return ((Me.APL And ApplicationProviderLibraries.PinPass) = ApplicationProviderLibraries.PinPass)
    End Function

    Public Function PushEnabled() As Boolean
        Return ((Me.APL And ApplicationProviderLibraries.Push) = ApplicationProviderLibraries.Push)
    End Function

    Public Function YubiKeyOtpEnabled() As Boolean
        Return ((Me.APL And ApplicationProviderLibraries.YubiKeyOtp) = ApplicationProviderLibraries.YubiKeyOtp)
    End Function

    Public Function FidoEnabled() As Boolean
        Return ((Me.APL And ApplicationProviderLibraries.Fido) = ApplicationProviderLibraries.Fido)
    End Function

    Public Function HasPushDevices() As Boolean

        If Me.Devices Is Nothing Then
            Return False
        Else
            ' Check for any devices which have a pairingId i.e. have been successfully paired with an Fenrirex app.
            Return Me.Devices.Where(Function(d) d.Enabled = True AndAlso Not d.PairingId Is Nothing).Count > 0
        End If

    End Function


    ''' <summary>
    ''' Used in logs and event messages as Realm\AccountName (UPN). The realm part and the UPN part
    ''' are left out when empty.
    ''' </summary>
    Public Overrides Function ToString() As String

        If IsUnknown Then
            Return "(Unknown User)"
        Else
            Dim result As New Text.StringBuilder
            If Not String.IsNullOrEmpty(Realm) Then
                result.Append(Realm)
                result.Append("\")
            End If
            result.Append(AccountName)
            If Not String.IsNullOrEmpty(UPN) Then
                result.Append(" (")
                result.Append(UPN)
                result.Append(")")
            End If
            Return result.ToString
        End If

    End Function

    ''' <summary>
    ''' Like ToString, but the realm is converted to its NetBIOS name and no UPN is appended.
    ''' </summary>
    Public Function ToSubject() As String

        Dim result As New Text.StringBuilder
        If Not String.IsNullOrEmpty(Realm) Then
            result.Append(Singleton.Instance.GetDomainControllerManager.GetNetBiosDomainNameFromDns(Me.Realm))
            result.Append("\")
        End If
        result.Append(AccountName)
        Return result.ToString

    End Function

    ''' <summary>
    ''' Builds the DOMAIN\name logon form passed to ValidateADPassword's directory bind. External
    ''' realms are used as stored; others are converted to NetBIOS names.
    ''' </summary>
    Public Function ToAdFormat() As String
        If ExternalUser Then
            Return String.Format("{0}\{1}", Realm, AccountName)
        Else
            Return String.Format("{0}\{1}", Singleton.Instance.GetDomainControllerManager.GetNetBiosDomainNameFromDns(Realm), AccountName)
        End If
    End Function

    ''' <summary>
    ''' Returns every override field to its default. Clearing the enabled flag also zeroes the use
    ''' count and restamps the set time.
    ''' </summary>
    Public Sub DisableEmergencyOverride()

        If Not Me.Exists Then Throw New ApplicationException("Unable to disable Emergency Override as the specified user account does not exist.")

        Me.EmergencyOverrideEnabled = False
        Me.EmergencyOverrideExpiryMethod = TemporaryAccessCodeExpiryMethods.nLoginsOrTimePeriod
        Me.EmergencyOverrideUseADpassword = False
        Me.EmergencyOverrideCode = String.Empty

    End Sub

    ''' <summary>
    ''' Replaces the device with the same DeviceId in place, keeping its position in the list. No
    ''' event or alert is written, and an unknown id throws.
    ''' </summary>
    Public Sub UpdateTokenHardware(ByVal device As Device)

        If device Is Nothing Then
            Throw New ArgumentNullException(NameOf(device))
        End If

        Dim existingDevice As Device = Nothing
        Dim index As Integer

        For pos = 0 To Me.Devices.Count - 1
            If Me.Devices(pos).DeviceId = device.DeviceId Then
                existingDevice = Me.Devices(pos)
                index = pos
                Exit For
            End If
        Next
        If existingDevice Is Nothing Then
            Throw New ApplicationException(String.Format("Device with id:{0} was not found.", device.DeviceId))
        End If
        Me.Devices.Remove(existingDevice)
        Me.Devices.Insert(index, device)

        Me._Modified = True

    End Sub

    ''' <summary>
    ''' Hosted registrations are refused in both convenience overloads; the error message calls that
    ''' type Online. The new device gets an empty remote seed.
    ''' </summary>
    Public Sub AddTokenHardware(ByVal enabled As Boolean, ByVal tokenType As DeviceTypes, ByVal tokenID As String, ByVal registrationType As TokenRegistrationType, ByVal checkExists As Boolean)

        If checkExists And Not Me.Exists Then Throw New ApplicationException("Unable to add token hardware as the specified user account does not exist.")
        If registrationType = TokenRegistrationType.Hosted Then Throw New ApplicationException("Unable to set registrationType to Online.")

        Dim newDevice As New Device
        newDevice.Enabled = enabled
        newDevice.DeviceType = tokenType
        newDevice.DeviceId = tokenID
        newDevice.RegistrationType = registrationType
        newDevice.RemoteSeed = String.Empty

        AddTokenHardware(newDevice)

    End Sub

    ''' <summary>
    ''' Same as the overload above, except the caller supplies the remote seed.
    ''' </summary>
    Public Sub AddTokenHardware(ByVal enabled As Boolean, ByVal tokenType As DeviceTypes, ByVal tokenID As String, ByVal registrationType As TokenRegistrationType, ByVal remoteSeed As String, ByVal checkExists As Boolean)

        If checkExists And Not Me.Exists Then Throw New ApplicationException("Unable to add token hardware as the specified user account does not exist.")
        If registrationType = TokenRegistrationType.Hosted Then Throw New ApplicationException("Unable to set registrationType to Online.")

        Dim newDevice As New Device
        newDevice.Enabled = enabled
        newDevice.DeviceType = tokenType
        newDevice.DeviceId = tokenID
        newDevice.RegistrationType = registrationType
        newDevice.RemoteSeed = remoteSeed

        AddTokenHardware(newDevice)

    End Sub

    ''' <summary>
    ''' Validates and appends a device, then writes an event entry and sends an add alert. Checks
    ''' run in this order: device count, YubiKey id format or truncation of other ids, then
    ''' duplicate id.
    ''' </summary>
    Public Sub AddTokenHardware(ByVal device As Device)

        _log.AddHeader1("AddTokenHardware")

        _log.AddText("Adding new hardware token.", True, "AddTokenHardware")

        ' Disabled devices count toward this limit too.
        If Me.Devices.Count = 10 Then
            _log.AddText(String.Format("Unable to add more Devices for account {0}. Device limit hit. Exiting.", Me), True, "AddTokenHardware")
            Throw New ApplicationException(String.Format("Unable to add more Devices for account {0}.{1}Maximum allowed Is {2}.", Me, vbNewLine, AddDeviceLimit))
        End If

        If device.DeviceType = DeviceTypes.YubiKey Then

            _log.AddText("Device is YubiKey device", True, "AddTokenHardware")

            ' YubiKey ids must be exactly 12 lower-case characters. Other device ids are cut to 20
            ' characters, and the duplicate test below uses the cut id.
            If device.DeviceId.Length <> 12 Then
                _log.AddText(String.Format("Unable to add YubiKey for account {0}.YubiKey Device ID must be 12 characters but {1} was supplied.", Me, device.DeviceId.Length), True, "AddTokenHardware")
                Throw New ApplicationException(String.Format("Unable to add YubiKey for account {0}.{1}YubiKey Device ID must be 12 characters but {2} was supplied.", Me, vbNewLine, device.DeviceId.Length))
            End If

            If Not String.Equals(device.DeviceId, device.DeviceId.ToLower) Then
                _log.AddText(String.Format("Unable to add YubiKey for account {0}.YubiKey Device ID must be lower case only.", Me), True, "AddTokenHardware")
                Throw New ApplicationException(String.Format("Unable to add YubiKey for account {0}.{1}YubiKey Device ID must be lower case only.", Me, vbNewLine))
            End If

        Else

            If device.DeviceId.Length > 20 Then
                device.DeviceId = device.DeviceId.Substring(0, 20)
            End If
        End If

        If Me.Devices.Any(Function(x) x.DeviceId = device.DeviceId) Then
            _log.AddText(String.Format("Unable to add token for account {0}. Device already exists for this user.", Me), True, "AddTokenHardware")
            Throw New ApplicationException(String.Format("Unable to add token for account {0}.{1}Device already exists for this user.", Me, vbNewLine))
        End If

        _log.AddText("A new device has been added.", True, "AddTokenHardware")
        Me.Devices.Add(device)
        Me._Modified = True

        _log.AddText(String.Format("A New Yubikey hardware token with ID {0} has been added to user account {1}", device.DeviceId, Me.AccountName), True, "AddTokenHardware")
        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Yubikey hardware token with Device Id ({0}) successfully added to user account {1}", device.DeviceId, Me), EventLogEntryType.Information, 1630, Me.AccountSid)

        _log.AddText("Sending an alert", True, "AddTokenHardware")
        Dim alerts As New AlertManager(_log)
        alerts.SendDeviceChangeAlert(Me, AlertManager.DeviceChangeAction.Add, device.DeviceId, device.DeviceType, device.Enabled)

    End Sub

    Public Sub RemoveTokenHardware(ByVal tokenID As String, ByVal checkExists As Boolean)
        If checkExists Then
            If Not Me.Exists Then
                Throw New ApplicationException("Unable to remove token hardware as the specified user account does Not exist.")
            End If
        End If
        RemoveTokenHardware(tokenID)
    End Sub

    ''' <summary>
    ''' Removes a device by id and sends an alert; an unknown id does nothing. Afterwards, if no
    ''' enabled YubiKey remains, the YubiKey OTP bit is cleared from APL. This happens even when the
    ''' removed device was not a YubiKey.
    ''' </summary>
    Public Sub RemoveTokenHardware(ByVal deviceId As String)
        _log.AddHeader1("RemoveTokenHardware")

        _log.AddText(String.Format("Removing hardware token deviceID {0}.", deviceId), True, "RemoveTokenHardware")

        Dim foundDevice = Me.Devices.Find(Function(t) t.DeviceId = deviceId)
        If Not foundDevice Is Nothing Then
            _log.AddText(String.Format("Device {0} is present. Removing it for user {1}.", deviceId, Me.AccountName), True, "RemoveTokenHardware")
            Me.Devices.Remove(foundDevice)
            Me._Modified = True
            _log.AddText("Device removed", True, "RemoveTokenHardware")

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Device with ID ({0}) successfully removed from user account {1}", foundDevice.DeviceId, Me), EventLogEntryType.Information, 1631, Me.AccountSid)

            Dim alerts As New AlertManager(_log)
            _log.AddText("Sending alert.", True, "RemoveTokenHardware")
            alerts.SendDeviceChangeAlert(Me, AlertManager.DeviceChangeAction.Remove, foundDevice.DeviceId, foundDevice.DeviceType, False)

            _log.AddText("Disabling YubiKey from user APL", True, "RemoveTokenHardware")
            If GetEnabledDeviceIds(DeviceTypes.YubiKey).Count = 0 Then
                DisableYubiKeyOtp()
            End If
        End If
    End Sub

    Public Sub TokenHardwareEnabled(ByVal enabled As Boolean, ByVal tokenID As String, ByVal checkExists As Boolean)
        If checkExists Then
            If Not Me.Exists Then
                Throw New ApplicationException("Unable to enable/disable token hardware as the specified user account does Not exist.")
            End If
        End If

        TokenHardwareEnabled(enabled, tokenID)
    End Sub

    ''' <summary>
    ''' Unknown ids and unchanged states are ignored silently. Only a real change marks Modified,
    ''' writes the event and sends a status alert.
    ''' </summary>
    Public Sub TokenHardwareEnabled(ByVal enabled As Boolean, ByVal deviceId As String)
        Dim foundDevice = Me.Devices.Find(Function(t) t.DeviceId = deviceId)

        If Not foundDevice Is Nothing Then
            If Not foundDevice.Enabled = enabled Then
                foundDevice.Enabled = enabled
                Me._Modified = True

                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The {0} device with ID {1} successfully {2} for user {3}.", foundDevice.DeviceType, foundDevice.DeviceId, If(enabled, "ENABLED", "DISABLED"), Me), EventLogEntryType.Information, 1632, Me.AccountSid)

                Dim alerts As New AlertManager(_log)

                ' Send alert for active device status change
                alerts.SendDeviceChangeAlert(Me, AlertManager.DeviceChangeAction.Status, foundDevice.DeviceId, foundDevice.DeviceType, enabled)

            End If
        End If
    End Sub

    ''' <summary>
    '''   Enabled or Disable the credential
    ''' </summary>
    ''' <param name="credential">The credential to be enabled or disabled.</param>
    Public Sub CredentialEnabled(ByVal credential As Credential, ByVal enabled As Boolean)

        If credential Is Nothing Then
            Throw New ArgumentNullException(NameOf(credential))
        End If

        ' Nothing happens when the credential is already in the requested state.
        If credential.Enabled <> enabled Then

            ' Send alert for active device status change
            Dim alerts As New AlertManager(_log)

            ' The cast runs before anything changes, so a credential that is not a FidoCredential
            ' throws InvalidCastException and leaves the state untouched.
            Dim fidoCred = CType(credential, FidoCredential)

            credential.Enabled = enabled
            Me._Modified = True

            _log.AddText("Sending alert.", True, "CredentialEnabled")
            Dim eventLogMessage As String
            ' IsSynced chooses the alert device type here, whereas AddCredential and
            ' RemoveCredential choose it from BE.
            If fidoCred.IsSynced Then
                alerts.SendDeviceChangeAlert(Me, AlertManager.DeviceChangeAction.Status, fidoCred.Name, DeviceTypes.SyncedCredential, enabled)
                eventLogMessage = String.Format("A {0} credential was successfully {1} for user {2}.", Device.DeviceTypeToString(DeviceTypes.SyncedCredential), If(enabled, "Enabled", "Disabled"), Me)
            Else
                alerts.SendDeviceChangeAlert(Me, AlertManager.DeviceChangeAction.Status, fidoCred.Name, DeviceTypes.StandaloneCredential, enabled)
                eventLogMessage = String.Format("A {0} credential was successfully {1} for user {2}.", Device.DeviceTypeToString(DeviceTypes.StandaloneCredential), If(enabled, "Enabled", "Disabled"), Me)
            End If

            EventLog.WriteEntry(EventLogs.FenrirexCore, eventLogMessage, EventLogEntryType.Information, 1769, Me.AccountSid)

        End If

    End Sub

    ''' <summary>
    '''   Update the credential for this user.
    ''' </summary>
    ''' <param name="credential">The credential to be updated.</param>
    Public Sub UpdateCredential(ByVal credential As Credential)

        If credential Is Nothing Then
            Throw New ArgumentNullException(NameOf(credential))
        End If

        Dim existingCredential As Credential = Nothing
        Dim index As Integer

        ' Credentials are identified by the byte sequence from GetId. The replacement keeps the
        ' original position in the list.
        For pos = 0 To Me.Credentials.Count - 1
            If Me.Credentials(pos).GetId.SequenceEqual(credential.GetId) Then
                existingCredential = Me.Credentials(pos)
                index = pos
                Exit For
            End If
        Next
        If existingCredential Is Nothing Then
            Throw New ApplicationException(String.Format("Credential of type {0} was not  was not found.", credential.CredentialType))
        End If
        Me.Credentials.RemoveAt(index)
        Me.Credentials.Insert(index, credential)

        Me._Modified = True

    End Sub

    ''' <summary>
    '''   Add a credential for this user.
    ''' </summary>
    ''' <param name="credential">The credential to be added.</param>
    Public Sub AddCredential(ByVal credential As Credential)

        _log.AddHeader1("AddCredential")
        _log.AddText("Adding new credential.", True, "AddCredential")

        ' A credential whose GetId bytes match an existing one is refused. The alert type later
        ' follows the BE flag.
        Dim existingCredential As Credential = Nothing
        Dim index As Integer
        For pos = 0 To Me.Credentials.Count - 1
            If Me.Credentials(pos).GetId.SequenceEqual(credential.GetId) Then
                existingCredential = Me.Credentials(pos)
                index = pos
                Exit For
            End If
        Next
        If existingCredential IsNot Nothing Then
            _log.AddText(String.Format("Unable to add credential for account {0}. Credential already exists for this user.", Me), True, "AddCredential")
            Throw New ApplicationException(String.Format("Unable to add credential for account {0}. Credential already exists for this user.", Me))
        End If

        _log.AddText("A new credential has been added.", True, "AddCredential")
        Me.Credentials.Add(credential)
        Me._Modified = True

        Dim fidoCred = CType(credential, FidoCredential)
        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Credential {0} was added to user account {1}", fidoCred, Me), EventLogEntryType.Information, 1770, Me.AccountSid)

        Dim alerts As New AlertManager(_log)
        _log.AddText("Sending alert.", True, "AddCredential")
        If fidoCred.BE Then
            alerts.SendDeviceChangeAlert(Me, AlertManager.DeviceChangeAction.Add, fidoCred.Name, DeviceTypes.SyncedCredential, fidoCred.Enabled)
        Else
            alerts.SendDeviceChangeAlert(Me, AlertManager.DeviceChangeAction.Add, fidoCred.Name, DeviceTypes.StandaloneCredential, fidoCred.Enabled)
        End If

    End Sub

    Public Sub RemoveCredential(ByVal credential As Credential, ByVal [override] As Boolean)

        _log.AddHeader1("RemoveCredential")
        _log.AddText(String.Format("Attempting to remove credential: {0}.", credential), True, "RemoveCredential")

        ' A credential that is not found is ignored silently, with no event or alert.
        Dim existingCredential As Credential = Nothing
        Dim index As Integer
        For pos = 0 To Me.Credentials.Count - 1
            If Me.Credentials(pos).GetId.SequenceEqual(credential.GetId) Then
                existingCredential = Me.Credentials(pos)
                index = pos
                Exit For
            End If
        Next
        If existingCredential IsNot Nothing Then
            _log.AddText(String.Format("Credential is present. Removing it for user {0}.", Me.AccountName), True, "RemoveCredential")
            Me.Credentials.RemoveAt(index)
            Me._Modified = True
            _log.AddText("Credential removed", True, "RemoveCredential")

            Dim fidoCred = CType(credential, FidoCredential)
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Credential {0} was removed from user account {1}", fidoCred, Me), EventLogEntryType.Information, 1771, Me.AccountSid)

            Dim alerts As New AlertManager(_log)
            _log.AddText("Sending alert.", True, "RemoveCredential")
            If fidoCred.BE Then
                alerts.SendDeviceChangeAlert(Me, AlertManager.DeviceChangeAction.Remove, fidoCred.Name, DeviceTypes.SyncedCredential, fidoCred.Enabled)
            Else
                alerts.SendDeviceChangeAlert(Me, AlertManager.DeviceChangeAction.Remove, fidoCred.Name, DeviceTypes.StandaloneCredential, fidoCred.Enabled)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns true if the specified User account currently has enough failed login attempts to exceed the LockoutThreashold.
    ''' </summary>
    ''' <returns></returns>
    Public Function IsLockedOut() As Boolean

        _log.AddHeader1("IsLockedOut")

        ' Requires LoadedProtected. A threshold of 0 never locks, and no entries never lock. At or
        ' above the threshold, the account stays locked for LockoutDuration minutes after the
        ' latest failure, or indefinitely when the duration is 0. Below the threshold, entries
        ' older than LockoutReset minutes are discarded.
        If Me.LoadedProtected = False Then Throw New ApplicationException("User was Not loaded.")

        _log.AddText(String.Format("LockoutThreshold:  {0}", _globalsettings.LockoutThreshold), True, "IsLockedOut")

        If _globalsettings.LockoutThreshold = 0 Then
            ' LockoutThreshold is set to 0. Therefore no functionality.
            If Me.BadLogins Is Nothing Then
                _log.AddText("Final badLogins: Nothing", True, "IsLockedOut")
            Else
                _log.AddText("Final badLogins Count: " & Me.BadLogins.Count, True, "IsLockedOut")
            End If
            _log.AddText("Returning: False", True, "IsLockedOut")
            _log.AddLineBlank()
            Return False

        ElseIf Me.BadLogins Is Nothing Then
            ' No badLogins so return false.
            _log.AddText("Final badLogins Is Nothing", True, "IsLockedOut")
            _log.AddText("Returning: False", True, "IsLockedOut")
            _log.AddLineBlank()
            Return False

        ElseIf Me.BadLogins.Count = 0 Then
            ' No badLogins so return false.
            _log.AddText("Final badLogins Count: " & Me.BadLogins.Count, True, "IsLockedOut")
            _log.AddText("Returning: False", True, "IsLockedOut")
            _log.AddLineBlank()
            Return False

        Else

            _log.AddText("badLogins Count: " & Me.BadLogins.Count, True, "IsLockedOut")

            If Me.BadLogins.Count >= _globalsettings.LockoutThreshold Then
                ' Too Many badLogins, check LockoutDuration
                _log.AddText("Number of Bad Logins Is EQUAL Or OVER the Lockout Threshold.", True, "IsLockedOut")
                _log.AddText("LockoutDuration: " & _globalsettings.LockoutDuration, True, "IsLockedOut")
                If _globalsettings.LockoutDuration = 0 Then
                    ' No allowed LockoutDuration and user is locked out from badlogin count
                    _log.AddText("Final badLogins Count: " & Me.BadLogins.Count, True, "IsLockedOut")
                    _log.AddText("Returning: True", True, "IsLockedOut")
                    _log.AddLineBlank()
                    Return True
                Else
                    ' Check for automatic lockout release.

                    ' Get a working copy of the current badLogins.
                    Dim lisBadLogins As New List(Of DateTime)
                    lisBadLogins.AddRange(Me.BadLogins)
                    _log.AddText("lisBadLogings Count: " & lisBadLogins.Count, True, "IsLockedOut")

                    ' Sort the working list.
                    _log.AddText("Sorting", True, "IsLockedOut")
                    ' Sorting ascending puts the latest timestamp last, so this check does not
                    ' depend on the stored order.
                    lisBadLogins.Sort()

                    ' Example: duration 30 and latest failure at 10:10 UTC. At 10:30 the delta is
                    ' 20 and the account stays locked; at 10:41 it is 31 and the lock is released.
                    ' DateDiff counts minute boundaries crossed, not full minutes.
                    Dim timestampDelta As Long = DateDiff(DateInterval.Minute, lisBadLogins.Item(lisBadLogins.Count - 1), DateTime.UtcNow)
                    _log.AddText(String.Format("timestampDelta: {0}", timestampDelta), True, "IsLockedOut")
                    If timestampDelta < _globalsettings.LockoutDuration Then
                        ' User is still locked out
                        _log.AddText("Last entry Is more recent than the lockout duration.", True, "IsLockedOut")
                        _log.AddText("Final badLogins Count: " & Me.BadLogins.Count, True, "IsLockedOut")
                        _log.AddText("Returning: True", True, "IsLockedOut")
                        _log.AddLineBlank()
                        Return True
                    Else
                        ' User is no longer locked out.
                        ' Update the user account.
                        _log.AddText("Last entry Is older than the lockout duration.", True, "IsLockedOut")
                        Try
                            _log.AddText("Clearing BadLogins.", True, "IsLockedOut")
                            ' Release clears every entry and saves at once. A save failure is only
                            ' written to the event log, and the method still reports the account
                            ' as not locked.
                            Me.BadLogins = Nothing
                            _log.AddText("Saving user settings.", True, "IsLockedOut")
                            Save()
                            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The account {0} has been automatically unlocked.", Me), EventLogEntryType.Information, 1756, Me.AccountSid)
                        Catch ex As Exception
                            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Unable to update account Lockout status on account {0}.", Me) & vbNewLine & ex.Message, EventLogEntryType.Warning, 2786, Me.AccountSid)
                        End Try

                        _log.AddText("Final badLogins: Nothing", True, "IsLockedOut")
                        _log.AddText("Returning: False", True, "IsLockedOut")
                        _log.AddLineBlank()
                        Return False

                    End If

                End If

            Else
                ' Check for lockout reset
                _log.AddText("Number of Bad Logins Is UNDER the Lockout Threshold.", True, "IsLockedOut")

                ' Get a working copy of the current badLogins.
                Dim lisBadLoginsWithinResetPeriod As New List(Of DateTime)

                _log.AddText("LockoutReset: " & _globalsettings.LockoutReset, True, "IsLockedOut")
                _log.AddText("Checking for Bad Logins within the LockoutReset time frame.", True, "IsLockedOut")

                For Each timestampBadLogon As DateTime In Me.BadLogins

                    Dim timestampDelta As Long = DateDiff(DateInterval.Minute, timestampBadLogon, DateTime.UtcNow)

                    _log.AddText("timestampDelta: " & timestampDelta, True, "IsLockedOut")

                    ' Example: with a reset of 15 minutes and failures 20 and 5 minutes ago, only
                    ' the 5-minute entry is kept.
                    If timestampDelta < _globalsettings.LockoutReset Then
                        _log.AddText(String.Format("Retaining timestamp: {0} {1}", timestampBadLogon.ToLongDateString, timestampBadLogon.ToLongTimeString), True, "IsLockedOut")
                        lisBadLoginsWithinResetPeriod.Add(timestampBadLogon)
                    Else
                        _log.AddText(String.Format("Discarding timestamp: {0} {1}", timestampBadLogon.ToLongDateString, timestampBadLogon.ToLongTimeString), True, "IsLockedOut")
                    End If

                Next

                _log.AddText("lisBadLogingsWithinResetPeriod Count: " & lisBadLoginsWithinResetPeriod.Count, True, "IsLockedOut")

                ' Saves only when at least one entry was discarded.
                If lisBadLoginsWithinResetPeriod.Count = Me.BadLogins.Count Then
                    ' No change to current, so no action required
                    _log.AddText("No array changes made", True, "IsLockedOut")
                Else
                    Try
                        ' Update the user file.
                        _log.AddText("Updating BadLogins", True, "IsLockedOut")
                        Me.BadLogins = lisBadLoginsWithinResetPeriod.ToArray
                        _log.AddText("Saving user settings", True, "IsLockedOut")
                        Save()
                    Catch ex As Exception
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Unable to update account Lockout status on account {0}.{1}{2}", Me, vbNewLine, ex.Message), EventLogEntryType.Warning, 2787, Me.AccountSid)
                    End Try
                End If

                If Me.BadLogins Is Nothing Then
                    _log.AddText("Final badLogins: Nothing", True, "IsLockedOut")
                Else
                    _log.AddText("Final badLogins Count: " & Me.BadLogins.Count, True, "IsLockedOut")
                End If

                _log.AddText("Returning: False", True, "IsLockedOut")
                _log.AddLineBlank()
                Return False
            End If

        End If

    End Function

    ''' <summary>
    ''' Uses AD password to validate against Fenrirex authentication service.
    ''' </summary>
    ''' <param name="passcode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AuthenticateADPassthrough(ByVal passcode As String) As Boolean

        ' Refusals come in this order: feature off, a stored profile exists or DirectPath is
        ' empty, role lookup fails, account not in the passthrough role, then the AD password
        ' result. Only a ValidCredentials result returns True, and every outcome after the first
        ' is written to the event log.
        If _globalsettings Is Nothing Then Throw New ApplicationException("User was Not loaded.")

        If Not _globalsettings.ADPassthroughEnabled Then
            Return False
        ElseIf Me.Exists OrElse String.IsNullOrEmpty(Me.DirectPath) Then
            Return False
        Else

            Dim isMember As Boolean
            Try
                ' Membership is checked by passing DirectPath to Role.IsDirectPathInRole.
                isMember = Me.IsAccountInRole(Roles.ADpassThrough)
            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("AD Passthrough Authentication failed for {0} as the AD Passthrough Group membership lookup failed.{1}{2}", Me, vbNewLine, ex.Message), EventLogEntryType.Error, 3757, Me.AccountSid)
                Return False
            End Try

            If isMember Then
                Try
                    If Me.ValidateADPassword(passcode) = AbstractEngine.ValidateCredentialResults.ValidCredentials Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("AD Passthrough Authentication granted for {0}.", Me), EventLogEntryType.Information, 1762, Me.AccountSid)
                        Return True
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("AD Passthrough Authentication failed for {0} due to invalid credentials.", Me), EventLogEntryType.Error, 3755, Me.AccountSid)
                        Return False
                    End If
                Catch ex As Exception
                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Unable to validate the Active Directory credentials for {0}.", Me) & vbNewLine & ex.Message, EventLogEntryType.Error, 3756, Me.AccountSid)
                    Return False
                End Try
            Else
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("AD Passthrough Authentication failed for {0} as it Is Not a member of the AD Passthrough Group.", Me), EventLogEntryType.Warning, 2769, Me.AccountSid)
                Return False
            End If

        End If

    End Function

    ''' <summary>
    ''' Uses the Emergency Override password to validate against Fenrirex authentication service.
    ''' </summary>
    ''' <param name="passcode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AuthenticateEmergencyAccess(ByVal passcode As String) As Boolean

        ' Checks expiry first, then the AD password or the stored code. On expiry the override is
        ' switched off through the property, which also clears the code and the use count. Nothing
        ' here calls Save, so the caller must persist both that change and the use increment after
        ' a success.
        If _globalsettings Is Nothing Then Throw New ApplicationException("User was Not loaded.")

        If Me.EmergencyOverrideEnabled Then

            Select Case Me.EmergencyOverrideExpiryMethod

                Case TemporaryAccessCodeExpiryMethods.nLoginsOrTimePeriod
                    ' Example with MaxOverrideTime 24 and MaxOverrideUses 3: for an override set
                    ' at 09:00, a try at 10:00 after three uses is denied, and so is any try after
                    ' 09:00 the next day.
                    If Me.EmergencyOverrideSet.AddHours(_globalsettings.MaxOverrideTime) < DateTime.Now Or Me.EmergencyOverrideUses >= _globalsettings.MaxOverrideUses Then

                        Me.EmergencyOverrideEnabled = False
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Emergency Override Access logon was denied. Emergency access capabilities on user account {0} have expired.", Me), EventLogEntryType.Warning, 2768, Me.AccountSid)
                        Return False

                    End If

                Case TemporaryAccessCodeExpiryMethods.nLogins
                    If Me.EmergencyOverrideUses >= _globalsettings.MaxOverrideUses Then

                        Me.EmergencyOverrideEnabled = False
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Emergency Override Access logon was denied. Emergency access capabilities on user account {0} have expired.", Me), EventLogEntryType.Warning, 2768, Me.AccountSid)
                        Return False

                    End If

                Case TemporaryAccessCodeExpiryMethods.TimePeriod
                    If Me.EmergencyOverrideSet.AddHours(_globalsettings.MaxOverrideTime) < DateTime.Now Then

                        Me.EmergencyOverrideEnabled = False
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Emergency Override Access logon was denied. Emergency access capabilities on user account {0} have expired.", Me), EventLogEntryType.Warning, 2768, Me.AccountSid)
                        Return False

                    End If

            End Select

            If Me.EmergencyOverrideUseADpassword Then

                Try
                    If Me.ValidateADPassword(passcode) = AbstractEngine.ValidateCredentialResults.ValidCredentials Then
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Emergency Override Access granted using the Active Directory password for {0}.", Me), EventLogEntryType.Information, 1765, Me.AccountSid)
                        Me.EmergencyOverrideUses += 1
                    Else
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Emergency Override Access failed using the Active Directory password for {0}.", Me), EventLogEntryType.Error, 3752, Me.AccountSid)
                        Return False
                    End If
                Catch ex As Exception
                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Unable to validate the Active Directory credentials for {0}.{1}{2}", Me, vbNewLine, ex.Message), EventLogEntryType.Error, 3754, Me.AccountSid)
                    Return False
                End Try

            Else

                ' Plain string equality against the stored code.
                If passcode = Me.EmergencyOverrideCode Then
                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Emergency Override Access granted using a code for {0}.", Me), EventLogEntryType.Information, 1766, Me.AccountSid)
                    Me.EmergencyOverrideUses += 1
                    ' Continue..
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Emergency Override Access failed using a code for {0}.", Me), EventLogEntryType.Error, 3753, Me.AccountSid)
                    Return False
                End If

            End If

            Dim accessEventData = New EventData()
            accessEventData.AddDomain(Me.Realm)

            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("{0} successfully authenticated using an Emergency Access Code.", Me), EventLogEntryType.Information, 1528, Me.AccountSid, accessEventData)
            Return True

        Else

            ' No Emergency Override access is enabled on this user account.
            Return False

        End If


    End Function

    ''' <summary>
    ''' Reads the 21-byte AD logon-hours array: three bytes per day starting on Sunday, each byte
    ''' covering eight hours, with bit n standing for the n-th hour of its block. Nothing means no
    ''' restriction. A wrong length or any error returns False after an event log entry. Local time
    ''' from DateTime.Now picks the byte and bit.
    ''' </summary>
    Public Function IsValidLogonHours() As Boolean

        Dim position As Integer

        If Me.LogonHours Is Nothing Then
            Return True
        Else

            Try

                If Me.LogonHours.Length <> 21 Then
                    Throw New ApplicationException("Invalid data found for AD Logon Times. The format must be a byte array of 21 elements.")
                End If

                Dim logIn As Integer
                Dim dayNow As DayOfWeek = DateTime.Now.DayOfWeek
                Dim hourNow As Integer = DateTime.Now.Hour

                ' The position is the day index times 3 plus the hour divided by 8. For example,
                ' Tuesday at 14:00 gives 2 * 3 + 1 = 7.
                Select Case dayNow
                    Case DayOfWeek.Sunday
                        Select Case hourNow
                            Case 0 To 7
                                position = 0
                            Case 8 To 15
                                position = 1
                            Case 16 To 23
                                position = 2
                        End Select
                    Case DayOfWeek.Monday
                        Select Case hourNow
                            Case 0 To 7
                                position = 3
                            Case 8 To 15
                                position = 4
                            Case 16 To 23
                                position = 5
                        End Select
                    Case DayOfWeek.Tuesday
                        Select Case hourNow
                            Case 0 To 7
                                position = 6
                            Case 8 To 15
                                position = 7
                            Case 16 To 23
                                position = 8
                        End Select
                    Case DayOfWeek.Wednesday
                        Select Case hourNow
                            Case 0 To 7
                                position = 9
                            Case 8 To 15
                                position = 10
                            Case 16 To 23
                                position = 11
                        End Select
                    Case DayOfWeek.Thursday
                        Select Case hourNow
                            Case 0 To 7
                                position = 12
                            Case 8 To 15
                                position = 13
                            Case 16 To 23
                                position = 14
                        End Select
                    Case DayOfWeek.Friday
                        Select Case hourNow
                            Case 0 To 7
                                position = 15
                            Case 8 To 15
                                position = 16
                            Case 16 To 23
                                position = 17
                        End Select
                    Case DayOfWeek.Saturday
                        Select Case hourNow
                            Case 0 To 7
                                position = 18
                            Case 8 To 15
                                position = 19
                            Case 16 To 23
                                position = 20
                        End Select
                End Select

                logIn = System.Convert.ToInt32(Me.LogonHours(position))
                If logIn > 255 Or logIn < 0 Then
                    Throw New ApplicationException("Invalid Logon Time value of " & logIn.ToString & " at position " & position.ToString & ". Values should be between 0 And 255.")
                Else
                    ' Each flag is set when the matching hour bit of the 8 hour block is not allowed.
                    Dim chk0 As Boolean
                    Dim chk1 As Boolean
                    Dim chk2 As Boolean
                    Dim chk3 As Boolean
                    Dim chk4 As Boolean
                    Dim chk5 As Boolean
                    Dim chk6 As Boolean
                    Dim chk7 As Boolean
                    ' Peels bits from the top: each test finds a zero bit, sets its flag and fills
                    ' that bit in. Example: 160 has bits 7 and 5 set, so chk7 and chk5 stay False
                    ' and all other flags become True.
                    If logIn < 128 Then logIn += 128 : chk7 = True
                    If logIn < 192 Then logIn += 64 : chk6 = True
                    If logIn < 224 Then logIn += 32 : chk5 = True
                    If logIn < 240 Then logIn += 16 : chk4 = True
                    If logIn < 248 Then logIn += 8 : chk3 = True
                    If logIn < 252 Then logIn += 4 : chk2 = True
                    If logIn < 254 Then logIn += 2 : chk1 = True
                    If logIn < 255 Then logIn += 1 : chk0 = True
                    ' Now do the actual range checking
                    Select Case hourNow
                        ' Hours 0, 8 and 16 map to bit 0 of their block, and so on up to 7, 15 and
                        ' 23, which map to bit 7.
                        Case 0, 8, 16 : If chk0 = True Then Return False
                        Case 1, 9, 17 : If chk1 = True Then Return False
                        Case 2, 10, 18 : If chk2 = True Then Return False
                        Case 3, 11, 19 : If chk3 = True Then Return False
                        Case 4, 12, 20 : If chk4 = True Then Return False
                        Case 5, 13, 21 : If chk5 = True Then Return False
                        Case 6, 14, 22 : If chk6 = True Then Return False
                        Case 7, 15, 23 : If chk7 = True Then Return False
                    End Select
                    Return True
                End If

            Catch ex As Exception
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An error occurred while checking the Active Directory logon hours for {0}. {1}", Me, ex.Message), EventLogEntryType.Error, 3759, Me.AccountSid)
                Return False
            End Try

        End If

    End Function

    ''' <summary>
    ''' Records the AD password length. When the vault is enabled, the user is not PsmOnly and an
    ''' MFA licence exists, it also stores the password encrypted with the server certificate; an
    ''' empty password removes the stored one. Returns True only when the vault value was set or
    ''' removed, and saves whenever anything changed.
    ''' </summary>
    Public Function SetOnlineVaultAdPassword(ByVal plainTextADpassword As String, Optional ByVal skipValidate As Boolean = False) As Boolean

        _log.AddHeader2("SetOnlineVaultAdPassword")

        _log.AddText("Received Values   plainTextADpassword: " & Logfile.FormatPassword(plainTextADpassword, ""), True, "SetOnlineVaultAdPassword")
        _log.AddText("                         skipValidate: " & skipValidate, True, "SetOnlineVaultAdPassword")
        If Me.LoadedBasic = False Then Throw New ApplicationException("Unable to set the Online Vault AD password as the specified user account was Not loaded.")

        Dim userUpdated As Boolean = False
        Dim onlineVaultAdPasswordSet As Boolean = False

        ' plainTextADpassword must not be Nothing, because its Length is read here.
        If Me.PasswordLengthAD <> plainTextADpassword.Length Then

            Me.PasswordLengthAD = plainTextADpassword.Length
            userUpdated = True

        End If

        _log.AddText(String.Format("PasswordVaultEnabled: {0}", _globalsettings.PasswordVaultEnabled), True, "SetOnlineVaultAdPassword")
        _log.AddText(String.Format("PsmOnly: {0}", PsmOnly), True, "SetOnlineVaultAdPassword")

        If Me._globalsettings.PasswordVaultEnabled AndAlso Not PsmOnly Then

            If String.IsNullOrEmpty(_globalsettings.MfaLicenceXML) Then
                _log.AddText("No MFA licence found", True, "SetOnlineVaultAdPassword")
            ElseIf String.IsNullOrEmpty(plainTextADpassword) Then
                Me.OnlineVaultAdPassword = String.Empty
                _log.AddText(String.Format("The Online Vault AD password for the account {0} has been successfully removed.", Me), True, "SetOnlineVaultAdPassword")
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The Online Vault AD password for the account {0} has been successfully removed.", Me), EventLogEntryType.Information, 1712, Me.AccountSid)
                userUpdated = True
                onlineVaultAdPasswordSet = True
            Else
                ' AD validation is skipped for external users and when skipValidate is True.
                ' ChangeAdPassword and ResetAdPassword pass True after the connection has already
                ' applied the new password.
                If ExternalUser OrElse skipValidate OrElse Me.ValidateADPassword(plainTextADpassword) = AbstractEngine.ValidateCredentialResults.ValidCredentials Then
                    Using encryptionCrypto As New AsymmetricCrypto
                        _log.AddText("Loading FenrirexServerCertificate", True, "SetOnlineVaultAdPassword")
                        encryptionCrypto.FromBase64Cert(_globalsettings.FenrirexServerCertificate)
                        Me.OnlineVaultAdPassword = encryptionCrypto.EncryptString(plainTextADpassword)
                        _log.AddText(String.Format("OnlineVaultAdPassword = {0}", Me.OnlineVaultAdPassword), True, "SetOnlineVaultAdPassword")
                        onlineVaultAdPasswordSet = True
                    End Using
                    userUpdated = True
                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("The Online Vault AD password for the account {0} has been successfully set.", Me), EventLogEntryType.Information, 1714, Me.AccountSid)
                Else
                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Unable to set the Online Vault AD password for the account {0} as the password Is Not correct.", Me), EventLogEntryType.Warning, 2783, Me.AccountSid)
                End If
            End If

        End If

        If userUpdated Then
            _log.AddText("Calling Save()", True, "SetOnlineVaultAdPassword")
            Me.Save()
            _log.AddText("Save completed", True, "SetOnlineVaultAdPassword")
        End If

        _log.AddText("Returning: " & onlineVaultAdPasswordSet, True, "SetOnlineVaultAdPassword")
        _log.AddLineBlank()

        Return onlineVaultAdPasswordSet

    End Function

    ''' <summary>
    ''' Returns the UserAD password re-encrypted with the supplied X509 Certificate. If no password is stored then an empty string is returned.
    ''' </summary>
    ''' <param name="base64Cert">The public RSA key to be used to encrypt the plain text password. The matching private key loaded from the Certificate store must be used to decrypt the returned password.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOnlineVaultAdPassword(ByVal base64Cert As String) As String

        ' Discards the chain-check flag, so an untrusted certificate yields an empty string
        ' instead of an error.
        Return CheckOnlineVaultAdPassword(base64Cert).Item1

    End Function


    ''' <summary>
    ''' Check the Password Vault and return the re-encrypted ADpassword using the supplied X509 Certificate.
    ''' </summary>
    ''' <param name="base64Cert">The public RSA key to be used to encrypt the plain text password. The matching private key loaded from the Certificate store must be used to decrypt the returned password.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckOnlineVaultAdPassword(ByVal base64Cert As String) As (String, Boolean)

        ' Every precondition failure throws. The Boolean in the result is False only when a
        ' configured trusted root does not anchor the chain of base64Cert.
        If _globalsettings Is Nothing Then Throw New ApplicationException("User was Not loaded.")

        If Not _globalsettings.PasswordVaultEnabled Then
            Throw New ApplicationException("The Server Password Vault Is Not enabled.")
        ElseIf String.IsNullOrEmpty(_globalsettings.FenrirexServerCertificate) Then
            Fenrirex.EventLog.WriteEntry(EventLogs.FenrirexCore, "Authentication Server Certificate Not found. Unable to decrypt password.", EventLogEntryType.Error, 3764)
            Throw New ApplicationException("Authentication Server Certificate Not found. Unable to decrypt password.")
        ElseIf Not Me.Exists Then
            Throw New ApplicationException("Unable to get Online Vault AD password as the specified user account does Not exist.")
        ElseIf String.IsNullOrEmpty(Me.OnlineVaultAdPassword) Then
            Fenrirex.EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("No password Is stored in the Server Password Vault for {0}.", Me), EventLogEntryType.Warning, 2779, Me.AccountSid)
            Throw New ApplicationException(String.Format("No password Is stored in the Server Password Vault for {0}.", Me))
        End If

        Dim plainText As String
        Using decryptionCrypto As New AsymmetricCrypto
            decryptionCrypto.FromBase64Cert(_globalsettings.FenrirexServerCertificate)
            ' Decryption needs the private key, so the certificate is reloaded from the store
            ' after its public form is loaded.
            decryptionCrypto.ReloadCertificateFromStore()
            plainText = decryptionCrypto.DecryptString(Me.OnlineVaultAdPassword)
        End Using

        Dim encryptedPassword As String

        Using encryptionCrypto As New AsymmetricCrypto
            encryptionCrypto.FromBase64Cert(base64Cert)

            ' Without a configured trusted root, any supplied certificate is accepted for
            ' re-encryption.
            If String.IsNullOrEmpty(_globalsettings.FenrirexServerTrustedRootCertificate) Then
                encryptedPassword = encryptionCrypto.EncryptString(plainText)
                Return (encryptedPassword, True)
            Else
                If encryptionCrypto.IsCertificateInValidChain(_globalsettings.FenrirexServerTrustedRootCertificate) Then
                    encryptedPassword = encryptionCrypto.EncryptString(plainText)
                    Return (encryptedPassword, True)
                Else
                    Return (String.Empty, False)
                End If
            End If

        End Using

    End Function

    ''' <summary>
    ''' Check if the password matches the current AD password
    ''' The extendedErrorMessage in the exception will tell you why the password is not accepted.:
    ''' 525: user not found
    ''' 52e: invalid credentials
    ''' 530: not permitted to logon at this time
    ''' 531: not permitted to logon at this workstation
    ''' 532: password expired
    ''' 533: account disabled
    ''' 701: account expired
    ''' 773: user must reset password
    ''' 775: user account locked 
    ''' </summary>
    ''' <param name="password">the proposed AD password</param>
    ''' <returns>ValidCredentials if the password is accepted</returns>
    ''' <remarks></remarks>
    Public Function ValidateADPassword(ByVal password As String) As AbstractEngine.ValidateCredentialResults

        _log.AddHeader2("ValidateADPassword")

        _log.AddText("Received Values              password: " & Logfile.FormatPassword(password, ""), True, "ValidateADPassword")

        _log.AddText(String.Format("ExistsAD: {0}", Me.ExistsAD), True, "ValidateADPassword")
        _log.AddText(String.Format("ExternalUser: {0}", Me.ExternalUser), True, "ValidateADPassword")

        ' Non-AD and external accounts always get InvalidCredentials. Empty and digits-only
        ' passwords are refused before the directory is contacted.
        If Me.ExistsAD AndAlso Not Me.ExternalUser Then

            If String.IsNullOrEmpty(password) Then
                _log.AddText("Password is empty.", True, "ValidateADPassword")
                ' The result is assigned to the function name and returned when the method ends,
                ' after the final log line.
                ValidateADPassword = AbstractEngine.ValidateCredentialResults.InvalidCredentials
            ElseIf AbstractEngine.IsNumericOnly(password) Then
                _log.AddText("Password is Numeric Only and is Invalid.", True, "ValidateADPassword")
                ValidateADPassword = AbstractEngine.ValidateCredentialResults.InvalidCredentials
            Else
                Try
                    ' Check if user account is disabled, expired or locked out.
                    Dim ADserverUrl As String = Singleton.Instance.GetDomainControllerManager.GetDCname(Me.Realm)
                    ' Binding with the user's own credentials and reading NativeObject forces the
                    ' LDAP bind. Reaching the next line means the directory accepted the password.
                    Using rootDirectory As New DirectoryEntry(String.Format("LDAP://{0}", ADserverUrl), Me.ToAdFormat, password, AuthenticationTypes.Secure Or AuthenticationTypes.ServerBind)
                        Dim directoryUnawareOfAuthType As Object = rootDirectory.NativeObject
                    End Using
                    _log.AddText("NativeObject Complete", True, "ValidateADPassword")
                    ValidateADPassword = AbstractEngine.ValidateCredentialResults.ValidCredentials
                Catch ex As DirectoryServicesCOMException
                    ' Default for directory errors. It is replaced only when the extended message
                    ' holds a data code.
                    ValidateADPassword = AbstractEngine.ValidateCredentialResults.DomainIsOffline
                    _log.AddText(String.Format("ExtendedErrorMessage: {0}", ex.ExtendedErrorMessage), True, "ValidateADPassword")
                    If String.IsNullOrEmpty(ex.ExtendedErrorMessage) Then
                        ' Do nothing otherwise the result will end up ValidateCredentialResults.DomainIsOffline
                    Else
                        'eg 80090308: LdapErr: DSID-0C09041C, comment: AcceptSecurityContext error, data 525, v1db1
                        For Each sectionOfErrorMessage As String In ex.ExtendedErrorMessage.Split(","c)
                            If sectionOfErrorMessage.Contains("data") Then
                                ' Example: "... AcceptSecurityContext error, data 775, v1db1"
                                ' splits at commas, the "data 775" part becomes "775", and CInt
                                ' turns it into 775 for the enum cast. The code "52e" is handled
                                ' first because it is not a decimal number.
                                Dim extendedError As String = sectionOfErrorMessage.Trim.Replace("data ", "")
                                _log.AddText(String.Format("extendedError: {0}", extendedError), True, "ValidateADPassword")
                                If extendedError = "52e" Then
                                    ' Invalid password
                                    ValidateADPassword = AbstractEngine.ValidateCredentialResults.InvalidCredentials
                                Else
                                    ValidateADPassword = CType(CInt(extendedError), AbstractEngine.ValidateCredentialResults)
                                End If
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ' This HResult is treated as a wrong password, and any other exception as an
                    ' unreachable domain.
                    If ex.HResult = -2147023570 Then
                        _log.AddText(String.Format("Invalid password: {0}", ex), True, "ValidateADPassword")
                        ValidateADPassword = AbstractEngine.ValidateCredentialResults.InvalidCredentials
                    Else
                        _log.AddText(String.Format("Unexpected error: {0}", ex), True, "ValidateADPassword")
                        ValidateADPassword = AbstractEngine.ValidateCredentialResults.DomainIsOffline
                    End If
                End Try
            End If

        Else

            _log.AddText("Not an AD user account", True, "ValidateADPassword")
            ValidateADPassword = AbstractEngine.ValidateCredentialResults.InvalidCredentials
        End If

        _log.AddText(String.Format("ValidateADPassword result: {0}", ValidateADPassword), True, "ValidateADPassword")
        _log.AddLineBlank()

    End Function

    Public Function IsAccountInRole(ByVal roleID As Roles) As Boolean
        Dim accountRole As New Role(roleID)
        Return accountRole.IsDirectPathInRole(Me.DirectPath)
    End Function

    ''' <summary>
    ''' Accepts one address or several separated by semicolons; each must parse as a
    ''' System.Net.Mail.MailAddress, or the result is False. Empty or Nothing also returns False,
    ''' which is why the mail setters test for empty separately.
    ''' </summary>
    Public Shared Function IsEmailAddressFormat(ByVal emailAddress As String) As Boolean
        If String.IsNullOrEmpty(emailAddress) Then

            Return False
        Else
            For Each address As String In emailAddress.Split(";"c)
                Try
                    Dim test As New MailAddress(address)
                Catch ex As Exception
                    Return False
                End Try
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' With overwrite False an existing seed is kept. The provisioning methods call it that way, so
    ''' the seed is created only once across them.
    ''' </summary>
    Public Sub GenerateUserSeed(Optional ByVal overwrite As Boolean = True)
        If String.IsNullOrEmpty(Me.UserSeed) Or overwrite Then
            ' Two GUIDs in their default text form give a 72-character seed, which becomes 32
            ' bytes through UserSeedAsByteArray.
            Me.UserSeed = String.Format("{0}{1}", SymmetricCrypto.CreateCryptographicallyStrongGuid(), SymmetricCrypto.CreateCryptographicallyStrongGuid())
            If Me.LoadedProtected Then
                ' Flag all active devices as out of sync
                Me.SetDevicesMustSync()
            End If
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("A New 256bit Seed has been generated for the user account {0}.", Me), EventLogEntryType.Information, 1754, Me.AccountSid)
        End If
    End Sub

    ''' <summary>
    ''' Fetches global settings once and ignores any failure, then lets the connection fill the
    ''' object. Modified is cleared afterwards, so a fresh load starts unmodified.
    ''' </summary>
    Public Function LoadBasic() As Boolean

        Try
            If _globalsettings Is Nothing Then
                _globalsettings = Singleton.Instance.GetGlobalSettings()
            End If
        Catch ex As Exception
            'Suppress expections so user can be loaded for password verification if global settings are bad.
        End Try

        _connection.LoadUserBasic(Me)
        Me._Modified = False
        Return Me.LoadedBasic

    End Function

    ''' <summary>
    ''' Same as LoadBasic, but through LoadUserProtected. Members guarded by LoadedProtected need
    ''' this load.
    ''' </summary>
    Public Function LoadProtected() As Boolean

        Try
            If _globalsettings Is Nothing Then
                _globalsettings = Singleton.Instance.GetGlobalSettings()
            End If
        Catch ex As Exception
            'Suppress expections so user can be loaded for password verification if global settings are bad.
        End Try

        _connection.LoadUserProtected(Me)
        Me._Modified = False
        Return Me.LoadedProtected

    End Function

    ''' <summary>
    ''' forceModified is passed on to the connection, and Modified is cleared only after that call
    ''' returns without throwing.
    ''' </summary>
    Public Sub Save(Optional ByVal forceModified As Boolean = False)
        _connection.SaveUser(Me, forceModified)
        Me._Modified = False
    End Sub

    ''' <summary>
    ''' Always generates a new seed. The user is marked external when the realm is not an AD domain,
    ''' before the connection creates the record.
    ''' </summary>
    Public Sub Create()

        Me.GenerateUserSeed()
        Me.ExternalUser = Not Singleton.Instance.GetDomainControllerManager.IsAdDomain(Me.Realm)
        _connection.CreateUser(Me)

    End Sub

    ''' <summary>
    ''' Only non-empty arguments overwrite fields. The account is enabled and valid from now until
    ''' the year 9998. MailAddress still goes through format validation and can throw before the
    ''' record is created.
    ''' </summary>
    Public Sub CreateExternal(ByVal firstName As String, ByVal lastName As String, ByVal upn As String, ByVal mailAddress As String)

        Me.GenerateUserSeed()
        Me.ExternalUser = True
        If Not String.IsNullOrEmpty(firstName) Then Me.FirstName = firstName
        If Not String.IsNullOrEmpty(lastName) Then Me.LastName = lastName
        If Not String.IsNullOrEmpty(upn) Then
            If Me.ExternalUser Then
                Me.UPN = upn
            End If
        End If
        If Not String.IsNullOrEmpty(mailAddress) Then Me.MailAddress = mailAddress
        Me.Enabled = True
        Me.ValidFrom = DateTime.Now
        Me.ValidTo = New Date(9998, 12, 31)
        _connection.CreateUser(Me)

    End Sub

    Public Sub Delete(ByVal checkexists As Boolean)
        If checkexists Then
            If Not Me.Exists Then
                Throw New ApplicationException("Unable to delete the specified user account as it does Not exist.")
            End If
        End If
        Delete()
    End Sub

    Public Sub Delete()
        _connection.DeleteUser(Me)
    End Sub

    ''' <summary>
    ''' Requires LoadedBasic. Names containing @ are refused, and a DOMAIN\name argument is reduced
    ''' to the segment after the backslash.
    ''' </summary>
    Public Sub Rename(ByVal newName As String)

        If Me.LoadedBasic = False Then
            Throw New ApplicationException("Unable to rename the specified account as it has Not been loaded.")
        ElseIf newName.Contains("@") Then
            Throw New ArgumentException("Unable to rename the specified account as the New account name cannot be a UPN.", newName)
        Else
            Dim NewLoginName = If(newName.Contains("\"), newName.Split("\"c)(1), newName)
            _connection.RenameUser(Me, NewLoginName)
        End If

    End Sub

    ''' <summary>
    ''' The directory change runs first; if it throws, nothing else runs. For stored profiles, the
    ''' length and the vault copy are refreshed and the encrypted password on every FIDO credential
    ''' is cleared. The profile is then saved.
    ''' </summary>
    Public Sub ChangeAdPassword(ByVal oldPassword As String, ByVal newPassword As String)

        _log.AddHeader1("ChangeAdPassword")

        If _globalsettings Is Nothing Then
            _log.AddText("GlobalSettings Is Not nothing.", True, "ChangeAdPassword")
            Throw New ApplicationException("User was Not loaded.")
        End If

        _log.AddText("Running connection ChangeAdPassword.", True, "ChangeAdPassword")
        _connection.ChangeAdPassword(Me, oldPassword, newPassword)

        If Me.Exists Then
            Me.PasswordLengthAD = newPassword.Length
            _log.AddText("Checking if user's online vault requires updating.", True, "ChangeAdPassword")
            Me.SetOnlineVaultAdPassword(newPassword, True)
            _log.AddText("Removing any encrypted fido2 passwords.", True, "ChangeAdPassword")
            For Each fidoCred In Me.GetFidoCredentials
                fidoCred.EncryptedPassword = Nothing
                Me.UpdateCredential(fidoCred)
            Next
            Me.Save()
        End If

    End Sub

    ''' <summary>
    ''' Runs when policy allows it or the override flag is set. It also unlocks the AD account when
    ''' both unlock settings are on. Nothing here calls Save directly; only SetOnlineVaultAdPassword
    ''' may save.
    ''' </summary>
    Public Sub ResetAdPassword(ByVal newPassword As String, ByVal overrideSspAllowPasswordResetCheck As Boolean, ByVal overrideUserCannotChangePassword As Boolean)

        If _globalsettings Is Nothing Then Throw New ApplicationException("User was not loaded.")

        If _globalsettings.SspAllowResetAdPassword Or overrideSspAllowPasswordResetCheck = True Then
            _connection.ResetAdPassword(Me, newPassword, overrideUserCannotChangePassword)
            If _globalsettings.SspUnlockMasterAccountOnPasswordReset AndAlso _globalsettings.SspAllowUnlockMasterAccount Then
                _connection.UnlockAdUserAccount(Me)
            End If
            If Me.Exists Then
                Me.PasswordLengthAD = newPassword.Length
                Me.SetOnlineVaultAdPassword(newPassword, True)
            End If
        Else
            Throw New ApplicationException("Unable to reset password as this function has been disabled by policy.")
        End If

    End Sub

    ''' <summary>
    ''' Issues a reset code valid for PasswordResetValidityMinutes in the reset container. The code
    ''' is sent by email for the two email types and by SMS for any other type. Returns False for a
    ''' disabled user, a failed code creation, a failed email or a missing mobile number.
    ''' </summary>
    Public Function CreatePasswordReset(ByVal resetType As PasswordResetTypes) As Boolean

        If _globalsettings Is Nothing Then Throw New ApplicationException("User was not loaded.")

        Dim passwordResetOtcDatabase As OneTimeCodeDatabase = Nothing

        If Not Me.Enabled Then
            _log.AddText(String.Format("Cannot create one time code for disabled user user {0}.", Me), True, "CreatePasswordReset")
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Cannot create one time code for disabled user {0}.", Me), EventLogEntryType.Error, 3536, Me.AccountSid)
            Return False
        End If

        Dim passwordResetCode As String
        Try

            passwordResetOtcDatabase = New OneTimeCodeDatabase(PasswordResetContainer, _log)
            passwordResetOtcDatabase.Load()
            passwordResetCode = passwordResetOtcDatabase.CreateOneTimeCode(Me, New TimeSpan(0, PasswordResetValidityMinutes, 0))

        Catch ex As Exception

            _log.AddText(String.Format("Failed to create one time code for user {0}.{1}{2}", Me, Environment.NewLine, ex), True, "CreatePasswordReset")
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to create one time code for user {0}. {1}", Me, ex.Message), EventLogEntryType.Error, 3533, Me.AccountSid)
            Return False

        Finally

            If Not passwordResetOtcDatabase Is Nothing Then
                ' The database is disposed whether code creation succeeded or not.
                passwordResetOtcDatabase.Dispose()
            End If

        End Try

        If resetType = PasswordResetTypes.NotifyEmailSingleUse Or (resetType = PasswordResetTypes.NotifyEmailMultiUse) Then

            Try
                _log.AddText("Sending Alert", True, "CreatePasswordReset")
                Dim alerts As New AlertManager(_log)
                alerts.SendPasswordResetAlert(Me, passwordResetCode, resetType = PasswordResetTypes.NotifyEmailSingleUse)
            Catch ex As Exception
                _log.AddText(String.Format("Failed to send password reset email message for user {0}. {1}", Me, ex.Message), True, "CreatePasswordReset")
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to send password reset email message for user {0} and reset type {1}. {2}", Me, resetType, ex.Message), EventLogEntryType.Error, 3534, Me.AccountSid)
                Return False
            End Try

        Else

            Try

                _log.AddText(String.Format("Initialising Core SMS send. Using SMS Provider: {0}", _globalsettings.SMSProviders(0).ToString.Substring(0, 1)), True, "CreatePasswordReset")

                If String.IsNullOrEmpty(Me.MobileNumber) Then
                    _log.AddText(String.Format("Password reset code could not be sent for user {0}. User Mobile Number was not configured.", Me), True, "CreatePasswordReset")
                    EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Password reset code could not be sent for user {0}. User Mobile Number was not configured.", Me), EventLogEntryType.Information, 1767, Me.AccountSid)
                    Return False
                Else

                    Dim sms As New SmsProvider
                    ' Only the first configured SMS provider is used.
                    sms.Load(_globalsettings.SMSProviders(0))
                    sms.DefaultInternationalDialingCode = _globalsettings.SMSDefaultCountryCode
                    sms.SendSMS(Me.MobileNumber, String.Format("Your one time passcode is {0}, it'll expire in 10 minutes. If you didn't request this, please contact support immediately.", passwordResetCode))
                    ' A provider error code is logged but does not change the return value, which
                    ' stays True.
                    If sms.ErrorCode = 0 Then
                        _log.AddText(String.Format("Password Reset SMS successfully sent to {0}.", Me.MobileNumber), True, "CreatePasswordReset")
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Password Reset SMS successfully sent to {0}.", Me.MobileNumber), EventLogEntryType.Information, 1768, Me.AccountSid)
                    Else
                        _log.AddText(String.Format("Password Reset SMS could not be sent to {0}. ({1}). {2}", Me.MobileNumber, sms.ErrorCode, sms.ErrorMessage), True, "CreatePasswordReset")
                        EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Password Reset SMS could not be sent to {0} ({1}). {2}", Me.MobileNumber, sms.ErrorCode, sms.ErrorMessage), EventLogEntryType.Warning, 2533, Me.AccountSid)
                    End If

                End If
            Catch ex As Exception
                _log.AddText(String.Format("Failed to send password reset SMS message for user {0}. {1}", Me, ex), True, "CreatePasswordReset")
                EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("Failed to send password reset SMS message for user {0}. {1}", Me, ex.Message), EventLogEntryType.Error, 3535, Me.AccountSid)
                Return False
            End Try
        End If

        Return True

    End Function

    Public Sub UnlockAdUserAccount()

        If _globalsettings Is Nothing Then
            Throw New ApplicationException("User was not loaded.")
        ElseIf _globalsettings.SspAllowUnlockMasterAccount Then
            _connection.UnlockAdUserAccount(Me)
        Else
            Throw New ApplicationException("Unable to unlock account as this function has been disabled by policy.")
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Sets up grid login. When no pattern is given, a random one of the policy minimum length is
    ''' generated. It then sets the grid size, creates a seed if missing, enables the flag and
    ''' stores the pattern. If storing fails, the flag is removed and the error is swallowed, so the
    ''' method still saves and returns normally.
    ''' </summary>
    Public Sub PinGridProvision(ByVal gridSize As Integer, ByVal MIP As String, ByVal OverrideRestrictions As Boolean)

        If Not Me.Exists Then Throw New ApplicationException("Unable to provision user for PINgrid as the specified user account does not exist.")

        Dim settings As GlobalSettings = Singleton.Instance.GetGlobalSettings
        If String.IsNullOrEmpty(MIP) Then
            MIP = Fenrirex.PinGrid.Engine.GenerateRandomMIP(gridSize, settings.PinGridMIPMinLength, False, _log)
        End If

        ' Set before SetPinGridMIP runs, because that method refuses a grid size of 0.
        Me.PinGridMatrixNumberOfSquares = gridSize
        Me.PinGridRequire2FA = False
        Me.PinGridMIPNeverExpires = False

        GenerateUserSeed(False)

        Try

            Me.EnablePinGrid()
            Me.SetPinGridMIP(MIP, OverrideRestrictions)
            Me.PinGridMIPMustChange = True

        Catch ex As Exception

            Me.DisablePinGrid()

        End Try

        Me.PinGridDelivery = DeliveryMethods.None
        Me.PinGridQueueType = QueueOptions.None
        Me.PinGridTokenLifespan = 1

        Me.Save()

    End Sub

    ''' <summary>
    ''' Generates a codeword when an empty one is passed, stores it as the only answer and enables
    ''' the phrase flag. The code length is validated against the answers held before the new
    ''' codeword is written. Unlike the grid and PinPass paths, failures here are not caught.
    ''' </summary>
    Public Sub PinPhraseProvision(ByVal codeWord As String, ByVal otpLength As Integer)

        If Not Me.Exists Then Throw New ApplicationException("Unable to provision user for Phrase as the specified user account does not exist.")

        If codeWord = String.Empty Then
            codeWord = Common.PinPhraseGenerateCodeword()
        End If

        Me.PinPhraseRequire2FA = False
        Me.PinPhraseCodeLength = otpLength

        GenerateUserSeed(False)
        Me.SetPinPhraseCodeword(codeWord)
        Me.EnablePinPhrase()

        Me.PinPhraseDelivery = DeliveryMethods.None
        Me.PinPhraseQueueType = QueueOptions.None
        Me.PinPhraseTokenLifespan = 1

        Me.Save()

    End Sub

    ''' <summary>
    ''' OTP length must be 6 to 8. An empty PIN is replaced by a random one of the policy minimum
    ''' length unless the AD password is to be used. A failure while enabling or storing the PIN
    ''' removes the flag again and is swallowed; the profile is saved either way.
    ''' </summary>
    Public Sub PinPassProvision(ByVal PIN As String, ByVal PINisADpassword As Boolean, ByVal OTPLength As Integer)

        If Not Me.Exists Then Throw New ApplicationException("Unable to provision user for PINpass as the specified user account does not exist.")

        Dim settings As GlobalSettings = Singleton.Instance.GetGlobalSettings
        Me.PinPassPINisADpassword = PINisADpassword

        If Not (OTPLength >= 6 And OTPLength <= 8) Then Throw New ApplicationException("Invalid PinPass Code Length specified. Valid valued are 6, 7 or 8.")

        If PINisADpassword Then
            PIN = String.Empty
        ElseIf PIN = String.Empty Then
            PIN = Fenrirex.PinPass.Engine.GenerateRandomPIN(settings.PinPassPINMinLength)
        End If

        Me.PinPassOTPLength = OTPLength
        Me.PinPassTokensPerMessage = 1

        GenerateUserSeed(False)

        Try

            Me.EnablePinPass()
            Me.SetPinPassPIN(PIN, True)
            Me.PinPassPINMustChange = True

        Catch ex As Exception
            Me.DisablePinPass()
        End Try

        Me.PinPassDelivery = DeliveryMethods.None
        Me.PinPassQueueType = QueueOptions.None
        Me.PinPassTokenLifespan = 1

        Me.Save()

    End Sub

    ''' <summary>
    ''' An empty PIN is replaced by a random one unless the AD password is to be used. The flag,
    ''' PIN, provisioned marker and must-change flag are set together. A failure removes the flag
    ''' again and is swallowed before the profile is saved.
    ''' </summary>
    Public Sub YubiKeyOtpProvision(ByVal PIN As String, ByVal PINisADpassword As Boolean)

        If Not Me.Exists Then Throw New ApplicationException("Unable to provision user for YubiKey OTP as the specified user account does not exist.")

        Dim settings As GlobalSettings = Singleton.Instance.GetGlobalSettings
        Me.YubiKeyOtpPinIsAdPassword = PINisADpassword

        If PINisADpassword Then
            PIN = String.Empty
        ElseIf PIN = String.Empty Then
            PIN = Fenrirex.Yubikey.Engine.GenerateRandomPIN(settings.YubiKeyOtpPinMinLength)
        End If

        GenerateUserSeed(False)

        Try

            Me.EnableYubiKeyOtp()
            Me.SetYubiKeyOtpPin(PIN, True)
            Me.YubiKeyOtpProvisioned = True
            Me.YubiKeyOtpPinMustChange = True

        Catch ex As Exception
            Me.DisableYubiKeyOtp()
        End Try

        Me.Save()

    End Sub

    ''' <summary>
    ''' Builds the key/value settings handed to an app during pairing or update. Boolean policy and
    ''' per-user flags are rendered by ToOneOrZeroString. The grid size, OTP length and push entries
    ''' are added only when the matching method is enabled.
    ''' </summary>
    Public Function GetPairingData(ByVal forUpdate As Boolean, ByVal remoteSeed As String) As Dictionary(Of String, String)

        If _globalsettings Is Nothing Then Throw New ApplicationException("User was not loaded.")

        Dim result As New Dictionary(Of String, String) From {
            {"ub", _globalsettings.AppUseBiometrics.ToOneOrZeroString},
            {"cp", _globalsettings.AppOtpCopyPaste.ToOneOrZeroString},
            {"ts", _globalsettings.AppTransactionValidation.ToOneOrZeroString},
            {"sg", Me.PinGridEnabled.ToOneOrZeroString},
            {"sp", Me.PinPassEnabled.ToOneOrZeroString},
            {"rb", Me.RequireBiometricSeed.ToOneOrZeroString}
        }

        If Not String.IsNullOrEmpty(remoteSeed) Then
            result.Add("rs", remoteSeed)
        End If

        If Me.PinGridEnabled Then
            result.Add("gs", Me.PinGridMatrixNumberOfSquares.ToString)
        End If

        If Me.PinPassEnabled Then
            result.Add("cl", Me.PinPassOTPLength.ToString)
        End If

        If Me.PushEnabled Then
            result.Add("up", "1")
        End If

        ' Custom quadrant colours are sent as four HTML hex values without the # sign,
        ' comma-separated in Q1 to Q4 order. Default colours send no entry at all.
        If Fenrirex.PinGrid.GridGraphics.IsDefaultColors(_globalsettings.PinGridMatrixColourQ1, _globalsettings.PinGridMatrixColourQ2, _globalsettings.PinGridMatrixColourQ3, _globalsettings.PinGridMatrixColourQ4) Then
            'leave defaults.
        Else
            Dim q1Colour As String = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(_globalsettings.PinGridMatrixColourQ1))
            Dim q2Colour As String = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(_globalsettings.PinGridMatrixColourQ2))
            Dim q3Colour As String = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(_globalsettings.PinGridMatrixColourQ3))
            Dim q4Colour As String = System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(_globalsettings.PinGridMatrixColourQ4))
            Dim cc As String = $"{q1Colour.Replace("#", "")},{q2Colour.Replace("#", "")},{q3Colour.Replace("#", "")},{q4Colour.Replace("#", "")}"
            result.Add("cc", cc)
        End If

        If Not String.IsNullOrEmpty(_globalsettings.AppLogoUrl) Then
            result.Add("lu", _globalsettings.AppLogoUrl)
            result.Add("ld", _globalsettings.AppLogoDescription)
        End If

        ' The account name is sent only for a first pairing, not for an update.
        If Not forUpdate Then
            result.Add("pn", Me.AccountName)
        End If

        Return result

    End Function

#Region " Log File "

    ''' <summary>
    ''' Creates the event source and the shared log on the first call; later calls only repeat the
    ''' source check. Any failure is written to the event log and rethrown as ApplicationException,
    ''' which aborts the constructor that called it.
    ''' </summary>
    Private Shared Sub InitialiseLog()
        Try

            ' Creating an event source needs administrative rights on Windows, so this step can
            ' fail where the source was not registered in advance.
            If Not EventLog.SourceExists(EventLogs.FenrirexCore) Then
                EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
            End If

            If _log Is Nothing Then
                _log = Singleton.Instance.GetLogfile(LogfileName, False)
                _log.AddHeader1("User Initialise Log")
                _log.AddText(String.Format("   LoggingFolder    : {0}", _log.LogFilePath), True, "InitialiseLog")
                _log.AddLineBlank()
            End If

        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexCore, String.Format("An unexpected error occurred initialising the log files.{0}{1}", vbNewLine, ex.Message), EventLogEntryType.Error, 3509)
            Throw New ApplicationException("Error initialising log.")
        End Try
    End Sub

#End Region

#Region "Dispose"

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the DirectoryEntry is released, and repeated calls do nothing.
        If Not Me.disposedValue Then
            If disposing Then

                If Not _directoryEntry Is Nothing Then _directoryEntry.Dispose()

            End If

            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
