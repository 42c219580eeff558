Imports Fenrirex.Core
Imports ADObjectSelect2Lib
Imports Microsoft.ManagementConsole
Imports Microsoft.ManagementConsole.Advanced
Imports Xunit

<Collection("Console")>
Public Class UserTests

    ' In a domain's node, the Add User wizard makes a user of an account picked
    ' from the directory; a search finds it, and Disable and Enable change its state in the directory.
    <Fact>
    Public Sub UserPickedFromTheDirectoryIsAddedFoundDisabledAndEnabled()
        RunOnUiThread(Sub()
                          Dim console = StartConsole()
                          Dim name As String = NewAdUser("pick")
                          OpenLicensedNodes(console)
                          console.SelectNode("Domains")
                          console.SelectNode("Domains", Domain)
                          WhenShown(Of ManageUserWizard)(Sub(wizard)
                                                             ClickWhenEnabled(wizard.cmdNext)
                                                             WhenShown(Of PickerDialog)(Sub(picker)
                                                                                            picker.NameBox.Text = name
                                                                                            picker.Find()
                                                                                            picker.Results.Items(0).Selected = True
                                                                                            picker.OKButton.PerformClick()
                                                                                        End Sub)
                                                             wizard.cmdAdd.PerformClick()
                                                             Assert.Equal(1, wizard.clbSelectedADUsers.Items.Count)
                                                             FinishWizard(wizard.cmdNext, Function() Field(Of Integer)(wizard, "_currentPage"), wizard.rtbProgress)
                                                         End Sub)
                          console.RunAction("Add PSM User Account")
                          WhenInput(name)
                          console.RunAction("Search for User Accounts")
                          Assert.Equal({name}, console.View.ResultNodes.Select(Function(n) n.DisplayName))
                          Dim path As String = console.View.ResultNodes(0).SubItemDisplayNames(4)

                          console.SelectResults(name)
                          console.RunAction("Disable")
                          Assert.Equal("Disabled", console.View.ResultNodes(0).SubItemDisplayNames(3))
                          Assert.False(LoadedUser(path).Enabled)
                          console.RunAction("Enable")
                          Assert.Empty(Messages)
                          Assert.Equal("Enabled", console.View.ResultNodes(0).SubItemDisplayNames(3))
                          Assert.True(LoadedUser(path).Enabled)
                      End Sub)
    End Sub

    ' A search that matches no account lists no rows and reports no error; the search can
    ' then be edited or cleared.
    <Fact>
    Public Sub SearchThatMatchesNoAccountListsNothing()
        RunOnUiThread(Sub()
                          Dim console = StartConsole()
                          OpenLicensedNodes(console)
                          console.SelectNode("Domains")
                          console.SelectNode("Domains", Domain)
                          WhenInput("nosuchaccount" & Guid.NewGuid().ToString("N").Substring(0, 8))
                          console.RunAction("Search for User Accounts")
                          Assert.Empty(console.View.ResultNodes)
                          Assert.Empty(Messages)
                          Assert.Contains("Clear Search results", console.Actions.Select(Function(a) a.DisplayName))
                      End Sub)
    End Sub

    ' A YubiKey added on a user's Token Devices page (which the licence opens) is saved as
    ' the user's enabled device, with the user's remote seed once that is turned on.
    <Fact>
    Public Sub TokenDeviceAddedOnTheDevicesPageIsSavedWithTheRemoteSeed()
        Dim path As String = Nothing
        RunOnUiThread(Sub()
                          StartConsole()
                          path = NewFenrirexUser("device")
                          Dim user As New User(path)
                          user.LoadProtected()
                          Dim sheet As New PropertySheetWindow("Properties", New PropertyPageCollection From {New FenrirexUserPropertiesDevices(user)})
                          sheet.Show()
                          Dim page = DirectCast(sheet.Pages(0).Control, MMCUserPropertiesDevicesForm)
                          page.chkEnableRemoteSeed.Checked = True
                          page.dgvTokenDevices.Rows.Add(True, Token.TokenToString(TokenTypes.YubiKey), "ccccccbbbbbb")
                          Assert.True(sheet.Apply())
                          Assert.Empty(Messages)
                      End Sub)
        Dim saved = LoadedUser(path)
        Dim device = Assert.Single(saved.Devices)
        Assert.Equal({"ccccccbbbbbb", CStr(DeviceTypes.YubiKey), saved.GetUserRemoteSeed()}, {device.DeviceId, CStr(device.DeviceType), device.RemoteSeed})
        Assert.True(device.Enabled)
        Assert.True(saved.YubiKeyOtpEnabled())
    End Sub

    Private Shared Function LoadedUser(path As String) As User
        Dim user As New User(path)
        user.LoadProtected()
        Return user
    End Function

End Class
