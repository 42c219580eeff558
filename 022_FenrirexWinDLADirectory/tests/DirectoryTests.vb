Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' The agent's policy, its cache key (under every offline cache), and the
''' readers of the directory's blobs and of the server's answers that the service's jobs rest on.
''' </summary>
<Collection("Agent")>
Public Class DirectoryTests

    ''' <summary>
    ''' The names string mixes padding, an invalid entry, an empty entry and a repeat of the first
    ''' name. The expected list keeps only the two distinct valid names, trimmed, in the order they
    ''' first appear.
    ''' </summary>
    <Fact>
    Public Sub PolicyKeepsValidServerNamesOnceAndHandsTheLegacySwitchOn()
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(AgentMachine.PolicyKey)
            key.SetValue("FenrirexServerNames", " srv1.example.com,not a name,,srv1.example.com , srv2.example.com")
            key.SetValue("UseLegacyFenrirexServers", 1)
        End Using
        Dim policy As New DesktopLoginAgentPolicy()

        policy.Load()

        Assert.Equal({"srv1.example.com", "srv2.example.com"}, policy.FenrirexServerNames)
        ' This test writes no port, schedule or refresh time, so these three asserts pin the
        ' values Load yields for settings the policy key does not carry: 14443, 24 and 90 minutes.
        Assert.Equal(14443, policy.FenrirexServerPort)
        Assert.Equal(24, policy.OfflineADsyncSchedule)
        Assert.Equal(TimeSpan.FromMinutes(90), policy.GroupPolicyRefreshTime)
        ' The conversion to the server manager's policy must carry the same name list and turn the
        ' integer 1 written under UseLegacyFenrirexServers into True.
        Dim serverPolicy = policy.ToAuthenticationServerManagerPolicy()
        Assert.Equal(policy.FenrirexServerNames, serverPolicy.FenrirexServerNames)
        Assert.True(serverPolicy.UseLegacyFenrirexServers)
    End Sub

    <Fact>
    Public Sub APolicyLoadedAgainUnchangedReportsNoChange()
        Dim policy As New DesktopLoginAgentPolicy()
        policy.Load()

        ' The second Load reads a key that has not changed since the first, so PolicyChanged has
        ' to reflect a difference from the previous load, not merely the fact that Load ran.
        policy.Load()

        Assert.False(policy.PolicyChanged)
    End Sub

    <Fact>
    Public Sub AValidLoginIsRecordedForAUserWithNoneBefore()
        Dim user As New DLAUser("FENRIREX
obody")

        ' The user starts with no recorded logins, so afterwards the list holds exactly the one
        ' value recorded here.
        user.RecordValidLogin("202401010000abcd")

        Assert.Equal({"202401010000abcd"}, user.LastLogins)
    End Sub

    <Fact>
    Public Sub TheCacheKeyIsKeptEncryptedUnderTheAgentCertificate()
        Dim key = Common.GetCacheKey()

        Assert.Equal(32, key.Length)
        ' The registry holds only the encrypted form of the key, under CacheKeyCypher. Decrypting
        ' it with the certificate the fixture created, found by its friendly name, must give back
        ' the very key GetCacheKey returned.
        Dim cypher = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Fenrirex\WinDLA").GetValue("CacheKeyCypher").ToString()
        Using crypto As New AsymmetricCrypto()
            crypto.FromFriendlyName(Common.DesktopLogonAgentCertFriendlyName)
            Assert.Equal(key, crypto.DecryptString(cypher))
        End Using
    End Sub

    <Fact>
    Public Sub TheTaggedBlobIsTakenFromTheAttributeValues()
        ' The first value also begins with FenrirexCoreUser, so a CoreUser lookup has to match the
        ' whole type name followed by the colon. Of the two CoreUser values only the first is
        ' returned, and a type with no value gives an empty string.
        Dim values = {"FenrirexCoreUserProtected:secret", "FenrirexCoreUser:<FenrirexLDAP/>", "FenrirexCoreUser:later"}

        Assert.Equal("<FenrirexLDAP/>", Common.GetDataInAttributeTag(values, LDAPdataType.CoreUser))
        Assert.Equal("secret", Common.GetDataInAttributeTag(values, LDAPdataType.CoreUserProtected))
        Assert.Equal("", Common.GetDataInAttributeTag(values, LDAPdataType.PinGridUser))
    End Sub

    <Fact>
    Public Sub AUserWhosePinPhraseBlobRequiresTwoFactorIsLoadedSo()
        ' This test needs a live directory: FENRIREX_AD_DOMAIN holds its DNS name, which is turned
        ' into the distinguished name that the LDAP paths below are built on.
        Dim domainDn = ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(Environ("FENRIREX_AD_DOMAIN"))
        Dim path = $"LDAP://CN=phrase2fa-user,CN=Users,{domainDn}"
        ' A user left behind by an earlier run is deleted first, so that Children.Add below does
        ' not meet an existing object.
        If DirectoryServices.DirectoryEntry.Exists(path) Then
            Using existing As New DirectoryServices.DirectoryEntry(path)
                existing.DeleteTree()
            End Using
        End If
        Using users As New DirectoryServices.DirectoryEntry($"LDAP://CN=Users,{domainDn}"), entry = users.Children.Add("CN=phrase2fa-user", "user")
            entry.Properties("sAMAccountName").Value = "phrase2fa-user"
            ' carLicense is multi-valued, and each tagged blob is added as its own value, one per
            ' type prefix.
            entry.Properties("carLicense").Add("FenrirexCoreUser:<FenrirexLDAP><Enabled>True</Enabled></FenrirexLDAP>")
            entry.Properties("carLicense").Add("FenrirexPinPhraseUser:<FenrirexLDAP><PinPhraseRequire2FA>True</PinPhraseRequire2FA></FenrirexLDAP>")
            entry.CommitChanges()
        End Using

        Dim user As New ADUserReadOnly(path, "")
        user.Load(New List(Of String))

        Assert.True(user.Exists)
        Assert.True(user.PinPhraseRequire2FA)
    End Sub

    <Fact>
    Public Sub ServerAnswersAreReadInTheirXmlAndPlainForms()
        ' The server's XML form wraps the number, so "2" reads as InvalidPIN. In the plain form
        ' only the text before the first comma is the code, so "05" reads as AccountExpired
        ' whatever follows. An empty answer gives Unknown, while non-numeric text gives
        ' UnknownError.
        Assert.Equal(RadiusReturnCodes.InvalidPIN, Common.GetReturnCode("<?xml version=""1.0""?><string>2</string>"))
        Assert.Equal(RadiusReturnCodes.AccountExpired, Common.GetReturnCode("05,secret,with,commas"))
        Assert.Equal(RadiusReturnCodes.Unknown, Common.GetReturnCode(""))
        Assert.Equal(RadiusReturnCodes.UnknownError, Common.GetReturnCode("not a code"))
        ' Formatting writes the code as two digits, then a comma, then the text, which is the
        ' plain form read above.
        Assert.Equal("05,pw", Common.FormatReturnString(RadiusReturnCodes.AccountExpired, "pw"))
    End Sub

    ''' <summary>
    ''' Each known pattern-policy message maps to its own code. An empty answer maps to
    ''' DirectorySettingsError, and an unrecognised message such as an access error maps to
    ''' AccountRelatedError.
    ''' </summary>
    <Theory>
    <InlineData("The Pattern policy does not allow the use of sequential straight lines.", ComplexityCheckReturnCodes.BlockSequentialStraightLines)>
    <InlineData("The Pattern policy does not allow the use of single plane.", ComplexityCheckReturnCodes.BlockSinglePlane)>
    <InlineData("The Pattern policy does not allow the use of the same square more than 2 times.", ComplexityCheckReturnCodes.RestrictCellRepeatUsage)>
    <InlineData("The Pattern has been changed successfully.", ComplexityCheckReturnCodes.Succeeded)>
    <InlineData("", ComplexityCheckReturnCodes.DirectorySettingsError)>
    <InlineData("Access is denied.", ComplexityCheckReturnCodes.AccountRelatedError)>
    Public Sub PatternChangeAnswersMapToTheirCodes(answer As String, code As ComplexityCheckReturnCodes)
        Assert.Equal(code, Common.GetComplexityReturnCode(answer))
    End Sub

End Class
