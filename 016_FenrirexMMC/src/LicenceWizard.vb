Imports Fenrirex.Core
Imports Fenrirex.Core.EventLogs
Imports Fenrirex.Core.Licensing
Imports System.Threading
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml

Public Class LicenceWizard

    ''' <summary>
    ''' Becomes True only in the page 12 step of DoPageWork; the Closing handler reads it to tell a
    ''' finish from a cancel.
    ''' </summary>
    Public ReadOnly Property FinishedWizard As Boolean
        Get
            Return _FinishedWizard
        End Get
    End Property
    ''' <summary>
    ''' Must be set before the form loads, because Load throws ApplicationException when it is
    ''' Nothing; every licence lookup, download, save and activation goes through it.
    ''' </summary>
    Public Property LicenceManager As LicenceManager
    ''' <summary>
    ''' Source name for every event log entry written here; Load replaces a null or empty value with
    ''' a default from EventLogs.
    ''' </summary>
    Public Property EventLogSource As String
    ''' <summary>
    ''' When True, page 2 is skipped even if licences exist; it is applied after the
    ''' existing-licence check, so it overrides that check.
    ''' </summary>
    Public Property SkipExistingLicenceInfoPage As Boolean

    Private _FinishedWizard As Boolean
    ''' <summary>
    ''' One-based index of the current page: values 1 to 11 are panels, and 12 is the finish step
    ''' that only DoPageWork handles.
    ''' </summary>
    Private _currentPage As Integer = 1
    Private _closeNowFlag As Boolean 'Stops injected clicks from closeing
    Private _restartMmcFlag As Boolean 'Notifies the user that the MMC needs to be restared post wizard completion
    Private _skipPage2 As Boolean 'Existing Licence Information Page
    Private _skipPage3 As Boolean 'Licence Option Page
    Private _skipPage4 As Boolean 'Contact Page
    Private _skipPage5 As Boolean 'Product Selection Page
    ''' <summary>
    ''' _skipPage6 to _skipPage10 are set True in Load and assigned nowhere else in this class, so
    ''' Next and Back always pass over pages 6 to 10.
    ''' </summary>
    Private _skipPage6 As Boolean
    Private _skipPage7 As Boolean
    Private _skipPage8 As Boolean
    Private _skipPage9 As Boolean
    Private _skipPage10 As Boolean
    Private _wizardName As String = "Fenrirex Licence Wizard"
    ''' <summary>
    ''' Result of the connection test in Load; it controls the online licence options and the Next
    ''' button on the upgrade page.
    ''' </summary>
    Private _internetConnection As Boolean
    ''' <summary>
    ''' Set when an installed licence carries one of the two legacy product names; it switches page
    ''' 2 and DoWork to the upgrade path.
    ''' </summary>
    Private _upgradeLicences As Boolean

    Private Sub frmWizard_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        ' Falls back to a default log source when the host didn't set one.
        If String.IsNullOrEmpty(EventLogSource) Then
            EventLogSource = EventLogs.FenrirexMMC
        End If

        ' Stops here early, because nearly every later step dereferences LicenceManager.
        If LicenceManager Is Nothing Then
            Throw New ApplicationException("A LicenceManager object was not set.")
        End If

        Me.Text = _wizardName
        InitSizes()
        cmdCancel.Enabled = True

        'This will be set after it is confirmed that no licences exist.
        _skipPage2 = False
        _skipPage3 = False
        _skipPage4 = False
        _skipPage5 = False
        ' Pages 6 to 10 start out skipped, so in a normal run Next goes from page 5 straight to
        ' the progress page 11.
        _skipPage6 = True
        _skipPage7 = True
        _skipPage8 = True
        _skipPage9 = True
        _skipPage10 = True

        'Check for Internet connectivity to the global host
        Dim testConnection = HttpUtil.Create(True, True, True, False, Nothing).TestConnection(15)
        _internetConnection = testConnection.Item1

        ' The free, trial and key options all need the licence server; without a connection, only
        ' the file import option stays usable, and it is given the selection.
        If _internetConnection Then
            rbtGetFreeLicence.Enabled = True
            rbtGetTrialLicence.Enabled = True
            rbtLicenceKey.Enabled = True
            lblInternetConnection.Visible = False
        Else
            rbtGetFreeLicence.Enabled = False
            rbtGetTrialLicence.Enabled = False
            rbtLicenceKey.Enabled = False
            rbtImportLicenceFile.Select()
            lblInternetConnection.Visible = True
            lblInternetConnection.Text = $"Warning: Internet connection not found.{vbNewLine}{testConnection.Item2}"
        End If

        ' Runs after the defaults above, so the upgrade skips and the SkipExistingLicenceInfoPage
        ' override it sets take precedence over them.
        UpdateExistingLicenceDetails()
        ActivatePage(_currentPage)

    End Sub

    ''' <summary>
    ''' Fills the existing-licence combo and decides two things: whether page 2 is shown and whether
    ''' the upgrade path is used. The Or checks both products, so a single installed licence of
    ''' either kind is enough to show page 2.
    ''' </summary>
    Private Sub UpdateExistingLicenceDetails()
        'Populate a combo box with existing licences
        If LicenceManager.HasLicence(LicenceProducts.MFA) Or LicenceManager.HasLicence(LicenceProducts.PSM) Then
            _skipPage2 = False
            cmbProduct.Items.Clear()
            If LicenceManager.HasLicence(LicenceProducts.MFA) Then
                cmbProduct.Items.Add(LicenceManager.GetLicenceDetails(LicenceProducts.MFA).ProductName)
            End If
            If LicenceManager.HasLicence(LicenceProducts.PSM) Then
                cmbProduct.Items.Add(LicenceManager.GetLicenceDetails(LicenceProducts.PSM).ProductName)
            End If
            ' Setting the index raises SelectedIndexChanged, which fills the detail boxes for the
            ' first product; at least one item exists here because the outer condition required a
            ' licence.
            cmbProduct.SelectedIndex = 0

            'If the previous product version was installed then guide the user to obtain a new licence
            If (LicenceManager.HasLicence(LicenceProducts.MFA) AndAlso LicenceManager.GetLicenceDetails(LicenceProducts.MFA).ProductName.Contains("Fenrirex Authentication Server")) Or
                (LicenceManager.HasLicence(LicenceProducts.PSM) AndAlso LicenceManager.GetLicenceDetails(LicenceProducts.PSM).ProductName.Contains("Fenrirex Password Policy Agent")) Then
                ' Upgrade mode leaves no choices to make, so pages 3 to 5 are skipped; if
                ' SkipExistingLicenceInfoPage is also set, Next on page 1 goes straight to page
                ' 11.
                _upgradeLicences = True
                _skipPage3 = True
                _skipPage4 = True
                _skipPage5 = True
            End If
        Else
            ' No licences are installed, so page 2 has nothing to show.
            _skipPage2 = True
        End If

        If SkipExistingLicenceInfoPage Then
            _skipPage2 = True
        End If

    End Sub

    ''' <summary>
    ''' Runs for every close, including the Close from the finish step and from Cancel. When
    ''' _closeNowFlag is True nothing here runs and the close goes ahead. A finished wizard hides
    ''' itself before any restart notice. An unfinished one asks for confirmation, and answering No
    ''' sets e.Cancel so the form stays open.
    ''' </summary>
    Private Sub frmWizard_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing

        If _closeNowFlag = False Then
            If Me.FinishedWizard Then
                Me.Hide()
                If _restartMmcFlag = True Then
                    ThreadSafe.MmcMessageBox("Please restart the Fenrirex Management Console for the licence changes to take effect.", MessageBoxIcon.Exclamation, _wizardName, Me)
                End If
            Else
                ' Button2 makes No the default, so pressing Enter does not cancel the wizard.
                If ThreadSafe.MmcMessageBox("Are you sure want to cancel the " & _wizardName & "?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, _wizardName, Me) = DialogResult.Yes Then
                    Me.DialogResult = DialogResult.Cancel
                Else
                    e.Cancel = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Hides every panel, then shows the one for intPageNumber and sets Back, Next and Cancel;
    ''' DoPageWork runs last and may override the Next state set here. A page number with no case,
    ''' such as 12, leaves every panel hidden and leaves the rest to DoPageWork.
    ''' </summary>
    Private Sub ActivatePage(ByVal intPageNumber As Integer)
        ' turn all pages Off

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

        Select Case intPageNumber

            Case 1
                panHeader.Visible = False
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = False
                Me.cmdCancel.Enabled = True
                Me.panPage1.Visible = True
                ' The bottom divider takes the colour of the full-height page 1 panel; DoPageWork
                ' puts back the form colour on every other page.
                Me.gpbLineBottom.BackColor = Me.panPage1.BackColor

            Case 2
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = True
                Me.cmdCancel.Enabled = True
                Me.panPage2.Visible = True

            Case 3
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = True
                Me.cmdCancel.Enabled = True
                Me.panPage3.Visible = True

            Case 4
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = True
                Me.cmdCancel.Enabled = True
                Me.panPage4.Visible = True
            Case 5
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = True
                Me.cmdCancel.Enabled = True
                Me.panPage5.Visible = True
            Case 6
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = True
                Me.cmdCancel.Enabled = True
                Me.panPage6.Visible = True
            Case 7
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = True
                Me.cmdCancel.Enabled = True
                Me.panPage7.Visible = True
            Case 8
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = True
                Me.cmdCancel.Enabled = True
                Me.panPage8.Visible = True
            Case 9
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = True
                Me.cmdCancel.Enabled = True
                Me.panPage9.Visible = True
            Case 10
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                Me.cmdBack.Enabled = True
                Me.cmdCancel.Enabled = True
                Me.panPage10.Visible = True
            Case 11
                panHeader.Visible = True
                Me.cmdNext.Enabled = True
                ' Back and Cancel are off while DoWork runs, so the wizard buttons can't leave the
                ' page mid-run; Next is enabled here, but DoPageWork turns it off straight away.
                Me.cmdBack.Enabled = False
                Me.cmdCancel.Enabled = False
                Me.panPage11.Visible = True
        End Select

        DoPageWork(intPageNumber)

    End Sub

    ''' <summary>
    ''' Sets each page's text and works out again whether Next may be used, which is needed because
    ''' ActivatePage always enables Next first. It also starts the background work on page 11 and
    ''' finishes the wizard on page 12; pages 6 to 9 have no case here.
    ''' </summary>
    Private Sub DoPageWork(ByVal intPageNumber As Integer)

        If intPageNumber <> 1 Then Me.gpbLineBottom.BackColor = Me.BackColor

        Select Case intPageNumber

            Case 1 'Introduction
                Me.lblWelcome.Text = "Welcome to the " & _wizardName
                Me.lblPage1Text.Text = "This Wizard will allow you to easily request, upgrade, install and activate an Fenrirex product licence. Each licence type provides full product functionality although they may be time limited."
                Me.lblContinue.Text = "To continue, click Next."
                Me.TopMost = True

            Case 2 'Existing Licence Information
                If _upgradeLicences Then
                    Me.lblHeaderHeading.Text = "Licence Upgrade"
                    Me.lblHeaderText.Text = "Details of the currently installed licences from a previous product version"
                    Me.lblPage2Text.Text = "The existing licences will be upgraded over the Internet, where possible, with new licences for this product. Click Next to perform the upgrade."
                    Me.gbpCurrentLicenceInformation.Text = "Previous Licence Information"
                    ' The upgrade needs the licence server, so without a connection the user can
                    ' only go back or cancel from this page.
                    Me.cmdNext.Enabled = _internetConnection
                Else
                    Me.lblHeaderHeading.Text = "Existing Licences"
                    Me.lblHeaderText.Text = "Details of the currently installed licences"
                    Me.lblPage2Text.Text = "An existing licence can be replaced with a new licence or an additional licence added for another product. If you do not wish to replace or add a licence, cancel the wizard now."
                    Me.gbpCurrentLicenceInformation.Text = "Current Licence Information"
                End If

            Case 3 'Licence Option Page
                Me.lblHeaderHeading.Text = "Licence type"
                Me.lblHeaderText.Text = "Apply an existing licence, request a free or trial licence."
                Me.lblPage3Text.Text = "A licence can be requested over the Internet and installed immediately. You can also import an offline licence file or enter your licence key."
                ' Applies the radio button rules again each time page 3 is shown, because
                ' CheckedChanged fires only when the selection changes, and Next would otherwise
                ' keep the True that ActivatePage gave it. Free and trial need the contact and
                ' product pages, while a file or a key skips them.
                If Me.rbtGetFreeLicence.Checked Then
                    Me.grpExtistingLicenceKey.Enabled = False
                    Me.cmdImportOfflineLicenceBrowse.Visible = False
                    _skipPage4 = False
                    _skipPage5 = False
                    Me.cmdNext.Enabled = True
                ElseIf Me.rbtGetTrialLicence.Checked Then
                    Me.grpExtistingLicenceKey.Enabled = False
                    Me.cmdImportOfflineLicenceBrowse.Visible = False
                    _skipPage4 = False
                    _skipPage5 = False
                    Me.cmdNext.Enabled = True
                ElseIf Me.rbtImportLicenceFile.Checked Then
                    Me.cmdImportOfflineLicenceBrowse.Visible = True
                    Me.grpExtistingLicenceKey.Enabled = False
                    _skipPage4 = True
                    _skipPage5 = True
                    ' Import needs a chosen file, so Next stays off until the browse handler has
                    ' stored a file name.
                    Me.cmdNext.Enabled = Not String.IsNullOrEmpty(ofdImportLicenceFile.FileName)
                ElseIf Me.rbtLicenceKey.Checked Then
                    Me.cmdImportOfflineLicenceBrowse.Visible = False
                    Me.grpExtistingLicenceKey.Enabled = True
                    _skipPage4 = True
                    _skipPage5 = True
                    ' Next is allowed only for a key that passes IsLicenceKeyValid.
                    Me.cmdNext.Enabled = IsLicenceKeyValid(Me.txtExistingLicenceKey.Text)
                End If

            Case 4 'Contact Page
                Me.lblPage4Text.Text = "Please provide valid company information as it will be included in the issued licence." & vbCrLf & vbCrLf & "Note: All fields must be completed to continue."
                If Me.rbtGetFreeLicence.Checked Then
                    Me.lblHeaderHeading.Text = "Free 10 user licence"
                    Me.lblHeaderText.Text = "Free 10 user Licence registration details."
                    ' Free licences are fixed at 10 users, and the count can't be edited.
                    ThreadSafe.SetControlValue(Me.nudNumberOfLicences, 10)
                    ThreadSafe.SetControlEnabled(Me.nudNumberOfLicences, False)
                ElseIf Me.rbtGetTrialLicence.Checked Then
                    Me.lblHeaderHeading.Text = "30 day trial licence"
                    Me.lblHeaderText.Text = "30 day trial Licence registration details."
                    ThreadSafe.SetControlEnabled(Me.nudNumberOfLicences, True)
                    ' Not awaited, so the page appears at once and the count arrives later; if the
                    ' count fails, the box is set to 0, which keeps Next disabled until the user
                    ' enters a number.
                    UpdateNumberOfUsers()
                End If

                ' Uses the same thresholds as the contact change handler: more than 2 characters
                ' for the names, 4 for the email and 6 for the phone, and a count above 0. Only
                ' lengths count here; the email format and domain checks run in
                ' txtEmail_Validating.
                If Me.txtContactName.TextLength > 2 And Me.txtCompanyName.TextLength > 2 And Me.txtEmail.TextLength > 4 And Me.txtPhone.TextLength > 6 And Me.nudNumberOfLicences.Value > 0 Then
                    Me.cmdNext.Enabled = True
                Else
                    Me.cmdNext.Enabled = False
                End If

            Case 5 'Product Selection Page
                Me.lblHeaderHeading.Text = "Product Selection"
                Me.lblHeaderText.Text = "Choose which product licences to install"
                Me.lblPage5Text.Text = "Select all the products which you are would like a licence for and the " & _wizardName & " will register your details and install a licence for each one."

            Case 10 'Confirmation Page
                Me.lblHeaderHeading.Text = "Apply the configuration?"
                Me.lblHeaderText.Text = "Are you ready to apply the directory settings?"
                Me.lblPage10Text.Text = "The " & _wizardName & " has gathered all the information required to configure the licence." & vbNewLine & vbNewLine & "Click Next to apply the configuration changes."
                Me.cmdNext.Text = "&Next >"

            Case 11 'Do Work
                Me.lblHeaderHeading.Text = "Licence configuration"
                Me.lblHeaderText.Text = _wizardName & " is requesting a licence."
                Me.lblPage11Text.Text = "Update Progress..."
                ' Next stays off until DoWork finishes or fails, and its label is changed to
                ' Finish, so the click after the run leads to page 12.
                ThreadSafe.SetControlEnabled(Me.cmdNext, False)
                ThreadSafe.SetControlText(Me.cmdNext, "&Finish")
                ThreadSafe.DoProgressBarPerformStep(Me.prbProgress)
                ' Runs on a background thread so the network calls and the service restart don't
                ' block the form; IsBackground lets the process exit without waiting for it.
                Dim newThread As New Thread(AddressOf DoWork) With {.Name = "DoWork", .IsBackground = True, .Priority = ThreadPriority.BelowNormal}
                newThread.Start()

            Case 12 'Finish
                ' Set before Close, so the Closing handler treats this as a finish, not a cancel.
                _FinishedWizard = True
                Me.DialogResult = DialogResult.OK
                Me.Close()

        End Select

    End Sub

    ''' <summary>
    ''' Works in two stages. First it collects keys: upgrade keys, newly registered free or trial
    ''' keys, or the user's own key. Then it turns those keys, or an imported file, into licence
    ''' XML, saves and activates each licence, and restarts the service. licencesRequested and
    ''' licencesData are local, so a retry starts with empty lists and repeats every request. A
    ''' failure in the key stage makes the bar look complete, enables Next and swaps Back for Retry.
    ''' </summary>
    Private Sub DoWork()
        Dim licenceDetails As LicenceDetails
        Dim licencesRequested As New List(Of String)

        If _upgradeLicences Then
            'Perform a licence upgrade
            AddToProgress("Processing licence upgrade...")
            Try
                If LicenceManager.HasLicence(LicenceProducts.MFA) Then
                    AddToProgress("")
                    AddToProgress("- Requesting MFA upgrade licence...", False)
                    ' The upgrade key is looked up from the installed licence's key; an empty
                    ' result means there is no upgrade, and the old licence is then removed
                    ' outright.
                    Dim licenceKey = LicenceManager.DownloadUpgradeLicenceCode(LicenceManager.GetLicenceDetails(LicenceProducts.MFA).LicenceKey)
                    AddToProgress("  Done.")
                    If String.IsNullOrEmpty(licenceKey) Then
                        AddToProgress("  No new licence was found, please contact sales@vendor.example for assistance.")
                        ' After the removal no key is added for this product, so stage two has
                        ' nothing to save for it.
                        LicenceManager.RemoveLicence(LicenceProducts.MFA)
                        AddToProgress("  The previous licence has been removed.")
                    Else
                        AddToProgress("  New MFA Licence Key: " & licenceKey)
                        licencesRequested.Add(licenceKey)
                        'Event 1715 will be logged when the licence key is received
                        EventLog.WriteEntry(EventLogSource, $"The {_wizardName} has found an upgrade licence ({licenceKey}).", EventLogEntryType.Information, 1715)
                    End If
                End If
            Catch ex As Exception
                AddToProgress("Error: An unexpected error occurred getting a MFA upgrade Licence Key.")
                AddToProgress(ex.Message)
                'Event 3713 will be logged for an error
                EventLog.WriteEntry(EventLogSource, $"An error occurred during the {_wizardName} .{vbCrLf} {ThreadSafe.GetControlText(rtbProgress)}", EventLogEntryType.Error, 3713)
                ' Setting the maximum to the current value makes the progress bar look complete.
                ThreadSafe.SetProgressBarMaximum(prbProgress, ThreadSafe.GetControlValue(prbProgress))
                ThreadSafe.SetControlEnabled(cmdNext, True)
                ThreadSafe.SetControlVisible(cmdBack, False)
                ' Retry sits in the same place as Back, so Back is hidden before Retry is shown;
                ' Retry runs DoWork again from the top.
                ThreadSafe.SetControlVisible(cmdRetry, True)
                Exit Sub
            End Try
            ' A failure here exits before stage two, so an MFA key found earlier in this run is
            ' not saved, and a retry requests it again.
            Try
                If LicenceManager.HasLicence(LicenceProducts.PSM) Then
                    AddToProgress("")
                    AddToProgress("- Requesting PSM upgrade licence...", False)
                    Dim licenceKey = LicenceManager.DownloadUpgradeLicenceCode(LicenceManager.GetLicenceDetails(LicenceProducts.PSM).LicenceKey)
                    AddToProgress("  Done.")
                    If String.IsNullOrEmpty(licenceKey) Then
                        AddToProgress("  No new licence was found, please contact sales@vendor.example for assistance.")
                        LicenceManager.RemoveLicence(LicenceProducts.PSM)
                        AddToProgress("  The previous licence has been removed.")
                    Else
                        AddToProgress("  PSM Licence Key: " & licenceKey)
                        licencesRequested.Add(licenceKey)
                        'Event 1715 will be logged when the licence key is received
                        EventLog.WriteEntry(EventLogSource, $"The {_wizardName} has found an upgrade licence ({licenceKey}).", EventLogEntryType.Information, 1715)
                    End If
                End If
            Catch ex As Exception
                AddToProgress("Error: An unexpected error occurred getting a PSM upgrade Licence Key.")
                AddToProgress(ex.Message)
                'Event 3713 will be logged for an error
                EventLog.WriteEntry(EventLogSource, $"An error occurred during the {_wizardName} .{vbCrLf} {ThreadSafe.GetControlText(rtbProgress)}", EventLogEntryType.Error, 3713)
                ThreadSafe.SetProgressBarMaximum(prbProgress, ThreadSafe.GetControlValue(prbProgress))
                ThreadSafe.SetControlEnabled(cmdNext, True)
                ThreadSafe.SetControlVisible(cmdBack, False)
                ThreadSafe.SetControlVisible(cmdRetry, True)
                Exit Sub
            End Try
        Else
            'Obtain free/trial licences derived from the contact page information
            AddToProgress("Processing online licences...")
            Try

                ' The import option adds no key here; stage two reads the file instead.
                If ThreadSafe.GetRadioButtonChecked(Me.rbtGetFreeLicence) Or ThreadSafe.GetRadioButtonChecked(Me.rbtGetTrialLicence) Then
                    ' Both products share one request object, and only ProductName changes between
                    ' the two downloads, so the contact details and Quantity are the same for
                    ' each. CInt throws on spin box text that isn't a number, which lands in the
                    ' catch below.
                    Dim trialLicence = New Licensing.Data.TrialLicence With {
                        .DirectoryId = Singleton.Instance.GetGlobalSettings.DirectoryID,
                        .CustName = ThreadSafe.GetControlText(Me.txtCompanyName),
                        .ContactName = ThreadSafe.GetControlText(Me.txtContactName),
                        .Email = ThreadSafe.GetControlText(Me.txtEmail),
                        .Telephone = ThreadSafe.GetControlText(Me.txtPhone),
                        .Quantity = CInt(ThreadSafe.GetControlText(Me.nudNumberOfLicences))
                    }
                    ' Either box, both or neither may be checked; with neither, no key is
                    ' requested and stage two saves nothing.
                    If chkMfaLicence.Checked Then
                        trialLicence.ProductName = LicenceManager.GetProductName(LicenceProducts.MFA)
                        AddToProgress("")
                        AddToProgress("- Registering MFA licence...", False)
                        Dim licenceKey = LicenceManager.DownloadTrialLicenceCode(trialLicence)
                        AddToProgress("  Done.")
                        AddToProgress("  MFA Licence Key: " & licenceKey)
                        licencesRequested.Add(licenceKey)
                        'Event 1715 will be logged when the licence key is received
                        EventLog.WriteEntry(EventLogSource, $"The {_wizardName} has created a new online licence ({licenceKey}).", EventLogEntryType.Information, 1715)
                    End If
                    If chkPsmLicence.Checked Then
                        trialLicence.ProductName = LicenceManager.GetProductName(LicenceProducts.PSM)
                        AddToProgress("")
                        AddToProgress("- Registering PSM licence...", False)
                        Dim licenceKey = LicenceManager.DownloadTrialLicenceCode(trialLicence)
                        AddToProgress("  Done.")
                        AddToProgress("  PSM Licence Key: " & licenceKey)
                        licencesRequested.Add(licenceKey)
                        'Event 1715 will be logged when the licence key is received
                        EventLog.WriteEntry(EventLogSource, $"The {_wizardName} has created a new online licence ({licenceKey}).", EventLogEntryType.Information, 1715)
                    End If
                ElseIf ThreadSafe.GetRadioButtonChecked(Me.rbtLicenceKey) Then 'Use a key provided by the user
                    ' A typed key is used as it is; IsLicenceKeyValid checked it before Next was
                    ' allowed on page 3.
                    licencesRequested.Add(ThreadSafe.GetControlText(Me.txtExistingLicenceKey))
                End If
                ThreadSafe.DoProgressBarPerformStep(Me.prbProgress)

            Catch ex As Exception
                AddToProgress("Error: An unexpected error occurred registering a licence.")
                AddToProgress(ex.Message)
                'Event 3715 will be logged for an error
                EventLog.WriteEntry(EventLogSource, $"An error occurred during the {_wizardName} .{vbCrLf} {ThreadSafe.GetControlText(rtbProgress)}", EventLogEntryType.Error, 3715)
                ThreadSafe.SetProgressBarMaximum(prbProgress, ThreadSafe.GetControlValue(prbProgress))
                ThreadSafe.SetControlEnabled(cmdNext, True)
                ThreadSafe.SetControlVisible(cmdBack, False)
                ThreadSafe.SetControlVisible(cmdRetry, True)
                Exit Sub
            End Try
        End If

        'Download all the licences and save the licence XML
        Dim licencesData As New List(Of String)
        Try
            AddToProgress("")
            If ThreadSafe.GetRadioButtonChecked(Me.rbtImportLicenceFile) Then
                'Read in the licence from file
                Dim licenceXML = New XmlDocument
                ' With no resolver, external references in the document, such as DTDs or entities,
                ' are not fetched while it loads.
                licenceXML.XmlResolver = Nothing
                AddToProgress("- Reading licence file...", False)
                ' A load failure here is outside the inner Try, so it ends the run through the
                ' outer catch, which does not offer Retry.
                licenceXML.Load(ofdImportLicenceFile.FileName)
                Try
                    ' A parse failure only reports the error; licencesData stays empty and nothing
                    ' is saved.
                    licenceDetails = New LicenceDetails(licenceXML)
                    licencesData.Add(licenceDetails.LicenceXML)
                    AddToProgress("  Done.")
                Catch ex As Exception
                    AddToProgress($"  Error: {ex.Message}")
                End Try
            Else
                'Download the licence information using the key
                For Each licenceKey In licencesRequested
                    ' The line ends here because the outcome, Done or an error, is written on the
                    ' next line.
                    AddToProgress($"- Downloading licence using key: {licenceKey}...", True)

                    Dim licenceData As String
                    Try
                        'Copy the licence data that can be used when presenting the licence
                        licenceData = LicenceManager.DownloadLicenceXml(licenceKey)
                    Catch ex As Exception
                        AddToProgress($"Error: {ex.Message}")
                        ' A failed download becomes an empty string, so this key is skipped and
                        ' the loop moves on to the next one.
                        licenceData = String.Empty
                    End Try

                    If Not String.IsNullOrEmpty(licenceData) Then
                        Try
                            licenceDetails = New LicenceDetails(licenceData)
                            AddToProgress("  Done.")
                            'If this is a legacy product then download the upgrade licence
                            If licenceDetails.ProductName.Contains("Fenrirex Authentication Server") Or
                                licenceDetails.ProductName.Contains("Fenrirex Password Policy Agent") Then
                                'Check for a upgrade licence
                                AddToProgress("- A legacy key was provided, checking for new licence...", False)
                                ' A key for a legacy product is never saved itself; only the
                                ' upgrade licence found for it is added. For example, a typed key
                                ' whose licence names a legacy product triggers this lookup, and
                                ' if no upgrade key comes back, nothing is added for that key.
                                Dim newLicenceKey = LicenceManager.DownloadUpgradeLicenceCode(licenceDetails.LicenceKey)
                                If String.IsNullOrEmpty(newLicenceKey) Then
                                    AddToProgress("  No new licence was found.")
                                    AddToProgress("  Please contact sales@vendor.example for assistance.")
                                Else
                                    AddToProgress("  Upgrade licence found.")
                                    'Try to download the upgrade licence
                                    AddToProgress("- Requesting upgrade licence...", False)
                                    Try
                                        'Copy the licence data that can be used when presenting the licence
                                        licenceData = LicenceManager.DownloadLicenceXml(newLicenceKey)
                                    Catch ex As Exception
                                        AddToProgress($"Error: {ex.Message}")
                                        licenceData = String.Empty
                                    End Try
                                    If Not String.IsNullOrEmpty(licenceData) Then
                                        Try
                                            licenceDetails = New LicenceDetails(licenceData)
                                            AddToProgress("  Done.")
                                            ' licenceData now holds the upgrade XML, and that is
                                            ' what gets saved.
                                            licencesData.Add(licenceData)
                                            'Event 1715 will be logged when the licence key is received
                                            EventLog.WriteEntry(EventLogSource, $"The {_wizardName} has found an upgrade licence ({newLicenceKey}).", EventLogEntryType.Information, 1715)
                                        Catch ex As Exception
                                            AddToProgress($"  Error: {ex.Message}")
                                        End Try
                                    End If
                                End If
                            Else
                                ' Licences for current products are added unchanged.
                                licencesData.Add(licenceData)
                            End If
                        Catch ex As Exception
                            AddToProgress($"  Error: {ex.Message}")
                        End Try
                    End If
                Next
            End If

            'Save the validated licence information
            For Each licenceData In licencesData
                ' Each entry is parsed again; all of these strings parsed without error above.
                licenceDetails = New LicenceDetails(licenceData)
                'Check that the licence has not expired
                If licenceDetails.HasExpired Then
                    ' Expired licences are shown and logged as a warning but not saved, and the
                    ' loop goes on to the next entry.
                    AddToProgress("")
                    AddToProgress($"  The licence with the Licence Key {licenceDetails.LicenceKey} has already expired and can no longer be used.")
                    EventLog.WriteEntry(EventLogSource, $"The licence with the Licence Key {licenceDetails.LicenceKey} has already expired and can no longer be used.", EventLogEntryType.Warning, 2708)
                Else
                    'Display licence details
                    Dim licenceInfo = New StringBuilder
                    licenceInfo.AppendLine()
                    licenceInfo.AppendLine("- Licence details...")
                    licenceInfo.AppendLine($"Product Name: {licenceDetails.ProductName}")
                    licenceInfo.AppendLine($"Company Name: {licenceDetails.Customer}")
                    licenceInfo.AppendLine($"Number of Users: {licenceDetails.Quantity}")
                    licenceInfo.AppendLine($"Licence Key: {licenceDetails.LicenceKey}")
                    If licenceDetails.Offline Then licenceInfo.AppendLine("Offline Usage: Yes")
                    ' A ValidityPeriod of 0 is shown as a licence that never expires.
                    If licenceDetails.ValidityPeriod = 0 Then
                        licenceInfo.AppendLine("Expiry Date: Never")
                        licenceInfo.AppendLine("Days remaining: Unlimited")
                    Else
                        licenceInfo.AppendLine($"Expiry Date: {licenceDetails.GetExpiryDate().ToLongDateString()}")
                        licenceInfo.AppendLine($"Days remaining: {licenceDetails.LicenceTTLinDays()}")
                    End If
                    ' UpdateLicenceXml, called next, stores the XML and returns the product it
                    ' belongs to; every later call in this pass of the loop is keyed by that
                    ' value.
                    AddToProgress(licenceInfo.ToString)

                    'Save the licence XML
                    Dim licenceProduct = LicenceManager.UpdateLicenceXml(licenceData)

                    ' Offline licences skip all four online steps below and go straight to the
                    ' restart check and the save.
                    If licenceDetails.Offline Then
                        AddToProgress("- Skipping activation and usage update.")
                    Else
                        AddToProgress("- Checking licence usage...", False)
                        Dim licenceUsage = LicenceManager.GetLicenceUsage(licenceProduct)
                        ' Each online step has its own Try: a failure is shown and logged under
                        ' its own event ID, and the next step still runs.
                        Try
                            licenceUsage.UpdateLicencesUsed()
                            AddToProgress($"  {licenceUsage.LicencesUsed}")
                        Catch ex As Exception
                            AddToProgress($"  {ex.Message}")
                            'Event 3710 will be logged when the condition is detected
                            EventLog.WriteEntry(EventLogSource, $"An error occurred checking licence usage.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3710)
                        End Try

                        'Send an update to the licence server to sync the licence usage data
                        Try
                            AddToProgress("- Submitting licence usage...", False)
                            ' Usage is sent even when UpdateLicencesUsed failed, using whatever
                            ' LicencesUsed holds at that point.
                            LicenceManager.SendUsage(licenceUsage.LicencesUsed, LicenceManager.GetLicenceDetails(licenceProduct).LicenceKey)
                            AddToProgress("  Done.")
                        Catch ex As Exception
                            AddToProgress($"  {ex.Message}")
                            'Event 3712 will be logged when the condition is detected
                            EventLog.WriteEntry(EventLogSource, $"An error occurred submitting licence usage.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3712)
                        End Try

                        'Refresh the license from the global cloud - copy the license back.
                        Try
                            AddToProgress("- Refreshing licence from Cloud...", False)
                            LicenceManager.UpdateLicenceFromCloud(licenceProduct)
                            AddToProgress("  Done.")
                        Catch ex As Exception
                            AddToProgress($"  {ex.Message}")
                            'Event 3711 will be logged when the condition is detected
                            EventLog.WriteEntry(EventLogSource, $"An error occurred refreshing licence from the Internet.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3711)
                        End Try

                        'Send an activation request to the licence server to to fetch the activation code
                        Try
                            AddToProgress("- Activating licence...", False)
                            LicenceManager.ActivateProduct(licenceProduct)
                            ' An empty activation code after the call is reported as not required
                            ' rather than as a failure.
                            If String.IsNullOrEmpty(LicenceManager.GetLicenceSettings(licenceProduct).ActivationCode) Then
                                AddToProgress("  Activation code not required.")
                            Else
                                AddToProgress("  Success.")
                            End If
                        Catch ex As Exception
                            AddToProgress($"  {ex.Message}")
                            'Event 3709 will be logged when the condition is detected
                            EventLog.WriteEntry(EventLogSource, $"An error occurred activating licence.{vbCrLf}{ex.Message}", EventLogEntryType.Error, 3709)
                        End Try
                    End If

                    ' A console restart is requested only when the global settings already hold
                    ' licence XML for some product and hold none for this one. For example, with
                    ' MFA XML present and PSM empty, saving a PSM licence sets the flag; with both
                    ' empty, or with this product already present, it stays False.
                    If Not String.IsNullOrEmpty(Singleton.Instance.GetGlobalSettings.MfaLicenceXML) OrElse Not String.IsNullOrEmpty(Singleton.Instance.GetGlobalSettings.PsmLicenceXML) Then
                        If (LicenceManager.GetLicenceSettings(licenceProduct).LicenceProduct = LicenceProducts.MFA And String.IsNullOrEmpty(Singleton.Instance.GetGlobalSettings.MfaLicenceXML)) OrElse
                                (LicenceManager.GetLicenceSettings(licenceProduct).LicenceProduct = LicenceProducts.PSM And String.IsNullOrEmpty(Singleton.Instance.GetGlobalSettings.PsmLicenceXML)) Then
                            _restartMmcFlag = True
                        End If
                    End If

                    'Save the updated licence settings
                    AddToProgress("- Saving licence information...", False)
                    ' The save comes after the online steps, so whatever they changed in the
                    ' product's licence settings is kept.
                    LicenceManager.Save(licenceProduct)
                    AddToProgress("Done.")

                    'Event 1716 will be logged when the licence is successfully saved
                    EventLog.WriteEntry(EventLogSource, "The " & _wizardName & " has saved a licence with the following details:" & vbNewLine & licenceInfo.ToString, EventLogEntryType.Information, 1716)

                End If
            Next

            ThreadSafe.DoProgressBarPerformStep(Me.prbProgress)

        Catch ex As Exception
            AddToProgress("Error: An error occurred processing licence information.")
            AddToProgress(ex.Message)
            'Event 3716 will be logged for an error
            EventLog.WriteEntry(EventLogSource, $"An error occurred during the {_wizardName}.{vbCrLf}{ThreadSafe.GetControlText(rtbProgress)}", EventLogEntryType.Error, 3716)
            ' Unlike the key stage, this handler doesn't show Retry; Next, which leads to the
            ' finish step, is the only way forward.
            ThreadSafe.SetProgressBarMaximum(prbProgress, ThreadSafe.GetControlValue(prbProgress))
            ThreadSafe.SetControlEnabled(cmdNext, True)
            Exit Sub
        End Try

        ' Reached only when the licence stage ended without an exception, and it runs before the
        ' service restart.
        Singleton.Instance.Reset(True)

        'Restart the service
        Try
            AddToProgress("- Restarting Fenrirex Authentication Server Service...", False)
            ' The service is stopped only if it is running and started only if it is stopped, with
            ' up to 15 seconds allowed for each. A timeout or a missing service throws into the
            ' catch; a service in any other state, such as paused, is left alone and still
            ' reported as Done.
            Using srv As New ServiceController("AuthenticationServerService")
                If srv.Status = ServiceControllerStatus.Running Then
                    srv.Stop()
                    srv.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(15))
                End If
                If srv.Status = ServiceControllerStatus.Stopped Then
                    srv.Start()
                    srv.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(15))
                End If
            End Using
            AddToProgress("Done.")
        Catch ex As Exception
            ' This failure appears in the progress text only; no event log entry is written for
            ' it.
            AddToProgress($"Error: The {EventLogs.FenrirexServerService} failed to restart automatically. Please check the service status and Event Log.")
        End Try

        ' Fills the progress bar whether or not the restart succeeded.
        ThreadSafe.SetControlValue(prbProgress, ThreadSafe.MaximumAsync(prbProgress))

        'Event 1717 will be logged when the licence configuration wizard is completed
        EventLog.WriteEntry(EventLogSource, $"The {_wizardName} is complete.{vbCrLf}{vbCrLf}{ThreadSafe.GetControlText(rtbProgress)}", EventLogEntryType.Information, 1717)

        AddToProgress("")
        AddToProgress("The " & _wizardName & " is complete.")

        ' Turning Next back on lets the user click Finish, which moves to page 12.
        ThreadSafe.SetControlEnabled(Me.cmdNext, True)

    End Sub

    ''' <summary>
    ''' Appends text to the progress box through ThreadSafe, so DoWork's thread can call it. Pass
    ''' NewLine False to leave the line open for a status that follows: "- Reading licence file..."
    ''' and then "  Done." end up on one line.
    ''' </summary>
    Friend Sub AddToProgress(ByVal UpdateText As String, Optional NewLine As Boolean = True)
        If CBool(NewLine) = True Then UpdateText = UpdateText & vbNewLine
        ThreadSafe.SetAppendText(Me.rtbProgress, UpdateText)
    End Sub

    ''' <summary>
    ''' Moves forward one page, then passes over each flagged page in ascending order; because the
    ''' checks run in sequence, a run of skipped pages is crossed in a single click. For example, in
    ''' upgrade mode on page 2, with pages 3 to 10 flagged, the counter runs through them and lands
    ''' on 11. From page 11 it reaches 12, which has no skip check and finishes the wizard.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        ' make the next page visible
        _currentPage += 1
        If _currentPage = 2 And _skipPage2 = True Then
            _currentPage += 1
        End If
        If _currentPage = 3 And _skipPage3 = True Then
            _currentPage += 1
        End If
        If _currentPage = 4 And _skipPage4 = True Then
            _currentPage += 1
        End If
        If _currentPage = 5 And _skipPage5 = True Then
            _currentPage += 1
        End If
        If _currentPage = 6 And _skipPage6 = True Then
            _currentPage += 1
        End If
        If _currentPage = 7 And _skipPage7 = True Then
            _currentPage += 1
        End If
        If _currentPage = 8 And _skipPage8 = True Then
            _currentPage += 1
        End If
        If _currentPage = 9 And _skipPage9 = True Then
            _currentPage += 1
        End If
        If _currentPage = 10 And _skipPage10 = True Then
            _currentPage += 1
        End If

        ActivatePage(_currentPage)

    End Sub

    ''' <summary>
    ''' Mirrors Next: it steps back one page, then passes over flagged pages in descending order.
    ''' Page 1 has no check, and ActivatePage disables Back there, so the counter can't drop below
    ''' 1.
    ''' </summary>
    Private Sub cmbBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click
        ' make the Previous page available
        _currentPage -= 1
        If _currentPage = 10 And _skipPage10 = True Then
            _currentPage -= 1
        End If
        If _currentPage = 9 And _skipPage9 = True Then
            _currentPage -= 1
        End If
        If _currentPage = 8 And _skipPage8 = True Then
            _currentPage -= 1
        End If
        If _currentPage = 7 And _skipPage7 = True Then
            _currentPage -= 1
        End If
        If _currentPage = 6 And _skipPage6 = True Then
            _currentPage -= 1
        End If
        If _currentPage = 5 And _skipPage5 = True Then
            _currentPage -= 1
        End If
        If _currentPage = 4 And _skipPage4 = True Then
            _currentPage -= 1
        End If
        If _currentPage = 3 And _skipPage3 = True Then
            _currentPage -= 1
        End If
        If _currentPage = 2 And _skipPage2 = True Then
            _currentPage -= 1
        End If

        ActivatePage(_currentPage)

    End Sub

    ''' <summary>
    ''' Lays the form out in code on a fixed 500 by 360 client area: a 61-pixel header at the top,
    ''' page 1 filling the top 313 pixels, and pages 2 to 11 at y 60 with height 253, so they end at
    ''' the same 313. The content panels all share one position, so only the panel ActivatePage
    ''' makes visible can be seen.
    ''' </summary>
    Private Sub InitSizes()

        ' ok let's set them all the same size
        Dim pointPage As Point
        Dim sizePage As Size
        sizePage.Width = 500
        sizePage.Height = 360
        ClientSize = sizePage

        pointPage.X = 0
        pointPage.Y = 0
        sizePage.Width = 500
        sizePage.Height = 61
        panHeader.Size = sizePage
        panHeader.Location = pointPage

        pointPage.X = 0
        pointPage.Y = 0
        sizePage.Width = 500
        sizePage.Height = 313
        Me.panPage1.Size = sizePage
        Me.panPage1.Location = pointPage

        pointPage.X = 0
        pointPage.Y = 60
        sizePage.Width = 500
        sizePage.Height = 253
        Me.panPage2.Size = sizePage
        Me.panPage2.Location = pointPage

        Me.panPage3.Size = sizePage
        Me.panPage3.Location = pointPage

        Me.panPage4.Size = sizePage
        Me.panPage4.Location = pointPage

        Me.panPage5.Size = sizePage
        Me.panPage5.Location = pointPage

        Me.panPage6.Size = sizePage
        Me.panPage6.Location = pointPage

        Me.panPage7.Size = sizePage
        Me.panPage7.Location = pointPage

        Me.panPage8.Size = sizePage
        Me.panPage8.Location = pointPage


        Me.panPage9.Size = sizePage
        Me.panPage9.Location = pointPage

        Me.panPage10.Size = sizePage
        Me.panPage10.Location = pointPage

        Me.panPage11.Size = sizePage
        Me.panPage11.Location = pointPage

        pointPage.X = 0
        pointPage.Y = 0
        sizePage.Width = 164
        sizePage.Height = 313
        Me.picPage1.Size = sizePage
        Me.picPage1.Location = pointPage

        ' The divider lines use the form's outer Width, which includes the border, not the
        ' 500-pixel client width.
        sizePage.Width = Me.Width
        sizePage.Height = 4
        pointPage.X = 0
        pointPage.Y = 56
        Me.gpbLineTop.Size = sizePage
        Me.gpbLineTop.Location = pointPage

        pointPage.X = 0
        pointPage.Y = 311
        Me.gpbLineBottom.Size = sizePage
        Me.gpbLineBottom.Location = pointPage

        sizePage.Width = 75
        sizePage.Height = 23

        Me.cmdBack.Size = sizePage
        Me.cmdNext.Size = sizePage
        Me.cmdCancel.Size = sizePage
        Me.cmdRetry.Size = sizePage

        ' Back and Retry share one position, and DoWork hides Back before it shows Retry. With
        ' 75-pixel buttons, Cancel at x 415 ends at 490, 10 pixels inside the client edge.
        pointPage.X = 255
        pointPage.Y = 328
        Me.cmdBack.Location = pointPage
        Me.cmdRetry.Location = pointPage
        pointPage.X = 330
        Me.cmdNext.Location = pointPage
        pointPage.X = 415
        Me.cmdCancel.Location = pointPage

        ' Centred after sizing, so the final size is what gets centred.
        Me.CenterToScreen()

    End Sub

    ''' <summary>
    ''' Goes through the Closing handler, which asks for confirmation unless the wizard has
    ''' finished.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Moves the caret to the end and scrolls to it, so the newest progress line stays in view as
    ''' text is added.
    ''' </summary>
    Private Sub rtbProgress_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rtbProgress.TextChanged
        rtbProgress.SelectionStart = rtbProgress.TextLength
        rtbProgress.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Clears the error icon once validation has passed.
    ''' </summary>
    Private Sub txtExistingLicenceKey_Validated(ByVal sender As Object, ByVal e As EventArgs) Handles txtExistingLicenceKey.Validated
        erpProvider.SetError(txtExistingLicenceKey, "")
    End Sub
    ''' <summary>
    ''' Keeps focus in the box only for a non-empty, invalid key; an empty box can be left.
    ''' </summary>
    Private Sub txtExistingLicenceKey_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles txtExistingLicenceKey.Validating
        If (Not String.IsNullOrEmpty(txtExistingLicenceKey.Text)) AndAlso (Not IsLicenceKeyValid(txtExistingLicenceKey.Text)) Then
            e.Cancel = True
            txtExistingLicenceKey.Select(0, txtExistingLicenceKey.TextLength)
            erpProvider.SetError(txtExistingLicenceKey, "Please enter a valid licence key")
        End If
    End Sub
    ''' <summary>
    ''' Accepts a key only if it is 30 characters long, counting dashes, and if its Base32 decoding,
    ''' with the dashes removed, forms a Guid. The Guid(Byte()) constructor needs exactly 16 bytes,
    ''' and any exception from decoding or constructing returns False. The Guid itself is used only
    ''' for this check.
    ''' </summary>
    Private Function IsLicenceKeyValid(ByVal licenceKey As String) As Boolean
        If licenceKey.Length <> 30 Then Return False
        Try
            Dim key = licenceKey.Replace("-", String.Empty)
            Dim rawGuid As New Guid(Base32.FromBase32String(key))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' An address counts as valid when MailAddress can parse it; any exception from the constructor
    ''' means invalid, and null or empty input is rejected before the parse.
    ''' </summary>
    Private Function IsEmailAddressValid(ByVal emailAddress As String) As Boolean
        If String.IsNullOrEmpty(emailAddress) Then Return False
        Try
            Dim emailChk = New MailAddress(emailAddress)
        Catch ex As Exception
            Return False 'Invalid email address
        End Try
        Return True
    End Function
    Private Function IsEmailAddressBlocked(ByVal emailAddress As String) As Boolean
        If String.IsNullOrEmpty(emailAddress) Then Return True
        emailAddress = LCase(emailAddress)
        If InStr(emailAddress, "@yahoo.") > 0 Or InStr(emailAddress, "@gmail.") > 0 Or InStr(emailAddress, "@googlemail.") > 0 Or InStr(emailAddress, "@hotmail.") > 0 Or InStr(emailAddress, "@freemail.") > 0 Or InStr(emailAddress, "@msn.") > 0 Or InStr(emailAddress, "@live.") > 0 Or InStr(emailAddress, "@mail.") > 0 Or InStr(emailAddress, "@googlemail.") > 0 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Next follows the key's validity on every keystroke, so a partly typed key keeps it disabled.
    ''' </summary>
    Private Sub txtExistingLicenceKey_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtExistingLicenceKey.TextChanged
        cmdNext.Enabled = IsLicenceKeyValid(Me.txtExistingLicenceKey.Text)
    End Sub

    ''' <summary>
    ''' Applies the licence-type choice: it sets which of pages 4 and 5 are skipped, which inputs
    ''' are available and whether Next is allowed. The event fires for both the radio that lost the
    ''' check and the one that gained it; the If chain reads the current state, so both calls give
    ''' the same result. Exceptions are ignored.
    ''' </summary>
    Private Sub rbtGetBasicLicence_rbtGetTrialLicence_rbtImportLicenceFile_rbtLicenceKey_CheckedChanged(sender As Object, e As EventArgs) Handles rbtGetTrialLicence.CheckedChanged, rbtImportLicenceFile.CheckedChanged, rbtLicenceKey.CheckedChanged, rbtGetFreeLicence.CheckedChanged
        Try
            If Me.rbtGetFreeLicence.Checked Then
                Me.grpExtistingLicenceKey.Enabled = False
                Me.cmdImportOfflineLicenceBrowse.Visible = False
                _skipPage4 = False
                _skipPage5 = False
                Me.cmdNext.Enabled = True
            ElseIf Me.rbtGetTrialLicence.Checked Then
                Me.grpExtistingLicenceKey.Enabled = False
                Me.cmdImportOfflineLicenceBrowse.Visible = False
                _skipPage4 = False
                _skipPage5 = False
                Me.cmdNext.Enabled = True
            ElseIf Me.rbtImportLicenceFile.Checked Then
                Me.cmdImportOfflineLicenceBrowse.Visible = True
                Me.grpExtistingLicenceKey.Enabled = False
                _skipPage4 = True
                _skipPage5 = True
                Me.cmdNext.Enabled = Not String.IsNullOrEmpty(ofdImportLicenceFile.FileName)
            ElseIf Me.rbtLicenceKey.Checked Then
                Me.cmdImportOfflineLicenceBrowse.Visible = False
                Me.grpExtistingLicenceKey.Enabled = True
                _skipPage4 = True
                _skipPage5 = True
                Me.cmdNext.Enabled = IsLicenceKeyValid(Me.txtExistingLicenceKey.Text)
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Works out Next again on every edit to the contact fields, using the same thresholds that
    ''' DoPageWork uses for page 4; the spin box is wired to both TextChanged and ValueChanged, so
    ''' typed and stepped changes both count.
    ''' </summary>
    Private Sub txtContactName_txtCompanyName_txtEmail_txtPhone_nudNumberOfLicences_Changed(sender As Object, e As EventArgs) Handles txtContactName.TextChanged, txtCompanyName.TextChanged, txtEmail.TextChanged, txtPhone.TextChanged, nudNumberOfLicences.TextChanged, nudNumberOfLicences.ValueChanged
        If Me.txtContactName.TextLength > 2 And Me.txtCompanyName.TextLength > 2 And Me.txtEmail.TextLength > 4 And Me.txtPhone.TextLength > 6 And Me.nudNumberOfLicences.Value > 0 Then
            Me.cmdNext.Enabled = True
        Else
            Me.cmdNext.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The ShowDialog result isn't checked; Next depends on whether FileName is set and whether the
    ''' file parses to a licence for a known product. Only the path is kept, because DoWork reads
    ''' the file again.
    ''' </summary>
    Private Sub cmdImportOfflineLicenceBrowse_Click(sender As Object, e As EventArgs) Handles cmdImportOfflineLicenceBrowse.Click
        ofdImportLicenceFile.ShowDialog()
        If Not String.IsNullOrEmpty(ofdImportLicenceFile.FileName) Then
            Dim licenceXML As New XmlDocument
            licenceXML.XmlResolver = Nothing

            Try
                licenceXML.Load(ofdImportLicenceFile.FileName)
                Dim licenceDetails = New Licensing.LicenceDetails(licenceXML)
                ' An Unknown product blocks Next and shows a message, while any other product
                ' allows it.
                Select Case LicenceManager.GetLicenceProductFromName(licenceDetails.ProductName)
                    Case LicenceProducts.Unknown
                        cmdNext.Enabled = False
                        ThreadSafe.MmcMessageBox("The selected licence is not compatible with this version of the product. Please contact sales@vendor.example for further information.", MessageBoxIcon.Exclamation, "Incorrect Licence", Me)
                    Case Else
                        cmdNext.Enabled = True
                End Select
            Catch ex As Exception
                cmdNext.Enabled = False
                ThreadSafe.MmcMessageBox($"Unable to load the licence file: {ex.Message}", MessageBoxIcon.Exclamation, "Licence Error", Me)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds a separator and runs DoWork again on a new background thread from the very start, so
    ''' every key request and download is repeated.
    ''' </summary>
    Private Sub cmdRetry_Click(sender As Object, e As EventArgs) Handles cmdRetry.Click
        AddToProgress("")
        AddToProgress("Retrying the request...")
        Dim newThread As New Thread(AddressOf DoWork) With {.Name = "DoWork", .IsBackground = True, .Priority = ThreadPriority.BelowNormal}
        newThread.Start()
    End Sub

    Private Sub txtContactName_Validated(sender As Object, e As EventArgs) Handles txtContactName.Validated
        erpProvider.SetError(txtContactName, "")
    End Sub

    ''' <summary>
    ''' Keeps focus in the box until it holds at least 3 characters; the company field below follows
    ''' the same rule.
    ''' </summary>
    Private Sub txtContactName_Validating(sender As Object, e As CancelEventArgs) Handles txtContactName.Validating
        If Me.txtContactName.TextLength <= 2 Then
            e.Cancel = True
            txtContactName.Select(0, txtContactName.TextLength)
            erpProvider.SetError(txtContactName, "Please enter a valid Contact Name of at least 3 digits.")
        End If
    End Sub

    Private Sub txtCompanyName_Validated(sender As Object, e As EventArgs) Handles txtCompanyName.Validated
        erpProvider.SetError(txtCompanyName, "")
    End Sub

    Private Sub txtCompanyName_Validating(sender As Object, e As CancelEventArgs) Handles txtCompanyName.Validating
        If Me.txtCompanyName.TextLength <= 2 Then
            e.Cancel = True
            txtCompanyName.Select(0, txtCompanyName.TextLength)
            erpProvider.SetError(txtCompanyName, "Please enter a valid Company Name of at least 3 digits.")
        End If
    End Sub

    Private Sub txtEmail_Validated(sender As Object, e As EventArgs) Handles txtEmail.Validated
        erpProvider.SetError(txtEmail, "")
    End Sub

    ''' <summary>
    ''' Runs two checks in order: the address must parse, and then it must not be blocked. Each
    ''' failure selects the text and sets its own message.
    ''' </summary>
    Private Sub txtEmail_Validating(sender As Object, e As CancelEventArgs) Handles txtEmail.Validating
        If IsEmailAddressValid(Me.txtEmail.Text) Then
            'Check if this is a freemail address
            If IsEmailAddressBlocked(Me.txtEmail.Text) Then
                e.Cancel = True
                txtEmail.Select(0, txtEmail.TextLength)
                erpProvider.SetError(txtEmail, "Please enter a company email address, freemail addresses are not permitted.")
            End If
        Else
            e.Cancel = True
            txtEmail.Select(0, txtEmail.TextLength)
            erpProvider.SetError(txtEmail, "Please enter a valid email address.")
        End If
    End Sub
    Private Sub txtPhone_Validated(sender As Object, e As EventArgs) Handles txtPhone.Validated
        erpProvider.SetError(txtPhone, "")
    End Sub
    ''' <summary>
    ''' Keeps focus in the box until it holds at least 7 characters, the same threshold as the Next
    ''' check.
    ''' </summary>
    Private Sub txtPhone_Validating(sender As Object, e As CancelEventArgs) Handles txtPhone.Validating
        If Me.txtPhone.TextLength <= 6 Then
            e.Cancel = True
            txtPhone.Select(0, txtPhone.TextLength)
            erpProvider.SetError(txtPhone, "Please enter a valid phone number of at least 7 digits.")
        End If
    End Sub

    ''' <summary>
    ''' Shows the details of the licence chosen in the combo. When the chosen name maps to Unknown,
    ''' the handler looks for an installed licence whose product name contains the selected text,
    ''' trying MFA first; if neither matches, it returns and the boxes keep their earlier values.
    ''' </summary>
    Private Sub cmbProduct_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbProduct.SelectedIndexChanged
        Dim selectedProduct As LicenceProducts
        Dim licenceDetails As LicenceDetails

        If LicenceManager IsNot Nothing Then
            If Not String.IsNullOrEmpty(CType(cmbProduct.SelectedItem, String)) Then
                selectedProduct = LicenceManager.GetLicenceProductFromName(CType(cmbProduct.SelectedItem, String))
                If selectedProduct = LicenceProducts.Unknown Then
                    'A constructed name was selected
                    Dim mfaLicenceDetails = LicenceManager.GetLicenceDetails(LicenceProducts.MFA)
                    Dim psmLicenceDetails = LicenceManager.GetLicenceDetails(LicenceProducts.PSM)
                    If mfaLicenceDetails IsNot Nothing AndAlso mfaLicenceDetails.ProductName.Contains(CType(cmbProduct.SelectedItem, String)) Then
                        licenceDetails = LicenceManager.GetLicenceDetails(LicenceProducts.MFA)
                    ElseIf psmLicenceDetails IsNot Nothing AndAlso psmLicenceDetails.ProductName.Contains(CType(cmbProduct.SelectedItem, String)) Then
                        licenceDetails = LicenceManager.GetLicenceDetails(LicenceProducts.PSM)
                    Else
                        Exit Sub
                    End If
                Else
                    'A product was selected
                    licenceDetails = LicenceManager.GetLicenceDetails(selectedProduct)
                End If
                txtLicenceCompany.Text = licenceDetails.Customer
                txtLicenceKey.Text = licenceDetails.LicenceKey
                txtNumberOfUsers.Text = licenceDetails.Quantity.ToString
                ' A ValidityPeriod of 0 is shown as never expiring, the same way DoWork's progress
                ' text shows it.
                If licenceDetails.ValidityPeriod = 0 Then
                    txtExpiryDate.Text = "Never"
                Else
                    txtExpiryDate.Text = licenceDetails.GetExpiryDate.ToLongDateString
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts enabled users across the forest on a pool thread to suggest a trial size; any failure
    ''' leaves the result at 0. ConfigureAwait(False) lets the rest of the method run off the UI
    ''' thread, which is why the value is written through ThreadSafe.
    ''' </summary>
    Private Async Function UpdateNumberOfUsers() As Task
        Dim result = 0
        Try 'Number of enabled users in the forest for trial purposes as many directories will exist that should not be licencable (FIM/other LDAP directories)
            result = Await Task.Run(Function() Singleton.Instance.Connection.GetNumberOfEnabledAdUsersInForest).ConfigureAwait(False)
        Catch
        End Try
        ThreadSafe.SetControlValue(Me.nudNumberOfLicences, result)
    End Function

End Class
