' Edits the pin-grid settings held in a GlobalSettings object on behalf of a parent property page.
' RefreshData sets the bounds of the numeric controls, loads the stored values and the complexity
' checklist, and then clears the page's Dirty flag. UpdateData writes the controls back into the
' settings and saves them. Every change handler in the class sets Dirty to True. The two age
' handlers also keep the maximum age above the minimum age.
Imports System.ComponentModel
Imports Fenrirex.Core

Public Class MMCSettingsPropertiesPinGridForm

#Region " Declarations "

    '############################################################################
    '#   PROPERTIES
    '############################################################################
    Private _propertyPage As FenrirexSettingsPropertiesPinGrid

    '############################################################################
    '#   PRIVATE VARIABLES
    '############################################################################
    Private _globalSettings As GlobalSettings

#End Region


    '############################################################################
    '#   SUB NAME:           MMCSettingsPropertiesPinGridForm
    '#   DESCRIPTION:        Constructor
    '############################################################################
    Public Sub New(ByVal parentPropertyPage As FenrirexSettingsPropertiesPinGrid, ByVal globalsettings As Fenrirex.Core.GlobalSettings)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _globalSettings = globalsettings
        ' The parent page is kept so that every change handler can set its Dirty flag.
        _propertyPage = parentPropertyPage

    End Sub

    '############################################################################
    '#   SUB NAME:           RefreshData()
    '############################################################################
    Public Sub RefreshData()

        'Set Min and Max values to control type
        nudMIPHistory.Minimum = 0
        ' Bounds are set before any value is assigned, because a NumericUpDown rejects a value
        ' outside Minimum..Maximum with an exception.
        nudMIPHistory.Maximum = 24

        nudMIPMinAge.Minimum = 0
        ' The minimum-age ceiling is one below the maximum-age ceiling, so the age handlers can
        ' always keep the minimum below the maximum.
        nudMIPMinAge.Maximum = 9998

        nudMIPMaxAge.Minimum = 0
        nudMIPMaxAge.Maximum = 9999

        nudMIPMinLength.Minimum = 6
        nudMIPMinLength.Maximum = 20


        nudMaxAdjacencies.Minimum = 1
        nudMaxAdjacencies.Maximum = 10

        nudCellUsageInstancesLimit.Minimum = 1
        nudCellUsageInstancesLimit.Maximum = 10

        nudPINMinLength.Minimum = 4
        nudPINMinLength.Maximum = 100

        nudMinNumberOfQuadrants.Minimum = 1
        nudMinNumberOfQuadrants.Maximum = 4

        'get values from _globalSettings
        Try
            ' Each load has its own Try, so an out-of-range stored value leaves only that control
            ' unchanged and the remaining values still load.
            nudMIPHistory.Value = _globalSettings.PinGridMIPHistory
        Catch ex As Exception
        End Try
        Try
            ' Loading these values fires the age handlers. If the stored minimum is not below the
            ' maximum, the minimum handler raises the maximum to minimum + 1.
            nudMIPMaxAge.Value = _globalSettings.PinGridMIPMaxAge
        Catch ex As Exception
        End Try
        Try
            nudMIPMinAge.Value = _globalSettings.PinGridMIPMinAge
        Catch ex As Exception
        End Try
        Try
            nudMIPMinLength.Value = _globalSettings.PinGridMIPMinLength
        Catch ex As Exception
        End Try


        Try
            nudMaxAdjacencies.Value = _globalSettings.PinGridMIPMaxAdjacencies
        Catch ex As Exception
        End Try
        Try
            nudCellUsageInstancesLimit.Value = _globalSettings.PinGridMIPMaxCellUsageInstances
        Catch ex As Exception
        End Try

        Try
            nudMinNumberOfQuadrants.Value = _globalSettings.PinGridMIPMinNumberOfQuadrants
        Catch ex As Exception
        End Try

        ' Item n-1 of the checklist maps to bit 2^(n-1), so item 0 is 1, item 1 is 2 and item 2 is
        ' 4. For example, a complexity of 5 checks items 0 and 2.
        Dim i As Integer = 1
        For n As Integer = 1 To chkEnforceComplexity.Items.Count
            chkEnforceComplexity.SetItemChecked(n - 1, (_globalSettings.PinGridMIPComplexity And i) = i)
            i = i * 2
        Next
        ' Cleared last because the value assignments above fire the ValueChanged and ItemCheck
        ' handlers, which set Dirty.
        _propertyPage.Dirty = False

    End Sub

    '############################################################################
    '#   SUB NAME:           UpdateData()
    '############################################################################
    Public Sub UpdateData()

        'set the values 
        _globalSettings.PinGridMIPHistory = CInt(nudMIPHistory.Value)
        _globalSettings.PinGridMIPMaxAge = CInt(nudMIPMaxAge.Value)
        _globalSettings.PinGridMIPMinAge = CInt(nudMIPMinAge.Value)
        _globalSettings.PinGridMIPMinLength = CInt(nudMIPMinLength.Value)
        _globalSettings.PinGridMIPMaxAdjacencies = CInt(nudMaxAdjacencies.Value)
        _globalSettings.PinGridMIPMaxCellUsageInstances = CInt(nudCellUsageInstancesLimit.Value)
        _globalSettings.PinGridMIPMinNumberOfQuadrants = CInt(nudMinNumberOfQuadrants.Value)

        ' A bit is added or subtracted only when its state differs from the checkbox, so bits
        ' above the item count are left untouched. For example, with 6 stored, item 0 checked and
        ' item 1 unchecked, 1 is added to give 7, then 2 is subtracted to give 5.
        Dim i As Integer = 1
        For n As Integer = 1 To chkEnforceComplexity.Items.Count
            If chkEnforceComplexity.GetItemChecked(n - 1) Then
                If (_globalSettings.PinGridMIPComplexity And i) <> i Then
                    _globalSettings.PinGridMIPComplexity = _globalSettings.PinGridMIPComplexity + i
                End If
            Else
                If (_globalSettings.PinGridMIPComplexity And i) = i Then
                    _globalSettings.PinGridMIPComplexity = _globalSettings.PinGridMIPComplexity - i
                End If
            End If
            i = i * 2
        Next

        'commit the changes
        Try
            ' Dirty is cleared only if Save succeeds, so after a failure the page stays marked as
            ' changed and the exception text is shown.
            _globalSettings.Save()
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbCrLf & ex.Message, MessageBoxIcon.Error, Me)
        End Try

    End Sub


#Region " Event Handlers "


    '############################################################################
    '#   PIN Grid MIP
    '############################################################################


    Private Sub nudMIPHistory_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMIPHistory.ValueChanged

        _propertyPage.Dirty = True

    End Sub


    Private Sub nudMIPMinAge_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMIPMinAge.ValueChanged

        ' When the minimum reaches or passes the maximum, the maximum is pushed to minimum + 1.
        ' For example, with a maximum of 10, setting the minimum to 10 makes the maximum 11. The <
        ' 9999 guard keeps that result within the maximum's bound.
        If (Me.nudMIPMaxAge.Value <= Me.nudMIPMinAge.Value) AndAlso Me.nudMIPMinAge.Value < 9999 Then
            Me.nudMIPMaxAge.Value = Me.nudMIPMinAge.Value + 1
        End If

        _propertyPage.Dirty = True

    End Sub

    Private Sub nudMIPMaxAge_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMIPMaxAge.ValueChanged

        ' This mirrors the minimum-age rule. For example, with a minimum of 5, setting the maximum
        ' to 5 makes the minimum 4. The > 0 guard stops the minimum from going to -1, below its
        ' bound of 0.
        If (Me.nudMIPMaxAge.Value <= Me.nudMIPMinAge.Value) AndAlso Me.nudMIPMaxAge.Value > 0 Then
            Me.nudMIPMinAge.Value = Me.nudMIPMaxAge.Value - 1
        End If

        _propertyPage.Dirty = True

    End Sub

    Private Sub nudMIPMinLength_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMIPMinLength.ValueChanged

        _propertyPage.Dirty = True

    End Sub

    Private Sub nudPINMinLength_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudPINMinLength.ValueChanged

        _propertyPage.Dirty = True

    End Sub

    ''' <summary>
    ''' ItemCheck fires before the item's checked state changes, but only the flag is set here, so
    ''' the order does not matter.
    ''' </summary>
    Private Sub chkEnforceComplexity_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles chkEnforceComplexity.ItemCheck

        _propertyPage.Dirty = True

    End Sub



    '############################################################################
    '#   PIN Grid Complexity
    '############################################################################
    Private Sub nudMaxAdjacencies_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMaxAdjacencies.ValueChanged

        _propertyPage.Dirty = True

    End Sub

    Private Sub nudCellUsageInstancesLimit_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudCellUsageInstancesLimit.ValueChanged

        _propertyPage.Dirty = True

    End Sub

    Private Sub chkEnforcePIN_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        _propertyPage.Dirty = True

    End Sub

    Private Sub cmbPINPosition_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        _propertyPage.Dirty = True

    End Sub

    ''' <summary>
    ''' Like the other handlers, this only marks the page as changed. The quadrant count reaches the
    ''' settings only when UpdateData runs.
    ''' </summary>
    Private Sub nudMinNumberOfQuadrants_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudMinNumberOfQuadrants.ValueChanged

        _propertyPage.Dirty = True

    End Sub

#End Region


End Class
