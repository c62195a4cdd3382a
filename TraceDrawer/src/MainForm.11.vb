Imports System.Globalization
Imports SourceGrid2
Imports System.Text
Imports ZedGraph
Partial Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

#Region "Tool events"

#Region "Scale tool"

    ''' <summary>
    ''' Applies the x and y factors from the scale tool to every curve that GetCurvesToOperateOn
    ''' returns, then refreshes the tool panel, the data miniature and the chart extents. Both
    ''' textboxes are checked before anything changes, so a bad entry leaves the curves untouched
    ''' and returns the caret to the offending box with its text selected.
    ''' </summary>
    Private Sub _curveScaleApplyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveScaleApplyButton.Click
        Dim scaleX, scaleY As Double
        Try
            ' CheckNumericInput both checks the text and returns the parsed factor through its
            ' second argument, and the y box is only checked once the x box has passed.
            If Not CheckNumericInput(_xScaleTextbox, scaleX) Then
                MsgBox("Invalid x scale value.", MsgBoxStyle.Information, "TraceDrawer")
                _xScaleTextbox.SelectAll()
                _xScaleTextbox.Focus()
                Exit Sub
            ElseIf Not CheckNumericInput(_yScaleTextbox, scaleY) Then
                MsgBox("Invalid y scale value.", MsgBoxStyle.Information, "TraceDrawer")
                _yScaleTextbox.SelectAll()
                _yScaleTextbox.Focus()
                Exit Sub
            End If

            ' The GUI stays disabled while the curves change, and the Finally block enables it
            ' again on every exit path.
            EnableGUI(False)
            'Add undo history entry for the scaling
            If scaleX <> 1 OrElse scaleY <> 1 Then
                AddUndo(UNDO_SCALE_CURVES)
            End If

            ' Y and x scaling are separate passes over the same curves. For example, x = 2 and y =
            ' 0.5 doubles each point's x value and halves its y value.
            If scaleY <> 1 Then 'scale y axis
                Dim c As Curve
                For Each c In GetCurvesToOperateOn()
                    c.ScaleY(scaleY)
                Next
            End If

            If scaleX <> 1 Then 'scale x axis
                Dim c As Curve
                For Each c In GetCurvesToOperateOn()
                    c.ScaleX(scaleX)
                Next
            End If

            UpdateToolGUI()

            'Update data miniature 
            UpdateMiniChartData(_runCollection.CurrentRun)
            ' The extents are worked out again because scaling can move the data outside the area
            ' that was visible before.
            ZoomToExtents(False)

        Catch ex As System.Exception
            ' On failure the undo entry added above is dropped, so the history does not offer to
            ' undo a change that never completed.
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            EnableGUI(True)
            Me._curveScaleApplyButton.Focus()
        End Try
    End Sub

    'Check numeric input in textboxes
    Private Sub _yScaleTextbox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _yScaleTextbox.TextChanged
        ' Runs on every keystroke. The one-argument CheckNumericInput only checks the text, and
        ' any exception goes to OnException instead of escaping the event.
        Try
            CheckNumericInput(_yScaleTextbox)
        Catch ex As System.Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _xScaleTextbox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _xScaleTextbox.TextChanged
        Try
            CheckNumericInput(_xScaleTextbox)
        Catch ex As System.Exception
            OnException(ex)
        End Try
    End Sub

#End Region 'Scale tool

#Region "Normalize tool"
    ''' <summary>
    ''' The 0% textbox only matters when the 0% level is also normalized. SetCursorControl runs
    ''' again because the 0% level is read at cursor 1 only when this box is checked.
    ''' </summary>
    Private Sub _normalizeZeroCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _normalizeZeroCheckBox.CheckedChanged
        Try
            _normalizeMinTextBox.Enabled = _normalizeZeroCheckBox.Checked
            SetCursorControl()
        Catch ex As System.Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Normalizes every curve of the current run, not just the selection, so that its y value at
    ''' cursor 2 becomes 100 and, when the 0% box is checked, its y value at cursor 1 becomes 0. A
    ''' first pass checks all curves, and the run is changed only if no curve fails, so one bad
    ''' curve leaves the whole run untouched.
    ''' </summary>
    Private Sub _normalizeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _normalizeButton.Click
        'Sum of the 0% and 100% levels of each curve in the selected run
        Dim nullLevel As Double
        ' Each failing curve adds one line, so the user sees every problem in one message instead
        ' of one box per curve.
        Dim err As New StringBuilder() 'StringBuilder with error messages

        Dim yLevelZeroRef, yLevelMaxRef As Double 'y levels

        Try
            ' Because of AndAlso, the 0% box is parsed only when the checkbox is ticked. Otherwise
            ' yLevelZeroRef keeps its default of 0.
            If _normalizeZeroCheckBox.Checked AndAlso Not CheckNumericInput( _
             _normalizeMinTextBox, yLevelZeroRef) Then
                'Error in input textbox
                MsgBox("Invalid 0% value.", MsgBoxStyle.Information, "TraceDrawer")
                _normalizeMinTextBox.SelectAll()
                _normalizeMinTextBox.Focus()
                Exit Sub
            ElseIf Not CheckNumericInput(_normalizeMaxTextBox, yLevelMaxRef) Then
                'Error in input textbox
                MsgBox("Invalid 100% value.", MsgBoxStyle.Information, "TraceDrawer")
                _normalizeMaxTextBox.SelectAll()
                _normalizeMaxTextBox.Focus()
                Exit Sub
            End If

            EnableGUI(False)

            'Get the y values wich should be used for normalizing
            For Each c As Curve In _runCollection.CurrentRun.Curves
                'Get the 0% level
                If _normalizeZeroCheckBox.Checked AndAlso _
                   Not c.GetYValue(_cursor1.Location.X, True, True, yLevelZeroRef) Then
                    err.Append("Unable to get a 0% y value for curve " & c.Name & Chr(10))
                End If
                nullLevel += yLevelZeroRef

                'Get the 100% level
                If Not c.GetYValue(_cursor2.Location.X, True, True, yLevelMaxRef) Then
                    err.Append("Unable to get a 100% y value for curve " & c.Name & Chr(10))
                ElseIf yLevelMaxRef - yLevelZeroRef = 0 Then
                    err.Append("100% y value is zero for curve " & c.Name & Chr(10))
                End If

                nullLevel += (yLevelMaxRef - 100) 'Update the sum
            Next

            ' A tolerance of 1e-12 is used instead of exact equality because the levels are
            ' floating point readings.
            If Math.Abs(nullLevel) < 0.000000000001 Then
                'The curves are already normalized. The total value
                'of every curve's 0 and 100% level is zero.
                err.Append("The curves are already normalized.")
            End If
            ' Any error stops the handler before the undo entry is added, so nothing needs
            ' removing on this path. The Finally block still enables the GUI again.
            If err.Length > 0 Then 'Errors found
                MsgBox("Normalize failed:" & Chr(10) & err.ToString, MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            'Add undo history entry for the scaling
            AddUndo(UNDO_NORMALIZE & _runCollection.CurrentRun.DisplayName)

            ' The 0% shift must come before the 100% pass because it moves the y value at cursor
            ' 2, which is read again afterwards. Example: a curve reading 20 at cursor 1 and 70 at
            ' cursor 2 is shifted by -20, so cursor 2 reads 50; it is then scaled by 100 / 50 = 2,
            ' giving 0 and 100.
            If _normalizeZeroCheckBox.Checked Then 'normalize 0 
                For Each c As Curve In _runCollection.CurrentRun.Curves
                    ' The levels are read again instead of reused from the check pass, because
                    ' only the value from this call is at hand for the curve being changed.
                    If c.GetYValue(_cursor1.Location.X, True, True, yLevelZeroRef) Then
                        c.Translation(0, -yLevelZeroRef, True)
                    End If
                Next
            End If

            'Normalize 100% level
            For Each c As Curve In _runCollection.CurrentRun.Curves
                ' Without the 0% step this is a plain scale. For example, a curve reading 40 at
                ' cursor 2 is multiplied by 100 / 40 = 2.5.
                If c.GetYValue(_cursor2.Location.X, True, True, yLevelMaxRef) Then
                    c.ScaleY(100 / yLevelMaxRef)
                End If
            Next

            ZoomToExtents(False) 'Change visible area of chart

            ' The run's y label is replaced because the values are now percentages of the cursor 2
            ' level.
            _runCollection.CurrentRun.YAxisLabel = "Normalized (%)"
            UpdateToolGUI()

            'Update the data miniature
            UpdateMiniChartData(_runCollection.CurrentRun)
            RefreshChart()

        Catch ex As System.Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            EnableGUI(True)
            Me._normalizeButton.Focus()
        End Try
    End Sub
    Private Sub _normalizeMinTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _normalizeMinTextBox.TextChanged
        Try
            CheckNumericInput(_normalizeMinTextBox)
        Catch ex As System.Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _normalizeMaxTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _normalizeMaxTextBox.TextChanged
        Try
            CheckNumericInput(_normalizeMaxTextBox)
        Catch ex As System.Exception
            OnException(ex)
        End Try
    End Sub


#End Region 'Normalize tool

#Region "Split curve tool"

    ''' <summary>
    ''' Splits each curve from GetCurvesToOperateOn at the typed x value and adds the part that
    ''' Split returns through newCurve to the current overlay as a separate curve. Only overlays are
    ''' accepted, because the run must take in new curves.
    ''' </summary>
    Private Sub _curveSplitApplyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveSplitApplyButton.Click
        Dim newCurve As Curve = Nothing
        Dim splitPerformed As Boolean
        Dim splitValue As Double  'Split value
        Dim newCurveName As String 'Default name for new curve 
        Try
            'Curves can only be split in an overlay
            If TypeOf _runCollection.CurrentRun IsNot Overlay Then
                MsgBox("Curve split is only allowed in overlays.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            If Not CheckNumericInput(Me._curveSplitXvalueTextbox, splitValue) Then
                MsgBox("Invalid x value.", MsgBoxStyle.Information, "TraceDrawer")
                _curveSplitXvalueTextbox.SelectAll()
                _curveSplitXvalueTextbox.Focus()
                Exit Sub
            End If

            EnableGUI(False)

            'Add undo history entry for the curve splitting
            AddUndo(UNDO_SPLIT_CURVES)
            For Each c As Curve In GetCurvesToOperateOn()
                ' The "Split " prefix is added only once, so splitting an already split curve does
                ' not stack prefixes. The name is then passed through the run's GetUniqueCurveName
                ' before Split uses it.
                If c.Name.StartsWith("Split ") Then
                    newCurveName = c.Name
                Else
                    newCurveName = "Split " & c.Name
                End If
                If c.Split(splitValue, newCurve, _runCollection.CurrentRun.GetUniqueCurveName(CStr(newCurveName)), _
                           True) Then
                    'Split was successfull copy the new curve to the destination run 
                    _runCollection.CurrentRun.AddCurve(newCurve, True)
                    ' Records that at least one curve was actually split. Curves that Split
                    ' rejects are skipped without a message.
                    splitPerformed = True
                End If
            Next c

            ' When nothing was split, the undo entry is withdrawn so the history holds no empty
            ' step.
            If splitPerformed Then
                'Update the color of the curves
                _runCollection.CurrentRun.ColorBy = _runCollection.CurrentRun.ColorBy
                ' The interval controls, the curve list and the chart are rebuilt because the run
                ' now holds more curves.
                UpdateCurveIntervalControls(True)
                PopulateCurvesCheckFlowPanel()
                UpdateChart(True)
            Else
                RemoveLastUndoPoint()
                MsgBox("There is no selected curve at the X value.", MsgBoxStyle.Information, "TraceDrawer")
            End If

        Catch ex As System.Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            EnableGUI(True)
            Me._curveSplitApplyButton.Focus()
        End Try
    End Sub
    Private Sub _curveSplitXvalueTextbox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveSplitXvalueTextbox.TextChanged
        Try
            CheckNumericInput(_curveSplitXvalueTextbox)
        Catch ex As System.Exception
            OnException(ex)
        End Try
    End Sub
#End Region 'Split curve tool

#Region "Concat curve tool"
    ''' <summary>
    ''' Joins all curves from GetCurvesToOperateOn into one new curve, in the order set by
    ''' CurveStartComparer, and adds it to the current overlay. The first curve in that order is
    ''' cloned to become the new curve and each later curve is appended with Concat, so at least two
    ''' curves are needed for a result.
    ''' </summary>
    Private Sub _curveConcatApplyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveConcatApplyButton.Click
        Dim c As Curve = Nothing 'New curve 
        Dim oldCurve As Curve 'Each curve that is concatinated with the new curve
        Dim isFirstCurve As Boolean = True 'Flag to indicate it is the first curve that is concatinated 
        Dim performConcat As Boolean 'Flag to indicate that curves are selected
        Dim curvesToBeConcatinated As New ArrayList
        Dim curvesConcatinated As String = Nothing 'String with all curves who where concatinated
        ' ColorRotator gives the next color after a given one. It is used so the new curve does
        ' not share a color with the curves it is built from.
        Dim ch As New ColorRotator 'Class used to keep track of curve colors

        Try
            ' The GUI is disabled before the overlay check. The early Exit Sub still passes
            ' through Finally, which enables it again.
            EnableGUI(False)
            If TypeOf _runCollection.CurrentRun IsNot Overlay Then
                MsgBox("It is not allowed to add curves to a run, add the data to an overlay.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            'Add undo history entry for the curve adding
            AddUndo(UNDO_CONCAT_CURVES)
            'Get all curves and place them in a arraylist for sorting
            For Each oldCurve In GetCurvesToOperateOn()
                ' The curves are copied into an ArrayList so they can be sorted and so the same
                ' list can later be passed to RemoveCurves.
                curvesToBeConcatinated.Add(oldCurve)
            Next oldCurve
            'Sort the array by start number
            curvesToBeConcatinated.Sort(New CurveStartComparer())
            'Get all names of the curve who are concatinated
            For Each oldCurve In curvesToBeConcatinated
                ' The names are collected after sorting, so the description lists the curves in
                ' the order they are joined.
                curvesConcatinated &= oldCurve.Name & ", "
            Next

            'Concatenate all selected curves to tempCurve
            For Each oldCurve In curvesToBeConcatinated
                If isFirstCurve Then
                    ' Cloning leaves the first source curve unchanged. The clone is deselected and
                    ' renamed so it stays apart from its source.
                    c = CType(oldCurve.Clone, Curve)
                    c.ZedGraphSelected = False
                    c.Name = _
                       _runCollection.CurrentRun.GetUniqueCurveName("Concatinated curve")
                    c.Description = "Concatination of " & curvesConcatinated.Trim
                    c.ZedGraphColor = ch.GetNextColor(oldCurve.ZedGraphColor)
                    isFirstCurve = False
                Else
                    ' A CurveException from Concat, such as an overlap, is handled by the
                    ' CurveException catch below.
                    c.Concat(oldCurve)
                    ' If the new curve's color matches the curve being appended, it moves on to
                    ' the next color so it stays distinct from its sources.
                    If c.ZedGraphColor.Equals(oldCurve.ZedGraphColor) Then
                        c.ZedGraphColor = ch.GetNextColor(oldCurve.ZedGraphColor)
                    End If
                    ' This is set only from the second curve on, so a single selected curve leads
                    ' to the "No curves" message and the undo entry is withdrawn.
                    performConcat = True
                End If
            Next oldCurve

            If performConcat Then
                _runCollection.CurrentRun.AddCurve(c, True)
                ' When the originals are dropped, the selection is replaced by an empty table,
                ' since it would otherwise still hold curves that are no longer in the run.
                If Not _curveConcatKeepOriginalCheckBox.Checked Then
                    _runCollection.CurrentRun.RemoveCurves(curvesToBeConcatinated)
                    _selectedCurves = New Hashtable
                End If
                UpdateCurveIntervalControls(True)
                PopulateCurvesCheckFlowPanel()
                UpdateChart(True)
            Else
                RemoveLastUndoPoint()
                MsgBox("No curves where concatenated.", MsgBoxStyle.Information, "TraceDrawer")
            End If


        Catch ex As CurveException
            ' The undo entry is withdrawn. Only the overlap type is shown to the user; other
            ' CurveException types end here without a message.
            RemoveLastUndoPoint()
            'Curve overlapping should of been handled by Curve class with message box
            'so programming should never get here right now...
            If ex.Type = CurveException.CurveExceptionType.CurveOverlap Then
                MsgBox("Curve overlap is not allowed.", MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch ex As System.Exception
            RemoveLastUndoPoint()
            OnException(ex)
        Finally
            EnableGUI(True)
            _curveConcatApplyButton.Focus()
        End Try
    End Sub
#End Region 'Concat curve tool

#Region "Subtract/Add curve tool"

    ''' <summary>
    ''' Builds a reference curve as the average of the curves from GetCurvesToOperateOn, subtracts
    ''' it from every curve of the current overlay, and adds each difference as a new curve. The
    ''' reference curve is only an intermediate and is never added to the run.
    ''' </summary>
    Private Sub _curveSubtractionApplyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveSubtractionApplyButton.Click

        Dim reducedCurve As Curve
        Dim subtractedCurve As Curve
        Dim subtractedCurveName As String
        Dim referencedCurve As Curve = Nothing
        Dim curvesToBeRemovedList As New ArrayList
        Dim curvesToBeAddedList As New ArrayList
        Dim i, counter As Integer

        Try
            If TypeOf _runCollection.CurrentRun IsNot Overlay Then
                MsgBox("It is not allowed to add curves to a run, add the data to an overlay.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If
            If GetCurvesToOperateOn.Count = 0 Then
                MsgBox("You must select one or more curves to use as reference.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            EnableGUI(False)
            'Create a reduced curve to be used as reference curve.
            'Subtracting the reference curve from all the curves
            'will reduce the size of the list periodically
            referencedCurve = CType(GetCurvesToOperateOn()(0), Curve).Clone

            'Add new name
            referencedCurve.Name = _runCollection.CurrentRun.GetUniqueCurveName("Reference curve")

            For i = 1 To GetCurvesToOperateOn.Count - 1
                'Add each following curve to the reference curve
                reducedCurve = CType(GetCurvesToOperateOn.Item(i), Curve).Clone
                referencedCurve = referencedCurve.Add( _
                                referencedCurve.Name, reducedCurve)
            Next i
            'Get the average of the effected curves
            referencedCurve.ScaleY(1 / GetCurvesToOperateOn.Count)

            ' This check runs before AddUndo, so rejecting an empty reference needs no undo
            ' cleanup.
            If referencedCurve.NumberOfPoints = 0 Then
                MsgBox("The reference curve does not have any data." & Chr(10) & _
                       "Please change your curve selection.", _
                       MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            'Add undo history entry for the curve subtraction
            AddUndo(UNDO_REFERENCE_SUBTRACTION)

            ' The loop only collects curves to add and remove. The run itself changes after the
            ' loop, so its curve collection is not altered while it is being enumerated.
            For Each curveToBeSubtracted As Curve In _runCollection.CurrentRun.Curves
                ' A curve is skipped only when it is the single selected curve. With several
                ' selected curves, each of them is also subtracted from the average.
                If GetCurvesToOperateOn.Count = 1 AndAlso GetCurvesToOperateOn.Item(0) Is curveToBeSubtracted Then
                    'The reference curve does not need any operation
                Else
                    subtractedCurveName = curveToBeSubtracted.Name & " - " & referencedCurve.Name
                    ' For a curve A, the first candidate name is "A - Reference curve". If that is
                    ' taken, the counter goes to 2 and the candidates become "A - Reference
                    ' curve(2)", "(3)" and so on, until ContainsCurve finds a free name.
                    counter = 1
                    'Search for new curve name that is not already taken
                    While _runCollection.CurrentRun.ContainsCurve(subtractedCurveName)
                        counter += 1
                        subtractedCurveName = curveToBeSubtracted.Name & " - " & referencedCurve.Name + "(" + counter.ToString + ")"
                    End While

                    'Subtract the referenceCurve from the current curve
                    subtractedCurve = curveToBeSubtracted.Subtract(subtractedCurveName, referencedCurve)

                    ' Nothing has been added or removed yet at this point, so stopping leaves the
                    ' run as it was.
                    If subtractedCurve.NumberOfPoints = 0 Then
                        MsgBox("The subtracted curve will not have any data." & Chr(10) & _
                               "Please change your curve selection.", _
                                MsgBoxStyle.Information, "TraceDrawer")
                        RemoveLastAddUndoPoint()
                        Exit Sub
                    End If

                    'Add the subtracted curve
                    curvesToBeAddedList.Add(subtractedCurve)
                End If

                ' This test sits outside the If above. When originals are not kept, every curve of
                ' the run is queued for removal, including a single reference curve that was not
                ' subtracted from.
                If Not _curveSubtractionKeepOriginalCheckbox.Checked Then
                    curvesToBeRemovedList.Add(curveToBeSubtracted)
                End If
            Next curveToBeSubtracted

            'Add the new curves to the current run
            _runCollection.CurrentRun.AddCurves(curvesToBeAddedList)

            'Remove the original curves that were subtracted from
            If Not _curveSubtractionKeepOriginalCheckbox.Checked Then
                _runCollection.CurrentRun.RemoveCurves(curvesToBeRemovedList)

                'Reset Selected curve list 
                ClearCurveSelection()
            End If

            ' This is the same self-assignment of ColorBy that the split tool uses to update the
            ' curve colors, now applied to the changed set of curves.
            _runCollection.CurrentRun.ColorBy = _runCollection.CurrentRun.ColorBy
            UpdateCurveSubtractionControls()
            PopulateCurvesCheckFlowPanel()
            UpdateCurveIntervalControls(True)
            UpdateChart(False)

        Catch ex As System.Exception
            OnException(ex)
            RemoveLastUndoPoint()
        Finally
            EnableGUI(True)
            Me._curveSubtractionApplyButton.Focus()
        End Try

    End Sub
#End Region 'Subtract curve tool

#Region "Data reduction tool"
    ''' <summary>
    ''' Thins out each curve in _selectedCurves, not the list from GetCurvesToOperateOn, by passing
    ''' the typed integer factor to ReduceFrequency. Only overlays are accepted, and the factor must
    ''' be at least 2.
    ''' </summary>
    Private Sub _dataReductionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _dataReductionButton.Click
        Dim c As Curve
        Dim factor As Integer
        Try
            'Check if an Overlay is selected not run
            If TypeOf _runCollection.CurrentRun IsNot Overlay Then
                MsgBox("Curve data reduction is only allowed in overlays.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            ' OrElse stops at a failed parse, so factor is compared only when it holds a parsed
            ' integer. Values such as 0, 1 or negative numbers are rejected.
            If Not CheckIntegerInput(_dataReductionFactorTextBoxEx, factor) OrElse _
               factor <= 1 Then
                MsgBox("The reduction factor must be an integer larger than one.", MsgBoxStyle.Information, "TraceDrawer")
                _dataReductionFactorTextBoxEx.SelectAll()
                _dataReductionFactorTextBoxEx.Focus()
                Exit Sub
            End If
            'Add undo history entry for the data reduction
            AddUndo(UNDO_REDUCE_DATA)
            'Reduce all selected curves and keep the original or the first data point
            'of every reduced curve
            For Each c In _selectedCurves.Values
                'Reduce the data 
                c.ReduceFrequency(factor)
            Next c

            ' The miniature and the chart are redrawn from the reduced data.
            UpdateMiniChartData(_runCollection.CurrentRun)
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The same live check as the other tool textboxes, but for whole numbers.
    ''' </summary>
    Private Sub _dataReductionFactorTextBoxEx_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _dataReductionFactorTextBoxEx.TextChanged
        Try
            CheckIntegerInput(_dataReductionFactorTextBoxEx)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
#End Region 'Data reduction tool

#Region "Differentiation tool"

    ''' <summary>
    ''' Replaces every curve of an overlay with its derivative. With the new-overlay box ticked, the
    ''' current run is first placed in a newly created overlay that becomes the current run, and
    ''' only that overlay's curves are replaced. Otherwise the current run must itself be an overlay
    ''' and is changed in place.
    ''' </summary>
    Private Sub _derivativeApplyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _derivativeApplyButton.Click
        Dim currentCurve As Curve = Nothing
        Dim differentiatedList As New ArrayList
        Dim differentiatedOverlay As Overlay = Nothing
        Dim prevAxisUnits As Run.XAxisUnits

        Try
            If _runCollection.CurrentRun.Curves.Count = 0 Then
                MsgBox("There are no curves in the current run.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If
            If _derivativeNewOverlayCheckBox.Checked Then
                'Add the currentRun to a new Overlay 
                differentiatedOverlay = New Overlay( _
                                        _runCollection.GetUniqueDisplayname( _
                                        "Differentiated " & _runCollection.CurrentRun.DisplayName), "", _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)
                ' The order matters. The new overlay is added to the collection and the miniatures
                ' are rebuilt, then the current run is added to it, and only after that is it made
                ' current. The run is read from CurrentRun before SetRunAsCurrentRun changes it.
                _runCollection.AddRun(differentiatedOverlay)
                Me.PopulateMiniatures(False)
                differentiatedOverlay.AddRun(_runCollection.CurrentRun, False)
                SetRunAsCurrentRun(differentiatedOverlay, True)
            Else
                If TypeOf _runCollection.CurrentRun IsNot Overlay Then
                    MsgBox("Curve data differentation is only allowed in overlays.", MsgBoxStyle.Information, "TraceDrawer")
                    Exit Sub
                Else
                    differentiatedOverlay = CType(_runCollection.CurrentRun, Overlay)
                End If
            End If

            EnableGUI(False)
            'Add undo history entry for the differentiation
            AddUndo(UNDO_DIFFERENTIATE_RUN)
            ' The x unit is switched to seconds for the differentiation and restored afterwards,
            ' so the slopes are taken per second whatever unit is shown. This matches the "/s"
            ' added to the y label.
            prevAxisUnits = differentiatedOverlay.XAxisUnit
            differentiatedOverlay.SetXAXisUnit(Run.XAxisUnits.Seconds)

            ' All derivatives are computed before RemoveAllCurves, so a curve that throws here
            ' leaves the overlay's curves in place.
            For Each currentCurve In differentiatedOverlay.Curves
                differentiatedList.Add(currentCurve.Differentiate())
            Next currentCurve
            differentiatedOverlay.RemoveAllCurves()
            ' At this point CurrentRun is the same object as differentiatedOverlay in both
            ' branches.
            _runCollection.CurrentRun.AddCurves(differentiatedList)
            differentiatedOverlay.SetXAXisUnit(prevAxisUnits)

            ' Each run of the tool adds another "/s", so differentiating twice gives a label
            ' ending in "/s/s".
            differentiatedOverlay.YAxisLabel = differentiatedOverlay.YAxisLabel & "/s"
            UpdateMiniChartData(_runCollection.CurrentRun)
            UpdateChart(False)

        Catch ex As CurveException
            ' The x unit goes back to the unit that was shown, and the undo entry is withdrawn.
            differentiatedOverlay.SetXAXisUnit(prevAxisUnits)
            RemoveLastUndoPoint()
            ' currentCurve is declared outside the loop, so here it still holds the curve whose
            ' Differentiate call failed, and its name can be shown. Exit Sub inside the Catch
            ' still runs the Finally block.
            If ex.Type = CurveException.CurveExceptionType.NotEnoughDataPoints Then
                MsgBox("At least three consecutive points are needed to perform this action. " & _
                       "Not enough data points in curve: " & Chr(13) & Chr(10) & currentCurve.Name, _
                       MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            Else
                OnException(ex)
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            EnableGUI(True)
            Me._derivativeApplyButton.Focus()
        End Try
    End Sub
#End Region 'Differentiation tool

#End Region 'Tool events

#Region "Overlay collapsible panel events"
    ''' <summary>
    ''' When the overlay panel opens, its height is taken from another panel: from the run panel if
    ''' the evaluation panel is collapsed, otherwise from the evaluation panel. A donor that cannot
    ''' give the full amount hands over what it can spare above its minimized height and collapses.
    ''' </summary>
    Private Sub _overlayCollapsiblePanel_OnMaximized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _overlayCollapsiblePanel.OnMaximized

        'If the run controls are expanded then collaps them if there is not enought room
        If _evaluationCollapsiblePanel.isMinimized Then
            ' Example: run height 300, minimized height 30 and overlay maximized height 200 leave
            ' 70 to spare, so the run panel shrinks to 100. At run height 200 the result is -30,
            ' so the overlay gets 170 and the run panel is minimized.
            If (_runCollapsiblePanel.Height - _runCollapsiblePanel.MinimizedHeight - _overlayCollapsiblePanel.MaximizedHeight) < 0 Then
                _overlayCollapsiblePanel.Height = _runCollapsiblePanel.Height - _runCollapsiblePanel.MinimizedHeight
                _runCollapsiblePanel.isMinimized = True
            Else
                _runCollapsiblePanel.Height -= _overlayCollapsiblePanel.MaximizedHeight
            End If
        Else
            If (_evaluationCollapsiblePanel.Height - _evaluationCollapsiblePanel.MinimizedHeight - _overlayCollapsiblePanel.MaximizedHeight) < 0 Then
                _overlayCollapsiblePanel.Height = _evaluationCollapsiblePanel.Height - _evaluationCollapsiblePanel.MinimizedHeight
                _evaluationCollapsiblePanel.isMinimized = True
            Else
                _evaluationCollapsiblePanel.Height -= _overlayCollapsiblePanel.MaximizedHeight
            End If
        End If
    End Sub
#End Region 'Overlay collapsible panel events

#Region "Evaluation panel resize events"

    ''' <summary>
    ''' The height freed by collapsing the evaluation panel, its Height minus its minimized height,
    ''' is given to the overlay panel.
    ''' </summary>
    Private Sub _evaluationCollapsiblePanel_OnMinimize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _evaluationCollapsiblePanel.OnMinimized
        Dim heightDelta As Integer
        Try
            'Get the delta heigth
            heightDelta = _evaluationCollapsiblePanel.Height - _evaluationCollapsiblePanel.MinimizedHeight
            _overlayCollapsiblePanel.Height += heightDelta

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opening the evaluation panel takes its extra height, maximized minus minimized, from the
    ''' overlay panel, but not down to or below the overlay's minimized height. Example: a delta of
    ''' 150 on an overlay height of 400 gives 250. On an overlay height of 160 the result 10 would
    ''' fall below a minimized height of 30, so the overlay is set to 30.
    ''' </summary>
    Private Sub _evaluationCollapsiblePanel_OnMaximize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _evaluationCollapsiblePanel.OnMaximized
        Dim heightDelta As Integer
        Try
            'Get the delta heigth
            heightDelta = _evaluationCollapsiblePanel.MaximizedHeight - _evaluationCollapsiblePanel.MinimizedHeight

            If (_overlayCollapsiblePanel.Height - heightDelta) > _overlayCollapsiblePanel.MinimizedHeight Then
                _overlayCollapsiblePanel.Height -= heightDelta
            Else
                'Fully maximize the Overlay panel
                _overlayCollapsiblePanel.Height = _overlayCollapsiblePanel.MinimizedHeight
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region 'Evaluation panel resize events

#Region "Run panel resize events"

#Region "Handle RunPanel resize impact on EvaluationPanel"
    ''' <summary>
    ''' _minimizeRunPanel carries state from this event to OnMinimized. It records that the
    ''' evaluation panel was already collapsed when the run panel began to collapse.
    ''' </summary>
    Private Sub _runCollapsiblePanel_OnMinimizing(ByVal sender As Object, ByVal e As EventArgs) Handles _runCollapsiblePanel.OnMinimizing
        'Runpanel is minimizing so make sure the evaluation panel will also be minimized when done
        If _evaluationCollapsiblePanel.isMinimized Then
            _minimizeRunPanel = True
        End If
    End Sub

    Private Sub _runCollapsiblePanel_OnMinimized(ByVal sender As Object, ByVal e As EventArgs) Handles _runCollapsiblePanel.OnMinimized
        ' The flag is cleared right after use, so a later minimize does not act on an old value.
        If _minimizeRunPanel Then
            _evaluationCollapsiblePanel.isMinimized = True
            _minimizeRunPanel = False
        End If
    End Sub
    ''' <summary>
    ''' With the evaluation panel collapsed, the room the run panel now needs, its height minus the
    ''' evaluation panel's minimized height, is taken from the overlay panel.
    ''' </summary>
    Private Sub _runCollapsiblePanel_OnMaximized(ByVal sender As Object, ByVal e As EventArgs) Handles _runCollapsiblePanel.OnMaximized

        If _evaluationCollapsiblePanel.isMinimized Then
            'Runpanel is maximizing so the evaluation panel will not minimize
            _overlayCollapsiblePanel.Height -= (_runCollapsiblePanel.Height - _evaluationCollapsiblePanel.MinimizedHeight)
        End If
    End Sub

#End Region


#End Region 'Run panel resize events

#Region "Cursor 1 and 2 events"
    ''' <summary>
    ''' Lets the user type an x position for cursor 1. Text that parses under the current culture
    ''' moves the cursor line and its name label to that x and redraws the chart. Text that does not
    ''' parse only turns red, and the cursor stays where it was.
    ''' </summary>
    Private Sub _cursor1FeedbackControl_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cursor1FeedbackControl.TextChanged
        Try

            ' While _cursorsSetByCode is True the text change is ignored, so text written while
            ' the flag is set does not move the cursor.
            If _cursorsSetByCode Then Exit Sub
            Dim value As Double
            'Check if control contains a valid value
            If Double.TryParse(Me._cursor1FeedbackControl.Text, NumberStyles.Float, NumberFormatInfo.CurrentInfo, value) Then
                Me._cursor1FeedbackControl.ForeColor = Control.DefaultForeColor
                ' The line and its label get the same x, so the name stays with the cursor.
                Me._cursor1.Location.X = value
                Me._cursor1Name.Location.X = value
                Me._chart.Refresh()
            Else
                Me._cursor1FeedbackControl.ForeColor = Color.Red
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The same handling as for cursor 1, applied to cursor 2 and its label.
    ''' </summary>
    Private Sub _cursor2FeedbackControl_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cursor2FeedbackControl.TextChanged
        Try

            If _cursorsSetByCode Then Exit Sub
            Dim value As Double
            'Check if control contains a valid value
            If Double.TryParse(Me._cursor2FeedbackControl.Text, NumberStyles.Float, NumberFormatInfo.CurrentInfo, value) Then
                Me._cursor2FeedbackControl.ForeColor = Control.DefaultForeColor
                Me._cursor2.Location.X = value
                Me._cursor2Name.Location.X = value
                Me._chart.Refresh()
            Else
                Me._cursor2FeedbackControl.ForeColor = Color.Red
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region 'Cursor 1 and 2 events

#Region "Set tool dependent parameters"

    ''' <summary>
    ''' Opening the x extents panel first closes the tool panel that was open, then marks the
    ''' extents tool as active, passes its apply button to SetCurrentAcceptButton and sets up the
    ''' cursors for this tool.
    ''' </summary>
    Private Sub _curveXAxisExtentsPanel_OnMaximize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveXAxisExtentsPanel.OnMaximized
        Try
            MinimizeCurrentMaximizedPanel()
            _activeTool = Tool.CurveExtents
            SetCurrentAcceptButton(_curveExtentsApplyButton)
            SetCursorControl()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region 'Set tool dependent parameters

End Class
