Option Explicit On
Option Strict On

Public Class AffinitySettingsForm

    ' Column enumerations
    Private Const _COLUMN_FIT As Integer = 0
    ''' <summary>
    ''' Column indexes follow the order in which the designer adds the headers: the check box
    ''' column, the argument name, then the start value. Initialize's row(1) and row(2) and every
    ''' SubItems(_COLUMN_VALUE) rely on this order.
    ''' </summary>
    Private Const _COLUMN_NAME As Integer = 1
    Private Const _COLUMN_VALUE As Integer = 2

    ''' <summary>
    ''' Working array edited by the dialog. List item i always corresponds to _arguments(i), because
    ''' Initialize adds one row per element in array order and ValidateAndUpdate indexes both by the
    ''' same i.
    ''' </summary>
    Private _arguments As rmathif.FitArgument()
    ''' <summary>
    ''' Item being edited; its model name, Finalized flag and default arguments are read from it.
    ''' </summary>
    Private _affinityItem As Affinity

    ''' <summary>
    ''' Displays the fit settings dialog box.
    ''' </summary>
    ''' <param name="parent">The form that acts as owner of the dialog.</param>
    ''' <param name="affinityItem">The item whose fit arguments are edited.</param>
    ''' <returns>Returns the result of this operation.</returns>
    Public Overloads Function ShowDialog(ByVal parent As Form, ByRef affinityItem As Affinity) As DialogResult

        ' Copy fit arguments
        _affinityItem = affinityItem
        ' The dialog edits _arguments, the array returned here, and assigns it to
        ' Affinity_FitArguments only in the OK branch below.
        _arguments = affinityItem.CopyFitArguments(affinityItem.Affinity_FitArguments)

        ' Initialize
        Initialize()

        ' Show
        Me.ShowDialog(parent)

        ' If OK, then update original fit settings
        If (MyBase.DialogResult = Windows.Forms.DialogResult.OK) Then
            ' The OK button handler sets OK only after ValidateAndUpdate has passed. So this
            ' assignment receives numeric, non-zero values with at least one fitted argument.
            affinityItem.Affinity_FitArguments = _arguments
        End If

        ' Send result
        Return MyBase.DialogResult
    End Function

    ''' <summary>
    ''' Initializes the listview.
    ''' </summary>
    Private Sub Initialize()

        ' Show titel
        _modelLabel.Text = "Start values for fit model: " & _affinityItem.Affinity_FitModel.ToString()

        ' If object is finalized, disable accept button
        If _affinityItem.Finalized Then
            ' A finalized item is shown read-only: no defaults, no accept and no in-place editing.
            ' With OK disabled, the OK button cannot lead to the write-back in ShowDialog.
            _defaultButton.Enabled = False
            _okButton.Enabled = False
            _settingsListViewEx.Editable = False
        End If

        ' Display all arguments in the argument array
        Dim item As ListViewItem
        ' Three elements, one per column. The same array is refilled for every argument before
        ' each new ListViewItem is built from it.
        Dim row(2) As String
        ' Clearing first lets the default button call Initialize again without duplicating rows.
        _settingsListViewEx.Items.Clear()
        With _affinityItem
            For Each fitArg As rmathif.FitArgument In _arguments

                ' Show argument
                row(0) = ""
                row(1) = fitArg.name
                ' Only the first element of fitVariable is shown and edited. It is formatted with
                ' the scientific number format from preferences, the same format the end-editing
                ' handler reapplies after each edit.
                row(2) = fitArg.fitVariable(0).ToString(_preferences.NumberFormatScientific)
                item = New ListViewItem(row)

                ' Check the box if not constant
                If (fitArg.argumentType <> rmathif.FitArgument.FitArgumentType.Constant) Then
                    item.Checked = True
                Else
                    item.Checked = False
                End If

                ' Add
                _settingsListViewEx.Items.Add(item)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Checks and updates arguments array.
    ''' </summary>
    Private Function ValidateAndUpdate() As Boolean

        ' Set by any checked row. The at-least-one-fitted rule is only enforced after every row's
        ' value has passed.
        Dim argumentChecked As Boolean = False

        For i As Integer = 0 To (_settingsListViewEx.Items.Count - 1)

            Dim item As ListViewItem = _settingsListViewEx.Items(i)

            ' Update fit argument type
            If (item.Checked = True) Then
                argumentChecked = True
                ' Types are written into _arguments as rows are visited, so a failed check can
                ' leave earlier rows already updated in the working array. They reach the item
                ' only through a later accepted OK.
                _arguments(i).argumentType = rmathif.FitArgument.FitArgumentType.Global
            Else
                _arguments(i).argumentType = rmathif.FitArgument.FitArgumentType.Constant
            End If

            ' Read value
            Dim valueDouble As Double
            ' Validation stops at the first bad row: it shows a message, reopens the editor on
            ' that row's value cell and returns False. Example: with values 1.5, 0, -2, the second
            ' row fails for zero and -2 is never examined.
            If (Global.StringToDouble(item.SubItems(_COLUMN_VALUE).Text, valueDouble)) Then

                ' Check value
                If (valueDouble = 0) Then
                    MsgBox(String.Format("'{0}' must have a non-zero value.", _arguments(i).name), MsgBoxStyle.Information, "TraceDrawer")
                    _settingsListViewEx.StartEditing(_editTextBox, item, _COLUMN_VALUE)
                    Return False
                End If

                ' Negatives pass only where allowNegative is set. For example, -2 fails for an
                ' argument with allowNegative False and is kept when it is True.
                If (valueDouble < 0) AndAlso Not (_arguments(i).allowNegative) Then
                    MsgBox(String.Format("'{0}' must have a non-negative value.", _arguments(i).name), MsgBoxStyle.Information, "TraceDrawer")
                    _settingsListViewEx.StartEditing(_editTextBox, item, _COLUMN_VALUE)
                    Return False
                End If

            Else
                ' Error
                MsgBox(String.Format("'{0}' must have a numeric value.", _arguments(i).name), MsgBoxStyle.Information, "TraceDrawer")
                _settingsListViewEx.StartEditing(_editTextBox, item, _COLUMN_VALUE)
                Return False
            End If

            ' update value
            _arguments(i).fitVariable(0) = valueDouble
        Next

        ' Check if at least one argument is fitted
        If Not (argumentChecked) Then
            ' Reached only when every value passed. An empty list also ends here, since
            ' argumentChecked stays False.
            MsgBox("At least one argument must be fitted.", MsgBoxStyle.Information, "TraceDrawer")
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Handles the TextChanged event from the edit textbox.
    ''' </summary>
    Private Sub _editTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _editTextBox.TextChanged
        ' Runs on every keystroke. Exceptions are routed to OnException so they do not escape the
        ' event handler.
        Try
            ' Check input, and display error tooltip if needed
            Global.CheckNumericInput(_editTextBox)
        Catch ex As Exception

            ' Handle exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the KeyDown event from the edit textbox.
    ''' </summary>
    Private Sub _editTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _editTextBox.KeyDown
        Try

            ' Becomes e.Handled. It is True for navigation keys this handler consumes, and False
            ' for ordinary keys and for Left/Right while the caret can still move inside the text.
            Dim startEdit As Boolean = True
            Dim item As ListViewItem = Nothing
            Dim columnIndex As Integer
            ' True once a target cell has been chosen. item and columnIndex are only set when it
            ' is True.
            Dim stopEdit As Boolean = False

            ' Get text box caret position
            Dim editTextBoxSelectionStart As Integer = _editTextBox.SelectionStart

            ' Get edited item and subitem
            Dim lastItem As ListViewItem = _settingsListViewEx.LastEditedItem
            Dim lastSubItem As Integer = _settingsListViewEx.LastEditedSubItem

            ' Get number of rows and columns
            Dim rowItems As Integer = _settingsListViewEx.Items.Count
            Dim columnItems As Integer = lastItem.SubItems.Count

            Select Case e.KeyCode

                ' The handler moves only when EndEditing(True) reports success. Enter, Down and
                ' Tab go to the next row's value cell; on the last row focus returns to the list
                ' instead.
                Case Keys.Enter, Keys.Down, Keys.Tab
                    If (_settingsListViewEx.EndEditing(True)) Then
                        If (lastItem.Index + 1 < rowItems) Then
                            item = _settingsListViewEx.Items(lastItem.Index + 1)
                            columnIndex = _COLUMN_VALUE
                            stopEdit = True
                        Else
                            _settingsListViewEx.Focus()
                        End If
                    End If

                Case Keys.Up
                    If (_settingsListViewEx.EndEditing(True)) Then
                        If (lastItem.Index > 0) Then
                            item = _settingsListViewEx.Items(lastItem.Index - 1)
                            columnIndex = _COLUMN_VALUE
                            stopEdit = True
                        Else
                            _settingsListViewEx.Focus()
                        End If
                    End If

                ' Right moves only when the caret is at the end of the text. Unlike Down it wraps,
                ' so from the last of three rows it goes to row 0.
                Case Keys.Right
                    If (_editTextBox.Text.Length > editTextBoxSelectionStart) Then
                        startEdit = False
                    ElseIf (_settingsListViewEx.EndEditing(True)) Then
                        If (lastItem.Index + 1 < rowItems) Then
                            item = _settingsListViewEx.Items(lastItem.Index + 1)
                            columnIndex = _COLUMN_VALUE
                            stopEdit = True
                        Else
                            item = _settingsListViewEx.Items(0)
                            columnIndex = _COLUMN_VALUE
                            stopEdit = True
                        End If
                    End If

                ' Left moves only when the caret is at position 0. It wraps from the first row to
                ' the last, so row 0 of three goes to row 2.
                Case Keys.Left
                    If (editTextBoxSelectionStart <> 0) Then
                        startEdit = False
                    ElseIf (_settingsListViewEx.EndEditing(True)) Then
                        If (lastItem.Index > 0) Then
                            item = _settingsListViewEx.Items(lastItem.Index - 1)
                            columnIndex = _COLUMN_VALUE
                            stopEdit = True
                        Else
                            item = _settingsListViewEx.Items(rowItems - 1)
                            columnIndex = _COLUMN_VALUE
                            stopEdit = True
                        End If
                    End If

                Case Else
                    startEdit = False

            End Select

            ' Handle arrow left and right
            e.Handled = startEdit

            ' switch edit item
            If (stopEdit) Then
                ' The selection is moved only when the target row differs. With a single row, Left
                ' or Right wrap to the same row and only editing restarts. BeginUpdate/EndUpdate
                ' keep the selection change from repainting midway.
                If (lastItem.Index <> item.Index) Then
                    _settingsListViewEx.BeginUpdate()
                    _settingsListViewEx.SelectedItems.Clear()
                    _settingsListViewEx.Items(item.Index).Selected = True
                    _settingsListViewEx.Select()
                    _settingsListViewEx.EndUpdate()
                End If
                _settingsListViewEx.StartEditing(_editTextBox, item, columnIndex)
            End If
        Catch ex As Exception

            ' Handle exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the OnSubItemEndEditing event from the listview: Checks if subitem is valid.
    ''' </summary>
    Private Sub _settingsListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _settingsListViewEx.OnSubItemEndEditing

        Try

            ' Nothing to do if the text is unchanged
            If (e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text)) Then
                Exit Sub
            End If

            Select Case e.SubItemIndex

                Case _COLUMN_VALUE
                    ' Check entry
                    If (e.DisplayText.Length < 1) Then e.DisplayText = "0"
                    Dim valueDouble As Double
                    If (Global.StringToDouble(e.DisplayText, valueDouble)) Then
                        ' The cell shows the parsed value in scientific format rather than the
                        ' typed text. ValidateAndUpdate parses this displayed text again on OK.
                        e.DisplayText = valueDouble.ToString(_preferences.NumberFormatScientific)
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        _editTextBox.Focus()
                        ' Cancelling keeps the editor open on the rejected text, with focus
                        ' returned to it.
                        e.Cancel = True
                    End If

                Case Else
                    ' The click handler and key navigation only open the value column, so any
                    ' other index is reported through OnException.
                    Throw New Exception("Unknown column")

            End Select

        Catch ex As Exception

            ' Handle exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the OnSubItemClicked event from listview: Starts editing of subitem.
    ''' </summary>
    Private Sub _settingsListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _settingsListViewEx.OnSubItemClicked
        Try
            ' Clicks on the check box or name columns do not start an editor.
            If (e.SubItemIndex = _COLUMN_VALUE) Then
                _settingsListViewEx.StartEditing(_editTextBox, e.Item, e.SubItemIndex)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the clicking of the OK button.
    ''' </summary>
    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Try
            If Not ValidateAndUpdate() Then
                ' None keeps the dialog open after a failed check, so the user can correct the
                ' cell the validator reopened.
                MyBase.DialogResult = Windows.Forms.DialogResult.None
            Else
                MyBase.DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles the clicking of the Cancel button.
    ''' </summary>
    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        ' Closing with Cancel skips the write-back in ShowDialog, so the item keeps its previous
        ' arguments.
        MyBase.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Gets the default fit arguments.
    ''' </summary>
    Private Sub _defaultButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _defaultButton.Click
        Try
            ' Replaces the working array with the defaults and rebuilds the table. The item
            ' receives them only if OK is then accepted.
            _arguments = _affinityItem.AffinityGetFitArguments()
            Initialize()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
