Imports System.Text

Imports rmathif.RMath

Imports ZedGraph

Public Class OpenSimulatedDataForm

    ''' <summary>
    ''' The constructor raises _initiating around InitializeComponent. Any change handler that
    ''' checks the flag then returns early while the designer sets control values. It has to,
    ''' because _run does not exist until showDialog creates it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        _initiating = True

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        _initiating = False

        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' These are the column header texts. InitializeCurvesListView must add them in the same order
    ''' as the index constants below and as the sub items PopulateCurvesListView adds. The edit,
    ''' fill and check handlers find their data by index. Description is column 5 and has no index
    ''' constant.
    ''' </summary>
    Private Const _CURVE_INCLUDED As String = "Include"
    Private Const _CURVE_NAME As String = "Curve name"
    Private Const _CURVE_LIGAND As String = "Ligand"
    Private Const _CURVE_LIGAND_CONCENTRATION As String = "Ligand conc.(M)"
    Private Const _CURVE_TARGET As String = "Target"
    Private Const _CURVE_DESCRIPTION As String = "Description"
    ''' <summary>
    ''' These are the sub item indexes of the curve list. Index 0 holds no text: it carries the
    ''' check box and shows the curve colour as its back colour. Editing and the fill menu both skip
    ''' it.
    ''' </summary>
    Private Const _CURVE_INCLUDED_COLUMN As Integer = 0
    Private Const _CURVE_NAME_COLUMN As Integer = 1
    Private Const _CURVE_LIGAND_COLUMN As Integer = 2
    Private Const _CURVE_LIGAND_CONCENTRATION_COLUMN As Integer = 3
    Private Const _CURVE_TARGET_COLUMN As Integer = 4

    ' Temperature curve name
    Private Const _TEMP_CURVE_NAME As String = "Temperature curve"
    ''' <summary>
    ''' This path lies under Application.StartupPath and has no extension. _helpButton_Click appends
    ''' .pdf, then .html, then .htm, and opens the first file that exists.
    ''' </summary>
    Private Const _HELP_FILE_NAME As String = "Help\Help"
    ' Minimum time spent in baseline
    Private Const _MIN_BASELINE_TIME As Integer = 20

    ' Number format for curve names with concentration
    Private _decimalNumberFormat As Globalization.NumberFormatInfo

    ' Indicate the advanced mode (off advanced sim mode, on normal import dialog)
    Private _advancedMode As Boolean

    ' Run created in form, or given as argument, which new curves are added to
    Private _run As Run
    ' Flag is set BEFORE initialization and cleared AFTER
    Private _initiating As Boolean
    ' Flag indicates if OK button was clicked
    Private _okButtonClicked As Boolean = False

    ' Curve-simulator
    Private WithEvents _simulator As rmathif.RMath
    ' Simulated curve colors
    Private _colors As ColorRotator = New ColorRotator
    ' Simulated curve count
    Private _count As Integer = 1
    ' Flag indicates if all checks in
    ' listview is going to be (un)checked
    Private _checkAll As Boolean
    ' Buffer variable, use to avoid adding items
    ' to list twice
    Private _populatingListView As Boolean
    ' Data in last selected cell for fill column menu item
    Private _fillColumnText As String
    ' Last selected subitem in list for fill column menu item
    Private _fillColumnSubItem As Integer
    ' Last used column for editing
    Private _editedColumn As Integer
    ' Provides ordering for listview column headers
    Private _listViewColumnSorter As ListViewColumnSorter = New ListViewColumnSorter
    ' Result of last simulation
    Private _fitResults As Boolean
    ' Progress dialog
    Private _progressForm As ProgressForm
    ' Zoom to extents menu item in chart context menu
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    ' Coordinate text in chart
    Private _coords As TextObj
    ' Flag indicates if coordinates are shown relative to first click position
    Private _relativeCoords As Boolean
    ' First clicked position
    Private _startX As Double
    ''' <summary>
    ''' _startX and _startY hold the graph coordinates of the last left-button press.
    ''' _chart_MouseDownEvent sets them, and _chart_MouseMoveEvent subtracts them from the pointer
    ''' position while _relativeCoords is set.
    ''' </summary>
    Private _startY As Double

#Region " Methods "

    ''' <summary>
    ''' Shows the dialog
    ''' </summary>
    ''' <param name="parent">The owner window</param>
    ''' <param name="maximized">True if window should be maximized</param>
    ''' <returns>A run</returns>
    Public Overloads Function showDialog(ByVal parent As Form, ByVal maximized As Boolean) As Run
        ' The method builds a fresh run stamped with the current date and time, prepares the
        ' controls, then blocks in the base ShowDialog until the form closes. _run is returned
        ' only when _okButton_Click has set _okButtonClicked. By then _run has been replaced by
        ' the checked-curve copy from CreateRun.
        Try
            ' Set owner icon
            Me.Icon = parent.Icon
            ' Set advanced dialog mode from preferences
            _advancedMode = Global._preferences.AdvancedLTOpenDialog

            ' Add simulated run
            _run = New Run("Simulated data " & Now.ToShortDateString & " " & Now.ToLongTimeString, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)
            ' DisplayName is the name shown in the name box and the chart title. It is also the
            ' name _okButton_Click checks against other runs for duplicates.
            _run.DisplayName = "Simulation " & Now.ToShortDateString & " " & Now.ToLongTimeString
            _run.XAxisUnit = Run.XAxisUnits.Seconds
            _run.YAxisLabel = "CPS"

            ' Show dialog
            Initailize()
            If maximized = True Then
                WindowState = FormWindowState.Maximized
            End If
            ' VB is case-insensitive, so this one-argument call resolves to the inherited
            ' Form.ShowDialog, not to this two-argument overload. It returns only once the form
            ' closes through OK, Cancel or the window's close box.
            ShowDialog(parent)

            ' Set return values
            If _okButtonClicked = True Then
                Return _run
            Else
                ' Cancel or closing the window leaves _okButtonClicked False. The caller then
                ' receives Nothing and every simulated curve is discarded with the form.
                Return Nothing
            End If

        Finally
            ' Whichever path ran, this releases the progress dialog if a simulation created one
            ' and the form closes while it is still referenced.
            If Not _progressForm Is Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Initializes form controls
    ''' </summary>
    Private Sub Initailize()
        ' Initailize runs with _initiating set. Binding the X-axis combo box and selecting its
        ' item in UpdateProperties then cannot reach _xAxisUnitComboBox_SelectedIndexChanged,
        ' which would call SetXAXisUnit on a run that is still being prepared.
        _initiating = True

        Me.Text = "Simulating data"

        ' The combo box items are the Run.XAxisUnits enum values themselves. UpdateProperties can
        ' therefore select _run.XAxisUnit directly, and the change handler parses
        ' SelectedItem.ToString back to the enum.
        _xAxisUnitComboBox.DataSource = [Enum].GetValues(GetType(Run.XAxisUnits))

        _xAxisUnitComboBox.Enabled = True
        _yAxisUnitTextBox.Enabled = True

        ' Verify mandatory properties
        _run.UpdatePropertyValue(_run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), _run.ID)
        _run.UpdatePropertyValue(_run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type), "Simulated instrument", True)
        _run.UpdatePropertyValue(_run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_id), "", True)
        _run.UpdatePropertyValue(_run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Software), "TraceDrawer", True)
        _run.UpdatePropertyValue(_run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Solid_support), "Simulation", True)
        _run.UpdatePropertyValue(_run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_time), "Simulation", True)
        _run.UpdatePropertyValue(_run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_temp), "Simulation", True)

        ' Update properties
        UpdateProperties()
        UpdateUnitLabels()
        PopulateSimulationControls()
        ' Selecting index 0 raises _modelComboBox_SelectedIndexChanged, which enables the inputs
        ' for the first enum member, OneToOne. The call must come after
        ' PopulateSimulationControls, which is what fills the list.
        _modelComboBox.SelectedIndex = 0

        ' Populate list and insert curves into chart, update the chart
        PopulateCurvesListView()
        ' InitalizeCoords and InitiateChart style the pane before UpdateChart(True) draws whatever
        ' curves the run holds at this point.
        InitalizeCoords()
        InitiateChart()
        UpdateChart(True)
        ' AxisChange recomputes the ZedGraph axis ranges from the current curve list. Without it
        ' the scales would not match the data until the next change.
        _chart.GraphPane.AxisChange()
        _chart.Refresh()

        _initiating = False
    End Sub

    ''' <summary>
    ''' Populates simulation controles
    ''' </summary>
    Private Sub PopulateSimulationControls()
        Dim modelName As String

        ' Index 0 is the 0.1 Hz entry in the designer's item list. SimulateCurves maps the index,
        ' not the text, to a data frequency, so the items must stay in the order 0.1, 1, 10 Hz.
        _frequencyComboBox.SelectedIndex = 0

        _modelComboBox.Items.Clear()
        ' The model list shows the enum member names. Handlers recover the model by Enum.Parse on
        ' the selected text, so renaming a member changes both what the user sees and what is
        ' parsed.
        For Each modelName In System.Enum.GetNames(GetType(KineticSimulationModel))
            _modelComboBox.Items.Add(modelName)
        Next
        ' These set the default Bl value and noise percentage at start-up, replacing whatever text
        ' the designer put in those boxes.
        _biTextBox.Text = (0.1).ToString
        _signalToNoiseRationTextBox.Text = (5).ToString
    End Sub

    ''' <summary>
    ''' Clears the listview and adds column headers to it
    ''' </summary>
    Private Sub InitializeCurvesListView()
        ' Clear removes columns as well as items, so all six headers are added again on every
        ' rebuild. Width -2 asks Windows Forms to size each column automatically.
        _curvesListViewEx.Clear()
        _curvesListViewEx.Columns.Add(_CURVE_INCLUDED, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_NAME, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND_CONCENTRATION, -2, HorizontalAlignment.Right)
        _curvesListViewEx.Columns.Add(_CURVE_TARGET, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_DESCRIPTION, -2, HorizontalAlignment.Left)
    End Sub

    ''' <summary>
    ''' Adds a text object to show the coordinate position
    ''' </summary>
    Private Sub InitalizeCoords()
        ' If coords variable is not initialized create it
        If _coords Is Nothing Then
            ' The text object is created once and reused, and its tag identifies it among the
            ' pane's graphic objects. Its location is in pane fractions, so (0, 1) with left and
            ' bottom alignment pins the text to the pane's bottom-left corner at any zoom.
            _coords = New TextObj
            _coords.Tag = "Coord"
            _coords.Text = String.Format("({0},{1})", "0", "0")
            _coords.FontSpec.Border.IsVisible = False
            _coords.FontSpec.Fill.IsVisible = False
            _coords.ZOrder = ZOrder.A_InFront
            _coords.Location = New Location(0, 1, CoordType.PaneFraction)
            _coords.Location.AlignH = AlignH.Left
            _coords.Location.AlignV = AlignV.Bottom
        End If

        ' Add coordinate object to chart
        _chart.GraphPane.GraphObjList.Add(_coords)
    End Sub

    ''' <summary>
    ''' Clears the listview Then adds column headers and data
    ''' </summary>
    Private Sub PopulateCurvesListView()
        ' Raising _populatingListView makes _curvesListViewEx_ItemCheck ignore check changes while
        ' rows are rebuilt. Curve visibility is therefore only read here, never written.
        _populatingListView = True

        ' Buffer values
        Dim headerData(4) As String
        Dim curve As Curve
        Dim newColumn As New ColumnHeader
        Dim item As ListViewItem
        Dim curveColor As Color

        ' Initiate list
        _curvesListViewEx.BeginUpdate()
        InitializeCurvesListView()
        curveColor = _curvesListViewEx.BackColor

        ' Adding curves to list
        For Each curve In _run.Curves
            ' Each row is rebuilt from the run. Its Tag keeps a reference to the Curve, which is
            ' how selection, checking, editing and CreateRun get from a row back to its data
            ' whatever the sort order.
            item = New ListViewItem("", 0)
            ' UseItemStyleForSubItems must be False for the per-sub-item BackColor on the next
            ' line to take effect. The first cell is painted in the curve's chart colour and so
            ' acts as a legend.
            item.UseItemStyleForSubItems = False
            ' The check box mirrors Curve.Visible. After the rebuild, the check menu handlers and
            ' ItemCheck keep the two in step.
            item.Checked = curve.Visible
            item.SubItems(_CURVE_INCLUDED_COLUMN).BackColor = curve.ZedGraphColor
            item.SubItems.Add(curve.Name)
            item.SubItems.Add(curve.Ligand)

            ' Zero is shown as plain text. Other values use the preference number format with a
            ' two-digit exponent: for example, 1E-08 with a format of 0.00 becomes 1.00E-08.
            ' _curvesListViewEx_OnSubItemEndEditing formats edited values the same way.
            If curve.LigandConcentration = 0 Then
                item.SubItems.Add(curve.LigandConcentration.ToString)
            Else
                item.SubItems.Add(curve.LigandConcentration.ToString(_preferences.NumberFormat & "E00"))
            End If

            item.SubItems.Add(curve.Target)
            item.SubItems.Add(curve.Description)
            item.Tag = curve
            _curvesListViewEx.Items.Add(item)
        Next

        ' Add and remove column, obs, work-around to make autoresize add room for sorting-image
        newColumn.Text = ""
        _curvesListViewEx.Columns.Add(newColumn)
        ' Width -2 is applied again to every column after all rows have been added, so the
        ' automatic sizing takes the row contents into account.
        For Each column As ColumnHeader In _curvesListViewEx.Columns
            column.Width = -2
        Next
        _curvesListViewEx.Columns.Remove(newColumn)
        _curvesListViewEx.EndUpdate()

        _populatingListView = False
    End Sub

    ''' <summary>
    ''' Add curves to current run
    ''' </summary>
    ''' <param name="run">The run to add curves to</param>
    ''' <param name="curves">A hashtable containing the curves</param>
    Private Sub AddCurvesToRun(ByVal run As Run, ByVal curves As Hashtable)
        ' Buffer variables
        Dim curve As Curve
        ' Original name
        Dim name As String

        ' Curves with no points are dropped. Hashtable enumeration order is unspecified, so the
        ' curves may be added in any order. Each name is made unique against the target run before
        ' AddCurve is called.
        For Each curve In curves.Values
            If curve.NumberOfPoints > 0 Then
                ' Buffer original name
                name = curve.Name
                ' Make name unique
                curve.Name = run.GetUniqueCurveName(name)
                ' Add curve
                run.AddCurve(curve)
            End If
        Next
    End Sub

#End Region

#Region " Chart "

    ''' <summary>
    ''' Initiates the axis labels and drawing options
    ''' </summary>
    Private Sub InitiateChart()
        ' Create title
        _chart.GraphPane.Title.Text = _run.Filename
        ' Fonts keep a fixed size when the chart is resized. The legend is hidden because the
        ' list's first column already shows each curve's colour. A grace of 0.01 on each axis end
        ' adds 1 % of the range, e.g. 7.5 s of margin on a 0 to 750 s axis.
        _chart.GraphPane.IsFontsScaled = False
        _chart.GraphPane.Legend.IsVisible = False
        ' Set axis labels
        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.XAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.XAxis.Scale.MaxGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MaxGrace = 0.01
    End Sub

    ''' <summary>
    ''' Returns a copy of current run including the marked curves
    ''' </summary>
    ''' <returns>A run</returns>
    Private Function CreateRun() As Run
        ' Buffer
        Dim curve As Curve
        ' CreateRun builds the run handed back to the caller: a clone of _run carrying its fields,
        ' with its curves replaced by those of the checked rows in list order. The curves come
        ' from the row Tags, i.e. the objects PopulateCurvesListView took from _run.Curves.
        Dim curves As New ArrayList
        Dim listViewItem As ListViewItem
        Dim run As Run

        ' Add fields to run, no curves
        run = CType(_run.Clone, Run)
        ' Name and description are read from the text boxes, so text still sitting in the boxes
        ' counts even if their Leave handlers have not run.
        run.DisplayName = _nameTextbox.Text
        run.Description = _descriptionTextBox.Text

        ' Add checked curves
        For Each listViewItem In _curvesListViewEx.CheckedItems
            curve = CType(listViewItem.Tag, Curve)
            If curve Is Nothing Then
                Throw New Exception("Create Run - Curve not found: " & curve.Name)
            End If
            curves.Add(curve)
        Next

        ' Remove only curve and add curves to avoid messaging
        run.RemoveAllCurves()
        run.AddCurves(curves)
        run.AllowCurveAdd = False

        ' Return new run
        Return run
    End Function

    ''' <summary>
    ''' Updates the properties gui
    ''' </summary>
    Private Sub UpdateProperties()
        ' UpdateProperties copies the run into the controls: name, description, axis units, and
        ' the property collection shown in the grid. Selecting the X unit here raises the combo
        ' box's change handler, which acts only when _initiating is False.
        _nameTextbox.Text = _run.DisplayName
        _descriptionTextBox.Text = _run.Description
        _yAxisUnitTextBox.Text = _run.YAxisLabel
        _xAxisUnitComboBox.SelectedItem = _run.XAxisUnit
        _runPropertyGrid.SelectedObject = _run.GetPropertyCollection(False)
        _runPropertyGrid.Refresh()
    End Sub

    ''' <summary>
    ''' Updates the chart
    ''' </summary>
    ''' <param name="redrawCurves">If true the curves are redrawn</param>
    Private Sub UpdateChart(ByVal redrawCurves As Boolean)
        ' Update chart
        _chart.GraphPane.Title.Text = _run.DisplayName
        ' Titles are read from the run again on every call. After changing DisplayName, the X unit
        ' or the Y label, UpdateChart(False) is enough; passing True also rebuilds the chart's
        ' curves through DrawCurves.
        _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
        _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel

        ' Redraw curves if flag is set
        If redrawCurves = True Then
            DrawCurves()
        End If

        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Draws curves
    ''' </summary>
    Private Sub DrawCurves()
        ' Buffer
        Dim curve As New Curve

        ' Clear chart
        _chart.GraphPane.CurveList.Clear()
        ' The pane's curve list is rebuilt from _run.Curves on each call, using each Curve's
        ' ZedGraphCurve. GraphObjList is emptied as well, and only the coordinate text is added
        ' back.
        _chart.GraphPane.GraphObjList.Clear()
        InitalizeCoords()

        ' Add curves
        For Each curve In _run.Curves
            _chart.GraphPane.CurveList.Add(curve.ZedGraphCurve)
        Next

        ' Update axis labels
        If Not curve Is Nothing Then
            _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
            _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel
        End If

        ' Refresh chart
        _chart.Invalidate()
    End Sub

    ''' <summary>
    ''' Updates the coordinate position for the chart
    ''' </summary>
    ''' <param name="xCoord">The X coordinate</param>
    ''' <param name="yCoord">The Y coordinate</param>
    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        ' This overload shows absolute graph coordinates in the preference number format, e.g.
        ' (12.5,40.0) with a format of 0.0.
        _coords.Text = String.Format("({0},{1})", xCoord.ToString(_preferences.NumberFormat), yCoord.ToString(_preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Updates the coordinate position for the chart
    ''' </summary>
    ''' <param name="xBase">The X coordinate</param>
    ''' <param name="yBase">The Y coordinate</param>
    ''' <param name="relativeX">The X coordinate relative to the base </param>
    ''' <param name="relativeY">The Y coordinate relative to the base </param>
    Private Sub UpdateCoords(ByVal xBase As Double, ByVal yBase As Double, ByVal relativeX As Double, ByVal relativeY As Double)
        ' This overload shows the press position followed by the offset from it. A press at
        ' (10,50) with the pointer at (25,80) shows (10,50) : (15,30), before number formatting.
        _coords.Text = String.Format("({0},{1}) : ({2},{3})", xBase.ToString(_preferences.NumberFormat), yBase.ToString(_preferences.NumberFormat), relativeX.ToString(_preferences.NumberFormat), relativeY.ToString(_preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Zoom too extents
    ''' </summary>
    ''' <param name="keepZoomStack">Indicates if the zoom stack should be kept</param>
    Private Sub ZoomToExtents(ByVal keepZoomStack As Boolean)
        ' ZoomToExtents returns the pane to its full scale. With keepZoomStack, the current view
        ' is pushed and the stack copied; after the zoom-out the copies are pushed back in index
        ' order and the top is popped, which ZedGraph applies to the pane. Both callers in this
        ' form pass False, so the zoom stack ends empty.
        Dim i As Integer
        Dim zoomStack As ZoomStateStack = Nothing

        If keepZoomStack = True Then
            ' Store old zoom stack
            _chart.GraphPane.ZoomStack.Push(_chart.GraphPane, ZoomState.StateType.Zoom)
            zoomStack = _chart.GraphPane.ZoomStack.Clone
        End If

        ' Restore original chart scale and re-draw
        _chart.ZoomOutAll(_chart.GraphPane)
        _chart.RestoreScale(_chart.GraphPane)
        _chart.Invalidate()

        ' Clear zoom stack
        _chart.GraphPane.ZoomStack.Clear()

        ' Re-add old stack and pop top item (make one step back)
        ' obs, not able to replace whole stack
        If keepZoomStack = True Then
            For i = 0 To zoomStack.Count - 1
                _chart.GraphPane.ZoomStack.Push(zoomStack(i))
            Next
            _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
        End If

        ' Refresh
        _chart.Refresh()
    End Sub

#End Region

#Region " GUI "

    ' Disables gui when loading run
    Private Sub EnableGUI(ByVal enable As Boolean)
        ' Disabling the whole form and showing the wait cursor blocks input during long work.
        ' Enabling restores the default cursor and gives the form focus again.
        If enable = True Then
            ' Reset mouse cursor
            Me.Cursor = Cursors.Default
            ' Enable form
            Me.Enabled = True
            ' Set focus
            Me.Focus()
        Else
            ' Set mouse cursor
            Me.Cursor = Cursors.WaitCursor
            ' Disable form
            Me.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Updates simulation gui
    ''' </summary>
    ''' <param name="model">The selected simulation model</param>
    Private Sub UpdateSimulationGUI(ByVal model As KineticSimulationModel)
        'Change visible and enabled fields according to choosen model
        _uptakeTextBox.Enabled = True
        ' Every call first restores the layout the non-dissociation models share: concentration
        ' input shown, start Bmax hidden, heading and zero-concentration option reset. The Select
        ' then enables only the constants the chosen model uses. Without this reset, switching
        ' away from DissociationRate would keep its layout.
        _startConcLabel.Visible = True
        _startConcTextBox.Visible = True
        _startConcUnitLabel.Visible = True
        _startBmaxTextBox.Visible = False
        _startBmaxLabel.Visible = False
        _splitLabel.Text = "2. Concentrations"
        _zeroConcCurveCheckBox.Enabled = True

        Select Case model
            Case KineticSimulationModel.OneToOne
                _bMaxTextBox.Enabled = True
                _kaTextBox.Enabled = True
                _kdTextBox.Enabled = True
                _biTextBox.Enabled = True
                ' kt is enabled only for the diffusion-corrected model, and nB and Vol only for
                ' the depletion-corrected one. CreateSimulationDescription lists exactly the
                ' enabled constants, so these flags also decide what each curve's description
                ' records.
                _ktTextBox.Enabled = False
                _nBTextBox.Enabled = False
                _volTextBox.Enabled = False

            Case KineticSimulationModel.OneToOneDiffusionCorrected
                _bMaxTextBox.Enabled = True
                _kaTextBox.Enabled = True
                _kdTextBox.Enabled = True
                _biTextBox.Enabled = True
                _ktTextBox.Enabled = True
                _nBTextBox.Enabled = False
                _volTextBox.Enabled = False

            Case KineticSimulationModel.OneToOneDepletionCorrected
                _bMaxTextBox.Enabled = True
                _kaTextBox.Enabled = True
                _kdTextBox.Enabled = True
                _biTextBox.Enabled = True
                _ktTextBox.Enabled = False
                _nBTextBox.Enabled = True
                _volTextBox.Enabled = True

            Case KineticSimulationModel.DissociationRate
                ' The dissociation model uses only kd among the constants: uptake, Bmax, ka and Bl
                ' are disabled. The start Bmax box is moved onto the start concentration's place
                ' and shown in its stead, so the second section asks for the first curve's Bmax.
                _uptakeTextBox.Enabled = False
                _bMaxTextBox.Enabled = False
                _kaTextBox.Enabled = False
                _kdTextBox.Enabled = True
                _biTextBox.Enabled = False
                _ktTextBox.Enabled = False
                _nBTextBox.Enabled = False
                _volTextBox.Enabled = False
                _startBmaxLabel.Location = _startConcLabel.Location()
                _startBmaxTextBox.Location = _startConcTextBox.Location()
                _startBmaxTextBox.Visible = True
                _startBmaxLabel.Visible = True
                _startConcLabel.Visible = False
                _startConcTextBox.Visible = False
                _startConcUnitLabel.Visible = False

                _splitLabel.Text = "2. Bmax at zero"
                ' Only Enabled changes here. The check box keeps its Checked value, which is what
                ' SimulateCurves reads when counting and building curves.
                _zeroConcCurveCheckBox.Enabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Checks numeric input and makes sure that is only digits
    ''' </summary>
    ''' <param name="textbox">The textbox with input to check as object</param>
    ''' <returns>True if input is digits</returns>
    Private Function CheckNumericTextboxInput(ByVal textbox As Object) As Boolean
        ' The sender is cast to TextBox and passed to Global.CheckNumericInput; the TextChanged
        ' handlers below ignore the result. If anything throws, the exception is reported and the
        ' function falls through to the default value, False.
        Try
            Return Global.CheckNumericInput(CType(textbox, TextBox))
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Verifies input on form
    ''' </summary>
    ''' <param name="control">The incorrect textbox as reference parameter</param>
    ''' <param name="nonNegative">A non-negative value is expected as reference parameter</param>
    ''' <returns>True if input is valid</returns>
    Private Function VerifyInput(ByRef control As TextBox, ByRef nonNegative As Boolean) As Boolean
        ' VerifyInput checks the simulation boxes in screen order and stops at the first failure,
        ' handing that box back through control so the caller can select and focus it. nonNegative
        ' tells the caller which message to show. It starts True, and only the Bl check sets it
        ' False, because Bl is checked for being numeric but may be negative.
        Dim number As Integer
        Dim value As Double
        nonNegative = True

        ' The single variable value is reused by every check. The two-argument CheckNumericInput
        ' fills it with the parsed number, and the sign test reads it.
        If Not Global.CheckNumericInput(_uptakeTextBox, value) OrElse value < 0 Then
            control = _uptakeTextBox
            Return False
        End If

        If Not Global.CheckNumericInput(_retentionTextBox, value) OrElse value < 0 Then
            control = _retentionTextBox
            Return False
        End If

        If _bMaxTextBox.Enabled AndAlso Not Global.CheckNumericInput(_bMaxTextBox, value) OrElse value < 0 Then
            control = _bMaxTextBox
            Return False
        End If

        If _kaTextBox.Enabled AndAlso Not Global.CheckNumericInput(_kaTextBox, value) OrElse value < 0 Then
            control = _kaTextBox
            Return False
        End If

        If _kdTextBox.Enabled AndAlso Not Global.CheckNumericInput(_kdTextBox, value) OrElse value < 0 Then
            control = _kdTextBox
            Return False
        End If

        ' Bl uses the one-argument check, so any numeric value passes here, negative ones
        ' included.
        If _biTextBox.Enabled AndAlso Not Global.CheckNumericInput(_biTextBox) Then
            nonNegative = False
            control = _biTextBox
            Return False
        End If

        If _ktTextBox.Enabled AndAlso Not Global.CheckNumericInput(_ktTextBox, value) OrElse value < 0 Then
            control = _ktTextBox
            Return False
        End If

        If _nBTextBox.Enabled AndAlso Not Global.CheckNumericInput(_nBTextBox, value) OrElse value < 0 Then
            control = _nBTextBox
            Return False
        End If

        If _volTextBox.Enabled AndAlso Not Global.CheckNumericInput(_volTextBox, value) OrElse value < 0 Then
            control = _volTextBox
            Return False
        End If

        If _startConcTextBox.Enabled AndAlso Not Global.CheckNumericInput(_startConcTextBox, value) OrElse value < 0 Then
            control = _startConcTextBox
            Return False
        End If

        If _multiplicatorTextBox.Enabled AndAlso Not Global.CheckNumericInput(_multiplicatorTextBox, value) OrElse value < 0 Then
            control = _multiplicatorTextBox
            Return False
        End If

        ' The curve count is parsed as an integer. Zero passes here; _generateButton_Click rejects
        ' it separately with its own message.
        If _curveCountTextBox.Enabled AndAlso Not Global.CheckIntegerInput(_curveCountTextBox, number) OrElse number < 0 Then
            control = _curveCountTextBox
            Return False
        End If

        If _signalToNoiseRationTextBox.Enabled AndAlso Not Global.CheckNumericInput(_signalToNoiseRationTextBox, value) OrElse value < 0 Then
            control = _signalToNoiseRationTextBox
            Return False
        End If

        ' There is no error
        Return True
    End Function

#End Region

#Region " Simulation "

    ''' <summary>
    ''' Simulates curves and adds curves to list
    ''' </summary>
    Private Sub SimulateCurves()
        ' SimulateCurves builds one concentration profile per curve on a common time grid in
        ' seconds. It passes the profiles, with the model's fit arguments, to the RMath simulator,
        ' which computes the responses. It then adds optional uniform noise, converts time back to
        ' the run's X unit, and hands the result to AddCurvesToChart. Progress appears in a
        ' modeless ProgressForm owned by this form.
        Dim i, j As Integer
        Dim points As Integer
        Dim c As rmathif.CurveXYC
        Dim baselineTime As Integer
        Dim q As Double
        Dim NoiseLevel As Double
        Dim Y_order As Double
        Dim AutoFitTarget As rmathif.RMath.targetfcn
        Dim AutoFitArgs As rmathif.FitArgument() = Nothing
        Dim curves As New ArrayList
        Dim uptake, retention As Double
        Dim curveCount As Integer
        Dim dataFrequency As Double
        Dim xAxisUnitScale As Double
        Dim model As KineticSimulationModel

        'Initialize simulator 
        _simulator = New rmathif.RMath("<RMATH_LICENSE_KEY>")

        ' Calculate the numbers of curves that should be simulated
        curveCount = StringToInteger(_curveCountTextBox.Text)
        ' Add one curve if a zero concentration curve should be added
        If _zeroConcCurveCheckBox.Checked = True Then
            ' The zero-concentration curve comes on top of the requested count. For example, 5
            ' requested with the box checked gives 6 profiles, and the fit arguments below are
            ' built for that total.
            curveCount = curveCount + 1
        End If

        ' Initiate progress dialog
        _progressForm = New ProgressForm("Simulating data", False, True)
        ' The bar advances once per profile built, once per curve in the noise pass, and one more
        ' step after that pass.
        _progressForm.ProgressMax = (curveCount * 2) + 1
        _progressForm.Progress = 1
        _progressForm.Show(Me)
        _progressForm.ProgressOperation = "Creating base curves..."

        ' AutoFit arguments are set in dependence of model selected
        model = CType([Enum].Parse(GetType(KineticSimulationModel), CStr(_modelComboBox.SelectedItem)), KineticSimulationModel)
        ' Each model pairs an RMath target function with fit arguments built for curveCount
        ' curves. The helpers receive the count including any zero-concentration curve.
        Select Case model
            Case KineticSimulationModel.OneToOne
                AutoFitTarget = targetfcn.KineticsOneOne
                AutoFitArgs = FitArgumentsOneToOne(curveCount)
            Case KineticSimulationModel.OneToOneDiffusionCorrected
                AutoFitTarget = targetfcn.KineticsOneOneDL
                AutoFitArgs = FitArgumentsOneToOneDiffusion(curveCount)
            Case KineticSimulationModel.OneToOneDepletionCorrected
                AutoFitTarget = targetfcn.KineticsOneOneDP
                AutoFitArgs = FitArgumentsOneToOneDepletion(curveCount)
            Case KineticSimulationModel.DissociationRate
                AutoFitTarget = targetfcn.KineticsOneOneDissociationOnly
                AutoFitArgs = FitArgumentsDissociation(curveCount)
        End Select

        ' Get unit multiplicator to convert unit to seconds
        xAxisUnitScale = Run.GetXUnitScaleValue(_run.XAxisUnit)

        '1 Find the needed values for simulation, uptake/retention time is given in current time scale
        uptake = StringToDouble(_uptakeTextBox.Text) * xAxisUnitScale
        retention = StringToDouble(_retentionTextBox.Text) * xAxisUnitScale
        ' The index follows the designer's item order: 0 = 0.1 Hz, 1 = 1 Hz, 2 = 10 Hz. Sample
        ' spacing is 1 / frequency seconds, e.g. 10 s at 0.1 Hz.
        Select Case _frequencyComboBox.SelectedIndex
            Case 0
                ' 0.1 Hz, 10 sek inteval
                dataFrequency = 0.1
            Case 1
                ' 1 Hz, 1 sek interval
                dataFrequency = 1
            Case 2
                ' 10 Hz, 0,1 sek intervall
                dataFrequency = 10
            Case Else
                Throw New Exception("Unknown data collection frequency")
        End Select
        ' The baseline is 5 % of uptake plus retention, but at least 20 s. Assigning to an Integer
        ' rounds. With 120 s uptake and 600 s retention, baselineTime = 36; with 100 s and 200 s
        ' it would be 15 and is raised to 20.
        baselineTime = (uptake + retention) * 0.05
        If baselineTime < _MIN_BASELINE_TIME Then
            baselineTime = _MIN_BASELINE_TIME
        End If
        ' There is one sample at time zero plus one per interval across baseline, uptake and
        ' retention. With the 36 s example at 0.1 Hz, 1 + Floor(756 × 0.1) = 76 points, at 0, 10,
        ' …, 750 s.
        points = 1 + Math.Floor((uptake + retention + baselineTime) * dataFrequency)
        ' q is the first curve's concentration and Y_order the factor between successive curves,
        ' so curve i gets q × Y_order^i. With a start of 1e-8 and a factor of 3, five curves get
        ' 1e-8, 3e-8, 9e-8, 2.7e-7 and 8.1e-7.
        q = StringToDouble(_startConcTextBox.Text)
        ' Y_order is used as variation in concentration between the different curves
        Y_order = StringToDouble(_multiplicatorTextBox.Text)

        '2 Generate the needed concentration jumps
        For i = 0 To curveCount - 1
            ' ReDim without Preserve allocates new zeroed arrays on every pass, so each profile
            ' added below owns its own x, y and c arrays. y stays zero for the simulator to fill.
            ReDim c.x(points - 1)
            ReDim c.y(points - 1)
            ReDim c.c(points - 1)
            For j = 0 To points - 1
                'Create the needed time points
                c.x(j) = j / dataFrequency
                'Create the needed concentration jumps
                If c.x(j) >= baselineTime AndAlso c.x(j) < Math.Ceiling(baselineTime + uptake) Then
                    ' Ligand is present only from baselineTime up to, but not including,
                    ' Ceiling(baselineTime + uptake); before and after that it is zero, giving
                    ' baseline and retention. With a 36 s baseline and 120 s uptake at 0.1 Hz, the
                    ' samples at 40 to 150 s (indexes 4 to 15) carry the concentration.
                    If _zeroConcCurveCheckBox.Checked = True Then
                        ' With the zero curve, profile 0 stays at zero throughout and the
                        ' remaining profiles shift the exponent down by one. Profile 1 gets q,
                        ' profile 2 gets q × Y_order, and so on.
                        If i = 0 Then
                            ' Empty curve at zero ligand concentration
                            c.c(j) = 0
                        Else
                            ' Curves with ligand concentration
                            c.c(j) = q * Y_order ^ (i - 1)
                        End If
                    Else
                        ' If no extra 0 concentration curve should be added, all curves will be added with concentration
                        c.c(j) = q * Y_order ^ i
                    End If
                Else
                    'Baseline and retention
                    c.c(j) = 0
                End If
            Next
            'Add the result to the total dataset
            Dim tempCurve As New rmathif.CurveXYC
            ' A new CurveXYC receives this pass's arrays. The next pass's ReDim creates fresh ones
            ' and leaves these untouched.
            tempCurve.Add(c.x, c.y, c.c)
            curves.Add(tempCurve)
            _progressForm.Progress += 1
        Next

        '3 Simulate the curves
        _progressForm.ProgressOperation = "Simulating curves..."
        ' On a False return, the progress dialog is closed here and the user is told to check the
        ' input. Exceptions raised by the simulator are not caught here; they reach
        ' _generateButton_Click.
        If Not _simulator.SimulateCurves(AutoFitArgs, curves, AutoFitTarget) Then
            _progressForm.Hide()
            _progressForm.Dispose()
            _fitResults = False
            MsgBox("Failed to simulate curves, please check input values.", MsgBoxStyle.Information, "TraceDrawer")
            Exit Sub
        End If

        '4 Add noise
        _progressForm.ProgressOperation = "Adding noise..."
        If _shortNoiseCheckBox.Checked Then
            ' The noise amplitude is a percentage of the Bmax text: Bmax 100 and 5 % give
            ' NoiseLevel 5. Rnd returns values in [0, 1), so each point moves by a uniform amount
            ' in [-2.5, 2.5).
            NoiseLevel = StringToDouble(_bMaxTextBox.Text) * StringToDouble(_signalToNoiseRationTextBox.Text) / 100
        End If
        Dim curve As rmathif.CurveXYC
        For Each curve In curves
            ' initialize random number generator 
            Randomize()
            For i = 0 To curve.y.Length - 1
                If _shortNoiseCheckBox.Checked Then
                    ' add noise to the data
                    curve.y(i) = curve.y(i) + (NoiseLevel * Rnd() - NoiseLevel / 2)
                End If
                ' convert the time scale from seconds
                curve.x(i) = curve.x(i) / xAxisUnitScale
            Next
            _progressForm.Progress += 1
        Next
        _progressForm.Progress += 1

        'Add curves to chart 
        _progressForm.ProgressOperation = "Updating graph..."
        ' The Finally block closes the progress dialog whether adding the curves succeeds or
        ' throws. Errors while adding are reported here and do not reach the caller.
        Try
            AddCurvesToChart(curves, dataFrequency, baselineTime, model)
        Catch ex As Exception
            Global.OnException(ex)
        Finally
            _progressForm.Hide()
            _progressForm.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Adds curves to current run and chart
    ''' </summary>
    ''' <param name="curves">The simulated curves stored in an array list</param>
    ''' <param name="dataFrequency">The frequency for data collection</param>
    ''' <param name="baselineTime">The time in basline, not including uptake</param>
    ''' <param name="model">The simulation model used to simulate curves</param>
    Private Sub AddCurvesToChart(ByVal curves As ArrayList, ByVal dataFrequency As Double, ByVal baselineTime As Integer, ByVal model As KineticSimulationModel)
        ' Buffer (class level) variables
        Dim curve As Curve
        ' AddCurvesToChart wraps each simulated profile in a Curve named from the running _count
        ' and coloured with the next ColorRotator colour, then appends it to _run. Afterwards it
        ' rebuilds the list, redraws and zooms to fit. Curve numbering continues across Add clicks
        ' until every curve has been removed.
        Dim concentration As Double

        ' Iterate trough curves
        Dim i As Int32 = 0
        Dim c As rmathif.CurveXYC
        ' The concentration recorded for a curve is read at index CInt(baselineTime ×
        ' dataFrequency) + 1, the sample just after the baseline ends. With 36 s at 0.1 Hz that is
        ' CInt(3.6) + 1 = 5, the sample at 50 s, which lies in the uptake phase.
        For Each c In curves
            ' Buffer concentration
            concentration = c.c(CInt(baselineTime * dataFrequency) + 1)
            ' Add new curve
            curve = New Curve("Curve " & _count.ToString, CreateSimulationDescription(c, i, dataFrequency, baselineTime), _run.ID, _colors.GetNextColor)
            curve.AppendDataRange(c.x, c.y)
            ' Set concentration if not dissociation rate model
            If model <> KineticSimulationModel.DissociationRate Then
                ' Dissociation-rate curves are left without a ligand concentration set here.
                ' CreateSimulationDescription records their Bmax instead.
                curve.LigandConcentration = concentration
            End If
            _run.AddCurve(curve)
            'Increase the counters
            i = i + 1
            ' i is the 0-based position within this batch and drives the Bmax exponent in the
            ' description. _count numbers curves across batches.
            _count = _count + 1
        Next

        ' Update list and draw curves
        PopulateCurvesListView()
        DrawCurves()
        ZoomToExtents(False)
    End Sub

    ''' <summary>
    ''' Creates curve simulation description see also _loadCSVFile()
    ''' </summary>
    ''' <param name="curve">A double dimension array with holds curve values</param>
    ''' <param name="curveCount">The curve count, 0 = first curve</param>
    ''' <param name="dataFrequency">The data frequency</param>
    ''' <param name="baselineTime">The baseline time</param>
    ''' <returns>A simulation description</returns>
    Private Function CreateSimulationDescription(ByVal curve As rmathif.CurveXYC, ByVal curveCount As Integer, ByVal dataFrequency As Double, ByVal baselineTime As Integer) As String
        ' The description is built from the model name, the curve's concentration or Bmax, and the
        ' raw text of each enabled constant box, so values appear exactly as typed. With the
        ' default texts it reads like "OneToOne, conc=…, ka=1e5, kd=1e-3, Bl=0.1". The noise
        ' percentage is added only when noise is checked.
        Dim startBmax As Double
        Dim builder As New System.Text.StringBuilder

        ' Add model type
        builder.Append(_modelComboBox.SelectedItem.ToString)

        ' For dissociation curves, Bmax follows the same geometric series as concentrations: start
        ' Bmax × factor^curveCount. With 100 and a factor of 3, the third curve (curveCount 2) is
        ' recorded as 900.
        If CType([Enum].Parse(GetType(KineticSimulationModel), CStr(_modelComboBox.SelectedItem)), KineticSimulationModel) = KineticSimulationModel.DissociationRate Then
            startBmax = StringToDouble(_startBmaxTextBox.Text) * StringToDouble(_multiplicatorTextBox.Text) ^ curveCount
            builder.Append(", Bmax=" & startBmax.ToString(_preferences.NumberFormat))
        Else
            ' This reads the same index as AddCurvesToChart, so the text matches the curve's
            ' LigandConcentration.
            builder.Append(", conc=" & (curve.c(CInt(baselineTime * dataFrequency) + 1)).ToString(_preferences.NumberFormatScientific))
        End If

        ' Add available values
        If _kaTextBox.Enabled = True Then
            builder.Append(", ka=" & _kaTextBox.Text)
        End If
        If _kdTextBox.Enabled = True Then
            builder.Append(", kd=" & _kdTextBox.Text)
        End If
        If _biTextBox.Enabled = True Then
            builder.Append(", Bl=" & _biTextBox.Text)
        End If
        If _ktTextBox.Enabled = True Then
            builder.Append(", kt=" & _ktTextBox.Text)
        End If
        If _nBTextBox.Enabled = True Then
            builder.Append(", nB=" & _nBTextBox.Text)
        End If
        If _volTextBox.Enabled = True Then
            builder.Append(", vol=" & _volTextBox.Text)
        End If
        If _shortNoiseCheckBox.Checked = True Then
            builder.Append(", noise=" & _signalToNoiseRationTextBox.Text)
        End If

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Updates units. If Scientific Unit is changed by the user, this function will update labels
    ''' on the form accordingly.
    ''' </summary>
    Private Sub UpdateUnitLabels()
        ' Bmax and Bl are expressed in the Y unit and kt in Y unit per molar second, e.g. CPS/Ms;
        ' ka and kd have fixed units. This runs at start-up and whenever the Y unit text is
        ' committed.
        Dim selectedUnit As String = _yAxisUnitTextBox.Text
        _bMaxUnitLabel.Text = selectedUnit
        _kaUnitLabel.Text = "1/Ms"
        _kdUnitLabel.Text = "1/s"
        _biUnitLabel.Text = selectedUnit
        _ktUnitLabel.Text = selectedUnit & "/Ms"
    End Sub

    ''' <summary>
    ''' Remove the selected curve from the list
    ''' if no more curves remain a fresh start is made for color and curve counting
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">The EventsArgs</param>
    Private Sub _removeSelectedButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _removeSelectedButton.Click
        Dim curve As Curve
        Dim item As ListViewItem

        ' The curves behind the selected rows are removed from _run. The list is then rebuilt from
        ' the run rather than edited row by row, and the chart is redrawn.
        Try
            ' Remove selected from data
            For Each item In _curvesListViewEx.SelectedItems
                curve = CType(item.Tag, Curve)
                _run.RemoveCurve(curve)
            Next

            ' Since we no longer have any curves, we may as 
            ' well start with a fresh color and count
            If _run.Curves.Count = 0 Then
                ' Once the run is empty, colours and curve numbers restart, so the next batch
                ' again begins at Curve 1 in the first colour.
                _colors = New ColorRotator
                _count = 1
            End If

            ' Update view
            PopulateCurvesListView()
            DrawCurves()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Event handling function called when the user clicks on the generate button
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _generateButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _generateButton.Click
        ' Buffer values
        Dim control As TextBox = Nothing
        Dim message As String
        Dim nonNegative As Boolean

        ' The handler validates first, then simulates. The message names the first bad box from
        ' VerifyInput and adds "and non-negative" unless the failure was Bl. The curve count must
        ' then be at least 1.
        Try
            ' Check input
            If Not VerifyInput(control, nonNegative) Then
                message = "Input must be numeric"
                If nonNegative = True Then
                    message = message & " and non-negative"
                End If
                MsgBox(message, MsgBoxStyle.Information, "TraceDrawer")
                control.SelectAll()
                control.Focus()
                Exit Sub
            End If

            ' Check curve count
            If StringToInteger(_curveCountTextBox.Text) <= 0 Then
                MsgBox("At least one curve must be added.", MsgBoxStyle.Information, "TraceDrawer")
                _curveCountTextBox.SelectAll()
                _curveCountTextBox.Focus()
                Exit Sub
            End If

            ' Simulate curves
            SimulateCurves()

        Catch ex As rmathif.RMathException
            ' A FitFail whose inner exception is an ArgsProcessing RMathException gets its own
            ' message and is only logged. Every other RMath error goes to the general handler.
            If (ex.Type = rmathif.RMathException.ExceptionType.SimulationFailed) AndAlso (Not ex.InnerException Is Nothing) AndAlso (TypeOf (ex.InnerException) Is rmathif.RMathException) Then
                Dim ex2 As rmathif.RMathException = CType(ex.InnerException, rmathif.RMathException)
                If ex2.Type = rmathif.RMathException.ExceptionType.FailedToInterpretArgument Then
                    MsgBox("Failed to interpret an argument." + ControlChars.NewLine + "There is a known issue concerning zero concentration curves and the current kinetic model." + ControlChars.NewLine + "Please remove the zero concentration curve and retry.", MsgBoxStyle.Exclamation, "TraceDrawer")
                    _log.ExceptionLog(ex)
                    Return
                End If
            End If
            Global.OnException(ex)
        Catch ex As Exception
            Global.OnException(ex)

        Finally
            ' This closes a progress dialog left open when SimulateCurves threw before its own
            ' cleanup ran.
            If Not _progressForm Is Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Event handling function called when the user selects a new type of model
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _modelComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _modelComboBox.SelectedIndexChanged
        Try
            Dim model As KineticSimulationModel
            ' The selected name is parsed back to the enum, not mapped from SelectedIndex, so it
            ' follows the names PopulateSimulationControls added.
            model = CType([Enum].Parse(GetType(KineticSimulationModel), CStr(_modelComboBox.SelectedItem)), KineticSimulationModel)
            UpdateSimulationGUI(model)

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enable or Disable inputfield for input of signal to noise ratio
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _shortNoiseCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _shortNoiseCheckBox.CheckedChanged
        ' The percentage box is enabled only while noise is on. SimulateCurves and
        ' CreateSimulationDescription use the noise value only when this box is checked.
        _signalToNoiseRationTextBox.Enabled = _shortNoiseCheckBox.Checked
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _uptakeTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uptakeTextBox.TextChanged
        ' Every numeric box follows this pattern: each text change goes through
        ' CheckNumericTextboxInput, and the result is not used here.
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _retentionTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _retentionTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _bMaxTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _bMaxTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _kaTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _kaTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _kdTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _kdTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _biTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _biTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _ktTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _ktTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub nBTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nBTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _volTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _volTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _startConcTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _startConcTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _multiplicatorTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _multiplicatorTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _curveCountTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curveCountTextBox.TextChanged
        ' The curve count is checked as an integer instead; dummy receives the parsed value and is
        ' then discarded.
        Dim dummy As Integer
        CheckIntegerInput(_curveCountTextBox, dummy)
    End Sub

    ''' <summary>
    ''' Checks if input was only containing digits
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _signalToNoiseRationTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _signalToNoiseRationTextBox.TextChanged
        CheckNumericTextboxInput(sender)
    End Sub

#End Region

#Region " Curves list view "

    ''' <summary>
    ''' Called when a key has been pressed on a listview subitem
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">The key up event</param>
    Private Sub _editingControl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _listViewEditTextbox.KeyDown
        ' Expects:
        ' Shift or control to select multiple items
        ' Tab to make edited subitem the next active subitem
        ' Up Or Down arrows or Enter To stop editing and go one item up And down
        ' Buffer values
        Dim item As ListViewItem
        ' This gives the in-place editor spreadsheet-like navigation. Each move first ends the
        ' current edit with EndEditing(True), and starts editing the new cell only when that
        ' succeeds. Tab and Right move to the next column, wrapping to column 1 of the next row;
        ' Left wraps back to the last column of the previous row; Up, Down and Enter keep the
        ' column and change row.
        Dim editedColumn As Integer
        Dim lastIndex As Integer
        Dim lastColumn As Integer
        Dim cursorPosition As Integer

        Dim validKeyDown As Boolean
        Dim multiSelect As Boolean

        Try
            ' Get selected items
            validKeyDown = True
            ' Shift or Control held alone keeps existing selections when moving to another row.
            ' Any other modifier state clears them before the new row is selected.
            multiSelect = (e.Modifiers = Keys.Shift Or e.Modifiers = Keys.Control)

            ' Get variables
            item = _curvesListViewEx.LastEditedItem
            editedColumn = _curvesListViewEx.LastEditedSubItem
            lastIndex = _curvesListViewEx.Items.Count
            ' lastColumn is the sub item count, 6 for these rows, so the last editable index is 5.
            ' Index 0, the check-box column, is never entered by this navigation.
            lastColumn = item.SubItems.Count
            cursorPosition = _listViewEditTextbox.SelectionStart

            ' Deal with arrow and tab keys
            Select Case e.KeyCode
                Case Keys.Tab
                    ' Tab moves whatever the caret position, as long as EndEditing accepts the
                    ' current text.
                    If _curvesListViewEx.EndEditing(True) Then
                        If editedColumn < lastColumn - 1 Then
                            _editedColumn = editedColumn + 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, editedColumn + 1)
                        ElseIf item.Index + 1 < lastIndex Then
                            If Not multiSelect Then
                                _curvesListViewEx.SelectedItems.Clear()
                            End If
                            _curvesListViewEx.Items.Item(item.Index + 1).Selected = True
                            ' Wrapping to the next row starts at column 1, the name, skipping the
                            ' check-box column.
                            _editedColumn = 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items.Item(item.Index + 1), 1)
                        End If
                    End If

                Case Keys.Right
                    ' Right navigates only when the caret is at the end of the text, and Left only
                    ' when it is at position 0. Otherwise validKeyDown is cleared and the text box
                    ' moves the caret itself.
                    If _listViewEditTextbox.Text.Length > cursorPosition Then
                        validKeyDown = False

                    ElseIf _curvesListViewEx.EndEditing(True) Then
                        If editedColumn < lastColumn - 1 Then
                            _editedColumn = editedColumn + 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, editedColumn + 1)
                        ElseIf item.Index + 1 < lastIndex Then
                            If Not multiSelect Then
                                _curvesListViewEx.SelectedItems.Clear()
                            End If
                            _curvesListViewEx.Items.Item(item.Index + 1).Selected = True
                            _editedColumn = 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items.Item(item.Index + 1), 1)
                        End If
                    End If

                Case Keys.Left
                    If cursorPosition <> 0 Then
                        validKeyDown = False

                    ElseIf _curvesListViewEx.EndEditing(True) Then
                        If editedColumn > 1 Then
                            _editedColumn = editedColumn - 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, editedColumn - 1)
                        ElseIf item.Index > 0 Then
                            If Not multiSelect Then
                                _curvesListViewEx.SelectedItems.Clear()
                            End If
                            _curvesListViewEx.Items.Item(item.Index - 1).Selected = True
                            ' Wrapping backwards lands on the last sub item, lastColumn - 1.
                            _editedColumn = lastColumn - 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items.Item(item.Index - 1), lastColumn - 1)
                        End If
                    End If

                Case Keys.Up
                    ' EndEditing runs before the row test, so on the first row Up still ends the
                    ' edit and focus returns to the list. Enter and Down behave the same way on
                    ' the last row.
                    If _curvesListViewEx.EndEditing(True) AndAlso item.Index > 0 Then
                        If Not multiSelect Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If
                        _curvesListViewEx.Items.Item(item.Index - 1).Selected = True
                        _editedColumn = editedColumn
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items.Item(item.Index - 1), editedColumn)

                    Else
                        _curvesListViewEx.Focus()
                    End If

                Case Keys.Enter, Keys.Down
                    If _curvesListViewEx.EndEditing(True) AndAlso item.Index < lastIndex - 1 Then
                        If Not multiSelect Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If
                        _curvesListViewEx.Items.Item(item.Index + 1).Selected = True
                        _editedColumn = editedColumn
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items.Item(item.Index + 1), editedColumn)
                    Else
                        _curvesListViewEx.Focus()
                    End If

                Case Else
                    validKeyDown = False
            End Select

            ' Marking the key handled stops the text box from also processing a navigation key.
            ' Unhandled keys reach it as normal typing.
            e.Handled = validKeyDown

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts a column in a listview
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">The column click event</param>
    Private Sub _curvesListViewEx_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _curvesListViewEx.ColumnClick
        Try
            ' Set sorting of list view column
            _curvesListViewEx.BeginUpdate()
            ' The same sorter instance is reused for every header click. Rows carry their Curve in
            ' Tag, so reordering them does not break the link to the data.
            _listViewColumnSorter.SortListView(_curvesListViewEx, e.Column)
            _curvesListViewEx.EndUpdate()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Called when a subitem has been clicked by the user
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">The subitem event args</param>
    Private Sub _curvesListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _curvesListViewEx.OnSubItemClicked
        Try
            ' Don't edit first column
            If e.SubItemIndex = _CURVE_INCLUDED_COLUMN Then
                Exit Sub
            End If

            ' Start edit
            ' Set edited column
            _editedColumn = e.SubItemIndex
            ' _editedColumn is recorded before editing starts, so _listViewEditTextbox_TextChanged
            ' knows whether to apply the numeric check.
            _curvesListViewEx.StartEditing(_listViewEditTextbox, e.Item, e.SubItemIndex)

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks input, used for editing data
    ''' </summary>
    ''' <param name="sender">The object raising the event</param>
    ''' <param name="e">Event args</param>
    Private Sub _listViewEditTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _listViewEditTextbox.TextChanged
        Try
            ' Check ligand concentration column
            If _editedColumn = _CURVE_LIGAND_CONCENTRATION_COLUMN Then
                ' Only the concentration column is numeric; name, ligand and target accept any
                ' text.
                Global.CheckNumericInput(_listViewEditTextbox)
            End If

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks input when edit ends and sets data
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">The subitem end edit event args</param>
    Private Sub _curvesListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _curvesListViewEx.OnSubItemEndEditing
        ' Buffer value
        Dim number As Double
        Dim curve As Curve

        ' The list calls this handler when an edit ends, and _fillColumnMenuItem_Click calls it
        ' directly. Unchanged text returns at once. Otherwise the new value is written to the
        ' Curve in the row's Tag, and setting e.Cancel rejects the edit.
        Try
            ' Check text changed
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then
                ' Text did not change, return
                Exit Sub
            End If

            ' Get curve
            curve = CType(e.Item.Tag, Curve)

            ' Update data
            Select Case e.SubItemIndex
                Case _CURVE_NAME_COLUMN
                    ' Add name
                    If _run.ContainsCurveName(e.DisplayText) Then
                        ' Names must be unique within the run. Unchanged text has already returned
                        ' above, so a match here is another curve's name.
                        MsgBox("The curve name must be unique.", MsgBoxStyle.Information, "TraceDrawer")
                        ' Highlight selected text to make it easy to edit
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                    Else
                        curve.Name = e.DisplayText
                    End If

                Case _CURVE_LIGAND_COLUMN
                    ' Set ligand
                    curve.Ligand = e.DisplayText

                ' The text is parsed with Global.StringToDouble, and the display is rewritten in
                ' the format PopulateCurvesListView uses, so a typed 0.00000001 is shown in
                ' exponent form.
                Case _CURVE_LIGAND_CONCENTRATION_COLUMN
                    ' Verify input
                    If Global.StringToDouble(e.DisplayText, number) Then
                        ' Input ok, set ligand concentration
                        curve.LigandConcentration = number
                        ' Format
                        If number = 0 Then
                            e.DisplayText = number.ToString
                        Else
                            e.DisplayText = number.ToString(_preferences.NumberFormat & "E00")
                        End If
                    Else
                        ' Input not ok, cancel edit
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        e.Cancel = True
                    End If

                Case _CURVE_TARGET_COLUMN
                    ' Set target
                    curve.Target = e.DisplayText

                Case 5
                    ' Set description
                    curve.Description = e.DisplayText

                Case Else
                    Throw New Exception("Unknown column")
            End Select

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Hihglights the curve represented by 
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">The item event args</param>
    Private Sub _curvesListViewEx_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles _curvesListViewEx.ItemSelectionChanged
        Dim curve As Curve

        Try
            ' Update curve
            curve = CType(e.Item.Tag, Curve)
            ' Highlighting follows list selection. The curve's ZedGraph appearance changes, and
            ' Invalidate schedules the chart repaint.
            curve.ZedGraphHighlighted = e.IsSelected
            _chart.Invalidate()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles ItemCheck-events
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">The event args</param>
    Private Sub _curvesListViewEx_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles _curvesListViewEx.ItemCheck
        Dim curve As Curve

        ' ItemCheck fires before the check state changes, so e.NewValue, not item.Checked, gives
        ' the state to apply. Bulk menu actions set _checkAll and set Visible themselves, and
        ' PopulateCurvesListView sets _populatingListView; both cases are ignored here.
        Try
            ' Return if we are checking/unchecking all
            If _checkAll = True OrElse _populatingListView = True Then
                Exit Sub
            End If

            ' Get curve
            curve = CType(_curvesListViewEx.Items(e.Index).Tag, Curve)

            ' Determine if checked or unchecked
            If e.NewValue = CheckState.Checked Then
                curve.Visible = True
            Else
                curve.Visible = False
            End If

            ' Update chart
            curve.ZedGraphHighlighted = _curvesListViewEx.SelectedIndices.Contains(e.Index)
            ' The highlight is re-applied from the current selection, so toggling visibility of a
            ' selected curve keeps it highlighted.
            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)

        End Try
    End Sub

#End Region

#Region " Curves list view checklist menu "

    ''' <summary>
    ''' Called when the pop-up menu should be shown
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">The pop-up event args</param>
    Private Sub _curvesChecklistContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curvesChecklistContextMenu.Popup
        Dim item As ListViewItem = Nothing
        Dim position As Point

        ' The handler finds which cell the menu was opened on from the list's last click position.
        ' That cell's text and column index go into _fillColumnText and _fillColumnSubItem for
        ' _fillColumnMenuItem_Click. The fill entry is hidden when no cell was hit, and for the
        ' check-box and name columns, since names must stay unique.
        Try
            ' Get position
            position = _curvesListViewEx.CurrentMouseClickPosition
            ' Get subitems
            _fillColumnSubItem = _curvesListViewEx.GetSubItemAt(position.X, position.Y, item)
            ' Return if no item or subitem is clicked
            If item Is Nothing OrElse _fillColumnSubItem = -1 Then
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
                Exit Sub
            End If
            ' Set text to column
            _fillColumnText = item.SubItems(_fillColumnSubItem).Text

            If _fillColumnSubItem <> _CURVE_INCLUDED_COLUMN AndAlso _fillColumnSubItem <> _CURVE_NAME_COLUMN Then
                _fillSeparatorMenuItem.Visible = True
                _fillColumnMenuItem.Visible = True
                ' The & marks F as the access key; the caption then reads, for example, Fill
                ' column with "ligand text".
                _fillColumnMenuItem.Text = String.Format("&Fill column with ""{0}""", _fillColumnText)
            Else
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
            End If

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets selected text to all subitems in selected column
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">The event args</param>
    Private Sub _fillColumnMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fillColumnMenuItem.Click
        Dim item As ListViewItem

        ' For each row, the handler runs the end-edit handler with the stored text, so each Curve
        ' is updated and validated, and then writes the raw text into the cell. The formatted text
        ' the end-edit handler puts into the event args is not used. Rows whose text already
        ' matches are skipped by that handler's unchanged check.
        Try
            ' Change text in sub items
            _curvesListViewEx.BeginUpdate()
            For Each item In _curvesListViewEx.Items
                ' Update curves
                _curvesListViewEx_OnSubItemEndEditing(sender, New SubItemEndEditingEventArgs(item, _fillColumnSubItem, _fillColumnText, False))
                ' Set text
                item.SubItems(_fillColumnSubItem).Text = _fillColumnText
            Next
            _curvesListViewEx.EndUpdate()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecks all curves 
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _uncheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckAllMenuItem.Click
        Dim curve As Curve
        Dim item As ListViewItem

        ' The four bulk check actions share one pattern. _checkAll suppresses
        ' _curvesListViewEx_ItemCheck while the check boxes change, visibility is set directly on
        ' the curves, then the flag is cleared and the chart refreshed once. Without the flag,
        ' each row would trigger its own chart refresh.
        Try
            _curvesListViewEx.BeginUpdate()
            ' Set checkall flag
            _checkAll = True
            ' uncheck all
            For Each item In _curvesListViewEx.Items
                item.Checked = False
            Next
            ' Set curves invisible
            For Each curve In _run.Curves
                ' Visibility is set on every curve in the run, not per row. The rows and the run
                ' hold the same curves because the list is built from _run.Curves.
                curve.Visible = False
            Next
            ' Reset checkall flag
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks all curves when pop-up menu item checkall is clicked
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">Eventargs</param>
    Private Sub _checkAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkAllMenuItem.Click
        Dim curve As Curve
        Dim item As ListViewItem

        Try
            _curvesListViewEx.BeginUpdate()
            ' Set checkall flag
            _checkAll = True
            ' Check all
            For Each item In _curvesListViewEx.Items
                item.Checked = True
            Next
            For Each curve In _run.Curves
                ' Set curves visible
                curve.Visible = True
            Next
            ' Reset checkall flag
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks selected items
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _checkSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkSelectedMenuItem.Click
        Dim item As ListViewItem

        Try
            ' Only the selected rows change; all other rows keep their check state and visibility.
            _curvesListViewEx.BeginUpdate()
            ' Set checkall flag
            _checkAll = True
            ' Check all
            For Each item In _curvesListViewEx.SelectedItems
                ' Set items checked
                item.Checked = True
                ' Get curve
                CType(item.Tag, Curve).Visible = True
            Next
            ' Reset checkall flag
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecks selected items
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _uncheckSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckSelectedMenuItem.Click
        Dim item As ListViewItem

        Try
            _curvesListViewEx.BeginUpdate()
            ' Set checkall flag
            _checkAll = True
            ' Uncheck all
            For Each item In _curvesListViewEx.SelectedItems
                ' Set items unchecked
                item.Checked = False
                ' Get curve
                CType(item.Tag, Curve).Visible = False
            Next
            ' Reset checkall flag
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles check-state for all items in list
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _invertCheckStateMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _invertCheckStateMenuItem.Click
        Dim curve As Curve
        Dim item As ListViewItem

        Try
            ' Each row's new Checked value is read back to set its curve's Visible, so the chart
            ' follows the list row by row.
            _curvesListViewEx.BeginUpdate()
            ' Set checkall flag
            _checkAll = True
            ' Inverts check state
            For Each item In _curvesListViewEx.Items
                ' Invert item checked-status
                item.Checked = Not item.Checked
                ' Get curve
                curve = CType(item.Tag, Curve)
                ' Make curve visible/invisible from new checked-status
                curve.Visible = item.Checked
            Next
            ' Reset checkall flag
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

#End Region

#Region " Chart context menu "

    ''' <summary>
    ''' Resets scale to default values when the 
    ''' chart is double clicked
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">Eventsargs</param>
    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.DoubleClick
        ' A double-click pops one zoom step and restores the previous view from the zoom stack.
        ' When the chart is not zoomed, it only refreshes.
        Try
            ' To not interfere with chart context menu-events
            If _chart.GraphPane.IsZoomed = True Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If
            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes menu items from menu and adds a zoom-out menu item
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="menu">The zedgraph pop-up menu</param>
    ''' <param name="mousePt">The mouse click position</param>
    ''' <param name="objState">Zedgraph object state</param>
    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraph.ZedGraphControl, ByVal menu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, ByVal objState As ZedGraph.ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder
        ' Store menu items to remove from menu
        Dim item As ToolStripItem
        Dim removeMenuItemList As New ArrayList

        ' ZedGraph builds its standard menu before raising this event. Matching items by their
        ' English captions removes the copy, print, save, scale-reset and point-value entries and
        ' leaves the built-in zoom items. Removal happens after the scan because the collection
        ' cannot change while it is being enumerated.
        Try
            ' Find menu items to base removal on
            For Each item In menu.Items
                If Not item Is Nothing Then
                    ' Select item for deletion or rename
                    Select Case item.Text
                        Case "Copy"
                            ' Add to list
                            removeMenuItemList.Add(item)
                        Case "Page Setup..."
                            ' Add to list
                            removeMenuItemList.Add(item)
                        Case "Print..."
                            ' Add to list
                            removeMenuItemList.Add(item)
                        Case "Save Image As..."
                            ' Add to list
                            removeMenuItemList.Add(item)
                        Case "Set Scale to Default"
                            ' Add to list
                            removeMenuItemList.Add(item)
                        Case "Show Point Values"
                            ' Add to list
                            removeMenuItemList.Add(item)
                    End Select

                End If
            Next

            ' Remove items not to display in menu
            For Each item In removeMenuItemList
                menu.Items.Remove(item)
            Next

            ' Add zoom to extents menu item
            _zoomToExtentsMenuItem = New ToolStripMenuItem("Zoom to extents")
            ' A new item is created every time the menu opens. Because _zoomToExtentsMenuItem is
            ' declared WithEvents, assigning it attaches _zoomToExtentsMenuItem_Click to the new
            ' item.
            menu.Items.Add(_zoomToExtentsMenuItem)

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Store first click position when mouse is pressed
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">MouseEventArgs</param>
    Private Function _chart_MouseDownEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseDownEvent
        Dim position As New PointF(CType(e.X, Single), CType(e.Y, Single))

        ' The press point is converted from pixels to graph coordinates, and the secondary-axis
        ' outputs are discarded. The function returns the default False, which lets ZedGraph
        ' continue its own handling, such as zoom selection.
        Try
            ' Only when left mouse button is pressed
            If (e.Button = Windows.Forms.MouseButtons.Left) Then
                Dim x2Position As Double
                Dim y2Position As Double
                ' Set first clicked position
                sender.GraphPane.ReverseTransform(position, _startX, x2Position, _startY, y2Position)
                ' Set flag
                _relativeCoords = True
            End If

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Display the coords at mouse move
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventsArgs</param>
    Private Function _chart_MouseMoveEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
        Dim xPosition As Double
        Dim x2Position As Double
        Dim yPosition As Double
        Dim y2Position As Double
        Dim position As New PointF(CType(e.X, Single), CType(e.Y, Single))

        Try
            ' Every mouse move updates the coordinate text. It shows absolute coordinates while no
            ' left-button press is active, and the press position plus offset while one is.
            sender.GraphPane.ReverseTransform(position, xPosition, x2Position, yPosition, y2Position)
            If _relativeCoords Then
                UpdateCoords(_startX, _startY, xPosition - _startX, yPosition - _startY)
            Else
                UpdateCoords(xPosition, yPosition)
            End If
            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Stops flagging relative coords
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">MouseEventArgs</param>
    Private Function _chart_MouseUpEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseUpEvent
        ' This ends relative display, so the next mouse move shows absolute coordinates again.
        Try
            ' Clear flag
            _relativeCoords = False

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Zooms to extents
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _zoomToExtentsMenuItem.Click
        ' Zoom to extents
        ZoomToExtents(False)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Updates run changed property
    ''' </summary>
    ''' <param name="s">The sender</param>
    ''' <param name="e">The changed event args</param>
    Private Sub _runPropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles _runPropertyGrid.PropertyValueChanged
        ' The edited grid value is written back into the run by its property label, after
        ' conversion to String.
        Try
            ' Update property 
            _run.UpdatePropertyValue(e.ChangedItem.Label, CType(e.ChangedItem.Value, String))

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets x axis unit
    ''' </summary>
    ''' <param name="sender">The sender comboBox</param>
    ''' <param name="e">EventsArgs</param>
    Private Sub _xAxisUnitComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _xAxisUnitComboBox.SelectedIndexChanged
        ' The handler does nothing during start-up. Otherwise it sets the run's X unit, makes the
        ' uptake and retention unit labels follow it, and refreshes only the titles.
        ' SimulateCurves reads _run.XAxisUnit, so times typed afterwards are read in the new unit.
        Try
            ' Return if initiating
            If _initiating = True Then Exit Sub

            ' Update axis label
            _run.SetXAXisUnit(CType([Enum].Parse(GetType(Run.XAxisUnits), _xAxisUnitComboBox.SelectedItem.ToString), Run.XAxisUnits))
            _uptakeUnitLabel.Text = _run.XAxisUnit.ToString
            _retentionUnitLabel.Text = _run.XAxisUnit.ToString
            UpdateChart(False)

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Updates y axis label
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventsArgs</param>
    Private Sub _yAxisUnitTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _yAxisUnitTextBox.Leave
        Try
            ' Update axis label
            _run.YAxisLabel = _yAxisUnitTextBox.Text
            ' Bmax, Bl and kt are relabelled to the new Y unit before the chart's Y title is
            ' refreshed.
            UpdateUnitLabels()
            UpdateChart(False)

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls leave event if enter is pressed
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">KeyPressEventArgs</param>
    Private Sub _yAxisUnitTextBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _yAxisUnitTextBox.KeyPress
        ' Enter commits the text the same way leaving the box does.
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            ' Enter pressed, call leave event.
            _yAxisUnitTextBox_Leave(sender, New System.EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Sets the run name updating the gui
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventsArgs</param>
    Private Sub _nameTextbox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nameTextbox.Leave
        Try
            ' CreateRun reads the run name back from this box, and _okButton_Click checks that
            ' name against other runs' display names.
            _run.DisplayName = _nameTextbox.Text
            UpdateChart(False)

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls leave event if enter is pressed
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">KeyPressEventArgs</param>
    Private Sub _nameTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _nameTextbox.KeyPress
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            ' Enter pressed, call leave event.
            _nameTextbox_Leave(sender, New System.EventArgs)
        End If
    End Sub

#End Region

#Region " Controlbox and buttons "

    ''' <summary>
    ''' Shows the help main page
    ''' </summary>
    ''' <param name="sender">The Sender</param>
    ''' <param name="e">The Eventsargs</param>
    Private Sub _helpButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        Dim helpFileName As String
        Dim pdf As Boolean

        ' The handler opens the first help file found next to the executable, trying PDF, then
        ' HTML, then HTM, through the shell's file association. pdf records which kind was
        ' attempted, so a Win32Exception from Process.Start, raised when no program can open the
        ' file, gets a matching message.
        Try
            ' Try to display PDF file
            helpFileName = IO.Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".pdf")
            If IO.File.Exists(helpFileName) Then
                ' Set pdf flag
                pdf = True
                ' Open help file with default pdf reader
                OpenDocument(helpFileName)
                Exit Sub
            End If

            ' No pdf-file find, try html version
            helpFileName = IO.Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".html")
            If IO.File.Exists(helpFileName) Then
                ' Clear pdf flag
                pdf = False
                ' Open help file with default html reader
                OpenDocument(helpFileName)
                Exit Sub
            End If

            ' Try other html file ending
            helpFileName = IO.Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".htm")
            If IO.File.Exists(helpFileName) Then
                ' Clear pdf flag
                pdf = False
                ' Open help file with default html reader
                OpenDocument(helpFileName)
                Exit Sub
            End If

            ' No help file found
            MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation, "TraceDrawer")

        Catch ex As System.ComponentModel.Win32Exception
            If pdf = True Then
                MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            End If

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closes form
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">EventArgs</param>
    Private Sub _okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim message As String = Nothing
        Dim run As Run

        ' The handler clears curve offsets on the working run, then builds a copy with CreateRun
        ' and checks it; _run is replaced by the copy only once the checks pass. A copy with no
        ' curves, or whose display name another run in _runCollection already uses, is rejected,
        ' and the working run keeps AllowCurveAdd on so more curves can be generated into it. A
        ' run that ContainsRun reports as present skips the name check and gets a fresh
        ' time-stamped ID.
        Try
            ' Validate input
            _run.ClearAllCurveOffsets(True, True)
            run = CreateRun()

            If run.Curves.Count = 0 Then
                MsgBox("The simulation does not contain any curves.", MsgBoxStyle.Information, "TraceDrawer")
                _run.AllowCurveAdd = True
                Exit Sub
            End If

            If _runCollection.ContainsRun(run, message) Then
                ' Duplicate data, change id.
                run.UpdateID("Simulated data " & Now.ToShortDateString & " " & Now.ToLongTimeString)

            ElseIf _runCollection.ContainsRunDisplayName(_nameTextbox.Text) Then
                ' Duplicate name, show error message and return
                MsgBox("The name has been used." + ControlChars.Lf + "Please rename the run.", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                _run.AllowCurveAdd = True
                Exit Sub
            End If

            _run = run
            _okButtonClicked = True
            ' Setting DialogResult closes the modal dialog, so showDialog resumes and returns
            ' _run; focus goes back to the owner window.
            Me.DialogResult = DialogResult.OK
            Me.Owner.Focus()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels and close form
    ''' </summary>
    ''' <param name="sender">The sender</param>
    ''' <param name="e">Eventargs</param>
    Private Sub _cancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        ' The designer already gives this button DialogResult Cancel. Setting it here again and
        ' clearing the flag makes showDialog return Nothing.
        Try
            _okButtonClicked = False
            Me.DialogResult = DialogResult.Cancel

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Kinetic simulation model
    ''' </summary>
    Friend Enum KineticSimulationModel
        ''' <summary>
        ''' The member order matches the combo box order filled by PopulateSimulationControls, so
        ''' index 0, selected in Initailize, is OneToOne. Each member picks a target function and
        ''' fit arguments in SimulateCurves and an input layout in UpdateSimulationGUI.
        ''' </summary>
        OneToOne = 0
        OneToOneDiffusionCorrected = 1
        OneToOneDepletionCorrected = 2
        DissociationRate = 3
    End Enum

#End Region

End Class
