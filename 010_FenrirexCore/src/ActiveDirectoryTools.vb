Imports System.DirectoryServices
Imports System.DirectoryServices.ActiveDirectory
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Net.NetworkInformation

Public Class ActiveDirectoryTools
    ' Private for internal use only
    Private Shared ReadOnly _lock As New Object()

    Public Shared Function ParseLdapFilterString(filterDN As String) As String
        ' Backslash must be escaped first, or the "\" in the later escapes would be escaped
        ' again. Example: "a(b)*" becomes "a\28b\29\2A".
        Return filterDN.Replace("\", "\5C").Replace("*", "\2A").Replace("(", "\28").Replace(")", "\29")
    End Function

    ''' <summary>
    ''' Retrieve Group DirectoryEntry from Local SAM using it's SID.
    ''' </summary>
    ''' <param name="sid">SID of the Group to return DirectoryEntry for.</param>
    ''' <returns>DirectoryEntry for the selected Group (group)</returns>
    Public Shared Function GetGroupDirectoryEntryFromLocalSAM(sid As String) As DirectoryEntry
        'find names
        Dim name As String = DirectCast(New SecurityIdentifier(sid).Translate(GetType(NTAccount)), NTAccount).Value
        ' The translated name may carry a "DOMAIN\" prefix, which the called method drops.
        Return GetDirectoryEntryFromLocalSAM(name, "group")
    End Function

    ''' <summary>
    ''' Retrieve DirectoryEntry for SAM account from Local SAM. This is a workaround for bug in System.DirectoryServices that causes "Access is denied" exception
    ''' when passing invalid credentials from searching. It's also faster as Find method doesn't generate ADSI exceptions from LDAP to be handled.
    ''' </summary>
    ''' <param name="groupName">Account Name</param>
    ''' <param name="schemaClassName">Account class name (user or group)</param>
    ''' <returns>Account DirectoryEntry</returns>
    Public Shared Function GetDirectoryEntryFromLocalSAM(groupName As String, schemaClassName As String) As DirectoryEntry
        Dim de As DirectoryEntry
        ' Every SAM and directory read in this class takes this one shared lock, so only one
        ' runs at a time.
        SyncLock _lock
            de = New DirectoryEntry(String.Format("WinNT://{0},computer", GetComputerNetBiosName))
            Using de
                If groupName.Contains("\") Then
                    ' Only the text after the first backslash is used. Example:
                    ' "BUILTIN\Administrators" looks up "Administrators".
                    Return de.Children.Find(groupName.Split("\")(1), schemaClassName)
                End If

                Return de.Children.Find(groupName, schemaClassName)
            End Using
        End SyncLock
    End Function

    ''' <summary>
    ''' A path with its prefix removed, without its server part: the text after the first "/", or
    ''' the whole text when it names no server. A slash escaped in a name ("\/") ends no server part.
    ''' </summary>
    Public Shared Function RemoveServerFromPath(path As String) As String
        Dim slashIndex As Integer = path.IndexOf("/"c)
        If slashIndex > 0 AndAlso path(slashIndex - 1) <> "\"c Then Return path.Substring(slashIndex + 1)
        Return path
    End Function

    ''' <summary>
    ''' Removes the server's DNS path from the LDAP path, to keep things clean for comparisons
    ''' </summary>
    ''' <param name="LDAPPath">Active Directory Path</param>
    ''' <returns>If successful returns the path without the DNS information.</returns>
    Public Shared Function RemoveDNSFromLDAPPath(LDAPPath As String) As String
        Dim strServerDNS As String

        ' Get the DNS information from the LDAP path
        If (Not LDAPPath Is Nothing) AndAlso LDAPPath.Contains(".") Then

            ' Remove first, to avoid possible dupes.
            If LDAPPath.Contains("LDAP://") Then
                strServerDNS = LDAPPath.Replace("LDAP://", "")
                strServerDNS = RemoveServerFromPath(strServerDNS)
                strServerDNS = "LDAP://" & strServerDNS

            ElseIf LDAPPath.Contains("GC://") Then
                strServerDNS = LDAPPath.Replace("GC://", "")
                strServerDNS = RemoveServerFromPath(strServerDNS)

                strServerDNS = "GC://" & strServerDNS
            Else
                ' Only a dotted path with neither prefix throws.
                Throw New ApplicationException("No ""LDAP://"" or ""GC://"" entry was found in the LDAP path provided (" & LDAPPath & ").")
            End If

        Else
            strServerDNS = LDAPPath
        End If

        Return strServerDNS

    End Function
    ''' <summary>
    ''' Get DNS from the LDAP path
    ''' </summary>
    ''' <param name="LDAPPath">Active Directory Path</param>
    ''' <returns>If successful returns only the DNS section of the path.</returns>
    Public Shared Function GetDNSinfoFromLDAPpath(LDAPPath As String) As String

        Dim strServerDNS As String

        ' Get the DNS information from the LDAP path
        If LDAPPath.Contains("LDAP://") Or LDAPPath.Contains("GC://") Then

            ' With no dot in the path, the result is an empty string.
            strServerDNS = String.Empty

            ' Check to see if there is a . in the path (implying domain info).
            ' Note, this could be problematic with child OU entries
            If LDAPPath.Contains(".") Then

                strServerDNS = LDAPPath.Replace("LDAP://", "")
                strServerDNS = strServerDNS.Replace("GC://", "")
                If strServerDNS.Contains("/") Then
                    strServerDNS = strServerDNS.Split("/")(0)
                End If
            End If

            Return strServerDNS.ToLower
        Else
            Throw New ApplicationException("No ""LDAP://"" or ""GC://"" entry was found in the LDAP path provided: " & LDAPPath)
        End If

    End Function
    ''' <summary>
    ''' Get the Domain info from the LDAP path
    ''' </summary>
    ''' <param name="LDAPPath">Active Directory Path</param>
    ''' <returns>If successful returns the LDAP domain path (DC=...,DC=...).</returns>
    Public Shared Function GetLdapDomainFromLDAPPath(LDAPPath As String) As String
        Dim tmpLDAP = GetDistinguishedNameFromLDAPPath(LDAPPath)
        ' IndexOf is case-sensitive. If "DC=" is absent it returns -1 and Substring throws
        ' ArgumentOutOfRangeException.
        Return tmpLDAP.Substring(tmpLDAP.IndexOf("DC="))
    End Function
    ''' <summary>
    ''' Remove the DNS info from the LDAP path
    ''' </summary>
    ''' <param name="LDAPPath">Active Directory Path</param>
    ''' <returns>If successful returns only the LDAP domain path (not just domain).</returns>
    Public Shared Function GetDistinguishedNameFromLDAPPath(LDAPPath As String) As String

        Dim strServerDN As String

        ' Get the DNS information from the LDAP path
        If LDAPPath.Contains("LDAP://") Or LDAPPath.Contains("GC://") Then

            strServerDN = String.Empty

            strServerDN = LDAPPath.Replace("LDAP://", "")
            strServerDN = strServerDN.Replace("GC://", "")
            strServerDN = RemoveServerFromPath(strServerDN)

            Return strServerDN
        Else
            Throw New ApplicationException("No ""LDAP://"" or ""GC://"" entry was found in the LDAP path provided: " & LDAPPath)
        End If

    End Function
    ''' <summary>
    ''' Get the Naming Context (Exclude DNS section of the path) from the LDAP path
    ''' </summary>
    ''' <param name="LDAPPath">Active Directory Path</param>
    ''' <returns>If successful returns only the naming context path.</returns>
    Public Shared Function GetDomainNamingContextFromLDAPpath(LDAPPath As String) As String
        Dim strDomainNamingContext As String

        ' Get the DN information from the LDAP path (removes DNS info)
        If LDAPPath.Contains("DC=") Then
            strDomainNamingContext = String.Empty
            ' InStr is 1-based, hence the -1. Example: "CN=x,OU=y,DC=corp,DC=local" gives
            ' "DC=corp,DC=local".
            strDomainNamingContext = LDAPPath.Substring(InStr(LDAPPath, "DC=", CompareMethod.Text) - 1)

            Return strDomainNamingContext
        Else
            Throw New ApplicationException($"No ""DC="" entry was found in the distinguishedName provided ({LDAPPath}).")
        End If

    End Function

    ''' <summary>
    ''' Get the primary domain info from the LDAP path
    ''' </summary>
    ''' <param name="LDAPPath">Active Directory Path</param>
    ''' <returns>If successful returns only the primary domain information (x.y.z)</returns>
    Public Shared Function GetDNSdomainFromLDAPpath(LDAPPath As String) As String

        Dim strDomainDNS As String

        ' Get the DN information from the LDAP path (removes DNS info)
        If LDAPPath.Contains("DC=") Then

            strDomainDNS = String.Empty
            strDomainDNS = LDAPPath.Substring(InStr(LDAPPath, "DC=", CompareMethod.Text) - 1)

            'in case we get a DC=int... pattern in sub domains, we need to check to strip only the first instance of DC=.
            strDomainDNS = strDomainDNS.Replace(",DC=", ".")
            strDomainDNS = strDomainDNS.Replace("DC=", "")
            Return strDomainDNS.ToLower

        Else
            Throw New ApplicationException($"No ""DC="" entry was found in the distinguishedName provided ({LDAPPath}).")
        End If

    End Function

    ''' <summary>
    ''' Get the primary domain info from the LDAP path
    ''' </summary>
    ''' <param name="LDAPPath">Active Directory Path</param>
    ''' <returns>If successful returns only the primary domain information (x.y.z)</returns>
    Public Shared Function GetRealmNameFromLDAPpath(LDAPPath As String) As String

        Dim strRealmName As String

        ' Get the realm name from the LDAP path
        If LDAPPath.Contains($"CN={"Realms"},CN=Fenrirex,CN=System") Then

            strRealmName = String.Empty
            ' A path that does not exist yields an empty realm name.
            If DirectoryEntry.Exists(LDAPPath) Then
                Using de As New DirectoryEntry(LDAPPath)

                    ' For a person the realm is the parent container. Any other entry is taken to
                    ' be the realm itself.
                    If de.SchemaClassName = "person" Then
                        Using parentEntry As DirectoryEntry = de.Parent
                            strRealmName = parentEntry.Name.Replace("CN=", "")
                        End Using
                    Else
                        strRealmName = de.Name.Replace("CN=", "")
                    End If
                End Using

            End If

            Return strRealmName
        Else
            Throw New ApplicationException($"No ""CN={"Realms"}"" entry was found in the distinguishedName provided ({LDAPPath}).")
        End If

    End Function

    ''' <summary>
    ''' Pass a fully distinguished object name (Cn Cn Dc Dc) and get back a FQDN name from it
    ''' </summary>
    ''' <param name="distinguishedName">Active Directory Distinguished Name (CN=, OU=, DC=, DC=)</param>
    ''' <returns>Fully Qualified Domain Name</returns>
    Public Shared Function GetFQDNFromDN(distinguishedName As String) As String

        Dim strFQDN As String
        Dim isDC As Boolean

        If distinguishedName.Contains("DC=") Then

            strFQDN = String.Empty

            ' Split up the DN into an array for processing
            Dim arrDNs() As String = distinguishedName.Split(",")
            ' Only the first CN= part is kept, followed by every DC= part. OU parts are
            ' dropped. Example: "CN=srv1,OU=Servers,DC=corp,DC=local" gives "srv1.corp.local".
            For Each Part As String In arrDNs
                ' Remove the prefix
                If Not isDC AndAlso Part.Substring(0, 3).ToUpper = "CN=" Then
                    strFQDN &= Part.Split("=")(1) & "."
                    isDC = True
                End If

                ' Remove the prefix
                If Part.Substring(0, 3).ToUpper = "DC=" Then
                    strFQDN &= Part.Split("=")(1) & "."
                End If
            Next

            ' Remove trailing "."
            strFQDN = strFQDN.Substring(0, strFQDN.Length - 1)

            Return strFQDN.ToLower

        Else
            Throw New ApplicationException("No ""DC="" entry was found in the distinguishedName provided (" & distinguishedName & ").")
        End If

    End Function


    ''' <summary>
    ''' Check if the LDAP path contains a server DNS
    ''' </summary>
    ''' <param name="LDAPPath"></param>
    ''' <returns>True if the path contains a period ("."), otherwise false</returns>
    Public Shared Function LDAPpathContainsDNS(LDAPPath As String) As Boolean
        ' Any dot counts, including one inside a CN or OU value.
        Return LDAPPath.Contains(".")
    End Function
    ''' <summary>
    ''' Take in a relative path to a domain and add in the server DNS.
    ''' </summary>
    ''' <param name="ServerDNS">Fully Qualified Server DNS.</param>
    ''' <param name="LDAPPath">Relative LDAP path without a DNS entry.</param>
    ''' <returns>Fully Qualified LDAP path with server DNS.</returns>
    Public Shared Function AddServerDNStoLDAPpath(ServerDNS As String, LDAPPath As String) As String
        ' Check if server DNS was passed in
        If String.IsNullOrEmpty(ServerDNS) Then
            Return LDAPPath
        End If

        ' Check if DNS is already in the LDAP Path
        If LDAPPath.Contains("://") Then
            Return LDAPPath.Replace("://", $"://{ServerDNS}/")
        End If

        ' No Server DNS entry exists, so check if it's a relative path entry
        If UCase(Left(LDAPPath, 3)) = "CN=" Then
            Return $"LDAP://{ServerDNS}/{LDAPPath}"
        End If

        Return LDAPPath
    End Function

    ''' <summary>
    ''' Common method of returning a DistinguishedName from a DNS domain. (Or at least the domain DN). Only works on the primary domain.
    ''' </summary>
    ''' <param name="DNSdomain">Domain name DNS</param>
    ''' <returns>Returns the common format of the Distinguished Name AD entries. (Missing the DistinguishedName prefix)</returns>
    Public Shared Function GetDistinguishedNameFromDNSdomain(DNSdomain As String) As String
        ' Example: "corp.local" gives "DC=corp,DC=local". An empty domain gives "DC=".
        Dim result = DNSdomain.Replace(".", ",DC=")
        Return $"DC={result}"
    End Function

    ''' <summary>
    ''' Retrieve all of the schema items that could possibly be configured for a user. This includes both mandatory and
    ''' optional properties.
    ''' </summary>
    ''' <returns>An collection of LDAP properties related to the user classes</returns>
    Public Shared Function GetUserLDAPAttributes() As String()

        Dim arrList As New List(Of String)

        ' Any failure, such as no reachable domain, is swallowed. The names gathered so far,
        ' possibly none, are still returned.
        Try

            Using schema = ActiveDirectorySchema.GetCurrentSchema()

                Using adClass = schema.FindClass("User")

                    ' Loop through all of the mandatory properties
                    For Each prop As Object In adClass.MandatoryProperties
                        Dim adProp = CType(prop, ActiveDirectorySchemaProperty)
                        arrList.Add(adProp.Name)
                    Next

                    ' Loop through all of the optional properties
                    For Each prop As Object In adClass.OptionalProperties
                        Dim adProp = CType(prop, ActiveDirectorySchemaProperty)
                        arrList.Add(adProp.Name)
                    Next

                End Using

            End Using

        Catch ex As Exception

        End Try

        ' Sort the items
        arrList.Sort()

        Return arrList.ToArray

    End Function

    ''' <summary>
    ''' Used to convert the GUID that's stored in AD into a string formatted to be used in an LDAP search filter
    ''' </summary>
    ''' <param name="guid">GUID object</param>
    ''' <returns>A string of the LDAP Search Filter for the GUID submitted.</returns>
    Public Shared Function GetLDAPFilterStringFromGUID(guid As Guid) As String

        ' ToByteArray gives the byte order of the binary GUID value, so the filter matches the
        ' stored attribute rather than the usual text form. Each of the 16 bytes becomes
        ' "\XX", 48 characters in all.
        Dim arrGuid() As Byte = guid.ToByteArray
        Dim strFilter As New StringBuilder

        For iLoop As Integer = 0 To arrGuid.Length - 1
            strFilter.AppendFormat("\{0}", arrGuid(iLoop).ToString("X2"))
        Next

        Return strFilter.ToString

    End Function

    Public Shared Function GetNTAccountNameFromSID(ByVal SID As String) As String
        Dim result As String = String.Empty

        Try
            Dim objSID As SecurityIdentifier = New SecurityIdentifier(SID)
            Dim objUser As NTAccount = objSID.Translate(GetType(NTAccount))
            result = objUser.Value

        Catch ex As Exception
            ' Any failure, including a SID that cannot be mapped, surfaces as
            ' ApplicationException. Only the inner message is kept.
            Throw New ApplicationException("Error resolving SID to Account Name: " & ex.Message)

        End Try
        Return result
    End Function

    Public Shared Function GetSIDfromLDAPString(LDAPSDDLSID As String) As SecurityIdentifier
        Dim SID As String = String.Empty

        ' Find the SID string. If you run into "CN=S", the LDAP query has already been parsed into an AD entry
        If LDAPSDDLSID.Contains("CN=S") Then
            ' Scrub the SID out
            Dim pos As Integer
            pos = InStr(LDAPSDDLSID, "CN=S", CompareMethod.Text)
            ' InStr is 1-based, so removing pos + 2 characters strips everything up to and
            ' including "CN=". Example: "CN=S-1-5-32-544,CN=ForeignSecurityPrincipals,DC=corp"
            ' gives "S-1-5-32-544".
            SID = LDAPSDDLSID.Remove(0, pos + 2)
            SID = SID.Split(",")(0)
        Else
            'Pre-Server 2012 format
            SID = LDAPSDDLSID.Replace("LDAP://<SID=", "")
            SID = SID.Replace(">", "")
        End If

        ' Throws if the text left over is not a valid SID string.
        Return New SecurityIdentifier(SID)
    End Function

    ''' <summary>
    ''' Converts an array of bytes into a string formatted to be used for an LDAP search of a SID.
    ''' </summary>
    ''' <param name="sidBytes"></param>
    ''' <returns></returns>
    Public Shared Function ConvertByteToStringSid(ByVal sidBytes As Byte()) As String

        Dim result As String

        Dim strSid = New StringBuilder()
        strSid.Append("S-")

        Try
            ' Add SID revision.
            strSid.Append(sidBytes(0).ToString())
            ' Bytes 2 to 7 are the SID authority value.
            If sidBytes(2) <> 0 OrElse sidBytes(3) <> 0 Then
                Dim strAuth As String = String.Format("0x{0:x2}{1:x2}{2:x2}{3:x2}{4:x2}{5:x2}", CShort(sidBytes(2)), CShort(sidBytes(3)), CShort(sidBytes(4)), CShort(sidBytes(5)), CShort(sidBytes(6)), CShort(sidBytes(7)))

                strSid.Append("-")
                strSid.Append(strAuth)
            Else

                Dim authority As Long = CLng(sidBytes(7)) + (CLng(sidBytes(6)) << 8) + (CLng(sidBytes(5)) << 16) + (CLng(sidBytes(4)) << 24)
                strSid.Append("-")
                strSid.Append(authority.ToString())
            End If

            ' Byte 1 holds the number of subauthorities.
            Dim dwSubAuthorities As Integer = Convert.ToInt32(sidBytes(1))
            Dim dwSidIndex As Integer = 0

            ' Add SID subauthorities.
            Dim i As Integer = 0
            Dim imax As Integer = dwSubAuthorities - 1
            While i <= imax
                ' Each subauthority takes four bytes from offset 8: i = 0 reads bytes 8-11,
                ' and i = 1 reads bytes 12-15.
                dwSidIndex = 8 + (i * 4)
                ' 32-bit subauthority.
                Dim subAuthority As UInteger = CUInt(BitConverter.ToUInt32(sidBytes, dwSidIndex))

                strSid.Append("-")
                strSid.Append(subAuthority.ToString())
                i += 1
            End While

        Catch ex As Exception
            ' Any exception, such as an array too short for the counts it holds, gives an
            ' empty string rather than a partial SID.
            Return String.Empty

        End Try

        result = strSid.ToString
        Return result

    End Function

    Public Shared Function GetMembersOfSAMGroup(GroupName As String) As String()
        Dim retVal As New List(Of String)
        SyncLock _lock
            ' Connect to local SAM
            Using deLocalSAM As New DirectoryEntry("WinNT://./" & GroupName & ",group")
                ' Loop through all of the members
                For Each objMember As Object In DirectCast(deLocalSAM.Invoke("Members"), System.Collections.IEnumerable)
                    Using deMember As New DirectoryEntry(objMember)
                        ' Only each member's Name is returned, without any domain part.
                        retVal.Add(deMember.Name)
                    End Using
                Next
            End Using
        End SyncLock
        Return retVal.ToArray
    End Function

    Public Shared Function GetEmailAddressesFromDistinguishedName(dn As String, domainControllerName As String) As String()
        Dim retVal As New List(Of String)
        Dim strServerDN As String = $"LDAP://{domainControllerName}/{dn}"
        SyncLock _lock
            ' ServerBind binds to the named controller directly. Nothing for user and password
            ' uses the caller's security context.
            Using de As New DirectoryEntry(strServerDN, Nothing, Nothing, AuthenticationTypes.ServerBind)
                If de.Properties("mail").Value IsNot Nothing Then
                    ' "mail" is added first, so it always leads the result.
                    retVal.Add(de.Properties("mail").Value.ToString)
                End If
                If de.Properties("proxyAddresses").Value IsNot Nothing Then
                    For Each strAddress As String In de.Properties("proxyAddresses")
                        If Left(strAddress, 5).ToUpper = "SMTP:" AndAlso Not retVal.Contains(strAddress.Remove(0, 5)) Then
                            retVal.Add(strAddress.Remove(0, 5))
                        End If
                    Next
                End If
            End Using
        End SyncLock
        Return retVal.ToArray
    End Function

    Public Shared Function GetComputerFQDN() As String
        Return Dns.GetHostEntry("localhost").HostName.ToLower
    End Function

    Public Shared Function GetComputerHostName() As String
        Return Dns.GetHostName.ToLower
    End Function

    Public Shared Function GetComputerNetBiosName() As String
        Return Environment.MachineName.ToUpper
    End Function

    Public Shared Function GetComputerDomainDistinguishedName() As String
        Return GetDistinguishedNameFromDNSdomain(GetComputerDnsDomainName)
    End Function

    Public Shared Function GetComputerDnsDomainName() As String
        ' On a machine outside a domain this is empty, so GetComputerDomainDistinguishedName
        ' returns "DC=".
        Return IPGlobalProperties.GetIPGlobalProperties.DomainName.ToLower
    End Function

    ''' <summary>
    ''' Determines if the current server is the Primary Domain Controller Emulator
    ''' </summary>
    ''' <returns>Returns a Tuple Include the Domain Controller, and a Boolean indicating if the current server is the PDC Emulator.</returns>
    Public Shared Function CurrentDomainControllerPdcEmulatorStatus() As Tuple(Of DomainController, Boolean)
        Dim PdcEmulator As DomainController = Nothing
        Dim domainControllers As DomainControllerCollection
        Using currentDomain As Domain = Domain.GetCurrentDomain
            domainControllers = currentDomain.DomainControllers
        End Using

        For Each dc As DomainController In domainControllers
            ' If several controllers report the PDC role, the last one is kept.
            If dc.Roles.Contains(ActiveDirectoryRole.PdcRole) Then PdcEmulator = dc
        Next

        For Each dc As DomainController In domainControllers
            If dc IsNot PdcEmulator Then dc.Dispose()
        Next

        If PdcEmulator Is Nothing Then
            ' When no PDC emulator is found, the result is (Nothing, False).
            Return Tuple.Create(PdcEmulator, False)
        End If

        ' Compares the controller's name with the local host entry's name, ignoring case.
        Dim IsCurrentPDC = String.Equals(PdcEmulator.Name, GetComputerFQDN, StringComparison.OrdinalIgnoreCase)

        Return Tuple.Create(PdcEmulator, IsCurrentPDC)
    End Function

End Class
