' Checks a candidate password for an account against the directory password policy over SOAP and
' returns the outcome as one key/value string; private helpers load a user or the global settings
' for other parts of the service. CheckPasswordAgainstPolicy starts the log, confirms the network
' is reachable, then creates the policy object and the checker once, keeping both in class fields
' so later calls reuse them. The policy must be loaded before the checker is built, because the
' checker is constructed from it. Each helper logs its input and wraps any failure in an
' ApplicationException that carries the original as its inner exception.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Fenrirex.Common
Imports Fenrirex.PasswordSecurity
Imports Fenrirex.Core
Imports System.Runtime.CompilerServices

Partial Public Class WSAPI
    Inherits System.Web.Services.WebService

#Region " Private Members "


#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns Nothing when the network check fails, and otherwise returns the serialised result
    ''' string. Any exception raised after the network check reaches the caller as a SoapException
    ''' with the client fault code.
    ''' </summary>
    <WebMethod()>
    Public Function CheckPasswordAgainstPolicy(ByVal accountName As String, ByVal dnsDomain As String, ByVal plainTextPassword As String, ByVal mode As PasswordCheckMode) As String

        ' Logging is initialised before the first _log call below, and the password goes into the
        ' log only through Logfile.FormatPassword.
        InitialiseLog()
        _log.AddHeader1("CheckPasswordAgainstPolicy")
        _log.AddText("Received Values                accountName: " & accountName, True)
        _log.AddText("                                 dnsDomain: " & dnsDomain, True)
        _log.AddText("                         plainTextPassword: " & Logfile.FormatPassword(plainTextPassword, ""), True)
        _log.AddText("                                      mode: " & mode.ToString, True)

        ' This path returns Nothing rather than raising a SOAP fault, so callers must treat
        ' Nothing as "no check was made".
        If VerifyNetworkConnection() = False Then
            Return Nothing
        End If

        Try
            ' The policy is loaded only while the field is empty. Once set, later calls reuse it
            ' without reloading, so policy changes are not picked up until the field is cleared.
            If _passwordGPO Is Nothing Then
                _log.AddText("Creating and calling GPOSettings.Load", True)
                _passwordGPO = New PasswordSecurityPolicy(_log)
                _passwordGPO.Load()
            End If

            ' The checker is given the policy object loaded above, so this block must stay after
            ' the policy block.
            If _passwordCheck Is Nothing Then
                _log.AddText("Creating PasswordCheck object", True)
                _passwordCheck = New PasswordCheck(_passwordGPO, LicenceCheckMode.Live, _log)
            End If

            ' The mode value is passed to the checker unchanged.
            Dim results = _passwordCheck.IsPasswordValid(accountName, dnsDomain, plainTextPassword, False, False, mode)

            ' IsPasswordValid is always present. Every other key is added only when its nullable
            ' result has a value, so a missing key means that check produced no value. For
            ' example, if only MinLength came back as 8, the output holds just IsPasswordValid and
            ' MinLength=8. Each key is added once, which matters because Dictionary.Add throws on
            ' a duplicate key.
            Dim resultsString As New Dictionary(Of String, Object)
            resultsString.Add("IsPasswordValid", results.IsPasswordValid)
            If results.AccountNameProvided.HasValue Then resultsString.Add("AccountNameProvided", results.AccountNameProvided.Value)
            If results.AllowUsername.HasValue Then resultsString.Add("AllowUsername", results.AllowUsername.Value)
            If results.SharedPasswordProtection.HasValue Then resultsString.Add("SharedPasswordProtection", results.SharedPasswordProtection.Value)
            If results.OnlineBreachDatabase.HasValue Then resultsString.Add("OnlineBreachDatabase", results.OnlineBreachDatabase.Value)
            If results.OfflineBreachDatabase.HasValue Then resultsString.Add("OfflineBreachDatabase", results.OfflineBreachDatabase.Value)
            If results.CustomBlacklist.HasValue Then resultsString.Add("CustomBlacklist", results.CustomBlacklist.Value)
            If results.PolicyEnabled.HasValue Then resultsString.Add("PolicyEnabled", results.PolicyEnabled.Value)
            If results.DisallowMonthAndDay.HasValue Then resultsString.Add("DisallowMonthAndDay", results.DisallowMonthAndDay.Value)
            If results.DisallowSpaces.HasValue Then resultsString.Add("DisallowSpaces", results.DisallowSpaces.Value)
            If results.MaxAllowedUsernameCharacters.HasValue Then resultsString.Add("MaxAllowedUsernameCharacters", results.MaxAllowedUsernameCharacters.Value)
            If results.MaxRepeatingChars.HasValue Then resultsString.Add("MaxRepeatingChars", results.MaxRepeatingChars.Value)
            If results.MaxConsecutiveRepeatingChars.HasValue Then resultsString.Add("MaxConsecutiveRepeatingChars", results.MaxConsecutiveRepeatingChars.Value)
            If results.MaxLength.HasValue Then resultsString.Add("MaxLength", results.MaxLength.Value)
            If results.MaxSequentialChars.HasValue Then resultsString.Add("MaxSequentialChars", results.MaxSequentialChars.Value)
            If results.MaxSequentialKeyboardChars.HasValue Then resultsString.Add("MaxSequentialKeyboardChars", results.MaxSequentialKeyboardChars.Value)
            If results.MinLength.HasValue Then resultsString.Add("MinLength", results.MinLength.Value)
            If results.MinLowerCaseChars.HasValue Then resultsString.Add("MinLowerCaseChars", results.MinLowerCaseChars.Value)
            If results.MinNumericChars.HasValue Then resultsString.Add("MinNumericChars", results.MinNumericChars.Value)
            If results.MinSpecialChars.HasValue Then resultsString.Add("MinSpecialChars", results.MinSpecialChars.Value)
            If results.MinUnicodeChars.HasValue Then resultsString.Add("MinUnicodeChars", results.MinUnicodeChars.Value)
            If results.MinUpperCaseChars.HasValue Then resultsString.Add("MinUpperCaseChars", results.MinUpperCaseChars.Value)
            If results.DisallowNumericOnlyChanges.HasValue Then resultsString.Add("DisallowNumericOnlyChanges", results.DisallowNumericOnlyChanges.Value)
            If results.DisallowFirstOrLastNumeric.HasValue Then resultsString.Add("DisallowFirstOrLastNumeric", results.DisallowFirstOrLastNumeric.Value)
            If results.ExceptionPolicyMinLength.HasValue Then resultsString.Add("ExceptionPolicyMinLength", results.ExceptionPolicyMinLength.Value)
            If results.ExceptionPolicyEnableWindowsPasswordComplexity.HasValue Then resultsString.Add("ExceptionPolicyEnableWindowsPasswordComplexity", results.ExceptionPolicyEnableWindowsPasswordComplexity.Value)
            If results.PasswordProvided.HasValue Then resultsString.Add("PasswordProvided", results.PasswordProvided.Value)
            If results.ValidLicence.HasValue Then resultsString.Add("ValidLicence", results.ValidLicence.Value)

            ' The event log gets ID 1400 (Information) for a compliant password and 2400 (Warning)
            ' otherwise. If this write fails, the Catch below turns the failure into a SOAP fault
            ' and no result is returned.
            If results.IsPasswordValid Then
                EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity, $"The provided password for '{accountName}' complies with Fenrirex Password Security Management policy.", EventLogEntryType.Information, 1400)
            Else
                EventLog.WriteEntry(EventLogs.FenrirexPasswordSecurity, $"The provided password for '{accountName}' does not comply with Fenrirex Password Security Management policy.", EventLogEntryType.Warning, 2400)
            End If

            ' The same string that is logged here is returned to the caller.
            Dim x As String = KeyValuesToString(resultsString)
            _log.AddText($"returning result: {x}", True)

            _log.AddLineBlank()

            Return (x)

        Catch ex As Exception
            ' The log receives the full exception text, while the SOAP client receives only the
            ' message.
            _log.AddText($"CheckPasswordAgainstPolicy failed with exception. {ex}", True)
            Throw (New SoapException($"An error occurred calling CheckPasswordAgainstPolicy. {ex.Message}", SoapException.ClientFaultCode))
        End Try

    End Function

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Builds a User for the account and loads only its basic details through LoadBasic.
    ''' </summary>
    Private Function GetCoreUserBasic(ByVal accountName As String) As User

        Dim user As User

        Try
            _log.AddHeader2("GetCoreUserBasic")
            _log.AddText("Received Values           accountName: " & accountName, True)

            user = New User(accountName)
            user.LoadBasic()

            _log.AddText("User details loaded.", True)

        Catch ex As Exception
            _log.AddText($"Loading user details failed with exception. {ex}", True)
            Throw New ApplicationException($"Loading user details failed with exception. {ex.Message}", ex)
        End Try

        ' The blank log line is written only on success, because a failure leaves the method
        ' through the Throw above.
        _log.AddLineBlank()

        Return user

    End Function

    ''' <summary>
    ''' Identical to GetCoreUserBasic except that it calls LoadProtected, so a change made to one
    ''' helper usually needs the same change in the other.
    ''' </summary>
    Private Function GetCoreUserProtected(ByVal accountName As String) As User

        Dim user As User

        Try
            _log.AddHeader2("GetCoreUserProtected")
            _log.AddText("Received Values           accountName: " & accountName, True)

            user = New User(accountName)
            user.LoadProtected()

            _log.AddText("User details loaded.", True)

        Catch ex As Exception
            _log.AddText($"Loading user details failed with exception. {ex}", True)
            Throw New ApplicationException($"Loading user details failed with exception. {ex.Message}", ex)
        End Try

        _log.AddLineBlank()

        Return user

    End Function

    ''' <summary>
    ''' Takes the global settings from Singleton.Instance() rather than building a new object, and
    ''' only adds logging and exception wrapping around that call.
    ''' </summary>
    Private Function GetCoreGlobalSettings() As GlobalSettings

        Dim globalSettings As GlobalSettings

        Try
            _log.AddHeader2("GetCoreGlobalSettings")
            _log.AddText("Loading global settings from directory.", True)

            globalSettings = Singleton.Instance().GetGlobalSettings()

            _log.AddText("Global settings details loaded.", True)

        Catch ex As Exception
            _log.AddText($"Loading core global settings details failed with exception. {ex}", True)
            Throw New ApplicationException($"Loading core global settings details failed with exception. {ex.Message}", ex)
        End Try

        _log.AddLineBlank()

        ' This is reached only when GetGlobalSettings returned without throwing. The value is
        ' passed on unchecked, so a Nothing from that call reaches the caller as Nothing.
        Return globalSettings

    End Function

#End Region

End Class
