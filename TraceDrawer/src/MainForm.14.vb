Imports System
Imports System.Math
Imports System.IO
Imports System.ComponentModel.Design.Serialization

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Drawing.Imaging

Imports System.Windows.Forms.Form
Imports System.Windows.Forms
Imports System.Windows.Forms.FileDialog

Imports System.Xml.Serialization


Imports ZedGraph

Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI


#Region " Methods "

    Private Sub RemoveSelectedRuns()
        Dim isFirst As Boolean
        Dim miniChart As MiniatureChart
        Dim panel As CollapsiblePanel = Nothing
        Dim selectedRun As Run
        Dim undoText As String = Nothing
        isFirst = True
        ' Each selected run's miniature is looked up by run ID in _miniatureCollection, then the
        ' run, overlay and evaluation flow panels are checked in that order to find the panel that
        ' holds it and the matching undo label.
        For Each selectedRun In _selectedRuns.Values
            miniChart = CType(_miniatureCollection(selectedRun.ID), MiniatureChart)
            If _runFlowpanel.Controls.Contains(miniChart) Then
                panel = _runCollapsiblePanel
                undoText = UNDO_REMOVE_RUN
            ElseIf _overlayFlowpanel.Controls.Contains(miniChart) Then
                panel = _overlayCollapsiblePanel
                undoText = UNDO_REMOVE_OVERLAY
            ElseIf _evaluationFlowPanel.Controls.Contains(miniChart) Then
                panel = _evaluationCollapsiblePanel
                undoText = UNDO_REMOVE_EVAL_ITEM
            End If
            panel.SuspendLayout()
            ' Only the first pass records undo, so the whole removal is one undo point. Example:
            ' with three runs selected the label is the trimmed undo text plus "s"; with one run
            ' it is the undo text followed by that run's display name.
            If isFirst Then
                isFirst = False
                If _selectedRuns.Count > 1 Then
                    AddUndo(undoText.Trim() & "s")
                Else
                    AddUndo(undoText & miniChart.Run.DisplayName)
                End If
            End If
            ' The run leaves the run collection, the miniature lookup and the panel before its
            ' handlers are detached and the control is disposed, so no collection still refers to
            ' a disposed miniature.
            [Global]._runCollection.Remove(miniChart.Run.ID)
            _miniatureCollection.Remove(miniChart.Run.ID)
            panel.Controls.Remove(miniChart)
            AddMiniChartHandlers(miniChart, False)
            miniChart.Dispose()
            panel.ResumeLayout()
        Next
        ' The selection is replaced with a new empty table because none of its runs exist any
        ' more.
        _selectedRuns = New Hashtable
    End Sub

    ''' <summary>
    ''' Moves the selected runs one place up in the run collection and rebuilds the miniatures to
    ''' show the new order.
    ''' </summary>
    Private Sub _moveUpButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _moveUpButton.Click
        Try
            ' With nothing selected it returns at once; the Finally block still runs
            ' EnableGUI(True) even though EnableGUI(False) was not reached.
            If _selectedRuns.Count = 0 Then
                Return
            End If
            EnableGUI(False)
            [Global]._runCollection.MoveRunsUp(_selectedRuns)
            UpdateMiniatures()
        Catch ex As Exception
            [Global].OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of the move-up handler, moving the selected runs one place down, with the same
    ''' empty-selection and Finally behaviour.
    ''' </summary>
    Private Sub _moveDownButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _moveDownButton.Click
        Try
            If _selectedRuns.Count = 0 Then
                Return
            End If
            EnableGUI(False)
            [Global]._runCollection.MoveRunsDown(_selectedRuns)
            UpdateMiniatures()
        Catch ex As Exception
            [Global].OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether dragged runs may be dropped on the chart. Only a Hashtable whose values are
    ''' all Run objects still present in the run collection is considered; any other payload shows
    ''' no drop effect.
    ''' </summary>
    Private Sub _chart_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles _chart.DragEnter
        Dim isAllowed As Boolean
        Dim dataType As RunCollection.DataType
        Dim draggedRun As Run
        Dim entry As DictionaryEntry
        Dim draggedRuns As Hashtable
        Try
            draggedRuns = CType(e.Data.GetData(GetType(Hashtable)), Hashtable)
            If draggedRuns Is Nothing Then
                e.Effect = DragDropEffects.None
                Return
            End If
            For Each entry In draggedRuns
                If Not TypeOf entry.Value Is Run Then
                    e.Effect = DragDropEffects.None
                    Return
                End If
                If Not [Global]._runCollection.ContainsRun(CType(entry.Value, Run).ID) Then
                    e.Effect = DragDropEffects.None
                    Return
                End If
            Next
            ' The drop is allowed as soon as one dragged run fits the current chart, so a mixed
            ' drag can be accepted even if some of its runs are later rejected in DragDrop.
            For Each draggedRun In draggedRuns.Values
                ' Select Case True takes the first matching case, and every value has already
                ' passed the Run check, so IEvaluationTool and Overlay must be tested before Run
                ' for those items to be classified as such.
                Select Case True
                    Case TypeOf draggedRun Is IEvaluationTool
                        dataType = RunCollection.DataType.Evaluation
                    Case TypeOf draggedRun Is Overlay
                        dataType = RunCollection.DataType.Overlay
                    Case TypeOf draggedRun Is Run
                        dataType = RunCollection.DataType.Run
                End Select
                isAllowed = True
                ' Evaluation items may only go onto an evaluation tool named "Summary"; runs and
                ' overlays may only go onto an Overlay that is not an evaluation tool. Example:
                ' dragging a plain run while a plain Run is current leaves isAllowed False.
                If dataType = RunCollection.DataType.Evaluation Then
                    If Not TypeOf [Global]._runCollection.CurrentRun Is IEvaluationTool Then
                        isAllowed = False
                    End If
                    If TypeOf [Global]._runCollection.CurrentRun Is IEvaluationTool AndAlso Not CType([Global]._runCollection.CurrentRun, IEvaluationTool).Name.Equals("Summary") Then
                        isAllowed = False
                    End If
                Else
                    If TypeOf [Global]._runCollection.CurrentRun Is IEvaluationTool Then
                        isAllowed = False
                    End If
                    If Not TypeOf [Global]._runCollection.CurrentRun Is Overlay Then
                        isAllowed = False
                    End If
                End If
                ' A run can never be dropped onto itself, whatever its type.
                If [Global]._runCollection.CurrentRun.ID.Equals(draggedRun.ID) Then
                    isAllowed = False
                End If
                If isAllowed Then
                    ' Copy is shown only if the drag source allows copying; otherwise the And
                    ' yields None.
                    e.Effect = e.AllowedEffect And DragDropEffects.Copy
                    Return
                End If
            Next
            e.Effect = e.AllowedEffect And DragDropEffects.None
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds each dropped run to the current overlay under a single undo point, collecting per-item
    ''' failures instead of stopping at the first one.
    ''' </summary>
    Private Sub _chart_DragDrop(ByVal sender As Object, ByVal e As DragEventArgs) Handles _chart.DragDrop
        Dim hasFailed As Boolean
        Dim wasEmpty As Boolean
        Dim failedText As String = Nothing
        Dim droppedRun As Run
        Dim droppedRuns As Hashtable
        Dim isAdded As Boolean
        Try
            ' Emptiness is recorded before adding, so the GUI and cursors are reset only when the
            ' first curves arrive on a blank chart.
            If [Global]._runCollection.CurrentRun.Curves.Count < 1 Then
                wasEmpty = True
            End If
            ' The payload is read in the first format the data object reports, with conversion
            ' allowed, and cast to Hashtable.
            droppedRuns = CType(e.Data.GetData(e.Data.GetFormats(True)(0)), Hashtable)
            ' Returning here happens before any undo point exists, so there is nothing to roll
            ' back.
            If droppedRuns Is Nothing Then
                Return
            End If
            AddUndo(UNDO_ADD_RUN_TO_OVERLAY)
            For Each droppedRun In droppedRuns.Values
                ' Each add is wrapped separately so one rejected item does not stop the rest;
                ' failure reasons are appended one per line to failedText.
                Try
                    AddRunToCurrentOverlay(droppedRun)
                    isAdded = True
                Catch ex As SummaryException
                    hasFailed = True
                    Select Case ex.Type
                        Case SummaryException.SummaryExceptionType.EvaluationNotFinalized
                            failedText = failedText & vbLf & droppedRun.DisplayName & " - Only finalized evaluation items are allowed in a summary."
                        Case SummaryException.SummaryExceptionType.EvaluationClassMissmatch
                            failedText = failedText & vbLf & droppedRun.DisplayName & " - Only the same type of evaluation items are allowed in a summary."
                        Case SummaryException.SummaryExceptionType.EvaluationTypeMissmatch
                            failedText = failedText & vbLf & droppedRun.DisplayName & " - Only evaluations using the same parameters, e.g. fit model, are allowed."
                    End Select
                Catch ex As RunException
                    hasFailed = True
                    Select Case ex.Type
                        Case RunException.RunExceptionType.RunExists
                            failedText = failedText & vbLf & droppedRun.DisplayName & " - The item has already been added."
                        Case RunException.RunExceptionType.XAxisUnitUnmatched
                            failedText = failedText & vbLf & droppedRun.DisplayName & " - The X axis unit is unmatched."
                        Case RunException.RunExceptionType.FailedToCloneRun
                            failedText = failedText & vbLf & droppedRun.DisplayName & " - Failed to copy the run."
                        ' Run exception types without a specific message are logged and reported
                        ' as an unknown error.
                        Case Else
                            [Global]._log.ExceptionLog(ex)
                            failedText = failedText & vbLf & droppedRun.DisplayName & " - Unknown error."
                    End Select
                End Try
            Next
            ' The curve list, interval controls and chart are rebuilt once after all adds rather
            ' than per item.
            PopulateCurvesCheckFlowPanel()
            UpdateCurveIntervalControls(True)
            UpdateChart(False)
            If wasEmpty Then
                ResetGUI()
                UpdateCursorPositions()
            End If
            ' If every item failed, the undo point taken before the loop is dropped so undo does
            ' not offer an edit that changed nothing. Example: dropping three runs where one is
            ' already present keeps the undo point and reports one line saying it has already been
            ' added.
            If Not isAdded Then
                [Global]._runCollection.RemoveLastUndoPoint()
            End If
            If hasFailed Then
                MsgBox("Failed to add the following items:" & vbLf & failedText, MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch ex As RunCollectionException
            [Global].OnException(ex)
            ' Any failure outside the per-item handling also discards this drop's undo point.
            [Global]._runCollection.RemoveLastUndoPoint()
        Catch ex As Exception
            [Global].OnException(ex)
            [Global]._runCollection.RemoveLastUndoPoint()
        End Try
    End Sub

    ''' <summary>
    ''' Adds a text box at the last clicked point, or edits the clicked one when _clickedChartText
    ''' is set. The undo point is taken before the dialog and removed again when the dialog is not
    ''' confirmed.
    ''' </summary>
    Private Sub _addTextMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _textBoxAddMenuItem.Click
        Dim chartText As ChartTextBox
        Dim textForm As CreateTextForm
        Dim isEdit As Boolean
        Try
            chartText = Nothing
            textForm = New CreateTextForm
            Dim oldTextObj As TextObj = Nothing
            If _clickedChartText IsNot Nothing Then
                isEdit = True
                chartText = CType(_clickedChartText.Tag, ChartTextBox)
                ' The existing chart text object is fetched from the pane's object list so it can
                ' be removed after the edited text box has been added.
                oldTextObj = CType(_chart.GraphPane.GraphObjList(_chart.GraphPane.GraphObjList.IndexOf(chartText.ZedGraphTextBox)), TextObj)
                AddUndo(UNDO_EDIT_TEXTBOX)
            Else
                AddUndo(UNDO_ADD_TEXTBOX)
            End If
            If textForm.ShowDialog(Me, _clickedPoint, [Global]._runCollection.CurrentRun.ChartFonts, chartText, isEdit) = DialogResult.OK Then
                ' Whatever chartText holds after the dialog is stored in the current run; in edit
                ' mode the old chart object is then removed, and all texts and arrows are redrawn.
                [Global]._runCollection.CurrentRun.AddTextBox(chartText)
                If isEdit Then
                    RemoveChartTextbox(oldTextObj)
                End If
                DrawChartTextArrows()
                _chart.Refresh()
                Return
            End If
            RemoveLastUndoPoint()
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the clicked text box from the current run and from the chart after taking an undo
    ''' point; the ChartTextBox is carried in the clicked object's Tag.
    ''' </summary>
    Private Sub _textBoxRemoveMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _textBoxRemoveMenuItem.Click
        Try
            AddUndo(UNDO_REMOVE_TEXTBOX)
            Dim chartText As ChartTextBox = CType(_clickedChartText.Tag, ChartTextBox)
            [Global]._runCollection.CurrentRun.RemoveTextBox(chartText)
            RemoveChartTextbox(chartText)
            _chart.Refresh()
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds or edits a chart arrow the same way the text handler does: edit mode when _clickedArrow
    ''' is set, undo taken first and rolled back if the dialog is cancelled.
    ''' </summary>
    Private Sub _arrowAddMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _arrowAddMenuItem.Click
        Dim arrow As ChartArrow
        Dim oldArrowObj As ArrowObj
        Dim arrowForm As CreateArrowForm
        Dim isEdit As Boolean
        Dim arrowSize As SizeF
        Try
            arrow = Nothing
            arrowForm = New CreateArrowForm
            oldArrowObj = Nothing
            If _clickedArrow IsNot Nothing Then
                isEdit = True
                arrow = CType(_clickedArrow.Tag, ChartArrow)
                oldArrowObj = CType(_chart.GraphPane.GraphObjList(_chart.GraphPane.GraphObjList.IndexOf(arrow.ZedGraphArrow)), ArrowObj)
                AddUndo(UNDO_EDIT_ARROW)
            Else
                AddUndo(UNDO_ADD_ARROW)
            End If
            ' The default arrow size is a tenth of the visible span on each axis, made positive
            ' with Abs. Example: X from 0 to 50 and Y from -2 to 8 give a size of 5 by 1.
            With _chart.GraphPane
                arrowSize.Width = CSng(Abs((.XAxis.Scale.Max - .XAxis.Scale.Min) * 0.1))
                arrowSize.Height = CSng(Abs((.YAxis.Scale.Max - .YAxis.Scale.Min) * 0.1))
            End With
            If arrowForm.ShowDialog(Me, _clickedPoint, arrowSize, arrow, isEdit) = DialogResult.OK Then
                ' The new arrow is stored before the old chart object is removed in edit mode, and
                ' then all texts and arrows are redrawn.
                [Global]._runCollection.CurrentRun.AddArrow(arrow)
                If isEdit Then
                    RemoveChartArrow(oldArrowObj)
                End If
                DrawChartTextArrows()
                _chart.Refresh()
                Return
            End If
            RemoveLastUndoPoint()
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the clicked arrow, taken from the Tag of the clicked chart object, from the current
    ''' run and the chart after adding an undo point.
    ''' </summary>
    Private Sub _arrowRemoveMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _arrowRemoveMenuItem.Click
        Try
            AddUndo(UNDO_REMOVE_ARROW)
            Dim arrow As ChartArrow = CType(_clickedArrow.Tag, ChartArrow)
            [Global]._runCollection.CurrentRun.RemoveArrow(arrow)
            RemoveChartArrow(arrow)
            _chart.Refresh()
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the context menu's Popup logic on mouse up, so the shared menu items get their enabled
    ''' state and captions for the current curve list.
    ''' </summary>
    Private Sub _curveCheckFlowpanel_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles _curveCheckFlowpanel.MouseUp
        Try
            _curveCheckContextMenu_Popup(_curveCheckFlowpanel, New EventArgs())
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The menu items are cleared and re-added on every popup, so the menu always holds the same
    ''' five entries in the same order.
    ''' </summary>
    Private Sub _curveCheckContextMenu_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles _curveCheckContextMenu.Popup
        Try
            _curveCheckContextMenu.MenuItems.Clear()
            _curveCheckContextMenu.MenuItems.Add(_hideSelectedMenuItem)
            _curveCheckContextMenu.MenuItems.Add(_showSelectedMenuItem)
            _curveCheckContextMenu.MenuItems.Add("-")
            _curveCheckContextMenu.MenuItems.Add(_renameCurveMenuItem)
            _curveCheckContextMenu.MenuItems.Add(_removeSelectedCurveMenuItem)
            ' For evaluation tools renaming is always disabled. Removal needs an unfinalized tool
            ' that allows curve removal, and hiding or showing needs an unfinalized tool. The
            ' early return skips the checkbox-based setup below.
            If TypeOf [Global]._runCollection.CurrentRun Is IEvaluationTool Then
                _renameCurveMenuItem.Enabled = False
                If CType([Global]._runCollection.CurrentRun, IEvaluationTool).Finalized OrElse Not CType([Global]._runCollection.CurrentRun, IEvaluationTool).AllowCurveRemove Then
                    _removeSelectedCurveMenuItem.Enabled = False
                Else
                    _removeSelectedCurveMenuItem.Enabled = True
                End If
                If CType([Global]._runCollection.CurrentRun, IEvaluationTool).Finalized Then
                    _hideSelectedMenuItem.Enabled = False
                    _showSelectedMenuItem.Enabled = False
                Else
                    _hideSelectedMenuItem.Enabled = True
                    _showSelectedMenuItem.Enabled = True
                End If
                Return
            End If
            ' Renaming is possible only when a checkbox was clicked. Its text is the curve name,
            ' so the curve is resolved here and kept in _clickedCheckboxCurve for the rename
            ' handler.
            If _clickedCheckbox Is Nothing Then
                _renameCurveMenuItem.Enabled = False
                _renameCurveMenuItem.Text = "&Rename..."
            Else
                _clickedCheckboxCurve = [Global]._runCollection.CurrentRun.GetCurve(_clickedCheckbox.Text)
                _renameCurveMenuItem.Enabled = True
                _renameCurveMenuItem.Text = "&Rename """ & _clickedCheckbox.Text & """..."
            End If
            _removeSelectedCurveMenuItem.Enabled = True
            _hideSelectedMenuItem.Enabled = True
            _showSelectedMenuItem.Enabled = True
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies settings from the axis dialog. Both scale locks are forced on for a first
    ''' UpdateChartAxises and AxisChange pass, then the run's own lock flags are restored and
    ''' applied in a second pass.
    ''' </summary>
    Private Sub _axisModificationMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _axisModificationMenuItem.Click
        Dim axisForm As New ChartAxisForm
        Dim lockX As Boolean
        Dim lockY As Boolean
        Try
            Dim axisInfo As ChartAxisInfo = [Global]._runCollection.CurrentRun.AxisInfo
            If axisForm.ShowDialog(Me, axisInfo, _chart) = DialogResult.OK Then
                AddUndo(UNDO_AXIS_INFO_CHANGE)
                [Global]._runCollection.CurrentRun.AxisInfo = axisInfo
                lockX = [Global]._runCollection.CurrentRun.AxisInfo.XAxisInfo.LockScale
                lockY = [Global]._runCollection.CurrentRun.AxisInfo.YAxisInfo.LockScale
                [Global]._runCollection.CurrentRun.AxisInfo.XAxisInfo.LockScale = True
                [Global]._runCollection.CurrentRun.AxisInfo.YAxisInfo.LockScale = True
                UpdateChartAxises()
                _chart.AxisChange()
                [Global]._runCollection.CurrentRun.AxisInfo.XAxisInfo.LockScale = lockX
                [Global]._runCollection.CurrentRun.AxisInfo.YAxisInfo.LockScale = lockY
                UpdateChartAxises()
                ' When either axis is locked, the zoom stack is cleared so zooming out cannot
                ' return to a range saved before the new settings.
                If lockX Or lockY Then
                    _chart.GraphPane.ZoomStack.Clear()
                End If
                _chart.Refresh()
                ' The miniature is refreshed too, since it shows the same run.
                UpdateMiniature()
            End If
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the font dialog for the current run's chart fonts; only a confirmed dialog adds an
    ''' undo point and reapplies the fonts to the chart.
    ''' </summary>
    Private Sub _fontModificationMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _fontModificationMenuItem.Click
        Dim fontsForm As ChartFontsForm
        Try
            fontsForm = New ChartFontsForm
            Dim chartFonts As ChartFontInfo = [Global]._runCollection.CurrentRun.ChartFonts
            If fontsForm.ShowDialog(Me, chartFonts) = DialogResult.OK Then
                AddUndo(UNDO_FONT_INFO_CHANGE)
                [Global]._runCollection.CurrentRun.ChartFonts = chartFonts
                UpdateChartFonts()
            End If
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _zoomToExtentsMenuItem.Click
        Try
            ZoomToExtents(False)
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the whole master pane, not only the graph pane, to the clipboard as a metafile.
    ''' </summary>
    Private Sub _copyChartMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _copyChartMenuItem.Click
        Try
            CopyMetafileToClipboard(Me, _chart.MasterPane)
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exports the current run's curves as text columns. The suggested file name is the display
    ''' name plus " export", with each character invalid in file names replaced by "_". Example:
    ''' "A/B" gives "A_B export".
    ''' </summary>
    Private Sub _textExportChartMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _textExportChartMenuItem.Click
        Dim fileName As String
        Dim saveDialog As New SaveFileDialog
        Try
            Dim invalidChar As Char
            EnableGUI(False)
            saveDialog.Title = "Export curves"
            saveDialog.InitialDirectory = [Global]._workingDirectory
            saveDialog.Filter = String.Format("Text (*.txt)|*.txt")
            saveDialog.DefaultExt = "txt"
            fileName = [Global]._runCollection.CurrentRun.DisplayName & " export"
            For Each invalidChar In Path.GetInvalidFileNameChars()
                fileName = fileName.Replace(CStr(invalidChar), "_")
            Next
            saveDialog.FileName = fileName
            If saveDialog.ShowDialog() = DialogResult.OK Then
                ' The chosen folder becomes the working directory, so the next dialog opens there.
                [Global]._workingDirectory = Path.GetDirectoryName(saveDialog.FileName)
                [Global]._runCollection.CurrentRun.ExportFileColumns(saveDialog.FileName)
            End If
        Catch ex As Exception
            [Global].OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Hides every curve currently selected on the chart and unchecks its checkbox. Curves are
    ''' found through the checkbox text, which holds the curve name.
    ''' </summary>
    Private Sub _hideSelectedMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _hideSelectedMenuItem.Click, _hideSelectedChartMenuItem.Click
        Dim curveCheck As CurveCheckBox
        Dim checkCurve As Curve
        Try
            EnableGUI(False)
            _curveCheckFlowpanel.SuspendLayout()
            ' The flag is set for the whole loop and cleared in Finally, so it is reset even when
            ' a curve lookup throws.
            _isUpdatingVisiblityAll = True
            For Each curveCheck In _curveChecks.Values
                checkCurve = [Global]._runCollection.CurrentRun.GetCurve(curveCheck.Text)
                If checkCurve.ZedGraphSelected Then
                    curveCheck.Checked = False
                    checkCurve.Visible = False
                End If
            Next
            ' Listeners are notified once for the run after all changes rather than once per
            ' curve.
            RaiseEvent CurveVisibilityChanged([Global]._runCollection.CurrentRun)
            PopulateCurveIntervalControls()
            _chart.Refresh()
            UpdateMiniChartData([Global]._runCollection.CurrentRun)
        Catch ex As Exception
            [Global].OnException(ex)
        Finally
            _isUpdatingVisiblityAll = False
            _curveCheckFlowpanel.ResumeLayout()
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows every curve selected on the chart and checks its box; the selection flag is set again
    ''' after Visible so shown curves stay selected.
    ''' </summary>
    Private Sub _showSelectedMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _showSelectedMenuItem.Click
        Dim curveCheck As CurveCheckBox
        Dim checkCurve As Curve
        Try
            EnableGUI(False)
            _curveCheckFlowpanel.SuspendLayout()
            _isUpdatingVisiblityAll = True
            For Each curveCheck In _curveChecks.Values
                checkCurve = [Global]._runCollection.CurrentRun.GetCurve(curveCheck.Text)
                If checkCurve.ZedGraphSelected Then
                    curveCheck.Checked = True
                    checkCurve.Visible = True
                    checkCurve.ZedGraphSelected = True
                End If
            Next
            RaiseEvent CurveVisibilityChanged([Global]._runCollection.CurrentRun)
            PopulateCurveIntervalControls()
            _chart.Invalidate()
            UpdateMiniChartData([Global]._runCollection.CurrentRun)
            ' Showing curves can bring back a chart or legend that had been hidden, so their
            ' visibility is rechecked here.
            CheckChartAndLegendVisibility()
        Catch ex As Exception
            [Global].OnException(ex)
        Finally
            _isUpdatingVisiblityAll = False
            _curveCheckFlowpanel.ResumeLayout()
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the curve to rename: the one resolved from a clicked checkbox first, else the clicked
    ''' chart curve's label text. With neither, the user is told and the checkbox panel is rebuilt.
    ''' </summary>
    Private Sub _renameCurveMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _renameCurveMenuItem.Click
        Try
            EnableGUI(False)
            Dim curveName As String
            If _clickedCheckboxCurve IsNot Nothing Then
                curveName = _clickedCheckboxCurve.Name
            ElseIf _clickedChartCurve IsNot Nothing Then
                curveName = _clickedChartCurve.Label.Text
            Else
                MsgBox("Unable to find curve name. Please try again.", MsgBoxStyle.Exclamation, "TraceDrawer")
                _clickedCheckboxCurve = Nothing
                PopulateCurvesCheckFlowPanel()
                Return
            End If
            RenameCurve(curveName)
        Catch ex As Exception
            [Global].OnException(ex)
            RemoveLastUndoPoint()
        Finally
            ' Both clicked references are cleared on every exit path, so a later rename or remove
            ' cannot act on a stale curve.
            _clickedCheckboxCurve = Nothing
            _clickedChartCurve = Nothing
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Renames a curve through the name dialog, which starts with the old name. The undo point is
    ''' added only after the dialog is confirmed.
    ''' </summary>
    Private Sub RenameCurve(ByVal oldName As String)
        Dim curveCheck As CurveCheckBox
        Dim renamedCurve As Curve
        Dim newName As String
        Dim nameForm As New NewNameForm
        newName = oldName
        If nameForm.ShowDialog(Me, [Global]._runCollection.CurrentRun, newName) = DialogResult.OK Then
            AddUndo(UNDO_RENAME_CURVE)
            renamedCurve = [Global]._runCollection.CurrentRun.GetCurve(oldName)
            [Global]._runCollection.CurrentRun.RenameCurve(renamedCurve, newName)
            ' _curveChecks and _selectedCurves are keyed by curve name, so both entries move to
            ' the new key. The checkbox text is updated too because other handlers look curves up
            ' by that text.
            curveCheck = CType(_curveChecks(oldName), CurveCheckBox)
            curveCheck.Text = newName
            _curveChecks.Remove(oldName)
            _curveChecks.Add(newName, curveCheck)
            If renamedCurve.ZedGraphSelected Then
                _selectedCurves.Remove(oldName)
                _selectedCurves.Add(newName, renamedCurve)
            End If
            ' The tooltip shows the new name, plus the description on a second line when one
            ' exists.
            If renamedCurve.Description.Length > 0 Then
                _curveCheckToolTip.SetToolTip(curveCheck, renamedCurve.Name & vbLf & "Description: " & renamedCurve.Description)
            Else
                _curveCheckToolTip.SetToolTip(curveCheck, renamedCurve.Name)
            End If
            PopulateCurveIntervalControls()
        End If
        ' The chart is refreshed even when the dialog is cancelled.
        RefreshChart()
    End Sub

    ''' <summary>
    ''' Removes the curves selected in the list, then refreshes the chart, interval controls and
    ''' miniature. Layout stays suspended during removal and is resumed in Finally; a failure drops
    ''' the most recent undo point.
    ''' </summary>
    Private Sub _removeSelectedCurveMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _removeSelectedCurveMenuItem.Click
        Try
            EnableGUI(False)
            _curveCheckFlowpanel.SuspendLayout()
            RemoveSelectedCurves()
            RefreshChart()
            UpdateCurveIntervalControls(True)
            UpdateMiniChartData([Global]._runCollection.CurrentRun)
        Catch ex As Exception
            [Global].OnException(ex)
            RemoveLastUndoPoint()
        Finally
            _clickedCheckboxCurve = Nothing
            _clickedChartCurve = Nothing
            _curveCheckFlowpanel.ResumeLayout()
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the miniature context menu for the current run and selection.
    ''' </summary>
    Private Sub _miniaturContextMenu_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles _miniaturContextMenu.Popup
        Dim allowEvaluation As Boolean = False
        Dim evalTool As IEvaluationTool
        Dim evalMenuItem As MenuItem
        Dim multipleSelected As Boolean
        Try
            multipleSelected = _selectedRuns.Count > 1
            ' Evaluation tool items inserted by an earlier popup are removed and unhooked first,
            ' so they are never duplicated or wired twice; a separator left at the top is removed
            ' as well.
            For Each evalMenuItem In [Global]._applicationEvalTools.MenuItems
                If _miniaturContextMenu.MenuItems.Contains(evalMenuItem) Then _miniaturContextMenu.MenuItems.Remove(evalMenuItem)
                RemoveHandler evalMenuItem.Click, AddressOf OnMiniEvalItemMenuItem_Click
            Next
            If _miniaturContextMenu.MenuItems(0).Text.Equals("-") Then
                _miniaturContextMenu.MenuItems.RemoveAt(0)
            End If
            _miniPropertiesMenuItem.Enabled = Not multipleSelected
            ' Evaluation and duplication need exactly one selected miniature and a current run
            ' with at least one curve.
            allowEvaluation = Not multipleSelected AndAlso [Global]._runCollection.CurrentRun.Curves.Count > 0
            _sortByTypeMenuItem.Enabled = False
            ' As in drag handling, IEvaluationTool is tested before Overlay and Run so the most
            ' specific type wins.
            Select Case True
                Case TypeOf [Global]._runCollection.CurrentRun Is IEvaluationTool
                    _sortByTypeMenuItem.Enabled = True
                    evalTool = CType([Global]._runCollection.CurrentRun, IEvaluationTool)
                    ' A finalized evaluation tool other than "Summary" gets the first application
                    ' evaluation item at the top; inserting at index 0 twice leaves that item
                    ' first and the separator second. For a "Summary" tool the duplicate item's
                    ' state is left unchanged.
                    If Not evalTool.Name.Equals("Summary") AndAlso evalTool.Finalized Then
                        evalMenuItem = CType([Global]._applicationEvalTools.MenuItems(0), MenuItem)
                        _miniaturContextMenu.MenuItems.Add(0, New MenuItem("-"))
                        _miniaturContextMenu.MenuItems.Add(0, evalMenuItem)
                        AddHandler evalMenuItem.Click, AddressOf OnMiniEvalItemMenuItem_Click
                        evalMenuItem.Enabled = Not multipleSelected
                        _duplicateMenuItem.Enabled = False
                    ElseIf Not evalTool.Name.Equals("Summary") AndAlso Not evalTool.Finalized Then
                        _duplicateMenuItem.Enabled = allowEvaluation
                    End If
                Case TypeOf [Global]._runCollection.CurrentRun Is Overlay
                    AddEvaluationItemsToContextMenu(allowEvaluation)
                    _duplicateMenuItem.Enabled = allowEvaluation
                Case TypeOf [Global]._runCollection.CurrentRun Is Run
                    AddEvaluationItemsToContextMenu(allowEvaluation)
                    ' Plain runs can have evaluation items added but can never be duplicated here.
                    _duplicateMenuItem.Enabled = False
            End Select
        Catch ex As Exception
            [Global].OnException(ex)
        End Try
    End Sub

#End Region

End Class
