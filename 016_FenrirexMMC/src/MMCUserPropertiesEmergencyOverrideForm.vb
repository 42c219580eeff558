' Edits a user's emergency override settings on an MMC property page: whether override is on, how
' it expires, and whether it uses the directory password or a static code. The constructor builds
' the expiry captions from global settings and looks for an optional dictionary file. RefreshData
' copies the user into the controls, and UpdateData copies them back, saves the user and logs an
' event when the enabled state flips. The event handlers keep control enabled states in step and
' set the parent page's Dirty flag, which RefreshData and UpdateData both clear.
Imports Fenrirex.Core
Imports System.IO
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Public Class MMCUserPropertiesEmergencyOverrideForm

    ''' <summary>
    ''' Parent page whose Dirty flag the change handlers set and which RefreshData and UpdateData
    ''' reset.
    ''' </summary>
    Dim _propertyPage As FenrirexUserPropertiesEmergencyOverride
    Dim _user As Fenrirex.Core.User
    ''' <summary>
    ''' Set by any edit of the code box and not cleared in this class, so after the first edit each
    ''' Validated event marks the page dirty.
    ''' </summary>
    Dim _emergencyCodeChanged As Boolean

    ''' <summary>
    ''' Full path of the word list, or empty when the file is missing or the lookup threw; empty
    ''' keeps the random-word button disabled.
    ''' </summary>
    Dim _dictPath As String

    Public Sub New(ByVal parentPropertyPage As FenrirexUserPropertiesEmergencyOverride, _
                    ByVal user As Fenrirex.Core.User)

        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _user = user

        Dim gs As Fenrirex.Core.GlobalSettings = Singleton.Instance.GetGlobalSettings
        Dim iTries As Integer

        ' For an already enabled override, the captions show the uses left and the expiry counted
        ' from when override was set; e.g. MaxOverrideUses 5 with 7 uses gives -2, clamped to 0.
        ' Otherwise the full count is shown, counted from now.
        If user.EmergencyOverrideEnabled = True Then

            ' Calculate remaining uses
            iTries = gs.MaxOverrideUses - user.EmergencyOverrideUses
            If iTries < 0 Then
                iTries = 0
            End If

            ' Set excpiry label text values
            rbtExpireAfterDateOrXlogins.Text = "Expire after " & iTries & " logins or " & user.EmergencyOverrideSet.AddHours(gs.MaxOverrideTime).ToString
            rbtExpireAfterXLogins.Text = "Expire after " & iTries & " logins"
            rbtExpireAfterDate.Text = "Expire after " & user.EmergencyOverrideSet.AddHours(gs.MaxOverrideTime).ToString
        Else
            ' Set excpiry label text values
            rbtExpireAfterDateOrXlogins.Text = "Expire after " & gs.MaxOverrideUses.ToString & " logins or " & Now.AddHours(gs.MaxOverrideTime).ToString
            rbtExpireAfterXLogins.Text = "Expire after " & gs.MaxOverrideUses.ToString & " logins"
            rbtExpireAfterDate.Text = "Expire after " & Now.AddHours(gs.MaxOverrideTime).ToString
        End If

        Try
            _dictPath = Fenrirex.Core.Common.GetProgramFolder() + "dictionary.txt"
            ' A missing file only empties the path; RefreshData then disables the button, while
            ' the Catch disables it at once.
            If IO.File.Exists(_dictPath) = False Then
                _dictPath = String.Empty
            End If
        Catch ex As System.Exception
            _dictPath = String.Empty
            cmdRandomWord.Enabled = False
        End Try

        _propertyPage = parentPropertyPage

    End Sub

    Public Sub RefreshData()

        chkEmergencyOverrideEnabled.Checked = _user.EmergencyOverrideEnabled

        ' There is no Case Else, so an unmatched value leaves the radio buttons as they were.
        Select Case _user.EmergencyOverrideExpiryMethod
            Case EmergencyOverrideExpiryMethods.nLoginsOrTimePeriod
                rbtExpireAfterDateOrXlogins.Checked = True

            Case EmergencyOverrideExpiryMethods.nLogins
                rbtExpireAfterXLogins.Checked = True

            Case EmergencyOverrideExpiryMethods.TimePeriod
                rbtExpireAfterDate.Checked = True
        End Select

        Dim settings As GlobalSettings = Singleton.Instance().GetGlobalSettings

        ' External users cannot pick the directory password.
        rbtUseADpassword.Enabled = Not _user.ExternalUser

        ' The directory password is selected when the user is flagged for it, or when an internal
        ' user has no stored code; otherwise the stored code is shown.
        If _user.EmergencyOverrideUseADpassword = True Or (_user.ExternalUser = False AndAlso String.IsNullOrEmpty(_user.EmergencyOverrideCode)) Then
            rbtUseADpassword.Checked = True
        Else
            rbtStaticPINpassword.Checked = True

            Try
                txtEmergencyOverrideCode.Text = _user.EmergencyOverrideCode

            Catch ex As Exception
                txtEmergencyOverrideCode.Text = String.Empty
            End Try
        End If

        ' Mirrors the enable logic in the CheckedChanged handlers so the initial state matches
        ' what the handlers would produce.
        rbtExpireAfterDate.Enabled = chkEmergencyOverrideEnabled.Checked
        rbtExpireAfterXLogins.Enabled = chkEmergencyOverrideEnabled.Checked
        rbtExpireAfterDateOrXlogins.Enabled = chkEmergencyOverrideEnabled.Checked
        grbOverrideCode.Enabled = chkEmergencyOverrideEnabled.Checked

        txtEmergencyOverrideCode.Enabled = rbtStaticPINpassword.Checked
        cmdRandomCode.Enabled = rbtStaticPINpassword.Checked
        cmdRandomWord.Enabled = rbtStaticPINpassword.Checked And Not String.IsNullOrEmpty(_dictPath)
        cmdClear.Enabled = rbtStaticPINpassword.Checked And txtEmergencyOverrideCode.Text <> ""

        ' Setting Checked and Text above fires handlers that set Dirty, so it is cleared last.
        _propertyPage.Dirty = False

    End Sub

    Public Sub UpdateData()
        Try
            ' Captured before any change so a transition can be logged after the save.
            Dim wasEnabled As Boolean = _user.EmergencyOverrideEnabled

            If chkEmergencyOverrideEnabled.Checked = True Then
                _user.EmergencyOverrideEnabled = True

                ' Has the user has specified a method of expiration, and if so what method?
                If rbtExpireAfterDateOrXlogins.Checked = True Then
                    _user.EmergencyOverrideExpiryMethod = EmergencyOverrideExpiryMethods.nLoginsOrTimePeriod

                ElseIf rbtExpireAfterXLogins.Checked = True Then
                    _user.EmergencyOverrideExpiryMethod = EmergencyOverrideExpiryMethods.nLogins

                ElseIf rbtExpireAfterDate.Checked = True Then
                    _user.EmergencyOverrideExpiryMethod = EmergencyOverrideExpiryMethods.TimePeriod

                End If

                'Use AD password or static PIN/Password ?
                If rbtUseADpassword.Checked = True Then
                    _user.EmergencyOverrideUseADpassword = True
                    _user.EmergencyOverrideCode = String.Empty

                Else
                    _user.EmergencyOverrideUseADpassword = False

                    ' A code shorter than six characters, including an empty one, turns override
                    ' off and clears the code even with the box ticked; if it was on before, the
                    ' disabled event is logged.
                    If txtEmergencyOverrideCode.Text.Length < 6 Then
                        _user.EmergencyOverrideEnabled = False
                        _user.EmergencyOverrideCode = String.Empty

                    Else
                        _user.EmergencyOverrideCode = txtEmergencyOverrideCode.Text

                    End If
                End If

            Else
                ' Turning off resets the expiry method to nLoginsOrTimePeriod and clears the
                ' directory password flag, but leaves any stored code as it is.
                _user.EmergencyOverrideEnabled = False
                _user.EmergencyOverrideExpiryMethod = EmergencyOverrideExpiryMethods.nLoginsOrTimePeriod
                _user.EmergencyOverrideUseADpassword = False

            End If

            ' If Save throws, the Catch runs, so neither log entry is written and Dirty stays set.
            _user.Save(False)

            ' If the account has just been enabled...
            If wasEnabled = False And _user.EmergencyOverrideEnabled = True Then
                ' Event ID 1701 marks enabling and 1702 disabling; the user object is formatted
                ' into the message.
                EventLog.WriteEntry(Fenrirex.Core.EventLogs.FenrirexCore, String.Format("EMERGENCY OVERRIDE ACCESS has been enabled on the user account {0}.", _user), EventLogEntryType.Information, 1701, _user.AccountSid)

                ' If the account has just been disabled...
            ElseIf wasEnabled = True And _user.EmergencyOverrideEnabled = False Then
                EventLog.WriteEntry(Fenrirex.Core.EventLogs.FenrirexCore, String.Format("EMERGENCY OVERRIDE ACCESS has been disabled on the user account {0}.", _user), EventLogEntryType.Information, 1702, _user.AccountSid)
            End If

            _propertyPage.Dirty = False

            'Unknown error
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred while saving the user information to the directory." + vbCrLf + ex.Message, MessageBoxIcon.Error, "Fenrirex Licence Manager", Me)
        End Try
    End Sub

    Private Sub chkEmergencyOverrideEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEmergencyOverrideEnabled.CheckedChanged
        rbtExpireAfterDate.Enabled = chkEmergencyOverrideEnabled.Checked
        rbtExpireAfterXLogins.Enabled = chkEmergencyOverrideEnabled.Checked
        rbtExpireAfterDateOrXlogins.Enabled = chkEmergencyOverrideEnabled.Checked
        grbOverrideCode.Enabled = chkEmergencyOverrideEnabled.Checked

        ' Any change of the checkbox marks the page dirty, including one that undoes a previous
        ' change.
        _propertyPage.Dirty = True

    End Sub

    Private Sub rbtExpireAfterDate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtExpireAfterDate.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub rbtExpireAfterXLogins_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtExpireAfterXLogins.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub rbtExpireAfterDateOrXlogins_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtExpireAfterDateOrXlogins.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' One handler serves both radio buttons, since checking one unchecks the other and both fire.
    ''' </summary>
    Private Sub rbtUseADpassword_rbtStaticPINpassword_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtUseADpassword.CheckedChanged, rbtStaticPINpassword.CheckedChanged
        txtEmergencyOverrideCode.Enabled = rbtStaticPINpassword.Checked
        cmdRandomCode.Enabled = rbtStaticPINpassword.Checked
        cmdRandomWord.Enabled = rbtStaticPINpassword.Checked And Not String.IsNullOrEmpty(_dictPath)
        ' Clear also needs text to act on.
        cmdClear.Enabled = rbtStaticPINpassword.Checked And txtEmergencyOverrideCode.Text <> ""

        _propertyPage.Dirty = True

    End Sub

    Private Sub cmdRandomCode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRandomCode.Click
        ' Only the decimal digits of a new GUID string are kept, so the count varies from one GUID
        ' to the next, and the result is cut to at most 10.
        Dim emergencycode As String = Regex.Replace(Guid.NewGuid.ToString, "[^0-9]", "")
        If emergencycode.Length > 10 Then
            emergencycode = emergencycode.Substring(0, 10)
        End If

        txtEmergencyOverrideCode.Text = emergencycode
    End Sub

    Private Sub cmdRandomWord_Click(sender As System.Object, e As System.EventArgs) Handles cmdRandomWord.Click
        Dim dict As New Fenrirex.Core.Dictionary
        ' The minimum word length of 8 is above the six-character code minimum.
        dict.MinimumWordLength = 8
        ' The word list is loaded again on every click.
        dict.Load(_dictPath)

        txtEmergencyOverrideCode.Text = dict.GetRandomWord
    End Sub

    Private Sub cmdClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClear.Click
        txtEmergencyOverrideCode.Text = ""
    End Sub

    Private Sub txtEmergencyOverrideCode_TextChanged(sender As Object, e As EventArgs) Handles txtEmergencyOverrideCode.TextChanged
        cmdClear.Enabled = txtEmergencyOverrideCode.Text <> ""
        _emergencyCodeChanged = True

        ' Short partial entries do not dirty the page here; only a code of six or more characters
        ' does.
        If txtEmergencyOverrideCode.TextLength >= 6 Then
            _propertyPage.Dirty = True

        End If
    End Sub

    Private Sub txtEmergencyOverrideCode_Validated(sender As Object, e As EventArgs) Handles txtEmergencyOverrideCode.Validated
        ' Clears any error left by Validating once the input passes.
        erpProvider.SetError(txtEmergencyOverrideCode, "")

        If _emergencyCodeChanged Then
            _propertyPage.Dirty = True
        End If

    End Sub

    Private Sub txtEmergencyOverrideCode_Validating(sender As Object, e As CancelEventArgs) Handles txtEmergencyOverrideCode.Validating
        ' Empty text is accepted, and UpdateData later turns override off for it; 1 to 5
        ' characters cancel leaving the box, select its text and show the error.
        If txtEmergencyOverrideCode.TextLength > 0 And txtEmergencyOverrideCode.TextLength < 6 Then
            e.Cancel = True

            txtEmergencyOverrideCode.Select(0, txtEmergencyOverrideCode.TextLength)
            erpProvider.SetError(txtEmergencyOverrideCode, "Please enter a code of at least 6 characters")
        End If

    End Sub

End Class
