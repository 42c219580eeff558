<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesSchedule
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
            Me.grbRemediationAlertingSchedule = New System.Windows.Forms.GroupBox()
            Me.lblNote1 = New System.Windows.Forms.Label()
            Me.chkEnableSchedule = New System.Windows.Forms.CheckBox()
            Me.lblScheduleRun = New System.Windows.Forms.Label()
            Me.lblNextRun = New System.Windows.Forms.Label()
            Me.llbPsmWizard = New System.Windows.Forms.LinkLabel()
            Me.cmdRunNow = New System.Windows.Forms.Button()
            Me.dtpStartTime = New System.Windows.Forms.DateTimePicker()
            Me.lblRecurUnit = New System.Windows.Forms.Label()
            Me.lblRecur = New System.Windows.Forms.Label()
            Me.cmbRepeatCycle = New System.Windows.Forms.ComboBox()
            Me.nudRecur = New System.Windows.Forms.NumericUpDown()
            Me.lblRepeat = New System.Windows.Forms.Label()
            Me.dtpStartDate = New System.Windows.Forms.DateTimePicker()
            Me.lblStart = New System.Windows.Forms.Label()
            Me.lblNote2 = New System.Windows.Forms.Label()
            CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.grbRemediationAlertingSchedule.SuspendLayout()
            CType(Me.nudRecur, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'erpProvider
            '
            Me.erpProvider.ContainerControl = Me
            '
            'grbRemediationAlertingSchedule
            '
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.lblNote2)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.lblNote1)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.chkEnableSchedule)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.lblScheduleRun)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.lblNextRun)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.llbPsmWizard)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.cmdRunNow)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.dtpStartTime)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.lblRecurUnit)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.lblRecur)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.cmbRepeatCycle)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.nudRecur)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.lblRepeat)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.dtpStartDate)
            Me.grbRemediationAlertingSchedule.Controls.Add(Me.lblStart)
            Me.grbRemediationAlertingSchedule.Location = New System.Drawing.Point(12, 15)
            Me.grbRemediationAlertingSchedule.Name = "grbRemediationAlertingSchedule"
            Me.grbRemediationAlertingSchedule.Size = New System.Drawing.Size(354, 326)
            Me.grbRemediationAlertingSchedule.TabIndex = 10
            Me.grbRemediationAlertingSchedule.TabStop = False
            Me.grbRemediationAlertingSchedule.Text = "Remediation and Alerting Schedule"
            '
            'lblNote1
            '
            Me.lblNote1.Location = New System.Drawing.Point(15, 183)
            Me.lblNote1.Name = "lblNote1"
            Me.lblNote1.Size = New System.Drawing.Size(323, 39)
            Me.lblNote1.TabIndex = 26
            Me.lblNote1.Text = "Note: Password expiry alerting as well as alerting and remediation for dormant ac" &
    "counts will always run daily at midnight and not based on this schedule."
            '
            'chkEnableSchedule
            '
            Me.chkEnableSchedule.AutoSize = True
            Me.chkEnableSchedule.Location = New System.Drawing.Point(17, 27)
            Me.chkEnableSchedule.Name = "chkEnableSchedule"
            Me.chkEnableSchedule.Size = New System.Drawing.Size(107, 17)
            Me.chkEnableSchedule.TabIndex = 11
            Me.chkEnableSchedule.Text = "Enable Schedule"
            Me.chkEnableSchedule.UseVisualStyleBackColor = True
            '
            'lblScheduleRun
            '
            Me.lblScheduleRun.AutoSize = True
            Me.lblScheduleRun.Location = New System.Drawing.Point(99, 152)
            Me.lblScheduleRun.Name = "lblScheduleRun"
            Me.lblScheduleRun.Size = New System.Drawing.Size(82, 13)
            Me.lblScheduleRun.TabIndex = 25
            Me.lblScheduleRun.Text = "lblScheduleRun"
            '
            'lblNextRun
            '
            Me.lblNextRun.AutoSize = True
            Me.lblNextRun.Location = New System.Drawing.Point(15, 152)
            Me.lblNextRun.Name = "lblNextRun"
            Me.lblNextRun.Size = New System.Drawing.Size(50, 13)
            Me.lblNextRun.TabIndex = 24
            Me.lblNextRun.Text = "Next run:"
            '
            'llbPsmWizard
            '
            Me.llbPsmWizard.AutoSize = True
            Me.llbPsmWizard.Location = New System.Drawing.Point(15, 294)
            Me.llbPsmWizard.Name = "llbPsmWizard"
            Me.llbPsmWizard.Size = New System.Drawing.Size(91, 13)
            Me.llbPsmWizard.TabIndex = 16
            Me.llbPsmWizard.TabStop = True
            Me.llbPsmWizard.Text = "Start PSM Wizard"
            '
            'cmdRunNow
            '
            Me.cmdRunNow.Location = New System.Drawing.Point(263, 284)
            Me.cmdRunNow.Name = "cmdRunNow"
            Me.cmdRunNow.Size = New System.Drawing.Size(75, 23)
            Me.cmdRunNow.TabIndex = 17
            Me.cmdRunNow.Text = "Run Now"
            Me.cmdRunNow.UseVisualStyleBackColor = True
            '
            'dtpStartTime
            '
            Me.dtpStartTime.CustomFormat = ""
            Me.dtpStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
            Me.dtpStartTime.Location = New System.Drawing.Point(251, 57)
            Me.dtpStartTime.Name = "dtpStartTime"
            Me.dtpStartTime.ShowUpDown = True
            Me.dtpStartTime.Size = New System.Drawing.Size(87, 20)
            Me.dtpStartTime.TabIndex = 13
            '
            'lblRecurUnit
            '
            Me.lblRecurUnit.AutoSize = True
            Me.lblRecurUnit.Location = New System.Drawing.Point(183, 121)
            Me.lblRecurUnit.Name = "lblRecurUnit"
            Me.lblRecurUnit.Size = New System.Drawing.Size(24, 13)
            Me.lblRecurUnit.TabIndex = 17
            Me.lblRecurUnit.Text = "unit"
            '
            'lblRecur
            '
            Me.lblRecur.AutoSize = True
            Me.lblRecur.Location = New System.Drawing.Point(15, 121)
            Me.lblRecur.Name = "lblRecur"
            Me.lblRecur.Size = New System.Drawing.Size(68, 13)
            Me.lblRecur.TabIndex = 16
            Me.lblRecur.Text = "Recur every:"
            '
            'cmbRepeatCycle
            '
            Me.cmbRepeatCycle.FormattingEnabled = True
            Me.cmbRepeatCycle.Items.AddRange(New Object() {"Run Once", "Hourly", "Daily", "Weekly", "Monthly"})
            Me.cmbRepeatCycle.Location = New System.Drawing.Point(100, 88)
            Me.cmbRepeatCycle.Name = "cmbRepeatCycle"
            Me.cmbRepeatCycle.Size = New System.Drawing.Size(238, 21)
            Me.cmbRepeatCycle.TabIndex = 14
            '
            'nudRecur
            '
            Me.nudRecur.Location = New System.Drawing.Point(100, 119)
            Me.nudRecur.Maximum = New Decimal(New Integer() {365, 0, 0, 0})
            Me.nudRecur.Name = "nudRecur"
            Me.nudRecur.Size = New System.Drawing.Size(77, 20)
            Me.nudRecur.TabIndex = 15
            '
            'lblRepeat
            '
            Me.lblRepeat.AutoSize = True
            Me.lblRepeat.Location = New System.Drawing.Point(15, 90)
            Me.lblRepeat.Name = "lblRepeat"
            Me.lblRepeat.Size = New System.Drawing.Size(73, 13)
            Me.lblRepeat.TabIndex = 15
            Me.lblRepeat.Text = "Repeat cycle:"
            '
            'dtpStartDate
            '
            Me.dtpStartDate.CustomFormat = ""
            Me.dtpStartDate.Location = New System.Drawing.Point(100, 57)
            Me.dtpStartDate.Name = "dtpStartDate"
            Me.dtpStartDate.Size = New System.Drawing.Size(146, 20)
            Me.dtpStartDate.TabIndex = 12
            '
            'lblStart
            '
            Me.lblStart.AutoSize = True
            Me.lblStart.Location = New System.Drawing.Point(15, 59)
            Me.lblStart.Name = "lblStart"
            Me.lblStart.Size = New System.Drawing.Size(78, 13)
            Me.lblStart.TabIndex = 14
            Me.lblStart.Text = "Schedule start:"
            '
            'lblNote2
            '
            Me.lblNote2.Location = New System.Drawing.Point(15, 231)
            Me.lblNote2.Name = "lblNote2"
            Me.lblNote2.Size = New System.Drawing.Size(323, 39)
            Me.lblNote2.TabIndex = 27
            Me.lblNote2.Text = "Alerts for MFA account lockouts and device changes are triggered in real-time, not" &
    " based on this schedule."
            '
            'MMCSettingsPropertiesSchedule
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.grbRemediationAlertingSchedule)
            Me.Name = "MMCSettingsPropertiesSchedule"
            Me.Size = New System.Drawing.Size(378, 354)
            CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
            Me.grbRemediationAlertingSchedule.ResumeLayout(False)
            Me.grbRemediationAlertingSchedule.PerformLayout()
            CType(Me.nudRecur, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub

    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
  Friend WithEvents grbRemediationAlertingSchedule As System.Windows.Forms.GroupBox
  Friend WithEvents dtpStartTime As System.Windows.Forms.DateTimePicker
  Friend WithEvents lblRecurUnit As System.Windows.Forms.Label
  Friend WithEvents lblRecur As System.Windows.Forms.Label
  Friend WithEvents cmbRepeatCycle As System.Windows.Forms.ComboBox
  Friend WithEvents nudRecur As System.Windows.Forms.NumericUpDown
  Friend WithEvents lblRepeat As System.Windows.Forms.Label
  Friend WithEvents dtpStartDate As System.Windows.Forms.DateTimePicker
  Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents cmdRunNow As Button
    Friend WithEvents llbPsmWizard As LinkLabel
    Friend WithEvents lblScheduleRun As Label
    Friend WithEvents lblNextRun As Label
    Friend WithEvents chkEnableSchedule As CheckBox
  Friend WithEvents lblNote1 As Label
  Friend WithEvents lblNote2 As Label
End Class
