' Builds a read-only snapshot of one Active Directory user, combining standard directory
' attributes with XML blobs that hold the user's authentication settings. A constructor records
' how the account was identified: an LDAP path, a UPN, a domain\name pair, a bare name, or a name
' plus a separate realm. Load then finds the directory entry through GetUserDirectoryEntry, which
' retries the search once after resetting the shared domain controller manager. Load parses a core
' blob, a protected core blob, and a plain and protected blob for each of the grid, phrase and
' pass methods, passing the caller's keys to the protected parsers. Each failed parse falls back
' to defaults and records its message, so every section is attempted before the collected errors
' are logged and thrown as one ApplicationException.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Text
Imports Fenrirex.Core
Imports Fenrirex.PinPass
Imports Fenrirex.WinDLA.Common
Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Security.AccessControl
Imports Fenrirex.Core.ActiveDirectoryTools
Imports System.ComponentModel

Public Class ADUserReadOnly

#Region "Property Name Constants"
    ''' <summary>
    ''' Attribute whose values carry the tagged XML blobs. Load reads every blob from this one
    ''' attribute, choosing the section with a different LDAPdataType for each call to
    ''' GetDataInAttributeTag.
    ''' </summary>
    Private Const CustomLDAPAttributeXML As String = "carLicense"
    ''' <summary>
    ''' Attribute read separately for an enabled flag. When it yields a non-empty string, that value
    ''' replaces the Enabled flag stored in the core blob.
    ''' </summary>
    Private Const CustomLDAPAttributeEnabled As String = "mhsORAddress"
#End Region

#Region "User Attributes"
    ''' <summary>
    ''' sAMAccountName of the user. It is set by the constructor, filled from the directory in Load
    ''' when empty, and replaced by the custom-attribute search when that search finds a single
    ''' match.
    ''' </summary>
    Private _AccountName As String
    ''' <summary>
    ''' Set when the account was given with an "@"; a non-empty value makes the search match on
    ''' userPrincipalName instead of sAMAccountName.
    ''' </summary>
    Private _UPN As String
    Private _FirstName As String
    Private _LastName As String
    ''' <summary>
    ''' LDAP path of the user object. When it is already set, searching is skipped entirely;
    ''' otherwise the search result fills it in, and a domain controller host may be inserted before
    ''' the entry is created.
    ''' </summary>
    Private _DirectPath As String
    ''' <summary>
    ''' Domain used to choose the searcher. It is empty for a bare name or UPN, which sends the
    ''' search to the global catalog, and it is derived from the found path or distinguished name
    ''' when it was not given.
    ''' </summary>
    Private _Realm As String
    Public ReadOnly Property AccountName() As String
        Get
            Return _AccountName
        End Get
    End Property
    Public ReadOnly Property UPN() As String
        Get
            Return _UPN
        End Get
    End Property
    Public ReadOnly Property FirstName() As String
        Get
            Return _FirstName
        End Get
    End Property
    Public ReadOnly Property LastName() As String
        Get
            Return _LastName
        End Get
    End Property
    Public ReadOnly Property DirectPath() As String
        Get
            Return _DirectPath
        End Get
    End Property
    Public ReadOnly Property Realm() As String
        Get
            Return _Realm
        End Get
    End Property
#End Region

#Region "Core User Blob"
    ''' <summary>
    ''' True only when the core blob text is non-empty. A user found in the directory without a core
    ''' blob still reads as not existing, and no further blobs are parsed for it.
    ''' </summary>
    Private _Exists As Boolean
    ''' <summary>
    ''' Final value combines the core blob or the override attribute with the directory's own
    ''' disabled bit, which can only force it to False.
    ''' </summary>
    Private _Enabled As Boolean
    Private _APL As ApplicationProviderLibraries
    ''' <summary>
    ''' Nothing when the protected core blob fails to parse; callers must check for Nothing before
    ''' reading the array.
    ''' </summary>
    Private _BadLogins() As Date
    Private _ValidFrom As Date
    Private _ValidTo As Date
    Private _TokenIDs() As String
    Private _UserSeed As String
    Private _EnableRemoteSeed As Boolean
    ''' <summary>
    ''' Raw logonHours bytes exactly as stored in the directory, or Nothing when the attribute is
    ''' absent or cannot be cast to a Byte array.
    ''' </summary>
    Private _LogonHours() As Byte
    Private _EncryptedADpassword As String
    ''' <summary>
    ''' Records only whether the protected core blob held a non-empty vault password; the password
    ''' text itself is not kept by Load.
    ''' </summary>
    Private _AdPasswordExistsInVault As Boolean

    Public ReadOnly Property Exists() As Boolean
        Get
            Return _Exists
        End Get
    End Property
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
    End Property
    Public ReadOnly Property APL() As ApplicationProviderLibraries
        Get
            Return _APL
        End Get
    End Property
    Public ReadOnly Property BadLogins() As Date()
        Get
            Return _BadLogins
        End Get
    End Property
    Public ReadOnly Property ValidFrom() As Date
        Get
            Return _ValidFrom
        End Get
    End Property
    Public ReadOnly Property ValidTo() As Date
        Get
            Return _ValidTo
        End Get
    End Property
    Public ReadOnly Property TokenIDs() As String()
        Get
            Return _TokenIDs
        End Get
    End Property
    Public ReadOnly Property UserSeed() As String
        Get
            Return _UserSeed
        End Get
    End Property
    Public ReadOnly Property EnableRemoteSeed() As Boolean
        Get
            Return _EnableRemoteSeed
        End Get
    End Property
    Public ReadOnly Property LogonHours() As Byte()
        Get
            Return _LogonHours
        End Get
    End Property
    Public ReadOnly Property EncryptedADpassword() As String
        Get
            Return _EncryptedADpassword
        End Get
    End Property
    Public ReadOnly Property AdPasswordExistsInVault() As Boolean
        Get
            Return _AdPasswordExistsInVault
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Merged and de-duplicated login entries from the three protected blobs, built by
    ''' MergeLastLogins. It stays Nothing when the core blob is missing, because the merge runs only
    ''' inside the Exists branch.
    ''' </summary>
    Private _LastLogins() As String
    Public ReadOnly Property LastLogins() As String()
        Get
            Return _LastLogins
        End Get
    End Property

#Region "PinGrid User Blob"
    Private _PinGridMIP As String
    Private _PinGridMIPCreationDate As Date
    Private _PinGridMatrixNumberOfSquares As Integer
    Private _PinGridMIPMustChange As Boolean
    Private _PinGridMIPNeverExpires As Boolean
    Private _PinGridRequire2FA As Boolean
    Private _PinGridEnable2FA As Boolean
    Private _PinGridDelivery As DeliveryMethods
    Private _PinGridQueueType As QueueOptions
    ''' <summary>
    ''' Raw grid login entries kept privately; they reach callers only through the merged
    ''' LastLogins.
    ''' </summary>
    Private _pinGridLastLogins() As String

    Public ReadOnly Property PinGridMIP() As String
        Get
            Return _PinGridMIP
        End Get
    End Property
    Public ReadOnly Property PinGridMIPCreationDate() As Date
        Get
            Return _PinGridMIPCreationDate
        End Get
    End Property

    Public ReadOnly Property PinGridMatrixNumberOfSquares() As Integer
        Get
            Return _PinGridMatrixNumberOfSquares
        End Get
    End Property
    Public ReadOnly Property PinGridMIPMustChange() As Boolean
        Get
            Return _PinGridMIPMustChange
        End Get
    End Property
    Public ReadOnly Property PinGridMIPNeverExpires() As Boolean
        Get
            Return _PinGridMIPNeverExpires
        End Get
    End Property
    Public ReadOnly Property PinGridRequire2FA() As Boolean
        Get
            Return _PinGridRequire2FA
        End Get
    End Property
    Public ReadOnly Property PinGridEnable2FA() As Boolean
        Get
            Return _PinGridEnable2FA
        End Get
    End Property
    Public ReadOnly Property PinGridDelivery() As DeliveryMethods
        Get
            Return _PinGridDelivery
        End Get
    End Property
    Public ReadOnly Property PinGridQueueType() As QueueOptions
        Get
            Return _PinGridQueueType
        End Get
    End Property
#End Region


#Region "PinPhrase User Blob"

    Private _PinPhraseAnswersMustChange As Boolean
    Private _PinPhraseCodeLength As Integer
    Private _PinPhraseRequire2FA As Boolean
    Private _PinPhraseEnable2FA As Boolean
    Private _PinPhraseAnswers() As String
    Private _PinPhraseDelivery As DeliveryMethods
    Private _PinPhraseQueueType As QueueOptions

    ''' <summary>
    ''' True only when at least one phrase answer is stored. Load uses it to decide whether the
    ''' stored code length is kept or reset to zero.
    ''' </summary>
    Private ReadOnly Property PinPhraseProvisioned() As Boolean
        Get
            Return _PinPhraseAnswers IsNot Nothing AndAlso _PinPhraseAnswers.Length > 0
        End Get
    End Property
    ''' <summary>
    ''' Raw phrase login entries, merged into LastLogins together with the other two lists.
    ''' </summary>
    Private _pinPhraseLastLogins() As String
    Public ReadOnly Property PinPhraseAnswersMustChange() As Boolean
        Get
            Return _PinPhraseAnswersMustChange
        End Get
    End Property
    Public ReadOnly Property PinPhraseCodeLength() As Integer
        Get
            Return _PinPhraseCodeLength
        End Get
    End Property
    Public ReadOnly Property PinPhraseRequire2FA() As Boolean
        Get
            Return _PinPhraseRequire2FA
        End Get
    End Property
    Public ReadOnly Property PinPhraseEnable2FA() As Boolean
        Get
            Return _PinPhraseEnable2FA
        End Get
    End Property
    Public ReadOnly Property PinPhraseAnswers() As String()
        Get
            Return _PinPhraseAnswers
        End Get
    End Property
    Public ReadOnly Property PinPhraseDelivery() As DeliveryMethods
        Get
            Return _PinPhraseDelivery
        End Get
    End Property
    Public ReadOnly Property PinPhraseQueueType() As QueueOptions
        Get
            Return _PinPhraseQueueType
        End Get
    End Property
#End Region

#Region "PinPass User Blob"
    Private _PinPassPIN As String
    Private _PinPassPINMustChange As Boolean
    Private _PinPassOTPLength As Integer
    Private _PinPassPINisADpassword As Boolean
    Private _PinPassDelivery As DeliveryMethods
    Private _PinPassQueueType As QueueOptions
    ''' <summary>
    ''' Pass login entries in their stored form; MergeLastLogins converts each one before merging.
    ''' </summary>
    Private _pinPassLastLogins() As String

    Public ReadOnly Property PinPassPIN() As String
        Get
            Return _PinPassPIN
        End Get
    End Property
    Public ReadOnly Property PinPassPINMustChange() As Boolean
        Get
            Return _PinPassPINMustChange
        End Get
    End Property
    Public ReadOnly Property PinPassOTPLength() As Integer
        Get
            Return _PinPassOTPLength
        End Get
    End Property
    Public ReadOnly Property PinPassPINisADpassword() As Boolean
        Get
            Return _PinPassPINisADpassword
        End Get
    End Property
    Public ReadOnly Property PinPassDelivery() As DeliveryMethods
        Get
            Return _PinPassDelivery
        End Get
    End Property
    Public ReadOnly Property PinPassQueueType() As QueueOptions
        Get
            Return _PinPassQueueType
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Name of an extra attribute to match against the account name when the sAMAccountName search
    ''' finds nothing. An empty value disables that fallback search.
    ''' </summary>
    Private _adUsernameCustomAttribute As String

    ''' <summary>
    ''' Builds the object from one identifier string, which GetAccount classifies. The directory is
    ''' not contacted here; Load must be called before any other property holds data.
    ''' </summary>
    Public Sub New(ByVal accountName As String, customAttribute As String)
        If String.IsNullOrEmpty(accountName) Then
            Throw New ArgumentException("Unable to create AD user object as an Account Name was not specified.")
        End If

        _adUsernameCustomAttribute = customAttribute

        ' Classification sets exactly one of DirectPath, UPN or AccountName (plus Realm for
        ' domain\name), and that field decides the lookup strategy used later.
        GetAccount(accountName)
    End Sub

    ''' <summary>
    ''' Takes the realm separately, so the account name must be a plain sAMAccountName. UPN and
    ''' domain\name forms are rejected, and the name is stored without further parsing.
    ''' </summary>
    Public Sub New(ByVal accountName As String, ByVal Realm As String, customAttribute As String)
        If String.IsNullOrEmpty(accountName) Then
            Throw New ArgumentException("Unable to create user object as an Account Name was not specified.")
        End If

        If String.IsNullOrEmpty(Realm) Then
            Throw New ArgumentException("Unable to create user object as a realm was not specified.")
        End If
        If InStr(accountName, "@", CompareMethod.Text) > 0 Then
            Throw New ArgumentException("Unable to create user object with user specified in UPN format.")
        End If

        If InStr(accountName, "\", CompareMethod.Text) > 0 Then
            Throw New ArgumentException("Unable to create user object with user specified in NT Domain format.")
        End If

        _adUsernameCustomAttribute = customAttribute
        _AccountName = accountName

        _Realm = Realm
    End Sub


    ''' <summary>
    ''' Fills every property from the directory. The keys are handed to each protected blob parser.
    ''' A lookup failure of any kind leaves Exists False instead of throwing, while blob failures
    ''' are gathered and thrown together at the end.
    ''' </summary>
    Public Sub Load(ByVal keys As List(Of String))
        Log.AddHeader1("Load")

        Dim myDirectoryEntry As DirectoryEntry
        Dim errorStringBuilder As New StringBuilder 'This will be populated with any errors encountered during the processing of the user object
        Try
            Log.AddText("Get User Directory Entry", True)
            ' Any exception from the lookup, including the wrapped exception after the second
            ' attempt, is logged here and treated the same as a user that was not found.
            myDirectoryEntry = GetUserDirectoryEntry()
            Log.AddText("User Directory Entry loaded", True)
        Catch exception As Exception
            Log.AddText("Error: " + exception.ToString(), True)
            myDirectoryEntry = Nothing
            Log.AddText("User Directory Entry set to nothing", True)
        End Try

        If myDirectoryEntry Is Nothing Then
            Log.AddText("myDirectoryEntry is Nothing", True)
            _Exists = False
            Log.AddText("user Exists set to False", True)
        Else
            Log.AddText("User Realm: " + _Realm, True)
            ' Realm is empty after a UPN, bare-name or DirectPath constructor, so it is derived
            ' from the entry's path for callers that need the domain.
            If String.IsNullOrEmpty(_Realm) Then
                _Realm = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(myDirectoryEntry.Path)
                Log.AddText("User Realm calculated as: " + _Realm, True)
            End If

            ' The UPN and DirectPath forms leave AccountName empty, so it is read from the entry
            ' here. The custom-attribute search may already have set it during lookup.
            If String.IsNullOrEmpty(_AccountName) Then
                _AccountName = myDirectoryEntry.Properties("sAMAccountName").Value.ToString()
                Log.AddText("Updating AccountName with sAMAccountName: " + _AccountName, True)
            End If

            ' A missing userPrincipalName and a failed read both give an empty string; the
            ' first-name and last-name blocks below follow the same pattern.
            If String.IsNullOrEmpty(_UPN) Then
                Try
                    If myDirectoryEntry.Properties("userPrincipalName").Value Is Nothing Then
                        Log.AddText("Setting UPN as empty", True)
                        _UPN = String.Empty
                    Else
                        _UPN = myDirectoryEntry.Properties("userPrincipalName").Value.ToString()
                        Log.AddText("UPN set to: " + _UPN, True)
                    End If
                Catch ex As Exception
                    Log.AddText("Error: " + ex.ToString(), True)
                    Log.AddText("Setting UPN as empty", True)
                    _UPN = String.Empty
                End Try
            End If

            Try
                If myDirectoryEntry.Properties("givenName").Value Is Nothing Then
                    Log.AddText("Setting FirstName as empty", True)
                    _FirstName = String.Empty
                Else
                    _FirstName = myDirectoryEntry.Properties("givenName").Value.ToString()
                    Log.AddText("FirstName set to: " + _FirstName, True)
                End If
            Catch ex As Exception
                Log.AddText("Error: " + ex.ToString(), True)
                Log.AddText("Setting FirstName as empty", True)
                _FirstName = String.Empty
            End Try

            Try
                If myDirectoryEntry.Properties("sn").Value Is Nothing Then
                    Log.AddText("Setting LastName as empty", True)
                    _LastName = String.Empty
                Else
                    _LastName = myDirectoryEntry.Properties("sn").Value.ToString()
                    Log.AddText("LastName set to: " + _LastName, True)
                End If
            Catch ex As Exception
                Log.AddText("Error: " + ex.ToString(), True)
                Log.AddText("Setting LastName as empty", True)
                _LastName = String.Empty
            End Try

            Try
                ' logonHours is an octet string, so a successful read is cast to a Byte array. A
                ' missing value or a failed cast both leave the field Nothing.
                If myDirectoryEntry.Properties("logonHours").Value Is Nothing Then
                    Log.AddText("Setting LogonHours as Nothing", True)
                    _LogonHours = Nothing
                Else
                    _LogonHours = DirectCast(myDirectoryEntry.Properties("logonHours").Value, Byte())
                    Log.AddText("logonHours have been set", True)
                End If
            Catch ex As Exception
                Log.AddText("Error: " + ex.ToString(), True)
                Log.AddText("Setting LogonHours as Nothing", True)
                _LogonHours = Nothing
            End Try

            ' Declared but not filled in this method; the bad-login dates come from the protected
            ' core blob.
            Dim badLogins As New List(Of Date)
            Dim xmlFenrirexCoreUser As String
            Dim xmlFenrirexCoreUserProtected As String
            Log.AddText("Getting Core User data", True)
            ' GetDataInAttributeTag returns the section of the attribute tagged with the requested
            ' type. An empty result means no such blob exists.
            xmlFenrirexCoreUser = GetDataInAttributeTag(myDirectoryEntry.Properties(CustomLDAPAttributeXML), LDAPdataType.CoreUser)
            Log.AddText("XMLFenrirexCoreUser: {0} characters", xmlFenrirexCoreUser, True)

            Log.AddText("Getting Protected Core User data", True)
            xmlFenrirexCoreUserProtected = GetDataInAttributeTag(myDirectoryEntry.Properties(CustomLDAPAttributeXML), LDAPdataType.CoreUserProtected)
            Log.AddText("XMLFenrirexCoreUserProtected: {0} characters", xmlFenrirexCoreUserProtected, True)

            ' Existence depends on the core blob alone. When it is empty, every blob-backed field
            ' keeps its type default and no error is raised.
            _Exists = Not String.IsNullOrEmpty(xmlFenrirexCoreUser)
            If _Exists Then
                ' The Core User record was found
                Try
                    Dim ucu As New XMLBlobCoreUser(xmlFenrirexCoreUser)

                    ' A non-empty value here takes precedence over the Enabled flag inside the
                    ' core blob.
                    Dim strFenrirexEnabled As String = GetDataInAttributeTag(myDirectoryEntry.Properties(CustomLDAPAttributeEnabled), LDAPdataType.FenrirexEnabled)
                    If String.IsNullOrEmpty(strFenrirexEnabled) Then
                        _Enabled = ucu.Enabled
                        Log.AddText("Enabled set to: " + _Enabled.ToString(), True)
                    Else
                        ' CBool accepts text such as "True", "False" or a number. Any other text
                        ' throws and sends the whole core section to its defaults, including
                        ' values set earlier in the block.
                        _Enabled = CBool(strFenrirexEnabled)
                    End If

                    _APL = CType(ucu.APL, ApplicationProviderLibraries)
                    Log.AddText("APL set to: " + (CInt(_APL)).ToString(), True)

                    _ValidFrom = ucu.ValidFrom
                    Log.AddText("ValidFrom set to: " + _ValidFrom.ToLongDateString(), True)

                    _ValidTo = ucu.ValidTo
                    Log.AddText("ValidTo set to: " + _ValidTo.ToLongDateString(), True)
                Catch ex As Exception
                    Log.AddText("Error: " + ex.ToString(), True)

                    Log.AddText("Setting Core User default values", True)
                    ' Core defaults: disabled, APL zero, and a validity window running from now to
                    ' a far-future date, so a damaged core blob leaves the user disabled rather
                    ' than rejected outright.
                    _Enabled = False
                    _APL = CType(0, Global.Fenrirex.Core.ApplicationProviderLibraries)   'Default APL
                    _ValidFrom = Now
                    _ValidTo = New DateTime(9998, 12, 31)

                    errorStringBuilder.Append("Core user: " + ex.Message + vbCrLf)
                End Try

                ' Parse the Protected Core User BLOB
                Try
                    ' The protected core blob is parsed with the caller's keys. Any failure, for
                    ' example unusable keys or bad content, nulls both lists and turns the remote
                    ' seed off.
                    Dim ucup As New XMLBlobCoreUserProtected(xmlFenrirexCoreUserProtected, keys)
                    _BadLogins = ucup.BadLogins
                    Log.AddText("BadLogins set to: {0} entries", _BadLogins, True)

                    _TokenIDs = ucup.TokenIDs
                    Log.AddText("TokenIDs set to: {0} entries", _TokenIDs, True)

                    _UserSeed = ucup.UserSeed
                    Log.AddText("UserSeed set to: {0} characters", _UserSeed, True)

                    _EnableRemoteSeed = ucup.EnableRemoteSeed
                    Log.AddText("EnableRemoteSeed set to: " + _EnableRemoteSeed.ToString(), True)

                    ' Only the presence of the vault password is kept: an empty or missing value
                    ' gives False.
                    _AdPasswordExistsInVault = Not String.IsNullOrEmpty(ucup.OnlineVaultAdPassword)
                    Log.AddText("AdPasswordExistsInVault set to: {0}", _AdPasswordExistsInVault.ToString, True)

                Catch ex As Exception
                    Log.AddText("Error: " + ex.ToString(), True)

                    Log.AddText("Setting Protected Core User default values", True)
                    _BadLogins = Nothing
                    _TokenIDs = Nothing
                    _EnableRemoteSeed = False

                    errorStringBuilder.Append("Protected core user: " + ex.Message + vbCrLf)
                End Try

                ' Parse the PinGrid User BLOB
                Dim xmlFenrirexPinGridUser As String
                Dim xmlFenrirexPinGridUserProtected As String
                Log.AddText("Getting PINgrid User data", True)
                xmlFenrirexPinGridUser = GetDataInAttributeTag(myDirectoryEntry.Properties(CustomLDAPAttributeXML), LDAPdataType.PinGridUser)
                Log.AddText("XMLFenrirexPinGridUser: {0} characters", xmlFenrirexPinGridUser, True)

                Log.AddText("Getting Protected PINgrid User data", True)
                xmlFenrirexPinGridUserProtected = GetDataInAttributeTag(myDirectoryEntry.Properties(CustomLDAPAttributeXML), LDAPdataType.PinGridUserProtected)
                Log.AddText("XMLFenrirexPinGridUserProtected: {0} characters", xmlFenrirexPinGridUserProtected, True)

                Try
                    Dim upm As New XMLBlobPinGridUser(xmlFenrirexPinGridUser)

                    ' Must run after the protected core blob, because it can only raise
                    ' EnableRemoteSeed from False to True and never clears a True read there. The
                    ' pass blob below repeats the same check.
                    If _EnableRemoteSeed = False AndAlso upm.PinGridRequireRemoteSeed Then
                        'Legacy support for PinGridRequireRemoteSeed from WinDLA 3.x
                        Log.AddText("Legacy PinGridRequireRemoteSeed set to: " + "True", True)
                        Log.AddText("EnableRemoteSeed set to: " + _EnableRemoteSeed.ToString(), True)
                        _EnableRemoteSeed = True
                    End If

                    _PinGridMIPMustChange = upm.PinGridMIPMustChange
                    Log.AddText("PinGridMIPMustChange set to: " + _PinGridMIPMustChange.ToString(), True)

                    _PinGridMIPNeverExpires = upm.PinGridMIPNeverExpires
                    Log.AddText("PinGridMIPNeverExpires set to: " + _PinGridMIPNeverExpires.ToString(), True)

                    _PinGridRequire2FA = upm.PinGridRequire2FA
                    Log.AddText("PinGridRequire2FA set to: " + _PinGridRequire2FA.ToString(), True)

                    _PinGridEnable2FA = upm.PinGridEnable2FA
                    Log.AddText("PinGridEnable2FA set to: " + _PinGridEnable2FA.ToString(), True)

                    ' Stored integers are cast to the enums. An undefined number does not throw in
                    ' the cast; it stays as a numeric enum value.
                    _PinGridDelivery = CType(upm.PinGridDelivery, DeliveryMethods)
                    Log.AddText("PinGridDelivery set to: " + _PinGridDelivery.ToString(), True)

                    _PinGridQueueType = CType(upm.PinGridQueueType, QueueOptions)
                    Log.AddText("PinGridQueueType set to: " + _PinGridQueueType.ToString(), True)
                Catch ex As Exception
                    Log.AddText("Error: " + ex.ToString(), True)

                    Log.AddText("Setting PINgrid User default values", True)
                    _PinGridMIPMustChange = False
                    _PinGridMIPNeverExpires = False
                    _PinGridRequire2FA = False
                    _PinGridEnable2FA = False
                    ' On failure, both enum fields reset to their zero member, matching the
                    ' defaults used for the phrase and pass sections.
                    _PinGridDelivery = CType(0, DeliveryMethods)
                    _PinGridQueueType = CType(0, QueueOptions)

                    errorStringBuilder.Append("PINgrid: " + ex.Message + vbCrLf)
                End Try

                ' Parse the Protected PinGrid User BLOB
                Try
                    ' The protected grid blob is parsed with the same keys. A failure clears the
                    ' MIP, empties the login list, and resets the creation date and square count
                    ' to their minimum values.
                    Dim upmp As New XMLBlobPinGridUserProtected(xmlFenrirexPinGridUserProtected, keys)
                    _PinGridMIP = upmp.PinGridMIP
                    Log.AddText("PinGridMIP set to: {0} characters", _PinGridMIP, True)

                    _pinGridLastLogins = upmp.PinGridLastLogins
                    Log.AddText("PinGridLastLogins set to: {0} entries", _pinGridLastLogins, True)

                    _PinGridMIPCreationDate = upmp.PinGridMIPCreationDate
                    Log.AddText("PinGridMIPCreationDate set to: " + _PinGridMIPCreationDate.ToLongDateString(), True)

                    _PinGridMatrixNumberOfSquares = upmp.PinGridMatrixNumberOfSquares
                    Log.AddText("PinGridMatrixNumberOfSquares set to: " + _PinGridMatrixNumberOfSquares.ToString(), True)

                Catch ex As Exception
                    Log.AddText("Error: " + ex.ToString(), True)

                    Log.AddText("Setting Protected PINgrid User default values", True)
                    _PinGridMIP = String.Empty
                    _pinGridLastLogins = Nothing
                    _PinGridMIPCreationDate = Date.MinValue
                    _PinGridMatrixNumberOfSquares = 0

                    errorStringBuilder.Append("Protected PINgrid: " + ex.Message + vbCrLf)
                End Try

                '---------------- PINPHRASE -----------------------------


                ' Parse the PinPhrase User BLOB
                Dim xmlFenrirexPinPhraseUser As String
                Dim xmlFenrirexPinPhraseUserProtected As String
                Log.AddText("Getting PINphrase User data", True)
                xmlFenrirexPinPhraseUser = GetDataInAttributeTag(myDirectoryEntry.Properties(CustomLDAPAttributeXML), LDAPdataType.PinPhraseUser)
                Log.AddText("XMLFenrirexPinPhraseUser: {0} characters", xmlFenrirexPinPhraseUser, True)

                Log.AddText("Getting Protected PINphrase User data", True)
                xmlFenrirexPinPhraseUserProtected = GetDataInAttributeTag(myDirectoryEntry.Properties(CustomLDAPAttributeXML), LDAPdataType.PinPhraseUserProtected)
                Log.AddText("XMLFenrirexPinPhraseUserProtected: {0} characters", xmlFenrirexPinPhraseUserProtected, True)

                Try
                    ' The plain phrase blob holds only settings. The answers themselves come from
                    ' the protected phrase blob parsed below.
                    Dim upp As New XMLBlobPinPhraseUser(xmlFenrirexPinPhraseUser)
                    _PinPhraseRequire2FA = upp.PinPhraseRequire2FA
                    Log.AddText("PinPhraseRequire2FA set to: " + _PinPhraseRequire2FA.ToString(), True)

                    _PinPhraseEnable2FA = upp.PinPhraseEnable2FA
                    Log.AddText("PinPhraseEnable2FA set to: " + _PinPhraseEnable2FA.ToString(), True)

                    _PinPhraseDelivery = CType(upp.PinPhraseDelivery, DeliveryMethods)
                    Log.AddText("PinPhraseDelivery set to: " + _PinPhraseDelivery.ToString(), True)

                    _PinPhraseQueueType = CType(upp.PinPhraseQueueType, QueueOptions)
                    Log.AddText("PinPhraseQueueType set to: " + _PinPhraseQueueType.ToString(), True)

                    _PinPhraseAnswersMustChange = upp.PinPhraseAnswersMustChange
                    Log.AddText("PinPhraseAnswersMustChange set to: " + _PinPhraseAnswersMustChange.ToString(), True)
                Catch ex As Exception
                    Log.AddText("Error: " + ex.ToString(), True)

                    Log.AddText("Setting PINphrase User default values", True)
                    _PinPhraseRequire2FA = False
                    _PinPhraseEnable2FA = False
                    _PinPhraseDelivery = CType(0, DeliveryMethods)
                    _PinPhraseQueueType = CType(0, QueueOptions)
                    ' A failed phrase settings blob marks the answers as needing change, unlike
                    ' the grid defaults, which leave their must-change flag False.
                    _PinPhraseAnswersMustChange = True

                    errorStringBuilder.Append("PINphrase: " + ex.Message + vbCrLf)
                End Try

                ' Parse the Protected PinPhrase User BLOB
                Try
                    ' The phrase answers and login entries are parsed with the caller's keys. The
                    ' code length depends on the answers read in this same block.
                    Dim uppp As New XMLBlobPinPhraseUserProtected(xmlFenrirexPinPhraseUserProtected, keys)
                    _pinPhraseLastLogins = uppp.PinPhraseLastLogins
                    Log.AddText("PinPhraseLastLogins set to: {0} entries", _pinPhraseLastLogins, True)

                    _PinPhraseAnswers = uppp.PinPhraseAnswers
                    Log.AddText("PinPhraseAnswers set to: {0} entries", _PinPhraseAnswers, True)

                    Log.AddText("PinPhraseProvisioned: " + Me.PinPhraseProvisioned.ToString(), True)
                    ' The stored length survives only alongside at least one answer. For example,
                    ' a stored length of 6 with an empty answer array becomes 0.
                    If Me.PinPhraseProvisioned Then
                        _PinPhraseCodeLength = uppp.PinPhraseCodeLength
                    Else
                        _PinPhraseCodeLength = 0
                    End If
                    Log.AddText("PinPhraseCodeLength set to: " + _PinPhraseCodeLength.ToString(), True)
                Catch ex As Exception
                    Log.AddText("Error: " + ex.ToString(), True)

                    Log.AddText("Setting Protected PINphrase User default values", True)
                    _pinPhraseLastLogins = Nothing
                    ' The failure default is an empty array rather than Nothing, so
                    ' PinPhraseProvisioned reads False without a null check.
                    _PinPhraseAnswers = New String() {}
                    _PinPhraseCodeLength = 0

                    errorStringBuilder.Append("Protected PINphrase: " + ex.Message + vbCrLf)
                End Try

                '----------------PinPass-----------------------------
                ' Parse the PinPass User BLOB
                Dim xmlFenrirexPinPassUser As String
                Dim xmlFenrirexPinPassUserProtected As String
                Log.AddText("Getting PINpass User data", True)
                xmlFenrirexPinPassUser = GetDataInAttributeTag(myDirectoryEntry.Properties(CustomLDAPAttributeXML), LDAPdataType.PinPassUser)
                Log.AddText("XMLFenrirexPinPassUser: {0} characters", xmlFenrirexPinPassUser, True)

                Log.AddText("Getting Protected PINpass User data", True)
                xmlFenrirexPinPassUserProtected = GetDataInAttributeTag(myDirectoryEntry.Properties(CustomLDAPAttributeXML), LDAPdataType.PinPassUserProtected)
                Log.AddText("XMLFenrirexPinPassUserProtected: {0} characters", xmlFenrirexPinPassUserProtected, True)

                Try
                    Dim upp As New XMLBlobPinPassUser(xmlFenrirexPinPassUser)
                    ' This legacy flag in the pass blob can also raise EnableRemoteSeed, even when
                    ' the grid blob already left it False.
                    If _EnableRemoteSeed = False AndAlso upp.PinPassRequireRemoteSeed Then
                        'Legacy support for PinPassRequireRemoteSeed from WinDLA 3.x
                        Log.AddText("Legacy PinPassRequireRemoteSeed set to: " + "True", True)
                        Log.AddText("EnableRemoteSeed set to: " + _EnableRemoteSeed.ToString(), True)
                        _EnableRemoteSeed = True
                    End If

                    _PinPassDelivery = CType(upp.PinPassDelivery, DeliveryMethods)
                    Log.AddText("PinPassDelivery set to: " + _PinPassDelivery.ToString(), True)

                    _PinPassQueueType = CType(upp.PinPassQueueType, QueueOptions)
                    Log.AddText("PinPassQueueType set to: " + _PinPassQueueType.ToString(), True)
                Catch ex As Exception
                    Log.AddText("Error: " + ex.ToString(), True)

                    Log.AddText("Setting PINpass User default values", True)
                    _PinPassDelivery = CType(0, DeliveryMethods)
                    _PinPassQueueType = CType(0, QueueOptions)

                    errorStringBuilder.Append("PINpass: " + ex.Message + vbCrLf)
                End Try

                ' Parse the Protected PinPass User BLOB
                Try
                    ' The protected pass blob is parsed with the caller's keys. Its failure
                    ' defaults require a PIN change and clear the link to the directory password,
                    ' but leave the OTP length at its previous value.
                    Dim uppp As New XMLBlobPinPassUserProtected(xmlFenrirexPinPassUserProtected, keys)
                    _PinPassPIN = uppp.PinPassPIN
                    Log.AddText("PinPassPIN set to: {0} characters", _PinPassPIN, True)

                    _pinPassLastLogins = uppp.PinPassLastLogins
                    Log.AddText("PinPassLastLogins set to: {0} entries", _pinPassLastLogins, True)

                    _PinPassPINMustChange = uppp.PinPassPINMustChange
                    Log.AddText("PinPassPINMustChange set to: " + _PinPassPINMustChange.ToString(), True)

                    _PinPassOTPLength = uppp.PinPassOTPLength
                    Log.AddText("PinPassOTPLength set to: " + _PinPassOTPLength.ToString(), True)

                    _PinPassPINisADpassword = uppp.PinPassPINisADpassword
                    Log.AddText("PinPassPINisADpassword set to: " + _PinPassPINisADpassword.ToString(), True)
                Catch ex As Exception
                    Log.AddText("Error: " + ex.ToString(), True)

                    Log.AddText("Setting Protected PINpass User default values", True)
                    _PinPassPIN = String.Empty
                    _pinPassLastLogins = Nothing
                    _PinPassPINMustChange = True
                    _PinPassPINisADpassword = False

                    errorStringBuilder.Append("Protected PINpass: " + ex.Message + vbCrLf)
                End Try

                ' Merge the Last Login arrays into a single List
                Log.AddText("Calling MergeLastLogins", True)
                ' Runs after all three protected blobs are parsed. Lists left Nothing by a failed
                ' parse are skipped by the merge, so the result contains only the sections that
                ' loaded.
                _LastLogins = MergeLastLogins(_pinGridLastLogins, _pinPhraseLastLogins, _pinPassLastLogins)

                ' Bit &H2 of userAccountControl is the directory's account-disabled flag. When
                ' set, it overrides any enabled value taken from the blobs or the override
                ' attribute. A missing attribute gives Nothing, and CInt(Nothing) is 0.
                Dim userAccountControl As Integer = CInt(myDirectoryEntry.Properties("userAccountControl").Value)
                Log.AddText("User Account Control: " + userAccountControl.ToString(), True)
                If (userAccountControl And &H2) = &H2 Then
                    Log.AddText("Forcing user to be disabled", True)
                    _Enabled = False
                End If
                ' If errors were encountered, then log the errors and then throw an ApplicationException based upon them
                Log.AddText("Errors Length: {0} characters", errorStringBuilder.ToString(), True)
                ' Errors are thrown only after every section has run, so the object already holds
                ' parsed values or defaults. A caller that catches this exception still sees a
                ' partly loaded user.
                If errorStringBuilder.Length > 0 Then
                    errorStringBuilder.Append(vbCrLf + "Unable to load the user account.")
                    EventLog.WriteEntry(EventLogs.FenrirexAD, "One or more errors occurred loading user information." + vbCrLf + errorStringBuilder.ToString(), EventLogEntryType.Warning, 2805)

                    Log.AddText("Throwing ApplicationException", True)
                    Log.AddLineBlank()
                    Throw New ApplicationException(errorStringBuilder.ToString())
                End If
            Else
                Log.AddText("User does not exist. Not loading further properties.", True)
            End If
        End If

        ' The entry is released here, after all properties have been copied into fields, so
        ' nothing read later depends on it.
        If myDirectoryEntry IsNot Nothing Then
            Log.AddText("Disposing Directory Object", True)
            myDirectoryEntry.Dispose()
        End If

        Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Wraps the search with a single retry. Only a COMException, the usual sign of an unreachable
    ''' or stale domain controller, leads to the second attempt; any other exception is wrapped and
    ''' thrown at once.
    ''' </summary>
    Private Function GetUserDirectoryEntry() As DirectoryEntry
        Log.AddHeader1("GetUserDirectoryEntry")

        Dim myDirectoryEntry As DirectoryEntry = Nothing    'Will contain the User's DirectoryEntry when found
        Dim retry As Boolean
        Try
            Log.AddText("Calling GetUserDirectoryEntryUnhandled", True)
            myDirectoryEntry = GetUserDirectoryEntryUnhandled()
        Catch ex As COMException
            Log.AddText("Error: " + ex.ToString(), True)
            retry = True
        Catch ex As Exception
            Log.AddText("Unable to retrieve user Directory Entry from Active Directory: " + ex.ToString(), True)
            Log.AddText("Throwing ActiveDirectoryOperationException", True)
            Throw New ActiveDirectoryOperationException("Unable to retrieve user Directory Entry from Active Directory: " + ex.Message, ex)
        End Try

        Log.AddText("retry: " + retry.ToString(), True)
        If retry Then
            'An error occurred locating the user, which might be due to a stale DC name being cached 
            'Reset any cached DC's Forest names so the code will find another DC
            Log.AddText("Calling ResetCurrentServerNames", True)
            ' Clears the domain controller names cached by the shared manager, so the repeated
            ' search can resolve a different controller.
            Singleton.Instance.GetDomainControllerManager.Reset()
            Log.AddText("Current server names have been reset", True)

            'Call GetUser again in case the user is found this time - i.e. if a different DC is returned the second time
            Try
                Log.AddText("Calling GetUserDirectoryEntryUnhandled attempt #2", True)
                ' Field values set by the first attempt, such as DirectPath or a replaced
                ' AccountName, are still in place and steer this second call.
                myDirectoryEntry = GetUserDirectoryEntryUnhandled()
            Catch ex As Exception
                Log.AddText("Error: " + ex.ToString(), True)
                ' Any exception on the second attempt is wrapped, whatever its type, and the
                ' message states that two attempts were made.
                Throw New ActiveDirectoryOperationException("Unable to retrieve user Directory Entry from Active Directory after two attempts: " + ex.Message, ex)
            End Try
        End If

        Log.AddText("Returning the user directory entry", True)
        Log.AddLineBlank()
        Return myDirectoryEntry
    End Function

    ''' <summary>
    ''' Resolves the user to a DirectoryEntry in this order: a known DirectPath skips searching,
    ''' then a UPN search, then a sAMAccountName search, then the optional custom-attribute search.
    ''' As side effects, it sets DirectPath and may also set Realm and AccountName.
    ''' </summary>
    Private Function GetUserDirectoryEntryUnhandled() As DirectoryEntry
        Log.AddHeader2("GetUserDirectoryEntryUnhandled")
        Dim myDirectoryEntry As DirectoryEntry
        Dim userSearchResult As SearchResult
        Dim userSearcher As DirectorySearcher = Nothing
        Dim userSearchResultCollection As SearchResultCollection = Nothing

        Log.AddText("user DirectPath: " + _DirectPath, True)
        If String.IsNullOrEmpty(_DirectPath) Then   'If it was passed as a DirectPath, then we don't need to search for it
            Dim domainControllerManager As DomainControllerManager = Singleton.Instance.GetDomainControllerManager

            Log.AddText("user Realm: " + _Realm, True)
            ' With no realm, the global catalog searcher covers the whole forest. With a realm,
            ' the search is limited to that domain.
            If String.IsNullOrEmpty(_Realm) Then
                Log.AddText("Creating searcher", True)
                userSearcher = domainControllerManager.GetGlobalCatalogSearcher
                Log.AddText("Searcher created", True)
            Else
                Log.AddText("Creating searcher", True)
                userSearcher = domainControllerManager.GetDomainSearcher(_Realm, "")
                Log.AddText("Searcher created", True)
            End If

            Log.AddText("Adding distinguishedName to searcher", True)
            ' Loaded because global catalog results must be rebuilt into an LDAP path from the
            ' distinguished name.
            userSearcher.PropertiesToLoad.Add("distinguishedName")

            Log.AddText("user UPN: " + _UPN, True)
            Log.AddText("user AccountName: " + _AccountName, True)
            If Not String.IsNullOrEmpty(_UPN) Then  'Get the user by UPN

                Try
                    ' The UPN is escaped so that characters such as "*" or "(" match literally
                    ' instead of changing the filter.
                    userSearcher.Filter = "(&(objectCategory=person)(objectClass=user)(userPrincipalName=" + EscapeLdapFilterValue(_UPN) + "))"
                    Log.AddText("Searcher Filter: " + userSearcher.Filter, True)

                    Log.AddText("Searching for user", True)
                    userSearchResult = userSearcher.FindOne
                    Log.AddText("Search complete", True)
                Catch ex As Exception
                    EventLog.WriteEntry(EventLogs.FenrirexAD, "An error occurred locating the user object " + _UPN + " via UPN." + vbCrLf + ex.Message, EventLogEntryType.Warning, 2801)
                    Log.AddText("An error occurred locating the user object " + _UPN + " via UPN." + vbCrLf + ex.ToString(), True)
                    Log.AddLineBlank()
                    Throw ex
                End Try
            ElseIf Not String.IsNullOrEmpty(_AccountName) Then  'Otherwise, get the user by SAMAccounName
                userSearcher.Filter = "(&(objectCategory=person)(objectClass=user)(sAMAccountName=" + EscapeLdapFilterValue(_AccountName) + "))"
                Log.AddText("Searcher Filter: " + userSearcher.Filter, True)

                Log.AddText("user Realm: " + _Realm, True)
                If String.IsNullOrEmpty(_Realm) Then    'Search the forest


                    Log.AddText("Searching for user(s)", True)
                    ' In a forest-wide search, a name can exist in several domains, so exactly one
                    ' match is required. Zero or two matches both count as not found and move on
                    ' to the custom-attribute fallback.
                    userSearchResultCollection = userSearcher.FindAll

                    Log.AddText("Number of results: " & userSearchResultCollection.Count, True)
                    If userSearchResultCollection.Count = 1 Then
                        userSearchResult = userSearchResultCollection(0)
                        Log.AddText("Using single search result", True)
                    Else
                        userSearchResult = Nothing
                        Log.AddText("Search result was ambiguous, setting to nothing", True)
                    End If

                Else
                    'Search the domain

                    Log.AddText("Searching for user", True)
                    ' A domain search uses FindOne, which takes the first match without checking
                    ' for duplicates.
                    userSearchResult = userSearcher.FindOne
                    Log.AddText("Search complete", True)

                End If
                If userSearchResult Is Nothing Then
                    'The user object could not be found based upon the AccountName specified.
                    'This can occur when the AccountName is an email address, and the custom LDAP property 
                    '"mail" contains the user's email address, rather than "other". 

                    Log.AddText("Search result is nothing", True)
                    Log.AddText("Custom Username Attribute: " + _adUsernameCustomAttribute, True)
                    ' The fallback matches the escaped account name against the configured
                    ' attribute. It also needs exactly one match in the results.
                    If Not String.IsNullOrEmpty(_adUsernameCustomAttribute) Then
                        'The customer has specified a custom user name attribute in the WinDLA.

                        userSearcher.Filter = "(&(objectCategory=person)(objectClass=user)(" & _adUsernameCustomAttribute & "=" & EscapeLdapFilterValue(_AccountName) & "))"
                        Log.AddText("Searcher Filter: " + userSearcher.Filter, True)

                        Log.AddText("Adding sAMAccountName to searcher", True)
                        ' The fallback needs sAMAccountName in the result so that the matched
                        ' account's real name can replace the value that was searched for.
                        userSearcher.PropertiesToLoad.Add("sAMAccountName")

                        Log.AddText("Searching for user(s)", True)
                        userSearchResultCollection = userSearcher.FindAll
                        Log.AddText("Number of results: " & userSearchResultCollection.Count, True)
                        If userSearchResultCollection.Count = 1 Then
                            userSearchResult = userSearchResultCollection(0)
                            Log.AddText("Using single search result", True)

                            ' From here on, AccountName holds the directory's sAMAccountName
                            ' rather than the searched value, so Load does not read it again. The
                            ' messages below already show the replaced name.
                            _AccountName = userSearchResult.Properties("sAMAccountName")(0).ToString()
                            Log.AddText("Updating AccountName with sAMAccountName: " + _AccountName, True)
                            EventLog.WriteEntry(EventLogs.FenrirexAD, "A user account where the attribute " & _adUsernameCustomAttribute & " contains the value " & _AccountName & " was located in the forest at:" & vbCrLf & userSearchResult.Path, EventLogEntryType.Information, 1808)
                            Log.AddText("A user account where the attribute " & _adUsernameCustomAttribute & " contains the value " & _AccountName & " was located in the forest at:" & vbCrLf & userSearchResult.Path, True)

                        Else
                            userSearchResult = Nothing
                            Log.AddText("Search result was ambiguous, setting to nothing", True)
                            EventLog.WriteEntry(EventLogs.FenrirexAD, "A user account where the attribute " & _adUsernameCustomAttribute & " contains the value " & _AccountName & " could not be located in the forest.", EventLogEntryType.Warning, 2821)
                            Log.AddText("A user account where the attribute " & _adUsernameCustomAttribute & " contains the value " & _AccountName & " could not be located in the forest.", True)

                        End If

                    End If

                End If
            Else
                'Should not arrive here in the code, but just in case..
                Log.AddText("Condition unexpected - Setting Search Result to Nothing", True)
                ' Reached when neither a UPN nor an account name was set. For example, "CORP\"
                ' splits into realm "CORP" and an empty account name.
                userSearchResult = Nothing
            End If

            If userSearchResult IsNot Nothing Then
                ' The result path's scheme shows which searcher ran. Domain-search paths start
                ' with "LDAP" and are used as they are; global catalog paths start with "GC" and
                ' are rebuilt.
                If Microsoft.VisualBasic.Left(userSearchResult.Path, 4) = "LDAP" Then
                    'Domain Search - Use the Path member of the Search Result as the GetLDAPpathToUser
                    _DirectPath = userSearchResult.Path
                    Log.AddText("Updating AccountName with DirectPath: " + _DirectPath, True)

                ElseIf Microsoft.VisualBasic.Left(userSearchResult.Path, 2) = "GC" Then
                    'Forest Search - Construct the GetLDAPpathToUser using the user's distinguishedName and the global catalog path


                    Dim distinguishedName As String = userSearchResult.Properties("distinguishedName")(0).ToString()
                    Log.AddText("Distinguished Name: " + distinguishedName, True)

                    _Realm = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(distinguishedName)
                    Log.AddText("User Realm calculated as: " + _Realm, True)
                    _DirectPath = "LDAP://" + distinguishedName
                    Log.AddText("Updating DirectPath: " + _DirectPath, True)
                End If
            End If

        End If

        Try


            ' When the path names no server, the helper inserts the name of a domain controller
            ' for the user's domain, so the bind goes to a specific controller instead of being
            ' left unresolved.
            If Not ActiveDirectoryTools.LDAPpathContainsDNS(_DirectPath) Then
                'Oddly, the search result does not contain the DNS name of the target forest, save it into the variable and adjust the GetLDAPpathToUser
                Log.AddText("DirectPath contains DNS: False", True)
                Dim userDomainName As String = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(_DirectPath)
                Log.AddText("Getting Domain Controller Manager", True)
                Dim domainControllerManager As DomainControllerManager = Singleton.Instance.GetDomainControllerManager

                Log.AddText("userDomainName: " + userDomainName, True)

                Dim userDomainControllerName As String = domainControllerManager.GetDCname(userDomainName)
                Log.AddText("userDomainControllerName: " + userDomainControllerName, True)
                _DirectPath = ActiveDirectoryTools.AddServerDNStoLDAPpath(userDomainControllerName, _DirectPath)
            End If

            Log.AddText("Getting Directory Entry: " + _DirectPath, True)
            ' DirectoryEntry binds lazily, so creating it here does not contact the directory.
            ' Bind errors appear only when Load first reads a property.
            myDirectoryEntry = New DirectoryEntry(_DirectPath)
            Log.AddText("Directory Entry created", True)

        Catch ex As Exception
            EventLog.WriteEntry(EventLogs.FenrirexAD, "An error occurred directly accessing the user object " + _DirectPath + " in the directory." + vbCrLf + ex.Message, EventLogEntryType.Warning, 2804)
            Log.AddText("An error occurred directly accessing the user object " + _DirectPath + " in the directory." + vbCrLf + ex.ToString(), True)
            Log.AddLineBlank()
            Throw ex
        End Try

        Log.AddText("Cleanup objects", True)
        ' The search objects are released after the entry is created. The returned DirectoryEntry
        ' does not depend on them and belongs to the caller, which is Load.
        If userSearcher IsNot Nothing Then userSearcher.Dispose()
        If userSearchResultCollection IsNot Nothing Then userSearchResultCollection.Dispose()

        Log.AddText("Returning the user directory entry", True)
        Log.AddLineBlank()
        Return myDirectoryEntry
    End Function

    ''' <summary>
    ''' Classifies the identifier, testing in this order: a case-insensitive "LDAP:" prefix, then
    ''' "@", then "\", then a plain name. For example, "CORP\ann" gives realm "CORP" and name "ann",
    ''' and "a\b@c" counts as a UPN because "@" is tested first.
    ''' </summary>
    Private Sub GetAccount(ByVal accountName As String)
        'Figure out how the account is specified: DirectPath, UPN, Domain\username or username
        Log.AddHeader1("GetAccount")
        Log.AddText("                          accountName: " + accountName, True)

        If UCase(Left(accountName, 5)) = "LDAP:" Then
            Log.AddText("DirectPath found", True)
            _DirectPath = accountName
        ElseIf InStr(accountName, "@", CompareMethod.Text) > 0 Then
            Log.AddText("UPN found", True)
            _UPN = accountName
        ElseIf InStr(accountName, "\", CompareMethod.Text) > 0 Then
            Log.AddText("Domain\Username found", True)
            ' Only the first two backslash-separated parts are used. "A\b\c" gives realm "A" and
            ' name "b", and the rest is dropped.
            _Realm = Split(accountName, "\", -1, CompareMethod.Text)(0)
            _AccountName = Split(accountName, "\", -1, CompareMethod.Text)(1)
        Else
            Log.AddText("Using accountName only", True)
            _AccountName = accountName
        End If

        Log.AddText("DirectPath: " + _DirectPath, True)
        Log.AddText("UPN: " + _UPN, True)
        Log.AddText("Realm: " + _Realm, True)
        Log.AddText("AccountName: " + _AccountName, True)

        Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Merges the three login lists in the order grid, phrase, pass. Grid entries are added
    ''' unchanged. Phrase and pass entries are added only when non-empty and not already present.
    ''' One copy of a fixed entry is removed at the end, and no sorting is done.
    ''' </summary>
    Private Function MergeLastLogins(ByVal pinGridLastLogins() As String, ByVal pinPhraseLastLogins() As String, ByVal pinPassLastLogins() As String) As String()
        Log.AddHeader2("MergeLastLogins")
        Dim resultCollection As New List(Of String)

        If pinGridLastLogins Is Nothing Then
            Log.AddText("pinGridLastLogins is Nothing", True)
        Else
            Dim count As Integer = 0
            For Each lastLogin As String In pinGridLastLogins
                count += 1
                Log.AddText("pinGridLastLogins " & count & ": " & lastLogin, True)
            Next

            ' AddRange copies every grid entry, including empty strings and repeats, because only
            ' the later lists are filtered.
            resultCollection.AddRange(pinGridLastLogins)
            Log.AddText("resultCollection count after PINgrid: " & resultCollection.Count, True)
        End If


        If pinPhraseLastLogins Is Nothing Then
            Log.AddText("pinPhraseLastLogins is Nothing", True)
        Else
            Dim count As Integer = 0
            For Each lastLogin As String In pinPhraseLastLogins
                count += 1
                Log.AddText("pinPhraseLastLogins " & count & ": " & lastLogin, True)
            Next

            ' Each phrase entry is checked against everything added so far, including grid
            ' entries, so an entry that appears in both lists is kept once.
            For Each lastLogin As String In pinPhraseLastLogins
                If Not String.IsNullOrEmpty(lastLogin) AndAlso Not resultCollection.Contains(lastLogin) Then
                    Log.AddText("Adding pinPhraseLastLogin entry : " + lastLogin, True)
                    resultCollection.Add(lastLogin)
                End If
            Next
            Log.AddText("resultCollection count after PINphrase: " & resultCollection.Count, True)
        End If


        If pinPassLastLogins Is Nothing Then
            Log.AddText("pinPassLastLogins is Nothing", True)
        Else
            Dim count As Integer = 0
            For Each lastLogin As String In pinPassLastLogins
                count += 1
                Log.AddText("pinPassLastLogins " & count & ": " & lastLogin, True)
            Next

            For Each lastLogin As String In pinPassLastLogins
                'Convert the Hex messages to Text format
                Try
                    ' Pass entries must be converted before they can be compared with the other
                    ' lists. An entry that fails to convert becomes empty and is skipped by the
                    ' check below.
                    lastLogin = Fenrirex.PinPass.Engine.ConvertPinPassHexMessageToStandardMessage(lastLogin, 60)
                Catch ex As Exception
                    Log.AddText("Error ConvertPinPassHexMessageToStandardMessage: " + ex.ToString, True)
                    lastLogin = String.Empty
                End Try
                If Not String.IsNullOrEmpty(lastLogin) AndAlso Not resultCollection.Contains(lastLogin) Then
                    Log.AddText("Adding pinPassLastLogin entry : " + lastLogin, True)
                    resultCollection.Add(lastLogin)
                End If
            Next
            Log.AddText("resultCollection count after PINpass: " & resultCollection.Count, True)
        End If

        ' List.Remove removes only the first match. The phrase and pass entries are de-duplicated,
        ' so any further copy of this literal can only come from repeats in the grid list.
        If resultCollection.Contains("1970010100000000") Then
            Log.AddText("Removing 1970010100000000 entry...", True)
            resultCollection.Remove("1970010100000000")
        End If

        Dim intItem As Integer = 0
        For Each item As String In resultCollection
            intItem += 1
            Log.AddText("resultCollection " & intItem.ToString & ": " & item, True)
        Next


        Log.AddText("Returning array size: " & resultCollection.Count, True)
        Log.AddLineBlank()
        ' Returns an empty array, not Nothing, when all three lists are Nothing or every entry was
        ' filtered out.
        Return resultCollection.ToArray
    End Function

    ''' <summary>
    ''' Escapes the special characters of an LDAP filter value as a backslash followed by two hex
    ''' digits. For example, "a*(b)" becomes "a\2a\28b\29". Each character is handled once, so the
    ''' "\" added by an earlier escape is never escaped again. Null or empty input is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim escaped As New StringBuilder
        For Each character As Char In value
            Select Case character
                Case "\"c
                    escaped.Append("\5c")
                Case "*"c
                    escaped.Append("\2a")
                Case "("c
                    escaped.Append("\28")
                Case ")"c
                    escaped.Append("\29")
                Case ChrW(0)
                    escaped.Append("\00")
                Case Else
                    escaped.Append(character)
            End Select
        Next
        Return escaped.ToString()
    End Function

End Class
