Imports rmathif
Imports System.Globalization
Imports ZedGraph

Partial Public Class ReversedKineticsTabPageForm

    ''' <summary>
    ''' Public entry point. It chains to the private constructor so that InitializeComponent builds
    ''' every control first. It then stores the evaluation item and sizes the tab page before
    ''' Initialize runs. The order matters because Initialize reads both _reversedKineticsItem and
    ''' _kineticsTabPage.Width, for example to stretch the concentration group box.
    ''' </summary>
    Public Sub New(ByVal kineticsItem As ReversedKinetics, ByVal tabPageSize As Size)
        Me.New()

        'Add any initialization after the InitializeComponent() call
        _reversedKineticsItem = kineticsItem
        _kineticsTabPage.Size = tabPageSize
        Call Initialize()
    End Sub

    ''' <summary>
    ''' Kept private so the form can only be created through the public constructor with an item and
    ''' a tab-page size. It only runs the designer setup.
    ''' </summary>
    Private Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Labels handed to IMainGUI.AddUndo before concentration changes are added or spikes are cut.
    ''' If that operation ends up changing nothing, the undo point is dropped again with
    ''' RemoveLastAddUndoPoint.
    ''' </summary>
    Private Const _UNDO_CUT_SPIKES As String = "Kinetics: Cut spikes"
    Private Const _UNDO_ADD_CONC As String = "Kinetics: Add concentration change"
    ''' <summary>
    ''' Sentinel text of the shared first row of the concentration table, which holds every curve's
    ''' first factor. All code compares against this constant rather than a time value, because that
    ''' row's Tag is Double.MinValue and its real time differs per curve (each curve's XMin).
    ''' </summary>
    Private Const _CURVE_START As String = "Curve start"
    Private Const _CONFIG_IM_MAIL_ADDRESS As String = "imMail"

    Private _curveIntervalName As String
    ''' <summary>
    ''' The evaluation being edited. It owns the concentration changes, fit model, fit arguments,
    ''' results and wizard-step flags, plus the IMainGUI link used for the chart and curve
    ''' selection.
    ''' </summary>
    Private _reversedKineticsItem As ReversedKinetics
    ''' <summary>
    ''' True only while Initialize runs. Handlers fired by filling controls check it so that
    ''' restoring the page does not mark the item dirty, ask about discarding results, write the
    ''' show-errors flag back or validate model input.
    ''' </summary>
    Private _initializing As Boolean
    ''' <summary>
    ''' A single sorter created in Initialize and reused for every column click on the result list,
    ''' so whatever sort state it keeps carries over between clicks.
    ''' </summary>
    Private _listViewColumnSorter As ListViewColumnSorter

    ''' <summary>
    ''' Thin box drawn on the chart at the time of the selected concentration row. It is created on
    ''' first use and then only repositioned. It is taken off the chart's object list when no row is
    ''' selected or the concentration step is hidden.
    ''' </summary>
    Private _timeMarker As BoxObj
    ''' <summary>
    ''' Its CheckSumProgress and CheckSumDone events drive _progForm, which is separate from the
    ''' local progress window used while fitting.
    ''' </summary>
    Private WithEvents _iMapExport As InteractionMapExport.InteractionMapExportData
    Private _progForm As ProgressForm
    ''' <summary>
    ''' Saved sets of start values, keyed by the names shown in _savedParametersComboBox. It is
    ''' replaced with a freshly constructed KineticParameters each time UpdateSavedParameterSets
    ''' runs.
    ''' </summary>
    Private _paramSets As KineticParameters

    ''' <summary>
    ''' Restores the page from the item's stored state. It wires the main GUI events, puts the
    ''' wizard on the right step, builds the concentration table, fills the model combo and results,
    ''' and locks everything when the evaluation is finalized. _initializing is held True across all
    ''' of it.
    ''' </summary>
    Private Sub Initialize()
        _initializing = True

        UpdateSavedParameterSets()
        Me._reversedKineticsItem.IMainGUI.RefreshSelectionState()

        ' The handlers ignore events whose run is not this item, since the main GUI raises them
        ' for any run.
        AddHandler Me._reversedKineticsItem.IMainGUI.CurveSelectionChanged, AddressOf OnCurveSelectionChanged
        AddHandler Me._reversedKineticsItem.IMainGUI.CurveVisibilityChanged, AddressOf OnCurveVisibilityChanged
        AddHandler Me._reversedKineticsItem.IMainGUI.RunSelectionChanged, AddressOf OnRunSelectionChanged

        ' Adding a factor change and cutting both act on the selected curves, so their buttons
        ' start enabled only when at least one curve is selected. OnCurveSelectionChanged keeps
        ' the same rule afterwards.
        Me._addConcButton.Enabled = Me._reversedKineticsItem.IMainGUI.GetSelectedCurves.Count > 0
        Me._cutDataButton.Enabled = Me._reversedKineticsItem.IMainGUI.GetSelectedCurves.Count > 0
        Me._listViewColumnSorter = New ListViewColumnSorter
        ' Gives equal margins on both sides: width = page width - 2 * left. A 968-pixel page with
        ' the group box at 8 therefore gives a width of 952.
        Me._concentrationsGroupBox.Width = Me._kineticsTabPage.Width - 2 * Me._concentrationsGroupBox.Left
        Me._kineticsTabPage.SuspendLayout()

        ' Reopens on the fit step when there are results or the item was last on that step.
        ' InFitStep is cleared first because _nextButton_Click does nothing while it is True. With
        ' InConcStep also False, the click takes the branch that shows the fit box, and
        ' _initializing makes it skip GetModelInput there.
        If Me._reversedKineticsItem.HasResults OrElse Me._reversedKineticsItem.InFitStep Then
            Me._reversedKineticsItem.InFitStep = False
            Me._nextButton_Click(Me, New System.EventArgs)
        Else
            ' Otherwise goes back. When InConcStep is already True this leaves the layout
            ' untouched; when both step flags are False it switches from the cut-and-model step to
            ' the concentration step.
            Me._backButton_Click(Me, New System.EventArgs)
        End If
        ' Starts the cut panel collapsed, overriding its expanded setting in InitializeComponent.
        ' The cut cursors and disabled fit controls therefore only appear once the user opens it.
        Me._cutCollapsiblePanel.isMinimized = True
        Me._kineticsTabPage.ResumeLayout()

        Me.UpdateModelInputMode()
        ' Columns must exist before the rows are filled, because PopulateConcentrationTable finds
        ' each curve's cell by matching the column header text to the curve name.
        InitializeConcentrationTable()
        PopulateConcentrationTable(False)

        ' The first row is normally the curve-start row, whose text is the sentinel. That text
        ' does not parse, so the check below then puts the smallest curve x value into the time
        ' box instead.
        If (Me._concentrationListView.Items.Count > 0) Then
            Me._timeTextBox.Text = Me._concentrationListView.Items(0).Text
        End If
        Dim dummy As Double
        ' The fallback time is formatted with the preferred number format, so it can be parsed
        ' again by the same helper when a change is added.
        If Not Global.StringToDouble(Me._timeTextBox.Text, dummy) Then
            Me._timeTextBox.Text = Me._reversedKineticsItem.GetMinCurveXValue(False).ToString(Global._preferences.NumberFormat)
        End If

        ' Setting the combo selection raises its SelectedIndexChanged. With _initializing True,
        ' that handler only updates the model description and returns without touching the
        ' results.
        Me.PopulateModelCombo(Me._reversedKineticsItem.FitModel)
        Me._showErrorCheckBox.Checked = Me._reversedKineticsItem.ShowErrors
        ' Redraws stored results and sets the finalize and residuals buttons. It runs after the
        ' step layout, so the result list is already placed and sized.
        Me.UpdateResults()
        ' Locking comes last, so every restored value is already shown in the controls it
        ' disables.
        If Me._reversedKineticsItem.Finalized Then
            Call FinalizeGUI()
        End If

        _initializing = False

    End Sub

    ''' <summary>
    ''' Rebuilds the saved-set list from a new KineticParameters object on each call, so the combo
    ''' reflects whatever that object holds when created. It is called on entering the cut-and-model
    ''' step from either side. The combo is Sorted, so names appear alphabetically regardless of
    ''' dictionary order.
    ''' </summary>
    Friend Sub UpdateSavedParameterSets()
        _paramSets = New KineticParameters
        Me._savedParametersComboBox.Items.Clear()
        Dim k As String
        For Each k In Me._paramSets.ValueDictionary.Keys
            Me._savedParametersComboBox.Items.Add(k)
        Next
    End Sub

    ''' <summary>
    ''' Lists every name of the fit model enum and selects the one matching selectedModel. If none
    ''' matches, the index stays -1 and nothing is selected. When selectedModel is the third enum
    ''' name, for example, the combo ends with SelectedIndex 2.
    ''' </summary>
    Private Sub PopulateModelCombo(ByVal selectedModel As ReversedKinetics.ReversedKineticFitModel)
        Dim selectedIndex As Integer = -1

        Me._modelComboBox.Items.Clear()
        Dim i As Integer = 0
        Dim modelName As String
        For Each modelName In System.Enum.GetNames(GetType(ReversedKinetics.ReversedKineticFitModel))
            Me._modelComboBox.Items.Add(modelName)
            If selectedModel.ToString.Equals(modelName) Then
                selectedIndex = i
            End If
            i += 1
        Next
        Me._modelComboBox.SelectedIndex = selectedIndex

    End Sub

    ''' <summary>
    ''' Builds one row per distinct time point across the visible curves and one column per curve.
    ''' Each curve's first change goes into the shared curve-start row; later changes share a row
    ''' only when their stored times are exactly equal. Row Text is the time in display units and
    ''' Tag the stored time (Double.MinValue for the start row). Rows are sorted, the start row is
    ''' moved to the top, and with selectNew the newly created row matching the time box is
    ''' selected.
    ''' </summary>
    Private Sub PopulateConcentrationTable(ByVal selectNew As Boolean)
        Dim curveColumnIndex As Integer
        Dim pItem As ListViewItem = New ListViewItem
        Dim selectRow As ListViewItem = Nothing
        Dim concChange As ConcentrationChange
        Dim concentration As Double
        Dim timePoint() As String
        Dim concentrationChanges As ArrayList
        Dim curve As Curve
        Dim ch As ColumnHeader
        Dim timeString As String
        Dim timeDouble As Double

        Me._concentrationListView.BeginUpdate()
        Me._concentrationListView.Items.Clear()
        For Each curve In Me._reversedKineticsItem.VisibleCurves(True)
            ' The item keeps one ArrayList of ConcentrationChange per curve name. The first
            ' element is always shown as that curve's start value.
            concentrationChanges = CType(Me._reversedKineticsItem.ConcentrationChanges.Item(curve.Name), ArrayList)
            ' One array per curve, sized to the column count so every row gets a cell for every
            ' column. Cells of other curves stay Nothing and display empty.
            ReDim timePoint(Me._concentrationListView.Columns.Count - 1)
            Dim firstRow As Boolean = True
            For Each concChange In concentrationChanges
                ' The display time is the stored time divided by the unit scale of the item's x
                ' axis. A stored 120 with a scale value of 60, for example, shows as 2 in the
                ' number format.
                timeString = (concChange.TimePoint / Run.GetXUnitScaleValue(Me._reversedKineticsItem.XAxisUnit)).ToString(Global._preferences.NumberFormat)
                concentration = concChange.Concentration
                Dim rowIndex As Integer
                ' The first change of a curve is matched by the sentinel text, later ones by exact
                ' Double comparison with the row Tag. A time that differs only in its last digits
                ' therefore gets its own row.
                If firstRow Then
                    rowIndex = GetConcListIndex(_CURVE_START)
                Else
                    rowIndex = GetConcListIndex(concChange.TimePoint)
                End If
                ' The curve's column is found by header text, which InitializeConcentrationTable
                ' set to the curve name.
                For Each ch In Me._concentrationListView.Columns
                    If ch.Text.Equals(curve.Name) Then
                        curveColumnIndex = ch.Index
                        Exit For
                    End If
                Next

                ' An existing row only gets this curve's cell filled, so the time text of the
                ' curve that created the row is kept.
                If rowIndex <> -1 Then 'The timepoint has been read before
                    Me._concentrationListView.Items(rowIndex).SubItems(curveColumnIndex).Text = concChange.Concentration.ToString(Global._preferences.NumberFormat)
                Else
                    ' The loop writes the time cell at column 0 and stops at this curve's column,
                    ' so cells after it stay empty.
                    For Each ch In Me._concentrationListView.Columns
                        If ch.Index = 0 Then
                            If firstRow Then
                                timePoint(0) = _CURVE_START
                                ' Double.MinValue keeps the start row from matching any real time
                                ' in the Tag comparison. It is also the time passed when that row
                                ' is deleted.
                                timeDouble = Double.MinValue
                            Else
                                timePoint(0) = timeString
                                timeDouble = concChange.TimePoint
                            End If
                        End If
                        If ch.Text.Equals(curve.Name) Then
                            timePoint(ch.Index) = concentration.ToString(Global._preferences.NumberFormat)
                            Exit For
                        End If
                    Next

                    pItem = New ListViewItem(timePoint)
                    pItem.Tag = timeDouble
                    Me._concentrationListView.Items.Add(pItem)
                    ' Only newly created rows can be remembered for selection. A change that lands
                    ' in an existing row leaves the selection as it is.
                    If timeString = Me._timeTextBox.Text Then
                        selectRow = pItem
                    End If
                End If
                firstRow = False
            Next
        Next

        ' Sorts once on the time column with a temporary sorter. The sorter is then removed and
        ' Sorting set to None, so the Ascending setting from InitializeComponent does not reorder
        ' rows later.
        Dim sorter As ListViewColumnSorter = New ListViewColumnSorter
        sorter.SortColumn = 0
        sorter.SortOrder = SortOrder.Ascending
        Me._concentrationListView.ListViewItemSorter = sorter
        Me._concentrationListView.Sort()
        Me._concentrationListView.ListViewItemSorter = Nothing
        Me._concentrationListView.Sorting = SortOrder.None

        ' The start row's text does not sort with the times, so it is moved to index 0 after
        ' sorting. Removing and inserting inside the For Each is followed at once by Exit For, so
        ' the enumeration never continues over the changed collection.
        If Me._concentrationListView.Items.Count > 1 Then
            For Each pItem In Me._concentrationListView.Items
                If pItem.Text = _CURVE_START Then
                    Me._concentrationListView.Items.Remove(pItem)
                    Me._concentrationListView.Items.Insert(0, pItem)
                    Exit For
                End If
            Next
        End If

        ' Column widths are refitted after every rebuild, because the number of columns and the
        ' length of the texts can change.
        AdjustListviewColumnWidths(Me._concentrationListView)

        ' Selecting the row raises SelectedIndexChanged, which moves the time marker and selects
        ' the curves that have a change there.
        If selectNew AndAlso Not selectRow Is Nothing Then
            Me._concentrationListView.SelectedItems.Clear()
            selectRow.Selected = True
        End If

        Me._concentrationListView.EndUpdate()
    End Sub

    ''' <summary>
    ''' A column width of -2 sizes a column to its content and header, except that the last column
    ''' then stretches to fill the remaining width. A temporary extra column takes that last place
    ''' while all widths are set and is removed afterwards. Every real column therefore keeps its
    ''' fitted width.
    ''' </summary>
    Private Sub AdjustListviewColumnWidths(ByVal listview As System.Windows.Forms.ListView)
        Dim hidden As New ColumnHeader
        'Need one extra column to correctly adjust width of all other columns
        hidden.Text = "..."
        listview.Columns.Add(hidden)
        For i As Integer = 0 To listview.Columns.Count - 1
            listview.Columns(i).Width = -2
        Next
        listview.Columns.Remove(hidden)
    End Sub

    ''' <summary>
    ''' Matches on the displayed row text and is used only to find the curve-start row by its
    ''' sentinel. Returns -1 when no row matches.
    ''' </summary>
    Private Function GetConcListIndex(ByVal timePoint As String) As Integer
        Dim item As ListViewItem
        For Each item In Me._concentrationListView.Items
            If item.Text.Equals(timePoint) Then
                Return item.Index
            End If
        Next item
        Return -1
    End Function

    ''' <summary>
    ''' Matches the stored time held in each row's Tag with exact equality. Every row carries a
    ''' Double tag, so the cast holds. Returns -1 when the time is absent.
    ''' </summary>
    Private Function GetConcListIndex(ByVal timePoint As Double) As Integer
        Dim item As ListViewItem
        For Each item In Me._concentrationListView.Items
            If CType(item.Tag, Double) = timePoint Then
                Return item.Index
            End If
        Next item
        Return -1
    End Function

    ''' <summary>
    ''' Resets the columns to a time column followed by one column per visible curve, each titled
    ''' with the curve name. That title is later read back as the curve name when a cell is edited.
    ''' The starting widths are replaced by AdjustListviewColumnWidths once rows are in.
    ''' </summary>
    Private Sub InitializeConcentrationTable()
        Dim curve As Curve
        Dim curveColumnCount As Integer = 0
        Me._concentrationListView.Columns.Clear()
        Me._concentrationListView.Columns.Add("Time", 20, HorizontalAlignment.Right)
        For Each curve In Me._reversedKineticsItem.VisibleCurves(True)
            curveColumnCount += 1
            Me._concentrationListView.Columns.Add(curve.Name, 40, HorizontalAlignment.Right)
        Next curve
    End Sub

    ''' <summary>
    ''' Rebuilds the result list with one row per curve in FitResults and one column per result.
    ''' Headers are added while the first curve is processed, so every curve is expected to list its
    ''' results in the same order. Without results only the placeholder columns remain, and the
    ''' finalize and residuals buttons are disabled.
    ''' </summary>
    Friend Sub UpdateResults()
        Dim names() As String
        Dim pos As Integer
        Dim namesArray As ArrayList
        Dim result As Result
        Dim resultValueString As String
        Dim resultGuiName As String
        Dim resultGuiNameWithUnit As String
        Dim curveName As System.Collections.DictionaryEntry
        Dim firstRow As Boolean = True

        Me._resultListView.BeginUpdate()
        Me.ClearResultsListview()
        If Me._reversedKineticsItem.HasResults Then

            ' The placeholder columns added just above are dropped again so the real result
            ' columns start from an empty header row.
            Me._resultListView.Clear()
            Me._resultListView.Columns.Add("Curve name", -2, HorizontalAlignment.Left)

            For Each curveName In Me._reversedKineticsItem.FitResults
                namesArray = CType(curveName.Value, ArrayList)
                ' ReDim takes the upper bound, so a curve with 3 results gets 4 cells: the curve
                ' name in cell 0 and one value per result.
                ReDim names(namesArray.Count)
                names(0) = CStr(curveName.Key)
                pos = 1
                For Each result In namesArray
                    resultGuiName = Me._reversedKineticsItem.GetGUIArgumentName(result.Name)
                    If firstRow Then
                        ' Each result is formatted in the scientific or the plain number format,
                        ' as UseScientificNotation decides for its name. When errors are shown and
                        ' the result has one, the error is appended in scientific format as value
                        ' (±error).
                        If ReversedKinetics.UseScientificNotation(result.Name) Then
                            If result.HasUnit Then
                                resultGuiNameWithUnit = String.Format("{0} ({1})", resultGuiName, result.Unit)
                            Else
                                resultGuiNameWithUnit = resultGuiName
                            End If
                            resultValueString = result.Value.ToString(Global._preferences.NumberFormatScientific)
                            If Me._reversedKineticsItem.ShowErrors AndAlso result.HasErrorMeasure Then
                                resultValueString = String.Format("{0} (±{1})", resultValueString, result.ErrorMeasure.ToString(Global._preferences.NumberFormatScientific))
                            End If
                            Me._resultListView.Columns.Add(resultGuiNameWithUnit, -2, HorizontalAlignment.Right)
                            names(pos) = resultValueString
                            pos += 1
                        Else
                            If result.HasUnit Then
                                resultGuiNameWithUnit = String.Format("{0} ({1})", resultGuiName, result.Unit)
                            Else
                                resultGuiNameWithUnit = resultGuiName
                            End If
                            resultValueString = result.Value.ToString(Global._preferences.NumberFormat)
                            If Me._reversedKineticsItem.ShowErrors AndAlso result.HasErrorMeasure Then
                                resultValueString = String.Format("{0} (±{1})", resultValueString, result.ErrorMeasure.ToString(Global._preferences.NumberFormatScientific))
                            End If
                            Me._resultListView.Columns.Add(resultGuiNameWithUnit, -2, HorizontalAlignment.Right)
                            names(pos) = resultValueString
                            pos += 1
                        End If
                    Else
                        ' Later rows only fill cells. Their order must match the headers created
                        ' from the first row, as there is no lookup by result name.
                        If ReversedKinetics.UseScientificNotation(result.Name) Then
                            resultValueString = result.Value.ToString(Global._preferences.NumberFormatScientific)
                            If Me._reversedKineticsItem.ShowErrors AndAlso result.HasErrorMeasure Then
                                resultValueString = String.Format("{0} (±{1})", resultValueString, result.ErrorMeasure.ToString(Global._preferences.NumberFormatScientific))
                            End If
                            names(pos) = resultValueString
                            pos += 1
                        Else
                            resultValueString = result.Value.ToString(Global._preferences.NumberFormat)
                            If Me._reversedKineticsItem.ShowErrors AndAlso result.HasErrorMeasure Then
                                resultValueString = String.Format("{0} (±{1})", resultValueString, result.ErrorMeasure.ToString(Global._preferences.NumberFormatScientific))
                            End If
                            names(pos) = resultValueString
                            pos += 1
                        End If
                    End If
                Next
                Me._resultListView.Items.Add(New ListViewItem(names))
                firstRow = False
            Next

            AdjustListviewColumnWidths(Me._resultListView)
            ' Finalize stays disabled for an evaluation that is already finalized, even when
            ' results are shown.
            Me._finalizeButton.Enabled = Not Me._reversedKineticsItem.Finalized
            Me._residualsButton.Enabled = True
        Else
            Me._finalizeButton.Enabled = False
            Me._residualsButton.Enabled = False
        End If
        Me._resultListView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Refreshes only the rows. When the set of visible curves changes,
    ''' InitializeConcentrationTable has to run first so there is a column for every curve.
    ''' </summary>
    Friend Sub UpdateConcentrationTable()
        PopulateConcentrationTable(False)
    End Sub

    ''' <summary>
    ''' Disables the whole form with a wait cursor while the add handler works. This is separate
    ''' from IMainGUI.EnableGUI, which is used during fitting.
    ''' </summary>
    Private Sub EnableGUI(ByVal enable As Boolean)
        If enable Then
            Me.Enabled = True
            Me.Cursor = Cursors.Default
        Else
            Me.Enabled = False
            Me.Cursor = Cursors.WaitCursor
        End If
    End Sub

    ''' <summary>
    ''' Turned off while the cut panel is open and back on when it collapses, so the model and fit
    ''' settings cannot change while cursors are used for cutting.
    ''' </summary>
    Private Sub EnableFitControls(ByVal enable As Boolean)
        Me._fitArgumentsButton.Enabled = enable
        Me._modelGroupBox.Enabled = enable
    End Sub

    ''' <summary>
    ''' Central reset after any input that affects the fit. It removes results from the list and the
    ''' item, disables the buttons that need results, marks the item dirty unless the page is still
    ''' initializing, and redraws the overview so fitted curves disappear.
    ''' </summary>
    Private Sub ClearFittedDataAndUpdateGUI()
        Me.ClearResultsListview()
        Me._reversedKineticsItem.ClearFittedResults()
        Me._finalizeButton.Enabled = False
        Me._residualsButton.Enabled = False
        If Not _initializing Then
            Me._reversedKineticsItem.IsDirty = True
        End If

        Me._reversedKineticsItem.IMainGUI.PopulateOverviewGUI()
    End Sub

    ''' <summary>
    ''' Leaves two placeholder columns so the empty list still shows headers.
    ''' </summary>
    Private Sub ClearResultsListview()
        Me._resultListView.Clear()
        Me._resultListView.Columns.Add("Curve name", 60, HorizontalAlignment.Left)
        Me._resultListView.Columns.Add("Result", 60, HorizontalAlignment.Right)
        AdjustListviewColumnWidths(Me._resultListView)
    End Sub

    ''' <summary>
    ''' Maps a table cell to a curve and a time. The column header gives the curve name and the row
    ''' gives the time, except that the curve-start row uses that curve's XMin, because the start
    ''' row's Tag is not a real time.
    ''' </summary>
    Private Sub UpdateTimeConcValue(ByVal row As Integer, ByVal column As Integer, ByVal value As Double)
        Dim curveName As String = Me._concentrationListView.Columns(column).Text
        Dim timePoint As Double

        If Me._concentrationListView.Items(row).Text.Equals(_CURVE_START) Then
            timePoint = Me._reversedKineticsItem.GetCurve(curveName).XMin
        Else
            timePoint = CDbl(Me._concentrationListView.Items(row).Tag)
        End If
        Me._reversedKineticsItem.ConcentrationChangeUpdate(curveName, timePoint, value, True)
    End Sub

    ''' <summary>
    ''' Uses the same cell-to-curve-and-time mapping. When ConcentrationChangeRemove returns False,
    ''' the user is told the curve start cannot be removed.
    ''' </summary>
    Private Sub RemoveTimeConcValue(ByVal row As Integer, ByVal column As Integer)
        Dim curveName As String = Me._concentrationListView.Columns(column).Text
        Dim timePoint As Double
        If Me._concentrationListView.Items(row).Text.Equals(_CURVE_START) Then
            timePoint = Me._reversedKineticsItem.GetCurve(curveName).XMin
        Else
            timePoint = CDbl(Me._concentrationListView.Items(row).Tag)
        End If
        If Not Me._reversedKineticsItem.ConcentrationChangeRemove(curveName, timePoint) Then
            MsgBox("It is not allowed to remove the curve start concentration.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
        End If

    End Sub

    ''' <summary>
    ''' Passes False for both cursor flags and no linked text boxes, which takes the cut and
    ''' concentration cursors off the chart.
    ''' </summary>
    Private Sub HideCursors()
        Me._reversedKineticsItem.IMainGUI.ShowChartCursors(False, 0, "", Nothing, False, 0, "", Nothing, True)
    End Sub

    ''' <summary>
    ''' Shows two cursors tied to the cut start and end boxes. When both boxes parse in the current
    ''' culture, the cursors sit at those values and the last flag is False; otherwise they default
    ''' to 0 and 10 with the flag True. For example, "5" and "12" place them at 5 and 12, while an
    ''' empty end box gives 0 and 10.
    ''' </summary>
    Private Sub ShowCutCursors()
        Try
            Dim enableCurves As Boolean
            Dim cursor1Value, cursor2Value As Double

            If Double.TryParse(Me._cutStartTextBox.Text, Globalization.NumberStyles.Any, _
                System.Globalization.NumberFormatInfo.CurrentInfo, _
                cursor1Value) AndAlso Double.TryParse(Me._cutEndTextBox.Text, Globalization.NumberStyles.Any, _
                System.Globalization.NumberFormatInfo.CurrentInfo, _
                cursor2Value) Then
                enableCurves = False
            Else
                cursor1Value = 0
                cursor2Value = 10
                enableCurves = True
            End If
            Me._reversedKineticsItem.IMainGUI.ShowChartCursors(True, cursor1Value, "Cut start", _
                                                    Me._cutStartTextBox, _
                                                    True, cursor2Value, "Cut end", _
                                                    Me._cutEndTextBox, enableCurves)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the single cursor tied to the time box, at the parsed time or at 0 when the box does
    ''' not parse.
    ''' </summary>
    Private Sub ShowConcentrationCursor()
        Dim timePointValue As Double

        If Not Double.TryParse(Me._timeTextBox.Text, Globalization.NumberStyles.Any, _
                System.Globalization.NumberFormatInfo.CurrentInfo, _
                timePointValue) Then
            timePointValue = 0
        End If

        Me._reversedKineticsItem.IMainGUI.ShowChartCursors(True, timePointValue, "Concentration change", Me._timeTextBox, False, 0, "", Nothing, False)
    End Sub

    ''' <summary>
    ''' Checks the factor sequence of every visible curve for the four listed models. The first
    ''' factor must be 0. With one or two entries, the second must be non-zero. With more entries,
    ''' once any factor is non-zero, the second factor is checked against 1 and no entry between the
    ''' first and the last may be 0. For example, 0, 1, 0.5, 0 passes; 0, 1, 0, 2 fails for the zero
    ''' inside; and 0, 0 or a lone 0 fail for having no change.
    ''' </summary>
    Private Function CheckConcentrationChanges(ByVal fitModel As ReversedKinetics.ReversedKineticFitModel) As Boolean
        Dim errorFound1, errorFound2, errorFound3, errorFound4 As Boolean
        Dim errMsg As String = ""
        Dim errMsgCurveNames As String = ""
        Dim errMsgCurveNames2 As String = ""
        Dim errMsgCurveNames3 As String = ""
        Dim errMsgCurveNames4 As String = ""
        Dim concentrationChanges As ArrayList
        Dim concChange As ConcentrationChange
        Dim missingEnd As Boolean
        Dim j As Integer
        Dim curve As Curve

        ' Only these four models are checked. Any other model value skips the checks and the
        ' function returns True.
        Select Case Me._reversedKineticsItem.FitModel
            Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOne, _
                    ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOneFlexT, _
                    ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwo, _
                    ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                For Each curve In Me._reversedKineticsItem.VisibleCurves(True)
                    concentrationChanges = CType(Me._reversedKineticsItem.ConcentrationChanges.Item(curve.Name), ArrayList)
                    If CType(concentrationChanges.Item(0), ConcentrationChange).Concentration <> 0 Then
                        'First concentration factor should be zero
                        errorFound1 = True
                        errMsgCurveNames = errMsgCurveNames & ControlChars.Lf & curve.Name
                    End If

                    If concentrationChanges.Count > 2 Then
                        missingEnd = True
                        For j = 0 To concentrationChanges.Count - 1
                            concChange = CType(concentrationChanges.Item(j), ConcentrationChange)
                            If concChange.Concentration <> 0 Then
                                missingEnd = False
                                Exit For
                            End If
                        Next
                        ' The inner range runs from index 1 to Count-2, so the last entry may
                        ' return to 0 for the final dissociation.
                        If Not missingEnd Then
                            concChange = CType(concentrationChanges.Item(1), ConcentrationChange)
                            If concChange.Concentration <> 1 Then
                                'The first non-zero concentration must be 1
                                errorFound4 = True
                                errMsgCurveNames4 = errMsgCurveNames4 & ControlChars.Lf & curve.Name
                            End If
                            'It should not be baseline between association and dissociation
                            For j = 1 To concentrationChanges.Count - 2
                                concChange = CType(concentrationChanges(j), ConcentrationChange)
                                If concChange.Concentration = 0 Then
                                    ' The name check keeps a curve from being listed more than
                                    ' once when it has several zero factors inside its sequence.
                                    If errMsgCurveNames2.IndexOf(curve.Name) = -1 Then
                                        errorFound2 = True
                                        errMsgCurveNames2 = errMsgCurveNames2 & ControlChars.Lf & curve.Name
                                    End If
                                End If
                            Next
                        End If
                    ElseIf concentrationChanges.Count = 2 Then
                        concChange = CType(concentrationChanges.Item(1), ConcentrationChange)
                        If concChange.Concentration = 0 Then
                            'There is no concentration change
                            errorFound3 = True
                            errMsgCurveNames3 = errMsgCurveNames3 & ControlChars.Lf & curve.Name
                        End If
                    Else
                        'There is no concentration change
                        errorFound3 = True
                        errMsgCurveNames3 = errMsgCurveNames3 & ControlChars.Lf & curve.Name
                    End If
                Next

                ' Messages are joined in a fixed order, separated by blank lines, and each is
                ' followed by the names of the curves concerned.
                If errorFound1 Then
                    errMsg = "All curves must start with a baseline using zero factor:" & errMsgCurveNames
                End If

                If errorFound3 Then
                    errMsg = errMsg & ControlChars.Lf & ControlChars.Lf & "At least one non-zerofactor must be defined:" & errMsgCurveNames3
                End If

                If errorFound4 Then
                    errMsg = errMsg & ControlChars.Lf & ControlChars.Lf & "The first factor must be one(1):" & errMsgCurveNames4
                End If

                If errorFound2 Then
                    errMsg = errMsg & ControlChars.Lf & ControlChars.Lf & "A zero factor is not allowed between association phases:" & errMsgCurveNames2
                End If

                If errorFound1 OrElse errorFound2 OrElse errorFound3 OrElse errorFound4 Then
                    MsgBox(errMsg, MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                    Return False
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Locks every input that could change the evaluation after SetAsFinalized. The step buttons,
    ''' show-errors box and residuals button stay usable. OnCurveSelectionChanged returns early for
    ''' a finalized item, so the add and cut buttons stay off.
    ''' </summary>
    Private Sub FinalizeGUI()
        Me._timeTextBox.Enabled = False
        Me._concentrationTextBox.Enabled = False
        Me._concentrationListView.Editable = False
        Me._addConcButton.Enabled = False

        Me._cutStartTextBox.Enabled = False
        Me._cutEndTextBox.Enabled = False
        Me._cutDataButton.Enabled = False


        Me._modelComboBox.Enabled = False
        Me._fitButton.Enabled = False
        Me._clearButton.Enabled = False
        Me._finalizeButton.Enabled = False
        Me._kaTextBoxEx.Enabled = False
        Me._ka2TextBoxEx.Enabled = False
        Me._kdTextBoxEx.Enabled = False
        Me._kd2TextBoxEx.Enabled = False
        Me._bMaxTextBoxEx.Enabled = False
        Me._bMax2TextBoxEx.Enabled = False
    End Sub

    ''' <summary>
    ''' Writes the chosen model and the start values from the text boxes into the item's fit
    ''' arguments. With verifyInput True, the first box that is not numeric is selected and focused,
    ''' a message is shown, and Exit Function returns the default False; fields after it are not
    ''' written. Returns True when everything was stored.
    ''' </summary>
    Friend Function GetModelInput(ByVal verifyInput As Boolean) As Boolean
        Dim value, ka1Value, ka2Value As Double
        Dim Bmax1Value, Bmax2Value As Double


        ' Reads the model from the combo text. With no selection the text is empty and Enum.Parse
        ' throws.
        Me._reversedKineticsItem.FitModel = CType([Enum].Parse(GetType(ReversedKinetics.ReversedKineticFitModel), CStr(Me._modelComboBox.SelectedItem)), ReversedKinetics.ReversedKineticFitModel)

        ' A checked Fit BI box makes BI a fitted argument starting at 0.1. Unchecked, BI is held
        ' constant at 0.
        If Me._fitBICheckBox.Checked Then
            Me._reversedKineticsItem.UpdateFitArgument("BI", FitArgument.FitArgumentType.Local, 0.1)
        Else
            Me._reversedKineticsItem.UpdateFitArgument("BI", FitArgument.FitArgumentType.Constant, 0)
        End If

        Select Case Me._reversedKineticsItem.FitModel
            Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOne, _
            ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOneFlexT
                If Not CheckNumericInput(Me._kaTextBoxEx, value) Then
                    If verifyInput Then
                        Me._kaTextBoxEx.SelectAll()
                        Me._kaTextBoxEx.Focus()
                        Call ShowInputMessage("ka")
                        Exit Function
                    End If
                End If
                ' The 1:1 models only take ka and kd. The capacity boxes are hidden in that mode
                ' and are not read.
                Me._reversedKineticsItem.UpdateFitArgument("ka", value)
                If Not CheckNumericInput(Me._kdTextBoxEx, value) Then
                    If verifyInput Then
                        Me._kdTextBoxEx.SelectAll()
                        Me._kdTextBoxEx.Focus()
                        Call ShowInputMessage("kd")
                        Exit Function
                    End If
                End If
                Me._reversedKineticsItem.UpdateFitArgument("kd", value)

            Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwo, _
            ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                If Not CheckNumericInput(Me._kaTextBoxEx, value) Then
                    If verifyInput Then
                        Me._kaTextBoxEx.SelectAll()
                        Me._kaTextBoxEx.Focus()
                        Call ShowInputMessage("First ka")
                        Exit Function
                    End If
                End If
                ka1Value = value
                Me._reversedKineticsItem.UpdateFitArgument("ka1", value)
                If Not CheckNumericInput(Me._ka2TextBoxEx, value) Then
                    If verifyInput Then
                        Me._ka2TextBoxEx.SelectAll()
                        Me._ka2TextBoxEx.Focus()
                        Call ShowInputMessage("Second ka")
                        Exit Function
                    End If
                End If
                ka2Value = value
                Me._reversedKineticsItem.UpdateFitArgument("ka2", value)
                'Special case for simulation
                Me._reversedKineticsItem.UpdateFitArgument("ka1Overka2", ka1Value / ka2Value)

                If Not CheckNumericInput(Me._kdTextBoxEx, value) Then
                    If verifyInput Then
                        Me._kdTextBoxEx.SelectAll()
                        Me._kdTextBoxEx.Focus()
                        Call ShowInputMessage("First kd")
                        Exit Function
                    End If
                End If
                Me._reversedKineticsItem.UpdateFitArgument("kd1", value)
                If Not CheckNumericInput(Me._kd2TextBoxEx, value) Then
                    If verifyInput Then
                        Me._kd2TextBoxEx.SelectAll()
                        Me._kd2TextBoxEx.Focus()
                        Call ShowInputMessage("Second kd")
                        Exit Function
                    End If
                End If
                Me._reversedKineticsItem.UpdateFitArgument("kd2", value)

                If Not CheckNumericInput(Me._bMaxTextBoxEx, value) Then
                    If verifyInput Then
                        Me._bMaxTextBoxEx.SelectAll()
                        Me._bMaxTextBoxEx.Focus()
                        Call ShowInputMessage("First B max")
                        Exit Function
                    End If
                End If
                Bmax1Value = value
                Me._reversedKineticsItem.UpdateFitArgument("Bmax1", value)
                If Not CheckNumericInput(Me._bMax2TextBoxEx, value) Then
                    If verifyInput Then
                        Me._bMax2TextBoxEx.SelectAll()
                        Me._bMax2TextBoxEx.Focus()
                        Call ShowInputMessage("Second B max")
                        Exit Function
                    End If
                End If
                Bmax2Value = value
                Me._reversedKineticsItem.UpdateFitArgument("Bmax2", value)
                'Special case for simulation
                Me._reversedKineticsItem.UpdateFitArgument("Bmax1OverBmax2", Bmax1Value / Bmax2Value)

        End Select

        Return True
    End Function

    ''' <summary>
    ''' The reverse of GetModelInput: fills the boxes from the item's fit arguments for the current
    ''' model. A missing argument or a value of 0 leaves the box empty. Rate constants use the
    ''' scientific format and capacities the plain one. Boxes that only the other model uses are
    ''' left as they are.
    ''' </summary>
    Private Sub PopulateModelInput()
        Dim args() As Double = Nothing
        Select Case Me._reversedKineticsItem.FitModel
            Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOne, _
                ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOneFlexT
                ' GetFitArgumentValue fills args, and its first element is shown as the value.
                If Me._reversedKineticsItem.GetFitArgumentValue("ka", args) AndAlso args(0) <> 0 Then
                    Me._kaTextBoxEx.Text = args(0).ToString(Global._preferences.NumberFormatScientific)
                Else
                    Me._kaTextBoxEx.Text = ""
                End If
                If Me._reversedKineticsItem.GetFitArgumentValue("kd", args) AndAlso args(0) <> 0 Then
                    Me._kdTextBoxEx.Text = args(0).ToString(Global._preferences.NumberFormatScientific)
                Else
                    Me._kdTextBoxEx.Text = ""
                End If

            Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwo, _
                ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                If Me._reversedKineticsItem.GetFitArgumentValue("ka1", args) AndAlso args(0) <> 0 Then
                    Me._kaTextBoxEx.Text = args(0).ToString(Global._preferences.NumberFormatScientific)
                Else
                    Me._kaTextBoxEx.Text = ""
                End If
                If Me._reversedKineticsItem.GetFitArgumentValue("ka2", args) AndAlso args(0) <> 0 Then
                    Me._ka2TextBoxEx.Text = args(0).ToString(Global._preferences.NumberFormatScientific)
                Else
                    Me._ka2TextBoxEx.Text = ""
                End If
                If Me._reversedKineticsItem.GetFitArgumentValue("kd1", args) AndAlso args(0) <> 0 Then
                    Me._kdTextBoxEx.Text = args(0).ToString(Global._preferences.NumberFormatScientific)
                Else
                    Me._kdTextBoxEx.Text = ""
                End If
                If Me._reversedKineticsItem.GetFitArgumentValue("kd2", args) AndAlso args(0) <> 0 Then
                    Me._kd2TextBoxEx.Text = args(0).ToString(Global._preferences.NumberFormatScientific)
                Else
                    Me._kd2TextBoxEx.Text = ""
                End If
                If Me._reversedKineticsItem.GetFitArgumentValue("Bmax1", args) AndAlso args(0) <> 0 Then
                    Me._bMaxTextBoxEx.Text = args(0).ToString(Global._preferences.NumberFormat)
                Else
                    Me._bMaxTextBoxEx.Text = ""
                End If

                If Me._reversedKineticsItem.GetFitArgumentValue("Bmax2", args) AndAlso args(0) <> 0 Then
                    Me._bMax2TextBoxEx.Text = args(0).ToString(Global._preferences.NumberFormat)
                Else
                    Me._bMax2TextBoxEx.Text = ""
                End If

        End Select
    End Sub

    Private Sub ShowInputMessage(ByVal InputName As String)
        MessageBox.Show(String.Format("{0} must be numeric.", InputName), Me.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Shows the second-interaction column and the capacity row only for the 1:2 models, and moves
    ''' the Fit BI box just below the last visible row. With the positions from InitializeComponent,
    ''' that is 66 + 20 + 6 = 92 under the hidden kd2 row for 1:1, and 93 + 20 + 6 = 119 under the
    ''' capacity row for 1:2.
    ''' </summary>
    Private Sub UpdateModelInputMode()
        Select Case Me._reversedKineticsItem.FitModel
            Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOne, _
                     ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOneFlexT
                Me._ka2TextBoxEx.Visible = False
                Me._kd2TextBoxEx.Visible = False
                Me._bmaxLabel.Visible = False
                Me._bMaxTextBoxEx.Visible = False
                Me._bMax2TextBoxEx.Visible = False
                Me._interaction1Label.Text = "Interaction"
                Me._interaction2Label.Visible = False
                Me._fitBICheckBox.Top = Me._kd2TextBoxEx.Top + Me._kd2TextBoxEx.Height + 6
            Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwo, _
                    ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                Me._ka2TextBoxEx.Visible = True
                Me._kd2TextBoxEx.Visible = True
                Me._bmaxLabel.Visible = True
                Me._bMaxTextBoxEx.Visible = True
                Me._bMax2TextBoxEx.Visible = True
                Me._interaction1Label.Text = "Interaction 1"
                Me._interaction2Label.Visible = True
                Me._fitBICheckBox.Top = Me._bMaxTextBoxEx.Top + Me._bMaxTextBoxEx.Height + 6
            Case Else
                ' Any other model value is treated as an error, so adding a model to the enum
                ' needs a branch here too.
                Throw New Exception("Unknown fit model: " & Me._reversedKineticsItem.FitModel.ToString)
        End Select
    End Sub

    ''' <summary>
    ''' Applies a finished cell edit to the item. Unchanged text does nothing. Empty text removes
    ''' that change and cancels the edit. A number updates the change and is redisplayed in the
    ''' preferred format. Anything else shows a message, returns focus to the editor and cancels.
    ''' Every changed edit, valid or not, then clears fitted results.
    ''' </summary>
    Private Sub _concentrationListView_OnSubItemEndEditing(ByVal sender As Object, _
        ByVal e As SubItemEndEditingEventArgs) _
        Handles _concentrationListView.OnSubItemEndEditing

        Dim value As Double

        Try
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then
                Exit Sub
            End If

            If e.SubItemIndex > 0 Then
                If e.DisplayText.Length < 1 Then
                    Me.RemoveTimeConcValue(e.Item.Index, e.SubItemIndex)
                    e.Cancel = True
                ElseIf Global.StringToDouble(e.DisplayText, value) Then
                    Me.UpdateTimeConcValue(e.Item.Index, e.SubItemIndex, value)
                    e.DisplayText = value.ToString(Global._preferences.NumberFormat)
                Else
                    MsgBox("The value must be numeric.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                    Me._concentrationListViewEditTextBox.Focus()
                    e.Cancel = True
                End If
            End If

            Me.ClearFittedDataAndUpdateGUI()

        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' A single click starts editing because DoubleClickActivation is off. The time column is
    ''' skipped, so times cannot be edited in place.
    ''' </summary>
    Private Sub _concentrationListView_OnSubItemClicked(ByVal sender As Object, _
        ByVal e As SubItemEventArgs) _
        Handles _concentrationListView.OnSubItemClicked
        Try
            ' Start editing as soon as we have a click on a subitem
            If e.SubItemIndex <> 0 Then
                Me._concentrationListView.StartEditing(Me._concentrationListViewEditTextBox, e.Item, e.SubItemIndex)
            End If
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub


    ''' <summary>
    ''' Gives the cell editor grid-style navigation. Each move first ends the edit with
    ''' EndEditing(True) and only moves when that returns True. Tab goes right and wraps to column 1
    ''' of the next row, stopping at the last cell. Right and Left act only when the caret is at the
    ''' end or start of the text, and they wrap around the whole table. Up, Down and Return keep the
    ''' column. With a time column and two curves, for example, Tab in row 0, column 2 moves to row
    ''' 1, column 1.
    ''' </summary>
    Private Sub _concentrationListViewEditTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) _
    Handles _concentrationListViewEditTextBox.KeyDown
        Dim lastRow As ListViewItem
        Dim lastCol As Integer
        Dim selectCol As Integer
        Dim handled As Boolean = True
        Dim shouldSelectNewItem As Boolean = False
        Dim selectRow1 As ListViewItem = Nothing
        Dim rowCount As Integer

        Try

        lastRow = Me._concentrationListView.LastEditedItem
        lastCol = Me._concentrationListView.LastEditedSubItem

        rowCount = Me._concentrationListView.Items.Count
        ' Rows are built with a cell for every column, so the cell count of the edited row equals
        ' the column count.
        Dim colCount As Integer = lastRow.SubItems.Count
        Dim cursorpos As Integer = Me._concentrationListViewEditTextBox.SelectionStart

        Select Case e.KeyCode
            Case Keys.Tab
                If Me._concentrationListView.EndEditing(True) Then
                    If lastCol < colCount - 1 Then
                        selectRow1 = lastRow
                        selectCol = lastCol + 1
                        shouldSelectNewItem = True
                    Else
                        If lastRow.Index + 1 < rowCount Then
                            selectRow1 = Me._concentrationListView.Items(lastRow.Index + 1)
                            selectCol = 1
                            shouldSelectNewItem = True
                        End If
                    End If
                End If

            Case Keys.Right
                If Me._concentrationListViewEditTextBox.Text.Length > cursorpos Then
                    ' Leaving handled False lets the text box move the caret normally instead of
                    ' jumping to another cell.
                    handled = False
                Else
                    If Me._concentrationListView.EndEditing(True) Then
                        If lastCol < colCount - 1 Then
                            selectRow1 = lastRow
                            selectCol = lastCol + 1
                            shouldSelectNewItem = True
                        Else
                            If lastRow.Index + 1 < rowCount Then
                                selectRow1 = Me._concentrationListView.Items(lastRow.Index + 1)
                                selectCol = 1
                                shouldSelectNewItem = True
                            Else
                                selectRow1 = Me._concentrationListView.Items(0)
                                selectCol = 1
                                shouldSelectNewItem = True
                            End If
                        End If
                    End If
                End If

            Case Keys.Left
                If cursorpos <> 0 Then
                    handled = False
                Else
                    If Me._concentrationListView.EndEditing(True) Then
                        If lastCol > 1 Then
                            selectRow1 = lastRow
                            selectCol = lastCol - 1
                            shouldSelectNewItem = True
                        Else
                            If lastRow.Index > 0 Then
                                selectRow1 = Me._concentrationListView.Items(lastRow.Index - 1)
                                selectCol = colCount - 1
                                shouldSelectNewItem = True
                            Else
                                ' From the first cell of the first row, Left wraps to the last
                                ' cell of the last row.
                                selectRow1 = Me._concentrationListView.Items(rowCount - 1)
                                selectCol = colCount - 1
                                shouldSelectNewItem = True
                            End If
                        End If

                    End If
                End If

            Case Keys.Up
                If Me._concentrationListView.EndEditing(True) Then
                    If lastRow.Index > 0 Then
                        selectRow1 = Me._concentrationListView.Items(lastRow.Index - 1)
                        selectCol = lastCol
                        shouldSelectNewItem = True
                    Else
                        ' At the top edge the edit ends and focus goes back to the list instead of
                        ' moving.
                        Me._concentrationListView.Focus()
                    End If
                End If
            Case Keys.Down, Keys.Return
                If Me._concentrationListView.EndEditing(True) Then
                    If lastRow.Index < rowCount - 1 Then
                        selectRow1 = Me._concentrationListView.Items(lastRow.Index + 1)
                        selectCol = lastCol
                        shouldSelectNewItem = True
                    Else
                        Me._concentrationListView.Focus()
                    End If
                End If

            Case Else
                handled = False
        End Select

        e.Handled = handled

        If shouldSelectNewItem Then
            ' When the row changes, the new row is selected and the list focused first, so
            ' SelectedIndexChanged updates the marker and curve selection before editing restarts.
            ' MultiSelect is off, so the old selection is cleared.
            If lastRow.Index <> selectRow1.Index Then
                ' Manually select the new item, but select the row first
                Me._concentrationListView.BeginUpdate()
                ' Deselect the last row
                ' Only single selected items allowed (no select with shift or ctrl)
                Me._concentrationListView.SelectedItems.Clear()
                ' Select the new item
                Me._concentrationListView.Items(selectRow1.Index).Selected = True
                ' Focus the listview to trigger the selection change event
                Me._concentrationListView.Select()
                Me._concentrationListView.EndUpdate()
            End If
            ' Start editing will trigger the selection change event
            Me._concentrationListView.StartEditing(Me._concentrationListViewEditTextBox, selectRow1, selectCol)
        End If

        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Runs CheckNumericInput on the cell editor after every text change.
    ''' </summary>
    Private Sub _concentrationListViewEditTextBox_TextChanged(ByVal sender As Object, _
    ByVal e As System.EventArgs) _
    Handles _concentrationListViewEditTextBox.TextChanged
        Try
            CheckNumericInput(Me._concentrationListViewEditTextBox)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the selected concentration row on the chart by selecting the curves that have a
    ''' change at that time and drawing a marker there. With no selection, or with the concentration
    ''' step hidden, it only removes the marker. For the curve-start row, all curves with changes
    ''' are selected and the marker goes to the smallest of their XMin values.
    ''' </summary>
    Private Sub _concentrationListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles _concentrationListView.SelectedIndexChanged
        Try
            Dim concChanges As ArrayList
            Dim chart As ZedGraph.ZedGraphControl
            Dim curve As Curve
            Dim curveName As String
            Dim selectedCurves As New ArrayList
            Dim isCurveStart As Boolean = False
            Dim concentrationChange As System.Collections.DictionaryEntry
            Dim selectedTimePoint As Double

            chart = Me._reversedKineticsItem.IMainGUI.GetChart

            If Me._concentrationListView.SelectedItems.Count = 0 OrElse Not Me._concentrationsGroupBox.Visible Then
                If Not (Me._timeMarker Is Nothing) AndAlso chart.GraphPane.GraphObjList.IndexOf(Me._timeMarker) >= 0 Then
                    chart.GraphPane.GraphObjList.Remove(Me._timeMarker)
                    chart.Refresh()
                End If
                Exit Sub
            End If

            If Me._concentrationListView.SelectedItems(0).Text.Equals(_CURVE_START) Then
                isCurveStart = True
                ' MaxValue is the starting point for finding the smallest XMin in the loop below.
                selectedTimePoint = Double.MaxValue
            Else
                selectedTimePoint = CDbl(Me._concentrationListView.SelectedItems(0).Tag)
            End If

            For Each concentrationChange In Me._reversedKineticsItem.ConcentrationChanges
                curveName = CStr(concentrationChange.Key)
                concChanges = CType(concentrationChange.Value, ArrayList)
                ' BinarySearch assumes each curve's list is sorted in the order
                ' ConcentrationChange compares. A key with the selected time and factor 0 then
                ' finds an entry at that time.
                If concChanges.BinarySearch(New ConcentrationChange(selectedTimePoint, 0)) >= 0 OrElse isCurveStart Then
                    curve = Me._reversedKineticsItem.GetCurve(curveName)
                    If Not curve Is Nothing Then
                        selectedCurves.Add(curve)
                        If isCurveStart AndAlso curve.XMin < selectedTimePoint Then
                            selectedTimePoint = curve.XMin
                        End If
                    End If
                End If
            Next

            ' Every curve of the item is set, so curves without a change at that time are
            ' deselected.
            For Each curve In Me._reversedKineticsItem.Curves
                If selectedCurves.IndexOf(curve) >= 0 Then
                    curve.ZedGraphSelected = True
                Else
                    curve.ZedGraphSelected = False
                End If
            Next

            'Update the sunken marker for the timepoint of the selected concentration item.
            If Me._timeMarker Is Nothing Then
                Me._timeMarker = New BoxObj()
            End If
            Me._timeMarker.Location.CoordinateFrame = CoordType.XScaleYChartFraction
            Me._timeMarker.ZOrder = ZedGraph.ZOrder.E_BehindCurves
            Me._timeMarker.IsClippedToChartRect = True
            Me._timeMarker.Border.IsVisible = False
            Me._timeMarker.Fill.Color = Global._preferences.SelectedColor
            ' The marker is 1/200 of the visible x span wide, full chart height in chart-fraction
            ' coordinates, and centred on the time in display units. With an axis from 0 to 1000
            ' it is 5 wide, and a stored time of 300 with scale value 1 puts its left edge at
            ' 297.5.
            Me._timeMarker.Location.Width = (chart.GraphPane.XAxis.Scale.Max - chart.GraphPane.XAxis.Scale.Min) / 200
            Me._timeMarker.Location.X = selectedTimePoint / Run.GetXUnitScaleValue(Me._reversedKineticsItem.XAxisUnit) - (Me._timeMarker.Location.Width / 2)
            Me._timeMarker.Location.Y = 0
            Me._timeMarker.Location.Height = 1

            If chart.GraphPane.GraphObjList.IndexOf(Me._timeMarker) < 0 Then
                chart.GraphPane.GraphObjList.Add(Me._timeMarker)
            End If

            Me._reversedKineticsItem.IMainGUI.RefreshSelectionState()
            ' Updates the add and cut buttons for the new curve selection. The call only has an
            ' effect when the current run is this item and the item is not finalized.
            OnCurveSelectionChanged(Global._runCollection.CurrentRun)

        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    Private Sub _concentrationListView_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles _concentrationListView.LostFocus

    End Sub

    ''' <summary>
    ''' Reapplies the row's curve selection and marker when the list regains focus, since selection
    ''' on the chart may have changed meanwhile.
    ''' </summary>
    Private Sub _concentrationListView_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles _concentrationListView.GotFocus
        Try
            Me._concentrationListView_SelectedIndexChanged(Me._concentrationListView, New System.EventArgs())
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Both menu items need a selected row and an evaluation that is not finalized. The delete
    ''' handler relies on this when it reads the first selected row.
    ''' </summary>
    Private Sub _concentrationListviewContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles _concentrationListviewContextMenu.Popup
        Try
            If Me._concentrationListView.SelectedIndices.Count > 0 Then
                Me._enterCurveConMenuItem.Enabled = True
                Me._deleteConcMenuItem.Enabled = True
            Else
                Me._enterCurveConMenuItem.Enabled = False
                Me._deleteConcMenuItem.Enabled = False
            End If
            If Me._reversedKineticsItem.Finalized Then
                Me._enterCurveConMenuItem.Enabled = False
                Me._deleteConcMenuItem.Enabled = False
            End If
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the change at the selected row's time for the curve named by each column header; the
    ''' curve-start row passes Double.MinValue as its time. Any refusal from
    ''' ConcentrationChangeRemove is reported once, after the loop. The table is then rebuilt and
    ''' the selection handler rerun, so the marker and curve selection match the new rows.
    ''' </summary>
    Private Sub _deleteConcMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles _deleteConcMenuItem.Click
        Try
            Dim canceled As Boolean
            For Each ch As ColumnHeader In Me._concentrationListView.Columns
                If Me._concentrationListView.SelectedItems(0).Text.Equals(_CURVE_START) Then
                    If Not Me._reversedKineticsItem.ConcentrationChangeRemove(ch.Text, Double.MinValue) Then
                        canceled = True
                    End If
                Else
                    If Not Me._reversedKineticsItem.ConcentrationChangeRemove(ch.Text, CDbl(Me._concentrationListView.SelectedItems(0).Tag)) Then
                        canceled = True
                    End If
                End If
            Next
            If canceled Then
                MsgBox("It is not allowed to remove the curve start concentration", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
            End If
            Me.ClearFittedDataAndUpdateGUI()
            Me.PopulateConcentrationTable(False)
            Me._concentrationListView_SelectedIndexChanged(Me._concentrationListView, New System.EventArgs)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Sets each visible curve's factor at the selected time to its ligand concentration divided by
    ''' the smallest positive ligand concentration among them. Concentrations of 10, 20 and 40 give
    ''' factors 1, 2 and 4, and a curve at 0 gets 0. If no curve has a positive concentration, the
    ''' divisor stays Double.MaxValue. On the curve-start row, each curve's own XMin is used as the
    ''' time.
    ''' </summary>
    Private Sub _enterCurveConMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles _enterCurveConMenuItem.Click

        Dim curveConcDict As New Dictionary(Of String, Double)
        Dim curve As Curve
        Dim minPositiveCon As Double = Double.MaxValue

        Try
            If Me._concentrationListView.SelectedItems.Count = 0 Then
                Exit Sub
            End If

            For Each curve In Me._reversedKineticsItem.VisibleCurves(True)
                curveConcDict.Add(curve.Name, curve.LigandConcentration)
                If curve.LigandConcentration > 0 AndAlso curve.LigandConcentration < minPositiveCon Then
                    minPositiveCon = curve.LigandConcentration
                End If
            Next

            Dim timePoint As Double
            If Me._concentrationListView.SelectedItems(0).Text.Equals(_CURVE_START) Then
                For Each curve In Me._reversedKineticsItem.VisibleCurves(True)
                    timePoint = curve.XMin
                    Me._reversedKineticsItem.ConcentrationChangeUpdate(curve.Name, timePoint, curve.LigandConcentration / minPositiveCon, False)
                Next
            Else
                timePoint = CDbl(Me._concentrationListView.SelectedItems(0).Tag)
                For Each curve In Me._reversedKineticsItem.VisibleCurves(True)
                    Me._reversedKineticsItem.ConcentrationChangeUpdate(curve.Name, timePoint, curve.LigandConcentration / minPositiveCon, False)
                Next
            End If
            Me.ClearFittedDataAndUpdateGUI()
            Me.PopulateConcentrationTable(False)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the box and, because a new start value makes existing results stale, discards them.
    ''' The event also fires when code changes the text, for example when a saved set is loaded.
    ''' </summary>
    Private Sub _kaTextBoxEx_TextChanged_1(ByVal sender As Object, ByVal e As System.EventArgs) Handles _kaTextBoxEx.TextChanged
        Dim value As Double
        CheckNumericInput(Me._kaTextBoxEx, value)

        If Me._reversedKineticsItem.HasResults Then
            ClearFittedDataAndUpdateGUI()
        End If
    End Sub

    ''' <summary>
    ''' The same rule for kd: any change to the start value discards existing results.
    ''' </summary>
    Private Sub _kdTextBoxEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _kdTextBoxEx.TextChanged
        Dim value As Double
        CheckNumericInput(Me._kdTextBoxEx, value)

        If Me._reversedKineticsItem.HasResults Then
            ClearFittedDataAndUpdateGUI()
        End If
    End Sub

    ''' <summary>
    ''' The same rule for the first capacity start value.
    ''' </summary>
    Private Sub _bMaxTextBoxEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _bMaxTextBoxEx.TextChanged
        Dim value As Double
        CheckNumericInput(Me._bMaxTextBoxEx, value)

        If Me._reversedKineticsItem.HasResults Then
            ClearFittedDataAndUpdateGUI()
        End If
    End Sub

    ''' <summary>
    ''' The same rule for the second association rate start value.
    ''' </summary>
    Private Sub _ka2TextBoxEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _ka2TextBoxEx.TextChanged
        Dim value As Double
        CheckNumericInput(Me._ka2TextBoxEx, value)

        If Me._reversedKineticsItem.HasResults Then
            ClearFittedDataAndUpdateGUI()
        End If
    End Sub

    ''' <summary>
    ''' The same rule for the second dissociation rate start value.
    ''' </summary>
    Private Sub _kd2TextBoxEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _kd2TextBoxEx.TextChanged
        Dim value As Double
        CheckNumericInput(Me._kd2TextBoxEx, value)

        If Me._reversedKineticsItem.HasResults Then
            ClearFittedDataAndUpdateGUI()
        End If
    End Sub

    ''' <summary>
    ''' The same rule for the second capacity start value.
    ''' </summary>
    Private Sub _bMax2TextBoxEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _bMax2TextBoxEx.TextChanged
        Dim value As Double
        CheckNumericInput(Me._bMax2TextBoxEx, value)

        If Me._reversedKineticsItem.HasResults Then
            ClearFittedDataAndUpdateGUI()
        End If
    End Sub

    ''' <summary>
    ''' The flag is stored on the item so it survives reopening the page, and the list is then
    ''' rebuilt with or without errors. The handler is ignored during Initialize, which sets the box
    ''' from the item.
    ''' </summary>
    Private Sub _showErrorCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _showErrorCheckBox.CheckedChanged
        Try
            If _initializing Then
                Exit Sub
            End If

            Me._reversedKineticsItem.ShowErrors = Me._showErrorCheckBox.Checked
            Me.UpdateResults()
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' The item is finalized first, so if that throws, the controls stay editable.
    ''' </summary>
    Private Sub _finalizedButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _finalizeButton.Click
        Try
            Me._reversedKineticsItem.SetAsFinalized()
            Call FinalizeGUI()
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' When this run is selected again, the y-axis zero line is set to match whether residuals are
    ''' shown.
    ''' </summary>
    Private Sub OnRunSelectionChanged(ByVal run As Run)
        If Not run Is Me._reversedKineticsItem Then Exit Sub
        Me._reversedKineticsItem.IMainGUI.GetChart.GraphPane.YAxis.MajorGrid.IsZeroLine = _reversedKineticsItem.ShowResiduals
        Me._reversedKineticsItem.IMainGUI.GetChart.Refresh()
    End Sub

    ''' <summary>
    ''' Keeps the add and cut buttons in line with the curve selection. Other runs and a finalized
    ''' evaluation are left alone.
    ''' </summary>
    Private Sub OnCurveSelectionChanged(ByVal run As Run)
        If Not run Is Me._reversedKineticsItem Then Exit Sub
        If Me._reversedKineticsItem.Finalized Then Exit Sub

        Me._addConcButton.Enabled = Me._reversedKineticsItem.IMainGUI.GetSelectedCurves.Count > 0
        Me._cutDataButton.Enabled = Me._reversedKineticsItem.IMainGUI.GetSelectedCurves.Count > 0

    End Sub

    ''' <summary>
    ''' A change in visible curves invalidates both the table and the fit. The user is told the fit
    ''' arguments return to defaults, the concentration changes are updated, and the columns and
    ''' then the rows are rebuilt. Finally the fit arguments are reset to the defaults of the
    ''' current model and results are cleared.
    ''' </summary>
    Private Sub OnCurveVisibilityChanged(ByVal run As Run)
        If Not run Is Me._reversedKineticsItem Then Exit Sub
        Dim allowReuse As Boolean
        Dim mbc As New MsgBoxCheck
        Dim fitValueMsgBoxType As String = "KineticArgumentsToDefaultDoNotShow"

        ' The message is shown only while the session state has no entry under this key.
        ' allowReuse, passed to the dialog, stores that entry so the message is not shown again in
        ' the session.
        If Not _sessionState.TryGetState(fitValueMsgBoxType, _
                                  allowReuse) Then
            mbc.ShowDialog("The fit arguments are set to default values.", MessageBoxIcon.Information, "TraceDrawer", allowReuse, Me.ParentForm)
        End If
        If allowReuse Then
            _sessionState.AddState(fitValueMsgBoxType, True)
        End If
        ' The concentration changes are brought up to date before the table is rebuilt, so every
        ' newly visible curve has a list of changes to show.
        Me._reversedKineticsItem.UpdateConcentrationChanges()
        InitializeConcentrationTable()
        PopulateConcentrationTable(False)
        Me._reversedKineticsItem.FitArguments = Me._reversedKineticsItem.GetDefaultFitValues(Me._reversedKineticsItem.FitModel)

        ClearFittedDataAndUpdateGUI()
    End Sub

    ''' <summary>
    ''' Results are cleared only when the dialog, which is given the item, closes with OK.
    ''' </summary>
    Private Sub _fitArgumentsButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fitArgumentsButton.Click
        Dim fitsettings As ReversedFitDialog
        Try
            fitsettings = New ReversedFitDialog(Me._reversedKineticsItem)
            If fitsettings.ShowDialog(Me._kineticsTabPage.FindForm) = DialogResult.OK Then
                Call ClearFittedDataAndUpdateGUI()
            End If
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub


    ''' <summary>
    ''' Runs the fit with the main GUI disabled and an indeterminate progress window. Results are
    ''' cleared before the factor check, so a failed check leaves no stale results. Known failure
    ''' types get a specific message (and a log entry for the math errors); all others go to
    ''' Global.OnException. Finally always re-enables the GUI and closes the progress window if it
    ''' is still open.
    ''' </summary>
    Private Sub _fitButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fitButton.Click
        Dim progForm As ProgressForm = Nothing
        Try
            _reversedKineticsItem.IMainGUI.EnableGUI(False)
            If Me._reversedKineticsItem.Curves.Count = 0 Then
                MsgBox("There are no curves to fit.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                ' Exit Sub inside Try still runs Finally, which re-enables the main GUI.
                Exit Sub
            End If

            ClearFittedDataAndUpdateGUI()
            If Not CheckConcentrationChanges(Me._reversedKineticsItem.FitModel) Then
                Exit Sub
            End If
            progForm = New ProgressForm("Calculating curve fit...", True, True)
            progForm.ProgressMax = 100
            progForm.Progress = 0
            progForm.ProgressUnknown = True

            progForm.Show(Me._kineticsTabPage.FindForm)
            ' The fit gets the progress window, so it can report through it while the rest of the
            ' GUI is disabled.
            Me._reversedKineticsItem.FitCurves(progForm)
            Me.UpdateResults()
            Me._reversedKineticsItem.IMainGUI.PopulateOverviewGUI()

            ' On success the window is closed here and set to Nothing, so Finally neither closes
            ' it a second time nor refocuses the form.
            _reversedKineticsItem.IMainGUI.EnableGUI(True)
            progForm.Close()
            progForm.Dispose()
            progForm = Nothing

        Catch exp As KineticException
            _reversedKineticsItem.IMainGUI.EnableGUI(True)
            If exp.Type = KineticException.KineticExceptionType.FitArgumentsMissing Then
                MsgBox("No fit arguments found, please check the fit settings.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "TraceDrawer")
            Else
                Call Global.OnException(exp)
            End If
        Catch exp As RMathException
            _reversedKineticsItem.IMainGUI.EnableGUI(True)
            ' Only a matrix inversion error whose inner exception is an RMathException of one of
            ' these types gets a specific message.
            If exp.Type = RMathException.ExceptionType.InitiationFailed Then
                If Not exp.InnerException Is Nothing Then
                    If TypeOf exp.InnerException Is RMathException Then
                        Dim innerExp As RMathException = CType(exp.InnerException, RMathException)
                        Select Case innerExp.Type
                            Case RMathException.ExceptionType.FailedToInterpretArgument
                                MsgBox("Failed to interpret an argument." & vbCrLf & "There is a known issue concerning zero concentration curves and the current kinetic model." & vbCrLf & _
                                        "Please remove the zero concentration curve and retry.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "TraceDrawer")
                                Call Global._log.ExceptionLog(exp)
                            Case RMathException.ExceptionType.TooFewDegreesOfFreedom
                                MsgBox("There are too few degress of freedom in the system." & vbCrLf & "Please add a degree and retry.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "TraceDrawer")
                                Call Global._log.ExceptionLog(exp)
                            Case RMathException.ExceptionType.TooShortCurve
                                MsgBox("One or more curves in the fit have too few data points.", MsgBoxStyle.Exclamation + MsgBoxStyle.OKOnly, "TraceDrawer")
                                Call Global._log.ExceptionLog(exp)
                            Case Else
                                Call Global.OnException(exp)
                        End Select
                    Else
                        Call Global.OnException(exp)
                    End If
                Else
                    Call Global.OnException(exp)
                End If
            Else
                Call Global.OnException(exp)
            End If
        Catch exp As System.Exception
            Call Global.OnException(exp)
        Finally
            ' Runs on every path, including the early exits and the handled exceptions above.
            _reversedKineticsItem.IMainGUI.EnableGUI(True)
            If Not progForm Is Nothing Then
                progForm.Close()
                progForm.Dispose()
                progForm = Nothing
                Me._kineticsTabPage.FindForm.Focus()
            End If
        End Try
    End Sub

    Private Sub _clearButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _clearButton.Click
        Try
            ClearFittedDataAndUpdateGUI()
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the factor in the concentration box, at the time in the time box, to every selected
    ''' curve. An undo point is set before the first change and removed again when no curve accepted
    ''' it. Per-curve rejections, for a time outside the curve or an existing change at that time,
    ''' are collected and shown together.
    ''' </summary>
    Private Sub _addConcButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _addConcButton.Click
        Dim concentration As Double
        Dim curve As Curve
        Dim curveName As String = ""
        Dim added As Boolean = False
        Dim timePoint As Double

        Try
            Me.EnableGUI(False)

            ' Finally also runs after this and the other early exits, so the fit is cleared, the
            ' table rebuilt and the form re-enabled even when nothing was added.
            If Me._reversedKineticsItem.IMainGUI.GetSelectedCurves.Count = 0 Then
                Exit Sub
            End If

            If Not Global.CheckNumericInput(Me._timeTextBox, timePoint) Then
                MsgBox("Invalid time value.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Me._timeTextBox.SelectAll()
                Me._timeTextBox.Focus()
                Exit Sub
            End If
            If Not Global.CheckNumericInput(Me._concentrationTextBox, concentration) Then
                MsgBox("Invalid concentration value.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Me._concentrationTextBox.SelectAll()
                Me._concentrationTextBox.Focus()
                Exit Sub
            End If

            ' One undo point covers the change for all selected curves in this click.
            Me._reversedKineticsItem.IMainGUI.AddUndo(_UNDO_ADD_CONC)
            For Each curve In Me._reversedKineticsItem.IMainGUI.GetSelectedCurves
                Try
                    Me._reversedKineticsItem.ConcentrationChangeAdd(curve, timePoint, concentration)
                    added = True
                Catch exp As KineticException
                    If exp.Type = KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve Then
                        curveName = curveName & ControlChars.Lf & String.Format("{0}: {1}", curve.Name, "The concentration change at the specified time is outside the curve.")
                    ElseIf exp.Type = KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed Then
                        curveName = curveName & ControlChars.Lf & String.Format("{0}: {1}", curve.Name, "The curve already have a concentration change at the specified time.")
                    End If
                End Try
            Next

            ' Cleared after every attempt, so the next factor has to be typed fresh.
            Me._concentrationTextBox.Text = ""

            If curveName.Length > 0 Then
                If added Then
                    MsgBox("Failed to add the concentration change for curves:" & curveName, MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Else
                    ' No curve accepted the change, so the undo point set above is dropped before
                    ' the message.
                    Me._reversedKineticsItem.IMainGUI.RemoveLastAddUndoPoint()
                    MsgBox("Failed to add the concentration change:" & curveName, MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                End If
            End If

        Catch exp As System.Exception
            Call Global.OnException(exp)
        Finally
            Me.ClearFittedDataAndUpdateGUI()
            ' selectNew True selects the row newly created at the typed time, which moves the
            ' marker there.
            Me.PopulateConcentrationTable(True)
            Me.EnableGUI(True)
        End Try
    End Sub

    Private Sub _concentrationTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationTextBox.TextChanged
        Try
            CheckNumericInput(Me._concentrationTextBox)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    Private Sub _concentrationTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _concentrationTextBox.KeyPress
        ' Enter in the factor box acts like the add button, and the key is marked handled so the
        ' text box does not process it further.
        If e.KeyChar.Equals(ChrW(13)) Then
            Call Me._addConcButton_Click(sender, New System.EventArgs)
            e.Handled = True
        End If
    End Sub

    Private Sub _timeTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timeTextBox.TextChanged
        Try
            CheckNumericInput(Me._timeTextBox)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the range between the start and end boxes out of every selected curve. A curve is cut
    ''' only when the range lies strictly inside it: a curve from 0 to 600 accepts 100..110 but not
    ''' 0..50. Curves left unchanged, and curves whose gaps were reversed or changed, are listed in
    ''' one message. Results are cleared at the start, even if nothing is cut.
    ''' </summary>
    Private Sub _cutDataButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutDataButton.Click
        Dim curve As Curve
        Dim endValue As Double
        Dim startEndReversed As Boolean
        Dim totalNumberOfOutsideCurves As Integer = 0
        Dim outsideMsgBegun As Boolean
        Dim outsideCurves As String = ""
        Dim startValue As Double
        Dim gapsChanged As Boolean
        Dim gapsChangedMsgBegun As Boolean = False
        Dim gapsChangedCurves As String = ""
        Dim msg As String

        Try
            ClearFittedDataAndUpdateGUI()
            If Me._reversedKineticsItem.IMainGUI.GetSelectedCurves.Count = 0 Then
                Exit Sub
            End If

            If Not Global.CheckNumericInput(Me._cutStartTextBox, startValue) Then
                MsgBox("Invalid start value.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Me._cutStartTextBox.SelectAll()
                Me._cutStartTextBox.Focus()
                Exit Sub
            End If

            If Not Global.CheckNumericInput(Me._cutEndTextBox, endValue) Then
                MsgBox("Invalid end value.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Me._cutEndTextBox.SelectAll()
                Me._cutEndTextBox.Focus()
                Exit Sub
            End If

            ' Equal values are rejected too, so the range always has a positive width.
            If endValue <= startValue Then
                MsgBox("The end value must be larger than the start value.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Me._cutEndTextBox.SelectAll()
                Me._cutEndTextBox.Focus()
                Exit Sub
            End If

            ' Set before the first curve is changed, so one undo restores every curve cut in this
            ' click.
            Me._reversedKineticsItem.IMainGUI.AddUndo(_UNDO_CUT_SPIKES)
            For Each curve In Me._reversedKineticsItem.IMainGUI.GetSelectedCurves
                startEndReversed = False
                gapsChanged = False
                If startValue > curve.XMin AndAlso endValue < curve.XMax Then
                    ' AddGap reports through its ByRef flags whether the start and end were
                    ' reversed or existing gaps were changed. Either one puts the curve on the
                    ' message list.
                    curve.AddGap(startValue, endValue, startEndReversed, gapsChanged)
                    If startEndReversed OrElse gapsChanged Then
                        gapsChangedMsgBegun = True
                        gapsChangedCurves = gapsChangedCurves & curve.Name & ControlChars.CrLf
                    End If
                Else
                    outsideMsgBegun = True
                    totalNumberOfOutsideCurves += 1
                    outsideCurves = outsideCurves & curve.Name & ControlChars.CrLf
                End If
            Next curve

            msg = ""
            If outsideMsgBegun Then
                msg = "The following curve(s) was not modified because the start or end was placed outside the curve:" & ControlChars.CrLf & outsideCurves
            End If
            If gapsChangedMsgBegun Then
                If msg.Length > 0 Then
                    msg = msg & Environment.NewLine
                End If
                msg = msg & "The following curve(s) might have an invisible data point next to the removed spike (use Appearance tab to set point visibility):" & ControlChars.CrLf & gapsChangedCurves
            End If
            ' When every selected curve was outside, nothing changed and the undo point is
            ' dropped. Otherwise the overview is redrawn to show the cut.
            If totalNumberOfOutsideCurves = Me._reversedKineticsItem.IMainGUI.GetSelectedCurves.Count Then
                Me._reversedKineticsItem.IMainGUI.RemoveLastAddUndoPoint()
            Else
                Me._reversedKineticsItem.IMainGUI.PopulateOverviewGUI()
            End If

            If msg.Length > 0 Then
                MsgBox(msg, MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
            End If

        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the description of the chosen model and applies a real model change. Nothing more
    ''' happens while initializing or when the model is unchanged. If results exist and the user
    ''' declines, the combo is set back to the item's model; that re-entry finds the model unchanged
    ''' and stops. Otherwise results are cleared, fit arguments reset to Nothing, the model stored
    ''' and the input layout switched.
    ''' </summary>
    Private Sub _modelComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles _modelComboBox.SelectedIndexChanged
        Dim selectedModel As ReversedKinetics.ReversedKineticFitModel

        Try
            selectedModel = CType([Enum].Parse(GetType(ReversedKinetics.ReversedKineticFitModel), CStr(Me._modelComboBox.SelectedItem)), ReversedKinetics.ReversedKineticFitModel)
            Select Case selectedModel
                Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOne
                    Me._modelLabel.Text = "1:1 binding model."
                Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToOneFlexT
                    Me._modelLabel.Text = "1:1 binding model with fitted injection time."
                Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwo
                    Me._modelLabel.Text = "1:2 binding model."
                Case ReversedKinetics.ReversedKineticFitModel.ReversedKineticsOneToTwoFlexT
                    Me._modelLabel.Text = "1:2 binding model with fitted injection time"
            End Select

            If Me._initializing Then
                Exit Sub
            ElseIf Me._reversedKineticsItem.FitModel = selectedModel Then
                Exit Sub
            ElseIf Me._reversedKineticsItem.HasResults AndAlso MsgBox("The current result will be discarded." & ControlChars.CrLf & "Do you want to continue?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Me.ProductName) = MsgBoxResult.No Then
                Me.PopulateModelCombo(Me._reversedKineticsItem.FitModel)
                Exit Sub
            Else
                Me.ClearFittedDataAndUpdateGUI()
            End If

            Me._reversedKineticsItem.FitArguments = Nothing
            Me._reversedKineticsItem.FitModel = selectedModel
            Me.UpdateModelInputMode()

        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the wizard forward. The step is encoded in two flags: InConcStep True means the
    ''' concentration step, both False the cut-and-model step, and InFitStep True the fit step,
    ''' where Next does nothing. Leaving the concentration step requires CheckConcentrationChanges
    ''' to pass. Leaving the model step requires GetModelInput to pass, except during Initialize.
    ''' </summary>
    Private Sub _nextButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nextButton.Click, _next2Button.Click
        Try
            Me._kineticsTabPage.SuspendLayout()
            If Me._reversedKineticsItem.InConcStep Then
                If Not CheckConcentrationChanges(Me._reversedKineticsItem.FitModel) Then
                    Me._kineticsTabPage.ResumeLayout()
                    Exit Sub
                End If
                UpdateSavedParameterSets()
                Me._concentrationsGroupBox.Visible = False

                'Labels
                Me._fitLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Regular)
                Me._cutModelLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Bold)
                Me._concentrationsLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Regular)

                ' The cut panel takes the concentration box's place, 5 pixels lower.
                Me._cutCollapsiblePanel.Location = Me._concentrationsGroupBox.Location
                Me._cutCollapsiblePanel.Top += 5
                Me._cutCollapsiblePanel.Visible = True

                Me.PopulateModelInput()

                ' The model box sits 8 pixels right of the cut panel and takes the rest of the
                ' page. Its width is page width - panel width - 24, for example 968 - 88 - 24 =
                ' 856.
                Me._modelGroupBox.Location = Me._concentrationsGroupBox.Location
                Me._modelGroupBox.Left = Me._cutCollapsiblePanel.Left + Me._cutCollapsiblePanel.Width + 8
                Me._modelGroupBox.Visible = True

                'Model
                Me._modelGroupBox.Width = Me._kineticsTabPage.Width - Me._cutCollapsiblePanel.Width - 24

                ' Both flags False marks the cut-and-model step.
                Me._reversedKineticsItem.InFitStep = False
                Me._reversedKineticsItem.InConcStep = False

                ' Finalize is visible only on the fit step.
                Me._finalizeButton.Visible = False
                AdjustListviewColumnWidths(Me._resultListView)
            ElseIf Me._reversedKineticsItem.InFitStep Then
            Else
                ' The model inputs are written to the item before leaving the step. The check is
                ' skipped during Initialize, so a restored page with incomplete values still opens
                ' on the fit step.
                If Not Me._initializing AndAlso Not GetModelInput(True) Then
                    Me._kineticsTabPage.ResumeLayout()
                    Exit Sub
                End If

                Me._cutCollapsiblePanel.Visible = False
                Me._modelGroupBox.Visible = False

                Me._concentrationsGroupBox.Visible = False

                'Labels
                Me._fitLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Bold)
                Me._cutModelLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Regular)
                Me._concentrationsLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Regular)

                'Fit
                Me._fitGroupBox.Location = Me._concentrationsGroupBox.Location
                ' The fit box reuses the concentration box's location and width.
                Me._fitGroupBox.Visible = True
                Me._fitGroupBox.Width = Me._concentrationsGroupBox.Width

                ' With InFitStep True, further Next clicks do nothing until Back is used.
                Me._reversedKineticsItem.InFitStep = True
                Me._reversedKineticsItem.InConcStep = False

                Me._finalizeButton.Visible = True
            End If
            Me._kineticsTabPage.ResumeLayout()
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub


    ''' <summary>
    ''' Moves the wizard back one step using the same flags. From the concentration step it does
    ''' nothing; from the fit step it goes to the cut-and-model step; from the cut-and-model step it
    ''' goes to the concentration step. Returning to the model step refills the start values from
    ''' the item.
    ''' </summary>
    Private Sub _backButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _backButton.Click, _back2Button.Click
        Try
            Me._kineticsTabPage.SuspendLayout()
            If Me._reversedKineticsItem.InConcStep Then
                'Do nothing
            ElseIf Me._reversedKineticsItem.InFitStep Then
                UpdateSavedParameterSets()
                Me._fitGroupBox.Visible = False

                'Labels
                Me._cutModelLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Bold)
                Me._fitLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Regular)

                Me._cutCollapsiblePanel.Location = Me._concentrationsGroupBox.Location
                Me._cutCollapsiblePanel.Top += 5
                Me._cutCollapsiblePanel.Visible = True

                Me.PopulateModelInput()

                Me._modelGroupBox.Location = Me._concentrationsGroupBox.Location
                Me._modelGroupBox.Left = Me._cutCollapsiblePanel.Left + Me._cutCollapsiblePanel.Width + 8
                Me._modelGroupBox.Visible = True

                'Model
                Me._modelGroupBox.Width = Me._kineticsTabPage.Width - Me._cutCollapsiblePanel.Width - 24

                Me._reversedKineticsItem.InFitStep = False
                Me._reversedKineticsItem.InConcStep = False

                Me._finalizeButton.Visible = False
            Else
                Me._cutCollapsiblePanel.Visible = False
                Me._modelGroupBox.Visible = False

                'Labels
                Me._cutModelLabel.Font = New System.Drawing.Font(Me._cutModelLabel.Font, FontStyle.Regular)
                Me._concentrationsLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Bold)

                Me._cutCollapsiblePanel.Visible = False
                Me._modelGroupBox.Visible = False

                Me._concentrationsGroupBox.Visible = True
                Me._concentrationsLabel.Font = New System.Drawing.Font(Me._concentrationsLabel.Font, FontStyle.Bold)
                ' Recomputed with the same rule as in Initialize, since the other steps reposition
                ' boxes over this area.
                Me._concentrationsGroupBox.Width = Me._kineticsTabPage.Width - 2 * Me._concentrationsGroupBox.Left

                AdjustListviewColumnWidths(Me._concentrationListView)

                ' The cursor is tied to the time box and drawn on the shared chart, so it is only
                ' shown while this page is on screen.
                If Me._kineticsTabPage.Visible Then
                    ShowConcentrationCursor()
                End If

                Me._reversedKineticsItem.InFitStep = False
                Me._reversedKineticsItem.InConcStep = True

                Me._finalizeButton.Visible = False
            End If
            Me._kineticsTabPage.ResumeLayout()
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' On every repaint, the chart cursors are set for the current step: the concentration cursor
    ''' in the concentration step, the cut cursors while the cut panel is open, otherwise none. The
    ''' selection handler then reruns, so the time marker appears or is removed to match.
    ''' </summary>
    Private Sub _kineticsTabPage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles _kineticsTabPage.Paint
        Try
            If Me._concentrationsGroupBox.Visible Then
                Call ShowConcentrationCursor()
            ElseIf Not Me._cutCollapsiblePanel.isMinimized Then
                Call ShowCutCursors()
            Else
                Call HideCursors()
            End If
            Me._concentrationListView_SelectedIndexChanged(Me, New System.EventArgs)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Opening the cut panel shows the cut cursors and disables the model and fit settings.
    ''' Collapsing it reverses both.
    ''' </summary>
    Private Sub _cutCollapsiblePanel_OnMaximizing(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutCollapsiblePanel.OnMaximizing
        Try
            Call ShowCutCursors()
            Call EnableFitControls(False)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    Private Sub _cutCollapsiblePanel_OnMinimizing(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutCollapsiblePanel.OnMinimizing
        Try
            Call HideCursors()
            Call EnableFitControls(True)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Sorting is delegated to the shared sorter with the clicked column index.
    ''' </summary>
    Private Sub _resultListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _resultListView.ColumnClick
        Dim listViewSorter As ListViewColumnSorter
        Try
            Me._resultListView.BeginUpdate()
            listViewSorter = Me._listViewColumnSorter
            listViewSorter.SortListView(Me._resultListView, e.Column)
            Me._resultListView.EndUpdate()
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting a result row deselects all curves, then selects on the chart the curve named in
    ''' the row and the curve whose name is that text with " fitted" removed. A name without that
    ''' suffix resolves to the same curve both times.
    ''' </summary>
    Private Sub _resultListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _resultListView.SelectedIndexChanged
        Dim curveName As String
        Dim logCurve As Curve
        Try
            If Me._resultListView.SelectedItems.Count = 0 Then
                Exit Sub
            End If

            For Each logCurve In Me._reversedKineticsItem.Curves(False)
                logCurve.ZedGraphSelected = False
            Next

            curveName = Me._resultListView.SelectedItems(0).Text
            logCurve = Me._reversedKineticsItem.GetCurve(curveName)
            logCurve.ZedGraphSelected = True

            logCurve = Me._reversedKineticsItem.GetCurve(curveName.Replace(" fitted", ""))
            logCurve.ZedGraphSelected = True

            Me._reversedKineticsItem.IMainGUI.RefreshSelectionState()
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles between fitted curves and residuals. The button text names the view the next click
    ''' will show, and the y-axis zero line is on only in residual mode.
    ''' </summary>
    Private Sub _residualsButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _residualsButton.Click
        Try
            Me._reversedKineticsItem.ShowResiduals = Not Me._reversedKineticsItem.ShowResiduals
            Me._reversedKineticsItem.IMainGUI.PopulateOverviewGUI()

            If Me._reversedKineticsItem.ShowResiduals Then
                Me._residualsButton.Text = "Curves"
                Me._reversedKineticsItem.IMainGUI.GetChart.GraphPane.YAxis.MajorGrid.IsZeroLine = True
            Else
                Me._residualsButton.Text = "Residuals"
                Me._reversedKineticsItem.IMainGUI.GetChart.GraphPane.YAxis.MajorGrid.IsZeroLine = False
            End If
            Me._reversedKineticsItem.IMainGUI.GetChart.Refresh()
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the dialog with the item's curves, changes, axis unit and label. Its changes are
    ''' applied and the table rebuilt only on OK, and only when the evaluation is not finalized.
    ''' </summary>
    Private Sub _wizardButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _wizardButton.Click
        Dim dilutionForm As ReversedConcentrationForm

        Try
            dilutionForm = New ReversedConcentrationForm
            If dilutionForm.ShowDialog(Me._reversedKineticsItem.Curves(True), _
                                       Me._reversedKineticsItem.ConcentrationChanges, _
                                       Me._reversedKineticsItem.XAxisUnit, _
                                       Me._reversedKineticsItem.YAxisLabel, _
                                       Me._reversedKineticsItem.Finalized) = DialogResult.OK Then
                If Not Me._reversedKineticsItem.Finalized Then
                    Me._reversedKineticsItem.SetConcentrationChanges(dilutionForm.ConcentrationChanges)
                    Me.PopulateConcentrationTable(False)
                End If
            End If
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Hides the progress window once the check sum has finished.
    ''' </summary>
    Private Sub _iMapExport_CheckSumDone(ByVal sender As Object, ByVal e As System.EventArgs) Handles _iMapExport.CheckSumDone
        Me._progForm.Hide()
    End Sub

    ''' <summary>
    ''' Sets the progress only when the percentage changed, so repeated reports of the same value
    ''' cause no update.
    ''' </summary>
    Private Sub _iMapExport_CheckSumProgress(ByVal sender As Object, ByVal ProgressPercentage As Integer) Handles _iMapExport.CheckSumProgress
        If Not Me._progForm.Progress = ProgressPercentage Then
            Me._progForm.Progress = ProgressPercentage
        End If
    End Sub

    ''' <summary>
    ''' Loads the set named in the combo text into all six boxes, whatever the current model: rates
    ''' in scientific format, capacities in the plain one. The boxes' change handlers then discard
    ''' any existing results.
    ''' </summary>
    Private Sub _openButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _openButton.Click
        Dim valueset As KineticParameters.parameterStruct
        Try
            If Not Me._paramSets.GetSet(Me._savedParametersComboBox.Text, valueset) Then
                MessageBox.Show("The name parameter set is not found.", Me.ProductName, MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
                Exit Sub
            End If
            Me._kaTextBoxEx.Text = valueset.ka1.ToString(Global._preferences.NumberFormatScientific)
            Me._kdTextBoxEx.Text = valueset.kd1.ToString(Global._preferences.NumberFormatScientific)
            Me._bMaxTextBoxEx.Text = valueset.bMax1.ToString(Global._preferences.NumberFormat)
            Me._ka2TextBoxEx.Text = valueset.ka2.ToString(Global._preferences.NumberFormatScientific)
            Me._kd2TextBoxEx.Text = valueset.kd2.ToString(Global._preferences.NumberFormatScientific)
            Me._bMax2TextBoxEx.Text = valueset.bMax2.ToString(Global._preferences.NumberFormat)
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the current start values under the name typed in the combo. The name must be new, and
    ''' GetModelInput(True) must accept the visible boxes, which also writes them into the item. All
    ''' six boxes are then parsed, and a box that does not parse leaves its field at its initial
    ''' value. The set is saved and its name added to the combo.
    ''' </summary>
    Private Sub _storeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _storeButton.Click
        Dim paramValues As KineticParameters.parameterStruct
        Dim key As String
        Dim value As Double
        Try
            key = Me._savedParametersComboBox.Text

            If Me._paramSets.ValueDictionary.ContainsKey(key) Then
                MessageBox.Show("Name already exist, please rename the parameter set.", Me.ProductName, MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
                Exit Sub
            End If

            If Not Me.GetModelInput(True) Then
                Exit Sub
            End If

            If Global.StringToDouble(Me._kaTextBoxEx.Text, value) Then paramValues.ka1 = value
            If Global.StringToDouble(Me._kdTextBoxEx.Text, value) Then paramValues.kd1 = value
            If Global.StringToDouble(Me._bMaxTextBoxEx.Text, value) Then paramValues.bMax1 = value
            If Global.StringToDouble(Me._ka2TextBoxEx.Text, value) Then paramValues.ka2 = value
            If Global.StringToDouble(Me._kd2TextBoxEx.Text, value) Then paramValues.kd2 = value
            If Global.StringToDouble(Me._bMax2TextBoxEx.Text, value) Then paramValues.bMax2 = value

            Me._paramSets.ValueDictionary.Add(key, paramValues)
            Me._paramSets.Save()
            Me._savedParametersComboBox.Items.Add(key)

        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the named set from the store. Only when that succeeded and the name is in the list
    ''' is it removed from the combo, whose text is then cleared.
    ''' </summary>
    Private Sub _removeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _removeToolStripMenuItem.Click
        Try
            If Me._paramSets.Remove(Me._savedParametersComboBox.Text) Then
                Dim i As Integer = Me._savedParametersComboBox.Items.IndexOf(Me._savedParametersComboBox.Text)
                If i <> -1 Then
                    Me._savedParametersComboBox.Items.RemoveAt(i)
                    Me._savedParametersComboBox.Text = ""
                End If
            End If
        Catch exp As System.Exception
            Call Global.OnException(exp)
        End Try
    End Sub
End Class
