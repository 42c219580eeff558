' Moves reads and writes of Windows Forms control state, and modal message boxes, onto the thread
' that owns each control, so code on worker threads can use them. Each region holds one or two
' triples: a delegate type, a wrapper ending in Async that forwards straight to a worker, and a
' worker that checks InvokeRequired and, when it is True, wraps itself in the delegate and calls
' Control.Invoke. The re-entered call runs on the owning thread, sees InvokeRequired False and
' does the real property access. Invoke blocks the caller until that pass finishes, so getters
' return the value and the Async wrappers are synchronous too. The three MmcMessageBox overloads
' all end in the six-argument one, which marshals itself the same way through a lambda.
Imports System.Windows.Forms

Public Module ThreadSafe

    ''' <summary>
    ''' Chooses the buttons, default button and caption from the icon alone. Error, Warning and
    ''' Information give a single OK button. Question gives Yes/No with Button2, the No button,
    ''' preselected, so pressing Enter declines. Any other icon, such as MessageBoxIcon.None, gets
    ''' an OK box with an empty caption.
    ''' </summary>
    Public Function MmcMessageBox(ByVal text As String, ByVal icon As MessageBoxIcon, ByVal control As Control) As DialogResult
        Select Case icon
            Case MessageBoxIcon.Error
                Return MmcMessageBox(text, icon, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, "Fenrirex Error", control)
            Case MessageBoxIcon.Warning
                Return MmcMessageBox(text, icon, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, "Fenrirex Warning", control)
            Case MessageBoxIcon.Information
                Return MmcMessageBox(text, icon, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, "Fenrirex Notice", control)
            Case MessageBoxIcon.Question
                Return MmcMessageBox(text, icon, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, "Fenrirex Question", control)
            Case Else
                Return MmcMessageBox(text, icon, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, String.Empty, control)
        End Select
    End Function

    ''' <summary>
    ''' Uses the same button rule as the icon-only overload but keeps the caller's caption. Question
    ''' maps to Yes/No with No as the default, and every other icon maps to a single OK button.
    ''' </summary>
    Public Function MmcMessageBox(ByVal text As String, ByVal icon As MessageBoxIcon, ByVal caption As String, ByVal control As Control) As DialogResult
        If icon = MessageBoxIcon.Question Then
            Return MmcMessageBox(text, icon, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, caption, control)
        Else
            Return MmcMessageBox(text, icon, MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, caption, control)
        End If
    End Function

    ''' <summary>
    ''' Its parameters mirror the six-argument MmcMessageBox, but it is a Sub and so cannot carry a
    ''' DialogResult back. The overload below marshals through a lambda instead.
    ''' </summary>
    Public Delegate Sub ShowMmcMessageBoxDelegate(ByVal text As String, ByVal icon As MessageBoxIcon, ByVal buttons As MessageBoxButtons, ByVal defaultButton As MessageBoxDefaultButton, ByVal caption As String, ByVal control As Control)

    ''' <summary>
    ''' Every MmcMessageBox call ends here. The caption default is applied before the thread check,
    ''' so the marshalled second pass finds a non-empty caption and leaves it unchanged.
    ''' </summary>
    Public Function MmcMessageBox(ByVal text As String, ByVal icon As MessageBoxIcon, ByVal buttons As MessageBoxButtons, ByVal defaultButton As MessageBoxDefaultButton, ByVal caption As String, ByVal control As Control) As DialogResult
        ' Both Nothing and "" fall back to the product caption. This is how the String.Empty from
        ' the icon-based overload ends up titled "Fenrirex".
        If String.IsNullOrEmpty(caption) Then
            caption = "Fenrirex"
        End If
        ' control must not be Nothing. It is dereferenced here and, in the else branch, becomes
        ' the owner of the box.
        If control.InvokeRequired Then
            ' The lambda calls this same overload again on the control's thread, where
            ' InvokeRequired is False, so the else branch shows the box. Invoke waits until the
            ' user closes it, and its Object result is converted back to DialogResult on return.
            Return control.Invoke(Function() MmcMessageBox(text, icon, buttons, defaultButton, caption, control))
        Else
            ' The box is shown directly on the calling thread. Passing control as the owner makes
            ' the box modal to that control's window.
            Return MessageBox.Show(control, text, caption, buttons, icon, defaultButton)
        End If
    End Function

#Region "Select Next Control"
    ''' <summary>
    ''' The parameter order must match both DoSelectNextControl and the Object array built below,
    ''' because Invoke passes the array elements to the delegate by position.
    ''' </summary>
    Public Delegate Sub SelectNextControlDelegate(ByVal control As Control, ByVal nextControl As Control, ByVal forward As Boolean, ByVal tabStopOnly As Boolean, ByVal nested As Boolean, ByVal wrap As Boolean)
    ''' <summary>
    ''' Runs synchronously. It forwards to the worker, which waits on Invoke when it is called off
    ''' the UI thread.
    ''' </summary>
    Public Sub SelectNextControlAsync(ByVal control As Control, ByVal nextControl As Control, ByVal forward As Boolean, ByVal tabStopOnly As Boolean, ByVal nested As Boolean, ByVal wrap As Boolean)
        DoSelectNextControl(control, nextControl, forward, tabStopOnly, nested, wrap)
    End Sub
    Public Sub DoSelectNextControl(ByVal control As Control, ByVal nextControl As Control, ByVal forward As Boolean, ByVal tabStopOnly As Boolean, ByVal nested As Boolean, ByVal wrap As Boolean)
        ' InvokeRequired is True when the caller is not on the thread that created the control's
        ' handle. In that case the worker re-runs itself there through the delegate with the same
        ' six arguments. If the handle does not exist yet, InvokeRequired reports False and the
        ' call runs on the current thread.
        If (control.InvokeRequired) Then
            Dim d As New SelectNextControlDelegate(AddressOf DoSelectNextControl)
            control.Invoke(d, New Object() {control, nextControl, forward, tabStopOnly, nested, wrap})
        Else
            ' control is the container searched. nextControl is the starting point, and forward
            ' picks the direction. tabStopOnly skips controls whose TabStop is False, and nested
            ' also searches children of child controls. wrap restarts from the other end once the
            ' last control is passed.
            control.SelectNextControl(nextControl, forward, tabStopOnly, nested, wrap)
        End If
    End Sub
#End Region

#Region "Progress Bar Perform Step"
    Public Delegate Sub DoProgressBarPerformStepDelegate(ByVal ProgressBarControl As ProgressBar)
    ''' <summary>
    ''' Blocks until the step has been applied, because the worker marshals with Invoke.
    ''' </summary>
    Public Sub PerformStepAsync(ByVal control As ProgressBar)
        DoProgressBarPerformStep(control)
    End Sub
    Public Sub DoProgressBarPerformStep(ByVal ProgressBarControl As ProgressBar)
        If (ProgressBarControl.InvokeRequired) Then
            Dim d As New DoProgressBarPerformStepDelegate(AddressOf DoProgressBarPerformStep)
            ProgressBarControl.Invoke(d, New Object() {ProgressBarControl})
        Else
            ' The step is skipped once Value has reached Maximum. For example, with Minimum 0,
            ' Maximum 100 and Value 100, PerformStep is not called. Below Maximum, PerformStep
            ' adds Step and the control caps Value at Maximum, so Value 95 with Step 10 ends at
            ' 100.
            If ProgressBarControl.Value < ProgressBarControl.Maximum Then
                ProgressBarControl.PerformStep()
            End If
        End If
    End Sub
#End Region

#Region "Progress Bar Minimum"
    Public Delegate Function GetProgressBarMinimumDelegate(ByVal ProgressBarControl As ProgressBar) As Integer
    ''' <summary>
    ''' The one-argument form reads the minimum. The two-argument MinimumAsync overload further down
    ''' sets it.
    ''' </summary>
    Public Function MinimumAsync(ByVal control As ProgressBar) As Integer
        Return GetProgressBarMinimum(control)
    End Function
    ''' <summary>
    ''' This is the same self-invoking pattern as a Function. The delegate's return value comes back
    ''' through Invoke as Object and is converted to Integer on Return.
    ''' </summary>
    Public Function GetProgressBarMinimum(ByVal ProgressBarControl As ProgressBar) As Integer
        If (ProgressBarControl.InvokeRequired) Then
            Dim d As New GetProgressBarMinimumDelegate(AddressOf GetProgressBarMinimum)
            Return ProgressBarControl.Invoke(d, New Object() {ProgressBarControl})
        Else
            Return ProgressBarControl.Minimum
        End If
    End Function
#End Region

#Region "Progress Bar Maximum"
    Public Delegate Function GetProgressBarMaximumDelegate(ByVal ProgressBarControl As ProgressBar) As Integer
    Public Function MaximumAsync(ByVal control As ProgressBar) As Integer
        Return GetProgressBarMaximum(control)
    End Function
    ''' <summary>
    ''' Mirrors GetProgressBarMinimum for Maximum, with the same Object-to-Integer conversion of the
    ''' Invoke result.
    ''' </summary>
    Public Function GetProgressBarMaximum(ByVal ProgressBarControl As ProgressBar) As Integer
        If (ProgressBarControl.InvokeRequired) Then
            Dim d As New GetProgressBarMaximumDelegate(AddressOf GetProgressBarMaximum)
            Return ProgressBarControl.Invoke(d, New Object() {ProgressBarControl})
        Else
            Return ProgressBarControl.Maximum
        End If
    End Function
#End Region

#Region "Set Progress Bar Minimum"
    Public Delegate Sub SetProgressBarMinimumDelegate(ByVal ProgressBarControl As ProgressBar, ByVal MinimumValue As Integer)
    Public Sub MinimumAsync(ByVal control As ProgressBar, ByVal MinimumValue As Integer)
        SetProgressBarMinimum(control, MinimumValue)
    End Sub
    ''' <summary>
    ''' A negative value makes the ProgressBar setter throw. When the call went through Invoke, that
    ''' exception is rethrown on the calling thread.
    ''' </summary>
    Public Sub SetProgressBarMinimum(ByVal ProgressBarControl As ProgressBar, ByVal MinimumValue As Integer)
        If (ProgressBarControl.InvokeRequired) Then
            Dim d As New SetProgressBarMinimumDelegate(AddressOf SetProgressBarMinimum)
            ' The array must list the control first and the value second, matching the delegate's
            ' parameters.
            ProgressBarControl.Invoke(d, New Object() {ProgressBarControl, MinimumValue})
        Else
            ProgressBarControl.Minimum = MinimumValue
        End If
    End Sub
#End Region

#Region "Set Progress Bar Maximum"
    Public Delegate Sub SetProgressBarMaximumDelegate(ByVal ProgressBarControl As ProgressBar, ByVal MaximumValue As Integer)
    Public Sub MaximumAsync(ByVal control As ProgressBar, ByVal MaximumValue As Integer)
        SetProgressBarMaximum(control, MaximumValue)
    End Sub
    ''' <summary>
    ''' As with the minimum, a negative value makes the setter throw, and any exception from the UI
    ''' thread reaches the caller through Invoke.
    ''' </summary>
    Public Sub SetProgressBarMaximum(ByVal ProgressBarControl As ProgressBar, ByVal MaximumValue As Integer)
        If (ProgressBarControl.InvokeRequired) Then
            Dim d As New SetProgressBarMaximumDelegate(AddressOf SetProgressBarMaximum)
            ProgressBarControl.Invoke(d, New Object() {ProgressBarControl, MaximumValue})
        Else
            ProgressBarControl.Maximum = MaximumValue
        End If
    End Sub
#End Region

#Region "Progress Bar Text"
    Public Delegate Sub SetControlTextDelegate(ByVal control As Control, ByVal TextValue As String)
    ''' <summary>
    ''' Despite the region title, this accepts any Control, so labels, forms and text boxes work
    ''' too. The two-argument TextAsync sets the text, and the one-argument TextAsync further down
    ''' reads it.
    ''' </summary>
    Public Sub TextAsync(ByVal control As Control, ByVal TextValue As String)
        SetControlText(control, TextValue)
    End Sub
    Public Sub SetControlText(ByVal control As Control, ByVal TextValue As String)
        If (control.InvokeRequired) Then
            Dim d As New SetControlTextDelegate(AddressOf SetControlText)
            control.Invoke(d, New Object() {control, TextValue})
        Else
            control.Text = TextValue
        End If
    End Sub
#End Region

#Region "Append RTF Text"
    Public Delegate Sub SetAppendTextDelegate(ByVal control As RichTextBox, ByVal TextValue As String)
    Public Sub AppendTextAsync(ByVal control As RichTextBox, ByVal TextValue As String)
        SetAppendText(control, TextValue)
    End Sub
    ''' <summary>
    ''' Same marshalling, limited to RichTextBox.
    ''' </summary>
    Public Sub SetAppendText(ByVal control As RichTextBox, ByVal TextValue As String)
        If (control.InvokeRequired) Then
            Dim d As New SetAppendTextDelegate(AddressOf SetAppendText)
            control.Invoke(d, New Object() {control, TextValue})
        Else
            ' AppendText adds the string after the existing content without replacing it. The
            ' string is inserted as plain characters and is not parsed as RTF markup.
            control.AppendText(TextValue)
        End If
    End Sub
#End Region

#Region "Get Control Text"
    Public Delegate Function GetControlTextDelegate(ByVal control As Control) As String
    Public Function TextAsync(ByVal control As Control) As String
        Return GetControlText(control)
    End Function
    ''' <summary>
    ''' Reads Text on the owning thread.
    ''' </summary>
    Public Function GetControlText(ByVal control As Control) As String
        If (control.InvokeRequired) Then
            Dim d As New GetControlTextDelegate(AddressOf GetControlText)
            ' Invoke hands the string back as Object, and ToString restores it as a String.
            Return control.Invoke(d, New Object() {control}).ToString
        Else
            Return control.Text
        End If
    End Function
#End Region

#Region "Enabled"
    Public Delegate Function GetControlEnabledDelegate(ByVal control As Control) As Boolean
    Public Function EnabledAsync(ByVal control As Control) As Boolean
        Return GetControlEnabled(control)
    End Function
    ''' <summary>
    ''' Control.Enabled also reads False when a parent is disabled, so a False result does not show
    ''' which control in the chain was disabled.
    ''' </summary>
    Public Function GetControlEnabled(ByVal control As Control) As Boolean
        If (control.InvokeRequired) Then
            Dim d As New GetControlEnabledDelegate(AddressOf GetControlEnabled)
            ' The boxed Boolean from Invoke is converted back to Boolean on Return.
            Return control.Invoke(d, New Object() {control})
        Else
            Return control.Enabled
        End If
    End Function
#End Region

#Region "IsCurrentCellInEditMode"
    Public Delegate Function GetDataGridViewIsCurrentCellInEditModeDelegate(ByVal control As DataGridView) As Boolean
    Public Function IsCurrentCellInEditModeAsync(ByVal control As DataGridView) As Boolean
        Return GetDataGridViewIsCurrentCellInEditMode(control)
    End Function
    ''' <summary>
    ''' IsCurrentCellInEditMode is True while the current cell is hosting its editing control.
    ''' </summary>
    Public Function GetDataGridViewIsCurrentCellInEditMode(ByVal control As DataGridView) As Boolean
        If (control.InvokeRequired) Then
            Dim d As New GetDataGridViewIsCurrentCellInEditModeDelegate(AddressOf GetDataGridViewIsCurrentCellInEditMode)
            Return control.Invoke(d, New Object() {control})
        Else
            Return control.IsCurrentCellInEditMode
        End If
    End Function
#End Region

#Region "IsCurrentCellDirty"
    Public Delegate Function GetDataGridViewIsCurrentCellDirtyDelegate(ByVal control As DataGridView) As Boolean
    Public Function IsCurrentCellDirtyAsync(ByVal control As DataGridView) As Boolean
        Return GetDataGridViewIsCurrentCellDirty(control)
    End Function
    ''' <summary>
    ''' IsCurrentCellDirty is True while the current cell holds changes that have not been
    ''' committed.
    ''' </summary>
    Public Function GetDataGridViewIsCurrentCellDirty(ByVal control As DataGridView) As Boolean
        If (control.InvokeRequired) Then
            Dim d As New GetDataGridViewIsCurrentCellDirtyDelegate(AddressOf GetDataGridViewIsCurrentCellDirty)
            Return control.Invoke(d, New Object() {control})
        Else
            Return control.IsCurrentCellDirty
        End If
    End Function
#End Region

#Region "IsCurrentRowDirty"
    Public Delegate Function GetDataGridViewIsCurrentRowDirtyDelegate(ByVal control As DataGridView) As Boolean
    Public Function IsCurrentRowDirtyAsync(ByVal control As DataGridView) As Boolean
        Return GetDataGridViewIsCurrentRowDirty(control)
    End Function
    ''' <summary>
    ''' IsCurrentRowDirty is True while the current row holds uncommitted changes.
    ''' </summary>
    Public Function GetDataGridViewIsCurrentRowDirty(ByVal control As DataGridView) As Boolean
        If (control.InvokeRequired) Then
            Dim d As New GetDataGridViewIsCurrentRowDirtyDelegate(AddressOf GetDataGridViewIsCurrentRowDirty)
            Return control.Invoke(d, New Object() {control})
        Else
            Return control.IsCurrentRowDirty
        End If
    End Function
#End Region

#Region "Set Enabled"
    Public Delegate Sub SetControlEnabledDelegate(ByVal control As Control, ByVal EnabledValue As Boolean)
    Public Sub EnabledAsync(ByVal control As Control, ByVal EnabledValue As Boolean)
        SetControlEnabled(control, EnabledValue)
    End Sub
    ''' <summary>
    ''' Setting Enabled to False also makes every child control report Enabled as False, because the
    ''' getter takes the parent chain into account.
    ''' </summary>
    Public Sub SetControlEnabled(ByVal control As Control, ByVal EnabledValue As Boolean)
        If (control.InvokeRequired) Then
            Dim d As New SetControlEnabledDelegate(AddressOf SetControlEnabled)
            control.Invoke(d, New Object() {control, EnabledValue})
        Else
            control.Enabled = EnabledValue
        End If
    End Sub
#End Region

#Region "CheckBox Checked"
    Public Delegate Function GetCheckBoxCheckedDelegate(ByVal CheckBoxControl As CheckBox) As Boolean
    Public Function CheckedAsync(ByVal control As CheckBox) As Boolean
        Return GetCheckBoxChecked(control)
    End Function
    ''' <summary>
    ''' Reads Checked on the CheckBox's thread.
    ''' </summary>
    Public Function GetCheckBoxChecked(ByVal CheckBoxControl As CheckBox) As Boolean
        If (CheckBoxControl.InvokeRequired) Then
            Dim d As New GetCheckBoxCheckedDelegate(AddressOf GetCheckBoxChecked)
            Return CheckBoxControl.Invoke(d, New Object() {CheckBoxControl})
        Else
            Return CheckBoxControl.Checked
        End If
    End Function
#End Region

#Region "Set CheckBox Checked"
    Public Delegate Sub SetCheckBoxCheckedDelegate(ByVal CheckBoxControl As CheckBox, ByVal CheckedValue As Boolean)
    Public Sub CheckedAsync(ByVal control As CheckBox, ByVal CheckedValue As Boolean)
        SetCheckBoxChecked(control, CheckedValue)
    End Sub
    ''' <summary>
    ''' Writes Checked on the CheckBox's thread.
    ''' </summary>
    Public Sub SetCheckBoxChecked(ByVal CheckBoxControl As CheckBox, ByVal CheckedValue As Boolean)
        If (CheckBoxControl.InvokeRequired) Then
            Dim d As New SetCheckBoxCheckedDelegate(AddressOf SetCheckBoxChecked)
            CheckBoxControl.Invoke(d, New Object() {CheckBoxControl, CheckedValue})
        Else
            ' A change of Checked raises CheckedChanged on the UI thread, so its handlers finish
            ' before Invoke returns to the caller.
            CheckBoxControl.Checked = CheckedValue
        End If
    End Sub
#End Region

#Region "RadioButton Checked"
    Public Delegate Function GetRadioButtonCheckedDelegate(ByVal RadioButtonControl As RadioButton) As Boolean
    Public Function CheckedAsync(ByVal control As RadioButton) As Boolean
        Return GetRadioButtonChecked(control)
    End Function
    ''' <summary>
    ''' Reads Checked on the RadioButton's thread.
    ''' </summary>
    Public Function GetRadioButtonChecked(ByVal RadioButtonControl As RadioButton) As Boolean
        If (RadioButtonControl.InvokeRequired) Then
            Dim d As New GetRadioButtonCheckedDelegate(AddressOf GetRadioButtonChecked)
            Return RadioButtonControl.Invoke(d, New Object() {RadioButtonControl})
        Else
            Return RadioButtonControl.Checked
        End If
    End Function
#End Region

#Region "Set RadioButton Checked"
    Public Delegate Sub SetRadioButtonCheckedDelegate(ByVal RadioButtonControl As RadioButton, ByVal CheckedValue As Boolean)
    Public Sub CheckedAsync(ByVal control As RadioButton, ByVal CheckedValue As Boolean)
        SetRadioButtonChecked(control, CheckedValue)
    End Sub
    ''' <summary>
    ''' Writes Checked on the RadioButton's thread.
    ''' </summary>
    Public Sub SetRadioButtonChecked(ByVal RadioButtonControl As RadioButton, ByVal CheckedValue As Boolean)
        If (RadioButtonControl.InvokeRequired) Then
            Dim d As New SetRadioButtonCheckedDelegate(AddressOf SetRadioButtonChecked)
            RadioButtonControl.Invoke(d, New Object() {RadioButtonControl, CheckedValue})
        Else
            ' With AutoCheck on, setting True unchecks the other radio buttons in the same
            ' container. Those changes also run before Invoke returns.
            RadioButtonControl.Checked = CheckedValue
        End If
    End Sub
#End Region

#Region "Get ComboBox Selected Index"
    Public Delegate Function GetComboBoxSelectedIndexDelegate(ByVal ComboBoxControl As ComboBox) As Integer
    Public Function SelectedIndexAsync(ByVal control As ComboBox) As Integer
        Return GetComboBoxSelectedIndex(control)
    End Function
    ''' <summary>
    ''' Reads the selection on the owning thread.
    ''' </summary>
    Public Function GetComboBoxSelectedIndex(ByVal ComboBoxControl As ComboBox) As Integer
        If (ComboBoxControl.InvokeRequired) Then
            Dim d As New GetComboBoxSelectedIndexDelegate(AddressOf GetComboBoxSelectedIndex)
            Return ComboBoxControl.Invoke(d, New Object() {ComboBoxControl})
        Else
            ' SelectedIndex is -1 when nothing is selected, so callers must handle that value
            ' before indexing Items.
            Return ComboBoxControl.SelectedIndex
        End If
    End Function
#End Region

#Region "Value"

    Public Delegate Function GetControlValueDelegate(ByVal control As Object) As Object
    Public Function ValueAsync(ByVal control As Object) As Object
        Return GetControlValue(control)
    End Function
    ''' <summary>
    ''' control is typed Object, so InvokeRequired, Invoke and Value are all resolved by late
    ''' binding at run time. Any object exposing those members works, such as a NumericUpDown or a
    ''' ProgressBar. Any other object fails at run time with MissingMemberException.
    ''' </summary>
    Public Function GetControlValue(ByVal control As Object) As Object
        If (control.InvokeRequired) Then
            Dim d As New GetControlValueDelegate(AddressOf GetControlValue)
            Return control.Invoke(d, New Object() {control})
        Else
            Return control.Value
        End If
    End Function

    Public Delegate Sub SetControlValueDelegate(ByVal control As Object, ByVal Value As Object)
    ''' <summary>
    ''' This wrapper takes its control as Control, while the worker below accepts Object.
    ''' </summary>
    Public Sub ValueAsync(ByVal control As Control, ByVal Value As Object)
        SetControlValue(control, Value)
    End Sub
    Public Sub SetControlValue(ByVal control As Object, ByVal Value As Object)
        If (control.InvokeRequired) Then
            Dim d As New SetControlValueDelegate(AddressOf SetControlValue)
            control.Invoke(d, New Object() {control, Value})
        Else
            ' The late-bound assignment converts Value to the property's own type at run time, for
            ' example Decimal for NumericUpDown.Value. A value that cannot be converted, or one
            ' outside the control's range, throws.
            control.Value = Value
        End If
    End Sub

#End Region

#Region "Items"

    Public Delegate Function GetControlItemsDelegate(ByVal control As Object) As Object
    Public Function ItemsAsync(ByVal control As Object) As Object
        Return GetControlItems(control)
    End Function
    ''' <summary>
    ''' Returns whatever the control's Items property yields, for example a
    ''' ComboBox.ObjectCollection for a ComboBox.
    ''' </summary>
    Public Function GetControlItems(ByVal control As Object) As Object
        If (control.InvokeRequired) Then
            Dim d As New GetControlItemsDelegate(AddressOf GetControlItems)
            Return control.Invoke(d, New Object() {control})
        Else
            Return control.Items
        End If
    End Function

    Public Delegate Sub SetControlItemsDelegate(ByVal control As Object, ByVal Items As Object)
    Public Sub ItemsAsync(ByVal control As Object, ByVal Items As Object)
        SetControlItems(control, Items)
    End Sub
    ''' <summary>
    ''' Replaces the list's contents on the owning thread. Items must be something the control's
    ''' AddRange accepts, such as an Object array. Late binding picks the AddRange overload at run
    ''' time.
    ''' </summary>
    Public Sub SetControlItems(ByVal control As Object, ByVal Items As Object)
        If (control.InvokeRequired) Then
            Dim d As New SetControlValueDelegate(AddressOf SetControlItems)
            control.Invoke(d, New Object() {control, Items})
        Else
            ' A control's Items collection has no setter, so its contents are replaced.
            control.Items.Clear()
            ' Clear runs first, so if AddRange throws on an unsuitable Items argument, the control
            ' is left empty rather than keeping its old entries.
            control.Items.AddRange(Items)
        End If
    End Sub

#End Region

#Region "Visible"

    Public Delegate Function GetControlVisibleDelegate(ByVal control As Object) As Object
    Public Function VisibleAsync(ByVal control As Object) As Object
        Return GetControlVisible(control)
    End Function
    ''' <summary>
    ''' Visible comes back as a boxed Boolean typed as Object, so callers convert it themselves.
    ''' </summary>
    Public Function GetControlVisible(ByVal control As Object) As Object
        If (control.InvokeRequired) Then
            Dim d As New GetControlVisibleDelegate(AddressOf GetControlVisible)
            Return control.Invoke(d, New Object() {control})
        Else
            Return control.Visible
        End If
    End Function

    Public Delegate Sub SetControlVisibleDelegate(ByVal control As Object, ByVal Visible As Object)
    Public Sub VisibleAsync(ByVal control As Object, ByVal Visible As Object)
        SetControlVisible(control, Visible)
    End Sub
    ''' <summary>
    ''' Sets visibility on the owning thread.
    ''' </summary>
    Public Sub SetControlVisible(ByVal control As Object, ByVal Visible As Object)
        If (control.InvokeRequired) Then
            Dim d As New SetControlValueDelegate(AddressOf SetControlVisible)
            control.Invoke(d, New Object() {control, Visible})
        Else
            ' Visible is converted to Boolean at run time, so a Boolean or a string such as "True"
            ' both work.
            control.Visible = Visible
        End If
    End Sub

#End Region

#Region "Location"

    Public Delegate Function GetControlLocationDelegate(ByVal control As Object) As Object
    Public Function LocationAsync(ByVal control As Object) As Object
        Return GetControlLocation(control)
    End Function
    ''' <summary>
    ''' Location is a Point structure. The value returned is a boxed copy, so changing it does not
    ''' move the control.
    ''' </summary>
    Public Function GetControlLocation(ByVal control As Object) As Object
        If (control.InvokeRequired) Then
            Dim d As New GetControlLocationDelegate(AddressOf GetControlLocation)
            Return control.Invoke(d, New Object() {control})
        Else
            Return control.Location
        End If
    End Function

    Public Delegate Sub SetControlLocationDelegate(ByVal control As Object, ByVal Location As Object)
    Public Sub LocationAsync(ByVal control As Control, ByVal Location As Object)
        SetControlLocation(control, Location)
    End Sub
    ''' <summary>
    ''' Location must be convertible to a Point at run time. Coordinates are relative to the
    ''' parent's client area, or to the screen for a top-level form.
    ''' </summary>
    Public Sub SetControlLocation(ByVal control As Object, ByVal Location As Object)
        If (control.InvokeRequired) Then
            Dim d As New SetControlLocationDelegate(AddressOf SetControlLocation)
            control.Invoke(d, New Object() {control, Location})
        Else
            ' Setting Location moves the control immediately and raises its LocationChanged and
            ' Move events on the UI thread.
            control.Location = Location
        End If
    End Sub

#End Region

End Module
