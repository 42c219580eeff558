<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MMCSettingsPropertiesCertificates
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
        Me.grpServerPasswordVaultCertificate = New System.Windows.Forms.GroupBox()
        Me.llbCertInfo = New System.Windows.Forms.LinkLabel()
        Me.cmdChange = New System.Windows.Forms.Button()
        Me.txtFriendlyName = New System.Windows.Forms.TextBox()
        Me.txtExpiryDate = New System.Windows.Forms.TextBox()
        Me.lblExpiryDate = New System.Windows.Forms.Label()
        Me.txtThumbprint = New System.Windows.Forms.TextBox()
        Me.lblThumbprint = New System.Windows.Forms.Label()
        Me.txtSubjectName = New System.Windows.Forms.TextBox()
        Me.lblFriendlyName = New System.Windows.Forms.Label()
        Me.lblSubjectName = New System.Windows.Forms.Label()
        Me.grpServerPasswordVaultTrustedRootCert = New System.Windows.Forms.GroupBox()
        Me.txtExpiryDateRoot = New System.Windows.Forms.TextBox()
        Me.lblExpiryDateRoot = New System.Windows.Forms.Label()
        Me.llbCertInfoRoot = New System.Windows.Forms.LinkLabel()
        Me.cmdTrustedRootCertBrowse = New System.Windows.Forms.Button()
        Me.txtFriendlyNameRoot = New System.Windows.Forms.TextBox()
        Me.txtThumbprintRoot = New System.Windows.Forms.TextBox()
        Me.lblThumbprintRoot = New System.Windows.Forms.Label()
        Me.txtSubjectNameRoot = New System.Windows.Forms.TextBox()
        Me.lblFriendlyNameRoot = New System.Windows.Forms.Label()
        Me.lblSubjectNameRoot = New System.Windows.Forms.Label()
        Me.chkSpecifyFenrirexServerTrustedRootCertificate = New System.Windows.Forms.CheckBox()
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpServerPasswordVaultCertificate.SuspendLayout()
        Me.grpServerPasswordVaultTrustedRootCert.SuspendLayout()
        Me.SuspendLayout()
        '
        'erpProvider
        '
        Me.erpProvider.ContainerControl = Me
        '
        'grpServerPasswordVaultCertificate
        '
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.llbCertInfo)
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.cmdChange)
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.txtFriendlyName)
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.txtExpiryDate)
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.lblExpiryDate)
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.txtThumbprint)
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.lblThumbprint)
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.txtSubjectName)
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.lblFriendlyName)
        Me.grpServerPasswordVaultCertificate.Controls.Add(Me.lblSubjectName)
        Me.grpServerPasswordVaultCertificate.Location = New System.Drawing.Point(12, 15)
        Me.grpServerPasswordVaultCertificate.Name = "grpServerPasswordVaultCertificate"
        Me.grpServerPasswordVaultCertificate.Size = New System.Drawing.Size(354, 160)
        Me.grpServerPasswordVaultCertificate.TabIndex = 10
        Me.grpServerPasswordVaultCertificate.TabStop = False
        Me.grpServerPasswordVaultCertificate.Text = "Fenrirex Server Certificate"
        '
        'llbCertInfo
        '
        Me.llbCertInfo.AutoSize = True
        Me.llbCertInfo.Location = New System.Drawing.Point(15, 125)
        Me.llbCertInfo.Name = "llbCertInfo"
        Me.llbCertInfo.Size = New System.Drawing.Size(109, 13)
        Me.llbCertInfo.TabIndex = 15
        Me.llbCertInfo.TabStop = True
        Me.llbCertInfo.Text = "Certificate Information"
        '
        'cmdChange
        '
        Me.cmdChange.Location = New System.Drawing.Point(263, 120)
        Me.cmdChange.Name = "cmdChange"
        Me.cmdChange.Size = New System.Drawing.Size(75, 23)
        Me.cmdChange.TabIndex = 16
        Me.cmdChange.Text = "Change"
        Me.cmdChange.UseVisualStyleBackColor = True
        '
        'txtFriendlyName
        '
        Me.txtFriendlyName.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtFriendlyName.CausesValidation = False
        Me.txtFriendlyName.Location = New System.Drawing.Point(119, 29)
        Me.txtFriendlyName.Name = "txtFriendlyName"
        Me.txtFriendlyName.ReadOnly = True
        Me.txtFriendlyName.Size = New System.Drawing.Size(219, 13)
        Me.txtFriendlyName.TabIndex = 11
        Me.txtFriendlyName.TabStop = False
        Me.txtFriendlyName.Text = "txtFriendlyName"
        '
        'txtExpiryDate
        '
        Me.txtExpiryDate.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtExpiryDate.CausesValidation = False
        Me.txtExpiryDate.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtExpiryDate.Location = New System.Drawing.Point(119, 101)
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
        Me.lblExpiryDate.Location = New System.Drawing.Point(15, 101)
        Me.lblExpiryDate.Name = "lblExpiryDate"
        Me.lblExpiryDate.Size = New System.Drawing.Size(64, 13)
        Me.lblExpiryDate.TabIndex = 52
        Me.lblExpiryDate.Text = "Expiry Date:"
        '
        'txtThumbprint
        '
        Me.txtThumbprint.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtThumbprint.CausesValidation = False
        Me.txtThumbprint.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtThumbprint.Location = New System.Drawing.Point(119, 77)
        Me.txtThumbprint.Name = "txtThumbprint"
        Me.txtThumbprint.ReadOnly = True
        Me.txtThumbprint.Size = New System.Drawing.Size(219, 13)
        Me.txtThumbprint.TabIndex = 13
        Me.txtThumbprint.TabStop = False
        Me.txtThumbprint.Text = "txtThumbprint"
        '
        'lblThumbprint
        '
        Me.lblThumbprint.AutoSize = True
        Me.lblThumbprint.Location = New System.Drawing.Point(15, 77)
        Me.lblThumbprint.Name = "lblThumbprint"
        Me.lblThumbprint.Size = New System.Drawing.Size(63, 13)
        Me.lblThumbprint.TabIndex = 50
        Me.lblThumbprint.Text = "Thumbprint:"
        '
        'txtSubjectName
        '
        Me.txtSubjectName.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSubjectName.CausesValidation = False
        Me.txtSubjectName.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtSubjectName.Location = New System.Drawing.Point(119, 53)
        Me.txtSubjectName.Name = "txtSubjectName"
        Me.txtSubjectName.ReadOnly = True
        Me.txtSubjectName.Size = New System.Drawing.Size(219, 13)
        Me.txtSubjectName.TabIndex = 12
        Me.txtSubjectName.TabStop = False
        Me.txtSubjectName.Text = "txtSubjectName"
        '
        'lblFriendlyName
        '
        Me.lblFriendlyName.AutoSize = True
        Me.lblFriendlyName.Location = New System.Drawing.Point(15, 29)
        Me.lblFriendlyName.Name = "lblFriendlyName"
        Me.lblFriendlyName.Size = New System.Drawing.Size(77, 13)
        Me.lblFriendlyName.TabIndex = 48
        Me.lblFriendlyName.Text = "Friendly Name:"
        '
        'lblSubjectName
        '
        Me.lblSubjectName.AutoSize = True
        Me.lblSubjectName.Location = New System.Drawing.Point(15, 53)
        Me.lblSubjectName.Name = "lblSubjectName"
        Me.lblSubjectName.Size = New System.Drawing.Size(77, 13)
        Me.lblSubjectName.TabIndex = 46
        Me.lblSubjectName.Text = "Subject Name:"
        '
        'grpServerPasswordVaultTrustedRootCert
        '
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.txtExpiryDateRoot)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.lblExpiryDateRoot)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.llbCertInfoRoot)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.cmdTrustedRootCertBrowse)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.txtFriendlyNameRoot)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.txtThumbprintRoot)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.lblThumbprintRoot)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.txtSubjectNameRoot)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.lblFriendlyNameRoot)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.lblSubjectNameRoot)
        Me.grpServerPasswordVaultTrustedRootCert.Controls.Add(Me.chkSpecifyFenrirexServerTrustedRootCertificate)
        Me.grpServerPasswordVaultTrustedRootCert.Location = New System.Drawing.Point(12, 181)
        Me.grpServerPasswordVaultTrustedRootCert.Name = "grpServerPasswordVaultTrustedRootCert"
        Me.grpServerPasswordVaultTrustedRootCert.Size = New System.Drawing.Size(354, 160)
        Me.grpServerPasswordVaultTrustedRootCert.TabIndex = 20
        Me.grpServerPasswordVaultTrustedRootCert.TabStop = False
        '
        'txtExpiryDateRoot
        '
        Me.txtExpiryDateRoot.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtExpiryDateRoot.CausesValidation = False
        Me.txtExpiryDateRoot.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtExpiryDateRoot.Location = New System.Drawing.Point(119, 101)
        Me.txtExpiryDateRoot.Name = "txtExpiryDateRoot"
        Me.txtExpiryDateRoot.ReadOnly = True
        Me.txtExpiryDateRoot.Size = New System.Drawing.Size(219, 13)
        Me.txtExpiryDateRoot.TabIndex = 24
        Me.txtExpiryDateRoot.TabStop = False
        Me.txtExpiryDateRoot.Text = "txtExpiryDateRoot"
        '
        'lblExpiryDateRoot
        '
        Me.lblExpiryDateRoot.AutoSize = True
        Me.lblExpiryDateRoot.Location = New System.Drawing.Point(15, 101)
        Me.lblExpiryDateRoot.Name = "lblExpiryDateRoot"
        Me.lblExpiryDateRoot.Size = New System.Drawing.Size(64, 13)
        Me.lblExpiryDateRoot.TabIndex = 62
        Me.lblExpiryDateRoot.Text = "Expiry Date:"
        '
        'llbCertInfoRoot
        '
        Me.llbCertInfoRoot.AutoSize = True
        Me.llbCertInfoRoot.Location = New System.Drawing.Point(15, 125)
        Me.llbCertInfoRoot.Name = "llbCertInfoRoot"
        Me.llbCertInfoRoot.Size = New System.Drawing.Size(109, 13)
        Me.llbCertInfoRoot.TabIndex = 25
        Me.llbCertInfoRoot.TabStop = True
        Me.llbCertInfoRoot.Text = "Certificate Information"
        '
        'cmdTrustedRootCertBrowse
        '
        Me.cmdTrustedRootCertBrowse.Location = New System.Drawing.Point(263, 120)
        Me.cmdTrustedRootCertBrowse.Name = "cmdTrustedRootCertBrowse"
        Me.cmdTrustedRootCertBrowse.Size = New System.Drawing.Size(75, 23)
        Me.cmdTrustedRootCertBrowse.TabIndex = 26
        Me.cmdTrustedRootCertBrowse.Text = "Browse..."
        Me.cmdTrustedRootCertBrowse.UseVisualStyleBackColor = True
        '
        'txtFriendlyNameRoot
        '
        Me.txtFriendlyNameRoot.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtFriendlyNameRoot.CausesValidation = False
        Me.txtFriendlyNameRoot.Location = New System.Drawing.Point(119, 29)
        Me.txtFriendlyNameRoot.Name = "txtFriendlyNameRoot"
        Me.txtFriendlyNameRoot.ReadOnly = True
        Me.txtFriendlyNameRoot.Size = New System.Drawing.Size(219, 13)
        Me.txtFriendlyNameRoot.TabIndex = 21
        Me.txtFriendlyNameRoot.TabStop = False
        Me.txtFriendlyNameRoot.Text = "txtFriendlyNameRoot"
        '
        'txtThumbprintRoot
        '
        Me.txtThumbprintRoot.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtThumbprintRoot.CausesValidation = False
        Me.txtThumbprintRoot.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtThumbprintRoot.Location = New System.Drawing.Point(119, 77)
        Me.txtThumbprintRoot.Name = "txtThumbprintRoot"
        Me.txtThumbprintRoot.ReadOnly = True
        Me.txtThumbprintRoot.Size = New System.Drawing.Size(219, 13)
        Me.txtThumbprintRoot.TabIndex = 23
        Me.txtThumbprintRoot.TabStop = False
        Me.txtThumbprintRoot.Text = "txtThumbprintRoot"
        '
        'lblThumbprintRoot
        '
        Me.lblThumbprintRoot.AutoSize = True
        Me.lblThumbprintRoot.Location = New System.Drawing.Point(15, 77)
        Me.lblThumbprintRoot.Name = "lblThumbprintRoot"
        Me.lblThumbprintRoot.Size = New System.Drawing.Size(63, 13)
        Me.lblThumbprintRoot.TabIndex = 60
        Me.lblThumbprintRoot.Text = "Thumbprint:"
        '
        'txtSubjectNameRoot
        '
        Me.txtSubjectNameRoot.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtSubjectNameRoot.CausesValidation = False
        Me.txtSubjectNameRoot.Cursor = System.Windows.Forms.Cursors.Default
        Me.txtSubjectNameRoot.Location = New System.Drawing.Point(119, 53)
        Me.txtSubjectNameRoot.Name = "txtSubjectNameRoot"
        Me.txtSubjectNameRoot.ReadOnly = True
        Me.txtSubjectNameRoot.Size = New System.Drawing.Size(219, 13)
        Me.txtSubjectNameRoot.TabIndex = 22
        Me.txtSubjectNameRoot.TabStop = False
        Me.txtSubjectNameRoot.Text = "txtSubjectNameRoot"
        '
        'lblFriendlyNameRoot
        '
        Me.lblFriendlyNameRoot.AutoSize = True
        Me.lblFriendlyNameRoot.Location = New System.Drawing.Point(15, 29)
        Me.lblFriendlyNameRoot.Name = "lblFriendlyNameRoot"
        Me.lblFriendlyNameRoot.Size = New System.Drawing.Size(77, 13)
        Me.lblFriendlyNameRoot.TabIndex = 58
        Me.lblFriendlyNameRoot.Text = "Friendly Name:"
        '
        'lblSubjectNameRoot
        '
        Me.lblSubjectNameRoot.AutoSize = True
        Me.lblSubjectNameRoot.Location = New System.Drawing.Point(15, 53)
        Me.lblSubjectNameRoot.Name = "lblSubjectNameRoot"
        Me.lblSubjectNameRoot.Size = New System.Drawing.Size(77, 13)
        Me.lblSubjectNameRoot.TabIndex = 56
        Me.lblSubjectNameRoot.Text = "Subject Name:"
        '
        'chkSpecifyFenrirexServerTrustedRootCertificate
        '
        Me.chkSpecifyFenrirexServerTrustedRootCertificate.AutoSize = True
        Me.chkSpecifyFenrirexServerTrustedRootCertificate.Location = New System.Drawing.Point(11, 0)
        Me.chkSpecifyFenrirexServerTrustedRootCertificate.Name = "chkSpecifyFenrirexServerTrustedRootCertificate"
        Me.chkSpecifyFenrirexServerTrustedRootCertificate.Size = New System.Drawing.Size(262, 17)
        Me.chkSpecifyFenrirexServerTrustedRootCertificate.TabIndex = 21
        Me.chkSpecifyFenrirexServerTrustedRootCertificate.Text = "Specify Fenrirex Server Certificate Trusted Root"
        Me.chkSpecifyFenrirexServerTrustedRootCertificate.UseVisualStyleBackColor = True
        '
        'MMCSettingsPropertiesCertificates
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.grpServerPasswordVaultTrustedRootCert)
        Me.Controls.Add(Me.grpServerPasswordVaultCertificate)
        Me.Name = "MMCSettingsPropertiesCertificates"
        Me.Size = New System.Drawing.Size(378, 354)
        CType(Me.erpProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpServerPasswordVaultCertificate.ResumeLayout(False)
        Me.grpServerPasswordVaultCertificate.PerformLayout()
        Me.grpServerPasswordVaultTrustedRootCert.ResumeLayout(False)
        Me.grpServerPasswordVaultTrustedRootCert.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents erpProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents grpServerPasswordVaultCertificate As System.Windows.Forms.GroupBox
    Friend WithEvents grpServerPasswordVaultTrustedRootCert As System.Windows.Forms.GroupBox
    Friend WithEvents cmdChange As System.Windows.Forms.Button
    Friend WithEvents cmdTrustedRootCertBrowse As System.Windows.Forms.Button
    Friend WithEvents llbCertInfoRoot As System.Windows.Forms.LinkLabel
    Friend WithEvents txtFriendlyNameRoot As System.Windows.Forms.TextBox
    Friend WithEvents txtThumbprintRoot As System.Windows.Forms.TextBox
    Friend WithEvents lblThumbprintRoot As System.Windows.Forms.Label
    Friend WithEvents txtSubjectNameRoot As System.Windows.Forms.TextBox
    Friend WithEvents lblFriendlyNameRoot As System.Windows.Forms.Label
    Friend WithEvents lblSubjectNameRoot As System.Windows.Forms.Label
    Friend WithEvents chkSpecifyFenrirexServerTrustedRootCertificate As System.Windows.Forms.CheckBox
    Friend WithEvents llbCertInfo As System.Windows.Forms.LinkLabel
    Friend WithEvents txtFriendlyName As System.Windows.Forms.TextBox
    Friend WithEvents txtExpiryDate As System.Windows.Forms.TextBox
    Friend WithEvents lblExpiryDate As System.Windows.Forms.Label
    Friend WithEvents txtThumbprint As System.Windows.Forms.TextBox
    Friend WithEvents lblThumbprint As System.Windows.Forms.Label
    Friend WithEvents txtSubjectName As System.Windows.Forms.TextBox
    Friend WithEvents lblFriendlyName As System.Windows.Forms.Label
    Friend WithEvents lblSubjectName As System.Windows.Forms.Label
    Friend WithEvents txtExpiryDateRoot As System.Windows.Forms.TextBox
    Friend WithEvents lblExpiryDateRoot As System.Windows.Forms.Label

End Class
