Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Stand-in for the Windows certificate dialogs (X509Certificate2UI, which Mono does not implement):
''' FromUI lets the administrator pick a certificate of a LocalMachine store from a plain list and
''' loads it; ShowCertificateUI shows the loaded certificate's details.
''' </summary>
Public Module CertificateDialogs

    ''' <summary>Loads the certificate picked from the store; throws when none is picked.</summary>
    <Extension>
    Public Sub FromUI(crypto As AsymmetricCrypto, storeName As StoreName, title As String, message As String)
        Dim certificates As X509Certificate2Collection
        Using store As New X509Store(storeName, StoreLocation.LocalMachine)
            store.Open(OpenFlags.ReadOnly)
            ' The certificates are copied into a new collection while the store is still open,
            ' because the store closes at End Using.
            certificates = New X509Certificate2Collection(store.Certificates)
        End Using
        Using dialog As New CertificateListDialog(title, message, certificates)
            ' Both a cancelled dialog and an OK with nothing selected throw. Selected is Nothing
            ' when the store holds no certificates.
            If dialog.ShowDialog() <> DialogResult.OK OrElse dialog.Selected Is Nothing Then
                Throw New ApplicationException("No certificate was selected.")
            End If
            crypto.FromX509Cert(dialog.Selected)
        End Using
    End Sub

    <Extension>
    Public Sub ShowCertificateUI(crypto As AsymmetricCrypto)
        ' A certificate has to be loaded first, for example through FromUI.
        If crypto.Certificate Is Nothing Then Throw New ApplicationException("No certificate has been loaded.")
        ' The list holds just the loaded certificate, with its subject as the message.
        Using dialog As New CertificateListDialog("Certificate", crypto.Certificate.Subject, New X509Certificate2Collection(crypto.Certificate))
            dialog.ShowDialog()
        End Using
    End Sub

End Module

''' <summary>The certificates in a list (issued to, issued by, expiry, thumbprint) and the selected one's details.</summary>
Public Class CertificateListDialog
    Inherits Form

    ''' <summary>
    ''' Single selection, with HideSelection off, keeps the picked row visible when focus moves to
    ''' the details box.
    ''' </summary>
    Public ReadOnly Certificates As New ListView With {.Dock = DockStyle.Top, .Height = 180, .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
    Private ReadOnly _details As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both}

    Public Sub New(title As String, message As String, certificateCollection As X509Certificate2Collection)
        Text = title
        Size = New Size(640, 480)
        StartPosition = FormStartPosition.CenterParent
        For Each column In {"Issued To", "Issued By", "Expiration Date", "Thumbprint"}
            Certificates.Columns.Add(column, 150)
        Next
        For Each certificate As X509Certificate2 In certificateCollection
            ' GetNameInfo with False reads the subject and with True reads the issuer. The
            ' certificate is kept in Tag so Selected can return it.
            Certificates.Items.Add(New ListViewItem({certificate.GetNameInfo(X509NameType.SimpleName, False), certificate.GetNameInfo(X509NameType.SimpleName, True),
                                                     certificate.NotAfter.ToShortDateString(), certificate.Thumbprint}) With {.Tag = certificate})
        Next
        ' The handler is attached before the first row is selected, so that row's details show as
        ' soon as the dialog opens.
        AddHandler Certificates.SelectedIndexChanged, Sub() _details.Text = If(Selected Is Nothing, "", Selected.ToString(True))
        If Certificates.Items.Count > 0 Then Certificates.Items(0).Selected = True
        ' Because the panel flows right to left, Cancel, added first, ends up rightmost and OK
        ' sits to its left.
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36, .FlowDirection = FlowDirection.RightToLeft}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        buttons.Controls.AddRange({cancel, ok})
        ' Docking runs from the last control added to the first. The buttons take the bottom, then
        ' the label takes the top with the list below it, and the details box, added first, fills
        ' the rest.
        Controls.Add(_details)
        Controls.Add(Certificates)
        Controls.Add(New Label With {.Text = message, .Dock = DockStyle.Top, .Height = 24})
        Controls.Add(buttons)
        ' Enter closes the dialog with OK and Escape closes it with Cancel.
        AcceptButton = ok
        CancelButton = cancel
    End Sub

    Public ReadOnly Property Selected As X509Certificate2
        Get
            ' Only the first selected row counts, and Nothing is returned when no row is selected.
            Return If(Certificates.SelectedItems.Count = 0, Nothing, CType(Certificates.SelectedItems(0).Tag, X509Certificate2))
        End Get
    End Property

End Class
