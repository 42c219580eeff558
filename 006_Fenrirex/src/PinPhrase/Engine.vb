' Implements a time-based challenge over a user's stored answers to secret questions. An
' HMAC-SHA256 of a minute-stamp message, keyed with the account seed, picks which answer and which
' character positions the user must type. GenerateChallengeMessage turns that pick into readable
' wording, and ValidatePinPhrase recomputes it to check the typed characters. The message is the
' UTC minute as yyyyMMddHHmm plus a field counting earlier logins in that minute, so recording a
' successful login changes the next message for that minute. Questions and answers travel as
' "index<->text" strings. The selection routines rewrite them into matched prefix-free arrays that
' later steps index, so a selection must be computed before any answer is read.
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Text

Namespace PinPhrase
    ''' <summary>
    ''' Every method declared here except RetrieveValidAnsweredQuestions is Shared, so the shared
    ''' methods keep no state of their own. Login history, pre-sent tokens and offsets are passed in
    ''' by the caller and handed back through ByRef arguments.
    ''' </summary>
    Public Class Engine
        Inherits AbstractEngine

        Private _phrases As Collection(Of String)

        ''' <summary>
        ''' Validates the enteredchars based on the stored tokenseed.
        ''' </summary>
        ''' <param name="pincodeLength">Required length of the enetered characters. Set as 0 for pinless transactions.</param>
        ''' <param name="enteredChars">Entered characters that need to be validated</param>
        ''' <param name="tokenseed">Seed assigned to the account.</param>
        ''' <returns>Boolean</returns>
        Public Shared Function ValidatePinPhrase(pincodeLength As Integer, enteredChars As String, ByRef lastLogins As String(), tokenseed As String, phrases() As String, answers() As String, toleranceLevel As Integer, tolerancePeriod As Integer, ByRef preSendToken As String(), tokenLifeSpan As Integer, spreadAcrossAnswers As Boolean, ByRef validTimeOffSet As Integer, ByRef validTokenPosition As Integer, log As Logfile) As Boolean
            ' The seed text is decoded by SeedStringToByteArray and passed on as a one-element
            ' seed array. That call runs before the per-seed Try, so an empty or malformed seed
            ' string throws to the caller instead of returning False.
            log.AddHeader1("ValidatePinPhrase")
            Dim guids = New List(Of Byte()) From {SeedStringToByteArray(tokenseed, log)}
            Return ValidatePinPhrase(pincodeLength, enteredChars, lastLogins, guids.ToArray, phrases, answers, toleranceLevel, tolerancePeriod, preSendToken, tokenLifeSpan, spreadAcrossAnswers, validTimeOffSet, validTokenPosition, log)
        End Function

        Public Shared Function ValidatePinPhrase(pincodeLength As Integer, enteredChars As String, ByRef lastLogins As String(), tokenseed As Byte(), phrases() As String, answers() As String, toleranceLevel As Integer, tolerancePeriod As Integer, ByRef preSendToken As String(), tokenLifeSpan As Integer, spreadAcrossAnswers As Boolean, ByRef validTimeOffSet As Integer, ByRef validTokenPosition As Integer, log As Logfile) As Boolean
            ' Wraps the single seed so it goes through the same multi-seed checks as the array
            ' overload. With one seed, a success leaves validTokenPosition at the value the caller
            ' passed in.
            log.AddHeader1("ValidatePinPhrase")
            Dim guids = New List(Of Byte()) From {tokenseed}
            Return ValidatePinPhrase(pincodeLength, enteredChars, lastLogins, guids.ToArray, phrases, answers, toleranceLevel, tolerancePeriod, preSendToken, tokenLifeSpan, spreadAcrossAnswers, validTimeOffSet, validTokenPosition, log)
        End Function

        ''' <summary>
        ''' Validates the enteredchars based on the stored tokenseed.
        ''' </summary>
        ''' <param name="pincodeLength">Required length of the enetered characters. Set as 0 for pinless transactions.</param>
        ''' <param name="enteredChars">Entered characters that need to be validated</param>
        ''' <param name="tokenseeds">Seeds assigned to the account.</param>
        ''' <returns>Boolean</returns>
        Public Shared Function ValidatePinPhrase(pincodeLength As Integer, enteredChars As String, ByRef lastLogins As String(), tokenseeds As Byte()(), phrases() As String, answers() As String, toleranceLevel As Integer, tolerancePeriod As Integer, ByRef preSendToken As String(), tokenLifeSpan As Integer,
                                               spreadAcrossAnswers As Boolean, ByRef validTimeOffSet As Integer, ByRef validTokenPosition As Integer, log As Logfile) As Boolean
            log.AddHeader1("ValidatePinPhrase")
            ' Only the length of the entered characters is logged, never their content.
            log.AddText("Received values : enteredChars length = " & If(enteredChars Is Nothing, 0, enteredChars.Length).ToString, True, "ValidatePinPhrase")

            ' In VB a Nothing string compares equal to "", so a missing entry is rejected here as
            ' well as an empty one.
            If enteredChars = "" Then
                log.AddText("Passcode received is empty. Return False", True, "ValidatePinPhrase")
                Return False
            End If

            If tokenseeds Is Nothing OrElse tokenseeds.Length = 0 Then
                log.AddText("tokenSeeds received are empty. Return False", True, "ValidatePinPhrase")
                Return False
            End If

            ' A pincodeLength of 0 means pinless mode, where the user types a whole answer, so no
            ' length is enforced. Otherwise the entry must be exactly pincodeLength characters
            ' long.
            If enteredChars.Length <> pincodeLength And pincodeLength <> 0 Then
                log.AddText("Passcode received is less than pincode length. Return False", True, "ValidatePinPhrase")
                Return False
            End If

            ' Pinless answers come from a single question, so spreading across several answers is
            ' switched off before any seed is tried.
            If pincodeLength = 0 Then spreadAcrossAnswers = False

            log.AddText("Performing Passcode testing.", True, "ValidatePinPhrase")
            'Loop through each possible valid token, to compensate for possible duplicate seeds.
            For Each tokenseed In tokenseeds
                ' An exception from one seed, such as bad stored data or a failed parse or hash,
                ' only rejects that seed, and the loop moves on to the next.
                Try
                    ' On a match, ValidateConditions has already updated lastLogins, preSendToken
                    ' and validTimeOffSet through ByRef, so they hold the matching seed's results
                    ' when True is returned.
                    If ValidateConditions(pincodeLength, enteredChars, tokenseed, phrases, answers, toleranceLevel, tolerancePeriod, lastLogins, preSendToken, tokenLifeSpan, spreadAcrossAnswers, validTimeOffSet, log) Then Return True
                Catch ex As Exception
                End Try

                ' Counts failed seeds, so on success validTokenPosition is the matching seed's
                ' index added to the caller's starting value. With 0 passed in, a match on the
                ' third seed leaves 2.
                validTokenPosition = validTokenPosition + 1
            Next

            ' After every seed has failed, both outputs are reset to 0. The early returns above
            ' leave them as the caller passed them.
            validTokenPosition = 0
            validTimeOffSet = 0

            Return False

        End Function

        ''' <summary>
        ''' Tells whether a new batch of pre-send tokens is needed: True when there is no list, or
        ''' when the flag after the dash in the last entry is "1". Each entry is expected in the
        ''' form stamp-flag; an entry without a dash makes the (1) index throw.
        ''' </summary>
        Public Shared Function SendNewTokenBuffers(preSendToken As String()) As Boolean
            If preSendToken Is Nothing OrElse preSendToken.Length = 0 Then
                Return True
            Else
                Dim lastKey = preSendToken.Length - 1
                If preSendToken(lastKey).Split("-"c)(1).ToString = "1" Then Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Clear all pre send token values
        ''' </summary>
        ''' <param name="preSendToken">Array of values</param>
        Public Shared Sub ClearPreSentKeys(ByRef preSendToken As String())
            ' Stores an empty array rather than Nothing. SendNewTokenBuffers and
            ' LastPreSentKeyUsed both treat this as needing a new batch, and ValidateConditions
            ' skips the pre-send step for it.
            Dim arr As String() = New String(-1) {}
            preSendToken = arr
        End Sub


        ''' <summary>
        ''' Generates a list of tokens
        ''' </summary>
        ''' <param name="keyCount">The length of the array to be created</param>
        Public Shared Function GeneratePreSendTokens(keyCount As Integer, log As Logfile) As String()
            ' Builds keyCount tokens, each made of the current UTC minute stamp, a counter and
            ' "-0". They share the same minute and differ only in the counter, so each gives
            ' GenerateCodeString a distinct numeric message. A keyCount of 0 or less returns
            ' Nothing.
            If keyCount > 0 Then
                Dim pre$(keyCount - 1)

                ' With no login history, GetMessage returns the UTC yyyyMMddHHmm stamp followed by
                ' "0000". Only its first 12 characters, the minute stamp, are used below.
                Dim defaultToken = GetMessage(DateTime.UtcNow, Nothing, log)
                For i = 1 To keyCount
                    ' The counter starts at 1 and goes through PadString with width 4 and fill
                    ' "0". The trailing "-0" marks the token unused, and SetPresendKeyAsUsed later
                    ' rewrites it to "-1".
                    pre(i - 1) = defaultToken.Substring(0, 12) & PadString(i.ToString(), 4, "0", False) & "-0"
                Next
                Return pre
            End If

            Return Nothing
        End Function
        ''' <summary>
        ''' Checks whether the last preSend key was used. Indicates the need for a new batch.
        ''' </summary>
        Public Shared Function LastPreSentKeyUsed(presendKeys As String()) As Boolean
            ' Reads the flag of the first entry only. A Nothing first entry, or one without a
            ' dash, throws inside the Try and yields False.
            Try
                If presendKeys Is Nothing OrElse presendKeys.Length = 0 Then Return True
                If presendKeys(0).Split("-"c)(1) = "1" Then Return True
            Catch ex As Exception
            End Try

            Return False
        End Function
        ''' <summary>
        ''' Marks as used the token whose stamp equals key, and also every token with a numerically
        ''' smaller stamp, so older unused tokens can no longer be accepted once a newer one is. For
        ''' example, with stamps sharing one minute and ending 0001, 0002 and 0003, using the 0002
        ''' key flags the first two and leaves 0003 at "-0". pre refers to the same array as
        ''' presendKey, so the caller's array is changed in place as well as returned.
        ''' </summary>
        Private Shared Function SetPresendKeyAsUsed(key As String, presendKey As String()) As String()
            Dim i%
            ' key is the stamp part of a token and must be all digits within Long range, otherwise
            ' CLng throws.
            Dim longKey& = CLng(key)
            Dim pre$()
            pre = presendKey
            For Each item In presendKey
                ' Entries that are Nothing or have no dash are left as they are, but the index
                ' still advances so positions stay aligned with the array.
                If item IsNot Nothing AndAlso item.Contains("-") Then
                    If item.Split("-"c)(0) = key Then
                        pre(i) = key & "-1"
                    ElseIf longKey > CLng(item.Split("-"c)(0)) Then
                        pre(i) = item.Split("-"c)(0) & "-1"
                    Else
                        pre(i) = item
                    End If
                End If

                i = i + 1
            Next

            Return pre
        End Function

        ''' <summary>
        ''' Reads the leading yyyyMMddHHmm of a message or token stamp into a DateTime with seconds
        ''' at 0. Any counter digits after the first 12 characters are ignored, and non-numeric text
        ''' or an impossible date throws.
        ''' </summary>
        Private Shared Function GetDateTimefromMessage(message As String) As DateTime
            Dim yyyy As Integer = CInt(message.Substring(0, 4))
            Dim mm As Integer = CInt(message.Substring(4, 2))
            Dim dd As Integer = CInt(message.Substring(6, 2))
            Dim hh24 As Integer = CInt(message.Substring(8, 2))
            Dim mi As Integer = CInt(message.Substring(10, 2))

            Return New DateTime(yyyy, mm, dd, hh24, mi, 0)
        End Function

        ''' <summary>
        ''' Returns the text after "&lt;-&gt;" from each non-empty entry, in order, dropping empty
        ''' entries. For example, "0&lt;-&gt;Paris", "" and "2&lt;-&gt;Rome" give Paris and Rome. A
        ''' non-empty entry without the separator makes the (1) index throw.
        ''' </summary>
        Private Shared Function ParseAnswers(ByVal answers() As String) As String()
            Dim iAnswers As Integer
            If Not answers Is Nothing And answers.Length > 0 Then
                For Each key As String In answers
                    If key <> "" Then iAnswers += 1
                Next

                Dim arrAnswer(iAnswers - 1) As String
                Dim iAnswer As Integer
                For Each value In answers
                    If value <> "" Then
                        arrAnswer(iAnswer) = Strings.Split(value, "<->", -1, Strings.CompareMethod.Binary)(1)
                        iAnswer += 1
                    End If
                Next

                Return arrAnswer
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Checks one seed in three stages. First come the unused pre-sent tokens still within
        ''' tokenLifeSpan, then the current minute, then minutes before and after it up to
        ''' toleranceLevel + 1 away. For each candidate message, GetSelections or
        ''' GetSelectionsAcrossAnswers builds a selection, and the matching ValidateOTPPhrase
        ''' routine compares it and records a successful message in lastLogins.
        ''' </summary>
        Private Shared Function ValidateConditions(pincodeLength As Integer, enteredChars As String, seed As Byte(), PinPhrases() As String, PinPhraseAnswers() As String, toleranceLevel As Integer, tolerancePeriod As Integer, ByRef lastLogins As String(), ByRef preSendToken As String(), tokenLifeSpan As Integer, ByVal spreadAcrossAnswers As Boolean, ByRef validTimeOffSet As Integer, log As Logfile) As Boolean
            log.AddHeader2("ValidateConditions")

            ' Reset so a match on a pre-sent token or on the current minute reports offset 0,
            ' whatever value the caller passed in.
            validTimeOffSet = 0

            Dim timeFrame As DateTime
            Dim iIndex As Integer

            ' Gives each question without "<->" its array index as a prefix, so "Pet?" at index 2
            ' becomes "2<->Pet?" and can be matched to answers in the "index<->text" form. This
            ' writes into the caller's phrases array itself.
            For Each question In PinPhrases
                If Not question.Contains("<->") Then PinPhrases(iIndex) = iIndex.ToString & "<->" & question
                iIndex = iIndex + 1
            Next

            ' With only one answered question, the PIN cannot be spread over several answers, so
            ' the single-answer path is used.
            If ValidAnswerCountforQuestions(PinPhrases, PinPhraseAnswers, log) = 1 Then spreadAcrossAnswers = False

            ' Captured once so every tolerance offset below is counted from the same instant.
            timeFrame = DateTime.UtcNow


            ' Walks the pre-send tokens from last to first, so tokens with higher counters in a
            ' batch are tried before lower ones.
            If Not preSendToken Is Nothing AndAlso preSendToken.Length > 0 Then
                For i = preSendToken.Length - 1 To 0 Step -1
                    If Not preSendToken(i) Is Nothing AndAlso preSendToken(i).Contains("-") Then
                        Try
                            ' Only tokens still flagged "0" are tried, and the stamp before the
                            ' dash replaces the current minute as the message to hash.
                            If preSendToken(i).Split("-"c)(1).ToString = "0" Then
                                Dim time As String = preSendToken(i).Split("-"c)(0).ToString
                                ' The arguments follow the VB DateDiff order, now first and the
                                ' token's minute second. Read that way, the result is negative for
                                ' a past token: with tokenLifeSpan 60, a token from 45 minutes ago
                                ' gives -45 and is tried, while one from 90 minutes ago gives -90
                                ' and is skipped.
                                If Dates.DateDiff(Dates.DateInterval.Minute, DateTime.UtcNow, GetDateTimefromMessage(time), Dates.FirstDayOfWeek.Sunday, Dates.FirstWeekOfYear.Jan1) >= -tokenLifeSpan Then
                                    If spreadAcrossAnswers Then
                                        Dim selectionMultiAnswer As String = GetSelectionsAcrossAnswers(pincodeLength, time, seed, PinPhrases, PinPhraseAnswers, log)
                                        If ValidateOTPPhraseAcrossQuestions(selectionMultiAnswer, enteredChars, time, PinPhraseAnswers, toleranceLevel, tolerancePeriod, lastLogins, log) Then
                                            ' Marks this token and every older one as used, and
                                            ' hands the updated list back through ByRef
                                            ' preSendToken.
                                            preSendToken = SetPresendKeyAsUsed(time, preSendToken)
                                            Return True
                                        End If
                                    Else
                                        Dim selection As String = GetSelections(pincodeLength, time, seed, PinPhrases, PinPhraseAnswers, log)
                                        If ValidateOTPPhrase(selection, enteredChars, time, PinPhraseAnswers, toleranceLevel, tolerancePeriod, lastLogins, log) Then
                                            preSendToken = SetPresendKeyAsUsed(time, preSendToken)
                                            Return True
                                        End If
                                    End If
                                End If
                            End If

                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If

            ' The current message is the UTC minute plus the count of logins already recorded in
            ' that minute. After a success, a second login in the same minute is checked against a
            ' different message and so a different selection.
            Dim message As String = GetMessage(DateTime.UtcNow, lastLogins, log)

            If spreadAcrossAnswers Then
                ' The selection is computed before the check because it also rewrites the local
                ' PinPhrases and PinPhraseAnswers into the compacted, prefix-free arrays that the
                ' check indexes by answer number.
                Dim selectionMultiAnswer As String = GetSelectionsAcrossAnswers(pincodeLength, message, seed, PinPhrases, PinPhraseAnswers, log)
                If ValidateOTPPhraseAcrossQuestions(selectionMultiAnswer, enteredChars, message, PinPhraseAnswers, toleranceLevel, tolerancePeriod, lastLogins, log) Then Return True
                ' Tries offsets in the order -1, +1, -2, +2 and so on. toleranceLevel 2 covers
                ' offsets -3 to +3, seven minutes counting the current one. The first match stores
                ' its signed offset in validTimeOffSet.
                For i = 1 To toleranceLevel + 1
                    ' Each shifted minute gets its own login count, because GetMessage counts the
                    ' lastLogins entries whose stamp matches that minute.
                    message = GetMessage(Dates.DateAdd(Dates.DateInterval.Minute, -i, timeFrame), lastLogins, log)
                    selectionMultiAnswer = GetSelectionsAcrossAnswers(pincodeLength, message, seed, PinPhrases, PinPhraseAnswers, log)
                    log.AddText("Evaluating across questions previous period: " & selectionMultiAnswer, True, "ValidateConditions")
                    If ValidateOTPPhraseAcrossQuestions(selectionMultiAnswer, enteredChars, message, PinPhraseAnswers, toleranceLevel, tolerancePeriod, lastLogins, log) Then
                        validTimeOffSet = -i
                        log.AddText("Validation correct for period : " & i, True, "ValidateConditions")
                        Return True
                    Else
                        log.AddText("Evaluating : " & selectionMultiAnswer & " failed", True, "ValidateConditions")
                    End If

                    log.AddText("Evaluating across questions next period: " & selectionMultiAnswer, True, "ValidateConditions")
                    message = GetMessage(Dates.DateAdd(Dates.DateInterval.Minute, i, timeFrame), lastLogins, log)
                    selectionMultiAnswer = GetSelectionsAcrossAnswers(pincodeLength, message, seed, PinPhrases, PinPhraseAnswers, log)
                    If ValidateOTPPhraseAcrossQuestions(selectionMultiAnswer, enteredChars, message, PinPhraseAnswers, toleranceLevel, tolerancePeriod, lastLogins, log) Then
                        validTimeOffSet = i
                        log.AddText("Validation correct for period : " & i, True, "ValidateConditions")
                        Return True
                    Else
                        log.AddText("Evaluating across questions : " & selectionMultiAnswer & " failed", True, "ValidateConditions")
                    End If
                Next
            Else
                ' Single-answer path: GetSelections fixes one answer for all positions and, like
                ' the spread path, compacts the arrays that ValidateOTPPhrase then reads.
                Dim selection As String = GetSelections(pincodeLength, message, seed, PinPhrases, PinPhraseAnswers, log)
                If ValidateOTPPhrase(selection, enteredChars, message, PinPhraseAnswers, toleranceLevel, tolerancePeriod, lastLogins, log) Then Return True
                ' Same offset order as the spread path: -1, +1, -2, +2, up to toleranceLevel + 1
                ' minutes either side.
                For i = 1 To toleranceLevel + 1
                    message = GetMessage(Dates.DateAdd(Dates.DateInterval.Minute, -i, timeFrame), lastLogins, log)
                    selection = GetSelections(pincodeLength, message, seed, PinPhrases, PinPhraseAnswers, log)
                    log.AddText("Evaluating previous period: " & selection, True, "ValidateConditions")
                    If ValidateOTPPhrase(selection, enteredChars, message, PinPhraseAnswers, toleranceLevel, tolerancePeriod, lastLogins, log) Then
                        validTimeOffSet = -i
                        log.AddText("Validation correct for period : " & i, True, "ValidateConditions")
                        Return True
                    Else
                        log.AddText("Evaluating : " & selection & " failed", True, "ValidateConditions")
                    End If
                    log.AddText("Evaluating next period: " & selection, True, "ValidateConditions")
                    message = GetMessage(Dates.DateAdd(Dates.DateInterval.Minute, i, timeFrame), lastLogins, log)
                    selection = GetSelections(pincodeLength, message, seed, PinPhrases, PinPhraseAnswers, log)
                    If ValidateOTPPhrase(selection, enteredChars, message, PinPhraseAnswers, toleranceLevel, tolerancePeriod, lastLogins, log) Then
                        validTimeOffSet = i
                        log.AddText("Validation correct for period : " & i, True, "ValidateConditions")
                        Return True
                    Else
                        log.AddText("Evaluating  : " & selection & " failed", True, "ValidateConditions")
                    End If
                Next
            End If

            Return False
        End Function

        ''' <summary>
        ''' The selection has the form answerIndex-positions, for example "0-1,3,5,". Positions are
        ''' 1-based and become 0-based here, and the IsNumeric test drops the empty item after the
        ''' trailing comma. PinPhraseAnswers is the compacted, prefix-free array. For answer "PARIS"
        ''' and "0-1,3,5," the expected entry is "PRS", so "prs" passes because case is ignored.
        ''' </summary>
        Private Shared Function ValidateOTPPhrase(selection As String, enteredChars As String, lastLoginAttempt As String, PinPhraseAnswers As String(), toleranceLevel As Integer, tolerancePeriod As Integer, ByRef lastLogins As String(), log As Logfile) As Boolean
            log.AddHeader2("ValidateOTPPhrase")
            Dim selections As New List(Of Integer)
            Dim pincodes As String() = selection.Split("-"c)
            Dim Test As Boolean = True
            Dim CharPositions As String() = pincodes(1).Split(","c)

            For Each Character In CharPositions
                If Information.IsNumeric(Character) Then
                    selections.Add(CInt(Character) - 1)
                End If
            Next

            ' A position of 0, as in the pinless form "n-0", becomes -1 here and asks for the
            ' whole answer. It is compared case-insensitively, so its length must match too.
            If selections(0) = -1 Then
                If PinPhraseAnswers(CInt(pincodes(0))).ToUpper <> enteredChars.ToUpper Then Test = False
            Else
                ' Every character is checked even after a mismatch. An entry longer than the
                ' selection, or a position past the end of the answer, throws and fails the check.
                For i As Integer = 0 To enteredChars.Length - 1
                    Try
                        If PinPhraseAnswers(CInt(pincodes(0))).Substring(selections(i), 1).ToUpper <> enteredChars.Substring(i, 1).ToUpper Then Test = False
                    Catch ex As Exception
                        Test = False
                        Exit For
                    End Try
                Next
            End If

            ' Only a successful check records the message in lastLogins, and AppendLastLogin trims
            ' old entries at the same time.
            If Test Then AppendLastLogin(toleranceLevel, tolerancePeriod, lastLoginAttempt, lastLogins)

            Return Test
        End Function

        ''' <summary>
        ''' The selection pairs question indices with 1-based positions, for example "1+0+1-3,2,5,".
        ''' SortChallengeQuestions and ConvertToStandardSelection regroup this by question with
        ''' sorted positions, giving "0-2" and "1-3,5", the same order the challenge wording uses.
        ''' Typed characters are consumed across the groups in that order: the first must match
        ''' answer 0 at position 2, and the next two must match answer 1 at positions 3 and 5.
        ''' </summary>
        Private Shared Function ValidateOTPPhraseAcrossQuestions(selection As String, enteredChars As String, lastLoginAttempt As String, PinPhraseAnswers As String(), toleranceLevel As Integer, tolerancePeriod As Integer, ByRef lastLogins As String(), log As Logfile) As Boolean
            log.AddHeader2("ValidateOTPPhraseAcrossQuestions")
            Dim Test As Boolean = True
            Dim selections As List(Of String) = ConvertToStandardSelection(SortChallengeQuestions(selection))
            Dim i As Integer
            For Each selectionItem In selections
                Dim listSelection As New List(Of Integer)
                Dim pincodes As String() = selectionItem.Split("-"c)
                Dim CharPositions As String() = pincodes(1).Split(","c)

                For Each Character In CharPositions
                    If Information.IsNumeric(Character) Then
                        listSelection.Add(CInt(Character) - 1)
                    End If
                Next

                ' iSelection counts within one group while i runs across all groups, so each group
                ' takes only as many characters as it has positions.
                For iSelection As Integer = 0 To enteredChars.Length - 1
                    If iSelection >= listSelection.Count Then Exit For
                    Try
                        If PinPhraseAnswers(CInt(pincodes(0))).Substring(listSelection(iSelection), 1).ToUpper <> enteredChars.Substring(i, 1).ToUpper Then
                            Return False
                        End If
                    Catch ex As Exception
                        ' Any exception, such as a position past the end of the answer, fails the
                        ' whole check.
                        Return False
                    End Try
                    i += 1
                Next
            Next

            ' i is the number of characters matched. If it is lower than the number typed, some
            ' characters have no position to check them, so the entry is rejected.
            If i < enteredChars.Length Then Test = False

            If Test Then AppendLastLogin(toleranceLevel, tolerancePeriod, lastLoginAttempt, lastLogins)

            Return Test
        End Function
        ''' <summary>
        ''' Builds the wording for one question's positions: ordinals from ParseWording joined with
        ''' commas and " and ", then " character(s) from " and the question text. When two or more
        ''' positions are given, challengeSelections must end with a comma, because the last split
        ''' item is dropped. For pincodeLength 3, "0-1,3,5," and a five-letter answer, the result is
        ''' " 1st, 3rd and last characters from " followed by question 0. Pinless mode returns only
        ''' the " characters from " part and the question.
        ''' </summary>
        Private Shared Function GenerateChallengeQuestion(ByVal pincodeLength As Integer, ByVal challengeSelections As String, ByVal answeredQuestions() As String, ByVal rawAnswers() As String, ByVal spreadAcrossAnswers As Boolean) As String
            Dim selPositions As New StringBuilder(" ")
            Dim singularStatus As Boolean = True

            Dim selection() As String = challengeSelections.Split("-"c)
            Dim challengePositions As New List(Of Integer)
            Dim positions() As String = selection(1).Split(","c)

            ' A single item has no trailing comma, as with the pinless "n-0", so it is taken as it
            ' is.
            If positions.Length < 2 Then
                challengePositions.Add(CInt(positions(0)))
            Else
                For index As Integer = 0 To positions.Length - 2
                    challengePositions.Add(CInt(positions(index)))
                Next
            End If

            challengePositions.Sort()

            For extractPosition As Integer = 0 To challengePositions.Count - 1
                selPositions.Append(ParseWording(challengePositions(extractPosition), rawAnswers(CInt(selection(0))).Length))
                ' Fewer positions than pincodeLength occurs when the PIN is spread over several
                ' questions. Separators then follow this group's own count, and a group of one
                ' switches the wording to the singular "character".
                If challengePositions.Count < pincodeLength Then
                    If challengePositions.Count = 1 Then
                        selPositions.Append("")
                        singularStatus = False
                    ElseIf extractPosition = challengePositions.Count - 2 Then
                        selPositions.Append(" and ")
                    ElseIf extractPosition = challengePositions.Count - 1 Then
                        selPositions.Append("")
                    Else
                        selPositions.Append(", ")
                    End If
                Else
                    ' Otherwise the group holds the whole PIN, and separators are placed by
                    ' pincodeLength: ", " between items, " and " before the last.
                    If extractPosition = pincodeLength - 2 Then
                        selPositions.Append(" and ")
                    ElseIf extractPosition = pincodeLength - 1 Then
                        selPositions.Append("")
                    Else
                        selPositions.Append(", ")
                    End If
                End If
            Next

            Dim characters As New StringBuilder
            If singularStatus Then
                characters.Append(" characters from ")
            Else
                characters.Append(" character from ")
            End If

            ' answeredQuestions is the compacted question array, indexed by the answer number
            ' taken from the selection.
            characters.Append(answeredQuestions(CInt(selection(0))).ToString)
            If pincodeLength = 0 Then
                Return characters.ToString()
            Else
                Return selPositions.ToString & characters.ToString
            End If
        End Function

        ''' <summary>
        ''' Encodes each question and position pair as two characters: the question as an uppercase
        ''' letter counted from A, and the position as a lowercase letter counted from a. Sorting
        ''' then groups pairs by question and orders positions within each group. For "1+0+1-3,2,5,"
        ''' the pairs become "Bd", "Ac" and "Bf", which sort to "Ac", "Bd", "Bf". The loop runs over
        ''' the question list, so the empty item after the trailing comma in positions is never
        ''' read.
        ''' </summary>
        Private Shared Function SortChallengeQuestions(selection As String) As List(Of String)
            Dim lstSortedSelection As New List(Of String)
            Dim pincodes As String() = selection.Split("-"c)
            Dim questions = pincodes(0).Split("+"c)
            Dim positions As String() = pincodes(1).Split(","c)
            For i = 0 To questions.Length - 1
                lstSortedSelection.Add(Strings.Chr(65 + CInt(questions(i))) & Strings.Chr(97 + CInt(positions(i))).ToString())
            Next

            lstSortedSelection.Sort()
            Return lstSortedSelection
        End Function

        ''' <summary>
        ''' Keeps only the answers whose index prefix equals the prefix of some question and writes
        ''' them back through ByRef PinPhraseAnswers, still in "index&lt;-&gt;text" form. An empty
        ''' answer or question list, or no match at all, leaves the array unchanged.
        ''' </summary>
        Private Function RetrieveValidAnsweredQuestions(PinPhraseQuestions As String(), ByRef PinPhraseAnswers As String(), log As Logfile) As Boolean
            log.AddHeader2("RetrieveValidAnsweredQuestions")
            Dim answers As New List(Of String)
            Dim questions As New List(Of String)

            log.AddText("Determining which questions have valid answers.", True, "RetrieveValidAnsweredQuestions")

            If PinPhraseAnswers.Length = 0 Then
                log.AddText("Client does not have a valid answers.", True, "RetrieveValidAnsweredQuestions")
                Return False
            End If

            If PinPhraseQuestions.Length = 0 Then
                log.AddText("No valid questions have been provided.", True, "RetrieveValidAnsweredQuestions")
                Return False
            End If

            For Each pinPhrasequestion In PinPhraseQuestions
                questions.Add(Strings.Split(pinPhrasequestion, "<->", -1, Strings.CompareMethod.Binary)(0))
            Next

            For Each answer In PinPhraseAnswers
                If questions.Contains(Strings.Split(answer, "<->", -1, Strings.CompareMethod.Binary)(0)) Then
                    log.AddText("A valid answer is available for the supplied questions.", True, "RetrieveValidAnsweredQuestions")
                    answers.Add(answer)
                End If
            Next

            Try
                If answers.Count > 0 Then
                    log.AddText("Valid answers have been provided for the supplied questions.", True, "RetrieveValidAnsweredQuestions")
                    PinPhraseAnswers = answers.ToArray
                Else
                    log.AddText("No valid answers have been provided for the supplied questions. Returning false", True, "RetrieveValidAnsweredQuestions")
                    Return False
                End If
            Catch ex As Exception
                log.AddText("An unexpected error occurred. " & ex.Message, True, "RetrieveValidAnsweredQuestions")
                Return False
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Counts answers whose prefix before "&lt;-&gt;" equals the prefix of some question, so
        ''' both arrays must already carry prefixes; that is why callers add them first. For
        ''' questions "0&lt;-&gt;A", "1&lt;-&gt;B", "2&lt;-&gt;C" and answers "0&lt;-&gt;x",
        ''' "2&lt;-&gt;y", "5&lt;-&gt;z" the count is 2. Repeated answers for one question are each
        ''' counted. Any exception, including one from a Nothing array, is logged and gives 0.
        ''' </summary>
        Private Shared Function ValidAnswerCountforQuestions(PinPhraseQuestions As String(), PinPhraseAnswers As String(), log As Logfile) As Integer
            log.AddHeader2("ValidAnswerCountforQuestions")
            Dim count = 0
            Dim questions As New List(Of String)

            Try
                log.AddText("Checking whether client has valid answers to available questions.", True, "ValidAnswerCountforQuestions")

                If PinPhraseAnswers.Length = 0 Then
                    log.AddText("Client does not have a valid answers.", True, "ValidAnswerCountforQuestions")
                    Return 0
                End If

                If PinPhraseQuestions.Length = 0 Then
                    log.AddText("No valid questions have been provided.", True, "ValidAnswerCountforQuestions")
                    Return 0
                End If

                For Each PinPhrasequestion In PinPhraseQuestions
                    questions.Add(Strings.Split(PinPhrasequestion, "<->", -1, Strings.CompareMethod.Binary)(0))
                Next

                For Each answer In PinPhraseAnswers
                    If questions.Contains(Strings.Split(answer, "<->", -1, Strings.CompareMethod.Binary)(0)) Then
                        log.AddText("A valid answer is available for the supplied questions.", True, "ValidAnswerCountforQuestions")
                        count = count + 1
                    End If
                Next
                log.AddText("Function complete. Returning " & count.ToString, True, "ValidAnswerCountforQuestions")
                questions.Clear()

                Return count
            Catch ex As Exception
                log.AddText("An unexpected error occurred determining validAnswers in existence. " & ex.Message, True, "ValidAnswerCountforQuestions")
            End Try
            Return 0
        End Function


        ''' <summary>
        ''' Formats the challenge message . Removes the unwanted words from the string
        ''' </summary>
        ''' <param name="pincodeLength">Pincode length based on which the parsing will be done</param>
        ''' <param name="message">Challenge message based on which the parsing will be done</param>
        ''' <returns>String</returns>
        Public Shared Function FormatPinPhraseChallengeMessage(pincodeLength As Integer, message As String) As String
            ' In pinless mode the user types a whole answer, so "the characters from " is removed
            ' and only the question wording is left. Other modes return the message unchanged.
            If pincodeLength = 0 Then
                Return message.Replace("the characters from ", "")
            Else
                Return message
            End If
        End Function

        ''' <summary>
        ''' Generates a challenge message.
        ''' </summary>
        ''' <param name="pincodeLength">Length of the pincode. Set as 0 for a pinless challenge.</param>
        ''' <param name="message">Message used (typically current date in yyyyMMddHHmm)</param>
        ''' <returns>String</returns>
        Public Shared Function GenerateChallengeMessage(pincodeLength As Integer, message As String, seed As String, questions() As String, answers() As String, spreadAcrossAnswers As Boolean) As String
            ' Overloads without a log create a new Logfile on each call.
            Return GenerateChallengeMessage(pincodeLength, message, seed, questions, answers, spreadAcrossAnswers, New Logfile)
        End Function

        Public Shared Function GenerateChallengeMessage(pincodeLength As Integer, message As String, seed As Byte(), questions() As String, answers() As String, spreadAcrossAnswers As Boolean) As String
            Return GenerateChallengeMessage(pincodeLength, message, seed, questions, answers, spreadAcrossAnswers, New Logfile)
        End Function

        Public Shared Function GenerateChallengeMessage(pincodeLength As Integer, message As String, seed As String, questions() As String, answers() As String, spreadAcrossAnswers As Boolean, log As Logfile) As String

            ' The seed text is decoded by SeedStringToByteArray, so its length decides whether it
            ' is read as GUIDs, hex or UTF-8 text.
            Return GenerateChallengeMessage(pincodeLength, message, SeedStringToByteArray(seed, log), questions, answers, spreadAcrossAnswers, log)
        End Function


        ''' <summary>
        ''' Generates a challenge message.
        ''' </summary>
        ''' <param name="pincodeLength">Length of the pincode. Set as 0 for a pinless challenge.</param>
        ''' <param name="message">Message used (typically current date in yyyyMMddHHmm)</param>
        ''' <returns>String</returns>
        Public Shared Function GenerateChallengeMessage(pincodeLength As Integer, message As String, seed As Byte(), questions() As String, answers() As String, spreadAcrossAnswers As Boolean, log As Logfile) As String
            ' Uses the same selection routines as validation, so the positions shown are the ones
            ' ValidatePinPhrase checks when it computes the same message from the same seed.
            ' Returns "" when no question has an answer, or when the message or seed is empty.
            log.AddHeader1("GenerateChallengeMessage")

            Dim ChallengeMessage As String = String.Empty
            Dim selection As String
            Dim challengeQuestion As String
            ' These locals first refer to the caller's arrays, so the prefixing loop writes into
            ' the caller's questions. The selection call then replaces the locals with compacted
            ' copies, which GenerateChallengeQuestion reads.
            Dim PinPhrases() As String = questions
            Dim PinPhraseAnswers() As String = answers
            Dim iQuestion As Integer = 0
            Dim challengeQuestions As List(Of String)
            For Each question In PinPhrases
                If Not question.Contains("<->") Then PinPhrases(iQuestion) = iQuestion.ToString & "<->" & question
                iQuestion = iQuestion + 1
            Next
            Dim iValidAnswerCount As Integer = ValidAnswerCountforQuestions(PinPhrases, PinPhraseAnswers, log)
            Dim itmQuestion As Integer

            If iValidAnswerCount = 0 Or message.Length = 0 Or seed.Length = 0 Then Return ""
            ' A single answered question, or pinless mode, forces the single-question wording.
            If iValidAnswerCount = 1 Or pincodeLength = 0 Then spreadAcrossAnswers = False

            If spreadAcrossAnswers Then
                selection = GetSelectionsAcrossAnswers(pincodeLength, message, seed, PinPhrases, PinPhraseAnswers, log)
                ' Grouped by question in sorted order, for example "0-2" and "1-3,5". This is the
                ' order in which the validator expects the characters.
                challengeQuestions = ConvertToStandardSelection(SortChallengeQuestions(selection))
                If Not challengeQuestions Is Nothing AndAlso challengeQuestions.Count > 0 Then
                    For Each ChallengeSelection In challengeQuestions
                        ' The appended comma supplies the trailing empty item that
                        ' GenerateChallengeQuestion drops from multi-item selections. So "1-3,5,"
                        ' yields positions 3 and 5, and "0-2," yields 2.
                        challengeQuestion = GenerateChallengeQuestion(pincodeLength, ChallengeSelection & ",", PinPhrases, PinPhraseAnswers, spreadAcrossAnswers)
                        ChallengeMessage = ChallengeMessage & challengeQuestion
                        itmQuestion = itmQuestion + 1
                        ' Joins the parts as "A, the B and the C": parts before the next-to-last
                        ' are followed by ", the", the next-to-last by " and the", and the last by
                        ' nothing. With two groups only " and the" appears.
                        If itmQuestion < challengeQuestions.Count - 1 Then
                            ChallengeMessage = ChallengeMessage & ", the"
                        ElseIf itmQuestion < challengeQuestions.Count Then
                            ChallengeMessage = ChallengeMessage & " and the"
                        End If
                    Next
                End If
            Else
                selection = GetSelections(pincodeLength, message, seed, PinPhrases, PinPhraseAnswers, log)
                challengeQuestion = GenerateChallengeQuestion(pincodeLength, selection, PinPhrases, PinPhraseAnswers, spreadAcrossAnswers)
                ChallengeMessage = ChallengeMessage & challengeQuestion
            End If

            Return ChallengeMessage
        End Function

        ''' <summary>
        ''' Converts the seedString into a byte array
        ''' </summary>
        ''' <param name="seed">GUID or 128 HEX seed based on which the challengeSeedString is converted.</param>
        ''' <returns>Byte array</returns>
        Public Shared Function SeedStringToByteArray(seed As String, log As Logfile) As Byte()
            ' Chooses the decoding by length alone. 36 characters are read as one GUID (16 bytes),
            ' 72 as two GUIDs back to back (32 bytes), 32 or 64 as hex (16 or 32 bytes), and any
            ' other non-zero length as the UTF-8 bytes of the text. A 36- or 72-character string
            ' that is not a valid GUID throws from the Guid constructor, and an empty string
            ' throws FormatException.
            log.AddHeader1("SeedStringToByteArray")
            log.AddText("Received value. Seed length = " & seed.Length.ToString, True, "SeedStringToByteArray")

            Select Case seed.Length
                Case 36
                    log.AddText("Returning 128 bit byte array from a single GUID", True, "SeedStringToByteArray")
                    Return New Guid(seed).ToByteArray()
                Case 72
                    log.AddText("Returning 256 bit byte array from a double GUID", True, "SeedStringToByteArray")
                    ' Left and Right take the first and last 36 characters, and their GUID bytes
                    ' are joined in that order.
                    Return New Guid(Strings.Left(seed, 36)).ToByteArray.Concat(New Guid(Strings.Right(seed, 36)).ToByteArray).ToArray
                Case 32
                    log.AddText("Returning as a 128Bit byte array from HEX string", True, "SeedStringToByteArray")
                    Return ConvertHexStringToByteArray(seed)
                Case 64
                    log.AddText("Returning as a 256Bit byte array from HEX string", True, "SeedStringToByteArray")
                    Return ConvertHexStringToByteArray(seed)
                Case 0
                    log.AddText("An invalid byte array type received", True, "SeedStringToByteArray")
                    Throw New FormatException("Seed should contain either 32 or 64 HEX characters or single or double GUIDs as string.")
                Case Else
                    Return New UTF8Encoding().GetBytes(seed)
            End Select
        End Function

        ''' <summary>
        ''' Converts a byte array into a HEX string.
        ''' </summary>
        ''' <param name="arrByte">Byte Array that needs conversion</param>
        Public Shared Function ConvertByteArrayToHexString(arrByte() As Byte) As String
            ' BitConverter writes uppercase byte pairs separated by dashes, such as "0A-FF".
            ' Removing the dashes gives "0AFF".
            Return BitConverter.ToString(arrByte).Replace("-", "")
        End Function

        ''' <summary>
        ''' Converts hex to byte array
        ''' </summary>
        ''' <param name="hexString">String containing hex values that need to be converted to byte array</param>
        ''' <returns>Byte array</returns>
        Public Shared Function ConvertHexStringToByteArray(hexString As String) As Byte()
            ' Reads the string two characters at a time as base-16 bytes, so "0AFF" gives 10 and
            ' 255. An even length is expected, and a pair that is not hex makes Convert.ToByte
            ' throw.
            Dim length As Integer = hexString.Length
            Dim bytes(CInt(length / 2) - 1) As Byte
            For i As Integer = 0 To length - 2 Step 2
                bytes(CInt(i / 2)) = Convert.ToByte(hexString.Substring(i, 2), 16)
            Next
            Return bytes
        End Function

        ''' <summary>
        ''' Turns a 1-based position into an English ordinal for the challenge text. The st, nd and
        ''' rd cases are tested first, so they win over "2nd last" and "last". For a five-letter
        ''' answer, position 4 reads "2nd last" and 5 reads "last", but for a three-letter answer
        ''' position 3 reads "3rd". Positions 11, 12 and 13 fall to the default and read "11th",
        ''' "12th" and "13th".
        ''' </summary>
        Private Shared Function ParseWording(ByVal value As Integer, answerLength As Integer) As String
            Select Case value
                Case 1, 21, 31, 41, 51, 61, 71, 81, 91
                    Return value.ToString & "st"
                Case 2, 22, 32, 42, 52, 62, 72, 82, 92
                    Return value.ToString & "nd"
                Case 3, 23, 33, 43, 53, 63, 73, 83, 93
                    Return value.ToString & "rd"
                Case answerLength - 1
                    Return "2nd last"
                Case answerLength
                    Return "last"
                Case Else
                    Return value.ToString & "th"
            End Select
        End Function

        ''' <summary>
        ''' Gets the message for which the OTP  is to be generated
        ''' </summary>
        ''' <param name="currentTimePeriod">Current time period </param>
        ''' <param name="lastLogins">Array of the last login time </param>
        ''' <returns>String</returns>
        Public Shared Function GetMessage(currentTimePeriod As DateTime, lastLogins As String()) As String
            Return GetMessage(currentTimePeriod, lastLogins, New Logfile)
        End Function

        Public Shared Function GetMessage(currentTimePeriod As DateTime, lastLogins As String(), log As Logfile) As String
            ' The time becomes its UTC yyyyMMddHHmm stamp through GetDateTime before earlier
            ' logins are counted against it.
            Return GetMessage(GetDateTime(currentTimePeriod, log), lastLogins, log)
        End Function

        ''' <summary>
        ''' Gets the message for which the OTP  is to be generated
        ''' </summary>
        ''' <param name="log">Logfile.</param>
        ''' <returns>String containing the current date in yyyyMMddHHmm format</returns>
        Public Shared Function GetDateTime(log As Logfile) As String
            Return GetDateTime(DateTime.UtcNow, log)
        End Function

        ''' <summary>
        ''' Gets the message for which the OTP  is to be generated
        ''' </summary>
        ''' <param name="timeFrame">Equivalent date and time of </param>
        ''' <param name="log">Logfile.</param>
        ''' <returns>String containing the current date in yyyyMMddHHmm format</returns>
        Public Shared Function GetDateTime(timeFrame As DateTime, log As Logfile) As String
            ' ToUniversalTime leaves a Utc value unchanged and converts a Local one. A value of
            ' Unspecified kind is treated as local and shifted as well.
            log.AddHeader1("GetDateTime")
            Dim currentPeriod As String = timeFrame.ToUniversalTime().ToString("yyyyMMddHHmm")
            log.AddText(String.Format("Time period for {0} = {1}", timeFrame, currentPeriod), True, "GetDateTime")
            Return currentPeriod
        End Function

        ''' <summary>
        ''' Gets the message for which the OTP  is to be generated
        ''' </summary>
        ''' <param name="currentTimePeriod">Current time period </param>
        ''' <param name="lastLogins">Array of the last login time </param>
        ''' <returns>String</returns>
        Public Shared Function GetMessage(currentTimePeriod As String, lastLogins As String(), log As Logfile) As String
            ' Builds the hash message: the minute stamp plus a field counting earlier logins in
            ' that minute. With no login list, an empty list or only empty entries, the field is
            ' "0000". Otherwise the count of entries whose first 12 characters equal the stamp
            ' goes through PadString with width 4 and fill "0". The count makes a second login in
            ' the same minute hash a different message.
            log.AddHeader1("GetMessage")
            log.AddText("Received values : currentTimePeriod           = " & currentTimePeriod.ToString, True, "GetMessage")
            Dim message As String
            Dim validLogins As New List(Of String)
            Dim count As Integer

            If lastLogins Is Nothing Then
                message = currentTimePeriod & "0000"
            Else
                If lastLogins.Length = 0 Then
                    message = currentTimePeriod & "0000"
                Else
                    For Each login As String In lastLogins
                        If Not login = "" Then
                            validLogins.Add(login)
                        End If
                    Next
                    validLogins.Sort()
                    log.AddText("Received value. CurrentTimePeriod  = " & currentTimePeriod, True, "GetMessage")

                    If validLogins Is Nothing Then
                        log.AddText("Next OTP field               = 0000", True, "GetMessage")
                        message = currentTimePeriod & "0000"
                    Else
                        If validLogins.Count = 0 Then
                            log.AddText("Next OTP field               = 0000", True, "GetMessage")
                            message = currentTimePeriod & "0000"
                        Else
                            Dim lastLoginMatch As Boolean = False
                            For Each lastLogin As String In validLogins
                                If lastLogin Is Nothing Then Exit For
                                ' Compares only the first 12 characters, the minute stamp; Text
                                ' mode ignores case, which has no effect on digits.
                                If Strings.StrComp(Strings.Left(lastLogin, 12), Strings.Left(currentTimePeriod, 12), Strings.CompareMethod.Text) = 0 Then
                                    count = count + 1
                                    lastLoginMatch = True
                                End If
                            Next
                            If lastLoginMatch = False Then count = 0
                            log.AddText("Next OTP field               = " & count.ToString, True, "GetMessage")
                            message = currentTimePeriod & PadString(count.ToString, 4, "0", False)
                        End If
                    End If
                End If
            End If
            Return message
        End Function


        ''' <summary>
        ''' The seed text is keyed as its UTF-8 bytes, with none of the GUID or hex decoding done by
        ''' SeedStringToByteArray.
        ''' </summary>
        Public Shared Function GenerateCodeString(message As String, seed As String) As String
            Dim u8 As New UTF8Encoding()
            Return GenerateCodeString(message, u8.GetBytes(seed))
        End Function

        Public Shared Function GenerateCodeString(message As String, guid As Guid) As String
            Return GenerateCodeString(message, guid.ToByteArray)
        End Function

        ''' <summary>
        ''' Produces the digit string that the selection routines walk. The message is parsed as a
        ''' 64-bit integer, and its 8 bytes, in the platform's byte order, are hashed with
        ''' HMAC-SHA256 under the seed. Each of the 32 hash bytes is written as an unpadded decimal
        ''' number, so the result is 32 to 96 decimal digits. Message text that is not a whole
        ''' number within Long range throws.
        ''' </summary>
        Public Shared Function GenerateCodeString(message As String, arrByte As Byte()) As String
            Dim HMACSHA256Final As New StringBuilder
            Dim MessageBytes As Byte()
            Dim hash As Byte()

            MessageBytes = BitConverter.GetBytes(Convert.ToInt64(message))
            Using hmac = New HMACSHA256(arrByte)
                hash = hmac.ComputeHash(MessageBytes)
            End Using

            For Each item In hash
                HMACSHA256Final.Append(item.ToString)
            Next

            Return HMACSHA256Final.ToString
        End Function

        ''' <summary>
        ''' Retrieves the shortest answer length from the array that is passed and returns it.
        ''' </summary>
        ''' <param name="answers">Array of strings containing the possible answers</param>
        ''' <returns>Integer</returns>
        ''' <remarks>The shortest answer length will serve as the ceiling for the pincode length when the system is used with more than one answer.</remarks>
        Public Shared Function GetShortestAnswerLength(ByRef answers As String()) As Integer
            ' Takes the text after "<->" where it exists and is non-empty, otherwise the whole
            ' entry, and returns the shortest length. "0<->Paris" and "1<->Rome" give 4. A Nothing
            ' or empty array gives 0. An array whose entries are all empty leaves nothing for Min,
            ' which then throws.
            Dim answerList As New List(Of String)

            If Not answers Is Nothing AndAlso answers.Length > 0 Then
                For Each answer In answers
                    If Not String.IsNullOrEmpty(answer) Then
                        If answer.Contains("<->") AndAlso Not String.IsNullOrEmpty(Strings.Split(answer, "<->", -1, Strings.CompareMethod.Binary)(1)) Then
                            answerList.Add(Strings.Split(answer, "<->", -1, Strings.CompareMethod.Binary)(1))
                        Else
                            answerList.Add(answer)
                        End If

                    End If
                Next
                Return answerList.Min(Function(s) s.Length)
            End If

            Return 0
        End Function
        ''' <summary>
        ''' Replaces both arrays with parallel, prefix-free lists of answered questions only. For
        ''' each non-empty answer, every question with the same index prefix adds the answer text
        ''' and the question text, provided the answer text is not empty, so index k in both results
        ''' names the same pair. Questions "0&lt;-&gt;Pet?" and "1&lt;-&gt;City?" with answer
        ''' "1&lt;-&gt;Rome" give ["City?"] and ["Rome"]. The arrays are replaced only when some
        ''' question scanned carries "&lt;-&gt;", so a second pass over its own output does not
        ''' replace them again.
        ''' </summary>
        Private Shared Sub DetermineAnsweredQuestionsandAnswers(ByRef questions As String(), ByRef answers As String())
            Dim newAnswers As New List(Of String)
            Dim newQuestions As New List(Of String)

            newAnswers.Clear()
            newQuestions.Clear()

            Dim bHasIndex As Boolean

            If Not answers Is Nothing AndAlso answers.Length > 0 Then
                For Each answer As String In answers
                    If Not String.IsNullOrEmpty(answer) Then
                        For Each question As String In questions
                            If Strings.InStr(question, "<->", Strings.CompareMethod.Text) > 0 Then bHasIndex = True
                            If Strings.Split(answer, "<->", -1, Strings.CompareMethod.Binary)(0) = Strings.Split(question, "<->", -1, Strings.CompareMethod.Binary)(0) Then
                                If Not String.IsNullOrEmpty(Strings.Split(answer, "<->", -1, Strings.CompareMethod.Binary)(1)) Then
                                    newAnswers.Add(Strings.Split(answer, "<->", -1, Strings.CompareMethod.Binary)(1))
                                    newQuestions.Add(Strings.Split(question, "<->", -1, Strings.CompareMethod.Binary)(1))
                                End If
                            End If
                        Next
                    End If
                Next
                If bHasIndex Then
                    answers = newAnswers.ToArray
                    questions = newQuestions.ToArray
                End If
            End If
        End Sub

        ''' <summary>
        ''' Like GetSelections, but draws a new answer for every position, so one PIN can mix
        ''' characters from several questions. Walking the HMAC digits from index 1 in steps of 3,
        ''' one digit picks an answer and the next three-digit group picks a position in it. A pair
        ''' is kept only if no earlier pair, even one from another answer, already has that position
        ''' number. Returns Nothing when there are no answers; otherwise the result looks like
        ''' "1+0+1-3,2,5,".
        ''' </summary>
        Private Shared Function GetSelectionsAcrossAnswers(pincodeLength As Integer, message As String, seed As Byte(), ByRef questions As String(), ByRef answers As String(), log As Logfile) As String
            log.AddHeader2("GetSelectionsAcrossAnswers")

            log.AddText("Received values : message            = " & message.ToString, True, "GetSelectionsAcrossAnswers")
            Dim answerNumber As Integer = -1
            Dim answerPosition As Integer
            Dim answerLength As Integer
            Dim hexSeed As String
            Dim i As Integer
            Dim selection As New List(Of Integer)
            Dim questionSelection As String = String.Empty

            If Not answers Is Nothing AndAlso answers.Length > 0 Then
                DetermineAnsweredQuestionsandAnswers(questions, answers)
            Else
                log.AddText("No answers have been provisioned for this user.", True, "GetSelectionsAcrossAnswers")
                Return Nothing
            End If

            If questions Is Nothing Then
                log.AddText("No questions have been provisioned for this user.", True, "GetSelectionsAcrossAnswers")
                Throw New ApplicationException("No questions have been provisioned for this user.")
            End If

            hexSeed = GenerateCodeString(message, seed)
            If Not String.IsNullOrEmpty(hexSeed) Then
                If questions.Length = 1 Then
                    answerNumber = 0
                    answerLength = answers(answerNumber).Length
                End If
                While selection.Count < pincodeLength
                    i += 1
                    For currentEntry As Integer = 1 To hexSeed.Length - 3 Step 3
                        If answerNumber = -1 And selection.Count < pincodeLength Then
                            ' Digits 0 and 1 both select the first answer, and a digit above the
                            ' answer count is skipped so the next group is read as an answer digit
                            ' instead.
                            If CInt(hexSeed.Substring(currentEntry, 1)) <= questions.Length Then
                                If CInt(hexSeed.Substring(currentEntry, 1)) > 0 Then
                                    answerPosition = CInt(hexSeed.Substring(currentEntry, 1)) - 1
                                Else
                                    answerPosition = CInt(hexSeed.Substring(currentEntry, 1))
                                End If
                                answerNumber = answerPosition
                                answerLength = answers(answerNumber).Length
                                If pincodeLength > answerLength Then
                                    Throw New ApplicationException("Required answer length is smaller than the requested position count. Saved user answer is invalid.")
                                End If
                            End If
                        Else
                            If selection.Count = pincodeLength Then Exit For
                            Dim currentItem As Integer = CInt(hexSeed.Substring(currentEntry, 3))
                            ' Operator precedence makes this (n / answerLength) Mod answerLength
                            ' in floating point, rounded by CInt to the nearest integer with ties
                            ' to even. For n = 137 and length 5, 27.4 Mod 5 = 2.4, giving 2 and
                            ' position 3. For n = 123, 24.6 Mod 5 = 4.6 rounds to 5, which equals
                            ' the length and is never added.
                            currentItem = CInt(currentItem / answerLength Mod answerLength)
                            If Not selection.Contains(currentItem + 1) And currentItem < answerLength And selection.Count < pincodeLength Then
                                selection.Add(currentItem + 1)
                                questionSelection = questionSelection & answerPosition.ToString & "+"
                            ElseIf selection.Count >= pincodeLength Then
                                Exit For
                            End If
                            ' Whether or not the position was kept, the next digit picks an answer
                            ' again, so each attempt costs one answer digit and one three-digit
                            ' group.
                            answerNumber = -1
                        End If
                    Next
                End While
            End If

            Dim validPositions As String = String.Empty
            ' Positions stay in draw order, unsorted, because each one must remain aligned with
            ' its question in questionSelection.
            For i = 0 To pincodeLength - 1
                validPositions = validPositions & selection.Item(i).ToString & ","
            Next

            ' Removes the trailing "+" so the question list splits into exactly one item per
            ' position.
            If Strings.Right(questionSelection, 1) = "+" Then questionSelection = questionSelection.Substring(0, questionSelection.Length - 1)

            Return questionSelection.ToString & "-" & validPositions

        End Function

        ''' <summary>
        ''' Turns the sorted two-letter codes back into one "question-positions" string per
        ''' question, merging runs that share a question letter. "Ac", "Bd" and "Bf" become "0-2"
        ''' and "1-3,5". Positions come out without a trailing comma.
        ''' </summary>
        Private Shared Function ConvertToStandardSelection(lstMultipleQuestionSelection As List(Of String)) As List(Of String)
            Dim lstSelection As New List(Of String)
            Dim sQuestion As String = ""
            Dim sSelection As String = ""
            If lstMultipleQuestionSelection Is Nothing AndAlso lstMultipleQuestionSelection.Count = 0 Then Return Nothing

            For i = 0 To lstMultipleQuestionSelection.Count - 1
                If Not lstMultipleQuestionSelection.Item(i).Substring(0, 1) = sQuestion Then
                    If Not sSelection = "" Then
                        lstSelection.Add(sSelection)
                    End If
                    sSelection = (Strings.Asc(lstMultipleQuestionSelection.Item(i).Substring(0, 1)) - 65).ToString & "-" & (Strings.Asc(lstMultipleQuestionSelection.Item(i).Substring(1, 1)) - 97).ToString
                    sQuestion = lstMultipleQuestionSelection.Item(i).Substring(0, 1)
                Else
                    sSelection = sSelection & "," & (Strings.Asc(lstMultipleQuestionSelection.Item(i).Substring(1, 1)) - 97).ToString
                End If
            Next
            lstSelection.Add(sSelection)
            Return lstSelection
        End Function
        ''' <summary>
        ''' Chooses one answer, and sorted positions within it, from the HMAC digits of message
        ''' under seed. The first digit, from index 1 in steps of 3, that does not exceed the answer
        ''' count picks the answer, with 0 and 1 both meaning the first. Each following three-digit
        ''' group then gives a position until pincodeLength distinct ones are found. The result
        ''' looks like "2-1,4,6,".
        ''' </summary>
        Private Shared Function GetSelections(pincodeLength As Integer, message As String, seed As Byte(), ByRef questions As String(), ByRef answers As String(), log As Logfile) As String
            log.AddHeader2("GetSelections")
            Dim answerNumber As Integer = -1
            Dim answerPosition As Integer
            Dim answerLength As Integer
            Dim hexSeed As String
            Dim i As Integer
            Dim selection As New List(Of Integer)
            Dim pincodeTempLength As Integer

            ' Pinless mode still draws three positions so the loop runs as usual, but only the
            ' answer number is returned. A pinless answer must therefore be at least three
            ' characters long.
            If pincodeLength = 0 Then
                pincodeTempLength = 3
            Else
                pincodeTempLength = pincodeLength
            End If

            log.AddText("Received values : message            = " & message.ToString, True, "GetSelections")

            If Not answers Is Nothing AndAlso answers.Length > 0 Then
                DetermineAnsweredQuestionsandAnswers(questions, answers)
            Else
                log.AddText("No answers have been provisioned for this user.", True, "GetSelections")
                Return Nothing
            End If

            If questions Is Nothing Then
                log.AddText("No questions have been provisioned for this user.", True, "GetSelections")
                Throw New ApplicationException("No questions have been provisioned for this user.")
            End If

            hexSeed = GenerateCodeString(message, seed)
            If Not String.IsNullOrEmpty(hexSeed) Then
                ' With one question, the answer is fixed at 0 and its length is read up front, so
                ' the digit groups go straight to positions.
                If questions.Length = 1 Then
                    answerNumber = 0
                    answerLength = answers(answerNumber).Length
                End If
                While selection.Count < pincodeTempLength
                    i += 1
                    For currentEntry As Integer = 1 To hexSeed.Length - 3 Step 3
                        If answerNumber = -1 Then
                            If CInt(hexSeed.Substring(currentEntry, 1)) <= questions.Length Then
                                If CInt(hexSeed.Substring(currentEntry, 1)) > 0 Then
                                    answerPosition = CInt(hexSeed.Substring(currentEntry, 1)) - 1
                                Else
                                    answerPosition = CInt(hexSeed.Substring(currentEntry, 1))
                                End If
                                answerNumber = answerPosition
                                answerLength = answers(answerNumber).Length
                                ' An answer shorter than the number of positions can never yield
                                ' enough distinct positions, so it is rejected with an exception.
                                If pincodeTempLength > answerLength Then
                                    Throw New ApplicationException("Required answer length is smaller than the requested position count. Saved user answer is invalid.")
                                End If
                            End If
                        Else
                            Dim currentItem As Integer = CInt(hexSeed.Substring(currentEntry, 3))
                            ' Same position formula as in GetSelectionsAcrossAnswers: a value
                            ' equal to answerLength, or one already chosen, is skipped, and the
                            ' next group is tried.
                            currentItem = CInt(currentItem / answerLength Mod answerLength)

                            If Not selection.Contains(currentItem + 1) And currentItem < answerLength And selection.Count < pincodeTempLength Then
                                selection.Add(currentItem + 1)
                            ElseIf selection.Count >= pincodeTempLength Then
                                Exit For
                            End If
                        End If
                    Next
                End While
            End If

            ' Sorted ascending so the typed characters and the challenge wording follow the answer
            ' from left to right.
            selection.Sort()

            Dim validPositions As String = String.Empty
            If pincodeLength = 0 Then
                ' The "-0" position is read as "whole answer" by ValidateOTPPhrase and
                ' GenerateChallengeQuestion.
                Return answerNumber.ToString & "-0"
            Else
                For i = 0 To pincodeTempLength - 1
                    validPositions = validPositions & selection.Item(i).ToString & ","
                Next
                Return answerNumber.ToString & "-" & validPositions
            End If

        End Function

        ''' <summary>
        ''' Gets the current time period
        ''' </summary>
        Public Shared Function DetermineCurrentTimePeriod(log As Logfile) As String
            ' Gives the same UTC yyyyMMddHHmm stamp that forms the first 12 characters of every
            ' message.
            log.AddHeader1("DetermineCurrentTimePeriod")
            Dim currentPeriod As String = DateTime.UtcNow.ToString("yyyyMMddHHmm")
            log.AddText(String.Format("Returning current time period: {0}", currentPeriod), True, "DetermineCurrentTimePeriod")
            Return currentPeriod
        End Function
        Public Shared Function DetermineCurrentTimePeriod(timeFrame As DateTime, log As Logfile) As String
            log.AddHeader1("DetermineCurrentTimePeriod")
            Dim currentPeriod As String = timeFrame.ToUniversalTime().ToString("yyyyMMddHHmm")
            log.AddText(String.Format("Returning time period for {0} :{1}", timeFrame, currentPeriod), True, "DetermineCurrentTimePeriod")
            Return currentPeriod
        End Function
        ''' <summary>
        ''' The seed text is keyed as its UTF-8 bytes.
        ''' </summary>
        Public Shared Function HmacSha256String(message As String, Seed As String) As String
            Dim u8 As New UTF8Encoding()
            Return HmacSha256String(message, u8.GetBytes(Seed))
        End Function
        ''' <summary>
        ''' Hashes the code using hmacsha256.
        ''' </summary>
        ''' <param name="message">Message that needs to be hashed</param>
        ''' <param name="guid">GUID used as the HMAC key</param>
        ''' <returns>Returns the hash as a string of byte values.</returns>
        Public Shared Function HmacSha256String(message As String, guid As Guid) As String
            Return HmacSha256String(message, guid.ToByteArray)
        End Function

        ''' <summary>
        ''' Unlike GenerateCodeString, the message is hashed as its UTF-8 text rather than parsed as
        ''' a 64-bit number, so the two give different digits for the same message and key. The 32
        ''' hash bytes are again written as unpadded decimal numbers.
        ''' </summary>
        Public Shared Function HmacSha256String(message As String, arrByte As Byte()) As String
            Dim u8 As New UTF8Encoding()
            Dim hash As Byte()
            Dim MessageBytes As Byte()
            MessageBytes = u8.GetBytes(message)

            Using hmac = New HMACSHA256(arrByte)
                hash = hmac.ComputeHash(MessageBytes)
            End Using

            Dim HMACSHA256Final As New StringBuilder
            For Each item In hash
                HMACSHA256Final.Append(item.ToString)
            Next

            Return HMACSHA256Final.ToString
        End Function
        ''' <summary>
        ''' Returns the seed based on a GUID
        ''' </summary>
        ''' <param name="guidString">GUID passed as string</param>
        ''' <returns>Byte array</returns>
        ''' <remarks>Accomodates a single or double GUID.</remarks>
        Private Shared Function GuidStringToByteArray(guidString As String) As Byte()
            ' Handles GUIDs the same way as SeedStringToByteArray, but any other length throws
            ' instead of falling back to hex or text.
            Select Case guidString.Length
                Case 36
                    Return New Guid(guidString).ToByteArray()
                Case 72
                    Return New Guid(Strings.Left(guidString, 36)).ToByteArray.Concat(New Guid(Strings.Right(guidString, 36)).ToByteArray).ToArray
                Case Else
                    Throw New Exception("Value inputted is not a valid GUID.")
            End Select
        End Function
        ''' <summary>
        ''' Keeps only ASCII letters, digits and spaces, in their original order, so "St. John's"
        ''' becomes "St Johns". Case is kept, and the validators compare case-insensitively.
        ''' </summary>
        Public Shared Function CleanAnswer(phrase As String) As String
            Dim sbPhrase As New StringBuilder()
            For Each c As Char In phrase
                If Regex.IsMatch(c, "[0-9A-Za-z ]") Then
                    sbPhrase.Append(c)
                End If
            Next

            Return sbPhrase.ToString()
        End Function

        ''' <summary>
        ''' Shortens the lastLogins list.
        ''' </summary>
        ''' <param name="ToleranceLevel">Number of logins that will be allowed during the tolerance period</param>
        ''' <param name="TolerancePeriod">Time period in wich OTP password entries are considered active</param>
        ''' <param name="lastLoginAttempts">Array containing the existing lastlogin dates.</param>
        Private Shared Sub AppendLastLogin(ToleranceLevel As Integer, TolerancePeriod As Integer, lastLoginAttempt As String, ByRef lastLoginAttempts As String())
            ' The window is ToleranceLevel × TolerancePeriod minutes. With 3 and 5, entries up to
            ' 15 minutes from now in either direction are kept, and older ones are dropped.
            Dim limitTolerance = ToleranceLevel * TolerancePeriod
            Dim currentTime As DateTime
            Dim validLogins As New List(Of String)

            For Each lastLogin In lastLoginAttempts
                If Not String.IsNullOrEmpty(lastLogin) Then
                    ' Only 16-character entries, the length of a minute stamp plus a
                    ' four-character count field, are parsed and kept; all others are dropped.
                    If lastLogin.Length = 16 Then
                        currentTime = New DateTime(CInt(Strings.Left(lastLogin, 4)), CInt(Strings.Mid(lastLogin, 5, 2)), CInt(Strings.Mid(lastLogin, 7, 2)), CInt(Strings.Mid(lastLogin, 9, 2)), CInt(Strings.Mid(lastLogin, 11, 2)), 0)
                        ' The stamps are built from UTC times, so they are measured against
                        ' UtcNow.
                        If Math.Abs(Dates.DateDiff(Dates.DateInterval.Minute, currentTime, DateTime.UtcNow, Dates.FirstDayOfWeek.Sunday, Dates.FirstWeekOfYear.Jan1)) <= limitTolerance Then
                            validLogins.Add(lastLogin)
                        End If
                    End If
                End If
            Next
            ' The accepted message is added only once, even if it is already present, and the
            ' trimmed list replaces the caller's array.
            If Not validLogins.Contains(lastLoginAttempt) Then
                validLogins.Add(lastLoginAttempt)
            End If
            lastLoginAttempts = validLogins.ToArray
        End Sub

    End Class

End Namespace
