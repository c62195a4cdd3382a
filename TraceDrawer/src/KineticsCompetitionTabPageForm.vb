Imports ZedGraph

''' <summary>
''' Runs a three-step evaluation of one competition run. The user enters ligand 1 concentration
''' changes, then ligand 2 changes, then cuts spikes and fits, and Next and Back move between these
''' steps. The KineticsCompetition object holds all data, including whether the fit step is active
''' (InFitStep). The grid, the Add change button and the context menu write concentration changes
''' for the ligand chosen by _ligand2ConcStep and then rebuild the grid from the run, and every
''' change to fit input clears stored results. Main GUI events keep buttons, grid columns, cursors
''' and a chart time marker in step with curve and run state.
''' </summary>
Public Class KineticsCompetitionTabPageForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Undo labels passed to AddUndo before a cut or an added concentration change. When no curve
    ''' ends up changed, RemoveLastAddUndoPoint drops that undo point again.
    ''' </summary>
    Private Const _UNDO_CUT_SPIKES As String = "Kinetics: Cut spikes"
    Private Const _UNDO_ADD_CONC As String = "Kinetics: Add concentration change"
    ''' <summary>
    ''' Display text of the grid row that holds each curve's first concentration change. Rows are
    ''' recognised by comparing their text to this constant, so it must never equal a formatted time
    ''' value.
    ''' </summary>
    Private Const _CURVE_START As String = "Curve start"
    Private _curveIntervalName As String

    ''' <summary>
    ''' The run being evaluated. It owns the concentration changes, signal property values, fit
    ''' model, arguments and results, and it gives access to the main GUI and chart. The public
    ''' constructor sets it before Initialize runs.
    ''' </summary>
    Private _competitionItem As KineticsCompetition
    ''' <summary>
    ''' True only while Initialize runs. Handlers fired by setting control values then skip
    ''' validation, the model reset and marking the run dirty.
    ''' </summary>
    Private _initializing As Boolean
    ''' <summary>
    ''' Sorter used only for column clicks in the result list. PopulateConcentrationTable builds its
    ''' own sorter on every rebuild.
    ''' </summary>
    Private _listViewColumnSorter As ListViewColumnSorter
    ' ZedGraph time marker object.
    Private _timeMarker As BoxObj

    ''' <summary>
    ''' Chooses which ligand the concentration step shows and edits: True indexes
    ''' ConcentrationChanges and SignalPropertyValue for ligand 2, False for ligand 1. Together with
    ''' InFitStep it decides where Next and Back go.
    ''' </summary>
    Private _ligand2ConcStep As Boolean

#Region " Constructors "

    ''' <summary>
    ''' The run and the tab size are set before Initialize. Initialize subscribes to the run's main
    ''' GUI events, and the step layout code sizes group boxes from the tab page width.
    ''' </summary>
    Public Sub New(ByVal kineticsItem As KineticsCompetition, ByVal tabPageSize As Size)
        Me.New()
        Me._competitionItem = kineticsItem
        Me._kineticsTabPage.Size = tabPageSize
        Me.Initialize()
    End Sub

    ' Make sure this constructor is not available.
    Private Sub New()
        ' Reachable only from the public constructor, so every instance gets a run before
        ' Initialize is called.
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Initialize()
        ' Guards the control assignments below, because their change handlers fire during setup.
        _initializing = True
        ' First the global settings.
        Me._competitionItem.IMainGUI.RefreshSelectionState()
        AddHandler Me._competitionItem.IMainGUI.CurveSelectionChanged, AddressOf Me.OnCurveSelectionChanged
        ' The selection and visibility handlers are detached again in Dispose.
        AddHandler Me._competitionItem.IMainGUI.CurveVisibilityChanged, AddressOf Me.OnCurveVisibilityChanged
        AddHandler Me._competitionItem.IMainGUI.RunSelectionChanged, AddressOf Me.OnRunSelectionChanged
        ' Add change and Cut data both act on the selected curves, so they start disabled without
        ' a selection. OnCurveSelectionChanged keeps them updated afterwards.
        _addConcButton.Enabled = _competitionItem.IMainGUI.GetSelectedCurves().Count > 0
        _cutDataButton.Enabled = _competitionItem.IMainGUI.GetSelectedCurves().Count > 0
        _listViewColumnSorter = New ListViewColumnSorter()
        ' True is set first so the step call below lands correctly. If the run has results or was
        ' saved in the fit step, InFitStep is cleared and Next, with validation skipped during
        ' setup, goes from the ligand 2 step straight to the fit step. Otherwise Back sees a
        ' ligand 2 step outside the fit step and switches to ligand 1.
        Me._ligand2ConcStep = True
        If Me._competitionItem.HasResults OrElse Me._competitionItem.InFitStep Then
            Me._competitionItem.InFitStep = False
            Me._nextButton_Click(Me, New System.EventArgs)
        Else
            Me._backButton_Click(Me, New System.EventArgs)
        End If
        ' The cut panel starts collapsed, so in the fit step the Paint handler hides the chart
        ' cursors rather than showing the cut cursors.
        _cutCollapsiblePanel.isMinimized = True

        ' Columns must exist before the grid is filled, because PopulateConcentrationTable finds
        ' each curve's column by matching header text to the curve name.
        InitializeConcentrationTable()
        PopulateConcentrationTable(_ligand2ConcStep, False)
        ' The time box takes the first row's text. That row is normally "Curve start", which does
        ' not parse as a number, so the fallback below puts the smallest curve x-value in the box
        ' instead.
        If _concentrationListView.Items.Count > 0 Then
            _timeTextBox.Text = _concentrationListView.Items(0).Text
        End If
        Dim timeValue As Double = 0
        If Not StringToDouble(_timeTextBox.Text, timeValue) Then
            _timeTextBox.Text = _competitionItem.GetMinCurveXValue(False).ToString(_preferences.NumberFormat)
        End If
        ' Setting the combo index fires _modelComboBox_SelectedIndexChanged, which here only
        ' updates the model description because _initializing is True. The Checked assignment on
        ' the next line is ignored by its handler for the same reason.
        PopulateModelCombo(_competitionItem.FitModel)
        _showErrorCheckBox.Checked = _competitionItem.ShowErrors
        UpdateResults()

        ' A finalized run is locked last, so the Enabled values set above cannot re-enable its
        ' editing controls.
        If Me._competitionItem.Finalized Then
            FinalizeGUI()
        End If

        _initializing = False
    End Sub

    Private Sub PopulateModelCombo(ByVal selectedModel As KineticsCompetition.CompetitionFitModel)
        ' Stays -1 when no enum name matches, which leaves the combo without a selection.
        Dim selectedIndex As Integer = -1  ' Make sure this is not a valid index.
        Me._modelComboBox.Items.Clear()
        Dim i As Integer = 0
        ' Items are the enum member names in declaration order. _fitButton_Click and the combo
        ' handler parse the selected text back with Enum.Parse, so the items must stay exact enum
        ' names.
        For Each name As String In [Enum].GetNames(GetType(KineticsCompetition.CompetitionFitModel))
            Me._modelComboBox.Items.Add(name)
            If selectedModel.ToString.Equals(name) Then
                selectedIndex = i
            End If
            i = i + 1
        Next name
        Me._modelComboBox.SelectedIndex = selectedIndex
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the run for one ligand: one row per distinct time point and one
    ''' column per visible curve, with columns set up by InitializeConcentrationTable. Each curve's
    ''' first change goes into the shared "Curve start" row whatever its time. Later changes share a
    ''' row only when their unscaled TimePoint values are exactly equal. With selectNewRow True, a
    ''' newly created row whose shown time equals the time box text is selected afterwards.
    ''' </summary>
    Private Sub PopulateConcentrationTable(ByVal ligand2 As Boolean, ByVal selectNewRow As Boolean)
        Dim listviewItem As New ListViewItem()
        Dim col As Integer
        Dim row As Integer
        Dim curveName As String
        Dim concChangeList As ArrayList
        Dim curve As Curve
        Dim concChangeTime As Double
        Dim tagTime As Double
        Dim conc As Double
        Dim columnHeader As System.Windows.Forms.ColumnHeader
        Dim concChange As ConcentrationChange
        Dim firstPoint As Boolean
        Dim listviewColumnValues() As String
        Dim sortedItem As ListViewItem = Nothing

        '**************** Insert the data in the Kinetics concentration change table *************
        Me._concentrationListView.BeginUpdate()
        ' Rows are always rebuilt from scratch; values shown in the grid live only in the run
        ' object.
        Me._concentrationListView.Items.Clear()
        For Each curve In Me._competitionItem.VisibleCurves(True)
            curveName = curve.Name
            ' Each visible curve is expected to have a list for this ligand. The list order
            ' decides which change counts as the start entry.
            concChangeList = CType(Me._competitionItem.ConcentrationChanges(ligand2).Item(curveName), ArrayList)
            ReDim listviewColumnValues(Me._concentrationListView.Columns.Count - 1)
            ' The first is "Curve start", then the rest follows. The columns are also ordered.
            firstPoint = True
            For Each concChange In concChangeList
                ' The shown time is the stored TimePoint divided by the run's x-axis unit scale
                ' value; for example, a scale value of 60 shows a TimePoint of 120 as 2. The row
                ' Tag keeps the unscaled TimePoint for matching and editing.
                concChangeTime = concChange.TimePoint / Run.GetXUnitScaleValue(Me._competitionItem.XAxisUnit)
                conc = concChange.Concentration
                ' The start entry is matched to its row by text. Later entries are matched by
                ' exact Double comparison against row Tags.
                If firstPoint Then
                    row = GetConcListIndex(_CURVE_START)
                Else
                    row = GetConcListIndex(concChange.TimePoint)
                End If
                ' Check which column that has match curve name.
                For Each columnHeader In Me._concentrationListView.Columns
                    If columnHeader.Text.Equals(curveName) Then
                        col = columnHeader.Index
                        Exit For
                    End If
                Next columnHeader

                ' Existing row: only this curve's cell is written, which is how several curves
                ' fill one row.
                If row <> -1 Then
                    ' The key already exist and the value is overwritten.
                    Me._concentrationListView.Items(row).SubItems(col).Text = concChange.Concentration.ToString(_preferences.NumberFormatScientific)
                Else
                    ' Set the "time", column 0.
                    For Each columnHeader In Me._concentrationListView.Columns
                        ' New row: column 0 gets "Curve start" with Tag Double.MinValue, or the
                        ' formatted time with Tag TimePoint. Only this curve's cell is then
                        ' filled, and the other cells stay empty until a later curve writes into
                        ' the row.
                        If columnHeader.Index = 0 Then
                            If firstPoint Then
                                listviewColumnValues(0) = _CURVE_START
                                tagTime = Double.MinValue
                            Else
                                listviewColumnValues(0) = concChangeTime.ToString(_preferences.NumberFormat)
                                tagTime = concChange.TimePoint
                            End If
                        End If
                        ' Check which column that has match curve name.
                        If columnHeader.Text.Equals(curveName) Then
                            listviewColumnValues(columnHeader.Index) = conc.ToString(_preferences.NumberFormatScientific)
                            Exit For
                        End If
                    Next columnHeader
                    ' Each new row gets its own array slots, because ListViewItem is built from
                    ' the values at this point and the array is reallocated for the next curve.
                    listviewItem = New ListViewItem(listviewColumnValues)
                    ' Set the tag to the double value since sorting on string won´t work.
                    listviewItem.Tag = tagTime
                    Me._concentrationListView.Items.Add(listviewItem)
                    ' Set the selected row to the added row if the time has changed. 
                    If concChangeTime.ToString(_preferences.NumberFormat) = _timeTextBox.Text Then
                        ' Only rows created in this pass can be chosen for selection. The match is
                        ' by formatted time text, so it depends on the time box holding the same
                        ' formatting.
                        sortedItem = listviewItem
                    End If
                End If
                firstPoint = False
            Next concChange
        Next curve

        ' Sorts once by column 0 with a fresh sorter, then detaches it and sets Sorting to None.
        ' This stops the designer's Ascending setting from re-sorting rows inserted later, such as
        ' the "Curve start" row moved below.
        Dim columnSorter As New ListViewColumnSorter()
        columnSorter.SortColumn = 0
        columnSorter.SortOrder = SortOrder.Ascending
        Me._concentrationListView.ListViewItemSorter = columnSorter
        Me._concentrationListView.Sort()
        Me._concentrationListView.ListViewItemSorter = Nothing
        Me._concentrationListView.Sorting = SortOrder.None
        ' Move the "Curve start" item first.
        If Me._concentrationListView.Items.Count > 1 Then
            ' Whatever position the sort leaves it in, "Curve start" is moved to index 0.
            ' Initialize reads row 0 to seed the time box.
            For Each listviewItem In Me._concentrationListView.Items
                If listviewItem.Text = _CURVE_START Then
                    Me._concentrationListView.Items.Remove(listviewItem)
                    Me._concentrationListView.Items.Insert(0, listviewItem)
                    Exit For
                End If
            Next
        End If
        ' Widths are recalculated after every rebuild, because the cell contents change with the
        ' ligand and the data.
        Me.AdjustListviewColumnWidths(Me._concentrationListView)
        ' Selection is applied before EndUpdate so the list repaints once with the new row
        ' highlighted. Both branches end the update started above.
        If selectNewRow Then
            If sortedItem IsNot Nothing Then
                Me._concentrationListView.SelectedItems.Clear()
                sortedItem.Selected = True
            End If
            Me._concentrationListView.EndUpdate()
        Else
            Me._concentrationListView.EndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' A width of -2 makes a WinForms ListView size a column to fit its header and contents, except
    ''' that the last column is stretched to fill the remaining space. The temporary empty column
    ''' takes that last place, so every real column gets its content width, and it is then removed.
    ''' </summary>
    Private Sub AdjustListviewColumnWidths(ByVal listview As ListView)
        ' Add a column then remove to adjust the columns in the table.
        Dim columnHeader As New System.Windows.Forms.ColumnHeader
        Dim i As Integer
        columnHeader.Text = ""
        listview.Columns.Add(columnHeader)
        For i = 0 To listview.Columns.Count - 1
            listview.Columns(i).Width = -2
        Next i
        listview.Columns.Remove(columnHeader)
    End Sub

    ''' <summary>
    ''' Returns the index of the first row whose shown text equals timePoint, or -1. It is used to
    ''' locate the "Curve start" row.
    ''' </summary>
    Private Function GetConcListIndex(ByVal timePoint As String) As Integer
        Dim listviewItem As System.Windows.Forms.ListViewItem
        For Each listviewItem In Me._concentrationListView.Items
            If listviewItem.Text.Equals(timePoint) Then
                Return listviewItem.Index
            End If
        Next listviewItem
        Return -1
    End Function

    ''' <summary>
    ''' Matches rows by the unscaled time stored in their Tag, using exact equality. A result of -1
    ''' tells PopulateConcentrationTable to add a row, so times that differ only slightly get
    ''' separate rows.
    ''' </summary>
    Private Function GetConcListIndex(ByVal timePoint As Double) As Integer
        Dim listviewItem As System.Windows.Forms.ListViewItem
        For Each listviewItem In Me._concentrationListView.Items
            If CType(listviewItem.Tag, Double) = timePoint Then
                Return listviewItem.Index
            End If
        Next listviewItem
        Return -1
    End Function

    ''' <summary>
    ''' Column 0 is "Time", followed by one column per visible curve titled with the curve name.
    ''' Header text is the only link between a column and its curve in the populate, edit and delete
    ''' code.
    ''' </summary>
    Private Sub InitializeConcentrationTable()
        Dim curveCount As Integer = 0
        Dim curve As Curve
        Me._concentrationListView.Columns.Clear()
        Me._concentrationListView.Columns.Add("Time", 20, HorizontalAlignment.Right)
        For Each curve In Me._competitionItem.VisibleCurves(True)
            curveCount += 1
            Me._concentrationListView.Columns.Add(curve.Name, 40, HorizontalAlignment.Right)
        Next curve
    End Sub

    ''' <summary>
    ''' Fills the result table with one row per FitResults entry, keyed by curve name. Column 0
    ''' holds the key and each following column holds one result. Rows are added in dictionary
    ''' order, and _resultListView_ColumnClick can re-sort them.
    ''' </summary>
    Friend Sub UpdateResults()
        Dim newItem As Boolean = True

        Me._resultListView.BeginUpdate()
        ' Clear listview otherwise the fitted result parameters will append.
        ClearResultsListview()
        ' The two placeholder columns from ClearResultsListview are removed here so the real
        ' result columns replace them.
        If Me._competitionItem.HasResults Then
            Me._resultListView.Clear()
            Me._resultListView.Columns.Add("Curve name", -2, HorizontalAlignment.Left)
            For Each de As DictionaryEntry In Me._competitionItem.FitResults
                Dim resultList As ArrayList = CType(de.Value, ArrayList)
                ' The array is declared with resultList.Count as its upper bound, giving one extra
                ' slot: with 3 results the indices run 0 to 3, and index 0 holds the curve name.
                Dim resultItemValues(resultList.Count) As String
                resultItemValues(0) = CType(de.Key, String)
                Dim i As Integer = 1
                For Each result As Result In resultList
                    ' Only the first entry creates column headers, written as "name (unit)" when
                    ' the result has a unit. Later entries fill columns purely by position, so
                    ' every entry must list the same results in the same order as the first.
                    If newItem Then
                        ' Results flagged by UseScientificNotation use the scientific number
                        ' format and all others use the normal format. When errors are shown, the
                        ' error is always scientific and is appended as "value (±error)".
                        If Not KineticsCompetition.UseScientificNotation(result.Name) Then
                            Dim resultStr As String
                            If result.HasUnit Then
                                resultStr = String.Format("{0} ({1})", result.Name, result.Unit)
                            Else
                                resultStr = result.Name
                            End If
                            Dim resultValue As String = result.Value.ToString(_preferences.NumberFormat)
                            If Me._competitionItem.ShowErrors AndAlso result.HasErrorMeasure Then
                                resultValue = String.Format("{0} (±{1})", resultValue, result.ErrorMeasure.ToString(_preferences.NumberFormatScientific))
                            End If
                            Me._resultListView.Columns.Add(resultStr, -2, HorizontalAlignment.Right)
                            resultItemValues(i) = resultValue
                            i = i + 1
                        Else
                            Dim resultStr As String
                            If result.HasUnit Then
                                resultStr = String.Format("{0} ({1})", result.Name, result.Unit)
                            Else
                                resultStr = result.Name
                            End If
                            Dim resultValue As String = result.Value.ToString(_preferences.NumberFormatScientific)
                            If Me._competitionItem.ShowErrors AndAlso result.HasErrorMeasure Then
                                resultValue = String.Format("{0} (±{1})", resultValue, result.ErrorMeasure.ToString(_preferences.NumberFormatScientific))
                            End If
                            Me._resultListView.Columns.Add(resultStr, -2, HorizontalAlignment.Right)
                            resultItemValues(i) = resultValue
                            i = i + 1
                        End If
                    Else
                        If Not KineticsCompetition.UseScientificNotation(result.Name) Then
                            Dim resultValue As String = result.Value.ToString(_preferences.NumberFormat)
                            If Me._competitionItem.ShowErrors AndAlso result.HasErrorMeasure Then
                                resultValue = String.Format("{0} (±{1})", resultValue, result.ErrorMeasure.ToString(_preferences.NumberFormatScientific))
                            End If
                            resultItemValues(i) = resultValue
                            i = i + 1
                        Else
                            Dim resultValue As String = result.Value.ToString(_preferences.NumberFormatScientific)
                            If Me._competitionItem.ShowErrors AndAlso result.HasErrorMeasure Then
                                resultValue = String.Format("{0} (±{1})", resultValue, result.ErrorMeasure.ToString(_preferences.NumberFormatScientific))
                            End If
                            resultItemValues(i) = resultValue
                            i = i + 1
                        End If
                    End If
                Next result

                Dim resultItem As New System.Windows.Forms.ListViewItem(resultItemValues)
                Me._resultListView.Items.Add(resultItem)
                ' After the first row, the header-building branches are skipped.
                newItem = False
            Next de
            Me.AdjustListviewColumnWidths(Me._resultListView)
            ' Finalize is offered only for an unfinalized run with results. Residuals become
            ' available as soon as results exist.
            Me._finalizeButton.Enabled = Not Me._competitionItem.Finalized
            Me._residualsButton.Enabled = True
        Else
            ' Without results there is nothing to finalize or to show residuals for.
            Me._finalizeButton.Enabled = False
            Me._residualsButton.Enabled = False
        End If
        Me._resultListView.EndUpdate()
    End Sub

    ' Use this function if curves are refined/cutted outside the kinetics object by
    ' using the "Curve information"-dialog from "Trace". This also means that no Undo
    ' are possible. Input data to the competition object is expected to be up-to-date at
    ' this stage.
    Friend Sub UpdateConcentrationTable()
        ' Rebuilds rows only and keeps the existing columns, so the set of visible curves must be
        ' the same as when the columns were built.
        PopulateConcentrationTable(Me._ligand2ConcStep, False)
    End Sub

    ''' <summary>
    ''' Locks this form and shows a wait cursor while Add change works. During a fit the main GUI is
    ''' locked separately through IMainGUI.EnableGUI.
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

    Private Sub EnableFitControls(ByVal enable As Boolean)
        Me._fitArgumentsButton.Enabled = enable
        Me._back2Button.Enabled = enable
        ' Settings and Back follow the enable flag even for a finalized run, so its settings and
        ' earlier steps can still be viewed. Model, Clear, Fit, Residuals and Show errors are
        ' forced off once the run is finalized.
        If Me._competitionItem.Finalized = True Then
            enable = False
        End If
        Me._modelComboBox.Enabled = enable
        Me._clearButton.Enabled = enable
        Me._fitButton.Enabled = enable
        Me._residualsButton.Enabled = enable AndAlso Me._competitionItem.HasResults
        Me._showErrorCheckBox.Enabled = enable
    End Sub

    ''' <summary>
    ''' Called whenever fit input changes: it empties the result list, drops the run's fitted
    ''' results, disables Finalize and Residuals, and refreshes the overview.
    ''' </summary>
    Private Sub ClearFittedDataAndUpdateGUI()
        ClearResultsListview()
        Me._competitionItem.ClearFittedResults()
        Me._finalizeButton.Enabled = False
        Me._residualsButton.Enabled = False
        ' Opening a run goes through this method during Initialize, and the guard keeps that from
        ' marking the run as changed.
        If Not _initializing Then
            Me._competitionItem.IsDirty = True
        End If
        Me._competitionItem.IMainGUI.PopulateOverviewGUI()
    End Sub

    ''' <summary>
    ''' Leaves an empty result list with two placeholder columns, "Curve name" and "Result".
    ''' </summary>
    Private Sub ClearResultsListview()
        Me._resultListView.Clear()
        Me._resultListView.Columns.Add("Curve name", 60, HorizontalAlignment.Left)
        Me._resultListView.Columns.Add("Result", 60, HorizontalAlignment.Right)
        AdjustListviewColumnWidths(_resultListView)
    End Sub


    ''' <summary>
    ''' Writes an edited cell value into the run for the current ligand. The column header supplies
    ''' the curve name. The time is the curve's XMin for the start row and the row Tag otherwise, so
    ''' the value lands on the change the row was built from.
    ''' </summary>
    Private Sub UpdateTimeConcValue(ByVal row As Integer, ByVal column As Integer, ByVal value As Double)
        Dim curveName As String = Me._concentrationListView.Columns(column).Text
        Dim time As Double
        If Me._concentrationListView.Items(row).Text.Equals(_CURVE_START) Then
            ' Use min Xaxis value for curve.
            time = Me._competitionItem.GetCurve(curveName).XMin
        Else
            ' Get the time value in seconds.
            time = CDbl(CType(Me._concentrationListView.Items(row).Tag, Double))
        End If
        ' Only the run is updated. The caller reformats the cell text itself instead of rebuilding
        ' the grid.
        Me._competitionItem.ConcentrationChangeUpdate(Me._ligand2ConcStep, curveName, time, value, True)
    End Sub

    ''' <summary>
    ''' Finds the curve and time the same way as UpdateTimeConcValue. ConcentrationChangeRemove
    ''' returns False when the change cannot be removed, and the message below then names the curve
    ''' start concentration.
    ''' </summary>
    Private Sub RemoveTimeConcValue(ByVal row As Integer, ByVal column As Integer)
        Dim curveName As String = _concentrationListView.Columns(column).Text
        Dim time As Double
        If Me._concentrationListView.Items(row).Text.Equals(_CURVE_START) Then
            ' Use min Xaxis value for curve.
            time = Me._competitionItem.GetCurve(curveName).XMin
        Else
            ' Get the time value in seconds.
            time = CDbl(Me._concentrationListView.Items(row).Tag)
        End If
        If (Not Me._competitionItem.ConcentrationChangeRemove(Me._ligand2ConcStep, curveName, time)) Then
            MsgBox("It is not allowed to remove the curve start concentration.", MsgBoxStyle.Information, "TraceDrawer")
        End If
    End Sub

    ''' <summary>
    ''' Turns the chart cursors off and links no text boxes to them.
    ''' </summary>
    Private Sub HideCursors()
        Me._competitionItem.IMainGUI.ShowChartCursors(False, 0, "", Nothing, False, 0, "", Nothing, True)
    End Sub

    ''' <summary>
    ''' Shows the two cut cursors on the chart, each with its label and linked text box.
    ''' </summary>
    Private Sub ShowCutCursors()
        Dim useCurrent As Boolean
        Dim lowLimit As Double
        Dim highLimit As Double
        Try
            ' Both boxes must parse: the start box's value becomes the first cursor position and
            ' the end box's value the second, with useCurrent False.
            If Double.TryParse(Me._cutStartTextBox.Text, Globalization.NumberStyles.Any, _
                    Globalization.NumberFormatInfo.CurrentInfo, highLimit) AndAlso _
                    Double.TryParse(Me._cutEndTextBox.Text, Globalization.NumberStyles.Any, _
                    Globalization.NumberFormatInfo.CurrentInfo, lowLimit) Then
                useCurrent = False
            Else
                ' If either box is empty or not numeric, fixed default positions are passed and
                ' useCurrent is True.
                highLimit = 0
                lowLimit = 10
                useCurrent = True
            End If
            Me._competitionItem.IMainGUI.ShowChartCursors(True, highLimit, "Cut start", Me._cutStartTextBox, True, lowLimit, "Cut end", Me._cutEndTextBox, useCurrent)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a single cursor at the time box value, or at 0 when the text is not numeric, linked to
    ''' _timeTextBox. The second cursor stays off.
    ''' </summary>
    Private Sub ShowConcentrationCursor()
        Dim timePosition As Double
        If Not (Double.TryParse(Me._timeTextBox.Text, Globalization.NumberStyles.Any, _
                Globalization.NumberFormatInfo.CurrentInfo, timePosition)) Then
            timePosition = 0
        End If
        Me._competitionItem.IMainGUI.ShowChartCursors(True, timePosition, "Concentration change", Me._timeTextBox, False, 0, "", Nothing, False)
    End Sub

    ''' <summary>
    ''' Checks one ligand's changes across the visible curves before leaving its step or fitting.
    ''' Two rules apply: every curve's first change must have concentration 0, and some curve must
    ''' have at least two changes with a non-zero value among them. For example, curves A [0, 1e-6]
    ''' and B [0] pass, while B [1e-6] alone breaks both rules and both messages appear in one box.
    ''' </summary>
    Private Function CheckConcentrationChanges(ByVal ligand2 As Boolean, ByVal fitModel As KineticsCompetition.CompetitionFitModel) As Boolean
        Dim concentrationChangeList As ArrayList
        Dim concentrationChange As ConcentrationChange
        Dim curve As Curve
        Dim startConcNonZero As Boolean
        Dim otherLigandZeroConc As Boolean
        Dim curvesWithStartConc As String = ""
        Dim sb As New System.Text.StringBuilder
        Dim i As Integer
        Dim ZeroConcAllowed As Boolean = False
        Dim usesLigand2 As String
        For Each curve In Me._competitionItem.VisibleCurves(True)
            concentrationChangeList = CType(Me._competitionItem.ConcentrationChanges(ligand2).Item(curve.Name), ArrayList)
            ' Index 0 is read without a count check, so every visible curve needs at least its
            ' start entry for this ligand.
            If CType(concentrationChangeList(0), ConcentrationChange).Concentration <> 0 Then
                startConcNonZero = True
                curvesWithStartConc = String.Concat(curvesWithStartConc, vbLf, curve.Name)
            End If
            ' A curve with only its start entry never satisfies the non-zero rule, even when that
            ' entry is non-zero.
            If concentrationChangeList.Count >= 2 Then
                For i = 0 To concentrationChangeList.Count - 1
                    concentrationChange = CType(concentrationChangeList(i), ConcentrationChange)
                    If concentrationChange.Concentration <> 0 Then
                        ZeroConcAllowed = True
                        Exit For
                    End If
                Next i
            End If
        Next curve

        ' The non-zero rule fails only when no visible curve met it.
        If Not ZeroConcAllowed Then
            otherLigandZeroConc = True
        End If

        ' The blank-line separator is added only when an earlier message is already in the
        ' builder.
        If startConcNonZero Then
            If sb.Length > 0 Then
                sb.Append(vbLf)
                sb.Append(vbLf)
            End If
            sb.Append("All curves must start with a baseline using zero concentration:")
            sb.Append(curvesWithStartConc)
        End If
        If otherLigandZeroConc Then
            If sb.Length > 0 Then
                sb.Append(vbLf)
                sb.Append(vbLf)
            End If
            If (Not ligand2) Then
                usesLigand2 = "ligand 1"
            Else
                usesLigand2 = "ligand 2"
            End If
            ' The message names the ligand being checked, taken from the ligand2 argument.
            sb.Append(String.Format("At least one non-zero concentration of {0} must be defined in the curve set.", usesLigand2))
        End If
        ' False keeps the user in the current step, or stops the fit before it starts.
        If startConcNonZero OrElse otherLigandZeroConc Then
            ' The starting point in all curves must be with zero ligand concentration.
            MsgBox(sb.ToString(), MsgBoxStyle.Information, "TraceDrawer")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Locks the inputs of a finalized run. Next, Back, Settings, Residuals and Show errors are
    ''' left as they are, and OnCurveSelectionChanged returns early for finalized runs, so Add
    ''' change and Cut data are not re-enabled by a selection change.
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
        Me._signalPropertyValueTextBoxEx.Enabled = False
    End Sub

    ''' <summary>
    ''' Runs when a grid cell edit ends. The typed text is applied to the run for the current
    ''' ligand, and the fit is cleared.
    ''' </summary>
    Private Sub _concentrationListView_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _concentrationListView.OnSubItemEndEditing
        Dim newValue As Double
        Try
            ' Unchanged text returns without touching the run or the fit results.
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then
                Exit Sub
            End If
            ' First check if this the start column (time).
            If e.SubItemIndex > 0 Then
                ' Emptying a cell deletes this curve's change at this row, and the edit is
                ' cancelled.
                If e.DisplayText.Length < 1 Then
                    RemoveTimeConcValue(e.Item.Index, e.SubItemIndex)
                    e.Cancel = True
                Else
                    ' A number updates the run and is shown back in the scientific format.
                    ' Anything else shows a message, returns focus to the edit box and cancels the
                    ' edit.
                    If StringToDouble(e.DisplayText, newValue) Then
                        UpdateTimeConcValue(e.Item.Index, e.SubItemIndex, newValue)
                        ' Only use as much prefix as fits.
                        e.DisplayText = newValue.ToString(_preferences.NumberFormatScientific)
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        Me._concentrationListViewEditTextBox.Focus()
                        e.Cancel = True
                    End If
                End If
            End If
            ' Every changed text reaches this line, including a rejected non-numeric entry, so the
            ' fit results are cleared in that case too.
            ClearFittedDataAndUpdateGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationListView_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _concentrationListView.OnSubItemClicked
        Try
            ' The "time" column editing is not allowed.
            If e.SubItemIndex <> 0 Then
                ' The edit box is opened over the clicked cell only for curve columns.
                Me._concentrationListView.StartEditing(Me._concentrationListViewEditTextBox, e.Item, e.SubItemIndex)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ' This event will be triggered before KeyPress. And the KeyPress makes no 
    ' difference from that here.The KeyDown event will generate key data and a 
    ' better control will be achieved.
    Private Sub _concentrationListViewEditTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _concentrationListViewEditTextBox.KeyDown
        ' Makes the edit box behave like a spreadsheet cell. Arrow keys, Enter and Tab commit the
        ' current cell through EndEditing(True) and then reopen the editor on a neighbouring cell.
        ' Column 0 is never a target, so the columns that can be edited run from 1 to columnCount
        ' - 1.
        Dim lastItem As System.Windows.Forms.ListViewItem
        Dim lastSubitem As Integer
        Dim caretPosition As Integer
        Dim handleKeyEvent As Boolean = True
        ' Move to next or previous element.
        Dim nextItem As System.Windows.Forms.ListViewItem = Nothing
        Dim nextSubItem As Integer
        Dim itemCount As Integer
        Dim columnCount As Integer
        Dim newLineSelected As Boolean = False

        Try
            lastItem = Me._concentrationListView.LastEditedItem
            lastSubitem = Me._concentrationListView.LastEditedSubItem
            itemCount = Me._concentrationListView.Items.Count
            ' The column count is taken from the edited row's sub-items.
            columnCount = lastItem.SubItems.Count
            ' The caret position decides whether Left and Right move inside the text or move to
            ' another cell.
            caretPosition = Me._concentrationListViewEditTextBox.SelectionStart

            ' Find out which key is pressed.
            Select Case e.KeyCode
                ' Up moves only after EndEditing succeeds. On the top row, focus goes back to the
                ' grid.
                Case Keys.Up
                    ' Go to previous row if there is one.
                    If Me._concentrationListView.EndEditing(True) Then
                        If lastItem.Index > 0 Then
                            nextItem = Me._concentrationListView.Items(lastItem.Index - 1)
                            nextSubItem = lastSubitem
                            newLineSelected = True
                        Else
                            Me._concentrationListView.Focus()
                        End If
                    End If

                ' Down and Enter move to the same column on the next row. On the last row, focus
                ' goes back to the grid.
                Case Keys.Down, Keys.Enter
                    ' Go to next row if there is one.
                    If Me._concentrationListView.EndEditing(True) Then
                        If lastItem.Index < itemCount - 1 Then
                            nextItem = Me._concentrationListView.Items(lastItem.Index + 1)
                            nextSubItem = lastSubitem
                            newLineSelected = True
                        Else
                            Me._concentrationListView.Focus()
                        End If

                    End If

                ' Tab moves to the next column, or to column 1 of the next row. On the last cell
                ' of the last row nothing moves.
                Case Keys.Tab
                    ' Go to next column (or first column of the next row if the last column is selected).
                    ' Don´t use the tab standard behavior.
                    If Me._concentrationListView.EndEditing(True) Then
                        If lastSubitem < columnCount - 1 Then
                            nextItem = lastItem
                            nextSubItem = lastSubitem + 1
                            newLineSelected = True
                        Else
                            If lastItem.Index + 1 < itemCount Then
                                nextItem = Me._concentrationListView.Items(lastItem.Index + 1)
                                nextSubItem = 1
                                newLineSelected = True
                            End If
                        End If
                    End If

                ' Left leaves the cell only with the caret at position 0. It wraps to the last
                ' column of the previous row, and from column 1 of the first row to the last cell
                ' of the last row.
                Case Keys.Left
                    ' Go to previous column (or last column if first in column is selected).
                    If caretPosition <> 0 Then
                        handleKeyEvent = False
                    Else
                        If Me._concentrationListView.EndEditing(True) Then
                            If lastSubitem > 1 Then
                                ' No "time" column.
                                nextItem = lastItem
                                nextSubItem = lastSubitem - 1
                                newLineSelected = True
                            Else
                                If lastItem.Index > 0 Then
                                    nextItem = Me._concentrationListView.Items(lastItem.Index - 1)
                                    nextSubItem = columnCount - 1
                                    newLineSelected = True
                                Else
                                    ' First coulumn and first row.
                                    nextItem = Me._concentrationListView.Items(itemCount - 1)
                                    nextSubItem = columnCount - 1
                                    newLineSelected = True
                                End If
                            End If
                        End If
                    End If

                ' Right leaves the cell only with the caret at the end of the text. It wraps to
                ' column 1 of the next row, and from the last cell of the last row to column 1 of
                ' row 0.
                Case Keys.Right
                    ' Go to next (or first if last is selected).
                    If Me._concentrationListViewEditTextBox.Text.Length > caretPosition Then
                        handleKeyEvent = False
                    Else
                        If Me._concentrationListView.EndEditing(True) Then
                            If lastSubitem < columnCount - 1 Then
                                nextItem = lastItem
                                nextSubItem = lastSubitem + 1
                                newLineSelected = True
                            Else
                                If lastItem.Index < itemCount - 1 Then
                                    nextItem = Me._concentrationListView.Items(lastItem.Index + 1)
                                    nextSubItem = 1
                                    newLineSelected = True
                                Else
                                    ' Last column and last element.
                                    nextItem = Me._concentrationListView.Items(0)
                                    nextSubItem = 1
                                    newLineSelected = True
                                End If
                            End If
                        End If
                    End If

                ' Every other key is left to the text box.
                Case Else
                    handleKeyEvent = False
            End Select
            ' Handled is True only for the keys treated above, so the text box does not also act
            ' on them, for example by moving focus on Tab.
            e.Handled = handleKeyEvent
            If newLineSelected Then
                ' Row selection changes only when the target row differs. That change fires the
                ' grid's SelectedIndexChanged, which moves the time marker and the chart
                ' selection.
                If lastItem.Index <> nextItem.Index Then
                    ' Only change row selection if there is a new row selected.
                    Me._concentrationListView.BeginUpdate()
                    Me._concentrationListView.SelectedItems.Clear()
                    Me._concentrationListView.Items(nextItem.Index).Selected = True
                    Me._concentrationListView.Select()
                    Me._concentrationListView.EndUpdate()
                End If
                ' Start editing before "_concentrationListView_SubItemClicked" is triggered and
                ' prevets the edit control from starting.
                Me._concentrationListView.StartEditing(Me._concentrationListViewEditTextBox, nextItem, nextSubItem)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub


    Private Sub _concentrationListViewEditTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListViewEditTextBox.TextChanged
        Try
            ' Every keystroke in the cell editor passes through CheckNumericInput.
            CheckNumericInput(Me._concentrationListViewEditTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting a row highlights on the chart the curves that have a change at that row's time,
    ''' and draws a thin full-height band (_timeMarker) at that time.
    ''' </summary>
    Private Sub _concentrationListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListView.SelectedIndexChanged
        Dim concChangeList As ArrayList
        Dim tempCurves As New System.Collections.ArrayList()
        Dim isStart As Boolean = False
        Dim concentrationKey As DictionaryEntry
        Dim timeValue As Double
        Dim curveName As String
        Dim curve As Curve
        Dim zedGraphControl As ZedGraph.ZedGraphControl

        Try
            zedGraphControl = Me._competitionItem.IMainGUI.GetChart
            ' With no row selected, or in the fit step where the concentrations group is hidden,
            ' only the marker is removed from the chart.
            If Me._concentrationListView.SelectedItems.Count = 0 OrElse _
                Not _concentrationsGroupBox.Visible Then
                ' Remove "time marker" if it is shown and return.
                If Not _timeMarker Is Nothing AndAlso _
                    zedGraphControl.GraphPane.GraphObjList.IndexOf(_timeMarker) >= 0 Then
                    zedGraphControl.GraphPane.GraphObjList.Remove(_timeMarker)
                    zedGraphControl.Refresh()
                End If
                Exit Sub
            End If
            ' Find the curves that will use this concentration.
            ' Get the time marker.
            If Me._concentrationListView.SelectedItems(0).Text.Equals(_CURVE_START) Then
                ' For the start row, every curve in ConcentrationChanges is selected. timeValue
                ' starts at Double.MaxValue so the loop lowers it to the smallest XMin among those
                ' curves, which puts the marker at the earliest curve start.
                isStart = True
                timeValue = Double.MaxValue
            Else
                timeValue = CType(Me._concentrationListView.SelectedItems(0).Tag, Double)
            End If
            For Each concentrationKey In Me._competitionItem.ConcentrationChanges(_ligand2ConcStep)
                curveName = CType(concentrationKey.Key, String)
                concChangeList = CType(concentrationKey.Value, ArrayList)
                ' ArrayList.BinarySearch needs the list sorted in the order its comparer uses. A
                ' non-negative result means a change at exactly this time exists; the probe's
                ' concentration of 0 plays no part in the match.
                If concChangeList.BinarySearch(New ConcentrationChange(timeValue, 0)) >= 0 OrElse isStart Then
                    ' Time value is found in this list.
                    curve = Me._competitionItem.GetCurve(curveName)
                    tempCurves.Add(curve)
                    ' Make sure it is always the lowest start value.
                    If isStart AndAlso curve.XMin < timeValue Then
                        timeValue = curve.XMin
                    End If
                End If
            Next concentrationKey
            ' Select the curves attached to the selected item.
            For Each curve In Me._competitionItem.Curves
                ' Curves without a change at this time are deselected, so the chart selection
                ' matches the selected row.
                If tempCurves.IndexOf(curve) >= 0 Then
                    curve.ZedGraphSelected = True
                Else
                    curve.ZedGraphSelected = False
                End If
            Next curve

            ' Update the graph "time marker".
            If _timeMarker Is Nothing Then
                ' One BoxObj is reused for every selection and is added to the pane's object list
                ' only when it is not already there.
                _timeMarker = New BoxObj
            End If
            ' X is in axis units and Y is a fraction of the chart, so Y 0 with height 1 spans the
            ' full plot height at any zoom.
            _timeMarker.Location.CoordinateFrame = ZedGraph.CoordType.XScaleYChartFraction
            _timeMarker.ZOrder = ZedGraph.ZOrder.D_BehindAxis
            _timeMarker.Border.IsVisible = False
            _timeMarker.Fill.Color = _preferences.SelectedColor
            ' The width is 1/200 of the visible x range, and the marker is centred on the time in
            ' display units. For example, with an axis from 0 to 400, a scale value of 1 and time
            ' 100, the width is 2 and X runs from 99 to 101.
            _timeMarker.Location.Width = (zedGraphControl.GraphPane.XAxis.Scale.Max - zedGraphControl.GraphPane.XAxis.Scale.Min) / 200
            _timeMarker.Location.X = (timeValue / Run.GetXUnitScaleValue(Me._competitionItem.XAxisUnit)) - (_timeMarker.Location.Width / 2)
            _timeMarker.Location.Y = 0
            _timeMarker.Location.Height = 1
            If zedGraphControl.GraphPane.GraphObjList.IndexOf(_timeMarker) < 0 Then
                zedGraphControl.GraphPane.GraphObjList.Add(_timeMarker)
            End If

            ' The selection state is refreshed and a selection change is simulated, so the main
            ' grid and the Add and Cut buttons follow the new chart selection.
            ' OnCurveSelectionChanged ignores the call unless the current run is this one.
            Me._competitionItem.IMainGUI.RefreshSelectionState()
            ' Update the mainform grid by faking that the selection has been changed.
            Me.OnCurveSelectionChanged(_runCollection.CurrentRun)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationListView_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListView.LostFocus
    End Sub

    ''' <summary>
    ''' Re-running the handler restores the marker and the chart selection when the grid regains
    ''' focus.
    ''' </summary>
    Private Sub _concentrationListView_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListView.GotFocus
        Try
            ' When the _concentrationListView is selected then _concentrationListView_SelectedIndexChanged
            ' may not be triggered by GotFocus when tabs are changed.
            Me._concentrationListView_SelectedIndexChanged(Me._concentrationListView, New System.EventArgs)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both menu items need a selected row and an unfinalized run.
    ''' </summary>
    Private Sub _concentrationListviewContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListviewContextMenu.Popup
        Try
            If Me._concentrationListView.SelectedIndices.Count > 0 Then
                Me._enterCurveConMenuItem.Enabled = True
                Me._deleteConcMenuItem.Enabled = True
            Else
                Me._enterCurveConMenuItem.Enabled = False
                Me._deleteConcMenuItem.Enabled = False
            End If
            If Me._competitionItem.Finalized Then
                Me._enterCurveConMenuItem.Enabled = False
                Me._deleteConcMenuItem.Enabled = False
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected row's change from every curve. Each column header text is passed as a
    ''' curve name, with Double.MinValue as the time for the start row or the row Tag otherwise. A
    ''' single message is shown if any removal returns False. The grid is then rebuilt and the
    ''' selection handler re-run to update the marker.
    ''' </summary>
    Private Sub _deleteConcMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _deleteConcMenuItem.Click
        Dim curveColumn As ColumnHeader
        Dim timeValue As Double
        Dim notRenamved As Boolean

        Try
            ' The selected row is read again for every column, so a row must be selected; the
            ' Popup handler disables the item when none is.
            For Each curveColumn In Me._concentrationListView.Columns
                If Me._concentrationListView.SelectedItems(0).Text.Equals(_CURVE_START) Then
                    timeValue = Double.MinValue
                Else
                    timeValue = CType(Me._concentrationListView.SelectedItems(0).Tag, Double)
                End If
                ' This function adds only those curvefiles that contain the concentration change.
                ' And that is all that should be removed.
                If Not Me._competitionItem.ConcentrationChangeRemove(Me._ligand2ConcStep, curveColumn.Text, timeValue) Then
                    notRenamved = True
                End If
            Next curveColumn
            If notRenamved Then
                MsgBox("It is not allowed to remove the curve start concentration", MsgBoxStyle.Information, "TraceDrawer")
            End If
            ClearFittedDataAndUpdateGUI()
            PopulateConcentrationTable(Me._ligand2ConcStep, False)
            _concentrationListView_SelectedIndexChanged(_concentrationListView, New System.EventArgs)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each visible curve's LigandConcentration property into that curve's change at the
    ''' selected row's time, for the current ligand. For the start row, each curve's own XMin is
    ''' used as the time.
    ''' </summary>
    Private Sub _enterCurveConMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _enterCurveConMenuItem.Click
        Dim curve As Curve
        Dim timeValue As Double

        Try
            If Me._concentrationListView.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            If Me._concentrationListView.SelectedItems(0).Text.Equals(_CURVE_START) Then
                For Each curve In Me._competitionItem.VisibleCurves(True)
                    timeValue = curve.XMin
                    Me._competitionItem.ConcentrationChangeUpdate(Me._ligand2ConcStep, curve.Name, timeValue, curve.LigandConcentration, False)
                Next curve
            Else
                timeValue = CType(Me._concentrationListView.SelectedItems(0).Tag, Double)
                For Each curve In Me._competitionItem.VisibleCurves(True)
                    Me._competitionItem.ConcentrationChangeUpdate(Me._ligand2ConcStep, curve.Name, timeValue, curve.LigandConcentration, False)
                Next curve
            End If
            ClearFittedDataAndUpdateGUI()
            PopulateConcentrationTable(Me._ligand2ConcStep, False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _showErrorCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _showErrorCheckBox.CheckedChanged
        Try
            ' Setting Checked in Initialize fires this handler, and the guard makes that call a
            ' no-op.
            If Me._initializing Then
                Exit Sub
            End If
            ' The flag is stored on the run so UpdateResults, and any later view of the run, uses
            ' it.
            Me._competitionItem.ShowErrors = Me._showErrorCheckBox.Checked
            UpdateResults()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _finalizedButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _finalizeButton.Click
        Try
            ' The run is marked finalized before the controls are locked. FinalizeGUI also
            ' disables this button, so it cannot be pressed again.
            Me._competitionItem.SetAsFinalized()
            FinalizeGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub OnRunSelectionChanged(ByVal run As Run)
        ' Events for other runs are ignored.
        If run IsNot Me._competitionItem Then
            Exit Sub
        End If
        ' Restores the chart's Y zero line from this run's ShowResiduals flag, using the same rule
        ' as _residualsButton_Click, so switching back to this run shows the same chart state.
        Me._competitionItem.IMainGUI.GetChart().GraphPane.YAxis.MajorGrid.IsZeroLine = Me._competitionItem.ShowResiduals
        Me._competitionItem.IMainGUI.GetChart().Refresh()
    End Sub

    Private Sub OnCurveSelectionChanged(ByVal run As Run)
        If run IsNot Me._competitionItem Then
            Exit Sub
        End If
        ' A finalized run keeps Add change and Cut data disabled whatever the selection is.
        If Me._competitionItem.Finalized Then
            Exit Sub
        End If
        Me._addConcButton.Enabled = Me._competitionItem.IMainGUI.GetSelectedCurves().Count > 0
        Me._cutDataButton.Enabled = Me._competitionItem.IMainGUI.GetSelectedCurves().Count > 0
    End Sub

    ''' <summary>
    ''' A visibility change alters the visible curve set, which defines the grid columns and the fit
    ''' input. The grid is rebuilt and the fit arguments are reset to defaults.
    ''' </summary>
    Private Sub OnCurveVisibilityChanged(ByVal run As Run)
        Dim doNotShow As Boolean
        Dim dialog As New MsgBoxCheck()
        Const CUT_DO_NOT_SHOW As String = "KineticArgumentsToDefaultDoNotShow"
        If run IsNot Me._competitionItem Then
            Exit Sub
        End If

        ' The notice is skipped once the session state holds the key. The key is added only after
        ' the user ticks the box in the dialog, which writes doNotShow.
        If Not _sessionState.TryGetState(CUT_DO_NOT_SHOW, doNotShow) Then
            dialog.ShowDialog("The fit arguments are set to default values.", _
                        MessageBoxIcon.Information, "TraceDrawer", doNotShow, Me.ParentForm)
        End If
        If doNotShow Then
            _sessionState.AddState(CUT_DO_NOT_SHOW, True)
        End If
        ' When a curve visibility is changed always set the fitarguments to the default ones.
        Me._competitionItem.UpdateConcentrationChanges()
        ' Columns are rebuilt before repopulating, because the rows are matched to columns by
        ' curve name.
        InitializeConcentrationTable()
        PopulateConcentrationTable(Me._ligand2ConcStep, False)
        ' Default arguments for the current model replace the old ones, and the fit is then
        ' cleared because its input has changed.
        Me._competitionItem.FitArguments = Me._competitionItem.GetDefaultFitValues(Me._competitionItem.FitModel)
        ClearFittedDataAndUpdateGUI()
    End Sub

    Private Sub _fitArgumentsButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fitArgumentsButton.Click
        Dim argDialog As CompetitionFitDialog

        Try
            argDialog = New CompetitionFitDialog(Me._competitionItem)
            ' Only OK clears the results. Cancel keeps the existing fit.
            If argDialog.ShowDialog(Me._kineticsTabPage.FindForm()) = DialogResult.OK Then
                ClearFittedDataAndUpdateGUI()
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fits all curves with the model selected in the combo after both ligands pass
    ''' CheckConcentrationChanges. The results are then shown, and the progress form and main GUI
    ''' are always restored.
    ''' </summary>
    Private Sub _fitButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fitButton.Click
        Dim fitProgressForm As ProgressForm = Nothing

        Try
            ' The main GUI stays locked for the whole fit. The Finally block re-enables it on
            ' every exit, including the early Exit Sub lines.
            Me._competitionItem.IMainGUI.EnableGUI(False)
            ' Results are cleared before any check, so a rejected fit leaves no old results on
            ' display.
            ClearFittedDataAndUpdateGUI()
            If Me._competitionItem.Curves.Count = 0 Then
                MsgBox("There are no curves to fit.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If
            ' The model is read from the combo text, which PopulateModelCombo filled with enum
            ' names.
            Me._competitionItem.FitModel = CType([Enum].Parse(GetType(KineticsCompetition.CompetitionFitModel), CStr(Me._modelComboBox.SelectedItem)), KineticsCompetition.CompetitionFitModel)
            ' Ligand 1 is checked first. OrElse stops at the first failure, so only one ligand's
            ' message is shown.
            If (Not CheckConcentrationChanges(False, Me._competitionItem.FitModel)) OrElse _
                Not CheckConcentrationChanges(True, Me._competitionItem.FitModel) Then
                Exit Sub
            End If
            ' When the progress form is closed it will be disposed and a new object has to be
            ' created before you can show it again.
            fitProgressForm = New ProgressForm("Calculating curve fit...", True, True)
            ' ProgressUnknown is set because the fit reports no percentage; the bounds are still
            ' given values.
            fitProgressForm.ProgressMax = 100
            fitProgressForm.Progress = 0
            fitProgressForm.ProgressUnknown = True
            fitProgressForm.Show(Me._kineticsTabPage.FindForm())
            ' FitCurves returns only when the fit has ended and the results are stored in the run.
            ' The table and the overview are then refreshed from the run.
            Me._competitionItem.FitCurves(fitProgressForm)
            UpdateResults()
            Me._competitionItem.IMainGUI.PopulateOverviewGUI()
            Me._competitionItem.IMainGUI.EnableGUI(True)
            ' Closing and clearing the reference here means the Finally block finds Nothing and
            ' skips a second close.
            fitProgressForm.Close()
            fitProgressForm.Dispose()
            fitProgressForm = Nothing

        Catch ex As KineticException
            Me._competitionItem.IMainGUI.EnableGUI(True)
            ' Only missing fit arguments get their own message. Every other KineticException goes
            ' to OnException.
            If ex.Type = KineticException.KineticExceptionType.FitArgumentsMissing Then
                MsgBox("No fit arguments found, please check the fit settings.", MsgBoxStyle.Exclamation, "TraceDrawer")
            Else
                OnException(ex)
            End If
        Catch ex As rmathif.RMathException
            Me._competitionItem.IMainGUI.EnableGUI(True)
            ' A FittingFailed error that wraps TypeOfFitArgumentsNotCorrect gets a specific
            ' message and a log entry. The Finally block still runs after the Exit Sub. All other
            ' RMathException cases reach OnException.
            If ex.Type = rmathif.RMathException.ExceptionType.InitiationFailed Then
                If ex.InnerException IsNot Nothing AndAlso _
                    TypeOf ex.InnerException Is rmathif.RMathException Then
                    Dim rmathException As rmathif.RMathException = CType(ex.InnerException, rmathif.RMathException)
                    If rmathException.Type = rmathif.RMathException.ExceptionType.FailedToInterpretArgument Then
                        MsgBox("Failed to interpret an argument." _
                                & vbCrLf & "There is a known issue concerning zero concentration curves and the current kinetic model." _
                                & vbCrLf & "Please remove the zero concentration curve and retry." _
                                , MsgBoxStyle.Exclamation, "TraceDrawer")
                        _log.ExceptionLog(ex)
                        Exit Sub
                    End If
                End If
            End If
            OnException(ex)
        Catch ex As Exception
            OnException(ex)
        Finally
            ' Runs after every path above, so the GUI is re-enabled and a still-open progress form
            ' is closed and disposed.
            Me._competitionItem.IMainGUI.EnableGUI(True)
            If fitProgressForm IsNot Nothing Then
                fitProgressForm.Close()
                fitProgressForm.Dispose()
                fitProgressForm = Nothing
            End If
        End Try
    End Sub

    Private Sub _clearButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _clearButton.Click
        Try
            ' Same clearing as any fit input change: results, Finalize and Residuals, and the
            ' overview.
            ClearFittedDataAndUpdateGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Adds a change at the typed time and concentration to every selected curve for the current
    ''' ligand. Per-curve failures are collected into one message, and the undo point is dropped
    ''' when no curve got the change.
    ''' </summary>
    Private Sub _addConcButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _addConcButton.Click
        Dim concentration As Double
        Dim curve As Curve
        Dim exceptionCurvenames As String = ""
        Dim addedConcentration As Boolean = False
        Dim time As Double
        Try
            ' The Finally block re-enables the form, clears the fit and rebuilds the grid with the
            ' new row selected. It runs on every exit, including the early Exit Sub lines after
            ' failed input checks.
            EnableGUI(False)
            If Me._competitionItem.IMainGUI.GetSelectedCurves().Count = 0 Then
                Exit Sub
            End If
            If Not CheckNumericInput(Me._timeTextBox, time) Then
                MsgBox("Invalid time value.", MsgBoxStyle.Information, "TraceDrawer")
                Me._timeTextBox.SelectAll()
                Me._timeTextBox.Focus()
                Exit Sub
            End If
            If Not CheckNumericInput(Me._concentrationTextBox, concentration) Then
                MsgBox("Invalid concentration value.", MsgBoxStyle.Information, "TraceDrawer")
                Me._concentrationTextBox.SelectAll()
                Me._concentrationTextBox.Focus()
                Exit Sub
            End If
            ' The undo point is added once before the loop, so a single undo reverts the change on
            ' all curves.
            Me._competitionItem.IMainGUI.AddUndo(_UNDO_ADD_CONC)
            For Each curve In Me._competitionItem.IMainGUI.GetSelectedCurves()
                ' A per-curve Try lets the loop continue when one curve rejects the change.
                Try
                    ' The time given by the user is non-normalized.
                    Me._competitionItem.ConcentrationChangeAdd(Me._ligand2ConcStep, curve, time, concentration)
                    addedConcentration = True
                Catch ex As KineticException
                    ' For example, with two curves selected and one already holding a change at
                    ' that time, the other curve gets the change, the undo point is kept and the
                    ' message lists one curve.
                    If ex.Type = KineticException.KineticExceptionType.ConcentrationChangeOutsideCurve Then
                        exceptionCurvenames &= vbLf & String.Format("{0}: {1}", curve.Name, "The concentration change at the specified time is outside the curve.")
                    ElseIf ex.Type = KineticException.KineticExceptionType.OneConcentrationChangePerTimePointAllowed Then
                        exceptionCurvenames &= vbLf & String.Format("{0}: {1}", curve.Name, "The curve already have a concentration change at the specified time.")
                    End If
                End Try
            Next curve
            ' Only the concentration box is cleared. The time box keeps its text, which is what
            ' the grid rebuild uses to select the new row.
            Me._concentrationTextBox.Text = ""
            If exceptionCurvenames.Length > 0 Then
                If addedConcentration Then
                    MsgBox("Failed to add the concentration change for curves:" & exceptionCurvenames, MsgBoxStyle.Information, "TraceDrawer")
                Else
                    ' No curve took the change, so the empty undo point is removed.
                    Me._competitionItem.IMainGUI.RemoveLastAddUndoPoint()
                    MsgBox("Failed to add the concentration change:" & exceptionCurvenames, MsgBoxStyle.Information, "TraceDrawer")
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            ' Update the GUI.
            ClearFittedDataAndUpdateGUI()
            PopulateConcentrationTable(Me._ligand2ConcStep, True)
            EnableGUI(True)
        End Try
    End Sub

    Private Sub _signalPropertyValueTextBoxEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _signalPropertyValueTextBoxEx.TextChanged
        Dim value As Double
        Try
            ' Text that does not pass CheckNumericInput is ignored, and the stored value stays as
            ' it was.
            If CheckNumericInput(Me._signalPropertyValueTextBoxEx, value) Then
                ' Next and Back load the stored value into this box. The value is then unchanged,
                ' so switching steps does not clear the fit.
                If value <> Me._competitionItem.SignalPropertyValue(Me._ligand2ConcStep) Then
                    ClearFittedDataAndUpdateGUI()
                End If
                Me._competitionItem.SignalPropertyValue(Me._ligand2ConcStep) = value
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationTextBox.TextChanged
        Try
            ' Validated on every keystroke through CheckNumericInput.
            CheckNumericInput(Me._concentrationTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _concentrationTextBox.KeyPress
        ' Enter in the concentration box triggers Add change. Handled keeps the key from reaching
        ' the text box.
        If e.KeyChar.Equals(ControlChars.Cr) Then
            Me._addConcButton_Click(sender, New System.EventArgs)
            e.Handled = True
        End If
    End Sub

    Private Sub _timeTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timeTextBox.TextChanged
        Try
            ' Validated on every keystroke through CheckNumericInput.
            CheckNumericInput(Me._timeTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the span between the start and end values out of each selected curve with AddGap.
    ''' Curves where the span is not fully inside are listed and left unchanged, and the undo point
    ''' is dropped if no curve was cut.
    ''' </summary>
    Private Sub _cutDataButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutDataButton.Click
        Dim curve As Curve
        Dim cutHighLimit As Double
        Dim dataPointsLeft As Boolean
        Dim rowsRemoved As Integer = 0
        Dim visibleRemoved As Boolean
        Dim outsiderVisibleCurvesText As String = ""
        Dim curveGapVisibleName As Boolean = False
        Dim curveGapVisibleText As String = ""
        Dim lowLimit As Double
        Dim gapCreated As Boolean
        Dim messageBuilder As System.Text.StringBuilder

        Try
            ' Remove the curve information if the curves are cutted using automatic cut
            ' feature in the kinetics competition.
            Me.ClearFittedDataAndUpdateGUI()
            ' The fit is cleared before the inputs are checked, so even a rejected cut removes the
            ' results.
            If Me._competitionItem.IMainGUI.GetSelectedCurves().Count = 0 Then
                Exit Sub
            End If
            If Not CheckNumericInput(Me._cutStartTextBox, lowLimit) Then
                MsgBox("Invalid start value.", MsgBoxStyle.Information, "TraceDrawer")
                Me._cutStartTextBox.SelectAll()
                Me._cutStartTextBox.Focus()
                Exit Sub
            End If
            If Not CheckNumericInput(Me._cutEndTextBox, cutHighLimit) Then
                MsgBox("Invalid end value.", MsgBoxStyle.Information, "TraceDrawer")
                Me._cutEndTextBox.SelectAll()
                Me._cutEndTextBox.Focus()
                Exit Sub
            End If
            ' The end must be strictly greater than the start; equal values are rejected.
            If cutHighLimit <= lowLimit Then
                MsgBox("The end value must be larger than the start value.", MsgBoxStyle.Information, "TraceDrawer")
                Me._cutEndTextBox.SelectAll()
                Me._cutEndTextBox.Focus()
                Exit Sub
            End If
            ' Check if the cut makes a gap in a visible curve.
            Me._competitionItem.IMainGUI.AddUndo(_UNDO_CUT_SPIKES)
            ' The undo point is added once before the loop, so a single undo restores all cut
            ' curves.
            For Each curve In Me._competitionItem.IMainGUI.GetSelectedCurves()
                gapCreated = False
                dataPointsLeft = False
                ' Both limits must lie strictly inside the curve's x range and are compared as
                ' entered. For a curve spanning 0 to 100, a cut from 10 to 20 is applied, while 0
                ' to 20 is skipped because the start is not greater than XMin.
                If lowLimit > curve.XMin AndAlso cutHighLimit < curve.XMax Then
                    ' AddGap reports through gapCreated and dataPointsLeft. Either flag adds the
                    ' curve to the note about a possibly invisible point next to the gap.
                    curve.AddGap(lowLimit, cutHighLimit, gapCreated, dataPointsLeft)
                    ' Check the visibility of the points just before and after the gap.
                    If gapCreated OrElse dataPointsLeft Then
                        curveGapVisibleName = True
                        curveGapVisibleText &= curve.Name & vbNewLine
                    End If
                Else
                    ' The limits are outside the curve. -> Nothing is removed.
                    visibleRemoved = True
                    ' Counts the curves left unchanged. When it equals the number of selected
                    ' curves, the undo point is removed below.
                    rowsRemoved += 1
                    outsiderVisibleCurvesText &= curve.Name & vbNewLine
                End If
            Next curve
            messageBuilder = New System.Text.StringBuilder
            If visibleRemoved Then
                messageBuilder.Append("The following curve(s) was not modified because the start or end was placed outside the curve:")
                messageBuilder.Append(vbNewLine)
                messageBuilder.Append(outsiderVisibleCurvesText)
            End If

            If curveGapVisibleName Then
                If messageBuilder.Length > 0 Then
                    messageBuilder.Append(Environment.NewLine)
                End If
                messageBuilder.Append("The following curve(s) might have an invisible data point next to the removed spike (use Appearance tab to set point visibility):")
                messageBuilder.Append(vbNewLine)
                messageBuilder.Append(curveGapVisibleText)
            End If
            ' Update the GUI.
            If rowsRemoved = Me._competitionItem.IMainGUI.GetSelectedCurves().Count Then
                ' No curve was modified.
                Me._competitionItem.IMainGUI.RemoveLastAddUndoPoint()
            Else
                ' The overview is refreshed only when at least one curve was cut.
                Me._competitionItem.IMainGUI.PopulateOverviewGUI()
            End If
            If messageBuilder.Length > 0 Then
                MsgBox(messageBuilder.ToString, MsgBoxStyle.Information, "TraceDrawer")
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the model description and, outside Initialize, switches the run's model. Enum values
    ''' other than the two handled here leave the label text as it was.
    ''' </summary>
    Private Sub _modelComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _modelComboBox.SelectedIndexChanged
        Dim fitModel As KineticsCompetition.CompetitionFitModel
        Try
            ' The combo text is parsed back to the enum, which works only because the items are
            ' exact enum names.
            fitModel = CType([Enum].Parse(GetType(KineticsCompetition.CompetitionFitModel), CStr(Me._modelComboBox.SelectedItem)), KineticsCompetition.CompetitionFitModel)
            Select Case fitModel
                Case KineticsCompetition.CompetitionFitModel.OneOneCompetition
                    Me._modelLabel.Text = "1:1 competition binding model."
                Case KineticsCompetition.CompetitionFitModel.OneOneSelfCompetition
                    Me._modelLabel.Text = "1:1 self competition binding model. Labled/unlabled competition."
            End Select
            ' Picking the model that is already set does nothing. Picking a different one drops
            ' the current fit arguments before switching the run's model.
            If Not Me._initializing Then
                If Me._competitionItem.FitModel = fitModel Then
                    Exit Sub
                Else
                    Me._competitionItem.FitArguments = Nothing
                    Me._competitionItem.FitModel = fitModel
                End If
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Next moves the ligand 1 step to the ligand 2 step, and the ligand 2 step to the cut-and-fit
    ''' step. It validates the concentration changes and the signal value first; in the fit step it
    ''' only resizes the concentrations group.
    ''' </summary>
    Private Sub _nextButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nextButton.Click
        Try
            ' The Finally block resumes layout even when a check below exits early.
            Me._kineticsTabPage.SuspendLayout()
            ' During Initialize this jumps steps without validation, because the stored data is
            ' shown as it is.
            If Not Me._initializing Then
                If Not CheckConcentrationChanges(Me._ligand2ConcStep, Me._competitionItem.FitModel) Then
                    Exit Sub
                End If
                ' The signal value must be numeric. For ligand 1 it must be greater than 0, and
                ' for ligand 2 it must not be negative, so 0 passes for ligand 2 but is rejected
                ' for ligand 1.
                If Me._signalPropertyValueTextBoxEx.Text = "" OrElse Not CheckNumericInput(Me._signalPropertyValueTextBoxEx) Then
                    MsgBox("The signal property value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                    Me._signalPropertyValueTextBoxEx.SelectAll()
                    Me._signalPropertyValueTextBoxEx.Focus()
                    Exit Sub
                ElseIf Not Me._ligand2ConcStep AndAlso StringToDouble(Me._signalPropertyValueTextBoxEx.Text) <= 0 Then
                    ' Useing ligand 1 while using the ligand 2 line counting method, the signal propery value 
                    ' is the mw of the kinetics competition model. The mw must be larger than 0.
                    MsgBox("The signal property value must larger than zero.", MsgBoxStyle.Information, "TraceDrawer")
                    Me._signalPropertyValueTextBoxEx.SelectAll()
                    Me._signalPropertyValueTextBoxEx.Focus()
                    Exit Sub
                ElseIf Me._ligand2ConcStep AndAlso StringToDouble(Me._signalPropertyValueTextBoxEx.Text) < 0 Then
                    MsgBox("The signal property value must non-negative.", MsgBoxStyle.Information, "TraceDrawer")
                    Me._signalPropertyValueTextBoxEx.SelectAll()
                    Me._signalPropertyValueTextBoxEx.Focus()
                    Exit Sub
                End If
            End If
            ' The group spans the tab width minus its left margin on both sides. With Left 8 and a
            ' tab width of 1072, the group is 1056 wide.
            Me._concentrationsGroupBox.Width = Me._kineticsTabPage.Width - 2 * Me._concentrationsGroupBox.Left
            ' Ligand 1 to ligand 2: the step labels and s2 texts are updated, Back is enabled, and
            ' the grid and signal value are loaded for ligand 2.
            If Not Me._ligand2ConcStep AndAlso Not Me._competitionItem.InFitStep Then
                ' Change the icons. Ligand1 -> Ligand2.
                _concentrations1Label.Font = New Font(_concentrations1Label.Font, FontStyle.Regular)
                _concentrations2Label.Font = New Font(_concentrations1Label.Font, FontStyle.Bold)
                _cutFitLabel.Font = New Font(_cutFitLabel.Font, FontStyle.Regular)
                Me._signalPropertyValueLabel.Text = "Signal property value (s2):"
                Me._signalPropertyInfoLabel.Text = "For self competition use s2=0."
                Me._back1Button.Enabled = True
                Me._ligand2ConcStep = True
                PopulateConcentrationTable(Me._ligand2ConcStep, False)
                Me._signalPropertyValueTextBoxEx.Text = Me._competitionItem.SignalPropertyValue(Me._ligand2ConcStep).ToString(_preferences.NumberFormat)
                AdjustListviewColumnWidths(_concentrationListView)
                ' The cursor is shown only when the tab is on screen. The Paint handler shows it
                ' later otherwise.
                If Me._kineticsTabPage.Visible Then
                    ShowConcentrationCursor()
                End If
            ElseIf Not Me._competitionItem.InFitStep Then
                '******************* Show the fit part ************************
                Me._concentrationsGroupBox.Visible = False
                ' Change the bold icon.
                _concentrations1Label.Font = New Font(_concentrations1Label.Font, FontStyle.Regular)
                _concentrations2Label.Font = New Font(_concentrations2Label.Font, FontStyle.Regular)
                _cutFitLabel.Font = New Font(_cutFitLabel.Font, FontStyle.Bold)
                ' InFitStep lives on the run, so Initialize can reopen the run directly in the fit
                ' step.
                Me._competitionItem.InFitStep = True
                Me._finalizeButton.Visible = True
                ' The cut panel takes the concentrations group's place, 5 pixels lower.
                Me._cutCollapsiblePanel.Location = Me._concentrationsGroupBox.Location
                Me._cutCollapsiblePanel.Top += 5
                Me._cutCollapsiblePanel.Visible = True
                Me._fitGroupBox.Location = Me._concentrationsGroupBox.Location
                ' With the designer sizes, the panel at Left 8 and 88 wide puts the fit group at
                ' Left 104.
                Me._fitGroupBox.Left = Me._cutCollapsiblePanel.Left + Me._cutCollapsiblePanel.Width + 8
                Me._fitGroupBox.Visible = True
                ' The fit group is the tab width minus the panel width minus 24. With a tab width
                ' of 1072 and a panel width of 88, it is 960 wide.
                Me._fitGroupBox.Width = Me._kineticsTabPage.Width - Me._cutCollapsiblePanel.Width - 24
                AdjustListviewColumnWidths(Me._resultListView)
            End If
            Me._kineticsTabPage.ResumeLayout()
        Catch ex As Exception
            OnException(ex)
        Finally
            Me._kineticsTabPage.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Back from the fit step returns to ligand 2, and Back from the ligand 2 step returns to
    ''' ligand 1. In the ligand 1 step there is no earlier step, and _back1Button is disabled there.
    ''' </summary>
    Private Sub _backButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _back1Button.Click, _back2Button.Click
        Try
            Me._kineticsTabPage.SuspendLayout()
            ' Fit step to ligand 2: the cut and fit controls are hidden, the concentrations group
            ' is shown again, and its grid and signal value are loaded for ligand 2.
            If Me._competitionItem.InFitStep Then
                ' Change the bold icon.
                _cutFitLabel.Font = New Font(_cutFitLabel.Font, FontStyle.Regular)
                _concentrations2Label.Font = New Font(_concentrations2Label.Font, FontStyle.Bold)
                Me._signalPropertyValueLabel.Text = "Signal property value (s2):"
                Me._signalPropertyInfoLabel.Text = "For self competition use s2=0."
                Me._ligand2ConcStep = True
                ' Clearing InFitStep on the run means the run reopens in a concentration step next
                ' time.
                Me._competitionItem.InFitStep = False
                Me._back1Button.Enabled = True
                Me._finalizeButton.Visible = False
                Me._cutCollapsiblePanel.Visible = False
                Me._fitGroupBox.Visible = False
                Me._concentrationsGroupBox.Visible = True
                Me._concentrationsGroupBox.Width = Me._kineticsTabPage.Width - 2 * Me._concentrationsGroupBox.Left
                PopulateConcentrationTable(Me._ligand2ConcStep, False)
                Me._signalPropertyValueTextBoxEx.Text = Me._competitionItem.SignalPropertyValue(Me._ligand2ConcStep).ToString(_preferences.NumberFormat)
                AdjustListviewColumnWidths(_concentrationListView)
                If Me._kineticsTabPage.Visible Then
                    ShowConcentrationCursor()
                End If

            ElseIf Me._ligand2ConcStep Then
                ' Ligand 2 to ligand 1: the labels switch to s1, the grid and value are loaded for
                ' ligand 1, and Back is disabled.
                _concentrations1Label.Font = New Font(_concentrations1Label.Font, FontStyle.Bold)
                _concentrations2Label.Font = New Font(_concentrations1Label.Font, FontStyle.Regular)
                Me._signalPropertyValueLabel.Text = "Signal property value (s1):"
                Me._signalPropertyInfoLabel.Text = "For self competition use s1=1."
                Me._back1Button.Enabled = False
                Me._ligand2ConcStep = False
                Me._concentrationsGroupBox.Visible = True
                Me._concentrationsGroupBox.Width = Me._kineticsTabPage.Width - 2 * Me._concentrationsGroupBox.Left
                PopulateConcentrationTable(Me._ligand2ConcStep, False)
                Me._signalPropertyValueTextBoxEx.Text = Me._competitionItem.SignalPropertyValue(Me._ligand2ConcStep).ToString(_preferences.NumberFormat)
                AdjustListviewColumnWidths(_concentrationListView)
                If Me._kineticsTabPage.Visible Then
                    ShowConcentrationCursor()
                End If
            End If
            Me._kineticsTabPage.ResumeLayout()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _kineticsTabPage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles _kineticsTabPage.Paint
        Try
            ' Don´t show curve cursors if the calculation results is shown.
            If Me._concentrationsGroupBox.Visible Then
                ' Runs on every paint of the tab page, so the chart cursors follow the current
                ' step. The concentration steps show the time cursor.
                Me.ShowConcentrationCursor()
                Me._concentrationListView_SelectedIndexChanged(Me, New System.EventArgs)
            Else
                ' In the fit step, the cut cursors show only while the cut panel is expanded. The
                ' selection handler then removes the time marker, because the concentrations group
                ' is hidden.
                If Not Me._cutCollapsiblePanel.isMinimized Then
                    Me.ShowCutCursors()
                Else
                    Me.HideCursors()
                End If
                Me._concentrationListView_SelectedIndexChanged(Me, New System.EventArgs)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _cutCollapsiblePanel_OnMaximizing(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutCollapsiblePanel.OnMaximizing
        Try
            Me.ShowCutCursors()
            ' Fit controls are locked while the cut panel is open, so cutting and fitting cannot
            ' be mixed. EnableFitControls still leaves Settings and Back usable.
            EnableFitControls(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _cutCollapsiblePanel_OnMinimizing(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cutCollapsiblePanel.OnMinimizing
        Try
            Me.HideCursors()
            ' Closing the panel re-enables the fit controls, though EnableFitControls keeps them
            ' locked on a finalized run.
            EnableFitControls(True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _resultListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _resultListView.ColumnClick
        Try
            ' Begin update to avoid the listview to flicker when it is updated.
            Me._resultListView.BeginUpdate()
            ' Execute the listview column sort.
            Me._listViewColumnSorter.SortListView(Me._resultListView, e.Column)
            ' End update to allow the listview to update.
            Me._resultListView.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _resultListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _resultListView.SelectedIndexChanged
        Dim curve As Curve
        Dim curveName As String

        Try
            ' Clearing the selection changes nothing on the chart.
            If Me._resultListView.SelectedItems.Count = 0 Then
                Exit Sub
            End If
            ' De-select the calculated curves.
            For Each curve In _competitionItem.Curves(False)
                curve.ZedGraphSelected = False
            Next curve
            ' Get the "fitted" to the "original" curve "name".
            curveName = Me._resultListView.SelectedItems(0).Text
            ' Set the "original" curve to be selected.
            curve = Me._competitionItem.GetCurve(curveName)
            ' The row text is a key of FitResults and is looked up as a curve name. Every curve
            ' returned by Curves(False) was deselected above.
            curve.ZedGraphSelected = True

            ' Dropping " fitted" from the name also selects the matching original curve. For
            ' example, "A fitted" selects both "A fitted" and "A", while a name without that
            ' suffix selects the same curve twice.
            curveName = curveName.Replace(" fitted", "")
            curve = Me._competitionItem.GetCurve(curveName)
            curve.ZedGraphSelected = True
            Me._competitionItem.IMainGUI.RefreshSelectionState()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _residualsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _residualsButton.Click
        Try
            ' The flag lives on the run, and the overview is redrawn from it.
            Me._competitionItem.ShowResiduals = Not Me._competitionItem.ShowResiduals
            Me._competitionItem.IMainGUI.PopulateOverviewGUI()
            ' The button text names the view the next click switches to. The Y zero line is on
            ' only in the residuals view, and OnRunSelectionChanged restores it from the same
            ' flag.
            If Me._competitionItem.ShowResiduals Then
                Me._residualsButton.Text = "Curves"
                Me._competitionItem.IMainGUI.GetChart().GraphPane.YAxis.MajorGrid.IsZeroLine = True
            Else
                Me._residualsButton.Text = "Residuals"
                Me._competitionItem.IMainGUI.GetChart().GraphPane.YAxis.MajorGrid.IsZeroLine = False
            End If
            Me._competitionItem.IMainGUI.GetChart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub
End Class
