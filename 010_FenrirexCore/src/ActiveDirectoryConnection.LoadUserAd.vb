' Fills a User object from its Active Directory entry, looking the entry up through
' GetUserDirectoryEntry when the user does not already carry one. It first clears Exists,
' LoadedBasic and LoadedProtected. It then copies directory attributes into the user, and most
' reads sit in their own Try so that a missing or unreadable attribute becomes an empty string or
' Nothing instead of stopping the load. External users take their name, UPN and mail from other
' attributes and skip the account-state fields. Other users also get creation, expiry, logon,
' password and enablement data, with dates read through GetDateFromADDS. Every step is written to
' Log under the LoadUserAd tag.
Imports System.Security.Principal
Imports System.IO
Imports System.DirectoryServices
Imports System.IO.File

Partial Public Class ActiveDirectoryConnection
  Inherits AbstractConnection

  ''' <summary>
  ''' Fills the user in place and returns nothing. Callers learn the outcome from ExistsAD and
  ''' LoadedAd, or from an ApplicationException for unknown users.
  ''' </summary>
  Public Overrides Sub LoadUserAd(ByVal user As User)
    Log.AddHeader1("LoadUserAd")
    Log.AddText("Received Values    user object exists: " + (user IsNot Nothing).ToString(), True, "LoadUserAd")

    ' Unknown users are rejected before any lookup or flag change, so their existing state is left
    ' exactly as it was.
    If user.IsUnknown Then
      Log.AddText("Unavailable to process request as the user is unknown.", True, "LoadUserAd")
      Throw New ApplicationException("Unavailable to process request as the user is unknown.")
    End If

    ' A DirectoryEntry already set by the caller is reused, and only a missing one triggers a
    ' lookup.
    If user.DirectoryEntry Is Nothing Then
      Try
        Log.AddText("Get User Directory Entry", True, "LoadUserAd")
        user.DirectoryEntry = GetUserDirectoryEntry(user, "", "")
        Log.AddText("User Directory Entry loaded", True, "LoadUserAd")
      Catch ex As Exception
        Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
        user.DirectoryEntry = Nothing
        Log.AddText("User Directory Entry set to nothing", True, "LoadUserAd")
      End Try
    End If

    user.ExistsAD = (user.DirectoryEntry IsNot Nothing)
    'assume that they won't be found in the Basic Details load then reset in that process.
    user.Exists = False
    ' These loaded flags are cleared whether or not the entry was found, so any later load that
    ' depends on them has to run again.
    user.LoadedBasic = False
    user.LoadedProtected = False
    Log.AddText(String.Format("ExistsAD: {0}", user.ExistsAD), True, "LoadUserAd")
    If user.ExistsAD Then
      ' AccountName is filled only when empty, so a name supplied by the caller wins. This read
      ' has no Try, so an exception here leaves the method with LoadedAd not set.
      If String.IsNullOrEmpty(user.AccountName) Then
        If user.ExternalUser Then
          user.AccountName = user.DirectoryEntry.Properties("cn").Value.ToString()
          Log.AddText(String.Format("Updating AccountName with cn: {0}", user.AccountName), True, "LoadUserAd")
        Else
          user.AccountName = user.DirectoryEntry.Properties("sAMAccountName").Value.ToString()
          Log.AddText(String.Format("Updating AccountName with sAMAccountName: {0}", user.AccountName), True, "LoadUserAd")
        End If
      End If

      ' ManagerDn is filled only when empty and keeps the manager attribute exactly as the
      ' directory returns it, converted to a string.
      If String.IsNullOrEmpty(user.ManagerDn) Then
        Try
          If user.DirectoryEntry.Properties("manager").Value Is Nothing Then
            Log.AddText("Setting ManagerDn as empty", True, "LoadUserAd")
            user.ManagerDn = String.Empty
          Else
            user.ManagerDn = user.DirectoryEntry.Properties("manager").Value.ToString()
            Log.AddText(String.Format("ManagerDn set to: {0}", user.ManagerDn), True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting ManagerDn as empty", True, "LoadUserAd")
          user.ManagerDn = String.Empty
        End Try
      End If

      If String.IsNullOrEmpty(user.AccountGuid) Then
        Try
          If user.DirectoryEntry.Properties("objectGUID").Value Is Nothing Then
            Log.AddText("Setting AccountGuid as empty", True, "LoadUserAd")
            user.AccountGuid = String.Empty
          Else
            ' objectGUID comes back as a byte array. New Guid(bytes) builds the Guid from those
            ' bytes, and ToString gives the hyphenated 36-character form. An array that is not 16
            ' bytes long makes the constructor throw, and the Catch then stores an empty string.
            Dim n As Byte() = DirectCast(user.DirectoryEntry.Properties("objectGUID").Value, Byte())
            user.AccountGuid = New Guid(n).ToString()
            Log.AddText(String.Format("AccountGuid set to: {0}", user.AccountGuid), True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting AccountGuid as empty", True, "LoadUserAd")
          user.AccountGuid = String.Empty
        End Try
      End If

      ' AccountSid is a byte array, so it is tested with Is Nothing rather than IsNullOrEmpty, and
      ' the binary SID is stored unconverted.
      If user.AccountSid Is Nothing Then
        Try
          If user.DirectoryEntry.Properties("objectSid").Value Is Nothing Then
            Log.AddText("Setting objectSid as empty", True, "LoadUserAd")
            user.AccountSid = Nothing
          Else
            user.AccountSid = DirectCast(user.DirectoryEntry.Properties("objectSid").Value, Byte())
            ' String.Join over a byte array writes each byte as a decimal number, so bytes {1, 5,
            ' 0} are logged as "1 5 0".
            Log.AddText(String.Format("AccountSid set to: {0}", String.Join(" ", user.AccountSid)), True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting AccountSid as empty", True, "LoadUserAd")
          user.AccountSid = Nothing
        End Try
      End If

      ' Unlike the fields above, sn and description are read on every call and overwrite whatever
      ' the user already held.
      Try
        If user.DirectoryEntry.Properties("sn").Value Is Nothing Then
          Log.AddText("Setting LastName as empty", True, "LoadUserAd")
          user.LastName = String.Empty
        Else
          user.LastName = user.DirectoryEntry.Properties("sn").Value.ToString()
          Log.AddText(String.Format("LastName set to: {0}", user.LastName), True, "LoadUserAd")
        End If
      Catch ex As Exception
        Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
        Log.AddText("Setting LastName as empty", True, "LoadUserAd")
        user.LastName = String.Empty
      End Try

      Try
        If user.DirectoryEntry.Properties("description").Value Is Nothing Then
          Log.AddText("Setting Description as empty", True, "LoadUserAd")
          user.Description = String.Empty
        Else
          user.Description = user.DirectoryEntry.Properties("description").Value.ToString()
          Log.AddText(String.Format("Description set to: {0}", user.Description), True, "LoadUserAd")
        End If
      Catch ex As Exception
        Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
        Log.AddText("Setting Description as empty", True, "LoadUserAd")
        user.Description = String.Empty
      End Try

      ' External users get MobilePrivate forced to True and take UPN, MailAddress and FirstName
      ' from adminDisplayName, wWWHomePage and displayName. None of the date, logon-hours or
      ' account-control fields in the Else branch are touched for them.
      If user.ExternalUser Then
        user.MobilePrivate = True
        Try
          If user.DirectoryEntry.Properties("adminDisplayName").Value Is Nothing Then
            Log.AddText("Setting UPN as empty", True, "LoadUserAd")
            user.UPN = String.Empty
          Else
            user.UPN = user.DirectoryEntry.Properties("adminDisplayName").Value.ToString()
            Log.AddText(String.Format("UPN set to: {0}", user.UPN), True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting UPN as empty", True, "LoadUserAd")
          user.UPN = String.Empty
        End Try

        Try
          If user.DirectoryEntry.Properties("wWWHomePage").Value Is Nothing Then
            Log.AddText("Setting MailAddress as empty", True, "LoadUserAd")
            user.MailAddress = String.Empty
          Else
            user.MailAddress = user.DirectoryEntry.Properties("wWWHomePage").Value.ToString()
            Log.AddText(String.Format("MailAddress set to: {0}", user.MailAddress), True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting MailAddress as empty", True, "LoadUserAd")
          user.MailAddress = String.Empty
        End Try

        Try
          If user.DirectoryEntry.Properties("displayName").Value Is Nothing Then
            Log.AddText("Setting FirstName as empty", True, "LoadUserAd")
            user.FirstName = String.Empty
          Else
            user.FirstName = user.DirectoryEntry.Properties("displayName").Value.ToString()
            Log.AddText(String.Format("FirstName set to: {0}", user.FirstName), True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting FirstName as empty", True, "LoadUserAd")
          user.FirstName = String.Empty
        End Try
      Else
        ' This read has no Try. When whenCreated is absent, Convert.ToDateTime(Nothing) yields
        ' DateTime.MinValue rather than throwing.
        user.CreatedDateAD = Convert.ToDateTime(user.DirectoryEntry.Properties("whenCreated").Value)
        Log.AddText(String.Format("Updating CreatedDateAD with whenCreated: {0} {1}", user.CreatedDateAD.ToLongDateString(), user.CreatedDateAD.ToLongTimeString()), True, "LoadUserAd")

        ' A MinValue result for accountExpires is stored as DateTime.MaxValue, which lies after
        ' every real date.
        user.AccountExpiresAD = GetDateFromADDS(user, "accountExpires")
        If user.AccountExpiresAD = Date.MinValue Then
          user.AccountExpiresAD = DateTime.MaxValue
        End If

        Log.AddText(String.Format("AccountExpiresAD: {0}", user.AccountExpiresAD), True, "LoadUserAd")

        ' UPN is read from userPrincipalName only when the caller has not already set one.
        If String.IsNullOrEmpty(user.UPN) Then
          Try
            If user.DirectoryEntry.Properties("userPrincipalName").Value Is Nothing Then
              Log.AddText("Setting UPN as empty", True, "LoadUserAd")
              user.UPN = String.Empty
            Else
              user.UPN = user.DirectoryEntry.Properties("userPrincipalName").Value.ToString()
              Log.AddText(String.Format("UPN set to: {0}", user.UPN), True, "LoadUserAd")
            End If
          Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
            Log.AddText("Setting UPN as empty", True, "LoadUserAd")
            user.UPN = String.Empty
          End Try
        End If

        Dim lastLogonInADIntDate As Date = GetDateFromADDS(user, "lastLogon")
        Log.AddText(String.Format("lastLogon: {0}", lastLogonInADIntDate), True, "LoadUserAd")

        'This property is replicated to domain controllers with a latency of up to 14 days. Therefore, the lastLogon attribute should not be used if you need to know the last logon times accurately for all users. Instead, you should use the lastLogonTimestamp attribute.
        Dim lastLogonTimeStampInADIntDate As Date = GetDateFromADDS(user, "lastLogonTimeStamp")
        Log.AddText(String.Format("lastLogonTimeStamp: {0}", lastLogonTimeStampInADIntDate), True, "LoadUserAd")

        ' The later of the two logon dates is kept. If lastLogon reads day 10 and
        ' lastLogonTimeStamp reads day 4, LastLogonAd becomes day 10. On a tie, either value gives
        ' the same result.
        user.LastLogonAd = If((lastLogonInADIntDate >= lastLogonTimeStampInADIntDate), lastLogonInADIntDate, lastLogonTimeStampInADIntDate)

        Try
          If user.DirectoryEntry.Properties("givenName").Value Is Nothing Then
            Log.AddText("Setting FirstName as empty", True, "LoadUserAd")
            user.FirstName = String.Empty
          Else
            user.FirstName = user.DirectoryEntry.Properties("givenName").Value.ToString()
            Log.AddText(String.Format("FirstName set to: {0}", user.FirstName), True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting FirstName as empty", True, "LoadUserAd")
          user.FirstName = String.Empty
        End Try

        Try
          If user.DirectoryEntry.Properties("mobile").Value Is Nothing Then
            Log.AddText("Setting MobileNumber as empty", True, "LoadUserAd")
            user.MobileNumber = String.Empty
          Else
            user.MobileNumber = user.DirectoryEntry.Properties("mobile").Value.ToString()
            Log.AddText(String.Format("MobileNumber set to: {0}", user.MobileNumber), True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting MobileNumber as empty", True, "LoadUserAd")
          user.MobileNumber = String.Empty
        End Try

        Try
          If user.DirectoryEntry.Properties("mail").Value Is Nothing Then
            Log.AddText("Setting MailAddress as empty", True, "LoadUserAd")
            user.MailAddress = String.Empty
          Else
            user.MailAddress = user.DirectoryEntry.Properties("mail").Value.ToString()
            Log.AddText(String.Format("MailAddress set to: {0}", user.MailAddress), True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting MailAddress as empty", True, "LoadUserAd")
          user.MailAddress = String.Empty
        End Try

        ' The name of an extra mail attribute comes from the global settings. When that name is
        ' blank, MailAddress2 is not touched at all and keeps its previous value.
        Dim globalAttribute = Singleton.Instance().GetGlobalSettings().ADEmailAddressCustomAttribute
        If Not String.IsNullOrEmpty(globalAttribute) Then
          Try
            If user.DirectoryEntry.Properties(globalAttribute).Value Is Nothing Then
              Log.AddText("Setting MailAddress2 as empty", True, "LoadUserAd")
              user.MailAddress2 = String.Empty
            Else
              user.MailAddress2 = user.DirectoryEntry.Properties(globalAttribute).Value.ToString()
              Log.AddText(String.Format("MailAddress2 set to: {0}", user.MailAddress2), True, "LoadUserAd")
            End If
          Catch ex As Exception
            Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
            Log.AddText("Setting MailAddress2 as empty", True, "LoadUserAd")
            user.MailAddress2 = String.Empty
          End Try
        End If

        Try
          ' logonHours is kept as the raw byte array from the directory, with no decoding here.
          If user.DirectoryEntry.Properties("logonHours").Value Is Nothing Then
            Log.AddText("Setting LogonHours as Nothing", True, "LoadUserAd")
            user.LogonHours = Nothing
          Else
            user.LogonHours = DirectCast(user.DirectoryEntry.Properties("logonHours").Value, Byte())
            Log.AddText("logonHours have been set", True, "LoadUserAd")
          End If
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting LogonHours as Nothing", True, "LoadUserAd")
          user.LogonHours = Nothing
        End Try

        'Uses the userAccountControl provides the cleanest way of detecting which flags are set.   Other methods examine many different combinations of attributed
        '  http://msdn.microsoft.com/en-us/library/windows/desktop/ms680832%28v=vs.85%29.aspx
        'http://msdn.microsoft.com/en-gb/library/cc245514.aspx
        Try
          ' userAccountControl is a bit field. Bit 2 marks a disabled account and bit 65536 marks
          ' a password that never expires. A value of 514 (512 + 2) gives EnabledAD = False, and
          ' 66048 (65536 + 512) gives EnabledAD = True with PasswordNeverExpiresAD = True. A
          ' missing value converts to 0 and so reads as enabled.
          Dim userFlags = CInt(user.DirectoryEntry.Properties("userAccountControl").Value)
          Log.AddText(String.Format("User Account Control: {0}", userFlags), True, "LoadUserAd")
          user.EnabledAD = Not ((userFlags And 2) = 2)
          Log.AddText(String.Format("EnabledAD set to: {0}", user.EnabledAD), True, "LoadUserAd")
          user.PasswordNeverExpiresAD = ((userFlags And 65536) <> 0)
          Log.AddText(String.Format("PasswordNeverExpiresAD set to: {0}", user.PasswordNeverExpiresAD), True, "LoadUserAd")
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting PasswordNeverExpiresAD as False", True, "LoadUserAd")
          ' On failure only EnabledAD is changed, and PasswordNeverExpiresAD keeps whatever value
          ' the user had before.
          user.EnabledAD = False
        End Try

        Try
          ' Any failure while reading pwdLastSet stores Date.MinValue instead of stopping the
          ' load.
          user.PasswordLastSetAD = GetDateFromADDS(user, "pwdLastSet")
          Log.AddText(String.Format("PasswordLastSetAD set to: {0}", user.PasswordLastSetAD), True, "LoadUserAd")
        Catch ex As Exception
          Log.AddText(String.Format("Error: {0}", ex), True, "LoadUserAd")
          Log.AddText("Setting PasswordLastSetAD to MinValue", True, "LoadUserAd")
          user.PasswordLastSetAD = Date.MinValue
        End Try

        ' This call is not wrapped in a Try, so an exception from GetUserCannotChangePassword
        ' leaves the method before LoadedAd is set.
        user.UserCannotChangePasswordAD = GetUserCannotChangePassword(user)
        Log.AddText(String.Format("UserCannotChangePasswordAD set to: {0}", user.UserCannotChangePasswordAD), True, "LoadUserAd")
      End If

      Log.AddText("LoadedAd = True", True, "LoadUserAd")
      ' LoadedAd is set only here, after every read above has finished. When no entry was found,
      ' the method leaves LoadedAd as it was.
      user.LoadedAd = True
    End If

  End Sub
End Class
