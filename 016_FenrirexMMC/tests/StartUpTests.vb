Imports Fenrirex.Core
Imports Microsoft.ManagementConsole
Imports Xunit

<Collection("Console")>
Public Class StartUpTests

    ' At start-up the directory wizard (forced here by the registry flag the wizard
    ' clears) initialises the directory; the certificate wizard is forced while no server certificate
    ' is set; without a licence only the Roles node opens, and the root offers the administrator's wizards.
    <Fact>
    Public Sub StartUpForcesTheDirectoryWizardWhichInitialisesTheDirectory()
        RunOnUiThread(Sub()
                          Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Fenrirex\Authentication Server")
                              key.SetValue("RunDirectoryConfigurationWizardOnStartup", 1, Microsoft.Win32.RegistryValueKind.DWord)
                          End Using
                          Dim progress As String = Nothing
                          WhenShown(Of DirectoryConfigurationWizard)(Sub(wizard) progress = ConfigureDirectory(wizard))
                          Dim console = StartConsole()

                          Assert.True(progress IsNot Nothing, String.Join(" | ", Messages))
                          Assert.Contains("Creating Authentication Server storage", progress)
                          Dim settings = Singleton.Instance().GetGlobalSettingsNoCache()
                          Assert.Equal(10, settings.SchemaVersion)
                          Assert.False(String.IsNullOrEmpty(settings.GUIDAdministrators))
                          Assert.True(settings.LoadedProtected)
                          Assert.Null(New Registry().GetValue("RunDirectoryConfigurationWizardOnStartup", Microsoft.Win32.RegistryValueKind.DWord, Nothing))
                          Assert.Equal({"Roles"}, console.SnapIn.RootNode.Children.Select(Function(n) n.DisplayName))
                          Assert.Contains("Server Certificate Configuration Wizard", console.SnapIn.RootNode.ActionsPaneItems.OfType(Of Action).Select(Function(a) a.DisplayName))
                      End Sub)
    End Sub

End Class
