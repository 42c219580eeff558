Imports Xunit

Public Class PinPhraseTests

    Private Shared ReadOnly Log As New Logfile()
    Private Const Seed = "5f2c8a9e-1b3d-4e6f-8a7b-9c0d1e2f3a4b"
    Private Const Question = "Favourite storm?"
    Private Const Answer = "Thunderclapsbigfox"

    ''' <summary>Answers a challenge such as " 2nd, 5th and last characters from Favourite storm?".</summary>
    Private Shared Function ReplyTo(challenge As String) As String
        ' Keeps the text before " characters from " and splits it on commas and " and ". For
        ' example, " 2nd, 5th and last" gives " 2nd", " 5th" and "last".
        Dim positions = challenge.Substring(0, challenge.IndexOf(" characters from ")).Split({",", " and "}, StringSplitOptions.RemoveEmptyEntries)
        ' Val reads the leading number after spaces, so " 5th" gives 5. "last" maps to 18 and "2nd
        ' last" to 17. Subtracting 1 gives the zero-based index, so "2nd" picks "h" and "last"
        ' picks "x".
        Return String.Concat(positions.Select(Function(p) Answer(If(p.Trim() = "last", Answer.Length, If(p.Trim() = "2nd last", Answer.Length - 1, CInt(Val(p)))) - 1)))
    End Function

    Private Shared Function Check(codeLength As Integer, reply As String, ByRef lastLogins As String(), Optional preSent As String() = Nothing) As Boolean
        Dim offset, position As Integer
        ' Each answer is stored as an index, "<->" and the text, so "0<->" pairs the answer with
        ' question 0. lastLogins is passed on by reference so callers see the recorded login.
        Return PinPhrase.Engine.ValidatePinPhrase(codeLength, reply, lastLogins, Seed, {Question}, {"0<->" & Answer}, 0, 1, preSent, 60, False, offset, position, Log)
    End Function

    <Fact>
    Public Sub ReplyWithTheChallengedCharactersIsAccepted()
        ' CleanAnswer removes the hyphens and the "!", leaving the stored form of the answer.
        Assert.Equal(Answer, PinPhrase.Engine.CleanAnswer("Thunder-claps-big-fox!"))
        Dim message = PinPhrase.Engine.GetMessage(DateTime.UtcNow, Nothing, Log)
        Dim challenge = PinPhrase.Engine.GenerateChallengeMessage(4, message, Seed, {Question}, {"0<->" & Answer}, False, Log)
        Assert.EndsWith(" characters from " & Question, challenge)
        Dim lastLogins As String() = {}
        ' The right characters in reverse order are refused.
        Assert.False(Check(4, StrReverse(ReplyTo(challenge)), lastLogins))
        Assert.False(Check(4, ReplyTo(challenge).Substring(1), lastLogins))
        ' A lower-case reply is accepted, so the comparison ignores letter case.
        Assert.True(Check(4, ReplyTo(challenge).ToLower(), lastLogins))
        ' Exactly one login is recorded, and it reaches the caller through the ByRef parameter.
        Assert.Single(lastLogins)
    End Sub

    <Fact>
    Public Sub PinlessReplyIsTheWholeAnswer()
        Dim lastLogins As String() = {}
        ' With a code length of 0 the whole answer is required, so a prefix of it is refused.
        Assert.False(Check(0, "Thunder", lastLogins))
        Assert.True(Check(0, Answer.ToUpper(), lastLogins))
    End Sub

    <Fact>
    Public Sub PreSentChallengeMarksItselfAndEarlierOnesUsed()
        Dim tokens = PinPhrase.Engine.GeneratePreSendTokens(3, Log)
        ' The challenge is built from the message part of the second pre-sent token.
        Dim challenge = PinPhrase.Engine.GenerateChallengeMessage(4, tokens(1).Split("-"c)(0), Seed, {Question}, {"0<->" & Answer}, False, Log)
        Dim lastLogins As String() = {}
        Assert.True(Check(4, ReplyTo(challenge), lastLogins, tokens))
        ' After the reply matches the second token, the first two tokens end in "-1" and the third
        ' still ends in "-0".
        Assert.Equal({"-1", "-1", "-0"}, tokens.Select(Function(t) t.Substring(t.Length - 2)))
        ' An unused token remains, so no new token buffer is needed.
        Assert.False(PinPhrase.Engine.SendNewTokenBuffers(tokens))
    End Sub

End Class
