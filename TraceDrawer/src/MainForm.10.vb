#Region "Imports"
Option Strict On

Imports System.Drawing.Drawing2D
Imports ZedGraph
#End Region


Partial Class MainForm
    Inherits Form

#Region "Methods - GUI Update"

    ' Update Accept button
    Private Sub UpdateAcceptButton()
        ' Check that tab is visible to the user
        If _toolsTabControl.SelectedTab Is _modificationTab Then
            ' Set Modification accept button

            ' Check that the items are visible and enabled from outside
            If _curveMovePanel.isMinimized = False Then
                ' Panels are tested in a fixed order and the first expanded one wins, so when
                ' several panels are expanded at once the Enter key drives the apply button of the
                ' earliest panel in this chain, not the one the user last touched.
                SetCurrentAcceptButton(_curveMoveApplyButton)
            ElseIf _offsetPanel.isMinimized = False Then
                SetCurrentAcceptButton(_offsetApplyButton)
            ElseIf _curveXAxisExtentsPanel.isMinimized = False Then
                SetCurrentAcceptButton(_curveExtentsApplyButton)
            ElseIf _curveSubtractionPanel.isMinimized = False Then
                SetCurrentAcceptButton(_curveSubtractionApplyButton)
            ElseIf _curveSplitPanel.isMinimized = False Then
                SetCurrentAcceptButton(_curveSplitApplyButton)
            ElseIf _curveConcatPanel.isMinimized = False Then
                SetCurrentAcceptButton(_curveConcatApplyButton)
            ElseIf _cutSpikesCollapsiblePanel.isMinimized = False Then
                SetCurrentAcceptButton(_cutSpikesApplyButton)
            Else
                ' With every modification panel minimized there is no apply action to bind, so the
                ' form's accept button is cleared and Enter does nothing on this tab.
                SetCurrentAcceptButton(Nothing)
            End If

        ElseIf _toolsTabControl.SelectedTab Is _scalingTab Then
            ' Set Scaling accept button

            ' Check that the items are visible and enabled from outside
            If _curveScalePanel.isMinimized = False Then
                ' Same first-expanded-wins rule as the modification tab, applied to the scaling
                ' panels in the order scale, data reduction, normalize, derivative.
                SetCurrentAcceptButton(_curveScaleApplyButton)
            ElseIf _dataReductionPanel.isMinimized = False Then
                SetCurrentAcceptButton(_dataReductionButton)
            ElseIf _normalizePanel.isMinimized = False Then
                SetCurrentAcceptButton(_normalizeButton)
            ElseIf _derivativePanel.isMinimized = False Then
                SetCurrentAcceptButton(_derivativeApplyButton)
            Else
                SetCurrentAcceptButton(Nothing)
            End If

        Else
            ' Any other tab clears the accept button so Enter cannot fire an apply button on a tab
            ' the user cannot see.
            SetCurrentAcceptButton(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Looks up a symbol's preview picture by key: the enum name is lowercased and given a png
    ''' suffix, so SymbolType.Circle looks for "circle.png"; ImageList returns -1 when no image has
    ''' that key.
    ''' </summary>
    Private Function GetZedgraphSymbolIndex(ByVal symbol As SymbolType) As Integer
        Return _zedgraphSymbolImageList.Images.IndexOfKey(symbol.ToString.ToLower & ".png")
    End Function

    ''' <summary>
    ''' Same key scheme as the symbol lookup, applied to dash styles, so DashStyle.Dash looks for
    ''' "dash.png" in the line image list and gets -1 if it is absent.
    ''' </summary>
    Private Function GetZedgraphLineTypeIndex(ByVal lineType As DashStyle) As Integer
        Return _zedgraphLineImageList.Images.IndexOfKey(lineType.ToString.ToLower & ".png")
    End Function

#End Region

#Region "Event Handlers - Tools Tab - Appearance"

    ''' <summary>
    ''' All five colour-mode radio buttons share this handler, so one click raises it twice: once
    ''' for the button being unchecked and once for the one being checked.
    ''' </summary>
    Private Sub _colorByConcentrationRadioButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _colorByConcentrationRadioButton.CheckedChanged, _colorByRunRadioButton.CheckedChanged, _colorBynameRadioButton.CheckedChanged, _colorByCustomRadioButton.CheckedChanged, _colorByAllSameRadiobutton.CheckedChanged
        ' The unchecked call returns at once, so ColorBy is set only once per click; it also
        ' returns while the tool controls are being filled from the run, so loading a run never
        ' writes back to it.
        Try
            ' Check if update is or should be blocked
            If _isUpdatingToolGUI OrElse (CType(sender, RadioButton).Checked = False) Then Return

            ' Only leaving the Custom mode asks for confirmation, because the hand-picked colours
            ' stored on the curves are replaced once another mode is chosen.
            If _runCollection.CurrentRun.ColorBy = Run.CurveColorBy.Custom AndAlso _colorByCustomRadioButton.Checked = False Then
                ' The user wants to change the colour settings and loose the custom colours. Give the user a chance to cancel.
                If MsgBox("Are you sure you want to override the custom color settings?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "TraceDrawer") = MsgBoxResult.No Then
                    ' Answering No returns before ColorBy is touched, so the run keeps Custom.
                    Exit Sub
                End If
            End If

            ' Disable the GUI so it cannot be used
            EnableGUI(False)

            ' Change property depending on which sender
            Select Case True
                ' Select Case True takes the first case whose expression is True; since the radio
                ' buttons are grouped only one is checked, and that one gives the new ColorBy
                ' mode.
                Case _colorByAllSameRadiobutton.Checked
                    _runCollection.CurrentRun.ColorBy = Run.CurveColorBy.AllSame

                Case _colorByConcentrationRadioButton.Checked
                    _runCollection.CurrentRun.ColorBy = Run.CurveColorBy.Concentration

                Case _colorBynameRadioButton.Checked
                    _runCollection.CurrentRun.ColorBy = Run.CurveColorBy.Name

                Case _colorByRunRadioButton.Checked
                    _runCollection.CurrentRun.ColorBy = Run.CurveColorBy.Run

                Case _colorByCustomRadioButton.Checked
                    _runCollection.CurrentRun.ColorBy = Run.CurveColorBy.Custom

            End Select

            ' The appearance controls are refreshed from the run after ColorBy changes, and the
            ' chart is then redrawn so the new colouring shows.
            UpdateCurveAppearanceControls()
            _chart.Refresh()

        Catch ex As Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' The colour-mode panel and the detailed curve-properties panel take turns in the same spot:
    ''' one is hidden and disabled while the other is shown at its location.
    ''' </summary>
    Private Sub _moreCurvePropertiesButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _moreCurvePropertiesButton.Click
        _colorByPanel.Visible = False
        _colorByPanel.Enabled = False
        _curvePropertiesPanel.Enabled = True
        _curvePropertiesPanel.Visible = True
        _curvePropertiesPanel.Location = _colorByPanel.Location
    End Sub

    ''' <summary>
    ''' Reverses the swap made by the more button, putting the colour-mode panel back where the
    ''' properties panel was.
    ''' </summary>
    Private Sub _lessCurvePropertiesButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _lessCurvePropertiesButton.Click
        _curvePropertiesPanel.Enabled = False
        _curvePropertiesPanel.Visible = False
        _colorByPanel.Enabled = True
        _colorByPanel.Visible = True
        _colorByPanel.Location = _curvePropertiesPanel.Location
    End Sub

    ''' <summary>
    ''' Picks a colour in the colour dialog and applies it to every curve the operations work on,
    ''' with the swatch panel showing the chosen colour.
    ''' </summary>
    Private Sub _curveColorBotton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _curveColorBotton.Click
        Try
            EnableGUI(False)
            If _colorDialog.ShowDialog = DialogResult.OK Then
                ' Curve colours change only when the dialog returns OK; a cancelled dialog still
                ' reaches the property update and redraw below.
                _curveColorPanel.BackColor = _colorDialog.Color

                ' Set curve(s) new color
                Dim c As Curve
                For Each c In GetCurvesToOperateOn()
                    c.ZedGraphColor = _colorDialog.Color
                Next
                ' Checking the Custom radio raises the shared colour-mode handler, which moves the
                ' run to Custom so the colour set here is not replaced by a generated scheme.
                _colorByCustomRadioButton.Checked = True
            End If
            ' Passes CurveColor as the one property that changed so only that display setting is
            ' written to the run and its curves.
            UpdateRunAndCurveProperties(DisplayProperty.CurveColor)

            RefreshChart()

        Catch ex As Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves every line and point style control; the sender decides which single
    ''' display property is pushed to the run and its curves.
    ''' </summary>
    Private Sub _lineComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _testSymbolComboBox.SelectedIndexChanged, _testLineComboBox.SelectedIndexChanged, _pointSizeComboBox.SelectedIndexChanged, _lineWidthComboBox.SelectedIndexChanged, _pointVisibleCheck.CheckedChanged, _pointFillCheck.CheckedChanged
        ' Returns early while the form is starting, while a curve is being selected or while the
        ' tool controls are being filled, because those paths set these controls from code and
        ' must not feed the values back as edits.
        Try

            ' Check if update is or should be blocked
            If _isInitiating = True Or _isSelectingCurve Or _isUpdatingToolGUI Then Return

            ' Disable the GUI so it cannot be used
            EnableGUI(False)

            ' Get property type
            Dim propertyToChange As DisplayProperty
            If Object.ReferenceEquals(sender, _testLineComboBox) Then
                propertyToChange = DisplayProperty.CurveType
            ElseIf Object.ReferenceEquals(sender, _lineWidthComboBox) Then
                propertyToChange = DisplayProperty.CurveWidth
            ElseIf Object.ReferenceEquals(sender, _pointVisibleCheck) Then
                ' Checked is also True for a three-state box in the Indeterminate state, so this
                ' folds Indeterminate into Checked. Checked does not change, so CheckedChanged is
                ' not raised again and the handler does not recurse.
                If _pointVisibleCheck.Checked Then
                    _pointVisibleCheck.CheckState = CheckState.Checked
                Else
                    _pointVisibleCheck.CheckState = CheckState.Unchecked
                End If
                propertyToChange = DisplayProperty.PointVisible
            ElseIf Object.ReferenceEquals(sender, _pointFillCheck) Then
                ' Same two-state folding as the point-visible box, applied to the point-fill box.
                If _pointFillCheck.Checked Then
                    _pointFillCheck.CheckState = CheckState.Checked
                Else
                    _pointFillCheck.CheckState = CheckState.Unchecked
                End If
                propertyToChange = DisplayProperty.PointFill
            ElseIf Object.ReferenceEquals(sender, _testSymbolComboBox) Then
                propertyToChange = DisplayProperty.PointType
            ElseIf Object.ReferenceEquals(sender, _pointSizeComboBox) Then
                propertyToChange = DisplayProperty.PointSize
            Else
                ' Reached only if another control is added to the Handles list without a branch
                ' here; the Catch reports it through OnException.
                Throw New Exception("Unknown sender control")
            End If

            ' After the property is written, the mini chart is rebuilt for the current run and the
            ' main chart is redrawn, so both previews show the new style.
            UpdateRunAndCurveProperties(propertyToChange)
            UpdateMiniChartData(_runCollection.CurrentRun)
            RefreshChart()

        Catch ex As Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Commits the title, axis labels or run description when one of their text boxes loses focus,
    ''' and is also called by the Enter-key handler below.
    ''' </summary>
    Private Sub PropertiesDescription_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _yAxisTextbox.LostFocus, _xAxisTextbox.LostFocus, _titleTextbox.LostFocus, _descriptionTextBox.LostFocus
        Try
            ' With no current run there is nothing to write the text to, so the handler stops
            ' before reading any run property.
            If _runCollection.CurrentRun Is Nothing Then Exit Sub
            Dim propertyToChange As DisplayProperty

            ' Check property type
            If Object.ReferenceEquals(sender, _titleTextbox) Then
                propertyToChange = DisplayProperty.ChartTitle
                ' Unchanged text returns early, so leaving a box without editing it neither
                ' updates the run nor redraws the chart.
                If _titleTextbox.Text.Equals(_runCollection.CurrentRun.DisplayName) Then Exit Sub
            ElseIf Object.ReferenceEquals(sender, _xAxisTextbox) Then
                propertyToChange = DisplayProperty.ChartXAxis
                If _xAxisTextbox.Text.Equals(_runCollection.CurrentRun.XAxisLabel) Then Exit Sub
            ElseIf Object.ReferenceEquals(sender, _yAxisTextbox) Then
                propertyToChange = DisplayProperty.ChartYAxis
                If _yAxisTextbox.Text.Equals(_runCollection.CurrentRun.YAxisLabel) Then Exit Sub
            ElseIf Object.ReferenceEquals(sender, _descriptionTextBox) Then
                propertyToChange = DisplayProperty.RunDescription
                If _descriptionTextBox.Text.Equals(_runCollection.CurrentRun.Description) Then Exit Sub
            Else
                Throw New Exception("Unknown sender control")
            End If

            ' Writes only the property named by the sender, then refreshes the main chart and the
            ' mini chart so the new text appears in both.
            UpdateRunAndCurveProperties(propertyToChange)
            RefreshChart()
            UpdateMiniChartData(_runCollection.CurrentRun)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enter in any of the four text boxes commits the box that has focus.
    ''' </summary>
    Private Sub _titleTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _yAxisTextbox.KeyPress, _xAxisTextbox.KeyPress, _titleTextbox.KeyPress, _descriptionTextBox.KeyPress
        ' Chr(13) is the carriage return sent by Enter, so Enter commits the edited box through
        ' the same path as losing focus, including its unchanged-text check.
        If e.KeyChar.Equals(Chr(13)) Then
            PropertiesDescription_LostFocus(sender, New System.EventArgs)
        End If
    End Sub

#End Region

#Region "Event Handlers - Tools Tab"

    ''' <summary>
    ''' On a tab switch the cursor controls are updated first and the Enter key is rebound to the
    ''' apply button of the new tab.
    ''' </summary>
    Private Sub _toolsTabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _toolsTabControl.SelectedIndexChanged
        Try
            SetCursorControl()

            UpdateAcceptButton()

            ' Update cursors when curve intervals tab is chosen
            If _toolsTabControl.SelectedTab Is _curveIntervalsTab Then

                ' Show curve part if in affinity and it is minimized
                If TypeOf _runCollection.CurrentRun Is Affinity Then
                    ' An Affinity run can hide its curves; the intervals tab needs them, so they
                    ' are switched on, the overview is rebuilt and the cursor controls are set
                    ' again for the changed display.
                    Dim affinityRun As Affinity
                    affinityRun = CType(_runCollection.CurrentRun, Affinity)
                    If affinityRun.Affinity_ShowCurves = False Then
                        affinityRun.Affinity_ShowCurves = True
                        PopulateOverview()
                        SetCursorControl()
                    End If
                End If

                ' Curve intervals are time-based, so a run whose x axis unit is Other gets a
                ' disabled tab, a notice label and hidden cursors; any time unit enables the tab
                ' again.
                If _runCollection.CurrentRun IsNot Nothing AndAlso _runCollection.CurrentRun.XAxisUnit = Run.XAxisUnits.Other Then

                    ' Disable curve interval tab
                    _curveIntervalsTab.Enabled = False
                    _noCurveIntervalLabel.Visible = True
                    ShowCursors(False, False)

                Else
                    ' Enable curve interval tab
                    _curveIntervalsTab.Enabled = True
                    _noCurveIntervalLabel.Visible = False

                End If
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

#Region "Event Handlers - Time Tab"

    ''' <summary>
    ''' Bound to Click rather than CheckedChanged, so this runs once per user click on a time-unit
    ''' radio button and not when code changes which one is checked.
    ''' </summary>
    Private Sub _xAXisUnitDaysRadioButton_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timeHoursRadioButton.Click, _timeDaysRadioButton.Click, _timeSecondsRadioButton.Click, _timeMinutesRadioButton.Click
        If _isInitiating Then Exit Sub

        ' Disable the GUI so it cannot be used
        EnableGUI(False)

        Try
            ' Reads the new unit from whichever radio button is now checked; with none checked the
            ' Case Else throws and the Catch drops the undo point.
            Dim timeAxis As Run.XAxisUnits
            Select Case True
                Case _timeDaysRadioButton.Checked
                    timeAxis = Run.XAxisUnits.Days

                Case _timeHoursRadioButton.Checked
                    timeAxis = Run.XAxisUnits.Hours

                Case _timeMinutesRadioButton.Checked
                    timeAxis = Run.XAxisUnits.Minutes

                Case _timeSecondsRadioButton.Checked
                    timeAxis = Run.XAxisUnits.Seconds

                Case Else
                    Throw New Exception("Unknown x axis unit")

            End Select

            ' The old unit is saved before the change because the x axis properties are
            ' recalculated from the old unit to the new one, which needs both.
            Dim previousUnit As Run.XAxisUnits = _runCollection.CurrentRun.XAxisUnit
            ' The undo point is taken before the unit or any curve value is changed, so undoing
            ' restores the old unit; its label ends with the new unit's name, such as Minutes.
            AddUndo(UNDO_TIME_SCALE & timeAxis.ToString)

            ' Change time unit
            _runCollection.CurrentRun.SetXAXisUnit(timeAxis)

            ' This will change all depending variables on the curves.
            RecalculateXAxisProperties(previousUnit, timeAxis)
            ' Tool controls are refreshed after the recalculation so the fields shown are in the
            ' new unit, then the chart is redrawn.
            UpdateToolGUI()

            ' Update chart
            UpdateChart(False)

        Catch ex As Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            ' Enable GUI again
            EnableGUI(True)

        End Try
    End Sub

#End Region

#Region "Event handlers - Curve modification"

    ''' <summary>
    ''' Crops the operated curves to the start and end x values in the two extent boxes; curves
    ''' entirely outside that range are removed from the run.
    ''' </summary>
    Private Sub _curveExtentsApplyButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curveExtentsApplyButton.Click
        Dim startValue As Double
        Dim endValue As Double

        Try
            Dim dataModified As Boolean
            Dim curveInterRemoved As Boolean

            ' Get values from input text
            If Not CheckNumericInput(_curveExtentStartTextbox, startValue) Then
                MsgBox("Invalid start value.", MsgBoxStyle.Information, "TraceDrawer")
                _curveExtentStartTextbox.SelectAll()
                _curveExtentStartTextbox.Focus()
                Exit Sub
            End If
            If Not CheckNumericInput(_curveExtentEndTextbox, endValue) Then
                MsgBox("Invalid end value.", MsgBoxStyle.Information, "TraceDrawer")
                _curveExtentEndTextbox.SelectAll()
                _curveExtentEndTextbox.Focus()
                Exit Sub
            End If
            ' Start must be strictly below end, so an empty or reversed range such as start 5, end
            ' 5 is refused before any undo point exists.
            If startValue >= endValue Then
                MsgBox("The start value must be lower than the end value.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            ' Disable the GUI so it cannot be used
            EnableGUI(False)

            ' Check if the extent is completely smaller or larger than the curves. 
            If endValue <= _runCollection.CurrentRun.GetMinCurveXValue(False) Then GoTo RemoveAllCurves
            If startValue >= _runCollection.CurrentRun.GetMaxCurveXValue(False) Then GoTo RemoveAllCurves
            If startValue < _runCollection.CurrentRun.GetMinCurveXValue(False) AndAlso endValue > _runCollection.CurrentRun.GetMaxCurveXValue(False) Then
' The GoTo target sits inside the If block so the two one-line checks above reuse its message and
' exit.
RemoveAllCurves:
                MsgBox("No curve is affected by the selected values.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            ' The undo point is added only after all input checks pass, so a refused range leaves
            ' no empty undo step.
            AddUndo(UNDO_CUT_CURVES)
            ' A curve touching the range only at an edge counts as outside: a curve from 10 to 20
            ' with start 20 and end 50 has XMax 20 <= 20 and is removed. Other curves are reduced
            ' to the range.
            For Each c As Curve In GetCurvesToOperateOn()
                ' Remove curve if it is outside
                If c.XMax <= startValue OrElse c.XMin >= endValue Then
                    _runCollection.CurrentRun.RemoveCurve(c)
                    dataModified = True

                Else
                    c.Reduce(startValue, endValue)
                    ' The curve flag marks that reducing it dropped a curve event or interval; it
                    ' is recorded for the redraw choice and then cleared on the curve.
                    If c.RemovedCurveEventOrInterval Then
                        curveInterRemoved = True
                        c.RemovedCurveEventOrInterval = False
                    End If

                End If
            Next
            ' Removing curves changes the curve list, so the check panel of curve names is rebuilt
            ' before the user is told.
            If dataModified Then
                ' Update curve name list
                PopulateCurvesCheckFlowPanel()
                MsgBox("Curve(s) have been removed because they were outside the extents.", MsgBoxStyle.Information, "TraceDrawer")
            End If

            ' Update interface
            UpdateToolGUI()
            ' A removed curve or interval needs a full chart update; a plain crop only refreshes
            ' the mini chart and redraws the main chart.
            If curveInterRemoved OrElse dataModified Then
                UpdateChart(True)
            Else
                UpdateMiniChartData(_runCollection.CurrentRun)
                _chart.Refresh()
            End If

        Catch ex As Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            ' Enable GUI again
            EnableGUI(True)
            ' Focus goes back to the apply button so Enter can repeat the operation.
            _curveExtentsApplyButton.Focus()

        End Try
    End Sub

    ''' <summary>
    ''' Runs the numeric check on every edit of the box, with no value read out, so bad input can be
    ''' flagged while typing.
    ''' </summary>
    Private Sub _curveExtentStartTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curveExtentStartTextbox.TextChanged
        ' Test conversion 
        Try
            CheckNumericInput(_curveExtentStartTextbox)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curveExtentEndTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curveExtentEndTextbox.TextChanged
        ' Test conversion 
        Try
            CheckNumericInput(_curveExtentEndTextbox)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shifts every operated curve by the x and y deltas typed in the two boxes, as one undoable
    ''' step.
    ''' </summary>
    Private Sub _moveCurvesApplyButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curveMoveApplyButton.Click
        Dim deltaX As Double
        Dim deltaY As Double

        Try
            Dim curveInterRemoved As Boolean

            ' Get values from input text
            If Not CheckNumericInput(_moveCurvesDeltaXTextbox, deltaX) Then
                MsgBox("Invalid x position value.", MsgBoxStyle.Information, "TraceDrawer")
                _moveCurvesDeltaXTextbox.SelectAll()
                _moveCurvesDeltaXTextbox.Focus()
                Exit Sub
            End If
            If Not CheckNumericInput(_moveCurvesDeltaYTextbox, deltaY) Then
                MsgBox("Invalid y position value.", MsgBoxStyle.Information, "TraceDrawer")
                _moveCurvesDeltaYTextbox.SelectAll()
                _moveCurvesDeltaYTextbox.Focus()
                Exit Sub
            End If

            ' Disable the GUI so it cannot be used
            EnableGUI(False)

            AddUndo(UNDO_MOVE_CURVES)
            For Each c As Curve In GetCurvesToOperateOn()
                ' With both deltas zero no curve is translated, though the undo point has already
                ' been added.
                If deltaX <> 0.0# OrElse deltaY <> 0.0# Then
                    c.Translation(deltaX, deltaY, True)
                End If

                ' The flag is read whether or not the curve moved, and any curve with it set
                ' switches the redraw to a full chart update.
                If c.RemovedCurveEventOrInterval Then curveInterRemoved = True
            Next
            UpdateToolGUI()
            If curveInterRemoved Then
                ' We have deleted curve interval data. Update chart
                UpdateChart(False)
            Else
                ' Update chart control
                UpdateMiniChartData(_runCollection.CurrentRun)
                ' Without removed intervals only the mini chart is refreshed and the main chart
                ' zoomed to the moved data's extents.
                ZoomToExtents(False)
            End If

        Catch ex As Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            ' Enable GUI again
            EnableGUI(True)
            ' Focus goes back to the apply button so Enter can repeat the move.
            _curveMoveApplyButton.Focus()

        End Try
    End Sub

    Private Sub _moveCurvesDeltaXTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _moveCurvesDeltaXTextbox.TextChanged
        ' Test conversion 
        Try
            CheckNumericInput(_moveCurvesDeltaXTextbox)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _moveCurvesDeltaYTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _moveCurvesDeltaYTextbox.TextChanged
        ' Test conversion 
        Try
            CheckNumericInput(_moveCurvesDeltaYTextbox)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cuts a spike from each operated curve by adding a gap between the start and end x values,
    ''' then reports which curves were skipped and which may now end next to a hidden point.
    ''' </summary>
    Private Sub _cutSpikesApplyButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutSpikesApplyButton.Click
        Dim spikeCurve As Curve
        Dim endValue As Double
        Dim curveInRange As Boolean

        Try
            ' With no curves to operate on nothing is read or changed and no undo point is added.
            If GetCurvesToOperateOn.Count = 0 Then Exit Sub
            Dim badCurvesName As String = ""
            Dim curveNotAffected As Boolean = False
            Dim curveNotRemoved As Integer = 0
            Dim startValue As Double
            Dim startRemoved As Boolean
            Dim curvesWithInvisData As Boolean = False
            Dim visDataName As String = ""
            Dim errorMessage As String

            ' Get values from input text
            If Not CheckNumericInput(_cutSpikesStartTextBox, startValue) Then
                MsgBox("Invalid start value.", MsgBoxStyle.Information, "TraceDrawer")
                _cutSpikesStartTextBox.SelectAll()
                _cutSpikesStartTextBox.Focus()
                Exit Sub
            End If
            If Not CheckNumericInput(_cutSpikesEndTextBox, endValue) Then
                MsgBox("Invalid end value.", MsgBoxStyle.Information, "TraceDrawer")
                _cutSpikesEndTextBox.SelectAll()
                _cutSpikesEndTextBox.Focus()
                Exit Sub
            End If
            ' End must be strictly above start; equal values are refused like reversed ones.
            If endValue <= startValue Then
                MsgBox("The end value must be larger than the start value.", MsgBoxStyle.Information, "TraceDrawer")
                _cutSpikesEndTextBox.SelectAll()
                _cutSpikesEndTextBox.Focus()
                Exit Sub
            End If

            AddUndo(UNDO_CUT_SPIKES)
            For Each spikeCurve In GetCurvesToOperateOn()
                startRemoved = False
                curveInRange = False

                ' Check if the start point of the cut spikes is within the x range
                If startValue > spikeCurve.XMin AndAlso endValue < spikeCurve.XMax Then
                    ' AddGap reports through its two ByRef flags; if either is set, the curve's
                    ' name is collected for the invisible-point warning.
                    spikeCurve.AddGap(startValue, endValue, startRemoved, curveInRange)
                    If startRemoved OrElse curveInRange Then
                        curvesWithInvisData = True
                        visDataName &= spikeCurve.Name & ControlChars.NewLine
                    End If

                Else
                    curveNotAffected = True
                    curveNotRemoved += 1
                    badCurvesName &= spikeCurve.Name & ControlChars.NewLine
                End If
            Next

            ' Generate error message to show
            errorMessage = ""
            If curveNotAffected Then
                errorMessage = "The following curve(s) was not modified because the start or end was placed outside the curve:" & ControlChars.NewLine & badCurvesName
            End If
            If curvesWithInvisData Then
                If errorMessage.Length > 0 Then
                    errorMessage &= Environment.NewLine
                End If
                errorMessage &= "The following curve(s) might have an invisible data point next to the removed spike (use Appearance tab to set point visibility):" & ControlChars.NewLine & visDataName
            End If

            ' When every curve was skipped nothing changed, so the undo point just added is taken
            ' back and the chart is left alone. For example, 3 operated curves all outside the
            ' range give curveNotRemoved 3.
            If curveNotRemoved = GetCurvesToOperateOn.Count Then
                RemoveLastAddUndoPoint()
            Else
                ' Lower number of curves where cut. Update chart

                ' Update Tool GUI and chart
                UpdateToolGUI()
                UpdateChart(True)
            End If

            If errorMessage.Length > 0 Then
                MsgBox(errorMessage, MsgBoxStyle.Information, "TraceDrawer")
            End If

        Catch ex As Exception
            OnException(ex)
            RemoveLastAddUndoPoint()
        End Try
    End Sub

    Private Sub _cutSpikesStartTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutSpikesStartTextBox.TextChanged
        ' Test conversion 
        Try
            CheckNumericInput(_cutSpikesStartTextBox)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _cutSpikesEndTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutSpikesEndTextBox.TextChanged
        ' Test conversion 
        Try
            CheckNumericInput(_cutSpikesEndTextBox)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _offsetYzeroCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _offsetYzeroCheckBox.CheckedChanged
        Try
            UpdateCurveOffsetControls()

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shifts the operated curves so a chosen reference point becomes y zero, and optionally x
    ''' zero. The reference is either a typed x value or the centre and mean of a named curve
    ''' interval.
    ''' </summary>
    Private Sub _offsetApplyButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _offsetApplyButton.Click
        Dim c As Curve
        Dim yValueSet As Boolean
        Dim interval As CurveInterval
        Dim intervalName As String
        Dim intervalValueSet As Boolean
        Dim badCurves As String = Nothing
        Dim xValue As Double
        Dim yValue As Double

        Try
            ' Disable the GUI so it cannot be used
            EnableGUI(False)

            ' With the interval box unchecked the typed x value is the reference; with it checked
            ' the interval chosen in the combo box is used.
            If _offsetYzeroCheckBox.Checked = False Then
                ' We should offset the curves to a user chosen X point

                ' Get values from input text
                If Not CheckNumericInput(_offsetYzeroTextbox, xValue) Then
                    MsgBox("Invalid end value.", MsgBoxStyle.Information, "TraceDrawer")
                    _offsetYzeroTextbox.SelectAll()
                    _offsetYzeroTextbox.Focus()
                    Exit Sub
                End If

                ' The undo label holds the x value formatted with the user's number format, so the
                ' undo list shows which point was used.
                AddUndo(UNDO_OFFSET_BY_X & xValue.ToString(_preferences.NumberFormat))
                For Each c In GetCurvesToOperateOn
                    ' GetYValue gives the curve's y at xValue through its ByRef argument, and
                    ' Double.MaxValue counts as no value. If a curve has y 3.5 at x 12, the X box
                    ' checked moves it by (-12, -3.5), putting that point at the origin; unchecked
                    ' it moves by (0, -3.5).
                    If c.GetYValue(xValue, True, yValue) = True Then
                        If yValue <> Double.MaxValue Then
                            If _offsetXCheckBox.Checked = True Then
                                c.Translation(-xValue, -yValue, True)
                            Else
                                c.Translation(0.0#, -yValue, True)
                            End If
                            yValueSet = True
                        End If
                    Else
                        ' A curve without a y value at xValue is not moved and its name goes on a
                        ' new line of the not-moved list.
                        badCurves &= ControlChars.NewLine & c.Name
                    End If
                Next
                ' If no curve moved, the undo point is removed so no empty step stays in the undo
                ' list.
                If Not yValueSet = True Then
                    RemoveLastUndoPoint()
                    MsgBox("No curve has an Y value at the selected X value.", MsgBoxStyle.Information, "TraceDrawer")
                    _offsetYzeroTextbox.SelectAll()
                    _offsetYzeroTextbox.Focus()
                    Exit Sub
                End If

                ' Reset cursor off point
                If _offsetXCheckBox.Checked = True Then
                    ' After an x shift the chosen point is now at x 0, so the first cursor and its
                    ' label move there to stay on it.
                    _cursor1.Location.X = 0.0#
                    _cursor1Name.Location.X = 0.0#
                    UpdateCursorFeedbackControls(True, False)
                End If

            Else
                ' We should offset the curve to the mean value of the curve interval

                ' Get selected interval
                intervalName = CStr(_offsetIntervalCombo.SelectedItem)
                ' An empty combo selection has no interval to look up, so the handler stops before
                ' any undo point is added.
                If intervalName Is Nothing OrElse intervalName.Length < 1 Then
                    MsgBox("No curve interval have been selected.", MsgBoxStyle.Information, "TraceDrawer")
                    _offsetIntervalCombo.Focus()
                    Exit Sub
                End If

                AddUndo(UNDO_OFFSET_BY_INTERVAL & intervalName)
                For Each c In GetCurvesToOperateOn
                    ' The curve's default indexer finds an interval by name; Nothing means this
                    ' curve has no interval of that name.
                    interval = c(intervalName)
                    If interval IsNot Nothing Then
                        If _offsetXCheckBox.Checked = True Then
                            ' The x shift uses the interval's midpoint and the y shift its mean:
                            ' an interval from 10 to 20 with mean 4 gives a move of (-15, -4), or
                            ' (0, -4) when x is not shifted.
                            c.Translation(-(interval.StartTime + interval.EndTime) / 2, -interval.MeanValue, True)
                        Else
                            c.Translation(0.0#, -interval.MeanValue, True)
                        End If
                        intervalValueSet = True
                    Else
                        badCurves &= ControlChars.NewLine & c.Name
                    End If
                Next
                ' Same rule as the x-value path: with no curve moved, the undo point is removed
                ' and the user is told.
                If Not intervalValueSet = True Then
                    RemoveLastUndoPoint()
                    MsgBox("No curve has the curve interval " & intervalName & ".", MsgBoxStyle.Information, "TraceDrawer")
                    Exit Sub
                End If
            End If

            ' Both paths finish here: the chart is zoomed to the moved data, the mini chart
            ' rebuilt and the curve interval controls refreshed.
            ZoomToExtents(False)
            UpdateMiniChartData(_runCollection.CurrentRun)
            UpdateCurveIntervalControls(True)

            ' badCurves starts as Nothing, and in Visual Basic Nothing compares equal to "", so
            ' the message appears only when a name was appended.
            If badCurves <> "" Then
                If _offsetYzeroCheckBox.Checked = False Then
                    MsgBox("The following curves did not have the selected x value and was not moved." & badCurves, MsgBoxStyle.Information, "TraceDrawer")
                Else
                    MsgBox("The following curves did not have the selected curve interval and was not moved." & badCurves, MsgBoxStyle.Information, "TraceDrawer")
                End If
            End If

        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
            ' Focus goes back to the apply button so Enter can repeat the offset.
            _offsetApplyButton.Focus()

        End Try
    End Sub

    ''' <summary>
    ''' Runs the numeric check on each edit of the reference x box so bad input can be flagged
    ''' before apply.
    ''' </summary>
    Private Sub _offsetYzeroTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _offsetYzeroTextbox.TextChanged
        ' Test conversion 
        Try
            CheckNumericInput(_offsetYzeroTextbox)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

End Class
