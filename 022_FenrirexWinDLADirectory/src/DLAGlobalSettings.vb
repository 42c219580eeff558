' Loads the desktop logon agent's global settings, preferring a local cache file and falling back
' to the directory, then exposes them as read-only properties. The constructor takes a policy
' snapshot and the program folder. Load then either deletes the cache when offline logons are off
' or reads it. If that leaves nothing loaded, it calls LoadFromDirectory, which fetches the XML
' from Active Directory or a web API depending on policy, and then writes the result back to the
' cache. Every source ends in UpdatePropertiesFromXML, which parses the raw XML and sets the
' Loaded flag that drives this fallback. Cache reads and writes share one process-wide lock, and
' the file is encrypted whenever a cache key exists.
Imports System.DirectoryServices

Public Class DLAGlobalSettings
    Private Const OfflineVaultCertFriendlyName = "Fenrirex Desktop Logon Agent Cert"
    Private Const GlobalSettingGUID = "786549e0-3c93-45c7-9496-ea2e5c0616a3"
    Private Const DbFileName As String = "Cache1.dat"
    Private _programFolder As String
    ''' <summary>
    ''' Built in the constructor by plain concatenation, so it only names a file inside the program
    ''' folder when that folder string already ends with a separator; it stays Nothing when the
    ''' folder is empty.
    ''' </summary>
    Private _dbFilePath As String
    ''' <summary>
    ''' Raw settings XML from whichever source last supplied it; it is both what
    ''' UpdatePropertiesFromXML parses and what SaveGlobalSettingsToCache wraps and writes.
    ''' </summary>
    Private _xmlFenrirexGlobalSettings As String
    ''' <summary>
    ''' Starts from policy, but Load forces it to True for this instance when the program folder is
    ''' missing, which also stops SaveGlobalSettingsToCache from writing.
    ''' </summary>
    Private _policyDisableOfflineLogons As Boolean
    Private _desktopLoginAgentPolicy As DesktopLoginAgentPolicy
    Private _FenrirexServerCertificate As String
    Private _FenrirexServerTrustedRootCertificate As String
    Private _PasswordVaultEnabled As Boolean
    ''' <summary>
    ''' Appended to on each parse and never cleared in this class, so repeated loads on one instance
    ''' accumulate history entries.
    ''' </summary>
    Private _Keys As New List(Of String)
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
    Private _PinGridMatrixTheme As Core.MatrixThemes
    Private _PinGridMIPMaxAge As Integer
    Private _PinGridHASHLevel As Integer
    Private _PinGridMatrixColourQ1 As Integer
    Private _PinGridMatrixColourQ2 As Integer
    Private _PinGridMatrixColourQ3 As Integer
    Private _PinGridMatrixColourQ4 As Integer
    Private _PinPhraseQuestions() As String
    Private _PinPhraseUseMultipleQuestionsPerLogin As Boolean
    Private _PinPassMinLength As Integer
    Private _PinPassPINMinLength As Integer
    Private _PinPassPINPosition As PinPositions
    Private _PinPassPINEnforced As Boolean

    ''' <summary>
    ''' Shared by all instances, so cache reads and writes are serialized within this process only;
    ''' another process holding the file is recognised through IsFileLocked instead.
    ''' </summary>
    Private Shared ReadOnly _lockDataBaseAccess As New Object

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

    Public ReadOnly Property PinGridMatrixTheme As Core.MatrixThemes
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

    Public Sub New()
        Try
            If Not EventLog.SourceExists("Fenrirex Windows Desktop Logon Agent") Then
                EventLog.CreateEventSource("Fenrirex Windows Desktop Logon Agent", "Application")
            End If
        Catch ex As Exception
            'if we cant create the EventSource then thats just abit naff but not the end of the world
        End Try

        InitialiseLog()
        ' Policy is read once here; both the offline-logons flag and the legacy-server choice in
        ' LoadFromDirectory come from this snapshot.
        _desktopLoginAgentPolicy = Singleton.Instance.GetDesktopLoginAgentPolicyValues()
        _policyDisableOfflineLogons = _desktopLoginAgentPolicy.DisableOfflineLogons

        _programFolder = Singleton.Instance.GetProgramFolder()
        ' With no program folder the cache path stays Nothing; Load then treats offline logons as
        ' disabled, and File.Exists returns False for a Nothing path.
        If Not String.IsNullOrEmpty(_programFolder) Then
            _dbFilePath = (_programFolder & DbFileName)
        End If

        Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Wraps the raw settings XML in a FenrirexWinDLA root, encrypts it when a cache key exists,
    ''' and writes it to the cache file. A lock held by another process is logged as information
    ''' rather than as an error.
    ''' </summary>
    Public Sub SaveGlobalSettingsToCache()
        Log.AddHeader2("SaveGlobalSettingsToCache")
        If _policyDisableOfflineLogons Then
            Log.AddText("Unable to save the Global Settings Cache as Offline Logons are disabled.", True)
        Else
            Log.AddText("Loaded: " & Loaded.ToString, True)
            ' Only data that parsed successfully is cached, so a failed directory load does not
            ' overwrite an existing cache file.
            If Loaded Then
                Dim myEncodedData As String
                Dim xmlContent As String = String.Empty
                Dim mycachekey As String = Common.GetCacheKey
                Dim resultsWriter As New IO.StringWriter
                ' The document is assembled in memory before the lock is taken, so the lock covers
                ' only the file write.
                Dim myXMLdocument As New Xml.XmlTextWriter(resultsWriter) With {.Formatting = Xml.Formatting.None}
                myXMLdocument.WriteStartDocument()
                myXMLdocument.WriteStartElement("FenrirexWinDLA")

                Log.AddText("XMLFenrirexGlobalSettings IsNullOrEmpty: " & String.IsNullOrEmpty(_xmlFenrirexGlobalSettings).ToString, True)
                ' The settings XML becomes the content of one element; LoadGlobalSettingsFromCache
                ' reads it back with the XPath //XMLFenrirexGlobalSettings/node(), so the two
                ' element names must stay in step.
                Core.XmlCommon.WriteXMLElement(myXMLdocument, "XMLFenrirexGlobalSettings", _xmlFenrirexGlobalSettings)

                myXMLdocument.WriteEndElement()
                myXMLdocument.WriteEndDocument()
                myXMLdocument.Flush()
                myXMLdocument.Close()
                resultsWriter.Flush()
                ' Read only after the writer is closed, so the end tags are included in the text.
                xmlContent = resultsWriter.ToString

                Log.AddText("xmlContent length: " & xmlContent.Length.ToString, True)

                myXMLdocument.Dispose()
                resultsWriter.Dispose()

                Log.AddText("Starting SyncLock", True)
                SyncLock _lockDataBaseAccess
                    Try
                        Log.AddText("Writing content length " & xmlContent.Length.ToString & " to file: " & _dbFilePath, True)

                        ' CreateText replaces any existing file, so the previous cache is
                        ' discarded once the file opens.
                        Dim myWriter As IO.StreamWriter = IO.File.CreateText(_dbFilePath)
                        ' GetCacheDbFileContent makes the same key choice on read. If the key
                        ' changes between a save and a later read, decryption fails and the root
                        ' tag is missing. The file is then deleted, and the next load goes to the
                        ' directory.
                        If String.IsNullOrEmpty(mycachekey) Then
                            myEncodedData = xmlContent
                            Log.AddText("Clear text data length: " & myEncodedData.Length.ToString, True)
                        Else
                            myEncodedData = SymmetricCrypto.EncryptCompressed(xmlContent, mycachekey)
                            Log.AddText("Encrypted data length: " & myEncodedData.Length.ToString, True)
                        End If
                        myWriter.WriteLine(myEncodedData)
                        myWriter.Flush()
                        myWriter.Close()

                        Log.AddText("The Settings cache was updated successfully.", True)
                        Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The Settings cache was updated successfully.", EventLogEntryType.Information, 1874)

                    Catch ex As Exception
                        ' Sharing and lock violations are reported as information and everything
                        ' else as an error; neither is rethrown, so callers cannot tell from this
                        ' method whether the write happened.
                        If IsFileLocked(ex) Then
                            Log.AddText("Settings cache database is locked for use.", True)
                            ' This is a normal event condition.  The most common reason would be when an old background sync process is still using the database file. 
                            Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The Settings cache database is currently being updated by another process.", EventLogEntryType.Information, 1882)
                        Else
                            Log.AddText("Error: " & ex.Message, True)
                            Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An error occurred writing to the Settings cache database: " & ex.Message, EventLogEntryType.Error, 3876)

                        End If
                    End Try
                    Log.AddText("Ending SyncLock", True)
                End SyncLock
            Else
                Log.AddText("Unable to update Settings cache database as global settings data could not be loaded.", True)
                Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "Unable to update Settings cache database as global settings data could not be loaded.", EventLogEntryType.Warning, 2880)
            End If
        End If
        Log.AddLineBlank()
    End Sub

    Private Function IsFileLocked(ByVal exception As Exception) As Boolean
        Const ERROR_SHARING_VIOLATION As Integer = 32
        Const ERROR_LOCK_VIOLATION As Integer = 33
        ' Keeps the low 16 bits of the HRESULT, which for Win32-derived errors is the Win32 code:
        ' a sharing violation surfaces as 0x80070020, and 0x80070020 And 0xFFFF (1 << 16 minus 1)
        ' gives 0x20 = 32, matching ERROR_SHARING_VIOLATION.
        Dim errorCode As Integer = Runtime.InteropServices.Marshal.GetHRForException(exception) And ((1 << 16) - 1)
        Return errorCode = ERROR_SHARING_VIOLATION OrElse errorCode = ERROR_LOCK_VIOLATION
    End Function

    ''' <summary>
    ''' Returns the decrypted cache text, or an empty string when the file is absent, unreadable or
    ''' undecryptable; text lacking the root tag causes the file to be deleted so the next load
    ''' falls back to the directory.
    ''' </summary>
    Private Function GetCacheDbFileContent() As String
        Log.AddHeader2("GetCacheDbFileContent")
        Dim encodedData As String
        Dim cleardata As String = String.Empty
        Dim mycachekey As String = Common.GetCacheKey
        If IO.File.Exists(_dbFilePath) Then
            ' The existence check runs outside the lock, so a file removed in between makes
            ' ReadAllText throw, which lands in the catch below as empty text.
            SyncLock _lockDataBaseAccess
                Log.AddText("Opening the database file: " & _dbFilePath, True)
                Try
                    encodedData = IO.File.ReadAllText(_dbFilePath)
                    Log.AddText("Read content length: " & encodedData.Length.ToString, True)
                    If String.IsNullOrEmpty(mycachekey) Then
                        cleardata = encodedData
                        Log.AddText("Clear text data length: " & cleardata.Length.ToString, True)
                    Else
                        ' DecryptCompressed is tried first; when it throws, cleardata is still
                        ' empty, and that is what routes the code into the plain Decrypt fallback
                        ' below.
                        Try
                            cleardata = SymmetricCrypto.DecryptCompressed(encodedData, mycachekey)
                        Catch ex As Exception
                            ' Provide backward comptability where older EncryptShared() would use GZip only on the XML not the resultant cipher.
                            Log.AddText("Failed to decrypt with GZip.", True)
                        End Try
                        ' Also reached when DecryptCompressed returns an empty string instead of
                        ' throwing.
                        If String.IsNullOrEmpty(cleardata) Then
                            Log.AddText("Decrypting without GZip.", True)
                            cleardata = SymmetricCrypto.Decrypt(encodedData, mycachekey)
                        End If
                        Log.AddText("Decrypted data length: " & cleardata.Length.ToString, True)
                    End If
                Catch ex As Exception
                    Log.AddText("Error: " & ex.Message, True)
                    ' Any read or decrypt failure, including one from the fallback, ends with
                    ' empty text, which fails the tag check and gets the file deleted.
                    cleardata = String.Empty
                End Try

                ' The root tag written by SaveGlobalSettingsToCache is the only content check; the
                ' deletion runs inside the same lock, so no save from this process can interleave
                ' with it.
                If cleardata.Contains("<FenrirexWinDLA>") Then
                    Log.AddText("The ""<FenrirexWinDLA>"" tag was found.", True)
                Else
                    Log.AddText("The ""<FenrirexWinDLA>"" tag was NOT found.", True)
                    Try
                        IO.File.Delete(_dbFilePath)
                        Log.AddText("The Settings cache database was corrupt and has been removed.", True)
                        Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The Settings cache database was corrupt and has been removed." _
                                            & vbCrLf & "Retrieving data from Active Directory.", EventLogEntryType.Warning, 2870)
                    Catch ex As Exception
                        Log.AddText("Error: " & ex.Message, True)
                        Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An error occurred trying to remove a corrupt Settings cache database: " & ex.Message, EventLogEntryType.Error, 3873)
                    End Try
                End If
            End SyncLock
        Else
            ' _dbFilePath can be Nothing here when no program folder was found.
            Log.AddText("Error: The database file could not be found at: " & _dbFilePath, True)
            cleardata = String.Empty
        End If
        Log.AddLineBlank()
        Return cleardata
    End Function

    ''' <summary>
    ''' Empty input marks the settings as not loaded without writing an event. A parse exception,
    ''' for example from XMLBlobGlobalSettings, is logged and also leaves Loaded False. Fields
    ''' copied before the failure keep their new values.
    ''' </summary>
    Private Sub UpdatePropertiesFromXML(ByVal xmlSettings As String)
        Log.AddHeader2("UpdatePropertiesFromXML")
        If String.IsNullOrEmpty(xmlSettings) Then
            Log.AddText("xmlSettings length: Nothing", True)
            Log.AddText("Setting Loaded = False", True)
            _Loaded = False
            Exit Sub
        End If
        Log.AddText("xmlSettings length: " & xmlSettings.Length.ToString, True)
        Try
            Dim myXMLblob As New XMLBlobGlobalSettings(xmlSettings)
            Log.AddText("myXMLblob Created", True)
            _FenrirexServerCertificate = myXMLblob.FenrirexServerCertificate
            _FenrirexServerTrustedRootCertificate = myXMLblob.FenrirexServerTrustedRootCertificate
            _PasswordVaultEnabled = myXMLblob.PasswordVaultEnabled
            _Keys.AddRange(myXMLblob.LicenceRegistrationCodeHistory)
            _SchemaVersion = myXMLblob.SchemaVersion
            _LockoutDuration = myXMLblob.LockoutDuration
            _LockoutThreshold = myXMLblob.LockoutThreshold
            _LockoutReset = myXMLblob.LockoutReset
            _RealTimeTokenLifespan = myXMLblob.RealTimeTokenLifespan
            _ToleranceLevel = myXMLblob.ToleranceLevel
            _TolerancePeriod = myXMLblob.TolerancePeriod
            _ADUsernameCustomAttribute = myXMLblob.ADUsernameCustomAttribute
            _PinGridMatrixMinNumberOfSquares = myXMLblob.PinGridMatrixMinNumberOfSquares
            _PinGridMatrixTheme = myXMLblob.PinGridMatrixTheme
            _PinGridMIPMaxAge = myXMLblob.PinGridMIPMaxAge
            _PinGridHASHLevel = myXMLblob.PinGridHASHLevel
            ' A stored level of 0 is treated as unset and replaced with 4, so a successful parse
            ' never exposes 0.
            If _PinGridHASHLevel = 0 Then _PinGridHASHLevel = 4
            _PinGridMatrixColourQ1 = myXMLblob.PinGridMatrixColourQ1
            _PinGridMatrixColourQ2 = myXMLblob.PinGridMatrixColourQ2
            _PinGridMatrixColourQ3 = myXMLblob.PinGridMatrixColourQ3
            _PinGridMatrixColourQ4 = myXMLblob.PinGridMatrixColourQ4
            _PinPhraseQuestions = myXMLblob.PinPhraseQuestions
            _PinPhraseUseMultipleQuestionsPerLogin = myXMLblob.PinPhraseUseMultipleQuestionsPerLogin
            _PinPassMinLength = myXMLblob.PinPassMinLength
            _PinPassPINMinLength = myXMLblob.PinPassPINMinLength
            _PinPassPINPosition = myXMLblob.PinPassPINPosition
            _PinPassPINEnforced = myXMLblob.PinPassPINEnforced

            Log.AddText("Setting Loaded = True", True)
            ' Set last, so Loaded being True means every assignment above completed from this XML.
            _Loaded = True
        Catch ex As Exception
            Log.AddText("Error: " & ex.Message, True)
            Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An error occurred loading Application Settings information." _
                                            & vbCrLf & ex.Message, EventLogEntryType.Error, 3884)
            Log.AddText("Setting Loaded = False", True)
            _Loaded = False
        End Try
    End Sub

    Private Sub LoadGlobalSettingsFromCache()

        ' Reads and parses the cache, runs the salt upgrade when the cached XML carries a
        ' DirectoryID, then hands the embedded settings XML to UpdatePropertiesFromXML.
        Log.AddHeader2("LoadGlobalSettingsFromCache")

        Log.AddText("Calling GetCacheDbFileContent", True)
        Dim LoadedXml = GetCacheDbFileContent()
        ' When the cache yields nothing, Loaded keeps its current value (False on a new instance),
        ' and Load then falls back to the directory.
        If String.IsNullOrEmpty(LoadedXml) Then
            Log.AddText("Error: No XML was found in the cache database file.", True)
        Else
            Log.AddText("Setting Loaded = False", True)
            _Loaded = False

            Dim xmlDoc As Xml.XmlDocument
            Try
                Dim sr As New IO.StringReader(LoadedXml)
                xmlDoc = New Xml.XmlDocument()
                xmlDoc.Load(sr)
                Log.AddText("xmlDoc loaded", True)
            Catch ex As Exception
                xmlDoc = Nothing
                Log.AddText("Error: " & ex.Message, True)
            End Try
            If xmlDoc IsNot Nothing Then
                ' Upgrade old cache
                Try
                    ' SelectSingleNode returns Nothing when there is no DirectoryID element, and
                    ' reading Value then throws; the empty Catch turns that into no upgrade, so
                    ' only caches carrying that element trigger UpgradeUsersSalt.
                    Dim xmlResult As String = xmlDoc.SelectSingleNode("//DirectoryID/node()").Value
                    Log.AddText(String.Format("DirectoryID: {0}", xmlResult), True)
                    If Not String.IsNullOrEmpty(xmlResult) Then
                        Dim users As New DLAUser()
                        users.Load()
                        Log.AddText(String.Format("Calling UpgradeUsersSalt({0})", xmlResult), True)
                        users.UpgradeUsersSalt(xmlResult)
                    End If
                Catch ex As Exception
                    ' Ignore errors.
                End Try
                Try
                    ' refer ADGlobalSettingsReadOnly
                    _xmlFenrirexGlobalSettings = xmlDoc.SelectSingleNode("//XMLFenrirexGlobalSettings/node()").Value
                    Log.AddText(String.Format("XMLFenrirexGlobalSettings length: {0}", _xmlFenrirexGlobalSettings.Length), True)
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex.Message), True)
                End Try

                Log.AddText("Calling UpdatePropertiesFromXML", True)
                UpdatePropertiesFromXML(_xmlFenrirexGlobalSettings)

                ' Written whenever the cached XML parsed, even if UpdatePropertiesFromXML left
                ' Loaded False; Load checks Loaded afterwards to decide on the directory fallback.
                Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "Settings have been loaded from the local cache database.", EventLogEntryType.Information, 1881)
                Log.AddText("Settings have been loaded from the local cache database.", True)
            End If
        End If

        Log.AddLineBlank()
    End Sub

    Private Sub LoadGlobalSettingsFromAD()

        Log.AddHeader2("LoadGlobalSettingsFromAD")
        Try
            Log.AddText("Setting Loaded = False", True)
            _Loaded = False

            ' If the directory returns Nothing, the Length call throws and the catch blanks the
            ' XML; Loaded stays False from the reset above, so Load's save step writes no file.
            _xmlFenrirexGlobalSettings = ADGlobalSettingsReadOnly.GetXmlGlobalSettings()
            Log.AddText(String.Format("XMLFenrirexGlobalSettings length: {0}", _xmlFenrirexGlobalSettings.Length), True)

            Log.AddText("Calling UpdatePropertiesFromXML", True)
            UpdatePropertiesFromXML(_xmlFenrirexGlobalSettings)

        Catch ex As Exception
            ' Logs the whole exception rather than only its message, and clears the XML so it no
            ' longer holds an earlier value.
            Log.AddText(String.Format("Error: {0}", ex), True)
            _xmlFenrirexGlobalSettings = String.Empty
        End Try
        Log.AddLineBlank()
    End Sub

    Public Sub Load()

        Log.AddHeader1("DLAGlobalSettings Load()")

        ' A missing program folder leaves no usable cache path, so offline logons are switched off
        ' for this instance only; the policy snapshot itself is not changed.
        If String.IsNullOrEmpty(_programFolder) OrElse Not IO.Directory.Exists(_programFolder) Then
            Log.AddText("The Program Folder folder does not exist or cannot be accessed: " & _programFolder, True)
            Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The Program Folder folder does not exist or cannot be accessed: " & _programFolder _
                                & vbCrLf & "Offline logons have been temporarily disabled.", EventLogEntryType.Error, 3871)
            _policyDisableOfflineLogons = True
        End If
        Log.AddText("PolicyDisableOfflineLogons: " & _policyDisableOfflineLogons.ToString, True)
        If _policyDisableOfflineLogons Then
            ' With offline logons off, an existing cache is removed rather than just ignored, so
            ' old settings are not left on disk.
            If IO.File.Exists(_dbFilePath) Then
                Try
                    IO.File.Delete(_dbFilePath)
                    Log.AddText("The Settings cache database has been removed based on policy.", True)
                    Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "The Settings cache database has been removed based on policy.", EventLogEntryType.Information, 1877)
                Catch ex As Exception
                    Log.AddText("Error: " & ex.Message, True)
                    Eventlog.WriteEntry("Fenrirex Windows Desktop Logon Agent", "An error occurred trying to remove Settings cache database: " & ex.Message, EventLogEntryType.Error, 3872)

                End Try
            Else
                Log.AddText("The Settings cache database does not exist.", True)
            End If
        Else
            Log.AddText("Calling LoadGlobalSettingsFromCache", True)
            LoadGlobalSettingsFromCache()
        End If

        ' Reached after a failed or skipped cache load. The directory result is then saved, and
        ' the save itself writes nothing when offline logons are off or the load failed.
        If Not Loaded Then
            LoadFromDirectory()
            Log.AddText("Calling SaveGlobalSettingsToCache", True)
            SaveGlobalSettingsToCache() ' We try to save results from both an existing Global Settings cache and newly loaded directory settings.
        End If

        Log.AddText("Global Settings Loaded: " & _Loaded.ToString, True)
        Log.AddText("Load complete.", True)
        Log.AddLineBlank()
    End Sub

    Public Sub LoadFromDirectory() ' This a Public method so it can be run in a separate thread, like it is in the logon and sync processes.
        Log.AddHeader1("LoadFromDirectory")
        ' The legacy flag comes from the policy snapshot taken in the constructor.
        If _desktopLoginAgentPolicy.UseLegacyFenrirexServers Then
            Log.AddText("Calling LoadGlobalSettingsFromAD", True)
            LoadGlobalSettingsFromAD()
        Else
            Log.AddText("Calling LoadGlobalSettingsFromWebAPI", True)
            ' GetAwaiter().GetResult() blocks this thread until the web call completes and
            ' rethrows its exception unwrapped rather than as an AggregateException; exceptions
            ' from the web call are not caught here or in Load.
            LoadGlobalSettingsFromWebAPI().GetAwaiter().GetResult()
        End If
        Log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Returns the text after the first entry's "tag:" prefix, for example tag Key with entries
    ''' "Other:1" and "Key:42" gives "42"; returns an empty string when no entry matches or
    ''' enumeration fails.
    ''' </summary>
    Private Function GetDataInAttributeTag(ByVal attributes As PropertyValueCollection, ByVal tag As String) As String
        Log.AddHeader2("GetDataInAttributeTag (attributes count: " & attributes.Count.ToString & ") (tag: " & tag & ")")
        Log.AddText("Locating: " & tag, True)
        Try
            Log.AddText("attributes count: " & attributes.Count.ToString, True)
            ' getting all attributes 
            For Each l As String In attributes
                ' Left returns the whole string when it is shorter than the requested length, so
                ' short entries simply fail the comparison instead of throwing.
                If Left(l, (tag & ":").Length) = tag & ":" Then
                    Log.AddText("Found tag: " & Left(l, tag.Length), True)
                    Log.AddLineBlank()
                    Return l.Remove(0, (tag & ":").Length)
                Else
                    Log.AddText("Tag not found: " & l, True)
                End If
            Next
        Catch ex As Exception
            Log.AddText("Error: " & ex.Message, True)
        End Try
        Log.AddLineBlank()
        Return ""
    End Function

    ''' <summary>
    ''' A result whose Success is False leaves Loaded False; on success the outcome rests on
    ''' UpdatePropertiesFromXML, which handles its own parse errors.
    ''' </summary>
    Private Async Function LoadGlobalSettingsFromWebAPI() As Task

        Log.AddHeader2("LoadGlobalSettingsFromWebAPI")
        Log.AddText("Getting Authentication Server Manager from Singleton.", True)
        Dim result = Await Singleton.Instance.GetAuthenticationServerManager().GetDataFromServerAsync("GetGlobalSettings")

        Log.AddText(String.Format("Got result from Url: {0}", result), True)
        If result.Success Then
            _xmlFenrirexGlobalSettings = result.ParseResult()
            ' The If guard keeps a Nothing result from throwing while logging;
            ' UpdatePropertiesFromXML treats Nothing as empty and marks the settings as not
            ' loaded.
            Log.AddText(String.Format("settingsXML length: {0}", If(_xmlFenrirexGlobalSettings, String.Empty).Length), True)
            Try
                Log.AddText("Calling UpdatePropertiesFromXML", True)
                UpdatePropertiesFromXML(_xmlFenrirexGlobalSettings)
                Log.AddText("WebAPI GlobalSettings properties load complete.", True)
            Catch ex As Exception
                Log.AddText(String.Format("Error: {0}", ex), True)
                Log.AddText("GlobalSettings Properties failed to load.", True)
                Log.AddText("GlobalSettings Loaded = False", True)
                _Loaded = False
            End Try
        Else
            Log.AddText("GlobalSettings could not be loaded as WebAPI return was invalid.", True)
            Log.AddText("GlobalSettings Loaded = False", True)
            _Loaded = False
        End If
        Log.AddLineBlank()
    End Function
End Class
