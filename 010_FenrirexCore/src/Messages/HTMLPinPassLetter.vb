' Builds the HTML letter that gives a user their PIN. After the base render it fills the common
' account and name markers, describes the delivery channel and states the PIN. It then shows or
' strips the remote seed block and the SSP login block, and sets the subject from the title. The
' fills run only when HtmlBody holds text.
Namespace Messages
    Public Class HTMLPinPassLetter

        Inherits AbstractHtmlMessage

#Region " Public Properties "

        Public Property PIN As String

        ''' <summary>
        ''' When true, the letter names the directory password as the PIN, and the PIN property
        ''' itself is not printed.
        ''' </summary>
        Public Property PINisADpassword As Boolean

        ''' <summary>Whether the letter gives the user's remote seed (RemoteSeed) for the token devices.</summary>
        Public Property EnableRemoteSeed As Boolean

        Public Property RemoteSeed As String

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

                ' Email and SMS name the address or number: for example, SMS prints "via SMS/TEXT
                ' to " followed by MobileNumber and a full stop. A DeliveryMethod outside these
                ' three cases makes no call for that marker.
                Select Case Me.DeliveryMethod
                    Case DeliveryMethods.Email
                        SetCommentToValue("<!-- DeliveryMethod -->", [String].Format("via email to {0}.", Me.EmailAddressTo))

                    Case DeliveryMethods.SMS
                        SetCommentToValue("<!-- DeliveryMethod -->", [String].Format("via SMS/TEXT to {0}.", Me.MobileNumber))

                    Case DeliveryMethods.None
                        SetCommentToValue("<!-- DeliveryMethod -->", "via an app on your mobile device.")

                End Select

                ' PINisADpassword takes precedence over PIN. Otherwise a PIN of Nothing or ""
                ' prints "Not Required", because VB's = treats Nothing as equal to "", and any
                ' other PIN is written as given.
                If Me.PINisADpassword Then
                    SetCommentToValue("<!-- PIN -->", "Your Windows Network / Active Directory Password")

                ElseIf Me.PIN = "" Then
                    SetCommentToValue("<!-- PIN -->", "Not Required")

                Else
                    SetCommentToValue("<!-- PIN -->", Me.PIN)

                End If

                If Me.EnableRemoteSeed Then
                    SetCommentToValue("<!-- RemoteSeed -->", Me.RemoteSeed)
                Else
                    RemoveBetweenComments("<!-- ShowRemoteSeedStart -->", "<!-- ShowRemoteSeedEnd -->")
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
