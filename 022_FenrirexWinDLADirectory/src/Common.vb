' Shared helpers for a Windows desktop logon agent. They cover logging, the cache database key,
' tagged directory attribute values, result codes and reply strings, a service's start mode read
' through WMI, array comparison and path formatting. Nearly every shared method writes to Log
' outside any Try, so InitialiseLog must run before them. GetCacheKey wraps GetEncryptionKey,
' which reads, creates or decrypts a registry value with the agent certificate, and stores the
' outcome for the rest of the process. GetReturnCode reads back strings in the "code,password"
' shape that FormatReturnString builds.
Imports Fenrirex.Core

Public Class Common
    Public Const DesktopLogonAgentCertFriendlyName As String = "Fenrirex Desktop Logon Agent Cert"
    Public Const ProductName As String = "Fenrirex Windows Desktop Logon Agent"
    ''' <summary>
    ''' Nothing until InitialiseLog runs; any method that calls Log before that fails with a
    ''' NullReferenceException.
    ''' </summary>
    Public Shared Log As Logfile
    ''' <summary>
    ''' Holds the result of GetEncryptionKey for the process lifetime; Nothing means it has not been
    ''' loaded yet.
    ''' </summary>
    Private Shared _cacheKey As String

    Public Shared Sub InitialiseLog()
        ' Guarded by the Nothing check, so repeated calls keep the first logfile instead of
        ' opening another.
        If Log Is Nothing Then Log = Core.Singleton.Instance.GetLogfile("WinDLADirectory-{0}", False)
    End Sub

    Public Shared Function GetCacheKey() As String
        ' Only Nothing triggers a load, so an empty key (clear text mode or a failed load) is also
        ' kept and is not retried on later calls.
        If _cacheKey Is Nothing Then
            _cacheKey = GetEncryptionKey()
        End If
        Return _cacheKey
    End Function

    ''' <summary>
    ''' Reports whether the certificate can be loaded by trying to load it; any exception from
    ''' loading counts as not present.
    ''' </summary>
    Public Shared Function OfflineVaultCertExists() As Boolean
        Log.AddHeader1("OfflineVaultCertExists")

        Dim certExists As Boolean
        Try
            Log.AddText("Getting global settings", True)
            Dim globalSettings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings

            Log.AddText("Loading Desktop Logon Agent Certificate", True)
            Using ac As New AsymmetricCrypto
                ' With no trusted root configured, the certificate is looked up by friendly name;
                ' otherwise it is built from the configured Base64 root chain.
                If String.IsNullOrEmpty(globalSettings.FenrirexServerTrustedRootCertificate) Then
                    Log.AddText("Online Vault Trusted Root Certificate NOT specified", True)
                    ac.FromFriendlyName(DesktopLogonAgentCertFriendlyName)
                Else
                    Log.AddText("Online Vault Trusted Root Certificate IS specified", True)
                    ac.FromBase64RootCertChain(globalSettings.FenrirexServerTrustedRootCertificate)
                End If

                ' Reached only when neither load call threw.
                Log.AddText("Desktop Logon Agent Certificate exists", True)
                certExists = True
            End Using
        Catch ex As Exception
            Log.AddText("Error loading Desktop Logon Agent Certificate: " & ex.Message, True)
            certExists = False
        End Try

        Log.AddText("Returing: " & certExists.ToString, True)
        Log.AddLineBlank()
        Return certExists
    End Function

    ''' <summary>
    ''' Picks the prefix tag for the data type, then scans the attributes in order and returns the
    ''' text after the tag of the first match.
    ''' </summary>
    Public Shared Function GetDataInAttributeTag(ByVal attributes() As String, ByVal LDAPXMLdataType As LDAPdataType) As String
        Log.AddHeader2("GetDataInAttributeTag(String())")
        Log.AddText("Received Values            attributes: {0} items", attributes, True)
        Log.AddText("                      LDAPXMLdataType: " & LDAPXMLdataType.ToString, True)

        Dim xmlHeader As String
        Select Case LDAPXMLdataType
            Case LDAPdataType.GlobalSettings
                xmlHeader = "FenrirexGlobalSettings:"
            Case LDAPdataType.GlobalSettingsProtected
                xmlHeader = "FenrirexGlobalSettingsProtected:"
            Case LDAPdataType.CoreUser
                xmlHeader = "FenrirexCoreUser:"
            Case LDAPdataType.CoreUserProtected
                xmlHeader = "FenrirexCoreUserProtected:"
            Case LDAPdataType.PinGridUser
                xmlHeader = "FenrirexPinGridUser:"
            Case LDAPdataType.PinGridUserProtected
                xmlHeader = "FenrirexPinGridUserProtected:"
            Case LDAPdataType.PinPhraseUser
                xmlHeader = "FenrirexPinPhraseUser:"
            Case LDAPdataType.PinPhraseUserProtected
                xmlHeader = "FenrirexPinPhraseUserProtected:"
            Case LDAPdataType.PinPassUser
                xmlHeader = "FenrirexPinPassUser:"
            Case LDAPdataType.PinPassUserProtected
                xmlHeader = "FenrirexPinPassUserProtected:"
            Case LDAPdataType.FenrirexEnabled
                xmlHeader = "FenrirexEnabled:"
            Case Else
                xmlHeader = String.Empty
        End Select
        Log.AddText("tag: " & xmlHeader, True)

        ' Any exception in the scan is logged and falls through to the empty return, so a caller
        ' sees the same result for a failure as for no match.
        Try
            For Each member As String In attributes
                Log.AddText("entry: " & member, True)
                ' Only the first entry whose text starts with the tag is returned, with the
                ' tag removed. For example, "FenrirexEnabled:1" gives "1". With an empty
                ' header from Case Else, Left returns an empty string, so the first entry
                ' matches and is returned whole.
                If Left(member, xmlHeader.Length) = xmlHeader Then
                    Log.AddText("Tag found, returning without prefix", True)
                    Log.AddLineBlank()
                    Return member.Remove(0, xmlHeader.Length)
                End If
            Next
        Catch ex As Exception
            Log.AddText("Error: " & ex.ToString, True)
        End Try

        ' Empty string means no entry carried the tag.
        Log.AddText("Return Empty String", True)
        Log.AddLineBlank()
        Return String.Empty
    End Function

    ''' <summary>
    ''' This function returns the full Fenrirex XML string contained within the first attribute of the collection
    ''' that matches the tag
    ''' </summary>
    ''' <returns>
    ''' XML string not including headers
    ''' </returns>
    ''' <remarks>
    ''' This function will only return the first attribute value that matched the tag name
    ''' </remarks>
    Public Shared Function GetDataInAttributeTag(ByVal attributes As DirectoryServices.PropertyValueCollection, ByVal LDAPXMLdataType As LDAPdataType) As String
        Log.AddHeader2("GetDataInAttributeTag(PropertyValueCollection)")
        Log.AddText("Received Values            attributes: " & attributes.Count.ToString, True)
        Log.AddText("                      LDAPXMLdataType: " & LDAPXMLdataType.ToString, True)

        ' Sized to Count - 1; an empty collection gives an upper bound of -1, which is a
        ' zero-length array, so the overload returns an empty string.
        Dim attributeEntries(attributes.Count - 1) As String
        Log.AddText("Copy attributes to array", True)
        ' Copying to a plain String array lets both collection overloads share the one scanning
        ' implementation.
        attributes.CopyTo(attributeEntries, 0)

        Log.AddText("Calling GetDataInAttributeTag overload", True)
        Return GetDataInAttributeTag(attributeEntries, LDAPXMLdataType)
    End Function

    ''' <summary>
    ''' This function returns the full Fenrirex XML string contained within the first attribute of the collection
    ''' that matches the tag
    ''' </summary>
    ''' <returns>
    ''' XML string not including headers
    ''' </returns>
    ''' <remarks>
    ''' This function will only return the first attribute value that matched the tag name
    ''' </remarks>
    Public Shared Function GetDataInAttributeTag(ByVal attributes As DirectoryServices.ResultPropertyValueCollection, ByVal LDAPXMLdataType As LDAPdataType) As String
        Log.AddHeader2("GetDataInAttributeTag(ResultPropertyValueCollection)")
        Log.AddText("Received Values            attributes: " & attributes.Count.ToString, True)
        Log.AddText("                      LDAPXMLdataType: " & LDAPXMLdataType.ToString, True)

        ' Same copy as the PropertyValueCollection overload, for search results instead of
        ' directory entry properties.
        Dim attributeEntries(attributes.Count - 1) As String
        Log.AddText("Copy attributes to array", True)
        attributes.CopyTo(attributeEntries, 0)

        Log.AddText("Calling GetDataInAttributeTag overload", True)
        Return GetDataInAttributeTag(attributeEntries, LDAPXMLdataType)
    End Function

    ''' <summary>
    ''' Turns a reply string into a RadiusReturnCodes value. It accepts an XML document or plain
    ''' text of the form "code" or "code,password".
    ''' </summary>
    Public Shared Function GetReturnCode(ByVal code As String) As RadiusReturnCodes
        Log.AddHeader1("GetReturnCode")
        If code Is Nothing Then
            Log.AddText("Received Values            code: NULL", True)
        Else
            If code.Length < 3 Then
                Log.AddText("Received Values            code: " & code, True)
            ElseIf code.Substring(0, 3).Contains(",") Then
                Log.AddText("Received Values            code: " & code.Split(CChar(","))(0) & "," & Logfile.FormatPassword(code.Split(CChar(","))(1), "WinDLA"), True)
            Else
                Log.AddText("Received Values            code: " & code, True)
            End If
        End If

        Dim result As RadiusReturnCodes
        ' Nothing and "" both give Unknown, which is kept apart from UnknownError for unparseable
        ' text.
        If String.IsNullOrEmpty(code) Then
            result = RadiusReturnCodes.Unknown
        Else
            Dim xml As New Xml.XmlDocument
            Dim validXml As Boolean
            ' A parse failure is swallowed on purpose; it only leaves validXml False so the plain
            ' text path is tried.
            Try
                xml.LoadXml(code)
                validXml = True
            Catch ex As Exception

            End Try

            If validXml Then
                ' Reads the second top-level node (index 1), such as the root element that follows
                ' an XML declaration, and converts its text to an integer code.
                result = CType(CInt(xml.ChildNodes.Item(1).InnerText), RadiusReturnCodes)
            Else
                ' Keeps the part before the first comma, e.g. "05,secret" becomes "05", which
                ' parses to 5.
                If code.Contains(",") Then code = code.Split(CChar(","))(0)

                Dim parseResult As Integer

                ' TryParse accepts leading zeros and surrounding white space. CType to the enum
                ' does not check that the number is a defined member.
                If Integer.TryParse(code, parseResult) Then
                    Log.AddText("parseResult: " & parseResult.ToString, True)
                    result = CType(parseResult, RadiusReturnCodes)
                Else
                    Log.AddText("Unable to convert to integer.", True)
                    result = RadiusReturnCodes.UnknownError
                End If
            End If
        End If

        Log.AddText("Returning: " & CStr(CInt(result)), True)
        Log.AddLineBlank()
        Return result
    End Function

    ''' <summary>
    ''' Converts text output from Core New-Pattern to an integer value
    ''' However, this does not return the "new" password
    ''' </summary>
    ''' <param name="pattern">New-Pattern output text string</param>
    Public Shared Function GetComplexityReturnCode(ByVal pattern As String) As ComplexityCheckReturnCodes
        ' The first phrase found wins, so the order of the tests matters. A text containing both
        ' "history" and "successfully" returns HistoryUsed. Matching is case-sensitive.
        Log.AddHeader1("GetComplexityReturnCode")
        Log.AddText("Received Values         pattern: " & pattern, True)

        ' Nothing or empty output maps to DirectorySettingsError rather than to a pattern rule.
        If String.IsNullOrEmpty(pattern) Then
            Log.AddText("pattern is nothing. Return DirectorySettingsError", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.DirectorySettingsError

        ElseIf pattern.Contains("The Pattern has already been changed within") Then
            Log.AddText("GetComplexityReturnCode returning ChangedWithinLastDays", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.ChangedWithinLastDays

        ElseIf pattern.Contains("sequential straight lines") Then
            Log.AddText("GetComplexityReturnCode returning BlockSequentialStraightLines", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.BlockSequentialStraightLines

        ElseIf pattern.Contains("use of the same square more than") Then
            Log.AddText("GetComplexityReturnCode returning RestrictCellRepeatUsage", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.RestrictCellRepeatUsage

        ElseIf pattern.Contains("is shorter than the required minimum length") Then
            Log.AddText("GetComplexityReturnCode returning InvalidLength", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.InvalidLength

        ElseIf pattern.Contains("single plane") Then
            Log.AddText("GetComplexityReturnCode returning BlockSinglePlane", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.BlockSinglePlane

        ElseIf pattern.Contains("sequential linear adjacencies") Then
            Log.AddText("GetComplexityReturnCode returning RestrictSequentialLinearAdjacencies", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.RestrictSequentialLinearAdjacencies

        ElseIf pattern.Contains("history") Then
            Log.AddText("GetComplexityReturnCode returning HistoryUsed", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.HistoryUsed

        ElseIf pattern.Contains("recently been used") Then
            Log.AddText("GetComplexityReturnCode returning HistoryUsed", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.HistoryUsed

        ElseIf pattern.Contains("successfully") Then
            Log.AddText("GetComplexityReturnCode returning Succeeded", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.Succeeded

        Else
            Log.AddText("GetComplexityReturnCode returning AccountRelatedError", True)
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.AccountRelatedError

        End If

    End Function

    ''' <summary>
    ''' Builds the "code,password" string that GetReturnCode parses back.
    ''' </summary>
    Public Shared Function FormatReturnString(ByVal returnCode As RadiusReturnCodes, ByVal password As String) As String
        Log.AddHeader1("FormatReturnString")
        Log.AddText("Received Values      returnCode: " & returnCode.ToString, True)
        Log.AddText("                       password: " & Logfile.FormatPassword(password, "WinDLA"), True)

        Dim nonFaultReturnString = CInt(returnCode).ToString
        ' Single-digit codes get a leading zero, e.g. 5 becomes "05,pw" while 12 stays "12,pw".
        ' This keeps the comma within the first three characters that GetReturnCode checks before
        ' masking. A Nothing password gives "05,".
        If nonFaultReturnString.Length = 1 Then nonFaultReturnString = nonFaultReturnString.PadLeft(2, CChar("0"))
        nonFaultReturnString &= "," & password

        Log.AddText("Done", True)
        Log.AddLineBlank()
        Return nonFaultReturnString
    End Function

    ''' <summary>
    ''' An instance method, unlike the rest of the class. It asks WMI for the named service and maps
    ''' its StartMode text to ServiceStartupStatus.
    ''' </summary>
    Public Function GetServiceStartMode(ByVal ServiceName As String) As ServiceStartupStatus
        Dim objSearcher As Management.ManagementObjectSearcher
        Dim objCol As Management.ManagementObjectCollection
        ' Escapes backslashes and single quotes so the name stays inside the quoted WQL literal; a
        ' Nothing name is queried as an empty name.
        Dim escapedServiceName As String = If(ServiceName, String.Empty).Replace("\", "\\").Replace("'", "\'")

        Try
            objSearcher = New Management.ManagementObjectSearcher(
            ("Select * from Win32_Service where Name = '" & escapedServiceName & "'"))
        Catch ex As Exception
            Throw New Exception("Unable to query local services. (" & Err.Number & "): " & ex.Message)
        End Try

        ' Outside both Try blocks, so a failure while running the query propagates as thrown,
        ' without the wrapping message.
        objCol = objSearcher.Get

        Try
            For Each objService As Management.ManagementObject In objCol
                ' Each returned object is disposed when its block exits, including when a Return
                ' leaves from inside the Select.
                Using objService
                    ' Compared again without regard to case. An unrecognised StartMode, or no
                    ' matching service, leaves the function without a Return, so it yields the
                    ' enum's default value.
                    If objService("Name").ToString.ToUpper = ServiceName.ToUpper Then
                        Select Case objService("StartMode").ToString
                            Case "Boot"
                                Return ServiceStartupStatus.BootLevel
                            Case "System"
                                Return ServiceStartupStatus.StartupLevel
                            Case "Auto"
                                Return ServiceStartupStatus.Automatic
                            Case "Manual"
                                Return ServiceStartupStatus.Manual
                            Case "Disabled"
                                Return ServiceStartupStatus.Disabled
                        End Select
                    End If
                End Using
            Next
        Catch ex As Exception
            Throw New Exception("Unable to access properties of the service """ & ServiceName & """. (" & Err.Number & "): " & ex.Message)
        Finally
            ' Runs on every exit, including returns from inside the loop and the rethrown
            ' exception.
            If objCol IsNot Nothing Then objCol.Dispose()
            objCol = Nothing
            If objSearcher IsNot Nothing Then objSearcher.Dispose()
            objSearcher = Nothing
        End Try
    End Function

#Region "Array Comparisons"

    ''' <summary>
    ''' Two Nothing arrays count as equal and one Nothing array as unequal, while an empty array is
    ''' not equal to Nothing. For example {1,2} and {2,1} give False.
    ''' </summary>
    Public Shared Function IsIntegerArraySame(ByRef Array1() As Integer, ByRef Array2() As Integer) As Boolean
        'Returns true if each Array has
        'the same members in the same positions

        If Array1 Is Nothing Then
            If Array2 Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If Array2 Is Nothing Then Return False
        If Not Array1.Length = Array2.Length Then Return False

        For i = 0 To Array1.Length - 1
            If Not Array1(i) = Array2(i) Then Return False
        Next
        Return True

    End Function

    Public Shared Function IsDateArraySame(ByRef Array1() As DateTime, ByRef Array2() As DateTime) As Boolean
        'Returns true if each Array has
        'the same members in the same positions

        If Array1 Is Nothing Then
            If Array2 Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If Array2 Is Nothing Then Return False
        If Not Array1.Length = Array2.Length Then Return False

        For i = 0 To Array1.Length - 1
            ' Date.Compare compares ticks only, so two values with equal ticks but a different
            ' Kind count as equal.
            If Not Date.Compare(Array1(i), Array2(i)) = 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Compares element by element and recurses where both sides hold arrays. An array on only one
    ''' side makes the arrays unequal.
    ''' </summary>
    Public Shared Function IsNestedArraySame(ByVal Array1() As Object, ByVal Array2() As Object) As Boolean
        If Array1 Is Nothing Then
            If Array2 Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If Array2 Is Nothing Then Return False
        If Not Array1.Length = Array2.Length Then Return False

        For i = 0 To Array1.Length - 1
            If IsArray(Array1(i)) Then
                If IsArray(Array2(i)) Then
                    ' The nested elements must be Object arrays; value-type arrays such as
                    ' Integer() cannot be cast to Object().
                    If Not IsNestedArraySame(CType(Array1(i), Object()), CType(Array2(i), Object())) Then Return False
                Else
                    Return False
                End If
            Else
                If IsArray(Array2(i)) Then
                    Return False
                Else
                    ' A late-bound Visual Basic comparison on Object values, so values of
                    ' different types may be converted before they are compared.
                    If Array1(i) <> Array2(i) Then Return False
                End If
            End If
        Next
        Return True
    End Function
#End Region 'Array Comparisons

#Region "Folder functions"

    ''' <summary>
    ''' "C:\Temp" gives "C:\Temp\", and "C:\Temp\" is returned unchanged. Nothing or an empty string
    ''' gives Nothing, since Len treats Nothing as zero.
    ''' </summary>
    Public Shared Function PathWithSlash(ByVal strPath As String) As String

        If Len(strPath) > 0 Then
            If Right(strPath, 1) = "\" Then
                PathWithSlash = strPath
            Else
                PathWithSlash = strPath & "\"
            End If
        Else
            PathWithSlash = Nothing
        End If

    End Function

#End Region

    ''' <summary>
    ''' Gets the encryption key for the cache database from the registry and decrypts it.
    ''' Importantly, the cache key is only stored in the registry in encrypted form.
    ''' </summary>
    Private Shared Function GetEncryptionKey() As String

        Log.AddHeader2("GetEncryptionKey")

        ' Both the key ciphertext and the clear text switch live under this machine-wide key.
        Dim Registry As New Fenrirex.Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Fenrirex\WinDLA")
        Dim cacheKeyCyphertext As String = String.Empty
        Dim newkey As String = String.Empty
        Dim cacheKey As String = String.Empty

        Log.AddText("Clearing CacheKey", True)

        ' Stays False when the read fails, so an unreadable switch leaves encryption on.
        Dim clearTextCacheEnabled As Boolean = False
        Dim deleteDatabaseAndAttemptReconnect As Boolean
        ' Both reads share one Try. A missing CacheKeyCypher reads as an empty string, so
        ' ClearTextCacheEnabled is still read.
        Try
            Log.AddText("Loading Cache Registry Values", True)
            cacheKeyCyphertext = Convert.ToString(Registry.GetValue("CacheKeyCypher", Microsoft.Win32.RegistryValueKind.String, Nothing))
            clearTextCacheEnabled = CBool(Registry.GetValue("ClearTextCacheEnabled", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            Log.AddText("Load Cache Registry Values done", True)
        Catch ex As Exception
            Log.AddText("Error loading cacheKeyCypher: " & ex.Message, True)
        End Try
        Log.AddText("clearTextCacheEnabled: " & CStr(clearTextCacheEnabled), True)

        ' In clear text mode the key is empty, and GetCacheKey stores that empty value for the
        ' rest of the process.
        If clearTextCacheEnabled = True Then

            Log.AddText("*******************  WARNING: Using clear text Cache Database !!!!  *******************", True)
            cacheKey = String.Empty
        Else

            Log.AddText("cacheKeyCypher: " & cacheKeyCyphertext, True)

            ' With no stored ciphertext, a 32-character random key is made and encrypted with the
            ' agent certificate. The ciphertext is stored so later runs decrypt the same key.
            If String.IsNullOrEmpty(cacheKeyCyphertext) Then

                Log.AddText("Creating new cacheKeyCypher", True)

                newkey = SymmetricCrypto.GetRandomString(32)
                Log.AddText("New key created", True)

                Using ac As New AsymmetricCrypto

                    Try
                        Log.AddText("Loading Desktop Logon Agent Certificate for Encryption: Fenrirex Desktop Logon Agent Cert", True)
                        ac.FromFriendlyName(DesktopLogonAgentCertFriendlyName)

                        Log.AddText("Encrypting new key", True)
                        cacheKeyCyphertext = ac.EncryptString(newkey)
                        Log.AddText("Encryption done", True)
                    Catch ex As Exception
                        ' Clearing both values on failure means no key is used rather than one
                        ' that was never stored.
                        Log.AddText("Error accessing certificate: " & ex.Message, True)
                        cacheKeyCyphertext = String.Empty
                        newkey = String.Empty

                        Log.AddText("Key cleanup done", True)
                    End Try
                End Using

                Log.AddText("cacheKeyCypher: " & cacheKeyCyphertext, True)

                ' Saved only when encryption worked; if saving fails, both values are cleared so
                ' an unsaved key is never used.
                If Not String.IsNullOrEmpty(cacheKeyCyphertext) Then
                    Try
                        Log.AddText("Saving CacheKeyCypher", True)
                        Registry.SetValue("CacheKeyCypher", cacheKeyCyphertext)
                        Log.AddText("Save CacheKeyCypher done", True)
                    Catch ex As Exception
                        Log.AddText("Error saving cacheKeyCypher: " & ex.Message, True)

                        cacheKeyCyphertext = String.Empty
                        newkey = String.Empty

                        Log.AddText("Key cleanup done", True)
                    End Try
                End If
            End If

            ' An empty newkey means either a ciphertext was already stored or generation failed;
            ' in the failed case the ciphertext is empty too, so cacheKey stays empty.
            If String.IsNullOrEmpty(newkey) Then
                Log.AddText("newKey is empty", True)
                If Not String.IsNullOrEmpty(cacheKeyCyphertext) Then

                    ' Decryption uses the same certificate, found by friendly name, that encrypts
                    ' new keys.
                    Using ac As New AsymmetricCrypto

                        Try
                            Log.AddText("Loading Desktop Logon Agent Certificate for Decryption: Fenrirex Desktop Logon Agent Cert", True)
                            ac.FromFriendlyName(DesktopLogonAgentCertFriendlyName)

                            Log.AddText("Reload Certificate From Store", True)
                            ac.ReloadCertificateFromStore()

                            Log.AddText("Decrypting CacheKey", True)
                            cacheKey = ac.DecryptString(cacheKeyCyphertext)
                        Catch ex As Exception
                            Log.AddText("Error Decrypting CacheKey: " & ex.Message, True)

                            Log.AddText("Invalid CacheKey deleted", True)
                            ' Deleting the unreadable ciphertext makes the recursive call below
                            ' take the generate branch and store a fresh key.
                            Registry.DeleteValue("CacheKeyCypher")

                            deleteDatabaseAndAttemptReconnect = True
                        End Try
                    End Using
                End If
            Else
                Log.AddText("Using newKey value", True)
                cacheKey = newkey
            End If
        End If

        ' Recurses once the stored value is gone, so the second pass creates, stores and returns a
        ' new key. The event is logged under ProductName as its source.
        If deleteDatabaseAndAttemptReconnect Then
            EventLog.WriteEntry(ProductName, "An error occurred accessing the encryption key for the cache database. A new encryption key has been generated and the cache database files will be deleted and recreated.", EventLogEntryType.Error, 3859)

            cacheKey = GetEncryptionKey()
        End If

        ' Logs only the length, so the key text itself never reaches the log.
        If String.IsNullOrEmpty(cacheKey) Then
            Log.AddText("CacheKey Length: {empty}", True)
        Else
            Log.AddText("CacheKey Length: " & cacheKey.Length, True)
        End If
        Log.AddLineBlank()

        Return cacheKey
    End Function

End Class
