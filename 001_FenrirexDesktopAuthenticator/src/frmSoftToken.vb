' Shows a time-based PIN grid that is rebuilt every minute from a seed made from this machine's
' hardware identity and the active profile's remote seed. Main loads settings from a per-user
' registry key before the form is shown. The Load handler then builds the seed, restores the
' window and starts the timer. Each tick updates the seconds countdown and redraws the grid when
' the minute changes. Entering transaction data mixes that data into the seed through GetSeed and
' switches the tick to a one-minute verification countdown, after which the data is cleared and
' the seed rebuilt. Profile, theme, transparency and size changes all end in DrawTokenImage, and
' window state is written back to the registry on close.
#Region ".net imports"
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Management
Imports Fenrirex.PinGrid.GridGraphics
Imports Fenrirex.PinGrid
Imports System.Text.RegularExpressions
Imports Microsoft.WindowsAPICodePack.Taskbar

#End Region

Public Class frmSoftToken
#Region "global variables"
    ''' <summary>
    ''' Passed unchanged as the first argument to Engine.GetDeviceSeed on every GetSeed call.
    ''' </summary>
    Private _deviceTypeSeed As String = "dab35163-9f4d-4928-b37f-42b51a4fe92f456df29d-8013-4406-ae9e-e2adc62bf7e5"
    Private _systemID As String
    ''' <summary>
    ''' Writable key opened in Main, three subkeys below HKCU\SOFTWARE; every setting read and write
    ''' in this form goes through it.
    ''' </summary>
    Private _registryIO As RegistryKey
    ''' <summary>
    ''' 100 can never equal Now.Minute (0 to 59), so the first normal tick always redraws and
    ''' records the real minute.
    ''' </summary>
    Private _thisMinute As Integer = 100
    ''' <summary>
    ''' Rebuilt by GetSeed whenever the profile, the profile list or the transaction data changes;
    ''' DrawTokenImage feeds it to GenerateCAP.
    ''' </summary>
    Private _seed() As Byte
    Private _message As String
    ''' <summary>
    ''' Kept between draws so DrawTokenImage(False) can re-render at a new size without generating a
    ''' new code.
    ''' </summary>
    Private _CAP As String
    ''' <summary>
    ''' Comes from GetMatrixSize and is passed to GenerateCAP as the grid dimension.
    ''' </summary>
    Private _matrixSize As Integer
    Private _PINgrid As GridGraphics
    Private _transparent As Boolean
    Private _theme As MatrixThemes
    Private _options As Boolean
    Private _isFormBeingDragged As Boolean
    Private _isFormBeingResized As Boolean
    Private _mouseDownX As Integer
    Private _mouseDownY As Integer
    ''' <summary>
    ''' Non-empty data puts the tick into verification mode; GetSeed also folds it into the seed.
    ''' </summary>
    Private _transactionData As String
    ''' <summary>
    ''' Second of the minute at which the verification countdown began; 0 means the next tick must
    ''' start it.
    ''' </summary>
    Private _transactionPointInTime As Integer
    ''' <summary>
    ''' Seconds left in verification, counted down from 59.
    ''' </summary>
    Private _transactionCounter As Integer

#End Region

#Region "loaders"
    ''' <summary>
    ''' STAThread is required for Windows Forms. Private fields are filled directly on the new
    ''' instance before it is shown, and ShowDialog runs the message loop itself.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        Dim form As New frmSoftToken
        Application.EnableVisualStyles()
        Application.DoEvents()
        Try
            ' CreateSubKey opens the subkey if it exists and creates it if not. Each reassignment
            ' keeps only the deepest key, which stays open for the form's lifetime.
            form._registryIO = Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
            form._registryIO = form._registryIO.CreateSubKey("Fenrirex")
            form._registryIO = form._registryIO.CreateSubKey(Application.ProductName)
            'initialize default values
            If Not form._registryIO.GetValueNames.Contains("ProfileNames") Then
                ' ProfileNames, MatrixSizes and RemoteSeeds are parallel lists indexed by profile
                ' position; "-" marks a profile with no remote seed.
                form._registryIO.SetValue("ProfileNames", New String() {"Default"}, RegistryValueKind.MultiString)
                form._registryIO.SetValue("MatrixSizes", New String() {"6x6"}, RegistryValueKind.MultiString)
                form._registryIO.SetValue("RemoteSeeds", New String() {"-"}, RegistryValueKind.MultiString)
                form._registryIO.SetValue("CurrentProfile", "Default")
            End If
            ' Must be set before the profile combo gets a value, because selecting a profile
            ' raises cmbActiveProfile_SelectedIndexChanged, which calls GetSeed and uses
            ' _systemID.
            form._systemID = GetSystemID()
            ' GetSeed and GetMatrixSize index the parallel lists by SelectedIndex, so a profile
            ' has to be selected before Load runs. An unknown stored name falls back to the first
            ' profile.
            form.cmbActiveProfile.Items.AddRange(form._registryIO.GetValue("ProfileNames"))
            If form.cmbActiveProfile.Items.Contains(form._registryIO.GetValue("CurrentProfile")) Then
                form.cmbActiveProfile.Text = CStr(form._registryIO.GetValue("CurrentProfile"))
            Else
                form.cmbActiveProfile.Text = CStr(form.cmbActiveProfile.Items(0))
            End If

            ' Absent values come back as Nothing, which CBool turns into False and CInt into 0, so
            ' a first run starts opaque, with theme 0 and the options hidden.
            form._transparent = CBool(form._registryIO.GetValue("Transparent"))
            form._theme = CInt(form._registryIO.GetValue("Theme"))
            ' Raises cmbBackground_SelectedIndexChanged, which stores the theme back. Its
            ' DrawTokenImage call fails inside that handler's Try because the grid renderer is
            ' only created in Load.
            form.cmbBackground.SelectedIndex = form._theme
            form._options = CBool(form._registryIO.GetValue("Options"))
            form.grbTheme.Visible = form._options
            form.grbProfile.Visible = form._options
            form._matrixSize = form.GetMatrixSize
        Catch ex As Exception
            ' Any failure here ends startup before the form is shown.
            MsgBox("An error occurred while starting the " & Application.ProductName & ": " & ex.Message, MsgBoxStyle.Critical, Application.ProductName & " Error")
            Application.Exit()
            Exit Sub
        End Try
        'Setting up option panel
        form.txtHardwareID.Text = form._systemID
        form.ShowDialog()
    End Sub

    Private Sub frmSoftToken_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The seed must exist before DrawTokenImage runs at the end of Load.
            _seed = GetSeed()
        Catch ex As Exception
            MsgBox("An error occurred accessing the seed data: " & ex.Message, MsgBoxStyle.Critical, Application.ProductName & " Error")
            Application.Exit()
        End Try

        Me.Text = Application.ProductName
        chkAlwaysOnTop.Checked = CBool(_registryIO.GetValue("OnTop"))
        Dim lastLocation As New System.Drawing.Point
        lastLocation.X = CInt(_registryIO.GetValue("LastX"))
        lastLocation.Y = CInt(_registryIO.GetValue("LastY"))
        Me.Location = lastLocation
        ' A stored width of 0 on first run becomes the minimum width. Height is not stored because
        ' SetSizes derives it from the width.
        Me.Width = Math.Max(CInt(_registryIO.GetValue("Width")), MinimumSize.Width)
        ' The renderer is sized to the client width so the grid fills a square at the top of the
        ' form.
        _PINgrid = New GridGraphics(_theme, Me.ClientSize.Width)
        If _options Then
            tslOptions.Text = "Hide Options"
        Else
            tslOptions.Text = "Show Options"
        End If
        Me.TopMost = chkAlwaysOnTop.Checked
        ' Runs before DrawTokenImage because changing the border style and sizes changes
        ' ClientSize.Width, which becomes the grid size.
        SetTrasparent()
        DrawTokenImage()
        timTimer.Start()
    End Sub

    ''' <summary>
    ''' Theme and CurrentProfile are already saved by their change handlers, so only window state is
    ''' written here.
    ''' </summary>
    Private Sub frmSoftToken_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        timTimer.Stop()
        _registryIO.SetValue("OnTop", chkAlwaysOnTop.Checked)
        _registryIO.SetValue("Width", Me.Width)
        _registryIO.SetValue("Transparent", _transparent)
        _registryIO.SetValue("Options", _options)
        _registryIO.SetValue("LastX", Me.Location.X)
        _registryIO.SetValue("LastY", Me.Location.Y)
    End Sub

    ''' <summary>
    ''' One of three branches runs on each tick: normal display, start of a transaction countdown,
    ''' or an active countdown. While minimized it only clears taskbar progress; _thisMinute is left
    ''' stale, so a missed minute is redrawn on the first tick after restore.
    ''' </summary>
    Private Sub timTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timTimer.Tick
        If Me.WindowState = FormWindowState.Minimized Then
            If TaskbarManager.IsPlatformSupported Then
                TaskbarManager.Instance.SetProgressState(TaskbarProgressBarState.NoProgress)
            End If
            Me.Text = Application.ProductName
            Exit Sub
        End If
        If String.IsNullOrEmpty(_transactionData) Then
            'transaction has not yet been initiated
            tslVerifying.Visible = False
            tslOptions.Visible = True
            Try
                ' Seconds left in the current minute: second 0 gives 59 and second 15 gives 44, so
                ' the value runs from 59 down to 0.
                prgCounter.Value = 60 - Now.Second - 1
                If TaskbarManager.IsPlatformSupported Then
                    'only visible if we're being hosted, and not running transparent, or if we are minimized
                    TaskbarManager.Instance.SetProgressValue(60 - Now.Second - 1, 59)
                Else
                    If _transparent Then
                        ' The countdown goes into the title only when there is no taskbar progress
                        ' bar and the in-form bar is hidden by transparent mode.
                        Me.Text = (60 - Now.Second - 1).ToString & " " & Application.ProductName
                    Else
                        Me.Text = Application.ProductName
                    End If
                End If
                ' The CAP message is a minute stamp, so the grid needs regenerating only when the
                ' minute changes.
                If Now.Minute <> _thisMinute Then
                    _thisMinute = Now.Minute
                    DrawTokenImage()
                End If
            Catch ex As Exception
                'something went wrong, but nothing to do now
            End Try
        ElseIf _transactionPointInTime = 0 Then
            'transaction data awaiting point of time
            Me._transactionPointInTime = DateTime.Now.Second
            ' The verification countdown always starts full, whatever second it begins on.
            _transactionCounter = 59
            prgCounter.Value = _transactionCounter
            If TaskbarManager.IsPlatformSupported Then
                'only visible if we're being hosted, and not running transparent, or if we are minimized
                TaskbarManager.Instance.SetProgressValue(_transactionCounter, 59)
            Else
                If _transparent Then
                    Me.Text = (_transactionCounter).ToString & " " & Application.ProductName
                Else
                    Me.Text = Application.ProductName
                End If
            End If
            tslVerifying.Visible = True
            tslOptions.Visible = False
            ' Regenerates the code with _seed, which tslTransaction_Click already rebuilt to
            ' include the transaction data.
            DrawTokenImage()
        Else
            'transaction set, point of time established
            _transactionCounter = 60 - DateTime.Now.Second + _transactionPointInTime - 1
            If _transactionCounter >= 60 Then
                _transactionCounter = _transactionCounter - 60
            End If
            ' The second test catches a tick that skipped the zero second. With start 20, a tick
            ' at second 19 gives 0, but if that tick is missed, second 20 gives 59, which is above
            ' the value last shown, so the countdown still ends.
            If _transactionCounter <= 0 Or _transactionCounter > prgCounter.Value Then
                'transaction complete
                _transactionCounter = 0
                _transactionPointInTime = 0
                _transactionData = String.Empty
                ' Rebuilt after the data is cleared, so the seed no longer includes the
                ' transaction.
                _seed = GetSeed()
                ' The timer is stopped while the modal message box is open so its message loop
                ' does not deliver further ticks.
                timTimer.Stop()
                tslTransaction.Text = "Transaction"
                ' Shows the size-only GenerateMatrix image. The normal branch redraws the regular
                ' grid only when it sees a new minute.
                Me.BackgroundImage = _PINgrid.GenerateMatrix(6)
                prgCounter.Value = 0
                If TaskbarManager.IsPlatformSupported Then
                    TaskbarManager.Instance.SetProgressState(TaskbarProgressBarState.NoProgress)
                End If
                MessageBox.Show("Transaction verification complete.", "Fenrirex Desktop Authenticator", MessageBoxButtons.OK)
                timTimer.Start()
            Else
                'transaction cycle counting down
                If tslVerifying.ForeColor = Color.LightCoral Then
                    tslVerifying.ForeColor = Color.Red
                Else
                    tslVerifying.ForeColor = Color.LightCoral
                End If
            End If
            ' After completion the counter is 0, so the bars end empty.
            prgCounter.Value = _transactionCounter
            If TaskbarManager.IsPlatformSupported Then
                TaskbarManager.Instance.SetProgressValue(_transactionCounter, 59)
            Else
                If _transparent Then
                    Me.Text = (_transactionCounter).ToString & " " & Application.ProductName
                Else
                    Me.Text = Application.ProductName
                End If
            End If


        End If
    End Sub

    ''' <summary>
    ''' Passing False reuses the existing _CAP and only re-renders at the current size and theme;
    ''' ResizeEnd uses this.
    ''' </summary>
    Private Sub DrawTokenImage(Optional ByVal newCAP As Boolean = True)
        If newCAP Then
            ' UTC stamp from year to minute (12 digits) plus four zero characters, 16 characters
            ' in all. It is the same for the whole minute, so redraws within a minute give the
            ' same code.
            _message = Now.ToUniversalTime.ToString("yyyyMMddHHmm") & "0000"
            _CAP = Fenrirex.PinGrid.Engine.GenerateCAP(_matrixSize, _message, _seed, Nothing)
        End If
        _PINgrid.MatrixSizeDPI = Me.ClientSize.Width
        _PINgrid.MatrixTheme = _theme
        ' Exactly one of the two image slots is filled, so switching modes leaves no stale grid in
        ' the other.
        If _transparent Then
            Me.BackgroundImage = Nothing
            Me.BlendedBackground = _PINgrid.GenerateMatrix(_CAP)
        Else
            BlendedBackground = Nothing
            Me.BackgroundImage = _PINgrid.GenerateMatrix(_CAP)
        End If
        ' Forces an immediate repaint instead of waiting for the next paint message.
        Refresh()
    End Sub
#End Region

#Region "frame control"
    Private Sub chkOnTop_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAlwaysOnTop.CheckedChanged
        Me.TopMost = chkAlwaysOnTop.Checked
    End Sub

    ''' <summary>
    ''' Stops the timer and shows the placeholder grid while the editor is open, then reloads the
    ''' profile list, because the editor may have rewritten the registry lists. The previous profile
    ''' is reselected by name if it still exists, otherwise the first one is used.
    ''' </summary>
    Private Sub cmdSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        timTimer.Stop()
        Dim selectedProfile As String = cmbActiveProfile.Text
        Me.BackgroundImage = _PINgrid.GenerateMatrix(6)
        prgCounter.Value = 0
        Me.Text = Application.ProductName
        If TaskbarManager.IsPlatformSupported Then
            TaskbarManager.Instance.SetProgressState(TaskbarProgressBarState.NoProgress)
        End If
        frmEdit.TopMost = Me.TopMost
        frmEdit.systemID = _systemID
        ' frmEdit is the default form instance; ShowDialog blocks here until it closes.
        frmEdit.ShowDialog()
        cmbActiveProfile.Items.Clear()
        cmbActiveProfile.Items.AddRange(_registryIO.GetValue("ProfileNames"))
        If cmbActiveProfile.Items.Contains(selectedProfile) Then
            ' Setting the selection also raises cmbActiveProfile_SelectedIndexChanged; the
            ' explicit reload that follows makes sure size, seed and grid match the new lists.
            cmbActiveProfile.SelectedItem = selectedProfile
        Else
            cmbActiveProfile.SelectedIndex = 0
        End If
        _matrixSize = GetMatrixSize()
        _seed = GetSeed()
        DrawTokenImage()
        timTimer.Start()
    End Sub

    Private Sub panControls_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles panControls.Resize
        ' Makes the right margin equal to the left one: a 300-pixel panel with a control at X = 6
        ' gives a width of 288.
        prgCounter.Width = panControls.Width - prgCounter.Location.X * 2
        grbTheme.Width = panControls.Width - grbTheme.Location.X * 2
        grbProfile.Width = panControls.Width - grbProfile.Location.X * 2
    End Sub

    ''' <summary>
    ''' Also raised during Main's setup and after the profile list reloads. The selection is saved
    ''' right away so it survives an abnormal exit.
    ''' </summary>
    Private Sub cmbActiveProfile_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbActiveProfile.SelectedIndexChanged
        _registryIO.SetValue("CurrentProfile", cmbActiveProfile.Text)
        Try
            _seed = GetSeed()
            _matrixSize = GetMatrixSize()
            DrawTokenImage()
        Catch ex As Exception
            'occurs when something has been changed but the edit is cancelled.  No problem.
        End Try
    End Sub

    Private Sub cmbBackground_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbBackground.SelectedIndexChanged
        _registryIO.SetValue("Theme", cmbBackground.SelectedIndex)
        _theme = CType(cmbBackground.SelectedIndex, MatrixThemes)
        Try
            DrawTokenImage()
        Catch ex As Exception
            'occurs when something has been changed but the edit is cancelled.  No problem.
        End Try
    End Sub

#End Region

#Region "objects"

    ''' <summary>
    ''' Combines the fixed device string, the system ID and the active profile's remote seed into
    ''' the device seed. When a transaction is pending, that seed is passed on to derive a
    ''' transaction-specific seed.
    ''' </summary>
    Private Function GetSeed() As Byte()
        Dim remoteSeed As String = GetRemoteSeedFromProfile()
        Dim value() As Byte = Engine.GetDeviceSeed(_deviceTypeSeed, _systemID, remoteSeed)
        If Not String.IsNullOrEmpty(_transactionData) Then
            value = Engine.GetTransactionSeed(value, _transactionData)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Reads the machine UUID through WMI. If it is empty or matches one of the listed values
    ''' (compared case-insensitively via ToUpper), it uses a SHA-256 hash of the processor ID and
    ''' the C: volume serial instead. WMI query failures are rethrown as ApplicationException, which
    ''' Main reports before exiting.
    ''' </summary>
    Private Shared Function GetSystemID() As String
        Dim value As String = String.Empty
        'try to get this computers UUID
        Try
            Dim query As New ManagementObjectSearcher("SELECT IdentifyingNumber FROM Win32_ComputerSystemProduct")
            Dim objCollection As ManagementObjectCollection = query.Get
            If objCollection.Count > 0 Then
                ' Each returned object overwrites value, so with several results the last one
                ' wins; a missing property throws on ToString and is caught as empty.
                For Each obj As ManagementObject In query.Get()
                    Try
                        value = obj("IdentifyingNumber").ToString
                    Catch ex As Exception
                        value = String.Empty
                    End Try
                Next
            End If
        Catch ex As Exception
            Throw New ApplicationException("Error getting Computer System UUID: " & ex.Message)
        End Try
        ' if the UUID is not valid, fallback to using the combined ProcessorId and VolumeSerialNumber for C: drive hash. '
        If String.IsNullOrEmpty(value) _
                Or value.ToUpper = "TobefilledbyOEM".ToUpper _
                Or value.ToUpper = "To be filled by O.E.M.".ToUpper _
                Or value.ToUpper = "FFFFFFFF-FFFF-FFFF-FFFF-FFFFFFFFFFFF".ToUpper _
                Or value.ToUpper = "770B9BB3-3929-11E1-81F7-B9097F19F039".ToUpper _
                Or value.ToUpper = "03000200-0400-0500-0006-000700080009".ToUpper _
                Or value.ToUpper = "undetected".ToUpper _
                Or value.ToUpper = "None".ToUpper Then

            Dim ProcessorId As String = String.Empty
            Dim VolumeSerialNumber As String = String.Empty

            ' If neither query finds anything, the hashed input is just "-".
            Dim hash As New FIPSCrypto

            Try
                Dim query As New ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor")
                Dim objCollection As ManagementObjectCollection = query.Get
                If objCollection.Count > 0 Then
                    For Each obj As ManagementObject In query.Get()
                        Try
                            ProcessorId = obj("ProcessorId").ToString
                        Catch ex As Exception
                            ProcessorId = String.Empty
                        End Try
                    Next
                End If
            Catch ex As Exception
                Throw New ApplicationException("Error getting ProcessorId: " & ex.Message)
            End Try

            Try
                Dim query As New ManagementObjectSearcher("SELECT VolumeSerialNumber FROM win32_LogicalDisk WHERE DeviceID = 'C:'")
                Dim objCollection As ManagementObjectCollection = query.Get
                If objCollection.Count > 0 Then
                    For Each obj As ManagementObject In query.Get()
                        Try
                            VolumeSerialNumber = obj("VolumeSerialNumber").ToString
                        Catch ex As Exception
                            VolumeSerialNumber = String.Empty
                        End Try
                    Next
                End If
            Catch ex As Exception
                Throw New ApplicationException("Error getting VolumeSerialNumber: " & ex.Message)
            End Try

            hash.HashCypher = FIPSCrypto.HashCyphers.SHA256
            value = hash.GetHash(ProcessorId & "-" & VolumeSerialNumber)
        End If
        ' Normalization applies to both the UUID and the hash result, so stored remote seeds are
        ' keyed to the normalized form.
        value = ParseDeviceID(value)
        Return value

    End Function
    ''' <summary>
    ''' Removes a fixed substring (case-sensitive Replace), then every non-alphanumeric character,
    ''' and keeps at most 16 characters. "ABCD1234-EF56-7890-1111-222233334444" becomes
    ''' "ABCD1234EF567890".
    ''' </summary>
    Private Shared Function ParseDeviceID(ByVal inputID As String) As String
        Dim value As String
        Dim pattern As String = "[^a-zA-Z0-9]"
        ' remove all non-alphanumeric characters
        value = inputID
        value = value.Replace("VMware", "")
        value = Regex.Replace(value, pattern, "")
        'it should acctually be 16, not 20, but I accidentally included uses that are 20 characters
        If value.Length > 16 Then
            value = value.Substring(0, 16)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Picks the entry at the selected profile's position in RemoteSeeds. "-" means none; anything
    ''' else is decrypted. Both failure paths show a message and return an empty string, so a seed
    ''' is still derived, just without the remote part. An index outside the list is caught by the
    ''' outer handler.
    ''' </summary>
    Private Function GetRemoteSeedFromProfile() As String
        Dim value As String
        Dim seedCollection As New List(Of String)
        Try
            seedCollection.AddRange(_registryIO.GetValue("RemoteSeeds"))
            value = seedCollection.Item(Me.cmbActiveProfile.SelectedIndex)
            If value = "-" Then
                value = ""
            Else
                Try
                    ' The key joins the hardware ID and the current user's account name. A stored
                    ' seed therefore decrypts only for the same user on the same hardware ID, and
                    ' any change to GetSystemID invalidates every stored remote seed.
                    value = FIPSCrypto.Decrypt(value, _systemID & System.Security.Principal.WindowsIdentity.GetCurrent.Name)
                Catch ex As Exception
                    MsgBox("There was a problem decrypting the stored Remote Seed. Please re-enter it in the profile.", MsgBoxStyle.Exclamation, Application.ProductName)
                    value = ""
                End Try
            End If
        Catch ex As Exception
            MsgBox("There was a problem accessing the stored Remote Seed. Please re-enter it in the profile or contact Fenrirex support." & System.Environment.NewLine & ex.ToString, MsgBoxStyle.Critical, Application.ProductName)
            value = ""
        End Try
        ' Decrypt or the registry could yield Nothing; callers receive an empty string instead.
        If value Is Nothing Then value = ""
        Return value
    End Function

    ''' <summary>
    ''' Uses the same profile position as ProfileNames; the stored strings "6x6" and "8x8" map to
    ''' grid sizes 6 and 8.
    ''' </summary>
    Private Function GetMatrixSize() As Integer
        Dim sizeCollection As New List(Of String)
        sizeCollection.AddRange(_registryIO.GetValue("MatrixSizes"))
        Select Case sizeCollection.Item(Me.cmbActiveProfile.SelectedIndex)
            Case "6x6"
                Return 6
            Case "8x8"
                Return 8
        End Select
    End Function

    ''' <summary>
    ''' Left-pads the shorter array with zero bytes so the two align at their ends, then XORs byte
    ''' by byte. {1,2,3} with {255} becomes {1,2,3} with {0,0,255}, giving {1,2,252}.
    ''' </summary>
    Private Function GetXOR(ByVal message() As Byte, ByVal mask() As Byte) As Byte()
        Dim messageList As New List(Of Byte)
        Dim maskList As New List(Of Byte)
        Dim returnList As New List(Of Byte)
        messageList.AddRange(message)
        maskList.AddRange(mask)
        While maskList.Count < messageList.Count
            maskList.Insert(0, CByte(0))
        End While
        While messageList.Count < maskList.Count
            messageList.Insert(0, CByte(0))
        End While
        For x As Integer = 0 To messageList.Count - 1
            returnList.Add(messageList.Item(x) Xor maskList.Item(x))
        Next
        Return returnList.ToArray
    End Function

#End Region

#Region "Transparency and Sizing"
    ''' <summary>
    ''' Double-clicking the form toggles between the bordered view and the borderless grid-only
    ''' view.
    ''' </summary>
    Private Sub frmSoftToken_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        _transparent = Not _transparent
        SetTrasparent()
        DrawTokenImage()
    End Sub

    Private Sub SetTrasparent()
        ' The form is hidden while the border and panels change, so the intermediate layouts are
        ' not drawn.
        Me.Visible = False
        If _transparent Then
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            panControls.Visible = False
            panControls.Enabled = False
            stsStrip.Visible = False
            stsStrip.SizingGrip = False
            prgCounter.Visible = False
            tipForm.Active = False
            ' Swapping the border style changes the client area, so SetSizes below must run after
            ' these settings.
            Me.BackColor = Color.MidnightBlue
        Else
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
            panControls.Visible = True
            panControls.Enabled = True
            stsStrip.Visible = True
            stsStrip.SizingGrip = True
            prgCounter.Visible = True
            tipForm.Active = True
            Me.BackColor = Control.DefaultBackColor
        End If
        SetSizes()
        Me.Text = Application.ProductName
        Me.Visible = True

    End Sub

    ''' <summary>
    ''' Height is derived from width so the client area's top is a square holding the grid, with the
    ''' controls below it. With a width of 250 and options hidden, the height is 250 + bar height +
    ''' status strip height + 38. The panel sits 5 pixels below the square.
    ''' </summary>
    Private Sub SetSizes()
        If _transparent Then
            Me.Height = Me.Width
        ElseIf _options Then
            Me.Height = Me.Width + panControls.Height + stsStrip.Height + 28
        Else
            Me.Height = Me.Width + prgCounter.Height + stsStrip.Height + 38
        End If
        panControls.Location = New System.Drawing.Point(0, Me.ClientSize.Width + 5)
        panControls.Width = Me.ClientSize.Width
        ' Below 300 pixels the longer label would not fit, so the short form is used.
        If panControls.Width > 300 Then
            tslVerifying.Text = "Verifying Transaction..."
        Else
            tslVerifying.Text = "Verifying..."
        End If
    End Sub

    'Form Dragging.
    Private Sub frmSoftToken_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Stores the cursor position inside the form. MouseMove shifts the form by the change from
        ' that point, which keeps the same spot under the cursor.
        If e.Button = Windows.Forms.MouseButtons.Left Then
            _isFormBeingDragged = True
            _mouseDownX = e.X
            _mouseDownY = e.Y
        End If
    End Sub

    Private Sub frmSoftToken_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Restores full opacity, which MouseMove lowers to half while a transparent-mode drag
            ' is in progress.
            SetOpacity(1.0)
            _isFormBeingDragged = False
        End If
    End Sub
    Private Sub frmSoftToken_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If _isFormBeingDragged Then
            If _transparent Then SetOpacity(0.5)
            Dim point As New System.Drawing.Point
            ' e.X and e.Y are relative to the form, so after each move the offset from the stored
            ' point measures only the new movement.
            point.X = Me.Location.X + (e.X - _mouseDownX)
            point.Y = Me.Location.Y + (e.Y - _mouseDownY)
            Me.Location = point
            point = Nothing
        End If
    End Sub

    'resize events
    Private Sub frmSoftToken_ResizeBegin(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeBegin
        ' During a user resize, the current grid is moved into picMatrix as a plain picture and
        ' the form's own images are cleared, so the grid is not regenerated on every Resize event.
        ' ResizeEnd re-renders once at the final size.
        _isFormBeingResized = True
        picMatrix.Width = Me.ClientSize.Width - picMatrix.Location.X
        picMatrix.Height = picMatrix.Width
        picMatrix.Image = Me.BackgroundImage
        picMatrix.Visible = True
        BlendedBackground = Nothing
        Me.BackgroundImage = Nothing
    End Sub

    Private Sub frmSoftToken_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Resize also fires for programmatic size changes such as SetSizes; the flag limits this
        ' work to a user drag.
        If _isFormBeingResized Then
            panControls.Visible = False
            SetSizes()
            picMatrix.Width = Me.ClientSize.Width - picMatrix.Location.X
            picMatrix.Height = picMatrix.Width
        End If
    End Sub

    Private Sub frmSoftToken_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Try
            ' False keeps the current code; only the rendering size changes.
            DrawTokenImage(False)
        Catch ex As Exception
            ' EatMyShorts annoying silent error
        End Try
        picMatrix.Visible = False
        _isFormBeingResized = False

        panControls.Visible = True
    End Sub

    ''' <summary>
    ''' Toggles the options panel and disables its controls when hidden. SetSizes then changes the
    ''' form height to fit.
    ''' </summary>
    Private Sub tslOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tslOptions.Click
        _options = Not _options
        If _options Then
            tslOptions.Text = "Hide Options"
            cmbActiveProfile.Enabled = True
            chkAlwaysOnTop.Enabled = True
            cmdEdit.Enabled = True
            grbTheme.Visible = True
            grbProfile.Visible = True
        Else
            tslOptions.Text = "Show Options"
            cmbActiveProfile.Enabled = False
            chkAlwaysOnTop.Enabled = False
            cmdEdit.Enabled = False
            grbTheme.Visible = False
            grbProfile.Visible = False
        End If
        SetSizes()
    End Sub

    Private Sub tslTransaction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tslTransaction.Click
        If String.IsNullOrEmpty(_transactionData) Then
            ' InputBox returns an empty string on Cancel, which leaves the form out of
            ' verification mode. Otherwise the rebuilt seed includes the data, and the next tick
            ' starts the countdown and redraws.
            _transactionData = InputBox("To verify a transaction, enter the transaction information as instructed by the application you are using:", "Transaction Information")
            If Not String.IsNullOrEmpty(_transactionData) Then
                tslTransaction.Text = "Cancel Verify"
                _seed = GetSeed()
            End If
        Else
            ' Cancelling resets all three transaction fields and redraws at once with the plain
            ' seed instead of waiting for the countdown.
            _transactionCounter = 0
            _transactionPointInTime = 0
            _transactionData = String.Empty
            _seed = GetSeed()
            DrawTokenImage()
            tslTransaction.Text = "Transaction"
        End If
    End Sub

    Private Sub tslOptions_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tslOptions.MouseDown
        ' Gives pressed-button feedback to a status strip label; MouseUp restores the normal
        ' colour.
        tslOptions.BackColor = SystemColors.ControlDark
    End Sub
    Private Sub tslOptions_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tslOptions.MouseUp
        tslOptions.BackColor = SystemColors.Control
    End Sub

    Private Sub tslTransaction_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tslTransaction.MouseDown
        tslTransaction.BackColor = SystemColors.ControlDark
    End Sub

    Private Sub tslTransaction_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tslTransaction.MouseUp
        tslTransaction.BackColor = SystemColors.Control
    End Sub

#End Region

End Class
