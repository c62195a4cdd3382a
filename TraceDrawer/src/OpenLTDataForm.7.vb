Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.ComponentModel

Partial Public Class OpenLTDataForm
    Inherits System.Windows.Forms.Form


#Region "ListView check/uncheck/fill"

    ''' <summary>
    ''' Column 0 holds the check box, so only columns 1 and up open the edit text box.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _curvesListViewEx.OnSubItemClicked
        Try
            If e.SubItemIndex <> 0 Then
                _editedColumn = e.SubItemIndex
                _curvesListViewEx.StartEditing(_listViewEditTextbox, e.Item, e.SubItemIndex)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes an edited cell back to the Curve stored in the row's Tag; a rejected value sets
    ''' e.Cancel and leaves the curve unchanged.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _curvesListViewEx.OnSubItemEndEditing
        Try
            ' Returns early when the text is unchanged, so the name check cannot reject a curve
            ' for matching its own name.
            If e.DisplayText.Equals(e.Item.SubItems.Item(e.SubItemIndex).Text) = True Then Return

            Dim curve As Curve = CType(e.Item.Tag, Curve)

            '1:name, 2:ligand, 3:concentration, 4:target... 
            Select Case e.SubItemIndex
                Case 1
                    ' Names must be unique in the run; focus goes back to the edit box so the user
                    ' can retype.
                    If _run.ContainsCurveName(e.DisplayText) = True Then
                        MsgBox("The curve name must be unique.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                    Else
                        curve.Name = e.DisplayText
                    End If
                Case 2
                    curve.Ligand = e.DisplayText
                Case 3
                    Dim concentration As Double
                    ' Zero is shown as plain "0" because an exponent has no meaning for it; with a
                    ' NumberFormat of "0.00", 0.000012 is shown as "1.20E-05".
                    If StringToDouble(e.DisplayText, concentration) = True Then
                        curve.LigandConcentration = concentration
                        If concentration = 0 Then
                            e.DisplayText = concentration.ToString
                        Else
                            e.DisplayText = concentration.ToString(_preferences.NumberFormat + "E00")
                        End If
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                        e.Cancel = True
                    End If
                Case 4
                    curve.Target = e.DisplayText
                Case Else
                    ' Only columns 1 to 4 can be edited; anything else is reported through
                    ' OnException.
                    Throw New Exception("Unknown column")

            End Select

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curvesListViewEx_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles _curvesListViewEx.ItemSelectionChanged
        Try
            Dim curve As Curve = CType(e.Item.Tag, Curve)
            ' Highlighting follows list selection; Invalidate only queues a repaint, so a range of
            ' selection changes ends in one redraw.
            curve.ZedGraphHighlighted = e.IsSelected
            _chart.Invalidate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check state changes, so the new state is read from e.NewValue and
    ''' not from the item.
    ''' </summary>
    Private Sub _curvesListViewEx_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles _curvesListViewEx.ItemCheck
        Try
            If Not _checkAll AndAlso Not _populatingListView Then
                Dim curve As Curve = CType(_curvesListViewEx.Items(e.Index).Tag, Curve)
                If e.NewValue = CheckState.Checked Then
                    curve.Visible = True
                Else
                    curve.Visible = False
                End If
                ' Highlighting is set again from the current selection so that a curve made
                ' visible again keeps its selection highlight.
                curve.ZedGraphHighlighted = _curvesListViewEx.SelectedIndices.Contains(e.Index)
                _chart.Refresh()
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curvesChecklistContextMenu_Popup(ByVal sender As Object, ByVal e As EventArgs) Handles _curvesChecklistContextMenu.Popup

        Dim item As ListViewItem = Nothing
        Try
            Dim mouseClickedLocation As Point = _curvesListViewEx.CurrentMouseClickPosition
            ' GetSubItemAt fills item through its argument and returns -1 when the click was not
            ' on a subitem; both cases hide the fill command.
            _fillColumnSubItem = _curvesListViewEx.GetSubItemAt(mouseClickedLocation.X, mouseClickedLocation.Y, item)


            If item Is Nothing OrElse _fillColumnSubItem = -1 Then
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
            Else
                _fillColumnText = item.SubItems(_fillColumnSubItem).Text
                '1:name, 2:ligand, 3:concentration, 4:target...
                If _fillColumnSubItem <> 0 AndAlso _fillColumnSubItem <> 1 Then
                    _fillSeparatorMenuItem.Visible = True
                    _fillColumnMenuItem.Visible = True
                    _fillColumnMenuItem.Text = String.Format("&Fill column with ""{0}""", _fillColumnText)
                Else
                    _fillSeparatorMenuItem.Visible = False
                    _fillColumnMenuItem.Visible = False
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Passes each row with the captured text to the end-edit handler, then writes the accepted
    ''' text into that row's cell; BeginUpdate and EndUpdate hold off repainting until the loop is done.
    ''' </summary>
    Private Sub _fillColumnMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _fillColumnMenuItem.Click
        Try
            Dim eventArgs As SubItemEndEditingEventArgs
            _curvesListViewEx.BeginUpdate()
            For Each item As ListViewItem In _curvesListViewEx.Items
                eventArgs = New SubItemEndEditingEventArgs(item, _fillColumnSubItem, _fillColumnText, False)
                _curvesListViewEx_OnSubItemEndEditing(sender, eventArgs)
                If Not eventArgs.Cancel Then item.SubItems(_fillColumnSubItem).Text = eventArgs.DisplayText
            Next
            _curvesListViewEx.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The _checkAll guard stops ItemCheck from running once per item; visibility is then set on
    ''' every curve in the run, not only those listed.
    ''' </summary>
    Private Sub _uncheckAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _uncheckAllMenuItem.Click
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.Items
                item.Checked = False
            Next
            Dim curve As Curve
            For Each curve In _run.Curves
                curve.Visible = False
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#Region "CHECK / UNCHECK / INVERT SELECTED"
    ''' <summary>
    ''' Mirror of uncheck-all: checks every row, makes every run curve visible, then refreshes the
    ''' chart once.
    ''' </summary>
    Private Sub _checkAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _checkAllMenuItem.Click
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.Items
                item.Checked = True
            Next
            Dim curve As Curve
            For Each curve In _run.Curves
                curve.Visible = True
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Works only on selected rows and sets each row's curve visibility directly, since ItemCheck
    ''' is held off by _checkAll.
    ''' </summary>
    Private Sub _checkSelectedMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _checkSelectedMenuItem.Click
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.SelectedItems
                item.Checked = True
                CType(item.Tag, Curve).Visible = True
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _uncheckSelectedMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _uncheckSelectedMenuItem.Click
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.SelectedItems
                item.Checked = False
                CType(item.Tag, Curve).Visible = False
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Flips each row and copies its new state to the curve, so list and chart remain in step.
    ''' </summary>
    Private Sub _invertCheckStateMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _invertCheckStateMenuItem.Click
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item As ListViewItem In _curvesListViewEx.Items
                item.Checked = Not item.Checked
                CType(item.Tag, Curve).Visible = item.Checked
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

#End Region


#Region "ZOOMABLE CHART"

    ''' <summary>
    ''' Double-click undoes one zoom level by popping the ZedGraph zoom stack; at the unzoomed
    ''' extents it only refreshes.
    ''' </summary>
    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles _chart.DoubleClick
        Try
            If _chart.GraphPane.IsZoomed Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub


    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraph.ZedGraphControl, ByVal menu As ContextMenuStrip, ByVal mousePt As Point, ByVal objState As ZedGraph.ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder
        Try

            ' Items to remove are gathered first, because removing from MenuItems inside its own
            ' For Each would break the enumeration.
            Dim arr As New ArrayList
            Dim item As ToolStripItem
            For Each item In menu.Items
                If Not item Is Nothing Then
                    Select Case item.Text
                        Case "Copy", "Page Setup...", "Print...", "Save Image As...", "Set Scale to Default", "Show Point Values"
                            arr.Add(item)
                    End Select
                End If
            Next

            Dim menuItem As ToolStripItem
            For Each menuItem In arr
                menu.Items.Remove(menuItem)
            Next

            _zoomToExtentsMenuItem = New ToolStripMenuItem("Zoom to extents")
            menu.Items.Add(_zoomToExtentsMenuItem)

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The function never sets its result, so it returns False and ZedGraph still runs its own
    ''' handling, such as drag zoom.
    ''' </summary>
    Private Function _chart_MouseDownEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseDownEvent
        Dim pt As New PointF(e.X, e.Y)
        Try
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                ' The third output slot, which goes to _startY here, is the same slot that
                ' MouseMove reads into y2, so the offsets compare values from the same axis.
                sender.GraphPane.ReverseTransform(pt, _startX, Nothing, _startY, Nothing)
                _relativeCoords = True
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function
    Private Function _chart_MouseMoveEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
        Dim pt As New PointF(e.X, e.Y)
        Dim x As Double, y As Double, y2 As Double, y3 As Double
        Try
            ' Example: press at (10, 5) and move to x = 12, y2 = 8; the relative call gets start
            ' 10, 5 and offsets 2, 3.
            sender.GraphPane.ReverseTransform(pt, x, y, y2, y3)
            If _relativeCoords Then
                UpdateCoords(_startX, _startY, x - _startX, y2 - _startY)
            Else
                UpdateCoords(x, y2)
            End If
            ' Refresh is called on every mouse move so the coordinate readout stays current.
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function
    Private Function _chart_MouseUpEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseUpEvent
        Try
            ' Ends relative mode; the next move goes back to showing absolute coordinates.
            _relativeCoords = False
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function
    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _zoomToExtentsMenuItem.Click
        ZoomToExtents(False)
    End Sub

#End Region

#Region "PROPERTIES"
    Private Sub _runPropertyGrid_PropertyValueChanged(ByVal s As System.Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles _runPropertyGrid.PropertyValueChanged
        Try
            ' The run receives the property label and its value as a string; it works out which
            ' field to update.
            _run.UpdatePropertyValue(e.ChangedItem.Label, CStr(e.ChangedItem.Value))
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _xAxisUnitComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _xAxisUnitComboBox.SelectedIndexChanged
        Try
            If _initiating Then Exit Sub
            ' The combo text is parsed as a Run.XAxisUnits name, so the items must match the enum
            ' names exactly; a mismatch throws and goes to OnException.
            _run.XAxisUnit = CType(System.Enum.Parse(GetType(Run.XAxisUnits), _xAxisUnitComboBox.SelectedItem.ToString), Run.XAxisUnits)
            UpdateChart(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _yAxisUnitTextBox_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles _yAxisUnitTextBox.Leave
        Try
            _run.YAxisLabel = _yAxisUnitTextBox.Text
            UpdateChart(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _nameTextbox_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles _nameTextbox.Leave
        Try
            _run.DisplayName = _nameTextbox.Text
            UpdateChart(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _nameTextbox_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles _nameTextbox.KeyPress
        ' Enter (character 13) commits the name at once through the same path as leaving the box.
        If e.KeyChar = Chr(13) Then
            _nameTextbox_Leave(sender, New System.EventArgs)
        End If
    End Sub

    Private Sub _helpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        Dim pdf As Boolean
        Try
            Dim helpFileBase As String = Path.Combine(Application.StartupPath, _HELP_FILE_NAME)
            If _fileType = FileType.LigandTracer2 Then
                helpFileBase &= "2"
            End If
            Dim filePathPdf As String = helpFileBase & ".pdf"
            If File.Exists(filePathPdf) Then
                pdf = True
                ' Process.Start opens the file with its associated program; without one it throws
                ' Win32Exception, and the pdf flag then picks the message.
                OpenDocument(filePathPdf)
            Else
                filePathPdf = helpFileBase & ".html"
                If File.Exists(filePathPdf) Then
                    pdf = False
                    OpenDocument(filePathPdf)
                Else
                    filePathPdf = helpFileBase & ".htm"
                    If File.Exists(filePathPdf) Then
                        pdf = False
                        OpenDocument(filePathPdf)
                    Else
                        MsgBox("Unable to find the help file.", vbExclamation, "TraceDrawer")
                    End If
                End If
            End If
        Catch ex As Win32Exception
            If pdf Then
                MsgBox("You need a PDF reader to open the help file.", vbInformation, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", vbInformation, "TraceDrawer")
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _tempCurveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _tempCurveButton.Click

        Try
            Select Case _fileType
                Case FileType.LigandTracer
                    ' LigandTracer files build a new temperature curve from the run ID on each
                    ' press; ContainsCurve then stops a second copy from being added.
                    Dim curve As Curve = CreateTemperatureCurve(_run.ID)

                    If _run.ContainsCurve(curve) Then
                        MsgBox("Temp curve already added", vbInformation, "TraceDrawer")
                        Exit Sub
                    End If

                    ' Curves without points are not added, but the list and chart are refreshed
                    ' either way.
                    If Not curve Is Nothing AndAlso curve.NumberOfPoints > 0 Then
                        _run.AddCurve(curve)
                    End If
                    PopulateCurvesListView()
                    UpdateChart(True)
                Case FileType.LigandTracer2
                    If _lt2TempCurve Is Nothing Then
                        MsgBox("No temp curve found in run.", vbInformation, "TraceDrawer")
                        Exit Sub
                    End If

                    If _run.ContainsCurve(_lt2TempCurve) Then
                        MsgBox("Temp curve already added", vbInformation, "TraceDrawer")
                        Exit Sub
                    End If

                    If Not _lt2TempCurve Is Nothing AndAlso _lt2TempCurve.NumberOfPoints > 0 Then
                        ' The stored curve uses seconds; multiplying by the seconds scale over the
                        ' run's unit scale converts it to the run's x unit, giving a factor of 1
                        ' when the run already uses seconds.
                        _lt2TempCurve.ScaleX(Run.GetXUnitScaleValue(Run.XAxisUnits.Seconds) / Run.GetXUnitScaleValue(_run.XAxisUnit))
                        _run.AddCurve(_lt2TempCurve)
                    End If
                    PopulateCurvesListView()
                    UpdateChart(True)
                Case Else
                    MsgBox("No temperature data found in the file type: ." & _fileType.ToString, vbInformation, "TraceDrawer")
            End Select
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
#End Region


#Region "FILE SELECTION"

    Private Sub _selectCurveDataCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _selectCurveDataCheckBox.CheckedChanged
        ' The three selection controls are usable only while curve selection is on; each toggle
        ' reloads the data.
        _activeListBox.Enabled = _selectCurveDataCheckBox.Checked
        _referenceComboBox.Enabled = _selectCurveDataCheckBox.Checked
        _halflifeComboBox.Enabled = _selectCurveDataCheckBox.Checked
        ReloadData()
    End Sub

    Private Sub _activeListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _activeListBox.SelectedIndexChanged
        Try
            If _initiating Then Exit Sub
            ReloadData()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _referenceComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _referenceComboBox.SelectedIndexChanged
        Try
            If _initiating Then Exit Sub
            ' Reloads only when the index really changes, then records it for the next comparison.
            If _selectedRefIndex <> _referenceComboBox.SelectedIndex Then
                ReloadData()
            End If
            _selectedRefIndex = _referenceComboBox.SelectedIndex
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _halflifeComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _halflifeComboBox.SelectedIndexChanged
        Try
            If _initiating Then Exit Sub
            Dim newTriggered As Boolean
            ' The last entry opens the custom half-life dialog; newTriggered forces a reload even
            ' if the index matches the previous one.
            If _halflifeComboBox.SelectedIndex = _halflifeComboBox.Items.Count - 1 Then
                newTriggered = True
                Using customHalflifeForm As New CustomHalflifeFormEx
                    If customHalflifeForm.ShowDialog(_customHalflifeTime) = DialogResult.OK Then
                        _customHalflifeTime = customHalflifeForm.HalflifeValue
                    Else
                        ' On cancel, the selection goes back to entry 0, with _initiating set so this
                        ' handler does not run again for that change.
                        _customHalflifeTime = 1.0E+20 '100 000 000 000 000 000 000

                        _initiating = True
                        _halflifeComboBox.SelectedIndex = 0
                        _initiating = False
                    End If
                End Using
            End If
            If _selectedNuclideIndex <> _halflifeComboBox.SelectedIndex OrElse newTriggered Then
                ReloadData()
            End If
            _selectedNuclideIndex = _halflifeComboBox.SelectedIndex
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the data on a check box change in the same way as the other file-selection options.
    ''' </summary>
    Private Sub _allPositionCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            ReloadData()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _continousCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _continousCheckBox.CheckedChanged
        Try
            ReloadData()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _blockGapCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _blockGapCheckBox.CheckedChanged
        Try
            ReloadData()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

#Region "OK / CANCEL"

    Private Sub _okButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _okButton.Click
        Dim existingRun As String = Nothing
        Try
            ' ContainsRun returns through existingRun the display name of the matching run, which
            ' is shown to the user.
            If _runCollection.ContainsRun(_run, existingRun) Then
                MsgBox("The run has already been added." & vbLf & "It can be found by the name """ & existingRun & """", vbInformation, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            End If
            ' Display names must be unique in the collection; the name box is selected so it can
            ' be retyped at once.
            If _runCollection.ContainsRunDisplayName(_nameTextbox.Text) Then
                MsgBox("The name has been used." & vbLf & "Please rename the run.", vbInformation, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            End If

            'The already created curves will not be used.
            _run.ClearAllCurveOffsets(True, True)
            ' The previewed run is replaced by a newly created one, so the accepted result comes
            ' from CreateRun and not from the preview object.
            _run = CreateRun()
            ' Records that the dialog ended through OK, as opposed to Cancel or closing.
            _okButtonClicked = True
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Owner.Focus()

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _cancelButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _cancelButton.Click
        Try
            _okButtonClicked = False
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
#End Region

    Private Sub _showCurveEventsCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _showCurveEventsCheckBox.CheckedChanged

        Try
            ' Rebuilds the chart so that curve events are shown or hidden to match the check box.
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub

End Class
