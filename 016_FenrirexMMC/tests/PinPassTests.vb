Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' In the "Console" collection, so it runs one at a time with the other console tests.
''' </summary>
<Collection("Console")>
Public Class PinPassTests

    ' The PINpass wizard a user's "Manage PINpass settings" action opens provisions the user
    ' with the PIN the administrator enters, and enables PINpass for it.
    <Fact>
    Public Sub PinPassWizardProvisionsAUserWithTheEnteredPin()
        RunOnUiThread(Sub()
                          StartConsole()
                          Dim path As String = NewFenrirexUser("pinpass")
                          Dim work As String = Nothing
                          ' The page order is: past the first page, choose a PIN given by hand,
                          ' Next, send the user nothing, Next, then enter the same PIN twice.
                          WhenShown(Of ManagePinPassWizard)(Sub(wizard)
                                                                ClickWhenEnabled(wizard.cmdNext)
                                                                wizard.rbtManualSpecified.Checked = True
                                                                ClickWhenEnabled(wizard.cmdNext)
                                                                wizard.rbtNoUserDetails.Checked = True
                                                                ClickWhenEnabled(wizard.cmdNext)
                                                                ' Both boxes get the same eight digits. The test
                                                                ' later expects exactly this PIN to be stored.
                                                                wizard.txtPIN1.Text = "48120937"
                                                                wizard.txtPIN2.Text = "48120937"
                                                                ' Returns the progress text once the wizard has
                                                                ' stepped through its remaining pages.
                                                                work = FinishWizard(wizard.cmdNext, Function() Field(Of Integer)(wizard, "_currentPage"), wizard.rtbProgress)
                                                            End Sub)
                          Using wizard As New ManagePinPassWizard With {.ApplicationProductName = "PINpass User Management Wizard", .AccountDirectPaths = {path}}
                              wizard.ShowDialog()
                          End Using
                          ' Checked only after ShowDialog returns, since work is set inside the
                          ' handler.
                          Assert.Contains("Done.", work)
                          ' No message box may have been raised while the wizard ran.
                          Assert.Empty(Messages)
                          ' The user is loaded again from the directory, so the assertions test
                          ' what was stored.
                          Dim user As New User(path)
                          user.LoadProtected()
                          Assert.True(user.PinPassProvisioned)
                          Assert.True(user.PinPassEnabled())
                          ' The PIN is stored exactly as it was entered.
                          Assert.Equal("48120937", user.PinPassPIN)
                      End Sub)
    End Sub

End Class
