' Hosts an MMC snap-in whose constructor prepares the environment and then builds the scope tree
' the console shows for a directory database. Construction runs in a fixed order: it registers
' event log sources, loads the icon lists, decides whether the directory configuration wizard must
' run, reloads the global settings and checks administrator rights. It then checks licences, warns
' about licence terms, and offers certificate and password-hash wizards before it creates the root
' scope node and its children. Several failures end the constructor early with Exit Sub, leaving
' RootNode unset. The global settings and licence manager from the shared Singleton instance
' decide which wizards run and which child nodes appear.
Imports Fenrirex.Core
Imports Fenrirex.Core.GlobalSettings
Imports Microsoft.ManagementConsole
Imports Microsoft.Win32
Imports System.Reflection
Imports System.IO
Imports System.Xml
Imports System.Globalization
''' <summary>
''' The SnapInSettings attribute gives MMC the snap-in's identifying GUID, plus the name,
''' description and vendor shown when the snap-in is added to a console.
''' </summary>
<SnapInSettings("{88EFC5F3-89E7-4f03-9C53-A4BDBE009704}", DisplayName:="Fenrirex Management Console", Description:="Fenrirex Management Console allows management of users, domains, credentials and tokens within the directory database.", Vendor:="Fenrirex")>
Public Class FenrirexServerSnapIn
   Inherits SnapIn

    ''' <summary>
    ''' Set True only in the constructor, when the current user holds the administrators role;
    ''' otherwise it keeps its default of False.
    ''' </summary>
    Public ValidAdmin As Boolean

    ''' <summary>
    ''' Returns the text of the first node in the list, or an empty string when the list is empty or
    ''' that text has zero length, so a first node holding "abc" gives "abc" and an empty list gives
    ''' "". With booDate set, the text is returned only if Date.Parse accepts it under en-GB
    ''' day-month ordering; an empty list or a parse failure instead returns the date from
    ''' CDate("01-01-01"), implicitly converted to the String return type.
    ''' </summary>
    Private Shared Function ValidNodeData(objXMLNode As XmlNodeList, Optional booDate As Boolean = False) As String
        If booDate Then
            If objXMLNode.Count = 0 Then
                Return CDate("01-01-01")
            Else
                Try
                    ' The True argument lets user overrides of the en-GB culture apply; the parse
                    ' result is discarded, so the call serves only as a validity test that throws
                    ' into the Catch on bad text.
                    Dim dateProvider As CultureInfo = New CultureInfo("en-GB", True)
                    Date.Parse(objXMLNode(0).InnerText.ToString(), dateProvider)
                    dateProvider = Nothing
                    Return objXMLNode(0).InnerText.ToString()
                Catch ex As Exception
                    Return CDate("01-01-01")
                End Try
            End If
        Else
            If objXMLNode.Count > 0 Then
                If Len(objXMLNode(0).InnerText.ToString()) > 0 Then
                    Return objXMLNode(0).InnerText.ToString()
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End If
    End Function

   Public Sub New()
      Calendar.SetGregorianCalendar(Nothing)
      Calendar.SetGregorianCalendarUI(Nothing)
      ' Each source is created under the Application log only if it does not exist yet. Creating a
      ' source normally needs administrative rights, and because one Try wraps all nine checks,
      ' the first failure skips the remaining sources and is ignored, so construction still
      ' continues.
      Try
         If EventLog.SourceExists(EventLogs.FenrirexAD) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexAD, "Application")
         End If
         If EventLog.SourceExists(EventLogs.FenrirexCore) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
         End If
         If EventLog.SourceExists(EventLogs.FenrirexMMC) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexMMC, "Application")
         End If
         If EventLog.SourceExists(EventLogs.FenrirexSSP) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexSSP, "Application")
         End If
         If EventLog.SourceExists(EventLogs.FenrirexWebServiceAPI) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexWebServiceAPI, "Application")
         End If
         If EventLog.SourceExists(EventLogs.FenrirexWMP) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexWMP, "Application")
         End If
         If EventLog.SourceExists(EventLogs.FenrirexRADIUS) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexRADIUS, "Application")
         End If
         If EventLog.SourceExists(EventLogs.FenrirexServerService) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexServerService, "Application")
         End If
         If EventLog.SourceExists(EventLogs.FenrirexPasswordSecurity) = False Then
            EventLog.CreateEventSource(EventLogs.FenrirexPasswordSecurity, "Application")
         End If
      Catch ex As Exception
      End Try
      ' Icons are loaded here, before any of the early exits below, so the image lists are filled
      ' even when construction stops at a wizard or an error.
      LoadIcons()

        ' Starts False; the checks below set it True when the directory needs configuring, and the
        ' registry override is consulted only if none of them did.
        Dim blnRunConfigWizard As Boolean = False

        Dim objGlobal As Fenrirex.Core.GlobalSettings = Nothing
        Try
            ' The wizard is forced when the directory is not configured, when its protected
            ' settings did not load, when SchemaVersion is below 8 (7 forces it, 8 does not), or
            ' when no server certificate is stored.
            If Singleton.Instance().Connection.DirectoryConfigured() Then
                objGlobal = Singleton.Instance().GetGlobalSettings()
                If objGlobal.LoadedProtected Then
                    If objGlobal.SchemaVersion < 8 Then
                        blnRunConfigWizard = True
                    ElseIf String.IsNullOrEmpty(objGlobal.FenrirexServerCertificate) Then
                        'Fenrirex Server Certificate is incorrectly configured in the directory so force the directory configuration wizard to run.
                        blnRunConfigWizard = True
                    End If
                Else
                    'Fenrirex Server Certificate is incorrectly configured in the directory so force the directory configuration wizard to run.
                    blnRunConfigWizard = True
                End If
            Else
                blnRunConfigWizard = True
            End If
        Catch exCryptoUnexpectedEx As System.Security.Cryptography.CryptographicUnexpectedOperationException
            MsgBox(exCryptoUnexpectedEx.Message, MsgBoxStyle.Critical, "Directory Certificate Error")
            ' vbDefaultButton2 makes No the default button, so pressing Enter exits instead of
            ' reconfiguring the directory.
            If MsgBox(String.Format("If the certificate private key has been lost then the encrypted data in the directory cannot be recovered.{0}Would you like to reconfigure the directory?{1}{2}", vbNewLine, vbNewLine, vbNewLine) +
                    String.Format("***********************************************************{0}", vbNewLine) +
                    String.Format("Warning: If you reconfigure the directory then all exiting{0}", vbNewLine) +
                    String.Format("user accounts must be re-provisioned!{0}", vbNewLine) +
                    String.Format("***********************************************************{0}{1}", vbNewLine, vbNewLine) +
                    String.Format("Click Yes to run the Directory Configuration Wizard, or click No to exit.{0}", vbNewLine), vbQuestion Or vbYesNo Or vbDefaultButton2, "Directory Certificate Error") = MsgBoxResult.Yes Then
                blnRunConfigWizard = True
            Else
                Exit Sub
            End If
        Catch exCryptoEx As System.Security.Cryptography.CryptographicException
            MsgBox(exCryptoEx.Message, MsgBoxStyle.Critical, "Directory Certificate Error")
            If MsgBox(String.Format("Would you like to reconfigure the directory?{0}{1}", vbNewLine, vbNewLine) +
                    String.Format("***********************************************************{0}", vbNewLine) +
                    String.Format("Note: It may be possible to recover exiting user accounts{0}", vbNewLine) +
                    String.Format("using cryptokey.bak. Contact support@vendor.example.{0}", vbNewLine) +
                    String.Format("***********************************************************{0}{1}", vbNewLine, vbNewLine) +
                    String.Format("Click Yes to run the Directory Configuration Wizard, or click No to exit.{0}", vbNewLine), vbQuestion Or vbYesNo Or vbDefaultButton2, "Directory Certificate Error") = MsgBoxResult.Yes Then
                blnRunConfigWizard = True
            Else
                Exit Sub
            End If
        Catch loadDirEx As ApplicationException
            MsgBox(loadDirEx.Message, MsgBoxStyle.Critical, "Critical Directory Load Error")
            Exit Sub
        Catch ex As Exception
            blnRunConfigWizard = True
        End Try

        ' The registry value can force the wizard even when every directory check passed; it is
        ' read only when no check has already required the wizard.
        If blnRunConfigWizard = False Then
            Dim objReg As New Registry
            blnRunConfigWizard = objReg.GetValue("RunDirectoryConfigurationWizardOnStartup", Microsoft.Win32.RegistryValueKind.DWord, Nothing)
        End If
        ' If the wizard throws, or closes without FinishedWizard being set, construction stops
        ' here with RootNode unset.
        If blnRunConfigWizard Then
            Dim oWizard As Fenrirex.MMC.DirectoryConfigurationWizard
            Try
                oWizard = New Fenrirex.MMC.DirectoryConfigurationWizard
                oWizard.ApplicationProductName = "Fenrirex Directory Configuration Wizard"
                oWizard.ShowDialog()
            Catch ex As Exception
                MsgBox(String.Format("An error occurred while running the Fenrirex Directory Configuration Wizard.{0}{1}", vbNewLine, If(ex.InnerException, ex).Message), vbCritical, "Fenrirex Directory Configuration Wizard")
                Exit Sub
            End Try
            If oWizard.FinishedWizard = False Then Exit Sub
        End If

        ' Settings are fetched again after any wizard run. objGlobal is still Nothing at this
        ' point if the directory was unconfigured or the first fetch threw, and every later step
        ' reads this fresh copy. A failure here ends construction.
        Try
            objGlobal = Singleton.Instance().GetGlobalSettings()
        Catch
            Exit Sub
        End Try

        ' A user outside the administrators role is told so, but construction continues and the
        ' tree is still built; only ValidAdmin stays False.
        If Singleton.Instance().Connection.CurrentContextHasRoleRights(Roles.Administrators) Then
            ValidAdmin = True
        Else
            MsgBox(String.Format("Unable to fully load the Fenrirex MMC.{0}{1}The user account {2} is not a member of the Fenrirex Administrators group.", vbNewLine, vbNewLine, System.Security.Principal.WindowsIdentity.GetCurrent().Name), vbCritical, "Fenrirex MMC - Access is Denied")
        End If

        ' This one licence manager is passed to the licence wizard and then queried for every
        ' licence decision below, so changes the wizard makes are seen by the later checks.
        Dim objLicenceManager As Fenrirex.Core.Licensing.LicenceManager = Singleton.Instance().GetLicenceManager
        Dim blnRunLicenceWizard As Boolean
        ' The licence wizard runs when neither product licence is installed, or when an installed
        ' licence's product name contains the text tested below, whatever the state of the other
        ' licence.
        If (objLicenceManager.HasLicence(LicenceProducts.Mfa) = False) AndAlso (objLicenceManager.HasLicence(LicenceProducts.Psm) = False) Then
            blnRunLicenceWizard = True
        Else
            If objLicenceManager.HasLicence(LicenceProducts.Mfa) Then
                If objLicenceManager.GetLicenceDetails(LicenceProducts.Mfa).ProductName.Contains("Fenrirex Authentication Server") Then
                    blnRunLicenceWizard = True
                End If
            End If
            If objLicenceManager.HasLicence(LicenceProducts.Psm) Then
                If objLicenceManager.GetLicenceDetails(LicenceProducts.Psm).ProductName.Contains("Fenrirex Password Policy Agent") Then
                    blnRunLicenceWizard = True
                End If
            End If
        End If
        If blnRunLicenceWizard Then
            Dim oWizard As Fenrirex.MMC.LicenceWizard
            Try
                oWizard = New Fenrirex.MMC.LicenceWizard
                oWizard.EventLogSource = EventLogs.FenrirexMMC
                oWizard.LicenceManager = objLicenceManager
                oWizard.ShowDialog()
                ' The settings object is reset after the wizard closes, before its certificate and
                ' domain list are read further down.
                objGlobal.Reset()
            Catch ex As Exception
                MsgBox(String.Format("An error occurred while running the Fenrirex Licence Configuration Wizard.{0}{1}", vbNewLine, If(ex.InnerException, ex).Message), vbCritical, "Fenrirex Licence Configuration Wizard")
                Exit Sub
            End Try
        End If

        ' For each installed licence, expiry is tested before the warning period, so an expired
        ' licence shows only the error. The activation and usage-report warnings fire when fewer
        ' than 14 days remain: 13 days left shows a message, 14 shows none. The 30 and 60 in the
        ' messages are fixed text, not values read from the licence.
        Try
            If objLicenceManager.HasLicence(LicenceProducts.Mfa) Then
                Dim objLicence As Fenrirex.Core.Licensing.LicenceDetails = objLicenceManager.GetLicenceDetails(LicenceProducts.Mfa)
                If objLicence.HasExpired Then
                    MsgBox(String.Format("The installed licence for {0} has expired.", objLicence.ProductName), vbCritical, "Licence Error")
                ElseIf objLicence.InLicenceTtlWarningPeriod Then
                    MsgBox(String.Format("The installed licence for {0} will expire in {1} days.", objLicence.ProductName, objLicence.LicenceTTLinDays), vbExclamation, "Licence Warning")
                End If
                ' Activation grace messages appear only when the activation code for the product
                ' does not verify; a verified code skips them entirely.
                If objLicenceManager.VerifyActivationCode(LicenceProducts.Mfa) = False Then
                    If objLicence.ActivationGracePeriodExpired Then
                        MsgBox(String.Format("The {0} day grace period for activating the {1} licence has expired.", 30, objLicence.ProductName), vbCritical, "Licence Error")
                    ElseIf objLicence.ActivationGracePeriodDaysRemaining < 14 Then
                        MsgBox(String.Format("The {0} day grace period for activating the {1} licence will expire in {2} days.", 30, objLicence.ProductName, objLicence.ActivationGracePeriodDaysRemaining), vbExclamation, "Licence Warning")
                    End If
                End If
                If objLicence.LastUpdateGracePeriodExpired Then
                    MsgBox(String.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex for has expired.", 60, objLicence.ProductName), vbCritical, "Licence Error")
                ElseIf objLicence.LastUpdateGracePeriodDaysRemaining < 14 Then
                    MsgBox(String.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex will expire in {2} days.", 60, objLicence.ProductName, objLicence.LastUpdateGracePeriodDaysRemaining), vbExclamation, "Licence Warning")
                End If
            End If
            ' The Psm block runs the same sequence of checks and thresholds as the Mfa block,
            ' against the Psm licence details.
            If objLicenceManager.HasLicence(LicenceProducts.Psm) Then
                Dim objLicence As Fenrirex.Core.Licensing.LicenceDetails = objLicenceManager.GetLicenceDetails(LicenceProducts.Psm)
                If objLicence.HasExpired Then
                    MsgBox(String.Format("The installed licence for {0} has expired.", objLicence.ProductName), vbCritical, "Licence Error")
                ElseIf objLicence.InLicenceTtlWarningPeriod Then
                    MsgBox(String.Format("The installed licence for {0} will expire in {1} days.", objLicence.ProductName, objLicence.LicenceTTLinDays), vbExclamation, "Licence Warning")
                End If
                If objLicenceManager.VerifyActivationCode(LicenceProducts.Psm) = False Then
                    If objLicence.ActivationGracePeriodExpired Then
                        MsgBox(String.Format("The {0} day grace period for activating the {1} licence has expired.", 30, objLicence.ProductName), vbCritical, "Licence Error")
                    ElseIf objLicence.ActivationGracePeriodDaysRemaining < 14 Then
                        MsgBox(String.Format("The {0} day grace period for activating the {1} licence will expire in {2} days.", 30, objLicence.ProductName, objLicence.ActivationGracePeriodDaysRemaining), vbCritical, "Licence Error")
                    End If
                End If
                If objLicence.LastUpdateGracePeriodExpired Then
                    MsgBox(String.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex for has expired.", 60, objLicence.ProductName), vbCritical, "Licence Error")
                ElseIf objLicence.LastUpdateGracePeriodDaysRemaining < 14 Then
                    MsgBox(String.Format("The {0} day grace period for reporting {1} licence usage information to Fenrirex will expire in {2} days.", 60, objLicence.ProductName, objLicence.LastUpdateGracePeriodDaysRemaining), vbExclamation, "Licence Warning")
                End If
            End If
        Catch exLicence As Exception
            MsgBox("An error occurred while checking Licence expiry information." & vbNewLine &
                    exLicence.InnerException.Message, vbExclamation, "Licence Warning")
        End Try

        ' The certificate wizard is offered when no server certificate is stored; unlike the
        ' directory and licence wizards, an error here is only reported and construction carries
        ' on.
        If String.IsNullOrEmpty(objGlobal.FenrirexServerCertificate) Then
            Dim oWizard As Fenrirex.MMC.CertificateWizard

            Try
                oWizard = New Fenrirex.MMC.CertificateWizard
                oWizard.ApplicationProductName = "Fenrirex Server Certificate Configuration Wizard"
                oWizard.ShowDialog()
                objGlobal.Reset()
            Catch ex As Exception
                MsgBox(String.Format("An error occurred while running the Fenrirex Server Certificate Configuration Wizard.{0}{1}", vbNewLine, If(ex.InnerException, ex).Message), vbCritical, "Fenrirex Server Certificate Configuration Wizard")
            End Try
        End If

        ' Stays False when no Psm licence is installed or PsmEnabledDomains is empty. Each
        ' domain's hash database is opened, loaded and disposed in turn, and the loop stops at the
        ' first one that loaded but is not the latest version. For domains A and B where A is
        ' current and B is older, A sets False, then B sets True and the loop exits. A database
        ' that fails to load counts as needing no upgrade.
        Dim blnPasswordSecurityUpgradeAvailable As Boolean
        If objLicenceManager.HasLicence(LicenceProducts.Psm) Then
            For Each strDomainDNS As String In objGlobal.PsmEnabledDomains
                Using objHashDatabase As New HashDatabase(strDomainDNS, objGlobal, Singleton.Instance().GetDomainControllerManager, Singleton.Instance().GetLogfile("HashDatabaseVersionCheck", False))
                    objHashDatabase.Load()
                    blnPasswordSecurityUpgradeAvailable = objHashDatabase.Loaded AndAlso (Not objHashDatabase.IsLatestVersion)
                End Using
                If blnPasswordSecurityUpgradeAvailable Then
                    Exit For
                End If
            Next
        End If
        ' The password security wizard runs at most once, however many domains qualified, and an
        ' error in it is reported without stopping construction.
        If blnPasswordSecurityUpgradeAvailable Then
            Dim oWizard As PasswordSecurityManagementWizard
            Try
                oWizard = New PasswordSecurityManagementWizard
                oWizard.ApplicationProductName = "Password Security Management Wizard"
                oWizard.ShowDialog()
            Catch ex As Exception
                MsgBox(String.Format("An error occurred while running the Password Security Management Wizard.{0}{1}", vbNewLine, If(ex.InnerException, ex).Message), vbCritical, "Password Security Management Wizard")
            End Try
        End If

        ' The certificate is re-tested after the optional certificate wizard; if it is still
        ' empty, the user is warned but the tree is built anyway.
        If String.IsNullOrEmpty(objGlobal.FenrirexServerCertificate) Then
            MsgBox("An Fenrirex Server Certificate has not been configured. Fenrirex Server data cannot be stored until a certificate has been configured.", vbExclamation, "Certificate Warning")
        End If

        ' The root node always gets a single list view as its default view; each child node below
        ' follows the same pattern, with one list view description at index 0.
        Dim ROOTlv As New MmcListViewDescription
        With ROOTlv
            .DisplayName = "Fenrirex"
            .ViewType = GetType(FenrirexRootListView)
            .Options = MmcListViewOptions.None
        End With
        ' RootNode is assigned only here, at the end of a successful run, so every earlier Exit
        ' Sub leaves the snap-in without a root scope node.
        RootNode = New FenrirexRootScopeNode()
        With RootNode
            .ViewDescriptions.Add(ROOTlv)
            .ViewDescriptions.DefaultIndex = 0
        End With

        ' Domains appears when either licence is installed, Realms only with the Mfa licence, and
        ' Roles always; they are added to RootNode in that order.
        If objLicenceManager.HasLicence(LicenceProducts.Mfa) Or objLicenceManager.HasLicence(LicenceProducts.Psm) Then
            Dim lvd2 As New MmcListViewDescription
            With lvd2
                .DisplayName = "Domains"
                .ViewType = GetType(FenrirexDomainsListView)
                .Options = MmcListViewOptions.SingleSelect
            End With
            Dim rsn2 As New FenrirexDomainsRootScopeNode
            With rsn2
                .ViewDescriptions.Add(lvd2)
                .ViewDescriptions.DefaultIndex = 0
            End With
            RootNode.Children.Add(rsn2)
        End If

        If objLicenceManager.HasLicence(LicenceProducts.Mfa) Then
            Dim lvd2 As New MmcListViewDescription
            With lvd2
                .DisplayName = "Realms"
                .ViewType = GetType(FenrirexRealmListView)
                .Options = MmcListViewOptions.SingleSelect
            End With
            Dim rsn2 As New FenrirexRealmRootScopeNode
            With rsn2
                .ViewDescriptions.Add(lvd2)
                .ViewDescriptions.DefaultIndex = 0
            End With
            RootNode.Children.Add(rsn2)
        End If

        ' Roles is added unconditionally, so even a console with no licence installed shows the
        ' root node and this child.
        Dim lvd3 As New MmcListViewDescription
        With lvd3
            .DisplayName = "Roles"
            .ViewType = GetType(FenrirexRoleListView)
            .Options = MmcListViewOptions.SingleSelect
        End With
        Dim rsn3 As New FenrirexRoleRootScopeNode
        With rsn3
            .ViewDescriptions.Add(lvd3)
            .ViewDescriptions.DefaultIndex = 0
        End With
        RootNode.Children.Add(rsn3)

    End Sub

   ''' <summary>
   ''' Small and large icons are added in matching pairs, so each image has the same index in
   ''' SmallImages and LargeImages, fixed by its position here: folder is 0, domain is 3, and the
   ''' last one added, PINphrase, is 26. Inserting an icon anywhere but the end shifts every later
   ''' index for any code that selects images by number. Each resource name must match an embedded
   ''' resource in this assembly.
   ''' </summary>
   Private Sub LoadIcons()
      Dim Asm As Assembly = Assembly.GetExecutingAssembly()
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.folder16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.folder32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.folderrefresh16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.folderrefresh32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.folderou16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.folderou32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.domain16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.domain32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.domainroot16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.domainroot32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.user16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.user32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.userdisabled16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.userdisabled32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.userexpired16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.userexpired32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.enable16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.enable32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.disable16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.disable32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.refresh16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.refresh32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.adduser16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.adduser32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.search16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.search32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.searchclear16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.searchclear32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.SMS16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.SMS32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.bluebuilding16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.bluebuilding32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.server16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.server32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.twoservers16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.twoservers32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.lic16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.lic32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.directoryconfig16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.directoryconfig32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.roles16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.roles32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.password16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.password32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.cert16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.cert32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.YubiKey16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.YubiKey32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.PINgrid16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.PINgrid32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.PINpass16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.PINpass32x32.ico")))
      Me.SmallImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.PINphrase16x16.ico")))
      Me.LargeImages.Add(New Icon(Asm.GetManifestResourceStream("Fenrirex.MMC.PINphrase32x32.ico")))
   End Sub

End Class
