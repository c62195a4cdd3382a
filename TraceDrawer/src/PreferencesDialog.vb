''' <summary>
''' A modal editor for the program's Preferences object that works on a clone, so the caller's
''' settings are replaced only when the user confirms. ShowDialog clones the input, Initialize
''' copies the clone into the controls on three tab pages, and the controls are edited in place
''' while default buttons overwrite one page's worth of the clone and repopulate it. On OK,
''' _okButton_Click validates every numeric and font or tick input, then SavePreferences copies
''' control values back, saves, and reports whether chart font or axis settings changed. That
''' result, or a page reset to defaults, decides whether the user is asked to push the chart
''' settings onto every run in _runCollection.
''' </summary>
Public Class PreferencesDialog

    ''' <summary>
    ''' Working copy of the caller's preferences; all reads and writes in this dialog go here, never
    ''' to the caller's object directly.
    ''' </summary>
    Private _preferences As Preferences

    Private _numberFormatString As String

    ''' <summary>
    ''' Set when the graph or font page is reset to defaults, because after a reset the controls
    ''' already show the new values and SavePreferences would then find nothing different to report.
    ''' </summary>
    Private _chartOrFontSetToDefaults As Boolean

    ''' <summary>
    ''' Cloning first means Cancel leaves the caller untouched; on OK the ByRef parameter is pointed
    ''' at the edited clone rather than copied field by field.
    ''' </summary>
    Public Function ShowDialog(ByRef preferences As Preferences) As System.Windows.Forms.DialogResult
        _preferences = CType(preferences.Clone(), Preferences)
        Initialize()
        ' DialogResult becomes OK only at the end of _okButton_Click, after validation and saving
        ' succeed; a failed validation returns without setting it, so the dialog stays open.
        If MyBase.ShowDialog() = Windows.Forms.DialogResult.OK Then
            preferences = _preferences
        End If
        Return Me.DialogResult
    End Function

    Private Sub Initialize()
        If _factoryMode Then
            Me._advancedLTDataCheck.Visible = True
        Else
            Me._advancedLTDataCheck.Visible = False
        End If
        ' Cleared on every showing so a reset from an earlier showing does not force the
        ' update-all-runs prompt again.
        _chartOrFontSetToDefaults = False
        _colorDialog.AllowFullOpen = True
        _colorDialog.AnyColor = True
        _colorDialog.SolidColorOnly = False
        ' The three populate methods are independent of each other; each reads only from
        ' _preferences.
        Me.populateGeneralControls()
        Me.PopulateChartFontControls()
        Me.PopulateChartAxisControls()
        Me.Invalidate()
    End Sub

    Private Sub populateGeneralControls()
        Me._highlightColorPanel.BackColor = _preferences.HighlightCheckColor
        Me._selectedColorPanel.BackColor = _preferences.SelectedColor
        Me._numberFormatTextbox.Text = _preferences.NumberOfDecimals.ToString()
        Me._heightTextBox.Text = _preferences.MiniatureHeight.ToString()
        Me._widthTextBox.Text = _preferences.MiniatureWidth.ToString()
        Me._advancedLTDataCheck.Checked = _preferences.AdvancedLTOpenDialog
        Me._maximizeOpenDialogCheckBox.Checked = _preferences.MaximizedOpenDialog
        Me._addRunNameToCurveCheckBox.Checked = _preferences.AddRunNameToCurves
        ' The stored size is used directly as the list index, so 0, 1 and 2 select "No undo", "One
        ' step" and "Unlimited"; a value outside 0 to 2 makes the ComboBox throw.
        Me._undoStackComboBox.SelectedIndex = _preferences.UndoStackSize
        ' An empty path and a file that cannot be loaded both end the same way, with the "None"
        ' label shown over the picture box.
        If Not _preferences.PrintLogo.Equals("") Then
            Try
                SetLogoImage(Image.FromFile(_preferences.PrintLogo()))
                Me._noLogoLable.Visible = False
            Catch
                Me._noLogoLable.Visible = True
            End Try
        Else
            Me._noLogoLable.Visible = True
        End If
    End Sub

    Private Sub PopulateChartAxisControls()
        ' The right and top axis setting and the axis line width are read from the X axis only;
        ' SavePreferences writes the same control values to both axes.
        Me._showRightTopAxisCheckBox.Checked = _preferences.ChartAxisInfo.XAxisInfo.ShowTopRightAxises()
        Me._axisWidthTextBox.Text = _preferences.ChartAxisInfo.XAxisInfo.AxisLineWidht.ToString()
        Me._xLogCheckBox.Checked = _preferences.ChartAxisInfo.XAxisInfo.LogScale()

        ' The tick controls get clones, so edits in them do not touch _preferences until
        ' SavePreferences compares and assigns them.
        Me._xMajorChartTickControl.TickInfo = CType(_preferences.ChartAxisInfo.XAxisInfo.MajorTickInfo().Clone(), TickInfo)
        Me._xMinorChartTickControl.TickInfo = CType(_preferences.ChartAxisInfo.XAxisInfo.MinorTickInfo().Clone(), TickInfo)

        Me._yLogCheckBox.Checked = _preferences.ChartAxisInfo.YAxisInfo.LogScale()

        Me._yMajorChartTickControl.TickInfo = CType(_preferences.ChartAxisInfo.YAxisInfo.MajorTickInfo().Clone(), TickInfo)
        Me._yMinorChartTickControl.TickInfo = CType(_preferences.ChartAxisInfo.YAxisInfo.MinorTickInfo().Clone(), TickInfo)
    End Sub

    Private Sub PopulateChartFontControls()
        ' Each selector gets its own clone for the same reason as the tick controls: the working
        ' preferences change only when OK is pressed.
        Me._titleFontColorSelector.FontInfo = CType(_preferences.ChartFontInfo.TitleFont.Clone(), FontInfo)
        Me._xAxisLabelFontColorSelector.FontInfo = CType(_preferences.ChartFontInfo.XAxisLabelFont.Clone(), FontInfo)

        Me._xAxisFontColorSelector.FontInfo = CType(_preferences.ChartFontInfo.XAxisFont.Clone(), FontInfo)
        Me._yAxisLabelFontColorSelector.FontInfo = CType(_preferences.ChartFontInfo.YAxisLabelFont.Clone(), FontInfo)
        Me._yAxisFontColorSelector.FontInfo = CType(_preferences.ChartFontInfo.YAxisFont.Clone(), FontInfo)
        Me._legendFontColorSelector.FontInfo = CType(_preferences.ChartFontInfo.LegendFont.Clone(), FontInfo)
        Me._textboxFontColorSelector.FontInfo = CType(_preferences.ChartFontInfo.TextBoxFont().Clone(), FontInfo)
    End Sub

    ''' <summary>
    ''' Returns True when at least one chart font or axis value differs from what _preferences held,
    ''' and False when all are equal; the general settings are written but never counted as a
    ''' change.
    ''' </summary>
    Private Function SavePreferences() As Boolean
        Dim allEqual As Boolean = True
        _preferences.HighlightCheckColor = Me._highlightColorPanel.BackColor
        _preferences.SelectedColor = Me._selectedColorPanel.BackColor
        ' Integer.Parse throws on bad text, so this method relies on _okButton_Click having
        ' validated these boxes first.
        _preferences.NumberOfDecimals = Integer.Parse(Me._numberFormatTextbox.Text())
        _preferences.MiniatureHeight = Integer.Parse(Me._heightTextBox.Text())
        _preferences.MiniatureWidth = Integer.Parse(Me._widthTextBox.Text())
        _preferences.AdvancedLTOpenDialog = Me._advancedLTDataCheck.Checked()
        _preferences.MaximizedOpenDialog = Me._maximizeOpenDialogCheckBox.Checked()
        _preferences.AddRunNameToCurves = Me._addRunNameToCurveCheckBox.Checked()
        _preferences.UndoStackSize = Me._undoStackComboBox.SelectedIndex()
        ' VB's And evaluates both sides, so every CheckDiffrenceAndUpdate call runs and writes its
        ' value even after one has already found a difference. If only the Y log box was toggled,
        ' its call returns False, allEqual stays False from then on, and the method returns True.
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartFontInfo.TitleFont, Me._titleFontColorSelector.FontInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartFontInfo.XAxisLabelFont, Me._xAxisLabelFontColorSelector.FontInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartFontInfo.XAxisFont, Me._xAxisFontColorSelector.FontInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartFontInfo.YAxisLabelFont, Me._yAxisLabelFontColorSelector.FontInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartFontInfo.YAxisFont, Me._yAxisFontColorSelector.FontInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartFontInfo.LegendFont, Me._legendFontColorSelector.FontInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartFontInfo.TextBoxFont, Me._textboxFontColorSelector.FontInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.XAxisInfo.LogScale(), Me._xLogCheckBox.Checked())
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.XAxisInfo.MajorTickInfo(), Me._xMajorChartTickControl.TickInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.XAxisInfo.MinorTickInfo(), Me._xMinorChartTickControl.TickInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.XAxisInfo.ShowTopRightAxises(), Me._showRightTopAxisCheckBox.Checked())
        ' The width text was checked to be an integer of at least 1 before this method is reached.
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.XAxisInfo.AxisLineWidht(), StringToInteger(Me._axisWidthTextBox.Text()))
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.YAxisInfo.LogScale(), Me._yLogCheckBox.Checked())
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.YAxisInfo.MajorTickInfo(), Me._yMajorChartTickControl.TickInfo)
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.YAxisInfo.MinorTickInfo(), Me._yMinorChartTickControl.TickInfo)
        ' Both axes receive the single right and top checkbox value and the single width box
        ' value, so the two axes always end with the same settings here.
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.YAxisInfo.ShowTopRightAxises(), Me._showRightTopAxisCheckBox.Checked())
        allEqual = allEqual And CheckDiffrenceAndUpdate(_preferences.ChartAxisInfo.YAxisInfo.AxisLineWidht(), StringToInteger(Me._axisWidthTextBox.Text()))
        ' Saving happens before the caller receives the clone, so the stored preferences are
        ' written even if no chart value changed.
        _preferences.Save()
        Return Not allEqual
    End Function

    ''' <summary>
    ''' Each overload returns True when the old and new values are equal and always overwrites the
    ''' old value through the ByRef parameter, whatever the comparison gives.
    ''' </summary>
    Private Function CheckDiffrenceAndUpdate(ByRef value As String, ByVal newValue As String) As Boolean
        Dim equal As Boolean = False
        If value.Equals(newValue) Then
            equal = True
        End If
        value = newValue
        Return equal
    End Function

    Private Function CheckDiffrenceAndUpdate(ByRef value As Boolean, ByVal newValue As Boolean) As Boolean
        Dim equal As Boolean = False
        If value = newValue Then
            equal = True
        End If
        value = newValue
        Return equal
    End Function

    Private Function CheckDiffrenceAndUpdate(ByRef value As Integer, ByVal newValue As Integer) As Boolean
        Dim equal As Boolean = False
        If value = newValue Then
            equal = True
        End If
        value = newValue
        Return equal
    End Function

    ''' <summary>
    ''' For FontInfo and TickInfo, = is the operator those types define, so equality means whatever
    ''' they compare, not necessarily the same instance.
    ''' </summary>
    Private Function CheckDiffrenceAndUpdate(ByRef value As FontInfo, ByVal newValue As FontInfo) As Boolean
        Dim equal As Boolean = False
        If value = newValue Then
            equal = True
        End If
        value = newValue
        Return equal
    End Function

    Private Function CheckDiffrenceAndUpdate(ByRef value As TickInfo, ByVal newValue As TickInfo) As Boolean
        Dim equal As Boolean = False
        If value = newValue Then
            equal = True
        End If
        value = newValue
        Return equal
    End Function

    ''' <summary>
    ''' Exceptions from checking a keystroke go to OnException instead of escaping the TextChanged
    ''' event.
    ''' </summary>
    Private Sub _axisWidthTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _axisWidthTextBox.TextChanged
        Try
            CheckIntegerInput(Me._axisWidthTextBox, 0)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _removeLogoButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _removeLogoButton.Click
        Me._noLogoLable.Visible = True
        SetLogoImage(Nothing)
        ' Only the working copy is cleared; the caller loses the logo only if the dialog is closed
        ' with OK.
        _preferences.PrintLogo = ""
    End Sub

    Private Sub SetLogoImage(ByVal logo As Image)
        Dim oldLogo As Image = Me._logoPictureBox.Image
        Me._logoPictureBox.Image = logo
        If Not oldLogo Is Nothing AndAlso Not oldLogo Is logo Then
            oldLogo.Dispose()
        End If
    End Sub

    Private Sub _logoButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _logoButton.Click
        Dim logo As Image
        Dim openDialog As New OpenFileDialog()
        Try
            openDialog.CheckFileExists = True
            openDialog.CheckPathExists = True
            openDialog.Multiselect = False
            ' Only .bmp files are offered; the label beside the box asks for an 80x80 image, but
            ' no size is enforced here.
            openDialog.Filter = "Bitmap (*.bmp)|*.bmp"
            If openDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Try
                    logo = Image.FromFile(openDialog.FileName())
                    SetLogoImage(logo)
                    Me._noLogoLable.Visible = False
                    _preferences.PrintLogo = openDialog.FileName()
                Catch ex As Exception
                    Me._noLogoLable.Visible = True
                    _preferences.PrintLogo = ""
                End Try
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _generalDefaultButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _generalDefaultButton.Click
        If MsgBox("The general preferences will be set to default." & vbNewLine & "Do you want to proceed?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = MsgBoxResult.Yes Then
            ' A Preferences built with True is read only for its default values; nothing is taken
            ' from it beyond the properties copied below.
            Dim defaultPreferences As New Preferences(True)
            ' AddRunNameToCurves is not in this list, so the general reset leaves that checkbox as
            ' it was.
            _preferences.AdvancedLTOpenDialog = defaultPreferences.AdvancedLTOpenDialog()
            _preferences.HighlightCheckColor = defaultPreferences.HighlightCheckColor()
            _preferences.MaximizedOpenDialog = defaultPreferences.MaximizedOpenDialog()
            _preferences.MiniatureHeight = defaultPreferences.MiniatureHeight()
            _preferences.MiniatureWidth = defaultPreferences.MiniatureWidth()
            _preferences.NumberOfDecimals = defaultPreferences.NumberOfDecimals()
            _preferences.PrintLogo = defaultPreferences.PrintLogo()
            _preferences.SelectedColor = defaultPreferences.SelectedColor()
            _preferences.UndoStackSize = defaultPreferences.UndoStackSize()
            Me.populateGeneralControls()
        End If
    End Sub

    Private Sub _graphDefaultValuesButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _graphDefaultValuesButton.Click
        If MsgBox("The graph preferences will be set to default." & vbNewLine & "Do you want to proceed?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = MsgBoxResult.Yes Then
            Dim defaultPreferences As New Preferences(True)
            ' The whole axis info object is replaced by a clone of the defaults, and the flag
            ' makes OK offer to update open runs even if nothing is edited afterwards.
            _preferences.ShowRightTopAxis = defaultPreferences.ShowRightTopAxis()
            _preferences.ChartAxisInfo = defaultPreferences.ChartAxisInfoClone()
            _chartOrFontSetToDefaults = True
            Me.PopulateChartAxisControls()
        End If
    End Sub

    Private Sub _fontDefaultValuesButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fontDefaultValuesButton.Click
        If MsgBox("The font preferences will be set to default." & vbNewLine & "Do you want to proceed?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = MsgBoxResult.Yes Then
            Dim defaultPreferences As New Preferences(True)
            ' The flag is needed because repopulating makes the selectors equal to the new
            ' _preferences, so SavePreferences alone would report no change.
            _preferences.ChartFontInfo = defaultPreferences.ChartFontInfoClone()
            _chartOrFontSetToDefaults = True
            Me.PopulateChartFontControls()
        End If
    End Sub

    ''' <summary>
    ''' One handler serves both colour buttons; the sender picks which swatch panel is read and
    ''' updated.
    ''' </summary>
    Private Sub ColorBotton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _highlightColorBotton.Click, _selectedColorButton.Click
        Dim colorPanel As Panel
        Dim currentColor As Color
        Try
            If sender Is Me._highlightColorBotton Then
                colorPanel = Me._highlightColorPanel
            Else
                colorPanel = Me._selectedColorPanel
            End If
            ' Both current colours are offered as custom colours so the user can reuse one for the
            ' other.
            Me._colorDialog.CustomColors = New Integer() {ColorToColorRef(_highlightColorPanel.BackColor), _
                ColorToColorRef(_selectedColorPanel.BackColor)}
            currentColor = colorPanel.BackColor()
            Me._colorDialog.Color = currentColor
            If Me._colorDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                colorPanel.BackColor = Me._colorDialog.Color
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Packs a colour as red in the low byte, green in the next and blue in the third, the Win32
    ''' COLORREF order that ColorDialog.CustomColors expects. Pure red (255, 0, 0) gives 255; pure
    ''' blue (0, 0, 255) gives 255 * 65536 = 16711680. Alpha is dropped.
    ''' </summary>
    Public Function ColorToColorRef(ByVal myColor As Color) As Integer
        Return myColor.R + myColor.G * 256 + myColor.B * 65536
    End Function

    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub _heightTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _heightTextBox.TextChanged
        Try
            CheckIntegerInput(Me._heightTextBox, 0)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _widthTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _widthTextBox.TextChanged
        Try
            CheckIntegerInput(Me._widthTextBox, 0)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _numberFormatTextbox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _numberFormatTextbox.TextChanged
        Try
            CheckIntegerInput(Me._numberFormatTextbox, 0)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim allOK As Boolean
        ' These flags choose the message text below; they start False, and each failing check sets
        ' them, so the last failing check decides them.
        Dim onlyOneError As Boolean = True
        Dim onlyNonZeroError As Boolean = False
        Dim isIntegerInput As Boolean = False
        ' Every failing check overwrites this, so it ends as the last failing control in check
        ' order, not the first.
        Dim firstProblemControl As Control = Nothing
        allOK = True
        onlyOneError = False
        onlyNonZeroError = False
        firstProblemControl = Nothing

        Dim wronginput As String = "number"

        Dim value As Integer = 0
        Try
            ' Thumbnail height and width must be integers greater than zero; "0" or "abc" in the
            ' height box alone gives "Input must be a positive non-zero integer".
            If StringToInteger(Me._heightTextBox.Text, value) = False OrElse value <= 0 Then
                Me._heightTextBox.SelectAll()
                firstProblemControl = Me._heightTextBox
                allOK = False
                onlyOneError = True
                onlyNonZeroError = True
                isIntegerInput = True
            End If
            If StringToInteger(Me._widthTextBox.Text, value) = False OrElse value <= 0 Then
                Me._widthTextBox.SelectAll()
                firstProblemControl = Me._widthTextBox
                allOK = False
                onlyOneError = True
                onlyNonZeroError = True
                isIntegerInput = True
            End If
            ' Decimals may be zero, so a value of -1 alone gives "Input must be a positive
            ' integer".
            If StringToInteger(Me._numberFormatTextbox.Text, value) = False OrElse value < 0 Then
                Me._numberFormatTextbox.SelectAll()
                firstProblemControl = Me._numberFormatTextbox
                allOK = False
                onlyOneError = True
                onlyNonZeroError = False
                isIntegerInput = True
            End If

            ' A failing font selector clears both flags, so if it is the last failure the message
            ' is the plain "Input must be an integer".
            If Not Me._titleFontColorSelector.ValidInput() Then
                firstProblemControl = Me._titleFontColorSelector
                allOK = False
                onlyOneError = False
                onlyNonZeroError = False
                isIntegerInput = True
            End If
            If Not Me._xAxisLabelFontColorSelector.ValidInput() Then
                firstProblemControl = Me._xAxisLabelFontColorSelector
                allOK = False
                onlyOneError = False
                onlyNonZeroError = False
                isIntegerInput = True
            End If
            If Not Me._xAxisFontColorSelector.ValidInput() Then
                firstProblemControl = Me._xAxisFontColorSelector
                allOK = False
                onlyOneError = False
                onlyNonZeroError = False
                isIntegerInput = True
            End If
            If Not Me._yAxisLabelFontColorSelector.ValidInput() Then
                firstProblemControl = Me._yAxisLabelFontColorSelector
                allOK = False
                onlyOneError = False
                onlyNonZeroError = False
                isIntegerInput = True
            End If
            If Not Me._yAxisFontColorSelector.ValidInput() Then
                firstProblemControl = Me._yAxisFontColorSelector
                allOK = False
                onlyOneError = False
                onlyNonZeroError = False
                isIntegerInput = True
            End If
            If Not Me._legendFontColorSelector.ValidInput() Then
                firstProblemControl = Me._legendFontColorSelector
                allOK = False
                onlyOneError = False
                onlyNonZeroError = False
                isIntegerInput = True
            End If
            If Not Me._textboxFontColorSelector.ValidInput() Then
                firstProblemControl = Me._textboxFontColorSelector
                allOK = False
                onlyOneError = False
                onlyNonZeroError = False
                isIntegerInput = True
            End If

            ' The tick controls receive the current flags, and they set isIntegerInput to False so
            ' the message then speaks of a "number".
            If Not Me._xMajorChartTickControl.ValidInput(onlyOneError, onlyNonZeroError) Then
                firstProblemControl = Me._xMajorChartTickControl
                allOK = False
                isIntegerInput = False
            End If
            If Not Me._xMinorChartTickControl.ValidInput(onlyOneError, onlyNonZeroError) Then
                firstProblemControl = Me._xMinorChartTickControl
                allOK = False
                isIntegerInput = False
            End If
            If Not Me._yMajorChartTickControl.ValidInput(onlyOneError, onlyNonZeroError) Then
                firstProblemControl = Me._yMajorChartTickControl
                allOK = False
                isIntegerInput = False
            End If
            If Not Me._yMinorChartTickControl.ValidInput(onlyOneError, onlyNonZeroError) Then
                firstProblemControl = Me._yMinorChartTickControl
                allOK = False
                isIntegerInput = False
            End If

            ' Checked last, so a bad axis width overrides all earlier flags and always gives the
            ' positive non-zero integer message.
            If StringToInteger(Me._axisWidthTextBox.Text, value) = False OrElse value < 1 Then
                Me._axisWidthTextBox.SelectAll()
                firstProblemControl = Me._axisWidthTextBox
                onlyNonZeroError = True
                onlyOneError = True
                isIntegerInput = True
                allOK = False
            End If

            If Not allOK Then
                ' Walks up the parent chain to the enclosing TabPage and selects it, so the
                ' focused control is visible; the tick controls sit inside a GroupBox, one level
                ' below the page.
                Dim parent As Control = firstProblemControl.Parent()
                While Not TypeOf parent Is TabPage
                    If parent.Parent Is Nothing Then
                        'Should not happen...
                        Exit While
                    End If
                    parent = parent.Parent
                End While
                If TypeOf parent Is TabPage Then
                    Me._preferencesTabControl.SelectedTab = CType(parent, TabPage)
                End If

                firstProblemControl.Focus()
                If TypeOf firstProblemControl Is TextBox Then
                    CType(firstProblemControl, TextBox).SelectAll()
                End If
                If isIntegerInput Then
                    wronginput = "integer"
                End If
                ' Both flags set gives the most specific message and returns at once, so the
                ' general choice below is never reached for that case.
                If onlyOneError Then
                    If onlyNonZeroError Then
                        MsgBox("Input must be a positive non-zero " & wronginput, MsgBoxStyle.Information, "TraceDrawer")
                        Return
                    End If
                End If
                If onlyOneError Then
                    MsgBox("Input must be a positive " & wronginput, MsgBoxStyle.Information, "TraceDrawer")
                ElseIf onlyNonZeroError Then
                    MsgBox("Input must be a non-zero " & wronginput, MsgBoxStyle.Information, "TraceDrawer")
                Else
                    MsgBox("Input must be an " & wronginput, MsgBoxStyle.Information, "TraceDrawer")
                End If

                Return
            End If
            ' A True result or a reset page triggers the prompt; declining still saves the
            ' preferences and closes the dialog, but leaves open runs as they are.
            Dim frmOpenMsgBox As Boolean = SavePreferences()
            If frmOpenMsgBox OrElse _chartOrFontSetToDefaults = True Then
                If MsgBox("These preferences will apply to all new items." & vbNewLine & "Update all current items with these preferences as well?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = MsgBoxResult.Yes Then
                    Dim currentRun As Run
                    ' Each run is assigned the font and axis values read from the Clone properties
                    ' once per run; general settings such as colours and decimals are not pushed
                    ' to runs here.
                    For Each currentRun In _runCollection
                        currentRun.ChartFonts = _preferences.ChartFontInfoClone
                        currentRun.AxisInfo = _preferences.ChartAxisInfoClone
                    Next
                End If
            End If
            ' Set only after everything above succeeded; an exception goes to OnException and
            ' leaves the dialog open.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
