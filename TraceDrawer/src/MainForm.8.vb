#Region "Imports"

Imports System.IO

Imports Utilities
Imports SourceGrid
Imports Spreadsheet
Imports System.Runtime.Serialization.Formatters.Soap

#End Region

''' <summary>
''' The main form.
''' </summary>
Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

#Region "UpdateGUI"

    ''' <summary>
    ''' Updates the data reduction tool controls based on the number of
    ''' curves selected.
    ''' </summary>
    Private Sub UpdateDataReductionControls()
        ' The reduction button and factor box are enabled only while GetCurvesToOperateOn returns
        ' at least one curve, and disabled again as soon as it returns none.
        If Me.GetCurvesToOperateOn.Count > 0 Then
            Me._dataReductionButton.Enabled = True
            Me._dataReductionFactorTextBoxEx.Enabled = True
        Else
            Me._dataReductionButton.Enabled = False
            Me._dataReductionFactorTextBoxEx.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Updates the derivative tool controls based on the curves of the
    ''' current run.
    ''' </summary>
    Private Sub UpdateDerivativeControls()
        ' Unlike the reduction and subtraction tools, the derivative tools depend on the current
        ' run having curves, not on the selection. The Nothing test comes first, so AndAlso never
        ' reads Curves of a missing run.
        If Not [Global]._runCollection.CurrentRun Is Nothing AndAlso [Global]._runCollection.CurrentRun.Curves.Count > 0 Then
            Me._derivativeApplyButton.Enabled = True
            Me._derivativeNewOverlayCheckBox.Enabled = True
        Else
            Me._derivativeApplyButton.Enabled = False
            Me._derivativeNewOverlayCheckBox.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Updates the curve subtraction controls based on the curves selected.
    ''' </summary>
    Private Sub UpdateCurveSubtractionControls()
        ' The keep-original option and the apply button switch together, so the user cannot apply
        ' a subtraction with nothing selected.
        If Me.GetCurvesToOperateOn.Count > 0 Then
            Me._curveSubtractionKeepOriginalCheckbox.Enabled = True
            Me._curveSubtractionApplyButton.Enabled = True
        Else
            Me._curveSubtractionKeepOriginalCheckbox.Enabled = False
            Me._curveSubtractionApplyButton.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Updates the display and visibility of curves as well as the total curve
    ''' selected count.
    ''' </summary>
    Private Sub UpdateCurveAppearanceControls()
        ' This flag is set in both branches below and then applied to all five color-by buttons at
        ' once, so the buttons are always enabled or disabled together.
        Dim curveColorByEnabled As Boolean

        'Set the radio buttons for the color by selection.
        If Not [Global]._runCollection.CurrentRun Is Nothing Then
            curveColorByEnabled = True

            ' The run's stored ColorBy value decides which button is shown as checked. When there
            ' is no current run, the buttons keep their last check state but are disabled.
            Select Case [Global]._runCollection.CurrentRun.ColorBy
                Case Run.CurveColorBy.AllSame
                    Me._colorByAllSameRadiobutton.Checked = True
                Case Run.CurveColorBy.Concentration
                    Me._colorByConcentrationRadioButton.Checked = True
                Case Run.CurveColorBy.Custom
                    Me._colorByCustomRadioButton.Checked = True
                Case Run.CurveColorBy.Name
                    Me._colorBynameRadioButton.Checked = True
                Case Run.CurveColorBy.Run
                    Me._colorByRunRadioButton.Checked = True
                Case Else
                    ' A ColorBy value outside the five handled cases ends the whole refresh with
                    ' an exception, so a new enum member needs its own Case here.
                    Throw New Exception("Unknown ColorBy enum")
            End Select
        Else
            curveColorByEnabled = False
        End If
        Me._colorByAllSameRadiobutton.Enabled = curveColorByEnabled
        Me._colorByConcentrationRadioButton.Enabled = curveColorByEnabled
        Me._colorByCustomRadioButton.Enabled = curveColorByEnabled
        Me._colorBynameRadioButton.Enabled = curveColorByEnabled
        Me._colorByRunRadioButton.Enabled = curveColorByEnabled

        ' With at least one curve to operate on, the styling controls are enabled and filled from
        ' the selection. With none, they are disabled and blanked.
        If Me.GetCurvesToOperateOn.Count > 0 Then
            Me._pointSizeComboBox.Enabled = True
            Me._testSymbolComboBox.Enabled = True
            Me._pointVisibleCheck.Enabled = True
            Me._pointFillCheck.Enabled = True
            Me._testLineComboBox.Enabled = True
            Me._lineWidthComboBox.Enabled = True
            Me._curveColorBotton.Enabled = True

            ' The loop only picks the first curve the enumeration yields and then exits. That
            ' curve supplies the values shown when the selection agrees. This branch runs only
            ' when Count > 0, so selectedCurve is always set below.
            Dim selectedCurve As Curve = Nothing
            For Each selectedCurve In Me.GetCurvesToOperateOn()
                Exit For
            Next

            ' With several curves, each property is shown only if every selected curve shares it.
            ' Otherwise the combo boxes drop to index -1, the color panel takes the default back
            ' color, and the check boxes go Indeterminate. For example, two curves with widths 1
            ' and 2 leave the width box empty.
            If Me.GetCurvesToOperateOn.Count > 1 Then
                If Me.IsSelectedCurvesPropertyIdentical(DisplayProperty.CurveType) Then
                    ' The curve's line type is turned into a combo position; ChangeSelectedCurves
                    ' converts that position back into a DashStyle.
                    Me._testLineComboBox.SelectedIndex = GetZedgraphLineTypeIndex(selectedCurve.ZedGraphLineType)
                Else
                    Me._testLineComboBox.SelectedIndex = -1
                End If

                If Me.IsSelectedCurvesPropertyIdentical(DisplayProperty.CurveWidth) Then
                    ' The width box is matched by item rather than index, so its items must equal
                    ' the curve's ZedGraphLineWidth values.
                    Me._lineWidthComboBox.SelectedItem = selectedCurve.ZedGraphLineWidth
                Else
                    Me._lineWidthComboBox.SelectedIndex = -1
                End If

                If Me.IsSelectedCurvesPropertyIdentical(DisplayProperty.CurveColor) Then
                    Me._curveColorPanel.BackColor = selectedCurve.ZedGraphColor
                Else
                    Me._curveColorPanel.BackColor = System.Windows.Forms.Control.DefaultBackColor
                End If

                If Me.IsSelectedCurvesPropertyIdentical(DisplayProperty.PointVisible) Then
                    ' Turning ThreeState off makes later user clicks toggle only between checked
                    ' and unchecked, after an earlier mixed selection set the box to
                    ' Indeterminate.
                    Me._pointVisibleCheck.ThreeState = False
                    Me._pointVisibleCheck.Checked = selectedCurve.ZedGraphSymbolVisible
                Else
                    Me._pointVisibleCheck.CheckState = CheckState.Indeterminate
                End If

                If Me.IsSelectedCurvesPropertyIdentical(DisplayProperty.PointSize) Then
                    Me._pointSizeComboBox.SelectedItem = selectedCurve.ZedGraphSymbolSize
                Else
                    Me._pointSizeComboBox.SelectedIndex = -1
                End If

                If Me.IsSelectedCurvesPropertyIdentical(DisplayProperty.PointType) Then
                    Me._testSymbolComboBox.SelectedIndex = GetZedgraphSymbolIndex(selectedCurve.ZedGraphSymbol)
                Else
                    Me._testSymbolComboBox.SelectedIndex = -1
                End If

                If Me.IsSelectedCurvesPropertyIdentical(DisplayProperty.PointFill) Then
                    Me._pointFillCheck.ThreeState = False
                    Me._pointFillCheck.Checked = selectedCurve.ZedGraphSymbolFilled
                Else
                    Me._pointFillCheck.CheckState = CheckState.Indeterminate
                End If
            Else
                ' With exactly one curve, no comparisons are needed; every control is filled
                ' directly from that curve.
                Me._pointVisibleCheck.ThreeState = False
                Me._pointVisibleCheck.Checked = selectedCurve.ZedGraphSymbolVisible
                Me._pointSizeComboBox.SelectedItem = selectedCurve.ZedGraphSymbolSize
                Me._testSymbolComboBox.SelectedIndex = GetZedgraphSymbolIndex(selectedCurve.ZedGraphSymbol)
                Me._pointFillCheck.ThreeState = False
                Me._pointFillCheck.Checked = selectedCurve.ZedGraphSymbolFilled
                Me._testLineComboBox.SelectedIndex = GetZedgraphLineTypeIndex(selectedCurve.ZedGraphLineType)
                Me._lineWidthComboBox.SelectedItem = selectedCurve.ZedGraphLineWidth
                Me._curveColorPanel.BackColor = selectedCurve.ZedGraphColor
            End If
        Else
            ' The controls are disabled and then cleared, so values from a previous selection do
            ' not stay visible.
            Me._pointSizeComboBox.Enabled = False
            Me._testSymbolComboBox.Enabled = False
            Me._pointVisibleCheck.Enabled = False
            Me._pointFillCheck.Enabled = False
            Me._testLineComboBox.Enabled = False
            Me._lineWidthComboBox.Enabled = False
            Me._curveColorBotton.Enabled = False

            Me._pointSizeComboBox.SelectedIndex = -1
            Me._testSymbolComboBox.SelectedIndex = -1
            Me._pointFillCheck.CheckState = CheckState.Unchecked
            Me._testLineComboBox.SelectedIndex = -1
            Me._lineWidthComboBox.SelectedIndex = -1
            Me._curveColorPanel.BackColor = System.Windows.Forms.Control.DefaultBackColor
        End If
    End Sub

    ''' <summary>
    ''' Updates controls for selected run properties.
    ''' </summary>
    ''' <remarks>
    ''' Updates the controls in the chart properties and run properties
    ''' in the desktop pane.  These control include the TitleTextbox,
    ''' the XAxisTextbox, the YAxisTextbox, and the DescriptionTextBox.
    ''' </remarks>
    Private Sub UpdateRunPropertiesControls()
        ' finalized is True only when the current run implements IEvaluationTool and reports
        ' Finalized. Plain runs, overlays and summaries always remain editable here.
        Dim finalized As Boolean
        If Not [Global]._runCollection.CurrentRun Is Nothing Then
            ' The TypeOf test guards the CType cast, so only runs implementing IEvaluationTool are
            ' cast.
            If TypeOf [Global]._runCollection.CurrentRun Is IEvaluationTool AndAlso _
                    CType([Global]._runCollection.CurrentRun, IEvaluationTool).Finalized Then
                finalized = True
            Else
                finalized = False
            End If
            Me._titleTextbox.Enabled = Not finalized
            Me._xAxisTextbox.Enabled = Not finalized
            Me._yAxisTextbox.Enabled = Not finalized
            ' The description stays editable even on a finalized evaluation, while the title,
            ' axes, time scale, color-by and curve-style panels are locked.
            Me._descriptionTextBox.Enabled = True
            Me._timeScaleGroupBox.Enabled = Not finalized
            Me._colorByPanel.Enabled = Not finalized
            Me._curvePropertiesPanel.Enabled = Not finalized
            ' The text boxes are refilled from the run every time, so any unsaved text typed into
            ' them is replaced with the run's stored values.
            Me._titleTextbox.Text = [Global]._runCollection.CurrentRun.DisplayName
            Me._xAxisTextbox.Text = [Global]._runCollection.CurrentRun.XAxisLabel
            Me._yAxisTextbox.Text = [Global]._runCollection.CurrentRun.YAxisLabel
            Me._descriptionTextBox.Text = [Global]._runCollection.CurrentRun.Description
            ' The first matching type wins, so a run matching several of these tests gets the
            ' label of the earliest one.
            If TypeOf [Global]._runCollection.CurrentRun Is SummaryTool Then
                Me._descriptionPanel.Text = "Summary description"
            ElseIf TypeOf [Global]._runCollection.CurrentRun Is IEvaluationTool Then
                Me._descriptionPanel.Text = "Evaluation description"
            ElseIf TypeOf [Global]._runCollection.CurrentRun Is Overlay Then
                Me._descriptionPanel.Text = "Overlay description"
            Else
                Me._descriptionPanel.Text = "Run description"
            End If
        Else
            ' Without a current run, the editors are disabled but keep their text; ResetGUI is
            ' what empties them.
            Me._titleTextbox.Enabled = False
            Me._xAxisTextbox.Enabled = False
            Me._yAxisTextbox.Enabled = False
            Me._descriptionTextBox.Enabled = False
            Me._timeScaleGroupBox.Enabled = False
            Me._colorByPanel.Enabled = False
            Me._curvePropertiesPanel.Enabled = False
        End If
    End Sub

    Private Sub UpdateCurveScaleControls()
        ' Each refresh with a selection resets both scale factors to "1", so a new selection
        ' starts from identity scaling (x*1, y*1) instead of the last factors used.
        If Me.GetCurvesToOperateOn.Count > 0 Then
            Me._xScaleTextbox.Enabled = True
            Me._yScaleTextbox.Enabled = True
            Me._curveScaleApplyButton.Enabled = True
            Me._xScaleTextbox.Text = "1"
            Me._yScaleTextbox.Text = "1"
        Else
            Me._xScaleTextbox.Enabled = False
            Me._yScaleTextbox.Enabled = False
            Me._curveScaleApplyButton.Enabled = False
        End If
    End Sub

    Private Sub UpdateXAxisScaleControls()
        ' enableGroup ends True only when a run exists and its x unit is one of the four time
        ' units.
        Dim enableGroup As Boolean

        If Not [Global]._runCollection.CurrentRun Is Nothing Then
            enableGroup = True

            Select Case [Global]._runCollection.CurrentRun.XAxisUnit
                Case Run.XAxisUnits.Days
                    Me._timeDaysRadioButton.Checked = True
                Case Run.XAxisUnits.Hours
                    Me._timeHoursRadioButton.Checked = True
                Case Run.XAxisUnits.Minutes
                    Me._timeMinutesRadioButton.Checked = True
                Case Run.XAxisUnits.Seconds
                    Me._timeSecondsRadioButton.Checked = True
                ' A run whose x axis is not time keeps whatever radio button was checked before,
                ' but the whole group is disabled so it cannot be changed.
                Case Run.XAxisUnits.Other
                    enableGroup = False
                Case Else
                    ' An x unit outside the five handled values stops the refresh with an
                    ' exception rather than leaving the buttons in an undefined state.
                    Throw New Exception("Unknown x axis unit")
            End Select
        Else
            enableGroup = False
        End If
        Me._timeDaysRadioButton.Enabled = enableGroup
        Me._timeHoursRadioButton.Enabled = enableGroup
        Me._timeMinutesRadioButton.Enabled = enableGroup
        Me._timeSecondsRadioButton.Enabled = enableGroup
    End Sub

    ''' <summary>
    ''' Updates the normalization tool control based on the current run.
    ''' </summary>
    Private Sub UpdateNormalizeControls()
        If Not [Global]._runCollection.CurrentRun Is Nothing Then
            Me._normalizeButton.Enabled = True
            ' The min box follows the zero check box, so it can be typed into only while that
            ' option is checked. The max box is always available when a run exists.
            Me._normalizeMinTextBox.Enabled = Me._normalizeZeroCheckBox.Checked
            Me._normalizeMaxTextBox.Enabled = True
            Me._normalizeZeroCheckBox.Enabled = True

            Dim value As Double
            'See if we need to update the graph point text boxes.
            If Me._normalizeMinTextBox.Text = "" Then

                'Put the lowest x value in the text box.
                value = [Global]._runCollection.CurrentRun.GetMinCurveXValue(True)
                ' The run's minimum x is used only when it is strictly above Double.MinValue and
                ' not Double.MaxValue. Otherwise the box gets the x value one third across the
                ' chart. The box is filled only when empty, so a value the user typed survives
                ' later refreshes.
                If value > Double.MinValue AndAlso value <> Double.MaxValue Then
                    Me._normalizeMinTextBox.Text = value.ToString([Global]._preferences.NumberFormat)
                Else
                    Me._normalizeMinTextBox.Text = GetChartThirdXValue().ToString([Global]._preferences.NumberFormat)
                End If
            End If

            ' This mirrors the min box. The run's maximum x is used unless it equals
            ' Double.MaxValue or Double.MinValue, in which case the fallback is the chart's
            ' two-thirds x value.
            If Me._normalizeMaxTextBox.Text = "" Then
                value = [Global]._runCollection.CurrentRun.GetMaxCurveXValue(True)
                If value < Double.MaxValue AndAlso value <> Double.MinValue Then
                    Me._normalizeMaxTextBox.Text = value.ToString([Global]._preferences.NumberFormat)
                Else
                    Me._normalizeMaxTextBox.Text = GetChartTwoThirdXValue() _
                            .ToString([Global]._preferences.NumberFormat)
                End If
            End If
        Else
            Me._normalizeButton.Enabled = False
            Me._normalizeMinTextBox.Enabled = False
            Me._normalizeMaxTextBox.Enabled = False
            ' Both boxes are emptied when there is no run, so the next run gets fresh defaults
            ' from the empty-text checks above instead of the old run's range.
            Me._normalizeMinTextBox.Text = ""
            Me._normalizeMaxTextBox.Text = ""
            Me._normalizeZeroCheckBox.Enabled = False
        End If
    End Sub

    Private Sub UpdateMoveCurveControls()
        ' The delta boxes are emptied in both branches, so a shift typed for one selection is
        ' never carried over to the next.
        If Me.GetCurvesToOperateOn.Count > 0 Then
            Me._moveCurvesDeltaXTextbox.Enabled = True
            Me._moveCurvesDeltaYTextbox.Enabled = True
            Me._curveMoveApplyButton.Enabled = True
            Me._moveCurvesDeltaXTextbox.Text = ""
            Me._moveCurvesDeltaYTextbox.Text = ""
        Else
            Me._moveCurvesDeltaXTextbox.Enabled = False
            Me._moveCurvesDeltaYTextbox.Enabled = False
            Me._curveMoveApplyButton.Enabled = False
            Me._moveCurvesDeltaXTextbox.Text = ""
            Me._moveCurvesDeltaYTextbox.Text = ""
        End If
    End Sub

    Private Sub UpdateCurveOffsetControls()
        'If the Y=0 vs interval options has changed then update the gui.
        If Not Me._offsetYzeroCheckBox.Checked Then 'Offset at Y=0; show Y=0 textbox and Y=0 label, hide intervals combo box and its label.
            ' Both offset modes use the same spot. Whichever mode is active puts its label at (8,
            ' 48) and its input at (8, 64), and the other mode's pair is hidden, so the two never
            ' overlap.
            Me._offsetYZeroLabel.Left = 8
            Me._offsetYZeroLabel.Top = 48
            Me._offsetYZeroLabel.Visible = True
            Me._offsetYzeroTextbox.Left = 8
            Me._offsetYzeroTextbox.Top = 64
            Me._offsetYzeroTextbox.Visible = True
            Me._offsetXCheckBox.Visible = True

            ' The chart cursors are touched only while the modification tab is showing and the
            ' curve offset tool is active. The Y=0 mode calls SetCursorControl, and the interval
            ' mode hides the cursors with ShowCursors(False, False).
            If Me._toolsTabControl.SelectedTab Is Me._modificationTab AndAlso Me._activeTool = Tool.CurveOffset Then
                Me.SetCursorControl()
            End If

            'Make offset at interval controls invisible.
            Me._offsetCurveIntervalLabel.Visible = False
            Me._offsetIntervalCombo.Visible = False
        Else 'Offset at interval; show interval combo box and its label, hide Y=0 textbox and Y=0 label.
            Me._offsetCurveIntervalLabel.Left = 8
            Me._offsetCurveIntervalLabel.Top = 48
            Me._offsetCurveIntervalLabel.Visible = True
            Me._offsetIntervalCombo.Left = 8
            Me._offsetIntervalCombo.Top = 64
            Me._offsetIntervalCombo.Visible = True

            If Me._toolsTabControl.SelectedTab Is Me._modificationTab AndAlso Me._activeTool = Tool.CurveOffset Then
                Me.ShowCursors(False, False)
            End If
            'Make offset at Y=0 controls invisible.
            Me._offsetYZeroLabel.Visible = False
            Me._offsetYzeroTextbox.Visible = False
            Me._offsetXCheckBox.Visible = True
        End If

        'Update the interval combo box.
        Me._offsetIntervalCombo.Items.Clear()
        If Me.GetCurvesToOperateOn().Count > 0 Then
            Me._offsetYzeroTextbox.Enabled = True
            Me._offsetApplyButton.Enabled = True
            Me._offsetIntervalCombo.Enabled = True
            Me._offsetXCheckBox.Enabled = True
            ' BeginUpdate and EndUpdate stop the combo from repainting after every Add while the
            ' list is filled.
            Me._offsetIntervalCombo.BeginUpdate()
            Dim curve As Curve
            ' This loop walks all curves of the current run and filters them on Visible and
            ' ZedGraphSelected itself, instead of going through GetCurvesToOperateOn. It reads
            ' CurrentRun.Curves, so it relies on a current run existing whenever curves are
            ' selected.
            For Each curve In [Global]._runCollection.CurrentRun.Curves
                If curve.Visible AndAlso curve.ZedGraphSelected Then
                    Dim interval As CurveInterval
                    For Each interval In curve.CurveIntervals
                        ' Interval names are deduplicated. If two curves both have an interval
                        ' named "Peak", the combo gets one "Peak" entry, and choosing it refers to
                        ' that name on every selected curve.
                        If Not Me._offsetIntervalCombo.Items.Contains(interval.Name) Then
                            Me._offsetIntervalCombo.Items.Add(interval.Name)
                        End If
                    Next
                End If
            Next
            Me._offsetIntervalCombo.EndUpdate()
        Else
            Me._offsetYzeroTextbox.Enabled = False
            Me._offsetApplyButton.Enabled = False
            Me._offsetIntervalCombo.Enabled = False
            Me._offsetXCheckBox.Enabled = False
        End If
    End Sub

    Private Sub UpdateCurveXAxisExtentsControls()
        Dim value As Double
        ' The extents boxes are filled only when empty. The start defaults to the run's minimum x
        ' and the end to its maximum x, with the chart's third and two-thirds x values as
        ' fallbacks.
        If Me.GetCurvesToOperateOn.Count > 0 Then
            Me._curveExtentStartTextbox.Enabled = True
            Me._curveExtentEndTextbox.Enabled = True
            Me._curveExtentsApplyButton.Enabled = True

            If Me._curveExtentStartTextbox.Text = "" Then
                value = [Global]._runCollection.CurrentRun.GetMinCurveXValue(True)
                If value > Double.MinValue Then
                    Me._curveExtentStartTextbox.Text = value.ToString([Global]._preferences.NumberFormat)
                Else
                    Me._curveExtentStartTextbox.Text = GetChartThirdXValue().ToString([Global]._preferences.NumberFormat)
                End If
            End If

            If Me._curveExtentEndTextbox.Text = "" Then
                Dim maxValue As Double = [Global]._runCollection.CurrentRun.GetMaxCurveXValue(True)
                ' The maximum is used only when it is below Double.MaxValue and differs from
                ' value. For example, if every curve starts and ends at x = 5, the start box gets
                ' 5 and the end box gets the two-thirds chart value instead of an empty range.
                If maxValue < Double.MaxValue AndAlso maxValue <> value Then
                    Me._curveExtentEndTextbox.Text = maxValue.ToString([Global]._preferences.NumberFormat)
                Else
                    Me._curveExtentEndTextbox.Text = GetChartTwoThirdXValue().ToString([Global]._preferences.NumberFormat)
                End If
            End If
        Else
            Me._curveExtentStartTextbox.Enabled = False
            Me._curveExtentEndTextbox.Enabled = False
            Me._curveExtentsApplyButton.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Each selected curve is compared with the one before it in enumeration order; if every
    ''' neighbouring pair matches, the whole selection matches. On the first pass the curve is
    ''' compared with itself. An empty or single-curve selection returns True. Property types not
    ''' listed below, such as ChartTitle, throw.
    ''' </summary>
    Private Function IsSelectedCurvesPropertyIdentical(ByVal type As DisplayProperty) As Boolean
        Dim currentCurve As Curve = Nothing
        Dim testCurve As Curve
        For Each testCurve In Me.GetCurvesToOperateOn()
            If currentCurve Is Nothing Then currentCurve = testCurve

            Select Case type
                Case DisplayProperty.CurveColor
                    If Not testCurve.ZedGraphColor.Equals(currentCurve.ZedGraphColor) Then Return False

                Case DisplayProperty.CurveType
                    If testCurve.ZedGraphLineType <> currentCurve.ZedGraphLineType Then Return False

                Case DisplayProperty.CurveWidth
                    If testCurve.ZedGraphLineWidth <> currentCurve.ZedGraphLineWidth Then Return False

                Case DisplayProperty.PointFill
                    If testCurve.ZedGraphSymbolFilled <> currentCurve.ZedGraphSymbolFilled Then Return False

                Case DisplayProperty.PointSize
                    If testCurve.ZedGraphSymbolSize <> currentCurve.ZedGraphSymbolSize Then Return False

                Case DisplayProperty.PointType
                    If testCurve.ZedGraphSymbol <> currentCurve.ZedGraphSymbol Then Return False

                Case DisplayProperty.PointVisible
                    If testCurve.ZedGraphSymbolVisible <> currentCurve.ZedGraphSymbolVisible Then Return False

                Case DisplayProperty.CurveStartX
                    ' The start and end comparisons index the point arrays directly, so each
                    ' selected curve must hold at least one point.
                    If testCurve.XArray(0) <> currentCurve.XArray(0) Then Return False

                Case DisplayProperty.CurveStartY
                    If testCurve.YArray(0) <> currentCurve.YArray(0) Then Return False

                Case DisplayProperty.CurveEndX
                    ' This compares the last x of each curve using that curve's own
                    ' NumberOfPoints, so curves of different lengths can still match. For example,
                    ' a 10-point curve and a 50-point curve that both end at x = 100 count as
                    ' identical.
                    If testCurve.XArray(testCurve.NumberOfPoints - 1) <> currentCurve.XArray(currentCurve.NumberOfPoints - 1) Then Return False

                Case Else
                    Throw New Exception("Unknown display property.")
            End Select
            currentCurve = testCurve
        Next
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Updates the run and/or curve properties based on the display property type
    ''' that needs to be updated.
    ''' </summary>
    ''' <param name="type">The display property type that must be updated.</param>
    Private Sub UpdateRunAndCurveProperties(ByVal type As DisplayProperty)
        Select Case type
            Case DisplayProperty.ChartTitle
                ' A title already used by a run in the collection is rejected. The text is
                ' selected and focused for correction, and the sub exits before CurveUpdated is
                ' raised or the tool GUI is refreshed.
                If [Global]._runCollection.ContainsRunDisplayName(Me._titleTextbox.Text) Then
                    MsgBox("The name already exists.", MsgBoxStyle.Information, "TraceDrawer")
                    Me._titleTextbox.SelectAll()
                    Me._titleTextbox.Focus()
                    Exit Sub
                End If
                [Global]._runCollection.CurrentRun.DisplayName = Me._titleTextbox.Text
            Case DisplayProperty.ChartXAxis
                [Global]._runCollection.CurrentRun.XAxisLabel = Me._xAxisTextbox.Text
            Case DisplayProperty.ChartYAxis
                [Global]._runCollection.CurrentRun.YAxisLabel = Me._yAxisTextbox.Text
            ' A description edit returns early, so it neither raises CurveUpdated nor refreshes
            ' the tool GUI. The other run properties do both.
            Case DisplayProperty.RunDescription
                [Global]._runCollection.CurrentRun.Description = Me._descriptionTextBox.Text
                Exit Sub
            Case DisplayProperty.CurveColor, DisplayProperty.CurveType, DisplayProperty.CurveWidth, DisplayProperty.PointFill, _
                DisplayProperty.PointSize, DisplayProperty.PointType, DisplayProperty.PointVisible
                ' Every selected curve receives the value currently shown in the matching control;
                ' see ChangeSelectedCurves.
                ChangeSelectedCurves(type)
        End Select

        ' This is reached for every handled type except the description and a rejected title. A
        ' type not listed in the Select changes nothing but still raises CurveUpdated with the
        ' current run and selection, then refreshes the tools.
        RaiseEvent CurveUpdated([Global]._runCollection.CurrentRun, Me.GetCurvesToOperateOn)
        Me.UpdateToolGUI()
    End Sub

    ''' <summary>
    ''' Changes the curve properties for the selected curves.
    ''' </summary>
    ''' <param name="type">The display property that needs to be changed.</param>
    Private Sub ChangeSelectedCurves(ByVal type As DisplayProperty)
        Dim selectedCurve As Curve
        ' A control left blank by a mixed selection (index -1) is skipped through the Nothing
        ' checks below. This lets the user change one property of several curves without
        ' overwriting the properties that differ.
        For Each selectedCurve In Me.GetCurvesToOperateOn
            Select Case type
                Case DisplayProperty.CurveColor
                    selectedCurve.ZedGraphColor = Me._curveColorPanel.BackColor
                Case DisplayProperty.CurveType
                    ' The combo position is treated as a ZedgraphLineType value, turned into that
                    ' member's name, and then parsed as a DashStyle. So item i must line up with
                    ' the ZedgraphLineType member whose value is i, and that member's name must
                    ' also exist in DashStyle, or Enum.Parse throws.
                    If Me._testLineComboBox.SelectedItem IsNot Nothing Then _
                    selectedCurve.ZedGraphLineType = CType(System.Enum.Parse(GetType(System.Drawing.Drawing2D.DashStyle), [Enum].GetName(GetType(ZedgraphLineType), Me._testLineComboBox.SelectedIndex)), System.Drawing.Drawing2D.DashStyle)
                Case DisplayProperty.CurveWidth
                    If Me._lineWidthComboBox.SelectedItem IsNot Nothing Then
                        ' A width of 0 hides the line instead of drawing it zero-wide. The 0 is
                        ' still stored, so reselecting the curve shows 0 in the width box.
                        If CInt(Me._lineWidthComboBox.SelectedItem) = 0 Then
                            selectedCurve.ZedGraphLineVisible = False
                        Else
                            selectedCurve.ZedGraphLineVisible = True
                        End If
                        selectedCurve.ZedGraphLineWidth = CInt(Me._lineWidthComboBox.SelectedItem)
                    End If
                Case DisplayProperty.PointFill
                    ' An Indeterminate check box reports Checked as True, so applying this while
                    ' the box shows a mixed state makes every selected curve filled.
                    selectedCurve.ZedGraphSymbolFilled = Me._pointFillCheck.Checked
                Case DisplayProperty.PointSize
                    If Me._pointSizeComboBox.SelectedItem IsNot Nothing Then selectedCurve.ZedGraphSymbolSize = CInt(Me._pointSizeComboBox.SelectedItem)
                Case DisplayProperty.PointType
                    ' The symbol works like the line type: position to ZedgraphSymbolType name to
                    ' ZedGraph.SymbolType. Matching positions and member names are required for
                    ' Enum.Parse to succeed.
                    If Me._testSymbolComboBox.SelectedItem IsNot Nothing Then selectedCurve.ZedGraphSymbol = CType(System.Enum.Parse(GetType(ZedGraph.SymbolType), [Enum].GetName(GetType(ZedgraphSymbolType), Me._testSymbolComboBox.SelectedIndex)), ZedGraph.SymbolType)
                Case DisplayProperty.PointVisible
                    ' As with the fill check box, an Indeterminate visibility box reads as Checked
                    ' and makes the symbols of all selected curves visible.
                    selectedCurve.ZedGraphSymbolVisible = Me._pointVisibleCheck.Checked
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Updates the specified run in the mini chart list.
    ''' </summary>
    ''' <param name="run"></param>
    Private Sub UpdateMiniChartData(ByVal run As Run)
        ' Mini charts are looked up by the run's ID. The result is kept in the shared _miniChart
        ' field, overwriting it on each call, and a run whose lookup returns Nothing is skipped.
        If run Is Nothing Then Exit Sub

        Me._miniChart = CType(Me._miniatureCollection.Item(run.ID), MiniatureChart)
        If Not Me._miniChart Is Nothing Then Me._miniChart.UpdateChart()
    End Sub

    ''' <summary>
    ''' Only the highlight of the run's mini chart is refreshed; its data is not redrawn, which
    ''' UpdateMiniChartData does instead.
    ''' </summary>
    Public Sub UpdateMiniChartHighlight(ByVal run As Run)
        If run Is Nothing Then Exit Sub

        Me._miniChart = CType(Me._miniatureCollection.Item(run.ID), MiniatureChart)
        If Not Me._miniChart Is Nothing Then Me._miniChart.UpdateHighlight()
    End Sub

    Private Sub UpdateMinichartList()
        Dim miniChart As MiniatureChart
        ' Every mini chart takes the selected color from the current preferences and is repainted,
        ' so the chart list follows a changed preference.
        For Each miniChart In Me._miniatureCollection.Values
            miniChart.SelectedColor = [Global]._preferences.SelectedColor
            miniChart.Refresh()
        Next
    End Sub
    Private Sub ResetData()
        ' The current run is cleared and the GUI refreshed first, while the collection still
        ' exists, because the refresh reads [Global]._runCollection. The collection is disposed
        ' only at the end.
        [Global]._runCollection.SetCurrentRun = Nothing
        Me._selectedRuns = New Collections.Hashtable
        Me.UpdateGUIForCurrentRunChange()

        ' The curve check boxes are unhooked and disposed only after the miniatures are removed
        ' and before the editors are reset.
        Me.ClearMiniatures()

        'clean up event handlers for check box.
        Dim checkBox As CurveCheckBox
        For Each checkBox In Me._curveChecks.Values
            ' The order-change handler and the other check box handlers are removed before
            ' Dispose, so a disposed box can no longer call back into the form. Clearing Tag drops
            ' the reference the box held.
            RemoveHandler checkBox.CurveOrderChanged, AddressOf Me.OnCurveOrderChanged
            Me.AddCheckboxHandlers(checkBox, False)
            checkBox.Tag = Nothing
            checkBox.Dispose()
        Next

        Me.ResetGUI()

        ' Afterwards [Global]._runCollection is Nothing. Code such as UpdateMainMenu that reads it
        ' without a Nothing check must not run until a new collection is assigned.
        If Not [Global]._runCollection Is Nothing Then
            [Global]._runCollection.Dispose()
            [Global]._runCollection = Nothing
        End If
        ' A full garbage collection is forced right after the run collection and check boxes have
        ' been released.
        GC.Collect()
    End Sub

    Private Sub ResetGUI()
        ' The selection tables are replaced with new empty Hashtables rather than cleared, so any
        ' other holder of the old tables keeps its old contents.
        Me._selectedCurves = New System.Collections.Hashtable
        Me._selectedIntervals = New Collections.Hashtable

        'Reset all editor controls.
        Me._titleTextbox.Text = ""
        Me._xAxisTextbox.Text = ""
        Me._yAxisTextbox.Text = ""
        Me._descriptionTextBox.Text = ""
        Me._intervalStartTextBox.Text = ""
        Me._intervalEndTextBox.Text = ""
        Me._intervalNameTextBox.Text = ""
        Me._intervalWidthTextBox.Text = ""

        Me._moveCurvesDeltaXTextbox.Text = ""
        Me._moveCurvesDeltaYTextbox.Text = ""
        Me._offsetYzeroTextbox.Text = ""
        Me._curveExtentStartTextbox.Text = ""
        Me._curveExtentEndTextbox.Text = ""
        Me._curveSubtractionKeepOriginalCheckbox.Checked = False
        Me._curveSplitXvalueTextbox.Text = ""
        Me._curveConcatKeepOriginalCheckBox.Checked = False
        Me._normalizeMinTextBox.Text = ""
        Me._normalizeMaxTextBox.Text = ""
        ' The scale boxes go back to "1" instead of empty, matching the identity values
        ' UpdateCurveScaleControls sets.
        Me._yScaleTextbox.Text = "1"
        Me._xScaleTextbox.Text = "1"
        Me._dataReductionFactorTextBoxEx.Text = ""
    End Sub

    Private Sub UpdateMainMenu()
        ' An empty state id means there is nothing to undo. Otherwise the id is quoted in both the
        ' menu text and the tool bar tooltip, for example "&Undo 'Move'", so the user sees what
        ' will be reverted.
        If [Global]._runCollection.NextUndoStateId <> "" Then
            Me._undoMenuItem.Enabled = True
            Me._undoMenuItem.Text = String.Format("&Undo '{0}'", [Global]._runCollection.NextUndoStateId)
            Me._undoToolBarButton.Enabled = True
            Me._undoToolBarButton.ToolTipText = String.Format("&Undo '{0}'", [Global]._runCollection.NextUndoStateId)
        Else
            Me._undoMenuItem.Enabled = False
            Me._undoMenuItem.Text = "&Undo"
            Me._undoToolBarButton.Enabled = False
            Me._undoToolBarButton.ToolTipText = "&Undo"
        End If

        ' Redo follows the same rule as undo, using NextRedoStateId.
        If [Global]._runCollection.NextRedoStateId <> "" Then
            Me._redoMenuItem.Enabled = True
            Me._redoMenuItem.Text = String.Format("&Redo '{0}'", [Global]._runCollection.NextRedoStateId)
            Me._redoToolBarButton.Enabled = True
            Me._redoToolBarButton.ToolTipText = String.Format("&Redo '{0}'", [Global]._runCollection.NextRedoStateId)
        Else
            Me._redoMenuItem.Enabled = False
            Me._redoMenuItem.Text = "&Redo"
            Me._redoToolBarButton.Enabled = False
            Me._redoToolBarButton.ToolTipText = "&Redo"
        End If

        ' The properties tooltip names the current run by its DisplayName. With no run, the button
        ' is disabled and shows the generic text.
        If Not [Global]._runCollection.CurrentRun Is Nothing Then
            Me._propertiesToolBarButton.Enabled = True
            Me._propertiesToolBarButton.ToolTipText = String.Format("P&roperties for '{0}'", [Global]._runCollection.CurrentRun.DisplayName)
        Else
            Me._propertiesToolBarButton.Enabled = False
            Me._propertiesToolBarButton.ToolTipText = "P&roperties..."
        End If

        If [Global]._runCollection.CurrentRun Is Nothing Then
            Me._printMenuItem.Enabled = False
            Me._printToolBarButton.Enabled = False
            Me._exportChartMenuItem.Enabled = False
        Else
            Me._printMenuItem.Enabled = True
            Me._printToolBarButton.Enabled = True
            Me._exportChartMenuItem.Enabled = True
        End If

        ' If no evaluation tools are registered, the add-evaluation button, menu item and
        ' separator are hidden, and nothing here shows them again. With tools present, they are
        ' enabled only while the collection holds at least one run.
        If [Global]._applicationEvalTools.Items.Count > 0 Then
            If [Global]._runCollection.Count > 0 Then
                Me._addEvaluationButton.Enabled = True
                Me._addEvaluationMenuItem.Enabled = True
            Else
                Me._addEvaluationButton.Enabled = False
                Me._addEvaluationMenuItem.Enabled = False
            End If
        Else
            Me._addEvaluationButton.Visible = False
            Me._addEvaluationMenuItem.Visible = False
            Me._addEvaluationSeparatorMenuItem.Visible = False
        End If
    End Sub

    Private Sub OpenFile()
        ' CheckFileExists is False, so the dialog also returns names that are not on disk. Every
        ' name is still screened by extension in the loop below.
        Me._openFileDialog.Title = "Add run(s)"
        Me._openFileDialog.InitialDirectory = [Global]._workingDirectory
        Me._openFileDialog.CheckFileExists = False
        Me._openFileDialog.CheckPathExists = True
        Me._openFileDialog.Multiselect = True
        Me._openFileDialog.Filter = [Global]._applicationFormats.FormatFilter
        ' The filter index chosen last time is restored from session state, defaulting to 0 the
        ' first time.
        Me._openFileDialog.FilterIndex = [Global]._sessionState.GetState(Me._STATE_LAST_OPEN_FILTER_INDEX, 0)
        Me._openFileDialog.FileName = ""

        If Me._openFileDialog.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
            'Store the filter index.
            [Global]._sessionState.AddState(Me._STATE_LAST_OPEN_FILTER_INDEX, Me._openFileDialog.FilterIndex)

            ' The working directory is taken from the first selected file, so the next dialog
            ' opens in that folder.
            [Global]._workingDirectory = System.IO.Path.GetDirectoryName(Me._openFileDialog.FileName)

            Dim fileName As String
            For Each fileName In Me._openFileDialog.FileNames
                ' DoEvents lets the window repaint and handle pending messages between files,
                ' which also means user input can be processed while the loop is still adding
                ' runs.
                System.Windows.Forms.Application.DoEvents()
                ' Each file is handled on its own, so one unknown file only shows a message and
                ' the rest still load. Files with a supported extension are read by OpenData and
                ' their runs added.
                If [Global]._applicationFormats.ValidExtension(fileName) Then
                    'Add the data
                    Dim runs As ArrayList = Me.OpenData(fileName)
                    Me.AddRunListToCollection(runs)
                ElseIf System.IO.Path.GetExtension(fileName).ToUpper().Equals(".LTV") Then
                    MsgBox("Please use the file/open menu option to open a TraceDrawer file.", _
                        MsgBoxStyle.Information, "TraceDrawer")
                Else
                    MsgBox("Unknown file format for file: " & System.IO.Path.GetFileName(fileName), _
                        MsgBoxStyle.Information, "TraceDrawer")
                End If
            Next
        End If
    End Sub

End Class
