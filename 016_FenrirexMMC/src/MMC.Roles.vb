' Two MMC property pages, titled "PSM" and "RADIUS", each host a WinForms control built from
' GlobalSettings and hand it to the base PropertyPage as its Control. The control loads its values
' when the page is initialized. It writes them back through UpdateData only on Apply or OK while
' the page is Dirty. Neither page ever refuses a cancel or cleans up when one happens.
Imports Microsoft.ManagementConsole

Public Class FenrirexRolesPropertiesPsm
    Inherits PropertyPage

#Region "GUI Code"


    Private _propertyPageControl As MMCRolesPropertiesPsmForm

    ''' <summary>
    ''' The control gets a reference back to this page as well as the settings. It is created in the
    ''' constructor so that MyBase.Control is already set before the sheet initializes the page.
    ''' </summary>
    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "PSM"
        _propertyPageControl = New MMCRolesPropertiesPsmForm(Me, globalsettings)
        MyBase.Control = _propertyPageControl
    End Sub

#End Region

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        _propertyPageControl.RefreshData()
    End Sub

    ''' <summary>
    ''' When Dirty is False, Apply writes nothing. True is returned either way, so the sheet accepts
    ''' Apply even when no save happened.
    ''' </summary>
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

Public Class FenrirexRolesPropertiesRadius
    Inherits PropertyPage

#Region "GUI Code"


    Private _propertyPageControl As MMCRolesPropertiesRadiusForm

    Public Sub New(ByVal globalsettings As Fenrirex.Core.GlobalSettings)
        MyBase.Title = "RADIUS"
        _propertyPageControl = New MMCRolesPropertiesRadiusForm(Me, globalsettings)
        MyBase.Control = _propertyPageControl
    End Sub

#End Region

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        _propertyPageControl.RefreshData()
    End Sub

    ''' <summary>
    ''' This uses the same save rule as the PSM page: no UpdateData unless Dirty, and OK reaches
    ''' this code through OnOK.
    ''' </summary>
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
