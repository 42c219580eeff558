' Builds the HTML letter that gives a user a codeword. After the base render it fills the common
' account, date, name and email markers plus the Codeword, and describes the delivery channel. It
' then settles the SSP login block by SSPURL and sets the subject from the title; the marker steps
' run only when HtmlBody is non-empty.
Namespace Messages
    Public Class HtmlPinPhraseLetter

        Inherits AbstractHtmlMessage

#Region " Public Properties "

        Public Property Codeword As String

#End Region

#Region " Public Functions "

        Public Overrides Function RenderHtmlFromTemplate() As String

            MyBase.RenderHtmlFromTemplate()

            If Me.HtmlBody.Length > 0 Then

                SetCommentToValue("<!-- AccountName -->", Me.AccountName)

                SetCommentToValue("<!-- Realm -->", Me.Realm)

                SetCommentToValue("<!-- UPN -->", Me.UPN)

                SetCommentToValue("<!-- Date -->", Date.Now.ToString("dd MMMM yyyy"))

                ' Falls back to AccountName when FirstName is empty or Nothing.
                If String.IsNullOrEmpty(Me.FirstName) Then
                    SetCommentToValue("<!-- FirstName -->", Me.AccountName)
                Else
                    SetCommentToValue("<!-- FirstName -->", Me.FirstName)
                End If

                SetCommentToValue("<!-- LastName -->", Me.LastName)
                SetCommentToValue("<!-- EmailAddress -->", Me.EmailAddressTo)
                SetCommentToValue("<!-- Codeword -->", Me.Codeword)

                ' Email and SMS name the address or mobile number. None reads "via a web page."
                ' here, unlike the app wording in the PIN letters, and other values make no call
                ' for this marker.
                Select Case Me.DeliveryMethod
                    Case DeliveryMethods.Email
                        SetCommentToValue("<!-- DeliveryMethod -->", [String].Format("via email to {0}.", Me.EmailAddressTo))

                    Case DeliveryMethods.SMS
                        SetCommentToValue("<!-- DeliveryMethod -->", [String].Format("via SMS/TEXT to {0}.", Me.MobileNumber))

                    Case DeliveryMethods.None
                        SetCommentToValue("<!-- DeliveryMethod -->", "via a web page.")

                End Select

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
