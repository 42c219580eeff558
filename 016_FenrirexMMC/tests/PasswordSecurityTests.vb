Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' Shares the "Console" xUnit collection, so it never runs in parallel with the other console
''' tests.
''' </summary>
<Collection("Console")>
Public Class PasswordSecurityTests

    ' The Password Security Management wizard brings a ticked domain under password
    ' security management and makes its hash database.
    <Fact>
    Public Sub WizardCoversATickedDomainAndMakesItsHashDatabase()
        RunOnUiThread(Sub()
                          StartConsole()
                          WhenShown(Of PasswordSecurityManagementWizard)(Sub(wizard)
                                                                             ' Single throws unless exactly one row carries the
                                                                             ' test domain's name.
                                                                             wizard.Domains.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = Domain).Checked = True
                                                                             ' PerformClick runs Apply before returning, so the
                                                                             ' row's state can be checked on the next line.
                                                                             wizard.ApplyButton.PerformClick()
                                                                             ' Sub-item 1 is the hash database column, and
                                                                             ' "Ready" means the database exists at the latest
                                                                             ' version.
                                                                             Assert.Equal("Ready", wizard.Domains.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = Domain).SubItems(1).Text)
                                                                             wizard.Close()
                                                                         End Sub)
                          Using wizard As New PasswordSecurityManagementWizard With {.ApplicationProductName = "Password Security Management Wizard"}
                              wizard.ShowDialog()
                          End Using
                      End Sub)
        ' Reads the saved settings again, not the cached object the wizard changed.
        Assert.Contains(Domain, Singleton.Instance().GetGlobalSettingsNoCache().PsmEnabledDomains)
        ' Opens the database on its own, apart from the wizard, to check that it was really made.
        Using database As New HashDatabase(Domain, New Logfile())
            database.Load()
            Assert.True(database.Loaded)
            Assert.True(database.IsLatestVersion)
        End Using
    End Sub

End Class
