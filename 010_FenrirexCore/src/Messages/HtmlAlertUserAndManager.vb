' Fills an HTML alert template for the affected user and their manager, following the same
' render-then-edit pattern as the administrator alert. The base render call fills HtmlBody; the
' code then substitutes the name, address and self-service link placeholders. Marker sections are
' then selected by Type and by Action, with PasswordNeverExpires refining the must-change case.
' Finally the subject is set from the title and the body returned.
Namespace Messages


    Public Class HtmlAlertUserAndManager
        Inherits AbstractHtmlMessage

        Public Property Type As AbstractHtmlMessage.AlertType
        Public Property Action As AccountAction
        Public Property PasswordNeverExpires As Boolean

        Public Overrides Function RenderHtmlFromTemplate(path As String) As String
            MyBase.RenderHtmlFromTemplate(path)

            If HtmlBody.Length > 0 Then

                ' A null or empty first name falls back to AccountName, so the FirstName
                ' placeholder still gets a value.
                If String.IsNullOrEmpty(FirstName) Then
                    SetCommentToValue("<!-- FirstName -->", Me.AccountName)
                Else
                    SetCommentToValue("<!-- FirstName -->", Me.FirstName)
                End If

                SetCommentToValue("<!-- LastName -->", Me.LastName)
                SetCommentToValue("<!-- EmailAddress -->", Me.EmailAddressTo)
                SetCommentToValue("<!-- SSPURL -->", Me.SSPURL)

                Select Case Type
                    Case AbstractHtmlMessage.AlertType.SharedPassword
                        RemoveBetweenComments("<!-- BreachedPasswordStart -->", "<!-- BreachedPasswordEnd -->")
                        ClearCommentTag("<!-- SharedPasswordStart -->")
                        ClearCommentTag("<!-- SharedPasswordEnd -->")
                    Case AbstractHtmlMessage.AlertType.BreachedPassword
                        RemoveBetweenComments("<!-- SharedPasswordStart -->", "<!-- SharedPasswordEnd -->")
                        ClearCommentTag("<!-- BreachedPasswordStart -->")
                        ClearCommentTag("<!-- BreachedPasswordEnd -->")
                End Select

                ' No branch below handles the ShowSSPLogin markers for None, so they stay in the
                ' body untouched while all three action sections are removed.
                Select Case Action
                    Case AccountAction.None
                        RemoveBetweenComments("<!-- DisableAccountStart -->", "<!-- DisableAccountEnd -->")
                        RemoveBetweenComments("<!-- MustChangeAtNextLogonStart -->", "<!-- MustChangeAtNextLogonEnd -->")
                        RemoveBetweenComments("<!-- PasswordNeverExpiresStart -->", "<!-- PasswordNeverExpiresEnd -->")
                    Case AccountAction.MustChangeAtNextLogon
                        RemoveBetweenComments("<!-- DisableAccountStart -->", "<!-- DisableAccountEnd -->")

                        ' PasswordNeverExpires is consulted only here. For example,
                        ' MustChangeAtNextLogon with the flag True removes the DisableAccount and
                        ' MustChangeAtNextLogon sections and keeps the PasswordNeverExpires text;
                        ' with it False, the must-change text is kept instead.
                        If PasswordNeverExpires Then
                            RemoveBetweenComments("<!-- MustChangeAtNextLogonStart -->", "<!-- MustChangeAtNextLogonEnd -->")
                            ClearCommentTag("<!-- PasswordNeverExpiresStart -->")
                            ClearCommentTag("<!-- PasswordNeverExpiresEnd -->")
                        Else
                            RemoveBetweenComments("<!-- PasswordNeverExpiresStart -->", "<!-- PasswordNeverExpiresEnd -->")
                            ClearCommentTag("<!-- MustChangeAtNextLogonStart -->")
                            ClearCommentTag("<!-- MustChangeAtNextLogonEnd -->")
                        End If
                        ' The self-service login section is shown only for the must-change action;
                        ' DisableAccount removes it, since the account cannot be used to log in
                        ' there.
                        ClearCommentTag("<!-- ShowSSPLoginStart -->")
                        ClearCommentTag("<!-- ShowSSPLoginEnd -->")
                    Case AccountAction.DisableAccount
                        RemoveBetweenComments("<!-- MustChangeAtNextLogonStart -->", "<!-- MustChangeAtNextLogonEnd -->")
                        RemoveBetweenComments("<!-- PasswordNeverExpiresStart -->", "<!-- PasswordNeverExpiresEnd -->")
                        ClearCommentTag("<!-- DisableAccountStart -->")
                        ClearCommentTag("<!-- DisableAccountEnd -->")
                        RemoveBetweenComments("<!-- ShowSSPLoginStart -->", "<!-- ShowSSPLoginEnd -->")
                End Select

            End If

            ' This runs even when the body was empty, so the subject is always set from the title
            ' before returning.
            SetEmailSubjectFromTitle()

            Return HtmlBody

        End Function

    End Class

End Namespace
