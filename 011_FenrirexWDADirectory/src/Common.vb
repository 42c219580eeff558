' Shared helpers for a desktop agent's directory component. They keep a lazily created log and
' JSON settings, derive and cache the key for the cache database, load the agent certificate by
' friendly name with older names as fallbacks, and pull tagged values out of directory attribute
' collections. They also turn reply strings into return code enums and back, and compare arrays.
' InitialiseLog must run before any member that logs, because those members write through Log
' without checking it. GetCacheKey runs GetEncryptionKey once and keeps the result. Key creation
' and OfflineVaultCertExists both choose between a root certificate chain taken from global
' settings and LoadCertFromFriendlyName.
Imports Fenrirex.Core
Imports System.DirectoryServices
Imports System.Security.Cryptography
Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json

Public Class Common
    ''' <summary>
    ''' LoadCertFromFriendlyName still tries this name as its last fallback, after the current name
    ''' and the other legacy name have both failed to put a certificate in the store.
    ''' </summary>
    <Obsolete("Legacy 4.0 certificate name. Use WindowsDesktopAgentCertFriendlyName for new code.")>
    Public Const FenrirexDesktopLogonAgentCertFriendlyName As String = "Fenrirex Desktop Logon Agent Cert"
    ''' <summary>
    ''' LoadCertFromFriendlyName tries this name second, only when the current friendly name left no
    ''' certificate in the store.
    ''' </summary>
    <Obsolete("Legacy 4.2 certificate name. Use WindowsDesktopAgentCertFriendlyName for new code.")>
    Public Const FenrirexWindowsDesktopAgentCertFriendlyName As String = "Fenrirex Windows Desktop Agent Cert"

    ''' <summary>
    ''' Current friendly name, and the first one LoadCertFromFriendlyName looks up.
    ''' </summary>
    Public Const WindowsDesktopAgentCertFriendlyName As String = "Windows Desktop Agent Cert"

    ''' <summary>
    ''' Also used as the event log source when GetEncryptionKey reports that the stored key had to
    ''' be replaced.
    ''' </summary>
    Public Const ProductName As String = "Fenrirex Windows Desktop Agent"

    ''' <summary>
    ''' Set only by InitialiseLog, and only while it is still Nothing. The logging members
    ''' dereference it directly, so calling them first throws a NullReferenceException.
    ''' </summary>
    Public Shared Log As Logfile

    ''' <summary>
    ''' Read-only auto-property whose backing field is assigned in InitialiseLog, so it is Nothing
    ''' until that runs. TypeNameHandling.Auto writes type names only where the runtime type differs
    ''' from the declared type.
    ''' </summary>
    Public Shared ReadOnly Property JsonSerializerAddTypeNames As JsonSerializerSettings

    ''' <summary>
    ''' Nothing means the key has not been worked out yet. Any non-Nothing result of
    ''' GetEncryptionKey is kept for the life of the process, including an empty result from the
    ''' clear-text setting or from a failed key setup.
    ''' </summary>
    Private Shared _cacheKey As String

    Public Shared Sub InitialiseLog()
        If Log is Nothing then
            Log = Core.Singleton.Instance.GetLogfile("WDADirectory-{0}", False)
        end if
        ' Unlike Log, these settings are rebuilt on every call and replace the previous instance.
        _JsonSerializerAddTypeNames = New JsonSerializerSettings With {
            .TypeNameHandling = TypeNameHandling.Auto
        }
    End Sub

    ''' <summary>
    ''' The first call does all the registry and certificate work in GetEncryptionKey. Later calls
    ''' return the stored string, so registry changes made afterwards are not seen until the process
    ''' restarts.
    ''' </summary>
    Public Shared Function GetCacheKey() As String
        If _cacheKey is Nothing then
            _cacheKey = GetEncryptionKey
        end if
        Return _cacheKey
    End Function

    ''' <summary>
    ''' Makes base64 text usable in a file name. Split keeps only the text before the first "=",
    ''' which in valid base64 can only be the trailing padding. For example "ab+/cd==" becomes
    ''' "ab+/cd", and after the two replacements "ab-_cd". Nothing as input throws on Split.
    ''' </summary>
    Public Shared function EncodeBase64Certificate(ByVal base64Cert As String) As String
        ' Strip "=" padding
        base64Cert = base64Cert.Split("="c)(0)

        ' Replace invalid file name characters "+/"
        base64Cert = base64Cert.Replace("+"c, "-"c)
        base64Cert = base64Cert.Replace("/"c, "_"c)
        Return base64Cert
    End function

    ''' <summary>
    ''' Only exceptions that escape reach the catch. LoadCertFromFriendlyName catches its own,
    ''' so that branch checks IsCertificateInStore after it returns.
    ''' </summary>
    Public Shared Function OfflineVaultCertExists() As Boolean
        ' Gives True when certificate material can be loaded. If no trusted root is configured,
        ' the agent certificate must be found in the store under one of the friendly names. If a
        ' root is configured, FromBase64RootCertChain only has to finish without throwing. Any
        ' exception, including one from GetGlobalSettings, is turned into False.
        Log.AddHeader1("OfflineVaultCertExists")

        Dim exists As Boolean
        Try
            Log.AddText("Getting global settings", true, "OfflineVaultCertExists")
            Dim globalSettings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings()
            Log.AddText("Loading Windows Desktop Agent Certificate", true, "OfflineVaultCertExists")
            ' Using disposes the crypto object before the result is logged, whichever branch ran.
            Using ac As New AsymmetricCrypto
                If string.IsNullOrEmpty(globalSettings.FenrirexServerTrustedRootCertificate) Then
                    log.AddText("Online Vault Trusted Root Certificate NOT specified", true, "OfflineVaultCertExists")
                    LoadCertFromFriendlyName(ac)
                    If Not ac.IsCertificateInStore Then Throw New Exception("Windows Desktop Agent Certificate not found in store")
                Else
                    log.AddText("Online Vault Trusted Root Certificate IS specified", true, "OfflineVaultCertExists")
                    ' This branch makes no IsCertificateInStore check, so success here only means
                    ' the chain was accepted without an exception.
                    ac.FromBase64RootCertChain(globalSettings.FenrirexServerTrustedRootCertificate)
                End If
                Log.AddText("Windows Desktop Agent Certificate exists", true, "OfflineVaultCertExists")
                exists = true
            End Using
        Catch ex As Exception
            Log.AddText($"Error loading Windows Desktop Agent Certificate: {ex.Message}", true, "OfflineVaultCertExists")
            exists = False
        End Try
        Log.AddText("Returing: " & exists.ToString, true, "OfflineVaultCertExists")
        Log.AddLineBlank()
        Return exists
    End Function

    ''' <summary>
    '''  Searches the attributes array for specified LDAPdataType tag.
    ''' </summary>
    ''' <param name="attributes"></param>
    ''' <param name="LDAPXMLdataType"></param>
    ''' <returns>Returns the datatype tag found in the attributes array</returns>
    ''' <remarks>The tag is removed from the data then returned</remarks>
    Public Shared Function GetDataInAttributeTag(ByVal attributes As String(), ByVal LDAPXMLdataType As LDAPdataType) As String
        ' The first entry that starts with the tag wins, and later duplicates are ignored. An
        ' unlisted data type gives an empty tag, which matches the first entry and returns it
        ' whole. For example, "FenrirexEnabled:True" with FenrirexEnabled returns "True".
        Log.AddHeader2("GetDataInAttributeTag(String())")

        ' Logging happens before the Try, so a failure here is not caught by the handler below.
        Log.AddText("Received Values            attributes: {0} items", attributes, True, "GetDataInAttributeTag")
        Log.AddText("                      LDAPXMLdataType: " & LDAPXMLdataType.ToString, True, "GetDataInAttributeTag")

        Dim tag As String
        ' Each tag keeps its trailing colon, which stops a shorter tag from matching a longer one.
        ' With the CoreUser tag, an entry for CoreUserProtected does not match, because its next
        ' character is "P" and not the colon.
        Select Case LDAPXMLdataType
            Case LDAPdataType.GlobalSettings
                tag = "FenrirexGlobalSettings:"
            Case LDAPdataType.GlobalSettingsProtected
                tag = "FenrirexGlobalSettingsProtected:"
            Case LDAPdataType.CoreUser
                tag = "FenrirexCoreUser:"
            Case LDAPdataType.CoreUserProtected
                tag = "FenrirexCoreUserProtected:"
            Case LDAPdataType.PinGridUser
                tag = "FenrirexPinGridUser:"
            Case LDAPdataType.PinGridUserProtected
                tag = "FenrirexPinGridUserProtected:"
            Case LDAPdataType.PinPhraseUser
                tag = "FenrirexPinPhraseUser:"
            Case LDAPdataType.PinPhraseUserProtected
                tag = "FenrirexPinPhraseUserProtected:"
            Case LDAPdataType.PinPassUser
                tag = "FenrirexPinPassUser:"
            Case LDAPdataType.PinPassUserProtected
                tag = "FenrirexPinPassUserProtected:"
            Case LDAPdataType.FenrirexEnabled
                tag = "FenrirexEnabled:"
            Case Else
                tag = String.Empty
        End Select
        Log.AddText("tag: " & tag, True, "GetDataInAttributeTag")

        ' An exception in the loop is logged and treated like no match. For example, For Each over
        ' a Nothing array throws a NullReferenceException.
        Try
            For Each entry As String In attributes
                Log.AddText("entry: " & entry, True, "GetDataInAttributeTag")

                ' Left returns the whole entry when it is shorter than the tag, so short entries
                ' simply fail to match. With the empty tag from Case Else, a Nothing entry also
                ' matches, and Remove then throws into the Catch.
                If Left(entry, tag.Length) = tag Then
                    Log.AddText("Tag found, returning without prefix", True, "GetDataInAttributeTag")
                    Log.AddLineBlank()

                    ' Only the prefix is removed, so any later colons stay in the value: data
                    ' "a:b" after the tag comes back as "a:b".
                    Return entry.Remove(0, tag.Length)
                End If
            Next
        Catch ex As Exception
            Log.AddText("Error: " & ex.ToString, True, "GetDataInAttributeTag")
        End Try

        ' Reached when nothing matched or the search threw. Callers cannot tell this from a
        ' matching entry whose data after the tag is empty.
        Log.AddText("Return Empty String", True, "GetDataInAttributeTag")
        Log.AddLineBlank()
        Return String.Empty
    End Function

    ''' <summary>
    ''' Searches the attributes array for specified LDAPdataType tag.
    ''' </summary>
    ''' <param name="attributes"></param>
    ''' <param name="LDAPXMLdataType"></param>
    ''' <returns>Returns the datatype tag found in the attributes array</returns>
    ''' <remarks>The tag is removed from the data then returned</remarks>
    Public Shared Function GetDataInAttributeTag(ByVal attributes As PropertyValueCollection, ByVal LDAPXMLdataType As LDAPdataType) As String
        ' Copies the directory values into a string array and hands the search to the String()
        ' overload.
        Log.AddHeader2("GetDataInAttributeTag(PropertyValueCollection)")

        Log.AddText("Received Values            attributes: " & attributes.Count.ToString, True, "GetDataInAttributeTag")
        Log.AddText("                      LDAPXMLdataType: " & LDAPXMLdataType.ToString, True, "GetDataInAttributeTag")

        ' The VB array bound is an upper index, so the length equals Count. A Count of 0 gives
        ' bound -1, an empty array, and an empty result from the search.
        Dim rawAttributes(attributes.Count - 1) As String
        Log.AddText("Copy attributes to array", True, "GetDataInAttributeTag")
        ' The copy runs outside any Try, so values that cannot be stored in a String array make
        ' this overload throw instead of returning empty.
        attributes.CopyTo(rawAttributes, 0)

        Log.AddText("Calling GetDataInAttributeTag overload", True, "GetDataInAttributeTag")
        Return GetDataInAttributeTag(rawAttributes, LDAPXMLdataType)
    End Function

    ''' <summary>
    '''  Searches the attributes array for specified LDAPdataType tag.
    ''' </summary>
    ''' <param name="attributes"></param>
    ''' <param name="LDAPXMLdataType"></param>
    ''' <returns>Returns the datatype tag found in the attributes array</returns>
    ''' <remarks>The tag is removed from the data then returned</remarks>
    Public Shared Function GetDataInAttributeTag(ByVal attributes As ResultPropertyValueCollection, ByVal LDAPXMLdataType As LDAPdataType) As String
        ' Same copy-and-delegate path as the PropertyValueCollection overload, for values that
        ' come from a directory search result.
        Log.AddHeader2("GetDataInAttributeTag(ResultPropertyValueCollection)")

        Log.AddText("Received Values            attributes: " & attributes.Count.ToString, True, "GetDataInAttributeTag")
        Log.AddText("                      LDAPXMLdataType: " & LDAPXMLdataType.ToString, True, "GetDataInAttributeTag")

        ' Length equals Count here as well. An empty collection reaches the search as an empty
        ' array and gives an empty string.
        Dim rawAttributes(attributes.Count - 1) As String
        Log.AddText("Copy attributes to array", True, "GetDataInAttributeTag")
        attributes.CopyTo(rawAttributes, 0)

        Log.AddText("Calling GetDataInAttributeTag overload", True, "GetDataInAttributeTag")
        Return GetDataInAttributeTag(rawAttributes, LDAPXMLdataType)
    End Function

    ''' <summary>
    '''     Creates return code from an incoming code
    ''' </summary>
    ''' <param name="code"></param>
    ''' <returns>Returns created return code</returns>
    ''' <remarks>Used in all the logon procedures as a means of returning data to the Logon Provider</remarks>
    Public Shared Function GetReturnCode(ByVal code As String) As LogonReturnCodes
        ' Accepts either an XML reply or a legacy "code,password" string and returns the numeric
        ' code as the enum.
        Log.AddHeader1("GetReturnCode")

        If code Is Nothing Then
            Log.AddText("Received Values            code: NULL", True, "GetReturnCode")
        ElseIf code.Length < 3 Then
            Log.AddText("Received Values            code: " & code, True, "GetReturnCode")
        Else
            ' A comma in the first three characters marks the "NN,password" shape made by
            ' FormatReturnString. Only the part after the comma is passed through FormatPassword
            ' before logging.
            If code.Substring(0, 3).Contains(",") Then
                ' Split(1) is only the second field, so any text after a further comma is left out
                ' of the log. The value that gets parsed is not affected.
                Log.AddText("Received Values            code: " & code.Split(","c)(0) & "," & Logfile.FormatPassword(code.Split(","c)(1), "Windows Desktop Agent"), True, "GetReturnCode")
            Else
                Log.AddText("Received Values            code: " & code, True, "GetReturnCode")
            End If
        End If

        Dim returnCode As LogonReturnCodes
        ' Both Nothing and empty give NoMatch, not SystemError.
        If String.IsNullOrEmpty(code) Then
            returnCode = LogonReturnCodes.NoMatch
        Else
            ' New 2.0 code has XML
            Dim document As XmlDocument = New XmlDocument
            ' Defaults to False. A LoadXml failure is swallowed, so any text that is not XML goes
            ' on to the legacy parse.
            Dim isXml As Boolean
            Try
                document.LoadXml(code)
                isXml = True
            Catch e As Exception
            End Try

            If isXml Then
                ' The code is read from the document's second child node, as when an XML
                ' declaration comes before the root element. For example, a declaration followed
                ' by a root containing 3 gives 3. CInt on non-numeric text throws, and nothing
                ' here catches it.
                returnCode = CInt(document.ChildNodes(1).InnerText)
            Else
                ' Old 1.0 code
                If code.Contains(",") Then
                    ' "05,secret" becomes "05", which TryParse reads as 5.
                    code = code.Split(","c)(0)
                End If

                Dim parseResult As Integer
                If Integer.TryParse(code, parseResult) Then
                    Log.AddText("parseResult: " & parseResult.ToString, True, "GetReturnCode")
                    ' The integer is assigned to the enum without checking it, so a number with no
                    ' matching member is returned as it is.
                    returnCode = parseResult
                Else
                    Log.AddText("Unable to convert to integer.", True, "GetReturnCode")
                    ' Text that is neither XML nor an integer, such as "abc", maps to SystemError.
                    returnCode = LogonReturnCodes.SystemError
                End If
            End If
        End If
        Log.AddText("Returning: " & CInt(returnCode), True, "GetReturnCode")
        Log.AddLineBlank()
        Return returnCode
    End Function

    ''' <summary>
    '''     Creates push return code from an incoming code
    ''' </summary>
    ''' <param name="code"></param>
    ''' <returns>Returns created return code</returns>
    ''' <remarks>Used in all the logon procedures as a means of returning data to the Logon Provider</remarks>
    Public Shared Function GetPushReturnCode(ByVal code As String) As PushLogonReturnCodes
        ' Parses the reply exactly as GetReturnCode does, with different results for the empty and
        ' unparsable cases.
        Log.AddHeader1("GetPushReturnCode")

        If code Is Nothing Then
            Log.AddText("Received Values            code: NULL", True, "GetPushReturnCode")
        ElseIf code.Length < 3 Then
            Log.AddText("Received Values            code: " & code, True, "GetPushReturnCode")
        Else
            If code.Substring(0, 3).Contains(",") Then
                Log.AddText("Received Values            code: " & code.Split(","c)(0) & "," & Logfile.FormatPassword(code.Split(","c)(1), "Windows Desktop Agent"), True, "GetPushReturnCode")
            Else
                Log.AddText("Received Values            code: " & code, True, "GetPushReturnCode")
            End If
        End If

        ' The working variable is a LogonReturnCodes and is converted to PushLogonReturnCodes only
        ' on return, by number. The push code returned is whichever push member has the same
        ' number as the logon member chosen below.
        Dim returnCode As LogonReturnCodes
        If String.IsNullOrEmpty(code) Then
            ' Empty or Nothing gives the number of LogonReturnCodes.SystemError, whereas
            ' GetReturnCode gives NoMatch in this case.
            returnCode = LogonReturnCodes.SystemError
        Else
            ' New 2.0 code has XML
            Dim document As New XmlDocument
            Dim isXml As Boolean

            Try
                document.LoadXml(code)
                isXml = True
            Catch e As Exception
            End Try
            If isXml Then
                returnCode = CInt(document.ChildNodes(1).InnerText)
            Else
                ' Old 1.0 code
                If code.Contains(",") Then
                    code = code.Split(","c)(0)
                End If

                Dim parseResult As Integer
                If Integer.TryParse(code, parseResult) Then
                    Log.AddText("parseResult: " & parseResult.ToString, True, "GetPushReturnCode")
                    returnCode = parseResult
                Else
                    Log.AddText("Unable to convert to integer.", True, "GetPushReturnCode")
                    ' The fallback for text that cannot be parsed is the number of
                    ' LogonReturnCodes.UserNotRegistered, read as a push code.
                    returnCode = LogonReturnCodes.UserNotRegistered
                End If
            End If
        End If
        Log.AddText("Returning: " & CInt(returnCode), True, "GetPushReturnCode")
        Log.AddLineBlank()
        Return returnCode
    End Function

    ''' <summary>
    ''' Reads six values, each from the first element with that tag name anywhere in the document.
    ''' Invalid XML or a missing element throws to the caller, because nothing here catches it.
    ''' </summary>
    Public Shared Function GetPairKeyParameters(ByVal xml As String) As PairKeyParameters
        Log.AddHeader1("GetPairKeyParameters")
        Log.AddText($"Received Values         xml: {xml}", True, "GetPairKeyParameters")

        Dim value As New PairKeyParameters
        Dim document As New XmlDocument
        document.LoadXml(xml)
        value.MessageId = document.GetElementsByTagName("MessageId")(0).InnerText
        value.Domain = document.GetElementsByTagName("Domain")(0).InnerText
        value.ParamP = document.GetElementsByTagName("ParamP")(0).InnerText
        value.ParamG = document.GetElementsByTagName("ParamG")(0).InnerText
        value.ParamK = document.GetElementsByTagName("ParamK")(0).InnerText
        value.BaseUrl = document.GetElementsByTagName("BaseUrl")(0).InnerText
        Log.AddText($"Returning PairKeyParameters: {value}", True, "GetPairKeyParameters")
        Return value
    End Function

    ''' <summary>
    ''' Maps the message text to a code by case-sensitive substring checks in a fixed order, and the
    ''' first check that matches wins. A message containing both "history" and "successfully" gives
    ''' HistoryUsed.
    ''' </summary>
    Public Shared Function GetComplexityReturnCode(ByVal pattern As String) As ComplexityCheckReturnCodes
        'Read password complexity result
        Log.AddHeader1("GetComplexityReturnCode")
        Log.AddText("Received Values         pattern: " & pattern, True, "GetComplexityReturnCode")

        ' Nothing or empty text is treated as a directory settings problem, not as success.
        If String.IsNullOrEmpty(pattern) Then
            Log.AddText("pattern is nothing. Return DirectorySettingsError", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.DirectorySettingsError
        ElseIf pattern.Contains("The Pattern has already been changed within") Then
            Log.AddText("GetComplexityReturnCode returning ChangedWithinLastDays", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.ChangedWithinLastDays
        ElseIf pattern.Contains("sequential straight lines") Then
            Log.AddText("GetComplexityReturnCode returning BlockSequentialStraightLines", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.BlockSequentialStraightLines
        ElseIf pattern.Contains("use of the same square more than") Then
            Log.AddText("GetComplexityReturnCode returning RestrictCellRepeatUsage", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.RestrictCellRepeatUsage
        ElseIf pattern.Contains("is shorter than the required minimum length") Then
            Log.AddText("GetComplexityReturnCode returning InvalidLength", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.InvalidLength
        ElseIf pattern.Contains("single plane") Then
            Log.AddText("GetComplexityReturnCode returning BlockSinglePlane", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.BlockSinglePlane
        ElseIf pattern.Contains("sequential linear adjacencies") Then
            Log.AddText("GetComplexityReturnCode returning RestrictSequentialLinearAdjacencies", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.RestrictSequentialLinearAdjacencies
        ElseIf pattern.Contains("history") Then
            Log.AddText("GetComplexityReturnCode returning HistoryUsed", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.HistoryUsed
        ElseIf pattern.Contains("recently been used") Then
            Log.AddText("GetComplexityReturnCode returning HistoryUsed", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.HistoryUsed
        ElseIf pattern.Contains("successfully") Then
            Log.AddText("GetComplexityReturnCode returning Succeeded", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.Succeeded
        Else
            Log.AddText("GetComplexityReturnCode returning AccountRelatedError", True, "GetComplexityReturnCode")
            Log.AddLineBlank()
            Return ComplexityCheckReturnCodes.AccountRelatedError
        End If
    End Function

    ''' <summary>
    ''' Builds the "NN,password" string that GetReturnCode's comma split and log masking expect. A
    ''' single digit is padded, so 5 gives "05,pw" and 12 gives "12,pw". A negative value such as -1
    ''' is already two characters long and is left as it is.
    ''' </summary>
    Public Shared Function FormatReturnString(ByVal returnCode As LogonReturnCodes, ByVal password As String) As String
        Log.AddHeader1("FormatReturnString")

        Log.AddText("Received Values      returnCode: " & returnCode.ToString, True, "FormatReturnString")
        Log.AddText("                       password: " & Logfile.FormatPassword(password, "Windows Desktop Agent"), True, "FormatReturnString")

        Dim formattedString As String = CInt(returnCode).ToString
        If formattedString.Length = 1 Then
            formattedString = formattedString.PadLeft(2, "0"c)
        End If
        ' A Nothing password joins as empty text, so code 5 gives "05,".
        formattedString = formattedString & "," & password
        Log.AddText("Done", True, "FormatReturnString")
        Log.AddLineBlank()
        Return formattedString
    End Function

    ''' <summary>
    ''' Same layout as the LogonReturnCodes overload, for push codes.
    ''' </summary>
    Public Shared Function FormatReturnString(ByVal returnCode As PushLogonReturnCodes, ByVal password As String) As String
        Log.AddHeader1("FormatReturnString")

        Log.AddText("Received Values      returnCode: " & returnCode.ToString, True, "FormatReturnString")
        Log.AddText("                       password: " & Logfile.FormatPassword(password, "Windows Desktop Agent"), True, "FormatReturnString")

        Dim formattedString As String = CInt(returnCode).ToString
        If formattedString.Length = 1 Then
            formattedString = formattedString.PadLeft(2, "0"c)
        End If
        formattedString = formattedString & "," & password
        Log.AddText("Done", True, "FormatReturnString")
        Log.AddLineBlank()
        Return formattedString
    End Function

    ''' <summary>
    ''' Instance method, unlike the rest of the class, so a Common instance is needed to call it.
    ''' </summary>
    Public Function GetServiceStartMode(ByVal ServiceName As String) As ServiceStartupStatus
        Dim ServiceController As System.ServiceProcess.ServiceController = Nothing

        Try
            ServiceController = New System.ServiceProcess.ServiceController(ServiceName)

            Select Case ServiceController.StartType
                Case ServiceProcess.ServiceStartMode.Automatic
                    Return ServiceStartupStatus.Automatic

                Case ServiceProcess.ServiceStartMode.Boot
                    Return ServiceStartupStatus.Boot

                Case ServiceProcess.ServiceStartMode.Disabled
                    Return ServiceStartupStatus.Disabled

                Case ServiceProcess.ServiceStartMode.Manual
                    Return ServiceStartupStatus.Manual

                Case ServiceProcess.ServiceStartMode.System
                    Return ServiceStartupStatus.System
            End Select
        Catch ex As Exception
            ' Wraps any failure, such as a missing service, in a new exception that carries the
            ' service name, Err.Number and the original message text.
            Throw New Exception("Unable to access properties of the service """ & ServiceName & """. (" & Err.Number & "): " & ex.Message)
        Finally
            ' Runs after a Return inside a Case as well as after an exception, so the controller
            ' is always closed.
            If Not ServiceController Is Nothing Then
                ServiceController.Close()
                ServiceController = Nothing
            End If
        End Try

        ' Reached only when StartType matches none of the listed cases.
        Return ServiceStartupStatus.Disabled
    End Function

    ''' <summary>
    ''' Two Nothing arrays count as equal. One Nothing and one empty array do not. {1,2} against
    ''' {1,3} gives False at index 1.
    ''' </summary>
    Public Shared Function IsIntegerArraySame(ByRef Array1() As Integer, ByRef Array2() As Integer) As Boolean
        If Array1 Is Nothing Then
            If Array2 Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If Array2 Is Nothing Then Return False
        If Array1.Length <> Array2.Length Then Return False

        For index As Integer = 0 To Array1.Length - 1
            If Array1(index) <> Array2(index) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same Nothing and length rules as the integer version. Date.Compare compares ticks only, so
    ''' equal ticks with different DateTimeKind count as equal.
    ''' </summary>
    Public Shared Function IsDateArraySame(ByRef Array1() As Date, ByRef Array2() As Date) As Boolean
        If Array1 Is Nothing Then
            If Array2 Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If Array2 Is Nothing Then Return False
        If Array1.Length <> Array2.Length Then Return False

        For index As Integer = 0 To Array1.Length - 1
            If Date.Compare(Array1(index), Array2(index)) <> 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Walks both arrays in step and recurses into elements that are arrays. An array in one
    ''' position and a non-array in the other gives False.
    ''' </summary>
    Public Shared Function IsNestedArraySame(Array1() As Object, Array2() As Object) As Boolean
        If Array1 Is Nothing Then
            If Array2 Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If Array2 Is Nothing Then Return False
        If Array1.Length <> Array2.Length Then Return False

        For index As Integer = 0 To Array1.Length - 1
            If IsArray(Array1(index)) Then
                If IsArray(Array2(index)) Then
                    If Not IsNestedArraySame(Array1(index), Array2(index)) Then Return False
                Else
                    Return False
                End If
            Else
                If IsArray(Array2(index)) Then Return False
                ' Object operands make this a late-bound comparison, so values of different
                ' numeric types such as 1 and 1.0 count as equal.
                If Array1(index) <> Array2(index) Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    '''  Will add "\" if currently not there
    ''' </summary>
    ''' <param name="strPath"></param>
    ''' <returns>The path with a trailing "\"</returns>
    ''' <remarks></remarks>
    Public Shared Function PathWithSlash(ByVal strPath As String) As String
        ' Len treats Nothing as length 0, so Nothing or empty input returns Nothing. "C:\Temp"
        ' gives "C:\Temp\", and "C:\Temp\" is returned unchanged. The result is set by assigning
        ' to the function name.
        If Len(strPath) > 0 Then
            If Right$(strPath, 1) = "\" Then
                PathWithSlash = strPath
            Else
                PathWithSlash = strPath & "\"
            End If
        Else
            PathWithSlash = Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns the key for the cache database. It is empty when clear-text caching is set or the
    ''' key cannot be set up. Otherwise it is decrypted from the stored cipher, or, when none is
    ''' stored, freshly generated, encrypted with the agent certificate and saved. A stored cipher
    ''' that fails to decrypt is deleted and the method calls itself once to make a new one.
    ''' </summary>
    Private Shared Function GetEncryptionKey() As String
        Dim clearTextCacheEnabled As Boolean
        Dim recreateDatabasesRequired As Boolean
        Log.AddHeader2("GetEncryptionKey")

        Dim fenrirexSettings As New Registry("HKEY_LOCAL_MACHINE\SOFTWARE\Fenrirex\Windows Desktop Agent")
        Dim cacheKeyCypher As String = String.Empty
        Dim newKey As String = String.Empty
        Dim decryptedKey As String = String.Empty

        Log.AddText("Getting global settings", true, "GetEncryptionKey")
        ' Called outside any Try, so a failure here goes up to GetCacheKey's caller.
        Dim globalSettings As DLAGlobalSettings = Singleton.Instance.GetGlobalSettings()

        Try
            Log.AddText("Loading Cache Registry Values", true, "GetEncryptionKey")
            ' Both values share one Try. ClearTextCacheEnabled is read first, so it is kept
            ' even if reading CacheKeyCypher throws (for example ToString on a missing value).
            clearTextCacheEnabled = CBool(fenrirexSettings.GetValue("ClearTextCacheEnabled", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
            cacheKeyCypher = fenrirexSettings.GetValue("CacheKeyCypher", Microsoft.Win32.RegistryValueKind.String, Nothing).ToString()
            Log.AddText("Load Cache Registry Values done", true, "GetEncryptionKey")
        Catch ex As Exception
            Log.AddText($"Error loading cacheKeyCypher: {ex.Message}", true, "GetEncryptionKey")
        End Try
        Log.AddText($"clearTextCacheEnabled: {clearTextCacheEnabled}", true, "GetEncryptionKey")

        ' With clear-text caching set, no certificate is touched and the stored cipher is ignored.
        If clearTextCacheEnabled Then
            Log.AddText("*******************  WARNING: Using clear text Cache Database !!!!  *******************", true, "GetEncryptionKey")
            decryptedKey = String.Empty
        Else
            Log.AddText($"cacheKeyCypher: {cacheKeyCypher}", true, "GetEncryptionKey")
            ' No stored cipher, or one that could not be read, leads to creating a new key.
            If String.IsNullOrEmpty(cacheKeyCypher) Then
                Log.AddText("Creating new cacheKeyCypher", true, "GetEncryptionKey")
                ' generate new key
                newKey = SymmetricCrypto.GetRandomString(32)
                Log.AddText("New key created", true, "GetEncryptionKey")

                ' encrypt it to cacheKeyCypher
                Using ac As New AsymmetricCrypto
                    ' Picks the certificate the same way OfflineVaultCertExists does. Any failure
                    ' while loading or encrypting clears both values, so the method ends with an
                    ' empty key and nothing saved.
                    Try
                        If string.IsNullOrEmpty(globalSettings.FenrirexServerTrustedRootCertificate) Then
                            LoadCertFromFriendlyName(ac)
                        Else
                            log.AddText("Online Vault Trusted Root Certificate IS specified", true, "GetEncryptionKey")
                            ac.FromBase64RootCertChain(globalSettings.FenrirexServerTrustedRootCertificate)
                        End If
                        log.AddText("Encrypting new key", true, "GetEncryptionKey")
                        cacheKeyCypher = ac.EncryptString(newKey)
                        Log.AddText("Encryption done", true, "GetEncryptionKey")
                    Catch ex As Exception
                        log.AddText($"Error accessing certificate: {ex.Message}", true, "GetEncryptionKey")
                        cacheKeyCypher = String.Empty
                        newKey = string.Empty
                        Log.AddText("Key cleanup done", true, "GetEncryptionKey")
                    End Try
                End Using

                log.AddText($"cacheKeyCypher: {cacheKeyCypher}", true, "GetEncryptionKey")
                ' The new key is saved only after encryption succeeded. A failed save clears both
                ' values, so a key is used only once its encrypted form is stored.
                If Not String.IsNullOrEmpty(cacheKeyCypher) Then
                    Try
                        Log.AddText("Saving CacheKeyCypher", true, "GetEncryptionKey")
                        fenrirexSettings.SetValue("CacheKeyCypher", cacheKeyCypher)
                        Log.AddText("Save CacheKeyCypher done", true, "GetEncryptionKey")
                    Catch ex As Exception
                        Log.AddText($"Error saving cacheKeyCypher: {ex.Message}", true, "GetEncryptionKey")
                        cacheKeyCypher = String.Empty
                        newKey = String.Empty
                        Log.AddText("Key cleanup done", true, "GetEncryptionKey")
                    End Try
                End If
            End If

            ' newKey is empty either because a stored cipher was read, or because key creation
            ' failed. In the second case cacheKeyCypher is empty too, so no decryption is tried.
            If String.IsNullOrEmpty(newKey) Then
                log.AddText("newKey is empty", true, "GetEncryptionKey")
                If Not String.IsNullOrEmpty(cacheKeyCypher) Then
                    ' decrypt cacheKeyCypher
                    Using ac As New AsymmetricCrypto
                        Try
                            If string.IsNullOrEmpty(globalSettings.FenrirexServerTrustedRootCertificate) Then
                                LoadCertFromFriendlyName(ac)
                            Else
                                log.AddText("Online Vault Trusted Root Certificate IS specified", true, "GetEncryptionKey")
                                ac.FromBase64RootCertChain(globalSettings.FenrirexServerTrustedRootCertificate)
                            End If
                            Log.AddText("Reload Certificate From Store", true, "GetEncryptionKey")
                            ac.ReloadCertificateFromStore()
                            Log.AddText("Decrypting CacheKey", true, "GetEncryptionKey")
                            decryptedKey = ac.DecryptString(cacheKeyCypher)
                        Catch ex As Exception
                            log.AddText($"Error Decrypting CacheKey: {ex.Message}", true, "GetEncryptionKey")
                            log.AddText("Invalid CacheKey deleted", true, "GetEncryptionKey")
                            ' Any decrypt or certificate failure deletes the stored cipher and
                            ' sets the flag that triggers the rebuild below.
                            fenrirexSettings.DeleteValue("CacheKeyCypher")
                            recreateDatabasesRequired = true
                        End Try
                    End Using
                End If
            Else
                ' we generated a new key and just need to use it
                Log.AddText("Using newKey value", true, "GetEncryptionKey")
                decryptedKey = newKey
            End If
        End If

        ' The cipher has just been deleted, so the nested call finds none and takes the new-key
        ' path. That path never sets this flag, which keeps the recursion one level deep.
        If recreateDatabasesRequired Then
            EventLog.WriteEntry(Common.ProductName, "An error occurred accessing the encryption key for the cache database. A new encryption key has been generated and the cache database files will be deleted and recreated.",
                                EventLogEntryType.Error, 3859)
            decryptedKey = GetEncryptionKey()
        End If
        ' Only the key length is logged, never the key itself.
        If String.IsNullOrEmpty(decryptedKey) Then
            Log.AddText("CacheKey Length: {empty}", true, "GetEncryptionKey")
        Else
            Log.AddText("CacheKey Length: " & decryptedKey.Length, True, "GetEncryptionKey")
        End If
        Log.AddLineBlank()
        Return decryptedKey
    End Function

    ''' <summary>
    ''' Tries the current friendly name, then the two legacy names, each only when the earlier
    ''' attempt left no certificate in the store. Load errors are logged and swallowed, so callers
    ''' must check IsCertificateInStore themselves, as OfflineVaultCertExists does.
    ''' </summary>
    Public Shared Sub LoadCertFromFriendlyName(ac as AsymmetricCrypto)
        Try
            ac.FromFriendlyName(WindowsDesktopAgentCertFriendlyName)
        Catch ex As Exception
            Log.AddText($"Error loading certificate: {ex.Message}", True, "LoadCertFromFriendlyName")
        End Try
        If (Not ac.IsCertificateInStore) Then
            ' Try legacy 4.2 name
            Log.AddText("Certificate is not instore. Trying legacy 4.2 certificate.", True,
                "LoadCertFromFriendlyName")
            Try
                ac.FromFriendlyName(FenrirexWindowsDesktopAgentCertFriendlyName)
            Catch ex As Exception
                Log.AddText($"Error loading legacy 4.2 certificate: {ex.Message}", True,
                    "LoadCertFromFriendlyName")
            End Try
        End If
        If (Not ac.IsCertificateInStore) Then
            ' Try legacy 4.0 name
            Log.AddText("Certificate is not instore. Trying legacy 4.0 certificate.", True,
                "LoadCertFromFriendlyName")
            Try
                ac.FromFriendlyName(FenrirexDesktopLogonAgentCertFriendlyName)
            Catch ex As Exception
                Log.AddText($"Error loading legacy 4.0 certificate: {ex.Message}", True,
                    "LoadCertFromFriendlyName")
            End Try
        End If
    End Sub
End Class
