Imports Fenrirex.WDA.Models
Imports Fenrirex.Core.Models.Fido2
Imports Fenrirex.Core.Models.Identity
Imports Fenrirex.WDA.Models.Fido2Channel
Imports Fenrirex.WDA.Directory
Imports Yubico.YubiKey.Fido2.Commands

''' <summary>
''' Implements IWindowsServiceFido2Channel with no fields, so every call rebuilds what it needs:
''' devices are found again by their path text, the user record is reloaded through DLAUser.Load,
''' and settings come from the Singleton. Device work runs inside a Fido2Session held by Using, so
''' the connection closes on every exit, including a Return from inside the block. Most methods
''' catch every exception, log it, write an error event and return a failure value instead of
''' throwing. UserHasDeviceType, UserHasCredentials and GetUserCredentials have no handler, so their
''' exceptions reach the caller.
''' </summary>
Public NotInheritable Class Fido2Channel
    Implements IWindowsServiceFido2Channel

    ''' <summary>
    ''' Used to check that the service is available.
    ''' </summary>
    ''' <returns></returns>
    Public Function IsConnected() As Boolean Implements IWindowsServiceFido2Channel.IsConnected
        ' Returns True without touching any device, server or setting, so the result only shows
        ' that the call reached this method.
        Return True
    End Function

    ''' <summary>
    ''' Gets a list of all FIDO2 HID devices connected to the computer and provides some basic details on them.
    ''' </summary>
    ''' <returns>DevicesMessage object containing an array of DeviceInfo objects.</returns>
    Public Function GetDevicesMessage() As DevicesMessage Implements IWindowsServiceFido2Channel.GetDevicesMessage
        ' Every public method opens with a header entry, so each call's log lines can be found as
        ' one block.
        Log.AddHeader1("GetDevicesMessage")

        Try

            Dim message As DevicesMessage = New DevicesMessage()
            ' Collected in a list and turned into an array only at the end, because the number of
            ' devices is not known until enumeration finishes.
            Dim devices As List(Of DeviceInfo) = New List(Of DeviceInfo)

            Log.AddText("Calling FindByTransport(Transport.HidFido)", True, "GetDevicesMessage")
            ' Restricting the search to the HidFido transport returns only devices that expose the
            ' FIDO HID interface, which is the same filter GetDeviceFromPath uses when it looks a
            ' device up again.
            Dim fidoDevices As IEnumerable(Of Yubico.YubiKey.IYubiKeyDevice) = Yubico.YubiKey.YubiKeyDevice.FindByTransport(Yubico.YubiKey.Transport.HidFido)

            Log.AddText($"Found {fidoDevices.Count()} HID FIDO devices.", True, "GetDevicesMessage")

            For Each fidoDevice As Yubico.YubiKey.IYubiKeyDevice In fidoDevices
                ' A session is opened per device only to read AuthenticatorInfo, and the Using
                ' closes it before the next device is opened, so at most one session from this
                ' loop is open at a time.
                Using fido As Yubico.YubiKey.Fido2.Fido2Session = New Yubico.YubiKey.Fido2.Fido2Session(fidoDevice)
                    ' The AAGUID bytes reported by the authenticator are looked up in MetaData to
                    ' get the security key description that the DeviceInfo is built from.
                    Dim securityKey = MetaData.GetSecurityKey(fido.AuthenticatorInfo.Aaguid.ToArray(), Log)
                    ' Path is the device's ToString text. GetDeviceFromPath finds a device later
                    ' by comparing against this exact string, so the other calls only work with a
                    ' path taken from this message.
                    Dim d = New DeviceInfo(securityKey) With {.Path = fidoDevice.ToString}
                    devices.Add(d)
                End Using
            Next

            ' With no devices found, Devices becomes an empty array rather than Nothing, so an
            ' empty array means no keys while Nothing means the call failed.
            message.Devices = devices.ToArray

            Log.AddText($"Returning result: {message}", True, "GetDevicesMessage")

            Return message

        Catch ex As Exception

            ' The full exception, stack trace included, goes to the log file, while the event
            ' entry below carries only the message text.
            Log.AddText($"An unexpected error occurred in GetDevicesMessage.{Environment.NewLine}{ex}.", True, "GetDevicesMessage")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetDevicesMessage.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7088)

            ' Nothing is the only failure signal here; any exception, for example from opening a
            ' session on one device, discards the devices already collected.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Gets options information about a particular device.
    ''' </summary>
    ''' <returns>DeviceOptionsMessage object containing details about the device of the specified path.</returns>
    Public Function GetDeviceOptionsMessage(path As String) As DeviceOptionsMessage Implements IWindowsServiceFido2Channel.GetDeviceOptionsMessage
        Log.AddHeader1("GetDeviceOptionsMessage")

        Try

            ' The message is created with the caller's path before the device lookup, but if the
            ' lookup throws, the catch returns Nothing rather than this partly filled message.
            Dim message As DeviceOptionsMessage = New DeviceOptionsMessage(path)

            ' Throws ApplicationException when no connected FIDO HID device has this path text,
            ' which makes the method return Nothing.
            Dim device As Yubico.YubiKey.YubiKeyDevice = GetDeviceFromPath(path)

            ' Set without a check, since GetDeviceFromPath only returns devices found on the
            ' HidFido transport.
            message.IsFido2 = True

            Using fido As Yubico.YubiKey.Fido2.Fido2Session = New Yubico.YubiKey.Fido2.Fido2Session(device)
                ' GetInfoCommand is the CTAP authenticatorGetInfo request, sent straight over the
                ' session's connection instead of reading the session's cached AuthenticatorInfo,
                ' so the values are fresh from the key.
                Dim command = New GetInfoCommand()
                Dim info = fido.Connection.SendCommand(command).GetData()
                ' DirectCast succeeds only when the runtime type of Extensions is List(Of String);
                ' any other type raises InvalidCastException, which the catch turns into a Nothing
                ' result.
                message.Extensions = DirectCast(info.Extensions, List(Of String))
                ' Sized to the number of options, then filled one pair at a time, so the message
                ' holds its own dictionary rather than the response's map.
                message.Options = New Dictionary(Of String, Boolean)(info.Options.Count)
                ' Turns the sixteen AAGUID bytes into a Guid through MetaData.BytesToGuid, the
                ' same conversion MakeDeviceCredential uses for the credential's AAGUID.
                message.AaGuid = MetaData.BytesToGuid(info.Aaguid.ToArray())
                For Each [option] As KeyValuePair(Of String, Boolean) In info.Options
                    ' Dictionary.Add throws on a repeated key; the keys are copied from a map, so
                    ' each appears once.
                    message.Options.Add([option].Key, [option].Value)
                Next
            End Using

            Log.AddText($"Returning result: {message}", True, "GetDeviceOptionsMessage")

            Return message

        Catch ex As Exception

            Log.AddText($"An unexpected error occurred in GetDeviceOptionsMessage.{Environment.NewLine}{ex}.", True, "GetDeviceOptionsMessage")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetDeviceOptionsMessage.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7073)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Initialises the PIN on a key, or updates the PIN if it has been set already.
    ''' </summary>
    ''' <param name="value">SetPinMessage object containing the path of the device to be set, and the pin to set.</param>
    ''' <returns>SetPinResultMessage object containing the result of the operation.</returns>
    Public Function SetPin(value As SetPinMessage) As SetPinResultMessage Implements IWindowsServiceFido2Channel.SetPin
        Log.AddHeader1("SetPin")

        ' Created before the Try, but the catch returns Nothing instead of this object, so a
        ' caller sees either Result True or Nothing, never a result with Result False.
        Dim result As SetPinResultMessage = New SetPinResultMessage()

        Try

            ' Throws when the path matches no connected device, which ends in the catch and a
            ' Nothing result.
            Dim device As Yubico.YubiKey.YubiKeyDevice = GetDeviceFromPath(value.Path)

            Using fido As Yubico.YubiKey.Fido2.Fido2Session = New Yubico.YubiKey.Fido2.Fido2Session(device)
                ' The SDK calls this collector whenever the operation needs a secret or reports
                ' progress; the lambda reads value.NewPin from the enclosing method.
                fido.KeyCollector = Function(e)
                                        Select Case e.Request
                                            Case Yubico.YubiKey.KeyEntryRequest.SetFido2Pin
                                                ' The new PIN goes to the key as UTF-8 bytes, so a
                                                ' PIN of "1234" is submitted as the four bytes 31 32
                                                ' 33 34 in hex.
                                                e.SubmitValue(System.Text.Encoding.UTF8.GetBytes(value.NewPin))
                                                Return True
                                            Case Else
                                                ' Every other request is answered True without
                                                ' submitting a value.
                                                Return True
                                        End Select
                                    End Function
                ' SetPin drives the PIN exchange with the key and calls the collector above for
                ' the new PIN; any refusal by the key surfaces as an exception handled by the
                ' catch.
                fido.SetPin()
            End Using

            ' Set only after SetPin returned normally and the session was disposed.
            result.Result = True

            Log.AddText($"Returning result: {result}", True, "SetPin")

            Return result

        Catch ex As Exception

            Log.AddText($"An unexpected error occurred in SetPin.{Environment.NewLine}{ex}.", True, "SetPin")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in SetPin.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7074)

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Makes and saves a credential on a particular device for a user.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user.</param>
    ''' <param name="message">MakeDeviceCredentialMessage object containing the path of the device to set.</param>
    ''' <param name="options">DeviceOptionsMessage object containing the options that are set against the device on which the credential will be set.</param>
    ''' <returns>MakeDeviceCredentialResultMessage object containing the result of the operation.</returns>
    Public Function MakeDeviceCredential(accountName As String, message As MakeDeviceCredentialMessage, options As DeviceOptionsMessage) As MakeDeviceCredentialResultMessage Implements IWindowsServiceFido2Channel.MakeDeviceCredential
        Log.AddHeader1("MakeDeviceCredential")

        Try

            ' CheckModifyForMspUniqueId may rewrite the account name, and every lookup and server
            ' call below uses the rewritten value.
            accountName = CheckModifyForMspUniqueId(accountName)

            Dim device As Yubico.YubiKey.YubiKeyDevice = GetDeviceFromPath(message.Path)

            Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

            ' The OIDC authority address in the global settings is the single source of both the
            ' relying party id and the client data origin, so an invalid address throws here and
            ' ends the call with Nothing.
            Dim authorityUri As Uri = New System.Uri(globalSettings.IdentityServerSettings.OidcAuthority)
            ' GetCredentialOptions and GetAssertionOptions derive the relying party the same way,
            ' so credentials made here match the relying party those options advertise.
            Dim relyingPartyId As String = Common.RelyingPartyFromUri(authorityUri)
            Dim rp As Yubico.YubiKey.Fido2.RelyingParty = New Yubico.YubiKey.Fido2.RelyingParty(relyingPartyId) With {.Name = "MyID Authentication Server"}

            Dim currentUser As DLAUser = New DLAUser(accountName)
            ' Load is called before ToSubject and GetFidoCredentials, the same order every method
            ' here uses before reading the user record.
            currentUser.Load()
            Dim userId As String = currentUser.ToSubject()

            Log.AddText($"Got dlaUser with accountName: {accountName} and subject: {userId}", True, "MakeDeviceCredential")

            ' The user handle is the UTF-8 bytes of the subject, built the same way in
            ' AddCredential and GetCredentialOptions, so handles agree across all three paths.
            Dim fidoUser As Yubico.YubiKey.Fido2.UserEntity = New Yubico.YubiKey.Fido2.UserEntity(System.Text.Encoding.UTF8.GetBytes(userId)) With {.Name = userId, .DisplayName = currentUser.AccountName}
            Log.AddText($"Set credential relying party id: {rp.Id}, name: {rp.Name} from message.", True, "MakeDeviceCredential")

            ' Starts empty and receives the COSE-encoded public key once MakeCredential has
            ' returned.
            Dim pub As Byte() = {}

            ' Client data of the Create type with the authority's origin. Its hash is sent to the
            ' key and must be the same bytes later passed to VerifyAttestation, which is why it is
            ' computed once and reused.
            Dim collectedClientData As New ClientDataCollection(ClientDataType.Create, Common.OriginFromUri(authorityUri))
            Dim clientData As Byte() = collectedClientData.ToClientDataHash()

            Using fido As Yubico.YubiKey.Fido2.Fido2Session = New Yubico.YubiKey.Fido2.Fido2Session(device)

                ' Answers the key's PIN verification request with message.Pin passed to
                ' SubmitValue as it is, unlike SetPin, which encodes a string to UTF-8 first.
                fido.KeyCollector = Function(e)
                                        Select Case e.Request
                                            Case Yubico.YubiKey.KeyEntryRequest.VerifyFido2Pin
                                                e.SubmitValue(message.Pin)
                                                Return True
                                            Case Else
                                                Return True
                                        End Select
                                    End Function


                ' The client data hash travels with the relying party and user entity;
                ' MakeCredential sends all three to the key in one request.
                Dim parameters = New Yubico.YubiKey.Fido2.MakeCredentialParameters(rp, fidoUser) With {
                        .ClientDataHash = clientData
                    }

                ' The "rk" option asks the key to store the credential on the device as a
                ' discoverable credential.
                parameters.AddOption("rk", True)

                If message.UseHmacExtension Then
                    ' Support is checked against the extension list the key reported, so a key
                    ' without hmac-secret fails before MakeCredential asks for a touch or stores
                    ' anything.
                    If fido.AuthenticatorInfo.Extensions.Contains("hmac-secret") Then
                        Log.AddText("Adding hmac-secret extension.", True, "MakeDeviceCredential")
                        ' AddHmacSecretExtension takes the key's AuthenticatorInfo, read from the
                        ' same session that will make the credential.
                        parameters.AddHmacSecretExtension(fido.AuthenticatorInfo)
                    Else
                        ' Raised when hmac-secret is requested but the key does not list it; the
                        ' catch turns it into a Nothing result.
                        Throw New ApplicationException("Hmac Secret is not supported by this device")
                    End If
                End If

                If message.VerifyUser Then
                    Log.AddText("Adding user verification option.", True, "MakeDeviceCredential")
                    ' The "uv" option asks the key to verify the user, which on these keys is done
                    ' with the PIN supplied by the collector.
                    parameters.AddOption("uv", True)
                End If

                ' Runs the make-credential exchange on the key; the PIN collector is called from
                ' inside this call when the key needs verification.
                Dim makeCredentialResult As Yubico.YubiKey.Fido2.MakeCredentialData = fido.MakeCredential(parameters)

                ' VerifyAttestation checks the returned attestation against the same client data
                ' hash that was sent; a failure throws, and the credential is never stored on the
                ' server.
                If Not makeCredentialResult.VerifyAttestation(clientData) Then
                    Throw New ApplicationException("The credential could not be verified")
                End If

                Dim credentialId As Byte() = makeCredentialResult.AuthenticatorData.CredentialId.Id.ToArray()
                ' Guid.Empty stands in when the authenticator data carries no AAGUID, so such
                ' credentials all share one AAGUID value in UserHasDeviceType.
                Dim aaguid As Guid = If(makeCredentialResult.AuthenticatorData.Aaguid.HasValue, MetaData.BytesToGuid(makeCredentialResult.AuthenticatorData.Aaguid.Value.ToArray()), Guid.Empty)

                ' Encode produces the COSE form of the key. GetAssertionOptions sends it out as
                ' base64 and DoAssertion decodes it with CoseKey.Create, so this encoding must
                ' stay COSE.
                pub = makeCredentialResult.AuthenticatorData.CredentialPublicKey.Encode()

                Dim userCredentials = currentUser.GetFidoCredentials()
                ' SequenceEqual compares the id bytes, not array references. The check runs after
                ' the key has already created the credential, so a duplicate leaves that
                ' credential on the key but adds nothing to the server.
                If userCredentials.Any(Function(c) c.Id.SequenceEqual(credentialId)) Then
                    Throw New ApplicationException($"Found an existing credential with id {credentialId} for {accountName}.")
                End If

                Dim userHandle As Byte() = fidoUser.Id.ToArray
                ' A USB, non-backup-eligible, non-backed-up credential; the sign count comes from
                ' the authenticator data just returned.
                Dim credential As FidoCredential = New FidoCredential With {
                        .Type = CredentialType.PublicKey,
                        .Id = credentialId,
                        .Enabled = True,
                        .Descriptor = New CredentialDescriptor(credentialId),
                        .PublicKey = pub,
                        .UserHandle = userHandle,
                        .SignCount = makeCredentialResult.AuthenticatorData.SignatureCounter,
                        .RegDate = DateTime.Now,
                        .AaGuid = aaguid,
                        .Transports = {AuthenticatorTransport.Usb},
                        .BE = False,
                        .BS = False,
                        .UserId = userHandle,
                        .HmacSalt = GetHmacSalt(userCredentials)
                    }

                Log.AddText($"Adding new credential with credential id {credentialId} and {accountName}.", True, "MakeDeviceCredential")
                ' AddFidoCredential returns a pair: Item1 is the success flag and Item2 a status
                ' shown only in the log.
                Dim updatedUser = AddFidoCredential(accountName, credential)
                Log.AddText($"AddFidoCredential returning result: {updatedUser.Item1}, status: {updatedUser.Item2}", True, "MakeDeviceCredential")
                If Not updatedUser.Item1 Then
                    ' A failed server add becomes an exception so that the single catch returns
                    ' Nothing, even though the key now holds the credential.
                    Throw New ApplicationException("Credential could not be added to server. Returning false.")
                End If

                ' Both byte values are returned as standard base64, the same encoding
                ' GetCredentialOptions and GetAssertionOptions use for ids and keys.
                Dim ret As MakeDeviceCredentialResultMessage = New MakeDeviceCredentialResultMessage() With {
                    .PublicKey = Convert.ToBase64String(pub),
                    .CredentialId = Convert.ToBase64String(credentialId)
                }

                Log.AddText($"Returning {ret}", True, "MakeDeviceCredential")

                ' Returning inside Using disposes the session before the caller receives the
                ' message.
                Return ret

            End Using

        Catch ex As Exception

            Log.AddText($"An unexpected error occurred in MakeDeviceCredential.{Environment.NewLine}{ex}.", True, "MakeDeviceCredential")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in MakeDeviceCredential.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7075)

            ' Nothing covers every failure, from a missing device to a rejected attestation or
            ' server add.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Adds the credential details retrieved using OS API normally.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user on which the credential should be set.</param>
    ''' <param name="id">Id byte stream of the credential.</param>
    ''' <param name="aaGuid">AAGUID of the device.</param>
    ''' <param name="publicKey">Public key of the credential.</param>
    ''' <param name="signCount">Initial sign count of the credential.</param>
    ''' <returns>Boolean value indicating the result.</returns>
    Public Function AddCredential(accountName As String, id As Byte(), aaGuid As Guid, publicKey As Byte(), signCount As Integer) As Boolean Implements IWindowsServiceFido2Channel.AddCredential
        Log.AddHeader1("AddCredential")
        Log.AddText($"Received values    accountName: {accountName}", True, "AddCredential")
        ' The id is logged as hex with the dashes removed, so the bytes AB 01 appear as "AB01".
        Log.AddText($"                            id: {BitConverter.ToString(id).Replace("-", "")}", True, "AddCredential")
        Log.AddText($"                        aaGuid: {aaGuid}", True, "AddCredential")
        Log.AddText($"                     publicKey: {BitConverter.ToString(publicKey).Replace("-", "")}", True, "AddCredential")
        Log.AddText($"                     signCount: {signCount}", True, "AddCredential")

        Try

            ' As elsewhere, the possibly rewritten account name is used for every later lookup.
            accountName = CheckModifyForMspUniqueId(accountName)

            Dim currentUser As DLAUser = New DLAUser(accountName)
            currentUser.Load()
            Log.AddText($"Got dlaUser with accountName: {accountName}", True, "AddCredential")

            Dim userCredentials = currentUser.GetFidoCredentials()
            ' Ids are compared by byte content against every stored credential of the user.
            If userCredentials.Any(Function(c) c.Id.SequenceEqual(id)) Then
                Log.AddText($"Found an existing credential with id {id} for {accountName}.", True, "AddCredential")
                ' A duplicate returns False without an exception, the same value as a failed
                ' server add, so the caller cannot tell the two apart.
                Return False
            End If

            Dim userId As String = currentUser.ToSubject()
            ' The user handle is the UTF-8 bytes of the subject, built the same way as in
            ' MakeDeviceCredential.
            Dim userHandle As Byte() = System.Text.Encoding.UTF8.GetBytes(userId)

            ' No authenticator data is available here, so the sign count and AAGUID are the
            ' caller's values, taken without checking.
            Dim credential As FidoCredential = New FidoCredential With {
                    .Type = CredentialType.PublicKey,
                    .Id = id,
                    .Enabled = True,
                    .Descriptor = New CredentialDescriptor(id),
                    .PublicKey = publicKey,
                    .UserHandle = userHandle,
                    .SignCount = signCount,
                    .RegDate = DateTime.Now,
                    .AaGuid = aaGuid,
                    .Transports = {AuthenticatorTransport.Usb},
                    .BE = False,
                    .BS = False,
                    .UserId = userHandle
                }

            ' Set after construction from the same GetHmacSalt rule as MakeDeviceCredential, so
            ' credentials added by either path share the user's salt.
            credential.HmacSalt = GetHmacSalt(userCredentials)

            Log.AddText($"Adding new credential with credential id {id} and {accountName}.", True, "AddCredential")
            Dim updatedUser = AddFidoCredential(accountName, credential)
            Log.AddText($"AddFidoCredential returning result: {updatedUser.Item1}, status: {updatedUser.Item2}", True, "AddCredential")
            If Not updatedUser.Item1 Then
                Log.AddText("Credential could not be added to server. Returning false.", True, "AddCredential")
                Return False
            End If

            Return True

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in AddCredential.{Environment.NewLine}{ex}.", True, "AddCredential")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in AddCredential.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7076)
            ' Any exception, such as a null id or public key reaching BitConverter.ToString, ends
            ' here with False.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes the credential from the server.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user on which to remove the credential.</param>
    ''' <param name="id">Id of the credential to remove.</param>
    ''' <returns>Boolean value indicating the result of the operation.</returns>
    Public Function RemoveCredential(accountName As String, id As String) As Boolean Implements IWindowsServiceFido2Channel.RemoveCredential
        Log.AddHeader1("RemoveCredential")
        Log.AddText($"Received values    accountName: {accountName}", True, "RemoveCredential")
        Log.AddText($"                            id: {id}", True, "RemoveCredential")

        Try

            accountName = CheckModifyForMspUniqueId(accountName)

            ' Only the Id is filled in. The id must be standard base64, or FromBase64String throws
            ' FormatException and the method returns False.
            Dim credential As FidoCredential = New FidoCredential With {
                .Id = Convert.FromBase64String(id)
            }
            ' The pair returned carries the success flag in Item1 and a status used only in the
            ' log.
            Dim updatedUser = RemoveFidoCredential(accountName, credential)

            Log.AddText($"RemoveFidoCredential returning result: {updatedUser.Item1}, status: {updatedUser.Item2}", True, "RemoveCredential")
            If Not updatedUser.Item1 Then
                Log.AddText("Credential could not be added to server. Returning false.", True, "RemoveCredential")
                Return False
            End If

            Return True

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in RemoveCredential.{Environment.NewLine}{ex}.", True, "RemoveCredential")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in RemoveCredential.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7077)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Enables or disables the credential on the user.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user on which to modify the credential.</param>
    ''' <param name="id">Id of the credential to modify.</param>
    ''' <param name="enabled">Boolean value indicating whether to enable or disable the credential.</param>
    ''' <returns>Boolean value indicating the result of the operation.</returns>
    Public Function EnableCredential(accountName As String, id As String, enabled As Boolean) As Boolean Implements IWindowsServiceFido2Channel.EnableCredential
        Log.AddHeader1("EnableCredential")
        Log.AddText($"Received values    accountName: {accountName}", True, "EnableCredential")
        Log.AddText($"                            id: {id}", True, "EnableCredential")
        Log.AddText($"                       enabled: {enabled}", True, "EnableCredential")

        Try

            accountName = CheckModifyForMspUniqueId(accountName)

            ' GetAwaiter().GetResult() blocks until the task ends and rethrows its original
            ' exception rather than an AggregateException, so the catch below sees the real error.
            ' The id is passed on as the caller's base64 string.
            Dim updatedUser = EnableFidoCredentialAsync(accountName, id, enabled).GetAwaiter().GetResult()
            Log.AddText($"EnableCredential returning result: {updatedUser.Item1}, status: {updatedUser.Item2}", True, "EnableCredential")
            If Not updatedUser.Item1 Then
                Log.AddText("Credential could not be changed on the server. Returning false.", True, "EnableCredential")
                Return False
            End If

            Return True

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in EnableCredential.{Environment.NewLine}{ex}.", True, "EnableCredential")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in EnableCredential.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7078)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Asserts the device against the given credentials.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user to which the assertion will be performed.</param>
    ''' <param name="message">AssertMessage object containing the path of the relevant device.</param>
    ''' <returns>AssertResultMessage object containing the result of the operation.</returns>
    Public Function DoAssertion(accountName As String, message As DoAssertionMessage) As DoAssertionResultMessage Implements IWindowsServiceFido2Channel.DoAssertion
        Log.AddHeader1("DoAssertion")
        Log.AddText($"Received values    accountName: {accountName}", True, "DoAssertion")

        Try

            accountName = CheckModifyForMspUniqueId(accountName)

            ' Throws when no connected device has this path, which leads to an empty result
            ' message.
            Dim device As Yubico.YubiKey.YubiKeyDevice = GetDeviceFromPath(message.Path)
            ' Fields set on this object survive only on success, because the catch returns a new
            ' empty message, so Valid is False after any failure even if it had been set.
            Dim ret As DoAssertionResultMessage = New DoAssertionResultMessage()

            Using fido As Yubico.YubiKey.Fido2.Fido2Session = New Yubico.YubiKey.Fido2.Fido2Session(device)
                ' The same PIN answer as MakeDeviceCredential: message.Pin goes to SubmitValue
                ' unchanged when the key asks for PIN verification.
                fido.KeyCollector = Function(e)
                                        Select Case e.Request
                                            Case Yubico.YubiKey.KeyEntryRequest.VerifyFido2Pin
                                                e.SubmitValue(message.Pin)
                                                Return True
                                            Case Else
                                                Return True
                                        End Select
                                    End Function

                ' Client data of the Get type. Its hash is sent with the request and passed again
                ' to VerifyAssertion, so both must use these same bytes.
                Dim collectedClientData As New ClientDataCollection(ClientDataType.Get, "https://localhost:44369")
                Dim clientData As Byte() = collectedClientData.ToClientDataHash()

                ' The relying party id and name come from the message rather than from the global
                ' settings.
                Dim rp As New Yubico.YubiKey.Fido2.RelyingParty(message.FidoCredentialRp.Id) With {.Name = message.FidoCredentialRp.Name}

                Dim parameters = New Yubico.YubiKey.Fido2.GetAssertionParameters(rp, clientData)
                Dim valid As IReadOnlyList(Of Yubico.YubiKey.Fido2.GetAssertionData)
                For Each cred In message.Credentials
                    ' Entries without an id are skipped; every other id is base64-decoded, and a
                    ' malformed one throws and ends the call with an empty result.
                    If cred.CredentialId IsNot Nothing Then
                        Dim credId = Convert.FromBase64String(cred.CredentialId)
                        Dim allowedId = New Yubico.YubiKey.Fido2.CredentialId() With {.Id = credId}
                        parameters.AllowCredential(allowedId)
                        Log.AddText($"Allowing credential with id: {cred.CredentialId}", True, "DoAssertion")
                    End If
                Next
                Log.AddText($"Setting options up: {message.RequireUserPresence}, uv: {message.RequireUserVerification}", True, "DoAssertion")
                ' "up" and "uv" are requested only when the message asks, and the same two flags
                ' are copied into AssertionDetail.
                If message.RequireUserPresence Then
                    parameters.AddOption("up", True)
                End If
                If message.RequireUserVerification Then
                    parameters.AddOption("uv", True)
                End If

                ' Only the first credential's salt is used. An empty Credentials list makes
                ' Credentials(0) throw, which ends the call with an empty result.
                Log.AddText($"Can add salt: {message.Credentials(0).Salt?.Length > 0}", True, "DoAssertion")
                ' The salt comes from GetAssertionOptions, where it is the decoded part of the
                ' stored HmacSalt; because GetHmacSalt reuses one salt per user, the first
                ' credential's salt fits the others too.
                parameters.RequestHmacSecretExtension(message.Credentials(0).Salt)

                ' The key may return several assertions when more than one allowed credential is
                ' on it; only the first one is checked below.
                valid = fido.GetAssertions(parameters)
                ' Neither Nothing nor an empty list counts as a valid assertion.
                If valid Is Nothing OrElse valid.Count = 0 Then
                    Throw New ApplicationException($"No assertions found for account: {accountName}.")
                End If
                ret.Valid = True

                Dim assertion = valid.First()

                ' First throws InvalidOperationException when no message credential has the
                ' returned id, ending in an empty result. The match is by base64 text, so ids must
                ' use the same standard base64 that GetAssertionOptions produces.
                Dim assertionCredential = message.Credentials.First(Function(c) c.CredentialId = Convert.ToBase64String(assertion.CredentialId.Id.ToArray()))
                If String.IsNullOrEmpty(assertionCredential.CredentialId) Then
                    Throw New ApplicationException($"No credential was found for assertion for account: {accountName}.")
                End If

                Dim assertionKey As Yubico.YubiKey.Fido2.Cose.CoseKey = Nothing
                Try
                    Dim offset As Integer = 0
                    ' Create reads a COSE key starting at the offset; the public key must be the
                    ' base64 of the COSE encoding stored by MakeDeviceCredential.
                    assertionKey = Yubico.YubiKey.Fido2.Cose.CoseKey.Create(Convert.FromBase64String(assertionCredential.PublicKey), offset)
                Catch ex As Exception
                    ' A key that cannot be parsed is only logged here, and leaves assertionKey as
                    ' Nothing so the check below rejects the assertion.
                    Log.AddText("Public key is not supported for this credential.", True, "DoAssertion")
                End Try
                ' VerifyAssertion checks the assertion signature with the stored public key over
                ' the authenticator data and the client data hash.
                If assertionKey Is Nothing OrElse Not assertion.VerifyAssertion(assertionKey, clientData) Then
                    Throw New ApplicationException($"Assertion was not successfully validated for account: {accountName}.")
                End If

                Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()
                Log.AddText($"Getting hmac secret. FidoSettings.ManageWindowsPassword: {globalSettings.FidoSettings.ManageWindowsPassword} ", True, "DoAssertion")
                If globalSettings.FidoSettings.ManageWindowsPassword Then
                    ' Decoding the hmac-secret output needs the session's AuthProtocol, which is
                    ' why this runs inside the Using, before the session is disposed.
                    ret.HmacSecret = assertion.AuthenticatorData.GetHmacSecretExtension(fido.AuthProtocol)
                End If

                ' Holds the raw pieces of the assertion, so the caller receives the signature
                ' together with the data it was made over.
                ret.AssertionDetail = New AssertionDetail With {
                    .PublicKey = assertionCredential.PublicKey,
                    .ClientDataHash = clientData,
                    .AuthData = assertion.AuthenticatorData.EncodedAuthenticatorData.ToArray(),
                    .Signature = assertion.Signature.ToArray(),
                    .Created = DateTime.Now,
                    .UserPresence = message.RequireUserPresence,
                    .UserVerification = message.RequireUserVerification
                }

                ' Perform a last logon update
                Dim currentUser As DLAUser = New DLAUser(accountName)
                currentUser.Load()

                ' The credential is searched for in the freshly loaded record by byte id. If it is
                ' absent, Find returns Nothing, the next line throws NullReferenceException, and
                ' the caller gets an empty result.
                Dim serverCredential As FidoCredential = currentUser.GetFidoCredentials().Find(Function(c) c.Id.SequenceEqual(assertion.CredentialId.Id.ToArray()))
                ' Returned next to HmacSecret; VerifyWithSymmetricKey later opens this same
                ' EncryptedPassword with a key the caller supplies.
                ret.EncryptedPassword = serverCredential.EncryptedPassword
                serverCredential.LastUsed = DateTime.Now

                Log.AddText($"Updating server credential with last logon for accountName {accountName}.", True, "DoAssertion")
                ' Asks the server manager for a live status here, while the other methods read
                ' GetAuthenticationServerStatus from the Singleton.
                Dim currentStatus As Core.AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerManager().GetStatusAsync().GetAwaiter().GetResult()
                Log.AddText($"Server status is {currentStatus}.", True, "DoAssertion")
                ' None is treated as offline and skips the server update; when the server is
                ' reached, the update result is only logged and does not change the outcome.
                If Not currentStatus = Core.AuthenticationServerStatus.None Then
                    Log.AddText($"Upating credential with id: {serverCredential}.", True, "DoAssertion")
                    Dim updatedUser = UpdateFidoCredential(accountName, serverCredential)
                    Log.AddText($"Got update result: {updatedUser.Item1} and status: {updatedUser.Item2}.", True, "DoAssertion")
                End If

                ' Save locally
                Log.AddText("Saving user credential locally.", True, "DoAssertion")
                ' The local copy is saved whether or not the server update ran or succeeded.
                currentUser.UpdateCredentialOffline(serverCredential)

            End Using

            Log.AddText($"Returning: {ret}", True, "DoAssertion")

            Return ret

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in DoAssertion.{Environment.NewLine}{ex}.", True, "DoAssertion")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in DoAssertion.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7079)
            Return New DoAssertionResultMessage()
        End Try

    End Function

    ''' <summary>
    ''' Gets the assertion options for a given user.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user for which to get the assertion options.</param>
    ''' <returns>AssertionOptions object containing the assertion option details.</returns>
    Public Function GetAssertionOptions(accountName As String) As AssertionOptions Implements IWindowsServiceFido2Channel.GetAssertionOptions
        Log.AddHeader1("GetAssertionOptions")
        Log.AddText($"Received values    accountName: {accountName}", True, "GetAssertionOptions")

        ' Created before the Try and returned even after an error, so a failure looks like a user
        ' with no credentials, or fewer credentials than are stored.
        Dim options As AssertionOptions = New AssertionOptions()
        options.ExistingCredentials = New List(Of AssertionCredential)

        Try

            accountName = CheckModifyForMspUniqueId(accountName)

            Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

            Dim localUri As Uri = New System.Uri(globalSettings.IdentityServerSettings.OidcAuthority)
            Dim relyingPartyId As String = Common.RelyingPartyFromUri(localUri)
            ' The relying party is derived exactly as in MakeDeviceCredential, so the assertion
            ' request targets the relying party the credentials were made for.
            options.RelyingParty = New FidoCredentialRp With {.Id = relyingPartyId, .Name = "MyID Authentication Server"}

            Dim currentUser As DLAUser = New DLAUser(accountName)
            currentUser.Load()

            Dim credentials As List(Of FidoCredential) = currentUser.GetFidoCredentials()
            If Not credentials Is Nothing Then
                Log.AddText($"Got {credentials.Count} credentials for {accountName}.", True, "GetAssertionOptions")
                ' Every stored credential is offered, with no filter on Enabled.
                For Each cred In credentials
                    Dim allowedCredentials As New AssertionCredential With {
                    .CredentialId = Convert.ToBase64String(cred.Id),
                    .PublicKey = Convert.ToBase64String(cred.PublicKey)
                }

                    Log.AddText($"Adding salt. ManageWindowsPassword: {globalSettings.FidoSettings.ManageWindowsPassword}, HmacSalt Is Nothing: {cred.HmacSalt Is Nothing}", True, "GetAssertionOptions")
                    ' The salt is added only when the policy manages the Windows password and the
                    ' credential has a stored salt.
                    If globalSettings.FidoSettings.ManageWindowsPassword AndAlso Not cred.HmacSalt Is Nothing Then
                        ' HmacSalt has the form "hmac:" followed by base64, and Split takes the
                        ' base64 part; for a 32-byte salt that is 44 characters decoding back to
                        ' 32 bytes. A value without a colon throws IndexOutOfRangeException,
                        ' leaving only the credentials added so far.
                        allowedCredentials.Salt = Convert.FromBase64String(cred.HmacSalt.Split(":"c)(1))
                    End If

                    options.ExistingCredentials.Add(allowedCredentials)
                Next
            End If

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetAssertionOptions. {ex}.", True, "GetAssertionOptions")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetAssertionOptions.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7080)
        End Try

        Return options

    End Function


    ''' <summary>
    ''' Gets the credential options for a given user.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user for which to return credential options.</param>
    ''' <returns>MakeCredentialOptions object containing the make credential details for the user.</returns>
    Public Function GetCredentialOptions(accountName As String) As MakeCredentialOptions Implements IWindowsServiceFido2Channel.GetCredentialOptions
        Log.AddHeader1("GetCredentialOptions")
        Log.AddText($"Received values    accountName: {accountName}", True, "GetCredentialOptions")

        ' Returned even if the Try fails part way, so fields after the failing step stay unset.
        Dim options As MakeCredentialOptions = New MakeCredentialOptions()

        Try

            accountName = CheckModifyForMspUniqueId(accountName)

            Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

            Dim authorityUri As Uri = New System.Uri(globalSettings.IdentityServerSettings.OidcAuthority)
            Dim relyingPartyId As String = Common.RelyingPartyFromUri(authorityUri)
            Log.AddText($"Got relying party: {relyingPartyId} from uri: {authorityUri}", True, "GetCredentialOptions")
            ' Same relying party derivation as MakeDeviceCredential, so a credential made from
            ' these options matches what this service later asserts against.
            options.FidoCredentialRp = New FidoCredentialRp With {.Id = relyingPartyId, .Name = "MyID Authentication Server"}

            Dim currentUser As DLAUser = New DLAUser(accountName)
            currentUser.Load()
            Dim userId As String = currentUser.ToSubject()
            Log.AddText($"Got dlaUser with accountName: {accountName} and subject: {userId}", True, "GetCredentialOptions")
            ' The user entity matches the one MakeDeviceCredential builds: UTF-8 subject bytes as
            ' the id, the subject as the name and the account name for display.
            options.FidoCredentialUser = New FidoCredentialUser With {.Id = System.Text.Encoding.UTF8.GetBytes(userId), .Name = userId, .DisplayName = currentUser.AccountName}

            Dim origin As String = Common.OriginFromUri(authorityUri)
            Log.AddText($"Got origin: {origin} from uri: {authorityUri}", True, "GetCredentialOptions")

            Dim collectedClientData As New ClientDataCollection(ClientDataType.Create, Common.OriginFromUri(authorityUri))
            ' Client data of the Create type for the authority's origin, sent to the caller as a
            ' base64 hash.
            options.ClientDataHash = Convert.ToBase64String(collectedClientData.ToClientDataHash())

            Dim credentials As List(Of FidoCredential) = currentUser.GetFidoCredentials()
            ' Only enabled, device-bound credentials are excluded, so a key holding only a
            ' disabled credential may register again.
            Dim existingCredentials As IEnumerable(Of FidoCredential) = credentials.Where(Function(c) c.Enabled AndAlso c.IsDeviceBound())

            If Not existingCredentials Is Nothing Then
                options.ExcludedCredentials = New List(Of String)
                For Each cred In existingCredentials
                    ' Ids go out as standard base64, the same encoding the other methods use for
                    ' ids.
                    options.ExcludedCredentials.Add(Convert.ToBase64String(cred.Id))
                Next
            End If

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetCredentialOptions. {ex}.", True, "GetCredentialOptions")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetCredentialOptions.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7081)
        End Try

        Return options

    End Function

    ''' <summary>
    ''' Determines the expected usage of the credential provider before populating tiles.
    ''' </summary>
    ''' <param name="cpus">Integer value of the CPUS</param>
    ''' <returns>FidoUsageFlags enumeration indicating the actual usage.</returns>
    Public Function DetermineUsage(cpus As Integer) As FidoUsageFlags Implements IWindowsServiceFido2Channel.DetermineUsage
        ' Starts at the enum's zero value; each enabled feature is ORed in below.
        Dim usage As FidoUsageFlags

        Log.AddHeader1("DetermineUsage")
        Log.AddText($"Received values       cpus: " & cpus, True, "DetermineUsage")

        Try

            Log.AddText($"Getting usage scenario enum.", True, "DetermineUsage")
            ' CType does not validate the integer, so an unknown value yields an unnamed scenario
            ' that only fails the CredUI comparison below.
            Dim envScenario As FidoUsageScenarios = CType(cpus, FidoUsageScenarios)

            Log.AddText($"Getting global settings.", True, "DetermineUsage")
            Dim globalSettings As DLAGlobalSettings = Singleton.Instance().GetGlobalSettings()

            Log.AddText($"Getting DLA Policy values", True, "DetermineUsage")
            Dim dlaPolicy As DesktopLoginAgentPolicy = Singleton.Instance().GetDesktopLoginAgentPolicyValues()

            Dim isCredUIMfaDisableScenario As Boolean = False
            Log.AddText($"DisableMFACredentialPrompting: {dlaPolicy.DisableMFACredentialPrompting}, usage: {envScenario}", True, "DetermineUsage")
            ' The CredUI exception applies only when the policy disables MFA credential prompting
            ' and the caller reports the CredUI scenario.
            If dlaPolicy.DisableMFACredentialPrompting AndAlso
            envScenario = FidoUsageScenarios.CredUI Then
                isCredUIMfaDisableScenario = True
                Log.AddText($"CredUI MFA disable scenario detected.", True, "DetermineUsage")
            End If

            Log.AddText($"DisableMFA: {dlaPolicy.DisableMFA}, MFALicenceExists: {globalSettings.MFALicenceExists}", True, "DetermineUsage")
            ' MFA requires all three conditions. For example, with MFA enabled and licensed, a
            ' CredUI call under a policy that disables MFA prompting gets no MFA flag, while any
            ' other scenario does.
            If dlaPolicy.DisableMFA = False AndAlso
            globalSettings.MFALicenceExists AndAlso
            (Not isCredUIMfaDisableScenario) Then
                usage = usage Or FidoUsageFlags.MFA
            End If

            Log.AddText($"DisablePSM: {dlaPolicy.DisablePSM}, PSMLicenceExists: {globalSettings.PSMLicenceExists}", True, "DetermineUsage")
            ' PSM depends only on its policy switch and licence, never on the scenario, so it can
            ' be the only flag set.
            If dlaPolicy.DisablePSM = False AndAlso
            globalSettings.PSMLicenceExists Then
                usage = usage Or FidoUsageFlags.PSM
            End If

            Log.AddText($"Syncing User database.", True, "DetermineUsage")

            ' A DLAUser made without an account name, then loaded; the log calls this syncing the
            ' user database for all users.
            Dim allDLAUsers As DLAUser = New DLAUser()

            Log.AddText($"Loading User database for all users.", True, "DetermineUsage")
            ' Runs inside the Try after the flags are computed, so a failure here discards them
            ' and the method returns None.
            allDLAUsers.Load()

            Log.AddText($"User databases synced.", True, "DetermineUsage")

            ' The event reports the final flags, read back with HasFlag.
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"Credential Provider usage has been determined for MFA: {usage.HasFlag(FidoUsageFlags.MFA)}, PSM: {usage.HasFlag(FidoUsageFlags.PSM)}.", EventLogEntryType.Information, 5072)

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in DetermineUsage. {ex}. Returning None.", True, "DetermineUsage")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in DetermineUsage.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7082)
            ' Any failure, including a missing setting or policy, returns None, which grants
            ' neither feature.
            Return FidoUsageFlags.None
        End Try

        Log.AddText($"Returning DetermineUsage code: {usage}", True, "DetermineUsage")
        Log.AddText($"DetermineUsage complete.", True, "DetermineUsage")
        Log.AddLineBlank()
        Return usage

    End Function

    ''' <summary>
    ''' Updates the windows password in Active Directory.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user for which to change the password.</param>
    ''' <param name="oldPassword">Existing password in plaintext.</param>
    ''' <param name="newPassword">New password in plaintext.</param>
    ''' <returns>Boolean value indicating result of the operation.</returns>
    Public Function UpdateWindowsPassword(accountName As String, oldPassword As String, newPassword As String) As Boolean Implements IWindowsServiceFido2Channel.UpdateWindowsPassword
        Log.AddHeader1("UpdateWindowsPassword")
        Log.AddText($"Received values    accountName: {accountName}", True, "UpdateWindowsPassword")
        Log.AddText($"                   oldPassword: {Logfile.FormatPassword(oldPassword, "Windows Desktop Agent")}", True, "UpdateWindowsPassword")
        Log.AddText($"                   newPassword: {Logfile.FormatPassword(newPassword, "Windows Desktop Agent")}", True, "UpdateWindowsPassword")

        Try

            ' The possibly rewritten account name is the one whose password is changed and whose
            ' record is refreshed.
            accountName = CheckModifyForMspUniqueId(accountName)

            Log.AddText($"Getting Authentication Server Status from Singleton.", True, "UpdateWindowsPassword")
            Dim currentStatus As Core.AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()

            Log.AddText($"currentStatus: {currentStatus}", True, "UpdateWindowsPassword")
            ' The server status is checked first, so an offline workstation returns False before
            ' the AD password is touched.
            If currentStatus = Core.AuthenticationServerStatus.None Then
                Log.AddText($"Unable to remove stored passwords as the server is offline. Returning false.", True, "UpdateWindowsPassword")
                Return False
            End If

            ' Update the windows password
            If Not Authenticate.ChangeADPassword(accountName, oldPassword, newPassword).GetAwaiter().GetResult() Then
                Log.AddText($"Windows password could not be updated. Returning false.", True, "UpdateWindowsPassword")
                Return False
            End If

            Log.AddText($"Loading User Settings.", True, "UpdateWindowsPassword")
            Dim currentUser As DLAUser = New DLAUser(accountName)
            ' Reached only after the AD password change reported success.
            currentUser.Load()

            Log.AddText($"User {accountName} loaded. Calling UpdateCacheEntryFromDirectory()", True, "UpdateWindowsPassword")
            ' Update the cache entry for the local workstation to ensure that the Fido entry is attached to the user cache
            currentUser.UpdateCacheEntryFromDirectory()

            ' True means the AD change succeeded and the cache refresh did not throw.
            Return True

        Catch ex As Exception

            Log.AddText($"An unexpected error occurred in UpdateWindowsPassword. {ex}.", True, "UpdateWindowsPassword")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in UpdateWindowsPassword.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7083)

        End Try

        ' Reached only from the catch, so any exception gives False.
        Return False

    End Function

    ''' <summary>
    ''' Updates the local cache with a new encrypted password.
    ''' Also updates on the server where appropriate.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user for which to update the password.</param>
    ''' <param name="credentialId">Id of the credential for which to update the password. If null, then update the windows password attached to the account.</param>
    ''' <param name="encryptedPassword">Encrypted password stream.</param>
    ''' <returns>Boolean value indicating result of the operation.</returns>
    Public Function UpdateCredentialPassword(accountName As String, credentialId As String, encryptedPassword As String) As Boolean Implements IWindowsServiceFido2Channel.UpdateCredentialPassword
        Log.AddHeader1("UpdateCredentialPassword")
        Log.AddText($"Received values    accountName: {accountName}", True, "UpdateCredentialPassword")
        ' A null password is allowed and, once saved, clears the stored password on the
        ' credential.
        If encryptedPassword Is Nothing Then
            Log.AddText($"Got null encrypted password. Password will be removed.", True, "UpdateCredentialPassword")
        End If

        Try

            accountName = CheckModifyForMspUniqueId(accountName)

            Log.AddText($"Getting Authentication Server Status from Singleton.", True, "UpdateCredentialPassword")
            ' The status is read before the user is loaded, and it decides only whether the server
            ' copy is updated.
            Dim currentStatus As Core.AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()

            Log.AddText($"currentStatus: {currentStatus}", True, "UpdateCredentialPassword")
            Dim currentUser As DLAUser = New DLAUser(accountName)
            currentUser.Load()

            ' A null or malformed base64 credentialId throws here, and the method returns False.
            Dim id As Byte() = Convert.FromBase64String(credentialId)
            ' Matched by byte id through GetId. With no match, credential is Nothing and the next
            ' line throws, which also ends in False.
            Dim credential As FidoCredential = currentUser.GetFidoCredentials.Find(Function(c) c.GetId().SequenceEqual(id))

            ' Changes only the loaded copy; the two saves below carry it to the server and to
            ' local storage.
            credential.EncryptedPassword = encryptedPassword

            ' The server update runs only when the status is not None, and its result is only
            ' logged, so True can be returned while the server still holds the old value.
            If Not currentStatus = Core.AuthenticationServerStatus.None Then
                Log.AddText($"Server is available. Attempting to update credential id {credentialId} for {accountName}.", True, "UpdateCredentialPassword")
                Dim updatedUser = UpdateFidoCredential(accountName, credential)
                Log.AddText($"Got update result: {updatedUser.Item1} and status: {updatedUser.Item2}.", True, "UpdateCredentialPassword")
            End If

            Log.AddText($"Saving user credential locally.", True, "UpdateCredentialPassword")
            ' The local save always runs, and True depends only on it not throwing.
            currentUser.UpdateCredentialOffline(credential)
            Return True

        Catch ex As Exception

            Log.AddText($"An unexpected error occurred in UpdateCredentialPassword. {ex}.", True, "UpdateCredentialPassword")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in UpdateCredentialPassword.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7084)

        End Try

        Return False

    End Function

    ''' <summary>
    ''' Determines if the given user has a credential of the given type attached.
    ''' </summary>
    ''' <param name="sid">SID of the user</param>
    ''' <param name="aaguid">AAGuid of the device.</param>
    ''' <returns>Boolean value indicating the result.</returns>
    Public Function UserHasDeviceType(sid As String, aaGuid As Guid) As Boolean Implements IWindowsServiceFido2Channel.UserHasDeviceType
        Log.AddHeader1("UserHasDeviceType")
        Log.AddText($"Received values    sid: {sid}", True, "UserHasDeviceType")
        Log.AddText($"                aaGuid: {aaGuid}", True, "UserHasDeviceType")

        ' The SID is turned into an account name without CheckModifyForMspUniqueId, unlike the
        ' methods that take an account name.
        Dim accountName As String = Common.GetNameFromSid(sid)

        Dim currentUser As DLAUser = New DLAUser(accountName)
        currentUser.Load()
        Log.AddText($"Got accountName {accountName} for sid {sid}", True, "UserHasDeviceType")

        Dim credentials As List(Of FidoCredential) = currentUser.GetFidoCredentials

        For Each credential As FidoCredential In credentials
            ' Plain Guid comparison, so a query for Guid.Empty matches credentials created without
            ' an AAGUID.
            If credential.AaGuid = aaGuid Then
                Log.AddText($"Found matching credential {credential}. Returning true.", True, "UserHasDeviceType")
                ' Returns at the first match; the remaining credentials are not read.
                Return True
            End If
        Next

        Log.AddText($"No credential found.", True, "UserHasDeviceType")
        Return False

    End Function

    ''' <summary>
    ''' Determines if the given user has a credential of the given type attached.
    ''' </summary>
    ''' <param name="sid">SID of the user</param>
    ''' <returns>Boolean value indicating the result.</returns>
    Public Function UserHasCredentials(sid As String) As Boolean Implements IWindowsServiceFido2Channel.UserHasCredentials
        Log.AddHeader1("UserHasCredentials")
        Log.AddText($"Received values    sid: {sid}", True, "UserHasCredentials")

        Dim accountName As String = Common.GetNameFromSid(sid)

        Dim currentUser As DLAUser = New DLAUser(accountName)
        currentUser.Load()
        Log.AddText($"Got accountname {accountName} for sid {sid}", True, "UserHasCredentials")

        Dim credentials As List(Of FidoCredential) = currentUser.GetFidoCredentials

        ' True when the user has at least one stored credential, disabled ones included.
        Dim ret As Boolean = credentials.Count > 0

        Log.AddText($"Found {credentials.Count} credentials. Returning {ret}", True, "UserHasCredentials")
        Return ret

    End Function

    ''' <summary>
    ''' Gets the credentials for a given user.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user</param>
    ''' <returns>List of credentials for the user.</returns>
    Public Function GetUserCredentials(accountName As String) As System.Collections.Generic.List(Of FidoCredential) Implements IWindowsServiceFido2Channel.GetUserCredentials
        Log.AddHeader1("UserHasCredentials")
        Log.AddText($"Received values    accountName: {accountName}", True, "GetUserCredentials")

        ' No exception handling here, so a failed load reaches the caller.
        accountName = CheckModifyForMspUniqueId(accountName)

        Dim currentUser As DLAUser = New DLAUser(accountName)
        currentUser.Load()

        Dim credentials As List(Of FidoCredential) = currentUser.GetFidoCredentials

        Log.AddText($"Returning {credentials.Count} credentials.", True, "GetUserCredentials")

        ' The list from GetFidoCredentials is returned directly, with disabled credentials
        ' included.
        Return credentials
    End Function

    ''' <summary>
    ''' Gets the password policy from the server.
    '''CredUI/WinLogon can then use the configuration from here to help show the policy to the user.
    ''' </summary>
    ''' <returns>Dictionary&lt;string, string&gt; containing the policy settings, or nothing if not available.
    ''' </returns>
    Public Function GetPasswordPolicy() As Dictionary(Of String, String) Implements IWindowsServiceFido2Channel.GetPasswordPolicy
        Log.AddHeader1("GetPasswordPolicy")
        Try

            Log.AddText($"Getting Authentication Server Status from Singleton.", True, "GetPasswordPolicy")
            Dim currentStatus As Core.AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()

            Log.AddText($"currentStatus: {currentStatus}", True, "GetPasswordPolicy")

            ' Offline returns Nothing, the same value as an error, so a caller cannot tell the two
            ' apart.
            If currentStatus = Core.AuthenticationServerStatus.None Then
                Log.AddText($"Workstation is Offline. Returning Nothing.", True, "GetPasswordPolicy")
                Return Nothing
            End If

            ' Blocks until the server's policy settings arrive and returns them unchanged.
            Return Authenticate.GetPasswordPolicySettings().GetAwaiter().GetResult()

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in GetPasswordPolicy. {ex}. Returning Nothing.", True, "GetPasswordPolicy")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in GetPasswordPolicy.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7085)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Validates whether the given password meets the requirements of the password policy.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user' to test the password against.</param>
    ''' <param name="password">Password in plain text.</param>
    ''' <returns>Dictionary&lt;string, string&gt; that contains all of the problems found with the password or nothing if one or more errors occurs.</returns>
    Public Function ValidatePassword(accountName As String, password As String) As Dictionary(Of String, String) Implements IWindowsServiceFido2Channel.ValidatePassword
        Log.AddHeader1("ValidatePassword")

        Log.AddText($"Getting Authentication Server Status from Singleton.", True, "ValidatePassword")
        Try

            accountName = CheckModifyForMspUniqueId(accountName)

            Dim currentStatus As Core.AuthenticationServerStatus = Singleton.Instance().GetAuthenticationServerStatus()

            Log.AddText($"currentStatus: {currentStatus}", True, "ValidatePassword")

            ' When offline no check runs and Nothing is returned, so a caller must not take
            ' Nothing as meaning the password passed.
            If currentStatus = Core.AuthenticationServerStatus.None Then
                Log.AddText($"Workstation is Offline. Returning Nothing.", True, "ValidatePassword")
                Return Nothing
            End If

            ' Returns the dictionary of problems from the server check, which per the summary
            ' lists what the password fails.
            Return Authenticate.CheckPasswordAgainstPolicy(accountName, password).GetAwaiter().GetResult()

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in ValidatePassword. {ex}. Returning Nothing.", True, "ValidatePassword")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in ValidatePassword.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7086)

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Validates a temporary access code against the stored version in AD, or the Fenrirex Authentication Server.
    ''' </summary>
    ''' <param name="accountName">NetBIOS name of the user.</param>
    ''' <param name="accessCode">Temporary Access Code.</param>
    ''' <returns>Boolean value which is true if the user authenticates correctly and false in all other scenarios.</returns>
    Public Function ValidateAccessCode(accountName As String, accessCode As String) As Boolean Implements IWindowsServiceFido2Channel.ValidateAccessCode
        Log.AddHeader1("ValidateAccessCode")
        Log.AddText($"Received values    accountName: {accountName}", True, "ValidateAccessCode")
        Log.AddText($"                    accessCode: {Logfile.FormatPassword(accessCode, "")}", True, "ValidateAccessCode")

        Try

            accountName = CheckModifyForMspUniqueId(accountName)

            Dim currentUser As DLAUser = New DLAUser(accountName)
            ' The user record is loaded before authenticating, so a load failure ends in False
            ' without contacting a server.
            currentUser.Load()

            Log.AddText($"Authenticating against online servers.", True, "ValidateAccessCode")
            ' The access code is sent as the password of an online logon, and the call returns
            ' both a logon code and the kind of server that answered.
            Dim result As (Core.LogonReturnCodes, Core.AuthenticationServerStatus) = Authenticate.AuthenticateUserOnlineAsync(accountName, accessCode).GetAwaiter().GetResult()
            Dim retCode As Core.LogonReturnCodes = result.Item1
            Log.AddText($"AuthenticateUserOnlineAsync returned return code: {retCode} and status: {result.Item2}", True, "ValidateAccessCode")

            ' Success and failure both write an information event naming the account and the
            ' server kind.
            If retCode = Core.LogonReturnCodes.Success Then
                Log.AddText($"{accountName} successfully authenticated to an {result.Item2} server.", True, "ValidateAccessCode")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountName} successfully authenticated to an {result.Item2} server using a Temporary Access Code.", EventLogEntryType.Information, 5073)
            Else
                Log.AddText($"{accountName} did not authenticate to an {result.Item2} server.", True, "ValidateAccessCode")
                EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"{accountName} could not authenticate to an {result.Item2} server using a Temporary Access Code.", EventLogEntryType.Information, 5074)
            End If

            ' Return the success of the operation to the event
            Return retCode = Core.LogonReturnCodes.Success

        Catch ex As Exception
            Log.AddText($"An unexpected error occurred in ValidateAccessCode. {ex}. Returning False.", True, "ValidateAccessCode")
            EventLog.WriteEntry("Fenrirex Windows Desktop Agent", $"An unexpected error occurred in ValidateAccessCode.{Environment.NewLine}{ex.Message}", EventLogEntryType.Error, 7087)

        End Try

        ' Reached only from the catch, so any exception gives False.
        Return False

    End Function

    ''' <summary>
    ''' Checks a security-key logon by the symmetric key the key's hmac-secret gave: it must open the
    ''' Windows password kept encrypted on the user's credential. With a temporary access code the
    ''' PIN is checked as ValidateAccessCode does.
    ''' </summary>
    ''' <param name="message">Account, credential id, the key as XML text of its base64, and the PIN.</param>
    ''' <returns>SKLogonResult whose Result is true when the logon passes.</returns>
    Public Function VerifyWithSymmetricKey(message As CredentialsMessage) As SKLogonResult Implements IWindowsServiceFido2Channel.VerifyWithSymmetricKey
        Log.AddHeader1("VerifyWithSymmetricKey")
        Log.AddText($"Received values    accountName: {message.Username}, useTac: {message.UseTac}", True, "VerifyWithSymmetricKey")

        Dim ret As New SKLogonResult()
        Try
            ' With a temporary access code the PIN field carries the code and ValidateAccessCode
            ' decides; ?. passes Nothing when no PinCredential was sent.
            If message.UseTac Then
                ret.Result = ValidateAccessCode(message.Username, message.PinCredential?.PIN)
                Return ret
            End If

            ' The key path applies CheckModifyForMspUniqueId itself, because the access code path
            ' hands the raw name to ValidateAccessCode, which applies it there.
            Dim accountName As String = CheckModifyForMspUniqueId(message.Username)
            Dim currentUser As New DLAUser(accountName)
            currentUser.Load()

            Dim id As Byte() = Convert.FromBase64String(message.CredentialId)
            ' A credential missing from the record leaves Nothing here and fails at GetPayload,
            ' which gives Result False.
            Dim credential As FidoCredential = currentUser.GetFidoCredentials().Find(Function(c) c.GetId().SequenceEqual(id))
            Dim key As Byte()
            ' SymmetricKey is the XML serialization of a single string whose text is base64, so
            ' the XML is deserialized to a string first and then decoded to key bytes.
            Using reader As New IO.StringReader(message.SymmetricKey)
                key = Convert.FromBase64String(CStr(New Xml.Serialization.XmlSerializer(GetType(String)).Deserialize(reader)))
            End Using

            Dim nonce As Byte() = Nothing
            Dim cypher As Byte() = Nothing
            ' GetPayload splits the stored EncryptedPassword into its nonce and ciphertext,
            ' returned through the two ByRef variables.
            SymmetricCrypto.GetPayload(credential.EncryptedPassword, nonce, cypher)
            ' Passes Nothing for the third argument together with the given key; the plaintext is
            ' discarded, and success depends only on this call not throwing.
            SymmetricCrypto.DecryptWithKey(nonce, cypher, Nothing, key)
            ' Reached only when every step above ran without an exception.
            ret.Result = True
        Catch ex As Exception
            Log.AddText($"The symmetric key did not verify. {ex}", True, "VerifyWithSymmetricKey")
            ' Any failure, whether a missing credential, malformed key text or failed decryption,
            ' leaves Result False and adds this error entry.
            ret.Data.Add("error", "The security key could not be verified.")
        End Try

        Return ret
    End Function

#Region "Support"
    Private Function GetDeviceFromPath(path As String) As Yubico.YubiKey.YubiKeyDevice

        ' Enumerates the FIDO HID devices again and takes the first whose ToString equals the
        ' path, the same text GetDevicesMessage put in DeviceInfo.Path.
        Dim device As Yubico.YubiKey.IYubiKeyDevice = Yubico.YubiKey.YubiKeyDevice.FindByTransport(Yubico.YubiKey.Transport.HidFido).FirstOrDefault(Function(d) d.ToString = path)

        If (device Is Nothing) Then
            ' The exception text carries the requested path, which is logged by the calling
            ' method's catch.
            Throw New ApplicationException($"A valid yubikey device was not found for path {path}")
        End If

        ' DirectCast to the concrete class throws InvalidCastException if the SDK returns a
        ' different implementation of the interface.
        Return DirectCast(device, Yubico.YubiKey.YubiKeyDevice)

    End Function

    Private Function GetHmacSalt(credentials As IEnumerable(Of Core.Models.Fido2.FidoCredential)) As String

        ' Picks the first credential whose salt starts with "hmac:", so every credential a user
        ' adds shares one salt, which DoAssertion relies on when it sends only the first
        ' credential's salt.
        Dim existingCredential As FidoCredential = credentials.FirstOrDefault(Function(c) Not String.IsNullOrEmpty(c.HmacSalt) AndAlso c.HmacSalt.StartsWith("hmac:"))

        If existingCredential IsNot Nothing Then
            Return existingCredential.HmacSalt
        End If

        ' A new salt is "hmac:" followed by the base64 of 32 random bytes: 44 base64 characters,
        ' making a 49-character string that GetAssertionOptions splits at the colon.
        Return $"hmac:{Convert.ToBase64String(Fenrirex.SymmetricCrypto.GetRandomBytes(32))}"

    End Function
#End Region

End Class
