''' <summary>
''' Hosts a two-step affinity/EC50 evaluation for one Affinity run and keeps the controls and the
''' run's state in step. Initialize subscribes to the main GUI's curve visibility and selection
''' events, opens the concentration step or the fit step according to the run's state, then fills
''' the concentration table, the interval and value combos and the model combo from values saved on
''' the run. The user's choices are written back to the run, which rebuilds its concentration curve;
''' after each change the form calls UpdateCharts, and any change that makes a fit out of date goes
''' through ClearFittedData. The _initializing flag stops the combo and checkbox handlers from
''' clearing results or re-plotting while the code itself fills controls. The _selectionBySW flag
''' keeps the list and the plot from echoing selection changes back and forth.
''' </summary>
Public Class AffinityTabPageForm

    Private _curveIntervalName As String
    Private _affinityItem As Affinity
    ''' <summary>
    ''' Sorts the concentration list when a column header is clicked; it is installed as the list's
    ''' item sorter in Initialize.
    ''' </summary>
    Private _listViewSorter As ListViewColumnSorter
    ''' <summary>
    ''' True while controls are filled by code, so the SelectedIndexChanged and CheckedChanged
    ''' handlers return early instead of clearing fits, marking the run dirty or re-plotting.
    ''' </summary>
    Private _initializing As Boolean
    ''' <summary>
    ''' True while OnCurveSelectionChanged copies plot selection into the list, so the list's
    ''' SelectedIndexChanged does not push that same selection back to the plot.
    ''' </summary>
    Private _selectionBySW As Boolean

    ''' <summary>
    ''' _affinityItem must be stored before Initialize runs, because Initialize subscribes to its
    ''' main GUI events and reads all of its saved settings.
    ''' </summary>
    Public Sub New(ByVal affinityItem As Affinity, ByVal tabPageSize As Size)
        Me.New()

        ' The tab page takes the host's size so that the step layout, which widens group boxes
        ' from the page width, fits the space it is shown in.
        Me._AffinityTabPage.Size = tabPageSize

        _affinityItem = affinityItem

        Initialize()
    End Sub

    ''' <summary>
    ''' Only reachable through the public constructor, so a form never exists without an Affinity
    ''' item.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The order matters: the step buttons run first and set ShowCurves and InFitStep, and the
    ''' value combo is filled before the name combo because the name combo's fallback reads the
    ''' value combo's selected item, and again after it so its value types follow the selected
    ''' interval.
    ''' </summary>
    Private Sub Initialize()
        _initializing = True

        'Add handlers for visibility and selection change
        AddHandler _affinityItem.IMainGUI.CurveVisibilityChanged, AddressOf OnCurveVisibilityChanged
        AddHandler _affinityItem.IMainGUI.CurveSelectionChanged, AddressOf OnCurveSelectionChanged

        Me._listViewSorter = New ListViewColumnSorter

        Me._concentrationListView.ListViewItemSorter = _listViewSorter

        'Activate the proper tab
        If _affinityItem.HasResults OrElse _affinityItem.InFitStep Then
            ' With results or a saved fit step the form opens directly in the select-and-fit step,
            ' as if Next had been pressed; _initializing keeps that call from marking the run
            ' dirty.
            _nextButton_Click(Me, New System.EventArgs)
        Else
            _backButton_Click(Me, New EventArgs)
        End If

        'Populate controls etc
        PopulateConcentrationTable()
        PopulateIntervalValueTypeCombo(_affinityItem.Affinity_CurveIntervalValue)
        PopulateIntervalNameCombo(_affinityItem.Affinity_CurveIntervalName)
        PopulateIntervalValueTypeCombo(_affinityItem.Affinity_CurveIntervalValue)
        PopulateModelCombo(_affinityItem.Affinity_FitModel)
        UpdateResults()
        ' Setting the checkbox here raises CheckedChanged, which returns early because
        ' _initializing is still True, so the run's axis type is not written back.
        Me._logScaleCheck.Checked = _affinityItem.XAxisType = Run.AxisType.Log

        ' A finalized run reopens with its editing controls locked.
        If _affinityItem.Finalized Then
            FinalizeGUI()
        End If
        _initializing = False
    End Sub

    ''' <summary>
    ''' Rebuilds the concentration table from scratch, so it can be called after any visibility or
    ''' concentration change.
    ''' </summary>
    Private Sub PopulateConcentrationTable()
        Me._concentrationListView.BeginUpdate()

        ' ListView.Clear removes the columns as well as the items, so both columns are added again
        ' below.
        Me._concentrationListView.Clear()

        Me._concentrationListView.Columns.Add("Curve", -2, HorizontalAlignment.Left)
        Me._concentrationListView.Columns.Add("Conc (M)", -2, HorizontalAlignment.Right)

        Dim concentrationItem As ListViewItem

        For Each curveItem As Curve In _affinityItem.Curves(True)
            ' Hidden curves are left out, so hiding a curve in the plot removes its row once
            ' OnCurveVisibilityChanged rebuilds the table.
            If curveItem.Visible Then
                concentrationItem = New ListViewItem(New String() {curveItem.Name, curveItem.LigandConcentration.ToString(Global._preferences.NumberFormatScientific)})
                ' The Tag carries the Curve itself, which the end-editing handler uses to write
                ' the new ligand concentration.
                concentrationItem.Tag = curveItem
                Me._concentrationListView.Items.Add(concentrationItem)
            End If
        Next

        AdjustListviewColumnWidths(_concentrationListView)

        Me._concentrationListView.EndUpdate()
    End Sub

    ''' <summary>
    ''' A width of -2 makes a WinForms column fit its header and contents, but the last column is
    ''' stretched to fill the remaining view instead. The temporary empty column takes that last
    ''' place, so every real column gets its fitted width, and it is removed again afterwards.
    ''' </summary>
    Private Sub AdjustListviewColumnWidths(ByVal targetListView As ListView)
        'Add a column for text reasons and then adjust column width
        'Auto adjusting only uses the column header width as minimum
        Dim autoWidthColumnHeaderColumn As New ColumnHeader
        autoWidthColumnHeaderColumn.Text = ""
        targetListView.Columns.Add(autoWidthColumnHeaderColumn)
        For i As Integer = 0 To targetListView.Columns.Count - 1
            targetListView.Columns(i).Width = -2
        Next
        targetListView.Columns.Remove(autoWidthColumnHeaderColumn)
    End Sub


    ''' <summary>
    ''' Fills the interval combo with distinct interval names and selects the one saved on the run,
    ''' falling back to the first name.
    ''' </summary>
    Private Sub PopulateIntervalNameCombo(ByVal selectedInterval As String)
        Dim index As Integer = -1

        Me._curveIntervalComboBox.BeginUpdate()
        Me._curveIntervalComboBox.Items.Clear()

        For Each interval As CurveInterval In _affinityItem.CurveIntervals
            ' Several intervals can share one name; Contains keeps each name in the list once.
            If Not Me._curveIntervalComboBox.Items.Contains(interval.Name) Then
                Me._curveIntervalComboBox.Items.Add(interval.Name)
            End If
        Next

        'Select the right index
        If selectedInterval IsNot Nothing OrElse selectedInterval = "" Then
            ' The combo is Sorted, so the index of the saved name is searched for after filling
            ' rather than taken from the order of CurveIntervals.
            For i As Integer = 0 To Me._curveIntervalComboBox.Items.Count - 1
                If Me._curveIntervalComboBox.Items(i).ToString.Equals(selectedInterval) Then
                    index = i
                End If
            Next
        End If

        ' When the saved interval is not found, the first name is chosen and the concentration
        ' curve is built for it right away, using the value type already selected in the value
        ' combo; this is why the value combo is filled first.
        If index = -1 AndAlso Me._curveIntervalComboBox.Items.Count > 0 Then
            index = 0
            Me._curveIntervalComboBox.SelectedIndex = index
            _affinityItem.Affinity_CreateConcentrationCurve(Me._curveIntervalComboBox.SelectedItem, System.Enum.Parse(GetType(CurveInterval.CurveInitervalValue), CStr(Me._curveIntervalValueComboBox.SelectedItem)))
        End If

        ' Leaves -1 when the list is empty, so no interval is selected.
        Me._curveIntervalComboBox.SelectedIndex = index

        ' While base curves are shown there is no concentration plot to fit, so the fit button
        ' stays off.
        If _affinityItem.Affinity_ShowCurves Then
            _fitButton.Enabled = False
        End If

        Me._curveIntervalComboBox.EndUpdate()
    End Sub

    ''' <summary>
    ''' Lists the value types allowed for the selected interval and selects selectedValue, or the
    ''' first entry when that value is not offered.
    ''' </summary>
    Private Sub PopulateIntervalValueTypeCombo(ByVal selectedValue As CurveInterval.CurveInitervalValue)
        Dim index As Integer = -1
        Dim selectedCurveInterval As CurveInterval = Nothing

        Me._curveIntervalValueComboBox.BeginUpdate()

        ' Looks up the interval whose name is selected in the name combo. If no name matches, the
        ' loop variable keeps the last interval visited, or Nothing when the run has no intervals.
        For Each selectedCurveInterval In _affinityItem.CurveIntervals
            If selectedCurveInterval.Name.Equals(CStr(Me._curveIntervalComboBox.SelectedItem)) Then
                Exit For
            End If
        Next

        Me._curveIntervalValueComboBox.Items.Clear()
        For Each s As String In System.Enum.GetNames(GetType(CurveInterval.CurveInitervalValue))
            ' RelativeAverage is offered only when the interval has a base interval; every other
            ' value type name of the enum is always listed.
            If s.Equals(CurveInterval.CurveInitervalValue.RelativeAverage.ToString) Then
                If selectedCurveInterval IsNot Nothing AndAlso selectedCurveInterval.HasBaseInterval Then
                    Me._curveIntervalValueComboBox.Items.Add(s)
                End If
            Else
                Me._curveIntervalValueComboBox.Items.Add(s)
            End If
        Next

        'Select the right index
        index = -1
        For i As Integer = 0 To Me._curveIntervalValueComboBox.Items.Count - 1
            If CStr(Me._curveIntervalValueComboBox.Items(i)).Equals(selectedValue.ToString) Then
                index = i
            End If
        Next

        'Select the first of none is found
        If index = -1 AndAlso Me._curveIntervalValueComboBox.Items.Count > 0 Then
            index = 0
        End If

        'Select the proper index
        Me._curveIntervalValueComboBox.SelectedIndex = index

        Me._curveIntervalValueComboBox.EndUpdate()
    End Sub

    ''' <summary>
    ''' Lists every fit model name in enum order and selects the saved one; the running counter i
    ''' gives each name's index as it is added.
    ''' </summary>
    Private Sub PopulateModelCombo(ByVal selectedModel As Affinity.AffinityFitModel)
        Dim index As Integer = -1
        Dim i As Integer

        Me._modelComboBox.Items.Clear()
        i = 0
        For Each s As String In System.Enum.GetNames(GetType(Affinity.AffinityFitModel))
            Me._modelComboBox.Items.Add(s)
            If selectedModel.ToString.Equals(s) Then
                index = i
            End If
            i += 1
        Next

        Me._modelComboBox.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Disables the whole form and shows the wait cursor during long work; callers undo it in a
    ''' Finally block.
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
    ''' Rebuilds the result table from the first table of PrintTablesValuesStampa: column 0 is the
    ''' result name, column 1 the value and column 2 the estimated error.
    ''' </summary>
    Friend Sub UpdateResults()
        Dim resultItem As ListViewItem
        Dim fitResultRow As DataRow
        _resultListView.BeginUpdate()

        Dim s(2) As String

        InitaiteResultListView()

        If _affinityItem.HasFittedResults Then
            Me._finalizeButton.Enabled = True
            For Each fitResultRow In CType(_affinityItem.PrintTablesValuesStampa(0), DataTable).Rows
                s(0) = CStr(fitResultRow.Item(0))
                s(1) = CStr(fitResultRow.Item(1))
                ' A DBNull error is shown as an empty cell, because CStr cannot convert DBNull.
                If Not TypeOf fitResultRow.Item(2) Is System.DBNull Then
                    s(2) = CStr(fitResultRow.Item(2))
                Else
                    s(2) = ""
                End If

                resultItem = New ListViewItem(s)

                _resultListView.Items.Add(resultItem)
            Next

            AdjustListviewColumnWidths(_resultListView)

            ' Finalize is offered only once there are fitted results and the run is not yet
            ' finalized.
            _finalizeButton.Enabled = Not _affinityItem.Finalized
        Else
            Me._finalizeButton.Enabled = False
        End If

        Me._resultListView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Lets the owner refresh the table after concentrations or curves change elsewhere.
    ''' </summary>
    Friend Sub UpdateConcetrationTable()
        PopulateConcentrationTable()
    End Sub

    ''' <summary>
    ''' Redraws the main overview chart and the miniature so they show the run's current state.
    ''' </summary>
    Private Sub UpdateCharts()
        _affinityItem.Affinity_MainGUI.PopulateOverviewGUI()
        _affinityItem.Affinity_MainGUI.UpdateMiniature()
    End Sub

    ''' <summary>
    ''' Locks everything that can change concentrations, interval, value type or model, and turns
    ''' off fit and finalize; the show, log and navigation buttons stay usable.
    ''' </summary>
    Private Sub FinalizeGUI()
        Me._concentrationListView.Editable = False
        Me._curveIntervalComboBox.Enabled = False
        Me._curveIntervalValueComboBox.Enabled = False
        Me._modelComboBox.Enabled = False
        Me._fitButton.Enabled = False
        Me._finalizeButton.Enabled = False
    End Sub

    ''' <summary>
    ''' Removes all trace of the last fit from the form: it empties the result table, disables
    ''' Finalize, hides the fit curve and redraws the overview chart.
    ''' </summary>
    Friend Sub ClearFittedData()
        InitaiteResultListView()
        Me._finalizeButton.Enabled = False
        _affinityItem.Affinity_HideFitCurve()

        _affinityItem.Affinity_MainGUI.PopulateOverviewGUI()

    End Sub

    ''' <summary>
    ''' Clear drops the columns too, so the three result columns are added again at 60 pixels and
    ''' then fitted.
    ''' </summary>
    Private Sub InitaiteResultListView()
        Me._resultListView.Clear()
        Me._resultListView.Columns.Add("Result", 60, HorizontalAlignment.Left)
        Me._resultListView.Columns.Add("value", 60, HorizontalAlignment.Right)
        Me._resultListView.Columns.Add("Est. error", 60, HorizontalAlignment.Right)
        AdjustListviewColumnWidths(_resultListView)
    End Sub

    ''' <summary>
    ''' Update any intervals that might be added
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub UpdateIntervals()
        ' Guards the repopulation so that reselecting the interval does not clear the fit or
        ' re-plot.
        _initializing = True
        PopulateIntervalNameCombo(Me._curveIntervalComboBox.SelectedItem)
        _initializing = False
    End Sub

    ''' <summary>
    ''' Copies the plot selection of this run's curves into the concentration list, matching rows by
    ''' curve name; other runs and a hidden list are ignored.
    ''' </summary>
    Private Sub OnCurveSelectionChanged(ByVal changedRun As Run)
        Dim listitem As ListViewItem
        If changedRun Is _affinityItem AndAlso Me._concentrationListView.Visible Then
            ' Setting Selected below raises the list's SelectedIndexChanged; this flag stops that
            ' handler from sending the selection back to the plot.
            _selectionBySW = True
            For Each curveItem As Curve In changedRun.Curves
                listitem = Nothing
                If Me._concentrationListView.Items.Count > 0 Then listitem = Me._concentrationListView.FindItemWithText(curveItem.Name, False, 0, False)
                If listitem IsNot Nothing Then
                    listitem.Selected = curveItem.ZedGraphSelected
                End If
            Next
            _selectionBySW = False
        End If
    End Sub

    ''' <summary>
    ''' Keeps the run's curves in step with the visibility of its concentration curves, then
    ''' rebuilds the concentration curve, the table and the results when something changed. A
    ''' finalized run is never changed here.
    ''' </summary>
    Private Sub OnCurveVisibilityChanged(ByVal changedRun As Run)
        Try
            If changedRun IsNot _affinityItem Then
                Exit Sub
            End If

            If _affinityItem.Finalized Then
                Exit Sub
            End If

            Dim curve1, curve2 As Curve
            Dim sameVisibility As Boolean = False

            'Update if it is another curve
            If Not _affinityItem.Affinity_ShowCurves Then
                ' Each concentration curve's Tag identifies its source curve through GetCurve. The
                ' flag turns True as soon as any source curve's visibility differs from its
                ' concentration curve, and the visibility is copied across either way.
                For Each curve2 In _affinityItem.ConcentrationCurves
                    curve1 = _affinityItem.GetCurve(curve2.Tag)
                    If curve1 IsNot Nothing Then
                        sameVisibility = curve1.Visible <> curve2.Visible OrElse sameVisibility
                        curve1.Visible = curve2.Visible
                    End If
                Next
            Else
                ' While base curves are shown the changed curve is one of them, so a rebuild is
                ' always needed.
                sameVisibility = True
            End If

            ' Example: three concentration curves, and the user hides one in the plot. Its source
            ' curve was visible, so the flag becomes True; the curve is rebuilt from two points,
            ' the run is marked dirty, the table drops the hidden row and the old fit is cleared.
            If sameVisibility Then
                'Update table values and chart
                _affinityItem.Affinity_CreateConcentrationCurve()
                _affinityItem.IsDirty = True
                PopulateConcentrationTable()
                ClearFittedData()
            End If
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Switches the chart from base curves to the concentration response plot for the selected
    ''' interval and value type.
    ''' </summary>
    Private Sub _showPlotButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _showPlotButton.Click
        Try
            EnableGUI(False)
            _affinityItem.Affinity_ShowCurves = False

            If Me._curveIntervalComboBox.SelectedIndex <> -1 AndAlso Me._curveIntervalValueComboBox.SelectedIndex <> -1 Then
                ' With fitted results the existing concentration curve is kept, so a fit stays
                ' valid when the plot is shown again.
                If Not _affinityItem.HasFittedResults Then
                    _affinityItem.Affinity_CreateConcentrationCurve(Me._curveIntervalComboBox.SelectedItem, System.Enum.Parse(GetType(CurveInterval.CurveInitervalValue), CStr(Me._curveIntervalValueComboBox.SelectedItem)))
                    _affinityItem.IsDirty = True
                End If
            Else
                MsgBox("Both a curve interval and a value type must be selected to create a plot", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                ' Falls back to the base curves view when no plot can be made; Exit Sub still runs
                ' the Finally block, which enables the form again.
                _affinityItem.Affinity_ShowCurves = True
                Exit Sub
            End If

            UpdateCharts()
            ' The plot can be fitted unless the run is finalized.
            _fitButton.Enabled = Not _affinityItem.Finalized
        Catch ex As Exception
            Global.OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    '
    ' Show original curves.
    '
    Private Sub _showCurvesButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _showCurvesButton.Click
        Try
            EnableGUI(False)
            ' Fitting needs the concentration plot, so the fit button is turned off while base
            ' curves are shown.
            _fitButton.Enabled = False

            _affinityItem.Affinity_ShowCurves = True
            UpdateCharts()

        Catch ex As Exception
            Global.OnException(ex)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    '
    ' Fit chosen to selected curve.
    '
    Private Sub _fitButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fitButton.Click
        ' Stays Nothing until the progress form is created, so the Catch and Finally blocks know
        ' whether there is a form to close.
        Dim pb As ProgressForm = Nothing

        Try
            ' The whole main GUI is disabled during the fit; every exit path, including the early
            ' Exit Sub returns, enables it again in Finally.
            _affinityItem.IMainGUI.EnableGUI(False)

            'Verify that curve interval name, curve interval value type and fit model have been set
            If _affinityItem.Affinity_FitModel.ToString = "" Then
                MsgBox("No fit model is selected.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Me._modelComboBox.Focus()
                Exit Sub
            End If

            If _affinityItem.Affinity_CurveIntervalName.Equals("") Then
                MsgBox("No curve interval is selected.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Me._curveIntervalComboBox.Focus()
                Exit Sub
            End If

            If _affinityItem.Affinity_CurveIntervalValue.Equals("") Then
                MsgBox("No curve interval value type is selected.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Me._curveIntervalValueComboBox.Focus()
                Exit Sub
            End If

            ' The fit needs a concentration curve with at least one point.
            If _affinityItem.ConcentrationSingleCurve Is Nothing OrElse _affinityItem.ConcentrationSingleCurve.NumberOfPoints < 1 Then
                MsgBox("There are too few data points for a fit.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Exit Sub
            End If

            ' Old results and the old fit curve are removed before fitting, so a failed fit never
            ' leaves stale results on screen.
            ClearFittedData()

            'Fit the curve
            pb = New ProgressForm("Calculating curve fit...", True, True)
            pb.ProgressMax = 100
            pb.Progress = 0
            ' The fit reports no real progress, so the bar runs in indeterminate mode.
            pb.ProgressUnknown = True
            pb.Show(_AffinityTabPage.FindForm)

            _affinityItem.Affinity_FitCurve(pb)

            UpdateResults()

            UpdateCharts()

            ' The form is set to Nothing after closing so Finally does not close it a second time.
            pb.Close()
            pb.Dispose()
            pb = Nothing
        Catch ex As rmathif.RMathException
            _affinityItem.IMainGUI.EnableGUI(True)
            If pb IsNot Nothing Then
                pb.Close()
                pb.Dispose()
                pb = Nothing
            End If
            ' A bad-data error whose inner error is a non-finite value, a non-convergence or an
            ' index out of range is shown to the user as too few data points; every other math
            ' error goes to the general handler.
            If ex.Type = rmathif.RMathException.ExceptionType.InitiationFailed Then
                If ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is rmathif.RMathException Then
                    Dim rmathEx As rmathif.RMathException = CType(ex.InnerException, rmathif.RMathException)
                    If rmathEx.Type = rmathif.RMathException.ExceptionType.TooShortCurve Then
                        MsgBox("There are too few data points for a fit.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                        Exit Sub
                    ElseIf rmathEx.Type = rmathif.RMathException.ExceptionType.TooFewDegreesOfFreedom Then
                        MsgBox("There are too few data points for a fit.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                        Exit Sub
                    End If
                ElseIf ex.InnerException IsNot Nothing AndAlso TypeOf ex.InnerException Is System.IndexOutOfRangeException Then
                    MsgBox("There are too few data points for fit.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                    Exit Sub
                End If
            End If
            Global.OnException(ex)
        Catch ex As Exception
            Global.OnException(ex)
        Finally
            _affinityItem.IMainGUI.EnableGUI(True)
            If pb IsNot Nothing Then
                pb.Close()
                pb.Dispose()
                pb = Nothing
            End If
        End Try
    End Sub

    '
    ' Update curve GUI when curve interval name has changed.
    '
    Private Sub _curveIntervalComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveIntervalComboBox.SelectedIndexChanged
        ' Ignored while the combo is filled by code, so loading saved settings does not clear the
        ' fit.
        Try
            If _initializing Then
                Exit Sub
            End If

            Dim curveIntervalName As String = Me._curveIntervalComboBox.SelectedText
            ' A fit belongs to one interval, so choosing a different interval clears it.
            If Not curveIntervalName.Equals(_affinityItem.Affinity_CurveIntervalName) Then
                ClearFittedData()
            End If

            ' The set of value types depends on the interval, because RelativeAverage needs a base
            ' interval, so the value combo is refilled and keeps the current value type where it
            ' is still offered.
            PopulateIntervalValueTypeCombo(CType(System.Enum.Parse(GetType(CurveInterval.CurveInitervalValue), CStr(Me._curveIntervalValueComboBox.SelectedItem)), CurveInterval.CurveInitervalValue))

            ' Re-plots for the new interval; the plot handler builds a new concentration curve
            ' only when no fitted results remain.
            _showPlotButton_Click(sender, New System.EventArgs)
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    '
    ' Update curve GUI when curve interval value type has changed.
    '
    Private Sub _curveIntervalValueComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _curveIntervalValueComboBox.SelectedIndexChanged
        Try
            ' Mono raises this event with no selection while the combo's items are cleared for
            ' a refill; the refill's own selection raises it again.
            If _initializing OrElse Me._curveIntervalValueComboBox.SelectedIndex = -1 Then
                Exit Sub
            End If

            Dim intervalValueType As CurveInterval.CurveInitervalValue = CType(System.Enum.Parse(GetType(CurveInterval.CurveInitervalValue), CStr(Me._curveIntervalValueComboBox.SelectedItem)), CurveInterval.CurveInitervalValue)
            ' Changing the value type clears the fit, so the plot handler that follows rebuilds
            ' the curve with the new values.
            If intervalValueType <> _affinityItem.Affinity_CurveIntervalValue Then
                ClearFittedData()
            End If

            _showPlotButton_Click(sender, New System.EventArgs)
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    '
    ' Show the correct explanation of the selected model
    '
    Private Sub _modelComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _modelComboBox.SelectedIndexChanged
        ' The description label is updated even while initializing, so a loaded model shows its
        ' text.
        Try
            Dim fitModel As Affinity.AffinityFitModel = CType(System.Enum.Parse(GetType(Affinity.AffinityFitModel), CStr(Me._modelComboBox.SelectedItem)), Affinity.AffinityFitModel)

            Select Case fitModel
                Case Affinity.AffinityFitModel.Affinity
                    Me._modelLabel.Text = "Steady state affinity"
                Case Affinity.AffinityFitModel.AffinityAggregation
                    Me._modelLabel.Text = "Steady state affinity with aggregation correction"
                Case Affinity.AffinityFitModel.AffinityOffset
                    Me._modelLabel.Text = "Steady state affinity with offset"
                Case Affinity.AffinityFitModel.AffinityOneToTwo
                    Me._modelLabel.Text = "Steady state affinity with 1:2 model"
                Case Affinity.AffinityFitModel.EC50HiLo
                    Me._modelLabel.Text = "EC50 decreasing signal"
                Case Affinity.AffinityFitModel.EC50LoHi
                    Me._modelLabel.Text = "EC50 increasing signal"
                Case Affinity.AffinityFitModel.Linear
                    Me._modelLabel.Text = "Linear fit"
            End Select

            If _initializing Then
                Exit Sub
            End If

            ' Selecting the model that is already stored changes nothing, so the fit is kept.
            If _affinityItem.Affinity_FitModel = fitModel Then
                Exit Sub
            End If

            ClearFittedData()
            ' The fit arguments held for the previous model are dropped together with its fit
            ' before the new model is stored.
            _affinityItem.Affinity_FitArguments = Nothing
            _affinityItem.Affinity_FitModel = fitModel
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Change between log/linear concentration axis and redraw the graph
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub _logScaleCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _logScaleCheck.CheckedChanged
        ' During Initialize the checkbox only mirrors the saved axis type and must not write it
        ' back.
        If _initializing Then
            Exit Sub
        End If

        'Set the x-axis type
        If Me._logScaleCheck.Checked Then
            _affinityItem.XAxisType = Run.AxisType.Log
        Else
            _affinityItem.XAxisType = Run.AxisType.Linear
        End If

        _affinityItem.Affinity_MainGUI.PopulateOverviewGUI()
        _affinityItem.Affinity_MainGUI.UpdateMiniature()
    End Sub


    '
    ' Show the selection and fit tabs.
    '
    Private Sub _nextButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _nextButton.Click
        ' Moves to the select-and-fit step: it hides the concentrations box, puts the fit box in
        ' its place and bolds the matching step label.
        Try
            _AffinityTabPage.SuspendLayout()

            Me._concentrationsGroupBox.Visible = False
            Me._concentrationsLabel.Font = New Font(Me._concentrationsLabel.Font, FontStyle.Regular)
            Me._selectFitGroupBox.Location = Me._concentrationsGroupBox.Location
            Me._selectFitGroupBox.Visible = True
            Me._selectFitLabel.Font = New Font(Me._selectFitLabel.Font, FontStyle.Bold)
            ' The group box fills the page with equal margins on both sides; for example a
            ' 968-pixel page and a left edge of 8 give a width of 952.
            Me._selectFitGroupBox.Width = _AffinityTabPage.Width - 2 * Me._selectFitGroupBox.Left

            ' A run with results opens on its concentration plot; otherwise base curves are shown
            ' first and fitting stays disabled until a plot is made.
            _affinityItem.Affinity_ShowCurves = Not _affinityItem.HasResults

            _affinityItem.InFitStep = True
            Me._finalizeButton.Visible = True

            ' Rebuilds the concentration curve so that concentrations edited in the first step are
            ' used.
            _affinityItem.Affinity_CreateConcentrationCurve()

            ' Opening the step from Initialize only restores saved state, so the run is not marked
            ' dirty then.
            If Not _initializing Then
                _affinityItem.IsDirty = True
            End If

            ' Applies the checkbox's axis type to the run; while initializing the handler returns
            ' early and the saved type stays.
            _logScaleCheck_CheckedChanged(Me, New EventArgs)

            UpdateCharts()

            Me._fitButton.Enabled = Not _affinityItem.Affinity_ShowCurves

            _AffinityTabPage.ResumeLayout()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    '
    ' Show the concentrations step.
    '
    Private Sub _backButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _backButton.Click
        ' Returns to the concentrations step and shows the base curves on a linear axis; the log
        ' checkbox is not changed here.
        Try
            _AffinityTabPage.SuspendLayout()

            Me._selectFitGroupBox.Visible = False
            Me._selectFitLabel.Font = New Font(Me._selectFitLabel.Font, FontStyle.Regular)
            Me._concentrationsGroupBox.Visible = True
            Me._concentrationsLabel.Font = New Font(Me._concentrationsLabel.Font, FontStyle.Bold)
            Me._concentrationsGroupBox.Width = _AffinityTabPage.Width - 2 * Me._concentrationsGroupBox.Left

            ' The concentrations box was just widened, so the columns are fitted again to the new
            ' width.
            AdjustListviewColumnWidths(_concentrationListView)

            _affinityItem.Affinity_ShowCurves = True

            _affinityItem.InFitStep = False
            Me._finalizeButton.Visible = False

            _affinityItem.XAxisType = Run.AxisType.Linear

            UpdateCharts()

            _AffinityTabPage.ResumeLayout()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    '
    ' Finalize the affinity evaluation
    '
    Private Sub _finalizeButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _finalizeButton.Click
        ' The run is finalized first, then its editing controls are locked.
        Try
            _affinityItem.SetAsFinalized()
            FinalizeGUI()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _settingsButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles _settingsButton.Click
        Try
            ' Without fit arguments the settings dialog has nothing to edit, so the user is told
            ' the likely causes instead.
            If _affinityItem.Affinity_FitArguments Is Nothing Then
                MsgBox("Default fit arguments are not possible to calculate." & vbCrLf & "The cause can be missing curve concentration values or no selected report point.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                Exit Sub
            End If

            Using affinitySettings As New AffinitySettingsForm
                ' Only an OK result changes anything; then the fit is cleared so no results computed
                ' from the old start values remain.
                If affinitySettings.ShowDialog(Me._AffinityTabPage.FindForm, _affinityItem) = DialogResult.OK Then
                    'Force update anyway    NOTE can be optimized for special cases
                    ClearFittedData()
                End If
            End Using

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#Region " Concentration ListView Editing "

    Private Sub _concentrationListViewEditTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListViewEditTextBox.TextChanged
        Try
            CheckNumericInput(_concentrationListViewEditTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps keyboard navigation inside the concentration column while editing. Down, Enter and Tab
    ''' move to the next row, Up to the previous one, and Left or Right move only when the caret is
    ''' at the start or end of the text; every other key goes to the text box.
    ''' </summary>
    Private Sub _concentrationListViewEditTextBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _concentrationListViewEditTextBox.KeyDown
        Try
            Dim keyAccepted As Boolean = True
            Dim newItem As ListViewItem = Nothing
            Dim newSubItem As Integer = 0
            Dim textBoxPosition As Integer

            Dim lastEditedItem As ListViewItem = _concentrationListView.LastEditedItem
            Dim lastEditedSubItem As Integer = _concentrationListView.LastEditedSubItem
            Dim listviewItemCount As Integer = _concentrationListView.Items.Count
            ' lastEditedItem is used unchecked, so this handler expects an edit to be in progress.
            Dim listviewSubItemCount As Integer = lastEditedItem.SubItems.Count
            Dim itemAdded As Boolean = False

            textBoxPosition = _concentrationListViewEditTextBox.SelectionStart

            Select Case e.KeyCode

                Case Keys.Down, Keys.Enter, Keys.Tab
                    ' The edit is committed first, and navigation goes on only when
                    ' EndEditing(True) returns True; on the last row the list takes focus and
                    ' editing simply ends.
                    If _concentrationListView.EndEditing(True) Then
                        If lastEditedItem.Index + 1 < listviewItemCount Then
                            newItem = _concentrationListView.Items(lastEditedItem.Index + 1)
                            newSubItem = 1
                            itemAdded = True
                        Else
                            _concentrationListView.Focus()
                        End If
                    End If

                Case Keys.Up
                    If _concentrationListView.EndEditing(True) Then
                        If lastEditedItem.Index > 0 Then
                            newItem = _concentrationListView.Items(lastEditedItem.Index - 1)
                            newSubItem = 1
                            itemAdded = True
                        Else
                            _concentrationListView.Focus()
                        End If
                    End If

                Case Keys.Right
                    ' With text to the right of the caret the key is left to the text box and
                    ' moves the caret instead of the row.
                    If _concentrationListViewEditTextBox.Text.Length > textBoxPosition Then
                        keyAccepted = False
                    Else
                        If _concentrationListView.EndEditing(True) Then
                            If lastEditedItem.Index + 1 < listviewItemCount Then
                                newItem = _concentrationListView.Items(lastEditedItem.Index + 1)
                                newSubItem = 1
                                itemAdded = True
                            Else
                                ' Right on the last row wraps to the first; for example with 5
                                ' rows, editing index 4 moves to index 0.
                                newItem = _concentrationListView.Items(0)
                                newSubItem = 1
                                itemAdded = True
                            End If
                        End If
                    End If

                Case Keys.Left
                    If textBoxPosition <> 0 Then
                        keyAccepted = False
                    Else
                        If _concentrationListView.EndEditing(True) Then
                            If lastEditedItem.Index > 0 Then
                                newItem = _concentrationListView.Items(lastEditedItem.Index - 1)
                                newSubItem = 1
                                itemAdded = True
                            Else
                                ' Left on the first row wraps to the last row, index Items.Count -
                                ' 1.
                                newItem = _concentrationListView.Items(listviewItemCount - 1)
                                newSubItem = 1
                                itemAdded = True
                            End If
                        End If
                    End If

                Case Else
                    keyAccepted = False
            End Select

            ' Handled navigation keys are kept from the text box, so Enter or Tab do not change
            ' its text or move focus.
            e.Handled = keyAccepted

            If itemAdded Then
                ' The selection is moved only when the row changes, so the first-to-last wrap with
                ' a single row does not reselect the same item.
                If lastEditedItem.Index <> newItem.Index Then
                    _concentrationListView.BeginUpdate()
                    _concentrationListView.SelectedItems.Clear()
                    _concentrationListView.Items(newItem.Index).Selected = True
                    _concentrationListView.Select()
                    _concentrationListView.EndUpdate()
                End If

                ' Editing always resumes in column 1, the concentration column.
                _concentrationListView.StartEditing(_concentrationListViewEditTextBox, newItem, newSubItem)
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    '
    ' Handle update of the concentration list.
    '
    Private Sub _concentrationListView_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _concentrationListView.OnSubItemEndEditing
        ' Checks and stores a concentration typed into the list, or cancels the edit when the text
        ' is not a number.
        Try
            ' Unchanged text leaves the curve and the fit untouched.
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then
                Exit Sub
            End If

            Dim curveItem As Curve = CType(e.Item.Tag, Curve)

            Select Case e.SubItemIndex
                Case 1
                    'Verify that the string can be converted to a numeric value
                    'in the culture region.
                    If e.DisplayText.Length < 1 Then
                        ' An empty entry is taken as a concentration of 0.
                        e.DisplayText = "0"
                    End If

                    Dim d As Double
                    If Global.StringToDouble(e.DisplayText, d) Then
                        curveItem.LigandConcentration = d
                        ' Zero is shown as plain "0"; any other value is shown in the scientific
                        ' format from the preferences, the same format the table is filled with.
                        If d = 0 Then
                            e.DisplayText = d.ToString
                        Else
                            e.DisplayText = d.ToString(Global._preferences.NumberFormatScientific)
                        End If
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information + MsgBoxStyle.OKOnly, "TraceDrawer")
                        Me._concentrationListViewEditTextBox.Focus()
                        ' Cancelling keeps the editor open on the bad text, so the user can
                        ' correct it.
                        e.Cancel = True
                        Exit Sub
                    End If

                Case Else
                    ' Only column 1 can be edited, because OnSubItemClicked starts editing there
                    ' alone.
                    Throw New Exception("Unknown column")
            End Select

            'Update chart, concentration curve and settings
            _affinityItem.Affinity_CreateConcentrationCurve()
            ClearFittedData()
            curveItem.IsDirty = True
            UpdateCharts()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    '
    ' Only handle clicks on sub items. 
    ' All the other stuff is handled in the list view clas.
    '
    Private Sub _concentrationListView_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _concentrationListView.OnSubItemClicked
        Try
            'Don't care about sub item 0 just edit
            If e.SubItemIndex = 1 Then
                Me._concentrationListView.StartEditing(_concentrationListViewEditTextBox, e.Item, e.SubItemIndex)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Selects in the plot the curve whose name matches the selected row and deselects all the
    ''' others, then asks the main GUI to refresh.
    ''' </summary>
    Private Sub _concentrationListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _concentrationListView.SelectedIndexChanged
        Try
            ' An empty selection, as when the selection is cleared before a new row is selected,
            ' leaves the plot as it is.
            If _concentrationListView.SelectedItems.Count = 0 Then
                Exit Sub
            End If

            'avoid loop
            If Not _selectionBySW Then
                'select in plot
                For Each curveItem As Curve In _affinityItem.Curves(True)
                    If curveItem.Name.Equals(_concentrationListView.SelectedItems.Item(0).Text) Then
                        curveItem.ZedGraphSelected = True
                    Else
                        curveItem.ZedGraphSelected = False
                    End If
                Next

                _affinityItem.IMainGUI.RefreshSelectionState()
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _concentrationListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _concentrationListView.ColumnClick
        Try
            Me._concentrationListView.BeginUpdate()
            ' The sorter decides the order for the clicked column; BeginUpdate and EndUpdate keep
            ' the list from redrawing while it sorts.
            _listViewSorter.SortListView(Me._concentrationListView, e.Column)
            Me._concentrationListView.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
