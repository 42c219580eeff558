Imports System.Net.Http
Imports System.Threading
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Utilities
Imports Org.BouncyCastle.Pkcs
Imports Org.BouncyCastle.X509
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Cms
Imports Org.BouncyCastle.Math.EC

Namespace Push
    ''' <summary>
    ''' Sends pairing, ping, update and approval traffic through a relay. Each operation PUTs
    ''' encrypted data under /api/cache/{domain}/{messageId}, sends a notification that prompts the
    ''' device, then GETs the device's encrypted reply. Every call creates and disposes its own
    ''' HttpClient.
    ''' </summary>
    Public Class PushServer

        Private Const EcdhAlgorithm As String = "ECDH"
        Private Const EcdhKeyBitSize As Integer = 256
        Private Const EcdhDefaultPrimeProbability As Integer = 30
        ''' <summary>
        ''' This is the key under which FinaliseValues places the pairing id inside the encrypted
        ''' values.
        ''' </summary>
        Private Const PairingIdParameter As String = "pi"
        Private _log As Logfile
        ''' <summary>
        ''' This is shared by all instances. It holds only the result of a "check" lookup and is set
        ''' once, while it is still Nothing.
        ''' </summary>
        Private Shared _cachedServerLocationValues As Dictionary(Of String, String)   ' cache the location string to improve performance
        ''' <summary>
        ''' These are the defaults, five minutes for requests and ten seconds for pings. The
        ''' three-argument constructor replaces both.
        ''' </summary>
        Public ReadOnly PushWebProxyTimeout As TimeSpan = New TimeSpan(0, 5, 0)
        Public ReadOnly PushWebProxyPingTimeout As TimeSpan = New TimeSpan(0, 0, 10)

        ' This is used for testing only at the moment - unit tests.
        <Obsolete("This is only used for testing.")>
        Public Sub New(ByVal log As Logfile)
            log.AddHeader1("PushServer Constructor (Debug)")
            If log Is Nothing Then Throw New ArgumentNullException("log")
            _log = log
        End Sub

        Public Sub New(ByVal log As Logfile, ByVal webProxyTimeout As TimeSpan, ByVal webProxyPingTimeout As TimeSpan)
            log.AddHeader1("PushServer Constructor")
            If log Is Nothing Then Throw New ArgumentNullException("log")
            PushWebProxyTimeout = webProxyTimeout
            PushWebProxyPingTimeout = webProxyPingTimeout
            _log = log
        End Sub

        ''' <summary>
        ''' Gets a private and public key.
        ''' </summary>
        Public Shared Function GetServerParameters(ByVal log As Logfile) As KeySetupParameters
            ' The private key comes back as base64 DER PKCS#8 and must be kept for
            ' AwaitConfirmation. The public key is base64 DER SubjectPublicKeyInfo.
            log.AddHeader1("GetServerParameters")
            Dim g = GeneratorUtilities.GetKeyPairGenerator(EcdhAlgorithm)

            ' Fresh group parameters are generated on every call, so each pairing gets its own P
            ' and G. That is why they are returned along with the keys.
            Dim ps As New Org.BouncyCastle.Crypto.Generators.DHParametersGenerator()
            ps.Init(EcdhKeyBitSize, EcdhDefaultPrimeProbability, New SecureRandom())
            Dim p As DHParameters = ps.GenerateParameters()

            Dim spec As KeyGenerationParameters = New DHKeyGenerationParameters(New SecureRandom(), p)

            g.Init(spec)
            Dim kp As AsymmetricCipherKeyPair = g.GenerateKeyPair()

            ' Extract the private key
            Dim pd = PrivateKeyInfoFactory.CreatePrivateKeyInfo(kp.Private)
            Dim pdata As Byte() = pd.ToAsn1Object.GetDerEncoded()

            Dim ks As New KeySetupParameters
            ks.PrivateKey = Convert.ToBase64String(pdata)

            ' Extract the public key
            Dim pubInfo = SubjectPublicKeyInfoFactory.CreateSubjectPublicKeyInfo(kp.Public)
            Dim pubKeyBytes() As Byte = pubInfo.ToAsn1Object.GetDerEncoded()

            ' Send the base64 encoded public key to the browser.
            ks.PublicKey = Convert.ToBase64String(pubKeyBytes)

            ' Add the BASE64 components of p and g.
            ks.P = Convert.ToBase64String(p.P.ToByteArray())
            ks.G = Convert.ToBase64String(p.G.ToByteArray())

            Return ks
        End Function

        ''' <summary>
        ''' Ping a device to check that it's online and recieving notifications.
        ''' </summary>
        Public Async Function PingDevice(ByVal host As String, ByVal messageId As String, ByVal domain As String, ByVal tag As String,
                ByVal sharedKey As Byte(), ByVal accessKey As String) As Task(Of Boolean)

            _log.AddHeader1("PingDevice")
            Dim url As String = String.Format("https://{0}/api/cache/{1}/{2}/ping", host, domain, messageId)
            Try
                ' Create a Nonce and set it as data in our ping request
                Dim nonce As String = Common.CreateMessageId().ToString()
                Dim pingData As New Dictionary(Of String, String)
                pingData.Add("Nonce", nonce)

                ' Encrypt it with the shared key.
                Dim defaultIV As Byte() = Encoding.UTF8.GetBytes("")
                Dim data As String = SymmetricCrypto.EncryptWithKey(Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(pingData)), sharedKey, defaultIV)
                Dim encryptedData As New Dictionary(Of String, String) From {{"Data", data}}

                ' We need to avoid CSRF attacks and ensure that the ping response we get back (if any) is
                ' actually the device's response, and not coming from a previous unauthorised session.

                ' We get the result to check it's successful, but we don't actually use the response for anything. We now have to use
                ' a subsequent request to get the ESM response, to avoid the connection timing out.
                _log.AddText(String.Format("PingDevice sending encrypted values to: {0} with ping timeout: {1}", url, PushWebProxyPingTimeout), True, "PingDevice")
                Dim httpUtil As HttpUtil = HttpUtil.Create(False, _log)

                Using httpClient As HttpClient = httpUtil.CreateHttpClient(PushWebProxyPingTimeout, _log) ' create a dedicated client for the ping
                    ' Convert the values - we must use the Newtonsoft Json serializer to let us decode with standard Json libraries.
                    Dim json As String = JsonConvert.SerializeObject(encryptedData)
                    Dim content As StringContent = New StringContent(json, Encoding.UTF8, "application/json")

                    Dim pingResult As HttpResponseMessage = Await httpClient.PutAsync(url, content).ConfigureAwait(False)
                    _log.AddText(String.Format("PingDevice got result status code: {0}, IsSuccessStatusCode: {1}", pingResult.StatusCode, pingResult.IsSuccessStatusCode), True, "PingDevice")

                    If (Not pingResult.IsSuccessStatusCode) Then
                        Throw New ApplicationException(String.Format("Exception putting ping: {0} ({1})", pingResult.ReasonPhrase, pingResult.StatusCode))
                    End If

                    ' Now send the silent push notification.
                    _log.AddText(String.Format("PingDevice sending silent notification with tag: {0}", tag), True, "PingDevice")
                    ' The silent notification gets its own client with PushWebProxyTimeout, not
                    ' the ping timeout. SendNotificationValues turns its timeouts into
                    ' ApplicationException, so a stalled notification makes PingDevice throw
                    ' rather than return False.
                    Await SendNotificationSilent(host, NotificationAction.Ping, tag, accessKey)
                    _log.AddText("PingDevice notification sent.", True, "PingDevice")

                    ' Now poll the server until the response is available.
                    url = String.Format("https://{0}/api/cache/{1}/{2}/pingresponse", host, domain, messageId)
                    _log.AddText(String.Format("PingDevice getting confirmation result from: {0}", url), True, "PingDevice")

                    ' This is one GET, bounded by PushWebProxyPingTimeout. If it runs out, the
                    ' TaskCanceledException handler returns False instead of throwing.
                    Dim pollingResult As HttpResponseMessage = Await httpClient.GetAsync(url).ConfigureAwait(False)
                    _log.AddText(String.Format("PingDevice got response result status code: {0}, IsSuccessStatusCode: {1}", pollingResult.StatusCode, pollingResult.IsSuccessStatusCode), True, "PingDevice")

                    If (Not pollingResult.IsSuccessStatusCode) Then
                        Throw New ApplicationException(String.Format("Exception getting ping response: {0} ({1})", pollingResult.ReasonPhrase, pollingResult.StatusCode))
                    Else

                        ' Decrypt the response and check it's match.
                        Dim result As String = Await pollingResult.Content.ReadAsStringAsync().ConfigureAwait(False)
                        Dim ivIn As Byte() = Nothing
                        Dim shaIn As Byte() = Nothing
                        Dim decodedResult As Byte() = SymmetricCrypto.GetPayload(result, ivIn, shaIn)

                        _log.AddText("PingDevice decrypting payload.", True, "PingDevice")
                        Dim pingConfirm As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(System.Text.Encoding.UTF8.GetString(SymmetricCrypto.DecryptWithKey(ivIn, shaIn, decodedResult, sharedKey)))

                        ' Does this match the original nonce (and therefore this isn't a CSRF replay).
                        Return pingConfirm.ContainsKey("Nonce") AndAlso (pingConfirm("Nonce") = nonce)
                    End If
                End Using
            Catch tx As TaskCanceledException
                ' Only timeouts map to False. Every other failure, including the non-success
                ' statuses thrown above, is rethrown wrapped again, so those messages appear
                ' nested.
                _log.AddText("Timeout occurred during ping (TaskCanceledException).", True, "PingDevice")
                Return False
            Catch ex As Exception
                _log.AddText(String.Format("Exception pinging device.{0}{1}", Environment.NewLine, ex), True, "PingDevice")
                Throw New ApplicationException(String.Format("Error pinging device. {0}", ex.Message), ex)
            End Try
        End Function

        Public Async Function UpdateDevice(ByVal host As String, ByVal messageId As String, ByVal domain As String, ByVal tag As String,
                 ByVal sharedKey As Byte(), ByVal accessKey As String, ByVal silent As Boolean, ByVal values As Dictionary(Of String, String)) As Task(Of Boolean)

            _log.AddHeader1("UpdateDevice")
            Dim url As String = String.Format("https://{0}/api/cache/{1}/{2}/update", host, domain, messageId)
            Try
                Dim defaultIV As Byte() = Encoding.UTF8.GetBytes("")
                Dim data As String = SymmetricCrypto.EncryptWithKey(Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(values)), sharedKey, defaultIV)
                Dim encryptedData As New Dictionary(Of String, String) From {{"Data", data}}

                _log.AddText(String.Format("UpdateDevice sending encrypted values to: {0} with timeout: {1}", url, PushWebProxyTimeout), True, "UpdateDevice")
                Dim httpUtil As HttpUtil = HttpUtil.Create(False, _log)

                Using httpClient As HttpClient = httpUtil.CreateHttpClient(PushWebProxyTimeout, _log)
                    ' Post the updated data to the request.
                    Dim valuesJson As String = JsonConvert.SerializeObject(encryptedData)
                    Dim content As StringContent = New StringContent(valuesJson, Encoding.UTF8, "application/json")

                    Dim pushResult As HttpResponseMessage = Await httpClient.PutAsync(url, content).ConfigureAwait(False)
                    _log.AddText(String.Format("UpdateDevice got result status code: {0}, IsSuccessStatusCode: {1}", pushResult.StatusCode, pushResult.IsSuccessStatusCode), True, "UpdateDevice")

                    If (Not pushResult.IsSuccessStatusCode) Then
                        Throw New ApplicationException(String.Format("Exception putting update values: {0} ({1})", pushResult.ReasonPhrase, pushResult.StatusCode))
                    End If

                    ' Now send a notification so the device calls back to get the values. Notifications can say we are silent - i.e. no notification should
                    ' be generated that the user can see - but we still want to trigger action.
                    Dim notificationValues As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                    notificationValues.Add("silent", silent)
                    notificationValues.Add("title", "Settings update")
                    notificationValues.Add("text", "Tap to update your profile")
                    notificationValues.Add("action", "update")
                    ' The relay expects tags as an array, so a single tag is sent as an array of
                    ' one.
                    notificationValues.Add("tags", New String() {tag})
                    _log.AddText(String.Format("UpdateDevice sending the notification values with silent: {0}", silent), True, "UpdateDevice")
                    Await SendNotificationValues(host, notificationValues, accessKey)

                    ' Finally, get the result from that code generation
                    url = String.Format("https://{0}/api/cache/{1}/{2}/updateresponse/wait/{3}", host, domain, messageId, PushWebProxyTimeout.TotalSeconds)
                    _log.AddText(String.Format("UpdateDevice getting update response from: {0}", url), True, "UpdateDevice")
                    pushResult = Await httpClient.GetAsync(url).ConfigureAwait(False)

                    If (Not pushResult.IsSuccessStatusCode) Then
                        Throw New ApplicationException(String.Format("Push authenticate request returned status: {0} ({1})", pushResult.ReasonPhrase, pushResult.StatusCode))
                    Else
                        _log.AddText(String.Format("UpdateDevice got update result status code: {0}, IsSuccessStatusCode: {1}", pushResult.StatusCode, pushResult.IsSuccessStatusCode), True, "UpdateDevice")
                        Dim result As String = Await pushResult.Content.ReadAsStringAsync().ConfigureAwait(False)
                        Dim ivIn As Byte() = Nothing
                        Dim shaIn As Byte() = Nothing
                        Dim decodedResult As Byte() = SymmetricCrypto.GetPayload(result, ivIn, shaIn)
                        ' Note that we don't get any result data from the update response, we just check we have success.
                        _log.AddText("UpdateDevice decrypting payload.", True, "UpdateDevice")
                        ' The response contents are not used. It must still decrypt and parse as a
                        ' string dictionary, because any failure here reaches the catch below and
                        ' the method returns False.
                        Dim response = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(System.Text.Encoding.UTF8.GetString(SymmetricCrypto.DecryptWithKey(ivIn, shaIn, decodedResult, sharedKey)))
                        Return True
                    End If

                End Using
            Catch tx As TaskCanceledException
                _log.AddText(String.Format("Timeout or task cancelled occurred during update (TaskCanceledException). Returning false. {0}{1}", Environment.NewLine, tx), True, "UpdateDevice")
            Catch ex As Exception
                _log.AddText(String.Format("Exception updating device. Retuning false. {0}{1}", Environment.NewLine, ex), True, "UpdateDevice")
            End Try

            ' UpdateDevice never throws for failures inside the Try. It returns True only after
            ' the update response has been decrypted and parsed, and False otherwise.
            Return False
        End Function

        Public Async Function AuthenticatePush(ByVal host As String, ByVal messageId As String, ByVal domain As String, ByVal tag As String,
                ByVal sharedKey As Byte(), ByVal accessKey As String, ByVal silent As Boolean, ByVal values As Dictionary(Of String, String),
                ByVal cancellationToken As CancellationToken) As Task(Of PushAuthenticationResult)

            _log.AddHeader1("AuthenticatePush")
            Dim result As New PushAuthenticationResult()
            Try
                Dim httpUtil As HttpUtil = HttpUtil.Create(False, _log)
                Using httpClient As HttpClient = httpUtil.CreateHttpClient(PushWebProxyTimeout, _log)

                    ' Post the values in an encoded format.
                    Dim url As String = String.Format("https://{0}/api/cache/{1}/{2}/pushauthorise", host, domain, messageId)
                    Dim defaultIV As Byte() = Encoding.UTF8.GetBytes("")
                    Dim data As String = SymmetricCrypto.EncryptWithKey(Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(values)), sharedKey, defaultIV)
                    Dim encryptedData As New Dictionary(Of String, String) From {{"Data", data}}

                    _log.AddText(String.Format("AuthenticatePush sending encrypted values to: {0} with timeout: {1}", url, PushWebProxyTimeout), True, "AuthenticatePush")
                    Dim valuesJson As String = JsonConvert.SerializeObject(encryptedData)
                    Dim content As StringContent = New StringContent(valuesJson, Encoding.UTF8, "application/json")

                    Dim pushResult As HttpResponseMessage = Await httpClient.PutAsync(url, content, cancellationToken).ConfigureAwait(False)
                    ' Cancellation is checked after each await that takes the token. A cancelled
                    ' request returns a result with Cancelled set and the message id, and makes no
                    ' further calls.
                    If cancellationToken.IsCancellationRequested Then
                        ' By returning a blank result we're saying that we were cancelled, so don't do anything more (e.g. user cancelled)
                        _log.AddText("AuthenticatePush cancellation is requested. Returning blank result.", True, "AuthenticatePush")
                        Return New PushAuthenticationResult() With {.Cancelled = True, .MessageId = messageId}
                    Else
                        _log.AddText(String.Format("AuthenticatePush got result status code: {0}, IsSuccessStatusCode: {1}", pushResult.StatusCode, pushResult.IsSuccessStatusCode), True, "AuthenticatePush")
                        If (Not pushResult.IsSuccessStatusCode) Then
                            Throw New ApplicationException(String.Format("Exception putting update values: {0} ({1})", pushResult.ReasonPhrase, pushResult.StatusCode))
                        End If

                        ' Now send a notification so the device gets the push option. Notifications can say we are silent - i.e. no notification should
                        ' be generated that the user can see - but we still want to trigger action.
                        If Not String.IsNullOrEmpty(tag) Then
                            Dim notificationValues As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
                            notificationValues.Add("silent", False)
                            notificationValues.Add("title", "Authentication Request")
                            notificationValues.Add("text", "Tap to approve or reject")
                            notificationValues.Add("action", "authenticate")
                            notificationValues.Add("tags", New String() {tag})                          ' our transmission here is an array of tags.
                            Try
                                _log.AddText(String.Format("AuthenticatePush sending the notification values with silent: {0}", silent), True, "AuthenticatePush")
                                Await SendNotificationValues(host, notificationValues, accessKey)
                            Catch ex As Exception
                                ' A failed notification is logged and ignored, so the wait for the
                                ' device's response still goes ahead.
                                _log.AddText(String.Format("An exception occured sending a device notification but authentication will continue. {0}", ex), True, "AuthenticatePush")
                            End Try
                        Else
                            _log.AddText("No push notification sent because tag is null or empty", True, "AuthenticatePush")
                        End If


                        ' Now get the result from the push code generation.
                        If cancellationToken.IsCancellationRequested Then
                            ' By returning a blank result we're saying that we were cancelled, so don't do anything more (e.g. user cancelled)
                            _log.AddText("AuthenticatePush cancellation is requested. Returning blank result.", True, "AuthenticatePush")
                            Return New PushAuthenticationResult() With {.Cancelled = True, .MessageId = messageId}
                        Else
                            url = String.Format("https://{0}/api/cache/{1}/{2}/pushauthoriseresponse/wait/{3}", host, domain, messageId, PushWebProxyTimeout.TotalSeconds)
                            _log.AddText(String.Format("AuthenticatePush getting push response from: {0}", url), True, "AuthenticatePush")
                            pushResult = Await httpClient.GetAsync(url, cancellationToken).ConfigureAwait(False)
                            If cancellationToken.IsCancellationRequested Then
                                _log.AddText("AuthenticatePush cancellation is requested. Returning blank result.", True, "AuthenticatePush")
                                Return New PushAuthenticationResult() With {.Cancelled = True, .MessageId = messageId}
                            Else
                                _log.AddText(String.Format("AuthenticatePush got push result status code: {0}, IsSuccessStatusCode: {1}", pushResult.StatusCode, pushResult.IsSuccessStatusCode), True, "AuthenticatePush")
                                If (Not pushResult.IsSuccessStatusCode) Then
                                    Throw New ApplicationException(String.Format("Exception getting update response: {0} ({1})", pushResult.ReasonPhrase, pushResult.StatusCode))
                                End If

                                Dim encodedResult As String = Await pushResult.Content.ReadAsStringAsync()
                                Dim ivIn As Byte() = Nothing
                                Dim shaIn As Byte() = Nothing
                                Dim decodedResult As Byte() = SymmetricCrypto.GetPayload(encodedResult, ivIn, shaIn)
                                Dim resultValues As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(System.Text.Encoding.UTF8.GetString(SymmetricCrypto.DecryptWithKey(ivIn, shaIn, decodedResult, sharedKey)))

                                ' A missing Otp, Nonce or Status key throws KeyNotFoundException,
                                ' which leaves the method wrapped in an ApplicationException.
                                ' Success is true only when Status converts to
                                ' PushResponse.Confirm.
                                result.Otp = resultValues("Otp")
                                result.Nonce = resultValues("Nonce")
                                result.Status = CType(resultValues("Status"), PushResponse)
                                result.Success = result.Status = PushResponse.Confirm
                                result.MessageId = messageId

                                Return result
                            End If
                        End If
                    End If
                End Using
            Catch tx As TaskCanceledException
                _log.AddText("Timeout or task cancelled occurred during authenticate push (TaskCanceledException).", True, "AuthenticatePush")
                If cancellationToken.IsCancellationRequested Then
                    Return New PushAuthenticationResult() With {.Cancelled = True, .MessageId = messageId}
                End If
                Return New PushAuthenticationResult() With {.TimedOut = True, .MessageId = messageId}
            Catch ex As Exception
                _log.AddText(String.Format("Exception authenticating device.{0}{1}", Environment.NewLine, ex), True, "AuthenticatePush")
                Throw New ApplicationException(String.Format("Exception authenticating device. {0}", ex.Message), ex)
            End Try
        End Function


        ''' <summary>
        ''' Waits for the device's pairing reply, derives the shared key from it and the stored
        ''' server private key, and returns the device details with that key.
        ''' </summary>
        Public Async Function AwaitConfirmation(ByVal host As String, ByVal messageId As String, ByVal domain As String, ByVal serverParameters As KeySetupParameters) As Task(Of PairResult)

            _log.AddHeader1("AwaitConfirmation")
            Dim url As String = String.Format("https://{0}/api/cache/{1}/{2}/pushconfirm", host, domain, messageId)
            Try
                Dim httpUtil As HttpUtil = HttpUtil.Create(False, _log)
                Using httpClient As HttpClient = httpUtil.CreateHttpClient(PushWebProxyTimeout, _log)
                    _log.AddText(String.Format("AwaitConfirmation getting confirmation from: {0} with timeout: {1}", url, PushWebProxyTimeout), True, "AwaitConfirmation")
                    Dim confirmResult As HttpResponseMessage = Await httpClient.GetAsync(url).ConfigureAwait(False)
                    _log.AddText(String.Format("AwaitConfirmation got confirm result status code: {0}, IsSuccessStatusCode: {1}", confirmResult.StatusCode, confirmResult.IsSuccessStatusCode), True, "AwaitConfirmation")
                    If (Not confirmResult.IsSuccessStatusCode) Then
                        Throw New ApplicationException(String.Format("Push confirm request returned status: {0} ({1})", confirmResult.ReasonPhrase, confirmResult.StatusCode))
                    End If

                    ' The response includes the encrypted info on the device.
                    Dim encodedResult As String = Await confirmResult.Content.ReadAsStringAsync().ConfigureAwait(False)
                    Dim ivIn As Byte() = Nothing
                    Dim shaIn As Byte() = Nothing
                    Dim decodedResult As Byte() = SymmetricCrypto.GetPayload(encodedResult, ivIn, shaIn)

                    ' Get the DH public key of the device.
                    Dim peerKey = PublicKeyFactory.CreateKey(decodedResult)

                    ' Get the stored server key pair
                    ' Decode the base64 representation of our private key.
                    Dim pdata As Byte() = Convert.FromBase64String(serverParameters.PrivateKey)
                    ' This must be the private key from the same GetServerParameters result whose
                    ' public key went to this device. Any other key gives a different shared
                    ' secret, and the payload cannot be decrypted.
                    Dim value As AsymmetricKeyParameter = PrivateKeyFactory.CreateKey(pdata)

                    ' Now get the shared secret. We are generating a key using ECDH. This is a form of Diffie-Hellman key agreement on 
                    ' elliptic curves where each device contributes its private key and the other's public key.
                    _log.AddText("AwaitConfirmation calculating shared key.", True, "AwaitConfirmation")

                    Dim keyAgreement As IBasicAgreement = AgreementUtilities.GetBasicAgreement(EcdhAlgorithm)
                    keyAgreement.Init(value)
                    Dim sharedKey As BigInteger = keyAgreement.CalculateAgreement(peerKey)

                    ' Now convert it into a key - opposite of retrieving the number. Remember, this is the secret shared key - this never goes over any network - both devices have
                    ' the same key made up from their own stored private key and each other's public keys.
                    Dim sharedKeyBytes As Byte() = (New KeyParameter(sharedKey.ToByteArrayUnsigned())).GetKey()

                    ' Decrypt the payload
                    _log.AddText("AwaitConfirmation decrypting payload.", True, "AwaitConfirmation")
                    Dim confirmResponse As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(System.Text.Encoding.UTF8.GetString(SymmetricCrypto.DecryptWithKey(ivIn, shaIn, decodedResult, sharedKeyBytes)))

                    ' The decrypted reply must hold DeviceId, DeviceName and PushNotificationId. A
                    ' missing one throws and is reported as a failed pairing. SharedKey is the
                    ' derived key that later calls pass back as sharedKey.
                    Return New PairResult() With {.DeviceId = confirmResponse("DeviceId"), .DeviceName = confirmResponse("DeviceName"), .PushNotificationId = confirmResponse("PushNotificationId"), .SharedKey = sharedKeyBytes}
                End Using
            Catch ex As Exception
                _log.AddText(String.Format("Could not confirm pairing.{0}{1}", Environment.NewLine, ex), True, "AwaitConfirmation")
                Throw New ApplicationException(String.Format("Could not confirm pairing. {0}", ex.Message), ex)
            End Try
        End Function

        Public Async Function FinaliseValues(ByVal host As String, ByVal messageId As String, ByVal domain As String,
                           ByVal valuesData As Dictionary(Of String, String), ByVal sharedKey As Byte()) As Task(Of String)

            _log.AddHeader1("FinaliseValues")
            Dim url As String = String.Format("https://{0}/api/cache/{1}/{2}/pushvalues", host, domain, messageId)
            Try
                ' Set the shared ID to pair on.
                Dim nonce As String = Common.CreateMessageId().ToString()
                ' This adds to the caller's dictionary, and the entry stays even if the request
                ' fails. Calling again with the same dictionary throws on the duplicate "pi" key,
                ' and that error surfaces wrapped in an ApplicationException.
                valuesData.Add(PairingIdParameter, nonce)

                ' Encrypt the data with an IV in a JSON structure we expect.
                Dim defaultIV As Byte() = Encoding.UTF8.GetBytes("")
                Dim data As String = SymmetricCrypto.EncryptWithKey(Encoding.UTF8.GetBytes(Newtonsoft.Json.JsonConvert.SerializeObject(valuesData)), sharedKey, defaultIV)
                Dim encryptedData As New Dictionary(Of String, String) From {{"Data", data}}

                Dim httpUtil As HttpUtil = HttpUtil.Create(False, _log)
                Using httpClient As HttpClient = httpUtil.CreateHttpClient(PushWebProxyTimeout, _log)
                    _log.AddText(String.Format("FinaliseValues sending encrypted values to: {0} with timeout: {1}", url, PushWebProxyTimeout), True, "FinaliseValues")

                    ' Convert the values - we must use the Newtonsoft Json serializer to let us decode with standard Json libraries.
                    Dim valuesJson As String = JsonConvert.SerializeObject(encryptedData)
                    Dim content As StringContent = New StringContent(valuesJson, Encoding.UTF8, "application/json")
                    Dim pushResult As HttpResponseMessage = Await httpClient.PutAsync(url, content).ConfigureAwait(False)

                    _log.AddText(String.Format("FinalizeValues got result status code: {0}, IsSuccessStatusCode: {1}", pushResult.StatusCode, pushResult.IsSuccessStatusCode), True, "FinaliseValues")
                    If (Not pushResult.IsSuccessStatusCode) Then
                        Throw New ApplicationException(String.Format("Push values request returned status: {0} ({1})", pushResult.ReasonPhrase, pushResult.StatusCode))
                    End If

                    ' The pairing id only leaves this method encrypted inside the payload and as
                    ' this return value. The caller has to keep it to match the device later.
                    Return nonce
                End Using
            Catch ex As Exception
                _log.AddText(String.Format("Could not finalise pairing values.{0}{1}", Environment.NewLine, ex), True, "FinaliseValues")
                Throw New ApplicationException(String.Format("Could not finalise pairing. {0}", ex.Message), ex)
            End Try
        End Function


#Region "Send/Receive Notifications"

        Public Async Function SendNotification(ByVal host As String, ByVal action As NotificationAction, ByVal title As String,
                 ByVal text As String, ByVal tag As String, ByVal accessKey As String) As Task
            _log.AddHeader1("SendNotification")

            ' First, send notification.
            Dim values As New Dictionary(Of String, Object)
            values.Add("title", title)
            values.Add("text", text)
            ' Enum names are sent lowercased, so NotificationAction.Ping is sent as "ping". This
            ' path sends no "silent" key.
            values.Add("action", action.ToString().ToLower())
            values.Add("tags", New String() {tag})
            Await SendNotificationValues(host, values, accessKey)
        End Function

        ''' <summary>
        ''' Send a silent push notification.
        ''' </summary>
        ''' <param name="tag">user's device token</param>
        ''' <param name="action">Ping</param>
        Public Async Function SendNotificationSilent(ByVal host As String, ByVal action As NotificationAction, ByVal tag As String, accessKey As String) As Task
            _log.AddHeader1("SendNotificationSilent")

            ' First, send notification.
            Dim values As New Dictionary(Of String, Object)
            values.Add("silent", True)
            values.Add("action", action.ToString().ToLower())
            values.Add("tags", New String() {tag})
            Await SendNotificationValues(host, values, accessKey)
        End Function

        Public Async Function SendNotificationValues(ByVal host As String, ByVal valuesData As Dictionary(Of String, Object), ByVal accessKey As String) As Task

            _log.AddHeader1("SendNotificationValues")
            Dim url As String = String.Format("https://{0}/api/notifications/requests", host)
            Try
                Dim httpUtil As HttpUtil = HttpUtil.Create(False, _log)
                ' This overload takes the access key, so the notification endpoint receives it
                ' with the request. The cache endpoints use clients without it.
                Using httpClient As HttpClient = httpUtil.CreateHttpClient(PushWebProxyTimeout, accessKey, _log)

                    Dim valuesJson As String = JsonConvert.SerializeObject(valuesData)
                    Dim content As StringContent = New StringContent(valuesJson, Encoding.UTF8, "application/json")
                    _log.AddText(String.Format("Sending notification values to: {0} with timeout: {1}", url, PushWebProxyTimeout), True, "SendNotificationValues")
                    Dim valuesResult As HttpResponseMessage = Await httpClient.PostAsync(url, content).ConfigureAwait(False)
                    _log.AddText(String.Format("SendNotificationValues got result status code: {0}, IsSuccessStatusCode: {1}", valuesResult.StatusCode, valuesResult.IsSuccessStatusCode), True, "SendNotificationValues")
                    If (Not valuesResult.IsSuccessStatusCode) Then
                        Throw New ApplicationException(String.Format("Unexpected exception sending notification values : {0} ({1})", valuesResult.ReasonPhrase, valuesResult.StatusCode))
                    End If
                End Using
            Catch tx As TaskCanceledException
                _log.AddText(String.Format("Task cancelled sending notification. {0}", tx), True, "SendNotificationValues")
                ' A timeout is rethrown with a connectivity hint. A non-success status thrown
                ' above is caught by the next handler and wrapped again.
                Throw New ApplicationException(String.Format("Task cancelled sending notification. Check internet connectivity and push proxy configuration. {0}", tx.Message), tx)
            Catch ex As Exception
                _log.AddText(String.Format("Could not send notification values.{0}{1}", Environment.NewLine, ex), True, "SendNotificationValues")
                Throw New ApplicationException(String.Format("Could not send notification values. {0}", ex.Message), ex)
            End Try
        End Function
#End Region

#Region "IP/Location"
        ''' <summary>
        ''' Enhances the values entry collection with location information by resolving the IP address or fetching the device
        ''' location.
        ''' </summary>
        Public Async Function AddLocationFromIpAddressAsync(ByVal host As String, ByVal domain As String, ByVal values As Dictionary(Of String, String)) As Task
            _log.AddHeader1("AddLocationFromIpAddressAsync")

            ' Request the online services server to get us a location for the IP address (or use null to get the current caller).
            ' Get the (optional) location for the IP address where the device is located. Ignore an exception raised, it is not critical.
            Dim location As String = "check"     ' default value that means we check it.
            Dim ipAddress As String = ""
            ' If CurrentIp is absent or internal, location stays "check", and the service resolves
            ' the calling server instead of the device.
            If values.TryGetValue("CurrentIp", ipAddress) Then
                ' Ignore internal IP addresses in our check as we are on a LAN - just use the default (look up current caller)
                If Not Common.IsIpAddressInternal(ipAddress) Then
                    ' This address is not on our internal LAN so just look it up - no point checking the current caller
                    ' because it where known is basically somewhere else we don't care about.
                    location = ipAddress
                End If
            End If
            ' A named client from GetHttpClient is used here, unlike the per-call clients created
            ' elsewhere.
            Dim httpClient As HttpClient = HttpUtil.Create(False, _log).GetHttpClient(PushWebProxyTimeout, String.Empty, "push-server-check-location")
            Dim apiUrl As String = String.Format("https://{0}/api", host)
            Dim remoteValue = Await GetMapLocationAsync(httpClient, apiUrl, domain, location).ConfigureAwait(False)
            ' Add throws if values already has any of these keys, and a reply missing one of them
            ' throws too. Neither case is caught here.
            If Not remoteValue Is Nothing Then
                values.Add("country_name", remoteValue("country_name"))
                values.Add("city", remoteValue("city"))
                values.Add("latitude", remoteValue("latitude"))
                values.Add("longitude", remoteValue("longitude"))
            End If
        End Function

        ''' <summary>
        ''' Gets the (HTML) location description for a device (or the caller if not specified).
        ''' </summary>
        ''' <param name="baseUrl">Typically the Device Manager Fulfillment service</param>
        ''' <param name="domain">Your company or service domain</param>
        ''' <param name="location">"Check" for the current service, or an IP address to look up. Null or unspecified defaults to the current caller's location</param>
        Private Async Function GetMapLocationAsync(ByVal client As HttpClient, ByVal baseUrl As String, ByVal domain As String, ByVal location As String) As Task(Of Dictionary(Of String, String))
            _log.AddHeader2("GetMapLocationAsync")

            ' The comparison is case-sensitive, so only the lowercase "check" uses or fills the
            ' shared cache. Lookups for an IP address always go to the service.
            If location = "check" AndAlso Not _cachedServerLocationValues Is Nothing Then Return _cachedServerLocationValues
            Try
                Dim address As String = String.Format("{0}/location/{1}/{2}", baseUrl, domain, location)
                Dim result As HttpResponseMessage = Await client.GetAsync(address).ConfigureAwait(False)
                If result.IsSuccessStatusCode Then
                    Dim json As String = Await result.Content.ReadAsStringAsync()
                    Dim values As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(json)
                    ' Only the first successful "check" result is stored. The same dictionary
                    ' instance is then returned to every later caller.
                    If location = "check" AndAlso _cachedServerLocationValues Is Nothing Then
                        _cachedServerLocationValues = values
                    End If
                    Return values
                End If
            Catch ex As Exception
                ' We don't care about exceptions in this method, because it's not critical.
                _log.AddText(String.Format("Exception in GetMapLocation. {0}", ex), True, "GetMapLocationAsync")
            End Try
            ' Nothing means the lookup failed for a non-success status or an exception. The caller
            ' skips adding location values in that case.
            Return Nothing
        End Function
#End Region

    End Class
End Namespace
