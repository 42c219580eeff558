' Fills an HTML alert template for an administrator by overriding RenderHtmlFromTemplate. After
' the base render call puts the body in HtmlBody, the code fills placeholder comments with the
' recipient address, domain name and account list. It then keeps or cuts paired Start/End marker
' sections according to Type and Action. Those properties are only read during rendering, so they
' must be set before it. The subject is then taken from the title, and HtmlBody is returned.
Namespace Messages

    Public Class HtmlAlertAdministrator
        Inherits AbstractHtmlMessage

        Public Property AccountDetails As List(Of String)
        Public Property Type As AbstractHtmlMessage.AlertType
        Public Property Action As AccountAction
        Public Property DomainName As String

        Public Overrides Function RenderHtmlFromTemplate(path As String) As String
            MyBase.RenderHtmlFromTemplate(path)

            ' When the rendered body is empty, all substitution is skipped, but the subject is
            ' still set and the empty body is returned.
            If HtmlBody.Length > 0 Then

                SetCommentToValue("<!-- EmailAddress -->", Me.EmailAddressTo)
                SetCommentToValue("<!-- DomainName -->", Me.DomainName)

                ' Exactly one alert section survives for the two known types; any other Type value
                ' matches no case and leaves both marker pairs in the body.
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

                Select Case Action
                    Case AccountAction.MustChangeAtNextLogon
                        RemoveBetweenComments("<!-- DisableAccountStart -->", "<!-- DisableAccountEnd -->")
                        ClearCommentTag("<!-- MustChangeAtNextLogonStart -->")
                        ClearCommentTag("<!-- MustChangeAtNextLogonEnd -->")

                    Case AccountAction.DisableAccount
                        RemoveBetweenComments("<!-- MustChangeAtNextLogonStart -->", "<!-- MustChangeAtNextLogonEnd -->")
                        ClearCommentTag("<!-- DisableAccountStart -->")
                        ClearCommentTag("<!-- DisableAccountEnd -->")

                    ' With no action, both action sections are removed and no action marker is
                    ' cleared, so neither instruction appears.
                    Case AccountAction.None
                        RemoveBetweenComments("<!-- DisableAccountStart -->", "<!-- DisableAccountEnd -->")
                        RemoveBetweenComments("<!-- MustChangeAtNextLogonStart -->", "<!-- MustChangeAtNextLogonEnd -->")
                End Select

                ' Replace swaps every occurrence of the placeholder for the bullet-point markup
                ' built from AccountDetails.
                HtmlBody = Replace(HtmlBody, "<!-- AccountDetails -->", ToHtmlBulletPoint(Me.AccountDetails))

            End If

            SetEmailSubjectFromTitle()

            Return HtmlBody

        End Function

    End Class

End Namespace
