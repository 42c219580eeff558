' Loads a directory user's basic settings from custom LDAP attributes onto a Core.User. It first
' makes sure the AD entry is loaded, then treats the user as existing only if the XML attribute
' has values. Internal and external users read from different attribute names. It parses the core
' blob and, unless the user is PSM-only, the PINgrid, PINphrase and PINpass blobs. Each section
' that fails sets its own defaults and adds its message to one shared error buffer. After all
' sections, any buffered error goes to the event log and is thrown, so LoadedBasic becomes True
' only when every attempted section parsed.
Imports System.DirectoryServices
Imports System.Globalization
Imports System.Net.Mail
Imports System.Text
Imports System.Xml.XPath

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

#Region "AD User Functions"


    ''' <summary>
    ''' Depends on LoadUserAd to fill user.DirectoryEntry. The method returns without setting
    ''' LoadedBasic when the AD load does not succeed or the user has no XML attribute values; it
    ''' throws ApplicationException when any blob section fails.
    ''' </summary>
    Public Overrides Sub LoadUserBasic(user As Core.User)

        Log.AddHeader1("LoadUserBasic")
        Log.AddText("Received Values    user object exists: " & (user IsNot Nothing).ToString, True, "LoadUserBasic")

        ' If our user object hasn't been loaded, then load it now.
        Log.AddText(String.Format("LoadedAd #1: {0}", user.LoadedAd), True, "LoadUserBasic")
        ' LoadUserAd runs only when the entry is not already loaded, so repeated calls reuse the
        ' existing DirectoryEntry.
        If Not user.LoadedAd Then
            Log.AddText("Calling LoadUserAd()", True, "LoadUserBasic")
            LoadUserAd(user)
        End If
        ' LoadedAd is read again because LoadUserAd can leave it False; in that case none of the
        ' properties below are touched.
        Log.AddText(String.Format("LoadedAd #2: {0}", user.LoadedAd), True, "LoadUserBasic")

        If user.LoadedAd Then

            ' Either get the value of the custom attribute for internal users or the custom attribute
            ' for external users. If the user that we are loading, is internal get the custom attribute
            ' value from our authentication domain controller.
            Dim attributeValue As PropertyValueCollection = If(user.ExternalUser, user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), user.DirectoryEntry.Properties(CustomLDAPAttributeXml))
            ' Existence means the XML attribute holds at least one value. An empty attribute
            ' leaves every other user property at whatever it held before this call.
            user.Exists = attributeValue.Count > 0
            Log.AddText(String.Format("user Exists: {0}", user.Exists), True, "LoadUserBasic")

            ' If our custom attribute value exists, then our user exists.
            If user.Exists Then

                ' Declare a Standard Error.
                Dim sbe As New StringBuilder

                ' Create our string array.
                Dim attributeValues(attributeValue.Count - 1) As String

                ' attributeValues was declared with upper bound Count - 1, which gives exactly
                ' Count slots, so copying from index 0 fills it; for example, three values land at
                ' indices 0 to 2. GetDataInAttributeTag then searches this array once for each
                ' blob type.
                Log.AddText("Copy attributes to array", True, "LoadUserBasic")

                ' Copy all of the properties items to our array for processing.
                Call attributeValue.CopyTo(attributeValues, 0)

                ' Now, load all of our basic user objects based on the settings from
                ' our XmlFenrirex class.
                Try

                    ' Get our data table value and keep our most recent one.
                    Dim fenrirexEnabled As String = If(user.ExternalUser, GetDataInAttributeTag(user.DirectoryEntry.Properties(CustomLDAPAttributeEnabledExternal), LDAPdataType.FenrirexEnabled), GetDataInAttributeTag(user.DirectoryEntry.Properties(CustomLDAPAttributeEnabled), LDAPdataType.FenrirexEnabled))
                    ' The enabled flag lives in its own attribute, apart from the XML blobs.
                    ' PsmOnly is True only for the exact text "2"; an empty value or any other
                    ' text gives False.
                    Log.AddText(String.Format("fenrirexEnabled: {0}", fenrirexEnabled), True, "LoadUserBasic")

                    ' Load whether or not the user is PSM only
                    user.PsmOnly = (fenrirexEnabled = "2")
                    Log.AddText(String.Format("user PsmOnly: {0}", user.PsmOnly), True, "LoadUserBasic")

                    Log.AddText("Getting Core User data", True, "LoadUserBasic")

                    ' Get our string blob.
                    Dim xmlBlobUser As String = GetDataInAttributeTag(attributeValues, LDAPdataType.CoreUser)
                    Log.AddTextLength("XMLFenrirexCoreUser: {0} characters", xmlBlobUser, True)
                    ' Any exception while building the core blob or reading its properties jumps
                    ' to the outer Catch, which replaces all core fields with defaults.
                    Dim xmlFenrirex As New XmlBlobCoreUser(xmlBlobUser)

                    ' If the user hasn't been migrated to the blob then use the data from the custom attribute
                    If String.IsNullOrEmpty(fenrirexEnabled) Then
                        ' An empty enabled attribute means the user still uses the legacy layout,
                        ' so Enabled comes from the core blob instead.
                        user.Enabled = xmlFenrirex.Enabled
                        Log.AddText(String.Format("Enabled set to legacy value: {0}", user.Enabled), True, "LoadUserBasic")
                    Else
                        ' CBool accepts "True"/"False" and numeric text, and any nonzero number is
                        ' True; for example, "2" (PSM-only) gives Enabled True. Text that cannot
                        ' be converted throws, and the outer Catch resets every core field.
                        user.Enabled = CBool(fenrirexEnabled)
                    End If
                    Log.AddText(String.Format("user Enabled: {0}", user.Enabled), True, "LoadUserBasic")

                    user.APL = xmlFenrirex.APL
                    Log.AddText(String.Format("APL set to: {0}", CInt(user.APL)), True, "LoadUserBasic")

                    user.MobilePrivate = xmlFenrirex.MobilePrivate
                    Log.AddText(String.Format("MobilePrivate set to: {0}", user.MobilePrivate), True, "LoadUserBasic")

                    user.ValidFrom = xmlFenrirex.ValidFrom
                    Log.AddText(String.Format("ValidFrom set to: {0}", user.ValidFrom.ToLongDateString), True, "LoadUserBasic")

                    user.ValidTo = xmlFenrirex.ValidTo
                    Log.AddText(String.Format("ValidTo set to: {0}", user.ValidTo.ToLongDateString), True, "LoadUserBasic")

                    ' Load the SMS retry queue for the user.
                    Try
                        ' The retry queue has its own Try, so a bad entry only skips the queue.
                        ' That error is logged but not added to the error buffer, and
                        ' user.SMSRetryQueue keeps its previous value.
                        If xmlFenrirex.SMSRetryQueue Is Nothing Then
                            Log.AddText("SMSRetryQueue is Nothing", True, "LoadUserBasic")
                        Else
                            Dim queue As New List(Of DateTime)
                            ' Entries are parsed with en-GB day-first order whatever the thread
                            ' culture is. The skipped literal is DateTime.MinValue written in that
                            ' same format, which marks an empty slot.
                            Dim cultureEn As New CultureInfo("en-GB")
                            For Each entry In xmlFenrirex.SMSRetryQueue
                                If entry = "01/01/0001 00:00:00" Then
                                    ' Ignore empty dates.
                                    Log.AddText("Ignoring queue entry: " & entry, True, "LoadUserBasic")
                                Else
                                    Log.AddText("Adding queue entry: " & entry, True, "LoadUserBasic")
                                    queue.Add(DateTime.Parse(entry, CType(cultureEn.DateTimeFormat, IFormatProvider)))
                                End If
                            Next
                            ' The new array replaces any earlier queue. If every entry was the
                            ' empty marker, the result is a zero-length array, not Nothing.
                            user.SMSRetryQueue = queue.ToArray()
                            Log.AddText(String.Format("SMSRetryQueue set to: {0} entries", user.SMSRetryQueue.Length), True, "LoadUserBasic")
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserBasic")
                    End Try

                    user.RandomiseAdPassword = xmlFenrirex.RandomiseAdPassword
                    Log.AddText(String.Format("RandomiseAdPassword set to: {0}", user.RandomiseAdPassword), True, "LoadUserBasic")

                Catch ex As Exception

                    ' Set the error message.
                    Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserBasic")
                    ' These defaults are still written to the user even though the method later
                    ' throws. ValidFrom becomes the current time and ValidTo a far-future date, so
                    ' the validity window stays open.
                    Log.AddText("Setting Core User default values", True, "LoadUserBasic")
                    user.Enabled = False
                    user.APL = ApplicationProviderLibraries.None
                    user.MobilePrivate = False
                    user.ValidFrom = Date.Now
                    user.ValidTo = New Date(9998, 12, 31)
                    user.SMSRetryQueue = (New List(Of DateTime)).ToArray
                    user.RandomiseAdPassword = False
                    user.PsmOnly = False

                    ' Set the error message.
                    sbe.Append($"Core user: {ex.Message}{vbCrLf}")

                End Try

                ' If our AD account is disabled then disable the Fenrirex Account.
                If Not user.EnabledAD AndAlso Not user.ExternalUser Then
                    ' This check runs after the core blob or its defaults, so a disabled AD
                    ' account overrides any Enabled value from the blob. External users are
                    ' exempt.
                    Log.AddText("Forcing user to be Disabled as AD account is Disabled", True, "LoadUserBasic")
                    user.Enabled = False
                End If
                Log.AddText(String.Format("user Enabled: {0}", user.Enabled), True, "LoadUserBasic")

                ' If the check on user being PSM only has returned false
                If Not user.PsmOnly Then


                    ' Load all of our PinGrid objects.
                    Log.AddText("Getting PINgrid User data", True, "LoadUserBasic")

                    ' PSM-only users skip all three PIN sections. Their PIN properties keep their
                    ' previous values and can never add to the error buffer.
                    Dim xmlBlobPinGridUser As String = GetDataInAttributeTag(attributeValues, LDAPdataType.PinGridUser)
                    Log.AddTextLength("XMLFenrirexPinGridUser: {0} characters", xmlBlobPinGridUser, True)

                    Try

                        ' Each PIN section has its own Try, so a failure in one does not stop the
                        ' others, and all failures are collected in sbe.
                        Dim xmlFenrirex As New XmlBlobPinGridUser(xmlBlobPinGridUser)

                        user.PinGridMIPMustChange = xmlFenrirex.PinGridMIPMustChange
                        Log.AddText(String.Format("PinGridMIPMustChange set to: {0}", user.PinGridMIPMustChange), True, "LoadUserBasic")

                        user.PinGridMIPNeverExpires = xmlFenrirex.PinGridMIPNeverExpires
                        Log.AddText(String.Format("PinGridMIPNeverExpires set to: {0}", user.PinGridMIPNeverExpires), True, "LoadUserBasic")

                        user.PinGridEnable2FA = xmlFenrirex.PinGridEnable2FA
                        Log.AddText(String.Format("PinGridEnable2FA set to: {0}", user.PinGridEnable2FA), True, "LoadUserBasic")

                        user.PinGridRequire2FA = xmlFenrirex.PinGridRequire2FA
                        Log.AddText(String.Format("PinGridRequire2FA set to: {0}", user.PinGridRequire2FA), True, "LoadUserBasic")

                        user.PinGridDelivery = xmlFenrirex.PinGridDelivery
                        Log.AddText(String.Format("PinGridDelivery set to: {0}", CInt(user.PinGridDelivery)), True, "LoadUserBasic")

                        user.PinGridQueueType = xmlFenrirex.PinGridQueueType
                        Log.AddText(String.Format("PinGridQueueType set to: {0}", CInt(user.PinGridQueueType)), True, "LoadUserBasic")

                    Catch ex As Exception

                        ' Set the error message.
                        Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserBasic")
                        ' PINgrid defaults turn off both 2FA flags and set delivery and queue to
                        ' None.
                        Log.AddText("Setting PINgrid User default values", True, "LoadUserBasic")
                        user.PinGridMIPMustChange = False
                        user.PinGridMIPNeverExpires = False
                        user.PinGridRequire2FA = False
                        user.PinGridEnable2FA = False
                        user.PinGridDelivery = DeliveryMethods.None
                        user.PinGridQueueType = QueueOptions.None

                        ' Set the error message.
                        sbe.Append($"PINgrid: {ex.Message}{vbCrLf}")

                    End Try

                    ' Load all of our PinPhrase objects.
                    Log.AddText("Getting PINphrase User data", True, "LoadUserBasic")

                    Dim xmlBlobPinPhrase As String = GetDataInAttributeTag(attributeValues, LDAPdataType.PinPhraseUser)
                    Log.AddTextLength("XMLFenrirexPinPhraseUser: {0} characters", xmlBlobPinPhrase, True)

                    Try

                        ' This local xmlFenrirex is scoped to its Try block, so it does not clash
                        ' with the core and PINgrid variables of the same name.
                        Dim xmlFenrirex As New XmlBlobPinPhraseUser(xmlBlobPinPhrase)

                        user.PinPhraseEnable2FA = xmlFenrirex.PinPhraseEnable2FA
                        Log.AddText(String.Format("PinPhraseEnable2FA set to: {0}", user.PinPhraseEnable2FA), True, "LoadUserBasic")

                        user.PinPhraseRequire2FA = xmlFenrirex.PinPhraseRequire2FA
                        Log.AddText(String.Format("PinPhraseRequire2FA set to: {0}", user.PinPhraseRequire2FA), True, "LoadUserBasic")

                        user.PinPhraseDelivery = xmlFenrirex.PinPhraseDelivery
                        Log.AddText(String.Format("PinPhraseDelivery set to: {0}", CInt(user.PinPhraseDelivery)), True, "LoadUserBasic")

                        user.PinPhraseQueueType = xmlFenrirex.PinPhraseQueueType
                        Log.AddText(String.Format("PinPhraseQueueType set to: {0}", CInt(user.PinPhraseQueueType)), True, "LoadUserBasic")

                        user.PinPhraseAnswersMustChange = xmlFenrirex.PinPhraseAnswersMustChange
                        Log.AddText(String.Format("PinPhraseAnswersMustChange set to: {0}", user.PinPhraseAnswersMustChange), True, "LoadUserBasic")

                    Catch ex As Exception

                        ' Set the error message.
                        Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserBasic")
                        Log.AddText("Setting PINphrase User default values", True, "LoadUserBasic")
                        user.PinPhraseRequire2FA = False
                        user.PinPhraseEnable2FA = False
                        user.PinPhraseDelivery = DeliveryMethods.None
                        user.PinPhraseQueueType = QueueOptions.None
                        ' PinPhraseAnswersMustChange defaults to True, unlike the other flags, so
                        ' a user whose PINphrase data failed to load is asked to set answers
                        ' again.
                        user.PinPhraseAnswersMustChange = True

                        ' Set the error message.
                        sbe.Append($"PINphrase: {ex.Message}{vbCrLf}")

                    End Try

                    ' Load all of our PinPass objects.
                    Log.AddText("Getting PINpass User data", True, "LoadUserBasic")

                    Dim xmlBlobPinPass As String = GetDataInAttributeTag(attributeValues, LDAPdataType.PinPassUser)
                    Log.AddTextLength("XMLFenrirexPinPassUser: {0} characters", xmlBlobPinPass, True)

                    Try

                        ' Only delivery, queue type and tokens per message are read for PINpass.
                        Dim xmlFenrirex As New XmlBlobPinPassUser(xmlBlobPinPass)

                        user.PinPassDelivery = xmlFenrirex.PinPassDelivery
                        Log.AddText(String.Format("PinPassDelivery set to: {0}", CInt(user.PinPassDelivery)), True, "LoadUserBasic")

                        user.PinPassQueueType = xmlFenrirex.PinPassQueueType
                        Log.AddText(String.Format("PinPassQueueType set to: {0}", CInt(user.PinPassQueueType)), True, "LoadUserBasic")

                        user.PinPassTokensPerMessage = xmlFenrirex.PinPassTokensPerMessage
                        Log.AddText(String.Format("PinPassTokensPerMessage set to: {0}", user.PinPassTokensPerMessage), True, "LoadUserBasic")

                    Catch ex As Exception

                        ' Set the error message.
                        Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserBasic")
                        Log.AddText("Setting PINpass User default values", True, "LoadUserBasic")
                        user.PinPassDelivery = DeliveryMethods.None
                        user.PinPassQueueType = QueueOptions.None
                        ' Tokens per message falls back to 1, not 0, so the default still yields
                        ' one token per message.
                        user.PinPassTokensPerMessage = 1

                        ' Set the error message.
                        sbe.Append($"PINpass: {ex.Message}{vbCrLf}")

                    End Try

                End If

                ' The error check comes after every section, so one call reports all failing
                ' sections together, one line per section prefix.
                Log.AddText(String.Format("Errors Length: {0} characters", sbe.Length), True, "LoadUserBasic")

                ' If we have some errors on loading our base user object types 
                ' log them here.
                If sbe.Length > 0 Then
                    ' Add a closing line to the error message before logging.
                    sbe.Append($"{vbCrLf}Unable to load the user account.")
                    ' The warning is logged under the XML parsing category before the throw, so
                    ' the event log keeps the per-section details even if the caller catches the
                    ' exception.
                    EventLog.WriteEntry(EventLogs.FenrirexAD, $"One or more errors occurred loading basic user information.{vbCrLf}{sbe}", EventLogEntryType.Warning, TaskCategories.XmlParsing)
                    Log.AddText("Throwing ApplicationException", True, "LoadUserBasic")
                    ' Throwing skips the LoadedBasic assignment, so a later call will try the full
                    ' load again even though defaults were already applied.
                    Throw New ApplicationException(sbe.ToString())
                End If

                Log.AddText("LoadedBasic = True", True, "LoadUserBasic")
                ' This line is reached only when the user exists and no attempted section added to
                ' the error buffer.
                user.LoadedBasic = True

            Else
                ' The user keeps Exists False and LoadedBasic unchanged, so callers can tell a
                ' missing user apart from one that failed to parse.
                Log.AddText("User does not exist. Not loading further properties.", True, "LoadUserBasic")
            End If

        End If

    End Sub

#End Region


End Class
