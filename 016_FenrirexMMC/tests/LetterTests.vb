Imports Fenrirex.Core
Imports Xunit

''' <summary>
''' Classes in the "Console" collection share one xUnit collection, so their tests run one after
''' another and not in parallel.
''' </summary>
<Collection("Console")>
Public Class LetterTests

    ' The PINgrid wizard provisions a user with a random pattern and e-mails the user the
    ' letter made from the PINgrid template, which marks the pattern's first cell.
    <Fact>
    Public Sub PinGridWizardProvisionsAUserAndMailsTheLetter()
        ' Declared outside the UI-thread block so the address the wizard showed can still be read
        ' after RunOnUiThread returns, where the mail is checked.
        Dim address As String = Nothing
        RunOnUiThread(Sub()
                          StartConsole()
                          UseMailServer()
                          ' The path is handed to the wizard through AccountDirectPaths and loaded
                          ' again after the wizard closes.
                          Dim path As String = NewFenrirexUser("pingrid")
                          Dim work As String = Nothing
                          ' The handler is set up before ShowDialog, which blocks until the wizard
                          ' closes. It steps past the first page, chooses a generated pattern, and
                          ' expects e-mailing the user to be chosen already, reading the address
                          ' the wizard put in the box.
                          WhenShown(Of ManagePinGridWizard)(Sub(wizard)
                                                                ClickWhenEnabled(wizard.cmdNext)
                                                                wizard.rbtAutoGenerate.Checked = True
                                                                ClickWhenEnabled(wizard.cmdNext)
                                                                Assert.True(wizard.rbtEmailUserDetails.Checked)
                                                                address = wizard.txtEmailAddress.Text
                                                                ' FinishWizard is given the Next button, a function
                                                                ' that reads the private _currentPage, and the
                                                                ' progress box. It returns the progress text that is
                                                                ' checked below.
                                                                work = FinishWizard(wizard.cmdNext, Function() Field(Of Integer)(wizard, "_currentPage"), wizard.rtbProgress)
                                                            End Sub)
                          Using wizard As New ManagePinGridWizard With {.ApplicationProductName = "PINgrid User Management Wizard", .AccountDirectPaths = {path}}
                              wizard.ShowDialog()
                          End Using
                          ' Checked only after ShowDialog has returned, because work is set inside
                          ' the handler.
                          Assert.Contains("Sent.", work)
                          ' A new User is loaded from the directory, so the flags tested are the
                          ' stored ones and not the wizard's own objects.
                          Dim user As New User(path)
                          user.LoadProtected()
                          Assert.True(user.PinGridProvisioned)
                          Assert.True(user.PinGridEnabled())
                      End Sub)
        ' Read outside the UI-thread block, after the wizard has finished sending.
        Dim letter As String = MailReceived(address)
        Assert.Contains("Subject: Fenrirex: your PINgrid pattern", letter)
        ' Besides the subject, the letter must carry the PINgrid template's "1ST" marker.
        Assert.Contains("1ST", letter)
    End Sub

    ' The PINphrase wizard provisions a user with answers drawn from the dictionary and
    ' e-mails the user the letter made from the PINphrase template.
    <Fact>
    Public Sub PinPhraseWizardProvisionsAUserAndMailsTheLetter()
        Dim address As String = Nothing
        RunOnUiThread(Sub()
                          StartConsole()
                          UseMailServer()
                          Dim path As String = NewFenrirexUser("pinphrase")
                          Dim work As String = Nothing
                          WhenShown(Of ManagePinPhraseWizard)(Sub(wizard)
                                                                  ClickWhenEnabled(wizard.cmdNext)
                                                                  wizard.rbtAutoGenerate.Checked = True
                                                                  ClickWhenEnabled(wizard.cmdNext)
                                                                  Assert.True(wizard.rbtEmailUserDetails.Checked)
                                                                  address = wizard.txtEmailAddress.Text
                                                                  work = FinishWizard(wizard.cmdNext, Function() Field(Of Integer)(wizard, "_currentPage"), wizard.rtbProgress)
                                                              End Sub)
                          Using wizard As New ManagePinPhraseWizard With {.ApplicationProductName = "PINphrase User Management Wizard", .AccountDirectPaths = {path}}
                              wizard.ShowDialog()
                          End Using
                          Assert.Contains("Sent.", work)
                          Dim user As New User(path)
                          user.LoadProtected()
                          Assert.True(user.PinPhraseProvisioned)
                          Assert.True(user.PinPhraseEnabled())
                      End Sub)
        Assert.Contains("Subject: Fenrirex: your PINphrase codeword", MailReceived(address))
    End Sub

    ''' <summary>Points the SMTP settings at the mail server stand-in, as an administrator does on the SMTP page.</summary>
    Private Shared Sub UseMailServer()
        Dim settings = Singleton.Instance().GetGlobalSettings()
        settings.SMTPServer1 = "127.0.0.1"
        ' The SMTP port comes from FENRIREX_SMTP_PORT when that variable is set, and otherwise
        ' defaults to "2525". It is stored as text.
        settings.SMTPPort1 = If(Environment.GetEnvironmentVariable("FENRIREX_SMTP_PORT"), "2525")
        settings.SMTPFromAddress = "console@" & Domain
        ' Saved before any wizard opens, so the wizard's mail goes to 127.0.0.1.
        settings.Save()
    End Sub

    ''' <summary>The one message the mail server stand-in received for this address.</summary>
    Private Shared Function MailReceived(address As String) As String
        ' Messages are kept in one folder per recipient under FENRIREX_MAIL_DIR, named in lower
        ' case, so "Ann@X" reads folder "ann@x". Single throws unless that folder holds exactly
        ' one file, so a missing or extra message fails the test.
        Return IO.File.ReadAllText(IO.Directory.GetFiles(IO.Path.Combine(Environment.GetEnvironmentVariable("FENRIREX_MAIL_DIR"), address.ToLower())).Single())
    End Function

End Class
