' Top node of the snap-in, whose name, actions and property pages depend on the licences the
' licence manager reports when the node is built. For a valid admin, the constructor adds wizard
' actions, each tagged with a string that OnAction switches on. It also enables Properties, which
' is what makes MMC call OnAddPropertyPages. OnAction runs the chosen wizard as a modal dialog. If
' a wizard throws, OnAction shows a message and returns without completing the status. After the
' directory and certificate wizards, it resets the name and refreshes the first child as the
' domains list.
Imports Fenrirex.Core
Imports Microsoft.ManagementConsole
Imports System.Windows.Forms

Public Class FenrirexRootScopeNode

    Inherits ScopeNode

    Friend connection As AbstractConnection

    Public Sub New()

        ' Licences are read once here, so the name and action list reflect only the licences held
        ' at construction.
        Dim l As Licensing.LicenceManager = Singleton.Instance.GetLicenceManager()

        Me.DisplayName = "Fenrirex"

        ' Examples of the name: both licences give "Fenrirex PSM & MFA", MFA only gives "Fenrirex
        ' MFA", and no licence leaves "Fenrirex".
        If l.HasLicence(LicenceProducts.Psm) Then
            Me.DisplayName += " PSM"
        End If

        If l.HasLicence(LicenceProducts.Mfa) Then
            ' This tests whether the PSM suffix was just added. For example, a PSM-only licence
            ' stops at "Fenrirex PSM", and adding MFA turns it into "Fenrirex PSM & MFA".
            If Me.DisplayName.Contains("PSM") Then
                Me.DisplayName += " & MFA"
            Else
                Me.DisplayName += " MFA"
            End If
        End If

        Me.ImageIndex = IconTypes.FenrirexRoot

        If DirectCast(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then

            ' The last argument is the action's Tag, which the Select Case in OnAction matches.
            ' Renaming a tag means changing both places, or the action silently does nothing.
            Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Directory Configuration Wizard", "Start the Fenrirex Directory Configuration Wizard.", IconTypes.DirectoryWizard, "ConfigWizard"))
            Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Server Certificate Configuration Wizard", "Start the Fenrirex Server Certificate Configuration Wizard.", IconTypes.Certificate, "CertificateWizard"))
            Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Licence Configuration Wizard", "Start the Fenrirex Licence Configuration Wizard.", IconTypes.FenrirexFavicon, "LicenceWizard"))

            ' This action is listed only with a PSM licence. OnAction itself checks only the tag,
            ' not the licence.
            If l.HasLicence(LicenceProducts.Psm) Then
                Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("Password Security Management Wizard", "Start the Password Security Management Wizard.", IconTypes.FenrirexAction, "PasswordSecurityManagementWizard"))
            End If

            ' Properties is enabled only for a valid admin, and OnAddPropertyPages repeats that
            ' check before adding any page.
            Me.EnabledStandardVerbs = StandardVerbs.Properties

            If l.HasLicence(LicenceProducts.Mfa) Then
                Me.ActionsPaneItems.Add(New Microsoft.ManagementConsole.Action("YubiKey Configuration Wizard", "Start the YubiKey Configuration Wizard.", IconTypes.YubiKey, "YubiKeyWizard"))
            End If

        End If

    End Sub

    Protected Overrides Sub OnAddPropertyPages(ByVal propertyPageCollection As PropertyPageCollection)

        If DirectCast(Me.SnapIn, FenrirexServerSnapIn).ValidAdmin Then

            Try
                ' Every page receives this same GlobalSettings instance g.
                Dim g As GlobalSettings = Singleton.Instance.GetGlobalSettings()

                ' With an MFA licence, 16 pages are added. Without it, only the eight that are not
                ' MFA-gated are added, from Alerts to Licence.
                If Singleton.Instance.GetLicenceManager().HasLicence(LicenceProducts.Mfa) Then
                    propertyPageCollection.Add(New FenrirexSettingsPropertiesGeneral(g))
                    propertyPageCollection.Add(New FenrirexSettingsPropertiesActiveDirectory(g))
                    propertyPageCollection.Add(New FenrirexSettingsPropertiesRadius(g))
                End If

                propertyPageCollection.Add(New FenrirexSettingsPropertiesAlerts(g))
                propertyPageCollection.Add(New FenrirexSettingsPropertiesRemediation(g))
                propertyPageCollection.Add(New FenrirexSettingsPropertiesSchedule(g))

                If Singleton.Instance.GetLicenceManager().HasLicence(LicenceProducts.Mfa) Then
                    propertyPageCollection.Add(New FenrirexSettingsPropertiesAuthenticatorApp(g))
                    propertyPageCollection.Add(New FenrirexSettingsPropertiesPinGrid(g))
                    propertyPageCollection.Add(New FenrirexSettingsPropertiesPinGridGrid(g))
                    propertyPageCollection.Add(New FenrirexSettingsPropertiesPinPhrase(g))
                    propertyPageCollection.Add(New FenrirexSettingsPropertiesPinPass(g))
                End If

                propertyPageCollection.Add(New FenrirexSettingsPropertiesCertificates(g))
                propertyPageCollection.Add(New FenrirexSettingsPropertiesWebPortal(g))
                propertyPageCollection.Add(New FenrirexSettingsPropertiesSMTPDelivery(g))
                propertyPageCollection.Add(New FenrirexSettingsPropertiesSMSDelivery(g))
                propertyPageCollection.Add(New FenrirexSettingsPropertiesLicence(g))
            Catch ex As Exception
                MsgBox(String.Format("An error occurred opening the required property pages.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Critical, "Setting properties")
            End Try
        End If
    End Sub

    Protected Overrides Sub OnAction(ByVal action As Microsoft.ManagementConsole.Action, ByVal status As AsyncStatus)

        ' The cases match the tags set in the constructor. A tag that matches no case does nothing
        ' and leaves the status untouched.
        Select Case CStr(action.Tag)

            Case "ConfigWizard"

                status.ReportProgress(0, 1, "Running Fenrirex Directory Configuration Wizard...")

                Try

                    Dim l As New DirectoryConfigurationWizard() With {.ApplicationProductName = "Fenrirex Directory Configuration Wizard"}

                    l.ShowDialog()

                Catch ex As Exception
                    MsgBox(String.Format("An error occurred while running the Fenrirex Directory Configuration Wizard.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Critical, "Fenrirex Directory Configuration Wizard")

                    ' Returning here skips the name reset, the domains refresh and
                    ' status.Complete.
                    Return
                End Try

                ' This sets the name back to plain "Fenrirex", dropping any licence suffix the
                ' constructor added.
                Me.DisplayName = "Fenrirex"

                Try
                    ' Children(0) must be a FenrirexDomainsRootScopeNode. If the cast or the
                    ' refresh throws, the empty Catch absorbs it and "Wizard done." is still
                    ' reported.
                    Dim domains As FenrirexDomainsRootScopeNode = Me.Children(0)
                    domains.RefreshDomainsList(status)

                Catch ex As Exception

                End Try

                status.Complete("Wizard done.", True)

            Case "CertificateWizard"

                status.ReportProgress(0, 1, "Running Fenrirex Server Certificate Configuration Wizard...")
                Dim l As CertificateWizard
                Try

                    l = New CertificateWizard() With {.ApplicationProductName = "Fenrirex Server Certificate Configuration Wizard"}

                    l.ShowDialog()

                Catch ex As Exception
                    MsgBox("An error occurred while running the Fenrirex Server Certificate Configuration Wizard." + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Fenrirex Server Certificate Configuration Wizard")

                    Return
                End Try

                Me.DisplayName = "Fenrirex"

                Try
                    Dim domains As FenrirexDomainsRootScopeNode = Me.Children(0)
                    domains.RefreshDomainsList(status)

                Catch ex As Exception

                End Try

                status.Complete("Wizard done.", True)

            Case "LicenceWizard"

                status.ReportProgress(0, 1, "Running Fenrirex Licence Configuration Wizard...")
                Dim l As LicenceWizard

                Try
                    ' The wizard gets the shared licence manager. Unlike the directory and
                    ' certificate cases, no name reset or domains refresh follows, so licence
                    ' changes are not reflected in this node's name or actions.
                    l = New LicenceWizard() With {.LicenceManager = Singleton.Instance.GetLicenceManager(), .EventLogSource = EventLogs.FenrirexMMC}
                    l.ShowDialog()

                Catch ex As Exception
                    ' When there is an inner exception, its message is shown instead of the outer
                    ' one.
                    MsgBox(String.Format("An error occurred while running the Fenrirex Licence Configuration Wizard.{0}{1}", vbCrLf, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)), MsgBoxStyle.Critical, "Fenrirex Licence Configuration Wizard")

                    Return
                End Try

                status.Complete("Wizard done.", True)

            Case "PasswordSecurityManagementWizard"

                status.ReportProgress(0, 1, "Running Password Security Management Wizard...")
                Dim l As PasswordSecurityManagementWizard

                Try
                    l = New PasswordSecurityManagementWizard() With {.ApplicationProductName = "Password Security Management Wizard"}

                    l.ShowDialog()
                Catch ex As Exception
                    MsgBox(String.Format("An error occurred while running the Password Security Management Wizard.{0}{1}", vbCrLf, ex.Message), MsgBoxStyle.Critical, "Password Security Management Wizard")

                    Return
                End Try

                status.Complete("Wizard done.", True)

            Case "YubiKeyWizard"

                status.ReportProgress(0, 1, "Running YubiKey Configuration Wizard...")
                Dim l As YubiKeyWizard
                Try
                    l = New YubiKeyWizard() With {.ApplicationProductName = "YubiKey Configuration Wizard"}

                    l.ShowDialog()
                Catch ex As Exception
                    ' As in the licence case, the inner exception's message is preferred when
                    ' present.
                    MsgBox(String.Format("An error occurred while running the YubiKey Configuration Wizard.{0}{1}", vbCrLf, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message)), MsgBoxStyle.Critical, "YubiKey Configuration Wizard")

                    Return
                End Try

                status.Complete("Wizard done.", True)

        End Select

    End Sub

End Class
