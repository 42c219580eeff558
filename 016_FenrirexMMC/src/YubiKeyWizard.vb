' A Windows Forms wizard that either imports YubiKey entries from a CSV file into a YubiKey
' database or deletes that database. Eleven panels share one area of the form. cmdNext and cmdBack
' move _currentPage, stepping over pages whose skip flag is set. ActivatePage then shows the
' chosen panel, and DoPageWork fills in its text. Page 11 starts DoWork on a background thread,
' which reaches the controls only through ThreadSafe helpers and AddToProgress and re-enables Next
' when it finishes. Next then leads to page 12, which is not a panel; it sets FinishedWizard and
' closes the form with OK.
Imports System.ComponentModel
Imports Fenrirex.Core
Imports Fenrirex.Extensions

Public Class YubiKeyWizard

    ''' <summary>
    ''' Set by the caller before the form loads. If it is null or empty, Load replaces it with a
    ''' default. It is used in the title, the page texts, the log lines and the event log entry.
    ''' </summary>
    Public ApplicationProductName As String
    ''' <summary>
    ''' Set only when the wizard reaches page 12. It makes Closing hide the form instead of asking
    ''' for confirmation.
    ''' </summary>
    Private _FinishedWizard As Boolean
    ''' <summary>
    ''' Ranges from 1 to 12. Pages 1 to 11 map to panPage1 to panPage11, and page 12 only triggers
    ''' the close.
    ''' </summary>
    Private _currentPage As Integer = 1
    ''' <summary>
    ''' When True, Closing does nothing, so the form closes without any prompt.
    ''' </summary>
    Private _closeNowFlag As Boolean
    ''' <summary>
    ''' Each skip flag, when True, makes both Next and Back step over that page. Load sets pages 5
    ''' to 9 as skipped and page 10 as shown, and the radio buttons toggle pages 3 and 4.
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
    ''' Held as Object, so calls such as AddHeader2 and AddText are resolved late-bound. DoWork
    ''' casts it to Logfile to hand it to YubiKeyDatabase.
    ''' </summary>
    Private _log As Object = Singleton.Instance.GetLogfile("YubiKeyWizard-{0}", False)

    Public ReadOnly Property FinishedWizard() As Boolean
        Get
            Return _FinishedWizard
        End Get
    End Property

    Private Sub frmWizard_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If String.IsNullOrEmpty(ApplicationProductName) Then
            ApplicationProductName = "Fenrirex Wizard"
        End If
        Me.Text = ApplicationProductName

        InitSizes()

        'Set default values for Form controls
        cmdCancel.Enabled = True

        ' The defaults select the import path, with page 3 shown and page 4 skipped, until a radio
        ' button changes them. Pages 5 to 9 stay skipped for the whole run.
        _skipPage3 = False
        _skipPage4 = True
        _skipPage5 = True
        _skipPage6 = True
        _skipPage7 = True
        _skipPage8 = True
        _skipPage9 = True
        _skipPage10 = False

        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Runs for the Cancel button, for the title-bar close and for the Close call on page 12. Page
    ''' 12 sets _FinishedWizard first, so a finished wizard is hidden without a prompt.
    ''' </summary>
    Private Sub frmWizard_Closing(sender As Object, e As CancelEventArgs) Handles MyBase.Closing
        If Not _closeNowFlag Then
            If FinishedWizard Then
                Hide()
            Else
                ' Button2 makes No the default answer. Answering No sets e.Cancel, which keeps the
                ' wizard open on its current page.
                If ThreadSafe.MmcMessageBox("Are you sure want to cancel the Wizard?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, ApplicationProductName, Me) = DialogResult.Yes Then
                    Me.DialogResult = DialogResult.Cancel
                Else
                    e.Cancel = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides every panel, then shows only the requested one and sets the button states. Page 12
    ''' matches no case, so nothing is shown before DoPageWork closes the form.
    ''' </summary>
    Private Sub ActivatePage(intPageNumber As Integer)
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
                ' The header is hidden on page 1 because panPage1 starts at y=0 with a height of
                ' 313 and covers the header area.
                panHeader.Visible = False
                cmdNext.Enabled = True
                cmdBack.Enabled = False
                cmdCancel.Enabled = True
                panPage1.Visible = True
                ' The bottom line takes page 1's colour here. DoPageWork sets it back to the form
                ' colour on every other page.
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
                cmdNext.Enabled = True
                cmdBack.Enabled = True
                cmdCancel.Enabled = True
                panPage10.Visible = True
            Case 11
                panHeader.Visible = True
                cmdNext.Enabled = True
                ' Back and Cancel are disabled on page 11 so the user cannot leave while DoWork is
                ' running.
                cmdBack.Enabled = False
                cmdCancel.Enabled = False
                panPage11.Visible = True
        End Select

        'Once page flags are set correctly for these settings then do any specific page work
        DoPageWork(intPageNumber)
    End Sub

    Private Sub DoPageWork(intPageNumber As Integer)
        ' Resets the bottom line colour that ActivatePage changed for page 1.
        If intPageNumber <> 1 Then gpbLineBottom.BackColor = Me.BackColor
        Select Case intPageNumber
            Case 1
                lblWelcome.Text = "Welcome to the " & ApplicationProductName
                lblPage1Text.Text = "This Wizard will allow you to configure Fenrirex MFA for use with reprogrammed YubiKey hardware tokens."
                lblContinue.Text = "To continue, click Next."
                TopMost = False
            Case 2
                lblHeaderHeading.Text = "Add or Remove YubiKeys"
                lblHeaderText.Text = "Import YubiKey data or remove all existing data."
                lblPage2Text.Text = "Select to import new data from the YubiKey Personalization Tool into Fenrirex MFA or remove all existing data. Existing YubiKey entries will be updated with the new data if a duplicate is found."
            Case 3
                lblHeaderHeading.Text = "Add YubiKeys"
                lblHeaderText.Text = "Import YubiKey Personalization Tool data file."
                lblPage3Text.Text = "Select the output CSV file created by the YubiKey Personalization Tool to be imported.If duplicate entries exist in the CSV file only the last entry will be stored."

                ' Must run after ActivatePage has enabled Next. Without this check, Next would
                ' allow continuing with a missing file. txtYubiKeyCSVPath_TextChanged repeats the
                ' same test whenever the path is edited.
                If Not String.IsNullOrEmpty(txtYubiKeyCSVPath.Text) AndAlso IO.File.Exists(txtYubiKeyCSVPath.Text) Then
                    cmdNext.Enabled = True
                Else
                    cmdNext.Enabled = False
                End If
            Case 4
                lblHeaderHeading.Text = "Remove YubiKeys"
                lblHeaderText.Text = "Remove all existing YubiKey data."
                lblPage4Text.Text = "Are you sure you want to remove all YubiKey data from the Fenrirex MFA configuration?" & vbCrLf & vbCrLf & "WARNING: This process cannot be undone. A YubiKey Personalization Tool CSV file would need to be reimported to restore functionality."
            Case 10
                lblHeaderHeading.Text = "Apply the configuration?"
                lblHeaderText.Text = "Are you ready to apply the settings?"
                lblPage10Text.Text = "The " & ApplicationProductName & " has gathered all the information required to configure the YubiKey data." & vbCrLf & vbCrLf & "Click Next to apply the configuration changes."
                ' Page 11 changes this caption to &Finish.
                cmdNext.Text = "&Next >"
            Case 11
                lblHeaderHeading.Text = "YubiKey configuration"
                lblHeaderText.Text = "Fenrirex Server is updating YubiKey data."
                lblPage11Text.Text = "Update Progress..."
                ' Next stays disabled until DoWork finishes. Clicking it then moves _currentPage
                ' to 12, which closes the form.
                ThreadSafe.SetControlEnabled(cmdNext, False)
                ThreadSafe.SetControlText(cmdNext, "&Finish")
                ThreadSafe.DoProgressBarPerformStep(prbProgress)
                ' A background thread keeps the form responsive during the import. IsBackground
                ' means the thread does not keep the process alive on its own.
                Dim thrDoWork As New Threading.Thread(AddressOf DoWork) With {.Name = "DoWork", .IsBackground = True, .Priority = Threading.ThreadPriority.BelowNormal}
                thrDoWork.Start()
            Case 12
                ' Must be set before Close so that Closing hides the form instead of asking
                ' whether to cancel.
                _FinishedWizard = True
                DialogResult = DialogResult.OK
                Close()
        End Select
    End Sub

    ''' <summary>
    ''' Runs on the worker thread, so the radio buttons, the path box and the progress controls are
    ''' read and written only through ThreadSafe calls. Only one of the two radio branches runs; if
    ''' neither button is checked, only the event log and progress bar steps run.
    ''' </summary>
    Private Sub DoWork()
        _log.AddHeader2("DoWork")

        ' A single database object, opened by the name "Yubikeys", is used for both the import and
        ' the delete paths.
        Dim _yubiKeyDB As New YubiKeyDatabase("Yubikeys", CType(_log, Logfile))

        ThreadSafe.PerformStepAsync(prbProgress)

        If ThreadSafe.CheckedAsync(rbtImportData) Then
            AddToProgress("  Loading YubiKey database...", False)
            ' For imports, an existing database is loaded, or a new one is created if none is
            ' found.
            If _yubiKeyDB.DatabaseExists Then
                _log.AddText("Calling Load()")
                _yubiKeyDB.Load()
                AddToProgress("  Done", True)
            Else
                AddToProgress("  Not Found", True)
                _log.AddText("Calling CreateDatabase()")
                AddToProgress("  Creating YubiKey database...", False)
                _yubiKeyDB.CreateDatabase()
                AddToProgress("  Done", True)
            End If

            ThreadSafe.PerformStepAsync(prbProgress)

            Dim entries As List(Of Yubikey.Offline.YubiKeyStorage) = Nothing
            _log.AddText("Reading file.")
            AddToProgress("  Reading data from CSV file...", False)
            ' If reading the CSV throws, entries stays Nothing. The message is appended without a
            ' newline, and the Nothing branch below then reports that the wizard completed with
            ' errors.
            Try
                entries = YubiKeyDatabase.ReadTraditionalFileFormat(ThreadSafe.TextAsync(txtYubiKeyCSVPath))
                AddToProgress("  Done", True)
            Catch ex As Exception
                _log.AddText($"Error: {ex}")
                AddToProgress($"  {ex.Message}", False)
            End Try

            ThreadSafe.PerformStepAsync(prbProgress)

            If entries Is Nothing Then
                _log.AddText("entries Is Nothing")
                _log.AddText($"The {ApplicationProductName} completed with errors.")
                _log.AddLineBlank()
                AddToProgress("")
                AddToProgress($"The {ApplicationProductName} completed with errors.", True)
            Else
                _log.AddText($"entries.Count: {entries.Count}")
                AddToProgress($"  {entries.Count} YubiKey entries found in CSV import file.", True)
                ' The bar is rescaled to the entry count. For example, 5 entries give a maximum of
                ' 6 starting at 0, with one step per entry that imports successfully; the fill at
                ' the end makes up for failures.
                ThreadSafe.MaximumAsync(prbProgress, entries.Count + 1)
                ThreadSafe.ValueAsync(prbProgress, 0)
                AddToProgress("")
                For Each item In entries
                    AddToProgress($"  Importing YubiKey {item.PublicId} slot {item.Slot}...", False)
                    ' Each entry has its own Try, so one failing entry is logged and shown without
                    ' stopping the remaining entries.
                    Try
                        _yubiKeyDB.AddYubiKey(item)
                        AddToProgress("  Done", True)
                        ThreadSafe.PerformStepAsync(prbProgress)
                    Catch ex As Exception
                        _log.AddText($"Error: {ex}")
                        AddToProgress($"  {ex.Message}", False)
                    End Try
                Next
                ' This completion message is written even when some entries failed to import.
                ' Those failures appear only in the progress text and the log.
                _log.AddText($"The {ApplicationProductName} is complete.")
                _log.AddLineBlank()
                AddToProgress("")
                AddToProgress($"The {ApplicationProductName} is complete.", True)
            End If
        ElseIf ThreadSafe.CheckedAsync(rbtRemoveData) Then
            AddToProgress("  Locating YubiKey database...", False)
            ' The progress bar steps only when a database is found. Removal deletes the whole
            ' database root rather than individual entries.
            If _yubiKeyDB.DatabaseExists Then
                ThreadSafe.PerformStepAsync(prbProgress)
                AddToProgress("  Found", True)
                AddToProgress("  Deleting YubiKey database...", False)
                _log.AddText("Calling DeleteDatabaseRoot()")
                _yubiKeyDB.DeleteDatabaseRoot()
                AddToProgress("  Done", True)
            Else
                AddToProgress("  Not Found", True)
                _log.AddText("DatabaseExists: False")
            End If
        End If

        ' Copies the full progress text, as the user saw it, into the event log as one Information
        ' entry.
        EventLog.WriteEntry(EventLogs.FenrirexMMC, $"{ApplicationProductName} log:{vbCrLf}{vbCrLf}{ThreadSafe.TextAsync(rtbProgress)}", EventLogEntryType.Information, 1707)

        _log.AddLineBlank()

        ' Fills the bar whichever branch ran, so it ends full even after failures or when no
        ' database was found.
        ThreadSafe.ValueAsync(prbProgress, ThreadSafe.MaximumAsync(prbProgress))

        ' Re-enables the button that page 11 relabelled as &Finish. Clicking it advances the
        ' wizard to page 12.
        ThreadSafe.EnabledAsync(cmdNext, True)
        _log.AddText("DoWork Complete.")
        _log.AddLineBlank()
    End Sub

    ''' <summary>
    ''' Passing False for NewLine leaves the line open, so the next call completes it. For example,
    ''' "  Loading YubiKey database..." followed by "  Done" shows as one line.
    ''' </summary>
    Friend Sub AddToProgress(UpdateText As String, Optional NewLine As Boolean = True)
        If NewLine Then
            UpdateText += vbCrLf
        End If
        ThreadSafe.SetAppendText(rtbProgress, UpdateText)
    End Sub

    ''' <summary>
    ''' The skip checks run in ascending order, so one click passes a whole run of skipped pages. On
    ''' the import path, going from page 3 to 4 (skipped) then steps through 5 to 9 and lands on 10.
    ''' </summary>
    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        _currentPage += 1
        If _currentPage = 2 And _skipPage2 Then _currentPage += 1
        If _currentPage = 3 And _skipPage3 Then _currentPage += 1
        If _currentPage = 4 And _skipPage4 Then _currentPage += 1
        If _currentPage = 5 And _skipPage5 Then _currentPage += 1
        If _currentPage = 6 And _skipPage6 Then _currentPage += 1
        If _currentPage = 7 And _skipPage7 Then _currentPage += 1
        If _currentPage = 8 And _skipPage8 Then _currentPage += 1
        If _currentPage = 9 And _skipPage9 Then _currentPage += 1
        If _currentPage = 10 And _skipPage10 Then _currentPage += 1
        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' The checks run in descending order for the same reason. On the import path, going back from
    ''' 10 steps through 9 to 5, then skips 4 and lands on 3; on the remove path it stops at 4.
    ''' </summary>
    Private Sub cmbBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        _currentPage -= 1
        If _currentPage = 10 And _skipPage10 Then _currentPage -= 1
        If _currentPage = 9 And _skipPage9 Then _currentPage -= 1
        If _currentPage = 8 And _skipPage8 Then _currentPage -= 1
        If _currentPage = 7 And _skipPage7 Then _currentPage -= 1
        If _currentPage = 6 And _skipPage6 Then _currentPage -= 1
        If _currentPage = 5 And _skipPage5 Then _currentPage -= 1
        If _currentPage = 4 And _skipPage4 Then _currentPage -= 1
        If _currentPage = 3 And _skipPage3 Then _currentPage -= 1
        If _currentPage = 2 And _skipPage2 Then _currentPage -= 1


        ActivatePage(_currentPage)
    End Sub

    ''' <summary>
    ''' Lays out the form in code with fixed pixel values. Pages 2 to 11 share one rectangle just
    ''' below the header, at y=60 with a height of 253, which is why only one page may be visible at
    ''' a time.
    ''' </summary>
    Private Sub InitSizes()
        Dim p As New Point
        Dim s As Size

        'Form
        s.Width = 500
        s.Height = 360
        Me.ClientSize = s

        p.X = 0
        p.Y = 0
        s.Width = 500
        s.Height = 61
        panHeader.Size = s
        panHeader.Location = p

        p.X = 0
        p.Y = 0
        s.Width = 500
        s.Height = 313
        panPage1.Size = s
        panPage1.Location = p

        p.X = 0
        p.Y = 60
        s.Width = 500
        s.Height = 253
        panPage2.Size = s
        panPage2.Location = p
        panPage3.Size = s
        panPage3.Location = p
        panPage4.Size = s
        panPage4.Location = p
        panPage5.Size = s
        panPage5.Location = p
        panPage6.Size = s
        panPage6.Location = p
        panPage7.Size = s
        panPage7.Location = p
        panPage8.Size = s
        panPage8.Location = p
        panPage9.Size = s
        panPage9.Location = p
        panPage10.Size = s
        panPage10.Location = p
        panPage11.Size = s
        panPage11.Location = p

        p.X = 0
        p.Y = 0
        s.Width = 164
        s.Height = 313
        picPage1.Size = s
        picPage1.Location = p

        'Group boxes
        s.Width = Me.Width
        s.Height = 4
        p.X = 0
        p.Y = 56
        gpbLineTop.Size = s
        gpbLineTop.Location = p

        p.X = 0
        p.Y = 311
        gpbLineBottom.Size = s
        gpbLineBottom.Location = p

        'buttons on the bottom of the form
        s.Width = 75
        s.Height = 23
        cmdBack.Size = s
        cmdNext.Size = s
        cmdCancel.Size = s

        p.X = 255
        p.Y = 328
        cmdBack.Location = p
        p.X = 330
        cmdNext.Location = p
        p.X = 415
        cmdCancel.Location = p
        Me.CenterToScreen()
    End Sub

    ''' <summary>
    ''' Goes through the Closing handler, so the user still gets the confirmation prompt.
    ''' </summary>
    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' Moves the caret to the end and scrolls to it, so the newest progress line stays in view as
    ''' DoWork appends text.
    ''' </summary>
    Private Sub rtbProgress_TextChanged(sender As Object, e As EventArgs) Handles rtbProgress.TextChanged
        rtbProgress.SelectionStart = rtbProgress.TextLength
        rtbProgress.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Keeps Next in step with whether the typed or browsed path points to an existing file.
    ''' </summary>
    Private Sub txtYubiKeyCSVPath_TextChanged(sender As Object, e As EventArgs) Handles txtYubiKeyCSVPath.TextChanged
        If Not String.IsNullOrEmpty(txtYubiKeyCSVPath.Text) AndAlso IO.File.Exists(txtYubiKeyCSVPath.Text) Then
            cmdNext.Enabled = True
        Else
            cmdNext.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' If the dialog is cancelled, FileName keeps its previous value. An empty value disables Next
    ''' through TextChanged.
    ''' </summary>
    Private Sub cmdBrowseCSV_Click(sender As Object, e As EventArgs) Handles cmdBrowseCSV.Click
        Dim _registry = New Fenrirex.Registry
        ofdImportYubiKeyFile.InitialDirectory = Common.GetProgramFolder
        ofdImportYubiKeyFile.ShowDialog()
        txtYubiKeyCSVPath.Text = ofdImportYubiKeyFile.FileName
    End Sub

    ''' <summary>
    ''' Shared handler for both radio buttons. The selected option makes the other option's page
    ''' skipped, so Next from page 2 goes to page 3 for import or page 4 for removal.
    ''' </summary>
    Private Sub rbtImportData_rbtRemoveData_CheckedChanged(sender As Object, e As EventArgs) Handles rbtRemoveData.CheckedChanged, rbtImportData.CheckedChanged
        _skipPage3 = rbtRemoveData.Checked
        _skipPage4 = rbtImportData.Checked
    End Sub
End Class
