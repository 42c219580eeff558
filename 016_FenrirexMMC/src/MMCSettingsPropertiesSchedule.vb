' Shows and edits the PSM schedule held in a shared GlobalSettings object, for a parent settings
' property page. RefreshData copies the stored start, repeat cycle and recurrence count into the
' controls and then clears the page's Dirty flag. UpdateData writes the controls back and saves.
' Special start values carry state: Date.MinValue plus one minute marks a run requested through
' Run Now, and a binary value of zero or 3155378975990000000 marks no schedule. The change
' handlers set Dirty, and the repeat cycle handler also sets the allowed recurrence range and its
' unit label.
Imports System.ServiceProcess

Imports Fenrirex.Core

Public Class MMCSettingsPropertiesSchedule

  Private _propertyPage As FenrirexSettingsPropertiesSchedule
  ''' <summary>
  ''' The same settings instance is read by RefreshData and written by UpdateData and the Run Now
  ''' handler.
  ''' </summary>
  Private _globalSettings As GlobalSettings
  Private _activeDirectoryConnection As ActiveDirectoryConnection

  ''' <summary>
  ''' The settings object is kept by reference, so the writes in UpdateData land in the caller's
  ''' object even when Save fails.
  ''' </summary>
  Public Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesSchedule, globalsettings As Fenrirex.Core.GlobalSettings)

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    _activeDirectoryConnection = New ActiveDirectoryConnection
    _globalSettings = globalsettings

    _propertyPage = parentPropertyPage

  End Sub

  Public Sub RefreshData()

    ' The normal branch runs only when the start is a real date: not binary zero, not the pending
    ' Run Now marker, and not the disabled marker written by UpdateData.
    If _globalSettings.PsmScheduleStart.ToBinary <> 0 AndAlso _
       _globalSettings.PsmScheduleStart <> Date.MinValue.AddMinutes(1) AndAlso _
       _globalSettings.PsmScheduleStart.ToBinary <> 3155378975990000000 Then

      ' Both pickers get the full start date and time; the date picker supplies only the date part
      ' and the time picker only the time part when UpdateData recombines them.
      ThreadSafe.ValueAsync(Me.dtpStartDate, New Date(_globalSettings.PsmScheduleStart.Year, _
                                                      _globalSettings.PsmScheduleStart.Month, _
                                                      _globalSettings.PsmScheduleStart.Day, _
                                                       _globalSettings.PsmScheduleStart.Hour, _
                                                       _globalSettings.PsmScheduleStart.Minute, _
                                                       _globalSettings.PsmScheduleStart.Second))

      ThreadSafe.ValueAsync(Me.dtpStartTime, New Date(_globalSettings.PsmScheduleStart.Year, _
                                                      _globalSettings.PsmScheduleStart.Month, _
                                                      _globalSettings.PsmScheduleStart.Day, _
                                                       _globalSettings.PsmScheduleStart.Hour, _
                                                       _globalSettings.PsmScheduleStart.Minute, _
                                                       _globalSettings.PsmScheduleStart.Second))

      ' The cycle is set before the recurrence because its change handler sets nudRecur's Minimum
      ' and Maximum, which the range check below depends on.
      Me.cmbRepeatCycle.SelectedIndex = _globalSettings.PsmScheduleRepeatCycle

      ' A stored count outside the current cycle's range falls back to the minimum. For example,
      ' with the cycle at index 2 (days, 1 to 365), a stored value of 400 shows as 1.
      If _globalSettings.PsmScheduleRecur >= Me.nudRecur.Minimum And _
         _globalSettings.PsmScheduleRecur <= Me.nudRecur.Maximum Then
        ThreadSafe.ValueAsync(Me.nudRecur, _globalSettings.PsmScheduleRecur)
      Else
        ThreadSafe.ValueAsync(Me.nudRecur, Me.nudRecur.Minimum)
      End If

    Else

      ThreadSafe.ValueAsync(Me.dtpStartDate, Date.Now)
      ThreadSafe.ValueAsync(Me.dtpStartTime, Date.Now)
      ' Index 2 is the day cycle in the change handler, so an unset schedule defaults to a
      ' recurrence counted in days.
      Me.cmbRepeatCycle.SelectedIndex = 2
      ThreadSafe.ValueAsync(Me.nudRecur, Me.nudRecur.Minimum)

    End If

    ' The label is chosen separately from the branch above, because the Run Now marker takes the
    ' default branch there but needs its own text here.
    If _globalSettings.PsmScheduleStart = Date.MinValue.AddMinutes(1) Then
      Me.lblScheduleRun.Text = "Within 15 mins"
    ElseIf _globalSettings.PsmScheduleStart.ToBinary = 0 Or _globalSettings.PsmScheduleStart.ToBinary = 3155378975990000000 Then
      Me.lblScheduleRun.Text = "Not Configured"
    Else
      Me.lblScheduleRun.Text = String.Format("{0}  {1}", _globalSettings.PsmScheduleStart.ToLongTimeString, _globalSettings.PsmScheduleStart.ToLongDateString)
    End If

    ' The checkbox is cleared only for the disabled marker; a binary zero start still shows as
    ' enabled with a "Not Configured" label.
    Me.chkEnableSchedule.Checked = _globalSettings.PsmScheduleStart.ToBinary <> 3155378975990000000

    ' These lines repeat the CheckedChanged handler's work, because that event does not fire when
    ' Checked keeps its previous value.
    Me.lblStart.Enabled = Me.chkEnableSchedule.Checked
    Me.dtpStartDate.Enabled = Me.chkEnableSchedule.Checked
    Me.dtpStartTime.Enabled = Me.chkEnableSchedule.Checked
    Me.lblRepeat.Enabled = Me.chkEnableSchedule.Checked
    Me.cmbRepeatCycle.Enabled = Me.chkEnableSchedule.Checked
    Me.lblRecur.Enabled = Me.chkEnableSchedule.Checked
    Me.nudRecur.Enabled = Me.chkEnableSchedule.Checked
    Me.lblRecurUnit.Enabled = Me.chkEnableSchedule.Checked
    Me.lblNextRun.Enabled = Me.chkEnableSchedule.Checked
    Me.lblScheduleRun.Enabled = Me.chkEnableSchedule.Checked
    ' Run Now stays disabled while a run is already pending.
    Me.cmdRunNow.Enabled = Me.chkEnableSchedule.Checked AndAlso _globalSettings.PsmScheduleStart <> Date.MinValue.AddMinutes(1)

    Me.llbPsmWizard.Visible = Singleton.Instance.GetLicenceManager.HasLicence(LicenceProducts.Psm)

    ' Setting controls above can raise change handlers that mark the page dirty, so the flag is
    ' cleared last to leave a freshly loaded page clean.
    _propertyPage.Dirty = False

  End Sub

  Public Sub UpdateData()

    If Me.chkEnableSchedule.Checked Then

      ' The schedule start is built from the year, month and day of the date picker and the hour,
      ' minute and second of the time picker. For example, 3 May from the date picker and 14:30:00
      ' from the time picker give 3 May 14:30:00.
      _globalSettings.PsmScheduleStart = New Date(Me.dtpStartDate.Value.Year, _
                                                      Me.dtpStartDate.Value.Month, _
                                                      Me.dtpStartDate.Value.Day, _
                                                      Me.dtpStartTime.Value.Hour, _
                                                      Me.dtpStartTime.Value.Minute, _
                                                      Me.dtpStartTime.Value.Second)

      _globalSettings.PsmScheduleRepeatCycle = Me.cmbRepeatCycle.SelectedIndex
      _globalSettings.PsmScheduleRecur = Convert.ToInt32(Me.nudRecur.Value)

      Me.lblScheduleRun.Text = String.Format("{0}  {1}", _globalSettings.PsmScheduleStart.ToLongTimeString, _globalSettings.PsmScheduleStart.ToLongDateString)

    Else

      ' Disabling overwrites only the start with the disabled marker; the stored repeat cycle and
      ' recurrence count are left unchanged.
      _globalSettings.PsmScheduleStart = Date.FromBinary(3155378975990000000)
      Me.lblScheduleRun.Text = "Not Configured"

    End If

    Try
      _globalSettings.Save()
      ' Dirty is cleared only after a successful save, so after a failure the page still counts as
      ' changed.
      _propertyPage.Dirty = False
    Catch ex As Exception
      ThreadSafe.MmcMessageBox(String.Format("An error occurred committing the changes.{0}{1}", Constants.vbCrLf, ex.Message), System.Windows.Forms.MessageBoxIcon.Error, Me)
    End Try

  End Sub

  Private Sub cmdRunNow_Click(sender As Object, e As EventArgs) Handles cmdRunNow.Click

    If ThreadSafe.MmcMessageBox("Are you sure you want to schedule a PSM remediation operation now?", _
                                MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, "AD Password Randomisation", Me) = Windows.Forms.DialogResult.Yes Then

      ' The previous start is kept so that a failed save can restore it, leaving the in-memory
      ' settings matching what was last saved.
      Dim previousStart As Date = _globalSettings.PsmScheduleStart
      ' The marker is saved at once rather than through UpdateData, and RefreshData later reads it
      ' back as "Within 15 mins".
      _globalSettings.PsmScheduleStart = Date.MinValue.AddMinutes(1)
      Try
        _globalSettings.Save()
      Catch ex As Exception
        _globalSettings.PsmScheduleStart = previousStart
        ThreadSafe.MmcMessageBox(String.Format("An error occurred committing the changes.{0}{1}", Constants.vbCrLf, ex.Message), System.Windows.Forms.MessageBoxIcon.Error, Me)
        Return
      End Try

      Me.lblScheduleRun.Text = "Within 15 mins"
      ' Disabling the button blocks a second request while this one is pending, matching the check
      ' in RefreshData.
      Me.cmdRunNow.Enabled = False

    End If

  End Sub

  Private Sub llbPsmWizard_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles llbPsmWizard.LinkClicked

    Try

      ' The wizard is shown modally, and any exception it throws is reported in a message box
      ' rather than passed up to the console.
      Dim passwordSecurityManagementWizard As New PasswordSecurityManagementWizard
      passwordSecurityManagementWizard.ApplicationProductName = "Password Security Management Wizard"

      passwordSecurityManagementWizard.ShowDialog()

    Catch ex As Exception
      MsgBox(String.Format("An error occurred while running the Password Security Management Wizard.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Critical, "Password Security Management Wizard")
    End Try

  End Sub

  Private Sub chkEnableRemediationSchedule_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableSchedule.CheckedChanged
    Me.lblStart.Enabled = Me.chkEnableSchedule.Checked
    Me.dtpStartDate.Enabled = Me.chkEnableSchedule.Checked
    Me.dtpStartTime.Enabled = Me.chkEnableSchedule.Checked
    Me.lblRepeat.Enabled = Me.chkEnableSchedule.Checked
    Me.cmbRepeatCycle.Enabled = Me.chkEnableSchedule.Checked
    Me.lblRecur.Enabled = Me.chkEnableSchedule.Checked
    Me.nudRecur.Enabled = Me.chkEnableSchedule.Checked
    Me.lblRecurUnit.Enabled = Me.chkEnableSchedule.Checked
    Me.lblNextRun.Enabled = Me.chkEnableSchedule.Checked
    Me.lblScheduleRun.Enabled = Me.chkEnableSchedule.Checked
    ' Run Now is enabled only when the schedule is enabled and no run is already pending.
    Me.cmdRunNow.Enabled = Me.chkEnableSchedule.Checked AndAlso _globalSettings.PsmScheduleStart <> Date.MinValue.AddMinutes(1)
    _propertyPage.Dirty = True
  End Sub


  Private Sub dtpStartDate_ValueChanged(sender As Object, e As EventArgs) Handles dtpStartDate.ValueChanged
    _propertyPage.Dirty = True
  End Sub


  Private Sub dtpStartTime_ValueChanged(sender As Object, e As EventArgs) Handles dtpStartTime.ValueChanged
    _propertyPage.Dirty = True
  End Sub


  ''' <summary>
  ''' Each case sets the recurrence range and unit label for one cycle index. Raising Minimum above
  ''' the current value makes the NumericUpDown raise its value, which also triggers
  ''' nudRecur_ValueChanged.
  ''' </summary>
  Private Sub cmbRepeatCycle_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRepeatCycle.SelectedIndexChanged
    Select Case Me.cmbRepeatCycle.SelectedIndex
      Case 1
        Me.lblRecur.Enabled = True
        Me.nudRecur.Enabled = True
        Me.nudRecur.Minimum = 4
        Me.nudRecur.Maximum = 23
        ' The unit is singular only when the count is exactly 1, so 1 gives "hour" and 5 gives
        ' "hours".
        Me.lblRecurUnit.Text = String.Format("hour{0}", If(Me.nudRecur.Value = 1, "", "s"))
      Case 2
        Me.lblRecur.Enabled = True
        Me.nudRecur.Enabled = True
        Me.nudRecur.Minimum = 1
        Me.nudRecur.Maximum = 365
        Me.lblRecurUnit.Text = String.Format("day{0}", If(Me.nudRecur.Value = 1, "", "s"))
      Case 3
        Me.lblRecur.Enabled = True
        Me.nudRecur.Enabled = True
        Me.nudRecur.Minimum = 1
        Me.nudRecur.Maximum = 52
        Me.lblRecurUnit.Text = String.Format("week{0}", If(Me.nudRecur.Value = 1, "", "s"))
      Case 4
        Me.lblRecur.Enabled = True
        Me.nudRecur.Enabled = True
        Me.nudRecur.Minimum = 1
        Me.nudRecur.Maximum = 12
        Me.lblRecurUnit.Text = String.Format("month{0}", If(Me.nudRecur.Value = 1, "", "s"))
      ' Any other index, including 0 or no selection, turns off the recurrence count and clears
      ' the unit.
      Case Else
        Me.lblRecur.Enabled = False
        Me.nudRecur.Enabled = False
        Me.nudRecur.Minimum = 0
        Me.nudRecur.Maximum = 365
        Me.lblRecurUnit.Text = String.Empty
    End Select
    _propertyPage.Dirty = True
  End Sub


  ''' <summary>
  ''' This keeps the unit label's plural in step with the count, using the same index-to-unit
  ''' mapping as the cycle handler.
  ''' </summary>
  Private Sub nudRecur_ValueChanged(sender As Object, e As EventArgs) Handles nudRecur.ValueChanged
    Select Case Me.cmbRepeatCycle.SelectedIndex
      Case 1
        Me.lblRecurUnit.Text = String.Format("hour{0}", If(Me.nudRecur.Value = 1, "", "s"))
      Case 2
        Me.lblRecurUnit.Text = String.Format("day{0}", If(Me.nudRecur.Value = 1, "", "s"))
      Case 3
        Me.lblRecurUnit.Text = String.Format("week{0}", If(Me.nudRecur.Value = 1, "", "s"))
      Case 4
        Me.lblRecurUnit.Text = String.Format("month{0}", If(Me.nudRecur.Value = 1, "", "s"))
      Case Else
        Me.lblRecurUnit.Text = String.Empty
    End Select
    _propertyPage.Dirty = True
  End Sub

End Class
