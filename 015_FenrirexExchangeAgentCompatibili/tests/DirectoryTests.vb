Imports System.DirectoryServices
Imports Xunit

''' <summary>
''' The forest as the library finds it through the global catalog the Exchange Agent's settings
''' name, and the authentication servers registered in it: the directory
''' stand-in that tools/directory.sh starts (the README's test command starts it first).
''' </summary>
<Collection("Machine")>
Public Class DirectoryTests

    ''' <summary>
    ''' Each test wraps this in a Using block, so the global catalog named by FENRIREX_LDAP_SERVER
    ''' is set as DomainGCs for that test only.
    ''' </summary>
    Private Shared Function Settings() As RegistryValues
        Return New RegistryValues("SOFTWARE\Fenrirex\Exchange Agent", New Dictionary(Of String, Object) From {{"DomainGCs", Environment.GetEnvironmentVariable("FENRIREX_LDAP_SERVER")}})
    End Function

    <Fact>
    Public Sub TheForestsDomainsAndControllersAreReadThroughTheGlobalCatalog()
        Using Settings()
            Dim manager As New DomainControllerManager(New ProcessSettings(ProcessType.ExchangeAgent))
            ' Load reads the forest through the global catalog before any assertion runs.
            manager.Load()

            Dim domain = Environment.GetEnvironmentVariable("FENRIREX_AD_DOMAIN")
            Dim netBios = Environment.GetEnvironmentVariable("FENRIREX_AD_NETBIOS")
            Assert.True(manager.Online)
            Assert.Equal(domain, manager.RootDomainName)
            ' The directory is expected to hold a single domain, the one named in
            ' FENRIREX_AD_DOMAIN.
            Assert.Equal({domain}, manager.DomainDnsNames)
            Assert.Equal(netBios, manager.GetNetBiosDomainNameFromDns(domain))
            Assert.Equal(domain, manager.GetDnsDomainNameFromNetBios(netBios))
            ' Every domain controller name returned must be a host inside that domain.
            Assert.All(manager.GetAllDCs(False, domain), Sub(dc) Assert.EndsWith("." & domain, dc))
        End Using
    End Sub

    ' A reset reads the forest again, without doubling its NetBIOS names; a NetBIOS name the
    ' forest lacks has no domain controller.
    <Fact>
    Public Sub AResetReadsTheSameForestAndAnUnknownDomainHasNoController()
        Using Settings()
            Dim manager As New DomainControllerManager(New ProcessSettings(ProcessType.ExchangeAgent))
            manager.Load()
            ' The test expects the NetBIOS list read after Reset to hold one entry, not the same
            ' name twice.
            manager.Reset()

            Assert.Equal({Environment.GetEnvironmentVariable("FENRIREX_AD_NETBIOS")}, manager.DomainNetBiosNames)
            ' A NetBIOS name the forest does not have is expected to give Nothing instead of
            ' throwing.
            Assert.Null(manager.GetDCdirectoryEntry("NOSUCHDOMAIN"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutServerNamesInThePolicyTheServersRegisteredInTheDirectoryAreTheTargets()
        Using Settings()
            Dim dcManager As New DomainControllerManager(New ProcessSettings(ProcessType.ExchangeAgent))
            dcManager.Load()
            ' The search starts at the domain root and loads only dNSHostName; FindOne takes the
            ' first computer object it finds.
            Using search = dcManager.GetDomainRootSearcher()
                search.Filter = "(objectClass=computer)"
                search.PropertiesToLoad.Add("dNSHostName")
                Dim dc = search.FindOne()
                Using computerEntry = dc.GetDirectoryEntry()
                    ' What the server's setup registers under its computer object.
                    Dim connectionPoint = computerEntry.Children.Add("CN=FenrirexServer", "serviceConnectionPoint")
                    connectionPoint.Properties("keywords").Add(ConnectionConstants.AuthenticationServerObjectGuid)
                    connectionPoint.Properties("description").Add("Version=5.1.0.0")
                    connectionPoint.CommitChanges()
                    Try
                        ' The policy has no server names, so the manager has to fall back to what
                        ' the directory holds.
                        Dim policy As New AuthenticationServerManagerPolicy(New Logfile()) With {
                            .FenrirexServerAccessTimeout = TimeSpan.FromSeconds(5), .DomainAccessTimeout = TimeSpan.FromSeconds(10), .ExternalAccessServerAddress = ""}
                        Dim manager As New AuthenticationServerManager(policy, dcManager)

                        Assert.Equal({dc.Properties("dNSHostName")(0).ToString()}, manager.GetTargetFenrirexServerNames())
                    Finally
                        ' The connection point is removed in Finally, so the directory is left as
                        ' it was found even when the assertion fails.
                        connectionPoint.DeleteTree()
                    End Try
                End Using
            End Using
        End Using
    End Sub

End Class
