Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Partial Class MMCSettingsPropertiesGeneralForm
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
        Me.lblAccountLockoutDuration = New System.Windows.Forms.Label()
        Me.lblAccountLockoutThreshold = New System.Windows.Forms.Label()
        Me.lblAccountLockoutReset = New System.Windows.Forms.Label()
        Me.rgbEmergency = New System.Windows.Forms.GroupBox()
        Me.lblMaxOverrideUses = New System.Windows.Forms.Label()
        Me.lblLogons = New System.Windows.Forms.Label()
        Me.nudMaxOverrideUses = New System.Windows.Forms.NumericUpDown()
        Me.lblMaxOverrideTime = New System.Windows.Forms.Label()
        Me.lblHours = New System.Windows.Forms.Label()
        Me.nudMaxOverrideTime = New System.Windows.Forms.NumericUpDown()
        Me.chkAllowEmergencyOverride = New System.Windows.Forms.CheckBox()
        Me.nudAccountLockoutDuration = New System.Windows.Forms.NumericUpDown()
        Me.nudAccountLockoutThreshold = New System.Windows.Forms.NumericUpDown()
        Me.nudAccountLockoutReset = New System.Windows.Forms.NumericUpDown()
        Me.gbpAccountLockoutPolicy = New System.Windows.Forms.GroupBox()
        Me.lblInvalidAttempts = New System.Windows.Forms.Label()
        Me.lblMins2 = New System.Windows.Forms.Label()
        Me.lblMins1 = New System.Windows.Forms.Label()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.grpMultiFactorTiming = New System.Windows.Forms.GroupBox()
        Me.lblRealTimeTokenLifespan = New System.Windows.Forms.Label()
        Me.lblMins4 = New System.Windows.Forms.Label()
        Me.nudRealTimeTokenLifespan = New System.Windows.Forms.NumericUpDown()
        Me.lblTolerancePeriod = New System.Windows.Forms.Label()
        Me.lblMins3 = New System.Windows.Forms.Label()
        Me.nudTolerancePeriod = New System.Windows.Forms.NumericUpDown()
        Me.rgbEmergency.SuspendLayout()
        CType(Me.nudMaxOverrideUses, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxOverrideTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAccountLockoutDuration, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAccountLockoutThreshold, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAccountLockoutReset, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbpAccountLockoutPolicy.SuspendLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpMultiFactorTiming.SuspendLayout()
        CType(Me.nudRealTimeTokenLifespan, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTolerancePeriod, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblAccountLockoutDuration
        '
        Me.lblAccountLockoutDuration.AutoSize = True
        Me.lblAccountLockoutDuration.Location = New System.Drawing.Point(15, 27)
        Me.lblAccountLockoutDuration.Name = "lblAccountLockoutDuration"
        Me.lblAccountLockoutDuration.Size = New System.Drawing.Size(129, 13)
        Me.lblAccountLockoutDuration.TabIndex = 6
        Me.lblAccountLockoutDuration.Text = "Account lockout duration:"
        '
        'lblAccountLockoutThreshold
        '
        Me.lblAccountLockoutThreshold.AutoSize = True
        Me.lblAccountLockoutThreshold.Location = New System.Drawing.Point(15, 57)
        Me.lblAccountLockoutThreshold.Name = "lblAccountLockoutThreshold"
        Me.lblAccountLockoutThreshold.Size = New System.Drawing.Size(134, 13)
        Me.lblAccountLockoutThreshold.TabIndex = 7
        Me.lblAccountLockoutThreshold.Text = "Account lockout threshold:"
        '
        'lblAccountLockoutReset
        '
        Me.lblAccountLockoutReset.AutoSize = True
        Me.lblAccountLockoutReset.Location = New System.Drawing.Point(15, 87)
        Me.lblAccountLockoutReset.Name = "lblAccountLockoutReset"
        Me.lblAccountLockoutReset.Size = New System.Drawing.Size(181, 13)
        Me.lblAccountLockoutReset.TabIndex = 11
        Me.lblAccountLockoutReset.Text = "Reset account lockout counter after:"
        '
        'rgbEmergency
        '
        Me.rgbEmergency.Controls.Add(Me.lblMaxOverrideUses)
        Me.rgbEmergency.Controls.Add(Me.lblLogons)
        Me.rgbEmergency.Controls.Add(Me.nudMaxOverrideUses)
        Me.rgbEmergency.Controls.Add(Me.lblMaxOverrideTime)
        Me.rgbEmergency.Controls.Add(Me.lblHours)
        Me.rgbEmergency.Controls.Add(Me.nudMaxOverrideTime)
        Me.rgbEmergency.Controls.Add(Me.chkAllowEmergencyOverride)
        Me.rgbEmergency.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.rgbEmergency.Location = New System.Drawing.Point(12, 227)
        Me.rgbEmergency.Name = "rgbEmergency"
        Me.rgbEmergency.Size = New System.Drawing.Size(354, 114)
        Me.rgbEmergency.TabIndex = 30
        Me.rgbEmergency.TabStop = False
        Me.rgbEmergency.Text = "Emergency Override"
        '
        'lblMaxOverrideUses
        '
        Me.lblMaxOverrideUses.AutoSize = True
        Me.lblMaxOverrideUses.Location = New System.Drawing.Point(15, 87)
        Me.lblMaxOverrideUses.Name = "lblMaxOverrideUses"
        Me.lblMaxOverrideUses.Size = New System.Drawing.Size(170, 13)
        Me.lblMaxOverrideUses.TabIndex = 57
        Me.lblMaxOverrideUses.Text = "Maximum number of override uses:"
        '
        'lblLogons
        '
        Me.lblLogons.AutoSize = True
        Me.lblLogons.Location = New System.Drawing.Point(266, 87)
        Me.lblLogons.Name = "lblLogons"
        Me.lblLogons.Size = New System.Drawing.Size(38, 13)
        Me.lblLogons.TabIndex = 58
        Me.lblLogons.Text = "logons"
        '
        'nudMaxOverrideUses
        '
        Me.nudMaxOverrideUses.Location = New System.Drawing.Point(205, 85)
        Me.nudMaxOverrideUses.Name = "nudMaxOverrideUses"
        Me.nudMaxOverrideUses.Size = New System.Drawing.Size(59, 20)
        Me.nudMaxOverrideUses.TabIndex = 33
        '
        'lblMaxOverrideTime
        '
        Me.lblMaxOverrideTime.AutoSize = True
        Me.lblMaxOverrideTime.Location = New System.Drawing.Point(15, 57)
        Me.lblMaxOverrideTime.Name = "lblMaxOverrideTime"
        Me.lblMaxOverrideTime.Size = New System.Drawing.Size(163, 13)
        Me.lblMaxOverrideTime.TabIndex = 54
        Me.lblMaxOverrideTime.Text = "Maximum override time permitted:"
        '
        'lblHours
        '
        Me.lblHours.AutoSize = True
        Me.lblHours.Location = New System.Drawing.Point(266, 57)
        Me.lblHours.Name = "lblHours"
        Me.lblHours.Size = New System.Drawing.Size(33, 13)
        Me.lblHours.TabIndex = 55
        Me.lblHours.Text = "hours"
        '
        'nudMaxOverrideTime
        '
        Me.nudMaxOverrideTime.Location = New System.Drawing.Point(205, 55)
        Me.nudMaxOverrideTime.Name = "nudMaxOverrideTime"
        Me.nudMaxOverrideTime.Size = New System.Drawing.Size(59, 20)
        Me.nudMaxOverrideTime.TabIndex = 32
        '
        'chkAllowEmergencyOverride
        '
        Me.chkAllowEmergencyOverride.AutoSize = True
        Me.chkAllowEmergencyOverride.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkAllowEmergencyOverride.Location = New System.Drawing.Point(17, 27)
        Me.chkAllowEmergencyOverride.Name = "chkAllowEmergencyOverride"
        Me.chkAllowEmergencyOverride.Size = New System.Drawing.Size(194, 18)
        Me.chkAllowEmergencyOverride.TabIndex = 31
        Me.chkAllowEmergencyOverride.Text = "Allow Emergency Override Access"
        Me.chkAllowEmergencyOverride.UseVisualStyleBackColor = True
        '
        'nudAccountLockoutDuration
        '
        Me.nudAccountLockoutDuration.Location = New System.Drawing.Point(205, 25)
        Me.nudAccountLockoutDuration.Name = "nudAccountLockoutDuration"
        Me.nudAccountLockoutDuration.Size = New System.Drawing.Size(59, 20)
        Me.nudAccountLockoutDuration.TabIndex = 11
        '
        'nudAccountLockoutThreshold
        '
        Me.nudAccountLockoutThreshold.Location = New System.Drawing.Point(205, 55)
        Me.nudAccountLockoutThreshold.Name = "nudAccountLockoutThreshold"
        Me.nudAccountLockoutThreshold.Size = New System.Drawing.Size(59, 20)
        Me.nudAccountLockoutThreshold.TabIndex = 12
        '
        'nudAccountLockoutReset
        '
        Me.nudAccountLockoutReset.Location = New System.Drawing.Point(205, 85)
        Me.nudAccountLockoutReset.Name = "nudAccountLockoutReset"
        Me.nudAccountLockoutReset.Size = New System.Drawing.Size(59, 20)
        Me.nudAccountLockoutReset.TabIndex = 13
        '
        'gbpAccountLockoutPolicy
        '
        Me.gbpAccountLockoutPolicy.Controls.Add(Me.nudAccountLockoutReset)
        Me.gbpAccountLockoutPolicy.Controls.Add(Me.nudAccountLockoutThreshold)
        Me.gbpAccountLockoutPolicy.Controls.Add(Me.nudAccountLockoutDuration)
        Me.gbpAccountLockoutPolicy.Controls.Add(Me.lblInvalidAttempts)
        Me.gbpAccountLockoutPolicy.Controls.Add(Me.lblMins2)
        Me.gbpAccountLockoutPolicy.Controls.Add(Me.lblMins1)
        Me.gbpAccountLockoutPolicy.Controls.Add(Me.lblAccountLockoutDuration)
        Me.gbpAccountLockoutPolicy.Controls.Add(Me.lblAccountLockoutThreshold)
        Me.gbpAccountLockoutPolicy.Controls.Add(Me.lblAccountLockoutReset)
        Me.gbpAccountLockoutPolicy.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbpAccountLockoutPolicy.Location = New System.Drawing.Point(12, 15)
        Me.gbpAccountLockoutPolicy.Name = "gbpAccountLockoutPolicy"
        Me.gbpAccountLockoutPolicy.Size = New System.Drawing.Size(354, 115)
        Me.gbpAccountLockoutPolicy.TabIndex = 10
        Me.gbpAccountLockoutPolicy.TabStop = False
        Me.gbpAccountLockoutPolicy.Text = "Account Lockout Policy"
        '
        'lblInvalidAttempts
        '
        Me.lblInvalidAttempts.AutoSize = True
        Me.lblInvalidAttempts.Location = New System.Drawing.Point(266, 57)
        Me.lblInvalidAttempts.Name = "lblInvalidAttempts"
        Me.lblInvalidAttempts.Size = New System.Drawing.Size(80, 13)
        Me.lblInvalidAttempts.TabIndex = 19
        Me.lblInvalidAttempts.Text = "invalid attempts"
        '
        'lblMins2
        '
        Me.lblMins2.AutoSize = True
        Me.lblMins2.Location = New System.Drawing.Point(266, 87)
        Me.lblMins2.Name = "lblMins2"
        Me.lblMins2.Size = New System.Drawing.Size(43, 13)
        Me.lblMins2.TabIndex = 18
        Me.lblMins2.Text = "minutes"
        '
        'lblMins1
        '
        Me.lblMins1.AutoSize = True
        Me.lblMins1.Location = New System.Drawing.Point(266, 27)
        Me.lblMins1.Name = "lblMins1"
        Me.lblMins1.Size = New System.Drawing.Size(43, 13)
        Me.lblMins1.TabIndex = 17
        Me.lblMins1.Text = "minutes"
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'grpMultiFactorTiming
        '
        Me.grpMultiFactorTiming.Controls.Add(Me.lblRealTimeTokenLifespan)
        Me.grpMultiFactorTiming.Controls.Add(Me.lblMins4)
        Me.grpMultiFactorTiming.Controls.Add(Me.nudRealTimeTokenLifespan)
        Me.grpMultiFactorTiming.Controls.Add(Me.lblTolerancePeriod)
        Me.grpMultiFactorTiming.Controls.Add(Me.lblMins3)
        Me.grpMultiFactorTiming.Controls.Add(Me.nudTolerancePeriod)
        Me.grpMultiFactorTiming.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpMultiFactorTiming.Location = New System.Drawing.Point(12, 136)
        Me.grpMultiFactorTiming.Name = "grpMultiFactorTiming"
        Me.grpMultiFactorTiming.Size = New System.Drawing.Size(354, 85)
        Me.grpMultiFactorTiming.TabIndex = 20
        Me.grpMultiFactorTiming.TabStop = False
        Me.grpMultiFactorTiming.Text = "Multi-Factor Timing"
        '
        'lblRealTimeTokenLifespan
        '
        Me.lblRealTimeTokenLifespan.AutoSize = True
        Me.lblRealTimeTokenLifespan.Location = New System.Drawing.Point(15, 57)
        Me.lblRealTimeTokenLifespan.Name = "lblRealTimeTokenLifespan"
        Me.lblRealTimeTokenLifespan.Size = New System.Drawing.Size(135, 13)
        Me.lblRealTimeTokenLifespan.TabIndex = 51
        Me.lblRealTimeTokenLifespan.Text = "Real-Time Token Lifespan:"
        '
        'lblMins4
        '
        Me.lblMins4.AutoSize = True
        Me.lblMins4.Location = New System.Drawing.Point(266, 57)
        Me.lblMins4.Name = "lblMins4"
        Me.lblMins4.Size = New System.Drawing.Size(43, 13)
        Me.lblMins4.TabIndex = 52
        Me.lblMins4.Text = "minutes"
        '
        'nudRealTimeTokenLifespan
        '
        Me.nudRealTimeTokenLifespan.Location = New System.Drawing.Point(205, 55)
        Me.nudRealTimeTokenLifespan.Name = "nudRealTimeTokenLifespan"
        Me.nudRealTimeTokenLifespan.Size = New System.Drawing.Size(59, 20)
        Me.nudRealTimeTokenLifespan.TabIndex = 22
        '
        'lblTolerancePeriod
        '
        Me.lblTolerancePeriod.AutoSize = True
        Me.lblTolerancePeriod.Location = New System.Drawing.Point(15, 27)
        Me.lblTolerancePeriod.Name = "lblTolerancePeriod"
        Me.lblTolerancePeriod.Size = New System.Drawing.Size(145, 13)
        Me.lblTolerancePeriod.TabIndex = 47
        Me.lblTolerancePeriod.Text = "Allowed soft token time delta:"
        '
        'lblMins3
        '
        Me.lblMins3.AutoSize = True
        Me.lblMins3.Location = New System.Drawing.Point(266, 27)
        Me.lblMins3.Name = "lblMins3"
        Me.lblMins3.Size = New System.Drawing.Size(43, 13)
        Me.lblMins3.TabIndex = 49
        Me.lblMins3.Text = "minutes"
        '
        'nudTolerancePeriod
        '
        Me.nudTolerancePeriod.Location = New System.Drawing.Point(205, 25)
        Me.nudTolerancePeriod.Name = "nudTolerancePeriod"
        Me.nudTolerancePeriod.Size = New System.Drawing.Size(59, 20)
        Me.nudTolerancePeriod.TabIndex = 21
        '
        'MMCSettingsPropertiesGeneralForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpMultiFactorTiming)
        Me.Controls.Add(Me.gbpAccountLockoutPolicy)
        Me.Controls.Add(Me.rgbEmergency)
        Me.Name = "MMCSettingsPropertiesGeneralForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.rgbEmergency.ResumeLayout(False)
        Me.rgbEmergency.PerformLayout()
        CType(Me.nudMaxOverrideUses, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxOverrideTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAccountLockoutDuration, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAccountLockoutThreshold, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAccountLockoutReset, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbpAccountLockoutPolicy.ResumeLayout(False)
        Me.gbpAccountLockoutPolicy.PerformLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpMultiFactorTiming.ResumeLayout(False)
        Me.grpMultiFactorTiming.PerformLayout()
        CType(Me.nudRealTimeTokenLifespan, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTolerancePeriod, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblAccountLockoutDuration As System.Windows.Forms.Label
    Friend WithEvents lblAccountLockoutThreshold As System.Windows.Forms.Label
    Friend WithEvents lblAccountLockoutReset As System.Windows.Forms.Label
    Friend WithEvents rgbEmergency As System.Windows.Forms.GroupBox
    Friend WithEvents nudAccountLockoutDuration As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudAccountLockoutThreshold As System.Windows.Forms.NumericUpDown
    Friend WithEvents nudAccountLockoutReset As System.Windows.Forms.NumericUpDown
    Friend WithEvents gbpAccountLockoutPolicy As System.Windows.Forms.GroupBox
    Friend WithEvents lblInvalidAttempts As System.Windows.Forms.Label
    Friend WithEvents lblMins2 As System.Windows.Forms.Label
    Friend WithEvents lblMins1 As System.Windows.Forms.Label
    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents grpMultiFactorTiming As System.Windows.Forms.GroupBox
    Friend WithEvents lblTolerancePeriod As System.Windows.Forms.Label
    Friend WithEvents lblMins3 As System.Windows.Forms.Label
    Friend WithEvents nudTolerancePeriod As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblRealTimeTokenLifespan As System.Windows.Forms.Label
    Friend WithEvents lblMins4 As System.Windows.Forms.Label
    Friend WithEvents nudRealTimeTokenLifespan As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkAllowEmergencyOverride As System.Windows.Forms.CheckBox
    Friend WithEvents lblMaxOverrideUses As System.Windows.Forms.Label
    Friend WithEvents lblLogons As System.Windows.Forms.Label
    Friend WithEvents nudMaxOverrideUses As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblMaxOverrideTime As System.Windows.Forms.Label
    Friend WithEvents lblHours As System.Windows.Forms.Label
    Friend WithEvents nudMaxOverrideTime As System.Windows.Forms.NumericUpDown
End Class
