' Fills the protected part of a Fenrirex user from Active Directory and limits renames of
' directory accounts. LoadUserProtected needs loaded keys and a basic load. It then reads every
' value of one custom LDAP attribute into an array and pulls tagged sections from it: core user
' data, then PINgrid, PINphrase, PINpass and YubiKey OTP, with the last four skipped for PsmOnly
' users. Each section is parsed with _keys into a blob whose values are copied onto the user; a
' section that fails gets defaults and adds a line to an error buffer, and any error makes the
' load throw. A local flag raised by changed blobs, disabled methods or device migration decides
' whether SaveUser runs once at the end, and RenameUser renames only external users.
Imports System.DirectoryServices
Imports System.Text
Imports System.Text.Json
Imports Fenrirex.Blobs
Imports Fenrirex.Enums
Imports Fenrirex.Common
Imports Fenrirex.Types
Imports Fenrirex.Help
Imports Fenrirex.Common.FenrirexLogger
Imports System.Security.Principal
Imports System.Security.AccessControl
Imports System.Configuration
Imports System.ServiceProcess


#Region " Active Directory Connection "


''' <summary>
''' Represents an Active Directory Connection object.
''' </summary>
Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

#Region " LoadUserProtected "

    ''' <summary>
    ''' LoadUserProtected Method
    ''' </summary>
    ''' <param name="user">Fenrirex User instance</param>
    Public Overrides Sub LoadUserProtected(user As Core.User)

        ' Logging comes before the key check, so the header and received values are written even
        ' when the method throws at once.
        Log.AddHeader1("LoadUserProtected")
        Log.AddText("Received Values    user object exists: " & (Not user Is Nothing).ToString, True, "LoadUserProtected")
        ' The key collection must hold at least one entry, so the method fails before touching the
        ' user or the directory.
        If _keys Is Nothing OrElse _keys.Count = 0 Then
            Log.AddText("LoadUserProtected could not continue. Symmetric encryption key was not loaded.", True, "LoadUserProtected")
            Throw New ApplicationException("LoadUserProtected could not continue. Symmetric encryption key was not loaded.")
        End If

        ' Starts False and is only ever raised, so any one reason to persist (a changed blob, a
        ' disabled method, migrated devices) leads to a single SaveUser call at the end.
        Dim mustSave As Boolean

        ' The user argument is dereferenced here, so it must not be Nothing.
        Log.AddText(String.Format("LoadedBasic #1: {0}", user.LoadedBasic), True, "LoadUserProtected")
        ' The steps below read DirectoryEntry, ExternalUser, PsmOnly and the enabled flag of each
        ' method, so a basic load is attempted first when it is missing.
        If Not user.LoadedBasic Then
            ' User was not loaded properly.
            Log.AddText("Calling LoadUserBasic()", True, "LoadUserProtected")
            LoadUserBasic(user)
        End If

        Log.AddText(String.Format("LoadedBasic #2: {0}", user.LoadedBasic), True, "LoadUserProtected")
        ' If LoadedBasic is still False after LoadUserBasic, the method returns without changing
        ' the user, without saving and without throwing.
        If user.LoadedBasic Then
            ' Get the Core User Profile protected XML blob
            Dim myPropertyValueCollection As PropertyValueCollection
            ' External users keep their protected data in a different custom attribute, but it is
            ' split into the same tagged sections and read the same way below.
            If user.ExternalUser Then
                myPropertyValueCollection = user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal)
            Else
                myPropertyValueCollection = user.DirectoryEntry.Properties(CustomLDAPAttributeXml)
            End If
            ' VB array bounds are upper indices, so Count - 1 gives exactly Count slots: an
            ' attribute with 3 values gives indices 0 to 2, and an empty attribute gives a
            ' zero-length array with upper bound -1.
            Dim myPropertyArray(myPropertyValueCollection.Count - 1) As String
            Log.AddText("Copy attributes to array", True, "LoadUserProtected")
            ' CopyTo fills the array from index 0, so array slot i holds attribute value i.
            myPropertyValueCollection.CopyTo(myPropertyArray, 0)
            Dim XMLFenrirexCoreUserProtected As String
            Log.AddText("Getting Protected Core User data", True, "LoadUserProtected")
            ' Each section is located in the same array by its LDAPdataType, so all the blobs
            ' below come from the one attribute read above.
            XMLFenrirexCoreUserProtected = GetDataInAttributeTag(myPropertyArray, LDAPdataType.CoreUserProtected)
            ' Only the length is logged, as for every secret value below (seed, codes, passwords,
            ' PINs), so their contents are not written to the log.
            Log.AddTextLength("XMLFenrirexCoreUserProtected: {0} characters", XMLFenrirexCoreUserProtected, True)
            ' Collects one line per section that fell back to defaults; its length after the last
            ' section decides whether the whole load fails.
            Dim sb As New System.Text.StringBuilder
            Try
                ' The blob is built from the section text and the keys; any failure in building it
                ' or in the copying below jumps to the Catch and replaces the core fields with
                ' defaults.
                Dim pgu As New XmlBlobCoreUserProtected(XMLFenrirexCoreUserProtected, _keys)
                ' A Modified blob is taken as a request to write the user back; the flag is only
                ' ever raised, never cleared.
                If pgu.Modified Then mustSave = True
                user.BadLogins = pgu.BadLogins
                Log.AddText(String.Format("BadLogins set to: {0} entries", user.BadLogins), True, "LoadUserProtected")
                ' The mobile number is taken from the protected blob only for a MobilePrivate
                ' user; otherwise the value already on the user is left as it is.
                If user.MobilePrivate Then
                    user.MobileNumber = pgu.MobileNumber
                    Log.AddText(String.Format("MobileNumber set to: {0}", user.MobileNumber), True, "LoadUserProtected")
                End If
                user.Devices = pgu.Devices
                Log.AddText(String.Format("Devices set to: {0} entries", user.Devices.Count), True, "LoadUserProtected")
                user.Credentials = pgu.Credentials
                Log.AddText(String.Format("Credentials set to: {0} entries", user.Credentials.Count), True, "LoadUserProtected")
                user.KeySetupParameters = pgu.KeySetupParameters
                Log.AddText(String.Format("KeySetupParameters set to: {0}", user.KeySetupParameters), True, "LoadUserProtected")
                user.CredentialOptions = pgu.CredentialOptions
                Log.AddText(String.Format("CredentialOptions set to: {0}", user.CredentialOptions), True, "LoadUserProtected")
                ' UserSeed must be set before the legacy migration below, which derives the shared
                ' remote seed from it.
                user.UserSeed = pgu.UserSeed
                Log.AddTextLength("UserSeed set to: {0} characters", user.UserSeed, True)
                user.UserSalt = pgu.UserSalt
                Log.AddText(String.Format("UserSalt set to: {0}", user.UserSalt), True, "LoadUserProtected")
                user.EmergencyOverrideEnabled = pgu.EmergencyOverrideEnabled
                Log.AddText(String.Format("EmergencyOverrideEnabled set to: {0}", user.EmergencyOverrideEnabled), True, "LoadUserProtected")
                ' The blob value is cast to the expiry enum here, and the log writes it back out
                ' as its integer.
                user.EmergencyOverrideExpiryMethod = CType(pgu.EmergencyOverrideExpiryMethod, TemporaryAccessCodeExpiryMethods)
                Log.AddText(String.Format("EmergencyOverrideExpiryMethod set to: {0}", CInt(user.EmergencyOverrideExpiryMethod)), True, "LoadUserProtected")
                user.EmergencyOverrideUseADpassword = pgu.EmergencyOverrideUseADpassword
                Log.AddText(String.Format("EmergencyOverrideUseADpassword set to: {0}", user.EmergencyOverrideUseADpassword), True, "LoadUserProtected")
                user.EmergencyOverrideCode = pgu.EmergencyOverrideCode
                Log.AddTextLength("EmergencyOverrideCode set to: {0} characters", user.EmergencyOverrideCode, True)
                user.EmergencyOverrideSet = pgu.EmergencyOverrideSet
                Log.AddText(String.Format("EmergencyOverrideSet set to: {0}", user.EmergencyOverrideSet.ToLongDateString), True, "LoadUserProtected")
                user.EmergencyOverrideUses = pgu.EmergencyOverrideUses
                Log.AddText(String.Format("EmergencyOverrideUses set to: {0}", user.EmergencyOverrideUses), True, "LoadUserProtected")
                user.OnlineVaultAdPassword = pgu.OnlineVaultAdPassword
                Log.AddTextLength("OnlineVaultAdPassword set to: {0} characters", user.OnlineVaultAdPassword, True)
                user.PasswordLengthAD = pgu.PasswordLengthAD
                Log.AddText(String.Format("PasswordLengthAD set to: {0}", user.PasswordLengthAD), True, "LoadUserProtected")
                user.RadiusAccessChallengeSet = pgu.RadiusAccessChallengeSet
                Log.AddText(String.Format("RadiusAccessChallengeSet set to: {0}", user.RadiusAccessChallengeSet.ToLongDateString), True, "LoadUserProtected")
                user.RequireBiometricSeed = pgu.RequireBiometricSeed
                Log.AddText(String.Format("RequireBiometricSeed set to: {0}", user.RequireBiometricSeed), True, "LoadUserProtected")
                user.PushLastLogins = pgu.PushLastLogins
                ' These arrays may be Nothing; the null-conditional Length then formats as an
                ' empty count instead of throwing.
                Log.AddText(String.Format("PushLastLogins set to: {0} entries", user.PushLastLogins?.Length), True, "LoadUserProtected")
                user.PushDeclinedLogins = pgu.PushDeclinedLogins
                Log.AddText(String.Format("PushDeclinedLogins set to: {0} entries", user.PushDeclinedLogins?.Length), True, "LoadUserProtected")
                user.OathLastLogins = pgu.OathLastLogins
                Log.AddText(String.Format("OathLastLogins set to: {0} entries", user.OathLastLogins?.Length), True, "LoadUserProtected")

                ' Migration runs only when the blob still lists token IDs and the user has no
                ' devices yet; once Devices holds entries, later loads skip this branch even if
                ' the token IDs remain.
                If Not pgu.TokenIDs Is Nothing AndAlso pgu.TokenIDs.Length > 0 AndAlso user.Devices.Count = 0 Then
                    ' Legacy device that needs to be migrated to the enhanced Fenrirex Mobile
                    Dim userRemoteSeed As String = SymmetricCrypto.GetRemoteSeedHash(user.UserSeed)
                    Log.AddTextLength("Legacy userRemoteSeed: {0} characters", userRemoteSeed, True)
                    ' One-based counter used only in the log line for each migrated device.
                    Dim deviceNumber As Integer = 1
                    For Each tokenId As String In pgu.TokenIDs
                        ' Each token ID is split on colons after its spaces are removed: "1 : 3 :
                        ' abc" becomes "1", "3", "abc", giving Enabled True, DeviceType 3 and
                        ' DeviceId "abc". Fewer than three parts, or a non-numeric first or second
                        ' part, throws and sends the whole core section to the Catch defaults.
                        Dim tokenIdComponents As String() = tokenId.Replace(" ", "").Split(":"c)
                        Dim device As Fenrirex.Core.Device
                        ' Both branches build the same device and differ only in RemoteSeed: the
                        ' shared hash when the blob requires a remote seed, an empty string
                        ' otherwise.
                        If pgu.RequireRemoteSeed Then
                            device = New Device() With {
                                .Enabled = CBool(CInt(tokenIdComponents(0))),
                                .DeviceType = CInt(tokenIdComponents(1)),
                                .DeviceId = CStr(tokenIdComponents(2)),
                                .RemoteSeed = userRemoteSeed
                                }
                        Else
                            device = New Device() With {
                                .Enabled = CBool(CInt(tokenIdComponents(0))),
                                .DeviceType = CInt(tokenIdComponents(1)),
                                .DeviceId = CStr(tokenIdComponents(2)),
                                .RemoteSeed = String.Empty
                                }
                        End If
                        Log.AddText(String.Format("Migrated Device #{0}: {1}", deviceNumber, device), True, "LoadUserProtected")
                        deviceNumber += 1
                        user.Devices.Add(device)
                    Next
                    Log.AddText(String.Format("Migrated TokenIDs with {0} entries to Devices with {1} entries.", pgu.TokenIDs.Length, user.Devices.Count), True, "LoadUserProtected")
                    ' The migrated devices exist only on the in-memory user until SaveUser runs at
                    ' the end, which happens only if no section error throws first.
                    mustSave = True
                End If

            Catch ex As Exception
                ' Any failure in the core section lands here, including a malformed token ID met
                ' during migration.
                Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserProtected")
                ' Set Core User protected defaults.
                Log.AddText("Setting Protected Core User default values", True, "LoadUserProtected")
                ' These defaults remain on the user object even though the recorded error makes
                ' the method throw below with LoadedProtected still False.
                user.BadLogins = Nothing
                user.Devices = New List(Of Fenrirex.Core.Device)
                user.GenerateUserSeed(False)
                user.EmergencyOverrideEnabled = False
                user.EmergencyOverrideExpiryMethod = TemporaryAccessCodeExpiryMethods.nLoginsOrTimePeriod
                user.EmergencyOverrideUseADpassword = False
                user.EmergencyOverrideCode = String.Empty
                user.EmergencyOverrideSet = Nothing
                user.EmergencyOverrideUses = 0
                user.RequireBiometricSeed = False
                user.PushLastLogins = Nothing
                user.PushDeclinedLogins = Nothing
                ' Each message is prefixed with its section name, so the thrown text shows which
                ' blobs failed.
                sb.Append(String.Format("Protected core user: {0}{1}", ex.Message, vbCrLf))
            End Try

            ' The error check that throws follows this block, so a PsmOnly user's core blob
            ' failure collected in sb is thrown too, before the user is marked loaded or saved.
            If Not user.PsmOnly Then

                ' Get the PINgrid User Profile protected XML blob
                Log.AddText("Getting Protected PINgrid User data", True, "LoadUserProtected")
                ' Read from the same attribute array as the core section.
                Dim XMLFenrirexPinGridUserProtected As String = GetDataInAttributeTag(myPropertyArray, LDAPdataType.PinGridUserProtected)
                Log.AddTextLength("XMLFenrirexPinGridUserProtected: {0} characters", XMLFenrirexPinGridUserProtected, True)
                Try
                    ' Each section has its own Try, so one failing section does not stop the next
                    ' from loading; all failures are gathered in sb.
                    Dim pgu As New XmlBlobPinGridUserProtected(XMLFenrirexPinGridUserProtected, _keys)
                    If pgu.Modified Then mustSave = True
                    ' A PINgrid marked enabled but with no MIP stored is disabled before the empty
                    ' MIP is copied, and mustSave makes that disable persist.
                    If String.IsNullOrEmpty(pgu.PinGridMIP) And (user.PinGridEnabled) Then
                        user.DisablePinGrid(False)
                        mustSave = True
                    End If
                    user.PinGridMIP = pgu.PinGridMIP
                    Log.AddTextLength("PinGridMIP set to: {0} characters", user.PinGridMIP, True)
                    user.PinGridLastLogins = pgu.PinGridLastLogins
                    Log.AddText("PinGridLastLogins set to: {0} entries", user.PinGridLastLogins, True, "LoadUserProtected")
                    user.PinGridMIPCreationDate = pgu.PinGridMIPCreationDate
                    Log.AddText(String.Format("PinGridMIPCreationDate set to: {0}", user.PinGridMIPCreationDate.ToLongDateString), True, "LoadUserProtected")
                    user.PinGridMatrixNumberOfSquares = pgu.PinGridMatrixNumberOfSquares
                    Log.AddText(String.Format("PinGridMatrixNumberOfSquares set to: {0}", user.PinGridMatrixNumberOfSquares), True, "LoadUserProtected")
                    user.PinGridMIPHistory = pgu.PinGridMIPHistory
                    Log.AddText("PinGridMIPHistory set to: {0} entries", user.PinGridMIPHistory, True, "LoadUserProtected")
                    user.PinGridTokenBuffer = pgu.PinGridTokenBuffer
                    Log.AddText("PinGridTokenBuffer set to: {0} entries", user.PinGridTokenBuffer, True, "LoadUserProtected")
                    user.PinGridTokenLifespan = pgu.PinGridTokenLifespan
                    Log.AddText(String.Format("PinGridTokenLifespan set to: {0}", user.PinGridTokenLifespan), True, "LoadUserProtected")
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserProtected")
                    ' Set PINgrid protected defaults.
                    Log.AddText("Setting Protected PINgrid User default values", True, "LoadUserProtected")
                    user.PinGridMIP = String.Empty
                    user.PinGridLastLogins = Nothing
                    user.PinGridMIPCreationDate = Nothing
                    user.PinGridMatrixNumberOfSquares = 0
                    user.PinGridMIPHistory = Nothing
                    user.PinGridTokenBuffer = Nothing
                    ' The token lifespan falls back to 1 here and in PINpass, but to 0 for
                    ' PINphrase.
                    user.PinGridTokenLifespan = 1
                    sb.Append(String.Format("Protected PINgrid: {0}{1}", ex.Message, vbCrLf))
                End Try

                ' Get the PINphrase User Profile protected XML blob
                Log.AddText("Getting Protected PINphrase User data", True, "LoadUserProtected")
                Dim XMLFenrirexPinPhraseUserProtected As String = GetDataInAttributeTag(myPropertyArray, LDAPdataType.PinPhraseUserProtected)
                Log.AddTextLength("XMLFenrirexPinPhraseUserProtected: {0} characters", XMLFenrirexPinPhraseUserProtected, True)
                Try
                    Dim pgu As New XmlBlobPinPhraseUserProtected(XMLFenrirexPinPhraseUserProtected, _keys)
                    If pgu.Modified Then mustSave = True
                    ' Nothing and an empty array are treated alike: with no stored answers, an
                    ' enabled PINphrase is disabled and the change is saved.
                    If pgu.PinPhraseAnswers Is Nothing OrElse pgu.PinPhraseAnswers.Length = 0 Then
                        If user.PinPhraseEnabled Then
                            user.DisablePinPhrase(False)
                            mustSave = True
                        End If
                    End If
                    user.PinPhraseLastLogins = pgu.PinPhraseLastLogins
                    Log.AddText("PinPhraseLastLogins set to: {0} entries", user.PinPhraseLastLogins, True, "LoadUserProtected")
                    user.PinPhraseAnswers = pgu.PinPhraseAnswers
                    Log.AddText("PinPhraseAnswers set to: {0} entries", user.PinPhraseAnswers, True, "LoadUserProtected")
                    Log.AddText(String.Format("PinPhraseProvisioned: {0}", user.PinPhraseProvisioned), True, "LoadUserProtected")
                    ' The code length is taken from the blob only for a provisioned PINphrase; an
                    ' unprovisioned one always gets 0.
                    If user.PinPhraseProvisioned Then
                        Log.AddText(String.Format("myXMLblob.PinPhraseCodeLength: {0}", pgu.PinPhraseCodeLength), True, "LoadUserProtected")
                        Log.AddText(String.Format("User.PinPhraseCodeLengthMinimum: {0}", User.PinPhraseCodeLengthMinimum), True, "LoadUserProtected")
                        Log.AddText(String.Format("User.PinPhraseCodeLengthMaximum: {0}", User.PinPhraseCodeLengthMaximum), True, "LoadUserProtected")
                        ' A stored 0 passes through unclamped, and other values are clamped to the
                        ' user's minimum and maximum: with a minimum of 6 and a maximum of 10, a
                        ' stored 4 becomes 6, 12 becomes 10 and 8 stays 8.
                        If pgu.PinPhraseCodeLength = 0 Then
                            user.PinPhraseCodeLength = pgu.PinPhraseCodeLength
                            Log.AddText("PinPhraseCodeLength set to: " & User.PinPhraseCodeLength.ToString, True, "LoadUserProtected")
                        ElseIf pgu.PinPhraseCodeLength < User.PinPhraseCodeLengthMinimum Then
                            user.PinPhraseCodeLength = User.PinPhraseCodeLengthMinimum
                            Log.AddText(String.Format("PinPhraseCodeLength set to: {0}", User.PinPhraseCodeLength), True, "LoadUserProtected")
                        ElseIf pgu.PinPhraseCodeLength > User.PinPhraseCodeLengthMaximum Then
                            user.PinPhraseCodeLength = User.PinPhraseCodeLengthMaximum
                            Log.AddText(String.Format("PinPhraseCodeLength set to: {0}", User.PinPhraseCodeLengthMaximum), True, "LoadUserProtected")
                        Else
                            user.PinPhraseCodeLength = pgu.PinPhraseCodeLength
                            Log.AddText(String.Format("PinPhraseCodeLength set to: {0}", User.PinPhraseCodeLength), True, "LoadUserProtected")
                        End If
                    Else
                        user.PinPhraseCodeLength = 0
                        Log.AddText(String.Format("PinPhraseCodeLength set to: {0}", User.PinPhraseCodeLength), True, "LoadUserProtected")
                    End If
                    user.PinPhraseTokenBuffer = pgu.PinPhraseTokenBuffer
                    Log.AddText("PinPhraseTokenBuffer set to: {0} entries", user.PinPhraseTokenBuffer, True, "LoadUserProtected")
                    user.PinPhraseTokenLifespan = pgu.PinPhraseTokenLifespan
                    Log.AddText(String.Format("PinPhraseTokenLifespan set to: {0}", user.PinPhraseTokenLifespan), True, "LoadUserProtected")
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserProtected")
                    ' Set PINphrase protected defaults.
                    Log.AddText("Setting Protected PINphrase User default values", True, "LoadUserProtected")
                    user.PinPhraseLastLogins = Nothing
                    ' Answers fall back to an empty array, not Nothing, unlike the other PINphrase
                    ' fields.
                    user.PinPhraseAnswers = New String() {}
                    user.PinPhraseCodeLength = 0
                    user.PinPhraseTokenBuffer = Nothing
                    user.PinPhraseTokenLifespan = 0
                    sb.Append(String.Format("Protected PINphrase: {0}{1}", ex.Message, vbCrLf))
                End Try

                ' Get the PINpass User Profile protected XML blob
                Log.AddText("Getting Protected PINpass User data", True, "LoadUserProtected")
                Dim XMLFenrirexPinPassUserProtected As String = GetDataInAttributeTag(myPropertyArray, LDAPdataType.PinPassUserProtected)
                Log.AddTextLength("XMLFenrirexPinPassUserProtected: {0} characters", XMLFenrirexPinPassUserProtected, True)
                Try
                    Dim pgu As New XmlBlobPinPassUserProtected(XMLFenrirexPinPassUserProtected, _keys)
                    If pgu.Modified Then mustSave = True
                    ' An OTP length of 0 counts as unconfigured, so an enabled PINpass is disabled
                    ' and saved, and the 0 is then copied onto the user.
                    If pgu.PinPassOTPLength = 0 And user.PinPassEnabled Then
                        user.DisablePinPass(False)
                        mustSave = True
                    End If
                    user.PinPassPIN = pgu.PinPassPIN
                    Log.AddTextLength("PinPassPIN set to: {0} characters", user.PinPassPIN, True)
                    user.PinPassLastLogins = pgu.PinPassLastLogins
                    Log.AddText("PinPassLastLogins set to: {0} entries", user.PinPassLastLogins, True, "LoadUserProtected")
                    user.PinPassPINMustChange = pgu.PinPassPINMustChange
                    Log.AddText(String.Format("PinPassPINMustChange set to: {0}", user.PinPassPINMustChange), True, "LoadUserProtected")
                    user.PinPassOTPLength = pgu.PinPassOTPLength
                    Log.AddText(String.Format("PinPassOTPLength set to: {0}", user.PinPassOTPLength), True, "LoadUserProtected")
                    user.PinPassPINisADpassword = pgu.PinPassPINisADpassword
                    Log.AddText(String.Format("PinPassPINisADpassword set to: {0}", user.PinPassPINisADpassword), True, "LoadUserProtected")
                    user.PinPassTokenBuffer = pgu.PinPassTokenBuffer
                    Log.AddText("PinPassTokenBuffer set to: {0} entries", user.PinPassTokenBuffer, True, "LoadUserProtected")
                    user.PinPassTokenLifespan = pgu.PinPassTokenLifespan
                    Log.AddText(String.Format("PinPassTokenLifespan set to: {0}", user.PinPassTokenLifespan), True, "LoadUserProtected")
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserProtected")
                    ' Set PINpass protected defaults.
                    Log.AddText("Setting Protected PINpass User default values", True, "LoadUserProtected")
                    user.PinPassPIN = String.Empty
                    user.PinPassLastLogins = Nothing
                    ' The fallback forces a PIN change, as the YubiKey OTP fallback below also
                    ' does.
                    user.PinPassPINMustChange = True
                    user.PinPassPINisADpassword = False
                    user.PinPassTokenBuffer = Nothing
                    user.PinPassTokenLifespan = 1
                    sb.Append(String.Format("Protected PINpass: {0}{1}", ex.Message, vbCrLf))
                End Try

                ' Get the YubiKey OTP User Profile protected XML
                Log.AddText("Getting Protected YubiKey OTP User data", True, "LoadUserProtected")
                Dim XMLFenrirexYubiKeyOtpUserProtected As String = GetDataInAttributeTag(myPropertyArray, LDAPdataType.YubiKeyOtpUserProtected)
                Log.AddTextLength("XMLFenrirexYubiKeyOtpUserProtected: {0} characters", XMLFenrirexYubiKeyOtpUserProtected, True)
                Try
                    ' Unlike the sections above, a YubiKey blob never disables its method here;
                    ' only Modified can raise mustSave.
                    Dim pgu As New XmlBlobYubiKeyOtpUserProtected(XMLFenrirexYubiKeyOtpUserProtected, _keys)
                    If pgu.Modified Then mustSave = True
                    user.YubiKeyOtpPin = pgu.YubiKeyOtpPin
                    Log.AddTextLength("YubiKeyOtpPin set to: {0} characters", user.YubiKeyOtpPin, True)
                    user.YubiKeyOtpPinIsAdPassword = pgu.YubiKeyOtpPinIsAdPassword
                    Log.AddText(String.Format("YubiKeyOtpPinIsAdPassword set to: {0}", user.YubiKeyOtpPinIsAdPassword), True, "LoadUserProtected")
                    user.YubiKeyOtpPinMustChange = pgu.YubiKeyOtpPinMustChange
                    Log.AddText(String.Format("YubiKeyOtpPinMustChange set to: {0}", user.YubiKeyOtpPinMustChange), True, "LoadUserProtected")
                    user.YubiKeyOtpLastLogins = pgu.YubiKeyOtpLastLogins
                    Log.AddText("YubiKeyOtpLastLogins set to: {0} entries", user.YubiKeyOtpLastLogins, True, "LoadUserProtected")
                    user.YubiKeyOtpProvisioned = pgu.YubiKeyOtpProvisioned
                    Log.AddText("YubiKeyOtpProvisioned set to: ", user.YubiKeyOtpProvisioned, "LoadUserProtected")
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserProtected")
                    ' Set YubiKey OTP protected defaults.
                    Log.AddText("Setting Protected YubiKey OTP User default values", True, "LoadUserProtected")
                    ' YubiKeyOtpProvisioned is not reset in this fallback and keeps the value it
                    ' had before.
                    user.YubiKeyOtpPin = String.Empty
                    user.YubiKeyOtpPinIsAdPassword = False
                    user.YubiKeyOtpPinMustChange = True
                    user.YubiKeyOtpLastLogins = Nothing
                    sb.Append(String.Format("Protected YubiKey OTP: {0}{1}", ex.Message, vbCrLf))
                End Try

                ' sb now holds the messages of every section that fell back, core included.
                Log.AddText(String.Format("Errors Length: {0} characters", sb.Length), True, "LoadUserProtected")

            End If

            ' Any section that fell back to defaults, or a PsmOnly user's core blob, makes the
            ' whole load fail here, with event 2806 and an exception. The throw comes before
            ' LoadedProtected and SaveUser, so nothing is saved, including a disable or a
            ' migration already marked by mustSave.
            If sb.Length > 0 Then
                ' An error occurred loading a XML blob
                sb.Append(String.Format("{0}Unable to load the user account.", vbCrLf))
                ' The event text carries every collected section message, and the same text
                ' becomes the exception message.
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("One or more errors occurred loading protected user information.{0}{1}", vbCrLf, sb), EventLogEntryType.Warning, 2806)
                Log.AddText("Throwing ApplicationException", True, "LoadUserProtected")
                Throw New ApplicationException(sb.ToString)
            End If

            ' Reached only when no section fell back, so LoadedProtected True means every
            ' protected value came from its blob.
            Log.AddText("LoadedProtected = True", True, "LoadUserProtected")
            user.LoadedProtected = True
            Log.AddText(String.Format("mustSave: {0}", mustSave), True, "LoadUserProtected")
            ' Saving follows the LoadedProtected flag; one SaveUser call covers every change
            ' raised above.
            If mustSave Then
                Log.AddText("Calling SaveUser()", True, "LoadUserProtected")
                SaveUser(user, True)
            End If

        End If

    End Sub

#End Region

#Region " RenameUser "
    ''' <summary>
    ''' Renames the directory entry of an external user to the common name newName; any other user
    ''' gets event 2810 and an ApplicationException without any change.
    ''' </summary>
    Public Overrides Sub RenameUser(user As Core.User, newName As String)
        Log.AddHeader1("RenameUser")
        Log.AddText("Received Values    user object exists: " & (Not user Is Nothing).ToString, True, "RenameUser")
        Log.AddText("Received Values               newName: " & newName, True, "RenameUser")
        If user.ExternalUser Then
            Try
                ' The new relative name is built as CN plus the given name, so "Jane Doe" becomes
                ' "CN=Jane Doe".
                user.DirectoryEntry.Rename(String.Format("CN={0}", newName))
                ' The entry's path changes with its name, so DirectPath is refreshed from the
                ' entry, and AccountName is updated only after the rename succeeded.
                user.DirectPath = user.DirectoryEntry.Path
                user.AccountName = newName
            Catch ex As Exception
                ' A failed rename is logged as event 2847 with the user's AccountSid, and the
                ' thrown exception keeps only the message text, not the inner exception.
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to rename the External User account {0}.{1}{2}.", user, vbCrLf, ex.Message), EventLogEntryType.Warning, 2847, user.AccountSid)
                Log.AddText(String.Format("Unable to rename user account in Active Directory.{0}{1}", vbCrLf, ex), True, "RenameUser")
                Log.AddText("Throwing ApplicationException", True, "RenameUser")
                Throw New ApplicationException(String.Format("Unable to rename user account in Active Directory.{0}{1}", vbCrLf, ex.Message))
            End Try
        Else
            ' Non-external accounts are never renamed here; the message directs the rename to the
            ' Active Directory Users and Computers console.
            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to rename a user account in Active Directory.{0}Active Directory users must be renamed using the Active Directory Users and Computers MMC.", vbCrLf), EventLogEntryType.Warning, 2810)
            Log.AddText(String.Format("Unable to rename user account in Active Directory.{0}Active Directory users must be renamed using the Active Directory Users and Computers MMC.", vbCrLf), True, "RenameUser")
            Log.AddText("Throwing ApplicationException", True, "RenameUser")
            Throw New ApplicationException(String.Format("Unable to rename user account in Active Directory.{0}Active Directory users must be renamed using the Active Directory Users and Computers MMC.", vbCrLf))
        End If
    End Sub
#End Region

End Class


#End Region
