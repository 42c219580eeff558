<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesLicenceForm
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
        Me.gbpLicenceInformation = New System.Windows.Forms.GroupBox()
        Me.cmbProduct = New System.Windows.Forms.ComboBox()
        Me.lblProduct = New System.Windows.Forms.Label()
        Me.cmdUpdate = New System.Windows.Forms.Button()
        Me.cmdRemove = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.txtActivationStatus = New System.Windows.Forms.TextBox()
        Me.txtLicenceKey = New System.Windows.Forms.TextBox()
        Me.lblActivationStatus = New System.Windows.Forms.Label()
        Me.txtExpiryDate = New System.Windows.Forms.TextBox()
        Me.lblExpiryDate = New System.Windows.Forms.Label()
        Me.txtLicenceCompany = New System.Windows.Forms.TextBox()
        Me.lblLicenceKey = New System.Windows.Forms.Label()
        Me.lblLicenceCompany = New System.Windows.Forms.Label()
        Me.mnuLicences = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuAddLicence = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveLicence = New System.Windows.Forms.ToolStripMenuItem()
        Me.ofdOpenLicenceFile = New System.Windows.Forms.OpenFileDialog()
        Me.gbpLicenceUsage = New System.Windows.Forms.GroupBox()
        Me.cmdRefresh = New System.Windows.Forms.Button()
        Me.prgLicenceUsage = New System.Windows.Forms.ProgressBar()
        Me.txtLicencesUsed = New System.Windows.Forms.TextBox()
        Me.txtLicenceQuantity = New System.Windows.Forms.TextBox()
        Me.lblLicenceQuantity = New System.Windows.Forms.Label()
        Me.lblLicencesUsed = New System.Windows.Forms.Label()
        Me.txtUsageReported = New System.Windows.Forms.TextBox()
        Me.lblUsageReported = New System.Windows.Forms.Label()
        Me.gbpLicenceInformation.SuspendLayout()
        Me.mnuLicences.SuspendLayout()
        Me.gbpLicenceUsage.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbpLicenceInformation
        '
        Me.gbpLicenceInformation.Controls.Add(Me.txtUsageReported)
        Me.gbpLicenceInformation.Controls.Add(Me.lblUsageReported)
        Me.gbpLicenceInformation.Controls.Add(Me.cmbProduct)
        Me.gbpLicenceInformation.Controls.Add(Me.lblProduct)
        Me.gbpLicenceInformation.Controls.Add(Me.cmdUpdate)
        Me.gbpLicenceInformation.Controls.Add(Me.cmdRemove)
        Me.gbpLicenceInformation.Controls.Add(Me.cmdAdd)
        Me.gbpLicenceInformation.Controls.Add(Me.txtActivationStatus)
        Me.gbpLicenceInformation.Controls.Add(Me.txtLicenceKey)
        Me.gbpLicenceInformation.Controls.Add(Me.lblActivationStatus)
        Me.gbpLicenceInformation.Controls.Add(Me.txtExpiryDate)
        Me.gbpLicenceInformation.Controls.Add(Me.lblExpiryDate)
        Me.gbpLicenceInformation.Controls.Add(Me.txtLicenceCompany)
        Me.gbpLicenceInformation.Controls.Add(Me.lblLicenceKey)
        Me.gbpLicenceInformation.Controls.Add(Me.lblLicenceCompany)
        Me.gbpLicenceInformation.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.gbpLicenceInformation.Location = New System.Drawing.Point(12, 15)
        Me.gbpLicenceInformation.Name = "gbpLicenceInformation"
        Me.gbpLicenceInformation.Size = New System.Drawing.Size(354, 210)
        Me.gbpLicenceInformation.TabIndex = 10
        Me.gbpLicenceInformation.TabStop = False
        Me.gbpLicenceInformation.Text = "Licence Information"
        '
        'cmbProduct
        '
        Me.cmbProduct.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.cmbProduct.CausesValidation = False
        Me.cmbProduct.Location = New System.Drawing.Point(118, 23)
        Me.cmbProduct.Name = "cmbProduct"
        Me.cmbProduct.Size = New System.Drawing.Size(219, 21)
        Me.cmbProduct.TabIndex = 14
        '
        'lblProduct
        '
        Me.lblProduct.AutoSize = True
        Me.lblProduct.Location = New System.Drawing.Point(15, 26)
        Me.lblProduct.Name = "lblProduct"
        Me.lblProduct.Size = New System.Drawing.Size(47, 13)
        Me.lblProduct.TabIndex = 46
        Me.lblProduct.Text = "Product:"
        '
        'cmdUpdate
        '
        Me.cmdUpdate.Location = New System.Drawing.Point(262, 173)
        Me.cmdUpdate.Name = "cmdUpdate"
        Me.cmdUpdate.Size = New System.Drawing.Size(75, 23)
        Me.cmdUpdate.TabIndex = 13
        Me.cmdUpdate.Text = "Update"
        Me.cmdUpdate.UseVisualStyleBackColor = True
        '
        'cmdRemove
        '
        Me.cmdRemove.Location = New System.Drawing.Point(18, 173)
        Me.cmdRemove.Name = "cmdRemove"
        Me.cmdRemove.Size = New System.Drawing.Size(75, 23)
        Me.cmdRemove.TabIndex = 11
        Me.cmdRemove.Text = "Remove"
        Me.cmdRemove.UseVisualStyleBackColor = True
        '
        'cmdAdd
        '
        Me.cmdAdd.Location = New System.Drawing.Point(181, 173)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(75, 23)
        Me.cmdAdd.TabIndex = 12
        Me.cmdAdd.Text = "Add"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'txtActivationStatus
        '
        Me.txtActivationStatus.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtActivationStatus.CausesValidation = False
        Me.txtActivationStatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtActivationStatus.Location = New System.Drawing.Point(118, 122)
        Me.txtActivationStatus.Name = "txtActivationStatus"
        Me.txtActivationStatus.ReadOnly = True
        Me.txtActivationStatus.Size = New System.Drawing.Size(219, 13)
        Me.txtActivationStatus.TabIndex = 15
        Me.txtActivationStatus.TabStop = False
        Me.txtActivationStatus.Text = "txtActivationStatus"
        '
        'txtLicenceKey
        '
        Me.txtLicenceKey.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLicenceKey.CausesValidation = False
        Me.txtLicenceKey.Location = New System.Drawing.Point(118, 50)
        Me.txtLicenceKey.Name = "txtLicenceKey"
        Me.txtLicenceKey.ReadOnly = True
        Me.txtLicenceKey.Size = New System.Drawing.Size(219, 13)
        Me.txtLicenceKey.TabIndex = 12
        Me.txtLicenceKey.TabStop = False
        Me.txtLicenceKey.Text = "txtLicenceKey"
        '
        'lblActivationStatus
        '
        Me.lblActivationStatus.AutoSize = True
        Me.lblActivationStatus.Location = New System.Drawing.Point(15, 122)
        Me.lblActivationStatus.Name = "lblActivationStatus"
        Me.lblActivationStatus.Size = New System.Drawing.Size(90, 13)
        Me.lblActivationStatus.TabIndex = 44
        Me.lblActivationStatus.Text = "Activation Status:"
        '
        'txtExpiryDate
        '
        Me.txtExpiryDate.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtExpiryDate.CausesValidation = False
        Me.txtExpiryDate.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtExpiryDate.Location = New System.Drawing.Point(118, 98)
        Me.txtExpiryDate.Name = "txtExpiryDate"
        Me.txtExpiryDate.ReadOnly = True
        Me.txtExpiryDate.Size = New System.Drawing.Size(219, 13)
        Me.txtExpiryDate.TabIndex = 14
        Me.txtExpiryDate.TabStop = False
        Me.txtExpiryDate.Text = "txtExpiryDate"
        '
        'lblExpiryDate
        '
        Me.lblExpiryDate.AutoSize = True
        Me.lblExpiryDate.Location = New System.Drawing.Point(15, 98)
        Me.lblExpiryDate.Name = "lblExpiryDate"
        Me.lblExpiryDate.Size = New System.Drawing.Size(64, 13)
        Me.lblExpiryDate.TabIndex = 37
        Me.lblExpiryDate.Text = "Expiry Date:"
        '
        'txtLicenceCompany
        '
        Me.txtLicenceCompany.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLicenceCompany.CausesValidation = False
        Me.txtLicenceCompany.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtLicenceCompany.Location = New System.Drawing.Point(118, 74)
        Me.txtLicenceCompany.Name = "txtLicenceCompany"
        Me.txtLicenceCompany.ReadOnly = True
        Me.txtLicenceCompany.Size = New System.Drawing.Size(219, 13)
        Me.txtLicenceCompany.TabIndex = 13
        Me.txtLicenceCompany.TabStop = False
        Me.txtLicenceCompany.Text = "txtLicenceCompany"
        '
        'lblLicenceKey
        '
        Me.lblLicenceKey.AutoSize = True
        Me.lblLicenceKey.Location = New System.Drawing.Point(15, 50)
        Me.lblLicenceKey.Name = "lblLicenceKey"
        Me.lblLicenceKey.Size = New System.Drawing.Size(69, 13)
        Me.lblLicenceKey.TabIndex = 14
        Me.lblLicenceKey.Text = "Licence Key:"
        '
        'lblLicenceCompany
        '
        Me.lblLicenceCompany.AutoSize = True
        Me.lblLicenceCompany.Location = New System.Drawing.Point(15, 74)
        Me.lblLicenceCompany.Name = "lblLicenceCompany"
        Me.lblLicenceCompany.Size = New System.Drawing.Size(85, 13)
        Me.lblLicenceCompany.TabIndex = 6
        Me.lblLicenceCompany.Text = "Company Name:"
        '
        'mnuLicences
        '
        Me.mnuLicences.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAddLicence, Me.mnuRemoveLicence})
        Me.mnuLicences.Name = "mnuLicences"
        Me.mnuLicences.Size = New System.Drawing.Size(185, 48)
        '
        'mnuAddLicence
        '
        Me.mnuAddLicence.Name = "mnuAddLicence"
        Me.mnuAddLicence.ShortcutKeys = System.Windows.Forms.Keys.Insert
        Me.mnuAddLicence.Size = New System.Drawing.Size(184, 22)
        Me.mnuAddLicence.Text = "Add Licence"
        '
        'mnuRemoveLicence
        '
        Me.mnuRemoveLicence.Name = "mnuRemoveLicence"
        Me.mnuRemoveLicence.ShortcutKeys = System.Windows.Forms.Keys.Delete
        Me.mnuRemoveLicence.Size = New System.Drawing.Size(184, 22)
        Me.mnuRemoveLicence.Text = "Remove Licence"
        '
        'ofdOpenLicenceFile
        '
        Me.ofdOpenLicenceFile.AddExtension = False
        Me.ofdOpenLicenceFile.DefaultExt = "lic"
        Me.ofdOpenLicenceFile.Filter = "Licence Files|*.lic"
        Me.ofdOpenLicenceFile.RestoreDirectory = True
        Me.ofdOpenLicenceFile.Title = "Open Licence File"
        '
        'gbpLicenceUsage
        '
        Me.gbpLicenceUsage.Controls.Add(Me.cmdRefresh)
        Me.gbpLicenceUsage.Controls.Add(Me.prgLicenceUsage)
        Me.gbpLicenceUsage.Controls.Add(Me.txtLicencesUsed)
        Me.gbpLicenceUsage.Controls.Add(Me.txtLicenceQuantity)
        Me.gbpLicenceUsage.Controls.Add(Me.lblLicenceQuantity)
        Me.gbpLicenceUsage.Controls.Add(Me.lblLicencesUsed)
        Me.gbpLicenceUsage.Location = New System.Drawing.Point(12, 231)
        Me.gbpLicenceUsage.Name = "gbpLicenceUsage"
        Me.gbpLicenceUsage.Size = New System.Drawing.Size(354, 110)
        Me.gbpLicenceUsage.TabIndex = 20
        Me.gbpLicenceUsage.TabStop = False
        Me.gbpLicenceUsage.Text = "Licence Usage"
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Location = New System.Drawing.Point(262, 26)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(75, 23)
        Me.cmdRefresh.TabIndex = 21
        Me.cmdRefresh.Text = "Refresh"
        Me.cmdRefresh.UseVisualStyleBackColor = True
        '
        'prgLicenceUsage
        '
        Me.prgLicenceUsage.Location = New System.Drawing.Point(18, 74)
        Me.prgLicenceUsage.Name = "prgLicenceUsage"
        Me.prgLicenceUsage.Size = New System.Drawing.Size(319, 23)
        Me.prgLicenceUsage.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.prgLicenceUsage.TabIndex = 41
        '
        'txtLicencesUsed
        '
        Me.txtLicencesUsed.BackColor = System.Drawing.SystemColors.Control
        Me.txtLicencesUsed.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLicencesUsed.Location = New System.Drawing.Point(118, 50)
        Me.txtLicencesUsed.Name = "txtLicencesUsed"
        Me.txtLicencesUsed.ReadOnly = True
        Me.txtLicencesUsed.Size = New System.Drawing.Size(219, 13)
        Me.txtLicencesUsed.TabIndex = 40
        Me.txtLicencesUsed.TabStop = False
        Me.txtLicencesUsed.Text = "txtLicencesUsed"
        '
        'txtLicenceQuantity
        '
        Me.txtLicenceQuantity.BackColor = System.Drawing.SystemColors.Control
        Me.txtLicenceQuantity.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLicenceQuantity.Location = New System.Drawing.Point(118, 26)
        Me.txtLicenceQuantity.Name = "txtLicenceQuantity"
        Me.txtLicenceQuantity.ReadOnly = True
        Me.txtLicenceQuantity.Size = New System.Drawing.Size(219, 13)
        Me.txtLicenceQuantity.TabIndex = 39
        Me.txtLicenceQuantity.TabStop = False
        Me.txtLicenceQuantity.Text = "txtLicenceQuantity"
        '
        'lblLicenceQuantity
        '
        Me.lblLicenceQuantity.AutoSize = True
        Me.lblLicenceQuantity.Location = New System.Drawing.Point(15, 26)
        Me.lblLicenceQuantity.Name = "lblLicenceQuantity"
        Me.lblLicenceQuantity.Size = New System.Drawing.Size(90, 13)
        Me.lblLicenceQuantity.TabIndex = 38
        Me.lblLicenceQuantity.Text = "Licence Quantity:"
        '
        'lblLicencesUsed
        '
        Me.lblLicencesUsed.AutoSize = True
        Me.lblLicencesUsed.Location = New System.Drawing.Point(15, 50)
        Me.lblLicencesUsed.Name = "lblLicencesUsed"
        Me.lblLicencesUsed.Size = New System.Drawing.Size(81, 13)
        Me.lblLicencesUsed.TabIndex = 37
        Me.lblLicencesUsed.Text = "Licences Used:"
        '
        'txtUsageReported
        '
        Me.txtUsageReported.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtUsageReported.CausesValidation = False
        Me.txtUsageReported.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtUsageReported.Location = New System.Drawing.Point(118, 146)
        Me.txtUsageReported.Name = "txtUsageReported"
        Me.txtUsageReported.ReadOnly = True
        Me.txtUsageReported.Size = New System.Drawing.Size(219, 13)
        Me.txtUsageReported.TabIndex = 47
        Me.txtUsageReported.TabStop = False
        Me.txtUsageReported.Text = "txtUsageReported"
        '
        'lblUsageReported
        '
        Me.lblUsageReported.AutoSize = True
        Me.lblUsageReported.Location = New System.Drawing.Point(15, 146)
        Me.lblUsageReported.Name = "lblUsageReported"
        Me.lblUsageReported.Size = New System.Drawing.Size(88, 13)
        Me.lblUsageReported.TabIndex = 48
        Me.lblUsageReported.Text = "Usage Reported:"
        '
        'MMCSettingsPropertiesLicenceForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.gbpLicenceUsage)
        Me.Controls.Add(Me.gbpLicenceInformation)
        Me.Name = "MMCSettingsPropertiesLicenceForm"
        Me.Size = New System.Drawing.Size(378, 354)
        Me.gbpLicenceInformation.ResumeLayout(False)
        Me.gbpLicenceInformation.PerformLayout()
        Me.mnuLicences.ResumeLayout(False)
        Me.gbpLicenceUsage.ResumeLayout(False)
        Me.gbpLicenceUsage.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gbpLicenceInformation As System.Windows.Forms.GroupBox
    Friend WithEvents lblLicenceCompany As System.Windows.Forms.Label
    Friend WithEvents lblLicenceKey As System.Windows.Forms.Label
    Friend WithEvents txtLicenceCompany As System.Windows.Forms.TextBox
    Friend WithEvents mnuLicences As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuAddLicence As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoveLicence As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ofdOpenLicenceFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents txtActivationStatus As System.Windows.Forms.TextBox
    Friend WithEvents txtLicenceKey As System.Windows.Forms.TextBox
    Friend WithEvents lblActivationStatus As System.Windows.Forms.Label
    Friend WithEvents txtExpiryDate As System.Windows.Forms.TextBox
    Friend WithEvents lblExpiryDate As System.Windows.Forms.Label
    Friend WithEvents gbpLicenceUsage As System.Windows.Forms.GroupBox
    Friend WithEvents prgLicenceUsage As System.Windows.Forms.ProgressBar
    Friend WithEvents txtLicencesUsed As System.Windows.Forms.TextBox
    Friend WithEvents txtLicenceQuantity As System.Windows.Forms.TextBox
    Friend WithEvents lblLicenceQuantity As System.Windows.Forms.Label
    Friend WithEvents lblLicencesUsed As System.Windows.Forms.Label
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents cmdRemove As System.Windows.Forms.Button
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents cmdUpdate As System.Windows.Forms.Button
    Friend WithEvents cmbProduct As System.Windows.Forms.ComboBox
    Friend WithEvents lblProduct As System.Windows.Forms.Label
    Friend WithEvents txtUsageReported As System.Windows.Forms.TextBox
    Friend WithEvents lblUsageReported As System.Windows.Forms.Label
End Class
