''' <summary>
''' Edits the pin-grid matrix settings held in a shared GlobalSettings object for a parent property
''' page. RefreshData copies the stored values into the form's controls, and UpdateData writes the
''' controls back and saves them. Every control handler sets the page's Dirty flag so the page knows
''' there are pending edits. RefreshData ends by clearing that flag, which undoes the flag its own
''' control assignments raise. UpdateData clears it only after Save succeeds.
''' </summary>
Public Class MMCSettingsPropertiesPinGridGridForm

#Region "Declarations"
    Private _propertyPage As FenrirexSettingsPropertiesPinGridGrid
    Private _globalSettings As Core.GlobalSettings

#End Region

#Region "Constructors"
    Public Sub New(parentPropertyPage As FenrirexSettingsPropertiesPinGridGrid, globalsettings As Core.GlobalSettings)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _globalSettings = globalsettings
        ' Both references must be non-null, because every data method and handler dereferences
        ' them without checks.
        _propertyPage = parentPropertyPage

    End Sub

#End Region

#Region "Methods"

    Public Sub RefreshData()

        'get the property values
        Try
            ' Only a stored value of 8 selects 8x8, and any other value selects 6x6. If reading
            ' the setting throws, the exception is swallowed and neither button is changed.
            If _globalSettings.PinGridMatrixMinNumberOfSquares = 8 Then
                'set the pin matrix size
                rbt8x8.Checked = True
            Else
                'set the pin matrix size
                rbt6x6.Checked = True
            End If
        Catch ex As Exception
        End Try

        'set the min and max
        nudGridSize.Minimum = 10
        ' The range is set before Value, because NumericUpDown throws when Value lies outside
        ' Minimum..Maximum.
        nudGridSize.Maximum = 750

        Try
            nudGridSize.Value = _globalSettings.PinGridMatrixBitmapSizeDPI
        Catch ex As Exception
            ' Any out-of-range stored size falls back to the minimum. For example, both 5 and 800
            ' become 10, not the nearest bound.
            nudGridSize.Value = nudGridSize.Minimum
        End Try

        chkEmailHTMLgrid.Checked = _globalSettings.PinGridMatrixHTMLEmail

        ' Colours are stored as packed ARGB integers, and FromArgb unpacks them. UpdateData packs
        ' them again with ToArgb, so the values round-trip unchanged.
        panColour1.BackColor = Color.FromArgb(_globalSettings.PinGridMatrixColourQ1)
        panColour2.BackColor = Color.FromArgb(_globalSettings.PinGridMatrixColourQ2)
        panColour3.BackColor = Color.FromArgb(_globalSettings.PinGridMatrixColourQ3)
        panColour4.BackColor = Color.FromArgb(_globalSettings.PinGridMatrixColourQ4)

        ' The theme's enum value is used directly as the combo index, so the combo's items must be
        ' in the same order as Core.MatrixThemes. A value outside the item range throws here, and
        ' it is not caught.
        cmbGridTheme.SelectedIndex = CInt(_globalSettings.PinGridMatrixTheme)

        'Clear dirty flag
        _propertyPage.Dirty = False

    End Sub

    Public Sub UpdateData()

        'set the following properties:

        'minimum pin grid squares
        If rbt8x8.Checked Then
            ' Only two sizes are written: 8 when 8x8 is checked, otherwise 6.
            _globalSettings.PinGridMatrixMinNumberOfSquares = 8
        Else
            _globalSettings.PinGridMatrixMinNumberOfSquares = 6
        End If

        _globalSettings.PinGridMatrixBitmapSizeDPI = Convert.ToInt32(nudGridSize.Value)
        _globalSettings.PinGridMatrixHTMLEmail = chkEmailHTMLgrid.Checked
        _globalSettings.PinGridMatrixColourQ1 = panColour1.BackColor.ToArgb
        _globalSettings.PinGridMatrixColourQ2 = panColour2.BackColor.ToArgb
        _globalSettings.PinGridMatrixColourQ3 = panColour3.BackColor.ToArgb
        _globalSettings.PinGridMatrixColourQ4 = panColour4.BackColor.ToArgb
        ' This is the reverse of the mapping in RefreshData: the selected index is cast back to
        ' the enum. If nothing is selected, -1 is stored.
        _globalSettings.PinGridMatrixTheme = CType(cmbGridTheme.SelectedIndex, Core.MatrixThemes)

        'commit the changes
        Try
            ' The settings object has already been changed before Save runs. If Save throws, those
            ' in-memory changes stay, Dirty stays true, and the user sees the error message.
            _globalSettings.Save()
            'Clear dirty flag
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbNewLine & ex.Message, MessageBoxIcon.Error, Me)
        End Try

    End Sub

#End Region

#Region "Form Control Event Handlers"

    ''' <summary>
    ''' Pin Grid bitmap size change
    ''' </summary>
    Private Sub cmbMatrixBitmapSize_SelectedIndexChanged(sender As Object, e As EventArgs)

        _propertyPage.Dirty = True

    End Sub

    ''' <summary>
    ''' Pin Grid font size change
    ''' </summary>
    Private Sub nudMatrixFontSize_ValueChanged(sender As Object, e As EventArgs)

        _propertyPage.Dirty = True

    End Sub

    ''' <summary>
    ''' Pin Grid minimum squares change
    ''' </summary>
    Private Sub rbt6x6_CheckedChanged(sender As Object, e As EventArgs) Handles rbt6x6.CheckedChanged

        _propertyPage.Dirty = True

    End Sub
    ''' <summary>
    ''' Pin Grid minimum squares change
    ''' </summary>
    Private Sub rbt8x8_CheckedChanged(sender As Object, e As EventArgs) Handles rbt8x8.CheckedChanged

        _propertyPage.Dirty = True

    End Sub

    ''' <summary>
    ''' Display the Windows colour picker
    ''' </summary>
    Private Sub panColour1_Click(sender As Object, e As EventArgs) Handles panColour1.Click

        ' The dialog is seeded with the current colour. If the colour comes back unchanged, the
        ' comparison below leaves the panel and the Dirty flag alone.
        colPicker.Color = panColour1.BackColor

        colPicker.ShowDialog()

        ' Only a colour that differs from the current one updates the panel and marks the page
        ' dirty.
        If (panColour1.BackColor <> colPicker.Color) Then
            panColour1.BackColor = colPicker.Color
            _propertyPage.Dirty = True
        End If


    End Sub

    ''' <summary>
    ''' Display the Windows colour picker
    ''' </summary>
    Private Sub panColour2_Click(sender As Object, e As EventArgs) Handles panColour2.Click

        colPicker.Color = panColour2.BackColor

        colPicker.ShowDialog()

        If (panColour2.BackColor <> colPicker.Color) Then
            panColour2.BackColor = colPicker.Color
            _propertyPage.Dirty = True
        End If


    End Sub

    ''' <summary>
    ''' Display the Windows colour picker
    ''' </summary>
    Private Sub panColour3_Click(sender As Object, e As EventArgs) Handles panColour3.Click

        colPicker.Color = panColour3.BackColor

        colPicker.ShowDialog()

        If (panColour3.BackColor <> colPicker.Color) Then
            panColour3.BackColor = colPicker.Color
            _propertyPage.Dirty = True
        End If

    End Sub

    ''' <summary>
    ''' Display the Windows colour picker
    ''' </summary>
    Private Sub panColour4_Click(sender As Object, e As EventArgs) Handles panColour4.Click

        colPicker.Color = panColour4.BackColor

        colPicker.ShowDialog()

        If (panColour4.BackColor <> colPicker.Color) Then
            panColour4.BackColor = colPicker.Color
            _propertyPage.Dirty = True
        End If

    End Sub

    ''' <summary>
    ''' Handle Pin Grid bitmap size changing
    ''' </summary>
    Private Sub nudMatrixSize_ValueChanged(sender As Object, e As EventArgs) Handles nudGridSize.ValueChanged

        _propertyPage.Dirty = True

    End Sub


    ''' <summary>
    ''' Handle Load Factory Default
    ''' </summary>
    Private Sub cmdLoadDefaults_Click(sender As Object, e As EventArgs) Handles cmdLoadThemeDefaults.Click
        ' Button2 (No) is the default, so the reset happens only on an explicit Yes.
        If ThreadSafe.MmcMessageBox("Are you sure you want to revert to the default colours?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, "Matrix Quadrant Colours", Me) = DialogResult.Yes Then
            ' Indices 0 to 3 of the default array map to quadrant panels 1 to 4. The new colours
            ' reach the settings only when UpdateData runs later.
            Dim defaultColours As Integer() = Core.Common.GetDefaultPinGridColors
            panColour1.BackColor = Color.FromArgb(defaultColours(0))
            panColour2.BackColor = Color.FromArgb(defaultColours(1))
            panColour3.BackColor = Color.FromArgb(defaultColours(2))
            panColour4.BackColor = Color.FromArgb(defaultColours(3))
            _propertyPage.Dirty = True
        End If

    End Sub

    Private Sub chkEmailHTMLmatrix_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailHTMLgrid.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    ''' <summary>
    ''' Both a user selection and the programmatic assignment in RefreshData fire this handler,
    ''' which is why RefreshData clears Dirty afterwards.
    ''' </summary>
    Private Sub cmbMatrixTheme_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbGridTheme.SelectedIndexChanged
        _propertyPage.Dirty = True
    End Sub

#End Region
End Class
