<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCUserPropertiesEmergencyOverrideForm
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
        Me.components = New System.ComponentModel.Container
        Me.grbOverrideCode = New System.Windows.Forms.GroupBox
        Me.cmdClear = New System.Windows.Forms.Button
        Me.cmdRandomWord = New System.Windows.Forms.Button
        Me.cmdRandomCode = New System.Windows.Forms.Button
        Me.txtEmergencyOverrideCode = New System.Windows.Forms.TextBox
        Me.rbtStaticPINpassword = New System.Windows.Forms.RadioButton
        Me.rbtUseADpassword = New System.Windows.Forms.RadioButton
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.grpOverrideExpiry = New System.Windows.Forms.GroupBox
        Me.rbtExpireAfterDateOrXlogins = New System.Windows.Forms.RadioButton
        Me.rbtExpireAfterXLogins = New System.Windows.Forms.RadioButton
        Me.rbtExpireAfterDate = New System.Windows.Forms.RadioButton
        Me.chkEmergencyOverrideEnabled = New System.Windows.Forms.CheckBox
        Me.grbOverrideCode.SuspendLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpOverrideExpiry.SuspendLayout()
        Me.SuspendLayout()
        '
        'grbOverrideCode
        '
        Me.grbOverrideCode.Controls.Add(Me.cmdClear)
        Me.grbOverrideCode.Controls.Add(Me.cmdRandomWord)
        Me.grbOverrideCode.Controls.Add(Me.cmdRandomCode)
        Me.grbOverrideCode.Controls.Add(Me.txtEmergencyOverrideCode)
        Me.grbOverrideCode.Controls.Add(Me.rbtStaticPINpassword)
        Me.grbOverrideCode.Controls.Add(Me.rbtUseADpassword)
        Me.grbOverrideCode.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbOverrideCode.Location = New System.Drawing.Point(12, 191)
        Me.grbOverrideCode.Name = "grbOverrideCode"
        Me.grbOverrideCode.Size = New System.Drawing.Size(354, 150)
        Me.grbOverrideCode.TabIndex = 20
        Me.grbOverrideCode.TabStop = False
        Me.grbOverrideCode.Text = "Override Code"
        '
        'cmdClear
        '
        Me.cmdClear.Location = New System.Drawing.Point(243, 112)
        Me.cmdClear.Name = "cmdClear"
        Me.cmdClear.Size = New System.Drawing.Size(97, 23)
        Me.cmdClear.TabIndex = 26
        Me.cmdClear.Text = "&Clear"
        Me.cmdClear.UseVisualStyleBackColor = True
        '
        'cmdRandomWord
        '
        Me.cmdRandomWord.Location = New System.Drawing.Point(140, 112)
        Me.cmdRandomWord.Name = "cmdRandomWord"
        Me.cmdRandomWord.Size = New System.Drawing.Size(97, 23)
        Me.cmdRandomWord.TabIndex = 25
        Me.cmdRandomWord.Text = "Random &Word"
        Me.cmdRandomWord.UseVisualStyleBackColor = True
        '
        'cmdRandomCode
        '
        Me.cmdRandomCode.Location = New System.Drawing.Point(37, 112)
        Me.cmdRandomCode.Name = "cmdRandomCode"
        Me.cmdRandomCode.Size = New System.Drawing.Size(97, 23)
        Me.cmdRandomCode.TabIndex = 24
        Me.cmdRandomCode.Text = "&Random Code"
        Me.cmdRandomCode.UseVisualStyleBackColor = True
        '
        'txtEmergencyOverrideCode
        '
        Me.txtEmergencyOverrideCode.Location = New System.Drawing.Point(37, 82)
        Me.txtEmergencyOverrideCode.MaxLength = 40
        Me.txtEmergencyOverrideCode.Name = "txtEmergencyOverrideCode"
        Me.txtEmergencyOverrideCode.Size = New System.Drawing.Size(303, 20)
        Me.txtEmergencyOverrideCode.TabIndex = 23
        '
        'rbtStaticPINpassword
        '
        Me.rbtStaticPINpassword.AutoSize = True
        Me.rbtStaticPINpassword.Location = New System.Drawing.Point(18, 52)
        Me.rbtStaticPINpassword.Name = "rbtStaticPINpassword"
        Me.rbtStaticPINpassword.Size = New System.Drawing.Size(150, 17)
        Me.rbtStaticPINpassword.TabIndex = 22
        Me.rbtStaticPINpassword.TabStop = True
        Me.rbtStaticPINpassword.Text = "Use static PIN / Password"
        Me.rbtStaticPINpassword.UseVisualStyleBackColor = True
        '
        'rbtUseADpassword
        '
        Me.rbtUseADpassword.AutoSize = True
        Me.rbtUseADpassword.Location = New System.Drawing.Point(18, 22)
        Me.rbtUseADpassword.Name = "rbtUseADpassword"
        Me.rbtUseADpassword.Size = New System.Drawing.Size(170, 17)
        Me.rbtUseADpassword.TabIndex = 21
        Me.rbtUseADpassword.TabStop = True
        Me.rbtUseADpassword.Text = "Use Active Directory password"
        Me.rbtUseADpassword.UseVisualStyleBackColor = True
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'grpOverrideExpiry
        '
        Me.grpOverrideExpiry.Controls.Add(Me.rbtExpireAfterDateOrXlogins)
        Me.grpOverrideExpiry.Controls.Add(Me.rbtExpireAfterXLogins)
        Me.grpOverrideExpiry.Controls.Add(Me.rbtExpireAfterDate)
        Me.grpOverrideExpiry.Controls.Add(Me.chkEmergencyOverrideEnabled)
        Me.grpOverrideExpiry.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grpOverrideExpiry.Location = New System.Drawing.Point(12, 15)
        Me.grpOverrideExpiry.Name = "grpOverrideExpiry"
        Me.grpOverrideExpiry.Size = New System.Drawing.Size(354, 170)
        Me.grpOverrideExpiry.TabIndex = 10
        Me.grpOverrideExpiry.TabStop = False
        Me.grpOverrideExpiry.Text = "Override and expiry"
        '
        'rbtExpireAfterDateOrXlogins
        '
        Me.rbtExpireAfterDateOrXlogins.AutoSize = True
        Me.rbtExpireAfterDateOrXlogins.Location = New System.Drawing.Point(37, 52)
        Me.rbtExpireAfterDateOrXlogins.Name = "rbtExpireAfterDateOrXlogins"
        Me.rbtExpireAfterDateOrXlogins.Size = New System.Drawing.Size(162, 17)
        Me.rbtExpireAfterDateOrXlogins.TabIndex = 12
        Me.rbtExpireAfterDateOrXlogins.TabStop = True
        Me.rbtExpireAfterDateOrXlogins.Text = "Expire after X logins or DATE"
        Me.rbtExpireAfterDateOrXlogins.UseVisualStyleBackColor = True
        '
        'rbtExpireAfterXLogins
        '
        Me.rbtExpireAfterXLogins.AutoSize = True
        Me.rbtExpireAfterXLogins.Location = New System.Drawing.Point(37, 82)
        Me.rbtExpireAfterXLogins.Name = "rbtExpireAfterXLogins"
        Me.rbtExpireAfterXLogins.Size = New System.Drawing.Size(118, 17)
        Me.rbtExpireAfterXLogins.TabIndex = 13
        Me.rbtExpireAfterXLogins.TabStop = True
        Me.rbtExpireAfterXLogins.Text = "Expire after X logins"
        Me.rbtExpireAfterXLogins.UseVisualStyleBackColor = True
        '
        'rbtExpireAfterDate
        '
        Me.rbtExpireAfterDate.AutoSize = True
        Me.rbtExpireAfterDate.Location = New System.Drawing.Point(37, 112)
        Me.rbtExpireAfterDate.Name = "rbtExpireAfterDate"
        Me.rbtExpireAfterDate.Size = New System.Drawing.Size(110, 17)
        Me.rbtExpireAfterDate.TabIndex = 14
        Me.rbtExpireAfterDate.TabStop = True
        Me.rbtExpireAfterDate.Text = "Expire after DATE"
        Me.rbtExpireAfterDate.UseVisualStyleBackColor = True
        '
        'chkEmergencyOverrideEnabled
        '
        Me.chkEmergencyOverrideEnabled.AutoSize = True
        Me.chkEmergencyOverrideEnabled.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkEmergencyOverrideEnabled.Location = New System.Drawing.Point(18, 22)
        Me.chkEmergencyOverrideEnabled.Name = "chkEmergencyOverrideEnabled"
        Me.chkEmergencyOverrideEnabled.Size = New System.Drawing.Size(202, 18)
        Me.chkEmergencyOverrideEnabled.TabIndex = 11
        Me.chkEmergencyOverrideEnabled.Text = "Enable Emergency Override Access"
        Me.chkEmergencyOverrideEnabled.UseVisualStyleBackColor = True
        '
        'MMCUserPropertiesEmergencyOverrideForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpOverrideExpiry)
        Me.Controls.Add(Me.grbOverrideCode)
        Me.Name = "MMCUserPropertiesEmergencyOverrideForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grbOverrideCode.ResumeLayout(False)
        Me.grbOverrideCode.PerformLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpOverrideExpiry.ResumeLayout(False)
        Me.grpOverrideExpiry.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grbOverrideCode As System.Windows.Forms.GroupBox
    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents grpOverrideExpiry As System.Windows.Forms.GroupBox
    Friend WithEvents chkEmergencyOverrideEnabled As System.Windows.Forms.CheckBox
    Friend WithEvents rbtExpireAfterDateOrXlogins As System.Windows.Forms.RadioButton
    Friend WithEvents rbtExpireAfterXLogins As System.Windows.Forms.RadioButton
    Friend WithEvents rbtExpireAfterDate As System.Windows.Forms.RadioButton
    Friend WithEvents rbtStaticPINpassword As System.Windows.Forms.RadioButton
    Friend WithEvents rbtUseADpassword As System.Windows.Forms.RadioButton
    Friend WithEvents txtEmergencyOverrideCode As System.Windows.Forms.TextBox
    Friend WithEvents cmdRandomCode As System.Windows.Forms.Button
    Friend WithEvents cmdRandomWord As System.Windows.Forms.Button
    Friend WithEvents cmdClear As System.Windows.Forms.Button

End Class
