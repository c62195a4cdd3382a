Imports System.Xml.Serialization
Imports ZedGraph
Imports System.ComponentModel
Imports InteractionMapExport

Partial Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

#Region "IMainGUI"

    ''' <summary>
    ''' Adds the contence of the specified list to the run collection
    ''' </summary>
    ''' <param name="list"></param>
    ''' <remarks></remarks>
    Private Sub AddRunListToCollection(ByVal list As ArrayList)
        ' Each entry is cast to Run as it is read, and Nothing entries are skipped. One undo point
        ' is recorded per run, named by appending the run's DisplayName to UNDO_ADD_RUN, so every
        ' run added from the list can be undone separately.
        Dim run As Run
        Dim runError As RunCollectionException
        Dim ex As Exception

        'Add all curvs in the list
        For Each run In list
            ' Nothing entries are skipped entirely, so the GUI reset below runs only once for each
            ' real run.
            If run IsNot Nothing Then
                Try
                    'The run must be added to the run collection before the data interval is set.
                    'This will change the interval for all runs in the run collection and will not work
                    'if the run was not added before the data interval was set.
                    AddUndo(UNDO_ADD_RUN + run.DisplayName)
                    ' The undo point is recorded before AddRun, so the snapshot holds the
                    ' collection without this run. Each Catch removes that point again when the
                    ' add or the GUI update fails, so a failed add leaves no undo step behind.
                    _runCollection.AddRun(run)
                    _runCollection.SetCurrentRun = run
                    UpdateGUIForCurrentRunChange()
                    PopulateMiniatures(False)
                Catch runError
                    ' A RunCollectionException is reported to the user as a duplicate name. Other
                    ' exceptions go to OnException. In both cases the loop carries on with the
                    ' next run in the list.
                    RemoveLastUndoPoint()
                    MsgBox("The name already exists. Please rename the run.", MsgBoxStyle.Information, "TraceDrawer")
                Catch ex
                    RemoveLastUndoPoint()
                    OnException(ex)
                End Try

                ' These run after both success and failure, so the layout and the overview are
                ' rebuilt even when the run was rejected.
                ResetGUI()
                PopulateOverview()
            End If
        Next

    End Sub
    ''' <summary>
    ''' Opens the files with the filename
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <remarks></remarks>
    Private Function OpenData(ByVal filename As String) As ArrayList
        'Get all runs that are linked to the filename
        OpenData = _applicationFormats.OpenFile(Me, filename, _preferences.MaximizedOpenDialog)
        ' The list comes back from _applicationFormats.OpenFile unchanged. Activate then gives
        ' focus back to this form once the open dialog has closed.
        Activate()
    End Function

    ''' <summary>
    ''' Updates the cursor feedback controls with the current cursor X-values
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateCursorPositions()
        'Update cursor textbox positions if the cursors have not been edited
        If _cursor1.IsVisible Then
            ' An empty feedback text marks a cursor the user has not positioned. Only such cursors
            ' are moved to the default third positions. Cursors with typed values keep their X, so
            ' a zoom does not undo the user's placement.
            If _cursor1FeedbackControl.Text = "" Then
                _cursor1.Location.X = GetChartThirdXValue()
                ' The name label shares the cursor's X so the caption moves with its line. Each
                ' cursor is updated on its own, which is why only that cursor's flag is passed.
                _cursor1Name.Location.X = _cursor1.Location.X
                UpdateCursorFeedbackControls(True, False)
            End If
        End If

        ' Same rule for the second cursor, placed at two thirds of the visible X range.
        If _cursor2.IsVisible Then
            If _cursor2FeedbackControl.Text = "" Then
                _cursor2.Location.X = GetChartTwoThirdXValue()
                _cursor2Name.Location.X = _cursor2.Location.X
                UpdateCursorFeedbackControls(False, True)
            End If
        End If

        ' A single refresh redraws whatever was moved above.
        _chart.Refresh()
    End Sub

#End Region

#Region "ZedGraph cursors"
    ''' <summary>
    ''' Sets if the cursors are made visible or not.
    ''' </summary>
    ''' <param name="visible">If true the cursors will be visible and vice versa.</param>
    ''' <remarks></remarks>
    Private Sub ShowCursors(ByVal visible As Boolean, Optional ByVal defaultPosition As Boolean = False)
        ' The IndexOf check stops a cursor and its label from being added to GraphObjList twice. A
        ' cursor already on the chart keeps its position unless defaultPosition is set.
        If visible = True Then
            ' A cursor and its name label are always added and removed as a pair, so the cursor's
            ' presence in the list also stands for its label.
            If _chart.GraphPane.GraphObjList.IndexOf(_cursor1) = -1 Then
                _cursor1.IsVisible = True
                _chart.GraphPane.GraphObjList.Add(_cursor1)

                _cursor1Name.IsVisible = True
                _chart.GraphPane.GraphObjList.Add(_cursor1Name)
            End If

            If _chart.GraphPane.GraphObjList.IndexOf(_cursor2) = -1 Then
                _cursor2.IsVisible = True
                _chart.GraphPane.GraphObjList.Add(_cursor2)

                _cursor2Name.IsVisible = True
                _chart.GraphPane.GraphObjList.Add(_cursor2Name)
            End If

            ' For example, with an X axis from 0 to 30, cursor 1 goes to 10 and cursor 2 to 20,
            ' and both feedback textboxes are rewritten in the preferred number format.
            If defaultPosition = True Then
                'Set cursor 1 position
                _cursor1.Location.X = GetChartThirdXValue()
                _cursor1Name.Location.X = _cursor1.Location.X

                'Set cursor 2 position
                _cursor2.Location.X = GetChartTwoThirdXValue()
                _cursor2Name.Location.X = _cursor2.Location.X

                'Set also the feedback controls
                UpdateCursorFeedbackControls(True, True)
            End If
        Else
            ' Hiding removes the objects from the pane and also clears IsVisible, so a later show
            ' re-adds them as fresh list entries.
            If _chart.GraphPane.GraphObjList.IndexOf(_cursor1) <> -1 Then
                _chart.GraphPane.GraphObjList.Remove(_cursor1)
                _chart.GraphPane.GraphObjList.Remove(_cursor1Name)
                _cursor1.IsVisible = False
                _cursor1Name.IsVisible = False
            End If

            If _chart.GraphPane.GraphObjList.IndexOf(_cursor2) <> -1 Then
                _chart.GraphPane.GraphObjList.Remove(_cursor2)
                _chart.GraphPane.GraphObjList.Remove(_cursor2Name)
                _cursor2.IsVisible = False
                _cursor2Name.IsVisible = False
            End If
        End If

        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Shows the cursors or not, based on the arguments.
    ''' </summary>
    ''' <param name="firstVisible"></param>
    ''' <param name="firstXPosition"></param>
    ''' <param name="firstName"></param>
    ''' <param name="secondVisible"></param>
    ''' <param name="secondXPosition"></param>
    ''' <param name="secondName"></param>
    ''' <remarks></remarks>
    Private Sub ShowCursors(ByVal firstVisible As Boolean, ByVal firstXPosition As Double, ByVal firstName As String, _
                            ByVal secondVisible As Boolean, ByVal secondXPosition As Double, ByVal secondName As String, _
                            Optional ByVal defaultPosition As Boolean = False)
        ' This overload sets position and caption whenever a cursor is shown, even if it is
        ' already on the chart. It only touches GraphObjList when the cursor's membership has to
        ' change.
        If firstVisible Then
            _cursor1.IsVisible = True
            _cursor1.Location.X = firstXPosition
            _cursor1Name.IsVisible = True
            _cursor1Name.Text = firstName
            _cursor1Name.Location.X = firstXPosition

            If _chart.GraphPane.GraphObjList.IndexOf(_cursor1) = -1 Then
                _chart.GraphPane.GraphObjList.Add(_cursor1)
                _chart.GraphPane.GraphObjList.Add(_cursor1Name)
            End If
        Else
            ' IsVisible is cleared before the removal, so a hidden cursor is also flagged
            ' invisible when it was not in the list.
            _cursor1.IsVisible = False
            _cursor1Name.IsVisible = False

            If _chart.GraphPane.GraphObjList.IndexOf(_cursor1) <> -1 Then
                _chart.GraphPane.GraphObjList.Remove(_cursor1)
                _chart.GraphPane.GraphObjList.Remove(_cursor1Name)
            End If
        End If

        If secondVisible Then
            _cursor2.IsVisible = True
            _cursor2.Location.X = secondXPosition
            _cursor2Name.IsVisible = True
            _cursor2Name.Text = secondName
            _cursor2Name.Location.X = secondXPosition

            If _chart.GraphPane.GraphObjList.IndexOf(_cursor2) = -1 Then
                _chart.GraphPane.GraphObjList.Add(_cursor2)
                _chart.GraphPane.GraphObjList.Add(_cursor2Name)
            End If
        Else
            _cursor2.IsVisible = False
            _cursor2Name.IsVisible = False

            If _chart.GraphPane.GraphObjList.IndexOf(_cursor2) <> -1 Then
                _chart.GraphPane.GraphObjList.Remove(_cursor2)
                _chart.GraphPane.GraphObjList.Remove(_cursor2Name)
            End If
        End If

        ' Default placement overrides the positions passed in and is applied to both cursors,
        ' including one that has just been hidden.
        If defaultPosition Then
            'Set cursor 1 position
            _cursor1.Location.X = GetChartThirdXValue()
            _cursor1Name.Location.X = _cursor1.Location.X

            'Set cursor 2 position
            _cursor2.Location.X = GetChartTwoThirdXValue()
            _cursor2Name.Location.X = _cursor2.Location.X
        End If

        'Set also the feedback controls
        UpdateCursorFeedbackControls(firstVisible, secondVisible)

        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' The function will show the cursors which have the visible parameter set to true.
    ''' It is not possible to remove a cursor by this function, but to show it (true) /
    ''' don't change the visibility (false).
    ''' </summary>
    ''' <param name="visible1">If the first cursor should be visible.</param>
    ''' <param name="feedbackControl1">The feedback control of the first cursor.</param>
    ''' <param name="visible2">If the second cursor should be visible.</param>
    ''' <param name="feedbackControl2">The feedback control of the second cursor.</param>
    ''' <remarks>The number format on the feedback control is also updated here.</remarks>
    Private Sub ShowCursors(ByVal visible1 As Boolean, ByVal feedbackControl1 As Control, ByVal firstName As String, _
                            ByVal visible2 As Boolean, ByVal feedbackControl2 As Control, ByVal secondName As String, _
                            Optional ByVal defaultPosition As Boolean = False)

        ' Positions parse the feedback control text with the current culture. A cursor that is not
        ' shown counts as valid and keeps position zero, so only a visible cursor can force
        ' default placement.
        Dim firstPosition As Double
        Dim secondPosition As Double
        Dim secondPositionValid As Boolean
        Dim firstPositionValid As Boolean

        If visible1 Then
            firstPositionValid = Double.TryParse(feedbackControl1.Text, System.Globalization.NumberStyles.Number, System.Globalization.NumberFormatInfo.CurrentInfo, firstPosition)
        Else
            firstPositionValid = True
        End If

        If visible2 Then
            secondPositionValid = Double.TryParse(feedbackControl2.Text, System.Globalization.NumberStyles.Number, System.Globalization.NumberFormatInfo.CurrentInfo, secondPosition)
        Else
            secondPositionValid = True
        End If

        'Get the default positions if none of the cursor positions are valid.
        'The positions will be adjusted for valid positions later when we know that the cursors will be displayed properly.
        If firstPositionValid AndAlso secondPositionValid Then
            defaultPosition = False
        Else
            defaultPosition = True
        End If

        'Use the default positions if the cursors are on top of each other.
        If visible1 Then
            If visible2 Then
                If firstPosition = secondPosition Then
                    defaultPosition = True
                End If
            End If
        End If

        ' The control becomes the cursor's feedback target, and its text is rewritten from the
        ' cursor's current X before the move. The overload called at the end rewrites it again
        ' once the final position is known.
        If visible1 Then
            _cursor1FeedbackControl = feedbackControl1
            'Update the format and the color of the feedback controls
            _cursor1FeedbackControl.Text = _cursor1.Location.X.ToString(_preferences.NumberFormat)
            _cursor1FeedbackControl.ForeColor = Control.DefaultForeColor
        End If

        If visible2 Then
            _cursor2FeedbackControl = feedbackControl2
            _cursor2FeedbackControl.Text = _cursor2.Location.X.ToString(_preferences.NumberFormat)
            _cursor2FeedbackControl.ForeColor = Control.DefaultForeColor
        End If

        ' firstPosition and secondPosition are the parsed values, or zero when parsing failed. In
        ' that case defaultPosition is True, so the zeros are replaced.
        ShowCursors(visible1, firstPosition, firstName, visible2, secondPosition, secondName, defaultPosition)
    End Sub

    ''' <summary>
    ''' Updates the feedback controls based on the status of the cursors.
    ''' </summary>
    ''' <param name="cursor1"></param>
    ''' <param name="cursor2"></param>
    ''' <remarks></remarks>
    Private Sub UpdateCursorFeedbackControls(ByVal cursor1 As Boolean, ByVal cursor2 As Boolean)
        ' The flag is True only while the textbox texts below are rewritten by code, and False
        ' again before returning.
        _cursorsSetByCode = True

        'Update the feedback textboxes, GUI does not accept cursors on top of each other
        If cursor1 AndAlso _cursor1FeedbackControl IsNot Nothing Then
            ' The text is rebuilt from the cursor's X in the preferred number format, so whatever
            ' the user typed is normalized to that format.
            _cursor1FeedbackControl.Text = _cursor1.Location.X.ToString(_preferences.NumberFormat)
            'Also change the color back, visible to show that the values have been accepted
            _cursor1FeedbackControl.ForeColor = Control.DefaultForeColor
            ' Refresh repaints the textbox at once instead of waiting for the next paint cycle.
            _cursor1FeedbackControl.Refresh()
        End If
        If cursor2 AndAlso _cursor2FeedbackControl IsNot Nothing Then
            _cursor2FeedbackControl.Text = _cursor2.Location.X.ToString(_preferences.NumberFormat)
            'Also change the color back, visible to show that the values have been accepted
            _cursor2FeedbackControl.ForeColor = Control.DefaultForeColor
            _cursor2FeedbackControl.Refresh()
        End If

        _cursorsSetByCode = False
    End Sub

    ''' <summary>
    ''' Shows/hides the cursors based on the current view.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetCursorControl()
        ' The visible tab picks the cursor set. On the modification and scaling tabs the active
        ' tool decides further. Every other tab hides both cursors through the first ShowCursors
        ' overload with defaultPosition False.
        If _toolsTabControl.SelectedTab Is _curveIntervalsTab Then
            'The curve interval width is checked at the point of setting the cursors
            _intervalWidthConstant = _intervalWidthCheckBox.Checked
            ShowCursors(True, _intervalStartTextBox, "Start", True, _intervalEndTextBox, "End")
        ElseIf _toolsTabControl.SelectedTab Is _modificationTab OrElse _toolsTabControl.SelectedTab Is _scalingTab Then
            _intervalWidthConstant = False

            'Hide the cursors if not within a modification tool
            Select Case _activeTool
                ' Tools that mark an X range use both cursors with Start/End captions. Tools that
                ' need no X position hide both.
                Case Tool.CurveExtents
                    ShowCursors(True, _curveExtentStartTextbox, "Start", True, _curveExtentEndTextbox, "End")
                Case Tool.CurveScale
                    ShowCursors(False, False)
                Case Tool.CurveStartPoint
                    ShowCursors(False, False)
                Case Tool.NormalizeCurves
                    'Make cursors invisible if zero or 100% are not visible
                    ShowCursors(_normalizeZeroCheckBox.Checked, _normalizeMinTextBox, "0%", True, _normalizeMaxTextBox, "100%")
                Case Tool.CurveSplit
                    ' Passing Nothing for the second control is accepted because, with visible2
                    ' False, that control is never read or stored.
                    ShowCursors(True, _curveSplitXvalueTextbox, "Split", False, Nothing, "")
                Case Tool.CurveConcat
                    ShowCursors(False, False)
                Case Tool.CurveSubtraction
                    ShowCursors(False, False)
                Case Tool.CurveOffset
                    'Make cursors visible if zero is not visible
                    ShowCursors(Not _offsetYzeroCheckBox.Checked, _offsetYzeroTextbox, "Set Y=0", False, Nothing, "")
                Case Tool.DataReduction
                    ShowCursors(False, False)
                Case Tool.Derivative
                    ShowCursors(False, False)
                Case Tool.CutSpikes
                    ShowCursors(True, _cutSpikesStartTextBox, "Cut start", True, _cutSpikesEndTextBox, "Cut end")
                Case Tool.None
                    ShowCursors(False, False)
                Case Else
                    ' A Tool value missing from this Select throws, so a new tool must get its own
                    ' Case here.
                    Throw New Exception("Unknown active tool.")
            End Select
        ElseIf _toolsTabControl.SelectedTab Is _appearanceTab Then
            ShowCursors(False, False)
        Else
            ShowCursors(False, False)
        End If
    End Sub

    ''' <summary>
    ''' Gets a new x value for the chart, at approximately one third of the width
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>The new position is taken from the current minimum and maximum and locates it at one third of the width from the mimimum value.</remarks>
    Private Function GetChartThirdXValue() As Double
        ' The value is one third of the axis span added to Scale.Min. For example, Min 2 and Max 8
        ' give 2 + 6/3 = 4.
        Return _chart.GraphPane.XAxis.Scale.Min + (_chart.GraphPane.XAxis.Scale.Max - _chart.GraphPane.XAxis.Scale.Min) / 3
    End Function

    ''' <summary>
    ''' Gets a new x value for the chart, at approximately two thirds of the width
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>The new position is taken from the current minimum and maximum and locates it at two thirds of the width from the mimimum value.</remarks>
    Private Function GetChartTwoThirdXValue() As Double
        ' For example, Min 2 and Max 8 give 2 + 6*2/3 = 6.
        Return _chart.GraphPane.XAxis.Scale.Min + (_chart.GraphPane.XAxis.Scale.Max - _chart.GraphPane.XAxis.Scale.Min) * 2 / 3
    End Function

    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        ' Both values use the preferred number format, so the label reads like the feedback
        ' textboxes.
        _coordsLabel.Text = String.Format("({0},{1})", xCoord.ToString(_preferences.NumberFormat), yCoord.ToString(_preferences.NumberFormat))
    End Sub

    Private Sub UpdateCoords(ByVal xBase As Double, ByVal yBase As Double, _
                             ByVal relativeX As Double, ByVal relativeY As Double)
        ' The two-point form shows a base point followed by a relative pair, separated by " : ".
        _coordsLabel.Text = String.Format("({0},{1}) : ({2},{3})", _
                                          xBase.ToString(_preferences.NumberFormat), yBase.ToString(_preferences.NumberFormat), _
                                          relativeX.ToString(_preferences.NumberFormat), relativeY.ToString(_preferences.NumberFormat))
    End Sub

    Private Sub ShowRunPropertiesDialog(ByVal run As Run, ByVal editable As Boolean)
        ' The dialog is created before the Nothing check. A Nothing run returns without showing
        ' it.
        Dim dialog As New RunPropertyForm

        Using dialog
            If run Is Nothing Then
                Return
            End If

            If dialog.ShowDialog(Me, run, editable) = DialogResult.OK Then
                ' The curve list, miniature, properties, chart and interval controls are rebuilt only
                ' when the dialog could change the run and was closed with OK.
                If editable Then
                    PopulateCurvesCheckFlowPanel()

                    'Update the following controls, which are visible for all runs
                    UpdateMiniChartData(_runCollection.CurrentRun)
                    UpdateRunPropertiesControls()
                    UpdateChart(True)
                    PopulateCurveIntervalControls()
                End If
            End If
        End Using
    End Sub

    Private Sub PrintProject()
        ' Any exception from building or showing the report goes to OnException instead of
        ' escaping.
        Try
            Dim dialog As ReportForm = New ReportForm(_runCollection.CurrentRun, _chart)
            Using dialog
                dialog.ShowDialog(Me)
            End Using
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Zoom from the start of all runs to the end of all runs and empty the zoom stack
    ''' </summary>
    ''' <remarks>
    ''' The zoom stack will not be cleared if keepZoomStack is true
    ''' </remarks>
    Private Sub ZoomToExtents(ByVal keepZoomStack As Boolean)
        Dim i As Integer
        Dim zoomStack As ZedGraph.ZoomStateStack = Nothing

        ' The current view is pushed and the whole stack is cloned before Clear. Otherwise back
        ' navigation would lose every earlier zoom.
        If keepZoomStack Then
            'To let the current zoom state be possible to get when pressing back
            _chart.GraphPane.ZoomStack.Push(_chart.GraphPane, ZedGraph.ZoomState.StateType.Zoom)
            zoomStack = _chart.GraphPane.ZoomStack.Clone
        End If
        _chart.GraphPane.ZoomStack.Clear()
        ' The stack is cleared before autoscaling, so the extents view is computed without earlier
        ' zoom states.
        UpdateChartAxises()

        'Autoscale everything
        _chart.AxisChange()

        If keepZoomStack Then
            ' ZoomStateStack is a list with the newest state last, so re-pushing from index 0
            ' upward restores the original order.
            For i = 0 To zoomStack.Count - 1
                _chart.GraphPane.ZoomStack.Push(zoomStack(i))
            Next

            'Removes the last pushed zoomstate
            _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
        End If

        'Redraw the chart area since the graph extents will differ
        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Checks if the flow panels require the left panel to be resized.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResizeLeftPanel()
        Dim neededWidth As Integer
        Dim scrollBarVisible As Boolean

        ' The width starts from the miniature width plus a fixed margin and is raised to the
        ' splitter's MinSize when smaller.
        neededWidth = _preferences.MiniatureWidth + 28

        If neededWidth < _leftPanelSplitter.MinSize Then
            neededWidth = _leftPanelSplitter.MinSize
        End If

        ' A panel needs a scrollbar when its miniatures, stacked at MiniatureHeight each, exceed
        ' its height. For example, 6 controls at height 80 need 480 pixels, and a 400-pixel panel
        ' then adds one scrollbar width.
        If _overlayFlowpanel.Controls.Count * _preferences.MiniatureHeight > _overlayFlowpanel.Height Then
            neededWidth += SystemInformation.VerticalScrollBarWidth
            scrollBarVisible = True
        End If

        If _evaluationFlowPanel.Controls.Count * _preferences.MiniatureHeight > _evaluationFlowPanel.Height Then
            neededWidth += SystemInformation.VerticalScrollBarWidth
            scrollBarVisible = True
        End If

        ' The run panel's scrollbar is added only when neither the overlay nor the evaluation
        ' panel needed one, so at most one width is added through this check.
        If Not scrollBarVisible AndAlso _runFlowpanel.Controls.Count * _preferences.MiniatureHeight > _runFlowpanel.Height Then
            neededWidth += SystemInformation.VerticalScrollBarWidth
        End If

        If _leftPanel.Width < neededWidth Then
            ' Me.Width - (Me.Width - ClientSize.Width) is the client width. The panel only grows
            ' if the splitter and its MinExtra still fit beside it, and then the method stops.
            If neededWidth < Me.Width - (Me.Width - Me.ClientSize.Width) - _leftPanelSplitter.Width - _leftPanelSplitter.MinExtra Then
                _leftPanel.Width = neededWidth
                Exit Sub
            End If
        End If

        ' Otherwise, when too little room is left beside the panel, it is shrunk so that exactly
        ' MinExtra plus the splitter remain.
        If Me.Width - _leftPanel.Width < _leftPanelSplitter.MinExtra Then
            _leftPanel.Width = Me.Width - (Me.Width - Me.ClientSize.Width) - _leftPanelSplitter.Width - _leftPanelSplitter.MinExtra
        End If
    End Sub

    ''' <summary>
    ''' Finds the x value in time for the curve that is nearest current mouse posisition.
    ''' </summary>
    ''' <param name="currentMouseX">The current mouse posistion in time.</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Nearest means that the difference between the found point and the current mouse position
    ''' will be as small as possible.
    ''' </remarks>
    Private Function FindNearestSelectedCurveXValue(ByVal currentMouseX As Double) As Double
        ' Only visible selected curves from GetCurvesToOperateOn are searched. With none, the loop
        ' never runs and the default Double value, zero, is returned.
        Dim curve As Curve
        Dim nearestX As Double
        Dim tempNearestX As Double = Double.MinValue
        Dim yValue As Double
        Dim nearestFound As Boolean = False

        For Each curve In GetCurvesToOperateOn()

            ' Each curve reports its nearest point to the mouse X in tempNearestX. The first
            ' candidate is taken; a later one replaces nearestX only when its absolute distance to
            ' the mouse X is smaller.
            curve.GetNearestPoint(currentMouseX, tempNearestX, yValue)
            If Not nearestFound OrElse Math.Abs(currentMouseX - tempNearestX) < Math.Abs(currentMouseX - nearestX) Then
                nearestX = tempNearestX
                nearestFound = True
            End If

        Next

        Return nearestX
    End Function

    ''' <summary>
    ''' Recalculates all X-value related properties since the base unit for the run is changed.
    ''' </summary>
    ''' <param name="oldUnit">The old unit scale.</param>
    ''' <param name="newUnit">The new unit scale.</param>
    ''' <remarks></remarks>
    Private Sub RecalculateXAxisProperties(ByVal oldUnit As Run.XAxisUnits, ByVal newUnit As Run.XAxisUnits)
        ' The factor is the old unit's scale value divided by the new one's. For example, scale
        ' values of 1 and 1000 give 0.001, so a textbox value of 2500 becomes 2.5.
        Dim scale As Double = Run.GetXUnitScaleValue(oldUnit) / Run.GetXUnitScaleValue(newUnit)

        'Scale the contence of all textboxes
        ScaleTextboxValue(_intervalStartTextBox, scale)
        ScaleTextboxValue(_intervalEndTextBox, scale)
        ScaleTextboxValue(_curveExtentStartTextbox, scale)
        ScaleTextboxValue(_curveExtentEndTextbox, scale)
        ScaleTextboxValue(_normalizeMinTextBox, scale)
        ScaleTextboxValue(_normalizeMaxTextBox, scale)
        ScaleTextboxValue(_curveSplitXvalueTextbox, scale)
        ScaleTextboxValue(_offsetYzeroTextbox, scale)
        ScaleTextboxValue(_cutSpikesStartTextBox, scale)
        ScaleTextboxValue(_cutSpikesEndTextBox, scale)

        ' The cursors and their name labels are multiplied by the same factor, so they stay over
        ' the same data points in the new unit.
        _cursor1.Location.X = _cursor1.Location.X * scale
        _cursor1Name.Location.X = _cursor1Name.Location.X * scale
        _cursor2.Location.X = _cursor2.Location.X * scale
        _cursor2Name.Location.X = _cursor2Name.Location.X * scale
        _chart.Refresh()

        'Scale the max and min values for the X axis
        _runCollection.CurrentRun.AxisInfo.XAxisInfo.AxisMax = _runCollection.CurrentRun.AxisInfo.XAxisInfo.AxisMax * scale
        _runCollection.CurrentRun.AxisInfo.XAxisInfo.AxisMin = _runCollection.CurrentRun.AxisInfo.XAxisInfo.AxisMin * scale
    End Sub

    Private Sub ScaleTextboxValue(ByVal textbox As TextBox, ByVal scale As Double)
        Dim textValue As Double

        'Scale the contence of the textbox if the value can be parsed
        If Double.TryParse(textbox.Text, System.Globalization.NumberStyles.Number, System.Globalization.NumberFormatInfo.CurrentInfo, textValue) Then
            ' The flag brackets only the text assignment, in the same way as in
            ' UpdateCursorFeedbackControls.
            _cursorsSetByCode = True
            textbox.Text = (textValue * scale).ToString(_preferences.NumberFormat)
            _cursorsSetByCode = False
        End If
    End Sub
#End Region

#Region "Undo/Redo"
    Private Sub Undo()
        Dim oldUnit As Run.XAxisUnits
        ' The state id is read before Undo runs, because afterwards the next undo id refers to a
        ' different step. Only time-scale steps need the coordinates rescaled.
        Dim rescaleCoordinates As Boolean = _runCollection.NextUndoStateId.StartsWith(UNDO_TIME_SCALE)

        If rescaleCoordinates Then
            ' The unit is captured before the undo, because afterwards CurrentRun reports the
            ' restored unit, and the rescale factor needs both.
            oldUnit = _runCollection.CurrentRun.XAxisUnit
        End If
        _runCollection.Undo()

        ' Initialize runs before the rescale, and RecalculateXAxisProperties then converts
        ' textboxes and cursors from the old unit to the restored one.
        Initialize(True)

        'The undo buffer will hold a lot of undeleted data and can therefore be uncontrollable even after the Initialize function.
        GC.Collect()

        If rescaleCoordinates Then
            RecalculateXAxisProperties(oldUnit, _runCollection.CurrentRun.XAxisUnit)
        End If
    End Sub

    Private Sub Redo()
        Dim oldUnit As Run.XAxisUnits
        ' This mirrors Undo: the redo id and the old unit are read before the collection changes.
        Dim rescaleCoordinates As Boolean = _runCollection.NextRedoStateId.StartsWith(UNDO_TIME_SCALE)

        If rescaleCoordinates Then
            oldUnit = _runCollection.CurrentRun.XAxisUnit
        End If
        _runCollection.Redo()

        Initialize(True)

        'The undo buffer will hold a lot of undeleted data and can therefore be uncontrollable even after the Initialize function.
        GC.Collect()

        If rescaleCoordinates Then
            RecalculateXAxisProperties(oldUnit, _runCollection.CurrentRun.XAxisUnit)
        End If
    End Sub
#End Region

#Region "Evaluation item"
    Private Sub CheckChartAndLegendVisibility()
        Dim visible As Boolean = False

        ' The check only makes sense for a shown form that is not being closed with a
        ' DialogResult.
        If Not Me.Visible Then
            Exit Sub
        End If

        If DialogResult <> DialogResult.None Then
            Exit Sub
        End If

        ' The chart is refreshed first so that the pane, chart and legend rectangles reflect the
        ' current layout.
        _chart.Refresh()

        'Check if the graph pane is completely visible
        If _chart.GraphPane.Rect.Contains(_chart.GraphPane.Chart.Rect) Then
            visible = True
        End If

        If _chart.GraphPane.Chart.Rect.Height <= 0 OrElse
            _chart.GraphPane.Chart.Rect.Width <= 0 Then
            visible = False
        End If

        'Check if the legend is visible
        If Not _chart.GraphPane.Rect.Contains(_chart.GraphPane.Legend.Rect) Then
            visible = False
        End If

        If Not visible Then
            'The graph size is too small to contain both the graph and the legend
            MsgBox("The graph size is too small to contain both the curves and the legend." & _
                    vbLf & "Resize the graph, reposition or hide the legend.", MsgBoxStyle.Information, "TraceDrawer")
        End If
    End Sub

    ''' <summary>
    ''' Creates a new evaluation item and adds the selected baseData
    ''' </summary>
    ''' <param name="evalToolName">The name of the new evaluation tool thats shall be created</param>
    ''' <param name="baseData">The data that going to be evaluated with the new item</param>
    ''' <remarks></remarks>
    Private Sub CreateAndOpenEvaluationItem(ByVal evalToolName As String, ByVal baseData As Run)
        Dim newItem As IEvaluationTool
        Dim newOverlay As Overlay

        Try
            newItem = _applicationEvalTools.CreateEvaluationToolByName(evalToolName)
            ' The assignment converts the tool to Overlay, and the base run is added to it before
            ' it joins the collection. The display name is made unique within the collection, for
            ' example from the tool name and "Run1" to "<tool>: Run1".
            newOverlay = newItem
            newOverlay.DisplayName = _runCollection.GetUniqueDisplayname(newItem.Name & ": " & baseData.DisplayName)
            newOverlay.AddRun(baseData, False)
            ' The undo point is taken just before AddRun, so undoing it removes the new overlay.
            AddUndo("Add new evaluation item " & newItem.Name)
            _runCollection.AddRun(newOverlay)
            _runCollection.SetCurrentRun = newOverlay
            UpdateGUIForCurrentRunChange()
            PopulateMiniatures(False)
            ResetGUI()
            PopulateOverview()
            UpdateMainMenu()
        Catch ex As Exception
            ' Any failure in creation or GUI updates is reported through OnException.
            OnException(ex)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Called when the user asks to add a new evaluation item
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddEvaluationItem()
        Dim dialog As New AddEvaluationForm
        Dim evalToolName As String = Nothing
        Dim baseDataName As String = Nothing
        Dim selectedBaseData As Run

        ' The dialog returns the chosen tool and base data names through its arguments. They stay
        ' Nothing unless it sets them.
        Using dialog
            If dialog.ShowDialog(Me, evalToolName, baseDataName) = DialogResult.OK Then
                ' The base run is looked up by name in the collection. A Nothing result aborts with a
                ' message instead of creating an item.
                selectedBaseData = _runCollection(baseDataName)

                If selectedBaseData Is Nothing Then
                    MsgBox("Unable to find the selected base data, please try again.", MsgBoxStyle.Exclamation, "TraceDrawer")
                    Exit Sub
                End If

                CreateAndOpenEvaluationItem(evalToolName, selectedBaseData)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Enable or disable everything except data view, depending if a tool are created or not.
    ''' </summary>
    ''' <remarks>
    ''' The run property tab is enabled all the time. The other tabs are enabled/disabled
    ''' depending if an eavluation tool are in use or not.
    ''' If a non evaluation item is selected, the tool panels are also minimized.
    ''' </remarks>
    Private Sub FinalizeGUIForEvaluationItem()
        Dim enabled As Boolean = True

        ' Tabs are disabled when there is no current run, or when the current run is an evaluation
        ' tool whose Finalized is True. Any other run leaves them enabled.
        If _runCollection.CurrentRun Is Nothing Then
            'If this happends we have probably removed the last run
            enabled = False
        Else
            If TypeOf _runCollection.CurrentRun Is IEvaluationTool Then
                If DirectCast(_runCollection.CurrentRun, IEvaluationTool).Finalized Then
                    enabled = False
                End If
            End If
        End If

        ' Tool panels are minimized only in the disabled case, before the tabs are switched off.
        If Not enabled Then
            MinimizeAllToolPanels()
        End If

        _modificationTab.Enabled = enabled
        _scalingTab.Enabled = enabled
    End Sub
#End Region

#Region "Modification tools"
    ''' <summary>
    ''' Returns a list of the visible curves that are selected
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCurvesToOperateOn() As ArrayList
        Dim curve As Curve
        Dim curveList As New ArrayList

        ' Selected curves that are hidden are left out, so tools act only on curves that can be
        ' seen.
        For Each curve In _selectedCurves.Values
            If curve.Visible Then
                curveList.Add(curve)
            End If
        Next

        Return curveList
    End Function

    ''' <summary>
    ''' Removes the selected curves from both the run and the chart.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RemoveSelectedCurves()
        Dim curveCheckbox As CurveCheckBox
        Dim curve As Curve
        Dim removedCurves As New ArrayList
        Dim interval As CurveEvent
        Dim curveVisibilityChanged As Boolean = False

        ' The undo point is taken before anything is removed, so one undo restores all curves
        ' removed in this call.
        AddUndo(UNDO_REMOVE_CURVE)
        For Each curve In _selectedCurves.Values
            If curve.Visible Then
                curveVisibilityChanged = True
            End If

            'Remove curve from chart
            _chart.GraphPane.CurveList.Remove(curve.ZedGraphCurve)
            'REmove all intervals from the chart
            For Each interval In curve.CurveIntervals
                If interval.ZedgraphItem IsNot Nothing Then
                    If _chart.GraphPane.CurveList.IndexOf(interval.ZedgraphItem) <> -1 Then
                        _chart.GraphPane.CurveList.Remove(interval.ZedgraphItem)
                    End If
                End If
                If interval.ZedgraphItemName IsNot Nothing Then
                    If _chart.GraphPane.GraphObjList.IndexOf(interval.ZedgraphItemName) <> -1 Then
                        _chart.GraphPane.GraphObjList.Remove(interval.ZedgraphItemName)
                    End If
                End If
            Next
            'Remove all events from the chart
            For Each interval In curve.CurveEvents
                If interval.ZedgraphItem IsNot Nothing Then
                    If _chart.GraphPane.CurveList.IndexOf(interval.ZedgraphItem) <> -1 Then
                        _chart.GraphPane.CurveList.Remove(interval.ZedgraphItem)
                    End If
                End If
                If interval.ZedgraphItemName IsNot Nothing Then
                    If _chart.GraphPane.GraphObjList.IndexOf(interval.ZedgraphItemName) <> -1 Then
                        _chart.GraphPane.GraphObjList.Remove(interval.ZedgraphItemName)
                    End If
                End If
            Next
            'Remove curve from run
            removedCurves.Add(curve)
            'Remove curve checkbox
            curveCheckbox = _curveChecks(curve.Name)
            RemoveCheckbox(curveCheckbox)
        Next

        'Remove curve from run
        _runCollection.CurrentRun.RemoveCurves(removedCurves)

        'Remove all selections
        _selectedCurves = New Hashtable
        'Raise the curve visibility event so the selected curves are updated
        RaiseEvent CurveVisibilityChanged(_runCollection.CurrentRun)
    End Sub

    Private Sub SetCurrentAcceptButton(ByVal button As Button)
        ' Passing Nothing leaves the form without an accept button, so Enter no longer triggers
        ' any button.
        If button Is Nothing Then
            Me.AcceptButton = Nothing
        Else
            Me.AcceptButton = button
        End If
    End Sub
#End Region

End Class
