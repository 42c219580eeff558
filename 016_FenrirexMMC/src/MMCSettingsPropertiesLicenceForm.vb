' Shows and manages the MFA and Psm product licences on a management console property page. The
' constructor loads the licence manager from global settings and fills the product list, and each
' change of product runs RefreshData to fill the licence fields. The Add, Remove and Update
' buttons change the stored licence through the licence manager, a shared singleton and a Windows
' service restart. Usage counts come from the Windows service over a licence channel on
' thread-pool tasks and are cached per product in two fields. Every control is touched through the
' ThreadSafe helpers, so background tasks can write to the form too.
Imports Fenrirex.Core
Imports Fenrirex.Core.Licensing
Imports System.ServiceProcess

Public Class MMCSettingsPropertiesLicenceForm
    ''' <summary>
    ''' Owning property page whose Dirty flag is cleared after a refresh or save; it stays Nothing
    ''' until the end of the constructor.
    ''' </summary>
    Private _propertyPage As FenrirexSettingsPropertiesLicence
    ''' <summary>
    ''' Licence manager read and changed by every handler, including background tasks;
    ''' DoUpdateLicenceWork replaces it with the singleton's manager after a successful update.
    ''' </summary>
    Private _licenceManager As LicenceManager

    ''' <summary>
    ''' Cached usage for MFA: Item1 is licences used and Item2 is licensed quantity. It stays
    ''' Nothing until the first fetch.
    ''' </summary>
    Private _licenceUsageMfa As Tuple(Of Integer, Integer)
    ''' <summary>
    ''' Cached usage for Psm, with the same layout and lifetime as the MFA cache.
    ''' </summary>
    Private _licenceUsagePsm As Tuple(Of Integer, Integer)

    ''' <summary>
    ''' Clears the fields, loads global settings into a new licence manager and lists both products.
    ''' The manager must exist before SelectedIndex is set, because setting it fires the handler
    ''' that calls RefreshData.
    ''' </summary>
    Public Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesLicence)
        InitializeComponent()

        ThreadSafe.TextAsync(txtLicenceKey, String.Empty)
        ThreadSafe.TextAsync(txtLicenceCompany, String.Empty)
        ThreadSafe.TextAsync(txtExpiryDate, String.Empty)
        ThreadSafe.TextAsync(txtActivationStatus, String.Empty)
        ThreadSafe.TextAsync(txtUsageReported, String.Empty)

        ThreadSafe.TextAsync(txtLicenceQuantity, String.Empty)
        ThreadSafe.TextAsync(txtLicencesUsed, String.Empty)

        Dim globalSettings As New GlobalSettings()
        globalSettings.Load()

        _licenceManager = New LicenceManager()
        _licenceManager.Load(globalSettings)

        cmbProduct.Items.Clear()
        cmbProduct.Items.Add(LicenceManager.GetProductName(LicenceProducts.MFA))
        cmbProduct.Items.Add(LicenceManager.GetProductName(LicenceProducts.Psm))

        ' After Items.Clear the index is -1, so moving it to 0 raises SelectedIndexChanged and
        ' fills the page at once. _propertyPage is still Nothing at this point, so that first
        ' refresh does not touch Dirty.
        cmbProduct.SelectedIndex = 0

        _propertyPage = parentPropertyPage
    End Sub

    ''' <summary>
    ''' Fills the licence fields for the product selected in the combo box and switches between Add
    ''' mode and Remove/Update mode. Usage counts are loaded on a separate task. Any failure ends in
    ''' one error box, so a partial fill can stay on screen.
    ''' </summary>
    Public Sub RefreshData()
        ' Guards against a SelectedIndexChanged that is raised before the constructor has created
        ' the manager.
        If _licenceManager Is Nothing Then Exit Sub

        Try
            ' The one-argument LocationAsync returns the Update button's position, so Add takes
            ' the same spot and the two buttons share one place on the form.
            ThreadSafe.LocationAsync(cmdAdd, ThreadSafe.LocationAsync(cmdUpdate))

            Dim licenceProduct As LicenceProducts = LicenceManager.GetLicenceProductFromName(ThreadSafe.TextAsync(cmbProduct))
            Dim licenceSettings As LicenceSettings = _licenceManager.GetLicenceSettings(licenceProduct)
            Dim licenceDetails As LicenceDetails = _licenceManager.GetLicenceDetails(licenceProduct)

            If licenceSettings.HasLicence() Then
                ThreadSafe.TextAsync(txtLicenceKey, licenceDetails.LicenceKey)
                ThreadSafe.TextAsync(txtLicenceCompany, licenceDetails.Customer)

                ' A ValidityPeriod of zero means the licence never expires; any other value shows
                ' the date from GetExpiryDate.
                If licenceDetails.ValidityPeriod = 0 Then
                    ThreadSafe.TextAsync(txtExpiryDate, "Never")
                Else
                    ThreadSafe.TextAsync(txtExpiryDate, licenceDetails.GetExpiryDate().ToLongDateString())
                End If

                ThreadSafe.VisibleAsync(cmdAdd, False)
                ThreadSafe.VisibleAsync(cmdRemove, True)
                ThreadSafe.VisibleAsync(cmdUpdate, True)

                Dim validationResult As Tuple(Of Boolean, String) = _licenceManager.ValidateLicence(licenceProduct)

                ' A failed validation only shows a warning; the fields are still filled so the
                ' user can see the licence in question. A failure to show the box is ignored.
                If validationResult.Item1 = False Then
                    Try
                        ThreadSafe.MmcMessageBox(validationResult.Item2, MessageBoxIcon.Exclamation, "Fenrirex Licence Validation", Me)
                    Catch
                    End Try
                End If

                ' An offline licence needs no activation and cannot be updated from the cloud, so
                ' Update is disabled. For an online licence, an empty activation code shows Not
                ' Activated and a stored code is checked with VerifyActivationCode.
                If licenceDetails.Offline = True Then
                    ThreadSafe.TextAsync(txtActivationStatus, "Activation not required")
                    ThreadSafe.EnabledAsync(cmdUpdate, False)
                Else
                    ThreadSafe.EnabledAsync(cmdUpdate, True)

                    If String.IsNullOrEmpty(licenceSettings.ActivationCode) Then
                        ThreadSafe.TextAsync(txtActivationStatus, "Not Activated")
                    ElseIf _licenceManager.VerifyActivationCode(licenceProduct) Then
                        ThreadSafe.TextAsync(txtActivationStatus, "Activated OK")
                    Else
                        ThreadSafe.TextAsync(txtActivationStatus, "Activation Failure")
                    End If
                End If

                ThreadSafe.TextAsync(txtLicenceCompany, licenceDetails.Customer)

                If licenceDetails.ValidityPeriod = 0 Then
                    ThreadSafe.TextAsync(txtExpiryDate, "Never")
                Else
                    ThreadSafe.TextAsync(txtExpiryDate, licenceDetails.GetExpiryDate().ToLongDateString())
                End If

                ' Grace checks run in order. An expired grace period shows Update Now, fewer than
                ' 14 days left shows Update Soon, and anything else shows the date alone. For
                ' example, 13 days left shows Update Soon and 14 shows only the date.
                If licenceDetails.Offline = True Then
                    ThreadSafe.TextAsync(txtUsageReported, "Usage reporting not required")
                ElseIf licenceDetails.LastUpdateGracePeriodExpired() Then
                    ThreadSafe.TextAsync(txtUsageReported, licenceDetails.LastUpdate.ToLongDateString & " - Update Now")
                ElseIf licenceDetails.LastUpdateGracePeriodDaysRemaining() < 14 Then
                    ThreadSafe.TextAsync(txtUsageReported, licenceDetails.LastUpdate.ToLongDateString() & " - Update Soon")
                Else
                    ThreadSafe.TextAsync(txtUsageReported, licenceDetails.LastUpdate.ToLongDateString)
                End If

                ' Runs with refreshFlag False, so a cached count is reused with no service round
                ' trip and no success message.
                Task.Run(Sub() DoRefreshLicenceUsageWork(licenceProduct, False))
                ThreadSafe.EnabledAsync(gbpLicenceUsage, True)
            Else
                ' With no licence, the usage group is disabled, Add replaces Remove and Update,
                ' and the counts and progress bar drop to zero.
                ThreadSafe.EnabledAsync(gbpLicenceUsage, False)

                ThreadSafe.VisibleAsync(cmdAdd, True)
                ThreadSafe.VisibleAsync(cmdRemove, False)
                ThreadSafe.VisibleAsync(cmdUpdate, False)

                ThreadSafe.TextAsync(txtLicenceKey, String.Empty)
                ThreadSafe.TextAsync(txtLicenceCompany, String.Empty)
                ThreadSafe.TextAsync(txtExpiryDate, String.Empty)
                ThreadSafe.TextAsync(txtActivationStatus, String.Empty)
                ThreadSafe.TextAsync(txtUsageReported, String.Empty)

                ThreadSafe.TextAsync(txtLicenceQuantity, "0")
                ThreadSafe.TextAsync(txtLicencesUsed, "0")

                ThreadSafe.ValueAsync(prgLicenceUsage, 0)
            End If

            ' The page now matches the manager's state, so it is marked clean. During the
            ' constructor's first refresh _propertyPage is still Nothing.
            If _propertyPage IsNot Nothing Then
                _propertyPage.Dirty = False
            End If
        Catch ex As Exception
            Try
                ThreadSafe.MmcMessageBox("An unexpected error occurred refreshing the licence details." & vbCrLf & ex.Message, MessageBoxIcon.Error, "Fenrirex Licence Manager", Me)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Saves both products whichever one is selected, then marks the page clean. A failure shows an
    ''' error box and leaves Dirty set.
    ''' </summary>
    Public Sub UpdateData()
        Try
            _licenceManager.Save(LicenceProducts.MFA)
            _licenceManager.Save(LicenceProducts.Psm)

            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbCrLf & ex.Message, MessageBoxIcon.Error, "Fenrirex Licence Manager", Me)
        End Try
    End Sub

    Private Sub cmdRemove_Click(sender As Object, e As EventArgs) Handles cmdRemove.Click
        Try
            ' The default button is No (Button2), so pressing Enter does not remove the licence.
            If ThreadSafe.MmcMessageBox("Are you sure you want to remove the current " & cmbProduct.Text & " licence?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, "Fenrirex Licence Manager", Me) = DialogResult.Yes Then
                Dim licenceProduct As LicenceProducts = LicenceManager.GetLicenceProductFromName(cmbProduct.Text)
                _licenceManager.RemoveLicence(licenceProduct)

                ' Resets the shared singleton so later calls through it, such as the licence
                ' channel, start from the changed licence state.
                Singleton.Instance().Reset(True)

                EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("The {0} product licence was removed via the management console.", cmbProduct.Text), EventLogEntryType.Information, 1711)

                ' Refreshes before restarting the service, so the page shows Add mode even if the
                ' restart fails and shows its own error.
                RefreshData()

                RestartService()

                ThreadSafe.MmcMessageBox("Please restart the Fenrirex Management Console for the licence changes to take effect.", MessageBoxIcon.Warning, "Fenrirex Licence Manager", Me)
            End If
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An unexpected error occurred removing the licence." & vbCrLf & ex.Message, MessageBoxIcon.Error, "Fenrirex Licence Manager", Me)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the fields, shows Updating... and disables both group boxes, then runs the update on
    ''' a thread-pool task. DoUpdateLicenceWork enables the groups again when it finishes, whether
    ''' it succeeds or fails.
    ''' </summary>
    Private Sub cmdUpdate_Click(sender As Object, e As EventArgs) Handles cmdUpdate.Click
        ThreadSafe.TextAsync(txtLicenceCompany, String.Empty)
        ThreadSafe.TextAsync(txtExpiryDate, String.Empty)
        ThreadSafe.TextAsync(txtActivationStatus, String.Empty)
        ThreadSafe.TextAsync(txtUsageReported, String.Empty)

        ThreadSafe.TextAsync(txtLicenceQuantity, "Updating...")
        ThreadSafe.TextAsync(txtLicencesUsed, "Updating...")
        ThreadSafe.ValueAsync(prgLicenceUsage, 0)

        ThreadSafe.EnabledAsync(gbpLicenceInformation, False)
        ThreadSafe.EnabledAsync(gbpLicenceUsage, False)

        Task.Run(
            Sub()
                DoUpdateLicenceWork()
            End Sub
        )
    End Sub

    ''' <summary>
    ''' Runs the licence wizard modally against this form's licence manager and skips its
    ''' existing-licence page, since Add only shows when no licence is present.
    ''' </summary>
    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
        Dim licenceWizard As LicenceWizard
        Dim globalSettings As GlobalSettings

        Try
            licenceWizard = New LicenceWizard()
            licenceWizard.LicenceManager = _licenceManager
            licenceWizard.EventLogSource = EventLogs.FenrirexMMC
            licenceWizard.SkipExistingLicenceInfoPage = True
            licenceWizard.ShowDialog()

            ' Reload the licence manager
            globalSettings = New GlobalSettings()
            ' Reloading the manager from freshly loaded settings picks up whatever the wizard
            ' stored before the page is redrawn.
            globalSettings.Load()

            _licenceManager.Load(globalSettings)
        Catch ex As Exception
            ' Shows the inner exception's message when there is one. The Return below then skips
            ' RefreshData, so the page keeps its previous contents.
            ThreadSafe.MmcMessageBox("An error occurred while running the Fenrirex Licence Configuration Wizard." & vbCrLf & If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message), MessageBoxIcon.Error, "Fenrirex Licence Manager", Me)

            Return
        End Try

        RefreshData()
    End Sub

    Private Sub cmbProduct_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbProduct.SelectedIndexChanged
        RefreshData()

        ' Moves focus off the combo box once the page is refilled.
        ThreadSafe.SelectNextControlAsync(Me, cmbProduct, True, True, True, True)
    End Sub

    ''' <summary>
    ''' The product is read on the UI thread before the task starts. The Refresh button stays
    ''' disabled until DoRefreshLicenceUsageWork enables it again at its end.
    ''' </summary>
    Private Sub cmdRefresh_Click(sender As Object, e As EventArgs) Handles cmdRefresh.Click
        Dim licenceProduct As LicenceProducts = LicenceManager.GetLicenceProductFromName(ThreadSafe.TextAsync(cmbProduct))

        ThreadSafe.EnabledAsync(cmdRefresh, False)

        ThreadSafe.TextAsync(txtLicenceQuantity, "Updating...")
        ThreadSafe.TextAsync(txtLicencesUsed, "Updating...")
        ThreadSafe.ValueAsync(prgLicenceUsage, 0)

        Task.Run(
            Sub()
                DoRefreshLicenceUsageWork(licenceProduct, True)
            End Sub
        )
    End Sub

#Region "Task Functions"

    ''' <summary>
    ''' Fills the usage counts and progress bar for one product. On the first call for a product it
    ''' fetches with GetUsageCount. After that it asks the service for UpdateUsageCount only when
    ''' refreshFlag is True, and otherwise reuses the cached tuple. The Refresh button is enabled
    ''' again on every path.
    ''' </summary>
    Private Sub DoRefreshLicenceUsageWork(ByVal licenceProduct As LicenceProducts, ByVal refreshFlag As Boolean)
        Dim licenceSettings As LicenceSettings = _licenceManager.GetLicenceSettings(licenceProduct)
        Dim licenceDetails As LicenceDetails
        Dim usedLicences As Integer
        Dim licenceQuantity As Integer

        Try
            If licenceSettings.HasLicence() Then
                Select Case licenceProduct
                    Case LicenceProducts.Psm
                        If _licenceUsagePsm Is Nothing Then
                            _licenceUsagePsm = Singleton.Instance().GetWindowsServiceLicenceChannel().Proxy.GetUsageCount(licenceProduct)
                        ElseIf refreshFlag = True Then
                            _licenceUsagePsm = Singleton.Instance().GetWindowsServiceLicenceChannel().Proxy.UpdateUsageCount(licenceProduct)
                        End If

                        ' A Nothing reply is raised as ApplicationException so the handler below
                        ' shows Data Unavailable rather than Service Unavailable.
                        If _licenceUsagePsm Is Nothing Then
                            Throw New ApplicationException("The Windows Service did not provide any valid data.")
                        End If

                        usedLicences = _licenceUsagePsm.Item1
                        licenceQuantity = _licenceUsagePsm.Item2
                    Case LicenceProducts.MFA
                        If _licenceUsageMfa Is Nothing Then
                            _licenceUsageMfa = Singleton.Instance().GetWindowsServiceLicenceChannel().Proxy.GetUsageCount(licenceProduct)
                        ElseIf refreshFlag = True Then
                            _licenceUsageMfa = Singleton.Instance().GetWindowsServiceLicenceChannel().Proxy.UpdateUsageCount(licenceProduct)
                        End If

                        If _licenceUsageMfa Is Nothing Then
                            Throw New ApplicationException("The Windows Service did not provide any valid data.")
                        End If

                        usedLicences = _licenceUsageMfa.Item1
                        licenceQuantity = _licenceUsageMfa.Item2
                End Select

                ThreadSafe.TextAsync(txtLicenceQuantity, String.Format("{0}", licenceQuantity))
                ThreadSafe.TextAsync(txtLicencesUsed, String.Format("{0}", usedLicences))

                ThreadSafe.MinimumAsync(prgLicenceUsage, 0)
                ' A licensed quantity of zero has no cap, so the bar's maximum is twice the used
                ' count and the bar shows half full. For example, 40 used gives value 40 and
                ' maximum 80.
                If licenceQuantity = 0 Then
                    ' Unlimited number of licences
                    ThreadSafe.ValueAsync(prgLicenceUsage, usedLicences)
                    ThreadSafe.MaximumAsync(prgLicenceUsage, usedLicences * 2)
                Else
                    ' When usage goes over the quantity, the value is clamped to the maximum and
                    ' the bar shows full. For example, 60 used of 50 gives maximum 50 and value
                    ' 50.
                    If usedLicences > licenceQuantity Then
                        ' Number of used licences has exceeded allowed amount
                        ThreadSafe.MaximumAsync(prgLicenceUsage, licenceQuantity)
                        ThreadSafe.ValueAsync(prgLicenceUsage, licenceQuantity)
                    Else
                        ThreadSafe.MaximumAsync(prgLicenceUsage, licenceQuantity)
                        ThreadSafe.ValueAsync(prgLicenceUsage, usedLicences)
                    End If
                End If
            Else
                ThreadSafe.TextAsync(txtLicenceQuantity, "0")
                ThreadSafe.TextAsync(txtLicencesUsed, "0")

                ThreadSafe.ValueAsync(prgLicenceUsage, 0)
            End If

            ThreadSafe.EnabledAsync(prgLicenceUsage, True)

            licenceDetails = _licenceManager.GetLicenceDetails(licenceProduct)
            ' Update stays available only for online licences, matching the rule RefreshData
            ' applies.
            ThreadSafe.EnabledAsync(cmdUpdate, Not licenceDetails.Offline)

            If refreshFlag = True Then
                ThreadSafe.MmcMessageBox("Licence usage information updated successfully.", MessageBoxIcon.Information, "Fenrirex Licence Manager", Me)
            End If
        Catch ex As ApplicationException
            ThreadSafe.TextAsync(txtLicenceQuantity, "Data Unavailable")
            ThreadSafe.TextAsync(txtLicencesUsed, "Data Unavailable")

            ThreadSafe.EnabledAsync(prgLicenceUsage, False)
            ThreadSafe.EnabledAsync(cmdUpdate, False)

            ThreadSafe.MmcMessageBox(String.Format("Licence usage information could not be updated.{0}{1}{2}Please see the Windows Application Event Log for further information.", vbCrLf, ex.Message, vbCrLf), MessageBoxIcon.Exclamation, "Fenrirex Licence Manager", Me)
        Catch ex As Exception
            ThreadSafe.TextAsync(txtLicenceQuantity, "Service Unavailable")
            ThreadSafe.TextAsync(txtLicencesUsed, "Service Unavailable")

            ThreadSafe.EnabledAsync(prgLicenceUsage, False)
            ThreadSafe.EnabledAsync(cmdUpdate, False)

            ThreadSafe.MmcMessageBox(String.Format("Licence usage information could not be updated.{0}Please make sure the {1} is running.", vbCrLf, EventLogs.FenrirexServerService), MessageBoxIcon.Exclamation, "Fenrirex Licence Manager", Me)
        End Try

        ThreadSafe.EnabledAsync(cmdRefresh, True)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool task. It gets the latest used count from the service, reports it with
    ''' SendUsage, then asks the cloud for updated licence details. On success it activates, logs,
    ''' saves, resets the singleton, restarts the service and redraws the page.
    ''' </summary>
    Private Sub DoUpdateLicenceWork()
        Dim licenceProduct As LicenceProducts
        Dim usedLicences As Integer

        Try
            licenceProduct = LicenceManager.GetLicenceProductFromName(ThreadSafe.TextAsync(cmbProduct))

            If _licenceManager.GetLicenceDetails(licenceProduct).Offline = True Then
                ThreadSafe.MmcMessageBox("Licence details cannot be updated as an offline licence is currently installed.", MessageBoxIcon.Information, "Fenrirex Licence Manager", Me)
            Else
                ' Any failure while getting the count, including a Nothing reply, is rethrown as
                ' one ApplicationException telling the user to check the service, which the outer
                ' handler shows.
                Try
                    Select Case licenceProduct
                        Case LicenceProducts.Psm
                            _licenceUsagePsm = Singleton.Instance().GetWindowsServiceLicenceChannel().Proxy.UpdateUsageCount(licenceProduct)

                            If _licenceUsagePsm Is Nothing Then
                                Throw New ApplicationException("The Windows Service did not provide any valid data.")
                            End If

                            usedLicences = _licenceUsagePsm.Item1
                        Case LicenceProducts.MFA
                            _licenceUsageMfa = Singleton.Instance().GetWindowsServiceLicenceChannel().Proxy.UpdateUsageCount(licenceProduct)

                            If _licenceUsageMfa Is Nothing Then
                                Throw New ApplicationException("The Windows Service did not provide any valid data.")
                            End If

                            usedLicences = _licenceUsageMfa.Item1
                    End Select
                Catch ex As Exception
                    Throw New ApplicationException(String.Format("Licence usage information could not be updated.{0}Please make sure the {1} is running.", vbCrLf, EventLogs.FenrirexServerService))
                End Try

                ' Sends the count cached just above with the current licence key, before the cloud
                ' update.
                _licenceManager.SendUsage(usedLicences, _licenceManager.GetLicenceDetails(licenceProduct).LicenceKey)

                If _licenceManager.UpdateLicenceFromCloud(licenceProduct) = True Then
                    _licenceManager.ActivateProduct(licenceProduct)

                    EventLog.WriteEntry(EventLogs.FenrirexMMC, String.Format("The licence for {0} was successfully updated via the management console.", ThreadSafe.TextAsync(cmbProduct)), EventLogEntryType.Information, 1713)
                    _licenceManager.Save(licenceProduct)

                    ' After the reset, the form uses the singleton's licence manager so both hold
                    ' the same updated licence.
                    Singleton.Instance().Reset(True)
                    _licenceManager = Singleton.Instance().GetLicenceManager()

                    RestartService()

                    ' RefreshData's own usage task runs without refreshFlag, so it shows the tuple
                    ' just cached above instead of asking the service again.
                    RefreshData()

                    ThreadSafe.EnabledAsync(gbpLicenceUsage, False)

                    ThreadSafe.MmcMessageBox("Licence details updated successfully.", MessageBoxIcon.Information, "Fenrirex Licence Manager", Me)
                Else
                    ThreadSafe.MmcMessageBox("Licence details update failed.", MessageBoxIcon.Warning, "Fenrirex Licence Manager", Me)
                End If
            End If
        Catch ex As Exception
            ThreadSafe.MmcMessageBox(String.Format("Licence details cannot be updated at this time. Please see the Windows Application Event Log for further information.{0}{1}{2}", vbCrLf, vbCrLf, ex.Message), MessageBoxIcon.Warning, "Fenrirex Licence Manager", Me)
        End Try

        ' Reached on every path, so the groups that cmdUpdate_Click disabled are always enabled
        ' again.
        ThreadSafe.EnabledAsync(gbpLicenceInformation, True)
        ThreadSafe.EnabledAsync(gbpLicenceUsage, True)

        ThreadSafe.SelectNextControlAsync(Me, cmbProduct, True, True, True, True)
    End Sub

    ''' <summary>
    ''' Stops the service if it is running, then starts it if it is stopped, waiting up to 15
    ''' seconds for each change. WaitForStatus refreshes the cached Status, so the second check sees
    ''' the result of the stop. A service in any pending state is left alone. A timeout or access
    ''' failure shows an error box rather than being thrown.
    ''' </summary>
    Private Sub RestartService()
        Try
            Using processController As New ServiceController("AuthenticationServerService")

                ' Stop service
                If processController.Status = ServiceControllerStatus.Running Then
                    processController.Stop()
                    processController.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(15))
                End If

                ' Start service
                If processController.Status = ServiceControllerStatus.Stopped Then
                    processController.Start()
                    processController.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(15))
                End If
            End Using
        Catch ex As Exception
            ThreadSafe.MmcMessageBox(String.Format("The {0} failed to restart automatically. Error: {1}{2}Please check the service status and Event Log for further information.", EventLogs.FenrirexServerService, ex.Message, vbCrLf), MessageBoxIcon.Error, "Fenrirex Licence Manager", Me)
        End Try
    End Sub

#End Region

End Class
