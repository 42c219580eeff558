Imports Fenrirex.Core
Imports ADObjectSelect2Lib
Imports Xunit

''' <summary>
''' The "Console" collection keeps this test from running in parallel with the other console tests.
''' </summary>
<Collection("Console")>
Public Class RoleTests

    ' In the Roles node's properties a directory group picked for the Operators role
    ' is saved to the settings, and its member is then listed in the Operators role.
    <Fact>
    Public Sub GroupPickedForARoleIsSavedAndItsMemberListedInTheRole()
        RunOnUiThread(Sub()
                          Dim console = StartConsole()
                          ' The user is made first so that the group can be made with it as a
                          ' member.
                          Dim member As String = NewAdUser("member")
                          Dim group As String = NewAdGroup("operators", member)
                          console.SelectNode("Roles")
                          ' The sheet is shown so that its page controls exist. The first page is
                          ' the roles page that holds the Operators box.
                          Dim sheet = console.OpenProperties()
                          sheet.Show()
                          Dim page = DirectCast(sheet.Pages(0).Control, MMCRolesPropertiesAdministratorsForm)
                          ' Set up before the browse click that opens the picker. It searches for
                          ' the group by name and accepts the first result.
                          WhenShown(Of PickerDialog)(Sub(picker)
                                                         picker.NameBox.Text = group
                                                         picker.Find()
                                                         picker.Results.Items(0).Selected = True
                                                         picker.OKButton.PerformClick()
                                                     End Sub)
                          page.cmdOperatorBrowse.PerformClick()
                          Assert.Empty(Messages)
                          ' The box shows a qualified name ending in a backslash and the group's
                          ' name.
                          Assert.EndsWith("\" & group, page.txtOperators.Text)
                          Assert.True(sheet.Apply())
                          Dim settings = Singleton.Instance().GetGlobalSettingsNoCache()
                          ' The settings hold the group's GUID, not its name, so the GUID is
                          ' resolved back through the global catalog to confirm it names the
                          ' picked group.
                          Assert.EndsWith("\" & group, New ActiveDirectoryConnection().GetSamGroupNameFromGUID(New Guid(settings.GUIDOperators), ActiveDirectoryConnection.TargetScope.GC))

                          console.SelectNode("Roles", "Operators")
                          ' The Operators role node then lists exactly the group's one member.
                          Assert.Equal({member}, console.View.ResultNodes.Select(Function(n) n.DisplayName))
                      End Sub)
    End Sub

End Class
