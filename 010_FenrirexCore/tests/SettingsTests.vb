Imports Xunit

''' <summary>Settings each process reads from the registry.</summary>
<Collection("Machine")>
Public Class SettingsTests

    ''' <summary>
    ''' Takes the arguments two at a time as key then value, so Values("A", 1, "B", 2) adds A=1 when
    ''' i is 0 and B=2 when i is 2. The count must be even, because an odd count makes pairs(i + 1)
    ''' run past the end. A repeated key makes Dictionary.Add throw.
    ''' </summary>
    Private Shared Function Values(ParamArray pairs As Object()) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        For i = 0 To pairs.Length - 1 Step 2
            result.Add(CStr(pairs(i)), pairs(i + 1))
        Next
        Return result
    End Function

    <Fact>
    Public Sub ProcessSettingsReadTheAgentsSettingsThenItsPolicy()
        ' Both keys hold LoggingFolder with different folders, so the assertion on LoggingFolder
        ' shows which key wins. The Using disposes the policy key first and the settings key last,
        ' putting each back as it was.
        Using agentSettings As New RegistryValues("SOFTWARE\Fenrirex\Domain Controller Agent", Values("LoggingFolder", "/tmp/fenrirex-settings")),
              agentPolicy As New RegistryValues("SOFTWARE\Policies\Fenrirex\Domain Controller Agent",
                                 Values("LoggingFolder", "/tmp/fenrirex-policy", "DomainGCs", " GC1.example.com,gc1.example.com,not a name,,", "DomainControllerRefreshTime", 30))
            Dim settings As New ProcessSettings(ProcessType.DomainControllerAgent)

            ' From " GC1.example.com,gc1.example.com,not a name,," the test expects one lower-case
            ' name. The entry is trimmed and lower-cased, and the duplicate that differs only in
            ' case, the invalid name and both empty entries are dropped.
            Assert.Equal({"gc1.example.com"}, settings.DomainGCs)
            ' The registry number 30 is expected to be read as minutes.
            Assert.Equal(TimeSpan.FromMinutes(30), settings.DomainControllerRefreshTime)
            Assert.Equal("/tmp/fenrirex-policy", settings.LoggingFolder)
        End Using
    End Sub

    <Fact>
    Public Sub ServerManagerPolicyKeepsValidServerNamesAndCapsTheRefreshTime()
        ' The names value holds the same server twice, once with spaces around it, plus a blank
        ' entry and an invalid name. The refresh time of 2000 is above the 1440-minute cap the
        ' test expects.
        Using serverSettings As New RegistryValues("SOFTWARE\Fenrirex\Authentication Server",
                                 Values("FenrirexServerNames", "srv1.example.com, srv1.example.com , ,bad name", "FenrirexServerRefreshTime", 2000))
            Dim policy As New AuthenticationServerManagerPolicy(New Logfile())
            ' The constructor alone is not relied on to read the key; the values are asserted only
            ' after Load.
            policy.Load()

            Assert.Equal({"srv1.example.com"}, policy.FenrirexServerNames)
            Assert.Equal(TimeSpan.FromMinutes(1440), policy.FenrirexServerRefreshTime)
            ' No port value is written here, so 14443 is the value Load is expected to supply
            ' without one.
            Assert.Equal(14443, policy.FenrirexServerPort)
        End Using
    End Sub

    <Fact>
    Public Sub ServerManagerAddressesTheServicesOfTheServersInItsPolicy()
        ' The policy is filled in code, so this test reads nothing from the registry.
        Dim policy As New AuthenticationServerManagerPolicy(New Logfile()) With {
            .FenrirexServerNames = {"srv1.example.com"}, .FenrirexServerPort = 14443}
        Dim manager As New AuthenticationServerManager(policy, Nothing)

        Assert.Equal("https://srv1.example.com:14443/Services/", manager.GetServiceAddress(AuthenticationServerType.WebService, "srv1.example.com"))
        ' The test expects the explicit :443 to be left out of an https address, and the path to
        ' come from the Idp constant rather than /Services/.
        Assert.Equal("https://srv2.example.com/Idp/", manager.GetServiceAddress(AuthenticationServerType.IdentityServer, "srv2.example.com:443", ConnectionConstants.Idp))
        ' The flag is changed after the manager is built, so the expected http address means the
        ' manager reads the policy at each call.
        policy.FenrirexServerDisableSsl = True
        Assert.Equal("http://srv1.example.com:14443/Services/", manager.GetServiceAddress(AuthenticationServerType.WebService, "srv1.example.com"))
    End Sub

    <Fact>
    Public Sub APushGoesToOneOfTheCloudConnectionPointsSubdomains()
        ' A single id and template pair is checked, so only this mapping is fixed by the test.
        Assert.Equal("ccp10.example.com", CloudConnectionPoint.GetCcpProxyHost("message-75", "ccp{10}.example.com"))
    End Sub

    <Fact>
    Public Sub DynamicPasswordExpiryLoadsTheZonesThatAreSet()
        ' The object is built before the key exists, and the assertions run after Dispose has
        ' removed the values. Load must therefore keep what it read.
        Dim expiry As New PasswordSecurity.DynamicPasswordExpiry(New Logfile())
        Using passwordPolicy As New RegistryValues("SOFTWARE\Policies\Fenrirex\Password Policy",
                                 Values("PasswordExpiryMaximumAgeDefault", 90, "PasswordExpiryLengthZone2", 12, "PasswordExpiryMaximumAgeZone2", 180, "PasswordExpiryNeverExpiresLength", 0))
            expiry.Load()
        End Using

        Assert.True(expiry.Loaded)
        Assert.True(expiry.DefaultExpiryEnabled)
        Assert.True(expiry.DynamicExpiryEnabled)
        Assert.Equal(90, expiry.PasswordExpiryMaximumAgeDefault)
        ' The zones are held in a five-entry array, and zone 2 sits at index 1. Zones with no
        ' value stay Nothing.
        Assert.Equal({Nothing, 12, Nothing, Nothing, Nothing}, expiry.PasswordExpiryLengthZone)
        Assert.Equal(180, expiry.PasswordExpiryMaximumAgeZone(1))
        ' A never-expires length of 0 is expected to come back as no value at all.
        Assert.Null(expiry.PasswordExpiryNeverExpiresLength)
    End Sub

End Class
