Imports System.Drawing.Imaging
Imports System.IO
Imports System.Math
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Xsl
Imports InteractionMapExport
Imports SourceGrid2
Imports SourceGrid2.Cells.Controllers
Imports ZedGraph


Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI

    ''' <summary>
    ''' Enables the interval editing controls only when there is a current run that is not a
    ''' finalized evaluation tool, the run has at least one curve, and GetCurvesToOperateOn returns
    ''' at least one curve; afterwards the list and the relative-to combo are rebuilt unless
    ''' populateControls is False.
    ''' </summary>
    Private Sub UpdateCurveIntervalControls(Optional ByVal populateControls As Boolean = True)
        Dim noInterval As Boolean
        ' A run that implements IEvaluationTool but is not Finalized still allows interval
        ' editing; only the Finalized state locks it.
        If _runCollection.CurrentRun IsNot Nothing AndAlso TypeOf (_runCollection.CurrentRun) Is IEvaluationTool AndAlso DirectCast(_runCollection.CurrentRun, IEvaluationTool).Finalized Then
            noInterval = True
        End If

        If _runCollection.CurrentRun Is Nothing OrElse noInterval OrElse _runCollection.CurrentRun.Curves.Count < 1 OrElse GetCurvesToOperateOn().Count < 1 Then
            _intervalEndTextBox.Enabled = False
            _intervalStartTextBox.Enabled = False
            _intervalNameTextBox.Enabled = False
            _intervalWidthCheckBox.Enabled = False
            _intervalWidthTextBox.Enabled = False
            _intervalRelativeToCombo.Enabled = False
            _intervalAddButton.Enabled = False
            _intervalRemoveButton.Enabled = False
        Else
            _intervalEndTextBox.Enabled = True
            _intervalStartTextBox.Enabled = True
            _intervalNameTextBox.Enabled = True
            _intervalWidthCheckBox.Enabled = True
            ' The width box follows the checkbox, so a fixed width can only be typed once the user
            ' has ticked it.
            _intervalWidthTextBox.Enabled = _intervalWidthCheckBox.Checked
            _intervalRelativeToCombo.Enabled = True
            _intervalAddButton.Enabled = True
            _intervalRemoveButton.Enabled = True
        End If

        ' This check runs after the block above and overrides it, so Remove depends on whether
        ' intervals are selected; a finalized tool run still keeps Remove disabled.
        If _selectedIntervals.Count > 0 AndAlso Not noInterval Then
            _intervalRemoveButton.Enabled = True
        Else
            _intervalRemoveButton.Enabled = False
        End If

        If populateControls Then
            PopulateCurveIntervalControls()
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds the interval list view from every interval of every visible curve in the current
    ''' run, then rebuilds the relative-to combo and sizes the columns; hidden curves contribute no
    ''' rows.
    ''' </summary>
    Private Sub PopulateCurveIntervalControls()
        Dim col As New ColumnHeader
        Dim curveIndex As Integer
        ' Twelve slots, indexes 0 to 11, one per list view column; the array is refilled for each
        ' interval before a new ListViewItem is built from it.
        Dim values(11) As String
        ' The combo selection is read before the list and combo are rebuilt so that it can be put
        ' back afterwards.
        Dim relativeTo As String = CStr(_intervalRelativeToCombo.SelectedItem)

        _intervalListView.BeginUpdate()

        ' Called inside BeginUpdate so that clearing and re-adding columns and rows repaints once,
        ' at EndUpdate.
        InitializeCurveIntervalListView()

        ' With no current run the list is left empty after initialization, and EndUpdate must
        ' still be called to balance BeginUpdate.
        If _runCollection.CurrentRun Is Nothing Then
            _intervalListView.EndUpdate()
            Return
        End If

        For Each curve As Curve In _runCollection.CurrentRun.Curves
            If curve.Visible Then
                For Each interval As CurveInterval In curve.CurveIntervals
                    values(0) = interval.Name
                    values(1) = interval.Curve.Name
                    values(2) = interval.Curve.LigandConcentration.ToString(_preferences.NumberFormatScientific)
                    values(3) = interval.StartTime.ToString(_preferences.NumberFormat)
                    values(4) = interval.Duration.ToString(_preferences.NumberFormat)
                    values(5) = interval.MeanValue.ToString(_preferences.NumberFormat)
                    values(6) = interval.MinValue.ToString(_preferences.NumberFormat)
                    values(7) = interval.MaxValue.ToString(_preferences.NumberFormat)
                    ' Statistics an interval may lack are shown as "-" rather than a number.
                    If interval.HasSD Then
                        values(8) = interval.SD.ToString(_preferences.NumberFormat)
                    Else
                        values(8) = "-"
                    End If

                    If interval.HasSlope Then
                        values(9) = interval.Slope.ToString(_preferences.NumberFormat)
                    Else
                        values(9) = "-"
                    End If


                    ' The base interval name and the mean relative to it are filled only when the
                    ' interval has a base; otherwise the base column is blank and the relative
                    ' mean shows "-".
                    If interval.HasBaseInterval Then
                        values(10) = interval.BaseInterval.Name
                        values(11) = interval.RelativeMeanValue.ToString(_preferences.NumberFormat)
                    Else
                        values(10) = ""
                        values(11) = "-"
                    End If

                    Dim item As New ListViewItem(values)
                    ' The interval is kept in Tag so that a selected row can be mapped back to its
                    ' CurveInterval.
                    item.Tag = interval
                    _intervalListView.Items.Add(item)
                    ' Rows are reselected from _selectedIntervals, so the selection survives the
                    ' rebuild as long as the same interval objects are still on the curves.
                    If _selectedIntervals.ContainsValue(interval) Then
                        item.Selected = True
                    End If
                Next
            End If
        Next

        ' The combo depends on which curves are selected, so it is rebuilt every time the list is
        ' repopulated.
        PopulateRelativeIntervalCombobox()
        _intervalRelativeToCombo.SelectedItem = relativeTo

        'resize the columns
        col.Text = ""
        ' A throwaway column is appended before autosizing because a width of -2 on the last
        ' column stretches it to fill the view; with the extra column last, every real column from
        ' 0 to Count-2 is sized to its header and content instead.
        _intervalListView.Columns.Add(col)

        ' Count-2 stops before the throwaway column, which is removed again right after.
        For curveIndex = 0 To _intervalListView.Columns.Count - 2
            _intervalListView.Columns.Item(curveIndex).Width = -2
        Next
        _intervalListView.Columns.Remove(col)

        _intervalListView.EndUpdate()
    End Sub


    ''' <summary>
    ''' Fills the relative-to combo with the distinct interval names of curves that are both visible
    ''' and selected, so only a shared name can be picked as the base; it reads CurrentRun.Curves
    ''' without a null check, so the current run must exist.
    ''' </summary>
    Private Sub PopulateRelativeIntervalCombobox()
        _intervalRelativeToCombo.BeginUpdate()
        _intervalRelativeToCombo.Items.Clear()
        For Each curve As Curve In _runCollection.CurrentRun.Curves
            If curve.Visible AndAlso curve.ZedGraphSelected Then
                For Each interval As CurveInterval In curve.CurveIntervals
                    ' Names are deduplicated: two selected curves that both have an interval named
                    ' "Baseline" add one entry.
                    If _intervalRelativeToCombo.Items.IndexOf(interval.Name) = -1 Then
                        _intervalRelativeToCombo.Items.Add(interval.Name)
                    End If
                Next
            End If
        Next

        ' A blank entry is put at index 0, after the names, so that the first choice always means
        ' no base interval.
        _intervalRelativeToCombo.Items.Insert(0, "")
        _intervalRelativeToCombo.EndUpdate()
    End Sub

    'Draw all the curve intervals on the chart.
    'This should be called before curveevents because the event information
    'has priority.
    Private Sub DrawChartCurveIntervals()
        ' All failures while drawing are passed to OnException instead of stopping the chart
        ' update.
        Try
            If _runCollection.CurrentRun Is Nothing Then
                Exit Sub
            End If
            For Each curve As Curve In _runCollection.CurrentRun.Curves

                For Each interval As CurveInterval In curve.CurveIntervals
                    Select Case _showIntervalType

                        ' Exit Sub leaves both loops at the first interval found, so with None
                        ' nothing is drawn for any curve; a run without intervals never reaches
                        ' this.
                        Case EventDisplayType.None
                            Exit Sub

                        ' Inserting at index 0 places the interval area ahead of everything
                        ' already in CurveList, including the data curves.
                        Case EventDisplayType.Marker
                            'draw the area
                            _chart.GraphPane.CurveList.Insert(0, interval.ZedgraphItem)

                        Case EventDisplayType.MarkerAndName
                            'draw the area
                            _chart.GraphPane.CurveList.Insert(0, interval.ZedgraphItem)
                            'draw the interval label
                            _chart.GraphPane.GraphObjList.Add(interval.ZedgraphItemName)

                    End Select
                Next
            Next
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    'Draw all the curve events on the chart.
    'This overrides any interval information at the same x-value.
    Private Sub DrawChartCurveEvents()
        ' Same structure as DrawChartCurveIntervals, but driven by _showEventType and the curves'
        ' events.
        Try
            If _runCollection.CurrentRun Is Nothing Then
                Exit Sub
            End If
            For Each curve As Curve In _runCollection.CurrentRun.Curves
                For Each evt As CurveEvent In curve.CurveEvents
                    Select Case _showEventType

                        Case EventDisplayType.None
                            Exit Sub

                        ' Because events are inserted at index 0 after the intervals, each event
                        ' item ends up ahead of the interval items in CurveList.
                        Case EventDisplayType.Marker
                            'draw the drop line
                            _chart.GraphPane.CurveList.Insert(0, evt.ZedgraphItem)

                        Case EventDisplayType.MarkerAndName
                            'draw the drop line
                            _chart.GraphPane.CurveList.Insert(0, evt.ZedgraphItem)
                            'draw the event label
                            _chart.GraphPane.GraphObjList.Add(evt.ZedgraphItemName)

                    End Select
                Next
            Next
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a run's curves to the current overlay, first creating a new empty overlay with a unique
    ''' file name and copies of the chart font and axis preferences when no run is current.
    ''' </summary>
    Private Sub AddRunToCurrentOverlay(ByVal run As Run)
        Dim overlay As Overlay = Nothing
        If _runCollection.CurrentRun Is Nothing Then
            _runCollection.SetCurrentRun = New Overlay(_runCollection.GetUniqueOverlayFilename(), "", _preferences.ChartFontInfoClone, _
                _preferences.ChartAxisInfoClone)
            ' The tab layout and curve overview are refreshed as soon as the new overlay becomes
            ' current, before any curves are added to it.
            UpdateGUIForCurrentRunChange()
            'populate curve overview listview
            PopulateOverview()
        End If

        If TypeOf _runCollection.CurrentRun Is Overlay Then
            overlay = DirectCast(_runCollection.CurrentRun, Overlay)
        End If

        Dim firstCurve As Boolean = False
        If overlay.Curves.Count < 1 Then
            firstCurve = True
        End If

        ' The preference decides whether the run name is added to each copied curve's name.
        _runCollection.AddRunToOverlay(run, overlay, _preferences.AddRunNameToCurves)
    End Sub

    'Populate the flowpanel in the top left
    Private Sub PopulateCurvesCheckFlowPanel()
        ' Discards every curve checkbox and builds a new one per curve of the current run, in the
        ' run's curve order, suspending layout so the panel is laid out once at the end.
        _curveCheckFlowpanel.SuspendLayout()

        'remove all the current items
        For Each check As CurveCheckBox In _curveChecks.Values
            ' Every handler is detached before Dispose so the old checkbox raises no more events
            ' into this form.
            RemoveHandler check.CurveOrderChanged, AddressOf OnCurveOrderChanged
            AddCheckboxHandlers(check, False)
            check.Tag = Nothing
            check.Dispose()
        Next

        ' The dictionary, tooltips and panel are emptied together so none of them refers to a
        ' disposed checkbox.
        _curveChecks.Clear()
        _curveCheckToolTip.RemoveAll()
        _curveCheckFlowpanel.Controls.Clear()

        'fill with new data
        If _runCollection.CurrentRun IsNot Nothing Then

            For Each curve As Curve In _runCollection.CurrentRun.Curves
                ' Each checkbox gets the curve, the run and this form.
                Dim check As CurveCheckBox = New CurveCheckBox(curve, _runCollection.CurrentRun, Me)
                AddHandler check.CurveOrderChanged, AddressOf OnCurveOrderChanged
                ' Checked is set before the handlers are attached, so setting the initial state
                ' does not raise OnCheckChanged.
                check.Checked = curve.Visible
                If curve.Description.Length > 0 Then
                    ' Chr(10) puts the description on a second tooltip line.
                    _curveCheckToolTip.SetToolTip(check, curve.Name + Chr(10) + "Description: " + curve.Description)
                Else
                    _curveCheckToolTip.SetToolTip(check, curve.Name)
                End If

                ' Selection is looked up by the checkbox text, so the selected colour is restored
                ' for any curve whose name is still in _selectedCurves.
                If _selectedCurves.ContainsKey(check.Text) Then
                    check.BackColor = _preferences.SelectedColor
                End If

                'disable checking for evaluation tool curves if the tool is active
                If TypeOf _runCollection.CurrentRun Is IEvaluationTool AndAlso DirectCast(_runCollection.CurrentRun, IEvaluationTool).Finalized Then
                    ' Curves of a finalized evaluation tool are shown but cannot be checked or
                    ' unchecked.
                    check.Checkable = False
                End If

                Try
                    'if a curve has the same name as another one, just do not add it, 
                    'the advantage is, that the interface still responds which would not be the
                    'case if an exception was thrown
                    _curveChecks.Add(check.Text, check)
                    _curveCheckFlowpanel.Controls.Add(check)
                    AddCheckboxHandlers(check, True)
                Catch ex As Exception
                    OnException(ex)

                End Try
            Next
        End If

        _curveCheckFlowpanel.ResumeLayout()
    End Sub

    'Reorder the flowpanel of curve names according to the 
    'current order of the curves in the run
    Private Sub UpdateCurvesCheckFlowPanel()
        ' Reorders the existing checkboxes to match the current curve order and redraws the chart;
        ' it looks each checkbox up by curve name, so _curveChecks must already hold one for every
        ' curve, as PopulateCurvesCheckFlowPanel builds it.
        Dim check As CurveCheckBox
        _curveCheckFlowpanel.SuspendLayout()
        ' Clearing only removes the controls from the panel; the checkboxes stay alive in
        ' _curveChecks and are added back in the new order.
        _curveCheckFlowpanel.Controls.Clear()

        For Each curve As Curve In _runCollection.CurrentRun.Curves
            check = CType(_curveChecks(curve.Name), CurveCheckBox)
            _curveCheckFlowpanel.Controls.Add(check)
        Next

        _curveCheckFlowpanel.ResumeLayout()
        UpdateChart(True)
    End Sub

    ''' <summary>
    ''' Repaints every checkbox background from _selectedCurves, the selected colour for selected
    ''' names and the default control colour for the rest.
    ''' </summary>
    Private Sub UpdateCurvesCheckFlowPanelSelection()
        For Each check As CurveCheckBox In _curveChecks.Values
            If _selectedCurves.ContainsKey(check.Text) Then
                check.BackColor = _preferences.SelectedColor
            Else
                check.BackColor = Control.DefaultBackColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' One method both attaches and detaches the same four handlers, so adding and removing always
    ''' stay matched.
    ''' </summary>
    Private Sub AddCheckboxHandlers(ByVal check As CurveCheckBox, ByVal add As Boolean)
        If add Then
            AddHandler check.CheckedChanged, AddressOf OnCheckChanged
            AddHandler check.MouseEnter, AddressOf OnMouseEnterCheckbox
            AddHandler check.MouseLeave, AddressOf OnMouseLeaveCheckbox
            AddHandler check.Click, AddressOf OnClickCheckbox
        Else
            RemoveHandler check.CheckedChanged, AddressOf OnCheckChanged
            RemoveHandler check.MouseEnter, AddressOf OnMouseEnterCheckbox
            RemoveHandler check.MouseLeave, AddressOf OnMouseLeaveCheckbox
            RemoveHandler check.Click, AddressOf OnClickCheckbox
        End If
    End Sub

    ''' <summary>
    ''' Pairs adding and removing of the miniature chart's three event handlers in the same way as
    ''' AddCheckboxHandlers.
    ''' </summary>
    Private Sub AddMiniChartHandlers(ByVal miniChart As MiniatureChart, ByVal add As Boolean)
        If add Then
            AddHandler miniChart.MiniChartClick, AddressOf OnMiniChart_Click
            AddHandler miniChart.MiniChartUpdated, AddressOf OnMiniChart_Update
            AddHandler miniChart.MiniChartOrderChanged, AddressOf OnMiniChart_OrderChanged
        Else
            RemoveHandler miniChart.MiniChartClick, AddressOf OnMiniChart_Click
            RemoveHandler miniChart.MiniChartUpdated, AddressOf OnMiniChart_Update
            RemoveHandler miniChart.MiniChartOrderChanged, AddressOf OnMiniChart_OrderChanged
        End If
    End Sub

    ''' <summary>
    ''' Saves the run collection, reusing its current file name for a plain save and asking for a
    ''' name when saveAs is True or the file does not exist yet.
    ''' </summary>
    Private Sub SaveCollection(ByVal saveAs As Boolean)
        _lastSaveSucceeded = False
        Try
            _saveFileDialog.Title = "Save project"
            _saveFileDialog.InitialDirectory = _workingDirectory
            _saveFileDialog.Filter = String.Format("TraceDrawer (*.ltv)|*.ltv")
            _saveFileDialog.DefaultExt = "ltv"
            _saveFileDialog.FileName = Path.GetFileName(_runCollection.FileName)
            'check for read only
            Dim filename As String

            ' A read-only file blocks a plain save only; Save As can still write it under a new
            ' name.
            If Not saveAs AndAlso _
                File.Exists(_runCollection.FileName) AndAlso _
                (File.GetAttributes(_runCollection.FileName) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                MsgBox("The opened file is read only. Please use ""save as"".", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            ' A collection whose file name does not exist on disk, such as a new project, falls
            ' through to the dialog even for a plain save.
            If Not saveAs AndAlso _
                    File.Exists(_runCollection.FileName) Then
                filename = _runCollection.FileName

            Else
                'show a file dialog box
                If _saveFileDialog.ShowDialog <> DialogResult.OK Then Exit Sub

                'store the current folder
                _workingDirectory = Path.GetDirectoryName(_saveFileDialog.FileName)
                filename = _saveFileDialog.FileName
            End If

            ' The file format comes from preferences: SOAP when SOAPFileFormat is set, XML
            ' otherwise.
            Dim format As RunCollection.FileFormat
            If _preferences.SOAPFileFormat Then
                format = RunCollection.FileFormat.SOAP
            Else
                format = RunCollection.FileFormat.XML
            End If

            _progressForm = New ProgressForm("Saving file: " + filename)
            _progressForm.Show()
            _progressForm.ProgressOperation = "Creating data..."

            ' The progress form is passed in so the save can report its steps while it runs.
            _runCollection.Save(filename, format, _preferences.EncryptedFileFormat, _progressForm)
            _lastSaveSucceeded = True

            ' The title is read from the collection after Save rather than from the local file
            ' name.
            Me.Text = "TraceDrawer - " + _runCollection.FileName

        Finally
            ' The Finally block also runs on the early Exit Sub paths, so the form is reactivated
            ' even when nothing was saved.
            If Not _progressForm Is Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If
            Me.Activate()
        End Try
    End Sub

    ' True only when the last SaveCollection call completed the save.
    Private _lastSaveSucceeded As Boolean

    'Return false if the action is cancelled.
    Private Function CheckDirtyAndHandleSave() As Boolean
        ' Returns True when the caller may go on and False when the user cancelled.
        If _trialVersion Then
            Return True
        End If

        If _runCollection.IsDirty Then
            ' OkCancel (1) plus AbortRetryIgnore (2) gives 3, the value of YesNoCancel, so the box
            ' offers Yes, No and Cancel, and Cancel falls to Case Else.
            Select Case MsgBox("Do you want to save the changes made?", CType(MsgBoxStyle.OkCancel + MsgBoxStyle.AbortRetryIgnore + MsgBoxStyle.Question, MsgBoxStyle), "TraceDrawer")
                Case MsgBoxResult.Yes
                    ' Yes runs a plain save and returns whether it completed.
                    SaveCollection(False)
                    Return _lastSaveSucceeded
                Case MsgBoxResult.No
                    Return True
                Case Else
                    Return False
            End Select
        End If

        Return True
    End Function

    'change the zedgraph curve look depending on the selection and highlight state
    Private Sub HighlightCurve(ByVal curveName As String, ByVal apply As Boolean)

        ' Sets or clears the highlight flag on the named curve; an unknown name changes nothing,
        ' but the chart is still refreshed.
        Dim curve As Curve = _runCollection.CurrentRun.GetCurve(curveName)

        If Not curve Is Nothing Then
            If apply Then
                curve.ZedGraphHighlighted = True
            Else
                curve.ZedGraphHighlighted = False
            End If
        End If

        'This will be done very exessivly when called from onchecked changed
        'but I don't know how this could be avoided
        RefreshChart()

    End Sub

    'change the zedgraph curve look depending on the selection and highlight state
    Private Sub SelectCurves(ByVal curve As Curve, ByVal controlKey As Boolean, ByVal shiftKey As Boolean)
        'disable event firning
        _isSelectingCurve = True

        ' Used only to swap startIndex and endIndex.
        Dim dummy As Integer
        Dim startIndex As Integer
        Dim endIndex As Integer

        ' An anchor exists only when a checkbox was clicked before and its curve is still in the
        ' current run; only then can Shift and Ctrl+Shift work on a range.
        If Not _lastClickedCheckBox Is Nothing AndAlso _runCollection.CurrentRun.GetCurve(_lastClickedCheckBox.Text) IsNot Nothing Then
            ' startIndex is the clicked curve and endIndex the anchor; for example, clicking index
            ' 5 with the anchor at 2 gives 5 and 2, swapped below to 2 and 5, and the range 2 to 5
            ' includes both ends.
            startIndex = _runCollection.CurrentRun.Curves.IndexOf(curve)

            Dim lastCurve As Curve = _runCollection.CurrentRun.GetCurve(_lastClickedCheckBox.Text)
            endIndex = _runCollection.CurrentRun.Curves.IndexOf(lastCurve)


            'swap indexes so that start < endindex
            If startIndex > endIndex Then
                dummy = startIndex
                startIndex = endIndex
                endIndex = dummy
            End If

            ' With Ctrl+Shift the range takes on the anchor's state: if the anchor curve is not
            ' selected the whole range is deselected, otherwise it is selected, and curves outside
            ' the range keep their state.
            If controlKey And shiftKey Then
                'apply selection or deselection
                If Not _selectedCurves.ContainsKey(_lastClickedCheckBox.Text) Then
                    'deselect
                    RemoveFromSelectedCurves(startIndex, endIndex)
                Else
                    'apply
                    AddToSelectedCurves(startIndex, endIndex)
                End If

            ElseIf controlKey Then
                'simple toggle, do nothing else
                If _selectedCurves.ContainsKey(curve.Name) Then
                    curve.ZedGraphSelected = False
                    _selectedCurves.Remove(curve.Name)
                    SetCurveCheckBackColor(curve.Name, False)
                Else
                    curve.ZedGraphSelected = True
                    _selectedCurves.Add(curve.Name, curve)
                    SetCurveCheckBackColor(curve.Name, True)
                End If
            ElseIf shiftKey Then
                'clear selection before
                ClearCurveSelection()

                AddToSelectedCurves(startIndex, endIndex)
            Else
                ' A plain click selects only the clicked curve.
                ClearCurveSelection()

                curve.ZedGraphSelected = True
                _selectedCurves.Add(curve.Name, curve)
                SetCurveCheckBackColor(curve.Name, True)
            End If
        Else
            ' With no anchor, a plain click clears first, so the toggle below always ends with the
            ' curve selected; with Ctrl the curve's own state is toggled and other curves are
            ' kept.
            If Not controlKey Then
                ClearCurveSelection()
            End If

            If _selectedCurves.ContainsKey(curve.Name) Then
                curve.ZedGraphSelected = False
                _selectedCurves.Remove(curve.Name)
                SetCurveCheckBackColor(curve.Name, False)
            Else
                curve.ZedGraphSelected = True
                _selectedCurves.Add(curve.Name, curve)
                SetCurveCheckBackColor(curve.Name, True)
            End If
        End If

        ' Refresh and tool update run once more after ClearCurveSelection may already have run
        ' them, so the chart and tools reflect the final selection.
        RefreshChart()
        UpdateToolGUI()

        'notify subscribers
        RaiseEvent CurveSelectionChanged(_runCollection.CurrentRun)

        'enable event firing
        _isSelectingCurve = False
    End Sub

    ''' <summary>
    ''' Selects the curves at positions startIndex to endIndex inclusive in the current run; both
    ''' must be valid indexes with startIndex not above endIndex.
    ''' </summary>
    Private Sub AddToSelectedCurves(ByVal startIndex As Integer, ByVal endIndex As Integer)

        For index As Integer = startIndex To endIndex

            Dim curve As Curve = CType(_runCollection.CurrentRun.Curves.Item(index), Curve)

            curve.ZedGraphSelected = True

            ' Already selected curves keep their entry, so overlapping ranges add no duplicate
            ' keys.
            If Not _selectedCurves.ContainsKey(curve.Name) Then
                _selectedCurves.Add(curve.Name, curve)
                SetCurveCheckBackColor(curve.Name, True)
            End If
        Next


    End Sub

    ''' <summary>
    ''' Mirror of AddToSelectedCurves: deselects the inclusive range and removes the entries that
    ''' are present.
    ''' </summary>
    Private Sub RemoveFromSelectedCurves(ByVal startIndex As Integer, ByVal endIndex As Integer)

        For index As Integer = startIndex To endIndex

            Dim curve As Curve = CType(_runCollection.CurrentRun.Curves.Item(index), Curve)

            curve.ZedGraphSelected = False

            If _selectedCurves.ContainsKey(curve.Name) Then
                _selectedCurves.Remove(curve.Name)
                SetCurveCheckBackColor(curve.Name, False)
            End If
        Next


    End Sub

    ''' <summary>
    ''' Deselects one curve whether or not it was in _selectedCurves, and also resets its flag and
    ''' checkbox colour.
    ''' </summary>
    Private Sub UnSelectCurve(ByVal curve As Curve)
        If _selectedCurves.ContainsKey(curve.Name) Then
            _selectedCurves.Remove(curve.Name)
        End If

        curve.ZedGraphSelected = False
        SetCurveCheckBackColor(curve.Name, False)
    End Sub

    ''' <summary>
    ''' Resets the flag and checkbox colour of every selected curve, then refreshes the chart and
    ''' tools.
    ''' </summary>
    Private Sub ClearCurveSelection()
        For Each curve As Curve In _selectedCurves.Values
            curve.ZedGraphSelected = False
            SetCurveCheckBackColor(curve.Name, False)
        Next

        ' The table is replaced after the loop rather than cleared inside it, because the loop is
        ' still enumerating its Values.
        _selectedCurves = New Hashtable

        RefreshChart()
        UpdateToolGUI()
    End Sub

    'Set the selection status of intervals.
    'delete: clear list and set selection status to false.
    'hide: set selectionstatus false
    'both false: keep the list and set selection status to the value stored in the list.
    Private Sub ClearIntervalSelection(ByVal delete As Boolean, ByVal hide As Boolean)
        ' With both delete and hide True, the result is the same as delete alone.
        If hide OrElse delete Then
            For Each interval As CurveInterval In _selectedIntervals.Values
                interval.Selected = False
            Next
        End If

        If delete Then
            _selectedIntervals = New Hashtable
        End If

        If Not hide AndAlso Not delete Then
            For Each interval As CurveInterval In _selectedIntervals.Values
                interval.Selected = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Names without a checkbox are ignored, so curves dropped as duplicates from the panel cause
    ''' no error.
    ''' </summary>
    Private Sub SetCurveCheckBackColor(ByVal curvename As String, ByVal selected As Boolean)
        If _curveChecks.ContainsKey(curvename) Then
            Dim check As CurveCheckBox = CType(_curveChecks.Item(curvename), CurveCheckBox)
            If selected Then
                check.BackColor = _preferences.SelectedColor
            Else
                check.BackColor = Control.DefaultBackColor
            End If
            ' Refresh repaints the checkbox at once instead of waiting for the next paint message.
            check.Refresh()
        End If
    End Sub

    'select all curves
    Private Sub SelectAllCurves()
        'disable event firning
        _isSelectingCurve = True

        ' The selection is emptied first, so each curve is added to an empty table; two curves
        ' sharing a name would still make Add throw ArgumentException.
        ClearCurveSelection()


        If Not _runCollection.CurrentRun Is Nothing Then
            For Each curve As Curve In _runCollection.CurrentRun.Curves
                curve.ZedGraphSelected = True
                _selectedCurves.Add(curve.Name, curve)
                SetCurveCheckBackColor(curve.Name, True)
            Next

            UpdateToolGUI()
        End If

        'notify subscribers
        RaiseEvent CurveSelectionChanged(_runCollection.CurrentRun)

        'enable event firing
        _isSelectingCurve = False
    End Sub

    'unselect all curves
    Private Sub UnselectAllCurves()
        'disable event firning
        _isSelectingCurve = True

        ' ClearCurveSelection already refreshes the chart and updates the tools; the extra
        ' UpdateToolGUI follows before subscribers are notified.
        ClearCurveSelection()
        UpdateToolGUI()

        'notify subscribers
        RaiseEvent CurveSelectionChanged(_runCollection.CurrentRun)

        'enable event firing
        _isSelectingCurve = False
    End Sub

    ''' <summary>
    ''' Rebuilds the tools tab control for the current run: general tabs 0 to 3 are shown or hidden
    ''' according to the evaluation tool's DisableGeneralTabs, the evaluation tab is recreated when
    ''' the run is an IEvaluationTool, and the previous tab and focused control are restored where
    ''' possible.
    ''' </summary>
    Private Sub UpdateGUIForCurrentRunChange()
        'this gives focus to for example the property grids and combos when a column
        'is selected in the listview, otherwise they loose the focus because of the 
        'change in tabs
        Dim lastControl As Control = Me.ActiveControl
        Dim tabEvalIndex As Integer = 0
        ' Five flags: indexes 0 to 3 are the general tabs, and index 4 means an evaluation tab is
        ' wanted.
        Dim generalTabEnabled(4) As Boolean
        Dim evalTab As TabPage = Nothing
        Dim activeEvaluationTool As IEvaluationTool = Nothing
        Dim i As Integer

        _toolsTabControl.SuspendLayout()

        'store the active tab
        Dim activeTab As Integer = _toolsTabControl.SelectedIndex

        If Not _runCollection Is Nothing AndAlso _
            Not _runCollection.CurrentRun Is Nothing AndAlso _
            TypeOf _runCollection.CurrentRun Is IEvaluationTool Then
            activeEvaluationTool = DirectCast(_runCollection.CurrentRun, IEvaluationTool)
            ' The tool is updated before its tab is built and again after the layout is done.
            activeEvaluationTool.Update()
        End If

        Dim activateTab As Boolean

        '4 general tabs + evaluation tab
        generalTabEnabled(0) = False
        generalTabEnabled(1) = False
        generalTabEnabled(2) = False
        generalTabEnabled(3) = False
        generalTabEnabled(4) = False

        ' Without a tool all four general tabs are enabled; with one, index 4 is set and each
        ' general tab is enabled unless its index is listed in DisableGeneralTabs.
        For i = 0 To 3
            If Not activeEvaluationTool Is Nothing Then
                'hide the general tabs that should be discarded
                generalTabEnabled(4) = True
                If Array.IndexOf(activeEvaluationTool.DisableGeneralTabs, i) <> -1 Then
                    generalTabEnabled(i) = False
                Else
                    generalTabEnabled(i) = True
                End If
            Else
                'enable general tab
                generalTabEnabled(i) = True
            End If
        Next

        If generalTabEnabled(4) Then
            'get the current evaluation tab
            tabEvalIndex = GetToolsEvaluationTabIndex()
            'remove the current evaluation tab
            If tabEvalIndex <> -1 Then
                ' The old evaluation tab is always removed, so at most one tab carries the
                ' evaluation tag.
                _toolsTabControl.TabPages.Remove(_toolsTabControl.TabPages(tabEvalIndex))
            End If

            'add create the active tool evaluation tab
            Dim maxSize As Size
            ' The new tab is sized from an existing page, or from the whole control when there are
            ' no pages.
            If _toolsTabControl.TabPages.Count > 0 Then
                maxSize = _toolsTabControl.TabPages(0).Size
            Else
                maxSize = _toolsTabControl.Size
            End If

            ' The tool's default member builds the tab page from the form and the available size.
            evalTab = activeEvaluationTool(Me, maxSize)

            ' The tag is what GetToolsEvaluationTabIndex looks for on the next rebuild.
            evalTab.Tag = _EVALUATION_ITEM_TAG

            'remember if the evaluation tab should be enabled
            'done here so the removal is not undone by code later on
            activateTab = True

            ' A tab taller than the space grows the bottom panel by the difference; for example,
            ' 200 available and 260 needed moves SplitPosition by 60.
            If maxSize.Height < evalTab.Height Then
                _bottomPanelSplitter.SplitPosition += evalTab.Height - maxSize.Height

            End If

            ' The evaluation tab is added last; general tabs inserted below go in front of it.
            _toolsTabControl.TabPages.Add(evalTab)
        Else
            tabEvalIndex = GetToolsEvaluationTabIndex()
            If tabEvalIndex <> -1 Then
                _toolsTabControl.TabPages.Remove(_toolsTabControl.TabPages(tabEvalIndex))
            End If
        End If

        ' tabEvalIndex is reused as the insert position, counting the general tabs already visible
        ' before tab i, so a re-added tab goes back to its place among the general tabs.
        tabEvalIndex = 0
        For i = 0 To 3
            Dim tabPage As TabPage = CType(_generalTabPages.Item(i), TabPage)
            Dim tabVisible As Boolean = _toolsTabControl.TabPages.Contains(tabPage)

            If generalTabEnabled(i) Then
                If Not tabVisible Then
                    _toolsTabControl.TabPages.Insert(tabEvalIndex, tabPage)
                    tabVisible = True
                End If
            Else
                If tabVisible Then
                    ' After removal tabVisible stays True, so the decrement here and the increment
                    ' below cancel and the insert position is unchanged; for example, with tab 0
                    ' removed and tab 1 missing, tab 1 is inserted at index 0.
                    _toolsTabControl.TabPages.Remove(CType(_generalTabPages.Item(i), TabPage))
                    tabEvalIndex -= 1
                End If
            End If

            If tabVisible Then
                tabEvalIndex += 1
            End If
        Next

        If activateTab Then
            ' The new evaluation tab is selected whenever one was created, replacing the previous
            ' selection. Mono shows a page added at the selected index only when the index changes,
            ' so the first tab (Appearance, which no tool hides) is selected on the way.
            _toolsTabControl.SelectedIndex = 0
            _toolsTabControl.SelectedTab = evalTab
            'send another update now that the control layout is all done
            activeEvaluationTool.Update()
        Else

            'last active tab
            If activeTab > _toolsTabControl.TabPages.Count - 1 Then
                _toolsTabControl.SelectedIndex = _toolsTabControl.TabPages.Count - 1
            Else
                _toolsTabControl.SelectedIndex = activeTab
            End If
        End If

        'last active control
        If Not lastControl Is Nothing AndAlso lastControl.Visible Then
            ' Focus restoring can fail, and a failure here is ignored so the rebuild still
            ' finishes.
            Try
                Me.ActiveControl = lastControl
            Catch
                'the controls tag was not the property grid or combo box...
            End Try
        End If

        _toolsTabControl.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Returns the index of the first page whose Tag text equals the evaluation marker, or -1 when
    ''' there is none.
    ''' </summary>
    Private Function GetToolsEvaluationTabIndex() As Integer
        For Each page As TabPage In _toolsTabControl.TabPages
            If Not page.Tag Is Nothing AndAlso page.Tag.ToString = _EVALUATION_ITEM_TAG Then
                Return _toolsTabControl.TabPages.IndexOf(page)
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Brings every tool panel in line with the current run and curve selection; _isUpdatingToolGUI
    ''' is True throughout and reset in Finally even if an update throws.
    ''' </summary>
    Private Sub UpdateToolGUI()
        Try
            _isUpdatingToolGUI = True

            'this should be at the beginning, e.g. the name should be updated before the  editing control is populated
            UpdateRunPropertiesControls()

            UpdateCurveAppearanceControls()

            UpdateCurveXAxisExtentsControls()

            UpdateMoveCurveControls()

            UpdateCurveScaleControls()

            UpdateXAxisScaleControls()

            UpdateNormalizeControls()

            UpdateCurveSplitControls()

            UpdateCurveSubtractionControls()

            ' Called with the default argument, so the interval list and the relative-to combo are
            ' rebuilt on every tool update.
            UpdateCurveIntervalControls()

            UpdateCurveOffsetControls()

            UpdateCurveConcatControls()

            UpdateDataReductionControls()

            UpdateDerivativeControls()

            UpdateCutSpikesControls()
        Finally
            _isUpdatingToolGUI = False
        End Try


    End Sub

    Private Sub UpdateCutSpikesControls()
        ' Spike cutting needs at least one curve to operate on.
        Dim curves As ArrayList = GetCurvesToOperateOn()

        If curves.Count > 0 Then
            _cutSpikesStartTextBox.Enabled = True
            _cutSpikesEndTextBox.Enabled = True
            _cutSpikesApplyButton.Enabled = True
        Else
            _cutSpikesStartTextBox.Enabled = False
            _cutSpikesEndTextBox.Enabled = False
            _cutSpikesApplyButton.Enabled = False
        End If
    End Sub

    Private Sub UpdateCurveSplitControls()
        ' Splitting is enabled with at least one curve to operate on.
        Dim curves As ArrayList = GetCurvesToOperateOn()

        If curves.Count > 0 Then
            _curveSplitXvalueTextbox.Enabled = True
            _curveSplitApplyButton.Enabled = True
        Else
            _curveSplitXvalueTextbox.Enabled = False
            _curveSplitApplyButton.Enabled = False
        End If
    End Sub

    Private Sub UpdateCurveConcatControls()
        ' Concatenation needs at least two curves, so one curve alone leaves both controls
        ' disabled.
        Dim curves As ArrayList = GetCurvesToOperateOn()

        If curves.Count > 1 Then
            _curveConcatKeepOriginalCheckBox.Enabled = True
            _curveConcatApplyButton.Enabled = True
        Else
            _curveConcatKeepOriginalCheckBox.Enabled = False
            _curveConcatApplyButton.Enabled = False
        End If
    End Sub
End Class
