' Stand-in for the user's phone (the push app): pairs with a user's pairing parameters, as 020's
' GetPairKeyParameters hands them out, and answers pushes, printing what it receives. The phone
' (its keys, tag and pairing id) is kept in FILE between the commands.
'
'   mono Phone.exe pair FILE RELAY DOMAIN MESSAGEID PUBLICKEY     (BaseUrl, Domain, MessageId, ParamK)
'   mono Phone.exe answer FILE confirm|reject|none
Imports System.IO
Imports Fenrirex.Push
Imports Newtonsoft.Json

Module Program
    Function Main(args As String()) As Integer
        If args.Length = 6 AndAlso args(0) = "pair" Then
            Dim phone As New Phone With {.Relay = args(2), .Domain = args(3)}
            phone.Pair(args(4), args(5))
            Console.WriteLine($"Sent the pairing answer as device {phone.DeviceId} with tag {phone.Tag}; waiting for the pairing values.")
            Console.WriteLine(JsonConvert.SerializeObject(phone.ReadPairingValues(args(4))))
            File.WriteAllText(args(1), JsonConvert.SerializeObject(phone))
        ElseIf args.Length = 3 AndAlso args(0) = "answer" AndAlso {"confirm", "reject", "none"}.Contains(args(2)) Then
            Dim phone = JsonConvert.DeserializeObject(Of Phone)(File.ReadAllText(args(1)))
            Dim status As PushResponse? = If(args(2) = "none", Nothing, CType(If(args(2) = "confirm", PushResponse.Confirm, PushResponse.Reject), PushResponse?))
            Dim push = phone.Answer(status)
            Console.WriteLine(push.Notification)
            Console.WriteLine(JsonConvert.SerializeObject(push.Values))
            Console.WriteLine(If(status.HasValue, $"Answered {args(2)}.", "Left unanswered."))
        Else
            Console.Error.WriteLine("usage: Phone.exe pair FILE RELAY DOMAIN MESSAGEID PUBLICKEY | answer FILE confirm|reject|none")
            Return 2
        End If
        Return 0
    End Function
End Module
