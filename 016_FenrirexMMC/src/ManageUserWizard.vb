' Runs a multi-page wizard that either creates Fenrirex user accounts (from picked Active
' Directory users, or one external user typed in by hand) or updates options on existing accounts
' given as directory paths. The caller must set Domain, and may set AccountDirectPaths, before the
' form loads; the load handler picks the mode, decides which pages to skip and fills in the
' controls. cmdNext_Click and cmbBack_Click move _currentPage past skipped pages and call
' ActivatePage, which shows one panel and then calls DoPageWork for that page's text and actions.
' Reaching page 11 starts DoWork on a background thread, which reads the controls through
' ThreadSafe helpers, writes each account and reports into rtbProgress. The next click reaches
' page 12, which closes the form with OK.
Imports DSInternals.Replication
Imports System.Security.Principal
Imports DSInternals.ActiveDirectory
Imports Fenrirex.Core

Public Class ManageUserWizard
    'page number
    Private _currentPage As Integer = 1

    'flag for finished wizard
    Private _flgFinishedWizard As Boolean

    'flag for closing
    Private _flgCloseNow As Boolean

    ''' <summary>
    ''' Each skip flag is checked only by cmdNext_Click and cmbBack_Click. A True value makes
    ''' navigation step over that page number in either direction.
    ''' </summary>
    Private _skipPage2 As Boolean
    Private _skipPage3 As Boolean
    Private _skipPage4 As Boolean
    Private _skipPage5 As Boolean
    Private _skipPage6 As Boolean
    Private _skipPage7 As Boolean
    Private _skipPage8 As Boolean
    Private _skipPage9 As Boolean
    Private _skipPage10 As Boolean

    ''' <summary>
    ''' Holds one LDAP path with server FQDN for each AD user picked on page 2. DoWork creates one
    ''' account per entry.
    ''' </summary>
    Private _selectedUsers As New List(Of String)
    ''' <summary>
    ''' Maps each list box display text to the path stored in _selectedUsers. The remove handler
    ''' uses it to find which path to drop for an unchecked display entry.
    ''' </summary>
    Private _selectedUserPaths As New Dictionary(Of String, String)
    ''' <summary>
    ''' Rebuilt for each account that DoWork creates. Only the last one stays referenced afterwards.
    ''' </summary>
    Private _newUser As User
    ''' <summary>
    ''' In manage mode, this is loaded at form load when exactly one path is given, and then
    ''' replaced for each path in DoWork. The closing handler disposes whichever instance it holds
    ''' last.
    ''' </summary>
    Private _user As User

    Private _globalSettings As GlobalSettings

    ''' <summary>
    ''' True only when AccountDirectPaths has at least one entry at load time. This switches the
    ''' wizard from creating accounts to updating the given ones.
    ''' </summary>
    Private _manageExistingUserAccountsMode As Boolean

    Private _ApplicationProductName As String
    Private _Domain As String
    Private _ExternalUser As Boolean
    ''' <summary>
    ''' When set, each entry is a directory path passed to the User constructor. Only the first
    ''' entry decides whether the batch counts as external users.
    ''' </summary>
    Private _AccountDirectPaths As String()

    Public Property ApplicationProductName As String
        Get
            Return _ApplicationProductName
        End Get
        Set(ByVal value As String)
            _ApplicationProductName = value
        End Set
    End Property

    Public Property Domain As String
        Get
            Return _Domain
        End Get
        Set(ByVal value As String)
            _Domain = value
        End Set
    End Property

    Public Property ExternalUser As Boolean
        Get
            Return _ExternalUser
        End Get
        Set(ByVal value As Boolean)
            _ExternalUser = value
        End Set
    End Property

    Public Property AccountDirectPaths As String()
        Get
            Return _AccountDirectPaths
        End Get
        Set(ByVal value As String())
            _AccountDirectPaths = value
        End Set
    End Property

    ''' <summary>
    ''' Must run with Domain already set, or it throws before any control is set up. It chooses the
    ''' mode and the skip flags, prefills controls from a single existing account, and finally shows
    ''' page 1.
    ''' </summary>
    Private Sub frmWizard_Load(sender As Object, e As EventArgs) Handles Me.Load
        If String.IsNullOrEmpty(ApplicationProductName) Then
            ApplicationProductName = "Fenrirex Wizard"
        End If
        Me.Text = ApplicationProductName
        If String.IsNullOrEmpty(_Domain) Then
            Throw New ApplicationException("The Domain property must be set before the form can be loaded.")
        End If
        ' Only the first path is tested for the Realms container. For example, a path containing
        ' "CN=Realms,CN=Fenrirex,CN=System" marks the whole run as external, so DoWork forces
        ' MobilePrivate on for every account.
        If _AccountDirectPaths IsNot Nothing AndAlso _AccountDirectPaths.Length > 0 Then
            _manageExistingUserAccountsMode = True
            ExternalUser = AccountDirectPaths(0).Contains(String.Format("CN={0},CN=Fenrirex,CN=System", "Realms"))
        End If
        ''Resize screen
        InitSizes()

        ' The global settings are kept in a field because DoWork reads RandomiseAdPasswordPeriod
        ' again later from its own thread.
        _globalSettings = Singleton.Instance.GetGlobalSettings()
        Dim licences As Licensing.LicenceManager = Singleton.Instance.GetLicenceManager

        chkRandomiseAdPassword.Text = String.Format("Randomise Password every {0} days", _globalSettings.RandomiseAdPasswordPeriod)
        ' Stays disabled until chkRandomiseAdPassword is checked, through its CheckedChanged
        ' handler. That way "randomise now" can only be chosen together with periodic
        ' randomisation.
        chkRandomiseAdPasswordNow.Enabled = False

        ' Existing accounts need neither the AD picker (page 2) nor the details page (page 3). A
        ' new external user fills in details on page 3 and skips the picker. A new AD user picks
        ' accounts on page 2 and skips page 3.
        If _manageExistingUserAccountsMode Then
            _skipPage2 = True
            _skipPage3 = True
        Else
            _skipPage2 = ExternalUser
            _skipPage3 = Not ExternalUser
            ' Pre-seeds the UPN suffix. txtAccountName_TextChanged later rebuilds it with the
            ' account name in front.
            txtUPN.Text = String.Format("@{0}", _Domain.ToLower)
        End If

        ' License pages
        _skipPage4 = Not licences.HasLicence(LicenceProducts.Psm)
        ' The password randomisation page needs all three conditions: a positive period, a Psm
        ' licence and a non-external user. For example, a period of 0 hides it even when a licence
        ' exists.
        _skipPage5 = (_globalSettings.RandomiseAdPasswordPeriod <= 0) OrElse Not licences.HasLicence(LicenceProducts.Psm) _
                OrElse ExternalUser

        'not finished pages, need to add pages here one by one
        _skipPage6 = True
        _skipPage7 = True
        _skipPage8 = True
        _skipPage9 = True

        chkMobilePrivate.Visible = Not ExternalUser

        chkAccountDisabled.Checked = False
        chkValidToAlways.Checked = True

        ' Only a single existing account is read back into the controls. With several paths, the
        ' controls keep the defaults set just above (enabled, valid to always).
        If _manageExistingUserAccountsMode AndAlso _AccountDirectPaths.Length = 1 Then
            _user = New User(_AccountDirectPaths(0))
            ' A failure to load is swallowed here. The checkboxes below then take whatever values
            ' the User object holds without the protected data.
            Try
                _user.LoadProtected()
            Catch ex As Exception
            End Try

            chkAccountDisabled.Checked = Not _user.Enabled
            chkMobilePrivate.Checked = _user.MobilePrivate

            ' The code treats this exact date as "no end date" and writes the same value back in
            ' DoWork when chkValidToAlways is checked. Any other date is shown in the picker.
            If _user.ValidTo = #12/31/9998# Then
                dtpValidTo.Enabled = False
                chkValidToAlways.Checked = True
            Else
                dtpValidTo.Enabled = True
                ' Setting the picker value can throw when the date is outside the picker's allowed
                ' range. The error is ignored, so the picker keeps its current value.
                Try
                    dtpValidTo.Value = _user.ValidTo
                Catch ex As Exception
                End Try

                chkValidToAlways.Checked = False
            End If

            ' The code treats this exact date as "no start date", matching the value DoWork writes
            ' when chkValidFromAlways is checked.
            If _user.ValidFrom = #1/1/1753# Then
                dtpValidFrom.Enabled = False
                chkValidFromAlways.Checked = True
            Else
                dtpValidFrom.Enabled = True
                Try
                    dtpValidFrom.Value = _user.ValidFrom
                Catch ex As Exception
                End Try
                chkValidFromAlways.Checked = False
            End If

            chkRandomiseAdPassword.Checked = _user.RandomiseAdPassword
        End If
        ' The global setting overrides any value loaded from the account. The box is locked on, so
        ' DoWork always reads it as checked.
        If _globalSettings.RequirePrivateMobile Then
            chkMobilePrivate.Checked = True
            chkMobilePrivate.Enabled = False
        Else
            chkMobilePrivate.Enabled = True
        End If

        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Closing after the wizard has finished only disposes the loaded account and hides the form.
    ''' Otherwise the user must confirm the cancel: Yes sets DialogResult to Cancel, and No stops
    ''' the close through e.Cancel.
    ''' </summary>
    Private Sub frmWizard_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not _flgCloseNow Then
            If _flgFinishedWizard Then
                If _user IsNot Nothing Then
                    _user.Dispose()
                End If
                Hide()
            Else
                'are you sure you want to cancel the wizard?
                If ThreadSafe.MmcMessageBox("Are you sure want to cancel the Wizard?",
                                           MessageBoxIcon.Question,
                                           MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2,
                                           ApplicationProductName, Me) = DialogResult.Yes Then
                    If _user IsNot Nothing Then
                        _user.Dispose()
                    End If
                    Me.DialogResult = DialogResult.Cancel
                Else
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every panel is hidden first, so only the page for intPageNumber stays visible. Page 1 has no
    ''' header, and page 11 disables Back and Cancel while the work runs. A number with no Case,
    ''' such as 12, leaves all panels hidden and goes straight to DoPageWork.
    ''' </summary>
    Private Sub ActivatePage(ByVal intPageNumber As Integer)

        panPage1.Visible = False
        panPage2.Visible = False
        panPage3.Visible = False
        panPage4.Visible = False
        panPage5.Visible = False
        panPage6.Visible = False
        panPage7.Visible = False
        panPage8.Visible = False
        panPage9.Visible = False
        panPage10.Visible = False
        panPage11.Visible = False
        'activate correct control
        Select Case intPageNumber
            Case 1
                panHeader.Visible = False
                cmdNext.Enabled = True
                cmdBack.Enabled = False
                cmdCancel.Enabled = True
                panPage1.Visible = True
                ' The page 1 panel starts at the top of the form without the header, so the bottom
                ' line takes its colour. DoPageWork sets the line back to the form colour for
                ' every other page.
                gpbLineBottom.BackColor = panPage1.BackColor
            Case 2
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage2.Visible = True
            Case 3
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage3.Visible = True
            Case 4
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage4.Visible = True
            Case 5
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage5.Visible = True
            Case 6
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage6.Visible = True
            Case 7
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage7.Visible = True
            Case 8
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage8.Visible = True
            Case 9
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage9.Visible = True
            Case 10
                panHeader.Visible = True
                'next enable
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage10.Visible = True

            Case 11
                panHeader.Visible = True
                cmdNext.Enabled = True
                ' Back and Cancel stay off from this point on, because DoWork is running on its
                ' own thread and no way back or out is offered.
                cmdBack.Enabled = False
                cmdCancel.Enabled = False
                panPage11.Visible = True
        End Select
        DoPageWork(intPageNumber)
    End Sub

    ''' <summary>
    ''' Sets the heading and body text for each page. It also recomputes whether Next is enabled on
    ''' the pages that need input, starts the background work on page 11, and closes the form on
    ''' page 12.
    ''' </summary>
    Private Sub DoPageWork(ByVal intPageNumber As Integer)
        If intPageNumber <> 1 Then gpbLineBottom.BackColor = Me.BackColor
        Select Case intPageNumber
            Case 1
                lblWelcome.Text = String.Format("Welcome to the {0}", _ApplicationProductName)
                lblPage1Text.Text = "This Wizard will help you configure Fenrirex User Accounts in the directory."
                lblContinue.Text = "To continue, click Next."
                Me.TopMost = False
            Case 2
                lblHeaderHeading.Text = "Select Active Directory users"
                lblHeaderText.Text = "Select Active Directory accounts for use with Fenrirex."
                lblPage2Text.Text = "Active Directory user accounts in this list will be configured for use with Fenrirex." & vbNewLine &
                                    "To include user accounts from Active Directory Click Add. To remove user accounts from the list tick the accounts and click Remove."

                'activate next button for user to be able to press it
                cmdNext.Enabled = (clbSelectedADUsers.Items.Count > 0)

            Case 3
                lblHeaderHeading.Text = "Account Details"
                lblHeaderText.Text = "Account information for the new user account."

                lblPage3Text.Text = "Enter the account name, first name and last name etc for the new user account." & vbNewLine & _
                                    "The account name is required, the other fields are optional."

                ' An account name is the one required field. txtAccountName_TextChanged updates
                ' this same condition as the user types.
                cmdNext.Enabled = (txtAccountName.TextLength > 0)
                txtAccountName.Focus()
            Case 4
                lblHeaderHeading.Text = "Account Options"
                If _manageExistingUserAccountsMode Then
                    lblHeaderText.Text = "General options for the selected user accounts."
                    lblPage4Text.Text = "The account options specified here will apply to the user accounts selected when running this wizard."
                Else
                    lblHeaderText.Text = "General options for the new user account."
                    lblPage4Text.Text = "The account options specified here will apply to new user accounts created by this wizard." & vbNewLine & _
                                        "By default user accounts are enabled from the date of creation and do not expire."
                End If
            Case 5
                lblHeaderHeading.Text = "Active Directory Password"
                If _manageExistingUserAccountsMode Then
                    lblHeaderText.Text = "AD Password randomisation options for the selected user accounts."
                    lblPage5Text.Text = "The password randomisation options specified here will apply to the user accounts selected when running this wizard."
                Else
                    lblHeaderText.Text = "AD Password randomisation options for the new user account."
                    lblPage5Text.Text = "The password randomisation options specified here will apply to new accounts created using this wizard."
                End If
            Case 10
                lblHeaderHeading.Text = "Apply the configuration?"
                lblHeaderText.Text = "Are you ready to apply the user account changes to the directory?"
                lblPage10Text.Text = String.Format("The {0} has gathered all the information required to configure the user accounts.", _ApplicationProductName) & vbNewLine & vbNewLine & _
                        "Click Next to apply the configuration changes."
                ' Resets the caption on page 10. Page 11 changes it to Finish, so a Back move from
                ' 11 would otherwise leave Finish showing.
                cmdNext.Text = "&Next >"
            Case 11
                lblHeaderHeading.Text = "Directory update"
                lblHeaderText.Text = "The directory is being updated with the new user account details."
                lblPage11Text.Text = "Update Progress..."
                'disable next button
                ThreadSafe.SetControlEnabled(cmdNext, False)
                'change caption on next button to finish
                ThreadSafe.SetControlText(cmdNext, "&Finish")
                ThreadSafe.DoProgressBarPerformStep(prbProgress)
                ' The directory updates run on a background thread so the form keeps repainting
                ' and rtbProgress can show live output. Because it is a background thread, it will
                ' not keep the process alive if the application exits.
                Dim thrRun As New System.Threading.Thread(AddressOf DoWork)
                thrRun.Name = "DoWork"
                thrRun.IsBackground = True
                thrRun.Priority = Threading.ThreadPriority.BelowNormal
                thrRun.Start()
            Case 6
                'nothing to do
            Case 7
                'nothing to do
            Case 8
                'nothing to do
            Case 9
                'nothing to do
            Case 12
                'finished work so hide the window
                _flgFinishedWizard = True
                Me.DialogResult = DialogResult.OK
                Me.Close()
        End Select
    End Sub

    ''' <summary>
    ''' Runs on the worker thread started on page 11. For each account, every step is wrapped in its
    ''' own Try, so one failure is reported to the progress box and the event log and the loop goes
    ''' on to the next account. At the end, the whole progress text is copied to the event log and
    ''' Next is re-enabled.
    ''' </summary>
    Private Sub DoWork()
        Dim i As Integer

        ' randomized tells whether the feature is on globally (period greater than 0). randomize
        ' also needs the checkbox. For example, with the box checked and a period of 0, randomize
        ' is False, and RandomiseAdPasswordNow then stays False because it is never read.
        Dim randomized As Boolean = _globalSettings.RandomiseAdPasswordPeriod > 0
        Dim randomize As Boolean = ThreadSafe.GetCheckBoxChecked(chkRandomiseAdPassword) AndAlso randomized
        Dim RandomiseAdPasswordNow As Boolean
        If randomize Then
            RandomiseAdPasswordNow = ThreadSafe.GetCheckBoxChecked(chkRandomiseAdPasswordNow)
        End If

        If _manageExistingUserAccountsMode Then
            ' The progress bar maximum equals the number of paths, and each path gets exactly one
            ' step at the end of the loop body, so the bar fills whether an account succeeds or
            ' fails.
            ThreadSafe.SetProgressBarMaximum(prbProgress, _AccountDirectPaths.Length)
            For i = 0 To _AccountDirectPaths.Length - 1
                Dim userInfoLoaded As Boolean
                _user = New User(_AccountDirectPaths(i))
                Try
                    _user.LoadProtected()
                    userInfoLoaded = True
                Catch ex As Exception
                    AddToProgress(String.Format("- An error occurred while loading account information for ""{0}"". {1}", _user.AccountName, ex.Message))
                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("An error occurred while loading account information for ""{0}"" from the directory.{1}{2}", _user.AccountName, vbCrLf, ex.Message),
                                        EventLogEntryType.Error, 3702, _user.AccountSid)
                End Try
                Try
                    ' A successfully loaded account takes the option values from the wizard pages.
                    ' The Else branch instead runs a repair pass that tidies the PinGrid,
                    ' PinPhrase and PinPass settings of the account and then saves it.
                    If userInfoLoaded Then
                        AddToProgress(String.Format("- Updating account information for ""{0}""...", _user.AccountName), False)
                        _user.Enabled = Not ThreadSafe.GetCheckBoxChecked(chkAccountDisabled)
                        If ThreadSafe.GetCheckBoxChecked(chkValidFromAlways) Then
                            _user.ValidFrom = #1/1/1753#
                        Else
                            _user.ValidFrom = dtpValidFrom.Value
                        End If
                        If ThreadSafe.GetCheckBoxChecked(chkValidToAlways) Then
                            _user.ValidTo = #12/31/9998#
                        Else
                            _user.ValidTo = dtpValidTo.Value
                        End If
                        _user.GenerateUserSeed(False)
                        ' External accounts always get MobilePrivate and never have their AD
                        ' password options touched.
                        If ExternalUser Then
                            _user.MobilePrivate = True
                        Else
                            _user.MobilePrivate = ThreadSafe.GetCheckBoxChecked(chkMobilePrivate)

                            ' RandomiseAdPassword is only overwritten while the feature is on
                            ' globally. When the period is 0, each account keeps its stored
                            ' setting.
                            If randomized Then
                                _user.RandomiseAdPassword = randomize
                            End If

                            If RandomiseAdPasswordNow Then
                                ' A failed immediate reset is shown as a warning on its own line.
                                ' The account update still goes on to Save.
                                Try
                                    _user.ResetAdPassword(SymmetricCrypto.CreateRandomPassword(), True, True)
                                    AddToProgress("", True)
                                    AddToProgress("  AD password has been randomised.   ", False)
                                Catch ex As Exception
                                    AddToProgress("", True)
                                    AddToProgress(String.Format("  Warning: {0}", ex.Message), True)
                                End Try
                            End If
                        End If
                    Else
                        AddToProgress(String.Format("- Repairing user account  ""{0}""...", _user.AccountName), False)
                        _user.GenerateUserSeed(False)
                        If _user.PinGridEnabled Then
                            If _user.PinGridProvisioned Then
                                ' Only a matrix of 6 or 8 squares is kept. An unset MIP creation
                                ' date is filled with the current time, and a lifespan of 0 is
                                ' raised to 1. Any other size clears the MIP and disables PinGrid.
                                If (_user.PinGridMatrixNumberOfSquares = 6) Or (_user.PinGridMatrixNumberOfSquares = 8) Then
                                    If _user.PinGridMIPCreationDate = Date.MinValue Then
                                        _user.PinGridMIPCreationDate = Now()
                                    End If

                                    If _user.PinGridTokenLifespan = 0 Then
                                        _user.PinGridTokenLifespan = 1
                                    End If
                                Else
                                    _user.PinGridMIP = String.Empty
                                    _user.DisablePinGrid(False)
                                End If
                            Else
                                _user.DisablePinGrid(False)
                            End If
                        Else
                            _user.PinGridMIP = String.Empty
                        End If

                        ' An enabled but unprovisioned phrase is disabled. When the phrase is not
                        ' enabled, its stored answers are cleared to an empty array.
                        If _user.PinPhraseEnabled Then
                            If _user.PinPhraseProvisioned Then
                                If _user.PinPhraseTokenLifespan = 0 Then
                                    _user.PinPhraseTokenLifespan = 1
                                End If
                            Else
                                _user.DisablePinPhrase(False)
                            End If
                        Else
                            _user.PinPhraseAnswers = New String() {}
                        End If

                        If _user.PinPassEnabled Then
                            If _user.PinPassProvisioned Then
                                If _user.PinPassTokenLifespan = 0 Then
                                    _user.PinPassTokenLifespan = 1
                                End If
                                ' An empty PIN that is not the AD password causes PinPass to be
                                ' disabled only when the global settings enforce a PIN. A
                                ' non-empty PIN clears the AD-password flag, so the stored PIN is
                                ' what counts.
                                If String.IsNullOrEmpty(_user.PinPassPIN) Then
                                    If (Not _user.PinPassPINisADpassword) AndAlso _globalSettings.PinPassPINEnforced Then
                                        _user.DisablePinPass(False)
                                        _user.PinPassOTPLength = 0
                                    End If
                                Else
                                    _user.PinPassPINisADpassword = False
                                End If
                            Else
                                _user.DisablePinPass(False)
                            End If
                        Else
                            _user.DisablePinPass(False)
                            _user.PinPassOTPLength = 0
                        End If
                    End If
                    ' Both branches end here, so the loaded account and the repaired account are
                    ' each written with a single Save.
                    _user.Save(False)
                    AddToProgress("  Done.", True)
                Catch ex As Exception
                    AddToProgress(" " & ex.Message, True)
                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Unable to update account information for the user account ""{0}"". {1}", _user.AccountName, ex.Message),
                                        EventLogEntryType.Warning, 2706, _user.AccountSid)
                End Try
                ThreadSafe.DoProgressBarPerformStep(prbProgress)
            Next
        Else
            ' An external user is a single account built from the page 3 fields under Domain. For
            ' example, Domain "CORP" and account name "abc" give "CORP\abc". The progress bar
            ' therefore has a maximum of 1.
            If ExternalUser Then
                ThreadSafe.SetProgressBarMaximum(prbProgress, 1)
                Try
                    AddToProgress(String.Format("- Adding user account {0}...", _newUser), False)
                    _newUser = New User(String.Format("{0}\{1}", Domain, ThreadSafe.GetControlText(txtAccountName)))
                    _newUser.FirstName = ThreadSafe.GetControlText(txtFirstName)
                    _newUser.LastName = ThreadSafe.GetControlText(txtLastName)
                    _newUser.UPN = ThreadSafe.GetControlText(txtUPN)
                    _newUser.MailAddress = ThreadSafe.GetControlText(txtMailAddress)
                    _newUser.MobileNumber = ThreadSafe.GetControlText(txtMobileNumber)


                    _newUser.Enabled = Not ThreadSafe.GetCheckBoxChecked(chkAccountDisabled)
                    If ThreadSafe.GetCheckBoxChecked(chkValidFromAlways) Then
                        _newUser.ValidFrom = #1/1/1753#
                    Else
                        _newUser.ValidFrom = dtpValidFrom.Value
                    End If
                    If ThreadSafe.GetCheckBoxChecked(chkValidToAlways) Then
                        _newUser.ValidTo = #12/31/9998#
                    Else
                        _newUser.ValidTo = dtpValidTo.Value
                    End If

                    _newUser.Create()
                    AddToProgress("  Done.", True)
                Catch ex As Exception
                    AddToProgress(String.Format(" {0}", ex.Message), True)
                End Try

                ThreadSafe.DoProgressBarPerformStep(prbProgress)
            Else

                ' Each entry is an LDAP path added in cmdAdd_Click. Each account is created with
                ' the options from pages 4 and 5, and the progress bar takes one step per entry.
                ThreadSafe.SetProgressBarMaximum(prbProgress, _selectedUsers.Count)
                For Each userNameStartingWithNetbiosDomain As String In _selectedUsers
                    Try
                        AddToProgress(String.Format("- Adding user account {0}...", _newUser), False)
                        _newUser = New User(userNameStartingWithNetbiosDomain)
                        _newUser.Enabled = Not ThreadSafe.GetCheckBoxChecked(chkAccountDisabled)
                        If ThreadSafe.GetCheckBoxChecked(chkValidFromAlways) Then
                            _newUser.ValidFrom = #1/1/1753#
                        Else
                            _newUser.ValidFrom = dtpValidFrom.Value
                        End If
                        If ThreadSafe.GetCheckBoxChecked(chkValidToAlways) Then
                            _newUser.ValidTo = #12/31/9998#
                        Else
                            _newUser.ValidTo = dtpValidTo.Value
                        End If
                        _newUser.MobilePrivate = ThreadSafe.GetCheckBoxChecked(chkMobilePrivate)
                        _newUser.RandomiseAdPassword = randomize
                        _newUser.Create()
                        ' Randomising now happens only after Create succeeds. A failure is
                        ' reported as a warning and does not undo the account that was just
                        ' created.
                        If RandomiseAdPasswordNow Then
                            Try
                                _newUser.ResetAdPassword(SymmetricCrypto.CreateRandomPassword(), True, True)
                                AddToProgress("", True)
                                AddToProgress("  AD password has been randomised.   ", False)
                            Catch ex As Exception
                                AddToProgress("", True)
                                AddToProgress(String.Format("  Warning: {0}", ex.Message), True)
                            End Try

                        End If

                        AddToProgress("  Done.", True)
                    Catch ex As Exception
                        AddToProgress(String.Format(" {0}", ex.Message), True)
                    End Try

                    ThreadSafe.DoProgressBarPerformStep(prbProgress)

                Next
            End If

        End If
        ' Copies the whole progress text to the event log in pieces of at most 16000 characters
        ' before the completion line is added.
        WriteProgressToEventLog(ThreadSafe.GetControlText(Me.rtbProgress), 16000)
        AddToProgress("", True)
        AddToProgress(String.Format("The {0} is complete.", ApplicationProductName), True)
        ThreadSafe.SetControlEnabled(cmdNext, True)
    End Sub

    'update task assignment wizard progress window with progress statement of assignment in progress
    Friend Sub AddToProgress(ByVal UpdateText As String, Optional ByVal NewLine As Boolean = True)
        If NewLine Then
            UpdateText = UpdateText & vbCrLf
        End If
        ThreadSafe.SetAppendText(rtbProgress, UpdateText)
    End Sub

    ''' <summary>
    ''' Splits at the last line feed found at or before index maxLength, writes that part as one
    ''' entry and keeps looping on the remainder. For example, with 20000 characters and the last
    ''' line feed at index 15990, characters 0–15989 form the first entry, and the 4009 characters
    ''' after the line feed form the second.
    ''' </summary>
    Private Sub WriteProgressToEventLog(ByVal textBlock As String, ByVal maxLength As Integer)
        While textBlock.Length > maxLength
            Dim line As String
            Dim lastSpace As Integer = textBlock.LastIndexOf(vbLf, maxLength)
            line = textBlock.Substring(0, lastSpace)
            textBlock = textBlock.Substring(lastSpace + 1)
            EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Fenrirex New User Account Wizard log:{0}{1}", vbCrLf, line), EventLogEntryType.Information, 1703)
        End While

        If textBlock.Length > 0 Then
            EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Fenrirex New User Account Wizard log:{0}{1}", vbCrLf, textBlock), EventLogEntryType.Information, 1703)
        End If
    End Sub

    ''' <summary>
    ''' Steps forward one page, then runs through the skip checks in ascending order, so runs of
    ''' skipped pages chain together. For example, in manage mode, page 1 goes to 2, which is
    ''' skipped to 3, which is skipped to 4. From page 5, pages 6 to 9 are all skipped, so Next
    ''' lands on 10.
    ''' </summary>
    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        _currentPage += 1

        If _currentPage = 2 And _skipPage2 Then
            _currentPage += 1
        End If
        If _currentPage = 3 And _skipPage3 Then
            _currentPage += 1
        End If
        If _currentPage = 4 And _skipPage4 Then
            _currentPage += 1
        End If
        If _currentPage = 5 And _skipPage5 Then
            _currentPage += 1
        End If
        If _currentPage = 6 And _skipPage6 Then
            _currentPage += 1
        End If
        If _currentPage = 7 And _skipPage7 Then
            _currentPage += 1
        End If
        If _currentPage = 8 And _skipPage8 Then
            _currentPage += 1
        End If
        If _currentPage = 9 And _skipPage9 Then
            _currentPage += 1
        End If
        If _currentPage = 10 And _skipPage10 Then
            _currentPage += 1
        End If
        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Mirrors cmdNext_Click with the checks in descending order, so chained skips fold back. For
    ''' example, in manage mode without a Psm licence, Back from page 10 passes over pages 9 to 2
    ''' and lands on page 1.
    ''' </summary>
    Private Sub cmbBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        _currentPage -= 1

        If _currentPage = 10 And _skipPage10 Then
            _currentPage -= 1
        End If

        If _currentPage = 9 And _skipPage9 Then
            _currentPage -= 1
        End If
        If _currentPage = 8 And _skipPage8 Then
            _currentPage -= 1
        End If
        If _currentPage = 7 And _skipPage7 Then
            _currentPage -= 1
        End If
        If _currentPage = 6 And _skipPage6 Then
            _currentPage -= 1
        End If
        If _currentPage = 5 And _skipPage5 Then
            _currentPage -= 1
        End If
        If _currentPage = 4 And _skipPage4 Then
            _currentPage -= 1
        End If
        If _currentPage = 3 And _skipPage3 Then
            _currentPage -= 1
        End If
        If _currentPage = 2 And _skipPage2 Then
            _currentPage -= 1
        End If
        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Lays out the form in code. The header is 61 high at the top. Page 1 fills the 313-pixel area
    ''' from y 0, and pages 2 to 11 sit under the header at y 60 with height 253, so both end at
    ''' 313. The buttons go below the lines at y 328.
    ''' </summary>
    Private Sub InitSizes()
        Dim loc As New Point
        Dim siz As New Size

        ''Set window size
        siz.Width = 500
        siz.Height = 360
        Me.ClientSize = siz

        'Position header
        loc.X = 0
        loc.Y = 0
        siz.Width = 500
        siz.Height = 61
        panHeader.Size = siz
        panHeader.Location = loc

        loc.X = 0
        loc.Y = 0
        siz.Width = 500
        siz.Height = 313
        panPage1.Size = siz
        panPage1.Location = loc

        loc.X = 0
        loc.Y = 60
        siz.Width = 500
        siz.Height = 253
        panPage2.Size = siz
        panPage2.Location = loc

        panPage3.Size = siz
        panPage3.Location = loc

        panPage4.Size = siz
        panPage4.Location = loc

        panPage5.Size = siz
        panPage5.Location = loc

        panPage6.Size = siz
        panPage6.Location = loc

        panPage7.Size = siz
        panPage7.Location = loc

        panPage8.Size = siz
        panPage8.Location = loc

        panPage9.Size = siz
        panPage9.Location = loc

        panPage10.Size = siz
        panPage10.Location = loc

        panPage11.Size = siz
        panPage11.Location = loc

        loc.X = 0
        loc.Y = 0
        siz.Width = 164
        siz.Height = 313
        picPage1.Size = siz
        picPage1.Location = loc

        ''Position line top
        siz.Width = Me.Width
        siz.Height = 4
        loc.X = 0
        loc.Y = 60 - 4
        gpbLineTop.Size = siz
        gpbLineTop.Location = loc

        'Position line bottom
        loc.X = 0
        loc.Y = 311
        gpbLineBottom.Size = siz
        gpbLineBottom.Location = loc

        ''Position buttons
        siz.Width = 75
        siz.Height = 23

        cmdBack.Size = siz
        cmdNext.Size = siz
        cmdCancel.Size = siz

        loc.X = 255
        loc.Y = 328
        cmdBack.Location = loc

        loc.X = 330
        cmdNext.Location = loc

        loc.X = 415
        cmdCancel.Location = loc

        Me.CenterToScreen()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Moves the caret to the end and scrolls after every append, so the newest progress line stays
    ''' visible while DoWork runs.
    ''' </summary>
    Private Sub rtbProgress_TextChanged(sender As Object, e As EventArgs) Handles rtbProgress.TextChanged
        rtbProgress.SelectionStart = rtbProgress.TextLength
        rtbProgress.ScrollToCaret()
    End Sub


    ''' <summary>
    ''' Opens the AD object picker for several users. Only picks whose LDAP path belongs to the
    ''' wizard's Domain are kept. Each kept user is shown as "NETBIOS\name" with " (upn)" added when
    ''' a UPN exists, and is stored as an LDAP path with the server FQDN for DoWork.
    ''' </summary>
    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click

        Try
            Dim selectADObjectsRevisited As New Picker
            selectADObjectsRevisited.InitialOptions = Picker.DSOP_OPTIONS.MULTISELECT
            selectADObjectsRevisited.DirectorySearchScope = Picker.DSOP_SCOPE_TYPE.ENTERPRISE_DOMAIN _
                                                Or Picker.DSOP_SCOPE_TYPE.USER_ENTERED_UPLEVEL_SCOPE

            selectADObjectsRevisited.ADObjectTypeFilter_Both = Picker.DSOP_UPLEVEL_FILTER.USERS
            selectADObjectsRevisited.NTObjectTypeFilter = Picker.DSOP_DOWNLEVEL_FILTER.USERS
            selectADObjectsRevisited.ResultType = Picker.DSOP_SCOPE.DEFAULT_FILTER_USERS

            selectADObjectsRevisited.ShowDialog(Handle.ToInt32)
            Dim listText As String
            Dim netbiosDomain As String = String.Empty
            Dim aLdapPath As String

            Dim domainControllerManager As DomainControllerManager = Singleton.Instance().GetDomainControllerManager()

            netbiosDomain = domainControllerManager.GetNetBiosDomainNameFromDNS(_Domain)

            For Each item As ADPickerItem In selectADObjectsRevisited.Items
                If _Domain = ActiveDirectoryTools.GetDNSdomainFromLDAPpath(item.ADPath) Then

                    If String.IsNullOrEmpty(item.UPN) Then
                        listText = String.Format("{0}\{1}", netbiosDomain, item.Name)
                    Else
                        listText = String.Format("{0}\{1} ({2})", netbiosDomain, item.Name, item.UPN)
                    End If
                    ' Duplicates are detected by display text. Picking the same user twice adds
                    ' neither a second list entry nor a second path.
                    If Not clbSelectedADUsers.Items.Contains(listText) Then
                        clbSelectedADUsers.Items.Add(listText)
                        aLdapPath = domainControllerManager.GetLdapPathWithServerFQDN(item.ADPath)
                        _selectedUsers.Add(aLdapPath)
                        _selectedUserPaths(listText) = aLdapPath
                    End If
                End If
            Next
        Catch ex As Exception
            ThreadSafe.MmcMessageBox(String.Format("An error occurred while adding AD user accounts.{0}{1}", vbCrLf, ex.Message),
                               MessageBoxIcon.Error, "Add AD user accounts", Me)
        End Try

        ' Runs whether or not the picker raised an error, so Next always matches the current list
        ' contents.
        cmdNext.Enabled = (clbSelectedADUsers.Items.Count > 0)

    End Sub

    Private Sub cmdRemoveSelectedADUser_Click(sender As Object, e As EventArgs) Handles cmdRemoveSelectedADUser.Click
        If clbSelectedADUsers.CheckedItems.Count > 0 Then
            If ThreadSafe.MmcMessageBox(String.Format("Are you want to remove the {0} selected AD users from the list?", clbSelectedADUsers.CheckedItems.Count),
                               MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2,
                               "Remove selected AD users", Me) = Windows.Forms.DialogResult.Yes Then
                ' The checked items are copied first, because removing entries from Items changes
                ' the CheckedItems collection while it is being iterated.
                Dim checkedItems As New ArrayList()
                checkedItems.AddRange(clbSelectedADUsers.CheckedItems)
                For Each selctedItem In checkedItems
                    clbSelectedADUsers.Items.Remove(selctedItem)
                    Dim removedPath As String = Nothing
                    If _selectedUserPaths.TryGetValue(CStr(selctedItem), removedPath) Then
                        _selectedUsers.Remove(removedPath)
                        _selectedUserPaths.Remove(CStr(selctedItem))
                    End If
                Next
                checkedItems = Nothing
            End If
        End If
        cmdNext.Enabled = (clbSelectedADUsers.Items.Count > 0)
    End Sub

    Private Sub chkValidFromAlways_CheckedChanged(sender As Object, e As EventArgs) Handles chkValidFromAlways.CheckedChanged
        dtpValidFrom.Enabled = Not chkValidFromAlways.Checked
    End Sub
    Private Sub chkValidToAlways_CheckedChanged(sender As Object, e As EventArgs) Handles chkValidToAlways.CheckedChanged
        dtpValidTo.Enabled = Not chkValidToAlways.Checked
    End Sub

    Private Sub chkRandomiseAdPassword_CheckedChanged(sender As Object, e As EventArgs) Handles chkRandomiseAdPassword.CheckedChanged
        ' Unchecking periodic randomisation disables "randomise now". DoWork also ignores the
        ' "now" box whenever randomize is False.
        chkRandomiseAdPasswordNow.Enabled = chkRandomiseAdPassword.Checked
    End Sub

    Private Sub txtAccountName_TextChanged(sender As Object, e As EventArgs) Handles txtAccountName.TextChanged
        txtUPN.Text = String.Format("{0}@{1}", txtAccountName.Text.ToLower, _Domain.ToLower)
        cmdNext.Enabled = (txtAccountName.TextLength > 0)
    End Sub
End Class
