Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' In the "Console" collection, so its console use is never parallel with other console tests.
''' </summary>
<Collection("Console")>
Public Class RealmTests

    ' A realm made in the Realms node (the name asked for), an external user added
    ' to it by the Add External User wizard; the realm is refused deletion while it holds the user,
    ' and renamed with its user.
    <Fact>
    Public Sub RealmIsMadeGivenAUserRefusedDeletionAndRenamed()
        ' The "N" format gives 32 hex digits, and the first 8 make the names unique per run, for
        ' example "realm3f2a9c1b".
        Dim id As String = Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim realm As String = "realm" & id, renamed As String = "renamed" & id, account As String = "ext" & id
        RunOnUiThread(Sub()
                          Dim console = StartConsole()
                          OpenLicensedNodes(console)
                          console.SelectNode("Realms")
                          ' The name is queued before Add Realm runs, because the action asks for
                          ' it.
                          WhenInput(realm)
                          console.RunAction("Add Realm")
                          ' The new realm is selected so that the Add External MFA User Account
                          ' action below adds the user to it.
                          console.SelectNode("Realms", realm)
                          Dim work As String = Nothing
                          ' Set up before the action that opens the wizard. It passes the first
                          ' page, fills the account and first name, and finishes.
                          WhenShown(Of ManageUserWizard)(Sub(wizard)
                                                             ClickWhenEnabled(wizard.cmdNext)
                                                             wizard.txtAccountName.Text = account
                                                             wizard.txtFirstName.Text = "External"
                                                             work = FinishWizard(wizard.cmdNext, Function() Field(Of Integer)(wizard, "_currentPage"), wizard.rtbProgress)
                                                         End Sub)
                          console.RunAction("Add External MFA User Account")
                          Assert.Contains("Adding user account ...  Done.", work)
                          ' The realm's result pane lists exactly the one new account.
                          Assert.Equal({account}, console.View.ResultNodes.Select(Function(n) n.DisplayName))

                          ' The answers are queued in the order the boxes appear: Yes to the
                          ' confirmation, then OK to the refusal.
                          WhenMessage(DialogResult.Yes, "Are you sure you want to delete the Realm")
                          WhenMessage(DialogResult.OK, "cannot be deleted if it contains users")
                          console.Delete()
                          ' The last message shown must be the refusal.
                          Assert.Contains("cannot be deleted if it contains users", Messages.Last())
                          Assert.Equal("A Realm cannot be deleted if it contains users.", console.StatusText)
                          ' The realm survives the refused deletion.
                          Assert.Contains(realm, RealmManager.GetRealms())

                          console.SelectNode("Realms", realm)
                          console.SelectResults()
                          WhenMessage(DialogResult.OK, "character was found")
                          ' A name ending in a comma is refused with a message, and the status
                          ' text says why.
                          console.Rename(renamed & ",")
                          Assert.Equal("A "","" character was found in the specified Realm name.", console.StatusText)
                          console.Rename(renamed)
                          Assert.Contains(renamed, RealmManager.GetRealms())
                          ' After the rename the old name is gone and the new one is present.
                          Assert.DoesNotContain(realm, RealmManager.GetRealms())
                          console.SelectNode("Realms", renamed)
                          ' The account moved with the realm to its new name.
                          Assert.Equal({account}, console.View.ResultNodes.Select(Function(n) n.DisplayName))
                      End Sub)
    End Sub

End Class
