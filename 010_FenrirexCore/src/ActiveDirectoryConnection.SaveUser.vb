' Saves a User object back to its Active Directory entry by comparing each in-memory setting with
' what user.DirectoryEntry holds and staging changes on that entry. Plain attributes come first:
' description for every user, name and contact attributes for external users, and account-control
' flags, password settings and the mobile number for internal users. The custom attribute values
' are then read once into an array and split by tag into a plain core blob, plain per-method blobs
' and, when protected data was loaded, encrypted blobs built with the connection's _keys. Every
' staged change sets a local modified flag, and one CommitChanges at the end writes everything.
Imports System.DirectoryServices

Partial Public Class ActiveDirectoryConnection
    Inherits AbstractConnection

    ''' <summary>
    ''' Throws ApplicationException before touching the directory when user is Nothing, IsUnknown is
    ''' set or _keys is empty, and again when ExistsAD is False or CommitChanges fails. It returns
    ''' without writing when neither user.Modified nor forceModified is set. forceModified has two
    ''' effects: it seeds the local modified flag so CommitChanges runs even when no value differs,
    ''' and it marks each parsed blob as modified so its section is rewritten. Most section failures
    ''' below are logged and skipped rather than thrown, so a save can partly succeed.
    ''' </summary>
    Public Overrides Sub SaveUser(ByVal user As User, Optional ByVal forceModified As Boolean = False)
        Log.AddHeader1("SaveUser")
        Log.AddText("Received Values    user object exists: " & (user IsNot Nothing).ToString, True, "SaveUser")
        Log.AddText("                        forceModified: " & forceModified.ToString, True, "SaveUser")
        'Check a user is specified
        If user Is Nothing Then
            Log.AddText("Unable to save settings for user account as no object was specified.", True, "SaveUser")
            Throw New ApplicationException("Unable to save settings for user account as no object was specified.")
        End If
        ' IsUnknown is tested only after the Nothing check, because reading it on a null reference
        ' would raise a NullReferenceException instead of the intended ApplicationException.
        If user.IsUnknown Then
            Log.AddText("Unavailable to process request as the user is unknown.", True, "SaveUser")
            Throw New ApplicationException("Unavailable to process request as the user is unknown.")
        End If
        ' The key set is required up front even though only the protected blobs further down use
        ' it, so a save without keys fails before any attribute is staged. A Nothing collection
        ' and an empty one are both treated as not loaded.
        If _keys Is Nothing OrElse _keys.Count = 0 Then
            Log.AddText("SaveUser could not continue. Symmetric encryption key was not loaded.", True, "SaveUser")
            Throw New ApplicationException("SaveUser could not continue. Symmetric encryption key was not loaded.")
        End If

        ' modified records whether anything was staged on the DirectoryEntry, and CommitChanges
        ' near the end runs only when it is True. enabledAD, declared next, keeps its default
        ' False unless the internal-user path reads userAccountControl, which matters in the
        ' enabled-state test further down.
        Dim modified As Boolean
        Dim enabledAD As Boolean

        Log.AddText(String.Format("user.Modified: {0}", user.Modified), True, "SaveUser")
        'Make sure that the user object has been changed
        If user.Modified Or forceModified Then
            ' Starting from forceModified rather than False means a forced save commits even when
            ' every compare below finds no difference; without force, only a staged change can
            ' turn it on.
            modified = forceModified
            Log.AddText(String.Format("User Exists: {0}", user.Exists), True, "SaveUser")
            ' ExistsAD guards all directory work; when it is False the Else branch at the end
            ' raises an error instead of saving. user.Exists is tested separately further down and
            ' controls only the custom attribute sections.
            If user.ExistsAD Then
                'First check LDAP attributes in the actual user object
                'LDAP description
                Try
                    Dim str As String
                    Try
                        ' A missing description is read as an empty string, and a read error also
                        ' falls back to empty. VB string equality treats Nothing and an empty
                        ' string as equal, so an empty or Nothing Description matches an entry
                        ' with no description and nothing is staged. The outer Try means a failure
                        ' while writing is only logged and does not set modified.
                        If user.DirectoryEntry.Properties("description").Value Is Nothing Then
                            str = String.Empty
                            Log.AddText("description strTemp set to Empty", True, "SaveUser")
                        Else
                            str = user.DirectoryEntry.Properties("description").Value.ToString
                            Log.AddText(String.Format("description strTemp set to: {0}", str), True, "SaveUser")
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                        str = String.Empty
                        Log.AddText("description strTemp set to Empty", True, "SaveUser")
                    End Try
                    'Check the description attribute is to be saved
                    If user.Description = str Then
                        Log.AddText("No change to description property", True, "SaveUser")
                    Else
                        ' An empty Description clears the attribute by assigning Nothing instead
                        ' of writing an empty string; either way the change counts and sets
                        ' modified.
                        If user.Description = String.Empty Then
                            user.DirectoryEntry.Properties("description").Value = Nothing
                            Log.AddText("AD description property set to: Nothing", True, "SaveUser")
                        Else
                            user.DirectoryEntry.Properties("description").Value = user.Description
                            Log.AddText(String.Format("AD description property set to: {0}", user.Description), True, "SaveUser")
                        End If
                        modified = True
                        Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                    End If
                Catch ex As Exception
                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                End Try

                ' For external users the code maps adminDisplayName to UPN, wWWHomePage to
                ' MailAddress, displayName to FirstName and sn to LastName. Internal users skip
                ' these and go through the account-control, password and mobile handling in the
                ' Else branch instead.
                If user.ExternalUser Then
                    Log.AddText("Settings MobilePrivate = True", True, "SaveUser")
                    ' MobilePrivate is forced on for external users before any blob is built, so
                    ' the core blob stores True and the protected core blob takes
                    ' user.MobileNumber; no AD mobile attribute is read or written on this path.
                    user.MobilePrivate = True
                    'LDAP User Principal Name
                    Try
                        Dim str As String
                        ' Unlike description, there is no inner Try around this read, so a read
                        ' failure jumps straight to the Catch below and the UPN compare is skipped
                        ' for this save without setting modified.
                        If user.DirectoryEntry.Properties("adminDisplayName").Value Is Nothing Then
                            str = String.Empty
                            Log.AddText("UPN strTemp set to Empty", True, "SaveUser")
                        Else
                            str = user.DirectoryEntry.Properties("adminDisplayName").Value.ToString
                            Log.AddText(String.Format("UPN strTemp set to: {0}", str), True, "SaveUser")
                        End If
                        'Check the UPN attribute is to be saved
                        If user.UPN = str Then
                            Log.AddText("No change to UPN property", True, "SaveUser")
                        Else
                            ' A differing UPN is assigned as it stands, even when empty; this
                            ' attribute has no branch that assigns Nothing for an empty value,
                            ' unlike description, displayName and sn.
                            user.DirectoryEntry.Properties("adminDisplayName").Value = user.UPN
                            Log.AddText(String.Format("UPN property set to: {0}", user.UPN), True, "SaveUser")
                            modified = True
                            Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                        'Assume no value and force to blank
                        Dim str As String = String.Empty
                        Log.AddText("UPN strTemp set to Empty", True, "SaveUser")
                    End Try

                    'LDAP web page - used for the mail address
                    Try
                        Dim str As String
                        ' wWWHomePage carries MailAddress for external users and is compared the
                        ' same way as UPN: missing reads as empty, and an exception while reading
                        ' or writing is logged and skipped without setting modified.
                        If user.DirectoryEntry.Properties("wWWHomePage").Value Is Nothing Then
                            str = String.Empty
                            Log.AddText("email strTemp set to Empty", True, "SaveUser")
                        Else
                            str = user.DirectoryEntry.Properties("wWWHomePage").Value.ToString
                            Log.AddText(String.Format("email strTemp set to: {0}", str), True, "SaveUser")
                        End If
                        'Check the MailAddress attribute is to be saved
                        If user.MailAddress = str Then
                            Log.AddText("No change to MailAddress property", True, "SaveUser")
                        Else
                            user.DirectoryEntry.Properties("wWWHomePage").Value = user.MailAddress
                            Log.AddText(String.Format("MailAddress property set to: {0}", user.MailAddress), True, "SaveUser")
                            modified = True
                            Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                        'Assume no value and force to blank
                        Dim str As String = String.Empty
                        Log.AddText("MailAddress strTemp set to Empty", True, "SaveUser")
                    End Try

                    'LDAP Display Name - used for first name
                    Try
                        Dim str As String
                        Try
                            ' displayName is compared with FirstName. The inner Try turns a read
                            ' error into an empty current value, so a non-empty FirstName is then
                            ' written, while an empty FirstName against that fallback counts as
                            ' unchanged.
                            If user.DirectoryEntry.Properties("displayName").Value Is Nothing Then
                                str = String.Empty
                                Log.AddText("displayName strTemp set to Empty", True, "SaveUser")
                            Else
                                str = user.DirectoryEntry.Properties("displayName").Value.ToString
                                Log.AddText(String.Format("displayName strTemp set to: {0}", str), True, "SaveUser")
                            End If
                        Catch ex As Exception
                            Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                            str = String.Empty
                            Log.AddText("displayName strTemp set to Empty", True, "SaveUser")
                        End Try
                        'Check the displayName attribute is to be saved
                        If user.FirstName = str Then
                            Log.AddText("No change to displayName property", True, "SaveUser")
                        Else
                            If user.FirstName = String.Empty Then
                                user.DirectoryEntry.Properties("displayName").Value = Nothing
                                Log.AddText("displayName property set to: Nothing", True, "SaveUser")
                            Else
                                user.DirectoryEntry.Properties("displayName").Value = user.FirstName
                                Log.AddText(String.Format("displayName property set to: {0}", user.FirstName), True, "SaveUser")
                            End If
                            modified = True
                            Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                    End Try

                    'LDAP Surname
                    Try
                        Dim str As String
                        Try
                            ' sn follows the same pattern with LastName: missing or unreadable
                            ' reads as empty, an empty LastName clears the attribute with Nothing,
                            ' and any change sets modified.
                            If user.DirectoryEntry.Properties("sn").Value Is Nothing Then
                                str = String.Empty
                                Log.AddText("sn strTemp set to Empty", True, "SaveUser")
                            Else
                                str = user.DirectoryEntry.Properties("sn").Value.ToString
                                Log.AddText(String.Format("sn strTemp set to: {0}", str), True, "SaveUser")
                            End If
                        Catch ex As Exception
                            Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                            str = String.Empty
                            Log.AddText("sn strTemp set to Empty", True, "SaveUser")
                        End Try
                        'Check the LastName attribute is to be saved
                        If user.LastName = str Then
                            Log.AddText("No change to sn property", True, "SaveUser")
                        Else
                            If user.LastName = String.Empty Then
                                user.DirectoryEntry.Properties("sn").Value = Nothing
                                Log.AddText("AD sn property set to: Nothing", True, "SaveUser")
                            Else
                                user.DirectoryEntry.Properties("sn").Value = user.LastName
                                Log.AddText(String.Format("AD sn property set to: {0}", user.LastName), True, "SaveUser")
                            End If
                            modified = True
                            Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                    End Try
                Else
                    'LDAP user account control
                    'Load the user account control reference from AD
                    Dim uac As Integer = CInt(user.DirectoryEntry.Properties("userAccountControl").Value)
                    'Load enabled and expired status from AD
                    If user.EnabledAD Then
                        'Does the account really need enabling - check bit
                        If (uac And 2) = 2 Then
                            'Yes so remove disable flag
                            uac -= 2
                            ' uac was read once from userAccountControl with no Try around it, so
                            ' a non-numeric value throws out of SaveUser before anything is
                            ' committed, while a missing value converts to 0. The value 2 bit is
                            ' removed only when it is set. Example: uac = 514 with EnabledAD True
                            ' gives 514 And 2 = 2, so uac becomes 512 and is staged.
                            user.DirectoryEntry.Properties("userAccountControl").Value = uac
                            modified = True
                        End If
                    Else
                        'Account is disabled. Does it really need disabling - check bit
                        If (uac And 2) = 0 Then
                            'Yes so set disable flag
                            uac += 2
                            ' The 2 bit is added only when it is clear, so an account already in
                            ' the wanted state stages nothing. Example: uac = 512 with EnabledAD
                            ' False gives 512 And 2 = 0, so uac becomes 514.
                            user.DirectoryEntry.Properties("userAccountControl").Value = uac
                            modified = True
                        End If
                    End If

                    ' uac carries any change from the enable step, so each assignment writes the
                    ' full accumulated value and the later write keeps the earlier bit change.
                    ' Example: starting at 514, enabling gives 512, then PasswordNeverExpiresAD
                    ' adds 65536 to give 66048, which replaces the 512 staged a moment before.
                    If user.PasswordNeverExpiresAD Then
                        'Set for no expire
                        If (uac And 65536) = 0 Then
                            'Add "password never Expires" flag by enabling bit
                            uac += 65536
                            user.DirectoryEntry.Properties("userAccountControl").Value = uac
                            modified = True
                        End If
                    Else
                        'Set to expire
                        If (uac And 65536) <> 0 Then
                            'Remove "password never Expires" flag by clearing bit
                            uac -= 65536
                            ' Clearing mirrors setting: 65536 is subtracted only after the And
                            ' test shows the bit present, so the subtraction cannot borrow from
                            ' other bits. Example: 66048 becomes 512.
                            user.DirectoryEntry.Properties("userAccountControl").Value = uac
                            modified = True
                        End If
                    End If

                    ' The Xor is True only when the wanted state and the stored state disagree:
                    ' MustChangePasswordAtNextLogonAD True while GetDateFromADDS gives a value
                    ' other than Nothing stages 0, and False while it gives Nothing stages -1.
                    ' When both agree, pwdLastSet is left alone. In Active Directory, writing 0
                    ' requires a password change at next logon and -1 sets the value to the
                    ' current time.
                    If user.MustChangePasswordAtNextLogonAD Xor (GetDateFromADDS(user, "pwdLastSet") = Nothing) Then
                        If user.MustChangePasswordAtNextLogonAD Then
                            user.DirectoryEntry.Properties("pwdLastSet").Value = 0
                            Log.AddText("pwdLastSet = 0", True, "SaveUser")
                        Else
                            user.DirectoryEntry.Properties("pwdLastSet").Value = -1
                            Log.AddText("pwdLastSet = -1", True, "SaveUser")
                        End If
                        modified = True
                        Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                    End If

                    ' The current state is read back through GetUserCannotChangePassword, and
                    ' SetUserCannotChangePassword is called only on a difference, so an unchanged
                    ' setting stages nothing. Like the account-control steps above, this sits
                    ' outside any Try, so a failure here leaves SaveUser without committing.
                    If user.UserCannotChangePasswordAD <> GetUserCannotChangePassword(user) Then
                        SetUserCannotChangePassword(user)
                        modified = True
                        Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                    End If

                    ' myTicketNumberOld holds the mobile value currently in AD, with missing or
                    ' unreadable values read as empty, and is the baseline for both mobile
                    ' branches below.
                    Dim myTicketNumberOld As String
                    Try
                        If user.DirectoryEntry.Properties("mobile").Value Is Nothing Then
                            myTicketNumberOld = String.Empty
                            Log.AddText("mobile strTemp set to Empty", True, "SaveUser")
                        Else
                            myTicketNumberOld = user.DirectoryEntry.Properties("mobile").Value.ToString
                            Log.AddText(String.Format("mobile strTemp set to: {0}", myTicketNumberOld), True, "SaveUser")
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                        myTicketNumberOld = String.Empty
                        Log.AddText("mobile strTemp set to Empty", True, "SaveUser")
                    End Try

                    Try
                        Log.AddText(String.Format("MobilePrivate: {0}", user.MobilePrivate), True, "SaveUser")
                        ' With MobilePrivate set, the AD mobile attribute is emptied only if it
                        ' currently has a value, while the number itself goes into the protected
                        ' core blob further down when protected data was loaded; an already empty
                        ' attribute stages nothing.
                        If user.MobilePrivate Then
                            If Not String.IsNullOrEmpty(myTicketNumberOld) Then
                                Log.AddText("Clearing Mobile from AD", True, "SaveUser")
                                user.DirectoryEntry.Properties("mobile").Clear()

                                modified = True
                                Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                            End If
                        Else
                            'Check the Mobile attribute is to be saved
                            If user.MobileNumber = myTicketNumberOld Then
                                Log.AddText("No change to mobile property", True, "SaveUser")
                            Else
                                ' A differing but empty MobileNumber removes every value in the
                                ' collection with Clear; a non-empty one replaces the value.
                                ' Example: AD holds a number and MobileNumber is Nothing, so the
                                ' compare differs, the attribute is cleared and modified is set.
                                If String.IsNullOrEmpty(user.MobileNumber) Then
                                    Log.AddText("Clearing Mobile from AD", True, "SaveUser")
                                    user.DirectoryEntry.Properties("mobile").Clear()
                                Else
                                    user.DirectoryEntry.Properties("mobile").Value = user.MobileNumber
                                    Log.AddText(String.Format("AD mobile property set to: {0}", user.MobileNumber), True, "SaveUser")
                                End If

                                modified = True
                                Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                            End If
                        End If
                    Catch ex As Exception
                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                    End Try
                End If

                ' The custom attribute sections run only when user.Exists is set; with ExistsAD
                ' alone the plain attributes above are still saved. Every read and write below
                ' picks the External attribute name whenever ExternalUser is set.
                If user.Exists Then

                    Dim enabledEntry As String

                    Dim customLDAPAttributes As PropertyValueCollection
                    ' The enabled-state tag lives in its own attribute, apart from the XML
                    ' attribute that holds the blob sections; ExternalUser picks which name is
                    ' used.
                    If user.ExternalUser Then
                        customLDAPAttributes = user.DirectoryEntry.Properties(CustomLDAPAttributeEnabledExternal)
                    Else
                        customLDAPAttributes = user.DirectoryEntry.Properties(CustomLDAPAttributeEnabled)
                    End If
                    ' The enabled-state tag is read before anything in this section is staged; an
                    ' empty result means no tag is stored yet and forces a write in the test
                    ' below.
                    enabledEntry = GetDataInAttributeTag(customLDAPAttributes, LDAPdataType.FenrirexEnabled)
                    Log.AddText(String.Format("enabledEntry: {0}", enabledEntry), True, "SaveUser")

                    Dim customLDAPAttributesXml As PropertyValueCollection
                    If user.ExternalUser Then
                        customLDAPAttributesXml = user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal)
                    Else
                        customLDAPAttributesXml = user.DirectoryEntry.Properties(CustomLDAPAttributeXml)
                    End If
                    ' The XML attribute values are copied into a string array once, before any
                    ' SetDataInAttribute call below, so every GetDataInAttributeTag read sees the
                    ' values as loaded rather than the ones staged during this save. With Count 0
                    ' the upper bound is -1, which VB allocates as an empty array.
                    Dim arr(customLDAPAttributesXml.Count - 1) As String
                    Log.AddText("Copy attributes to array", True, "SaveUser")
                    customLDAPAttributesXml.CopyTo(arr, 0)

                    ' rtrn, rtrn2 and rtrn3 hold the plain PIN-grid, PIN-phrase and PIN-pass
                    ' sections; they stay empty for PsmOnly users, whose method blobs are not
                    ' touched at all.
                    Dim rtrn, rtrn2, rtrn3 As String
                    rtrn = String.Empty
                    rtrn2 = String.Empty
                    rtrn3 = String.Empty

                    Log.AddText("Getting Core User data", True, "SaveUser")
                    Dim xmlFenrirexCoreUser As String
                    ' The core section is read for every user, PsmOnly or not, because the core
                    ' blob below is processed unconditionally.
                    xmlFenrirexCoreUser = GetDataInAttributeTag(arr, LDAPdataType.CoreUser)
                    Log.AddTextLength("XMLFenrirexCoreUser: {0} characters", xmlFenrirexCoreUser, True)

                    If Not user.PsmOnly Then
                        Log.AddText("Getting PinGrid User data", True, "SaveUser")
                        rtrn = GetDataInAttributeTag(arr, LDAPdataType.PinGridUser)
                        Log.AddTextLength("XMLFenrirexPinGridUser: {0} characters", rtrn, True)

                        Log.AddText("Getting PINphrase User data", True, "SaveUser")
                        rtrn2 = GetDataInAttributeTag(arr, LDAPdataType.PinPhraseUser)
                        Log.AddTextLength("XMLFenrirexPinPhraseUser: {0} characters", rtrn2, True)

                        Log.AddText("Getting PINpass User data", True, "SaveUser")
                        rtrn3 = GetDataInAttributeTag(arr, LDAPdataType.PinPassUser)
                        Log.AddTextLength("XMLFenrirexPinPassUser: {0} characters", rtrn3, True)
                    End If

                    Dim adEnabled As Boolean
                    Dim psmEnabled As Boolean

                    Try
                        ' The stored tag uses "2" for a PsmOnly account. Any other non-empty value
                        ' goes through CBool, which in VB accepts numeric text, so "1" reads as
                        ' True and "0" as False; text CBool cannot convert throws into the Catch,
                        ' which skips the enabled update for this save. An empty tag leaves
                        ' adEnabled False.
                        If enabledEntry = "2" Then
                            adEnabled = True
                            psmEnabled = True
                        Else
                            'Load enabled and expired status from LDAP
                            If Not String.IsNullOrEmpty(enabledEntry) Then adEnabled = CBool(enabledEntry)
                            psmEnabled = False
                        End If

                        ' For internal users the live AD disable bit is read, so a stored enabled
                        ' value that differs from user.Enabled is rewritten only while the AD
                        ' account itself is enabled. Example: userAccountControl 514 has the 2 bit
                        ' set, so enabledAD is False.
                        If Not user.ExternalUser Then
                            'Read AD account status - increase probability of matching status
                            Dim accountControlFlags As Integer
                            accountControlFlags = CInt(user.DirectoryEntry.Properties("userAccountControl").Value)
                            Log.AddText(String.Format("AD User Account Control: {0}", accountControlFlags), True, "SaveUser")
                            enabledAD = (accountControlFlags And 2) <> 2
                            Log.AddText(String.Format("adCurrentEnabled: {0}", enabledAD), True, "SaveUser")
                        End If

                        ' A write happens when the stored enabled flag differs from user.Enabled
                        ' and the account is enabled in AD or external, when the stored PsmOnly
                        ' marker differs from user.PsmOnly, or when no tag exists. Example:
                        ' internal user enabled in AD, tag "0", Enabled True, PsmOnly False:
                        ' adEnabled False differs and enabledAD is True, so the tag is rewritten.
                        ' With the AD account disabled, that difference alone would not write.
                        If (((adEnabled <> user.Enabled) AndAlso (enabledAD OrElse user.ExternalUser)) OrElse ((psmEnabled <> user.PsmOnly) OrElse String.IsNullOrEmpty(enabledEntry))) Then
                            Dim strTemp As String
                            If user.PsmOnly Then
                                strTemp = "2"
                            Else
                                ' CInt(True) is -1 in VB, so Math.Abs turns it into "1", while
                                ' False gives "0". PsmOnly takes precedence and writes "2"
                                ' whatever Enabled holds.
                                strTemp = Math.Abs(CInt(user.Enabled)).ToString
                            End If
                            Log.AddText(String.Format("fenrirexEnabled: {0}", strTemp), True, "SaveUser")

                            Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                            If user.ExternalUser Then
                                SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeEnabledExternal), strTemp, LDAPdataType.FenrirexEnabled)
                            Else
                                SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeEnabled), strTemp, LDAPdataType.FenrirexEnabled)
                            End If

                            Log.AddText(String.Format("Enabled property set to: {0}", strTemp), True, "SaveUser")
                            modified = True
                            Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                        Else
                            Log.AddText("No change to Enabled property", True, "SaveUser")
                        End If
                    Catch ex As Exception

                        ' A failure here is only logged; modified is not changed by it, and the
                        ' blob sections below still run.
                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                    End Try

                    Try
                        Dim myXMLblob As XmlBlobCoreUser
                        Try
                            Log.AddText("Create new XMLblob from existing data", True, "SaveUser")
                            ' The core blob is parsed from the stored section; if parsing throws,
                            ' the Catch builds a blank blob instead, and the assignments below
                            ' then fill the section from the user object alone.
                            myXMLblob = New XmlBlobCoreUser(xmlFenrirexCoreUser)
                            ' Modified is only raised here, never lowered: a blob that already
                            ' reports a change stays changed, and one that does not takes
                            ' forceModified. Example: forceModified True on an unchanged blob
                            ' makes it rewrite its section.
                            If Not myXMLblob.Modified Then myXMLblob.Modified = forceModified
                        Catch ex As Exception

                            Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                            Log.AddText("Create new XMLblob from blank object", True, "SaveUser")
                            ' forceModified is not applied to this blank fallback, so whether it
                            ' is written depends on the Modified state the assignments below leave
                            ' it in.
                            myXMLblob = New XmlBlobCoreUser(String.Empty)
                        End Try

                        'Deployment Type
                        myXMLblob.APL = user.APL

                        Log.AddText(String.Format("XML APL set to: {0}", myXMLblob.APL), True, "SaveUser")

                        'MobilePrivate
                        myXMLblob.MobilePrivate = user.MobilePrivate

                        Log.AddText(String.Format("XML MobilePrivate set to: {0}", myXMLblob.MobilePrivate), True, "SaveUser")

                        'ValidFrom
                        myXMLblob.ValidFrom = user.ValidFrom

                        Log.AddText(String.Format("XML ValidFrom set to: {0}", myXMLblob.ValidFrom.ToLongDateString), True, "SaveUser")

                        'ValidTo
                        myXMLblob.ValidTo = user.ValidTo

                        Log.AddText(String.Format("XML ValidTo set to: {0}", myXMLblob.ValidTo.ToLongDateString), True, "SaveUser")

                        Try
                            ' myQueue collects the formatted entries and becomes the blob's queue
                            ' only when SMSRetryQueue is not Nothing; a failure while formatting
                            ' is logged, and the blob's queue is then left as parsed.
                            Dim myQueue As New List(Of String)

                            'convert to readable string and add to myQueue object
                            Dim myCulture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-GB")
                            ' A Nothing queue leaves the blob's queue as parsed, while a queue
                            ' holding only default entries produces an empty array that replaces
                            ' whatever was stored.
                            If user.SMSRetryQueue Is Nothing Then
                                Log.AddText("SMSRetryQueue is Nothing", True, "SaveUser")
                            Else
                                ' Each entry is formatted with the en-GB culture, so the stored
                                ' text has the same layout whatever the thread culture is. The
                                ' skip test compares that text with a default DateTime rendered in
                                ' the same culture, so only entries exactly at the default value
                                ' are dropped.
                                For Each item As DateTime In user.SMSRetryQueue
                                    'Check entry for null (a default date time is created when the queue array is initialised.
                                    If item.ToString(myCulture) = "01/01/0001 00:00:00" Then
                                        Log.AddText(String.Format("Ignoring queue entry: {0}", item.ToString(myCulture)), True, "SaveUser")
                                    Else
                                        Log.AddText(String.Format("Adding queue entry: {0}", item.ToString(myCulture)), True, "SaveUser")
                                        myQueue.Add(item.ToString(myCulture))
                                    End If
                                Next

                                myXMLblob.SMSRetryQueue = myQueue.ToArray
                                Log.AddText("XML SMSRetryQueue set to: {0} entries", myXMLblob.SMSRetryQueue, True, "SaveUser")
                            End If
                        Catch ex As Exception

                            Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                        End Try

                        'RandomiseAdPassword flag
                        myXMLblob.RandomiseAdPassword = user.RandomiseAdPassword

                        Log.AddText(String.Format("XML RandomiseAdPassword set to: {0}", myXMLblob.RandomiseAdPassword), True, "SaveUser")

                        Log.AddText(String.Format("myXMLblob Modified: {0}", myXMLblob.Modified), True, "SaveUser")

                        'set if something has changed
                        If myXMLblob.Modified Then
                            'Update LDAP
                            Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                            ' The blob's XML is handed to SetDataInAttribute with the CoreUser tag
                            ' type only when the blob reports Modified after every assignment
                            ' above; otherwise nothing is staged for this section.
                            If user.ExternalUser Then
                                SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), myXMLblob.GetXMLdata, LDAPdataType.CoreUser)
                            Else
                                SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), myXMLblob.GetXMLdata, LDAPdataType.CoreUser)
                            End If

                            modified = True
                            Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                        End If

                    Catch ex As Exception

                        ' Any failure in the core section becomes a warning event and a log entry,
                        ' then the save continues; changes staged by earlier steps still reach
                        ' CommitChanges when modified is True.
                        EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save extended core user settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Warning, 2811, user.AccountSid)

                        Log.AddText(String.Format("Unable to save extended core user settings for user account {0}.", user), True, "SaveUser")
                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                    End Try

                    ' PsmOnly users skip the three plain method blobs here and the matching
                    ' protected blobs below, so their stored sections are left as they are.
                    If Not user.PsmOnly Then
                        Try
                            Dim myXMLblob As XmlBlobPinGridUser
                            Try
                                Log.AddText("Create new XMLblob from existing data", True, "SaveUser")
                                ' Same parse-or-blank pattern as the core blob, fed from rtrn; the
                                ' PIN-grid properties are then copied from the user before the
                                ' Modified check decides whether the section is staged.
                                myXMLblob = New XmlBlobPinGridUser(rtrn)
                                If Not myXMLblob.Modified Then myXMLblob.Modified = forceModified
                            Catch ex As Exception

                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                Log.AddText("Create new XMLblob from blank object", True, "SaveUser")
                                myXMLblob = New XmlBlobPinGridUser(String.Empty)
                            End Try

                            'Change at next MIP Request
                            myXMLblob.PinGridMIPMustChange = user.PinGridMIPMustChange

                            Log.AddText(String.Format("XML PinGridMIPMustChange set to: {0}", myXMLblob.PinGridMIPMustChange), True, "SaveUser")

                            'Doesn't expire
                            myXMLblob.PinGridMIPNeverExpires = user.PinGridMIPNeverExpires

                            Log.AddText(String.Format("XML PinGridMIPNeverExpires set to: {0}", myXMLblob.PinGridMIPNeverExpires), True, "SaveUser")

                            'Require Two Factor Auth
                            myXMLblob.PinGridRequire2FA = user.PinGridRequire2FA

                            Log.AddText(String.Format("XML PinGridRequire2FA set to: {0}", myXMLblob.PinGridRequire2FA), True, "SaveUser")

                            'Enable Two Factor Auth
                            myXMLblob.PinGridEnable2FA = user.PinGridEnable2FA

                            Log.AddText(String.Format("XML PinGridEnable2FA set to: {0}", myXMLblob.PinGridEnable2FA), True, "SaveUser")

                            'PinGrid Delivery
                            myXMLblob.PinGridDelivery = user.PinGridDelivery

                            Log.AddText(String.Format("XML PinGridDelivery set to: {0}", myXMLblob.PinGridDelivery), True, "SaveUser")

                            'PinGrid Queue Type
                            myXMLblob.PinGridQueueType = user.PinGridQueueType

                            Log.AddText(String.Format("XML PinGridQueueType set to: {0}", myXMLblob.PinGridQueueType), True, "SaveUser")

                            Log.AddText(String.Format("myXMLblob Modified: {0}", myXMLblob.Modified), True, "SaveUser")

                            'set if something has changed
                            If myXMLblob.Modified Then
                                'Update LDAP
                                Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                                If user.ExternalUser Then
                                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), myXMLblob.GetXMLdata, LDAPdataType.PinGridUser)
                                Else
                                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), myXMLblob.GetXMLdata, LDAPdataType.PinGridUser)
                                End If

                                modified = True
                                Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                            End If

                        Catch ex As Exception

                            ' Each blob section has its own Try and event number, so a failure in
                            ' the PIN-grid section does not stop the PIN-phrase or PIN-pass
                            ' sections or the commit.
                            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save extended Grid user settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Warning, 2813, user.AccountSid)

                            Log.AddText(String.Format("Unable to save extended Grid user settings for user account {0}.", user), True, "SaveUser")
                            Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                        End Try

                        Try
                            Dim myXMLblob As XmlBlobPinPhraseUser
                            Try
                                Log.AddText("Create new XMLblob from existing data", True, "SaveUser")
                                ' Parsed from rtrn2, the stored PIN-phrase text; on a parse
                                ' failure a blank blob takes its place and is filled from the
                                ' user's PIN-phrase settings.
                                myXMLblob = New XmlBlobPinPhraseUser(rtrn2)
                                If Not myXMLblob.Modified Then myXMLblob.Modified = forceModified
                            Catch ex As Exception

                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                Log.AddText("Create new XMLblob from blank object", True, "SaveUser")
                                myXMLblob = New XmlBlobPinPhraseUser(String.Empty)
                            End Try

                            'Enable Two Factor Auth
                            myXMLblob.PinPhraseEnable2FA = user.PinPhraseEnable2FA

                            Log.AddText(String.Format("XML PinPhraseEnable2FA set to: {0}", myXMLblob.PinPhraseEnable2FA), True, "SaveUser")

                            'Require Two Factor Auth
                            myXMLblob.PinPhraseRequire2FA = user.PinPhraseRequire2FA

                            Log.AddText(String.Format("XML PinPhraseRequire2FA set to: {0}", myXMLblob.PinPhraseRequire2FA), True, "SaveUser")

                            'PinPhrase Delivery
                            myXMLblob.PinPhraseDelivery = user.PinPhraseDelivery

                            Log.AddText(String.Format("XML PinPhraseDelivery set to: {0}", myXMLblob.PinPhraseDelivery), True, "SaveUser")

                            'PinPhrase Queue Type
                            myXMLblob.PinPhraseQueueType = user.PinPhraseQueueType

                            Log.AddText(String.Format("XML PinPhraseQueueType set to: {0}", myXMLblob.PinPhraseQueueType), True, "SaveUser")

                            'Flag Phrases Must Change
                            myXMLblob.PinPhraseAnswersMustChange = user.PinPhraseAnswersMustChange

                            Log.AddText(String.Format("XML PinPhraseAnswersMustChange set to: {0}", myXMLblob.PinPhraseAnswersMustChange), True, "SaveUser")

                            Log.AddText(String.Format("myXMLblob Modified: {0}", myXMLblob.Modified), True, "SaveUser")

                            'set if something has changed
                            If myXMLblob.Modified Then
                                'Update LDAP
                                Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                                If user.ExternalUser Then
                                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), myXMLblob.GetXMLdata, LDAPdataType.PinPhraseUser)
                                Else
                                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), myXMLblob.GetXMLdata, LDAPdataType.PinPhraseUser)
                                End If

                                modified = True
                                Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                            End If

                        Catch ex As Exception

                            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save extended Phrase user settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Warning, 2824, user.AccountSid)

                            Log.AddText(String.Format("Unable to save extended PINphrase user settings for user account {0}.", user), True, "SaveUser")
                            Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                        End Try

                        Try
                            Dim myXMLblob As XmlBlobPinPassUser
                            Try
                                Log.AddText("Create new XMLblob from existing data", True, "SaveUser")
                                ' Parsed from rtrn3; the PIN-pass blob takes delivery, queue type
                                ' and tokens-per-message from the user before its Modified check.
                                myXMLblob = New XmlBlobPinPassUser(rtrn3)
                                If Not myXMLblob.Modified Then myXMLblob.Modified = forceModified
                            Catch ex As Exception

                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                Log.AddText("Create new XMLblob from blank object", True, "SaveUser")
                                myXMLblob = New XmlBlobPinPassUser(String.Empty)
                            End Try

                            'PinPass Delivery
                            myXMLblob.PinPassDelivery = user.PinPassDelivery

                            Log.AddText(String.Format("XML PinPassDelivery set to: {0}", myXMLblob.PinPassDelivery), True, "SaveUser")

                            'PinPass Queue Type
                            myXMLblob.PinPassQueueType = user.PinPassQueueType

                            Log.AddText(String.Format("XML PinPassQueueType set to: {0}", myXMLblob.PinPassQueueType), True, "SaveUser")

                            'PinPass Token To Message Ratio
                            myXMLblob.PinPassTokensPerMessage = user.PinPassTokensPerMessage

                            Log.AddText(String.Format("myXMLblob Modified: {0}", myXMLblob.Modified), True, "SaveUser")

                            'set if something has changed
                            If myXMLblob.Modified Then
                                'Update LDAP
                                Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                                If user.ExternalUser Then
                                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), myXMLblob.GetXMLdata, LDAPdataType.PinPassUser)
                                Else
                                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), myXMLblob.GetXMLdata, LDAPdataType.PinPassUser)
                                End If

                                modified = True
                                Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                            End If

                        Catch ex As Exception

                            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save extended One Time Code user settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Warning, 2826, user.AccountSid)

                            Log.AddText(String.Format("Unable to save extended PINpass user settings for user account {0}.", user), True, "SaveUser")
                            Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                        End Try

                    End If

                    ' Protected sections are handled only when user.LoadedProtected is set;
                    ' otherwise their stored encrypted text in the XML attribute is left untouched
                    ' by this save. All five protected readers below use the same arr snapshot
                    ' taken before any section was staged.
                    If user.LoadedProtected Then

                        Dim xmlFenrirexCoreUserProtected As String
                        Dim rtrn5, rtrn6, rtrn7, rtrn8 As String
                        rtrn5 = String.Empty
                        rtrn6 = String.Empty
                        rtrn7 = String.Empty
                        rtrn8 = String.Empty

                        Log.AddText("Getting Protected Core User data", True, "SaveUser")
                        xmlFenrirexCoreUserProtected = GetDataInAttributeTag(arr, LDAPdataType.CoreUserProtected)
                        Log.AddTextLength("XMLFenrirexCoreUserProtected: {0} characters", xmlFenrirexCoreUserProtected, True)

                        ' For PsmOnly users rtrn5 to rtrn8 stay empty and the four method-specific
                        ' protected blobs are skipped, so only the protected core blob is
                        ' processed.
                        If Not user.PsmOnly Then
                            Log.AddText("Getting Protected PinGrid User data", True, "SaveUser")
                            rtrn5 = GetDataInAttributeTag(arr, LDAPdataType.PinGridUserProtected)
                            Log.AddTextLength("XMLFenrirexPinGridUserProtected: {0} characters", rtrn5, True)

                            Log.AddText("Getting Protected PINphrase User data", True, "SaveUser")
                            rtrn6 = GetDataInAttributeTag(arr, LDAPdataType.PinPhraseUserProtected)
                            Log.AddTextLength("XMLFenrirexPinPhraseUserProtected: {0} characters", rtrn6, True)

                            Log.AddText("Getting Protected PINpass User data", True, "SaveUser")
                            rtrn7 = GetDataInAttributeTag(arr, LDAPdataType.PinPassUserProtected)
                            Log.AddTextLength("XMLFenrirexPinPassUserProtected: {0} characters", rtrn7, True)

                            Log.AddText("Getting Protected YubiKey OTP User data", True, "SaveUser")
                            rtrn8 = GetDataInAttributeTag(arr, LDAPdataType.YubiKeyOtpUserProtected)
                            Log.AddTextLength("XMLFenrirexYubiKeyOtpUserProtected: {0} characters", rtrn8, True)
                        End If

                        Try
                            Dim myXMLblob As XmlBlobCoreUserProtected
                            Try
                                Log.AddText("Create new XMLblob from existing data", True, "SaveUser")
                                ' Protected blobs take _keys, the key set checked at the start,
                                ' both when parsing the stored text and for the blank fallback; a
                                ' stored section that fails to parse is replaced by a blank one
                                ' filled from the user.
                                myXMLblob = New XmlBlobCoreUserProtected(xmlFenrirexCoreUserProtected, _keys)
                                If Not myXMLblob.Modified Then myXMLblob.Modified = forceModified
                            Catch ex As Exception

                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                Log.AddText("Create new XMLblob from blank object", True, "SaveUser")
                                myXMLblob = New XmlBlobCoreUserProtected(String.Empty, _keys)
                            End Try

                            'Bad Logins
                            Try
                                ' Collection-type properties get their own Try, so a failure
                                ' assigning one is only logged and the remaining assignments and
                                ' the Modified check still happen.
                                myXMLblob.BadLogins = user.BadLogins

                                Log.AddText("XML BadLogins set to: {0} entries", myXMLblob.BadLogins, True, "SaveUser")

                            Catch ex As Exception

                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                            End Try

                            Log.AddText(String.Format("XML user MobilePrivate: {0}", user.MobilePrivate), True, "SaveUser")

                            ' The protected core blob holds the mobile number only when
                            ' MobilePrivate is set, pairing with the internal-user path that
                            ' clears the AD mobile attribute in that case; otherwise the blob's
                            ' number is set to empty.
                            If user.MobilePrivate Then
                                'get from the user object
                                myXMLblob.MobileNumber = user.MobileNumber

                                Log.AddText(String.Format("XML MobileNumber set to: {0}", myXMLblob.MobileNumber), True, "SaveUser")
                            Else
                                'blank
                                myXMLblob.MobileNumber = String.Empty
                                Log.AddText("XML MobileNumber set to: Empty", True, "SaveUser")
                            End If

                            Try
                                ' A Nothing collection here would make the Count in the log line
                                ' throw; that throw is caught so the rest of the protected core
                                ' blob is still filled.
                                myXMLblob.Devices = user.Devices
                                Log.AddText(String.Format("Devices set to: {0} entries", myXMLblob.Devices.Count), True, "SaveUser")
                            Catch ex As Exception
                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                            End Try

                            Try
                                myXMLblob.Credentials = user.Credentials
                                Log.AddText(String.Format("Credentials set to: {0} entries", myXMLblob.Credentials.Count), True, "SaveUser")
                            Catch ex As Exception
                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                            End Try

                            Try
                                myXMLblob.KeySetupParameters = user.KeySetupParameters
                                Log.AddText(String.Format("KeySetupParameters set to: {0}", myXMLblob.KeySetupParameters), True, "SaveUser")
                            Catch ex As Exception
                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                            End Try

                            Try
                                myXMLblob.CredentialOptions = user.CredentialOptions
                                Log.AddText(String.Format("CredentialOptions set to: {0}", myXMLblob.CredentialOptions), True, "SaveUser")
                            Catch ex As Exception
                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                            End Try

                            'User Seed
                            myXMLblob.UserSeed = user.UserSeed

                            Log.AddTextLength("XML UserSeed set to: {0} characters", myXMLblob.UserSeed, True)

                            ' UserSeed and UserSalt are copied as they are; like the other values
                            ' in this blob they reach storage only through GetXMLdataEncrypted
                            ' below.
                            myXMLblob.UserSalt = user.UserSalt

                            Log.AddTextLength("XML UserSalt set to: {0} characters", myXMLblob.UserSalt, True)

                            'EmergencyOverrideEnabled
                            myXMLblob.EmergencyOverrideEnabled = user.EmergencyOverrideEnabled

                            Log.AddText(String.Format("XML EmergencyOverrideEnabled set to: {0}", myXMLblob.EmergencyOverrideEnabled), True, "SaveUser")

                            'EmergencyOverrideExpiryMethod
                            myXMLblob.EmergencyOverrideExpiryMethod = user.EmergencyOverrideExpiryMethod

                            Log.AddText(String.Format("XML EmergencyOverrideExpiryMethod set to: {0}", myXMLblob.EmergencyOverrideExpiryMethod), True, "SaveUser")

                            'EmergencyOverrideUseADpassword
                            myXMLblob.EmergencyOverrideUseADpassword = user.EmergencyOverrideUseADpassword

                            Log.AddText(String.Format("XML EmergencyOverrideUseADpassword set to: {0}", myXMLblob.EmergencyOverrideUseADpassword), True, "SaveUser")

                            'EmergencyOverrideCode
                            myXMLblob.EmergencyOverrideCode = user.EmergencyOverrideCode

                            Log.AddTextLength("XML EmergencyOverrideCode set to: {0} characters", myXMLblob.EmergencyOverrideCode, True)

                            'EmergencyOverrideSet
                            myXMLblob.EmergencyOverrideSet = user.EmergencyOverrideSet

                            ' Date values are logged with ToLongDateString, which follows the
                            ' current culture and omits the time part; the full value is still
                            ' assigned to the blob.
                            Log.AddText(String.Format("XML EmergencyOverrideSet set to: {0}", myXMLblob.EmergencyOverrideSet.ToLongDateString), True, "SaveUser")

                            'EmergencyOverrideUses
                            myXMLblob.EmergencyOverrideUses = user.EmergencyOverrideUses

                            Log.AddText(String.Format("XML EmergencyOverrideUses set to: {0}", myXMLblob.EmergencyOverrideUses), True, "SaveUser")

                            'OnlineVaultAdPassword
                            myXMLblob.OnlineVaultAdPassword = user.OnlineVaultAdPassword
                            Log.AddTextLength("XML OnlineVaultAdPassword set to: {0} characters", myXMLblob.OnlineVaultAdPassword, True)

                            'PasswordLengthAD Entry for storing Password Length in Active Directory
                            myXMLblob.PasswordLengthAD = user.PasswordLengthAD
                            Log.AddText(String.Format("XML PasswordLengthAD set to: {0}", myXMLblob.PasswordLengthAD), True, "SaveUser")

                            'RadiusAccessChallengeSet
                            myXMLblob.RadiusAccessChallengeSet = user.RadiusAccessChallengeSet

                            Log.AddText(String.Format("XML RadiusAccessChallengeSet set to: {0}", myXMLblob.RadiusAccessChallengeSet.ToLongDateString), True, "SaveUser")

                            'myXMLblob.RequireBiometricSeed
                            myXMLblob.RequireBiometricSeed = user.RequireBiometricSeed

                            Log.AddText(String.Format("XML RequireBiometricSeed set to: {0}", myXMLblob.RequireBiometricSeed), True, "SaveUser")

                            'myXMLblob.PushLastLogins
                            myXMLblob.PushLastLogins = user.PushLastLogins

                            Log.AddText("XML PushLastLogins set to: {0} entries", myXMLblob.PushLastLogins, True, "SaveUser")

                            'myXMLblob.PushDeclinedLogins
                            myXMLblob.PushDeclinedLogins = user.PushDeclinedLogins

                            Log.AddText("XML PushDeclinedLogins set to: {0} entries", myXMLblob.PushDeclinedLogins, True, "SaveUser")

                            'myXMLblob.OathLastLogins
                            myXMLblob.OathLastLogins = user.OathLastLogins

                            Log.AddText("XML OathLastLogins set to: {0} entries", myXMLblob.OathLastLogins, True, "SaveUser")

                            Log.AddText(String.Format("myXMLblob Modified: {0}", myXMLblob.Modified), True, "SaveUser")

                            'set if something has changed
                            If myXMLblob.Modified Then
                                'Update LDAP
                                Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                                ' Protected blobs are written through GetXMLdataEncrypted instead
                                ' of GetXMLdata, under the CoreUserProtected tag in the same XML
                                ' attribute that holds the plain sections.
                                If user.ExternalUser Then
                                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), myXMLblob.GetXMLdataEncrypted, LDAPdataType.CoreUserProtected)
                                Else
                                    SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), myXMLblob.GetXMLdataEncrypted, LDAPdataType.CoreUserProtected)
                                End If

                                modified = True
                                Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                            End If

                        Catch ex As Exception

                            ' A failure in the protected core section is a warning like the plain
                            ' ones; it does not stop the protected method sections that follow or
                            ' the final commit.
                            EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save protected core user settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Warning, 2812, user.AccountSid)

                            Log.AddText(String.Format("Unable to save protected core user settings for user account {0}.", user), True, "SaveUser")
                            Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                        End Try

                        If Not user.PsmOnly Then
                            Try
                                Dim myXMLblob As XmlBlobPinGridUserProtected
                                Try
                                    Log.AddText("Create new XMLblob from existing data", True, "SaveUser")
                                    ' Parsed from rtrn5 with _keys; the grid matrix, its creation
                                    ' date, square count, history, token buffer and lifespan are
                                    ' then copied from the user.
                                    myXMLblob = New XmlBlobPinGridUserProtected(rtrn5, _keys)
                                    If Not myXMLblob.Modified Then myXMLblob.Modified = forceModified
                                Catch ex As Exception

                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                    Log.AddText("Create new XMLblob from blank object", True, "SaveUser")
                                    myXMLblob = New XmlBlobPinGridUserProtected(String.Empty, _keys)
                                End Try

                                'PinGridMIP - The matrix itself
                                myXMLblob.PinGridMIP = user.PinGridMIP

                                Log.AddTextLength("XML PinGridMIP set to: {0} characters", myXMLblob.PinGridMIP, True)

                                myXMLblob.PinGridLastLogins = user.PinGridLastLogins

                                Log.AddText("XML PinGridLastLogins set to: {0} entries", myXMLblob.PinGridLastLogins, True, "SaveUser")

                                myXMLblob.PinGridMIPCreationDate = user.PinGridMIPCreationDate

                                Log.AddText(String.Format("XML PinGridMIPCreationDate set to: {0}", myXMLblob.PinGridMIPCreationDate.ToLongDateString), True, "SaveUser")

                                myXMLblob.PinGridMatrixNumberOfSquares = user.PinGridMatrixNumberOfSquares

                                Log.AddText(String.Format("XML PinGridMatrixNumberOfSquares set to: {0}", myXMLblob.PinGridMatrixNumberOfSquares), True, "SaveUser")

                                Try
                                    ' History and token buffer assignments are wrapped separately,
                                    ' so a failure on either is only logged and the section still
                                    ' goes on to its Modified check.
                                    myXMLblob.PinGridMIPHistory = user.PinGridMIPHistory

                                    Log.AddText("XML PinGridMIPHistory set to: {0} entries", myXMLblob.PinGridMIPHistory, True, "SaveUser")

                                Catch ex As Exception

                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                End Try

                                Try
                                    myXMLblob.PinGridTokenBuffer = user.PinGridTokenBuffer
                                    Log.AddText("XML PinGridTokenBuffer set to: {0} entries", myXMLblob.PinGridTokenBuffer, True, "SaveUser")
                                Catch ex As Exception
                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                                End Try

                                ' The lifespan is assigned outside any inner Try, so an exception
                                ' here abandons the PIN-grid protected section and skips its
                                ' write.
                                myXMLblob.PinGridTokenLifespan = user.PinGridTokenLifespan
                                Log.AddText(String.Format("XML PinGridTokenLifespan set to: {0}", myXMLblob.PinGridTokenLifespan), True, "SaveUser")

                                Log.AddText(String.Format("myXMLblob Modified: {0}", myXMLblob.Modified), True, "SaveUser")

                                'set if something has changed
                                If myXMLblob.Modified Then
                                    'Update LDAP
                                    Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                                    If user.ExternalUser Then
                                        SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), myXMLblob.GetXMLdataEncrypted, LDAPdataType.PinGridUserProtected)
                                    Else
                                        SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), myXMLblob.GetXMLdataEncrypted, LDAPdataType.PinGridUserProtected)
                                    End If

                                    modified = True
                                    Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                                End If

                            Catch ex As Exception

                                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save protected Grid user settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Warning, 2814, user.AccountSid)

                                Log.AddText(String.Format("Unable to save protected Grid user settings for user account {0}.", user), True, "SaveUser")
                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                            End Try

                            Try
                                Dim myXMLblob As XmlBlobPinPhraseUserProtected
                                Try
                                    Log.AddText("Create new XMLblob from existing data", True, "SaveUser")
                                    ' Parsed from rtrn6. Answers, last logins and token buffer
                                    ' each have their own Try, while code length and lifespan are
                                    ' assigned directly, so an error on those abandons the whole
                                    ' PIN-phrase protected section.
                                    myXMLblob = New XmlBlobPinPhraseUserProtected(rtrn6, _keys)
                                    If Not myXMLblob.Modified Then myXMLblob.Modified = forceModified
                                Catch ex As Exception

                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                    Log.AddText("Create new XMLblob from blank object", True, "SaveUser")
                                    myXMLblob = New XmlBlobPinPhraseUserProtected(String.Empty, _keys)
                                End Try

                                'Last Logins
                                Try
                                    myXMLblob.PinPhraseLastLogins = user.PinPhraseLastLogins
                                    Log.AddText("XML PinPhraseLastLogins set to: {0} entries", myXMLblob.PinPhraseLastLogins, True, "SaveUser")
                                Catch ex As Exception
                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                                End Try

                                myXMLblob.PinPhraseCodeLength = user.PinPhraseCodeLength
                                Log.AddText(String.Format("XML PinPhraseCodeLength: {0}", myXMLblob.PinPhraseCodeLength), True, "SaveUser")

                                'PinPhrase security answers
                                Try
                                    myXMLblob.PinPhraseAnswers = user.PinPhraseAnswers
                                    Log.AddText("XML PinPhraseAnswers set to: {0} entries", myXMLblob.PinPhraseAnswers, True, "SaveUser")
                                Catch ex As Exception
                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                                End Try

                                'PinPhrase Token Buffer
                                Try
                                    myXMLblob.PinPhraseTokenBuffer = user.PinPhraseTokenBuffer
                                    Log.AddText("XML PinPhraseTokenBuffer set to: {0} entries", myXMLblob.PinPhraseTokenBuffer, True, "SaveUser")
                                Catch ex As Exception
                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                                End Try

                                'PinPhraseTokenLifespan - Pin Phrase Token Lifespan
                                myXMLblob.PinPhraseTokenLifespan = user.PinPhraseTokenLifespan
                                Log.AddText(String.Format("XML PinPhraseTokenLifespan set to: {0}", myXMLblob.PinPhraseTokenLifespan), True, "SaveUser")

                                Log.AddText(String.Format("myXMLblob Modified: {0}", myXMLblob.Modified), True, "SaveUser")

                                'set if something has changed
                                If myXMLblob.Modified Then
                                    'Update LDAP
                                    Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                                    If user.ExternalUser Then
                                        SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), myXMLblob.GetXMLdataEncrypted, LDAPdataType.PinPhraseUserProtected)
                                    Else
                                        SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), myXMLblob.GetXMLdataEncrypted, LDAPdataType.PinPhraseUserProtected)
                                    End If

                                    modified = True
                                    Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                                End If

                            Catch ex As Exception

                                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save protected Phrase user settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Warning, 2825, user.AccountSid)

                                Log.AddText(String.Format("Unable to save protected PINphrase user settings for user account {0}.", user), True, "SaveUser")
                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                            End Try

                            Try
                                Dim myXMLblob As XmlBlobPinPassUserProtected
                                Try
                                    Log.AddText("Create new XMLblob from existing data", True, "SaveUser")
                                    ' Parsed from rtrn7. A failure assigning the PIN, its
                                    ' must-change flag, OTP length, the AD-password flag or
                                    ' lifespan abandons this section, whereas last logins and
                                    ' token buffer failures are only logged.
                                    myXMLblob = New XmlBlobPinPassUserProtected(rtrn7, _keys)
                                    If Not myXMLblob.Modified Then myXMLblob.Modified = forceModified
                                Catch ex As Exception

                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                    Log.AddText("Create new XMLblob from blank object", True, "SaveUser")
                                    myXMLblob = New XmlBlobPinPassUserProtected(String.Empty, _keys)
                                End Try

                                'PinPass PIN
                                myXMLblob.PinPassPIN = user.PinPassPIN

                                Log.AddTextLength("XML PinPassPIN set to: {0} characters", myXMLblob.PinPassPIN, True)

                                'PinPass Last Logins
                                Try
                                    myXMLblob.PinPassLastLogins = user.PinPassLastLogins
                                    Log.AddText("XML PinPassLastLogins set to: {0} entries", myXMLblob.PinPassLastLogins, True, "SaveUser")
                                Catch ex As Exception

                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                End Try

                                'PinPass PIN Must Change
                                myXMLblob.PinPassPINMustChange = user.PinPassPINMustChange

                                Log.AddText(String.Format("XML PinPassPINMustChange set to: {0}", myXMLblob.PinPassPINMustChange), True, "SaveUser")

                                'PinPass OTP Length
                                myXMLblob.PinPassOTPLength = user.PinPassOTPLength

                                Log.AddText(String.Format("XML PinPassOTPLength set to: {0}", myXMLblob.PinPassOTPLength), True, "SaveUser")

                                'PinPass PinPassPINisADpassword
                                myXMLblob.PinPassPINisADpassword = user.PinPassPINisADpassword

                                Log.AddText(String.Format("XML PinPassPINisADpassword set to: {0}", myXMLblob.PinPassPINisADpassword), True, "SaveUser")

                                'PinPass Token Buffer
                                Try
                                    myXMLblob.PinPassTokenBuffer = user.PinPassTokenBuffer
                                    Log.AddText("XML PinPassTokenBuffer set to: {0} entries", myXMLblob.PinPassTokenBuffer, True, "SaveUser")
                                Catch ex As Exception
                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                                End Try

                                'PinPass Token Buffer lifespan
                                myXMLblob.PinPassTokenLifespan = user.PinPassTokenLifespan
                                Log.AddText(String.Format("XML PinPassTokenLifespan set to: {0}", myXMLblob.PinPassTokenLifespan), True, "SaveUser")

                                Log.AddText(String.Format("myXMLblob Modified: {0}", myXMLblob.Modified), True, "SaveUser")

                                'set if something has changed
                                If myXMLblob.Modified Then
                                    'Update LDAP
                                    Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                                    If user.ExternalUser Then
                                        SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), myXMLblob.GetXMLdataEncrypted, LDAPdataType.PinPassUserProtected)
                                    Else
                                        SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), myXMLblob.GetXMLdataEncrypted, LDAPdataType.PinPassUserProtected)
                                    End If

                                    modified = True
                                    Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                                End If

                            Catch ex As Exception

                                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save protected One Time Code user settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Warning, 2827, user.AccountSid)

                                Log.AddText(String.Format("Unable to save protected PINpass user settings for user account {0}.", user), True, "SaveUser")
                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                            End Try

                            Try
                                Dim myXMLblob As XmlBlobYubiKeyOtpUserProtected
                                Try
                                    Log.AddText("Create new XMLblob from existing data", True, "SaveUser")
                                    ' Parsed from rtrn8 under its own tag type; the PIN, its
                                    ' flags, last logins and provisioned state are copied from the
                                    ' user before the Modified check.
                                    myXMLblob = New XmlBlobYubiKeyOtpUserProtected(rtrn8, _keys)
                                    If Not myXMLblob.Modified Then myXMLblob.Modified = forceModified
                                Catch ex As Exception

                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                    Log.AddText("Create new XMLblob from blank object", True, "SaveUser")
                                    myXMLblob = New XmlBlobYubiKeyOtpUserProtected(String.Empty, _keys)
                                End Try

                                'YubiKey OTP PIN
                                myXMLblob.YubiKeyOtpPin = user.YubiKeyOtpPin

                                Log.AddTextLength("XML YubiKeyOtpPin set to: {0} characters", myXMLblob.YubiKeyOtpPin, True)

                                'YubiKey OTP PIN Is AD Password
                                myXMLblob.YubiKeyOtpPinIsAdPassword = user.YubiKeyOtpPinIsAdPassword

                                Log.AddText(String.Format("XML YubiKeyOtpPinIsAdPassword set to: {0}", myXMLblob.YubiKeyOtpPinIsAdPassword), True, "SaveUser")

                                'YubiKey OTP Must Change PIN
                                myXMLblob.YubiKeyOtpPinMustChange = user.YubiKeyOtpPinMustChange

                                Log.AddText(String.Format("XML YubiKeyOtpPinMustChange set to: {0}", myXMLblob.YubiKeyOtpPinMustChange), True, "SaveUser")

                                'YubiKeyOtp Last Logins
                                Try
                                    myXMLblob.YubiKeyOtpLastLogins = user.YubiKeyOtpLastLogins
                                    Log.AddText("XML YubiKeyOtpLastLogins set to: {0} entries", myXMLblob.YubiKeyOtpLastLogins, True, "SaveUser")
                                Catch ex As Exception

                                    Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                                End Try

                                'YubiKey OTP Provisioned
                                myXMLblob.YubiKeyOtpProvisioned = user.YubiKeyOtpProvisioned

                                Log.AddText(String.Format("XML YubiKeyOtpProvisioned set to: {0}", myXMLblob.YubiKeyOtpProvisioned), True, "SaveUser")

                                Log.AddText(String.Format("myXMLblob Modified: {0}", myXMLblob.Modified), True, "SaveUser")

                                'set if something has changed
                                If myXMLblob.Modified Then
                                    'Update LDAP
                                    Log.AddText("Calling UpdateDataInAttribute", True, "SaveUser")
                                    If user.ExternalUser Then
                                        SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXmlExternal), myXMLblob.GetXMLdataEncrypted, LDAPdataType.YubiKeyOtpUserProtected)
                                    Else
                                        SetDataInAttribute(user.DirectoryEntry.Properties(CustomLDAPAttributeXml), myXMLblob.GetXMLdataEncrypted, LDAPdataType.YubiKeyOtpUserProtected)
                                    End If

                                    modified = True
                                    Log.AddText(String.Format("Modified set to: {0}", modified), True, "SaveUser")
                                End If

                            Catch ex As Exception

                                ' This is the last blob section; its failure is a warning with its
                                ' own event number, and the commit decision below still follows.
                                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save protected YubiKey OTP user settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Warning, 2849, user.AccountSid)

                                Log.AddText(String.Format("Unable to save protected YubiKey OTP user settings for user account {0}.", user), True, "SaveUser")
                                Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")

                            End Try
                        End If

                    End If

                End If

                Log.AddText(String.Format("Modified: {0}", modified), True, "SaveUser")

                ' Everything staged above, plain attributes and blob sections alike, is written by
                ' this one CommitChanges call. When modified is False the entry is left as it was
                ' and no event is written.
                If modified Then
                    'Update user object
                    Try
                        Log.AddText("Committing changes", True, "SaveUser")
                        user.DirectoryEntry.CommitChanges()
                        Log.AddText("Changes committied", True, "SaveUser")

                        EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("The user account {0} has been successfully updated.", user), EventLogEntryType.Information, 1800, user.AccountSid, New EventData)
                    Catch ex As Exception

                        ' Unlike the per-section failures above, a commit failure is logged as an
                        ' error event and rethrown as ApplicationException carrying the original
                        ' message after a CR LF, so it reaches the caller.
                        EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("An error occurred saving settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message), EventLogEntryType.Error, 3806, user.AccountSid, New EventData)

                        Log.AddText(String.Format("Error: {0}", ex), True, "SaveUser")
                        Log.AddText("Throwing ApplicationException", True, "SaveUser")

                        Throw New ApplicationException(String.Format("An error occurred saving settings for user account {0}.{1}{2}", user, Chr(13) & Chr(10), ex.Message))
                    End Try
                End If
            Else
                ' Reached when ExistsAD is False: nothing is staged or committed, and the caller
                ' gets an ApplicationException telling it to load or create the account first.
                EventLog.WriteEntry(EventLogs.FenrirexAD, String.Format("Unable to save settings for user account {0} as the directory entry does not exist.{1}Load an existing user account or create a new user account before attempting to save settings.", user, Chr(13) & Chr(10)), EventLogEntryType.Error, 3807, user.AccountSid)
                Log.AddText(String.Format("Unable to save settings for user account {0} as the directory entry does not exist. Throwing ApplicationException.", user), True, "SaveUser")
                Throw New ApplicationException(String.Format("Unable to save settings for user account {0} as the directory entry does not exist.{1}Load an existing user account or create a new user account before attempting to save settings.", user, Chr(13) & Chr(10)))
            End If
        Else
            ' Neither user.Modified nor forceModified was set, so the method returns normally
            ' without reading or writing the directory entry.
            Log.AddText(String.Format("No changes have been made for user account {0} so no changes have been committed to Active Directory.", user), True, "SaveUser")
        End If

    End Sub

End Class
