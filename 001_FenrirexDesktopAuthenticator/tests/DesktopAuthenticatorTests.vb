Imports System.Drawing
Imports System.Reflection
Imports System.Security.Principal
Imports System.Threading
Imports Fenrirex.PinGrid
Imports Microsoft.Win32
Imports Xunit

' Each test starts the program through its own Sub Main (frmSoftToken.Main) on a UI thread of its
' own and drives the window as a user would, answering its dialogs from their message loops. The
' forms need an X display (DISPLAY, e.g. Xvfb).
Public Class DesktopAuthenticatorTests
    Implements IDisposable

    ' The program keeps its settings in HKCU under its product name; each test starts from none, and
    ' the user's own are put back after it.
    Private Shared ReadOnly SettingsPath As String = "SOFTWARE\Fenrirex\" & GetType(frmSoftToken).Assembly.GetCustomAttribute(Of AssemblyProductAttribute).Product
    ''' <summary>
    ''' Shared because the UI thread's timers write it while the test thread waits in Join.
    ''' RunProgram clears it at each start and rethrows it after the window closes.
    ''' </summary>
    Private Shared _failure As Exception
    ''' <summary>
    ''' Holds the user's own values read by the constructor and written back by Dispose. xUnit
    ''' builds a new instance for each test, so each test saves and restores on its own.
    ''' </summary>
    Private ReadOnly _saved As New Dictionary(Of String, Object)

    Public Sub New()
        ' The values are read before the key is deleted. OpenSubKey gives Nothing when the key
        ' does not exist, and then nothing is saved.
        Dim settings = Registry.CurrentUser.OpenSubKey(SettingsPath)
        If settings IsNot Nothing Then
            For Each name In settings.GetValueNames
                _saved(name) = settings.GetValue(name)
            Next
        End If
        ' Passing False makes a missing key a no-op instead of an error, so a machine with no
        ' settings still starts clean.
        Registry.CurrentUser.DeleteSubKeyTree(SettingsPath, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes whatever the test wrote, whether or not the user had settings before it.
        Registry.CurrentUser.DeleteSubKeyTree(SettingsPath, False)
        ' With nothing saved the key is left absent rather than recreated empty, matching the
        ' state before the test.
        If _saved.Count = 0 Then Return
        Dim settings = Registry.CurrentUser.CreateSubKey(SettingsPath)
        For Each value In _saved
            settings.SetValue(value.Key, value.Value)
        Next
    End Sub

#Region "jobs"

    ' The grid shown is the device code for this minute, drawn at the window's width, and
    ' the countdown shows the seconds left in the minute.
    <Fact>
    Public Sub GridShowsTheDeviceCodeOfThisMinuteWithCountdown()
        RunProgram(Sub(form)
                       ' Keeps the message loop running for 1.2 seconds so the window's timer has
                       ' ticked and set the fields read below.
                       Pump(1200)
                       ' The remote seed is empty because the test starts with no settings, so
                       ' only the built-in 6x6 profile with no seed exists.
                       Dim expected = Engine.GenerateCAP(6, Field(form, "_message"), DeviceSeed(form, ""), Nothing)
                       Assert.Equal(expected, Field(form, "_CAP"))
                       ' 36 digits is one digit for each cell of the 6x6 grid.
                       Assert.Matches("^[0-9]{36}$", expected)
                       ' Accepts the minute of two seconds ago so a tick just before the minute
                       ' turns still passes. For example, at 10:05:01 a tick from 10:04:59 holds
                       ' 4, which Now.AddSeconds(-2).Minute also gives.
                       Assert.Contains(Field(form, "_thisMinute"), {Now.AddSeconds(-2).Minute, Now.Minute})
                       Assert.InRange(form.Width, form.MinimumSize.Width, form.MaximumSize.Width)
                       Assert.Equal(form.ClientSize.Width, form.BackgroundImage.Width)
                       ' The bar shows the seconds left after the tick's second: 59 - second.
                       Assert.Contains((form.prgCounter.Value + Now.Second) Mod 60, {59, 0})
                   End Sub)
    End Sub

    ' Transaction data gives one grid from the transaction seed, then "complete" once the
    ' minute has passed, and the plain device seed again.
    <Fact>
    Public Sub TransactionShowsOneGridFromItsSeedThenCompletes()
        ' Filled on the UI thread by the dialog handler and checked only after RunProgram has
        ' joined that thread.
        Dim completeCaption As String = Nothing
        RunProgram(Sub(form)
                       ' Registered before the click because PerformClick does not return while
                       ' the input box is modal. The watcher's timer ticks inside that box's own
                       ' loop.
                       WhenDialogOpens(Sub(box)
                                           box.Controls.OfType(Of TextBox).Single.Text = "PAY 100 TO 12345678"
                                           box.AcceptButton.PerformClick()
                                       End Sub)
                       ' Returns only after the input box has been answered, so the button text
                       ' can be checked at once.
                       form.tslTransaction.PerformClick()
                       Assert.Equal("Cancel Verify", form.tslTransaction.Text)
                       Pump(1200)
                       Assert.True(form.tslVerifying.Visible)
                       ' The transaction seed is built on the plain device seed (no remote seed)
                       ' and the exact text typed into the box.
                       Dim transactionSeed = Engine.GetTransactionSeed(DeviceSeed(form, ""), "PAY 100 TO 12345678")
                       Assert.Equal(Engine.GenerateCAP(6, Field(form, "_message"), transactionSeed, Nothing), Field(form, "_CAP"))

                       ' As if it began a minute ago: the countdown runs out at the next tick or the one after.
                       SetField(form, "_transactionPointInTime", Now.Second + 2)
                       ' The completion message box is closed without pressing a button, and its
                       ' caption is kept for the check after the run.
                       WhenDialogOpens(Sub(box)
                                           completeCaption = box.Text
                                           box.Close()
                                       End Sub)
                       ' 2.5 seconds covers the two ticks within which the countdown can run out.
                       Pump(2500)
                       Assert.Equal("Transaction", form.tslTransaction.Text)
                       Assert.Equal(DeviceSeed(form, ""), Field(form, "_seed"))
                   End Sub)
        ' Stays Nothing, and fails here, if no completion box opened during the run.
        Assert.Equal("Fenrirex Desktop Authenticator", completeCaption)
    End Sub

    ' A profile added in the editor is stored in HKCU with its seed encrypted, and choosing it
    ' draws an 8x8 grid from the device and remote seeds.
    <Fact>
    Public Sub ProfileAddedInEditorIsStoredEncryptedAndDrawsItsGrid()
        RunProgram(Sub(form)
                       ' The seed is typed in lower case. The checks below expect it stored and
                       ' used in upper case.
                       EditProfiles(form, Sub(grid) grid.Rows.Add("Work", "8x8", "abcde12345"))
                       Dim settings = Registry.CurrentUser.OpenSubKey(SettingsPath)
                       ' A multi-string value comes back as a String array, and Assert.Equal
                       ' compares it element by element.
                       Assert.Equal({"Default", "Work"}, settings.GetValue("ProfileNames"))
                       Assert.Equal({"6x6", "8x8"}, settings.GetValue("MatrixSizes"))
                       ' Index 1 is the Work profile, because the built-in Default profile stays
                       ' at index 0.
                       Dim stored = CStr(settings.GetValue("RemoteSeeds")(1))
                       Assert.DoesNotContain("ABCDE12345", stored)
                       ' The key is the shown hardware ID joined with the Windows account name, so
                       ' the stored seed decrypts only for this device and user.
                       Assert.Equal("ABCDE12345", FIPSCrypto.Decrypt(stored, form.txtHardwareID.Text & WindowsIdentity.GetCurrent.Name))

                       ' Setting SelectedItem raises the selection change at once, so the registry
                       ' and the grid are read without pumping.
                       form.cmbActiveProfile.SelectedItem = "Work"
                       Assert.Equal("Work", settings.GetValue("CurrentProfile"))
                       Assert.Equal(Engine.GenerateCAP(8, Field(form, "_message"), DeviceSeed(form, "ABCDE12345"), Nothing), Field(form, "_CAP"))
                       ' 64 digits is one digit for each cell of the 8x8 grid.
                       Assert.Equal(64, CStr(Field(form, "_CAP")).Length)
                   End Sub)
    End Sub

    ' Theme, always-on-top and the options panel are kept between runs.
    <Fact>
    Public Sub ThemeOnTopAndOptionsAreKeptBetweenRuns()
        RunProgram(Sub(form)
                       ' SelectedIndex is set from the enum value below, which works only because
                       ' the items list the names in enum order.
                       Assert.Equal([Enum].GetNames(GetType(GridGraphics.MatrixThemes)), form.cmbBackground.Items.Cast(Of String))
                       form.cmbBackground.SelectedIndex = GridGraphics.MatrixThemes.Black
                       form.chkAlwaysOnTop.Checked = True
                       ' Toggles the options panel from hidden to shown. The second run checks
                       ' that the shown state was kept.
                       form.tslOptions.PerformClick()
                   End Sub)
        ' A fresh program instance in the same test. The settings survive because only the
        ' constructor and Dispose clear the key.
        RunProgram(Sub(form)
                       Assert.Equal(GridGraphics.MatrixThemes.Black, form.cmbBackground.SelectedIndex)
                       ' The top-left pixel of the drawn background is taken as the theme's
                       ' colour.
                       Assert.Equal(Color.Black.ToArgb, CType(form.BackgroundImage, Bitmap).GetPixel(0, 0).ToArgb)
                       Assert.True(form.TopMost)
                       Assert.True(form.grbTheme.Visible)
                       Assert.Equal("Hide Options", form.tslOptions.Text)
                   End Sub)
    End Sub

    ' A double click makes the window a borderless square showing the grid alone; dragging
    ' it moves it at half opacity.
    <Fact>
    Public Sub DoubleClickMakesItSeeThroughAndDragMovesItAtHalfOpacity()
        RunProgram(Sub(form)
                       ' Calls the protected OnDoubleClick, so the form's own override runs as it
                       ' would for a real double click.
                       Raise(form, "OnDoubleClick", EventArgs.Empty)
                       Assert.Equal(FormBorderStyle.None, form.FormBorderStyle)
                       Assert.False(form.panControls.Visible)
                       Assert.Null(form.BackgroundImage)
                       ' Without its background image, the window's grid is held in
                       ' BlendedBackground at the client width.
                       Assert.Equal(form.ClientSize.Width, form.BlendedBackground.Width)
                       Assert.Equal(form.Width, form.Height)

                       Dim start = form.Location
                       ' Pressing at (10,10) and moving to (30,25) is a drag of 20 right and 15
                       ' down, which the location check expects.
                       Raise(form, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
                       Raise(form, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, 30, 25, 0))
                       ' Compared to two decimal places, since Opacity is stored with limited
                       ' precision.
                       Assert.Equal(0.5, form.Opacity, 2)
                       Assert.Equal(New Point(start.X + 20, start.Y + 15), form.Location)
                       Raise(form, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 30, 25, 0))
                       Assert.Equal(1.0, form.Opacity, 2)
                   End Sub)
    End Sub

    ' The hardware ID shown for enrolment is 16 letters and digits, the same at every start.
    <Fact>
    Public Sub HardwareIdIsSixteenAlphanumericsAndStable()
        ' Read on the UI thread during the first run and compared on the test thread and in the
        ' second run.
        Dim shown As String = Nothing
        RunProgram(Sub(form) shown = form.txtHardwareID.Text)
        Assert.Matches("^[A-Za-z0-9]{16}$", shown)
        RunProgram(Sub(form) Assert.Equal(shown, form.txtHardwareID.Text))
    End Sub

#End Region

#Region "rules and error paths"

    <Fact>
    Public Sub EditorDropsNamelessRowsAndRefusesSeedsNotTenLong()
        Dim warned As Boolean
        RunProgram(Sub(form)
                       EditProfiles(form, Sub(grid)
                                              ' This row has a valid seed but no name, so it is
                                              ' dropped without a warning.
                                              grid.Rows.Add("", "8x8", "abcde12345")
                                              ' A three-character seed is refused with a warning,
                                              ' but the row itself is kept with no seed.
                                              grid.Rows.Add("Short", "8x8", "abc")
                                              ' Registered inside change so the watcher is running
                                              ' when cmdOk is clicked and the warning box opens
                                              ' inside that click.
                                              WhenDialogOpens(Sub(box)
                                                                  warned = True
                                                                  box.Close()
                                                              End Sub)
                                          End Sub)
                   End Sub)
        ' Read after the program has closed, so everything the editor saved is already written.
        Dim settings = Registry.CurrentUser.OpenSubKey(SettingsPath)
        Assert.True(warned)
        Assert.Equal({"Default", "Short"}, settings.GetValue("ProfileNames"))
        Assert.Equal({"6x6", "8x8"}, settings.GetValue("MatrixSizes"))
        ' "-" marks a profile with no seed: Default never had one and Short's was refused.
        Assert.Equal({"-", "-"}, settings.GetValue("RemoteSeeds"))
    End Sub

    <Fact>
    Public Sub RemovingEveryProfileLeavesADefaultOne()
        RunProgram(Sub(form)
                       EditProfiles(form, Sub(grid)
                                              ' An empty seed is allowed, so this row is accepted
                                              ' without a warning.
                                              grid.Rows.Add("Work", "8x8", "")
                                              ' Row 0 twice: after the first removal the next row
                                              ' moves up to index 0.
                                              For Each row In {0, 0}
                                                  grid.CurrentCell = grid.Rows(row).Cells(0)
                                                  ' The grid's owning form is the editor, whose Remove
                                                  ' menu deletes the current row.
                                                  CType(grid.FindForm, frmEdit).mnuRemove.PerformClick()
                                              Next
                                          End Sub)
                       ' With every row removed, the program restores a Default profile when the
                       ' editor closes.
                       Assert.Equal("Default", form.cmbActiveProfile.Text)
                   End Sub)
        Dim settings = Registry.CurrentUser.OpenSubKey(SettingsPath)
        Assert.Equal({"Default"}, settings.GetValue("ProfileNames"))
        Assert.Equal({"6x6"}, settings.GetValue("MatrixSizes"))
    End Sub

    <Fact>
    Public Sub RemoteSeedThatDoesNotDecodeLeavesTheDeviceSeed()
        Dim settings = Registry.CurrentUser.CreateSubKey(SettingsPath)
        ' Written as MultiString, the same kind the program reads its profile lists back as.
        settings.SetValue("ProfileNames", {"Default"}, RegistryValueKind.MultiString)
        settings.SetValue("MatrixSizes", {"6x6"}, RegistryValueKind.MultiString)
        ' A remote seed that does not decrypt with this device and user's key.
        settings.SetValue("RemoteSeeds", {"bm90IGEgc2VlZCBmb3IgdGhpcyB1c2Vy"}, RegistryValueKind.MultiString)
        settings.SetValue("CurrentProfile", "Default")
        RunProgram(Sub(form)
                       ' The seed in use falls back to the device seed with an empty remote seed.
                       Assert.Equal(DeviceSeed(form, ""), Field(form, "_seed"))
                       ' The editor shows that profile's seed column as empty rather than as the
                       ' stored text.
                       EditProfiles(form, Sub(grid) Assert.Equal("", CStr(grid.Rows(0).Cells(2).Value)))
                   End Sub)
    End Sub

    <Fact>
    Public Sub CancelledTransactionInputKeepsThePlainSeed()
        RunProgram(Sub(form)
                       ' Cancelling the input box must leave the button text, the verifying label
                       ' and the seed as they were.
                       WhenDialogOpens(Sub(box) box.CancelButton.PerformClick())
                       form.tslTransaction.PerformClick()
                       Assert.Equal("Transaction", form.tslTransaction.Text)
                       Pump(1200)
                       Assert.False(form.tslVerifying.Visible)
                       Assert.Equal(DeviceSeed(form, ""), Field(form, "_seed"))
                   End Sub)
    End Sub

    <Fact>
    Public Sub CancellingAVerificationRedrawsTheDeviceGrid()
        RunProgram(Sub(form)
                       WhenDialogOpens(Sub(box)
                                           box.Controls.OfType(Of TextBox).Single.Text = "PAY 100 TO 12345678"
                                           box.AcceptButton.PerformClick()
                                       End Sub)
                       form.tslTransaction.PerformClick()
                       Pump(1200)
                       ' A second click while verifying cancels the transaction. The device grid
                       ' is checked without pumping, so the redraw happens at once.
                       form.tslTransaction.PerformClick()
                       Assert.Equal(Engine.GenerateCAP(6, Field(form, "_message"), DeviceSeed(form, ""), Nothing), Field(form, "_CAP"))
                   End Sub)
    End Sub

    <Fact>
    Public Sub DeviceIdDropsVMwareAndPunctuationAndKeepsSixteen()
        ' A private shared method, so it is reached through reflection.
        Dim parse = GetType(frmSoftToken).GetMethod("ParseDeviceID", BindingFlags.NonPublic Or BindingFlags.Static)
        ' The prefix is dropped, spaces and hyphens are removed, and only the first 16 characters
        ' are kept, so the trailing "7890" is cut.
        Assert.Equal("564d12ab34cd56ef", parse.Invoke(Nothing, {"VMware-56 4d 12 ab 34 cd 56 ef-78 90"}))
        ' Slash, plus and equals signs are removed, leaving only the letters and digits.
        Assert.Equal("ab12", parse.Invoke(Nothing, {"a/b+1=2"}))
    End Sub

#End Region

#Region "driving the program"

    ''' <summary>Starts the program, gives its window to drive once shown, then closes it.</summary>
    Private Shared Sub RunProgram(drive As Action(Of frmSoftToken))
        ' Cleared so a failure from an earlier run cannot fail this one.
        _failure = Nothing
        ' Main runs a message loop that blocks until the window closes, so it gets a thread of its
        ' own.
        Dim ui As New Thread(Sub()
                                 ' A Forms timer ticks on the thread that created it once that
                                 ' thread's loop runs. Created before Main, it fires inside Main's
                                 ' loop.
                                 Dim starter As New Windows.Forms.Timer With {.Interval = 100}
                                 AddHandler starter.Tick, Sub()
                                                              ' Forms owned by another thread report
                                                              ' InvokeRequired, so only this run's window is
                                                              ' taken.
                                                              Dim form = Application.OpenForms.OfType(Of frmSoftToken).FirstOrDefault(Function(f) Not f.InvokeRequired)
                                                              If form Is Nothing OrElse Not form.Visible Then Exit Sub
                                                              ' Stopped before drive, because drive pumps messages
                                                              ' and would otherwise re-enter this handler.
                                                              starter.Stop()
                                                              Try
                                                                  drive(form)
                                                              Catch ex As Exception
                                                                  ' Kept rather than thrown, so the window still
                                                                  ' closes, Main returns and the thread ends.
                                                                  _failure = ex
                                                              End Try
                                                              ' Closing the main window ends Main's message loop.
                                                              form.Close()
                                                          End Sub
                                 starter.Start()
                                 frmSoftToken.Main()
                                 starter.Dispose()
                                 ' The editor's default instance ends with the program, as its thread does.
                                 Global.Fenrirex.DesktopAuthenticator.My.MyProject.Forms.frmEdit = Nothing
                             End Sub)
        ' Windows Forms needs a single-threaded apartment for its dialogs and controls.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' A dialog that nobody answers keeps the thread blocked, and the test then fails here
        ' after 20 seconds.
        Assert.True(ui.Join(20000), "the window did not close")
        ' ToString keeps the UI thread's stack trace in the test result.
        If _failure IsNot Nothing Then Throw New Xunit.Sdk.XunitException(_failure.ToString)
    End Sub

    ''' <summary>Answers the next dialog the program opens, from inside that dialog's message loop.</summary>
    Private Shared Sub WhenDialogOpens(answer As Action(Of Form))
        ' Created on the current UI thread, so it also ticks inside any modal loop that thread
        ' enters.
        Dim watch As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler watch.Tick, Sub()
                                   ' The last open form that is neither the main window nor the
                                   ' editor, meaning the newest message or input box.
                                   Dim dialog = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) Not f.InvokeRequired AndAlso f.Visible AndAlso TypeOf f IsNot frmSoftToken AndAlso TypeOf f IsNot frmEdit)
                                   If dialog Is Nothing Then Exit Sub
                                   watch.Stop()
                                   ' One-shot: it answers one dialog, then is stopped and
                                   ' released.
                                   watch.Dispose()
                                   Try
                                       answer(dialog)
                                   Catch ex As Exception
                                       _failure = ex
                                       ' Closing the dialog lets its modal call return, so the run
                                       ' can end instead of waiting for the timeout.
                                       dialog.Close()
                                   End Try
                               End Sub
        watch.Start()
    End Sub

    ''' <summary>Shows the options, opens the profile editor with Edit, lets change alter its grid, then presses Ok.</summary>
    Private Shared Sub EditProfiles(form As frmSoftToken, change As Action(Of DataGridView))
        Dim watch As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler watch.Tick, Sub()
                                   ' Waits until the editor opened by Edit is visible.
                                   Dim editor = Application.OpenForms.OfType(Of frmEdit).FirstOrDefault(Function(f) Not f.InvokeRequired AndAlso f.Visible)
                                   If editor Is Nothing Then Exit Sub
                                   watch.Stop()
                                   watch.Dispose()
                                   Try
                                       change(editor.dgvProfiles)
                                       editor.cmdOk.PerformClick()
                                   Catch ex As Exception
                                       _failure = ex
                                       ' Answers Yes to any box that closing the editor opens, so
                                       ' Close does not block.
                                       WhenDialogOpens(Sub(box) box.DialogResult = DialogResult.Yes)
                                       editor.Close()
                                   End Try
                               End Sub
        watch.Start()
        ' Shows the options first, because PerformClick does nothing on a hidden button. This
        ' assumes the options start hidden.
        form.tslOptions.PerformClick()
        ' Modal: returns after the editor's Ok has been handled.
        form.cmdEdit.PerformClick()
    End Sub

    ''' <summary>
    ''' Waits while still handling messages so timers tick. A plain Thread.Sleep would freeze the
    ''' window for the whole wait.
    ''' </summary>
    Private Shared Sub Pump(milliseconds As Integer)
        Dim until = Now.AddMilliseconds(milliseconds)
        While Now < until
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    Private Shared Function DeviceSeed(form As frmSoftToken, remoteSeed As String) As Byte()
        ' Rebuilds the device seed from the form's private type seed, its shown hardware ID and
        ' the given remote seed.
        Return Engine.GetDeviceSeed(Field(form, "_deviceTypeSeed"), form.txtHardwareID.Text, remoteSeed)
    End Function

    Private Shared Function Field(form As frmSoftToken, name As String) As Object
        ' GetField gives Nothing for a misspelled or renamed field, and the call then fails with a
        ' null reference.
        Return GetType(frmSoftToken).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form)
    End Function

    Private Shared Sub SetField(form As frmSoftToken, name As String, value As Object)
        GetType(frmSoftToken).GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(form, value)
    End Sub

    ''' <summary>Raises a user event (a click, a mouse move) on the window.</summary>
    Private Shared Sub Raise(form As Form, onEvent As String, args As EventArgs)
        ' Looks up Control's protected On method. Invoking it on the form dispatches to the form's
        ' own override.
        GetType(Control).GetMethod(onEvent, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {args})
    End Sub

#End Region

End Class
