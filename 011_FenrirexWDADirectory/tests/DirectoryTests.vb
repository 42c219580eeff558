Imports Fenrirex.Core
Imports Xunit

''' <summary>The agent's policy, the server's answers and its cache key.</summary>
<Collection("Agent")>
Public Class DirectoryTests

    <Fact>
    Public Sub PolicyKeepsValidServerNamesOnceAndFillsTheDefaults()
        Dim policy As New DesktopLoginAgentPolicy()
        ' CreateSubKey opens the key that the fixture already wrote.
        Dim key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(AgentMachine.PolicyKey)
        ' The fixture's server names are kept so the Finally block can restore them for the other
        ' tests in the collection.
        Dim servers = key.GetValue("FenrirexServerNames")
        ' The test expects this list to be trimmed, with the invalid and empty entries and the
        ' second srv1 dropped, leaving two names in their first order.
        key.SetValue("FenrirexServerNames", " srv1.example.com,not a name,,srv1.example.com , srv2.example.com")
        key.SetValue("DisableWDAOnLAN", 1)
        Try
            policy.Load()
        Finally
            key.SetValue("FenrirexServerNames", servers)
            ' DisableWDAOnLAN is deleted rather than restored, because the fixture never sets it.
            key.DeleteValue("DisableWDAOnLAN")
            key.Close()
        End Try

        Assert.Equal({"srv1.example.com", "srv2.example.com"}, policy.FenrirexServerNames)
        Assert.True(policy.DisableWDAOnLAN)
        ' The policy key has no schedule or refresh value, so 24 and 90 minutes are the defaults
        ' Load is expected to fill in.
        Assert.Equal(24, policy.OfflineADsyncSchedule)
        Assert.Equal(TimeSpan.FromMinutes(90), policy.GroupPolicyRefreshTime)
        ' The converted server policy must carry the same names and port.
        Dim serverPolicy = policy.ToAuthenticationServerManagerPolicy()
        Assert.Equal(policy.FenrirexServerNames, serverPolicy.FenrirexServerNames)
        Assert.Equal(policy.FenrirexServerPort, serverPolicy.FenrirexServerPort)
    End Sub

    <Fact>
    Public Sub APolicyLoadedAgainUnchangedReportsNoChange()
        Dim policy As New DesktopLoginAgentPolicy()
        policy.Load()

        ' The second Load reads an unchanged key, so no change may be reported.
        policy.Load()

        Assert.False(policy.PolicyChanged)
    End Sub

    <Fact>
    Public Sub ServerAnswersAreReadInTheirOldAndNewForms()
        ' The XML form carries the number in a code element, and the newer form puts a two-digit
        ' code before a comma. Empty text maps to NoMatch, and unreadable text maps to
        ' SystemError.
        Assert.Equal(LogonReturnCodes.InvalidPIN, Common.GetReturnCode("<?xml version=""1.0""?><code>2</code>"))
        Assert.Equal(LogonReturnCodes.Succeeded, Common.GetReturnCode("00,secret"))
        Assert.Equal(LogonReturnCodes.NoMatch, Common.GetReturnCode(""))
        Assert.Equal(LogonReturnCodes.SystemError, Common.GetReturnCode("not a code"))
        Assert.Equal(CInt(LogonReturnCodes.UserNotRegistered), CInt(Common.GetPushReturnCode("not a code")))
        ' The expected string writes the code as two digits, 05 for AccountExpired, followed by a
        ' comma and the text.
        Assert.Equal("05,pw", Common.FormatReturnString(LogonReturnCodes.AccountExpired, "pw"))
        Assert.Equal(ComplexityCheckReturnCodes.BlockSinglePlane, Common.GetComplexityReturnCode("The Pattern policy does not allow the use of single plane."))
    End Sub

    <Fact>
    Public Sub TheCacheKeyIsKeptEncryptedUnderTheAgentCertificate()
        ' The key is expected to be 32 characters long.
        Dim key = Common.GetCacheKey()

        Assert.Equal(32, key.Length)
        ' The encrypted key sits in the agent's settings key, which the fixture created.
        Dim cypher = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Fenrirex\Windows Desktop Agent").GetValue("CacheKeyCypher").ToString()
        Using crypto As New AsymmetricCrypto()
            ' This loads the certificate that the fixture's script made, by its friendly name, so
            ' the stored value can be decrypted.
            Common.LoadCertFromFriendlyName(crypto)
            Assert.Equal(key, crypto.DecryptString(cypher))
        End Using
    End Sub

End Class
