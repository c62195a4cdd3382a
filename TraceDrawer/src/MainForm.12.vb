Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports ZedGraph
Imports Ad.Domain.Collections
Imports Ad.Domain.Tools.IO.TDResourceReader
Imports Ad.Domain.Utilities
Imports Ad.Domain.LinearAlgebra
Imports Ad.Domain
Imports Ad.Domain.Tools.Math.TdStatistics

Partial Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

#Region " Windows Form Designer generated code "

#End Region

#Region " Curve Offset "

    ''' <summary>
    ''' Every minimize handler in this form follows the same pattern: clear the active tool, drop
    ''' the form's accept button and hide both cursors. The next panel therefore starts from a
    ''' neutral state.
    ''' </summary>
    Private Sub _curveXAxisExtentsPanel_OnMinimize(ByVal sender As System.Object, ByVal e As System.EventArgs) _
     Handles _curveXAxisExtentsPanel.OnMinimized
        Try
            _activeTool = Tool.None
            SetCurrentAcceptButton(Nothing)
            ShowCursors(False, False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The previous panel must be closed before _activeTool is overwritten, because
    ''' MinimizeCurrentMaximizedPanel picks the panel from the old value. For example, with Scale
    ''' open, _activeTool is still CurveScale, so the scale panel closes and then CurveStartPoint
    ''' takes over. Unlike most tool panels, this one does not call SetCursorControl.
    ''' </summary>
    Private Sub _curveMovePanel_OnMaximize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveMovePanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.CurveStartPoint
            SetCurrentAcceptButton(_curveMoveApplyButton)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the tool and the accept button are reset here; cursor visibility is left as it is.
    ''' </summary>
    Private Sub _curveMovePanel_OnMinimize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveMovePanel.OnMinimized
        SetCurrentAcceptButton(Nothing)
        _activeTool = Tool.None
    End Sub

    ''' <summary>
    ''' SetCursorControl is called last, so it runs with _activeTool already naming CutSpikes. If
    ''' MinimizeCurrentMaximizedPanel throws, the catch skips the remaining steps and the tool stays
    ''' unchanged.
    ''' </summary>
    Private Sub _cutSpikesCollapsiblePanel_OnMaximized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cutSpikesCollapsiblePanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.CutSpikes
            SetCurrentAcceptButton(_cutSpikesApplyButton)
            SetCursorControl()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _cutSpikesCollapsiblePanel_OnMinimized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cutSpikesCollapsiblePanel.OnMinimized
        _activeTool = Tool.None
        SetCurrentAcceptButton(Nothing)
        ShowCursors(False, False)
    End Sub

    ''' <summary>
    ''' Same sequence as the other cursor-based tools: close the open panel, then set CurveOffset,
    ''' the accept button and the cursors, in that order.
    ''' </summary>
    Private Sub _offsetPanel_OnMaximize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _offsetPanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.CurveOffset
            SetCurrentAcceptButton(_offsetApplyButton)
            SetCursorControl()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wrapped in Try, so a failure while hiding the cursors is reported through OnException rather
    ''' than escaping the event.
    ''' </summary>
    Private Sub _offsetPanel_OnMinimize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _offsetPanel.OnMinimized
        Try
            _activeTool = Tool.None
            SetCurrentAcceptButton(Nothing)
            ShowCursors(False, False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
#End Region

#Region " Scale "


    ''' <summary>
    ''' Scale, like curve move, sets no cursors when opened, so its minimize handler does not hide
    ''' them.
    ''' </summary>
    Private Sub _curveScalePanel_OnMaximize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveScalePanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.CurveScale
            SetCurrentAcceptButton(_curveScaleApplyButton)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curveScalePanel_OnMinimize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveScalePanel.OnMinimized
        SetCurrentAcceptButton(Nothing)
        _activeTool = Tool.None
    End Sub

    Private Sub _xAxisScalePanel_OnMinimize(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetCurrentAcceptButton(Nothing)
        _activeTool = Tool.None
    End Sub

#End Region

#Region " Normalize "

    ''' <summary>
    ''' The order is the same as for the other tools, so Enter triggers _normalizeButton while this
    ''' panel is open.
    ''' </summary>
    Private Sub _normalizePanel_OnMaximize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _normalizePanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.NormalizeCurves
            SetCurrentAcceptButton(_normalizeButton)
            SetCursorControl()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _normalizePanel_OnMinimize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _normalizePanel.OnMinimized
        _activeTool = Tool.None
        SetCurrentAcceptButton(Nothing)
        ShowCursors(False, False)
    End Sub

#End Region

#Region " Curve split "

    ''' <summary>
    ''' Split uses the chart cursors; SetCursorControl runs after the tool is switched to
    ''' CurveSplit.
    ''' </summary>
    Private Sub _curveSplitPanel_OnMaximized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveSplitPanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.CurveSplit
            SetCurrentAcceptButton(_curveSplitApplyButton)
            SetCursorControl()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curveSplitPanel_OnMinimize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveSplitPanel.OnMinimized
        _activeTool = Tool.None
        SetCurrentAcceptButton(Nothing)
        ShowCursors(False, False)
    End Sub

#End Region

#Region " Concat "

    ''' <summary>
    ''' Concatenation panel: closes any open tool, then makes its apply button the accept button and
    ''' sets up the cursors.
    ''' </summary>
    Private Sub _curveConcatPanel_OnMaximized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveConcatPanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.CurveConcat
            SetCurrentAcceptButton(_curveConcatApplyButton)
            SetCursorControl()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curveConcatPanel_OnMinimized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveConcatPanel.OnMinimized
        _activeTool = Tool.None
        SetCurrentAcceptButton(Nothing)
        ShowCursors(False, False)
    End Sub

#End Region

#Region " Curve subtraction "

    ''' <summary>
    ''' The subtraction tool follows the same open sequence; its apply button becomes the form's
    ''' accept button.
    ''' </summary>
    Private Sub _curveSubtractionPanel_OnMaximized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveSubtractionPanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.CurveSubtraction
            SetCurrentAcceptButton(_curveSubtractionApplyButton)
            SetCursorControl()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curveSubtractionPanel_OnMinimized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveSubtractionPanel.OnMinimized
        _activeTool = Tool.None
        SetCurrentAcceptButton(Nothing)
        ShowCursors(False, False)
    End Sub

#End Region

#Region " Data Reduction "

    ''' <summary>
    ''' Data reduction panel open: the previous panel is minimized first, then the tool, accept
    ''' button and cursors are set.
    ''' </summary>
    Private Sub _dataReductionPanel_OnMaximize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _dataReductionPanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.DataReduction
            SetCurrentAcceptButton(_dataReductionButton)
            SetCursorControl()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _dataReductionPanel_OnMinimize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _dataReductionPanel.OnMinimized
        Try
            _activeTool = Tool.None
            SetCurrentAcceptButton(Nothing)
            ShowCursors(False, False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

#Region " Derivatives "

    ''' <summary>
    ''' Bound to OnMaximized despite the name; the steps match every other cursor-based tool.
    ''' </summary>
    Private Sub _derivativePanel_OnMaximizing(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _derivativePanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.Derivative
            SetCurrentAcceptButton(_derivativeApplyButton)
            SetCursorControl()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _derivativePanel_OnMinimizing(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _derivativePanel.OnMinimized
        Try
            _activeTool = Tool.None
            SetCurrentAcceptButton(Nothing)
            ShowCursors(False, False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

#Region " Minimize/Maximize "

    ''' <summary>
    ''' Closes whichever panel _activeTool names and clears the accept button first, so at most one
    ''' tool panel is open at a time. Tool.None does nothing. An unmapped tool throws; callers catch
    ''' this in their Try block, so they skip setting the new tool and _activeTool keeps its old
    ''' value. A new Tool value needs a Case here, or opening any panel while it is active will
    ''' fail.
    ''' </summary>
    Private Sub MinimizeCurrentMaximizedPanel()
        SetCurrentAcceptButton(Nothing)
        Select Case _activeTool
            Case Tool.CurveExtents
                _curveXAxisExtentsPanel.isMinimized = True
            Case Tool.CurveScale
                _curveScalePanel.isMinimized = True
            Case Tool.CurveStartPoint
                _curveMovePanel.isMinimized = True
            Case Tool.NormalizeCurves
                _normalizePanel.isMinimized = True
            Case Tool.CurveSplit
                _curveSplitPanel.isMinimized = True
            Case Tool.CurveConcat
                _curveConcatPanel.isMinimized = True
            Case Tool.CurveSubtraction
                _curveSubtractionPanel.isMinimized = True
            Case Tool.CurveOffset
                _offsetPanel.isMinimized = True
            Case Tool.DataReduction
                _dataReductionPanel.isMinimized = True
            Case Tool.Derivative
                _derivativePanel.isMinimized = True
            Case Tool.CutSpikes
                _cutSpikesCollapsiblePanel.isMinimized = True
            Case Tool.None
                ' Do nothing
            Case Else
                Throw New Exception("Unknown active tool")
        End Select
    End Sub

#End Region

#Region " Curve Interval stuff"

    ''' <summary>
    ''' Keeps the three interval boxes consistent when the start changes. With the width checkbox
    ''' checked the width stays fixed: width 2.5 and start 10 give end 12.5. Unchecked, the width
    ''' follows start and end: start 10 and end 14 give width 4, which is also saved to session
    ''' state. If start or end does not parse, the handler exits and leaves the other boxes as they
    ''' were.
    ''' </summary>
    Private Sub _intervalStartTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _intervalStartTextBox.TextChanged
        Dim tempEnd As Double, tempStart As Double, tempWidth As Double
        If _intervalsetByCode Then Exit Sub
        If _intervalWidthCheckBox.Checked Then
            ' The width box is rewritten before the guard is raised. If its text actually changes,
            ' the width TextChanged handler runs as well.
            _intervalWidthTextBox.Text = _intervalWidth.ToString(_preferences.NumberFormat)
            If Not StringToDouble(_intervalWidthTextBox.Text, tempWidth) Then Exit Sub
            If Not StringToDouble(_intervalStartTextBox.Text, tempStart) Then Exit Sub
            _intervalsetByCode = True
            ' The end is formatted with plain ToString (current culture), while the width uses
            ' _preferences.NumberFormat.
            _intervalEndTextBox.Text = (tempStart + tempWidth).ToString()
            _intervalEndTextBox.ForeColor = Control.DefaultForeColor
            _intervalEndTextBox.Refresh()
            _intervalsetByCode = False
        Else
            If Not StringToDouble(_intervalStartTextBox.Text, tempStart) Then Exit Sub
            If Not StringToDouble(_intervalEndTextBox.Text, tempEnd) Then Exit Sub
            ' If end is less than start the width comes out negative. It is still stored; the add
            ' button rejects such intervals later.
            _intervalWidth = tempEnd - tempStart
            _sessionState.AddState(_STATE_INTERVAL_WIDTH, _intervalWidth)
            _intervalsetByCode = True
            _intervalWidthTextBox.Text = _intervalWidth.ToString(_preferences.NumberFormat)
            _intervalWidthTextBox.ForeColor = Control.DefaultForeColor
            _intervalWidthTextBox.Refresh()
            _intervalsetByCode = False
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the start handler. With a fixed width the start is recalculated as end minus
    ''' width: end 12.5 and width 2.5 give start 10. Otherwise the width is derived from start and
    ''' end and saved to session state.
    ''' </summary>
    Private Sub _intervalEndTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _intervalEndTextBox.TextChanged
        Dim tempEnd As Double, tempStart As Double, tempWidth As Double
        If _intervalsetByCode Then Exit Sub
        If _intervalWidthCheckBox.Checked Then
            _intervalWidthTextBox.Text = _intervalWidth.ToString(_preferences.NumberFormat)
            If Not StringToDouble(_intervalWidthTextBox.Text, tempWidth) Then Exit Sub
            If Not StringToDouble(_intervalEndTextBox.Text, tempEnd) Then Exit Sub
            _intervalsetByCode = True
            _intervalStartTextBox.Text = (tempEnd - tempWidth).ToString()
            _intervalStartTextBox.ForeColor = Control.DefaultForeColor
            _intervalStartTextBox.Refresh()
            _intervalsetByCode = False
        Else
            If Not StringToDouble(_intervalStartTextBox.Text, tempStart) Then Exit Sub
            If Not StringToDouble(_intervalEndTextBox.Text, tempEnd) Then Exit Sub
            _intervalWidth = tempEnd - tempStart
            _sessionState.AddState(_STATE_INTERVAL_WIDTH, _intervalWidth)
            _intervalsetByCode = True
            _intervalWidthTextBox.Text = _intervalWidth.ToString(_preferences.NumberFormat)
            _intervalWidthTextBox.ForeColor = Control.DefaultForeColor
            _intervalWidthTextBox.Refresh()
            _intervalsetByCode = False
        End If
    End Sub

    ''' <summary>
    ''' Handles typed widths. The handler exits while the form is initialising, when the box is
    ''' empty, while a cursor is being dragged, or when another handler wrote the text. A valid
    ''' width moves _cursor2 to _cursor1's X plus the width and writes the same value to the end
    ''' box. For example, cursor 1 at 3 and width 2 put cursor 2 and the end at 5. The start comes
    ''' from _cursor1, not from the start text box.
    ''' </summary>
    Private Sub _intervalWidthtextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _intervalWidthTextBox.TextChanged
        Try
            If Me._isInitiating = True Then Exit Sub
            If _intervalWidthTextBox.Text.Equals("") Then Exit Sub
            If _isDragCursor Then Exit Sub
            If _intervalsetByCode Then Exit Sub
            ' Parsing uses the current culture. On failure the box turns red and _intervalWidth
            ' becomes zero until a valid value is typed.
            If Not Double.TryParse(_intervalWidthTextBox.Text, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.CurrentInfo, _intervalWidth) Then
                _intervalWidthTextBox.ForeColor = Color.Red
                Exit Sub
            End If
            _intervalWidthTextBox.ForeColor = Control.DefaultForeColor

            '// Don't save width state on every keystroke. Keep it in memory and call
            '// AddState in Leave() handler    
            _cursor2.Location.X = _cursor1.Location.X + _intervalWidth
            _intervalsetByCode = True
            _intervalEndTextBox.Text = (_cursor1.Location.X + _intervalWidth).ToString()
            _intervalEndTextBox.ForeColor = Control.DefaultForeColor
            _intervalEndTextBox.Refresh()
            _intervalsetByCode = False
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Persists the width when focus leaves the box. An empty box skips parsing but still stores
    ''' the current _intervalWidth. An invalid number shows a message, keeps the box red, pulls
    ''' focus back and does not save.
    ''' </summary>
    Private Sub _intervalWidthTextBox_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _intervalWidthTextBox.Leave
        Try
            If _intervalWidthTextBox.Text <> "" Then
                If Not Double.TryParse(_intervalWidthTextBox.Text, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.CurrentInfo, _intervalWidth) Then
                    MsgBox("Interval width must be a valid number", MsgBoxStyle.Information, "TraceDrawer")
                    _intervalWidthTextBox.ForeColor = Color.Red
                    _intervalWidthTextBox.Focus()
                    Exit Sub
                End If
            End If
            '// Keep width state in session here
            _sessionState.AddState(_STATE_INTERVAL_WIDTH, _intervalWidth)
            _intervalWidthTextBox.ForeColor = Control.DefaultForeColor
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the checkbox state first, then enables the width box only in fixed-width mode.
    ''' Whenever the box text parses, even when unchecked, cursor 2 and the end box are realigned to
    ''' cursor 1 plus the width.
    ''' </summary>
    Private Sub _intervalWidthCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _intervalWidthCheckBox.CheckedChanged
        Try
            _sessionState.AddState(_STATE_INTERVAL_USE_CURSORS, _intervalWidthCheckBox.Checked)

            If _intervalWidthCheckBox.Checked Then
                _intervalWidthTextBox.Enabled = True
                '// Don't set TextBox.Text if it already exists a value in it. Will cause recursive calls to ValueChanged
                If _intervalWidthTextBox.Text = "" Then
                    _intervalWidthTextBox.Text = _intervalWidth.ToString(_preferences.NumberFormat)
                End If
            Else
                _intervalWidthTextBox.Enabled = False
            End If

            If Double.TryParse(_intervalWidthTextBox.Text, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.CurrentInfo, _intervalWidth) Then
                _cursor2.Location.X = _cursor1.Location.X + _intervalWidth
                ' This write is made without raising _intervalsetByCode, so the end box handler
                ' runs. In fixed mode it recomputes the start; otherwise it recomputes the width
                ' from the start and end boxes.
                _intervalEndTextBox.Text = (_cursor1.Location.X + _intervalWidth).ToString(_preferences.NumberFormat)
                SetCursorControl()
            End If

            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the name, start and end, and requires end greater than start. Then it takes an
    ''' undo point and adds the interval to the current run, either absolute or relative to a chosen
    ''' base interval. Early Exit Sub calls still pass through Finally, so the GUI is always
    ''' re-enabled. Validation failures happen before AddUndo, so there is no undo point to remove
    ''' for them.
    ''' </summary>
    Private Sub _intervalAddButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _intervalAddButton.Click
        ' Holds the parsed end value of the interval.
        Dim baseIntervalPoints As Double
        Dim errorMessage As String
        Dim [error], baseInterval As String
        Dim startPoint As Double
        Try
            EnableGUI(False)
            If _intervalNameTextBox.Text.Length < 1 Then
                MsgBox("Missing curve interval name.", MsgBoxStyle.Information, "TraceDrawer")
                _intervalNameTextBox.Focus()
                Exit Sub

            ElseIf Not Double.TryParse(_intervalStartTextBox.Text, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.CurrentInfo, startPoint) Then
                MsgBox("Invalid start value.", MsgBoxStyle.Information, "TraceDrawer")
                _intervalStartTextBox.SelectAll()
                _intervalStartTextBox.Focus()
                Exit Sub

            ElseIf Not Double.TryParse(_intervalEndTextBox.Text, Globalization.NumberStyles.Float, Globalization.NumberFormatInfo.CurrentInfo, baseIntervalPoints) Then
                MsgBox("Invalid end value.", MsgBoxStyle.Information, "TraceDrawer")
                _intervalEndTextBox.SelectAll()
                _intervalEndTextBox.Focus()
                Exit Sub

            ElseIf baseIntervalPoints <= startPoint Then
                MsgBox("The curve interval must have width larger than zero.", MsgBoxStyle.Information, "TraceDrawer")
                _intervalWidthTextBox.SelectAll()
                _intervalWidthTextBox.Focus()
                Exit Sub

            End If

            AddUndo("Add curve interval """ & _intervalNameTextBox.Text & """")
            ' Index 0 and no selection (-1) both mean an absolute interval. A higher index gives
            ' the name of the base interval.
            If _intervalRelativeToCombo.SelectedIndex > 0 Then
                baseInterval = CStr(_intervalRelativeToCombo.SelectedItem())
            Else
                baseInterval = ""
            End If

            If baseInterval.Length < 1 Then
                [error] = _runCollection.CurrentRun.AddCurveIntervals(_intervalNameTextBox.Text, startPoint, baseIntervalPoints, True, True)
            Else
                [error] = _runCollection.CurrentRun.AddCurveIntervals(_intervalNameTextBox.Text, startPoint, baseIntervalPoints, baseInterval, True, True)
            End If

            ' The list, chart and offset controls are refreshed before the error check, so curves
            ' that did get the interval show it even after a partial failure.
            PopulateCurveIntervalControls()
            Call UpdateChart(True)
            Call UpdateCurveOffsetControls()

            If Not [error] = "" Then
                errorMessage = "Failed to create curve interval(s) """ & _intervalNameTextBox.Text & """."
                ' The error text has one line per failed curve, separated by LF. If the line count
                ' equals the number of curves, nothing was added and the undo point is dropped.
                ' With 3 curves, three lines mean total failure and two lines mean partial
                ' success, which keeps the undo point.
                If [error].Split(CChar(vbLf)).Length = _runCollection.CurrentRun.Curves.Count Then
                    ' No curve interval added
                    RemoveLastUndoPoint()
                    MsgBox(errorMessage & vbLf & [error], MsgBoxStyle.Information, "TraceDrawer")
                Else
                    ' One or more curve intervals added
                    MsgBox("Failed to create curve interval(s) """ & _intervalNameTextBox.Text & """ for curves:" & vbLf & [error], MsgBoxStyle.Information, "TraceDrawer")
                End If
            Else

                ' After full success the name and base selection are cleared and the name box gets
                ' focus, ready for the next interval.
                _intervalNameTextBox.Text = ""
                _intervalRelativeToCombo.SelectedItem = ""
                _intervalNameTextBox.Focus()
            End If

        Catch ex As CurveIntervalException
            ' Both catch paths drop the undo point taken above, so a failed add leaves no empty
            ' undo step. CurveIntervalException is shown as a plain information message rather
            ' than passed to OnException.
            ShowExceptionMessage(ex, MsgBoxStyle.Information)
            RemoveLastUndoPoint()
        Catch ex As Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every selected interval under one undo point taken before any change. Base intervals
    ''' are skipped and listed in a single message. For the others, the chart curve and label are
    ''' removed only if they are present, and then the interval is removed from the run. The undo
    ''' point is kept even if every selected interval was a base interval.
    ''' </summary>
    Private Sub _intervalRemoveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _intervalRemoveButton.Click
        Dim item As CurveInterval
        ' Starts as Nothing. VB treats Nothing as an empty string in &= and in the comparison with
        ' "", so no message box appears when nothing was skipped.
        Dim message As String = Nothing
        Try
            EnableGUI(False)
            AddUndo(UNDO_REMOVE_INTERVAL)

            For Each item In _selectedIntervals.Values
                If item.IsBaseInterval Then
                    message &= "The curve interval """ & item.Name & """ on curve """ & item.Curve.Name _
                     & """ cannot be removed. It is the base for other curve intervals." & vbLf
                Else
                    If Not item.ZedgraphItem Is Nothing AndAlso _
                     _chart.GraphPane.CurveList.IndexOf(item.ZedgraphItem) <> -1 Then
                        _chart.GraphPane.CurveList.Remove(item.ZedgraphItem)
                    End If
                    If Not item.ZedgraphItemName Is Nothing AndAlso _
                     _chart.GraphPane.GraphObjList.IndexOf(item.ZedgraphItemName) <> -1 Then
                        _chart.GraphPane.GraphObjList.Remove(item.ZedgraphItemName)
                    End If

                    _runCollection.CurrentRun.RemoveCurveInterval(item.Name, item.Curve)
                End If
            Next
            RefreshChart()
            PopulateCurveIntervalControls()
            Call UpdateCurveOffsetControls()
            If Not message = "" Then
                MsgBox(message, MsgBoxStyle.Information, "TraceDrawer")
            End If
            _intervalListView.Focus()
        Catch ex As Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            EnableGUI(True)
        End Try
    End Sub

#Region " Intervals list "

    Private Sub _curveIntervalListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _intervalListView.ColumnClick
        Try
            ' Columns with a blank header are not sortable. BeginUpdate and EndUpdate make the
            ' list repaint once after the sort instead of per row.
            If _intervalListView.Columns(e.Column).Text = "" Then Exit Sub
            _intervalListView.BeginUpdate()
            ' Sort the subitems according to which column was clicked; 
            ' and reverse the sort order if this column was previously clicked.  
            _curveIntervalListviewSorter.SortListView(_intervalListView, e.Column)
            _intervalListView.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds _selectedIntervals from the list's current selection after clearing the old one,
    ''' marks each interval Selected, then updates the interval controls and redraws the chart to
    ''' show the highlight. Hashtable.Add throws on a repeated UniqueName, and OnException reports
    ''' it.
    ''' </summary>
    Private Sub _intervalListView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _intervalListView.Click
        Dim intrvl As CurveInterval, item As ListViewItem
        Try
            ClearIntervalSelection(True, True)

            For Each item In _intervalListView.SelectedItems
                intrvl = CType(item.Tag, CurveInterval)
                intrvl.Selected = True
                _selectedIntervals.Add(intrvl.UniqueName, intrvl)
            Next
            UpdateCurveIntervalControls(False)
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' GotFocus and LostFocus both clear the interval selection and redraw the chart; they differ
    ''' only in the flags passed to ClearIntervalSelection.
    ''' </summary>
    Private Sub _intervalListView_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _intervalListView.GotFocus
        Try
            ClearIntervalSelection(False, False)
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _intervalListView_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _intervalListView.LostFocus
        Try
            ClearIntervalSelection(False, True)
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Arrow keys change the selection without a click, so the click handler is reused to resync
    ''' _selectedIntervals and the chart. Other keys are ignored.
    ''' </summary>
    Private Sub _intervalListView_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _intervalListView.KeyUp
        If e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down Then
            _intervalListView_Click(sender, New EventArgs)
        End If
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' The coordinate readout is visible only while the pointer is over the chart.
    ''' </summary>
    Private Sub _chart_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.MouseEnter
        _coordsLabel.Visible = True
    End Sub

    Private Sub _chart_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.MouseLeave
        _coordsLabel.Visible = False
    End Sub

    ''' <summary>
    ''' Last chart size seen by the resize handler. It starts at 0 by 0, so the first resize never
    ''' counts as shrinking.
    ''' </summary>
    Private _lastChartSize As Size
    ''' <summary>
    ''' Visibility is rechecked only when the chart shrinks in width or height. Going from 800x600
    ''' to 700x600 triggers the check; going to 900x600 only records the new size. Minimized states
    ''' are skipped, so the collapsed size never replaces _lastChartSize.
    ''' </summary>
    Private Sub _chart_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.Resize
        If WindowState = FormWindowState.Minimized Then Exit Sub
        If _chart.Size.Width < _lastChartSize.Width OrElse _chart.Size.Height < _lastChartSize.Height Then
            CheckChartAndLegendVisibility()
        End If
        _lastChartSize = _chart.Size
    End Sub

    ''' <summary>
    ''' While a curve is being dragged, any pointer change on the chart is overridden back to
    ''' SizeAll.
    ''' </summary>
    Private Sub _chart_CursorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.CursorChanged
        If _isDragCurve Then _chart.Cursor = Cursors.SizeAll
    End Sub

End Class
