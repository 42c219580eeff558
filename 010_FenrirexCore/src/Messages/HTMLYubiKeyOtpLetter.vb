' Builds the HTML letter for a YubiKey OTP user. After the base render it fills the common
' account, date, name and email markers, states the PIN and settles the SSP login block by SSPURL.
' It then sets the subject from the title; the marker steps run only when HtmlBody is non-empty.
Namespace Messages
    Public Class HTMLYubiKeyOtpLetter

        Inherits AbstractHtmlMessage

#Region " Public Properties "

        Public Property PIN As String

        Public Property PINisADpassword As Boolean

#End Region

#Region " Public Functions "

        Public Overrides Function RenderHtmlFromTemplate() As String

            MyBase.RenderHtmlFromTemplate()

            If Me.HtmlBody.Length > 0 Then

                SetCommentToValue("<!-- AccountName -->", Me.AccountName)

                SetCommentToValue("<!-- Realm -->", Me.Realm)

                SetCommentToValue("<!-- UPN -->", Me.UPN)

                SetCommentToValue("<!-- Date -->", Date.Now.ToString("dd MMMM yyyy"))

                If String.IsNullOrEmpty(Me.FirstName) Then
                    SetCommentToValue("<!-- FirstName -->", Me.AccountName)
                Else
                    SetCommentToValue("<!-- FirstName -->", Me.FirstName)
                End If

                SetCommentToValue("<!-- LastName -->", Me.LastName)
                SetCommentToValue("<!-- EmailAddress -->", Me.EmailAddressTo)

                ' PINisADpassword wins over PIN. Otherwise a PIN that is Nothing or "" prints "Not
                ' Required", since VB's = treats Nothing as equal to "", and any other PIN is
                ' written as given.
                If Me.PINisADpassword Then
                    SetCommentToValue("<!-- PIN -->", "Your Windows Network / Active Directory Password")

                ElseIf Me.PIN = "" Then
                    SetCommentToValue("<!-- PIN -->", "Not Required")

                Else
                    SetCommentToValue("<!-- PIN -->", Me.PIN)

                End If

                If String.IsNullOrEmpty(Me.SSPURL) Then
                    RemoveBetweenComments("<!-- ShowSSPLoginStart -->", "<!-- ShowSSPLoginEnd -->")
                Else
                    SetCommentToValue("<!-- SSPURL -->", Me.SSPURL)
                End If

            End If

            Me.SetEmailSubjectFromTitle()

            Return Me.HtmlBody

        End Function

#End Region

    End Class
End Namespace
