' Reads one named property of a user account and returns it as text, and adds two helpers to the
' partial web service class. GetSingleUserProperty runs in a fixed order. It first requires the
' account to exist in Active Directory, then checks authorization according to the property name.
' It then maps the upper-cased name to a User member and formats the result as a string: flags
' through ToString, numeric members as Integer text, dates through Common.GetStringFromDate and
' lists as comma-separated text. Each read is written to the text log and the event log, and
' GetLoggableValue masks secret values before they are written. ParseCSV is separate: it splits
' comma-separated text with optional double-quoted fields into a string array.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Imports System.Web
Imports System.Web.Security
Imports System.Security.Principal
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Imports System.Xml.Serialization
Imports System.Collections.Generic
Imports Fenrirex.Core
Imports Fenrirex.PasswordSecurity
Imports System.Security.AccessControl
Imports System.Web.Script.Serialization

Partial Public Class WSAPI
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' Returns the requested property of user as a string, for example "True", "3" or a formatted
    ''' date. An unknown name raises an exception rather than returning Nothing. When authorization
    ''' fails, the method writes an HTTP status and exits early, so it returns Nothing.
    ''' </summary>
    Private Function GetSingleUserProperty(user As User, propertyName As String) As String
        _log.AddHeader2("GetSingleUserProperty")
        _log.AddText("Received Values      user.AccountName: " & user.AccountName, True)
        _log.AddText("                         propertyName: " & propertyName, True)

        ' ExistsAD is exempt from the existence check so that a caller can ask whether the account
        ' exists and get "False" back instead of an exception. Every other property needs an
        ' Active Directory account.
        If user.ExistsAD OrElse propertyName.ToUpper = "EXISTSAD" Then
            ' Continue
        Else
            _log.AddText($"The specified user account {user} does not exist in Active Directory. Requested property: {propertyName}", True)
            ' This is thrown before the Try block, so it reaches the caller directly and is not
            ' wrapped by the handler below.
            Throw New ApplicationException($"The specified user account {user} does not exist in Active Directory.")
        End If

        ' The identity is read before authorization, but it is only used in log and event
        ' messages. An empty name is replaced with a placeholder further down.
        Dim idName As String = GetCurrentIdentityName()
        _log.AddText($"idName: {idName}", True)

        'Authorization
        Select Case propertyName.ToUpper
            ' These properties are open only to admin or operator callers. Names in neither Case
            ' list skip this Select entirely and are read without any authentication check. A new
            ' restricted property must therefore be added to one of these lists as well as to the
            ' lookup below.
            Case "PasswordLengthAD".ToUpper,
                 "LockedOut".ToUpper,
                 "EmergencyOverrideEnabled".ToUpper,
                 "PinGridMIPCreationDate".ToUpper,
                 "PinGridTokenLifespan".ToUpper,
                 "PinPhraseCodeLength".ToUpper,
                 "PinPhraseTokenLifespan".ToUpper,
                 "PinPassTokenLifespan".ToUpper
                'Requires Admin or Operator Rights
                If HttpContext.Current.User.Identity.IsAuthenticated Then
                    ' The argument is passed through unchanged. Only the Boolean result decides
                    ' between continuing and a 403 response.
                    If AdminOrOperatorRights(False) Then
                        'Authorization OK
                    Else
                        ' After the 403 is written, Exit Function leaves the method before the Try
                        ' block. No value is read and no event entry is written, and the caller
                        ' receives Nothing.
                        ReturnHTTPStatusCode403($"GetSingleUserProperty({propertyName})")
                        Exit Function
                    End If
                Else
                    ' An unauthenticated caller gets 401 rather than 403 for either restricted
                    ' group, so the two status codes separate "not signed in" from "not allowed".
                    ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
                    Exit Function
                End If
            ' This second group also admits a caller who has rights over the target account
            ' itself. CurrentUserRights is passed the account's DirectPath.
            Case "UserCannotChangePasswordAD".ToUpper,
                 "PasswordNeverExpiresAD".ToUpper,
                 "PasswordLastSetAD".ToUpper,
                 "PasswordExpiryDateAD".ToUpper,
                 "MobilePrivate".ToUpper,
                 "MobileNumber".ToUpper,
                 "MailAddress".ToUpper,
                 "RemoteSeed".ToUpper,
                 "LastLogin".ToUpper,
                 "BadLogins".ToUpper,
                 "PinGridMIPExpiryDate".ToUpper,
                 "PinGridMIPdaysSinceLastChanged".ToUpper,
                 "PinGridMatrixNumberOfSquares".ToUpper,
                 "PinPhraseAnswers".ToUpper,
                 "PinPassPIN".ToUpper,
                 "PinPassCodeLength".ToUpper,
                 "PinPassPINisADpassword".ToUpper,
                 "TokenIDs".ToUpper
                'Requires Admin or Operator Rights or CurrentUserRights
                If HttpContext.Current.User.Identity.IsAuthenticated Then
                    ' OrElse skips CurrentUserRights when the admin or operator check already
                    ' succeeds.
                    If AdminOrOperatorRights(False) = True OrElse CurrentUserRights(user.DirectPath) = True Then
                        'Authorization OK
                    Else
                        ReturnHTTPStatusCode403($"GetSingleUserProperty({propertyName})")
                        Exit Function
                    End If
                Else
                    ReturnHTTPStatusCode(401, "Anonymous connections are not permitted.")
                    Exit Function
                End If
        End Select

        ' The value starts as Nothing so that the error messages in the handler can still print it
        ' when the failure happens before any assignment.
        Dim value As String = Nothing

        ' The placeholder only affects the wording of log and event messages. Authorization has
        ' already been decided by this point.
        If String.IsNullOrEmpty(idName) Then
            idName = "{Anonymous}"
        End If

        ' Any exception raised inside this block, including the ArgumentException for an unknown
        ' name, is caught below and raised again as an ApplicationException that carries only its
        ' message.
        Try
            ' Both sides are upper-cased, so matching ignores case: "accountname" and
            ' "ACCOUNTNAME" both select the first Case.
            Select Case propertyName.ToUpper
                Case "AccountName".ToUpper
                    value = user.AccountName
                Case "UPN".ToUpper
                    value = user.UPN
                Case "DirectPath".ToUpper
                    value = user.DirectPath
                Case "FirstName".ToUpper
                    value = user.FirstName
                Case "LastName".ToUpper
                    value = user.LastName
                Case "Realm".ToUpper
                    value = user.Realm
                Case "Exists".ToUpper
                    value = user.Exists.ToString
                Case "ExistsAD".ToUpper
                    value = user.ExistsAD.ToString
                Case "PsmOnly".ToUpper
                    value = user.PsmOnly.ToString
                Case "ExternalUser".ToUpper
                    value = user.ExternalUser.ToString
                Case "LockedOut".ToUpper
                    value = user.IsLockedOut.ToString
                Case "Enabled".ToUpper
                    value = user.Enabled.ToString
                Case "APL".ToUpper
                    ' Members read with CType(..., Integer) are returned as their number in text,
                    ' for example "2", rather than a member name.
                    value = CType(user.APL, Integer).ToString
                Case "UserCannotChangePasswordAD".ToUpper
                    value = user.UserCannotChangePasswordAD.ToString
                Case "PasswordNeverExpiresAD".ToUpper
                    value = user.PasswordNeverExpiresAD.ToString
                Case "PasswordLengthAD".ToUpper
                    value = CType(user.PasswordLengthAD, Integer).ToString
                Case "PasswordLastSetAD".ToUpper
                    ' Three date properties pass True as the second argument to
                    ' Common.GetStringFromDate: PasswordLastSetAD, PasswordExpiryDateAD and the
                    ' BadLogins entries. All other date properties pass False.
                    value = Common.GetStringFromDate(user.PasswordLastSetAD, True)
                Case "PasswordExpiryDateAD".ToUpper
                    ' The expiry date is computed on each call by a new DynamicPasswordExpiry.
                    ' Only the first item of the returned tuple is used.
                    value = Common.GetStringFromDate(New DynamicPasswordExpiry(_log).GetPasswordExpiryInfo(user).Item1, True)
                Case "MobileNumber".ToUpper
                    value = user.MobileNumber
                Case "MobilePrivate".ToUpper
                    value = user.MobilePrivate.ToString
                Case "MailAddress".ToUpper
                    value = user.MailAddress
                Case "ValidFrom".ToUpper
                    value = Common.GetStringFromDate(user.ValidFrom, False)
                Case "ValidTo".ToUpper
                    value = Common.GetStringFromDate(user.ValidTo, False)
                Case "BadLogins".ToUpper
                    ' Nothing and an empty collection both end as an empty string. The Nothing
                    ' case never reaches the loop.
                    If user.BadLogins Is Nothing Then
                        value = String.Empty
                    Else
                        Dim tempBadLogins As New List(Of String)
                        ' Each failed-login time is formatted separately and then joined with
                        ' commas. Two entries give "d1,d2", with no spaces and no quoting.
                        For Each badlogin As DateTime In user.BadLogins
                            tempBadLogins.Add(Common.GetStringFromDate(badlogin, True))
                        Next
                        value = String.Join(",", tempBadLogins)
                    End If

                Case "LastLogin".ToUpper
                    ' Only the first element of GetLastLogins is returned, and an empty array
                    ' gives an empty string.
                    Dim lastLogon As String() = user.GetLastLogins
                    If lastLogon.Length = 0 Then
                        value = String.Empty
                    Else
                        value = lastLogon(0)
                    End If

                Case "PasswordExistsInVault".ToUpper
                    ' Reports only whether a vault password is present, as "True" or "False". The
                    ' password text itself is never returned.
                    value = (Not String.IsNullOrEmpty(user.OnlineVaultAdPassword)).ToString
                Case "Description".ToUpper
                    value = user.Description
                Case "EmergencyOverrideEnabled".ToUpper
                    value = user.EmergencyOverrideEnabled.ToString
                Case "RemoteSeed".ToUpper
                    ' The seed is returned in full to the caller, while GetLoggableValue masks it
                    ' in the logs.
                    value = user.GetUserRemoteSeed()
                Case "EnableRemoteSeed".ToUpper
                    value = user.EnableRemoteSeed.ToString
                Case "PinGridEnabled".ToUpper
                    value = user.PinGridEnabled.ToString
                Case "PinGridProvisioned".ToUpper
                    value = user.PinGridProvisioned.ToString
                Case "PinGridMIPCreationDate".ToUpper
                    value = Common.GetStringFromDate(user.PinGridMIPCreationDate, False)
                Case "PinGridMatrixNumberOfSquares".ToUpper
                    value = CType(user.PinGridMatrixNumberOfSquares, Integer).ToString
                Case "PinGridMIPMustChange".ToUpper
                    value = user.PinGridMIPMustChange.ToString
                Case "PinGridMIPNeverExpires".ToUpper
                    value = user.PinGridMIPNeverExpires.ToString
                Case "PinGridMIPExpiryDate".ToUpper
                    value = Common.GetStringFromDate(user.PinGridMIPExpiryDate, False)
                Case "PinGridMIPdaysSinceLastChanged".ToUpper
                    value = CType(user.PinGridMIPdaysSinceLastChanged, Integer).ToString
                Case "PinGridRequire2FA".ToUpper
                    value = user.PinGridRequire2FA.ToString
                Case "PinGridEnable2FA".ToUpper
                    value = user.PinGridEnable2FA.ToString
                Case "PinGridTokenLifespan".ToUpper
                    value = CType(user.PinGridTokenLifespan, Integer).ToString
                Case "PinGridDelivery".ToUpper
                    value = CType(user.PinGridDelivery, Integer).ToString
                Case "PinGridQueueType".ToUpper
                    value = CType(user.PinGridQueueType, Integer).ToString
                Case "PinPhraseEnabled".ToUpper
                    value = user.PinPhraseEnabled.ToString
                Case "PinPhraseProvisioned".ToUpper
                    value = user.PinPhraseProvisioned.ToString
                Case "PinPhraseAnswersMustChange".ToUpper
                    value = user.PinPhraseAnswersMustChange.ToString
                Case "PinPhraseCodeLength".ToUpper
                    value = CType(user.PinPhraseCodeLength, Integer).ToString
                Case "PinPhraseRequire2FA".ToUpper
                    value = user.PinPhraseRequire2FA.ToString
                Case "PinPhraseEnable2FA".ToUpper
                    value = user.PinPhraseEnable2FA.ToString
                Case "PinPhraseAnswers".ToUpper
                    ' Builds comma-separated text and wraps any answer that contains a comma in
                    ' double quotes. For example, answers "a" and "b,c" give outVal a,"b,c", and
                    ' the trimmed value is a,"b,c".
                    Dim outVal As String = String.Empty
                    Dim pinPhraseAnswers As String() = user.GetPinPhraseAnswers
                    For Each answer As String In pinPhraseAnswers
                        If answer IsNot Nothing AndAlso answer.Contains(",") = True Then
                            outVal = $"{outVal}""{answer}"","
                        Else
                            ' A Nothing answer interpolates as empty text, so it still takes its
                            ' place as an empty field followed by a comma.
                            outVal = $"{outVal}{answer},"
                        End If
                    Next
                    ' Drops the comma added after the last answer. No answers give an empty
                    ' string.
                    value = If(outVal.Length = 0, String.Empty, outVal.Remove(outVal.Length - 1, 1))

                Case "PinPhraseTokenLifespan".ToUpper
                    value = CType(user.PinPhraseTokenLifespan, Integer).ToString
                Case "PinPhraseDelivery".ToUpper
                    value = CType(user.PinPhraseDelivery, Integer).ToString
                Case "PinPhraseQueueType".ToUpper
                    value = CType(user.PinPhraseQueueType, Integer).ToString
                Case "PinPassEnabled".ToUpper
                    value = user.PinPassEnabled.ToString
                Case "PinPassProvisioned".ToUpper
                    value = user.PinPassProvisioned.ToString
                Case "PinPassPIN".ToUpper
                    ' The PIN is returned to the caller as stored. It is masked only in the log
                    ' and event text.
                    value = user.PinPassPIN
                Case "PinPassPINMustChange".ToUpper
                    value = user.PinPassPINMustChange.ToString
                Case "PinPassCodeLength".ToUpper
                    ' The public name PinPassCodeLength is read from the PinPassOTPLength member,
                    ' so renaming either side must keep this mapping.
                    value = CType(user.PinPassOTPLength, Integer).ToString
                Case "PinPassPINisADpassword".ToUpper
                    value = user.PinPassPINisADpassword.ToString
                Case "PinPassTokenLifespan".ToUpper
                    value = CType(user.PinPassTokenLifespan, Integer).ToString
                Case "PinPassDelivery".ToUpper
                    value = CType(user.PinPassDelivery, Integer).ToString
                Case "PinPassQueueType".ToUpper
                    value = CType(user.PinPassQueueType, Integer).ToString
                Case "PinPassTokensPerMessage".ToUpper
                    value = CType(user.PinPassTokensPerMessage, Integer).ToString
                Case "TokenIDs".ToUpper
                    Dim retVal As String = String.Empty
                    ' With no token IDs the result is an empty string. Otherwise the loop below
                    ' uses the same quoting as PinPhraseAnswers, and the trailing comma is removed
                    ' afterwards.
                    If user.TokenIDs.Length = 0 Then
                        value = String.Empty
                    Else
                        For Each answer As String In user.TokenIDs
                            If answer IsNot Nothing AndAlso answer.Contains(",") = True Then
                                retVal = $"{retVal}""{answer}"","
                            Else
                                retVal = $"{retVal}{answer},"
                            End If
                        Next
                        ' Every pass through the loop appends one comma, so the last character is
                        ' always a comma here. Removing it turns "t1,t2," into "t1,t2".
                        value = retVal.Remove(retVal.Length - 1, 1)
                    End If
                Case "LastLogonAd".ToUpper
                    value = Common.GetStringFromDate(user.LastLogonAd, False)
                Case "LastLogonPinGrid".ToUpper
                    ' All four LastLogon MFA properties call the same method and differ only in
                    ' the ApplicationProviderLibraries value passed to it.
                    value = Common.GetStringFromDate(user.GetLastLogonMfa(ApplicationProviderLibraries.PinGrid), False)
                Case "LastLogonPinPhrase".ToUpper
                    value = Common.GetStringFromDate(user.GetLastLogonMfa(ApplicationProviderLibraries.PinPhrase), False)
                Case "LastLogonPinPass".ToUpper
                    value = Common.GetStringFromDate(user.GetLastLogonMfa(ApplicationProviderLibraries.PinPass), False)
                Case "LastLogonYubiKey".ToUpper
                    value = Common.GetStringFromDate(user.GetLastLogonMfa(ApplicationProviderLibraries.YubiKeyOtp), False)
                Case "AccountGuid".ToUpper
                    value = user.AccountGuid
                Case "HasPushDevices".ToUpper
                    value = user.HasPushDevices.ToString
                Case "PushEnabled".ToUpper
                    value = user.PushEnabled.ToString
                Case "PushThrottled".ToUpper
                    ' GetPushThrottled returns a tuple, and only its first item is reported.
                    value = user.GetPushThrottled().Item1.ToString
                Case Else
                    ' The list in this message is written by hand. A new Case should also be added
                    ' here, because the caller sees this text through the wrapped
                    ' ApplicationException.
                    Throw New ArgumentException($"The requested property {propertyName} is invalid. Valid values include:{vbNewLine}" & "Accountname, DirectPath, UPN, FirstName, LastName, Realm, Exists, ExistsAD, PsmOnly, ExternalUser, LockedOut, LastLogin, BadLogins, PasswordExistsInVault, Enabled, APL, UserCannotChangePasswordAD, PasswordLastSetAD, PasswordExpiryDateAD, PasswordNeverExpiresAD, PasswordLengthAD, MobileNumber, MobilePrivate, MailAddress, ValidFrom, ValidTo, Description, EmergencyOverrideEnabled, RemoteSeed, EnableRemoteSeed, PinGridEnabled, PinGridProvisioned, PinGridMIPCreationDate, PinGridMatrixNumberOfSquares, PinGridMIPMustChange, PinGridMIPNeverExpires, PinGridMIPExpiryDate, PinGridMIPdaysSinceLastChanged, PinGridRequire2FA, PinGridEnable2FA, PinGridTokenLifespan, PinGridDelivery, PinGridQueueType, PinPhraseEnabled, PinPhraseProvisioned, PinPhraseAnswersMustChange, PinPhraseCodeLength, PinPhraseRequire2FA, PinPhraseEnable2FA, PinPhraseAnswers, PinPhraseTokenLifespan, PinPhraseDelivery, PinPhraseQueueType, PinPassEnabled, PinPassProvisioned, PinPassPIN, PinPassPINMustChange, PinPassCodeLength, PinPassPINisADpassword, PinPassTokenLifespan, PinPassDelivery, PinPassQueueType, PinPassTokensPerMessage, TokenIDs, LastLogonAd, LastLogonPinGrid, LastLogonPinPhrase, LastLogonPinPass, LastLogonYubiKey, AccountGuid, HasPushDevices, PushEnabled, PushThrottled.", propertyName)
            End Select

            ' A successful read writes an Information entry with event ID 1696, while failures use
            ' 3696. Both entries pass the value through GetLoggableValue first.
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, $"The identity {idName} Read a property from the user account {user} as follows:{vbNewLine}Name: {propertyName}{vbNewLine}Value: {GetLoggableValue(propertyName, value)}", EventLogEntryType.Information, 1696, user.AccountSid)
            _log.AddText($"Returning value: {GetLoggableValue(propertyName, value)}", True)
            _log.AddLineBlank()

            Return value
        Catch ex As Exception
            ' The failure is logged in the text log and the event log before it is raised again.
            ' The original exception type is replaced, and only ex.Message is carried forward.
            _log.AddText($"An error occurred while the identity {idName} attempted to Read a property from the user account {user}. Name: {propertyName} Value: {GetLoggableValue(propertyName, value)} Error: {ex.Message}", True)
            EventLog.WriteEntry(EventLogs.FenrirexWebServiceAPI, $"An error occurred while the identity {idName} attempted to Read a property from the user account {user}.{vbNewLine}Name: {propertyName}{vbNewLine}Value: {GetLoggableValue(propertyName, value)}{vbNewLine}Error: {ex.Message}", EventLogEntryType.Error, 3696, user.AccountSid)
            Throw New ApplicationException($"An error occurred while the identity {idName} attempted to Read a property from the user account {user}.{vbNewLine}Name: {propertyName}{vbNewLine}Value: {value}{vbNewLine}Error: {ex.Message}")
        End Try

    End Function

    ' Secret property values are not written to the logs in clear text
    Private Shared Function GetLoggableValue(propertyName As String, value As String) As String
        ' Matching ignores case in the same way as the lookup, so "pinpasspin" is also masked.
        Select Case propertyName.ToUpper
            Case "RemoteSeed".ToUpper, "PinPassPIN".ToUpper, "PinPhraseAnswers".ToUpper
                ' Empty or Nothing values are passed through unmasked, so the logs still show when
                ' a secret was blank. "ABC" becomes "********", while "" stays "".
                If String.IsNullOrEmpty(value) Then Return value
                Return "********"
            Case Else
                Return value
        End Select
    End Function

    ''' <summary>
    ''' Splits one line of comma-separated text into fields, where quoted fields may contain commas.
    ''' InStr positions are 1-based and Substring indexes are 0-based. The 1-based position of a
    ''' character is therefore the 0-based index of the character after it, and the code relies on
    ''' this throughout.
    ''' </summary>
    Private Function ParseCSV(str As String) As String()

        ' The fields are collected in an ArrayList and converted to a String() at the end.
        Dim sl As New ArrayList      ' Use an ArrayList to collect parsed fields
        Dim nxt_comma As Integer, nxt_quote As Integer, next_begin As Integer

        ' A special case: The string is empty
        If str.Length = 0 Then
            ' Empty input gives a single empty field, not an empty array.
            sl.Add("")
        Else

            ' Else if the first char is a double-quote
            If str.Substring(0, 1) = """" Then

                ' Find the index of the next unescaped double-quote
                nxt_quote = InStr(2, str, """")

                ' Skip over any following pairs
                If nxt_quote < str.Length Then
                    ' The 0-based index nxt_quote points at the character just after the quote
                    ' found. If that character is another quote, the pair is treated as escaped
                    ' and the search resumes past both.
                    While str.Substring(nxt_quote, 1) = """"
                        nxt_quote = InStr(nxt_quote + 2, str, """")
                        ' The loop stops when no further quote exists or when the quote is the
                        ' last character, because indexing beyond it would fail.
                        If nxt_quote = 0 OrElse nxt_quote = str.Length() Then
                            Exit While
                        End If
                    End While
                End If

                ' If no ending double-quote was found, add the rest of the string
                ' Otherwise, parse and add the embedded string
                If nxt_quote = 0 Then
                    ' An unclosed quote takes everything after the opening quote as the field.
                    ' nxt_quote is set to the end so that the comma search finds nothing more.
                    sl.Add(str.Substring(1))
                    nxt_quote = str.Length()
                Else
                    ' The closing quote's 1-based position minus 2 is the content length. For
                    ' "ab",x the quote is at 4 and the field is "ab".
                    sl.Add(str.Substring(1, nxt_quote - 2))
                End If

                ' Find the comma after the quote
                next_begin = InStr(nxt_quote, str, ",")

            Else
                ' The first single field...
                ' Find the next comma
                nxt_comma = InStr(str, ",")
                ' An unquoted first field runs up to the first comma. For "a,b,c" the comma is at
                ' 2 and the field is "a".
                If nxt_comma = 0 Then
                    ' If no comma, add entire string
                    sl.Add(str)
                Else
                    ' Add the string before the comma
                    sl.Add(str.Substring(0, nxt_comma - 1))
                End If
                ' Set the next beginning index
                next_begin = nxt_comma
            End If

            ' The second through the last fields
            Do While next_begin > 0
                ' A comma as the very last character means a trailing empty field, so "a," gives
                ' "a" and "".
                If next_begin = str.Length Then
                    ' If the end of the string,
                    ' Add an empty string
                    sl.Add("")
                    ' Setting next_begin to 0 ends the Do While loop.
                    next_begin = 0
                Else
                    ' Else if the first char is a double-quote
                    If str.Substring(next_begin, 1) = """" Then

                        ' Find the index of the next unescaped double-quote
                        nxt_quote = InStr(next_begin + 2, str, """")

                        ' Skip over any following pairs
                        While nxt_quote > 0 AndAlso nxt_quote < str.Length AndAlso str.Substring(nxt_quote, 1) = """"
                            ' The search skips the escaped pair and continues from the character
                            ' after it.
                            nxt_quote = InStr(nxt_quote + 2, str, """")
                            ' A closing quote at the last character ends the field and the loop.
                            If nxt_quote = str.Length Then
                                Exit While
                            End If
                        End While

                        ' If no ending double-quote was found, add the rest of the string
                        ' Otherwise, parse and add the embedded string
                        If nxt_quote = 0 Then
                            ' An unclosed quote in a later field takes the rest of the string
                            ' after the quote.
                            sl.Add(str.Substring(next_begin + 1))
                            nxt_quote = str.Length
                        Else
                            ' For a,"b,c" next_begin is 2 and the closing quote is at 7, so
                            ' Substring(3, 3) gives b,c.
                            sl.Add(str.Substring(next_begin + 1, nxt_quote - next_begin - 2))
                        End If

                        ' Find the comma after the quote
                        next_begin = InStr(nxt_quote, str, ",")

                    Else

                        ' The next single field...
                        ' Find the next comma
                        nxt_comma = InStr(next_begin + 1, str, ",")

                        ' If no comma was found,
                        If nxt_comma = 0 Then
                            ' Add the rest of the string
                            sl.Add(str.Substring(next_begin))
                        Else
                            ' Add the string between the beginning and the comma
                            sl.Add(str.Substring(next_begin, nxt_comma - next_begin - 1))
                        End If

                        ' Set the next-beginning index
                        next_begin = nxt_comma

                    End If
                End If
            Loop

        End If

        ' The ArrayList is converted with an explicit String element type, so the cast to String()
        ' succeeds. Tracing "a,b,c" through the steps above gives the three fields "a", "b" and
        ' "c".
        Return DirectCast(sl.ToArray(GetType(String)), String())
    End Function

End Class
