#Region " Imports "

Imports System.IO
Imports System.Data.SqlClient
Imports ZedGraph

#End Region ' Imports

Partial Public Class OpenLTDataForm
    Inherits Form

#Region " Private Methods "

    ''' <summary>
    ''' Builds one curve of peak minus background signal over the whole run, with time in minutes
    ''' from the first data point. Blocks are grouped by the part of their name before the first
    ''' colon. Each new group can get a gap point and always gets one event marker at its first
    ''' appended point. The curve is recorded in _createdChartCurves under its name, so a second
    ''' call before that table is reset makes Hashtable.Add throw on the duplicate key. The result
    ''' is a one-item list so callers can treat it like the multi-curve builders.
    ''' </summary>
    Private Function CreateUserCurves(ByVal runId As String, ByVal halflife As Double) As ArrayList

        Dim posCurves As ArrayList = New ArrayList
        Dim blockName As String = ""
        Dim timeOffset As Double
        Dim value As Double
        Dim timeStamp As DateTime
        Dim namedEvent As Boolean
        Dim eventName As String
        ' The curve name joins the peak and background position names, e.g. "3-0" for peak "3" and
        ' background "0".
        Dim positionCurve As Curve = New Curve(_ltData.myPeakstr & "-" & _ltData.myBgstr, "", runId, Color.Black)
        ' True until the time origin has been taken from the first block; it also keeps a gap
        ' point from being added before any real data exists.
        Dim firstDataPointAdded As Boolean = True
        Dim bgData() As Double = Nothing
        Dim peakData() As Double = Nothing
        Dim timeData() As DateTime = Nothing

        ' Starts True so the very first appended point gets an event marker.
        namedEvent = True

        ' The progress bar advances once per block, so its range covers the block count.
        _progressForm.ProgressMax = _ltData.blocks.Length - 1
        _progressForm.Progress = 0
        For Each block As LigandTracerBlock In _ltData.blocks
            ' Only the text before the first colon identifies a group, so "Wash:1" and "Wash:2"
            ' count as one group and produce no gap or event between them.
            If Not blockName.Equals(block.myName.Split(CChar(":"))(0)) Then
                blockName = block.myName.Split(CChar(":"))(0)
                If Not firstDataPointAdded Then
                    ' Timestamps are in minutes, so the added offset is 1/600 of a minute, 0.1
                    ' second after the last point. ZedGraph treats a Double.MaxValue value as a
                    ' missing point, which breaks the line between groups.
                    If _blockGappedData Then
                        positionCurve.AppendDataPoint(timeOffset + 0.0016666666666666668, Double.MaxValue)
                    End If
                    namedEvent = True
                End If
            End If

            ' Continuous mode reads per-sample arrays for the block and adds every sample; block
            ' mode adds a single value per block. The continuous branch passes _ltData.myHalflife,
            ' the block branch passes the halflife argument.
            If _continuosData Then
                ' Background and peak arrays are read into separate buffers, but both reads refill
                ' the same timeData array; the peak read's times are the ones paired with both
                ' value arrays below.
                _ltData.getContData(block, _ltData.myBgstr, timeData, bgData, _ltData.myHalflife)
                _ltData.getContData(block, _ltData.myPeakstr, timeData, peakData, _ltData.myHalflife)
                Dim pointCtr As Integer

                For pointCtr = 0 To peakData.Length - 1
                    ' The time origin is the first sensor timestamp of the first block, so later
                    ' offsets are relative to the start of the run, not of each block.
                    If firstDataPointAdded AndAlso pointCtr = 0 Then
                        timeStamp = block.dSensorSignalTimestamp(0)
                        firstDataPointAdded = False
                    End If

                    ' Samples are paired by index, so bgData must be at least as long as peakData
                    ' for this loop.
                    value = peakData(pointCtr) - bgData(pointCtr)
                    timeOffset = timeData(pointCtr).Subtract(timeStamp).TotalMinutes

                    positionCurve.AppendDataPoint(timeOffset, value)

                    If namedEvent Then
                        ' A name with a "|" uses the text after the first "|" as the event label,
                        ' e.g. "Wash:1|Buffer" gives "Buffer"; otherwise the whole block name is
                        ' used. Either label is passed through GetUniqueEventName before being
                        ' attached.
                        If block.myName.Split(CChar("|")).Length > 1 Then
                            eventName = positionCurve.GetUniqueEventName(block.myName.Split(CChar("|"))(1))
                        Else
                            eventName = positionCurve.GetUniqueEventName(block.myName)
                        End If
                        positionCurve.AddCurveEvent(New CurveEvent(eventName, timeOffset, positionCurve))
                        ' Cleared so only the first point of a group is marked; it is set again
                        ' when the next group starts.
                        namedEvent = False
                    End If
                Next
            Else
                If firstDataPointAdded Then
                    ' In block mode the origin is the first block's own timestamp; each later
                    ' block is placed by its timestamp difference in minutes.
                    timeStamp = block.myTimeStamp
                    firstDataPointAdded = False
                End If

                value = _ltData.getSignal(block, halflife)
                timeOffset = block.myTimeStamp.Subtract(timeStamp).TotalMinutes

                positionCurve.AppendDataPoint(timeOffset, value)

                If namedEvent Then
                    If block.myName.Split(CChar("|")).Length > 1 Then
                        eventName = positionCurve.GetUniqueEventName(block.myName.Split(CChar("|"))(1))
                    Else
                        eventName = positionCurve.GetUniqueEventName(block.myName)
                    End If
                    positionCurve.AddCurveEvent(New CurveEvent(eventName, timeOffset, positionCurve))
                    namedEvent = False
                End If
            End If

            _progressForm.Progress += 1
        Next

        ' Registering the curve here lets later builders check for it by name.
        _createdChartCurves.Add(positionCurve.Name, positionCurve)
        posCurves.Add(positionCurve)

        Return posCurves
    End Function

    ''' <summary>
    ''' Builds one curve per position chosen in _activeListBox. When a reference position is chosen,
    ''' each curve is replaced by the result of Subtract against that reference, named
    ''' "position-reference", e.g. "4-0". Unlike the other builders, these curves are not added to
    ''' _createdChartCurves.
    ''' </summary>
    Private Function CreateSelectedPositionCurves(ByVal runId As String, ByVal halflife As Double) As ArrayList
        Dim newCurves As New ArrayList
        Dim pos As String
        Dim posCurve As Curve
        Dim referenceCurve As Curve = Nothing
        Dim useReference As Boolean = False

        ' Get reference curve
        If _referenceComboBox.SelectedIndex > 0 Then
            ' Index 0 of the reference combo means no reference, so subtraction applies only from
            ' index 1 on. The reference curve is built once and reused for every selected
            ' position.
            referenceCurve = GetCurveForPosition(runId, _referenceComboBox.SelectedItem.ToString, halflife)
            useReference = True
        End If

        For Each pos In _activeListBox.SelectedItems
            posCurve = GetCurveForPosition(runId, pos, halflife)
            If useReference Then
                ' The curve name and description are overwritten, so the returned curve no longer
                ' carries the raw position name.
                posCurve = posCurve.Subtract(posCurve.Name & "-" & referenceCurve.Name, referenceCurve)
                posCurve.Description = "Reference subtracted data " & posCurve.Name
            End If
            newCurves.Add(posCurve)
        Next

        Return newCurves
    End Function
    ''' <summary>
    ''' Builds a curve for every stop in the round, numbered from 0, each with its own color and
    ''' symbol from the rotators, and registers each in _createdChartCurves.
    ''' </summary>
    Private Function CreateAllPositionCurves(ByVal runId As String, ByVal halflife As Double) As ArrayList
        Dim posCurves As ArrayList = New ArrayList
        Dim posCurve As Curve
        Dim curveColorRotator As ColorRotator = New ColorRotator()
        Dim symbolRotator As ColorSymbolRotator = New ColorSymbolRotator()
        Dim holeCtr As Integer

        ' GetCurveForPosition advances the progress bar once per block, and it is called once per
        ' stop, so the range is stops times blocks; with 4 stops and 50 blocks, 200 steps.
        _progressForm.ProgressMax = _ltData.myStopsPerRound * _ltData.blocks.Length
        _progressForm.Progress = 0

        ' Hole 0 is maxpeak hole
        For holeCtr = 0 To _ltData.myStopsPerRound - 1
            posCurve = GetCurveForPosition(runId, holeCtr.ToString, halflife)
            posCurve.ZedGraphColor = curveColorRotator.GetNextColor
            posCurve.ZedGraphSymbol = symbolRotator.NextSymbol
            _createdChartCurves.Add(posCurve.Name, posCurve)
            posCurves.Add(posCurve)
        Next

        Return posCurves
    End Function
    ''' <summary>
    ''' Builds the curve for one position from the run's blocks, using the same grouping, gap and
    ''' event rules as CreateUserCurves but with the raw peak value and no background subtraction.
    ''' It does not register the curve and does not set color or symbol; callers do that. It throws
    ''' for a numeric position outside the accepted range.
    ''' </summary>
    Private Function GetCurveForPosition(ByVal runId As String, ByVal position As String, ByVal halflife As Double) As Curve
        Dim blockName As String = ""
        Dim firstPoint As Boolean
        Dim timeOffset As Double
        Dim timeStamp As DateTime
        Dim value As Double
        Dim namedEvent As Boolean
        Dim eventName As String
        Dim holePos As Integer
        Dim positionCurve As Curve
        Dim peakData() As Double = Nothing
        Dim timeData() As DateTime = Nothing

        ' "Max" and "Min" skip the range check and are passed on as position names unchanged.
        If position <> "Max" AndAlso position <> "Min" Then
            ' Val reads the leading number of the text, so "12" gives 12; the check below rejects
            ' values below 0 or above myStopsPerRound.
            holePos = CInt(Val(position))
            If holePos < 0 OrElse holePos > _ltData.myStopsPerRound Then
                Throw New Exception("Unknown position: " & position.ToString)
            End If
        End If

        Dim posName As String = position.ToString
        positionCurve = New Curve(position.ToString, "Data from position & " & position.ToString, runId, Color.Black)

        firstPoint = True
        namedEvent = True
        For Each block As LigandTracerBlock In _ltData.blocks
            If Not blockName.Equals(block.myName.Split(CChar(":"))(0)) Then
                blockName = block.myName.Split(CChar(":"))(0)
                If Not firstPoint Then
                    If _blockGappedData Then
                        ' The gap point sits 1/600 of a minute after the previous point with a
                        ' Double.MaxValue value, which ZedGraph draws as a break in the line.
                        positionCurve.AppendDataPoint(timeOffset + 0.0016666666666666668, Double.MaxValue)
                    End If
                    namedEvent = True
                End If
            End If

            If _continuosData Then
                ' Reads this position's samples and their timestamps for the block; the halflife
                ' is passed through to the read.
                _ltData.getContData(block, posName, timeData, peakData, halflife)

                For pointCtr As Integer = 0 To peakData.Length - 1
                    ' As in CreateUserCurves, the first block's first sensor timestamp is the zero
                    ' of the time axis.
                    If firstPoint AndAlso pointCtr = 0 Then
                        timeStamp = block.dSensorSignalTimestamp(0)
                        firstPoint = False
                    End If

                    value = peakData(pointCtr)
                    timeOffset = timeData(pointCtr).Subtract(timeStamp).TotalMinutes

                    positionCurve.AppendDataPoint(timeOffset, value)

                    If namedEvent Then
                        If block.myName.Split(CChar("|")).Length > 1 Then
                            eventName = positionCurve.GetUniqueEventName(block.myName.Split(CChar("|"))(1))
                        Else
                            eventName = positionCurve.GetUniqueEventName(block.myName)
                        End If
                        positionCurve.AddCurveEvent(New CurveEvent(eventName, timeOffset, positionCurve))
                        namedEvent = False
                    End If
                Next
            Else
                If firstPoint Then
                    timeStamp = block.myTimeStamp
                    firstPoint = False
                End If

                ' Block mode uses one peak value per block at the block timestamp.
                value = _ltData.getPeak(block, posName, halflife)
                timeOffset = block.myTimeStamp.Subtract(timeStamp).TotalMinutes

                positionCurve.AppendDataPoint(timeOffset, value)

                If namedEvent Then
                    If block.myName.Split(CChar("|")).Length > 1 Then
                        eventName = positionCurve.GetUniqueEventName(block.myName.Split(CChar("|"))(1))
                    Else
                        eventName = positionCurve.GetUniqueEventName(block.myName)
                    End If
                    positionCurve.AddCurveEvent(New CurveEvent(eventName, timeOffset, positionCurve))
                    namedEvent = False
                End If
            End If

            ' One step per block, matching the range set by CreateAllPositionCurves.
            _progressForm.Progress += 1
        Next

        Return positionCurve
    End Function
    ''' <summary>
    ''' Builds a curve of block temperature against minutes since the first block, with a line break
    ''' between block groups. It returns Nothing when a temperature curve is already registered, so
    ''' callers must handle a missing result. It registers the new curve in _createdChartCurves.
    ''' </summary>
    Private Function CreateTemperatureCurve(ByVal runId As String) As Curve
        Dim blockName As String = ""
        Dim blockCounter As Integer
        Dim temperatureCurve As Curve
        Dim firstPoint As Boolean
        Dim timeOffset As Double
        Dim temperature As Double
        Dim dataTimeStamp As DateTime
        Dim curveColorRotator As ColorRotator = New ColorRotator()
        Dim symbolRotator As ColorSymbolRotator = New ColorSymbolRotator()

        If _createdChartCurves.ContainsKey(_TEMP_CURVE_NAME) Then
            Return Nothing
        End If

        temperatureCurve = New Curve(_TEMP_CURVE_NAME, "", runId, Color.Black)
        firstPoint = True

        For Each block As LigandTracerBlock In _ltData.blocks
            ' The time origin comes from the first block's timestamp, even in continuous mode.
            If blockCounter = 0 Then
                dataTimeStamp = block.myTimeStamp
            End If
            If Not blockName.Equals(block.myName.Split(CChar(":"))(0)) Then
                blockName = block.myName.Split(CChar(":"))(0)
                ' The first group starts without a break; each later group first gets a break
                ' point.
                If firstPoint Then
                    firstPoint = False
                Else
                    ' Here the gap point sits 1/60 of a minute, one second, after the previous
                    ' point, and it is added whether or not _blockGappedData is set.
                    temperatureCurve.AppendDataPoint(timeOffset + 0.016666666666666666, Double.MaxValue)
                End If
            End If

            timeOffset = block.myTimeStamp.Subtract(dataTimeStamp).TotalMinutes
            temperature = block.myTemperature

            temperatureCurve.AppendDataPoint(timeOffset, temperature)
            blockCounter += 1
        Next

        temperatureCurve.ZedGraphColor = curveColorRotator.GetNextColor
        temperatureCurve.ZedGraphSymbol = symbolRotator.NextSymbol
        _createdChartCurves.Add(temperatureCurve.Name, temperatureCurve)
        Return temperatureCurve
    End Function
    ''' <summary>
    ''' Copies the run's name, description and axis labels into the property controls and shows its
    ''' property collection in the grid.
    ''' </summary>
    Private Sub UpdateProperties()
        ' The mode suffixes build up in order, so continuous plus gapped data gives a name such as
        ' "run1_continous_gapped".
        Dim continousGappedToken As String = ""

        If _continuosData Then
            continousGappedToken &= "_continous"
        End If
        If _blockGappedData Then
            continousGappedToken &= "_gapped"
        End If

        _nameTextbox.Text = Path.GetFileNameWithoutExtension(_run.DisplayName) & continousGappedToken
        _descriptionTextBox.Text = _run.Description
        _yAxisUnitTextBox.Text = _run.YAxisLabel
        _xAxisUnitComboBox.SelectedItem = _run.XAxisUnit

        _runPropertyGrid.SelectedObject = _run.GetPropertyCollection(False)
        _runPropertyGrid.Refresh()
    End Sub
    ''' <summary>
    ''' Sets titles from the run; when redrawCurves is True it rebuilds the chart's curve list from
    ''' the list view before refreshing.
    ''' </summary>
    Private Sub UpdateChart(ByVal redrawCurves As Boolean)
        ' Update Chart title and axis titles
        _chart.GraphPane.Title.Text = _run.DisplayName
        _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
        _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel

        If redrawCurves Then
            DrawCurves()
        End If

        ' Redraw the chart 
        _chart.Refresh()
    End Sub
    ''' <summary>
    ''' Rebuilds the chart from the curves list view, in list order, using each item's Tag as its
    ''' Curve. When the event checkbox is set, every event of every curve is also drawn. Both
    ''' ZedGraph lists are cleared first, so calling this again never duplicates items; the coordinate
    ''' label is put back.
    ''' </summary>
    Private Sub DrawCurves()
        Dim curveItem As ListViewItem
        Dim updatedCurve As Curve = Nothing

        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()
        _chart.GraphPane.GraphObjList.Add(_coords)

        For Each curveItem In _curvesListViewEx.Items
            updatedCurve = CType(curveItem.Tag, Curve)
            ' Each Curve supplies its own ZedGraph curve object, which is added directly to the
            ' pane.
            _chart.GraphPane.CurveList.Add(updatedCurve.ZedGraphCurve)

            ' Add event flags
            If _showCurveEventsCheckBox.Checked Then
                Dim currentEvent As CurveEvent

                For Each currentEvent In updatedCurve.CurveEvents
                    ' Event items go in at position 0 of CurveList, ahead of all data curves,
                    ' while their labels go into GraphObjList.
                    _chart.GraphPane.CurveList.Insert(0, currentEvent.ZedgraphItem)
                    _chart.GraphPane.GraphObjList.Add(currentEvent.ZedgraphItemName)
                Next
            End If
        Next

        ' The titles are reset only when at least one curve was drawn; with an empty list they
        ' keep whatever they showed before.
        If Not updatedCurve Is Nothing Then
            _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
            _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel
        End If
    End Sub
    ''' <summary>
    ''' Shows a single chart position, formatted with the user's number format.
    ''' </summary>
    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        _coords.Text = String.Format("({0},{1})", xCoord.ToString(Global._preferences.NumberFormat), yCoord.ToString(Global._preferences.NumberFormat))
    End Sub
    ''' <summary>
    ''' Shows a base point and a second, relative pair side by side in the form "(x,y) : (dx,dy)".
    ''' </summary>
    Private Sub UpdateCoords(ByVal xBase As Double, ByVal yBase As Double, ByVal relativeX As Double, ByVal relativeY As Double)
        _coords.Text = String.Format("({0},{1}) : ({2},{3})", _
                                     xBase.ToString(Global._preferences.NumberFormat), _
                                     yBase.ToString(Global._preferences.NumberFormat), _
                                     relativeX.ToString(Global._preferences.NumberFormat), _
                                     relativeY.ToString(Global._preferences.NumberFormat))
    End Sub
    ''' <summary>
    ''' Zooms the chart out to show all data. With keepZoomStack True, the zoom history survives:
    ''' the current view is pushed and the stack is cloned, the stack is cleared after zooming out,
    ''' then the clone is pushed back and its top popped onto the pane. With False, the history is
    ''' simply discarded.
    ''' </summary>
    Private Sub ZoomToExtents(ByVal keepZoomStack As Boolean)

        Dim newZoomStack As ZoomStateStack = Nothing
        Dim zoomCtr As Integer

        ' Store the current zoomstack
        If keepZoomStack Then
            ' Pushing first puts the current view on top, so the later Pop returns the pane to
            ' this view.
            _chart.GraphPane.ZoomStack.Push(_chart.GraphPane, ZoomState.StateType.Zoom)
            ' The clone is taken before ZoomOutAll and Clear change the live stack.
            newZoomStack = _chart.GraphPane.ZoomStack.Clone
        End If

        ' Zoom out to fit
        _chart.ZoomOutAll(_chart.GraphPane)
        ' Scale the axes to default
        _chart.RestoreScale(_chart.GraphPane)
        ' Invalidate only queues a repaint; the final Refresh forces it.
        _chart.Invalidate()

        ' Empty the zoomstack
        _chart.GraphPane.ZoomStack.Clear()

        If keepZoomStack Then
            ' Restore the original zoomstack
            For zoomCtr = 0 To newZoomStack.Count - 1
                ' Items are pushed in index order, from the bottom of the clone up, which rebuilds
                ' the stack in its original order.
                _chart.GraphPane.ZoomStack.Push(newZoomStack.Item(zoomCtr))
            Next
            ' Restore the real scale (SetScale in SetBounds)
            _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
        End If

        _chart.Refresh()
    End Sub
    ''' <summary>
    ''' Rebuilds the whole view from the file: it reads the mode checkboxes, disposes the old run,
    ''' clears all curve state and the chart, opens the run again, then refreshes the property
    ''' fields, the list, the x-zero setting and the chart. The GUI is disabled throughout and
    ''' re-enabled in Finally, even on failure.
    ''' </summary>
    Private Sub ReloadData()
        Try
            EnableGUI(False)
            ' The checkbox values are copied into fields before OpenRun, because the curve
            ' builders read these fields, not the checkboxes.
            _selectedPositionData = _selectCurveDataCheckBox.Checked
            _continuosData = _continousCheckBox.Checked
            _blockGappedData = _blockGapCheckBox.Checked
            ' The progress form must exist before OpenRun, since the curve builders write their
            ' progress to it.
            _progressForm = New ProgressForm("Opening run: " & _ltData.myFilename)
            _progressForm.Show(Me)
            _progressForm.ProgressOperation = "Reading file..."

            ' Dispose of the current run
            If Not _run Is Nothing Then
                _run.Dispose()
                _run = Nothing
            End If

            ' Dismantle the current run and start fresh
            _createdChartCurves = New Hashtable
            ' The new Hashtable lets the builders register curve names again; reusing the old one
            ' would make Add throw on the first duplicate name.
            _curvesListViewEx.Items.Clear()
            _curvesListViewEx.Refresh()

            _chart.GraphPane.CurveList.Clear()
            _chart.Refresh()

            ' Reload the data (for new settings)
            _run = OpenRun()

            ' The progress form is closed once loading ends, before the slower form updates.
            _progressForm.Hide()
            _progressForm.Dispose()

            ' Update the form
            UpdateProperties()

            ' Update the run overview
            PopulateCurvesListView()

            ' LT2 crap
            _xZeroCheckBox_CheckedChanged(Me, New EventArgs)

            ' A full redraw is needed because the list view was repopulated from the new run.
            UpdateChart(True)

            ' AxisChange rescales the axes to the new data before the final refresh.
            _chart.GraphPane.AxisChange()
            _chart.Refresh()

        Catch ex As Exception
            OnException(ex)
            ' The progress form may not exist if the failure came before it was created.
            If Not _progressForm Is Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If

        Finally
            EnableGUI(True)
        End Try
    End Sub
    ''' <summary>
    ''' Disabling the form and showing a wait cursor blocks input while long work runs; enabling
    ''' restores both and returns focus to the form.
    ''' </summary>
    Private Sub EnableGUI(ByVal enable As Boolean)
        If enable Then
            Me.Cursor = Cursors.Default
            Me.Enabled = True
            Me.Focus()
        Else
            Me.Cursor = Cursors.WaitCursor
            Me.Enabled = False
        End If
    End Sub

#End Region ' Private Methods

#Region " Event Handlers "

#Region "LT2 plate control"

    ''' <summary>
    ''' Shared by the active and reference lists: it redraws the plate highlights from the current
    ''' selections. SubItems(1) holds the position text passed to the plate control.
    ''' </summary>
    Private Sub _lt2ActiveListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _lt2ActiveListView.SelectedIndexChanged, _lt2ReferenceListView.SelectedIndexChanged
        Try
            Dim currentListViewItem As ListViewItem

            ' Highlights are cleared first, so deselected positions lose their marking.
            _lt2PosPlateControl.ClearHighlightedPositions()

            ' Highlight active positions in list
            For Each currentListViewItem In _lt2ActiveListView.SelectedItems
                _lt2PosPlateControl.SetActivePosition(currentListViewItem.SubItems(1).Text)
            Next

            ' Highlight reference position in list
            For Each currentListViewItem In _lt2ReferenceListView.SelectedItems
                _lt2PosPlateControl.SetReferencePosition(currentListViewItem.SubItems(1).Text)
            Next

            ' Redraw the position plate control to update markings
            _lt2PosPlateControl.Invalidate()

            ' Check if both active position(s) and reference position are selected and enable the Add button if so.
            If _lt2ActiveListView.SelectedItems.Count > 0 AndAlso _lt2ReferenceListView.SelectedItems.Count > 0 Then
                ' Add needs at least one active and one reference position; otherwise the button
                ' stays disabled.
                _lt2AddButton.Enabled = True
            Else
                _lt2AddButton.Enabled = False
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' For each selected active position, subtracts the first selected reference curve and records
    ''' the name "active-reference" in _lt2AddedCurveNames. The curve returned by Subtract is not
    ''' kept here; only the name is stored, and ReloadLT2Curves then rebuilds the run's LT2 curves
    ''' before the chart is redrawn.
    ''' </summary>
    Private Sub _lt2AddButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _lt2AddButton.Click
        Dim ltActiveCurve As Curve
        Dim activeIndex As Integer
        Dim referenceCurve As Curve
        Dim newCurve As Curve = Nothing

        Try
            ' Only the first selected reference item is used, even if more are selected.
            referenceCurve = _run.GetCurve(_lt2ReferenceListView.SelectedItems(0).SubItems(1).Text)
            If Not referenceCurve Is Nothing Then
                For activeIndex = 0 To _lt2ActiveListView.SelectedItems.Count - 1
                    ltActiveCurve = _run.GetCurve(_lt2ActiveListView.SelectedItems(activeIndex).SubItems(1).Text)
                    newCurve = Nothing
                    If Not ltActiveCurve Is Nothing Then
                        newCurve = ltActiveCurve.Subtract(ltActiveCurve.Name & "-" & referenceCurve.Name, referenceCurve)
                    End If

                    ' Add curve to list of added curves
                    If Not (newCurve Is Nothing) AndAlso Not _lt2AddedCurveNames.Contains(ltActiveCurve.Name & "-" & referenceCurve.Name) Then
                        _lt2AddedCurveNames.Add(ltActiveCurve.Name & "-" & referenceCurve.Name)
                    End If
                Next
            End If

            ReloadLT2Curves(_run)

            UpdateChart(True)
            _chart.AxisChange()
            _chart.Invalidate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes selected list rows only when their name, taken from SubItems(1), is in
    ''' _lt2AddedCurveNames; other curves are left untouched. The list and chart are rebuilt
    ''' afterwards so removed curves disappear.
    ''' </summary>
    Private Sub _lt2RemoveSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _lt2RemoveSelectedMenuItem.Click
        Dim curveItem As ListViewItem
        Dim curveName As String

        Try
            For Each curveItem In _curvesListViewEx.SelectedItems
                curveName = curveItem.SubItems(1).Text
                If _lt2AddedCurveNames.Contains(curveName) Then
                    _run.RemoveCurve(curveName)
                    _lt2AddedCurveNames.Remove(curveName)
                End If
            Next

            PopulateCurvesListView()
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the new averaging value and rebuilds the LT2 curves only when the value differs from
    ''' the current one, so reselecting the same value does no work.
    ''' </summary>
    Private Sub _lt2AveragingComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _lt2AveragingComboBox.SelectedIndexChanged
        Try
            ' Do not apply changes if they are done while initiating the form.
            If _initiating Then
                Exit Sub
            End If

            ' Update data if averaging parameter has changed.
            If CInt(_lt2AveragingComboBox.SelectedItem) <> _lt2Averaging Then
                _lt2Averaging = CInt(_lt2AveragingComboBox.SelectedItem)

                ReloadLT2Curves(_run)
                UpdateChart(True)
                _chart.AxisChange()
                _chart.Invalidate()
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Applies a decay correction chosen from the nuclide list. A named nuclide takes its half-life
    ''' from NuclideToHalflife; Custom opens a dialog seeded with the current half-life. After any
    ''' accepted change the LT2 curves, the half-life label and the chart are rebuilt.
    ''' </summary>
    Private Sub _lt2NuclideCorrComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _lt2NuclideCorrComboBox.SelectedIndexChanged
        Try
            ' Do not apply changes if they are done while initiating the form.
            If _initiating Then
                Exit Sub
            End If

            Dim selectedNuclide As Nuclide
            Dim halflifeForm As CustomHalflifeFormEx

            selectedNuclide = GetNuclide(_lt2NuclideCorrComboBox.SelectedItem.ToString)

            ' Update if nuclide has changed OR new custom half life value is selected.
            If selectedNuclide <> _lt2NuclideCorr OrElse selectedNuclide = Nuclide.Custom Then
                If selectedNuclide <> Nuclide.Custom Then
                    _lt2NuclideCorr = selectedNuclide
                    _lt2NuclideHalfLife = NuclideToHalflife(_lt2NuclideCorr)
                Else
                    halflifeForm = New CustomHalflifeFormEx
                    If halflifeForm.ShowDialog(_lt2NuclideHalfLife) = DialogResult.OK Then
                        _lt2NuclideHalfLife = halflifeForm.HalflifeValue
                        _lt2NuclideCorr = Nuclide.Custom
                    Else
                        ' On cancel the combo is set back to the previous nuclide's name. This
                        ' raises the handler again, and for a named nuclide that call finds no
                        ' change and exits.
                        _lt2NuclideCorrComboBox.SelectedItem = GetNuclideName(_lt2NuclideCorr)
                    End If
                    halflifeForm.Dispose()

                End If

                ReloadLT2Curves(_run)
                _lt2NuclideHalfTimeLabel.Text = NuclideDecayCorrectionHalfTimeStringWithUnit()
                UpdateChart(True)
                _chart.AxisChange()
                _chart.Invalidate()
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the checkbox into _lt2FluoCorr and rebuilds curves only when the two differ, which
    ''' also ignores events raised while the form is being set up.
    ''' </summary>
    Private Sub _lt2FluoCorrectonCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _lt2FluoCorrectonCheckBox.CheckedChanged
        Try
            ' Do not apply changes if they are done while initiating the form.
            If _initiating Then
                Exit Sub
            End If

            ' Update if fluo correction has changed 
            If _lt2FluoCorrectonCheckBox.Checked <> _lt2FluoCorr Then
                _lt2FluoCorr = _lt2FluoCorrectonCheckBox.Checked

                ReloadLT2Curves(_run)
                UpdateChart(True)
                _chart.AxisChange()
                _chart.Invalidate()
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the in-place editor between cells of the curves list. Tab and Right step forward with
    ''' wrap to the next row's column 1, Left steps back with wrap to the previous row's last
    ''' column, and Up, Down and Return keep the column. A move happens only when EndEditing(True)
    ''' returns True. _editedColumn follows the new cell, so TextChanged knows which column is
    ''' edited.
    ''' </summary>
    Private Sub _editingControl_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _listViewEditTextbox.KeyDown
        Dim editedItem As ListViewItem
        Dim subItemIndex As Integer
        Dim selectionStart As Integer
        Dim handleKey As Boolean = True

        Try

            ' The flag is set only when Shift or Control is pressed alone; either keeps the
            ' existing row selection when moving to another row.
            Dim shiftKeyDown As Boolean = ((e.Modifiers = Keys.Shift) Or (e.Modifiers = Keys.Control))
            editedItem = _curvesListViewEx.LastEditedItem
            subItemIndex = _curvesListViewEx.LastEditedSubItem
            Dim itemCount As Integer = _curvesListViewEx.Items.Count
            ' The column count comes from the edited row, so wrapping uses that row's number of
            ' subitems.
            Dim columnCount As Integer = editedItem.SubItems.Count
            selectionStart = _listViewEditTextbox.SelectionStart

            Select Case e.KeyCode
                Case Keys.Tab
                    If _curvesListViewEx.EndEditing(True) Then
                        If subItemIndex < columnCount - 1 Then
                            _editedColumn = subItemIndex + 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, editedItem, subItemIndex + 1)
                        ElseIf editedItem.Index + 1 < itemCount Then
                            If Not shiftKeyDown Then _curvesListViewEx.SelectedItems.Clear()
                            _curvesListViewEx.Items(editedItem.Index + 1).Selected = True
                            _editedColumn = 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(editedItem.Index + 1), 1)
                        End If
                    End If
                Case Keys.Right
                    ' Only exit cell if nothing is being marked in textbox
                    If _listViewEditTextbox.Text.Length > selectionStart Then
                        handleKey = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            If subItemIndex < columnCount - 1 Then
                                _editedColumn = subItemIndex + 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, editedItem, subItemIndex + 1)
                            ElseIf editedItem.Index + 1 < itemCount Then
                                If Not shiftKeyDown Then _curvesListViewEx.SelectedItems.Clear()
                                _curvesListViewEx.Items(editedItem.Index + 1).Selected = True
                                _editedColumn = 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(editedItem.Index + 1), 1)
                            End If
                        End If
                    End If

                Case Keys.Left
                    ' Only exit cell if nothing is being marked in textbox
                    If selectionStart <> 0 Then
                        handleKey = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            ' Column 0 is never entered by navigation; moving left from column 1
                            ' goes to the previous row.
                            If subItemIndex > 1 Then
                                _editedColumn = subItemIndex - 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, editedItem, subItemIndex - 1)
                            ElseIf editedItem.Index > 0 Then
                                If Not shiftKeyDown Then _curvesListViewEx.SelectedItems.Clear()
                                _curvesListViewEx.Items(editedItem.Index - 1).Selected = True
                                _editedColumn = columnCount - 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(editedItem.Index - 1), columnCount - 1)
                            End If
                        End If
                    End If

                Case Keys.Up
                    If _curvesListViewEx.EndEditing(True) AndAlso editedItem.Index > 0 Then
                        If Not shiftKeyDown Then _curvesListViewEx.SelectedItems.Clear()
                        _curvesListViewEx.Items(editedItem.Index - 1).Selected = True
                        _editedColumn = subItemIndex
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(editedItem.Index - 1), subItemIndex)
                    Else
                        ' Fix for the "trapped in textbox"-bug
                        _curvesListViewEx.Focus()
                    End If

                Case Keys.Return, Keys.Down
                    If _curvesListViewEx.EndEditing(True) AndAlso editedItem.Index < itemCount - 1 Then
                        If Not shiftKeyDown Then _curvesListViewEx.SelectedItems.Clear()
                        _curvesListViewEx.Items(editedItem.Index + 1).Selected = True
                        _editedColumn = subItemIndex
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(editedItem.Index + 1), subItemIndex)
                    Else
                        ' Fix for the "trapped in textbox"-bug
                        _curvesListViewEx.Focus()
                    End If
                Case Else
                    handleKey = False
            End Select

            ' Keys the editor did not handle are passed on to the textbox.
            e.Handled = handleKey
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _listViewEditTextbox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _listViewEditTextbox.TextChanged
        Try
            ' Only column 3 is checked as numeric input; the column index comes from the key
            ' navigation.
            If _editedColumn = _CURVE_LIGAND_CONCENTRATION_COLUMN Then
                CheckNumericInput(_listViewEditTextbox)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _curvesListViewEx_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _curvesListViewEx.ColumnClick
        Try
            ' BeginUpdate and EndUpdate suppress repainting while the sorter reorders the rows.
            _curvesListViewEx.BeginUpdate()
            ' Perform the sort with these new sort options.
            _listViewColumnSorter.SortListView(_curvesListViewEx, e.Column)
            _curvesListViewEx.EndUpdate()

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region ' LT2 plate control

#End Region ' Event Handlers

End Class
