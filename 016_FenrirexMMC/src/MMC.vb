' These are further property pages of the snap-in, each constructed from GlobalSettings: PINgrid
' policy, PINgrid options, licence, administrative roles, SMS delivery, SMTP delivery,
' authenticator app, RADIUS, general, web portals and Active Directory. All but the licence page
' share one lifecycle. The constructor creates a control from the page and GlobalSettings and sets
' it as MyBase.Control. OnInitialize then calls RefreshData, and Apply or OK call UpdateData only
' while Dirty. The licence page builds its control from the page alone and does not refresh it on
' initialize. None of these pages refuse a cancel or release anything on cancel or destroy.
Imports Microsoft.ManagementConsole

#Region "Pages"

''' <summary>
''' PINgrid policy page. PINgrid settings are split over two pages built from the same
''' GlobalSettings: this one and FenrirexSettingsPropertiesPinGridGrid, titled "PINgrid Options".
''' </summary>
Public Class FenrirexSettingsPropertiesPinGrid
    Inherits PropertyPage

#Region "GUI Code"


    ''' <summary>
    ''' This field is assigned once, in the constructor, and is never replaced. So RefreshData and
    ''' UpdateData reach the same control instance that was handed to MyBase.Control.
    ''' </summary>
    Private m_PropertyPageControl As MMCSettingsPropertiesPinGridForm

    ''' <summary>
    ''' The title "PINgrid Policy" distinguishes this tab from "PINgrid Options". The control
    ''' receives this page and the settings it refreshes from and updates.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "PINgrid Policy"
        m_PropertyPageControl = New MMCSettingsPropertiesPinGridForm(Me, globalsettings)
        MyBase.Control = m_PropertyPageControl
    End Sub
#End Region

    ''' <summary>
    ''' Data is loaded when the sheet initializes the page rather than in the constructor, and only
    ''' after base initialization has run.
    ''' </summary>
    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        m_PropertyPageControl.RefreshData()
    End Sub

    ''' <summary>
    ''' True is returned even when UpdateData is skipped, so the sheet treats every Apply on this
    ''' page as successful.
    ''' </summary>
    Protected Overrides Function OnApply() As Boolean
        If Dirty Then m_PropertyPageControl.UpdateData()
        Return True
    End Function

    ''' <summary>
    ''' Because OK reuses OnApply, OK on a clean page closes without saving, and OK on a dirty page
    ''' saves exactly as Apply does.
    ''' </summary>
    Protected Overrides Function OnOK() As Boolean
        Return OnApply()
    End Function

    ''' <summary>
    ''' Cancel is accepted at once. Edits that never passed through UpdateData are not written.
    ''' </summary>
    Protected Overrides Function QueryCancel() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnCancel()
    End Sub

    ''' <summary>
    ''' The control is neither disposed nor cleared on cancel or destroy; it stays attached through
    ''' MyBase.Control.
    ''' </summary>
    Protected Overrides Sub OnDestroy()
    End Sub

End Class

''' <summary>
''' The licence page differs from the other pages here in both construction and initialization.
''' </summary>
Public Class FenrirexSettingsPropertiesLicence
    Inherits PropertyPage

#Region "GUI Code"


    Private _propertyPageControl As MMCSettingsPropertiesLicenceForm

    ''' <summary>
    ''' The globalsettings argument is not passed on. The licence control receives only this page.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "Licence"
        ' This is the only control in this region created without GlobalSettings, so nothing it
        ' shows or saves comes from that object through this constructor.
        _propertyPageControl = New MMCSettingsPropertiesLicenceForm(Me)
        MyBase.Control = _propertyPageControl
    End Sub

#End Region

    ''' <summary>
    ''' Only base initialization runs here. Unlike the other pages, RefreshData is not called, so
    ''' the page does not ask its control to load anything at initialize time.
    ''' </summary>
    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
    End Sub

    Protected Overrides Function OnApply() As Boolean
        ' Saving still follows the common rule: UpdateData runs on Apply or OK only while Dirty,
        ' even though loading is not driven from this page.
        If Dirty Then _propertyPageControl.UpdateData()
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

Public Class FenrirexSettingsPropertiesPinGridGrid
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesPinGridGridForm

    ''' <summary>
    ''' The title is "PINgrid Options". This page has its own control instance, separate from the
    ''' policy page, so each of the two PINgrid pages loads and saves through its own control and is
    ''' applied only when it is Dirty.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "PINgrid Options"
        m_PropertyPageControl = New MMCSettingsPropertiesPinGridGridForm(Me, globalsettings)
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

Public Class FenrirexRolesPropertiesAdministrators
    Inherits PropertyPage

#Region "GUI Code"
    Private m_PropertyPageControl As MMCRolesPropertiesAdministratorsForm

    ''' <summary>
    ''' The Administrative Roles page follows the same lifecycle as the PSM and RADIUS role pages
    ''' and, like them, takes GlobalSettings.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "Administrative Roles"
        m_PropertyPageControl = New MMCRolesPropertiesAdministratorsForm(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesSMSDelivery
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesSMSDeliveryForm

    ''' <summary>
    ''' SMS Delivery uses the common lifecycle: RefreshData on initialize, and UpdateData on Apply
    ''' or OK only while Dirty.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "SMS Delivery"
        m_PropertyPageControl = New MMCSettingsPropertiesSMSDeliveryForm(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesAuthenticatorApp
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesAuthenticatorAppForm

    ''' <summary>
    ''' OnApply does no checks of its own before calling UpdateData, and it reports success whether
    ''' or not a save happened.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "Authenticator App"
        m_PropertyPageControl = New MMCSettingsPropertiesAuthenticatorAppForm(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesRadius
    Inherits PropertyPage

#Region "GUI Code"


    Private _propertyPageControl As MMCSettingsPropertiesRadiusForm

    ''' <summary>
    ''' This page has the same "RADIUS" title as the role RADIUS page but a different control type,
    ''' MMCSettingsPropertiesRadiusForm, with its own load and save calls.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "RADIUS"
        _propertyPageControl = New MMCSettingsPropertiesRadiusForm(Me, globalsettings)
        MyBase.Control = _propertyPageControl
    End Sub

#End Region

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        _propertyPageControl.RefreshData()
    End Sub

    Protected Overrides Function OnApply() As Boolean
        If Dirty Then _propertyPageControl.UpdateData()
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

Public Class FenrirexSettingsPropertiesGeneral
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesGeneralForm

    ''' <summary>
    ''' The General page uses the common lifecycle with no deviations.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "General"
        m_PropertyPageControl = New MMCSettingsPropertiesGeneralForm(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesSMTPDelivery
    Inherits PropertyPage

#Region "GUI Code"


    Private m_PropertyPageControl As MMCSettingsPropertiesSMTPDeliveryForm

    ''' <summary>
    ''' SMTP Delivery mirrors SMS Delivery. They are separate pages with separate controls, and
    ''' Dirty is tracked per page, so each is saved only when it is itself dirty.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "SMTP Delivery"
        m_PropertyPageControl = New MMCSettingsPropertiesSMTPDeliveryForm(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesWebPortal
    Inherits PropertyPage

#Region "GUI Code"

    Private m_PropertyPageControl As MMCSettingsPropertiesWebPortalForm
    ''' <summary>
    ''' The tab title is "Web Portals", in the plural, although the class and control names are
    ''' singular. The lifecycle is the common one.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "Web Portals"
        m_PropertyPageControl = New MMCSettingsPropertiesWebPortalForm(Me, globalsettings)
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

Public Class FenrirexSettingsPropertiesActiveDirectory
    Inherits PropertyPage

#Region "GUI Code"

    Private m_PropertyPageControl As MMCSettingsPropertiesActiveDirectory
    ''' <summary>
    ''' The Active Directory control type has no Form suffix, like the Remediation, Alerts, Schedule
    ''' and Certificates controls. It is constructed the same way, from this page and
    ''' GlobalSettings.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "Active Directory"
        m_PropertyPageControl = New MMCSettingsPropertiesActiveDirectory(Me, globalsettings)
        MyBase.Control = m_PropertyPageControl
    End Sub

#End Region

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        ' The Active Directory fields are loaded from the control at initialize time, after base
        ' setup.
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

    ''' <summary>
    ''' No page in this region releases anything in OnCancel or OnDestroy.
    ''' </summary>
    Protected Overrides Sub OnDestroy()
    End Sub
End Class

#End Region
