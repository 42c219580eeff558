' Stand-in for the user's phone (the push app), its part at the push relay (stubs/pushrelay) only, as
' 006's Push.PushServer expects it: pairs by ECDH (answers pushconfirm, reads pushvalues), then reads
' and answers pushes (pushauthorise -> pushauthoriseresponse). Its state is its public properties.
Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Text
Imports Fenrirex.Push
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.X509

Public Class Phone
    ''' <summary>How long the phone waits at the relay for each message, in seconds.</summary>
    Public Const Wait As Integer = 60
    Private ReadOnly _http As HttpClient = HttpUtil.Create(False, New Logfile()).CreateHttpClient(TimeSpan.FromSeconds(Wait + 10))

    ''' <summary>The relay's host (and port), as the pairing parameters name it.</summary>
    Public Property Relay As String
    Public Property Domain As String
    Public Property DeviceId As String = Guid.NewGuid().ToString("N").Substring(0, 20) ' User.AddTokenHardware keeps 20 characters of an id
    Public Property DeviceName As String = "Stand-in phone"
    ''' <summary>The phone's push notification id: the relay queues its notifications under it.</summary>
    Public Property Tag As String = "phone-" & Guid.NewGuid().ToString("N")
    Public Property Key As Byte()
    ''' <summary>The id the server sends its pushes under, from the pairing values.</summary>
    Public Property PairingId As String

    ''' <summary>Answers the pairing code: a shared key from its own key pair and the server's public key, and its details under that key.</summary>
    Public Sub Pair(messageId As String, serverPublicKey As String)
        Dim keys As AsymmetricCipherKeyPair
        Do ' A secret with a leading zero byte gives a key short of the 32 bytes PairResult.IsValid asks for: pair again.
            Dim generator = GeneratorUtilities.GetKeyPairGenerator("ECDH")
            generator.Init(New KeyGenerationParameters(New SecureRandom(), 256))
            keys = generator.GenerateKeyPair()
            Dim agreement = AgreementUtilities.GetBasicAgreement("ECDH")
            agreement.Init(keys.Private)
            Key = agreement.CalculateAgreement(PublicKeyFactory.CreateKey(Convert.FromBase64String(serverPublicKey))).ToByteArrayUnsigned()
        Loop Until Key.Length = 32
        Put(messageId & "/pushconfirm", New With {DeviceId, DeviceName, .PushNotificationId = Tag},
            SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(keys.Public).GetDerEncoded())
    End Sub

    ''' <summary>Reads the values the server finishes the pairing with, keeping the pairing id among them.</summary>
    Public Function ReadPairingValues(messageId As String) As Dictionary(Of String, String)
        Dim values = Read(messageId & "/pushvalues")
        PairingId = values("pi")
        Return values
    End Function

    ''' <summary>
    ''' Once a push's notification comes, reads the push and answers it with the status and the push's
    ''' nonce (none: leaves it unanswered); gives the notification and the values it read. It holds no
    ''' seed (the pairing values carry none), so its answer carries no one-time code.
    ''' </summary>
    Public Function Answer(status As PushResponse?) As (Notification As String, Values As Dictionary(Of String, String))
        Dim notification As String
        Do
            notification = _http.GetStringAsync($"https://{Relay}/api/notifications/{Tag}/wait/{Wait}").Result
        Loop Until JObject.Parse(notification).Value(Of String)("action") = "authenticate"
        Dim values = Read(PairingId & "/pushauthorise")
        Dim nonce As String = Nothing
        values.TryGetValue("Nonce", nonce)
        If status.HasValue Then Put(PairingId & "/pushauthoriseresponse", New With {.Otp = "", .Nonce = nonce, .Status = CInt(status).ToString()}, Nothing)
        Return (notification, values)
    End Function

    Private Function Read(item As String) As Dictionary(Of String, String)
        Dim data = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(_http.GetStringAsync($"https://{Relay}/api/cache/{Domain}/{item}/wait/{Wait}").Result)("Data")
        Dim nonce As Byte() = Nothing, cipher As Byte() = Nothing
        Dim associated = SymmetricCrypto.GetPayload(data, nonce, cipher)
        Return JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(Encoding.UTF8.GetString(SymmetricCrypto.DecryptWithKey(nonce, cipher, associated, Key)))
    End Function

    Private Sub Put(item As String, values As Object, associated As Byte())
        Dim body = SymmetricCrypto.EncryptWithKey(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(values)), Key, associated)
        _http.PutAsync($"https://{Relay}/api/cache/{Domain}/{item}", New StringContent(body)).Result.EnsureSuccessStatusCode()
    End Sub
End Class
