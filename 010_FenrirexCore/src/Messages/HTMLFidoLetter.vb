' Builds the HTML letter for a FIDO user. After the base render it fills the account, realm, UPN,
' date, name and email markers in HtmlBody, then either fills the SSP URL or removes the SSP login
' block, and finally sets the email subject. The marker steps run only when HtmlBody is non-empty.
Namespace Messages
    Public Class HTMLFidoLetter

        Inherits AbstractHtmlMessage

        Public Overrides Function RenderHtmlFromTemplate() As String

            MyBase.RenderHtmlFromTemplate()

            If Me.HtmlBody.Length > 0 Then

                SetCommentToValue("<!-- AccountName -->", Me.AccountName)

                SetCommentToValue("<!-- Realm -->", Me.Realm)

                SetCommentToValue("<!-- UPN -->", Me.UPN)

                SetCommentToValue("<!-- Date -->", Date.Now.ToString("dd MMMM yyyy"))

                ' An empty or missing first name falls back to the account name.
                If String.IsNullOrEmpty(Me.FirstName) Then
                    SetCommentToValue("<!-- FirstName -->", Me.AccountName)
                Else
                    SetCommentToValue("<!-- FirstName -->", Me.FirstName)
                End If

                SetCommentToValue("<!-- LastName -->", Me.LastName)
                SetCommentToValue("<!-- EmailAddress -->", Me.EmailAddressTo)

                If String.IsNullOrEmpty(Me.SSPURL) Then
                    RemoveBetweenComments("<!-- ShowSSPLoginStart -->", "<!-- ShowSSPLoginEnd -->")
                Else
                    SetCommentToValue("<!-- SSPURL -->", Me.SSPURL)
                End If

            End If

            Me.SetEmailSubjectFromTitle()

            Return Me.HtmlBody

        End Function


    End Class
End Namespace
