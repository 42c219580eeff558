' Six property pages for a single Fenrirex.Core.User, titled Token Devices, AD Password, PINpass,
' PINphrase, PINgrid and Emergency Override, each wrap a control built from that user object.
' RefreshData loads the control on initialize, and UpdateData saves it on Apply or OK while the
' page is Dirty. The Token Devices page is the only one that can refuse a cancel. It does so while
' its grid has a cell in edit mode or an uncommitted cell or row. Once a cancel proceeds, it
' disposes its control and drops the reference. The other pages accept a cancel and keep their
' control.
Imports Microsoft.ManagementConsole

Public Class FenrirexUserPropertiesDevices
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCUserPropertiesDevicesForm

    ''' <summary>
    ''' This control is given the user object instead of GlobalSettings, plus a reference back to
    ''' this page.
    ''' </summary>
    Public Sub New(ByVal user As Fenrirex.Core.User)
        MyBase.Title = "Token Devices"
        m_PropertyPageControl = New MMCUserPropertiesDevicesForm(Me, user)
        MyBase.Control = m_PropertyPageControl
    End Sub


#End Region

    ''' <summary>
    ''' The control is filled from the user passed to the constructor, after base initialization.
    ''' </summary>
    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        m_PropertyPageControl.RefreshData()
    End Sub

    ''' <summary>
    ''' With Dirty False, the user object is not updated, even if the grid was changed without
    ''' marking the page dirty.
    ''' </summary>
    Protected Overrides Function OnApply() As Boolean
        If Dirty Then m_PropertyPageControl.UpdateData()
        Return True
    End Function

    Protected Overrides Function OnOK() As Boolean
        Return OnApply()
    End Function

    ''' <summary>
    ''' Cancel is refused while any of three grid states is set: the current cell in edit mode, the
    ''' current cell dirty, or the current row dirty. Each state is read through a ThreadSafe
    ''' helper. And, not AndAlso, is used, so all three are evaluated. Example: while someone is
    ''' typing into a cell, edit mode is True, Not turns it False, and the whole condition fails.
    ''' The Else branch then warns and returns False, which keeps the sheet open.
    ''' </summary>
    Protected Overrides Function QueryCancel() As Boolean
        If Not ThreadSafe.GetDataGridViewIsCurrentCellInEditMode(m_PropertyPageControl.dgvTokenDevices) And Not ThreadSafe.GetDataGridViewIsCurrentCellDirty(m_PropertyPageControl.dgvTokenDevices) And Not ThreadSafe.GetDataGridViewIsCurrentRowDirty(m_PropertyPageControl.dgvTokenDevices) Then
            Return True
        Else
            ' The warning is parented to the page control and uses the caption "Cancel Editing".
            ' Cancel will keep failing until the row is committed or removed.
            ThreadSafe.MmcMessageBox("Unable to cancel while editing a Token Device." & vbNewLine & "Complete the change or remove the entry and try again.", MessageBoxIcon.Warning, "Cancel Editing", m_PropertyPageControl)
            Return False
        End If
    End Function

    ''' <summary>
    ''' This runs once cancel has been allowed, so at that point the grid had no edit in progress.
    ''' Disposing here releases the control immediately instead of leaving it with the sheet.
    ''' </summary>
    Protected Overrides Sub OnCancel()
        m_PropertyPageControl.Dispose()
        ' With the field cleared, any later call through m_PropertyPageControl would throw
        ' NullReferenceException. That includes RefreshData, or OnApply while Dirty, so nothing
        ' may use this page after a cancel.
        m_PropertyPageControl = Nothing
    End Sub

    Protected Overrides Sub OnDestroy()
    End Sub

End Class

Public Class FenrirexUserPropertiesAdPassword
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCUserPropertiesAdPasswordForm

    ''' <summary>
    ''' The AD Password page keeps the default lifecycle, as do the pages below it: refresh on
    ''' initialize, save on Apply or OK when Dirty, and an unconditional cancel.
    ''' </summary>
    Public Sub New(ByVal user As Fenrirex.Core.User)
        MyBase.Title = "AD Password"
        m_PropertyPageControl = New MMCUserPropertiesAdPasswordForm(Me, user)
        MyBase.Control = m_PropertyPageControl
    End Sub

#End Region

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        m_PropertyPageControl.RefreshData()
    End Sub

    Protected Overrides Function OnApply() As Boolean
        If Dirty Then m_PropertyPageControl.UpdateData()
        Return True
    End Function

    Protected Overrides Function OnOK() As Boolean
        Return OnApply()
    End Function

    ''' <summary>
    ''' There is no grid check here, unlike on the Token Devices page, so Cancel closes regardless
    ''' of what the control holds.
    ''' </summary>
    Protected Overrides Function QueryCancel() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnCancel()
    End Sub

    Protected Overrides Sub OnDestroy()
    End Sub

End Class

Public Class FenrirexUserPropertiesPinPass
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCUserPropertiesPinPassForm

    ''' <summary>
    ''' This is the user PINpass page. Its control is built from one user, whereas the global
    ''' PINpass settings page is built from GlobalSettings.
    ''' </summary>
    Public Sub New(ByVal user As Fenrirex.Core.User)
        MyBase.Title = "PINpass"
        m_PropertyPageControl = New MMCUserPropertiesPinPassForm(Me, user)
        MyBase.Control = m_PropertyPageControl
    End Sub
#End Region

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        m_PropertyPageControl.RefreshData()
    End Sub

    Protected Overrides Function OnApply() As Boolean
        If Dirty Then m_PropertyPageControl.UpdateData()
        Return True
    End Function

    Protected Overrides Function OnOK() As Boolean
        Return OnApply()
    End Function

    Protected Overrides Function QueryCancel() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnCancel()
    End Sub

    Protected Overrides Sub OnDestroy()
    End Sub

End Class

Public Class FenrirexUserPropertiesPinPhrase
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCUserPropertiesPinPhraseForm

    ''' <summary>
    ''' This is the user PINphrase page. It follows the same per-user lifecycle, with its own
    ''' control instance.
    ''' </summary>
    Public Sub New(ByVal user As Fenrirex.Core.User)
        MyBase.Title = "PINphrase"
        m_PropertyPageControl = New MMCUserPropertiesPinPhraseForm(Me, user)
        MyBase.Control = m_PropertyPageControl
    End Sub


#End Region

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        m_PropertyPageControl.RefreshData()
    End Sub

    Protected Overrides Function OnApply() As Boolean
        If Dirty Then m_PropertyPageControl.UpdateData()
        Return True
    End Function

    Protected Overrides Function OnOK() As Boolean
        Return OnApply()
    End Function

    Protected Overrides Function QueryCancel() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Nothing is disposed on cancel here, so the control stays referenced by this page's field and
    ''' by MyBase.Control.
    ''' </summary>
    Protected Overrides Sub OnCancel()
    End Sub

    Protected Overrides Sub OnDestroy()
    End Sub

End Class

Public Class FenrirexUserPropertiesPinGrid
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCUserPropertiesPinGridForm

    ''' <summary>
    ''' This is the user PINgrid page. Its control is loaded from the user object on initialize and
    ''' saved back only while Dirty.
    ''' </summary>
    Public Sub New(ByVal user As Fenrirex.Core.User)
        MyBase.Title = "PINgrid"
        m_PropertyPageControl = New MMCUserPropertiesPinGridForm(Me, user)
        MyBase.Control = m_PropertyPageControl
    End Sub
#End Region

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        m_PropertyPageControl.RefreshData()
    End Sub

    Protected Overrides Function OnApply() As Boolean
        If Dirty Then m_PropertyPageControl.UpdateData()
        Return True
    End Function

    Protected Overrides Function OnOK() As Boolean
        Return OnApply()
    End Function

    Protected Overrides Function QueryCancel() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnCancel()
    End Sub

    Protected Overrides Sub OnDestroy()
    End Sub

End Class

Public Class FenrirexUserPropertiesEmergencyOverride
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCUserPropertiesEmergencyOverrideForm

    ''' <summary>
    ''' On the Emergency Override page, values changed without marking the page dirty are not
    ''' written on Apply or OK.
    ''' </summary>
    Public Sub New(ByVal user As Fenrirex.Core.User)
        MyBase.Title = "Emergency Override"
        m_PropertyPageControl = New MMCUserPropertiesEmergencyOverrideForm(Me, user)
        MyBase.Control = m_PropertyPageControl
    End Sub
#End Region

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        m_PropertyPageControl.RefreshData()
    End Sub

    Protected Overrides Function OnApply() As Boolean
        If Dirty Then m_PropertyPageControl.UpdateData()
        Return True
    End Function

    Protected Overrides Function OnOK() As Boolean
        Return OnApply()
    End Function

    Protected Overrides Function QueryCancel() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnCancel()
    End Sub

    Protected Overrides Sub OnDestroy()
    End Sub

End Class
