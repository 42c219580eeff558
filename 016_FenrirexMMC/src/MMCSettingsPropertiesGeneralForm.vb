''' <summary>
''' Edits the general security settings held in a shared GlobalSettings object: account lockout
''' duration, threshold and reset, tolerance period, real-time token lifespan, and temporary access
''' code limits. The expected flow is construct, then RefreshData to load and bound the controls,
''' then UpdateData to write the values back and save. Every control change handler sets the parent
''' page's Dirty flag, and RefreshData clears that flag once loading ends, because its own
''' assignments fire those handlers. The lockout duration also caps the lockout reset maximum
''' whenever it is non-zero.
''' </summary>
Public Class MMCSettingsPropertiesGeneralForm
    Private _propertyPage As FenrirexSettingsPropertiesGeneral
    Private _globalSettings As Fenrirex.Core.GlobalSettings
    Private booSSPURLChanged As Boolean

    Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesGeneral, ByVal globalsettings As Fenrirex.Core.GlobalSettings)

        ' This call is required by the designer.
        InitializeComponent()

        'add initial data to controls
        _globalSettings = globalsettings

        Me.nudAccountLockoutReset.Maximum = Me.nudAccountLockoutDuration.Value

        'save the property page reference so we can signal the page when changes are made
        _propertyPage = parentPropertyPage

    End Sub

    Public Sub RefreshData()

        'account lockout policy
        'this should cover negative numbers for older versions of the database
        Me.nudAccountLockoutDuration.Minimum = 0
        ' Bounds are set again on every refresh, so a reset maximum narrowed by an earlier
        ' duration goes back to 99999 before the stored values load.
        Me.nudAccountLockoutDuration.Maximum = 99999
        Me.nudAccountLockoutThreshold.Minimum = 0
        Me.nudAccountLockoutThreshold.Maximum = 999
        Me.nudAccountLockoutReset.Minimum = 1
        Me.nudAccountLockoutReset.Maximum = 99999
        Me.nudTolerancePeriod.Minimum = 0
        Me.nudTolerancePeriod.Maximum = 1440
        Me.nudRealTimeTokenLifespan.Minimum = 1
        Me.nudRealTimeTokenLifespan.Maximum = 1440
        Me.nudMaxOverrideTime.Minimum = 1
        Me.nudMaxOverrideTime.Maximum = 120
        Me.nudMaxOverrideUses.Minimum = 1
        Me.nudMaxOverrideUses.Maximum = 10

        Try
            ' The NumericUpDown Value setter throws when a value is outside Minimum..Maximum, so
            ' an out-of-range stored value leaves the control's prior value here.
            Me.nudAccountLockoutDuration.Value = _globalSettings.LockoutDuration
        Catch ex As Exception

        End Try
        ' A zero duration leaves the reset cap at 99999, the same rule the duration handler uses.
        ' For example, a duration of 30 sets the reset maximum to 30, so a stored reset of 45 then
        ' fails below.
        If Me.nudAccountLockoutDuration.Value <> 0 Then
            Me.nudAccountLockoutReset.Maximum = Me.nudAccountLockoutDuration.Value
        End If
        Try
            Me.nudAccountLockoutThreshold.Value = _globalSettings.LockoutThreshold
        Catch ex As Exception

        End Try
        Try
            ' The reset must lie between 1 and the cap set above, so a stored 0 or a value over
            ' the duration keeps the previous control value.
            Me.nudAccountLockoutReset.Value = _globalSettings.LockoutReset
        Catch ex As Exception
        End Try
        Try
            Me.nudTolerancePeriod.Value = _globalSettings.TolerancePeriod
        Catch ex As Exception
            ' Unlike the lockout fields, these settings fall back to fixed defaults when the
            ' stored value is outside the control's range.
            Me.nudTolerancePeriod.Value = 5
        End Try
        Try
            Me.nudRealTimeTokenLifespan.Value = _globalSettings.RealTimeTokenLifespan
        Catch ex As Exception
            Me.nudRealTimeTokenLifespan.Value = 15
        End Try
        Try
            Me.nudMaxOverrideTime.Value = _globalSettings.MaxOverrideTime
        Catch ex As Exception
            Me.nudMaxOverrideTime.Value = 24
        End Try
        Try
            Me.nudMaxOverrideUses.Value = _globalSettings.MaxOverrideUses
        Catch ex As Exception
            Me.nudMaxOverrideUses.Value = 3
        End Try
        ' Setting Checked fires the CheckedChanged handler, which also toggles the two override
        ' controls.
        Me.chkAllowEmergencyOverride.Checked = _globalSettings.AllowTemporaryAccessCode
        Me.nudMaxOverrideTime.Enabled = _globalSettings.AllowTemporaryAccessCode
        Me.nudMaxOverrideUses.Enabled = _globalSettings.AllowTemporaryAccessCode

        ' no changes have been made, so the page is not dirty
        _propertyPage.Dirty = False

    End Sub

    Public Sub UpdateData()
        ' update the global settings object with the data
        ' on the form

        'account lockout policy
        _globalSettings.LockoutDuration = Me.nudAccountLockoutDuration.Value
        _globalSettings.LockoutThreshold = Me.nudAccountLockoutThreshold.Value
        _globalSettings.LockoutReset = Me.nudAccountLockoutReset.Value
        _globalSettings.TolerancePeriod = Me.nudTolerancePeriod.Value
        _globalSettings.RealTimeTokenLifespan = Me.nudRealTimeTokenLifespan.Value
        _globalSettings.AllowTemporaryAccessCode = Me.chkAllowEmergencyOverride.Checked
        ' Override time and uses are written only while overrides are allowed, so the stored
        ' limits stay unchanged when the option is off.
        If Me.chkAllowEmergencyOverride.Checked Then
            _globalSettings.MaxOverrideTime = Me.nudMaxOverrideTime.Value
            _globalSettings.MaxOverrideUses = Me.nudMaxOverrideUses.Value
        End If
        ' save the global settings to the database
        Try
            ' Dirty is cleared only after a successful save; on failure the page stays dirty and
            ' the error text is shown after a CR/LF line break.
            _globalSettings.Save()
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox(String.Format("An error occurred committing the changes.{0}{1}", ChrW(13) + ChrW(10), ex.Message), MessageBoxIcon.Error, Me)
        End Try


    End Sub

    ''' <summary>
    ''' Keeps the reset no longer than the duration, and a zero duration lifts the cap. Lowering
    ''' Maximum below the current reset value pulls that value down, so moving the duration from 30
    ''' to 20 with a reset of 25 makes the reset 20.
    ''' </summary>
    Private Sub nudAccountLockoutDuration_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudAccountLockoutDuration.ValueChanged
        If Me.nudAccountLockoutDuration.Value = 0 Then
            Me.nudAccountLockoutReset.Maximum = 99999
        Else
            Me.nudAccountLockoutReset.Maximum = Me.nudAccountLockoutDuration.Value
        End If

        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Each of these handlers only marks the page as having unsaved changes.
    ''' </summary>
    Private Sub nudAccountLockoutThreshold_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudAccountLockoutThreshold.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudAccountLockoutReset_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudAccountLockoutReset.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudTolerancePeriod_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudTolerancePeriod.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudToleranceLevel_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudRealTimeTokenLifespan_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudRealTimeTokenLifespan.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' The override limits can be edited only while temporary access codes are allowed.
    ''' </summary>
    Private Sub chkAllowEmergencyOverride_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAllowEmergencyOverride.CheckedChanged
        Me.nudMaxOverrideTime.Enabled = Me.chkAllowEmergencyOverride.Checked
        Me.nudMaxOverrideUses.Enabled = Me.chkAllowEmergencyOverride.Checked
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudMaxOverrideTime_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMaxOverrideTime.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudMaxOverrideUses_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMaxOverrideUses.ValueChanged
        _propertyPage.Dirty = True
    End Sub

End Class
