' Hosts MMCUserPropertiesGeneralForm as the "General" property page for one user. The form loads
' its data when MMC initializes the page, and writes changes back on Apply, or on OK through
' Apply, but only when the page is dirty. Cancel is always allowed and does nothing.
Imports Fenrirex.Core
Imports Microsoft.ManagementConsole
Imports Microsoft.ManagementConsole.Advanced

Public Class FenrirexUserPropertiesGeneral

    Inherits PropertyPage

    Private m_PropertyPageControl As MMCUserPropertiesGeneralForm

    Public Sub New(ByVal user As Core.User)
        Me.Title = "General"
        m_PropertyPageControl = New MMCUserPropertiesGeneralForm(Me, user)
        Me.Control = m_PropertyPageControl
    End Sub

    Protected Overrides Sub OnInitialize()
        MyBase.OnInitialize()
        Me.m_PropertyPageControl.RefreshData()
    End Sub

    Protected Overrides Function OnApply() As Boolean

        If MyBase.Dirty Then
            Me.m_PropertyPageControl.UpdateData()
        End If
        Return True
    End Function

    Protected Overrides Function OnOK() As Boolean
        Return Me.OnApply()
    End Function

    Protected Overrides Function QueryCancel() As Boolean
        Return True
    End Function

    Protected Overrides Sub OnCancel()
    End Sub

    Protected Overrides Sub OnDestroy()
    End Sub


End Class
