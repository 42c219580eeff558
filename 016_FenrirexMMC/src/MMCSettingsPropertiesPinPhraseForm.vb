''' <summary>
''' Edits the pin-phrase settings in a GlobalSettings object: RefreshData copies stored values into
''' the controls, and UpdateData writes them back and saves. Each stored question is one string made
''' of an identifier and the question text, joined by "&lt;-&gt;". The identifier is kept in
''' _questionIndex at the same position as its grid row, so the list and the grid must be added to
''' and removed from together. The change handlers set the parent page's Dirty flag, and RefreshData
''' and a successful UpdateData clear it. RefreshData must run before UpdateData or the add and
''' delete handlers, because it creates _questionIndex.
''' </summary>
Public Class MMCSettingsPropertiesPinPhraseForm

    Private _propertyPage As FenrirexSettingsPropertiesPinPhrase
    Private _globalSettings As Fenrirex.Core.GlobalSettings
    Private _questionIndex As List(Of String)     ' This is simply used to bind to the index of the question and answer.

    Public Sub New(parentPropertyPage As FenrirexSettingsPropertiesPinPhrase, globalsettings As Fenrirex.Core.GlobalSettings)

        ' This call is required by the designer.
        InitializeComponent()

        _globalSettings = globalsettings
        _propertyPage = parentPropertyPage
    End Sub

    Public Sub RefreshData()


        ' The bounds are set before any value is assigned, so the stored length is checked against
        ' 6 to 20. A value outside that range throws, and the catch below falls back to 6.
        nudPinPhraseMinLength.Minimum = 6
        nudPinPhraseMinLength.Maximum = 20

        ' This is simply used to bind to the guid of the question and answer.
        _questionIndex = New List(Of String)

        txtPinPhraseMessagePrefix.MaxLength = 100

        ' First load questions into grid. This will adjust the max setting for the min
        ' required questions.
        For i = 0 To _globalSettings.PinPhraseQuestions.Length - 1
            Try
                ' Splitting on "<->" gives the identifier at index 0 and the text at index 1. For
                ' example, "abc<->Pet's name?" yields "abc" and "Pet's name?", and the row is
                ' numbered i+1.
                _questionIndex.Add(Split(_globalSettings.PinPhraseQuestions(i), "<->")(0))
                dgvQuestions.Rows.Add(New Object() {(i + 1).ToString, Split(_globalSettings.PinPhraseQuestions(i), "<->")(1)})
            Catch ex As Exception

            End Try
        Next

        ' Check number of questions and adjust max.
        nudPinPhraseMinNumberOfQuestions.Minimum = 1
        ' The maximum required count follows the number of questions, with a floor of 1 so that
        ' Maximum never drops below Minimum. Four questions give a range of 1 to 4, and none give
        ' 1 to 1.
        If _globalSettings.PinPhraseQuestions.Length > 1 Then
            nudPinPhraseMinNumberOfQuestions.Maximum = _globalSettings.PinPhraseQuestions.Length
        Else
            nudPinPhraseMinNumberOfQuestions.Maximum = 1
        End If

        ' The remaining settings.
        Try
            nudPinPhraseMinLength.Value = _globalSettings.PinPhraseMinAnswerLength
        Catch ex As Exception
            nudPinPhraseMinLength.Value = 6
        End Try

        Try
            nudPinPhraseMinNumberOfQuestions.Value = _globalSettings.PinPhraseMinNumberOfQuestions
        Catch ex As Exception
            nudPinPhraseMinNumberOfQuestions.Value = 1
        End Try

        Try
            txtPinPhraseMessagePrefix.Text = _globalSettings.PinPhraseMessagePrefix
        Catch ex As Exception

        End Try

        Try
            ' Multiple questions per login needs at least two questions, so with fewer the box is
            ' disabled and forced unchecked.
            chkUseMultipleQuestionsPerLogin.Enabled = _globalSettings.PinPhraseQuestions.Length > 1
            chkUseMultipleQuestionsPerLogin.Checked = _globalSettings.PinPhraseUseMultipleQuestionsPerLogin And _globalSettings.PinPhraseQuestions.Length > 1
        Catch ex As Exception

        End Try

        ' Assigning the controls fires their change handlers, which set Dirty. Clearing it last
        ' makes a fresh load count as unchanged.
        _propertyPage.Dirty = False

    End Sub

    Public Sub UpdateData()

        Dim questions As New List(Of String)

        ' Build list of questions from grid.
        For i As Integer = 0 To dgvQuestions.Rows.Count - 1
            ' Row i is paired with _questionIndex(i), so an added question keeps the GUID made in
            ' cmdAdd_Click and a loaded one keeps its original identifier.
            questions.Add(_questionIndex(i) & "<->" & dgvQuestions.Rows(i).Cells.Item(1).Value)
        Next

        Try
            _globalSettings.PinPhraseQuestions = questions.ToArray()
            _globalSettings.PinPhraseMinNumberOfQuestions = Convert.ToInt32(nudPinPhraseMinNumberOfQuestions.Value)
            _globalSettings.PinPhraseMinAnswerLength = Convert.ToInt32(nudPinPhraseMinLength.Value)
            _globalSettings.PinPhraseMessagePrefix = txtPinPhraseMessagePrefix.Text
            ' The two-question rule from RefreshData is applied again to the list just assigned.
            _globalSettings.PinPhraseUseMultipleQuestionsPerLogin = chkUseMultipleQuestionsPerLogin.Checked And _globalSettings.PinPhraseQuestions.Length > 1
            _globalSettings.Save()
            ' Dirty is cleared only after Save returns. On an exception the message is shown and
            ' Dirty stays set.
            _propertyPage.Dirty = False
        Catch ex As Exception
            ThreadSafe.MmcMessageBox("An error occurred committing the changes." & vbCrLf & ex.Message, MessageBoxIcon.Error, Me)
        End Try

    End Sub

    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
        ' A new GUID in "N" format (32 hex digits, no hyphens) is appended before the row is
        ' added, so its position matches the new row index.
        _questionIndex.Add(Guid.NewGuid().ToString("N"))
        Dim newrow As Integer = dgvQuestions.Rows.Add()
        dgvQuestions.Rows(newrow).Cells.Item(0).Value = (newrow + 1).ToString
        ' Moves the caret into the question text cell so the user can type at once.
        dgvQuestions.CurrentCell = dgvQuestions.Rows(newrow).Cells(1)
        dgvQuestions.BeginEdit(True)
    End Sub

    Private Sub nudPinPhraseMinLength_ValueChanged(sender As Object, e As EventArgs) Handles nudPinPhraseMinLength.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub nudPinPhraseMinNumberOfQuestions_ValueChanged(sender As Object, e As EventArgs) Handles nudPinPhraseMinNumberOfQuestions.ValueChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub txtPinPhraseMessagePrefix_TextChanged(sender As Object, e As EventArgs) Handles txtPinPhraseMessagePrefix.TextChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub dgvQuestions_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles dgvQuestions.CellEndEdit
        _propertyPage.Dirty = True
    End Sub

    Private Sub dgvQuestions_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles dgvQuestions.RowsAdded
        Try
            ' Each added row raises the allowed required count by one and re-checks whether
            ' multiple questions can be enabled.
            nudPinPhraseMinNumberOfQuestions.Maximum += 1
            chkUseMultipleQuestionsPerLogin.Enabled = dgvQuestions.Rows.Count > 1
            _propertyPage.Dirty = True
        Catch
        End Try
    End Sub

    Private Sub dgvQuestions_MouseLeave(sender As Object, e As EventArgs) Handles dgvQuestions.MouseLeave
        ' Ends an open cell edit when the pointer leaves the grid. This puts the typed text into
        ' the cell value and raises CellEndEdit, which marks the page dirty.
        dgvQuestions.EndEdit()
    End Sub

    Private Sub chkUseMultipleQuestionsPerLogin_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseMultipleQuestionsPerLogin.CheckedChanged
        _propertyPage.Dirty = True
    End Sub

    Private Sub mnuDeleteQuesion_Click(sender As Object, e As EventArgs) Handles mnuDeleteQuesion.Click
        If dgvQuestions.CurrentRow Is Nothing Then Exit Sub
        If ThreadSafe.MmcMessageBox("Are you sure you want to remove question number " & dgvQuestions.CurrentRow.Cells.Item(0).Value.ToString & "?", MessageBoxIcon.Question, MessageBoxButtons.YesNo, MessageBoxDefaultButton.Button2, "Remove question", Me) = DialogResult.Yes Then
            Try
                ' The identifier is removed before the row, using the same index, because removing
                ' the row changes CurrentRow.
                _questionIndex.RemoveAt(dgvQuestions.CurrentRow.Index)
                dgvQuestions.Rows.RemoveAt(dgvQuestions.CurrentRow.Index)
                ' Lowers the maximum in step with the removed row, but never below Minimum.
                If nudPinPhraseMinNumberOfQuestions.Maximum > nudPinPhraseMinNumberOfQuestions.Minimum Then nudPinPhraseMinNumberOfQuestions.Maximum -= 1
                chkUseMultipleQuestionsPerLogin.Enabled = dgvQuestions.Rows.Count > 1
                _propertyPage.Dirty = True
            Catch
            End Try
        End If
    End Sub

End Class
