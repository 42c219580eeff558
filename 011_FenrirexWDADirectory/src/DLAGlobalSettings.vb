' Holds the desktop agent's global settings and exposes them as read-only properties. The settings
' come from a local cache file or, failing that, from the authentication server. Load is the entry
' point. Unless offline logons are disabled (by policy, or because the program folder is unusable,
' in which case the cache file is deleted), it reads the cache, decodes it with the cache key,
' extracts the settings XML and passes it to UpdatePropertiesFromXML, which sets Loaded. If Loaded
' is still False, LoadFromDirectory fetches the XML from the server, parses it the same way, and
' SaveGlobalSettingsToCache writes that raw XML back. A lock shared by all instances keeps file
' reads and writes in this process from overlapping.
Imports System.DirectoryServices
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Fenrirex.Core
Imports Fenrirex.Core.Models
Imports Fenrirex.Core.Models.Identity
Imports Newtonsoft.Json

''' <summary>
''' Properties keep their default values until Load has run, so check Loaded before relying on them.
''' A parse that fails partway can leave some fields filled in while Loaded is False.
''' </summary>
Public Class DLAGlobalSettings
    ''' <summary>
    ''' Appended straight onto the program folder with no separator added, so the folder value must
    ''' already end with a path separator for the file to land inside it.
    ''' </summary>
    Private Const DbFileName As String = "Cache1.dat"

#Region "Member Variables"
    Private _programFolder As String
    ''' <summary>
    ''' Stays Nothing when the program folder is empty. File.Exists returns False for Nothing, so
    ''' reads then take the "not found" path.
    ''' </summary>
    Private _dbFilePath As String
    ''' <summary>
    ''' Raw settings XML exactly as extracted from the cache or returned by the server. This string,
    ''' not the parsed properties, is what SaveGlobalSettingsToCache writes.
    ''' </summary>
    Private _xmlFenrirexGlobalSettings As String
    ''' <summary>
    ''' Starts from the policy value. Load can switch it to True for this instance when the program
    ''' folder is unusable, and nothing sets it back to False.
    ''' </summary>
    Private _policyDisableOfflineLogons As Boolean
    Private _desktopLoginAgentPolicy As DesktopLoginAgentPolicy
    Private _FenrirexServerCertificate As String
    Private _FenrirexServerTrustedRootCertificate As String
    Private _PasswordVaultEnabled As Boolean
    ''' <summary>
    ''' Filled with AddRange on each parse and never cleared, so entries build up across parses on
    ''' the same instance.
    ''' </summary>
    Private _Keys As New List(Of String)
    ''' <summary>
    ''' True only after UpdatePropertiesFromXML finishes its core block. Load uses it to decide
    ''' whether to fall back to the server, and SaveGlobalSettingsToCache uses it to decide whether
    ''' to write.
    ''' </summary>
    Private _Loaded As Boolean
    Private _SchemaVersion As Integer
    Private _ToleranceLevel As Integer
    Private _TolerancePeriod As Integer
    Private _LockoutDuration As Integer
    Private _LockoutThreshold As Integer
    Private _LockoutReset As Integer
    Private _RealTimeTokenLifespan As Integer
    Private _ADUsernameCustomAttribute As String
    Private _PinGridMatrixMinNumberOfSquares As Integer
    Private _PinGridMatrixTheme As MatrixThemes
    Private _PinGridMIPMaxAge As Integer
    ''' <summary>
    ''' A parsed value of zero is replaced with 4, so this is never zero after a successful parse.
    ''' </summary>
    Private _PinGridHASHLevel As Integer
    ''' <summary>
    ''' Set from the presence of licence XML in the settings, trying one licence element and then a
    ''' second one; see UpdatePropertiesFromXML.
    ''' </summary>
    Private _MFALicenceExists As Boolean
    Private _PSMLicenceExists As Boolean
    Private _PinGridMatrixColourQ1 As Integer
    Private _PinGridMatrixColourQ2 As Integer
    Private _PinGridMatrixColourQ3 As Integer
    Private _PinGridMatrixColourQ4 As Integer
    Private _PinPhraseQuestions As String()
    Private _PinPhraseUseMultipleQuestionsPerLogin As Boolean
    Private _PinPassMinLength As Integer
    Private _PinPassPINMinLength As Integer
    Private _PinPassPINPosition As PinPositions
    Private _PinPassPINEnforced As Boolean
    Private _YubiKeyOtpPinMinLength As Integer
    Private _YubiKeyOtpPinEnforced As Boolean
    Private _CloudConnectionPoint As String
    Private _AppEnableBiometrics As Boolean
    Private _AppOtpCopyPaste As Boolean
    Private _AppTransactionValidation As Boolean
    Private _AppLogoUrl As String
    Private _AppLogoDescription As String
    Private _SspAllowTokenDeviceChange As Boolean
    Private _SspUrl As String
    Private _IdentityServerSettings As IdentityServerSettings
    Private _FidoSettings As FidoSettings
#End Region

    ''' <summary>
    ''' Shared, so every instance in the process serialises file access on this one object. It does
    ''' not coordinate with other processes, which is why the writer checks for sharing and lock
    ''' errors.
    ''' </summary>
    Private Shared ReadOnly _lockDataBaseAccess As New Object

#Region "Constructors"
    ''' <summary>
    ''' Reads the policy and program folder from Singleton once. Later policy changes are not seen
    ''' by this instance until a new one is built.
    ''' </summary>
    Public Sub New()
        Try
            ' Registering an event source normally needs administrative rights, so any failure
            ' here is ignored and construction carries on.
            If Not EventLog.SourceExists("Fenrirex Windows Desktop Agent") Then
                EventLog.CreateEventSource("Fenrirex Windows Desktop Agent", "Application")
            End If
        Catch ex As Exception

        End Try

        Common.InitialiseLog()

        ' The offline-logon flag is copied out of this policy object here. Load and
        ' SaveGlobalSettingsToCache only consult the copied field afterwards.
        _desktopLoginAgentPolicy = Singleton.Instance.GetDesktopLoginAgentPolicyValues
        _policyDisableOfflineLogons = _desktopLoginAgentPolicy.DisableOfflineLogons
        _programFolder = Singleton.Instance.GetProgramFolder
        If Not String.IsNullOrEmpty(_programFolder) Then
            _dbFilePath = _programFolder & DbFileName
        End If
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property FenrirexServerCertificate As String
        Get
            Return _FenrirexServerCertificate
        End Get
    End Property

    Public ReadOnly Property FenrirexServerTrustedRootCertificate As String
        Get
            Return _FenrirexServerTrustedRootCertificate
        End Get
    End Property

    Public ReadOnly Property PasswordVaultEnabled As Boolean
        Get
            Return _PasswordVaultEnabled
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy, so changes a caller makes show up in this object.
    ''' </summary>
    Public ReadOnly Property Keys As List(Of String)
        Get
            Return _Keys
        End Get
    End Property

    Public ReadOnly Property Loaded As Boolean
        Get
            Return _Loaded
        End Get

    End Property

    Public ReadOnly Property SchemaVersion As Integer
        Get
            Return _SchemaVersion
        End Get
    End Property

    Public ReadOnly Property ToleranceLevel As Integer
        Get
            Return _ToleranceLevel
        End Get
    End Property

    Public ReadOnly Property TolerancePeriod As Integer
        Get
            Return _TolerancePeriod
        End Get
    End Property

    Public ReadOnly Property LockoutDuration As Integer
        Get
            Return _LockoutDuration
        End Get
    End Property

    Public ReadOnly Property LockoutThreshold As Integer
        Get
            Return _LockoutThreshold
        End Get
    End Property

    Public ReadOnly Property LockoutReset As Integer
        Get
            Return _LockoutReset
        End Get
    End Property

    Public ReadOnly Property RealTimeTokenLifespan As Integer
        Get
            Return _RealTimeTokenLifespan
        End Get
    End Property

    Public ReadOnly Property ADUsernameCustomAttribute As String
        Get
            Return _ADUsernameCustomAttribute
        End Get
    End Property

    Public ReadOnly Property PinGridMatrixMinNumberOfSquares As Integer
        Get
            Return _PinGridMatrixMinNumberOfSquares
        End Get
    End Property

    Public ReadOnly Property PinGridMatrixTheme As MatrixThemes
        Get
            Return _PinGridMatrixTheme
        End Get
    End Property

    Public ReadOnly Property PinGridMIPMaxAge As Integer
        Get
            Return _PinGridMIPMaxAge
        End Get
    End Property

    Public ReadOnly Property PinGridHASHLevel As Integer
        Get
            Return _PinGridHASHLevel
        End Get
    End Property

    Public ReadOnly Property MFALicenceExists As Boolean
        Get
            Return _MFALicenceExists
        End Get
    End Property

    Public ReadOnly Property PSMLicenceExists As Boolean
        Get
            Return _PSMLicenceExists
        End Get
    End Property

    Public ReadOnly Property PinGridMatrixColourQ1 As Integer
        Get
            Return _PinGridMatrixColourQ1
        End Get
    End Property

    Public ReadOnly Property PinGridMatrixColourQ2 As Integer
        Get
            Return _PinGridMatrixColourQ2
        End Get
    End Property

    Public ReadOnly Property PinGridMatrixColourQ3 As Integer
        Get
            Return _PinGridMatrixColourQ3
        End Get
    End Property

    Public ReadOnly Property PinGridMatrixColourQ4 As Integer
        Get
            Return _PinGridMatrixColourQ4
        End Get
    End Property

    ''' <summary>
    ''' Returns the array held in the field, as read from the parsed settings, without copying it.
    ''' </summary>
    Public ReadOnly Property PinPhraseQuestions As String()
        Get
            Return _PinPhraseQuestions
        End Get
    End Property

    Public ReadOnly Property PinPhraseUseMultipleQuestionsPerLogin As Boolean
        Get
            Return _PinPhraseUseMultipleQuestionsPerLogin
        End Get
    End Property

    Public ReadOnly Property PinPassMinLength As Integer
        Get
            Return _PinPassMinLength
        End Get
    End Property

    Public ReadOnly Property PinPassPINMinLength As Integer
        Get
            Return _PinPassPINMinLength
        End Get
    End Property

    Public ReadOnly Property PinPassPINPosition As PinPositions
        Get
            Return _PinPassPINPosition
        End Get
    End Property

    Public ReadOnly Property PinPassPINEnforced As Boolean
        Get
            Return _PinPassPINEnforced
        End Get
    End Property

    Public ReadOnly Property YubiKeyOtpPinMinLength As Integer
        Get
            Return _YubiKeyOtpPinMinLength
        End Get
    End Property

    Public ReadOnly Property YubiKeyOtpPinEnforced As Boolean
        Get
            Return _YubiKeyOtpPinEnforced
        End Get
    End Property

    Public ReadOnly Property CloudConnectionPoint As String
        Get
            Return _CloudConnectionPoint
        End Get
    End Property

    Public ReadOnly Property AppEnableBiometrics As Boolean
        Get
            Return _AppEnableBiometrics
        End Get
    End Property

    Public ReadOnly Property AppOtpCopyPaste As Boolean
        Get
            Return _AppOtpCopyPaste
        End Get
    End Property

    Public ReadOnly Property AppTransactionValidation As Boolean
        Get
            Return _AppTransactionValidation
        End Get
    End Property

    Public ReadOnly Property AppLogoUrl As String
        Get
            Return _AppLogoUrl
        End Get
    End Property

    Public ReadOnly Property AppLogoDescription As String
        Get
            Return _AppLogoDescription
        End Get
    End Property

    Public ReadOnly Property SspAllowTokenDeviceChange As Boolean
        Get
            Return _SspAllowTokenDeviceChange
        End Get
    End Property

    Public ReadOnly Property SspUrl As String
        Get
            Return _SspUrl
        End Get
    End Property

    Public ReadOnly Property IdentityServerSettings As IdentityServerSettings
        Get
            Return _IdentityServerSettings
        End Get
    End Property

    Public ReadOnly Property FidoSettings As FidoSettings
        Get
            Return _FidoSettings
        End Get
    End Property
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Writes only the raw XML, as the single child of a FenrirexWDA root. It is encrypted and
    ''' compressed under the cache key, or stored as clear text when that key is empty. Nothing
    ''' is written when offline logons are disabled or settings haven't loaded.
    ''' </summary>
    Public Sub SaveGlobalSettingsToCache()
        Common.Log.AddHeader2("SaveGlobalSettingsToCache")

        If _policyDisableOfflineLogons Then
            Common.Log.AddText("Unable to save the Global Settings Cache as Offline Logons are disabled.", True, "SaveGlobalSettingsToCache")
            Exit Sub
        End If

        Common.Log.AddText($"Loaded: {Loaded}", True, "SaveGlobalSettingsToCache")
        If Loaded Then
            ' The key is read once, before the lock. GetCacheDbFileContent must get the same key
            ' back from Common.GetCacheKey to decode this file.
            Dim sw As StringWriter
            Dim xmlContent As String = String.Empty
            Dim settingsData As String
            Dim cacheKey = Common.GetCacheKey

            sw = New StringWriter
            Dim xw As New XmlTextWriter(sw)
            ' No indentation or line breaks are added. The reader only needs the root tag text and
            ' the settings element, not layout.
            xw.Formatting = System.Xml.Formatting.None

            xw.WriteStartDocument()
            ' The reader takes this root name, or FenrirexWinDLA, as its sign that a file
            ' decoded correctly. Renaming it makes every existing cache look corrupt, and each
            ' one is then deleted on its next read.
            xw.WriteStartElement("FenrirexWDA")
            Common.Log.AddText(String.Format("XMLFenrirexGlobalSettings IsNullOrEmpty: {0}", String.IsNullOrEmpty(_xmlFenrirexGlobalSettings)), True, "SaveGlobalSettingsToCache")
            ' The reader takes the Value of the first child node of this element, so whatever is
            ' written here must come back as one node carrying the whole settings string.
            XmlCommon.WriteXMLElement(xw, "XMLFenrirexGlobalSettings", _xmlFenrirexGlobalSettings)
            xw.WriteEndElement()
            xw.WriteEndDocument()
            xw.Flush()
            xw.Close()
            sw.Flush()
            ' Read after the XML writer has been flushed and closed, so the string holds the
            ' complete document including closing tags.
            xmlContent = sw.ToString
            Common.Log.AddText(String.Format("xmlContent length: {0}", xmlContent.Length), True, "SaveGlobalSettingsToCache")
            xw.Dispose()
            sw.Dispose()

            Common.Log.AddText("Starting SyncLock", True, "SaveGlobalSettingsToCache")
            SyncLock _lockDataBaseAccess
                Try
                    Common.Log.AddText(String.Format("Writing content length {0} to file: {1}", xmlContent.Length, _dbFilePath), True, "SaveGlobalSettingsToCache")
                    ' CreateText creates the file or truncates an existing one. It sits inside the
                    ' Try so a sharing violation from another process lands in the catch below and
                    ' is classified by IsFileLocked.
                    Dim fileStreamWriter As StreamWriter = File.CreateText(_dbFilePath)
                    ' With no cache key the file holds plain XML. GetCacheDbFileContent makes the
                    ' same choice from the same key, so both sides must agree on whether a key
                    ' exists.
                    If String.IsNullOrEmpty(cacheKey) Then
                        settingsData = xmlContent
                        Common.Log.AddText(String.Format("Clear text data length: {0}", settingsData.Length), True, "SaveGlobalSettingsToCache")
                    Else
                        settingsData = SymmetricCrypto.EncryptCompressed(xmlContent, cacheKey)
                        Common.Log.AddText(String.Format("Encrypted data length: {0}", settingsData.Length), True, "SaveGlobalSettingsToCache")
                    End If

                    ' WriteLine adds a trailing line break. The reader passes the whole file text,
                    ' line break included, to DecryptCompressed or straight to the tag check.
                    fileStreamWriter.WriteLine(settingsData)
                    fileStreamWriter.Flush()
                    fileStreamWriter.Close()

                    Common.Log.AddText("The Settings cache was updated successfully.", True, "SaveGlobalSettingsToCache")
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "The Settings cache was updated successfully.", EventLogEntryType.Information, 1874)
                Catch ex As Exception
                    ' A lock held by another process is logged as information rather than an
                    ' error; the cache simply isn't refreshed this time.
                    If IsFileLocked(ex) Then
                        Common.Log.AddText("Settings cache database is locked for use.", True, "SaveGlobalSettingsToCache")
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "The Settings cache database is currently being updated by another process.", EventLogEntryType.Information, 1882)
                    Else
                        Common.Log.AddText(String.Format("Error: {0}", ex.Message), True, "SaveGlobalSettingsToCache")
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "An error occurred writing to the Settings cache database: " & ex.Message, EventLogEntryType.Error, 3876)
                    End If
                End Try
                Common.Log.AddText("Ending SyncLock", True, "SaveGlobalSettingsToCache")
            End SyncLock
        Else
            Common.Log.AddText("Unable to update Settings cache database as global settings data could not be loaded.", True, "SaveGlobalSettingsToCache")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "Unable to update Settings cache database as global settings data could not be loaded.", EventLogEntryType.Warning, 2880)
        End If
    End Sub
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Keeps the low 16 bits of the exception's HRESULT and compares them with the Win32
    ''' sharing-violation (32) and lock-violation (33) codes. Example: a sharing violation surfaces
    ''' as HRESULT 0x80070020; masking with 0xFFFF gives 0x20, which is 32, so the result is True.
    ''' </summary>
    Private Function IsFileLocked(ByVal exception As Exception) As Boolean
        Dim errorCode = 32
        Dim lockValue = 33
        Dim hrVal As Integer = Marshal.GetHRForException(exception) And &HFFFF
        Return hrVal = errorCode OrElse hrVal = lockValue
    End Function

    ''' <summary>
    ''' Returns the decoded cache text, or an empty string when the file is missing, unreadable or
    ''' cannot be decrypted. When the decoded text contains neither accepted root tag, the file is
    ''' deleted so the next Load goes to the server and rewrites it.
    ''' </summary>
    Private Function GetCacheDbFileContent() As String
        Common.Log.AddHeader2("GetCacheDbFileContent")
        Dim databaseContent As String
        Dim retVal As String = String.Empty
        Dim cacheKey = Common.GetCacheKey

        ' Checked outside the lock. The file can still vanish before ReadAllText runs, and the
        ' outer catch handles that by returning an empty string.
        If File.Exists(_dbFilePath) Then
            SyncLock _lockDataBaseAccess
                Common.Log.AddText(String.Format("Opening the database file: {0}", _dbFilePath), True, "GetCacheDbFileContent")
                Try
                    databaseContent = File.ReadAllText(_dbFilePath)
                    Common.Log.AddText(String.Format("Read content length: {0}", databaseContent.Length), True, "GetCacheDbFileContent")

                    If String.IsNullOrEmpty(cacheKey) Then
                        retVal = databaseContent
                        Common.Log.AddText(String.Format("Clear text data length: {0}", retVal.Length), True, "GetCacheDbFileContent")
                    Else
                        ' A decryption failure is only logged and leaves retVal empty. The tag
                        ' check below then treats the file as corrupt and deletes it. A file
                        ' written in clear text while no key existed is removed this way once a
                        ' key appears.
                        Try
                            retVal = SymmetricCrypto.DecryptCompressed(databaseContent, cacheKey)
                        Catch ex As Exception
                            Common.Log.AddText("Failed to decrypt with GZip.", True, "GetCacheDbFileContent")
                        End Try

                        Common.Log.AddText(String.Format("Decrypted data length: {0}", retVal.Length), True, "GetCacheDbFileContent")
                    End If
                Catch ex As Exception
                    Common.Log.AddText(String.Format("Error: {0}", ex.Message), True, "GetCacheDbFileContent")
                    ' Any read error also ends in an empty result, which likewise leads to the
                    ' file being deleted below.
                    retVal = String.Empty
                End Try

                ' A plain substring test on the decoded text: either root name counts as a good
                ' decode, with no further validation of the XML.
                If retVal.Contains("<FenrirexWDA>") OrElse retVal.Contains("<FenrirexWinDLA>") Then
                    Common.Log.AddText("The ""<FenrirexWDA>"" tag was found.", True, "GetCacheDbFileContent")
                Else
                    Common.Log.AddText("The ""<FenrirexWDA>"" tag was NOT found.", True, "GetCacheDbFileContent")
                    Try
                        ' Deleted while the lock is still held, so a save from another thread in
                        ' this process cannot write a fresh file and then lose it to this delete.
                        File.Delete(_dbFilePath)
                        Common.Log.AddText("The Settings cache database was corrupt and has been removed.", True, "GetCacheDbFileContent")
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "The Settings cache database was corrupt and has been removed." & vbCrLf & "Retrieving data from Active Directory.", EventLogEntryType.Warning, 2870)
                    Catch ex As Exception
                        Common.Log.AddText(String.Format("Error: {0}", ex.Message), True, "GetCacheDbFileContent")
                        EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "An error occurred trying to remove a corrupt Settings cache database: " & ex.Message, EventLogEntryType.Error, 3873)
                    End Try
                End If
            End SyncLock
        Else
            Common.Log.AddText(String.Format("Error: The database file could not be found at: {0}", _dbFilePath), True, "GetCacheDbFileContent")
            retVal = String.Empty
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Parses the settings XML through XmlBlobGlobalSettings and copies its values into the fields.
    ''' A failure while building the blob or reading the core values sets Loaded to False. The app,
    ''' SSP, identity server and FIDO groups each have their own catch, so failures there are only
    ''' logged and don't stop Loaded becoming True.
    ''' </summary>
    Private Sub UpdatePropertiesFromXML(ByVal xmlSettings As String)
        Common.Log.AddHeader2("UpdatePropertiesFromXML")

        ' Empty or Nothing input changes no fields and only clears Loaded.
        If String.IsNullOrEmpty(xmlSettings) Then
            Common.Log.AddText("xmlSettings length: Nothing", True, "UpdatePropertiesFromXML")
            Common.Log.AddText("Setting Loaded = False", True, "UpdatePropertiesFromXML")
            _Loaded = False
            Exit Sub
        End If

        Common.Log.AddText("xmlSettings length: " & xmlSettings.Length.ToString, True, "UpdatePropertiesFromXML")
        Try
            Dim myXmlBlob As New XmlBlobGlobalSettings(xmlSettings)

            Common.Log.AddText("myXMLblob Created", True, "UpdatePropertiesFromXML")

            _FenrirexServerCertificate = myXmlBlob.FenrirexServerCertificate
            _FenrirexServerTrustedRootCertificate = myXmlBlob.FenrirexServerTrustedRootCertificate
            _PasswordVaultEnabled = myXmlBlob.PasswordVaultEnabled
            ' Appended, not replaced; see the comment on the field.
            _Keys.AddRange(myXmlBlob.LicenceRegistrationCodeHistory)
            _SchemaVersion = myXmlBlob.SchemaVersion
            _LockoutDuration = myXmlBlob.LockoutDuration
            _LockoutThreshold = myXmlBlob.LockoutThreshold
            _LockoutReset = myXmlBlob.LockoutReset
            _RealTimeTokenLifespan = myXmlBlob.RealTimeTokenLifespan
            _ToleranceLevel = myXmlBlob.ToleranceLevel
            _TolerancePeriod = myXmlBlob.TolerancePeriod
            _ADUsernameCustomAttribute = myXmlBlob.ADUsernameCustomAttribute
            _PinGridMatrixMinNumberOfSquares = myXmlBlob.PinGridMatrixMinNumberOfSquares
            _PinGridMatrixTheme = myXmlBlob.PinGridMatrixTheme
            _PinGridMIPMaxAge = myXmlBlob.PinGridMIPMaxAge
            _PinGridHASHLevel = myXmlBlob.PinGridHASHLevel
            ' Zero is treated as "not set" and replaced with 4. Any other value, negative ones
            ' included, passes through unchanged.
            If _PinGridHASHLevel = 0 Then _PinGridHASHLevel = 4
            _PinGridMatrixColourQ1 = myXmlBlob.PinGridMatrixColourQ1
            _PinGridMatrixColourQ2 = myXmlBlob.PinGridMatrixColourQ2
            _PinGridMatrixColourQ3 = myXmlBlob.PinGridMatrixColourQ3
            _PinGridMatrixColourQ4 = myXmlBlob.PinGridMatrixColourQ4
            _PinPhraseQuestions = myXmlBlob.PinPhraseQuestions
            _PinPhraseUseMultipleQuestionsPerLogin = myXmlBlob.PinPhraseUseMultipleQuestionsPerLogin
            _PinPassMinLength = myXmlBlob.PinPassMinLength
            _PinPassPINMinLength = myXmlBlob.PinPassPINMinLength
            _PinPassPINPosition = myXmlBlob.PinPassPINPosition
            _PinPassPINEnforced = myXmlBlob.PinPassPINEnforced
            _YubiKeyOtpPinMinLength = myXmlBlob.YubiKeyOtpPinMinLength
            _YubiKeyOtpPinEnforced = myXmlBlob.YubiKeyOtpPinEnforced

            Try
                Common.Log.AddText("Determining MFA Licence status", True, "UpdatePropertiesFromXML")
                ' If reading this element throws, that counts as no licence, and the check moves
                ' on to the second element below.
                _MFALicenceExists = Not IsNothing(myXmlBlob.MFALicenceXML)
            Catch ex As Exception
                _MFALicenceExists = False
            End Try

            ' The second element is tried only when the first gave no licence. An exception here
            ' is ignored, leaving the flag False.
            If Not _MFALicenceExists Then
                Try
                    Common.Log.AddText("Determining V3 MFA Licence status", True, "UpdatePropertiesFromXML")
                    _MFALicenceExists = Not IsNothing(myXmlBlob.LicenceXML)
                Catch ex As Exception

                End Try
            End If

            Try
                Common.Log.AddText("Determining PSM Licence status", True, "UpdatePropertiesFromXML")
                _PSMLicenceExists = Not IsNothing(myXmlBlob.PSMLicenceXML)
            Catch ex As Exception
                _PSMLicenceExists = False
            End Try

            ' Reads the property, which returns the field just set, so this matches the MFA check
            ' above.
            If Not PSMLicenceExists Then
                Try
                    Common.Log.AddText("Determining V3 PPA Licence status", True, "UpdatePropertiesFromXML")
                    _PSMLicenceExists = Not IsNothing(myXmlBlob.PPALicenceXML)
                Catch ex As Exception

                End Try
            End If

            ' These six share one Try. If one getter throws, the ones after it in this block keep
            ' their earlier values. For example, a failure on AppOtpCopyPaste leaves
            ' AppTransactionValidation and both logo fields unchanged.
            Try
                _CloudConnectionPoint = myXmlBlob.CloudConnectionPoint
                _AppEnableBiometrics = myXmlBlob.AppEnableBiometrics
                _AppOtpCopyPaste = myXmlBlob.AppOtpCopyPaste
                _AppTransactionValidation = myXmlBlob.AppTransactionValidation
                _AppLogoUrl = myXmlBlob.AppLogoUrl
                _AppLogoDescription = myXmlBlob.AppLogoDescription
            Catch ex As Exception
                Common.Log.AddText($"Exception loading app settings: {ex}", True, "UpdatePropertiesFromXML")
            End Try

            Try
                _SspAllowTokenDeviceChange = myXmlBlob.SspAllowTokenDeviceChange
                _SspUrl = myXmlBlob.SSPURL
            Catch ex As Exception
                Common.Log.AddText($"Exception loading SSP settings: {ex}", True, "UpdatePropertiesFromXML")
            End Try

            Try
                _IdentityServerSettings = myXmlBlob.IdentityServerSettings
            Catch ex As Exception
                Common.Log.AddText($"Exception loading identity server settings: {ex}", True, "UpdatePropertiesFromXML")
            End Try

            Try
                _FidoSettings = myXmlBlob.FidoSettings
            Catch ex As Exception
                Common.Log.AddText($"Exception loading fido settings: {ex}", True, "UpdatePropertiesFromXML")
            End Try

            Common.Log.AddText("Setting Loaded = True", True, "UpdatePropertiesFromXML")
            ' Reached even when the optional groups above logged exceptions, so Loaded does not
            ' guarantee those properties were refreshed.
            _Loaded = True
        Catch ex As Exception
            Common.Log.AddText(String.Format("Error: {0}", ex.Message), True, "UpdatePropertiesFromXML")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "An error occurred loading Application Settings information." & vbCrLf & ex.Message, EventLogEntryType.Error, 3884)
            Common.Log.AddText("Setting Loaded = False", True, "UpdatePropertiesFromXML")
            _Loaded = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads the cache file, pulls the settings XML out of its wrapper document and parses it.
    ''' Loaded is set only through UpdatePropertiesFromXML.
    ''' </summary>
    Private Sub LoadGlobalSettingsFromCache()
        Common.Log.AddHeader2("LoadGlobalSettingsFromCache")

        Common.Log.AddText("Calling GetCacheDbFileContent", True, "LoadGlobalSettingsFromCache")
        Dim dbFileContent As String = GetCacheDbFileContent()

        ' An empty result leaves Loaded unchanged, which is False on a fresh instance, so Load
        ' goes on to the server.
        If String.IsNullOrEmpty(dbFileContent) Then
            Common.Log.AddText("Error: No XML was found in the cache database file.", True, "LoadGlobalSettingsFromCache")
        Else
            Common.Log.AddText("Setting Loaded = False", True, "LoadGlobalSettingsFromCache")
            ' Cleared before parsing so an unparsable wrapper cannot leave an earlier True in
            ' place.
            _Loaded = False

            Dim sReader As StringReader
            Dim xmlDoc As XmlDocument
            Try
                sReader = New StringReader(dbFileContent)
                xmlDoc = New XmlDocument
                xmlDoc.Load(sReader)
                Common.Log.AddText("xmlDoc loaded", True, "LoadGlobalSettingsFromCache")
            Catch ex As Exception
                ' A malformed wrapper skips the property update entirely, so Loaded stays False
                ' and Load falls back to the server.
                xmlDoc = Nothing
                Common.Log.AddText(String.Format("Error: {0}", ex.Message), True, "LoadGlobalSettingsFromCache")
            End Try

            If Not xmlDoc Is Nothing Then
                Try
                    ' Takes the value of the first child node of XMLFenrirexGlobalSettings. If
                    ' the element is missing or empty, the exception is only logged and the
                    ' field keeps its earlier value. On a first load that value is Nothing, so
                    ' UpdatePropertiesFromXML marks the settings not loaded.
                    _xmlFenrirexGlobalSettings = xmlDoc.SelectSingleNode("//XMLFenrirexGlobalSettings/node()").Value
                    Common.Log.AddText(String.Format("XMLFenrirexGlobalSettings length: {0}", _xmlFenrirexGlobalSettings.Length), True, "LoadGlobalSettingsFromCache")
                Catch ex As Exception
                    Common.Log.AddText(String.Format("Error: {0}", ex.Message), True, "LoadGlobalSettingsFromCache")
                End Try

                Common.Log.AddText("Calling UpdatePropertiesFromXML", True, "LoadGlobalSettingsFromCache")
                UpdatePropertiesFromXML(_xmlFenrirexGlobalSettings)
                ' Written whatever UpdatePropertiesFromXML decided, so Loaded, not this event,
                ' shows whether the cache was usable.
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "Settings have been loaded from the local cache database.", EventLogEntryType.Information, 1881)
                Common.Log.AddText("Settings have been loaded from the local cache database.", True, "LoadGlobalSettingsFromCache")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs in a fixed order: check the folder and policy, then either delete the cache or read it,
    ''' then fall back to the server and save when nothing loaded. Callers should read Loaded
    ''' afterwards, since failures here are logged rather than thrown.
    ''' </summary>
    Public Sub Load()
        Common.Log.AddHeader1("DLAGlobalSettings Load()")
        ' A missing or unreachable folder disables offline logons for this instance only, so no
        ' cache is read or written this run.
        If String.IsNullOrEmpty(_programFolder) OrElse Not System.IO.Directory.Exists(_programFolder) Then
            Common.Log.AddText("The Program Folder folder does not exist or cannot be accessed: " & _programFolder, True, "Load")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "The Program Folder folder does not exist or cannot be accessed: " & _programFolder & vbCrLf & "Offline logons have been temporarily disabled.", EventLogEntryType.Error, 3871)
            _policyDisableOfflineLogons = True
        End If

        Common.Log.AddText($"PolicyDisableOfflineLogons: {_policyDisableOfflineLogons}", True, "Load")
        ' With offline logons disabled, any existing cache is removed so stale settings cannot be
        ' used later.
        If _policyDisableOfflineLogons Then
            If File.Exists(_dbFilePath) Then
                Try
                    File.Delete(_dbFilePath)
                    Common.Log.AddText("The Settings cache database has been removed based on policy.", True, "Load")
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "The Settings cache database has been removed based on policy.", EventLogEntryType.Information, 1877)
                Catch ex As Exception
                    Common.Log.AddText(String.Format("Error: {0}", ex.Message), True, "Load")
                    EventLog.WriteEntry("Fenrirex Windows Desktop Agent", "An error occurred trying to remove Settings cache database: " & ex.Message, EventLogEntryType.Error, 3872)
                End Try
            Else
                Common.Log.AddText("The Settings cache database does not exist.", True, "Load")
            End If
        Else
            Common.Log.AddText("Calling LoadGlobalSettingsFromCache", True, "Load")
            LoadGlobalSettingsFromCache()
        End If

        ' Reached on both branches. When offline logons are disabled, this is always the path
        ' taken, and SaveGlobalSettingsToCache then returns early, keeping server settings in
        ' memory only.
        If Not Loaded Then
            LoadFromDirectory()
            Common.Log.AddText("Calling SaveGlobalSettingsToCache", True, "Load")
            ' Called even if the server load failed. SaveGlobalSettingsToCache then logs a warning
            ' and writes nothing, leaving any existing file untouched.
            SaveGlobalSettingsToCache()
        End If

        Common.Log.AddText($"Global Settings Loaded: {_Loaded}", True, "Load")

        Common.Log.AddText("Load complete.", True, "Load")
    End Sub

    ''' <summary>
    ''' Blocks the caller until the server call finishes. GetAwaiter().GetResult() rethrows the
    ''' task's own exception rather than wrapping it in an AggregateException.
    ''' </summary>
    Public Sub LoadFromDirectory()
        Common.Log.AddHeader1("LoadFromDirectory")

        Common.Log.AddText("Calling LoadGlobalSettingsFromWebAPI", True, "LoadFromDirectory")
        LoadGlobalSettingsFromWebAPI().GetAwaiter().GetResult()

    End Sub

    ''' <summary>
    ''' Returns the text after the first value that starts with the tag followed by a colon.
    ''' Example: tag "Ver" with a value "Ver:3" gives "3". No match, an empty collection or any
    ''' error, such as a non-string value failing the cast, gives an empty string.
    ''' </summary>
    Private Function GetDataInAttributeTag(ByVal attributes As PropertyValueCollection, ByVal tag As String) As String
        Common.Log.AddHeader2("GetDataInAttributeTag (attributes count: " & attributes.Count.ToString & ") (tag: " & tag & ")")
        Common.Log.AddText("Locating: " & tag, True, "GetDataInAttributeTag")
        Try
            Common.Log.AddText("attributes count: " & attributes.Count.ToString, True, "GetDataInAttributeTag")
            For Each str As String In attributes
                If Left(str, (tag & ":").Length) = tag & ":" Then
                    ' Only the tag itself is logged, not the value that follows it.
                    Common.Log.AddText("Found tag: " & Left(str, tag.Length), True, "GetDataInAttributeTag")
                    Return str.Remove(0, (tag & ":").Length)
                Else
                    ' Keep looking as this wasn't the tag
                    Common.Log.AddText("Tag not found: " & str, True, "GetDataInAttributeTag")
                End If
            Next
        Catch ex As Exception
            Common.Log.AddText(String.Format("Error: {0}", ex.Message), True, "GetDataInAttributeTag")
        End Try

        Common.Log.AddText("Exiting: ", True, "GetDataInAttributeTag")
        Return ""
    End Function

    ''' <summary>
    ''' Asks the authentication server for "GetGlobalSettings" and, on success, stores and parses
    ''' the returned XML. An exception from the request itself is not caught here and propagates
    ''' through LoadFromDirectory to Load's caller.
    ''' </summary>
    Private Async Function LoadGlobalSettingsFromWebAPI() As Task
        Common.Log.AddHeader2("LoadGlobalSettingsFromWebAPI")
        Common.Log.AddText("Getting Authentication Server Manager from Singleton.", True, "LoadGlobalSettingsFromWebAPI")
        Dim response = Await Singleton.Instance().GetAuthenticationServerManager().GetDataFromServerAsync("GetGlobalSettings")

        Common.Log.AddText($"Got result from Url: {response}", True, "LoadGlobalSettingsFromWebAPI")

        If response.Success Then
            ' Stored before parsing, so a later save writes exactly what the server returned. The
            ' save happens only if parsing set Loaded.
            _xmlFenrirexGlobalSettings = response.ParseResult()
            ' Guarded with If because ParseResult may return Nothing, which
            ' UpdatePropertiesFromXML then treats as not loaded.
            Common.Log.AddText($"settingsXML length: {If(_xmlFenrirexGlobalSettings, String.Empty).Length}", True, "LoadGlobalSettingsFromWebAPI")
            Try
                Common.Log.AddText("Calling UpdatePropertiesFromXML", True, "LoadGlobalSettingsFromWebAPI")
                UpdatePropertiesFromXML(_xmlFenrirexGlobalSettings)
                Common.Log.AddText("WebAPI GlobalSettings properties load complete.", True, "LoadGlobalSettingsFromWebAPI")
            Catch ex As Exception
                Common.Log.AddText($"Error: {ex}", True, "LoadGlobalSettingsFromWebAPI")
                Common.Log.AddText("GlobalSettings Properties failed to load.", True, "LoadGlobalSettingsFromWebAPI")
                Common.Log.AddText("GlobalSettings Loaded = False", True, "LoadGlobalSettingsFromWebAPI")
                ' UpdatePropertiesFromXML handles its own errors. This catch covers anything that
                ' escapes it and makes sure Loaded ends up False.
                _Loaded = False
            End Try
        Else

            Common.Log.AddText("GlobalSettings could not be loaded as WebAPI return was invalid.", True, "LoadGlobalSettingsFromWebAPI")
            Common.Log.AddText("GlobalSettings Loaded = False", True, "LoadGlobalSettingsFromWebAPI")
            ' An unsuccessful response leaves the earlier settings fields and the stored XML as
            ' they were and only clears Loaded.
            _Loaded = False
        End If

    End Function

#End Region

End Class
