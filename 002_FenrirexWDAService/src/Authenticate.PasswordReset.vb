' Sends password-reset and password-policy requests to the authentication server and turns each
' reply into a value the caller can use. Each shared method takes the AuthenticationServerManager
' from the directory singleton, then makes one POST or GET to a named server endpoint. It checks
' ServerResponse.Success and, where it needs one, reads the payload with ParseResult. The two
' policy methods parse a "key:value,key:value" payload into a dictionary. Failures and exceptions
' are logged and become False, Nothing or CommunicationError, so callers must check those values
' rather than catch exceptions.
Imports Fenrirex.Core
Partial Public NotInheritable Class Authenticate


    ''' <summary>
    ''' Reports only whether the server accepted the POST: resp.Success is returned as is, and the
    ''' response payload is never parsed. Any exception, including one from getting the manager,
    ''' gives False.
    ''' </summary>
    Public Shared Async Function ResetADPassword(accountName As String, resetCode As String, newPassword As String) As Task(Of Boolean)

        Dim success As Boolean

        Log.AddHeader2("ResetADPassword")
        ' Only the account name is logged here; the reset code and new password stay out of the
        ' log.
        Log.AddText("                         accountName: " & accountName, True, "ResetADPassword")

        Try

            Log.AddText("Getting Authentication Server Manager from Singleton.", True, "ResetADPassword")
            Dim authenticationServerMgr As AuthenticationServerManager = Directory.Singleton.Instance.GetAuthenticationServerManager()

            ' These dictionary keys are the form field names the ResetADpassword endpoint
            ' receives, so renaming one changes what the server gets.
            Dim parms As New Dictionary(Of String, String) From {
                {"accountName", accountName},
                {"resetCode", resetCode},
                {"newADPassword", newPassword}
            }

            Log.AddText("Calling PostDataToServerAsync(ResetADpassword)", True, "ResetADPassword")

            Dim resp As ServerResponse = Await authenticationServerMgr.PostDataToServerAsync("ResetADpassword", parms)

            Log.AddText($"Returned data from url (ResetADPassword): {resp}", True, "ResetADPassword")
            success = resp.Success

        Catch ex As Exception

            Log.AddText($"Exception occurred resetting user's AD Password. {ex}", True, "ResetADPassword")
            success = False
        End Try

        Return success

    End Function


    ''' <summary>
    ''' Returns the server's policy verdict as a dictionary, or Nothing when the call fails or the
    ''' payload cannot be parsed, so callers must handle Nothing.
    ''' </summary>
    Public Shared Async Function CheckPasswordAgainstPolicy(accountName As String, password As String) As Task(Of Dictionary(Of String, String))

        Dim policySettings As Dictionary(Of String, String)

        Log.AddHeader2("CheckPasswordAgainstPolicy")
        Log.AddText("Received Values     accountName: " & accountName, True, "CheckPasswordAgainstPolicy")
        ' The password goes through Logfile.FormatPassword before it is logged; keep that call if
        ' this line is changed.
        Log.AddText("                    password: " & Logfile.FormatPassword(password, "Windows Desktop Agent"), True, "CheckPasswordAgainstPolicy")

        Try

            Log.AddText("Getting Authentication Server Manager from Singleton.", True, "CheckPasswordAgainstPolicy")
            Dim authenticationServerMgr As AuthenticationServerManager = Directory.Singleton.Instance.GetAuthenticationServerManager()

            Dim result As String

            Dim parms As New Dictionary(Of String, String)
            parms.Add("accountName", accountName)
            parms.Add("dnsDomain", "")
            parms.Add("plainTextPassword", password)
            parms.Add("mode", "7")

            Log.AddText("Calling PostDataToServerAsync()", True, "CheckPasswordAgainstPolicy")

            Dim resp As ServerResponse = Await authenticationServerMgr.PostDataToServerAsync("CheckPasswordAgainstPolicy", parms)

            Log.AddText($"Returned data from url (CheckPasswordAgainstPolicy): {resp}", True, "CheckPasswordAgainstPolicy")
            If resp.Success Then
                result = resp.ParseResult()
                Log.AddText("result: " & result.ToString, True, "CheckPasswordAgainstPolicy")
            Else
                Log.AddText("URL Call failed. Return nothing.", True, "CheckPasswordAgainstPolicy")
                ' An unsuccessful response returns Nothing before any parsing.
                Return Nothing
            End If

            policySettings = New Dictionary(Of String, String)

            ' The payload is split on commas into pairs and each pair on colons. For
            ' "MinLength:8,Complex:True" the result is {MinLength→8, Complex→True}.
            ' RemoveEmptyEntries drops empty pieces, so "a::1" still yields a→1.
            Dim keyValues() As String = result.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            For i As Integer = 0 To keyValues.Length - 1

                Dim kv() As String = keyValues(i).Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)

                ' Only kv(0) and kv(1) are kept, so "x:1:2" stores x→1. A pair with no colon fails
                ' on kv(1), and a repeated key fails in Add. Either exception reaches the Catch,
                ' and the whole call returns Nothing.
                policySettings.Add(kv(0), kv(1))

            Next

        Catch ex As Exception

            Log.AddText($"Exception occurred validating password against policy settings.{ex}", True, "CheckPasswordAgainstPolicy")
            Return Nothing

        End Try

        Return policySettings

    End Function


    ''' <summary>
    ''' Asks the server to create a reset for the account using the chosen reset type. It returns
    ''' True only when the call succeeds and the payload reads "true".
    ''' </summary>
    Public Shared Async Function CreateUserPasswordReset(accountName As String, resetOption As PasswordResetTypes) As Task(Of Boolean)

        Dim success As Boolean

        Log.AddHeader2("CreateUserPasswordReset")
        Log.AddText("Received Values     accountName: " & accountName, True, "CreateUserPasswordReset")
        Log.AddText("                    resetOption: " & resetOption, True, "CreateUserPasswordReset")

        Try

            Log.AddText("Getting Authentication Server Manager from Singleton.", True, "CreateUserPasswordReset")
            Dim authenticationServerMgr As AuthenticationServerManager = Directory.Singleton.Instance.GetAuthenticationServerManager()

            Dim result As String

            Dim parms As New Dictionary(Of String, String)
            parms.Add("accountName", accountName)
            ' The enum is sent as its integer value in text form, so the server's numbering must
            ' match PasswordResetTypes.
            parms.Add("resetOption", CInt(resetOption).ToString)

            Log.AddText("Calling PostDataToServerAsync()", True, "CreateUserPasswordReset")

            Dim resp As ServerResponse = Await authenticationServerMgr.PostDataToServerAsync("CreateUserPasswordReset", parms)

            Log.AddText($"Returned data from url (CreateUserPasswordReset): {resp}", True, "CreateUserPasswordReset")
            If resp.Success Then
                result = resp.ParseResult()
                Log.AddText("result: " & result.ToString, True, "CreateUserPasswordReset")
            Else
                Log.AddText("URL Call failed. Return nothing.", True, "CreateUserPasswordReset")
                Return False
            End If

            ' The comparison ignores case, so "True" and "TRUE" count as success. Any other
            ' payload, such as "false" or an error message, gives False.
            success = result.ToLower = "true"

        Catch ex As Exception

            Log.AddText($"Exception occurred requesting a user password reset code. {ex}", True, "CreateUserPasswordReset")
            success = False

        End Try

        Return success

    End Function


    ''' <summary>
    ''' Fetches the policy settings with a GET that has no parameters and parses them the same way
    ''' as CheckPasswordAgainstPolicy.
    ''' </summary>
    Public Shared Async Function GetPasswordPolicySettings() As Task(Of Dictionary(Of String, String))

        Dim policySettings As Dictionary(Of String, String)

        Log.AddHeader2("GetPasswordPolicySettings")

        Try

            Log.AddText("Getting Authentication Server Manager from Singleton.", True, "GetPasswordPolicySettings")
            Dim authenticationServerMgr As AuthenticationServerManager = Directory.Singleton.Instance.GetAuthenticationServerManager()

            Dim result As String

            Dim uriAbsolutePathAndQuery As String = "GetPasswordPolicySettings"
            Log.AddText($"uriRelativePathAndQuery: {uriAbsolutePathAndQuery}", True, "GetPasswordPolicySettings")
            Dim resp As ServerResponse = Await authenticationServerMgr.GetDataFromServerAsync(uriAbsolutePathAndQuery)
            Log.AddText($"Got data from url: {resp}", True, "GetPasswordPolicySettings")
            If resp.Success Then
                result = resp.ParseResult()
                Log.AddText("result: " & result, True, "GetPasswordPolicySettings")
            Else
                ' A failed response leaves result as Nothing. The Split below then throws, and the
                ' Catch turns that into a Nothing return, the same outcome as a failed call in
                ' CheckPasswordAgainstPolicy.
                result = Nothing
            End If

            policySettings = New Dictionary(Of String, String)

            Dim keyValues() As String = result.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
            For i As Integer = 0 To keyValues.Length - 1

                Dim kv() As String = keyValues(i).Split(New String() {":"}, StringSplitOptions.RemoveEmptyEntries)
                ' Like the earlier parse, a duplicate key or a pair with no colon raises an
                ' exception, so the caller gets Nothing rather than a partial dictionary.
                policySettings.Add(kv(0), kv(1))

            Next

        Catch ex As Exception

            Log.AddText($"Exception occurred getting policy settings. {ex}", True, "GetPasswordPolicySettings")
            Return Nothing

        End Try

        Return policySettings

    End Function


    ''' <summary>
    ''' Returns both the logon code from the server and the manager's current status, so a caller
    ''' can tell a rejected token from a server that cannot be reached.
    ''' </summary>
    Public Shared Async Function SendRealTimeTokenOnlineAsync(accountName As String) As Task(Of (Code As LogonReturnCodes, Status As AuthenticationServerStatus))

        Dim returnCode As LogonReturnCodes

        Log.AddHeader2("SendRealTimeTokenOnlineAsync")
        Log.AddText("                         accountName: " & accountName, True, "SendRealTimeTokenOnlineAsync")

        ' Setting the code before the Try means an exception thrown before any response arrives
        ' still reports CommunicationError.
        returnCode = LogonReturnCodes.CommunicationError

        Dim authenticationServerMgr As AuthenticationServerManager

        Try

            Log.AddText("Getting Authentication Server Manager from Singleton.", True, "SendRealTimeTokenOnlineAsync")
            authenticationServerMgr = Directory.Singleton.Instance.GetAuthenticationServerManager()

            ' The account name is URL-encoded because it goes into the query string; for example,
            ' "a b" becomes "a+b".
            Dim uriAbsolutePathAndQuery As String = "SendRealTimeToken?accountName=" & System.Web.HttpUtility.UrlEncode(accountName)
            Log.AddText($"uriRelativePathAndQuery: {uriAbsolutePathAndQuery}", True, "SendRealTimeTokenOnlineAsync")
            Dim resp As ServerResponse = Await authenticationServerMgr.GetDataFromServerAsync(uriAbsolutePathAndQuery)
            Log.AddText($"Got data from url: {resp}", True, "SendRealTimeTokenOnlineAsync")
            If resp.Success Then
                ' Directory.Common.GetReturnCode maps the payload text to a LogonReturnCodes
                ' value.
                returnCode = Directory.Common.GetReturnCode(resp.ParseResult)
                Log.AddText($"returnCode: {returnCode}", True, "SendRealTimeTokenOnlineAsync")
            Else
                returnCode = LogonReturnCodes.CommunicationError
            End If

            ' The status is fetched only after the code is known. If GetStatusAsync throws, the
            ' Catch still returns the code taken from the response, paired with an empty status.
            Return (returnCode, Await authenticationServerMgr.GetStatusAsync())

        Catch ex As Exception
            Log.AddText($"Exception occurred sending realtime token. {ex}", True, "SendRealTimeTokenOnlineAsync")
            ' The status part of the tuple is always Nothing here, so callers must not rely on it
            ' when this path is taken.
            Return (returnCode, CType(Nothing, AuthenticationServerStatus))
        End Try

    End Function


End Class
