Imports Fenrirex.Core
Imports Microsoft.ManagementConsole
Imports Microsoft.ManagementConsole.Advanced
Imports Xunit

''' <summary>
''' Uses the "Console" xUnit collection, so these tests run one after another with the other console
''' tests.
''' </summary>
<Collection("Console")>
Public Class SettingsTests

    ' The root's property pages show the stored settings and save changed values
    ' with Apply; the pages only a licence opens are opened as the root does with one.
    <Fact>
    Public Sub SettingsPagesShowAndSaveTheGlobalSettings()
        ' A random six-digit hex suffix makes each run's URL differ from whatever was stored
        ' before, so saving it is a real change.
        Dim url As String = "https://portal" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".example/"
        RunOnUiThread(Sub()
                          Dim console = StartConsole()
                          console.SelectNode()
                          Dim sheet = console.OpenProperties()
                          Dim g = Singleton.Instance().GetGlobalSettings()
                          ' The licensed pages are built straight from the settings object g,
                          ' alongside the root's own sheet.
                          Dim licensed As New PropertySheetWindow("Fenrirex Properties", New PropertyPageCollection From {
                              New FenrirexSettingsPropertiesGeneral(g), New FenrirexSettingsPropertiesRadius(g), New FenrirexSettingsPropertiesAuthenticatorApp(g),
                              New FenrirexSettingsPropertiesPinGrid(g), New FenrirexSettingsPropertiesPinGridGrid(g), New FenrirexSettingsPropertiesPinPhrase(g),
                              New FenrirexSettingsPropertiesPinPass(g)})
                          sheet.Show()
                          licensed.Show()
                          ' The thumbprint box must match the certificate decoded from the stored
                          ' Base64 value.
                          Assert.Equal(AsymmetricCrypto.GetCertFromBase64(g.FenrirexServerCertificate).Thumbprint, Page(Of MMCSettingsPropertiesCertificates)(sheet).txtThumbprint.Text)

                          Page(Of MMCSettingsPropertiesSchedule)(sheet).chkEnableSchedule.Checked = True
                          ' Bump returns the new value so it can be compared with what was saved.
                          Dim recur = Bump(Page(Of MMCSettingsPropertiesSchedule)(sheet).nudRecur)
                          Page(Of MMCSettingsPropertiesWebPortalForm)(sheet).txtSspUrl.Text = url
                          Dim port = Bump(Page(Of MMCSettingsPropertiesSMTPDeliveryForm)(sheet).nudSMTPPort1)
                          Dim smsLimit = Bump(Page(Of MMCSettingsPropertiesSMSDeliveryForm)(sheet).nudSMSMessagesPerHour)
                          Dim threshold = Bump(Page(Of MMCSettingsPropertiesGeneralForm)(licensed).nudAccountLockoutThreshold)
                          Dim timeout = Bump(Page(Of MMCSettingsPropertiesRadiusForm)(licensed).nudAccessChallengeTimout)
                          Page(Of MMCSettingsPropertiesAuthenticatorAppForm)(licensed).txtLogoDescription.Text = url
                          Dim history = Bump(Page(Of MMCSettingsPropertiesPinGridForm)(licensed).nudMIPHistory)
                          Dim dpi = Bump(Page(Of MMCSettingsPropertiesPinGridGridForm)(licensed).nudGridSize)
                          ' Tied to recur, so recur 5 gives the prefix "P5", which is checked
                          ' after saving.
                          Page(Of MMCSettingsPropertiesPinPhraseForm)(licensed).txtPinPhraseMessagePrefix.Text = "P" & recur
                          Dim pinPassLength = Bump(Page(Of MMCSettingsPropertiesPinPassForm)(licensed).nudPinPassMinLength)
                          ' Both sheets are applied, each saving its own pages.
                          Assert.True(sheet.Apply())
                          Assert.True(licensed.Apply())
                          ' Applying may show messages, but none may report an error.
                          Assert.DoesNotContain(Messages, Function(m) m.Contains("error occurred"))

                          ' Read again without the cache, so the values compared are the stored
                          ' ones.
                          Dim saved = Singleton.Instance().GetGlobalSettingsNoCache()
                          ' The two arrays pair up in order. The port is stored as text and the
                          ' RADIUS timeout as a TimeSpan, so they are converted to whole numbers
                          ' to compare.
                          Assert.Equal({recur, port, smsLimit, threshold, timeout, history, dpi, pinPassLength},
                                       {saved.PsmScheduleRecur, CInt(saved.SMTPPort1), saved.SMSSendLimit, saved.LockoutThreshold, CInt(saved.RadiusAccessChallengeTimout.TotalSeconds),
                                        saved.PinGridMIPHistory, saved.PinGridMatrixBitmapSizeDPI, saved.PinPassMinLength})
                          ' One URL fills both the portal address and the logo description.
                          Assert.Equal({url, url, "P" & recur}, {saved.SspUrl, saved.AppLogoDescription, saved.PinPhraseMessagePrefix})
                      End Sub)
    End Sub

    ' A from address that is no e-mail address is refused with a message; the page's other
    ' values are saved.
    <Fact>
    Public Sub SmtpPageRefusesABadFromAddressAndSavesTheRest()
        RunOnUiThread(Sub()
                          Dim console = StartConsole()
                          console.SelectNode()
                          Dim sheet = console.OpenProperties()
                          sheet.Show()
                          ' Taken before the bad value is typed, to show later that the stored
                          ' address did not change.
                          Dim before = Singleton.Instance().GetGlobalSettings().SMTPFromAddress
                          Dim smtp = Page(Of MMCSettingsPropertiesSMTPDeliveryForm)(sheet)
                          smtp.txtSMTPFromAddress.Text = "not an address"
                          Dim port = Bump(smtp.nudSMTPPort1)
                          ' The answer is queued before Apply, which raises the refusal box.
                          WhenMessage(DialogResult.OK, "problem setting the SMTP from addreess")
                          ' The result of Apply is not asserted, because the page refuses one
                          ' value.
                          sheet.Apply()
                          Assert.Contains(Messages, Function(m) m.Contains("problem setting the SMTP from addreess"))
                          Dim saved = Singleton.Instance().GetGlobalSettingsNoCache()
                          Assert.Equal(before, saved.SMTPFromAddress)
                          ' The refused address is not stored, but the port changed on the same
                          ' page is.
                          Assert.Equal(port, CInt(saved.SMTPPort1))
                      End Sub)
    End Sub

    ' A logo URL cleared on the Authenticator App page, which the page allows, is saved
    ' with Apply.
    <Fact>
    Public Sub ClearedLogoUrlIsSaved()
        RunOnUiThread(Sub()
                          StartConsole()
                          Dim g = Singleton.Instance().GetGlobalSettings()
                          ' A logo URL is stored first, so clearing the box is a real change.
                          g.AppLogoUrl = "https://logo.example/logo.png"
                          g.Save()
                          ' The sheet holds only the Authenticator App page.
                          Dim sheet As New PropertySheetWindow("Fenrirex Properties", New PropertyPageCollection From {New FenrirexSettingsPropertiesAuthenticatorApp(g)})
                          sheet.Show()
                          Page(Of MMCSettingsPropertiesAuthenticatorAppForm)(sheet).txtLogoUrl.Text = ""
                          Assert.True(sheet.Apply())
                          ' Passes whether the cleared URL is stored as null or as empty.
                          Assert.True(String.IsNullOrEmpty(Singleton.Instance().GetGlobalSettingsNoCache().AppLogoUrl))
                      End Sub)
    End Sub

    ' A page's message shown while its sheet opens, before the page's control has a window,
    ' is shown and answered.
    <Fact>
    Public Sub MessageOfAPageWithoutAWindowIsShown()
        RunOnUiThread(Sub()
                          WhenMessage(DialogResult.OK, "no window yet")
                          ' The new UserControl is never shown, so the box is raised for a control
                          ' that has no window.
                          Assert.Equal(DialogResult.OK, ThreadSafe.MmcMessageBox("no window yet", MessageBoxIcon.Information, New UserControl))
                      End Sub)
    End Sub

    ' A control's items, set as the wizards set their controls, are replaced.
    <Fact>
    Public Sub ItemsSetOnAListReplaceItsItems()
        Using list As New ListBox
            list.Items.Add("old")
            ' The control is never shown. After the call, the old item is expected to be gone and
            ' only the two new ones present, in order.
            ThreadSafe.ItemsAsync(list, New Object() {"a", "b"})
            Assert.Equal({"a", "b"}, list.Items.Cast(Of String)())
        End Using
    End Sub

    ''' <summary>The page's control, on its tab brought to the front as the administrator does.</summary>
    Private Shared Function Page(Of T As Control)(sheet As PropertySheetWindow) As T
        ' Single throws unless exactly one page's control is of type T. That control sits on a
        ' TabPage whose parent is the sheet's TabControl.
        Dim control = sheet.Pages.Select(Function(p) p.Control).OfType(Of T).Single()
        DirectCast(control.Parent.Parent, TabControl).SelectedTab = DirectCast(control.Parent, TabPage)
        ' Lets the tab change's queued messages run before the caller touches the page's controls.
        Application.DoEvents()
        Return control
    End Function

    ''' <summary>Moves the box to another value (the next, or its minimum at the top) and returns it.</summary>
    Private Shared Function Bump(box As NumericUpDown) As Integer
        ' For example, a value of 3 with a maximum of 10 becomes 4, and a value at the maximum
        ' wraps to the minimum, so the value differs from the start unless the minimum equals the
        ' maximum.
        box.Value = If(box.Value < box.Maximum, box.Value + 1, box.Minimum)
        Return CInt(box.Value)
    End Function

End Class
