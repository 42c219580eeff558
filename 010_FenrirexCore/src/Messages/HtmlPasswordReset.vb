' Builds the password-reset email. After the base render it fills only the first name, falling
' back to AccountName when empty, and the Code marker. It then sets the subject from the title,
' even when HtmlBody is empty.
Namespace Messages
    Public Class HtmlPasswordReset
        Inherits AbstractHtmlMessage

        Public Property Code As String

        Public Overrides Function RenderHtmlFromTemplate() As String

            MyBase.RenderHtmlFromTemplate()

            If Me.HtmlBody.Length > 0 Then

                If String.IsNullOrEmpty(Me.FirstName) Then
                    SetCommentToValue("<!-- FirstName -->", Me.AccountName)
                Else
                    SetCommentToValue("<!-- FirstName -->", Me.FirstName)
                End If

                SetCommentToValue("<!-- Code -->", Me.Code)

            End If

            Me.SetEmailSubjectFromTitle()

            Return Me.HtmlBody

        End Function

    End Class
End Namespace
