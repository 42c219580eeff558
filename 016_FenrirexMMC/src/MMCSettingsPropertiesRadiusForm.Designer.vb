<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class MMCSettingsPropertiesRadiusForm
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.grpRADIUSGroup = New System.Windows.Forms.GroupBox()
        Me.chkEnableRADIUSfiltering = New System.Windows.Forms.CheckBox()
        Me.cmdRadiusBrowse = New System.Windows.Forms.Button()
        Me.txtRadiusGroup = New System.Windows.Forms.TextBox()
        Me.grpRadiusOptions = New System.Windows.Forms.GroupBox()
        Me.txtAccessChallengeReplyMessage = New System.Windows.Forms.TextBox()
        Me.lblAccessChallengeReplyMessage = New System.Windows.Forms.Label()
        Me.llbNPS = New System.Windows.Forms.LinkLabel()
        Me.chkEnableRadiusExtensions = New System.Windows.Forms.CheckBox()
        Me.chkIncludeAdPasswordithAccept = New System.Windows.Forms.CheckBox()
        Me.nudAccessChallengeTimout = New System.Windows.Forms.NumericUpDown()
        Me.lblSeconds = New System.Windows.Forms.Label()
        Me.lblMaxTimeBetweenSteps = New System.Windows.Forms.Label()
        Me.chkRequireAccessChallenge = New System.Windows.Forms.CheckBox()
        Me.chkDisableDevicelessRadius = New System.Windows.Forms.CheckBox()
        Me.grpRADIUSGroup.SuspendLayout()
        Me.grpRadiusOptions.SuspendLayout()
        CType(Me.nudAccessChallengeTimout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpRADIUSGroup
        '
        Me.grpRADIUSGroup.Controls.Add(Me.chkEnableRADIUSfiltering)
        Me.grpRADIUSGroup.Controls.Add(Me.cmdRadiusBrowse)
        Me.grpRADIUSGroup.Controls.Add(Me.txtRadiusGroup)
        Me.grpRADIUSGroup.Location = New System.Drawing.Point(12, 253)
        Me.grpRADIUSGroup.Name = "grpRADIUSGroup"
        Me.grpRADIUSGroup.Size = New System.Drawing.Size(354, 88)
        Me.grpRADIUSGroup.TabIndex = 20
        Me.grpRADIUSGroup.TabStop = False
        Me.grpRADIUSGroup.Text = "RADIUS Users Group"
        '
        'chkEnableRADIUSfiltering
        '
        Me.chkEnableRADIUSfiltering.AutoSize = True
        Me.chkEnableRADIUSfiltering.Location = New System.Drawing.Point(17, 27)
        Me.chkEnableRADIUSfiltering.Name = "chkEnableRADIUSfiltering"
        Me.chkEnableRADIUSfiltering.Size = New System.Drawing.Size(139, 17)
        Me.chkEnableRADIUSfiltering.TabIndex = 21
        Me.chkEnableRADIUSfiltering.Text = "Enable RADIUS filtering"
        Me.chkEnableRADIUSfiltering.UseVisualStyleBackColor = True
        '
        'cmdRadiusBrowse
        '
        Me.cmdRadiusBrowse.Location = New System.Drawing.Point(263, 51)
        Me.cmdRadiusBrowse.Name = "cmdRadiusBrowse"
        Me.cmdRadiusBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdRadiusBrowse.TabIndex = 23
        Me.cmdRadiusBrowse.Text = "Browse..."
        Me.cmdRadiusBrowse.UseVisualStyleBackColor = True
        '
        'txtRadiusGroup
        '
        Me.txtRadiusGroup.BackColor = System.Drawing.SystemColors.Window
        Me.txtRadiusGroup.Location = New System.Drawing.Point(17, 53)
        Me.txtRadiusGroup.Name = "txtRadiusGroup"
        Me.txtRadiusGroup.ReadOnly = True
        Me.txtRadiusGroup.Size = New System.Drawing.Size(237, 20)
        Me.txtRadiusGroup.TabIndex = 22
        '
        'grpRadiusOptions
        '
        Me.grpRadiusOptions.Controls.Add(Me.chkDisableDevicelessRadius)
        Me.grpRadiusOptions.Controls.Add(Me.txtAccessChallengeReplyMessage)
        Me.grpRadiusOptions.Controls.Add(Me.lblAccessChallengeReplyMessage)
        Me.grpRadiusOptions.Controls.Add(Me.llbNPS)
        Me.grpRadiusOptions.Controls.Add(Me.chkEnableRadiusExtensions)
        Me.grpRadiusOptions.Controls.Add(Me.chkIncludeAdPasswordithAccept)
        Me.grpRadiusOptions.Controls.Add(Me.nudAccessChallengeTimout)
        Me.grpRadiusOptions.Controls.Add(Me.lblSeconds)
        Me.grpRadiusOptions.Controls.Add(Me.lblMaxTimeBetweenSteps)
        Me.grpRadiusOptions.Controls.Add(Me.chkRequireAccessChallenge)
        Me.grpRadiusOptions.Location = New System.Drawing.Point(12, 15)
        Me.grpRadiusOptions.Name = "grpRadiusOptions"
        Me.grpRadiusOptions.Size = New System.Drawing.Size(354, 232)
        Me.grpRadiusOptions.TabIndex = 10
        Me.grpRadiusOptions.TabStop = False
        Me.grpRadiusOptions.Text = "RADIUS Options"
        '
        'txtAccessChallengeReplyMessage
        '
        Me.txtAccessChallengeReplyMessage.BackColor = System.Drawing.SystemColors.Window
        Me.txtAccessChallengeReplyMessage.Location = New System.Drawing.Point(37, 178)
        Me.txtAccessChallengeReplyMessage.MaxLength = 255
        Me.txtAccessChallengeReplyMessage.Name = "txtAccessChallengeReplyMessage"
        Me.txtAccessChallengeReplyMessage.Size = New System.Drawing.Size(301, 20)
        Me.txtAccessChallengeReplyMessage.TabIndex = 16
        '
        'lblAccessChallengeReplyMessage
        '
        Me.lblAccessChallengeReplyMessage.AutoSize = True
        Me.lblAccessChallengeReplyMessage.Location = New System.Drawing.Point(37, 162)
        Me.lblAccessChallengeReplyMessage.Name = "lblAccessChallengeReplyMessage"
        Me.lblAccessChallengeReplyMessage.Size = New System.Drawing.Size(210, 13)
        Me.lblAccessChallengeReplyMessage.TabIndex = 56
        Me.lblAccessChallengeReplyMessage.Text = "Reply-Message (18) for Access-Challenge :"
        '
        'llbNPS
        '
        Me.llbNPS.AutoSize = True
        Me.llbNPS.Location = New System.Drawing.Point(201, 207)
        Me.llbNPS.Name = "llbNPS"
        Me.llbNPS.Size = New System.Drawing.Size(141, 13)
        Me.llbNPS.TabIndex = 25
        Me.llbNPS.TabStop = True
        Me.llbNPS.Text = "Open Network Policy Server"
        '
        'chkEnableRadiusExtensions
        '
        Me.chkEnableRadiusExtensions.AutoSize = True
        Me.chkEnableRadiusExtensions.Location = New System.Drawing.Point(17, 108)
        Me.chkEnableRadiusExtensions.Name = "chkEnableRadiusExtensions"
        Me.chkEnableRadiusExtensions.Size = New System.Drawing.Size(156, 17)
        Me.chkEnableRadiusExtensions.TabIndex = 14
        Me.chkEnableRadiusExtensions.Text = "Enable RADIUS extensions"
        Me.chkEnableRadiusExtensions.UseVisualStyleBackColor = True
        '
        'chkIncludeAdPasswordithAccept
        '
        Me.chkIncludeAdPasswordithAccept.AutoSize = True
        Me.chkIncludeAdPasswordithAccept.Location = New System.Drawing.Point(37, 135)
        Me.chkIncludeAdPasswordithAccept.Name = "chkIncludeAdPasswordithAccept"
        Me.chkIncludeAdPasswordithAccept.Size = New System.Drawing.Size(274, 17)
        Me.chkIncludeAdPasswordithAccept.TabIndex = 15
        Me.chkIncludeAdPasswordithAccept.Text = "Return AD password to support passwordless logons"
        Me.chkIncludeAdPasswordithAccept.UseVisualStyleBackColor = True
        '
        'nudAccessChallengeTimout
        '
        Me.nudAccessChallengeTimout.Location = New System.Drawing.Point(204, 52)
        Me.nudAccessChallengeTimout.Maximum = New Decimal(New Integer() {900, 0, 0, 0})
        Me.nudAccessChallengeTimout.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudAccessChallengeTimout.Name = "nudAccessChallengeTimout"
        Me.nudAccessChallengeTimout.Size = New System.Drawing.Size(59, 20)
        Me.nudAccessChallengeTimout.TabIndex = 12
        Me.nudAccessChallengeTimout.Value = New Decimal(New Integer() {60, 0, 0, 0})
        '
        'lblSeconds
        '
        Me.lblSeconds.AutoSize = True
        Me.lblSeconds.Location = New System.Drawing.Point(265, 54)
        Me.lblSeconds.Name = "lblSeconds"
        Me.lblSeconds.Size = New System.Drawing.Size(47, 13)
        Me.lblSeconds.TabIndex = 24
        Me.lblSeconds.Text = "seconds"
        '
        'lblMaxTimeBetweenSteps
        '
        Me.lblMaxTimeBetweenSteps.AutoSize = True
        Me.lblMaxTimeBetweenSteps.Location = New System.Drawing.Point(37, 54)
        Me.lblMaxTimeBetweenSteps.Name = "lblMaxTimeBetweenSteps"
        Me.lblMaxTimeBetweenSteps.Size = New System.Drawing.Size(145, 13)
        Me.lblMaxTimeBetweenSteps.TabIndex = 22
        Me.lblMaxTimeBetweenSteps.Text = "Maximum time between steps"
        '
        'chkRequireAccessChallenge
        '
        Me.chkRequireAccessChallenge.AutoSize = True
        Me.chkRequireAccessChallenge.Location = New System.Drawing.Point(17, 27)
        Me.chkRequireAccessChallenge.Name = "chkRequireAccessChallenge"
        Me.chkRequireAccessChallenge.Size = New System.Drawing.Size(298, 17)
        Me.chkRequireAccessChallenge.TabIndex = 11
        Me.chkRequireAccessChallenge.Text = "Require AD password before MFA (via Access-Challenge)"
        Me.chkRequireAccessChallenge.UseVisualStyleBackColor = True
        '
        'chkDisableDevicelessRadius
        '
        Me.chkDisableDevicelessRadius.AutoSize = True
        Me.chkDisableDevicelessRadius.Location = New System.Drawing.Point(17, 81)
        Me.chkDisableDevicelessRadius.Name = "chkDisableDevicelessRadius"
        Me.chkDisableDevicelessRadius.Size = New System.Drawing.Size(215, 17)
        Me.chkDisableDevicelessRadius.TabIndex = 13
        Me.chkDisableDevicelessRadius.Text = "Disable Deviceless Logons via RADIUS"
        Me.chkDisableDevicelessRadius.UseVisualStyleBackColor = True
        '
        'MMCSettingsPropertiesRadiusForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpRadiusOptions)
        Me.Controls.Add(Me.grpRADIUSGroup)
        Me.Name = "MMCSettingsPropertiesRadiusForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grpRADIUSGroup.ResumeLayout(False)
        Me.grpRADIUSGroup.PerformLayout()
        Me.grpRadiusOptions.ResumeLayout(False)
        Me.grpRadiusOptions.PerformLayout()
        CType(Me.nudAccessChallengeTimout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpRADIUSGroup As GroupBox
    Friend WithEvents txtRadiusGroup As TextBox
    Friend WithEvents cmdRadiusBrowse As Button
    Friend WithEvents chkEnableRADIUSfiltering As CheckBox
    Friend WithEvents grpRadiusOptions As GroupBox
    Friend WithEvents chkRequireAccessChallenge As CheckBox
    Friend WithEvents nudAccessChallengeTimout As NumericUpDown
    Friend WithEvents lblSeconds As Label
    Friend WithEvents lblMaxTimeBetweenSteps As Label
    Friend WithEvents chkIncludeAdPasswordithAccept As CheckBox
    Friend WithEvents chkEnableRadiusExtensions As CheckBox
    Friend WithEvents llbNPS As LinkLabel
    Friend WithEvents lblAccessChallengeReplyMessage As Label
    Friend WithEvents txtAccessChallengeReplyMessage As TextBox
    Friend WithEvents chkDisableDevicelessRadius As CheckBox
End Class
