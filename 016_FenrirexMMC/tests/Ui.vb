Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports Fenrirex.Core
Imports System.DirectoryServices
Imports Microsoft.ManagementConsole
Imports Microsoft.ManagementConsole.Advanced
Imports Xunit

''' <summary>
''' Every test is in this collection, so they run one at a time on the one directory, with an X
''' display (DISPLAY, or an Xvfb the fixture starts) and Mono's registry in a folder of the test
''' project, where the installer's ProgramFolder names this folder (the letter templates and
''' dictionary.txt are here). The directory is the one tools/directory.sh runs, found through
''' tools/directory.env's settings.
''' </summary>
<CollectionDefinition("Console")>
Public Class ConsoleCollection
    Implements ICollectionFixture(Of ConsoleMachine)
End Class

Public Class ConsoleMachine
    Implements IDisposable

    Private ReadOnly _xvfb As Process

    Public Sub New()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(folder, "registry"))
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Fenrirex\Authentication Server")
            key.SetValue("ProgramFolder", folder)
        End Using
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then
            Dim display As String = ":" & (100 + Process.GetCurrentProcess().Id Mod 800).ToString()
            _xvfb = Process.Start(New ProcessStartInfo("Xvfb", display & " -screen 0 1280x1024x24 -nolisten tcp") With {.UseShellExecute = False})
            Environment.SetEnvironmentVariable("DISPLAY", display)
            Dim socket As String = "/tmp/.X11-unix/X" & display.Substring(1)
            For i = 1 To 100
                If File.Exists(socket) Then Exit For
                Thread.Sleep(100)
            Next
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _xvfb IsNot Nothing AndAlso Not _xvfb.HasExited Then _xvfb.Kill()
    End Sub

End Class

''' <summary>
''' Runs a job as the administrator does it in the console: on a UI thread of its own, where the
''' console host calls the snap-in, and each modal window the job opens (wizard, message box,
''' picker) is answered from inside its own message loop.
''' </summary>
Friend Module Ui

    Private _failure As Exception
    Private ReadOnly _answers As New List(Of KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form)))

    ''' <summary>The text of each message box the job showed, in order.</summary>
    Friend ReadOnly Messages As New List(Of String)

    Friend Sub RunOnUiThread(job As System.Action, Optional seconds As Integer = 180)
        _failure = Nothing
        Messages.Clear()
        _answers.Clear()
        Dim ui As New Thread(Sub()
                                 Dim watcher As New Windows.Forms.Timer With {.Interval = 100}
                                 AddHandler watcher.Tick, AddressOf Answer
                                 watcher.Start()
                                 Try
                                     job()
                                 Catch ex As Exception
                                     If _failure Is Nothing Then _failure = ex
                                 End Try
                                 watcher.Dispose()
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ui.Join(seconds * 1000), "the job did not end: " & String.Join(" | ", Messages))
        If _failure IsNot Nothing Then ExceptionDispatchInfo.Capture(_failure).Throw()
    End Sub

    ''' <summary>Starts the console with the snap-in, as the README's start does: the directory and certificate wizards are run where they are forced (on a new directory), the licence wizard is cancelled.</summary>
    Friend Function StartConsole() As ConsoleHost
        WhenShown(Of DirectoryConfigurationWizard)(Sub(wizard) ConfigureDirectory(wizard))
        WhenShown(Of CertificateWizard)(AddressOf ConfigureCertificate)
        WhenShown(Of LicenceWizard)(Sub(wizard) CancelWizard(wizard.cmdCancel))
        Dim console As New ConsoleHost(GetType(FenrirexServerSnapIn))
        Messages.Clear()
        Return console
    End Function

    ''' <summary>The next shown window of type T gets the answer, from its own message loop.</summary>
    Friend Sub WhenShown(Of T As Form)(answer As Action(Of T))
        _answers.Add(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(Function(form) TypeOf form Is T AndAlso Not IsMessageBox(form), Sub(form) answer(DirectCast(form, T))))
    End Sub

    ''' <summary>The next message box whose text holds containing gets the button result.</summary>
    Friend Sub WhenMessage(result As DialogResult, Optional containing As String = "")
        _answers.Add(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(Function(form) IsMessageBox(form) AndAlso MessageText(form).Contains(containing), Sub(form) Field(Of Button())(form, "buttons").First(Function(b) b IsNot Nothing AndAlso b.Text.Replace("&", "") = result.ToString()).PerformClick()))
    End Sub

    ''' <summary>
    ''' Every 100 ms, from whatever message loop runs: the topmost window gets the first answer that
    ''' fits it, posted to its own loop, so that the answer may open and answer further windows. A
    ''' message box that no answer fits is closed after a while, so a job never hangs on one.
    ''' </summary>
    Private Sub Answer(sender As Object, e As EventArgs)
        Dim top = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) Not f.InvokeRequired AndAlso f.Visible)
        If top Is Nothing OrElse "answered".Equals(top.Tag) Then Exit Sub
        Dim fitting = _answers.FirstOrDefault(Function(a) a.Key(top))
        If fitting.Value Is Nothing Then
            If Not IsMessageBox(top) Then Exit Sub
            If top.Tag Is Nothing Then top.Tag = Now : Exit Sub
            If Now - CDate(top.Tag) < TimeSpan.FromSeconds(4) Then Exit Sub
            fitting = New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(Nothing, Sub(form) form.Close())
        Else
            _answers.Remove(fitting)
        End If
        top.Tag = "answered"
        If IsMessageBox(top) Then Messages.Add(MessageText(top))
        top.BeginInvoke(Sub()
                            Try
                                fitting.Value.Invoke(top)
                            Catch ex As Exception
                                If _failure Is Nothing Then _failure = ex
                                top.Dispose()
                            End Try
                        End Sub)
    End Sub

    ''' <summary>Pumps the UI thread's messages until condition holds.</summary>
    Friend Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 60)
        Dim until As Date = Now.AddSeconds(seconds)
        While Not condition()
            If Now > until Then Throw New TimeoutException("Waited in vain for " & what & ": " & String.Join(" | ", Messages))
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Clicks a wizard's button once it is enabled.</summary>
    Friend Sub ClickWhenEnabled(button As Button)
        WaitFor(Function() button.Enabled AndAlso button.Visible, button.Text)
        button.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Cancels a wizard with its Cancel button and confirms it.</summary>
    Friend Sub CancelWizard(cancel As Button)
        WhenMessage(DialogResult.Yes, "Are you sure want to cancel the ")
        cancel.PerformClick()
    End Sub

    ''' <summary>Welcome, connection test, confirmation, the work, Finish; returns the test's and the work's progress text.</summary>
    Friend Function ConfigureDirectory(wizard As DirectoryConfigurationWizard) As String
        ClickWhenEnabled(wizard.cmdNext)
        wizard.cmdTestConnection.PerformClick()
        WaitFor(Function() wizard.rtbTest.Text.Contains("Test Completed"), "the connection test")
        Dim test As String = wizard.rtbTest.Text
        Application.DoEvents()
        Assert.True(wizard.cmdNext.Enabled, test)
        ClickWhenEnabled(wizard.cmdNext)
        ClickWhenEnabled(wizard.cmdNext)
        WaitFor(Function() wizard.cmdNext.Enabled, "the directory work", 120)
        Dim work As String = wizard.rtbProgress.Text
        wizard.cmdNext.PerformClick()
        Return test & work
    End Function

    ''' <summary>Welcome, the server certificate the installer made (tools/certificate.sh) picked from the machine store by its thumbprint, the work, Finish.</summary>
    Friend Sub ConfigureCertificate(wizard As CertificateWizard)
        ClickWhenEnabled(wizard.cmdNext)
        Dim thumbprint As String = File.ReadAllText(Path.Combine(Environ("FENRIREX_RUN"), "server-certificate.thumbprint")).Trim()
        WhenShown(Of CertificateListDialog)(Sub(dialog)
                                                 Dim items = dialog.Certificates.Items.Cast(Of ListViewItem)
                                                 Dim server = items.FirstOrDefault(Function(i) i.SubItems(3).Text = thumbprint)
                                                 Assert.True(server IsNot Nothing, String.Join(", ", items.Select(Function(i) i.Text & " " & i.SubItems(3).Text)))
                                                 server.Selected = True
                                                 dialog.DialogResult = DialogResult.OK
                                             End Sub)
        wizard.cmdSelect.PerformClick()
        ClickWhenEnabled(wizard.cmdNext)
        ClickWhenEnabled(wizard.cmdNext)
        WaitFor(Function() wizard.cmdNext.Enabled, "the certificate work", 120)
        wizard.cmdNext.PerformClick()
    End Sub


    ''' <summary>The directory's DNS domain, as this computer is a member of it.</summary>
    Friend ReadOnly Property Domain As String
        Get
            Return Singleton.Instance().GetDomainControllerManager().ComputerDomainName
        End Get
    End Property

    ''' <summary>Makes an enabled user in the domain's Users container (as a directory administrator would) and returns its account name.</summary>
    Friend Function NewAdUser(prefix As String) As String
        Dim name As String = prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using users As New DirectoryEntry("LDAP://CN=Users," & ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(Domain)),
              user = users.Children.Add("CN=" & name, "user")
            user.Properties("sAMAccountName").Value = name
            user.Properties("userPrincipalName").Value = name & "@" & Domain
            user.Properties("givenName").Value = "Given" & name
            user.Properties("mail").Value = name & "@" & Domain
            user.CommitChanges()
            ' An enabled account that needs no password (NORMAL_ACCOUNT, PASSWD_NOTREQD).
            user.Properties("userAccountControl").Value = 544
            user.CommitChanges()
        End Using
        Return name
    End Function

    ''' <summary>Makes an enabled directory user a Fenrirex user (as the Add User wizard does) and returns its LDAP path.</summary>
    Friend Function NewFenrirexUser(prefix As String) As String
        Dim name As String = NewAdUser(prefix)
        Using user As New User($"LDAP://CN={name},CN=Users,{ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(Domain)}")
            user.LoadBasic()
            user.Enabled = True
            user.Create()
            Return user.DirectPath
        End Using
    End Function

    ''' <summary>Makes a security group in the domain's Users container with these members (account names) and returns its name.</summary>
    Friend Function NewAdGroup(prefix As String, ParamArray members As String()) As String
        Dim name As String = prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim users As String = "CN=Users," & ActiveDirectoryTools.GetDistinguishedNameFromDNSdomain(Domain)
        Using container As New DirectoryEntry("LDAP://" & users), group = container.Children.Add("CN=" & name, "group")
            group.Properties("sAMAccountName").Value = name
            For Each member In members
                group.Properties("member").Add($"CN={member},{users}")
            Next
            group.CommitChanges()
        End Using
        Return name
    End Function

    ''' <summary>Opens the nodes the snap-in opens only with a licence (Domains, Realms), as its start does: tests begin behind that check.</summary>
    Friend Sub OpenLicensedNodes(console As ConsoleHost)
        Dim domains As New FenrirexDomainsRootScopeNode
        domains.ViewDescriptions.Add(New MmcListViewDescription With {.DisplayName = "Domains", .ViewType = GetType(FenrirexDomainsListView), .Options = MmcListViewOptions.SingleSelect})
        Dim realms As New FenrirexRealmRootScopeNode
        realms.ViewDescriptions.Add(New MmcListViewDescription With {.DisplayName = "Realms", .ViewType = GetType(FenrirexRealmListView), .Options = MmcListViewOptions.SingleSelect})
        console.SnapIn.RootNode.Children.Insert(0, realms)
        console.SnapIn.RootNode.Children.Insert(0, domains)
    End Sub

    ''' <summary>The next input box gets this text and OK.</summary>
    Friend Sub WhenInput(text As String)
        _answers.Add(New KeyValuePair(Of Func(Of Form, Boolean), Action(Of Form))(
            Function(form) form.GetType() Is GetType(Form) AndAlso form.Controls.OfType(Of TextBox).Any(),
            Sub(form)
                form.Controls.OfType(Of TextBox).Single().Text = text
                form.Controls.OfType(Of Button).Single(Function(b) b.Text = "OK").PerformClick()
            End Sub))
    End Sub

    ''' <summary>Clicks Next until the wizard's work page, waits for the work, then Finish; returns the work's progress text.</summary>
    Friend Function FinishWizard(nextButton As Button, currentPage As Func(Of Integer), progress As TextBoxBase) As String
        While currentPage() < 11
            ClickWhenEnabled(nextButton)
        End While
        WaitFor(Function() nextButton.Enabled, "the wizard's work", 120)
        Dim work As String = progress.Text
        nextButton.PerformClick()
        Return work
    End Function

    Friend Function Field(Of T)(instance As Object, name As String) As T
        Return CType(instance.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(instance), T)
    End Function

    Private Function IsMessageBox(form As Form) As Boolean
        Return form.GetType().Name = "MessageBoxForm"
    End Function

    Private Function MessageText(form As Form) As String
        Return form.Text & ": " & Field(Of String)(form, "msgbox_text")
    End Function

End Module
