''' <summary>
''' Lets the user edit one ChartArrow's line width, colour, arrow head and guide-line settings in a
''' modal dialog. ShowDialog either takes the caller's arrow or builds a new one from a position and
''' size, fills the controls through PopulateControls, then runs the form. While it is open, the
''' axis-value box and the Color dialog write straight into the shared _arrow field, and the other
''' handlers only enable or disable controls. The OK handler checks that the inputs are numeric, and
''' only after an OK result does SaveSettings copy the remaining control values into _arrow and hand
''' it back through the ByRef parameter.
''' </summary>
Public Class CreateArrowForm

    ''' <summary>
    ''' The arrow being edited, shared by every handler; it is Nothing until ShowDialog first runs,
    ''' and the radio-button handler checks for that.
    ''' </summary>
    Private _arrow As ChartArrow
    ''' <summary>
    ''' While True, _axisValueTextBox_TextChanged ignores text changes, so the code can fill the box
    ''' without writing back into _arrow.
    ''' </summary>
    Private _initializing As Boolean = True

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ' -------------------------------------------------------------------------------
    '   ShowDialog
    ' -------------------------------------------------------------------------------
    Public Overloads Function ShowDialog(ByVal owner As Form, ByVal position As PointF, _
                                         ByVal arrowSize As SizeF, ByRef chartArrow As ChartArrow, _
                                         ByVal edit As Boolean) As DialogResult

        ' Set before PopulateControls so that filling the axis-value box does not overwrite EndX
        ' or EndY.
        _initializing = True

        If edit Then
            Me.Text = "Edit line/arrow"
            _arrow = chartArrow
        Else
            ' A new arrow points at position, with its tail offset by arrowSize. For example,
            ' position (10, 20) and size (5, -3) give End (10, 20) and Start (15, 17).
            _arrow = New ChartArrow()
            _arrow.EndX = position.X
            _arrow.EndY = position.Y
            _arrow.StartX = position.X + arrowSize.Width
            _arrow.StartY = position.Y + arrowSize.Height
        End If

        Dim originalEndX As Double = _arrow.EndX
        Dim originalEndY As Double = _arrow.EndY
        Dim originalColor As System.Drawing.Color = _arrow.Color

        PopulateControls()

        ' From here on, typing in the axis-value box updates _arrow immediately.
        _initializing = False

        Dim result As DialogResult = MyBase.ShowDialog(owner)

        ' A cancelled dialog leaves chartArrow untouched, because SaveSettings and the assignment
        ' run only on OK.
        If result = DialogResult.OK Then
            SaveSettings()
            chartArrow = _arrow
        Else
            ' Each setter drops the arrow's chart object, so only changed values are put back.
            If _arrow.EndX <> originalEndX Then _arrow.EndX = originalEndX
            If _arrow.EndY <> originalEndY Then _arrow.EndY = originalEndY
            If _arrow.Color <> originalColor Then _arrow.Color = originalColor
        End If

        Return result

    End Function

    ' -------------------------------------------------------------------------------
    '   PopulateControls
    ' -------------------------------------------------------------------------------
    Private Sub PopulateControls()

        _arrowHeadCheckBox.Checked = _arrow.ShowArrow
        _sizeTextBox.Text = _arrow.ArrowSize.ToString()
        _lineWidthTextBox.Text = _arrow.LineWidth.ToString
        _colorPanel.BackColor = _arrow.Color

        ' The box shows EndX when Vertical is selected and EndY when Horizontal is, even when the
        ' arrow is not a guide line, so it holds a value when the user turns the guide on.
        If _verticalRadioButton.Checked Then
            _axisValueTextBox.Text = _arrow.EndX.ToString(_preferences.NumberFormat)
        Else
            _axisValueTextBox.Text = _arrow.EndY.ToString(_preferences.NumberFormat)
        End If

        ' The radio buttons are set only for guide lines; otherwise they keep their current state,
        ' which is Vertical when the form is first shown.
        If _arrow.IsGuideLine Then
            _guideCheckBox.Checked = True
            EnableControlsForGuideLine(True)
            If _arrow.XAxisGuide Then
                _verticalRadioButton.Checked = True
            Else
                _horizontalRadioButton.Checked = True
            End If
        Else
            _guideCheckBox.Checked = False
            EnableControlsForGuideLine(False)
        End If

    End Sub

    ' -------------------------------------------------------------------------------
    '   EnableControlsForGuideLine
    ' -------------------------------------------------------------------------------
    Private Sub EnableControlsForGuideLine(ByVal enable As Boolean)

        ' The guide group and the arrow-head controls are mutually exclusive: enabling one
        ' disables the other.
        _guideGroupBox.Enabled = enable
        _arrowHeadCheckBox.Enabled = Not enable
        _sizeTextBox.Enabled = Not enable

    End Sub

    ' -------------------------------------------------------------------------------
    '   SaveSettings
    ' -------------------------------------------------------------------------------
    Private Sub SaveSettings()

        ' Save settings
        _arrow.ShowArrow = _arrowHeadCheckBox.Checked
        ' The integer fields are parsed here, after the OK handler has accepted them as numeric.
        _arrow.ArrowSize = StringToInteger(_sizeTextBox.Text)
        _arrow.LineWidth = StringToInteger(_lineWidthTextBox.Text)
        _arrow.Color = _colorPanel.BackColor
        _arrow.IsGuideLine = _guideCheckBox.Checked
        ' XAxisGuide is stored from the radio button even when IsGuideLine is False.
        _arrow.XAxisGuide = _verticalRadioButton.Checked
        ' For a guide line, the typed axis value goes to StartX (vertical) or StartY (horizontal);
        ' EndX or EndY was already updated as the user typed.
        If _arrow.IsGuideLine Then
            If _arrow.XAxisGuide Then
                _arrow.StartX = StringToDouble(_axisValueTextBox.Text)
            Else
                _arrow.StartY = StringToDouble(_axisValueTextBox.Text)
            End If
        End If

    End Sub

    ' -------------------------------------------------------------------------------
    '   _verticalRadioButton_CheckedChanged
    ' -------------------------------------------------------------------------------
    Private Sub _verticalRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _verticalRadioButton.CheckedChanged
        Try

            ' The check box's CheckedChanged can fire before ShowDialog has assigned _arrow.
            If _arrow Is Nothing Then Return

            ' Suppresses the TextChanged write-back, so switching orientation only refreshes the
            ' box from the arrow's current coordinate.
            _initializing = True

            If _verticalRadioButton.Checked Then
                _axisValueTextBox.Text = _arrow.EndX.ToString(_preferences.NumberFormat)
            Else
                _axisValueTextBox.Text = _arrow.EndY.ToString(_preferences.NumberFormat)
            End If

        Catch exc As Exception

            OnException(exc)

        Finally

            ' Cleared in Finally so that an exception cannot leave the text box permanently
            ' ignored.
            _initializing = False

        End Try
    End Sub

    ' -------------------------------------------------------------------------------
    '   _guideCheckBox_CheckedChanged
    ' -------------------------------------------------------------------------------
    Private Sub _guideCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _guideCheckBox.CheckedChanged
        Try

            ' Performs the same toggling as EnableControlsForGuideLine, driven by the check box
            ' state.
            _guideGroupBox.Enabled = _guideCheckBox.Checked
            _arrowHeadCheckBox.Enabled = Not _guideCheckBox.Checked
            _sizeTextBox.Enabled = Not _guideCheckBox.Checked

        Catch exc As Exception

            OnException(exc)

        End Try
    End Sub

    ' -------------------------------------------------------------------------------
    '   _axisValueTextBox_TextChanged
    ' -------------------------------------------------------------------------------
    Private Sub _axisValueTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _axisValueTextBox.TextChanged
        Dim value As Double

        Try
            If _initializing Then Return

            ' When CheckNumericInput returns False, the arrow keeps its previous coordinate.
            If CheckNumericInput(_axisValueTextBox, value) Then
                If _verticalRadioButton.Checked Then
                    _arrow.EndX = value
                Else
                    _arrow.EndY = value
                End If
            End If

        Catch exc As Exception

            OnException(exc)

        End Try
    End Sub

    ' -------------------------------------------------------------------------------
    '   _colorButton_Click
    ' -------------------------------------------------------------------------------
    Private Sub _colorButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _colorButton.Click
        Dim colorDialog As New ColorDialog()

        Try

            colorDialog.Color = _arrow.Color
            colorDialog.AllowFullOpen = True
            ' The chosen colour goes into _arrow at once, and the panel mirrors it so SaveSettings
            ' reads back the same value.
            If colorDialog.ShowDialog(Me) = DialogResult.OK Then
                _arrow.Color = colorDialog.Color
                _colorPanel.BackColor = _arrow.Color
            End If

        Catch exc As Exception

            OnException(exc)

        Finally

            colorDialog.Dispose()

        End Try
    End Sub

    ' -------------------------------------------------------------------------------
    '   _arrowHeadCheckBox_CheckedChanged
    ' -------------------------------------------------------------------------------
    Private Sub _arrowHeadCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _arrowHeadCheckBox.CheckedChanged
        Try

            ' Runs whenever the check box changes, including when PopulateControls sets it.
            _sizeTextBox.Enabled = _arrowHeadCheckBox.Checked

        Catch exc As Exception

            OnException(exc)

        End Try
    End Sub

    ' -------------------------------------------------------------------------------
    '   _okButton_Click
    ' -------------------------------------------------------------------------------
    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim validated As Boolean = True

        Try

            ' All three fields are tested, and each failure takes focus, so focus ends on the last
            ' invalid field. The axis value is checked even when the guide line is off.
            If Not StringToDouble(_sizeTextBox.Text, 0.0) Then
                _sizeTextBox.SelectAll()
                _sizeTextBox.Focus()
                validated = False
            End If

            If Not StringToDouble(_lineWidthTextBox.Text, 0.0) Then
                _lineWidthTextBox.SelectAll()
                _lineWidthTextBox.Focus()
                validated = False
            End If

            If Not StringToDouble(_axisValueTextBox.Text, 0.0) Then
                _axisValueTextBox.SelectAll()
                _axisValueTextBox.Focus()
                validated = False
            End If

            ' Returning without setting DialogResult keeps the modal form open for correction.
            If Not validated Then
                MsgBox("Input must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                Return
            End If

            ' Setting DialogResult closes the form, and ShowDialog then runs SaveSettings.
            Me.DialogResult = DialogResult.OK

        Catch exc As Exception

            OnException(exc)

        End Try
    End Sub

    ' -------------------------------------------------------------------------------
    '   _cancelButton_Click
    ' -------------------------------------------------------------------------------
    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        ' Returns Cancel to ShowDialog, so no settings are saved.
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
