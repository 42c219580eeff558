' Builds the HTML letter for a push-based user. After the base render it fills the common account,
' date, name and email markers and strips the biometrics block unless RequireBiometricSeed is set.
' It then settles the SSP login block by SSPURL and sets the subject from the title.
Namespace Messages
    Public Class HTMLPushLetter

        Inherits AbstractHtmlMessage

#Region " Public Properties "

        Public Property RequireBiometricSeed As Boolean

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

                ' Only the false case acts; when the flag is true, no call touches the biometrics
                ' block.
                If RequireBiometricSeed = False Then
                    RemoveBetweenComments("<!-- ShowRequireBiometricsStart -->", "<!-- ShowRequireBiometricsEnd -->")
                End If

                If String.IsNullOrEmpty(Me.SSPURL) Then
                    RemoveBetweenComments("<!-- ShowSSPLoginStart -->", "<!-- ShowSSPLoginEnd -->")
                Else
                    SetCommentToValue("<!-- SSPURL -->", Me.SSPURL)
                End If

            End If

            ' Runs outside the HtmlBody check, so the subject is set even when the body is empty.
            Me.SetEmailSubjectFromTitle()

            Return Me.HtmlBody

        End Function

#End Region

    End Class
End Namespace
