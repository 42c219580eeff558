' Six global-settings property pages, titled Remediation, Alerts, Schedule, Certificates, PINpass
' and PINphrase, share one lifecycle. The constructor builds a settings control from
' GlobalSettings and hands it to the base class as MyBase.Control. When MMC initializes a page,
' RefreshData fills the control. On Apply or OK, UpdateData writes the control back, but only
' while the page is Dirty. All six accept a cancel unconditionally and do nothing on cancel or
' destroy, so edits that never reached UpdateData are not written anywhere.
Imports Microsoft.ManagementConsole

Public Class FenrirexSettingsPropertiesRemediation
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesRemediation

    ''' <summary>
    ''' Title is the tab caption in the property sheet. The control receives this page as well as
    ''' the GlobalSettings object that it refreshes from and updates.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "Remediation"
        m_PropertyPageControl = New MMCSettingsPropertiesRemediation(Me, globalsettings)
        MyBase.Control = m_PropertyPageControl
    End Sub
#End Region

    ''' <summary>
    ''' Base initialization runs first, then the control loads its fields. Loading therefore happens
    ''' at initialize time, after construction, not when the page object is created.
    ''' </summary>
    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        m_PropertyPageControl.RefreshData()
    End Sub

    ''' <summary>
    ''' UpdateData is the only write path on this page. With Dirty False, Apply returns True without
    ''' calling into the control at all.
    ''' </summary>
    Protected Overrides Function OnApply() As Boolean
        If Dirty Then m_PropertyPageControl.UpdateData()
        Return True
    End Function

    ''' <summary>
    ''' OK shares OnApply, so both buttons save through one path, and a change to saving needs to be
    ''' made only in OnApply.
    ''' </summary>
    Protected Overrides Function OnOK() As Boolean
        Return OnApply()
    End Function

    ''' <summary>
    ''' Returning True lets the sheet close on Cancel with no check for pending edits in the
    ''' control.
    ''' </summary>
    Protected Overrides Function QueryCancel() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' No cleanup happens here. Unlike the user Token Devices page, the control is neither disposed
    ''' nor cleared on cancel.
    ''' </summary>
    Protected Overrides Sub OnCancel()
    End Sub

    Protected Overrides Sub OnDestroy()
    End Sub

End Class

Public Class FenrirexSettingsPropertiesAlerts
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesAlerts

    ''' <summary>
    ''' The Alerts page repeats the Remediation lifecycle exactly; only the title and the control
    ''' type differ.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "Alerts"
        m_PropertyPageControl = New MMCSettingsPropertiesAlerts(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesSchedule
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesSchedule

    ''' <summary>
    ''' The Schedule page uses the same lifecycle: RefreshData on initialize, and UpdateData on
    ''' Apply or OK only while Dirty.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "Schedule"
        m_PropertyPageControl = New MMCSettingsPropertiesSchedule(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesCertificates
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesCertificates

    ''' <summary>
    ''' The Certificates page also follows this lifecycle, and its control is likewise created with
    ''' this page and GlobalSettings.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "Certificates"
        m_PropertyPageControl = New MMCSettingsPropertiesCertificates(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesPinPass
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesPinPassForm

    ''' <summary>
    ''' This is the global PINpass page. It is built from GlobalSettings, not from a single user
    ''' like the user PINpass page, and it uses a different control type.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "PINpass"
        m_PropertyPageControl = New MMCSettingsPropertiesPinPassForm(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesPinPhrase
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesPinPhraseForm

    ''' <summary>
    ''' Like the PINpass page, this one takes the same GlobalSettings but loads and saves through
    ''' its own separate control, so each page is applied only when it is itself Dirty.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "PINphrase"
        m_PropertyPageControl = New MMCSettingsPropertiesPinPhraseForm(Me, globalsettings)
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
    ''' Cancel is never refused here, regardless of the control's state.
    ''' </summary>
    Protected Overrides Function QueryCancel() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnCancel()
    End Sub

    Protected Overrides Sub OnDestroy()
    End Sub

End Class
