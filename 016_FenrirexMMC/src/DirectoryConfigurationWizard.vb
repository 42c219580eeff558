' Runs a multi-page setup form that checks domain membership, tests directory access and rights on
' page 2, then applies directory settings on a background thread on page 11. The Next and Back
' buttons move _currentPage and hop over pages whose skip flag is set. ActivatePage shows the
' matching panel, and DoPageWork then fills its text and starts any work. The connection test
' decides whether Next is enabled on page 2. DoWork loads or defaults the global settings,
' initialises the directory, then creates stores, checks hash databases and reprocesses users,
' touching controls only through the ThreadSafe helpers. When DoWork ends it re-enables Next, and
' pressing it reaches page 12, which marks the wizard finished and closes with OK.
Imports Microsoft.ManagementConsole
Imports System.Text
Imports Microsoft.Win32
Imports System.Threading
Imports Fenrirex.Core

Public Class DirectoryConfigurationWizard

    ''' <summary>
    ''' Logger taken from the singleton; both the UI thread and the DoWork thread write to it.
    ''' </summary>
    Dim _log As Logfile = Singleton.Instance.GetLogfile("DirectoryConfigurationWizard-{0}", False)

    Private _ApplicationProductName As String
    ''' <summary>
    ''' Set only when page 12 is reached; the Closing handler reads it to skip the cancel prompt,
    ''' and callers read it through FinishedWizard.
    ''' </summary>
    Private _FinishedWizard As Boolean

    Public Property ApplicationProductName() As String
        Get
            Return _ApplicationProductName
        End Get
        Set(ByVal Value As String)
            _ApplicationProductName = Value
        End Set
    End Property

    ReadOnly Property FinishedWizard() As Boolean
        Get
            Return _FinishedWizard
        End Get
    End Property

    ''' <summary>
    ''' One-based page index: 1 to 11 map to panPage1 to panPage11, while 12 has no panel and makes
    ''' DoPageWork finish and close the form.
    ''' </summary>
    Private _currentPage As Integer = 1 ' Starting page
    ''' <summary>
    ''' Set when the form must close without the cancel confirmation, as when the machine is not a
    ''' domain member.
    ''' </summary>
    Private _closeNowFlag As Boolean
    ''' <summary>
    ''' Skip flags read by the Next and Back handlers to hop over pages; the Load handler assigns
    ''' them all, and pages 1 and 11 have no flag, so they are never skipped.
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
    ''' Fetched once in Load; supplies domain membership, the computer's domain name and the domain
    ''' DNS names used by both the connection test and the worker.
    ''' </summary>
    Private _domainControllerManager As DomainControllerManager

    Private Sub frmWizard_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Fallback title for when the caller set no product name; the name is reused in every
        ' message box and in page texts.
        If String.IsNullOrEmpty(ApplicationProductName) Then
            ApplicationProductName = "Fenrirex Wizard"
        End If
        Me.Text = ApplicationProductName

        InitSizes()


        ' Cancel stays off until ActivatePage(1) below turns it back on.
        cmdCancel.Enabled = False

        _domainControllerManager = Singleton.Instance.GetDomainControllerManager()

        ' Without domain membership the form is closed after the error box; the flag is set first
        ' so the Closing handler skips its confirmation prompt.
        If Not (_domainControllerManager.DomainMember) Then
            ThreadSafe.MmcMessageBox("This application requires membership to an Active Directory domain and cannot continue.", MessageBoxIcon.Error, ApplicationProductName, Me)
            _closeNowFlag = True
            Me.Close()
        End If

        ' With these values only pages 2 and 10 are visited between the welcome and progress
        ' pages: Next from 2 reaches 10, and Back from 10 reaches 2.
        _skipPage2 = False
        _skipPage3 = True
        _skipPage4 = True
        _skipPage5 = True
        _skipPage6 = True
        _skipPage7 = True
        _skipPage8 = True
        _skipPage9 = True
        _skipPage10 = False

        ActivatePage(_currentPage)


    End Sub

    Private Sub frmWizard_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' Closing arrives here from Cancel, the title bar and the final Close on page 12.
        If Not (_closeNowFlag) Then

            ' A finished wizard closes without asking, keeping the OK result set on page 12.
            If _FinishedWizard Then
                Me.Hide()
            Else

                Dim intResult As DialogResult

                ' Button2 makes No the default, so pressing Enter keeps the wizard open.
                intResult = ThreadSafe.MmcMessageBox("Are you sure want to cancel the Wizard?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, ApplicationProductName, Me)

                If intResult = Windows.Forms.DialogResult.Yes Then
                    ' Yes lets the close go ahead with a Cancel result; No cancels the close
                    ' event, so the wizard stays on its current page.
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                Else
                    e.Cancel = True
                End If

            End If


        End If

    End Sub

    ''' <summary>
    ''' Hides every panel, shows the one for the page and sets the header and button states, then
    ''' hands over to DoPageWork, which fills text and runs the page's actions and may override the
    ''' button states set here, as page 2 does with Next.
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

        ' Page 1 is the only page without the header, and its panel covers the header area; page
        ' 11 leaves Next as the only enabled button.
        Select Case intPageNumber

            Case 1

                panHeader.Visible = False
                cmdNext.Enabled = True
                cmdBack.Enabled = False
                cmdCancel.Enabled = True

                panPage1.Visible = True

                ' The bottom line takes the welcome panel's colour on page 1; DoPageWork restores
                ' the form colour on every other page.
                gpbLineBottom.BackColor = Me.panPage1.BackColor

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
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True

                panPage10.Visible = True

            Case 11
                panHeader.Visible = True
                cmdNext.Enabled = True
                cmdBack.Enabled = False 'set cmdBack disabled so the wizard can't be cancelled
                cmdCancel.Enabled = False

                panPage11.Visible = True

            ' Page 12 and any other number land here with every panel hidden, leaving DoPageWork
            ' to act on them.
            Case Else


        End Select

        DoPageWork(intPageNumber)

    End Sub

    ''' <summary>
    ''' Fills page text and starts page actions; pages 3 to 9 have no case here.
    ''' </summary>
    Private Sub DoPageWork(ByVal intPageNumber As Integer)

        If intPageNumber <> 1 Then gpbLineBottom.BackColor = Me.BackColor

        Select Case intPageNumber
            Case 1

                lblWelcome.Text = String.Format("Welcome to the {0}", ApplicationProductName)
                lblPage1Text.Text = "This Wizard will help you configure the Fenrirex Authentication Server for use with a directory service."
                lblContinue.Text = "To continue, click Next."

                Me.TopMost = False

            Case 2

                lblHeaderHeading.Text = "Directory Connection Verification"
                lblHeaderText.Text = "Verify the connectivity to the specified Directory service."
                lblPage2Text.Text = String.Empty
                ' Next stays off until cmdTestConnection_Click decides the directory can be used.
                cmdNext.Enabled = False

            Case 10

                lblHeaderHeading.Text = "Apply the configuration?"
                lblHeaderText.Text = "Are you ready to apply the directory settings?"
                lblPage10Text.Text = String.Format("The {0} has gathered all the information required to configure Fenrirex Authentication Server for use with a directory service.{1}{2}Click Next to apply the configuration changes.", ApplicationProductName, vbNewLine, vbNewLine)
                ' Keeps the normal caption; page 11 later changes it to Finish.
                cmdNext.Text = "&Next >"

            Case 11

                lblHeaderHeading.Text = "Directory configuration"
                lblHeaderText.Text = "Fenrirex Authentication Server is being updated with the settings."
                lblPage11Text.Text = "Update Progress..."

                ' Next is disabled and relabelled Finish; DoWork re-enables it when it ends, and
                ' the following click moves to page 12.
                ThreadSafe.SetControlEnabled(cmdNext, False)
                ThreadSafe.SetControlText(cmdNext, "&Finish")

                ThreadSafe.DoProgressBarPerformStep(prbProgress)

                'Create the thread object with ThreadStart object.
                Dim thrWorkerThread As New Thread(New ThreadStart(AddressOf DoWork))

                ' A background thread will not keep the process alive on its own, and below-normal
                ' priority gives the UI thread precedence while DoWork runs the long directory
                ' work.
                With thrWorkerThread
                    .Name = "DoWork"
                    .IsBackground = True
                    .Priority = ThreadPriority.BelowNormal
                    .Start()
                End With

            Case 12

                ' Set before Close so the Closing handler takes the no-prompt path and the caller
                ' sees OK.
                _FinishedWizard = True
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()

        End Select

    End Sub

    ''' <summary>
    ''' Worker body for page 11, run on its own thread, so controls are read and written only
    ''' through ThreadSafe and AddToProgress. It loads or defaults the global settings and
    ''' initialises the directory. Only if that succeeds does it save settings, ensure the OTC
    ''' store, check per-domain hash databases, reprocess users and clear the startup registry
    ''' value. Both paths end by copying the progress text to the event log, filling the bar and
    ''' enabling Finish.
    ''' </summary>
    Private Sub DoWork()
        _log.AddHeader2("DoWork")

        Dim globalSettings As GlobalSettings = Nothing
        ' Connection held by the singleton; in this method it is used only for
        ' InitialiseDirectory, while the user upgrade creates its own ActiveDirectoryConnection.
        Dim connection As AbstractConnection = Singleton.Instance.Connection

        Try
            _log.AddText("Loading existing settings...", True)
            ' False leaves the line open so the following status lands on it, giving "  Loading
            ' existing settings...  Done." in the progress box.
            AddToProgress("  Loading existing settings...", False)
            globalSettings = New GlobalSettings
            globalSettings.Load()

            If globalSettings Is Nothing Then
                _log.AddText("globalSettings Is Nothing", True)
                AddToProgress("  Not found.")

                _log.AddText("Creating new settings...", True)
                AddToProgress("  Creating new settings...", False)
                globalSettings = New GlobalSettings
            End If

            AddToProgress("  Done.")
        Catch ex As Exception
            ' A load error is only logged; the worker carries on with whatever the settings object
            ' holds, and the default check below can still refill it.
            _log.AddText(String.Format("Error : {0}", ex), True)
        End Try

        _log.AddText(String.Format("globalSettings.Loaded: {0}", globalSettings.LoadedProtected.ToString), True)
        _log.AddText(String.Format("globalSettings.MfaLicenceXML exists: {0}", String.IsNullOrEmpty(globalSettings.MfaLicenceXML)), True)
        _log.AddText(String.Format("globalSettings.PsmLicenceXML exists: {0}", String.IsNullOrEmpty(globalSettings.PsmLicenceXML)), True)

        ' Defaults are loaded when basic settings did not load, or when both licence strings are
        ' empty; loaded basic settings with at least one licence keep their loaded values.
        If Not globalSettings.LoadedBasic Or (String.IsNullOrEmpty(globalSettings.MfaLicenceXML) And String.IsNullOrEmpty(globalSettings.PsmLicenceXML)) Then

            _log.AddText("Loading default settings...", True)
            AddToProgress("  Loading default settings...", False)

            globalSettings.LoadDefaultSettings()

            AddToProgress("  Done.")
        End If

        Dim response As New StringBuilder
        Dim result As Boolean

        _log.AddText("Calling connection.InitialiseDirectory()", True)
        ' Initialises the directory for the computer's own domain. The response text it builds
        ' goes to both the log and the progress box, while the boolean result alone decides which
        ' of the two paths below runs.
        result = connection.InitialiseDirectory(_domainControllerManager.ComputerDomainName, globalSettings, response)
        _log.AddText(String.Format("result: {0}", result), True)
        _log.AddText(response.ToString, True)

        AddToProgress(response.ToString, False)
        _log.AddLineBlank()

        If result Then

            ' Progress steps mark the end of initialisation, saving and the OTC store; the bar is
            ' rescaled later for user processing.
            ThreadSafe.PerformStepAsync(prbProgress)

            AddToProgress("- Committing settings to the directory...", False)
            Try

                _log.AddText("Calling globalSettings.Save()", True)
                ' A failed save is reported but does not stop the remaining steps.
                globalSettings.Save()
                AddToProgress("  Done.")

            Catch ex As Exception
                _log.AddText(String.Format("Error : {0}", ex), True)
                AddToProgress(String.Format("  Error: {0}", ex.Message))
            End Try

            ThreadSafe.PerformStepAsync(prbProgress)
            _log.AddText("Configuring AD Password Reset OTC database.", True)
            ' Using disposes the store object after the existence check or the creation.
            Using otcDatabase As New OneTimeCodeDatabase("AD Password Reset", globalSettings, _domainControllerManager, _log)

                If otcDatabase.DatabaseExists Then
                    _log.AddText("AD Password Reset OTC database already exists.", True)
                    AddToProgress("- AD Password Reset OTC storage already exists.")

                Else

                    Dim otcDatabaseCreateResult As Boolean

                    _log.AddText("AD Password Reset OTC database will be created.", True)

                    AddToProgress("- Creating AD Password Reset OTC storage...", False)
                    ' An exception leaves the result False, so the progress box shows the
                    ' unexpected error and then the event-log hint as well.
                    Try
                        otcDatabaseCreateResult = otcDatabase.CreateDatabase()
                    Catch ex As Exception
                        _log.AddText(String.Format("Exception: {0}", ex), True)
                        AddToProgress(String.Format("  Unexpected Error: {0}", ex.Message), True)
                    End Try

                    If otcDatabaseCreateResult Then
                        AddToProgress("  Done.")
                    Else
                        AddToProgress("  Error, check the Application Event log.")

                    End If
                    _log.AddText(String.Format("AD Password Reset OTC database create result: {0}", otcDatabaseCreateResult), True)
                End If

            End Using

            ThreadSafe.PerformStepAsync(prbProgress)
            _log.AddText("Looking for domains and realms.", True)

            AddToProgress("- Looking for domains and realms...")

            ' Domains come from the manager and realms from RealmManager; the domain list gates
            ' the hash check and the upgrade, while realms are processed only inside the upgrade.
            Dim domains = _domainControllerManager.DomainDnsNames
            _log.AddText(String.Format("domains.Count: {0}", domains.Count), True)

            ' Only counts above one get a plural here, so zero prints "0 Domain found."; the realm
            ' line below pluralises every count except one.
            AddToProgress(String.Format("  {0} Domain{1} found.", domains.Count, If(domains.Count > 1, "s", "")))

            Dim realms = RealmManager.GetRealms().ToArray

            _log.AddText(String.Format("realms.Count: {0}", realms.Count), True)

            AddToProgress(String.Format("  {0} Realm{1} found.", realms.Count, If(realms.Count = 1, "", "s")))

            ' With no domains, the hash checks, the user upgrade and the schema version report are
            ' all skipped, even if realms exist.
            If domains.Count > 0 Then

                For Each item In domains
                    _log.AddLineBlank()
                    _log.AddText(String.Format("Checking hash database for domain {0}...", item), False)
                    AddToProgress(String.Format("- Checking hash database for domain {0}...", item), False)

                    Try

                        ' Per domain: an existing store that fails to load is deleted and a
                        ' missing store is skipped. An exception ends only this domain's check, so
                        ' the loop goes on to the next domain.
                        Using otcDatabase As New HashDatabase(item, _log)

                            If otcDatabase.DatabaseExists Then

                                _log.AddText("Calling Load()", True)
                                otcDatabase.Load()
                                _log.AddText("hashDB.Loaded: " & otcDatabase.Loaded.ToString, True)
                                If otcDatabase.Loaded Then
                                    _log.AddText("  Success.", True)
                                    AddToProgress("  Success.")
                                Else

                                    _log.AddText("Calling DeleteDatabase()", True)
                                    otcDatabase.DeleteDatabase()
                                    _log.AddText("  Inaccessible, database deleted.", True)
                                    AddToProgress("  Inaccessible, database deleted.")
                                End If

                            Else

                                _log.AddText("  Skipped.", True)
                                AddToProgress("  Skipped.")

                            End If

                        End Using

                    Catch ex As Exception
                        _log.AddText(String.Format("Error : {0}", ex), True)
                        AddToProgress(String.Format("- Error: {0}", ex.Message)) 'this error is low-level and should not be fatal
                    End Try

                Next

                _log.AddText(String.Format("globalSettings.SchemaVersion: {0}", globalSettings.SchemaVersion), True)
                ' 8 is the schema version the code upgrades to, as the log label and the messages
                ' below name it.
                _log.AddText(String.Format("LatestSchemaVersion: {0}", 8), True)
                _log.AddText(String.Format("chkUpgradeUserSchema: {0}", ThreadSafe.CheckedAsync(chkUpgradeUserSchema)), True)

                ' The upgrade runs when the stored schema is older than 8 or the reprocess box on
                ' page 2 is ticked; the box is read through ThreadSafe because this is the worker
                ' thread. Example: stored version 8 with the box clear takes the Else branch and
                ' only reports the version.
                If globalSettings.SchemaVersion < 8 Or ThreadSafe.CheckedAsync(chkUpgradeUserSchema) Then
                    _log.AddText(String.Format("Upgrading Fenrirex users to Schema version {0}...", 8), True)
                    AddToProgress("")
                    AddToProgress(String.Format("- Upgrading Fenrirex users to Schema version {0}...", 8))

                    _log.AddText("Creating new ActiveDirectoryConnection", True)
                    Dim activeDirectoryConnection As New ActiveDirectoryConnection

                    ' Set by any per-user or per-domain failure; it only changes the closing
                    ' summary line.
                    Dim hadErrors As Boolean

                    For Each OneContext In domains

                        AddToProgress("")
                        _log.AddText(String.Format("Updating Fenrirex schema data for users in domain {0}...", OneContext), True)
                        AddToProgress(String.Format("- Processing data for users in domain {0}...", OneContext))

                        Try
                            _log.AddText("Calling GetUsers", True)
                            ' Rows are accounts: column 0 is the name shown in progress, and
                            ' column 5 is what is passed to the User constructor.
                            Dim users As String(,) = activeDirectoryConnection.GetUsersTable(OneContext, String.Empty, AbstractConnection.Products.Both)
                            Dim userCount = users.GetLength(0)
                            _log.AddText(String.Format("userCount: {0}", userCount), True)

                            _log.AddText("Calling GetUsersLegacySchema", True)
                            Dim usersLegacy As String(,) = activeDirectoryConnection.GetUsersLegacySchema(OneContext)
                            Dim userLegacyCount = usersLegacy.GetLength(0)
                            _log.AddText(String.Format("userLegacyCount: {0}", userLegacyCount), True)

                            ' Legacy-schema users are appended after the current ones so both sets
                            ' are processed. Example: 3 current and 2 legacy rows give a 5-row
                            ' table, with rows 0 to 2 current and 3 to 4 legacy, and as many
                            ' columns as the current table. With no current users the legacy table
                            ' is used as it is.
                            If userLegacyCount > 0 Then
                                If userCount > 0 Then
                                    _log.AddText("Creating usersTempTable array", True)
                                    Dim usersTempTable(userCount + userLegacyCount - 1, users.GetLength(1) - 1) As String

                                    For i = 0 To userCount - 1
                                        For j = 0 To users.GetLength(1) - 1
                                            usersTempTable(i, j) = users(i, j)
                                        Next
                                    Next

                                    For i = 0 To userLegacyCount - 1
                                        For j = 0 To usersLegacy.GetLength(1) - 1
                                            usersTempTable(userCount + i, j) = usersLegacy(i, j)
                                        Next
                                    Next

                                    users = usersTempTable
                                    userCount = users.GetLength(0)
                                    _log.AddText(String.Format("Merged userCount: {0}", userCount), True)
                                Else
                                    users = usersLegacy
                                    userCount = users.GetLength(0)
                                    _log.AddText(String.Format("Updated userCount: {0}", userCount), True)
                                End If
                            End If

                            If userCount = 0 Then
                                AddToProgress("  No users were found to upgrade in the domain.")
                            Else

                                ' The bar is rescaled per domain: it is reset to 0 and stepped
                                ' once per user, against a maximum of userCount + 1. Example: 4
                                ' users give a maximum of 5.
                                ThreadSafe.MaximumAsync(prbProgress, userCount + 1)
                                ThreadSafe.ValueAsync(prbProgress, 0)


                                For i = 0 To userCount - 1
                                    _log.AddText(String.Format("Processing account {0}...", users(i, 0)), False)
                                    AddToProgress(String.Format("- Processing account {0}...", users(i, 0)), False)

                                    Try

                                        ' Loads protected data for each user; a failure sets
                                        ' hadErrors and the loop moves on to the next account.
                                        Using objUser As New User(users(i, 5))
                                            objUser.LoadProtected()

                                            _log.LogLine("  Done.", True)
                                            AddToProgress("  Done.")

                                            ' Users with a provisioned PIN grid but no salt of
                                            ' their own get the global salt and are saved; all
                                            ' other users are only loaded.
                                            If objUser.PinGridProvisioned AndAlso String.IsNullOrEmpty(objUser.UserSalt) Then
                                                objUser.UserSalt = globalSettings.GlobalSalt
                                                _log.AddText("UserSalt set to the global salt.", True)
                                                objUser.Save(False)
                                            End If
                                        End Using

                                    Catch ex As Exception
                                        _log.AddText(String.Format("  Error2: {0}", ex), True)
                                        AddToProgress(String.Format("  Error: {0}", ex.Message))
                                        hadErrors = True
                                    End Try

                                    ThreadSafe.PerformStepAsync(prbProgress)

                                Next


                            End If

                        Catch ex As Exception
                            _log.AddText(String.Format("  Error: {0}", ex), True)
                            AddToProgress(String.Format("- Error upgrading domain {0}: {1}", OneContext, ex.Message))
                            hadErrors = True
                        End Try

                    Next

                    ' Realm users get no legacy merge and no salt update; each one is only loaded
                    ' with LoadProtected.
                    For Each OneContext In realms

                        AddToProgress("")
                        _log.AddText(String.Format("Updating Fenrirex schema data for users in realm {0}...", OneContext), True)
                        AddToProgress(String.Format("- Processing data for users in realm {0}...", OneContext))

                        Try
                            Dim users As String(,) = activeDirectoryConnection.GetUsersTable(OneContext, String.Empty, AbstractConnection.Products.Both)
                            Dim userCount = users.GetLength(0)

                            _log.AddText(String.Format("userCount: {0}", userCount), True)

                            If userCount = 0 Then
                                AddToProgress("  No users were found to upgrade in the realm.")

                            Else

                                ThreadSafe.MaximumAsync(prbProgress, userCount + 1)
                                ThreadSafe.ValueAsync(prbProgress, 0)

                                For i = 0 To userCount - 1

                                    _log.AddText(String.Format("Processing account {0}...", users(i, 0)), False)
                                    AddToProgress(String.Format("- Processing account {0}...", users(i, 0)), False)

                                    Try

                                        Using objUser As New User(users(i, 5))
                                            objUser.LoadProtected()
                                            _log.AddText("  Done.", True)
                                            AddToProgress("  Done.")

                                        End Using

                                    Catch ex As Exception
                                        _log.AddText(String.Format("  Error2: {0}", ex), True)
                                        AddToProgress(String.Format("  Error: {0}", ex.Message))
                                        hadErrors = True
                                    End Try

                                    ThreadSafe.PerformStepAsync(prbProgress)

                                Next

                            End If

                        Catch ex As Exception
                            _log.AddText(String.Format("  Error: {0}", ex), True)
                            AddToProgress(String.Format("- Error upgrading realm {0}: {1}", OneContext, ex.Message))
                            hadErrors = True
                        End Try

                    Next


                    ' Error details are in the log, and the summary only points there.
                    If hadErrors Then
                        AddToProgress("- User account upgrade completed with errors. Please see the Application Event Log for further information.")
                    Else
                        AddToProgress("- User account upgrade complete.")
                    End If

                    AddToProgress("")

                Else
                    _log.AddText(String.Format("Fenrirex Schema version: {0}", globalSettings.SchemaVersion), True)
                    AddToProgress(String.Format("- Fenrirex Schema version: {0}", globalSettings.SchemaVersion))
                End If

            End If

            ' Deletes the RunDirectoryConfigurationWizardOnStartup value when it reads as true;
            ' this happens only on the success path, so a failed run leaves the value in place.
            Dim reg As New Registry

            If CBool(reg.GetValue("RunDirectoryConfigurationWizardOnStartup", RegistryValueKind.DWord, Nothing)) Then
                reg.DeleteValue("RunDirectoryConfigurationWizardOnStartup")
            End If

            _log.AddText("Wizard Complete.", True)
            _log.AddLineBlank()

            AddToProgress("")
            AddToProgress(String.Format("The {0} is complete.", ApplicationProductName))
        Else

            ' Initialisation failed, so nothing is saved or created and only the closing steps
            ' below run.
            _log.AddText("Wizard cannot continue.", True)
            _log.AddLineBlank()

            AddToProgress("")
            AddToProgress(String.Format("The {0} cannot continue.", ApplicationProductName))

        End If

        ' On both paths the whole progress text goes to the Windows event log, read through
        ' ThreadSafe from the worker thread.
        EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("Directory Configuration wizard log:{0}{1}{2}", vbNewLine, vbNewLine, ThreadSafe.TextAsync(rtbProgress)), EventLogEntryType.Information, 1719)

        ' Fills the bar to whatever maximum the last step left.
        ThreadSafe.ValueAsync(prbProgress, ThreadSafe.MaximumAsync(prbProgress))

        ' None of this method's own messages contain this phrase, so the prompt appears only when
        ' the InitialiseDirectory response or an exception message put it into the progress box.
        If ThreadSafe.GetControlText(rtbProgress).Contains("A reboot will be required") Then
            ThreadSafe.MmcMessageBox("Please reboot the server after the initial setup has been completed.", MessageBoxIcon.Information, "Server Reboot Notice", Me)

        End If

        ' Re-enables the button now captioned Finish; clicking it moves to page 12, which closes
        ' with OK.
        ThreadSafe.EnabledAsync(cmdNext, True)
    End Sub

    ''' <summary>
    ''' Appends to the page 11 progress box through ThreadSafe so the worker thread can call it;
    ''' passing False for NewLine keeps the line open for a following status.
    ''' </summary>
    Friend Sub AddToProgress(ByVal UpdateText As String, Optional ByVal NewLine As Boolean = True)
        If NewLine Then UpdateText += vbNewLine
        ThreadSafe.SetAppendText(rtbProgress, UpdateText)
    End Sub

    ''' <summary>
    ''' Same as AddToProgress but writes to the page 2 test box.
    ''' </summary>
    Friend Sub AddToTestProgress(ByVal UpdateText As String, Optional ByVal NewLine As Boolean = True)
        If NewLine Then UpdateText += vbNewLine
        ThreadSafe.SetAppendText(rtbTest, UpdateText)
    End Sub


    ''' <summary>
    ''' Steps forward, then each check hops one page when that page is flagged as skipped. The
    ''' checks run in ascending order, so a run of skipped pages is passed in one click: from page 2
    ''' with the defaults, pages 3 to 9 are all skipped and the result is 10. Page 11 has no flag,
    ''' so from 10 the result is 11, and from 11 it is 12.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click

        'add one to the current page number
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
    ''' Mirror of Next, with the checks in descending order so consecutive skipped pages are passed:
    ''' from 10 with the defaults, pages 9 down to 3 are skipped and the result is 2. Page 1 has no
    ''' flag, so Back from 2 reaches the welcome page, where ActivatePage disables Back.
    ''' </summary>
    Private Sub cmbBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBack.Click

        'take one away from the current page number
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
    ''' Sets a fixed layout in code: a 500 by 360 client area, the header across the top, page 1 at
    ''' the origin, and every other page sharing one rectangle below the header.
    ''' </summary>
    Private Sub InitSizes()
        Dim pnt As Point
        Dim sz As Size
        Dim newWidth As Int32
        Dim newHeight As Int32

        newWidth = 500
        newHeight = 360

        sz.Width = newWidth
        sz.Height = newHeight
        Me.ClientSize = sz

        pnt.X = 0
        pnt.Y = 0
        sz.Width = 500
        sz.Height = 61
        panHeader.Size = sz
        panHeader.Location = pnt

        pnt.X = 0
        pnt.Y = 0
        sz.Width = 500
        sz.Height = 313
        panPage1.Size = sz
        panPage1.Location = pnt

        pnt.X = 0
        pnt.Y = 60
        sz.Width = newWidth
        ' 360 - 107 gives pages 2 to 11 a height of 253, starting at y 60, just under the header's
        ' top line.
        sz.Height = newHeight - 107
        panPage2.Size = sz
        panPage2.Location = pnt
        panPage3.Size = sz
        panPage3.Location = pnt
        panPage4.Size = sz
        panPage4.Location = pnt
        panPage5.Size = sz
        panPage5.Location = pnt
        panPage6.Size = sz
        panPage6.Location = pnt
        panPage7.Size = sz
        panPage7.Location = pnt
        panPage8.Size = sz
        panPage8.Location = pnt
        panPage9.Size = sz
        panPage9.Location = pnt
        panPage10.Size = sz
        panPage10.Location = pnt
        panPage11.Size = sz
        panPage11.Location = pnt

        pnt.X = 0
        pnt.Y = 0
        sz.Width = 164
        ' 360 - 47 = 313, the same height as page 1.
        sz.Height = newHeight - 47
        picPage1.Size = sz
        picPage1.Location = pnt

        ' Both lines use the form's outer width; the top one sits at y 56 inside the header, and
        ' the bottom one at 360 - 49 = 311, above the buttons.
        sz.Width = Me.Width
        sz.Height = 4
        pnt.X = 0
        pnt.Y = 56
        gpbLineTop.Size = sz
        gpbLineTop.Location = pnt
        pnt.X = 0
        pnt.Y = newHeight - 49
        gpbLineBottom.Size = sz
        gpbLineBottom.Location = pnt

        sz.Width = 75
        sz.Height = 23
        cmdBack.Size = sz
        cmdNext.Size = sz
        cmdCancel.Size = sz

        pnt.X = 255
        ' Buttons sit at y 360 - 32 = 328, with Back and Next side by side at x 255 and 330 and
        ' Cancel set apart at 415.
        pnt.Y = newHeight - 32
        cmdBack.Location = pnt
        pnt.X = 330
        cmdNext.Location = pnt
        pnt.X = 415
        cmdCancel.Location = pnt

        Me.CenterToScreen()

    End Sub

    ''' <summary>
    ''' Goes through the Closing handler, which asks for confirmation unless the wizard has
    ''' finished.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub rtbProgress_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtbProgress.TextChanged
        'scroll to bottom
        Me.rtbProgress.SelectionStart = Me.rtbProgress.TextLength
        ' Runs on every append and keeps the newest progress line visible.
        Me.rtbProgress.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Page 2 connection test that decides whether Next is enabled. It checks local admin rights,
    ''' connects, loads the global settings, then checks the rights each settings state needs. Next
    ''' is disabled at the start and only the branches below turn it back on, so any failure leaves
    ''' it off. The test output is copied to the log at the end.
    ''' </summary>
    Private Sub cmdTestConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTestConnection.Click
        _log.AddHeader2("TestConnection Click")

        Dim result As Boolean
        Dim response As New Text.StringBuilder
        Dim globalSettings As GlobalSettings = Nothing
        Dim activeDirectoryConnection As ActiveDirectoryConnection = Nothing

        Dim domains As New List(Of String)

        ' Each click starts from an empty box and a disabled Next, so the result of an earlier
        ' test does not carry over.
        rtbTest.Clear()


        cmdNext.Enabled = False


        AddToTestProgress("- Checking local administrative rights...", False)
        Dim isLocalAdmin = Common.IsLocalAdmin

        If isLocalAdmin Then
            AddToTestProgress("  Done.")

        Else
            AddToTestProgress("")
            AddToTestProgress("  Access Denied.")
            AddToTestProgress("  The current user context does not have local administrator rights on this server.")

        End If

        ' Without local admin rights no connection is tried, result stays False and only the
        ' closing lines are written.
        If isLocalAdmin Then
            Try
                AddToTestProgress("- Establishing connection...", False)
                activeDirectoryConnection = New ActiveDirectoryConnection
                result = activeDirectoryConnection.TestDirectoryConnection

                If result Then
                    domains.AddRange(_domainControllerManager.DomainDnsNames)
                    If domains.Count = 1 Then
                        AddToTestProgress(String.Format("  {0} Domain found.", domains.Count), False)
                    Else
                        AddToTestProgress(String.Format("  {0} Domains found.", domains.Count), False)
                    End If
                    AddToTestProgress("  Done.")
                Else
                    AddToTestProgress("")
                    AddToTestProgress("  Unable to connect to the directory. Check the event log for further information.")
                End If


            Catch ex As Exception
                ' The full exception text, not just the message, is shown here; result is forced
                ' to False so the settings step is skipped.
                AddToTestProgress(String.Format("  The specified directory can not be used at this time: {0}", ex))
                result = False

            End Try
        End If

        If result AndAlso activeDirectoryConnection IsNot Nothing Then
            AddToTestProgress("- Reading Global Settings...", False)
            Dim loadError As Boolean
            Try
                ' Try to load existing settings
                globalSettings = New GlobalSettings(activeDirectoryConnection)
                ' Settings are read through the tested connection; the object is created before
                ' Load, so it exists for the checks below even when Load throws.
                globalSettings.Load()
            Catch ex As Exception
                ' An inner NotImplementedException is ignored without output. Any other failure
                ' prints the message and sets loadError, which changes the wording in the branch
                ' for settings that did not load.
                If ex.InnerException Is Nothing OrElse Not TypeOf ex.InnerException Is NotImplementedException Then
                    AddToTestProgress("  Warning: Some settings could be loaded.")
                    AddToTestProgress("")
                    AddToTestProgress(String.Format("{0}", ex.Message))
                    AddToTestProgress("")
                    loadError = True
                End If
            End Try

            If globalSettings.LoadedBasic Then

                ' Settings count as incomplete when both licences are empty or any of the three
                ' role GUIDs is empty. The directory is then re-initialised, and Next depends only
                ' on IsDirectoryAdmin for the computer's domain, whose response text is shown.
                If (String.IsNullOrEmpty(globalSettings.MfaLicenceXML) And String.IsNullOrEmpty(globalSettings.PsmLicenceXML)) Or
                    String.IsNullOrEmpty(globalSettings.GUIDAdministrators) Or
                    String.IsNullOrEmpty(globalSettings.GUIDOperators) Or
                    String.IsNullOrEmpty(globalSettings.GUIDServers) Then

                    AddToTestProgress("  Incomplete Settings.")
                    AddToTestProgress("  The directory will be re-initialised.")
                    cmdNext.Enabled = activeDirectoryConnection.IsDirectoryAdmin(_domainControllerManager.ComputerDomainName, response)
                    AddToTestProgress(response.ToString, False)

                Else

                    ' Complete settings require the Fenrirex Administrators role. Without it, Next
                    ' stays disabled from the start of this handler.
                    If Not activeDirectoryConnection.CurrentContextHasRoleRights(Roles.Administrators) Then
                        AddToTestProgress("  Access Denied.")
                        AddToTestProgress("  The current user context is not a member of the Fenrirex Administrators Role.")

                    Else
                        AddToTestProgress("  Done.")

                        chkUpgradeUserSchema.Visible = True

                        ' An older schema forces the upgrade: the box is ticked and locked, so the
                        ' user pass cannot be switched off.
                        If globalSettings.SchemaVersion < 8 Then
                            chkUpgradeUserSchema.Text = "Upgrade users to latest Fenrirex Schema"
                            chkUpgradeUserSchema.Checked = True
                            chkUpgradeUserSchema.Enabled = False

                            ' Legacy servers block the upgrade: Next stays disabled and only the
                            ' note is shown.
                            If activeDirectoryConnection.OtherLegacyServersExist Then
                                AddToTestProgress("")

                                AddToTestProgress("NOTE: One or more legacy Fenrirex Servers have been found. Versions older than 4.0 must be uninstalled prior to upgrading the directory. Please see the Installation and Configuration Guide for information regarding upgrades.")

                            Else
                                AddToTestProgress(String.Format("- Fenrirex Schema version {0} found which will be upgraded to version {1}.", globalSettings.SchemaVersion, 8))
                                cmdNext.Enabled = True

                            End If
                        Else
                            ' At version 8 or later reprocessing is optional: the box is offered
                            ' unticked and Next is enabled.
                            AddToTestProgress(String.Format("- Fenrirex Schema version {0} found.", globalSettings.SchemaVersion))
                            chkUpgradeUserSchema.Text = "Reprocess users against current Fenrirex Schema version"
                            chkUpgradeUserSchema.Checked = False
                            chkUpgradeUserSchema.Enabled = True
                            cmdNext.Enabled = True
                        End If

                        ' When a certificate is configured, this server must hold its private key.
                        ' After the certificate is loaded from its Base64 form and reloaded from
                        ' the store, Next is disabled unless a private key was found, whether the
                        ' load succeeded, failed or threw.
                        If Not String.IsNullOrEmpty(globalSettings.FenrirexServerCertificate) Then
                            ' check certificate

                            Dim cert As New AsymmetricCrypto
                            Try
                                AddToTestProgress("- Checking existing certificate...", True)
                                cert.FromBase64Cert(globalSettings.FenrirexServerCertificate)
                                AddToTestProgress("  Loading private key...", False)
                                cert.ReloadCertificateFromStore()
                                If cert.HasPrivateKey Then
                                    AddToTestProgress("  Done.")
                                Else
                                    AddToTestProgress("  Not Found.")
                                    AddToTestProgress("")
                                    AddToTestProgress("  The configured certificate or its private key could not be found.")
                                    AddToTestProgress("  (1) Export the existing certificate, including its private key, from another Fenrirex Server.")
                                    AddToTestProgress("  (2) Import the certificate onto this server and run this wizard again.")
                                End If
                            Catch ex As Exception
                                AddToTestProgress(String.Format("  An error occured loading the certificate or its private key. {0}", ex.Message))
                            End Try
                            If Not cert.HasPrivateKey Then
                                cmdNext.Enabled = False
                            End If
                        End If

                    End If
                End If


            Else
                ' With no basic settings the reprocess option does not apply, so it is hidden,
                ' locked and cleared, and Next again depends on IsDirectoryAdmin.
                chkUpgradeUserSchema.Visible = False
                chkUpgradeUserSchema.Enabled = False
                chkUpgradeUserSchema.Checked = False

                'no settings exist so initialise the directory
                If loadError Then
                    AddToTestProgress("  The directory will be reconfigured.")
                Else
                    AddToTestProgress("  Not found.")
                    AddToTestProgress("  The directory will be configured for first use.")
                End If

                cmdNext.Enabled = activeDirectoryConnection.IsDirectoryAdmin(_domainControllerManager.ComputerDomainName, response)
                AddToTestProgress(response.ToString, False)
            End If
        End If

        AddToTestProgress("")
        AddToTestProgress("Test Completed")

        ' The whole test output is also logged, read through ThreadSafe.
        _log.AddText("Progress window text:", True)
        _log.LogLine(ThreadSafe.GetControlText(rtbTest), True)
        _log.AddLineBlank()
    End Sub

End Class
