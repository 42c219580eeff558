' Builds one alert email from a single template that covers five alert kinds and three account
' actions. After the base render it fills the name and email markers. For each of the five listed
' Type values, the Type select keeps one alert section, clearing its start and end tags and
' filling its values, and removes the other four. The Action select then does the same for the
' disable, must-change-password, must-change-MFA and password-never-expires sections. Finally the
' SSP login block is settled by SSPURL and the subject is set from the title. Unlike the other
' letters, it fills no AccountName, Realm, UPN or Date marker.
Namespace Messages
    Public Class HtmlAlertUserAndManagerBreachSharedExpiringDormant
        Inherits AbstractHtmlMessage

        ''' <summary>
        ''' Picks which alert section survives. A value outside the five cases below removes no
        ''' section blocks and sets no Type marker.
        ''' </summary>
        Public Property Type As AlertManager.AlertType
        Public Property Action As AccountAction
        ''' <summary>
        ''' Read only when Action is MustChangeAtNextLogon and Type is not DormantMfa. It chooses
        ''' between the password-never-expires and must-change-password sections.
        ''' </summary>
        Public Property PasswordNeverExpires As Boolean
        ''' <summary>
        ''' Read only for ExpiringPassword. For example, 14 prints "14" and an expiry date 14 days
        ''' after the current local time.
        ''' </summary>
        Public Property DaysToExpire As Integer
        ''' <summary>
        ''' Read only in the DormantAd and DormantMfa cases, where it is printed as a plain integer.
        ''' </summary>
        Public Property DormantDays As Integer

        Public Overrides Function RenderHtmlFromTemplate() As String

            ' Its return value is discarded; every step below reads HtmlBody, so this call must
            ' come first.
            MyBase.RenderHtmlFromTemplate()

            If Me.HtmlBody.Length > 0 Then

                ' An empty or missing FirstName falls back to AccountName.
                If String.IsNullOrEmpty(Me.FirstName) Then
                    SetCommentToValue("<!-- FirstName -->", Me.AccountName)
                Else
                    SetCommentToValue("<!-- FirstName -->", Me.FirstName)
                End If

                SetCommentToValue("<!-- LastName -->", Me.LastName)
                SetCommentToValue("<!-- EmailAddress -->", Me.EmailAddressTo)

                ' Each case removes the four other section blocks and calls ClearCommentTag on its
                ' own start and end tags, so only that section's content is left among the five.
                Select Case Me.Type
                    Case AlertManager.AlertType.SharedPassword
                        RemoveBetweenComments("<!-- BreachedPasswordStart -->", "<!-- BreachedPasswordEnd -->")
                        RemoveBetweenComments("<!-- ExpiringPasswordStart -->", "<!-- ExpiringPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantAdAccountStart -->", "<!-- DormantAdAccountEnd -->")
                        RemoveBetweenComments("<!-- DormantMfaAccountStart -->", "<!-- DormantMfaAccountEnd -->")

                        ClearCommentTag("<!-- SharedPasswordStart -->")
                        ClearCommentTag("<!-- SharedPasswordEnd -->")

                        SetCommentToValue("<!-- Type -->", "Password Security Alert")


                    Case AlertManager.AlertType.BreachedPassword
                        RemoveBetweenComments("<!-- SharedPasswordStart -->", "<!-- SharedPasswordEnd -->")
                        RemoveBetweenComments("<!-- ExpiringPasswordStart -->", "<!-- ExpiringPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantAdAccountStart -->", "<!-- DormantAdAccountEnd -->")
                        RemoveBetweenComments("<!-- DormantMfaAccountStart -->", "<!-- DormantMfaAccountEnd -->")

                        ClearCommentTag("<!-- BreachedPasswordStart -->")
                        ClearCommentTag("<!-- BreachedPasswordEnd -->")

                        SetCommentToValue("<!-- Type -->", "Password Breach Alert")


                    Case AlertManager.AlertType.ExpiringPassword
                        RemoveBetweenComments("<!-- BreachedPasswordStart -->", "<!-- BreachedPasswordEnd -->")
                        RemoveBetweenComments("<!-- SharedPasswordStart -->", "<!-- SharedPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantAdAccountStart -->", "<!-- DormantAdAccountEnd -->")
                        RemoveBetweenComments("<!-- DormantMfaAccountStart -->", "<!-- DormantMfaAccountEnd -->")

                        ClearCommentTag("<!-- ExpiringPasswordStart -->")
                        ClearCommentTag("<!-- ExpiringPasswordEnd -->")

                        SetCommentToValue("<!-- DaysToExpire -->", DaysToExpire.ToString())
                        ' The date is computed at render time from DateTime.Now and printed with
                        ' ToShortDateString, so its format follows the current culture.
                        SetCommentToValue("<!-- ExpireDate -->", DateTime.Now.AddDays(DaysToExpire).ToShortDateString())
                        SetCommentToValue("<!-- Type -->", "Password Expiry Notification")


                    Case AlertManager.AlertType.DormantAd
                        RemoveBetweenComments("<!-- BreachedPasswordStart -->", "<!-- BreachedPasswordEnd -->")
                        RemoveBetweenComments("<!-- SharedPasswordStart -->", "<!-- SharedPasswordEnd -->")
                        RemoveBetweenComments("<!-- ExpiringPasswordStart -->", "<!-- ExpiringPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantMfaAccountStart -->", "<!-- DormantMfaAccountEnd -->")

                        ClearCommentTag("<!-- DormantAdAccountStart -->")
                        ClearCommentTag("<!-- DormantAdAccountEnd -->")

                        SetCommentToValue("<!-- DormantDays -->", DormantDays.ToString())
                        SetCommentToValue("<!-- Type -->", "Dormant AD Account Alert")


                    Case AlertManager.AlertType.DormantMfa
                        RemoveBetweenComments("<!-- BreachedPasswordStart -->", "<!-- BreachedPasswordEnd -->")
                        RemoveBetweenComments("<!-- SharedPasswordStart -->", "<!-- SharedPasswordEnd -->")
                        RemoveBetweenComments("<!-- ExpiringPasswordStart -->", "<!-- ExpiringPasswordEnd -->")
                        RemoveBetweenComments("<!-- DormantAdAccountStart -->", "<!-- DormantAdAccountEnd -->")

                        ClearCommentTag("<!-- DormantMfaAccountStart -->")
                        ClearCommentTag("<!-- DormantMfaAccountEnd -->")

                        SetCommentToValue("<!-- DormantDays -->", DormantDays.ToString())
                        SetCommentToValue("<!-- Type -->", "Dormant MFA Account Alert")

                End Select


                ' Action decides which of the four action sections stay; None removes all four.
                Select Case Me.Action
                    Case AccountAction.None
                        RemoveBetweenComments("<!-- DisableAccountStart -->", "<!-- DisableAccountEnd -->")
                        RemoveBetweenComments("<!-- MustChangePasswordAtNextLogonStart -->", "<!-- MustChangePasswordAtNextLogonEnd -->")
                        RemoveBetweenComments("<!-- MustChangeMfaAtNextLogonStart -->", "<!-- MustChangeMfaAtNextLogonEnd -->")
                        RemoveBetweenComments("<!-- PasswordNeverExpiresStart -->", "<!-- PasswordNeverExpiresEnd -->")

                        ClearCommentTag("<!-- ShowSSPLoginStart -->")
                        ClearCommentTag("<!-- ShowSSPLoginEnd -->")

                    Case AccountAction.MustChangeAtNextLogon
                        RemoveBetweenComments("<!-- DisableAccountStart -->", "<!-- DisableAccountEnd -->")

                        ' For DormantMfa only the MFA-change section is kept. Every other Type
                        ' keeps one password section, chosen by PasswordNeverExpires.
                        If Me.Type = AlertManager.AlertType.DormantMfa Then
                            RemoveBetweenComments("<!-- MustChangePasswordAtNextLogonStart -->", "<!-- MustChangePasswordAtNextLogonEnd -->")
                            RemoveBetweenComments("<!-- PasswordNeverExpiresStart -->", "<!-- PasswordNeverExpiresEnd -->")

                            ClearCommentTag("<!-- MustChangeMfaAtNextLogonStart -->")
                            ClearCommentTag("<!-- MustChangeMfaAtNextLogonEnd -->")

                        Else
                            RemoveBetweenComments("<!-- MustChangeMfaAtNextLogonStart -->", "<!-- MustChangeMfaAtNextLogonEnd -->")

                            ' If the password never expires, the must-change-password section is
                            ' removed and the never-expires section is kept; otherwise the
                            ' reverse.
                            If Me.PasswordNeverExpires Then
                                RemoveBetweenComments("<!-- MustChangePasswordAtNextLogonStart -->", "<!-- MustChangePasswordAtNextLogonEnd -->")

                                ClearCommentTag("<!-- PasswordNeverExpiresStart -->")
                                ClearCommentTag("<!-- PasswordNeverExpiresEnd -->")

                            Else
                                RemoveBetweenComments("<!-- PasswordNeverExpiresStart -->", "<!-- PasswordNeverExpiresEnd -->")

                                ClearCommentTag("<!-- MustChangePasswordAtNextLogonStart -->")
                                ClearCommentTag("<!-- MustChangePasswordAtNextLogonEnd -->")

                            End If

                        End If

                        ' Both None and MustChangeAtNextLogon clear the SSP login tags here;
                        ' whether the block then stays still depends on the SSPURL check below.
                        ClearCommentTag("<!-- ShowSSPLoginStart -->")
                        ClearCommentTag("<!-- ShowSSPLoginEnd -->")

                    ' Disabling keeps only the disable section and passes the SSP login block to
                    ' RemoveBetweenComments regardless of SSPURL.
                    Case AccountAction.DisableAccount
                        RemoveBetweenComments("<!-- MustChangePasswordAtNextLogonStart -->", "<!-- MustChangePasswordAtNextLogonEnd -->")
                        RemoveBetweenComments("<!-- MustChangeMfaAtNextLogonStart -->", "<!-- MustChangeMfaAtNextLogonEnd -->")
                        RemoveBetweenComments("<!-- PasswordNeverExpiresStart -->", "<!-- PasswordNeverExpiresEnd -->")

                        ClearCommentTag("<!-- DisableAccountStart -->")
                        ClearCommentTag("<!-- DisableAccountEnd -->")

                        RemoveBetweenComments("<!-- ShowSSPLoginStart -->", "<!-- ShowSSPLoginEnd -->")

                End Select


                ' Runs after the Action select, so it acts on the tags that select left. With an
                ' empty SSPURL it asks for the block's removal; otherwise it fills the URL marker.
                If String.IsNullOrEmpty(Me.SSPURL) Then
                    RemoveBetweenComments("<!-- ShowSSPLoginStart -->", "<!-- ShowSSPLoginEnd -->")
                Else
                    SetCommentToValue("<!-- SSPURL -->", Me.SSPURL)
                End If

            End If


            ' Called outside the HtmlBody check, so the subject is set even for an empty body.
            Me.SetEmailSubjectFromTitle()

            Return Me.HtmlBody

        End Function

    End Class
End Namespace
