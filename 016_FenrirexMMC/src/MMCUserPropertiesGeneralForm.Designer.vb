<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCUserPropertiesGeneralForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MMCUserPropertiesGeneralForm))
        Me.txtFirstName = New System.Windows.Forms.TextBox()
        Me.txtLastName = New System.Windows.Forms.TextBox()
        Me.panUserPic = New System.Windows.Forms.Panel()
        Me.lblAccountName = New System.Windows.Forms.Label()
        Me.grbLine = New System.Windows.Forms.GroupBox()
        Me.lblFirstName = New System.Windows.Forms.Label()
        Me.lblLastName = New System.Windows.Forms.Label()
        Me.lblMobileNumber = New System.Windows.Forms.Label()
        Me.txtMobileNumber = New System.Windows.Forms.TextBox()
        Me.lblUPN = New System.Windows.Forms.Label()
        Me.txtUPN = New System.Windows.Forms.TextBox()
        Me.chkAccountDisabled = New System.Windows.Forms.CheckBox()
        Me.chkMobilePrivate = New System.Windows.Forms.CheckBox()
        Me.chkAccountLockedOut = New System.Windows.Forms.CheckBox()
        Me.dtpValidFrom = New System.Windows.Forms.DateTimePicker()
        Me.lblValidFrom = New System.Windows.Forms.Label()
        Me.dtpValidTo = New System.Windows.Forms.DateTimePicker()
        Me.lblValidTo = New System.Windows.Forms.Label()
        Me.grbAccountOptions = New System.Windows.Forms.GroupBox()
        Me.chkValidToAlways = New System.Windows.Forms.CheckBox()
        Me.chkValidFromAlways = New System.Windows.Forms.CheckBox()
        Me.txtMailAddress = New System.Windows.Forms.TextBox()
        Me.lblMailAddress = New System.Windows.Forms.Label()
        Me.erpProvider = New System.Windows.Forms.ErrorProvider(Me.components)
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.cmbMailAddress = New System.Windows.Forms.ComboBox()
        Me.grbAccountOptions.SuspendLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtFirstName
        '
        Me.txtFirstName.Location = New System.Drawing.Point(90, 72)
        Me.txtFirstName.MaxLength = 254
        Me.txtFirstName.Name = "txtFirstName"
        Me.txtFirstName.Size = New System.Drawing.Size(106, 20)
        Me.txtFirstName.TabIndex = 1
        '
        'txtLastName
        '
        Me.txtLastName.Location = New System.Drawing.Point(260, 72)
        Me.txtLastName.MaxLength = 254
        Me.txtLastName.Name = "txtLastName"
        Me.txtLastName.Size = New System.Drawing.Size(106, 20)
        Me.txtLastName.TabIndex = 2
        '
        'panUserPic
        '
        Me.panUserPic.BackgroundImage = CType(resources.GetObject("panUserPic.BackgroundImage"), System.Drawing.Image)
        Me.panUserPic.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.panUserPic.Location = New System.Drawing.Point(13, 13)
        Me.panUserPic.Name = "panUserPic"
        Me.panUserPic.Size = New System.Drawing.Size(32, 32)
        Me.panUserPic.TabIndex = 3
        '
        'lblAccountName
        '
        Me.lblAccountName.AutoSize = True
        Me.lblAccountName.Location = New System.Drawing.Point(68, 26)
        Me.lblAccountName.Name = "lblAccountName"
        Me.lblAccountName.Size = New System.Drawing.Size(85, 13)
        Me.lblAccountName.TabIndex = 4
        Me.lblAccountName.Text = "lblAccountName"
        '
        'grbLine
        '
        Me.grbLine.Location = New System.Drawing.Point(12, 56)
        Me.grbLine.Name = "grbLine"
        Me.grbLine.Size = New System.Drawing.Size(354, 2)
        Me.grbLine.TabIndex = 5
        Me.grbLine.TabStop = False
        '
        'lblFirstName
        '
        Me.lblFirstName.AutoSize = True
        Me.lblFirstName.Location = New System.Drawing.Point(9, 74)
        Me.lblFirstName.Name = "lblFirstName"
        Me.lblFirstName.Size = New System.Drawing.Size(58, 13)
        Me.lblFirstName.TabIndex = 6
        Me.lblFirstName.Text = "First name:"
        '
        'lblLastName
        '
        Me.lblLastName.AutoSize = True
        Me.lblLastName.Location = New System.Drawing.Point(200, 74)
        Me.lblLastName.Name = "lblLastName"
        Me.lblLastName.Size = New System.Drawing.Size(59, 13)
        Me.lblLastName.TabIndex = 7
        Me.lblLastName.Text = "Last name:"
        '
        'lblMobileNumber
        '
        Me.lblMobileNumber.AutoSize = True
        Me.lblMobileNumber.Location = New System.Drawing.Point(9, 195)
        Me.lblMobileNumber.Name = "lblMobileNumber"
        Me.lblMobileNumber.Size = New System.Drawing.Size(75, 13)
        Me.lblMobileNumber.TabIndex = 9
        Me.lblMobileNumber.Text = "Mobile Phone:"
        '
        'txtMobileNumber
        '
        Me.txtMobileNumber.Location = New System.Drawing.Point(90, 192)
        Me.txtMobileNumber.MaxLength = 254
        Me.txtMobileNumber.Name = "txtMobileNumber"
        Me.txtMobileNumber.Size = New System.Drawing.Size(203, 20)
        Me.txtMobileNumber.TabIndex = 6
        '
        'lblUPN
        '
        Me.lblUPN.AutoSize = True
        Me.lblUPN.Location = New System.Drawing.Point(9, 105)
        Me.lblUPN.Name = "lblUPN"
        Me.lblUPN.Size = New System.Drawing.Size(33, 13)
        Me.lblUPN.TabIndex = 11
        Me.lblUPN.Text = "UPN:"
        '
        'txtUPN
        '
        Me.txtUPN.Location = New System.Drawing.Point(90, 102)
        Me.txtUPN.MaxLength = 512
        Me.txtUPN.Name = "txtUPN"
        Me.txtUPN.Size = New System.Drawing.Size(276, 20)
        Me.txtUPN.TabIndex = 3
        '
        'chkAccountDisabled
        '
        Me.chkAccountDisabled.AutoSize = True
        Me.chkAccountDisabled.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkAccountDisabled.Location = New System.Drawing.Point(18, 22)
        Me.chkAccountDisabled.Name = "chkAccountDisabled"
        Me.chkAccountDisabled.Size = New System.Drawing.Size(124, 18)
        Me.chkAccountDisabled.TabIndex = 11
        Me.chkAccountDisabled.Text = "Account is disabled"
        Me.chkAccountDisabled.UseVisualStyleBackColor = True
        '
        'chkMobilePrivate
        '
        Me.chkMobilePrivate.AutoSize = True
        Me.chkMobilePrivate.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkMobilePrivate.Location = New System.Drawing.Point(306, 193)
        Me.chkMobilePrivate.Name = "chkMobilePrivate"
        Me.chkMobilePrivate.Size = New System.Drawing.Size(65, 18)
        Me.chkMobilePrivate.TabIndex = 7
        Me.chkMobilePrivate.Text = "Private"
        Me.chkMobilePrivate.UseVisualStyleBackColor = True
        '
        'chkAccountLockedOut
        '
        Me.chkAccountLockedOut.AutoSize = True
        Me.chkAccountLockedOut.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkAccountLockedOut.Location = New System.Drawing.Point(208, 22)
        Me.chkAccountLockedOut.Name = "chkAccountLockedOut"
        Me.chkAccountLockedOut.Size = New System.Drawing.Size(135, 18)
        Me.chkAccountLockedOut.TabIndex = 12
        Me.chkAccountLockedOut.Text = "Account is locked out"
        Me.chkAccountLockedOut.UseVisualStyleBackColor = True
        '
        'dtpValidFrom
        '
        Me.dtpValidFrom.Location = New System.Drawing.Point(98, 52)
        Me.dtpValidFrom.Name = "dtpValidFrom"
        Me.dtpValidFrom.Size = New System.Drawing.Size(165, 20)
        Me.dtpValidFrom.TabIndex = 13
        '
        'lblValidFrom
        '
        Me.lblValidFrom.AutoSize = True
        Me.lblValidFrom.Location = New System.Drawing.Point(15, 56)
        Me.lblValidFrom.Name = "lblValidFrom"
        Me.lblValidFrom.Size = New System.Drawing.Size(56, 13)
        Me.lblValidFrom.TabIndex = 17
        Me.lblValidFrom.Text = "Valid from:"
        '
        'dtpValidTo
        '
        Me.dtpValidTo.Location = New System.Drawing.Point(98, 82)
        Me.dtpValidTo.Name = "dtpValidTo"
        Me.dtpValidTo.Size = New System.Drawing.Size(165, 20)
        Me.dtpValidTo.TabIndex = 15
        '
        'lblValidTo
        '
        Me.lblValidTo.AutoSize = True
        Me.lblValidTo.Location = New System.Drawing.Point(15, 86)
        Me.lblValidTo.Name = "lblValidTo"
        Me.lblValidTo.Size = New System.Drawing.Size(45, 13)
        Me.lblValidTo.TabIndex = 19
        Me.lblValidTo.Text = "Valid to:"
        '
        'grbAccountOptions
        '
        Me.grbAccountOptions.Controls.Add(Me.chkValidToAlways)
        Me.grbAccountOptions.Controls.Add(Me.chkValidFromAlways)
        Me.grbAccountOptions.Controls.Add(Me.lblValidFrom)
        Me.grbAccountOptions.Controls.Add(Me.chkAccountLockedOut)
        Me.grbAccountOptions.Controls.Add(Me.lblValidTo)
        Me.grbAccountOptions.Controls.Add(Me.dtpValidFrom)
        Me.grbAccountOptions.Controls.Add(Me.chkAccountDisabled)
        Me.grbAccountOptions.Controls.Add(Me.dtpValidTo)
        Me.grbAccountOptions.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.grbAccountOptions.Location = New System.Drawing.Point(12, 226)
        Me.grbAccountOptions.Name = "grbAccountOptions"
        Me.grbAccountOptions.Size = New System.Drawing.Size(354, 115)
        Me.grbAccountOptions.TabIndex = 10
        Me.grbAccountOptions.TabStop = False
        Me.grbAccountOptions.Text = "Account options"
        '
        'chkValidToAlways
        '
        Me.chkValidToAlways.AutoSize = True
        Me.chkValidToAlways.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkValidToAlways.Location = New System.Drawing.Point(278, 84)
        Me.chkValidToAlways.Name = "chkValidToAlways"
        Me.chkValidToAlways.Size = New System.Drawing.Size(65, 18)
        Me.chkValidToAlways.TabIndex = 16
        Me.chkValidToAlways.Text = "Always"
        Me.chkValidToAlways.UseVisualStyleBackColor = True
        '
        'chkValidFromAlways
        '
        Me.chkValidFromAlways.AutoSize = True
        Me.chkValidFromAlways.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkValidFromAlways.Location = New System.Drawing.Point(278, 54)
        Me.chkValidFromAlways.Name = "chkValidFromAlways"
        Me.chkValidFromAlways.Size = New System.Drawing.Size(65, 18)
        Me.chkValidFromAlways.TabIndex = 14
        Me.chkValidFromAlways.Text = "Always"
        Me.chkValidFromAlways.UseVisualStyleBackColor = True
        '
        'txtMailAddress
        '
        Me.txtMailAddress.Location = New System.Drawing.Point(90, 132)
        Me.txtMailAddress.MaxLength = 254
        Me.txtMailAddress.Name = "txtMailAddress"
        Me.txtMailAddress.Size = New System.Drawing.Size(276, 20)
        Me.txtMailAddress.TabIndex = 4
        '
        'lblMailAddress
        '
        Me.lblMailAddress.AutoSize = True
        Me.lblMailAddress.Location = New System.Drawing.Point(9, 135)
        Me.lblMailAddress.Name = "lblMailAddress"
        Me.lblMailAddress.Size = New System.Drawing.Size(38, 13)
        Me.lblMailAddress.TabIndex = 13
        Me.lblMailAddress.Text = "E-mail:"
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'lblDescription
        '
        Me.lblDescription.AutoSize = True
        Me.lblDescription.Location = New System.Drawing.Point(9, 165)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(63, 13)
        Me.lblDescription.TabIndex = 14
        Me.lblDescription.Text = "Description:"
        '
        'txtDescription
        '
        Me.txtDescription.Location = New System.Drawing.Point(90, 162)
        Me.txtDescription.MaxLength = 1024
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(276, 20)
        Me.txtDescription.TabIndex = 5
        '
        'cmbMailAddress
        '
        Me.cmbMailAddress.FormattingEnabled = True
        Me.cmbMailAddress.Location = New System.Drawing.Point(90, 132)
        Me.cmbMailAddress.Name = "cmbMailAddress"
        Me.cmbMailAddress.Size = New System.Drawing.Size(276, 21)
        Me.cmbMailAddress.TabIndex = 15
        '
        'MMCUserPropertiesGeneralForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmbMailAddress)
        Me.Controls.Add(Me.txtDescription)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.txtMailAddress)
        Me.Controls.Add(Me.lblMailAddress)
        Me.Controls.Add(Me.grbAccountOptions)
        Me.Controls.Add(Me.chkMobilePrivate)
        Me.Controls.Add(Me.txtUPN)
        Me.Controls.Add(Me.lblUPN)
        Me.Controls.Add(Me.txtMobileNumber)
        Me.Controls.Add(Me.lblMobileNumber)
        Me.Controls.Add(Me.lblLastName)
        Me.Controls.Add(Me.lblFirstName)
        Me.Controls.Add(Me.grbLine)
        Me.Controls.Add(Me.lblAccountName)
        Me.Controls.Add(Me.panUserPic)
        Me.Controls.Add(Me.txtLastName)
        Me.Controls.Add(Me.txtFirstName)
        Me.Name = "MMCUserPropertiesGeneralForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.grbAccountOptions.ResumeLayout(False)
        Me.grbAccountOptions.PerformLayout()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtFirstName As System.Windows.Forms.TextBox
    Friend WithEvents txtLastName As System.Windows.Forms.TextBox
    Friend WithEvents panUserPic As System.Windows.Forms.Panel
    Friend WithEvents lblAccountName As System.Windows.Forms.Label
    Friend WithEvents grbLine As System.Windows.Forms.GroupBox
    Friend WithEvents lblFirstName As System.Windows.Forms.Label
    Friend WithEvents lblLastName As System.Windows.Forms.Label
    Friend WithEvents lblMobileNumber As System.Windows.Forms.Label
    Friend WithEvents txtMobileNumber As System.Windows.Forms.TextBox
    Friend WithEvents lblUPN As System.Windows.Forms.Label
    Friend WithEvents txtUPN As System.Windows.Forms.TextBox
    Friend WithEvents chkAccountDisabled As System.Windows.Forms.CheckBox
    Friend WithEvents chkMobilePrivate As System.Windows.Forms.CheckBox
    Friend WithEvents chkAccountLockedOut As System.Windows.Forms.CheckBox
    Friend WithEvents dtpValidFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblValidFrom As System.Windows.Forms.Label
    Friend WithEvents dtpValidTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblValidTo As System.Windows.Forms.Label
    Friend WithEvents grbAccountOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkValidFromAlways As System.Windows.Forms.CheckBox
    Friend WithEvents chkValidToAlways As System.Windows.Forms.CheckBox
    Friend WithEvents txtMailAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblMailAddress As System.Windows.Forms.Label
    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents cmbMailAddress As System.Windows.Forms.ComboBox
End Class
