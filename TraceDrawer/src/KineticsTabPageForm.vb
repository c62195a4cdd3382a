Imports TFitModel = TraceDrawer.Kinetics.KineticFitModel
Imports System.IO
Imports InteractionMapExport
Imports System.Xml
Imports System.Configuration

''' <summary>
''' Window that runs one kinetic evaluation. It works in two steps. In the first step the user
''' builds a table of concentration changes, with one row per time and one column per visible curve.
''' In the second step the user cuts spikes, fits a model and reads the results. The form reads and
''' writes its state through _kineticsItem and reaches the chart and selection through its IMainGUI.
''' </summary>
Public Class KineticsTabPageForm

#Region "Private constants and variables"

    ''' <summary>
    ''' Undo labels passed to IMainGUI.AddUndo before cutting spikes or adding concentration
    ''' changes; RemoveLastAddUndoPoint drops the label again when nothing changed.
    ''' </summary>
    Private Const _UNDO_CUT_SPIKES As String = "Kinetics: Cut spikes"
    Private Const _UNDO_ADD_CONC As String = "Kinetics: Add concentration change"

    'Constants
    Private Const _CURVE_START As String = "Curve start"
    ''' <summary>
    ''' Key looked up in the application settings for the recipient of the Interaction Map email; a
    ''' missing key only produces a message, and the mail is still offered without a recipient.
    ''' </summary>
    Private Const _CONFIG_IM_MAIL_ADDRESS As String = "imMail"

    'Primary variables
    Private _curveIntervalName As String 'The name of the curve data interval
    ''' <summary>
    ''' Set once by the public constructor before Initialize runs; almost every method reads it, and
    ''' Dispose uses it to unhook the IMainGUI events, so it must never be Nothing after
    ''' construction.
    ''' </summary>
    Private _kineticsItem As Kinetics    'The Kinetics object corresponding with the tab page
    ''' <summary>
    ''' True only while Initialize runs, so that handlers fired by setting controls (model combo,
    ''' show-errors check box) do not change the model, its arguments or the dirty flag.
    ''' </summary>
    Private _initializing As Boolean     'True if Initializing GUI

    'NonPrimary variables
    Private _listViewColumnSorter As ListViewColumnSorter
    ''' <summary>
    ''' Chart box created on first use and reused afterwards; it is added to or removed from the
    ''' GraphObjList whenever the concentration row selection changes, and a single instance keeps
    ''' the chart from collecting duplicate markers.
    ''' </summary>
    Private _timeMarker As ZedGraph.BoxObj

#End Region

#Region "Constructors, destructors and initializing"

    ''' <summary>
    ''' The tab page size comes from the caller before Initialize, because the step layout in
    ''' _nextButton_Click and _backButton_Click computes group widths from _kineticsTabPage.Width.
    ''' </summary>
    Public Sub New(ByVal kineticsItem As Kinetics, ByVal tabPageSize As Size)
        Me.New()
        _kineticsItem = kineticsItem
        _kineticsTabPage.Size = tabPageSize
        Initialize()
    End Sub
    ''' <summary>
    ''' Only builds the controls; the public constructor chains here first so that every control
    ''' exists before _kineticsItem is assigned and Initialize runs.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The order matters. The step layout runs first, then the columns are built before they are
    ''' filled, because PopulateConcentrationTable finds a curve's column by header text. The model
    ''' combo is filled while _initializing is still True, so the SelectedIndexChanged it raises
    ''' only updates the description label.
    ''' </summary>
    Private Sub Initialize()
        _initializing = True

        ' The export button's visibility and enabled state both follow _allowIMExport, so a build
        ' without export shows no button at all.
        _saveIMDataButton.Visible = _allowIMExport
        _saveIMDataButton.Enabled = _allowIMExport

        ' Selection state is refreshed before the buttons below ask GetSelectedCurves, so their
        ' enabled state matches what the chart shows.
        _kineticsItem.IMainGUI.RefreshSelectionState()
        ' Selection and visibility handlers are removed again in Dispose; the run-selection
        ' handler is added here as well.
        AddHandler _kineticsItem.IMainGUI.CurveSelectionChanged, AddressOf OnCurveSelectionChanged
        AddHandler _kineticsItem.IMainGUI.CurveVisibilityChanged, AddressOf OnCurveVisibilityChanged
        AddHandler _kineticsItem.IMainGUI.RunSelectionChanged, AddressOf OnRunSelectionChanged

        'Decide if _addConcButton and _cutDataButton should be disabled
        _addConcButton.Enabled = (_kineticsItem.IMainGUI.GetSelectedCurves().Count > 0)
        ' Adding a change and cutting spikes both act on the selected curves, so with no selection
        ' these buttons stay disabled until OnCurveSelectionChanged enables them.
        _cutDataButton.Enabled = (_kineticsItem.IMainGUI.GetSelectedCurves().Count > 0)

        'Initialize a sorter for the listview
        _listViewColumnSorter = New ListViewColumnSorter()

        ' The step handlers are called directly to lay out the page. An evaluation that already
        ' has results, or was left in the fit step, reopens on the fit step; any other evaluation
        ' opens on the concentrations step.
        If _kineticsItem.HasResults OrElse _kineticsItem.InFitStep Then
            _nextButton_Click(Me, New EventArgs())
        Else
            _backButton_Click(Me, New EventArgs())
        End If

        'Hide the cut spikes sub dialog
        _cutCollapsiblePanel.isMinimized = True
        'Initialize the concentration changes add table
        InitializeConcentrationTable()
        'Add the concentration changes that exist til the table and make sure the concentration list is up to date.
        PopulateConcentrationTable(False)
        ' The first row is usually the "Curve start" row, whose text is not numeric, so the parse
        ' below then fails. The time box then falls back to the smallest curve X value, for
        ' example 0 for curves starting at 0.
        If _concentrationListView.Items.Count > 0 Then
            _timeTextBox.Text = _concentrationListView.Items(0).Text
        End If
        Dim value As Double = 0
        If Not StringToDouble(_timeTextBox.Text, value) Then
            _timeTextBox.Text = _kineticsItem.GetMinCurveXValue(False).ToString(_preferences.NumberFormat)
        End If
        ' The stored model is selected without clearing FitArguments, because
        ' _modelComboBox_SelectedIndexChanged returns early while _initializing is True.
        PopulateModelCombo(_kineticsItem.FitModel)

        ' Setting Checked here fires _showErrorCheckBox_CheckedChanged, which ignores it because
        ' _initializing is still True.
        _showErrorCheckBox.Checked = _kineticsItem.ShowErrors

        'Update the result field
        UpdateResults()

        'Make the evaluation GUI read-only if finalized
        If (_kineticsItem.Finalized) Then
            ' FinalizeGUI runs after UpdateResults, because UpdateResults would re-enable
            ' _finalizeButton when results exist.
            FinalizeGUI()
        End If
        ' From here on, control changes count as user edits: they mark the item dirty and can
        ' reset fit arguments.
        _initializing = False
    End Sub

    ''' <summary>
    ''' Enum.GetNames returns the names ordered by their underlying values, so the combo lists the
    ''' models in that order. SelectedIndex becomes the position of the matching name, or -1 (no
    ''' selection) if selectedModel's name is not among them.
    ''' </summary>
    Private Sub PopulateModelCombo(ByVal selectedModel As TFitModel)
        Dim count As Integer = 0
        Dim selectedIndex As Integer = -1

        _modelComboBox.Items.Clear()
        count = 0
        Dim item As String
        For Each item In [Enum].GetNames(GetType(TFitModel))
            _modelComboBox.Items.Add(item)
            If selectedModel.ToString().Equals(item) Then
                selectedIndex = count
            End If
            count += 1
        Next

        _modelComboBox.SelectedIndex = selectedIndex
    End Sub
#End Region

#Region "GUI control methods"

    ''' <summary>
    ''' Rebuilds the table rows from scratch. Row text shows time in the current X unit, while Tag
    ''' keeps the raw TimePoint. The first change of every curve goes into one shared "Curve start"
    ''' row, whatever its actual time, and later changes are merged into existing rows by exact Tag
    ''' equality. With selectNew, the row whose formatted time equals the time box is selected.
    ''' </summary>
    Private Sub PopulateConcentrationTable(ByVal selectNew As Boolean)
        'Add the current concentration changes to the concentration table
        Dim item As New ListViewItem()
        Dim listength As Integer
        Dim curve As Curve
        Dim index As Integer
        Dim first As Boolean
        Dim timeValue As Double
        Dim lastAdded As ListViewItem = Nothing

        _concentrationListView.BeginUpdate()
        _concentrationListView.Items.Clear()

        ' Columns must already match these curves, as built by InitializeConcentrationTable;
        ' otherwise columnIndex keeps its previous value and the value lands in the wrong column.
        For Each curve In _kineticsItem.VisibleCurves(True)
            Dim ccList As ArrayList = _kineticsItem.ConcentrationChanges(curve.Name)
            ' One slot per column, so every new row gets a subitem for each curve column. A later
            ' curve can then write its cell into a row created by an earlier curve.
            Dim concList(_concentrationListView.Columns.Count - 1) As String
            first = True

            For Each concChange As ConcentrationChange In ccList
                ' Displayed time divides the stored time by the unit scale. For example, a
                ' TimePoint of 120 with a scale value of 60 shows as 2, but the Tag below keeps
                ' 120 so lookups stay unit independent.
                Dim time As Double = concChange.TimePoint / Run.GetXUnitScaleValue(_kineticsItem.XAxisUnit)
                Dim conc As Double = concChange.Concentration

                ' Each curve's first change is matched by the row text "Curve start", not by time,
                ' because the curves may start at different X values.
                If first Then 'Because we might have an extra concentration change at a lower time
                    index = GetConcListIndex(_CURVE_START)
                Else
                    index = GetConcListIndex(concChange.TimePoint)
                End If

                'Get the column index of the current curve.
                Dim column As System.Windows.Forms.ColumnHeader
                Dim columnIndex As Integer
                For Each column In _concentrationListView.Columns
                    If column.Text.Equals(curve.Name) Then
                        columnIndex = column.Index
                        Exit For
                    End If
                Next
                'If time point allready is present in listview just update concentration
                'Else add a new time point.
                If index <> -1 Then
                    ' The row already exists, for this time or for curve start, so only this
                    ' curve's cell is overwritten.
                    _concentrationListView.Items(index).SubItems(columnIndex).Text = conc.ToString(_preferences.NumberFormatScientific)
                Else

                    For Each column In _concentrationListView.Columns
                        If column.Index = 0 Then
                            If first Then
                                concList(0) = _CURVE_START
                                timeValue = Double.MinValue
                            Else
                                concList(0) = time.ToString(_preferences.NumberFormat)
                                timeValue = concChange.TimePoint
                            End If
                        End If
                        If column.Text.Equals(curve.Name) Then
                            concList(column.Index) = conc.ToString(_preferences.NumberFormatScientific)
                            Exit For
                        End If
                    Next
                    item = New ListViewItem(concList)
                    ' Tag holds Double.MinValue for the curve start row and the raw TimePoint
                    ' otherwise. GetConcListIndex(Double), UpdateTimeConcValue and the marker code
                    ' all read it as a Double.
                    item.Tag = timeValue

                    _concentrationListView.Items.Add(item)

                    ' Compares formatted strings, so a change added at the time typed in
                    ' _timeTextBox is recognised even though that box is in display units.
                    If time.ToString(_preferences.NumberFormat) = _timeTextBox.Text Then
                        lastAdded = item
                    End If
                End If

                first = False
                listength = _concentrationListView.Items.Count

            Next concChange
        Next curve

        'Sort the listview
        Dim _listViewColumnSorter As New ListViewColumnSorter()
        ' A local sorter is used once and then detached. Sorting is set to None so that the Insert
        ' of the curve start row below is not re-sorted, since InitializeComponent sets Sorting to
        ' Ascending.
        _listViewColumnSorter.SortColumn = 0
        _listViewColumnSorter.SortOrder = System.Windows.Forms.SortOrder.Ascending
        _concentrationListView.ListViewItemSorter = _listViewColumnSorter
        _concentrationListView.Sort()
        _concentrationListView.ListViewItemSorter = Nothing
        _concentrationListView.Sorting = SortOrder.None

        ' Whatever position the sort gives the "Curve start" row, it is moved to the top. With a
        ' single row there is nothing to move.
        If _concentrationListView.Items.Count > 1 Then
            For Each item In _concentrationListView.Items
                If item.Text = _CURVE_START Then
                    _concentrationListView.Items.Remove(item)
                    _concentrationListView.Items.Insert(0, item)
                    Exit For
                End If
            Next
        End If
        AdjustListviewColumnWidths(_concentrationListView)

        ' Only the add-change path passes True, so a freshly added time point becomes the selected
        ' row and the chart marker follows it.
        If selectNew AndAlso Not lastAdded Is Nothing Then
            _concentrationListView.SelectedItems.Clear()
            lastAdded.Selected = True
        End If

        _concentrationListView.EndUpdate()
    End Sub
    ''' <summary>
    ''' Width -2 auto-sizes each column to its contents and header, but on the last column it
    ''' stretches to fill the view. A throwaway last column takes that stretch so the real columns
    ''' keep their natural widths.
    ''' </summary>
    Private Sub AdjustListviewColumnWidths(ByVal listview As ListView)
        'Add a place holder column
        Dim placeHolder As ColumnHeader = New ColumnHeader()
        placeHolder.Text = "..."
        listview.Columns.Add(placeHolder)

        'Set the column widths
        Dim index As Integer
        For index = 0 To listview.Columns.Count - 1
            listview.Columns(index).Width = -2
        Next

        'Remove the placeholder
        listview.Columns.Remove(placeHolder)
    End Sub
    ''' <summary>
    ''' Looks up a row by its visible text; used only for the "Curve start" row, which has no usable
    ''' time in its Tag.
    ''' </summary>
    Private Function GetConcListIndex(ByVal timePoint As String) As Integer
        Dim item As ListViewItem
        For Each item In _concentrationListView.Items
            If item.Text.Equals(timePoint) Then
                Return item.Index
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Exact Double equality on the Tag, which holds the stored TimePoint unchanged. Comparing
    ''' against a rescaled or parsed time would not match.
    ''' </summary>
    Private Function GetConcListIndex(ByVal timePoint As Double) As Integer
        Dim item As ListViewItem
        For Each item In _concentrationListView.Items
            If CType(item.Tag, Double) = timePoint Then
                Return item.Index
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Column 0 is "Time", and each further column's header text is the curve name.
    ''' UpdateTimeConcValue, RemoveTimeConcValue and the delete menu read the curve name back from
    ''' the header, so headers must stay equal to curve names.
    ''' </summary>
    Private Sub InitializeConcentrationTable()
        'Clear the table
        _concentrationListView.Columns.Clear()
        _concentrationListView.Columns.Add("Time", -2, HorizontalAlignment.Right)

        'Add a column for each curve
        Dim curve As Curve
        For Each curve In _kineticsItem.VisibleCurves(True)
            _concentrationListView.Columns.Add(curve.Name, -2, HorizontalAlignment.Right)
        Next
    End Sub

    ''' <summary>
    ''' With results, FitResults maps a curve name to an ArrayList of Result items. Headers are
    ''' built only from the first entry, so every entry is assumed to list its results in the same
    ''' order. Each row is the name followed by one cell per result; when errors are shown a cell
    ''' reads "&lt;value&gt; (±&lt;error&gt;)", and the error part is always in scientific format.
    ''' </summary>
    Friend Sub UpdateResults()
        Dim first As Boolean = True
        Dim item As DictionaryEntry
        _resultListView.BeginUpdate()
        ClearResultsListview()
        'If fit is performed list the fit results, else list either result from Rmax calculations or
        'relative affinities. (No error measures for these two and handled different)
        If _kineticsItem.HasResults Then
            'The fit results should be present in the fit results listview
            _resultListView.Clear()
            _resultListView.Columns.Add("Curve name", -2, HorizontalAlignment.Left)

            'Add the fit parameters
            Dim resultitem As Result
            For Each item In _kineticsItem.FitResults
                'Add the curvename/label to listviewitem
                Dim resultList As ArrayList = item.Value
                ' VB array bounds are inclusive, so a list of 3 results gives 4 slots: index 0 for
                ' the curve name and 1 to 3 for the values.
                Dim curveResult(resultList.Count) As String
                curveResult(0) = CType(item.Key, String)
                Dim counter As Integer = 1
                For Each resultitem In resultList
                    If first Then
                        Dim columnHeader As String
                        ' Kinetics.UseScientificNotation decides per result name whether the value
                        ' uses NumberFormatScientific or NumberFormat. The header gains " (unit)"
                        ' only when the result has a unit.
                        If Kinetics.UseScientificNotation(resultitem.Name) Then
                            If resultitem.HasUnit Then
                                columnHeader = String.Format("{0} ({1})", resultitem.Name, resultitem.Unit)
                            Else
                                columnHeader = resultitem.Name
                            End If
                            Dim resultValue As String = resultitem.Value.ToString(_preferences.NumberFormatScientific)
                            If (_kineticsItem.ShowErrors) AndAlso resultitem.HasErrorMeasure Then
                                resultValue = String.Format("{0} (±{1})", resultValue, resultitem.ErrorMeasure.ToString(_preferences.NumberFormatScientific))
                            End If
                            'Add the listview column header
                            _resultListView.Columns.Add(columnHeader, -2, HorizontalAlignment.Right)

                            'Add the listviewsubitem
                            curveResult(counter) = resultValue
                            counter += 1
                        Else
                            If resultitem.HasUnit Then
                                columnHeader = String.Format("{0} ({1})", resultitem.Name, resultitem.Unit)
                            Else
                                columnHeader = resultitem.Name
                            End If
                            Dim resultValue As String = resultitem.Value.ToString(_preferences.NumberFormat)

                            If (_kineticsItem.ShowErrors) AndAlso resultitem.HasErrorMeasure Then
                                resultValue = String.Format("{0} (±{1})", resultValue, resultitem.ErrorMeasure.ToString(_preferences.NumberFormatScientific))
                            End If

                            'Add the listview column header
                            _resultListView.Columns.Add(columnHeader, -2, HorizontalAlignment.Right)

                            'Add the listviewsubitem
                            curveResult(counter) = resultValue
                            counter += 1
                        End If
                    Else
                        If Kinetics.UseScientificNotation(resultitem.Name) Then
                            Dim resultValue As String = resultitem.Value.ToString(_preferences.NumberFormatScientific)
                            If (_kineticsItem.ShowErrors) AndAlso resultitem.HasErrorMeasure Then
                                resultValue = String.Format("{0} (±{1})", resultValue, resultitem.ErrorMeasure.ToString(_preferences.NumberFormatScientific))
                            End If
                            'Add the listviewsubitem
                            curveResult(counter) = resultValue
                            counter += 1
                        Else
                            Dim resultValue As String = resultitem.Value.ToString(_preferences.NumberFormat)
                            If (_kineticsItem.ShowErrors) AndAlso resultitem.HasErrorMeasure Then
                                resultValue = String.Format("{0} (±{1})", resultValue, resultitem.ErrorMeasure.ToString(_preferences.NumberFormatScientific))
                            End If
                            'Add the listviewsubitem
                            curveResult(counter) = resultValue
                            counter += 1
                        End If
                    End If
                Next
                'Add the listviewitem
                _resultListView.Items.Add(New ListViewItem(curveResult))
                first = False
            Next
            AdjustListviewColumnWidths(_resultListView)
            ' Finalizing is possible only when results exist and the evaluation is not yet
            ' finalized. Without results, both finalize and residuals are switched off below.
            _finalizeButton.Enabled = Not _kineticsItem.Finalized
            _residualsButton.Enabled = True
        Else
            _finalizeButton.Enabled = False
            _residualsButton.Enabled = False
        End If
        _resultListView.EndUpdate()
    End Sub

    Friend Sub UpdateConcentrationTable()
        PopulateConcentrationTable(False)
    End Sub

#End Region

#Region "Kinetic Control method"

    'Method to enable/disable Rmax/Ra/Fit evaluation.
    Private Sub EnableGUI(ByVal enable As Boolean)
        ' Disabling the whole form with a wait cursor blocks re-entry while a concentration change
        ' is being added; callers re-enable in a Finally block.
        If enable Then
            Me.Enabled = True
            Me.Cursor = Cursors.Default
        Else
            Me.Enabled = False
            Me.Cursor = Cursors.WaitCursor
        End If
    End Sub
    'Method to enable/disable fit controls when cut spikes visible/invisible
    Private Sub EnableFitControls(ByVal enable As Boolean)
        ' The settings button follows enable even when finalized; the model, clear, fit and
        ' residual controls are forced off for a finalized evaluation.
        _fitArgumentsButton.Enabled = enable
        If (_kineticsItem.Finalized) Then enable = False
        _modelComboBox.Enabled = enable
        _clearButton.Enabled = enable
        _fitButton.Enabled = enable
        _residualsButton.Enabled = enable AndAlso _kineticsItem.HasResults
    End Sub
    ''' <summary>
    ''' Every edit that changes the input data or the fit settings goes through here. It removes the
    ''' fit results, disables finalize and residuals, marks the item dirty (except during
    ''' Initialize) and redraws the overview.
    ''' </summary>
    Private Sub ClearFittedDataAndUpdateGUI()
        ClearResultsListview()

        'Clear the fitted data
        _kineticsItem.ClearFittedResults()

        'Update menucontrols
        _finalizeButton.Enabled = False
        _residualsButton.Enabled = False

        'The changes was due to other causes, set data as dirty
        If Not _initializing Then
            _kineticsItem.IsDirty = True
        End If

        'Update the overview GUI
        _kineticsItem.IMainGUI.PopulateOverviewGUI()
    End Sub
    ''' <summary>
    ''' Restores the placeholder two-column layout shown when there are no results; UpdateResults
    ''' replaces it when results exist.
    ''' </summary>
    Private Sub ClearResultsListview()
        _resultListView.Clear()
        _resultListView.Columns.Add("Curve name", 60, HorizontalAlignment.Left)
        _resultListView.Columns.Add("Result", 60, HorizontalAlignment.Right)

        AdjustListviewColumnWidths(_resultListView)
    End Sub

    ''' <summary>
    ''' Curve name comes from the column header. The "Curve start" row maps to that curve's own
    ''' XMin, because its Tag is Double.MinValue, not a real time; other rows use the raw TimePoint
    ''' in the Tag.
    ''' </summary>
    Private Sub UpdateTimeConcValue(ByVal row As Integer, ByVal column As Integer, ByVal value As Double)
        Dim curveName As String = _concentrationListView.Columns(column).Text
        Dim timePoint As Double
        If _concentrationListView.Items(row).Text.Equals(_CURVE_START) Then
            timePoint = _kineticsItem.GetCurve(curveName).XMin
        Else
            timePoint = CType(_concentrationListView.Items(row).Tag, Double) 'Time unit independent time point
        End If
        _kineticsItem.ConcentrationChangeUpdate(curveName, timePoint, value, True)
    End Sub
    ''' <summary>
    ''' Same row-to-time mapping as UpdateTimeConcValue. ConcentrationChangeRemove returns False
    ''' when it refuses, and this happens for the curve start concentration, which the user is told
    ''' about.
    ''' </summary>
    Private Sub RemoveTimeConcValue(ByVal row As Integer, ByVal column As Integer)
        Dim curveName As String = _concentrationListView.Columns(column).Text
        Dim timePoint As Double
        If _concentrationListView.Items(row).Text.Equals(_CURVE_START) Then
            timePoint = _kineticsItem.GetCurve(curveName).XMin
        Else
            timePoint = CType(_concentrationListView.Items(row).Tag, Double) 'Time unit independent timepoint
        End If
        If Not _kineticsItem.ConcentrationChangeRemove(curveName, timePoint) Then
            MsgBox("It is not allowed to remove the curve start concentration.", MsgBoxStyle.Information, "TraceDrawer")
        End If
    End Sub

    ''' <summary>
    ''' Turns both chart cursors off; used when neither the concentrations step nor an expanded cut
    ''' panel needs them.
    ''' </summary>
    Private Sub HideCursors()
        _kineticsItem.IMainGUI.ShowChartCursors(False, 0.0, "", Nothing, False, 0.0, "", Nothing, True)
    End Sub
    Private Sub ShowCutCursors()
        Try
            Dim defaultCursor As Boolean
            Dim start As Double
            Dim [end] As Double

            ' Both boxes must parse with the current culture. If either fails, the cursors are
            ' placed at 0 and 10 and defaultCursor is True.
            If _
            Double.TryParse(_cutStartTextBox.Text, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.CurrentInfo, start) AndAlso _
            Double.TryParse(_cutEndTextBox.Text, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.CurrentInfo, [end]) _
            Then
                defaultCursor = False
            Else
                start = 0.0
                [end] = 10.0
                defaultCursor = True
            End If

            _kineticsItem.IMainGUI.ShowChartCursors(True, start, "Cut start", _cutStartTextBox, True, [end], "Cut end", _cutEndTextBox, defaultCursor)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' An unparsable time box places the single concentration cursor at 0.
    ''' </summary>
    Private Sub ShowConcentrationCursor()
        Dim timeValue As Double
        If Not Double.TryParse(_timeTextBox.Text, Globalization.NumberStyles.Any, Globalization.NumberFormatInfo.CurrentInfo, timeValue) Then
            timeValue = 0.0
        End If
        _kineticsItem.IMainGUI.ShowChartCursors(True, timeValue, "Concentration change", _timeTextBox, False, 0.0, "", Nothing, False)
    End Sub

    ''' <summary>
    ''' Validation depends on _kineticsItem.FitModel, which _fitButton_Click sets from the combo
    ''' just before calling. All problems are collected, one message lists the affected curves, and
    ''' False stops the fit.
    ''' </summary>
    Private Function CheckConcentrationChanges(ByVal fitModel As Kinetics.KineticFitModel) As Boolean
        Dim curve As Curve
        Dim concChange As ConcentrationChange, concList As ArrayList
        Dim badCurveNames As String = ""
        Dim badCurveNamesNonZero As String = ""
        Dim badCurveNamesSequence As String = ""
        Dim badInput As Boolean, badNonZero As Boolean, badSequence As Boolean
        Dim disabled As Boolean
        Dim index As Integer
        Dim errorString As String = ""

        ' Dissociation fit: any non-zero concentration anywhere in a visible curve fails, and each
        ' bad curve is listed once because of Exit For.
        Select Case _kineticsItem.FitModel
            Case TFitModel.DissociationRate
                For Each curve In _kineticsItem.VisibleCurves(True)
                    For Each concChange In CType(_kineticsItem.ConcentrationChanges(curve.Name), ArrayList)
                        If concChange.Concentration <> 0.0 Then
                            badNonZero = True
                            badCurveNames += Chr(10) + curve.Name
                            Exit For
                        End If
                    Next
                Next curve

                If badNonZero Then
                    MsgBox("Non-zero concentrations are not allowed during dissociation fit:" + badCurveNames, MsgBoxStyle.Information, "TraceDrawer")
                    Return False
                End If
            Case Else
                For Each curve In _kineticsItem.VisibleCurves(True)
                    concList = _kineticsItem.ConcentrationChanges(curve.Name)

                    'Check that the concentration is zero before start of association
                    If CType(concList.Item(0), ConcentrationChange).Concentration <> 0.0 Then
                        badNonZero = True
                        badCurveNames += Chr(10) + curve.Name
                    End If

                    ' Example lists of times and concentrations: [0, 1e-8, 0] passes. [0, 1e-8, 0,
                    ' 2e-8, 0] fails the sequence rule, because the zero at index 2 sits between
                    ' two association phases. A curve with more than two entries that are all zero
                    ' counts as disabled and passes. Two entries [0, 0], or a single entry, fail
                    ' the rule that at least one non-zero concentration is needed.
                    If concList.Count > 2 Then
                        disabled = True
                        For index = 0 To concList.Count - 1
                            concChange = CType(concList(index), ConcentrationChange)
                            If concChange.Concentration <> 0.0 Then
                                disabled = False
                                Exit For
                            End If
                        Next

                        If Not disabled Then
                            For index = 1 To concList.Count - 2
                                concChange = CType(concList(index), ConcentrationChange)
                                ' The first and last entries are not checked, since a zero
                                ' baseline at the start and a zero dissociation phase at the end
                                ' are allowed. IndexOf keeps a curve from being listed twice.
                                If concChange.Concentration = 0.0 AndAlso badCurveNamesSequence.IndexOf(curve.Name) = -1 Then
                                    badSequence = True
                                    badCurveNamesSequence += Chr(10) + curve.Name
                                End If
                            Next
                        End If
                    ElseIf concList.Count = 2 Then
                        ' With exactly two entries, the second must be the association
                        ' concentration and so must be non-zero.
                        concChange = CType(concList.Item(1), ConcentrationChange)
                        If concChange.Concentration = 0.0 Then
                            badInput = True
                            badCurveNamesNonZero += Chr(10) + curve.Name
                        End If
                    Else
                        badInput = True
                        badCurveNamesNonZero += Chr(10) + curve.Name
                    End If
                Next curve
                If badNonZero Then
                    errorString = "All curves must start with a baseline using zero concentration:" + badCurveNames
                End If
                If badInput Then
                    errorString += vbLf + vbLf + "At least one non-zero concentration must be defined:" + badCurveNamesNonZero
                End If
                If badSequence Then
                    errorString += vbLf + vbLf + "Zero concentration is not allowed between association phases:" + badCurveNamesSequence
                End If

                If badNonZero OrElse badSequence OrElse badInput Then
                    MsgBox(errorString, MsgBoxStyle.Information, "TraceDrawer")
                    Return False
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Locks every input that could change the data or the fit. Settings, residuals, show errors
    ''' and export are not touched here.
    ''' </summary>
    Private Sub FinalizeGUI()
        _timeTextBox.Enabled = False
        _concentrationTextBox.Enabled = False
        _concentrationListView.Editable = False
        _addConcButton.Enabled = False
        _cutStartTextBox.Enabled = False
        _cutEndTextBox.Enabled = False
        _cutDataButton.Enabled = False
        _modelComboBox.Enabled = False
        _fitButton.Enabled = False
        _clearButton.Enabled = False
        _finalizeButton.Enabled = False
    End Sub

#End Region

#Region "GUI object eventhandlers and methods"

    'Concentration List methods, delegates the work to a concentration object.
    Private Sub _concentrationListView_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _concentrationListView.OnSubItemEndEditing
        ' Column 0 is never edited, because the click handler refuses it. For a curve column, an
        ' empty text removes the change at that row's time and a number updates it. Cancelling
        ' keeps the old cell text: after a removal, and on bad input, where the editor keeps
        ' focus. The fit is cleared afterwards in every case.
        Try
            Dim value As Double
            If (e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text)) Then Exit Sub 'The text is the same do nothing
            If e.SubItemIndex > 0 Then
                If e.DisplayText.Length < 1 Then
                    RemoveTimeConcValue(e.Item.Index, e.SubItemIndex)
                    e.Cancel = True
                ElseIf StringToDouble(e.DisplayText, value) Then
                    UpdateTimeConcValue(e.Item.Index, e.SubItemIndex, value)
                    ' The cell is reformatted in scientific notation so it matches the text
                    ' PopulateConcentrationTable writes.
                    e.DisplayText = value.ToString(_preferences.NumberFormatScientific)
                Else
                    MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                    _concentrationListViewEditTextBox.Focus()
                    e.Cancel = True
                End If
            End If
            ClearFittedDataAndUpdateGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _concentrationListView_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _concentrationListView.OnSubItemClicked
        Try
            'Make sure the time value is never editable as it directly controls the time point for the concentration changes.
            If e.SubItemIndex = 0 Then Exit Sub

            _concentrationListView.StartEditing(_concentrationListViewEditTextBox, e.Item, e.SubItemIndex)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Arrow keys and Tab move the cell editor around the grid, skipping the time column, so column
    ''' 1 is the first editable cell. The edit is only left when EndEditing(True) accepts the value.
    ''' New row selection is reset only when the row changes.
    ''' </summary>
    Private Sub _concentrationListViewEditTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _concentrationListViewEditTextBox.KeyDown
        Dim item As ListViewItem
        Dim subItemIndex, selStart, itemCount, subCount As Integer
        Dim useKey As Boolean = True
        Dim d As Double, newItem As ListViewItem = Nothing
        Dim newSub As Integer
        Dim foundValue As Boolean = False

        Try
            item = _concentrationListView.LastEditedItem
            subItemIndex = _concentrationListView.LastEditedSubItem
            itemCount = _concentrationListView.Items.Count
            subCount = item.SubItems.Count
            selStart = _concentrationListViewEditTextBox.SelectionStart
            Select Case e.KeyCode
                ' Tab moves right, then to column 1 of the next row. On the last cell it stays put
                ' without wrapping.
                Case Keys.Tab
                    If (_concentrationListView.EndEditing(True)) Then
                        If subItemIndex < subCount - 1 Then
                            newItem = item
                            newSub = subItemIndex + 1
                            foundValue = True
                        ElseIf item.Index + 1 < itemCount Then
                            newItem = _concentrationListView.Items(item.Index + 1)
                            newSub = 1
                            foundValue = True
                        End If
                    End If
                ' Right only leaves the cell when the caret is at the end of the text. After the
                ' last cell it wraps to column 1 of the first row.
                Case Keys.Right
                    If _concentrationListViewEditTextBox.Text.Length > selStart Then
                        useKey = False
                    ElseIf _concentrationListView.EndEditing(True) Then
                        If subItemIndex < subCount - 1 Then
                            newItem = item
                            newSub = subItemIndex + 1
                            foundValue = True
                        ElseIf item.Index + 1 < itemCount Then
                            newItem = _concentrationListView.Items(item.Index + 1)
                            newSub = 1
                            foundValue = True
                        Else
                            newItem = _concentrationListView.Items(0)
                            newSub = 1
                            foundValue = True
                        End If
                    End If
                ' Left only leaves the cell when the caret is at position 0. From column 1 of the
                ' first row it wraps to the last column of the last row.
                Case Keys.Left
                    If selStart <> 0 Then
                        useKey = False
                    ElseIf _concentrationListView.EndEditing(True) Then
                        If subItemIndex > 1 Then
                            newItem = item
                            newSub = subItemIndex - 1
                            foundValue = True
                        ElseIf item.Index > 0 Then
                            newItem = _concentrationListView.Items(item.Index - 1)
                            newSub = subCount - 1
                            foundValue = True
                        Else
                            newItem = _concentrationListView.Items(itemCount - 1)
                            newSub = subCount - 1
                            foundValue = True
                        End If
                    End If
                ' Up keeps the same column. On the first row the edit ends and focus returns to
                ' the list.
                Case Keys.Up
                    If (_concentrationListView.EndEditing(True)) Then
                        If item.Index > 0 Then
                            newItem = _concentrationListView.Items(item.Index - 1)
                            newSub = subItemIndex
                            foundValue = True
                        Else
                            _concentrationListView.Focus()
                        End If
                    End If
                ' Enter and Down move to the same column of the next row. On the last row the edit
                ' ends and focus returns to the list.
                Case Keys.Return, Keys.Down
                    If (_concentrationListView.EndEditing(True)) Then
                        If item.Index < itemCount - 1 Then
                            newItem = _concentrationListView.Items(item.Index + 1)
                            newSub = subItemIndex
                            foundValue = True
                        Else
                            _concentrationListView.Focus()
                        End If
                    End If
                Case Else
                    useKey = False
            End Select
            ' Keys that moved or closed the editor are consumed. Other keys, including arrows used
            ' inside the text, reach the text box as normal.
            e.Handled = useKey
            If Not foundValue Then Exit Sub
            If Not item.Index = newItem.Index Then
                _concentrationListView.BeginUpdate()
                _concentrationListView.SelectedItems.Clear()
                _concentrationListView.Items(newItem.Index).Selected = True
                _concentrationListView.Select()
                _concentrationListView.EndUpdate()
            End If
            _concentrationListView.StartEditing(_concentrationListViewEditTextBox, newItem, newSub)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _concentrationListViewEditTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListViewEditTextBox.TextChanged
        Try
            CheckNumericInput(_concentrationListViewEditTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Shows which curves change concentration at the selected row's time. Those curves are
    ''' selected in the chart, and a thin full-height box is drawn at that time. With no selection,
    ''' or outside the concentrations step, an existing marker is removed instead.
    ''' </summary>
    Private Sub _concentrationListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListView.SelectedIndexChanged
        Try
            Dim concList As ArrayList, item As DictionaryEntry, chart As ZedGraph.ZedGraphControl
            Dim curve As Curve, curveName As String
            Dim timeValue As Double
            Dim curves As New ArrayList()
            Dim isFirst As Boolean = False

            chart = _kineticsItem.IMainGUI.GetChart()
            'If not visible just do nothing
            If _concentrationListView.SelectedItems.Count = 0 OrElse Not _concentrationsGroupBox.Visible Then
                'Remove any concentration time indicator
                If Not _timeMarker Is Nothing AndAlso chart.GraphPane.GraphObjList.IndexOf(_timeMarker) >= 0 Then
                    chart.GraphPane.GraphObjList.Remove(_timeMarker)
                    chart.Refresh()
                End If
                Exit Sub
            End If

            ' For the curve start row every curve matches, and the marker goes to the earliest
            ' XMin among them. timeValue starts at Double.MaxValue so the first curve always
            ' lowers it.
            If _concentrationListView.SelectedItems(0).Text.Equals(_CURVE_START) Then
                isFirst = True
                timeValue = Double.MaxValue
            Else
                timeValue = CType(_concentrationListView.SelectedItems(0).Tag, Double)
            End If
            For Each item In _kineticsItem.ConcentrationChanges
                curveName = CType(item.Key, String)
                concList = CType(item.Value, ArrayList)
                ' BinarySearch with a probe change at the row's time finds curves that have a
                ' change at exactly that time. This relies on each list being sorted in the order
                ' ConcentrationChange compares.
                If concList.BinarySearch(New ConcentrationChange(timeValue, 0.0)) >= 0 OrElse isFirst Then
                    'Add the curve
                    curve = _kineticsItem.GetCurve(curveName)
                    If Not curve Is Nothing Then
                        curves.Add(curve)
                        If isFirst AndAlso curve.XMin < timeValue Then
                            timeValue = curve.XMin
                        End If
                    End If
                End If
            Next
            'Select the curves
            For Each curve In _kineticsItem.Curves
                If curves.IndexOf(curve) >= 0 Then
                    curve.ZedGraphSelected = True
                Else
                    curve.ZedGraphSelected = False
                End If
            Next

            ' The marker object is created once and reused, and it is only added to GraphObjList
            ' when it is not already there, so repeated selections move it instead of stacking
            ' copies.
            If _timeMarker Is Nothing Then
                _timeMarker = New ZedGraph.BoxObj()
            End If

            'Add marker
            _timeMarker.Location.CoordinateFrame = ZedGraph.CoordType.XScaleYChartFraction
            _timeMarker.ZOrder = ZedGraph.ZOrder.E_BehindCurves
            _timeMarker.IsClippedToChartRect = True 'Needed to work
            _timeMarker.Border.IsVisible = False
            _timeMarker.Fill.Color = _preferences.SelectedColor
            ' Width is 1/200 of the visible X range. For an axis from 0 to 1000 the box is 5 wide
            ' and, for a change at display time 300, it spans 297.5 to 302.5.
            _timeMarker.Location.Width = (chart.GraphPane.XAxis.Scale.Max - chart.GraphPane.XAxis.Scale.Min) / 200.0
            ' The stored time is converted to display units and then shifted by half the width so
            ' the box is centred on the change.
            _timeMarker.Location.X = timeValue / Run.GetXUnitScaleValue(_kineticsItem.XAxisUnit) - _timeMarker.Location.Width / 2.0
            _timeMarker.Location.Y = 0.0
            ' Y 0 with height 1 in chart-fraction coordinates makes the box cover the full plot
            ' height at any Y zoom.
            _timeMarker.Location.Height = 1.0

            If chart.GraphPane.GraphObjList.IndexOf(_timeMarker) < 0 Then
                chart.GraphPane.GraphObjList.Add(_timeMarker)
            End If
            _kineticsItem.IMainGUI.RefreshSelectionState()
            ' The curve selection was changed in code, so the add and cut buttons are updated as
            ' well. This only has an effect when the current run is this evaluation.
            OnCurveSelectionChanged(_runCollection.CurrentRun)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _concentrationListView_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListView.LostFocus
    End Sub
    ''' <summary>
    ''' Re-running the selection handler on focus redraws the marker after rows were added or
    ''' replaced while the list had no focus.
    ''' </summary>
    Private Sub _concentrationListView_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListView.GotFocus
        Try
            'When the contents of the conc. list is changed and added the chart must be updated.
            _concentrationListView_SelectedIndexChanged(_concentrationListView, New System.EventArgs())
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Both menu items need a selected row, because their handlers read SelectedItems(0), and
    ''' neither is offered for a finalized evaluation.
    ''' </summary>
    Private Sub _concentrationListviewContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListviewContextMenu.Popup
        Try
            If _concentrationListView.SelectedIndices.Count > 0 Then
                _enterCurveConMenuItem.Enabled = True
                _deleteConcMenuItem.Enabled = True
            Else
                _enterCurveConMenuItem.Enabled = False
                _deleteConcMenuItem.Enabled = False
            End If
            If _kineticsItem.Finalized Then
                _enterCurveConMenuItem.Enabled = False
                _deleteConcMenuItem.Enabled = False
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    'Concentration List Context Menu MethodsForm
    Private Sub _deleteConcMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _deleteConcMenuItem.Click
        Try
            Dim column As System.Windows.Forms.ColumnHeader
            Dim disabled As Boolean
            Dim timePoint As Double

            For Each column In _concentrationListView.Columns
                ' The curve start row is removed at time Double.MinValue, not at each curve's XMin
                ' as RemoveTimeConcValue does.
                If _concentrationListView.SelectedItems(0).Text.Equals(_CURVE_START) Then
                    timePoint = Double.MinValue
                Else
                    timePoint = CType(_concentrationListView.SelectedItems(0).Tag, Double)
                End If

                ' The remove is attempted for every column. Any refusal sets one flag, so the user
                ' gets a single message no matter how many curves refused.
                If Not _kineticsItem.ConcentrationChangeRemove(column.Text, timePoint) Then
                    disabled = True
                End If
            Next column

            If disabled Then
                MsgBox("It is not allowed to remove the curve start concentration", MsgBoxStyle.Information, "TraceDrawer")
            End If
            ClearFittedDataAndUpdateGUI()
            ' The table is rebuilt and the marker recomputed, because removing changes can delete
            ' a whole row.
            PopulateConcentrationTable(False)
            _concentrationListView_SelectedIndexChanged(_concentrationListView, New System.EventArgs())
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _enterCurveConMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _enterCurveConMenuItem.Click
        Try
            Dim curveInterval As Curve
            Dim timePoint As Double
            'Use this feature only if something is selected
            If _concentrationListView.SelectedItems.Count = 0 Then
                Exit Sub
            ElseIf _concentrationListView.SelectedItems(0).Text.Equals(_CURVE_START) Then
                ' Each visible curve's start concentration is set from its own LigandConcentration
                ' at its own XMin.
                For Each curveInterval In _kineticsItem.VisibleCurves(True)
                    timePoint = curveInterval.XMin
                    _kineticsItem.ConcentrationChangeUpdate(curveInterval.Name, timePoint, curveInterval.LigandConcentration, False)
                Next
            Else


                ' All visible curves get their LigandConcentration at this row's raw time,
                ' including curves that had no change at that time before.
                timePoint = CType(_concentrationListView.SelectedItems(0).Tag, Double)

                For Each curveInterval In _kineticsItem.VisibleCurves(True)
                    'Must use the name and not the number as the curve might not be visible
                    _kineticsItem.ConcentrationChangeUpdate(curveInterval.Name, timePoint, curveInterval.LigandConcentration, False)
                Next
            End If
            ClearFittedDataAndUpdateGUI()
            PopulateConcentrationTable(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    'ShowError CheckBox eventhandlers
    Private Sub _showErrorCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _showErrorCheckBox.CheckedChanged
        Try
            'Do not perform any actions if initializing
            If _initializing Then Exit Sub

            ' The choice is stored on the item so it survives reopening, then the result cells are
            ' rebuilt with or without the error part.
            _kineticsItem.ShowErrors = _showErrorCheckBox.Checked
            UpdateResults()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    'Finalizebutton eventhandler
    Private Sub _finalizedButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _finalizeButton.Click
        Try
            ' The item is marked finalized first, then the controls are locked. _initializing is
            ' not involved, so a finalized item reopened later is locked by Initialize.
            _kineticsItem.SetAsFinalized()
            FinalizeGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub OnRunSelectionChanged(ByVal run As Run)
        ' Only reacts when this evaluation becomes the selected run. The Y zero line then follows
        ' ShowResiduals, as _residualsButton_Click sets it.
        If run Is _kineticsItem Then
            'Set zero line
            CType(_kineticsItem.IMainGUI.GetChart.GraphPane.YAxis, ZedGraph.Axis).MajorGrid.IsZeroLine = _kineticsItem.ShowResiduals
            _kineticsItem.IMainGUI.GetChart.Refresh()
        End If
    End Sub
    Private Sub OnCurveSelectionChanged(ByVal run As Run)
        Dim enable As Boolean, disable As Boolean
        If run Is _kineticsItem Then
            ' A finalized evaluation keeps the add and cut buttons disabled whatever the
            ' selection.
            If _kineticsItem.Finalized Then Exit Sub

            enable = _kineticsItem.IMainGUI.GetSelectedCurves().Count > 0
            disable = Not enable
            _addConcButton.Enabled = enable
            _cutDataButton.Enabled = enable
        End If
    End Sub
    Private Sub OnCurveVisibilityChanged(ByVal run As Run)
        Dim dontshow As Boolean
        Dim msg As New MsgBoxCheck
        Const STATE_KEY As String = "KineticArgumentsToDefaultDoNotShow"

        If run Is _kineticsItem Then
            ' The notice is skipped once the session state holds the flag. Ticking the box stores
            ' the flag, so the notice appears at most once per session after that.
            If Not _sessionState.TryGetState(STATE_KEY, dontshow) Then
                msg.ShowDialog("The fit arguments are set to default values.", MessageBoxIcon.Information, "TraceDrawer", dontshow, Me.ParentForm)
            End If

            If dontshow Then
                _sessionState.AddState(STATE_KEY, True)
            End If

            ' Order matters: the item updates its concentration changes first, then the columns
            ' are rebuilt for the new set of visible curves, and only then are the rows filled,
            ' since rows are matched to columns by curve name.
            _kineticsItem.UpdateConcentrationChanges()
            InitializeConcentrationTable()
            PopulateConcentrationTable(False)
            'Change the default parameters.
            _kineticsItem.FitArguments = _kineticsItem.GetDefaultFitValues(_kineticsItem.FitModel)
            ' A change in visible curves makes the default fit arguments and any fit result stale,
            ' so both are reset.
            ClearFittedDataAndUpdateGUI()
        End If
    End Sub
    Private Sub _fitArgumentsButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fitArgumentsButton.Click
        Dim dlg As FitDialog
        Try
            dlg = New FitDialog(_kineticsItem)
            ' FitDialog edits the item's fit arguments. Only an OK result clears the current fit,
            ' because the old result no longer matches the arguments.
            If dlg.ShowDialog(CType(_kineticsTabPage.FindForm(), Form)) = DialogResult.OK Then
                ClearFittedDataAndUpdateGUI()
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _fitButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fitButton.Click
        Dim progForm As ProgressForm = Nothing

        Try
            'Hide nonrelevant GUI
            _kineticsItem.IMainGUI.EnableGUI(False)

            'Fit curves
            If _kineticsItem.Curves.Count = 0 Then
                MsgBox("There are no curves to fit.", MsgBoxStyle.Information, "TraceDrawer")
                'Make GUI enabled.
                Exit Sub
            Else
                ' Old results are cleared before the model is read from the combo and the input is
                ' checked, so a failed check leaves no stale fit on screen.
                ClearFittedDataAndUpdateGUI()
                _kineticsItem.FitModel = CType([Enum].Parse(GetType(Kinetics.KineticFitModel), CStr(_modelComboBox.SelectedItem)), Kinetics.KineticFitModel)

                'Check that concentrations are correct
                If Not CheckConcentrationChanges(_kineticsItem.FitModel) Then
                    'When closing make GUI visible in any case
                    Exit Sub
                End If

                ' The progress form shows unknown progress and is passed to FitCurves, which runs
                ' on this thread.
                progForm = New ProgressForm("Calculating curve fit...", True, True)
                progForm.ProgressMax = 100
                progForm.Progress = 0
                progForm.ProgressUnknown = True
                progForm.Show(_kineticsTabPage.FindForm())

                ' KineticException and rmathif.RMathException from the fit are turned into
                ' messages below. Any other exception goes to OnException.
                _kineticsItem.FitCurves(progForm)

                'Update the results
                UpdateResults()

                'Update the Overview GUI
                _kineticsItem.IMainGUI.PopulateOverviewGUI()
                'When closing make GUI visible in any case
                _kineticsItem.IMainGUI.EnableGUI(True)
                ' On success the form is closed here and set to Nothing, so the Finally block
                ' skips closing it again but still re-enables the main GUI.
                progForm.Close()
                progForm.Dispose()
                progForm = Nothing
            End If
        Catch ex As KineticException
            'Update the GUI
            _kineticsItem.IMainGUI.EnableGUI(True)
            ' Missing fit arguments get a direct hint to the settings dialog; other kinetic errors
            ' go through OnException.
            If ex.Type = KineticException.KineticExceptionType.FitArgumentsMissing Then
                MsgBox("No fit arguments found, please check the fit settings.", MsgBoxStyle.Exclamation, "TraceDrawer")
            Else
                OnException(ex)
            End If
        Catch ex As rmathif.RMathException
            _kineticsItem.IMainGUI.EnableGUI(True)
            ' Only an optimization error wrapping another RMathException is decoded, using the
            ' inner exception's type. Every other RMathException goes to OnException.
            If ex.Type = rmathif.RMathException.ExceptionType.InitiationFailed AndAlso Not ex.InnerException Is Nothing Then
                If TypeOf ex.InnerException Is rmathif.RMathException Then
                    Dim rEX As rmathif.RMathException = CType(ex.InnerException, rmathif.RMathException)
                    Select Case rEX.Type
                        Case rmathif.RMathException.ExceptionType.FailedToInterpretArgument
                            'The error is most likely due to a zero-cnc curve and some arguments set to constants
                            MsgBox("Failed to interpret an argument." & vbCrLf & _
                                   "There is a known issue concerning zero concentration curves and the current kinetic model." & vbCrLf & _
                                   "Please remove the zero concentration curve and retry.", MsgBoxStyle.Exclamation, "TraceDrawer")
                            _log.ExceptionLog(ex)
                        Case rmathif.RMathException.ExceptionType.TooFewDegreesOfFreedom
                            MsgBox("There are too few degress of freedom in the system." & vbCrLf & _
                                    "Please add a degree and retry.", MsgBoxStyle.Exclamation, "TraceDrawer")
                            _log.ExceptionLog(ex)
                        Case rmathif.RMathException.ExceptionType.TooShortCurve
                            MsgBox("One or more curves in the fit have too few data points.", MsgBoxStyle.Exclamation, "TraceDrawer")
                            _log.ExceptionLog(ex)
                        Case Else
                            OnException(ex)
                    End Select
                    'Run specific
                    If rEX.Type = rmathif.RMathException.ExceptionType.FailedToInterpretArgument Then
                        MsgBox("Failed to interpret an argument." & vbCrLf & _
                               "There is a known issue concerning zero concentration curves and the current kinetic model." & vbCrLf & _
                               "Please remove the zero concentration curve and retry.", MsgBoxStyle.Exclamation, "TraceDrawer")
                        _log.ExceptionLog(ex)
                        Exit Sub
                    End If
                Else
                    OnException(ex)
                End If
            Else
                OnException(ex)
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            ' Runs on every path, including the early Exit Sub for no curves or a failed
            ' concentration check, so the main GUI is never left disabled.
            _kineticsItem.IMainGUI.EnableGUI(True)
            If Not progForm Is Nothing Then
                progForm.Close()
                progForm.Dispose()
                progForm = Nothing
                _kineticsTabPage.FindForm().Focus()
            End If
        End Try
    End Sub
    Private Sub _clearButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _clearButton.Click
        Try
            ClearFittedDataAndUpdateGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    'Concentration change Methods
    Private Sub _addConcButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _addConcButton.Click
        Try
            Dim curve As Curve
            Dim disabled As String = "", msg As String
            Dim useUndo As Boolean = False

            ' The form is disabled before any checks. The early Exit Sub paths below still reach
            ' the Finally block, which re-enables it.
            EnableGUI(False)
            If _kineticsItem.IMainGUI.GetSelectedCurves().Count = 0 Then Exit Sub

            Dim timeValue As Double
            If Not CheckNumericInput(_timeTextBox, timeValue) Then
                MsgBox("Invalid time value.", MsgBoxStyle.Information, "TraceDrawer")
                _timeTextBox.SelectAll()
                _timeTextBox.Focus()
                Exit Sub
            End If
            Dim newConcentration As Double
            If Not CheckNumericInput(_concentrationTextBox, newConcentration) Then
                MsgBox("Invalid concentration value.", MsgBoxStyle.Information, "TraceDrawer")
                _concentrationTextBox.SelectAll()
                _concentrationTextBox.Focus()
                Exit Sub
            End If
            ' One undo point covers the whole loop. If no curve accepted the change,
            ' RemoveLastAddUndoPoint takes that undo point back.
            _kineticsItem.IMainGUI.AddUndo(_UNDO_ADD_CONC)
            For Each curve In _kineticsItem.IMainGUI.GetSelectedCurves()
                ' Failures are collected per curve so one rejected curve does not stop the others.
                ' The text says whether the time lies outside the curve or the curve already has a
                ' change there.
                Try
                    _kineticsItem.ConcentrationChangeAdd(curve, timeValue, newConcentration)
                    useUndo = True
                Catch ex As KineticException
                    If ex.Type = KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve Then
                        disabled += vbLf & String.Format("{0}: {1}", curve.Name, "The concentration change at the specified time is outside the curve.")
                    ElseIf ex.Type = KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed Then
                        disabled += vbLf & String.Format("{0}: {1}", curve.Name, "The curve already have a concentration change at the specified time.")
                    End If
                End Try
            Next curve

            ' The concentration box is emptied after every attempt, but the time box keeps its
            ' value so further changes can be added at the same time.
            _concentrationTextBox.Text = ""
            If disabled.Length > 0 Then
                ' useUndo is True when at least one curve took the change. The message then names
                ' only the failing curves, and the undo point stays.
                If useUndo Then
                    msg = "Failed to add the concentration change for curves:" & disabled
                    MsgBox(msg, MsgBoxStyle.Information, "TraceDrawer")
                Else
                    _kineticsItem.IMainGUI.RemoveLastAddUndoPoint()
                    msg = "Failed to add the concentration change:" & disabled
                    MsgBox(msg, MsgBoxStyle.Information, "TraceDrawer")
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            ' Runs on success, failure or early exit. It clears the fit, rebuilds the table with
            ' selectNew True so the row for the typed time becomes selected, and re-enables the
            ' form.
            ClearFittedDataAndUpdateGUI()
            'Update the concentration list and the chart concentration cursors
            PopulateConcentrationTable(True)
            EnableGUI(True)
        End Try
    End Sub
    Private Sub _concentrationTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationTextBox.TextChanged
        Try
            CheckNumericInput(_concentrationTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _concentrationTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _concentrationTextBox.KeyPress
        ' Enter in the concentration box acts like the Add change button and is marked handled.
        If e.KeyChar.Equals(Chr(Keys.Return)) Then
            _addConcButton_Click(sender, New System.EventArgs())
            e.Handled = True
        End If
    End Sub
    Private Sub _timeTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timeTextBox.TextChanged
        Try
            ' Each edit of the time box runs CheckNumericInput, as the other numeric boxes do.
            CheckNumericInput(_timeTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    'Cut spike methods
    Private Sub _cutDataButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutDataButton.Click
        Try
            Dim curve As Curve
            Dim endValue As Double
            Dim correctEnd As Boolean
            Dim badCount As Integer = 0
            Dim badInput As Boolean = False, badCurveNames As String = ""
            Dim errorString As String = ""
            Dim startValue As Double
            Dim correctStart As Boolean
            Dim modified As Boolean = False
            Dim modifiedCurves As String = ""

            ' The fit is cleared before any check, so even a rejected cut drops the current
            ' results.
            ClearFittedDataAndUpdateGUI()
            If _kineticsItem.IMainGUI.GetSelectedCurves().Count = 0 Then
                Exit Sub
            End If

            'Check that the values are correct
            If Not CheckNumericInput(_cutStartTextBox, startValue) Then
                MsgBox("Invalid start value.", MsgBoxStyle.Information, "TraceDrawer")
                _cutStartTextBox.SelectAll()
                _cutStartTextBox.Focus()
                Exit Sub
            End If
            If Not CheckNumericInput(_cutEndTextBox, endValue) Then
                MsgBox("Invalid end value.", MsgBoxStyle.Information, "TraceDrawer")
                _cutEndTextBox.SelectAll()
                _cutEndTextBox.Focus()
                Exit Sub
            End If
            ' End must be strictly greater than start, so a zero-width cut such as 100 to 100 is
            ' refused.
            If endValue <= startValue Then
                MsgBox("The end value must be larger than the start value.", MsgBoxStyle.Information, "TraceDrawer")
                _cutEndTextBox.SelectAll()
                _cutEndTextBox.Focus()
                Exit Sub
            End If

            ' Validation passed, so the undo point is recorded before any curve changes.
            _kineticsItem.IMainGUI.AddUndo(_UNDO_CUT_SPIKES)
            For Each curve In _kineticsItem.IMainGUI.GetSelectedCurves()
                'Add gap to the selected curves
                correctStart = False
                correctEnd = False
                ' A cut must lie strictly inside the curve. For a curve from 0 to 600, a cut from
                ' 100 to 120 is applied, while 0 to 50 is rejected because the start is not
                ' greater than XMin.
                If startValue > curve.XMin AndAlso endValue < curve.XMax Then
                    curve.AddGap(startValue, endValue, correctStart, correctEnd)
                    ' AddGap reports through correctStart and correctEnd whether it adjusted a
                    ' bound. Those curves are listed with the hint about possibly invisible points
                    ' next to the gap.
                    If correctStart OrElse correctEnd Then
                        modified = True
                        modifiedCurves += curve.Name & Environment.NewLine
                    End If
                Else
                    badInput = True
                    badCount += 1
                    badCurveNames += curve.Name & Environment.NewLine
                End If
            Next
            errorString = ""
            If badInput Then
                errorString = "The following curve(s) was not modified because the start or end was placed outside the curve:" & vbNewLine & badCurveNames
            End If
            If modified Then
                If errorString.Length > 0 Then
                    errorString &= Environment.NewLine
                End If
                errorString &= "The following curve(s) might have an invisible data point next to the removed spike (use Appearance tab to set point visibility):" & vbNewLine & modifiedCurves
            End If
            'Check if action was fruitless
            If badCount = _kineticsItem.IMainGUI.GetSelectedCurves().Count Then
                ' If every selected curve was rejected, nothing changed and the undo point is
                ' dropped. Otherwise the overview is redrawn.
                _kineticsItem.IMainGUI.RemoveLastAddUndoPoint()
            Else
                _kineticsItem.IMainGUI.PopulateOverviewGUI()
            End If

            'Give errormessage if needed
            If errorString.Length > 0 Then
                MsgBox(errorString, MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    'Model settings
    Private Sub _modelComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _modelComboBox.SelectedIndexChanged
        Try
            ' The description label is updated even during Initialize. Only real user changes
            ' reset the model.
            Dim selectedModel As TFitModel = CType([Enum].Parse(GetType(TFitModel), CType(_modelComboBox.SelectedItem, String)), TFitModel)

            Select Case selectedModel
                Case TFitModel.OneToOne
                    _modelLabel.Text = "1:1 binding model."
                Case TFitModel.OneToOneDepletionCorrected
                    _modelLabel.Text = "1:1 binding model with correction for depletion of ligand, e.g. in cuvette system."
                Case TFitModel.OneToOneDiffusionCorrected
                    _modelLabel.Text = "1:1 binding model with correction for diffusion (mass transport) to the surface."
                Case TFitModel.OneToOneTwoState
                    _modelLabel.Text = "1:1 binding model with two binding states (conformational change upon binding)."
                Case TFitModel.OneToTwo
                    _modelLabel.Text = "1:2 binding model."
                Case TFitModel.DissociationRate
                    _modelLabel.Text = "Dissociation rate model."
                Case TFitModel.BivalentInteraction : _modelLabel.Text = "2:1 binding model."
            End Select
            If _initializing Then Exit Sub

            ' Reselecting the current model keeps its arguments. A different model clears
            ' FitArguments before the new model is stored, so arguments for the old model are not
            ' reused.
            If _kineticsItem.FitModel = selectedModel Then Exit Sub
            _kineticsItem.FitArguments = Nothing
            _kineticsItem.FitModel = selectedModel
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _nextButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nextButton.Click
        Try
            ' Switches to the cut-and-fit step. The concentrations group is hidden, its place is
            ' taken by the cut panel and fit box, and the step labels swap bold.
            _kineticsTabPage.SuspendLayout()
            _concentrationsGroupBox.Visible = False
            _concentrationsLabel.Font = New Font(_concentrationsLabel.Font, FontStyle.Regular)

            ' The cut panel is placed where the concentrations group was, moved down 5 pixels.
            _cutCollapsiblePanel.Location = _concentrationsGroupBox.Location
            _cutCollapsiblePanel.Top += 5
            _cutCollapsiblePanel.Visible = True

            _fitGroupBox.Location = _concentrationsGroupBox.Location
            ' The fit box starts 8 pixels right of the cut panel. With the group at left 8 and a
            ' panel 88 wide, it starts at 104.
            _fitGroupBox.Left = _cutCollapsiblePanel.Left + _cutCollapsiblePanel.Width + 8
            _fitGroupBox.Visible = True
            _cutFitLabel.Font = New Font(_cutFitLabel.Font, FontStyle.Bold)
            ' For a 968-wide page and an 88-wide panel, the width is 968 - 88 - 24 = 856. It then
            ' ends at 104 + 856 = 960, 8 pixels from the page edge.
            _fitGroupBox.Width = _kineticsTabPage.Width - _cutCollapsiblePanel.Width - 24 'Keep an 8 pixel margin to tab control

            ' Stored on the item, so Initialize can reopen the evaluation on this step.
            _kineticsItem.InFitStep = True
            _finalizeButton.Visible = True
            AdjustListviewColumnWidths(_resultListView)

            _kineticsTabPage.ResumeLayout()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _backButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _backButton.Click
        Try
            _kineticsTabPage.SuspendLayout()
            _cutCollapsiblePanel.Visible = False
            _fitGroupBox.Visible = False
            _cutFitLabel.Font = New Font(_cutFitLabel.Font, FontStyle.Regular)
            _concentrationsGroupBox.Visible = True
            _concentrationsLabel.Font = New Font(_concentrationsLabel.Font, FontStyle.Bold)
            ' The group spans the page with equal margins: a left of 8 on a 968-wide page gives
            ' 968 - 16 = 952.
            _concentrationsGroupBox.Width = _kineticsTabPage.Width - (2 * _concentrationsGroupBox.Left)

            AdjustListviewColumnWidths(_concentrationListView)
            ' The concentration cursor is only shown while the page is visible. During Initialize
            ' the Paint handler shows it later.
            If (_kineticsTabPage.Visible) Then
                ShowConcentrationCursor()
            End If

            ' Finalize is only offered on the fit step.
            _kineticsItem.InFitStep = False
            _finalizeButton.Visible = False


            _kineticsTabPage.ResumeLayout()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _kineticsTabPage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles _kineticsTabPage.Paint
        Try
            ' Every repaint shows the cursors for the current step: the concentration cursor, the
            ' cut cursors when the cut panel is open, or none.
            If (_concentrationsGroupBox.Visible) Then
                ShowConcentrationCursor()
            ElseIf Not _cutCollapsiblePanel.isMinimized Then
                ShowCutCursors()
            Else
                HideCursors()
            End If
            ' Every repaint also redraws the time marker, or removes it when the concentrations
            ' step is hidden.
            _concentrationListView_SelectedIndexChanged(Me, New System.EventArgs())
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _cutCollapsiblePanel_OnMaximizing(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutCollapsiblePanel.OnMaximizing
        Try
            ' While the cut panel is open the fit controls are disabled, so cutting and fitting
            ' cannot overlap.
            ShowCutCursors()
            EnableFitControls(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _cutCollapsiblePanel_OnMinimizing(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutCollapsiblePanel.OnMinimizing
        Try
            ' Closing the cut panel hides its cursors and gives the fit controls back, subject to
            ' the finalized rule in EnableFitControls.
            HideCursors()
            EnableFitControls(True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _resultListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _resultListView.ColumnClick
        Try
            'Sort the column
            _resultListView.BeginUpdate()
            ' The shared sorter is applied to the clicked result column.
            _listViewColumnSorter.SortListView(_resultListView, e.Column)
            _resultListView.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
    Private Sub _resultListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _resultListView.SelectedIndexChanged
        Try
            ' An empty selection leaves the chart selection as it is.
            If _resultListView.SelectedItems.Count = 0 Then Exit Sub
            Dim curve As Curve
            ' Every curve is deselected, then the row's curve and its source curve are selected.
            ' The source curve is found by removing " fitted", so "A1 fitted" also selects "A1". A
            ' name without that suffix selects the same curve twice.
            For Each curve In _kineticsItem.Curves()
                curve.ZedGraphSelected = False
            Next curve
            Dim name As String
            name = _resultListView.SelectedItems(0).Text
            curve = _kineticsItem.GetCurve(name)
            curve.ZedGraphSelected = True
            curve = _kineticsItem.GetCurve(name.Replace(" fitted", ""))
            curve.ZedGraphSelected = True
            _kineticsItem.IMainGUI.RefreshSelectionState()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    'Interaction Map Export
    Private WithEvents _iMapExport As InteractionMapExport.InteractionMapExportData

    ''' <summary>
    ''' Hides the shared progress form when the export raises CheckSumDone.
    ''' </summary>
    Private Sub _iMapExport_CheckSumDone(ByVal sender As Object, ByVal e As System.EventArgs) Handles _iMapExport.CheckSumDone
        _progForm.Hide()
    End Sub

    Private Sub _iMapExport_CheckSumProgress(ByVal sender As Object, ByVal ProgressPercentage As Integer) Handles _iMapExport.CheckSumProgress
        ' The progress value is only written when it changes, which avoids repeated redraws.
        If _progForm.Progress <> ProgressPercentage Then
            _progForm.Progress = ProgressPercentage
        End If
    End Sub

    ''' <summary>
    ''' Exports the evaluation for interaction-map analysis. The flow is: check the licence, let the
    ''' user choose save or email, build the export from the curves and the source run properties,
    ''' then write XML to a chosen file or to a temporary file attached to an email. _progForm is
    ''' shared with the check-sum event handlers while GetXML runs.
    ''' </summary>
    Private Sub _saveIMDataButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _saveIMDataButton.Click
        Dim saveFileDialog As SaveFileDialog
        Dim selectionForm As ImExportForm

        Try
            Dim licenseString As String = GetLicenseString(New IImapFormat())
            ' An empty licence string stops the export before any dialog or progress form is
            ' shown.
            If licenseString.Length = 0 Then
                MsgBox("No valid license key for the Interaction Map export is found." & Environment.NewLine & _
                       "Please contact " & COMPANY_NAME & " for a valid license key.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If

            Dim saveFile As Boolean

            selectionForm = New ImExportForm()
            ' saveFile is True for the email action and False for the save action, so the True
            ' branch below builds the email and the False branch shows the save dialog.
            Select Case selectionForm.ShowDialog(_kineticsTabPage.FindForm())
                Case ImExportForm.UserAction.SaveFile : saveFile = False
                Case ImExportForm.UserAction.EmailFile : saveFile = True
                Case ImExportForm.UserAction.Cancel : Exit Sub
            End Select

            _progForm = New ProgressForm("Creating export data", False, False)
            _progForm.ProgressOperation = "Creating curves..."
            _progForm.Show(_kineticsTabPage.FindForm())

            ' A new export object per click; WithEvents binds its CheckSumProgress and
            ' CheckSumDone events to the handlers above.
            _iMapExport = New InteractionMapExportData(licenseString)

            'Add the curves
            _iMapExport.Curves = _kineticsItem.GetXYCCurves()
            ' With no curves the method leaves early. The progress form that is already shown is
            ' hidden and disposed in the Finally block.
            If _iMapExport.Curves.Length = 0 Then
                MsgBox("No curves found.", MsgBoxStyle.Exclamation, "TraceDrawer")
                Exit Sub
            End If

            _progForm.ProgressOperation = "Adding properties..."
            Dim r As Run
            Dim prop As CustomProperty
            'Add the Run properties
            For Each r In _kineticsItem.SourceRuns
                ' Every property of every source run is added under the run's DisplayName, with
                ' its value converted to a String.
                For Each prop In r.GetPropertyCollection(False)
                    _iMapExport.AddSourceProperty(r.DisplayName, prop.Name, CType(prop.Value, String))
                Next
            Next

            ' Prepare default filename (remove special chars).
            Dim defaultFileName As String = _kineticsItem.DisplayName
            Dim subs As Char
            ' Invalid file-name and path characters and spaces all become underscores. For
            ' example, "Run 1: A/B" becomes "Run_1__A_B".
            For Each subs In Path.GetInvalidFileNameChars
                defaultFileName = defaultFileName.Replace(subs.ToString, "_")
            Next
            For Each subs In Path.GetInvalidPathChars
                defaultFileName = defaultFileName.Replace(subs.ToString, "_")
            Next
            defaultFileName = defaultFileName.Replace(" ", "_") ' Replace spaces

            If saveFile Then
                Dim doc As XmlDocument
                Dim fileName As String

                _progForm.ProgressOperation = "Creating email..."

                Dim _mailClient As New MailSender.MAPI()

                Dim mailText As String = "This message is generated automatically, if you recieved it in error please remove it permanently."

                ' The XML is written to the temp folder under the default name, so the mail client
                ' can attach it. It is deleted after the mail call.
                fileName = Path.Combine(Path.GetTempPath, defaultFileName & ".txt")

                _progForm.ProgressOperation = "Calculating check sum..."
                _progForm.Progress = 0
                ' The label switches to the check-sum step before GetXML, which is when the
                ' check-sum events update the progress value.
                doc = _iMapExport.GetXML
                doc.Save(fileName)
                ' The file is only attached if the save produced it.
                If File.Exists(fileName) Then _mailClient.AddAttachment(fileName)

                'Need to stop any progress form thread and DELETE before proceeding
                '(Threading error between progress form and mailbox, this was not solved)
                _progForm.Hide()
                _progForm.Dispose()
                _progForm = Nothing
                ' The recipient comes from the imMail application setting. If it is missing, the
                ' user is informed and the mail is still offered without a recipient.
                Dim emailAddress As String = DirectCast(ConfigurationManager.AppSettings(_CONFIG_IM_MAIL_ADDRESS), String)
                If emailAddress Is Nothing Then
                    MsgBox("The mail address to the Interaction Map Calculation is missing." & Environment.NewLine & "Please contact Gartelor Instruments AB for information.", MsgBoxStyle.Exclamation, "TraceDrawer")
                    emailAddress = ""
                Else
                    _mailClient.AddRecipientTo(emailAddress)
                End If

                'Send the email
                _mailClient.SendMailPopup("Interaction map data", mailText)
                ' The temporary file is removed once the mail call returns.
                File.Delete(fileName)
            Else
                _progForm.ProgressOperation = "Calculating check sum..."
                _progForm.Progress = 0
                ' The XML is built before the dialog opens, so cancelling the dialog discards the
                ' work already done.
                Dim doc As XmlDocument = _iMapExport.GetXML

                'Need to stop any progress form thread and DELETE before proceeding
                '(Threading error between progress form and filedialog, this was not solved)
                _progForm.Hide()
                _progForm.Dispose()
                _progForm = Nothing

                'Setup the save dialog
                saveFileDialog = New SaveFileDialog
                ' The dialog starts in the shared working directory, which is updated only after
                ' OK, so the next save dialog opens in the same folder.
                saveFileDialog.InitialDirectory = _workingDirectory
                saveFileDialog.Title = "Save Interaction Map export data"
                saveFileDialog.Filter = String.Format("Text (*.txt)|*.txt")
                saveFileDialog.DefaultExt = "txt"

                saveFileDialog.FileName = defaultFileName
                ' Cancelling leaves no file. The progress form was already set to Nothing, so the
                ' Finally block has nothing to close.
                If saveFileDialog.ShowDialog() <> DialogResult.OK Then Exit Sub

                'Update the directory
                _workingDirectory = Path.GetDirectoryName(saveFileDialog.FileName)

                'Save the file
                doc.Save(saveFileDialog.FileName)
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            ' Covers early exits and exceptions while the progress form is still open. Normal
            ' paths set it to Nothing after disposing it.
            If Not _progForm Is Nothing Then
                _progForm.Hide()
                _progForm.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shared by _saveIMDataButton_Click and the two _iMapExport event handlers; it is only
    ''' non-Nothing while an export is running.
    ''' </summary>
    Private _progForm As ProgressForm

#End Region

#Region "Properties"

    Private Sub _residualsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _residualsButton.Click
        Try
            ' Switches the chart between fitted curves and residuals. The button text names the
            ' view the next click switches to, and the Y zero line is drawn only for residuals.
            _kineticsItem.ShowResiduals = Not _kineticsItem.ShowResiduals
            _kineticsItem.IMainGUI.PopulateOverviewGUI()
            If (_kineticsItem.ShowResiduals) Then
                _residualsButton.Text = "Curves"
                CType(_kineticsItem.IMainGUI.GetChart.GraphPane.YAxis, ZedGraph.Axis).MajorGrid.IsZeroLine = True
            Else
                _residualsButton.Text = "Residuals"
                CType(_kineticsItem.IMainGUI.GetChart.GraphPane.YAxis, ZedGraph.Axis).MajorGrid.IsZeroLine = False
            End If
            _kineticsItem.IMainGUI.GetChart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    'Show the wizard and update if selected. 
    'The wizard handles the concentrationChanges (takes a copy not a reference), and returns OK if changes are accepted.
    Private Sub _wizardButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _wizardButton.Click
        Dim dlg As ConcentrationForm

        Try
            ' ConcentrationForm gets all visible curves, the current changes, the axis unit and
            ' label, and the finalized flag. Changes are only written back when the result is OK
            ' and the evaluation is not finalized, and then the table is rebuilt from them.
            dlg = New ConcentrationForm()
            If dlg.ShowDialog(_kineticsItem.Curves(True), _kineticsItem.ConcentrationChanges, _kineticsItem.XAxisUnit, _kineticsItem.YAxisLabel, _kineticsItem.Finalized) = DialogResult.OK Then
                'Save the enetered data
                If Not _kineticsItem.Finalized Then
                    _kineticsItem.SetConcentrationChanges(dlg.ConcentrationChanges)
                    'Do not update the current view
                    PopulateConcentrationTable(False)
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

End Class
