''' <summary>
''' Edits one ChartTextBox through a modal dialog. ShowDialog either takes the caller's box or
''' builds a new one at the given position, fills the controls from it, shows the form and, on OK,
''' runs SaveSettings and hands the box back through the ByRef argument. Alignment, fill, fill
''' colour and axis value are written into _textBoxInfo at once by event handlers, while
''' SaveSettings copies the rest only on OK. The _initializing flag stops the axis-value TextChanged
''' handler from writing back while code, not the user, sets that text.
''' </summary>
Public Class CreateTextForm

    ''' <summary>
    ''' The box being edited. It stays Nothing until ShowDialog assigns it, so handlers fired during
    ''' InitializeComponent must not use it.
    ''' </summary>
    Private _textBoxInfo As ChartTextBox
    ''' <summary>
    ''' Starts True so that TextChanged events raised during construction and population are
    ''' ignored.
    ''' </summary>
    Private _initializing As Boolean = True

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The position is used only for a new box. The ByRef chartTextBox is replaced only when the
    ''' result is OK.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal owner As Form, ByVal position As PointF, ByVal chartFontInfo As ChartFontInfo, ByRef chartTextBox As ChartTextBox, ByVal [edit] As Boolean) As System.Windows.Forms.DialogResult
        Dim id As DialogResult
        Dim oldAlignment As FontInfo.TextAlignment
        Dim oldFill As Boolean
        Dim oldFillColor As Color
        Dim oldX, oldY As Double

        _initializing = True
        If [edit] Then
            Me.Text = "Edit text box"
            _textBoxInfo = chartTextBox
            oldAlignment = _textBoxInfo.FontInfo.Alignment
            oldFill = _textBoxInfo.FontInfo.Fill
            oldFillColor = _textBoxInfo.FontInfo.FillColor
            oldX = _textBoxInfo.X
            oldY = _textBoxInfo.Y
        Else
            ' A new box starts with the preferences' text-box font and is placed at the given
            ' chart position.
            Me._textBoxInfo = New ChartTextBox(Global._preferences.ChartFontInfoClone.TextBoxFont)
            _textBoxInfo.X = position.X
            _textBoxInfo.Y = position.Y
        End If

        ' Runs before PopulateControls so the preview already shows the box's font and colours
        ' when the controls are filled.
        FormatTextbox()

        PopulateControls()
        ' From here on, user edits to the axis value are parsed and stored in the box.
        _initializing = False

        id = MyBase.ShowDialog(owner)

        ' On Cancel, SaveSettings is skipped, and for an edited box the values the handlers
        ' already wrote into _textBoxInfo are put back.
        If id = DialogResult.OK Then
            SaveSettings()
            chartTextBox = _textBoxInfo
        ElseIf [edit] Then
            _textBoxInfo.FontInfo.Alignment = oldAlignment
            _textBoxInfo.FontInfo.Fill = oldFill
            _textBoxInfo.FontInfo.FillColor = oldFillColor
            ' The X and Y setters drop the box's chart object, so only changed values are put back.
            If _textBoxInfo.X <> oldX Then _textBoxInfo.X = oldX
            If _textBoxInfo.Y <> oldY Then _textBoxInfo.Y = oldY
        End If

        Return id
    End Function

    Private Sub PopulateControls()
        _textTextBox.Text = _textBoxInfo.Text
        ' An empty text becomes a prompt. SaveSettings stores this prompt as the text if the user
        ' leaves it unchanged.
        If _textTextBox.Text = "" Then
            _textTextBox.Text = "Write text here..."
        Else
            ' Puts the caret after the existing text instead of selecting all of it.
            _textTextBox.SelectionStart = _textTextBox.Text.Length
            _textTextBox.SelectionLength = 0
        End If

        'font alignment
        Select Case _textBoxInfo.FontInfo.Alignment
            ' Checking a radio button raises its CheckedChanged handler, which also aligns the
            ' preview text.
            Case FontInfo.TextAlignment.Left
                _leftRadioButton.Checked = True
            Case FontInfo.TextAlignment.Center
                _centerRadioButton.Checked = True
            Case FontInfo.TextAlignment.Right
                _rightRadioButton.Checked = True
        End Select

        ' The selector edits this FontInfo. Its change event re-runs FormatTextbox.
        _FontColorSelector.FontInfo = _textBoxInfo.FontInfo

        _borderCheckBox.Checked = _textBoxInfo.FontInfo.Border
        _fillCheckBox.Checked = _textBoxInfo.FontInfo.Fill
        _colorPanel.BackColor = _textBoxInfo.FontInfo.FillColor

        'on axis
        _axisCheckBox.Checked = _textBoxInfo.OnAxis

        ' Only the coordinate of the selected axis is shown. Checking either axis button also
        ' raises _xAxisRB_CheckedChanged, which writes the same text again.
        If _textBoxInfo.XAxis Then
            _xAxisRB.Checked = True
            _axisValueTextbox.Text = _textBoxInfo.X.ToString(Global._preferences.NumberFormat)
        Else
            _yAxisRB.Checked = True
            _axisValueTextbox.Text = _textBoxInfo.Y.ToString(Global._preferences.NumberFormat)
        End If

        Select Case _textBoxInfo.Alignment
            Case ChartTextBox.OnAxisAlignment.Inside
                _insideRB.Checked = True
            Case ChartTextBox.OnAxisAlignment.Outside
                _outsideRB.Checked = True
            Case ChartTextBox.OnAxisAlignment.OnAxis
                _onAxisRB.Checked = True
        End Select

    End Sub

    ''' <summary>
    ''' Styles the preview at 80% of the chart font size: a 10 pt font shows as 8 pt. The back
    ''' colour is the fill colour when fill is on, otherwise white.
    ''' </summary>
    Private Sub FormatTextbox()
        Me._textTextBox.Font = _textBoxInfo.FontInfo.Font
        ' Builds the font from the family name and the size just assigned on the previous line, so
        ' the scaling is applied once per call.
        Me._textTextBox.Font = New Font(_textBoxInfo.FontInfo.Font.FontFamily.Name, CSng(_textTextBox.Font.Size * 0.8), _textTextBox.Font.Style)
        Me._textTextBox.ForeColor = _textBoxInfo.FontInfo.Color
        If _textBoxInfo.FontInfo.Fill Then
            Me._textTextBox.BackColor = _textBoxInfo.FontInfo.FillColor
        Else
            Me._textTextBox.BackColor = Color.White
        End If

    End Sub

    ''' <summary>
    ''' Copies the control state into _textBoxInfo after OK. The axis value goes into X or Y only
    ''' when "Set on axis" is checked and the text parses.
    ''' </summary>
    Private Sub SaveSettings()
        _textBoxInfo.Text = _textTextBox.Text
        _textBoxInfo.FontInfo.Border = _borderCheckBox.Checked
        _textBoxInfo.FontInfo.Fill = _fillCheckBox.Checked
        _textBoxInfo.FontInfo.FillColor = _colorPanel.BackColor

        'on axis
        _textBoxInfo.OnAxis = _axisCheckBox.Checked
        _textBoxInfo.XAxis = _xAxisRB.Checked
        If _insideRB.Checked Then
            _textBoxInfo.Alignment = ChartTextBox.OnAxisAlignment.Inside
        ElseIf _outsideRB.Checked Then
            _textBoxInfo.Alignment = ChartTextBox.OnAxisAlignment.Outside
        Else
            _textBoxInfo.Alignment = ChartTextBox.OnAxisAlignment.OnAxis
        End If

        ' Example: X axis selected and text "2.5" set X to 2.5 and leave Y unchanged.
        Dim axisValue As Double
        If _axisCheckBox.Checked Then
            If CheckNumericInput(_axisValueTextbox, axisValue) Then
                If _textBoxInfo.XAxis Then
                    _textBoxInfo.X = axisValue
                Else
                    _textBoxInfo.Y = axisValue
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies left alignment to both the preview and the box's FontInfo straight away.
    ''' </summary>
    Private Sub _leftRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _leftRadioButton.CheckedChanged
        Try
            _textTextBox.TextAlign = HorizontalAlignment.Left
            _textBoxInfo.FontInfo.Alignment = FontInfo.TextAlignment.Left
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _centerRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _centerRadioButton.CheckedChanged
        Try
            _textTextBox.TextAlign = HorizontalAlignment.Center
            _textBoxInfo.FontInfo.Alignment = FontInfo.TextAlignment.Center
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _rightRadioButton_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _rightRadioButton.CheckedChanged
        Try
            _textTextBox.TextAlign = HorizontalAlignment.Right
            _textBoxInfo.FontInfo.Alignment = FontInfo.TextAlignment.Right
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restyles the preview after the selector changes the font or colour.
    ''' </summary>
    Private Sub _FontColorSelector_OnFontAndColorChanged(ByVal sender As System.Object, ByVal args As System.EventArgs) Handles _FontColorSelector.OnFontAndColorChanged
        Try
            FormatTextbox()
        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The dialog opens on the current fill colour. The panel and the box change only if the user
    ''' confirms.
    ''' </summary>
    Private Sub _colorButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _colorButton.Click
        Dim dialog As ColorDialog
        dialog = New ColorDialog()
        Try
            dialog.Color = _textBoxInfo.FontInfo.FillColor
            dialog.AllowFullOpen = True
            If dialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                _textBoxInfo.FontInfo.FillColor = dialog.Color
                _colorPanel.BackColor = _textBoxInfo.FontInfo.FillColor
            End If
            FormatTextbox()
        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The colour button is usable only while fill is on. The preview is restyled to show or drop
    ''' the fill colour.
    ''' </summary>
    Private Sub _fillCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _fillCheckBox.CheckedChanged
        Try
            _colorButton.Enabled = _fillCheckBox.Checked
            _textBoxInfo.FontInfo.Fill = _fillCheckBox.Checked
            FormatTextbox()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The axis value is checked even when the axis group is disabled. On failure DialogResult is
    ''' not set, so the form stays open with the text selected for retyping.
    ''' </summary>
    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim valid As Boolean = True
        Dim axisValue As Double
        Try
            If Not CheckNumericInput(_axisValueTextbox, axisValue) Then
                MsgBox("The axis value must be numeric", MsgBoxStyle.Information, "TraceDrawer")
                _axisValueTextbox.SelectAll()
                _axisValueTextbox.Focus()
            Else
                DialogResult = DialogResult.OK
            End If
        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub

    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub _textTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _textTextBox.GotFocus
        ' On got focus the enter should write the text in textbox and not accept the dialog
        AcceptButton = Nothing
    End Sub

    Private Sub _textTextBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _textTextBox.LostFocus
        ' Return the dialog acceptance on pressing enter
        AcceptButton = _okButton
    End Sub


    ''' <summary>
    ''' The group starts disabled in the designer and follows this check box from then on.
    ''' </summary>
    Private Sub _axisCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _axisCheckBox.CheckedChanged
        _setOnAxisGroupBox.Enabled = _axisCheckBox.Checked
    End Sub

    ''' <summary>
    ''' This one handler also covers choosing Y, because checking Y unchecks X and raises this
    ''' event. It swaps in the stored coordinate of the newly chosen axis.
    ''' </summary>
    Private Sub _xAxisRB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _xAxisRB.CheckedChanged
        Try
            ' Returns early when the designer checks _xAxisRB during InitializeComponent, before
            ' ShowDialog has assigned a box.
            If _textBoxInfo Is Nothing Then Return
            ' Stops the TextChanged handler from parsing the text set here. The Finally block
            ' turns the flag off again.
            _initializing = True
            If _xAxisRB.Checked Then
                _axisValueTextbox.Text = _textBoxInfo.X.ToString(Global._preferences.NumberFormat)
            Else
                _axisValueTextbox.Text = _textBoxInfo.Y.ToString(Global._preferences.NumberFormat)
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            _initializing = False
        End Try

    End Sub

    ''' <summary>
    ''' Stores each typed value at once; text that does not parse leaves the box unchanged. Example:
    ''' Y axis selected and text "3" set Y to 3.
    ''' </summary>
    Private Sub _axisValueTextbox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _axisValueTextbox.TextChanged
        Dim axisValue As Double
        Try
            If _initializing Then Return
            If CheckNumericInput(_axisValueTextbox, axisValue) Then
                If _xAxisRB.Checked Then
                    _textBoxInfo.X = axisValue
                Else
                    _textBoxInfo.Y = axisValue
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
