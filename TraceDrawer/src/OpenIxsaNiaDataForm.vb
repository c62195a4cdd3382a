Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml

Imports ZedGraph

''' <summary>
''' Loads a measurement file into the shared storage object and turns it into a Run for review. The
''' Run gets one curve per non-reference channel, plus Ch1-Ch2 and Ch2-Ch1 difference curves when
''' both channels exist. Unless cutting is off or a channel is missing, every trace is split at
''' cycle start times into per-cycle curves, kept in _channelCurves by original channel name.
''' ShowDialog drives loading: LoadConfig picks candidate parameter names, OpenData builds the run
''' and the per-cycle injection table, and Initailize fills the controls, chart and list in a fixed
''' order. Change handlers rebuild parts of that state, but return early while _initiating is set.
''' On OK, CreateRunList turns the checked list rows into the runs that ShowDialog returns.
''' </summary>
Public Class OpenIxsaNiaDataForm
    Inherits System.Windows.Forms.Form

    'DEBUG
    Private Shared _jalsanixStat As Storage.Stor = Storage.Stor.Instance

#Region " Constants "
    Private _CURVE_INCLUDED As String = "Include"
    Private Const _CURVE_NAME As String = "Curve name"
    Private Const _CURVE_LIGAND As String = "Ligand"
    Private Const _CURVE_LIGAND_CONCENTRATION As String = "Ligand conc.(M)"
    Private Const _CURVE_TARGET As String = "Target"
    ''' <summary>
    ''' Indexes into each row's SubItems. They must match the order in which
    ''' InitializeCurvesListView adds the columns and the slots PopulateCurvesListView fills.
    ''' </summary>
    Private Const _CURVE_INCLUDED_COLUMN As Integer = 0
    Private Const _CURVE_NAME_COLUMN As Integer = 1
    Private Const _CURVE_LIGAND_COLUMN As Integer = 2
    Private Const _CURVE_LIGAND_CONCENTRATION_COLUMN As Integer = 3
    Private Const _CURVE_TARGET_COLUMN As Integer = 4
    ''' <summary>
    ''' Channel names as reported by the storage object's ChanNames. OpenData compares against them
    ''' to detect both channels, and they are also the _channelCurves keys used by the channel
    ''' checkboxes.
    ''' </summary>
    Private Const _CURVE_NAME_CHANNEL1 As String = "Ch1"
    Private Const _CURVE_NAME_CHANNEL2 As String = "Ch2"
    ''' <summary>
    ''' Names given to the difference curves. They are also the _channelCurves keys that
    ''' AddSelectedCurves looks up when the difference checkboxes are checked.
    ''' </summary>
    Private Const _CURVE_NAME_CHANNEL1_CHANNEL2 As String = "Ch1-Ch2"
    Private Const _CURVE_NAME_CHANNEL2_CHANNEL1 As String = "Ch2-Ch1"
    Private Const _CURVE_NAME_TEMP As String = "Temperature"
    ''' <summary>
    ''' Base name of the help document. The help button tries the .pdf, .html and .htm versions in
    ''' the application folder, in that order.
    ''' </summary>
    Private Const _HELP_FILE_NAME As String = "Open_IxsaNia"
    ''' <summary>
    ''' Optional XML file in the application startup folder. LoadConfig reads a comma-separated list
    ''' of parameter names from the element at _XML_PARAMETER_LIST.
    ''' </summary>
    Private Const _CONFIG_FILE As String = "OpenIxsaNia.config"
    Private Const _XML_PARAMETER_LIST As String = "config/parameterList"
#End Region

#Region " Attributes "
    ''' <summary>
    ''' Every OpenData call reads its channels, parameters, baselines, events and metadata from this
    ''' object, after ShowDialog has loaded the file into it.
    ''' </summary>
    Private _jalsanixData As Storage.Stor = _jalsanixStat
    Private _decimalNumberFormat As NumberFormatInfo
    ''' <summary>
    ''' Working run shown in the dialog. Each reload replaces it with a new run from OpenData, and
    ''' AddSelectedCurves replaces its curve set whenever the channel selection changes.
    ''' </summary>
    Private _run As Run
    ''' <summary>
    ''' Filled by CreateRunList when OK passes validation. ShowDialog returns it only if
    ''' _okButtonClicked is set.
    ''' </summary>
    Private _runList As ArrayList
    ''' <summary>
    ''' True while controls are being set from code, in the constructor and in Initailize. The
    ''' change handlers return at once while it is set, so setup does not trigger reloads or
    ''' rebuilds.
    ''' </summary>
    Private _initiating As Boolean
    Private _okButtonClicked As Boolean = False
    Private _updatingChart As Boolean
    ''' <summary>
    ''' Set by the bulk check menu commands so ItemCheck skips each row. Those commands set curve
    ''' visibility themselves and refresh the chart once at the end.
    ''' </summary>
    Private _checkAll As Boolean
    ''' <summary>
    ''' Set while PopulateCurvesListView adds rows that are already checked, so ItemCheck does not
    ''' treat them as user changes.
    ''' </summary>
    Private _populatingListView As Boolean
    ''' <summary>
    ''' Cell text and subitem index captured when the list context menu opens. The fill column
    ''' command copies that text into every row.
    ''' </summary>
    Private _fillColumnText As String
    Private _fillColumnSubItem As Integer
    ''' <summary>
    ''' Column of the cell currently being edited. The editor's TextChanged handler checks for
    ''' numeric input only when this is the concentration column.
    ''' </summary>
    Private _editedColumn As Integer
    Private _listViewColumnSorter As ListViewColumnSorter = New ListViewColumnSorter
    Private _progressForm As ProgressForm
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    Private WithEvents _hideShowCurveEventsMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' Signal parameter names found in the file, in config-list order. The parameter combo's
    ''' SelectedIndex indexes into this list, and OpenData uses it as listIndex.
    ''' </summary>
    Private _parameterList As ArrayList
    Private _filename As String
    ''' <summary>
    ''' Whether event markers are drawn with the curves. It is toggled from the chart menu and reset
    ''' to True by every Initailize.
    ''' </summary>
    Private _showChartInjections As Boolean
    ''' <summary>
    ''' Maps each original channel name (Ch1, Ch2, Ch1-Ch2, Ch2-Ch1 or any other channel name) to
    ''' its list of per-cycle curves, or to a one-element list holding the complete trace when
    ''' events are ignored.
    ''' </summary>
    Private _channelCurves As SortedList(Of String, System.Collections.Generic.List(Of Curve))
    ''' <summary>
    ''' Maps a cycle number (counted from 1) to that cycle's injections, keyed by their 1-based
    ''' order within the cycle. OpenData builds it from the device events.
    ''' </summary>
    Private _cycleInjections As SortedDictionary(Of Integer, SortedList(Of Integer, Storage.DeviceEvent.DevEvContentInjection))
    ''' <summary>
    ''' Chart text showing mouse coordinates. It is created once and added to the pane's object list
    ''' by InitalizeCoords.
    ''' </summary>
    Private _coords As TextObj
    ''' <summary>
    ''' True between a left mouse-down and the following mouse-up on the chart. While set,
    ''' coordinates are shown relative to _startX and _startY.
    ''' </summary>
    Private _relativeCoords As Boolean
    Private _startX As Double
    Private _startY As Double
    ''' <summary>
    ''' When True, OpenData keeps whole traces instead of splitting them at cycle starts. It follows
    ''' the cut checkbox and is forced on when a channel is missing.
    ''' </summary>
    Private _ignoreEvents As Boolean = False
    ''' <summary>
    ''' True when the file lacks either Ch1 or Ch2. Channel selection, cycle cutting and the
    ''' difference curves are then disabled.
    ''' </summary>
    Private _channelDataMissing As Boolean = False
#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        _initiating = True
        InitializeComponent()

        ' Cleared only after InitializeComponent. The designer sets several checkboxes to Checked,
        ' and their handlers must not reload data before any file is open.
        _initiating = False
    End Sub

    ' Opens and populate the dialogs
    Public Function ShowDialog(ByVal parent As Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As ArrayList
        ' Loads the file, builds the run and shows the dialog modally. Returns the runs created on
        ' OK, or an empty list on cancel or when the file yields no curves. "Spr", "F" and "R" are
        ' the default candidate parameter names.
        Dim paramsList As New ArrayList
        Try
            Me.Icon = parent.Icon

            Dim extLower As String = Path.GetExtension(filename).ToLower

            ' The Finally block hides and disposes this progress window even if loading throws.
            _progressForm = New ProgressForm("Opening run: " & filename)
            _progressForm.Show()
            Me._filename = filename

            _parameterList = New ArrayList
            ' Get the configuration file
            paramsList.Add("Spr")
            paramsList.Add("F")
            paramsList.Add("R")
            ' When the config file has a parameter list, LoadConfig replaces these defaults. Order
            ' matters: the first candidate found in the file becomes the initial signal parameter.
            Call LoadConfig(paramsList)

            _progressForm.ProgressOperation = "Reading file..."

            ' The storage object must be loaded before OpenData, which reads everything from it. A
            ' listIndex of 0 picks the first matching parameter.
            _jalsanixData.Load(_filename)
            _run = OpenData(_filename, paramsList, 0)
            ' OpenData returns an empty Run both when no candidate parameter exists in the file
            ' and when an exception is logged. This check covers both cases.
            If _run.Curves.Count < 1 Then
                _progressForm.Hide()
                _progressForm.Dispose()
                MessageBox.Show(parent, "The file """ & filename & """ do not contain any recognizable curves.", "TraceDrawer", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Return New ArrayList
            End If
            ' True fills the parameter combo. Only this first load passes True; reloads pass False
            ' so the combo items are not added twice.
            Call Initailize(True)
            _progressForm.Hide()
            _progressForm.Dispose()

            If maximizeDialog Then
                Me.WindowState = FormWindowState.Maximized
            End If

            ' Shown after Initailize has already disabled and unchecked the channel and cut
            ' checkboxes.
            If _channelDataMissing Then
                MsgBox("Channel 1 or channel 2 data is missing." & Chr(10) & "All other curves are displayed. ", MsgBoxStyle.Information, "TraceDrawer")
            End If

            ' Blocks until the form closes. The OK handler sets _okButtonClicked and DialogResult,
            ' and setting DialogResult closes the form.
            MyBase.ShowDialog(parent)

            ' Cancel, closing the window, or an OK rejected by validation all leave
            ' _okButtonClicked False, so an empty list comes back.
            If _okButtonClicked Then
                Return _runList
            Else
                Return New ArrayList
            End If
        Finally
            If _progressForm IsNot Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If
        End Try
    End Function

#Region " Private: Data handling"
    ' Initialize all curve data.
    Private Sub Initailize(ByVal updateParameters As Boolean)
        ' Rebuilds the dialog from _run, which has just been replaced by OpenData. The steps run
        ' in order: properties, curve selection, injections, curve naming, coordinates, chart
        ' setup, and finally list and chart population.
        _initiating = True
        _showChartInjections = True

        ' Without both channels, cutting and channel selection do not apply. AddSelectedCurves
        ' then keeps every run curve, and UpdateCurveProperties leaves the curve names alone.
        If _channelDataMissing Then
            Me._cutCurvesOnCycleEventsCheckBox.Enabled = False
            Me._cutCurvesOnCycleEventsCheckBox.Checked = False

            Me._channel1CheckBox.Enabled = False
            Me._channel2CheckBox.Enabled = False
            Me._ch1_ch2CheckBox.Enabled = False
            Me._ch2_ch1CheckBox.Enabled = False

            Me._channel1CheckBox.Checked = False
            Me._channel2CheckBox.Checked = False
            Me._ch1_ch2CheckBox.Checked = False
            Me._ch2_ch1CheckBox.Checked = False
        End If

        Me.Text = "Opening " & _run.FilenameIncludingPath

        If updateParameters Then
            Me.UpdateSignalParameters()
        End If
        UpdateProperties()
        ' Replaces the run's curves with those of the checked channels, so the list and chart
        ' built below show only those.
        AddSelectedCurves()
        ' The injection combo must be filled and given a selection before UpdateCurveProperties,
        ' which reads its SelectedIndex to name each curve.
        PopulateInjections()
        UpdateCurveProperties()
        InitalizeCoords()
        InitiateChart()
        ' Last step: applies the start alignment, rebuilds the list, redraws the curves and zooms
        ' out to all data.
        PopulateCurveData()
        _initiating = False
    End Sub

    ''' <summary>
    ''' Fills the parameter combo from _parameterList. Setting SelectedIndex raises
    ''' SelectedIndexChanged, which is ignored because Initailize has set _initiating.
    ''' </summary>
    Private Sub UpdateSignalParameters()
        For Each paramName As String In _parameterList
            _parameterCombo.Items.Add(paramName)
        Next
        If _parameterCombo.Items.Count > 0 Then
            _parameterCombo.SelectedIndex = 0
        End If
        ' With one parameter or none, the selector is hidden and the layout is closed up. Example:
        ' label top 18 and Channel 1 top 64 give delta 46. The four channel checkboxes move up 46
        ' and the curves group shrinks from 235 to 189. The curve properties group moves up from
        ' 249 to 203 and grows by 46. The cut and reduce checkboxes are bottom-anchored, so they
        ' follow the shrinking group. This runs once, because only ShowDialog passes True.
        If _parameterList.Count <= 1 Then
            _parameterLabel.Visible = False
            _parameterCombo.Visible = False

            Dim delta As Integer = _channel1CheckBox.Top - _parameterLabel.Top
            _channel1CheckBox.Top -= delta
            _channel2CheckBox.Top -= delta
            _ch1_ch2CheckBox.Top -= delta
            _ch2_ch1CheckBox.Top -= delta
            _curveGruopbox.Height -= delta

            _selectionGroupBox.Height += delta
            _selectionGroupBox.Top -= delta
        End If
    End Sub

    ''' <summary>
    ''' Replaces paramsList with the trimmed, comma-separated names from the config element.
    ''' Example: "Spr, F" becomes "Spr" and "F". ByRef is needed because a new list is assigned. A
    ''' missing file, a missing element or any read error leaves the caller's defaults in place.
    ''' </summary>
    Private Sub LoadConfig(ByRef paramsList As ArrayList)
        Try
            ' Load xml-config file
            Dim configFilename As String = Path.Combine(Application.StartupPath, _CONFIG_FILE)
            If File.Exists(configFilename) Then
                Dim doc As New XmlDocument
                ' With no resolver, loading does not fetch external DTDs or entities referenced by
                ' the file.
                doc.XmlResolver = Nothing

                doc.Load(configFilename)

                ' Get parameter list
                Dim parameterNode As XmlNode = doc.SelectSingleNode(_XML_PARAMETER_LIST)
                If parameterNode IsNot Nothing Then
                    Try
                        ' Empty element text splits into a single empty name, which matches no
                        ' parameter in OpenData.
                        Dim params() As String = parameterNode.InnerText.Split(","c)
                        paramsList = New ArrayList

                        For Each parameter As String In params
                            paramsList.Add(parameter.Trim)
                        Next
                    Catch e As Exception
                        ' Could not read all parameters. Ignore those found.
                    End Try
                End If
            End If
        Catch e As Exception
            ' Could not read the configuration list. Ignore the lisr.
        End Try
    End Sub

    Private Sub PopulateCurveData()
        ' Alignment is applied to the run's current curves before the list and chart are rebuilt,
        ' so the drawn curves already start at zero where requested.
        If _xZeroCheckBox.Checked Then
            _run.SetOffsetAllCurvesZeroStartX()
        End If
        If _yZeroCheckBox.Checked Then
            _run.SetOffsetAllCurvesZeroStartY()
        End If

        PopulateCurvesListView()
        UpdateChart(True)
        ' Always passes False, so the chart shows the full extent of the new data and the previous
        ' zoom history is dropped.
        ZoomToExtents(False)
    End Sub

    ''' <summary>
    ''' Lists injection positions 1 to N, where N is the largest number of injections in any cycle.
    ''' Example: cycle 1 with 2 injections and cycle 2 with 3 give the items 1, 2 and 3.
    ''' </summary>
    Private Sub PopulateInjections()
        Dim i As Integer = 0

        _injectionComboBox.Items.Clear()
        _injectionComboBox.BeginUpdate()
        Dim hasItems As Boolean
        ' Iterate over each cycle
        For i = 1 To _cycleInjections.Count
            ' Only keys 1 up to the number of cycles are visited. An entry under any other key
            ' adds no positions.
            If _cycleInjections.ContainsKey(i) Then
                Dim j As Integer
                ' Iterate over each injection (j)
                For j = 1 To _cycleInjections(i).Count
                    If Not _injectionComboBox.Items.Contains(j) Then
                        _injectionComboBox.Items.Add(j)
                    End If
                    hasItems = True
                Next
            End If
        Next

        ' Item 0 means the first injection of each cycle. With no injections the combo stays empty
        ' with SelectedIndex -1, and UpdateCurveProperties then names curves without a ligand.
        If hasItems Then
            _injectionComboBox.SelectedIndex = 0
        End If

        _injectionComboBox.EndUpdate()

    End Sub
#End Region

    ''' <summary>
    ''' Clear removes both rows and columns. A width of -2 sizes each column to its header text. The
    ''' order of the Add calls defines the _CURVE_*_COLUMN indexes.
    ''' </summary>
    Private Sub InitializeCurvesListView()
        _curvesListViewEx.Clear()

        _curvesListViewEx.Columns.Add(_CURVE_INCLUDED, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_NAME, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND_CONCENTRATION, -2, HorizontalAlignment.Right)
        _curvesListViewEx.Columns.Add(_CURVE_TARGET, -2, HorizontalAlignment.Left)
    End Sub

#Region " Private chart data functions"
    Private Sub InitalizeCoords()
        ' The text object is created once and reused across reloads. A location of (0, 1) in pane
        ' fractions, aligned left and bottom, places it at the pane's lower-left corner.
        If _coords Is Nothing Then
            _coords = New TextObj
            _coords.Tag = "Coord"
            _coords.Text = String.Format("({0},{1})", "0", "0")
            _coords.FontSpec.Border.IsVisible = False
            _coords.FontSpec.Fill.IsVisible = False
            _coords.ZOrder = ZOrder.A_InFront
            _coords.Location = New ZedGraph.Location(0, 1, CoordType.PaneFraction)
            _coords.Location.AlignH = AlignH.Left
            _coords.Location.AlignV = AlignV.Bottom
        End If
        _chart.GraphPane.GraphObjList.Add(_coords)
    End Sub

    ' Populate list view
    Private Sub PopulateCurvesListView()
        ' Rebuilds the curve list from the run's curves in run order. Slot 0 of subitems stays
        ' Nothing, so the Include column shows only the checkbox and the curve color. The array is
        ' reused for every row, because each ListViewItem builds its own subitems from the
        ' strings.
        Dim curvesInfoArray(4) As String
        Dim header As New ColumnHeader
        Dim subitems(4) As String

        _populatingListView = True
        _curvesListViewEx.BeginUpdate()
        ' Removing the sorter keeps rows in run order while they are added. A previous column sort
        ' is not re-applied after rebuilding.
        _curvesListViewEx.ListViewItemSorter = Nothing

        InitializeCurvesListView()

        Dim listColor As Color = _curvesListViewEx.BackColor

        For Each curv As Curve In _run.Curves
            subitems(_CURVE_NAME_COLUMN) = curv.Name
            subitems(_CURVE_LIGAND_COLUMN) = curv.Ligand
            ' A zero concentration shows as plain "0" instead of in scientific notation. The
            ' end-editing handler applies the same rule.
            If curv.LigandConcentration = 0.0 Then
                subitems(_CURVE_LIGAND_CONCENTRATION_COLUMN) = curv.LigandConcentration.ToString()
            Else
                subitems(_CURVE_LIGAND_CONCENTRATION_COLUMN) = curv.LigandConcentration.ToString(_preferences.NumberFormatScientific)
            End If
            subitems(_CURVE_TARGET_COLUMN) = curv.Target

            Dim item As New ListViewItem(subitems)
            ' Per-cell colors need UseItemStyleForSubItems off. The first cell's background then
            ' shows the curve's chart color, so the list works as the chart legend.
            item.UseItemStyleForSubItems = False
            item.SubItems(0).BackColor = curv.ZedGraphColor
            ' Tag links each row to its Curve. All edit, check, selection and chart-drawing code
            ' reaches the curve through it.
            item.Tag = curv
            ' Set while _populatingListView is True, so ItemCheck does not act on it.
            item.Checked = curv.Visible

            _curvesListViewEx.Items.Add(item)
        Next

        ' In a details view, a width of -2 on the last column stretches it to the control's edge.
        ' A throwaway last column lets every real column size to its header and content, and is
        ' removed afterwards.
        header.Text = ""
        _curvesListViewEx.Columns.Add(header)
        For Each head As ColumnHeader In _curvesListViewEx.Columns
            head.Width = -2
        Next
        _curvesListViewEx.Columns.Remove(header)

        _curvesListViewEx.EndUpdate()
        _populatingListView = False
    End Sub
#End Region

#Region "OpenData"
    ''' <summary>
    ''' Builds a Run from the loaded storage data, using the listIndex-th parameter among those
    ''' found as the y values. It sets the run properties, creates the channel and difference
    ''' curves, and records cycle starts and injections from the device events. It then splits
    ''' curves per cycle or keeps whole traces, and fills _channelCurves. Any exception is logged
    ''' and an empty Run is returned.
    ''' </summary>
    Private Function OpenData(ByVal filename As String, ByVal paramNamelist As ArrayList, ByVal listIndex As Integer) As Run
        ' Maps a channel index to its curve, for non-reference channels only. Event markers and
        ' the run's curves both come from this table, so reference channels are never shown.
        Dim eventUsed As New Hashtable
        Dim curve As Curve
        Dim newCurve As Curve
        Dim runLocal As Run
        Dim colorRotator As New ColorRotator
        Dim isSprFile As Boolean
        Dim hasChannelOne As Boolean
        Dim hasChannelTwo As Boolean
        ' Baseline of parameter 0 (time) per channel. It is subtracted from device-event sample
        ' times to put them on the curves' time axis. Example: an event at 1250 on a channel with
        ' baseline 1000 lands at 250.
        Dim baselines(_jalsanixData.ChanCount - 1) As Double

        Try
            _progressForm.ProgressOperation = "Creating data..."
            _progressForm.ProgressMax = _jalsanixData.ChanCount

            ' Create parameter list
            _parameterList = New ArrayList
            ' Pick up all specified parameter named that exists in this file
            For Each paramName As String In paramNamelist
                ' Every file parameter is compared with each configured name. The result keeps
                ' config order and holds only names present in the file. Any matched name starting
                ' with "Spr" marks the file as SPR.
                For parIndex As Integer = 0 To _jalsanixData.ParCount - 1
                    ' Check for an enum matches
                    If _jalsanixData.getParName(parIndex).Equals(paramName) Then
                        _parameterList.Add(paramName)
                        ' The file is an SPR file. It has no F, only Spr.
                        If paramName.StartsWith("Spr") Then
                            isSprFile = True
                        End If
                    End If
                Next
            Next

            ' No usable parameter: the empty Run makes ShowDialog report that the file has no
            ' recognizable curves.
            If _parameterList.Count = 0 Then
                ' Continue to next file
                Return New Run
            End If
            ' Turns the combo index into the storage's parameter number, which selects the y data,
            ' the axis label and the unit.
            Dim parIndx As Integer = _jalsanixData.getParamNr(_parameterList(listIndex).ToString)

            runLocal = New Run(filename, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)
            runLocal.XAxisUnit = Run.XAxisUnits.Seconds
            ' Set standard x-axis label
            runLocal.XAxisLabel = "Time (s)"

            ' The y-axis label is the parameter name followed by its unit in parentheses.
            runLocal.YAxisLabel = String.Format("{0} ({1})", _jalsanixData.getParName(parIndx), _jalsanixData.getParUnit(parIndx))


            ' --- Set basic run properties that is standard for most ways the run might be opened
            runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), filename, True)

            ' Known metadata keys fill the mandatory run properties. A missing key gives "N/A".
            If _jalsanixData.MetaInformation.ContainsKey("AssayTemperature") Then
                runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_temp), _jalsanixData.MetaInformation("AssayTemperature").ToString, True)
            Else
                runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_temp), "N/A", True)
            End If
            ' The analysis time is the short date and time of the first device event, or "N/A"
            ' when there are no events.
            If _jalsanixData.DeviceEvents.Count > 0 Then
                Dim firstEvent As Storage.DeviceEvent.DevEvStruct = _jalsanixData.DeviceEvents(0)
                runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_time), firstEvent.RealTime.ToShortDateString & " " & firstEvent.RealTime.ToShortTimeString, True)
            Else
                runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_time), "N/A", True)
            End If
            If _jalsanixData.MetaInformation.ContainsKey("SystemID") Then
                runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_id), _jalsanixData.MetaInformation("SystemID").ToString, True)
            Else
                runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_id), "N/A", True)
            End If
            ' The instrument type is SPR when any matched parameter name starts with "Spr", and
            ' QCM otherwise.
            If isSprFile Then
                runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type), "SPR", True)
            Else
                runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type), "QCM", True)
            End If
            runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Software), "N/A", True)

            runLocal.UpdatePropertyValue(runLocal.GetMandatoryPropertyName(Run.MandatoryRunProperties.Solid_support), "")

            ' All other metadata entries become custom properties. The two keys already mapped
            ' above are skipped so they are not listed twice.
            For Each key As String In _jalsanixData.MetaInformation.Keys
                If Not key.Equals("AssayTemperature") AndAlso Not key.Equals("SystemID") Then
                    runLocal.AddProperty(New CustomProperty(key, _jalsanixData.MetaInformation(key).ToString, True))
                End If
            Next

            ' Create curves and add to run object. Find baseline for curves
            For i As Integer = 0 To _jalsanixData.ChanCount - 1
                ' One curve per storage channel. X is parameter 0 (time) and y is the selected
                ' parameter. A channel counts as present only if its name equals "Ch1" or "Ch2"
                ' exactly.
                Dim channelName As String = _jalsanixData.ChanNames(i).ToString
                If channelName.Equals(_CURVE_NAME_CHANNEL1) Then
                    hasChannelOne = True
                End If
                If channelName.Equals(_CURVE_NAME_CHANNEL2) Then
                    hasChannelTwo = True
                End If

                ' A new ColorRotator is created on each call, so reloading the same file gives the
                ' channels the same colors in the same order.
                curve = New Curve(channelName, "", runLocal.ID, colorRotator.GetNextColor)
                ' Make sure x-axis (time) is always included
                curve.AppendDataRange(_jalsanixData.getScaledValues(i, 0, False, True, False), _jalsanixData.getScaledValues(i, parIndx, False, True, False))
                baselines(i) = _jalsanixData.getBaseLine(i, 0)
                ' Inherit reference
                ' We might need to reduce data
                If Not _jalsanixData.IsReference(i) Then
                    eventUsed.Add(i, curve)
                End If
                _progressForm.Progress += 1
            Next
            ' If either named channel is missing, _ignoreEvents is forced on. Whole traces are
            ' then kept whatever the cut checkbox shows.
            If hasChannelOne AndAlso hasChannelTwo Then
                _channelDataMissing = False
            Else
                _channelDataMissing = True
                _ignoreEvents = True
            End If
            ' Iterate and create events
            Dim result As String = ""

            Dim eventTime As Double
            Dim cycleNumber As Integer
            Dim injectionCount As Integer
            Dim injectionAdded As Boolean = False
            ' Tracks whether the current cycle was closed by an end marker. A start marker
            ' arriving while a cycle is still open first records a synthetic end just before it.
            Dim expectCycleEndMessage As Boolean = True
            ' Contain start and end of cycles
            Dim cycleStartList As ArrayList = New ArrayList
            Dim cycleEndlist As ArrayList = New ArrayList
            Dim channelId As Integer
            Dim curveEvent As CurveEvent
            Dim chartEvent As Storage.DeviceEvent.DevEvStruct

            _cycleInjections = New SortedDictionary(Of Integer, SortedList(Of Integer, Storage.DeviceEvent.DevEvContentInjection))
            cycleNumber = 0

            For Each devEvent As Storage.DeviceEvent.DevEvStruct In _jalsanixData.DeviceEvents
                chartEvent = devEvent

                Select Case chartEvent.DevEvType
                    Case Storage.DeviceEvent.DevEvType.InjectionStartCycle
                        Dim cycleStartEvent As Storage.DeviceEvent.DevEvContentMessage = chartEvent.Content
                        result = ""
                        eventTime = chartEvent.SampTime
                        ' If ChanId = 0 then there the event is not associated to a channel
                        If chartEvent.ChanID.Length = 0 Then
                            channelId = 0
                        Else
                            channelId = chartEvent.ChanID(0)
                        End If
                        If Not expectCycleEndMessage Then
                            ' The 0.999 factor puts the synthetic end just before the new start.
                            ' Example: baseline 1000 and a start at 1500 give an end at 499.5,
                            ' just before the start recorded at 500.
                            cycleEndlist.Add((eventTime - baselines(channelId)) * 0.999)
                        End If
                        injectionAdded = True
                        expectCycleEndMessage = False
                        ' Update start cycle ArrayList
                        cycleStartList.Add(eventTime - baselines(channelId))
                        ' Cycles are numbered from 1. Each start creates an empty injection list
                        ' for the cycle and restarts the injection counter at 1.
                        cycleNumber += 1
                        injectionCount = 1

                        _cycleInjections.Add(cycleNumber, New SortedList(Of Integer, Storage.DeviceEvent.DevEvContentInjection))

                        ' With events ignored, cycle markers become visible labels such as "Cycle
                        ' 3 start". When cutting, result stays empty and no marker is drawn.
                        If _ignoreEvents Then
                            result = String.Format("Cycle {0} start", cycleNumber.ToString)
                        End If
                    Case Storage.DeviceEvent.DevEvType.InjectionStopCycle
                        Dim cycleEndEvent As Storage.DeviceEvent.DevEvContentMessage = chartEvent.Content
                        result = ""
                        eventTime = chartEvent.SampTime
                        If chartEvent.ChanID.Length = 0 Then
                            channelId = 0
                        Else
                            channelId = chartEvent.ChanID(0)
                        End If
                        ' An end marker with no start since the previous end records a start near
                        ' the end time and an injection list. This keeps the start list in step
                        ' with the cycles.
                        If injectionAdded = False Then
                            cycleStartList.Add((eventTime - baselines(channelId)) * 0.999)
                            cycleNumber += 1
                            _cycleInjections.Add(cycleNumber, New SortedList(Of Integer, Storage.DeviceEvent.DevEvContentInjection))
                        End If
                        injectionAdded = False
                        expectCycleEndMessage = True
                        cycleEndlist.Add(eventTime - baselines(channelId))

                        If _ignoreEvents Then
                            result = String.Format("Cycle {0} end", cycleNumber.ToString)
                        End If
                    Case Storage.DeviceEvent.DevEvType.InjectionStartInject
                        Dim injectionEvent As Storage.DeviceEvent.DevEvContentInjection = chartEvent.Content
                        ' The marker text is "Injection start: " followed by the reagent, the
                        ' volume and the volume unit.
                        result = "Injection start: " & injectionEvent.Reagent & " " & injectionEvent.Volume & injectionEvent.VolumeUnit
                        eventTime = chartEvent.SampTime
                        ' The injection is stored under the current cycle at its 1-based position.
                        ' Injections before the first cycle marker are counted but not stored.
                        If _cycleInjections.Count > 0 Then
                            If _cycleInjections.Count >= cycleNumber Then
                                Dim inject As SortedList(Of Integer, Storage.DeviceEvent.DevEvContentInjection)
                                inject = _cycleInjections.Item(cycleNumber)
                                inject.Add(injectionCount, injectionEvent)
                            End If
                        End If
                        ' The counter advances even when nothing is stored, so positions keep
                        ' matching the order of events within the cycle.
                        injectionCount += 1
                    ' Application messages and user notes become markers that show their message
                    ' text (Storage has no warning or error events).
                    Case Storage.DeviceEvent.DevEvType.AppMessage, Storage.DeviceEvent.DevEvType.UserNote
                        Dim infoEvent As Storage.DeviceEvent.DevEvContentMessage = chartEvent.Content
                        result = infoEvent.Message
                        eventTime = chartEvent.SampTime
                End Select

                ' A non-empty result adds one marker to each listed channel that has a curve,
                ' shifted by that channel's baseline. Events with no channel IDs (Storage writes
                ' Nothing for them, e.g. AddAppMessage(msg)) get no marker.
                If Not result Is Nothing AndAlso Not result.Equals("") AndAlso chartEvent.ChanID IsNot Nothing Then
                    ' Find a unique curve to add marker
                    For Each chartId As Integer In chartEvent.ChanID
                        curve = eventUsed(chartId)
                        If Not curve Is Nothing Then
                            curveEvent = New CurveEvent(result, eventTime - baselines(chartId), curve)
                            curve.AddCurveEvent(curveEvent, True)
                        End If
                    Next
                End If

            Next

            ' Add RefD curves
            For Each curve In eventUsed.Values
                ' Channels with no points are dropped. Hashtable enumeration order is not defined,
                ' so the order of the channel curves in the run is not fixed either.
                If curve.NumberOfPoints > 0 Then
                    runLocal.AddCurve(curve)
                End If
            Next

            ' Add specific data
            If _channelDataMissing Then
                _ignoreEvents = True
            Else
                ' Add Ch1-Ch2 and Ch2-Ch1
                Dim ch1Curve As Curve = runLocal.GetCurve(_CURVE_NAME_CHANNEL1)
                Dim ch2Curve As Curve = runLocal.GetCurve(_CURVE_NAME_CHANNEL2)
                newCurve = ch1Curve.Subtract(_CURVE_NAME_CHANNEL1_CHANNEL2, ch2Curve)
                newCurve.ZedGraphColor = colorRotator.GetNextColor
                runLocal.AddCurve(newCurve)

                newCurve = ch2Curve.Subtract(_CURVE_NAME_CHANNEL2_CHANNEL1, ch1Curve)
                newCurve.ZedGraphColor = colorRotator.GetNextColor
                runLocal.AddCurve(newCurve)
            End If
            Dim curveList As List(Of Curve)
            ' Without cutting, each curve becomes a one-element list under its own name, described
            ' as "Complete trace from" that name.
            If _ignoreEvents Then
                _channelCurves = New SortedList(Of String, List(Of Curve))
                For Each curve In runLocal.Curves
                    Dim index As Integer = 0
                    curveList = New List(Of Curve)
                    Dim originalCurveName As String = curve.Name
                    curve.Description = "Complete trace from " & curve.Name
                    curve.Name = curve.Name
                    curveList.Add(curve)
                    _channelCurves.Add(originalCurveName, curveList)
                    _progressForm.Progress += 1
                Next
            Else

                Dim index As Integer = 0
                Dim splittedCurve As Curve
                Dim curveName As String
                _progressForm.ProgressOperation = "Splitting curves.."
                _progressForm.Progress = 0
                ' The bar expects one step per curve and per cycle start, matching the increment
                ' in the inner loop.
                _progressForm.ProgressMax = (runLocal.Curves.Count * cycleStartList.Count) - 1
                _channelCurves = New SortedList(Of String, List(Of Curve))
                ' Sorting puts the split times in ascending time order before each curve is cut.
                cycleStartList.Sort()
                For Each curve In runLocal.Curves
                    index = 0
                    curveList = New List(Of Curve)
                    ' Preserve original curve name
                    curveName = curve.Name
                    ' Run through curves and separate curves
                    For Each event1 As Double In cycleStartList
                        ' Pieces are numbered in split order, and the first one (index 0) is not
                        ' kept. Example: three successful splits give Cy0 (dropped), Cy1 and Cy2.
                        ' The remaining curve becomes Cy3. List position i then holds cycle i+1,
                        ' which UpdateCurveProperties relies on.
                        If curve.Split(event1, splittedCurve, "Cy" & index.ToString & " " & curve.Name, True) Then
                            splittedCurve.Description = "Cycle " & index.ToString & " " & curveName
                            If index > 0 Then
                                curveList.Add(splittedCurve)
                            End If
                            index += 1
                        End If
                        _progressForm.Progress += 1
                    Next

                    ' The original curve object, with whatever is left after the last split, is
                    ' kept last under the next cycle number. It is stored under the unchanged
                    ' channel name.
                    curve.Description = "Cycle " & index.ToString & " " & curve.Name
                    curve.Name = "Cy" & index.ToString & " " & curve.Name
                    curveList.Add(curve)
                    _channelCurves.Add(curveName, curveList)
                Next
            End If

            Return runLocal
        Catch e As Exception
            ' The error is logged and execution falls through to return an empty Run, which
            ' callers treat as a file without curves.
            _log.ExceptionLog(e, New String(0) {filename})
        Finally
        End Try
        ' Err. Must have failed.
        Return New Run
    End Function

#End Region

#Region " Private methods"
    Private Sub InitiateChart()
        ' The legend is hidden because the list's colored first column already identifies the
        ' curves. Fonts are not scaled with the pane size.
        _chart.GraphPane.Title.Text = _run.Filename

        _chart.GraphPane.IsFontsScaled = False

        _chart.GraphPane.Legend.IsVisible = False
        '-- Avoid drawing the zero line for X and Y
        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False

        ' A grace of 0.01 pads each axis by 1% of its data range on each side. Example: x data
        ' from 0 to 1000 gives an axis from -10 to 1010.
        Dim axisGap As Double = 0.01

        _chart.GraphPane.XAxis.Scale.MinGrace = axisGap
        _chart.GraphPane.XAxis.Scale.MaxGrace = axisGap
        _chart.GraphPane.YAxis.Scale.MinGrace = axisGap
        _chart.GraphPane.YAxis.Scale.MaxGrace = axisGap

    End Sub


    ' Creates a new run for each ligand.
    Private Function CreateRunList() As ArrayList
        ' Builds the runs returned from the dialog out of the checked rows only. When grouping by
        ' ligand, each distinct ligand gets its own run. Otherwise all checked curves go into one
        ' run. Each run is a clone of _run carrying only its curves.
        Dim curv As Curve
        Dim currentCurveList As New ArrayList
        Dim ligand As String
        Dim runList As New Dictionary(Of String, ArrayList)
        Dim item As ListViewItem
        Dim tempRun As Run
        Dim returnRunList As New ArrayList

        For Each item In _curvesListViewEx.CheckedItems
            curv = item.Tag

            If curv Is Nothing Then
                Throw New Exception("Create Run - Curve not found: " & curv.Name)
            End If

            ' The OK handler has already cleared the display offsets, so alignment is applied to
            ' the data itself. Example: a first point at (120, 3.5) with both boxes checked shifts
            ' the curve by (-120, -3.5).
            If _xZeroCheckBox.Checked AndAlso _yZeroCheckBox.Checked Then
                curv.Translation(-1 * curv.XArray(0), -1 * curv.YArray(0), True)
            ElseIf _xZeroCheckBox.Checked Then
                curv.Translation(-1 * curv.XArray(0), 0, True)
            ElseIf _yZeroCheckBox.Checked Then
                curv.Translation(0, -1 * curv.YArray(0), True)
            End If

            curv.ZedGraphSelected = False
            ' Without grouping, every curve goes into the single list created at the top. A curve
            ' with an empty ligand forms its own group when grouping.
            If _groupBySampleNameCheckBox.Checked Then
                If runList.ContainsKey(curv.Ligand) Then
                    currentCurveList = runList.Item(curv.Ligand)
                Else
                    currentCurveList = New ArrayList
                    runList.Add(curv.Ligand, currentCurveList)
                End If
            End If
            currentCurveList.Add(curv)
        Next
        ' The ungrouped list is added under a fixed key even when empty. Empty lists are skipped
        ' in the loop below.
        If Not _groupBySampleNameCheckBox.Checked Then
            runList.Add("Whatever", currentCurveList)
        End If

        For Each currentCurveList In runList.Values
            If currentCurveList.Count > 0 Then
                ' The ligand of the first curve names the run. Example: name box "Exp1" and ligand
                ' "L1" give run ID suffix "_L1" and display name "Exp1-L1".
                ligand = CType(currentCurveList(0), Curve).Ligand
                tempRun = _run.Clone(_run.ID & "_" & ligand)
                tempRun.DisplayName = _nameTextbox.Text & "-" & ligand
                tempRun.Description = _descriptionTextBox.Text
                tempRun.RemoveAllCurves()
                tempRun.AddCurves(currentCurveList)
                ' The returned runs are closed to further curve additions.
                tempRun.AllowCurveAdd = False
                returnRunList.Add(tempRun)
            End If
        Next

        Return returnRunList
    End Function

    ''' <summary>
    ''' Shows the run's display name without its extension and the run's description. The grid is
    ''' bound to the run's property collection; edits flow back through PropertyValueChanged.
    ''' </summary>
    Private Sub UpdateProperties()
        ' Updating name when having only time offsets for multiple channels.
        Dim hasTimeOffset As String = ""
        ' Update run properties
        _nameTextbox.Text = System.IO.Path.GetFileNameWithoutExtension(_run.DisplayName) & hasTimeOffset

        _descriptionTextBox.Text = _run.Description

        _runPropertyGrid.SelectedObject = _run.GetPropertyCollection(False)
        _runPropertyGrid.Refresh()

    End Sub

    ''' <summary>
    ''' Names each curve and sets its ligand and concentration from the selected injection of its
    ''' cycle. Position i in a channel's list is cycle i+1. When traces are whole, the single curve
    ''' takes cycle 1's injections. This overwrites ligand and concentration edits made in the list.
    ''' </summary>
    Private Sub UpdateCurveProperties()
        Try
            ' With a channel missing, curves keep their channel names and get no ligand data.
            If _channelDataMissing Then
                Exit Sub
            End If
            For Each Value As List(Of Curve) In _channelCurves.Values
                For i As Integer = 0 To Value.Count - 1
                    Dim newCurve As Curve
                    newCurve = Value(i)

                    Dim localName As String
                    ' "Cy\d+ Ch\d+(-Ch\d+)?" - cycle to channel name
                    Dim selectedInjection As Storage.DeviceEvent.DevEvContentInjection
                    Dim listOfInjections As SortedList(Of Integer, Storage.DeviceEvent.DevEvContentInjection)
                    If _cycleInjections.ContainsKey(i + 1) Then
                        listOfInjections = _cycleInjections.Item(i + 1)
                    Else
                        listOfInjections = New SortedList(Of Integer, Storage.DeviceEvent.DevEvContentInjection)
                    End If

                    ' Strips an earlier ligand suffix: "Cy2 Ch1: L1" becomes "Cy2 Ch1".
                    ' Whole-trace names such as "Ch1-Ch2" match only the second pattern.
                    localName = Regex.Match(newCurve.Name, "Cy\d+ Ch\d+(-Ch\d+)?").Value
                    If localName = "" Then
                        localName = Regex.Match(newCurve.Name, "Ch\d+(-Ch\d+)?").Value
                    End If

                    ' Combo index 0 is injection 1, because the items are the numbers 1 to N in
                    ' order. A cycle with fewer injections than the selected position gets a name
                    ' with no ligand and a concentration of 0.
                    If _injectionComboBox.SelectedIndex <> -1 AndAlso listOfInjections.Count >= _injectionComboBox.SelectedIndex + 1 Then
                        selectedInjection = listOfInjections(_injectionComboBox.SelectedIndex + 1)

                        ' Example: cycle 2 of channel 1 with reagent "L1" becomes "Cy2 Ch1: L1".
                        newCurve.Name = localName & ": " & selectedInjection.Reagent
                        newCurve.Ligand = selectedInjection.Reagent

                        ' The last character of the unit is dropped, and the rest is appended to
                        ' the number before StringToDouble. Example: concentration 5 and unit "nM"
                        ' give "5n".
                        Dim unit As String = selectedInjection.ConcentrationUnit.Substring(0, selectedInjection.ConcentrationUnit.Length - 1)
                        Dim concentration As Double
                        If StringToDouble(selectedInjection.Concentration.ToString & unit, concentration) Then
                            ' Set true when the injection specifies ligand and concentration.
                            newCurve.LigandConcentration = concentration
                        Else
                            ' Use this instead.
                            newCurve.Description = selectedInjection.Concentration.ToString & selectedInjection.ConcentrationUnit
                            newCurve.LigandConcentration = 0
                        End If
                    Else
                        newCurve.Name = localName
                        newCurve.Ligand = ""
                        newCurve.LigandConcentration = 0
                    End If
                Next
            Next
        Catch ex As Exception
            ' Any error is reported once, and curves after the failing one keep their previous
            ' names.
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the curves of the checked channels from _channelCurves, in the fixed order Ch1,
    ''' Ch2, Ch1-Ch2, Ch2-Ch1. It then makes them the run's only curves. Channels other than these
    ''' four are never selected while both channels exist. With a channel missing, the run's current
    ''' curves are kept as they are.
    ''' </summary>
    Private Sub AddSelectedCurves()
        Dim curv As Curve
        Dim selectedCurvs As New ArrayList

        If _channelDataMissing Then
            For Each curv In _run.Curves
                selectedCurvs.Add(curv)
            Next
        Else
            ' Channel 1 checky
            If _channel1CheckBox.Checked Then
                For Each curv In _channelCurves(_CURVE_NAME_CHANNEL1)
                    selectedCurvs.Add(curv)
                Next
            End If
            ' Channel 2 check
            If _channel2CheckBox.Checked Then
                For Each curv In _channelCurves(_CURVE_NAME_CHANNEL2)
                    selectedCurvs.Add(curv)
                Next
            End If
            ' Channel 1-2 check
            If _ch1_ch2CheckBox.Checked Then
                For Each curv In _channelCurves(_CURVE_NAME_CHANNEL1_CHANNEL2)
                    selectedCurvs.Add(curv)
                Next
            End If
            ' Channel 2-1 check
            If _ch2_ch1CheckBox.Checked Then
                For Each curv In _channelCurves(_CURVE_NAME_CHANNEL2_CHANNEL1)
                    selectedCurvs.Add(curv)
                Next
            End If
        End If
        ' The same curve objects go back into the run. Names, ligands and visibility set earlier
        ' therefore survive toggling a channel off and on.
        _run.RemoveAllCurves()
        _run.AddCurves(selectedCurvs)

    End Sub

    ''' <summary>
    ''' Refreshes the title and axis labels. Curves are redrawn only when asked, so a name change
    ''' updates the title without rebuilding the curves.
    ''' </summary>
    Private Sub UpdateChart(ByVal redrawCurves As Boolean)
        _chart.GraphPane.Title.Text = _run.DisplayName
        _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
        _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel

        If redrawCurves Then
            DrawCurves()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the pane from the list rows, so the drawing order follows the row order. Every
    ''' row's curve is added, whether or not it is checked.
    ''' </summary>
    Private Sub DrawCurves()
        Dim item As ListViewItem
        Dim curve As Curve = Nothing
        Dim anEvent As CurveEvent


        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()
        _chart.GraphPane.GraphObjList.Add(_coords)

        For Each item In _curvesListViewEx.Items
            curve = CType(item.Tag, Curve)

            _chart.GraphPane.CurveList.Add(curve.ZedGraphCurve)
            If _showChartInjections Then

                ' Event items are inserted at the front of the curve list instead of appended,
                ' which places them differently in the drawing order from the data curves. Their
                ' labels go into the object list.
                For Each anEvent In curve.CurveEvents
                    _chart.GraphPane.CurveList.Insert(0, anEvent.ZedgraphItem)
                    _chart.GraphPane.GraphObjList.Add(anEvent.ZedgraphItemName)
                Next
            End If
        Next

        If curve IsNot Nothing Then
            _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
            _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel
        End If
    End Sub

    ''' <summary>
    ''' Absolute position, shown as "(x,y)" in the preferred number format.
    ''' </summary>
    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)

        _coords.Text = String.Format("({0},{1})", xCoord.ToString(_preferences.NumberFormat), yCoord.ToString(_preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Shows the drag start point and the offset from it. Example: start (100,2) with the mouse at
    ''' (150,2.5) shows "(100,2) : (50,0.5)".
    ''' </summary>
    Private Sub UpdateCoords(ByVal xBase As Double, ByVal yBase As Double, ByVal relativeX As Double, ByVal relativeY As Double)
        _coords.Text = String.Format("({0},{1}) : ({2},{3})", xBase.ToString(_preferences.NumberFormat), yBase.ToString(_preferences.NumberFormat), relativeX.ToString(_preferences.NumberFormat), relativeY.ToString(_preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Shows all data with the original scales and clears the zoom history. With keepZoomStack the
    ''' user's zoom levels are pushed back, and the top one is applied again. Every caller here
    ''' passes False.
    ''' </summary>
    Private Sub ZoomToExtents(ByVal keepZoomStack As Boolean)
        Dim i As Integer
        Dim zoomStack As ZoomStateStack = Nothing

        ' Before Zoom all, the zoom state is restored first.
        ' So if we wish to retain the zoom state, we need to
        ' first push the current G (all the way zoomed out)
        ' state before the ZoomOutAll call
        If keepZoomStack Then
            _chart.GraphPane.ZoomStack.Push(_chart.GraphPane, ZoomState.StateType.Zoom)
            zoomStack = _chart.GraphPane.ZoomStack.Clone()
        End If

        _chart.ZoomOutAll(_chart.GraphPane)

        ' ScaleAll will update the axis ranges in the pane.  This should be done here so
        ' it affects subsequent calls to ApplyToPane.
        _chart.RestoreScale(_chart.GraphPane)

        ' Clear the graphic image
        _chart.Invalidate()

        ' After the ZoomOutAll and RestoreScale calls, all the scale ranges are
        ' back to their original full un-zoomed state, including the original
        ' "zoomed out" state.  So push that state onto the stack.  Get rid of everything
        ' else first.
        _chart.GraphPane.ZoomStack.Clear()
        If keepZoomStack Then
            For i = 0 To (zoomStack.Count - 1)
                _chart.GraphPane.ZoomStack.Push(zoomStack(i))
            Next
            _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
        End If

        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Builds a number format from the invariant culture. If the text contains a decimal comma, the
    ''' comma becomes the decimal separator for numbers, currency and percent, with no group
    ''' separator. Otherwise "." stays.
    ''' </summary>
    Private Sub SetupDecimalNumberFormat(ByVal inData As String)
        _decimalNumberFormat = CType(NumberFormatInfo.InvariantInfo.Clone(), NumberFormatInfo)
        ' Make all numbers parsed as understandable using the decimalSeparator and currencyDecimalSeparator both
        ' set to ".". If not, numbers containing magnitude will be parsed as integers and numbers with comma, e.g,
        ' "14,8E+05" will be wrongly parsed.
        If ContainsDecimalComma(inData) Then
            _decimalNumberFormat.CurrencyDecimalSeparator = ","
            _decimalNumberFormat.CurrencyGroupSeparator = ""
            _decimalNumberFormat.NumberDecimalSeparator = ","
            _decimalNumberFormat.NumberGroupSeparator = ""
            _decimalNumberFormat.PercentDecimalSeparator = ","
            _decimalNumberFormat.PercentGroupSeparator = ""
        End If
    End Sub

    Private Function ContainsDecimalComma(ByVal inData As String) As Boolean
        ' Example: "14,8E+05" and "3,5" match, while "14.8E+05" does not.
        Dim decCommaMatch As Match = Regex.Match(inData, "(?<x>\d*,+[\dE+-]+)")
        Return decCommaMatch.Success
    End Function

#End Region

#Region " Listview editing events"
    ' Key events
    Private Sub _editingControl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _listViewEditTextbox.KeyDown
        ' Keyboard movement for the in-place cell editor. The variable row holds the subitem
        ' (column) index. EndEditing(True) commits the cell; when it returns False the editor
        ' stays where it is. Shift or Ctrl keeps the current row selection while moving. Column 0
        ' is never edited.
        Dim i As ListViewItem
        Dim row As Integer
        Dim selectionpos As Integer
        Dim suppressKeyPress As Boolean = True
        Dim longSelect As Boolean

        Try
            longSelect = ((e.Modifiers = Keys.Shift) Or (e.Modifiers = Keys.Control))

            i = _curvesListViewEx.LastEditedItem
            row = _curvesListViewEx.LastEditedSubItem
            Dim itemscount As Integer = _curvesListViewEx.Items.Count
            Dim cellcount As Integer = i.SubItems.Count
            selectionpos = _listViewEditTextbox.SelectionStart

            Select Case e.KeyCode
                Case Keys.Tab
                    If _curvesListViewEx.EndEditing(True) Then
                        ' Tab moves to the next cell, and after the last column to column 1 of the
                        ' next row. Example: Tab in column 4 of row 2 goes to column 1 of row 3.
                        If row < (cellcount - 1) Then
                            _editedColumn = row + 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, i, row + 1)
                        ElseIf (i.Index + 1) < itemscount Then
                            If Not longSelect Then
                                _curvesListViewEx.SelectedItems.Clear()
                            End If
                            _curvesListViewEx.Items(i.Index + 1).Selected = True
                            _editedColumn = 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(i.Index + 1), 1)
                        End If
                    End If

                Case Keys.Right
                    ' Right moves to the next cell only when the caret is already at the end of
                    ' the text. Otherwise the key moves the caret.
                    If _listViewEditTextbox.Text.Length > selectionpos Then
                        suppressKeyPress = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            If row < (cellcount - 1) Then
                                _editedColumn = row + 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, i, row + 1)
                            ElseIf (i.Index + 1) < itemscount Then
                                If Not longSelect Then
                                    _curvesListViewEx.SelectedItems.Clear()
                                End If
                                _curvesListViewEx.Items(i.Index + 1).Selected = True
                                _editedColumn = 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(i.Index + 1), 1)
                            End If
                        End If
                    End If

                Case Keys.Left
                    ' Left leaves the cell only from caret position 0. It stops at column 1, and
                    ' from there goes to the last column of the previous row.
                    If selectionpos <> 0 Then
                        suppressKeyPress = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            If row > 1 Then
                                _editedColumn = row - 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, i, row - 1)
                            ElseIf i.Index > 0 Then
                                If Not longSelect Then
                                    _curvesListViewEx.SelectedItems.Clear()
                                End If
                                _curvesListViewEx.Items(i.Index - 1).Selected = True
                                _editedColumn = cellcount - 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(i.Index - 1), cellcount - 1)
                            End If
                        End If
                    End If

                Case Keys.Up
                    ' Up keeps the same column. On the first row, or when the commit is rejected,
                    ' focus goes back to the list.
                    If _curvesListViewEx.EndEditing(True) AndAlso i.Index > 0 Then
                        If Not longSelect Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If
                        _curvesListViewEx.Items(i.Index - 1).Selected = True
                        _editedColumn = row
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(i.Index - 1), row)
                    Else
                        _curvesListViewEx.Focus()
                    End If

                Case Keys.Return, Keys.Down
                    ' Return and Down move to the same column of the next row. On the last row
                    ' focus goes back to the list.
                    If _curvesListViewEx.EndEditing(True) AndAlso i.Index < itemscount - 1 Then
                        If Not longSelect Then _curvesListViewEx.SelectedItems.Clear()
                        _curvesListViewEx.Items(i.Index + 1).Selected = True
                        _editedColumn = row
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(i.Index + 1), row)
                    Else
                        _curvesListViewEx.Focus()
                    End If

                Case Else
                    suppressKeyPress = False

            End Select
            ' Handled stops the textbox from processing navigation keys. Every other key, and
            ' Right or Left inside the text, reaches the textbox.
            e.Handled = suppressKeyPress
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts the rows by the clicked column. PopulateCurvesListView removes the sorter, so any
    ''' rebuild returns rows to run order.
    ''' </summary>
    Private Sub _curvesListViewEx_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _curvesListViewEx.ColumnClick
        Try
            _curvesListViewEx.BeginUpdate()

            ' Perform the sort with these new sort options.
            _listViewColumnSorter.SortListView(_curvesListViewEx, e.Column)

            _curvesListViewEx.EndUpdate()

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curvesListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _curvesListViewEx.OnSubItemClicked
        Try
            ' Clicks on column 0 are left to the checkbox. Other cells open the shared edit
            ' textbox over the clicked subitem.
            If e.SubItemIndex <> 0 Then ' Exclude editing the include column
                _editedColumn = e.SubItemIndex
                _curvesListViewEx.StartEditing(_listViewEditTextbox, e.Item, e.SubItemIndex)
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _listViewEditTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _listViewEditTextbox.TextChanged
        Try
            ' Only the concentration column limits typing to numeric input.
            If _editedColumn = _CURVE_LIGAND_CONCENTRATION_COLUMN Then
                CheckNumericInput(_listViewEditTextbox)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ' End editing events
    Private Sub _curvesListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _curvesListViewEx.OnSubItemEndEditing
        ' Commits an edited cell to its curve. Unchanged text does nothing. Setting e.Cancel
        ' rejects the value and focus returns to the editor.
        Dim newCurve As Curve
        Dim concentration As Double

        Try
            If e.DisplayText.Equals(e.Item.SubItems.Item(e.SubItemIndex).Text) Then
                Exit Sub
            End If

            newCurve = CType(e.Item.Tag, Curve)
            Select Case e.SubItemIndex
                Case _CURVE_NAME_COLUMN ' Curve name
                    ' Curve names must be unique within the run. A duplicate name is refused with
                    ' a message.
                    If _run.ContainsCurveName(e.DisplayText) Then
                        MsgBox("The curve name must be unique.", MsgBoxStyle.Information, "TraceDrawer")
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                    Else
                        newCurve.Name = e.DisplayText
                    End If
                Case _CURVE_LIGAND_COLUMN ' Ligand
                    newCurve.Ligand = e.DisplayText
                Case _CURVE_LIGAND_CONCENTRATION_COLUMN ' Ligand concentration
                    ' A valid number is stored and shown again in the list's format: "0" for zero,
                    ' scientific notation otherwise. Non-numeric text is refused.
                    If StringToDouble(e.DisplayText, concentration) Then
                        newCurve.LigandConcentration = concentration
                        If concentration = 0.0 Then
                            e.DisplayText = concentration.ToString
                        Else
                            e.DisplayText = concentration.ToString(_preferences.NumberFormatScientific)
                        End If
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                    End If
                Case _CURVE_TARGET_COLUMN ' Target
                    newCurve.Target = e.DisplayText
                Case Else
                    ' Column 0 is never edited, so any other index is reported as an error through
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
            ' The selected rows' curves are highlighted, and the chart is invalidated so it
            ' repaints.
            curve.ZedGraphHighlighted = e.IsSelected
            _chart.Invalidate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

#Region " Listview events"
    Private Sub _curvesListViewEx_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles _curvesListViewEx.ItemCheck
        Try
            ' Don't do anything if check all checkbox or uncheck all checkbox is checked
            If _checkAll OrElse _populatingListView Then
                Exit Sub
            End If

            Dim curve As Curve = CType(_curvesListViewEx.Items(e.Index).Tag, Curve)
            ' ItemCheck fires before Checked changes, so NewValue is the state being applied.
            If e.NewValue = CheckState.Checked Then
                curve.Visible = True
            Else
                curve.Visible = False
            End If
            ' The highlight is re-applied so it matches whether this row is selected.
            curve.ZedGraphHighlighted = _curvesListViewEx.SelectedIndices.Contains(e.Index)
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curvesChecklistContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curvesChecklistContextMenu.Popup
        Dim pt As New Point
        Dim targetItem As ListViewItem = Nothing

        Try
            ' Finds the cell under the last mouse click. A click outside any cell hides the fill
            ' command.
            pt = _curvesListViewEx.CurrentMouseClickPosition
            _fillColumnSubItem = _curvesListViewEx.GetSubItemAt(pt.X, pt.Y, targetItem)

            If targetItem Is Nothing OrElse _fillColumnSubItem = -1 Then
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
                Return
            End If

            _fillColumnText = targetItem.SubItems(_fillColumnSubItem).Text

            ' Fill is offered only for the ligand, concentration and target columns. The include
            ' column has no text, and curve names must stay unique. Example menu text: Fill column
            ' with "L1".
            If _fillColumnSubItem <> _CURVE_INCLUDED_COLUMN AndAlso _fillColumnSubItem <> _CURVE_NAME_COLUMN Then
                _fillSeparatorMenuItem.Visible = True
                _fillColumnMenuItem.Visible = True
                _fillColumnMenuItem.Text = String.Format("&Fill column with ""{0}""", _fillColumnText)
            Else
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
            End If

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _fillColumnMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fillColumnMenuItem.Click
        Try
            Dim item As ListViewItem

            ' Copies the text captured when the menu opened into that column of every row, checked
            ' or not.
            _curvesListViewEx.BeginUpdate()
            For Each item In _curvesListViewEx.Items
                _curvesListViewEx_OnSubItemEndEditing(sender, New SubItemEndEditingEventArgs(item, _fillColumnSubItem, _fillColumnText, False))
                item.SubItems(_fillColumnSubItem).Text = _fillColumnText
            Next

            _curvesListViewEx.EndUpdate()

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _uncheckAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _uncheckAllMenuItem.Click
        Dim item As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()
            ' _checkAll stops ItemCheck from handling each row. Visibility is set directly, and
            ' the chart is refreshed once after the loop.
            _checkAll = True
            For Each item In _curvesListViewEx.Items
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

    Private Sub _checkAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _checkAllMenuItem.Click
        Dim item As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()
            ' Same pattern as uncheck all, making every curve visible.
            _checkAll = True
            For Each item In _curvesListViewEx.Items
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

    Private Sub _checkSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkSelectedMenuItem.Click
        Dim item As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()
            ' Applies only to the selected rows. Rows that are not selected keep their state.
            _checkAll = True

            For Each item In _curvesListViewEx.SelectedItems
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

    Private Sub _uncheckSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckSelectedMenuItem.Click
        Dim item As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()
            ' Hides the selected rows' curves, with the same guard and a single refresh.
            _checkAll = True

            For Each item In _curvesListViewEx.SelectedItems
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

    Private Sub _invertCheckStateMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _invertCheckStateMenuItem.Click
        Dim item As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True

            ' Each row's visibility follows its new check state.
            For Each item In _curvesListViewEx.Items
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

#Region " Chart events"
    Private Sub _chart_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _chart.DoubleClick
        Try
            ' Double-click steps back one zoom level, if the pane is zoomed.
            If _chart.GraphPane.IsZoomed Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub

    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraphControl, ByVal menu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, ByVal objState As ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder
        Dim item As ToolStripItem
        Dim removeItems As New ArrayList
        Try
            ' Remove menu options that doesn't work
            For Each item In menu.Items
                If Not item Is Nothing Then
                    Select Case item.Text
                        Case "Copy"
                            removeItems.Add(item)
                        Case "Page Setup..."
                            removeItems.Add(item)
                        Case "Print..."
                            removeItems.Add(item)
                        Case "Save Image As..."
                            removeItems.Add(item)
                        Case "Set Scale to Default"
                            removeItems.Add(item)
                        Case "Show Point Values"
                            removeItems.Add(item)
                    End Select
                End If
            Next
            ' Remove them
            For Each item In removeItems
                menu.Items.Remove(item)
            Next
            ' The menu is rebuilt on each right-click. Assigning the WithEvents fields each time
            ' hooks their Click handlers to the newest items.
            _zoomToExtentsMenuItem = New ToolStripMenuItem("Zoom to extents")
            menu.Items.Add(_zoomToExtentsMenuItem)
            menu.Items.Add("-")
            _hideShowCurveEventsMenuItem = New ToolStripMenuItem("Hide/show injections")
            menu.Items.Add(_hideShowCurveEventsMenuItem)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Function _chart_MouseDownEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseDownEvent
        Dim mousePt As New PointF(e.X, e.Y)
        Dim baseX, baseY As Double
        Try
            If e.Button = MouseButtons.Left Then
                ' Stores the chart coordinates of a left-button press as the start of relative
                ' readout. Like the other mouse handlers, this function returns False, so ZedGraph
                ' still handles the press, for example for drag zoom.
                sender.GraphPane.ReverseTransform(mousePt, _startX, baseX, _startY, baseY)
                _relativeCoords = True
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function

    Private Function _chart_MouseMoveEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
        Dim mousePt As New PointF(e.X, e.Y)
        Dim baseX, baseY As Double
        Dim relativeX, relativeY As Double
        Try
            ' Converts the pixel position to axis values. A left-button drag shows the start point
            ' and offset; otherwise the plain position is shown. Every move refreshes the chart.
            sender.GraphPane.ReverseTransform(mousePt, baseX, relativeX, baseY, relativeY)

            If _relativeCoords Then
                UpdateCoords(_startX, _startY, baseX - _startX, baseY - _startY)
            Else
                UpdateCoords(baseX, baseY)
            End If
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function

    Private Function _chart_MouseUpEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseUpEvent
        Try
            ' Ends relative readout. The next move shows absolute coordinates again.
            _relativeCoords = False
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function

    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _zoomToExtentsMenuItem.Click
        ZoomToExtents(False)
    End Sub

    Private Sub _hideShowCurveEventsMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _hideShowCurveEventsMenuItem.Click
        Try
            ' _showChartInjections = True then remove the event markers
            _showChartInjections = Not _showChartInjections
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

    Private Sub _runPropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles _runPropertyGrid.PropertyValueChanged
        Try
            ' The grid item's label is used as the property name when writing the value back to
            ' the run.
            _run.UpdatePropertyValue(e.ChangedItem.Label, e.ChangedItem.Value)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _nameTextbox_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _nameTextbox.Leave
        Try
            ' Commits the run name when the box loses focus. Pressing Enter does the same through
            ' KeyPress.
            _run.DisplayName = _nameTextbox.Text
            UpdateChart(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _nameTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _nameTextbox.KeyPress
        If e.KeyChar = Chr(13) Then
            _nameTextbox_Leave(sender, New EventArgs)
        End If
    End Sub

#Region " Menu events "
    Private Sub _parameterCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _parameterCombo.SelectedIndexChanged
        Try
            ' Ignored during setup, including the selection made by UpdateSignalParameters.
            If _initiating Then
                Exit Sub
            End If

            _progressForm = New ProgressForm("Reloading run: " & _filename)
            _progressForm.Show()

            ' Reloads with the newly chosen parameter. The argument list is the old _parameterList
            ' object, which OpenData reads after assigning a new list, so the names found in the
            ' file carry over. Initailize(False) keeps the combo items.
            _run = OpenData(_filename, _parameterList, _parameterCombo.SelectedIndex)
            Initailize(False)

            _progressForm.Hide()
            _progressForm.Dispose()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _xZeroCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _xZeroCheckBox.CheckedChanged, _yZeroCheckBox.CheckedChanged
        Try
            If _initiating Then
                Exit Sub
            End If

            ' Offsets are cleared first, so toggling either box replaces the alignment instead of
            ' adding to it. Only the zoom is updated; the list is not rebuilt.
            _run.ClearAllCurveOffsets(True, True)
            If _xZeroCheckBox.Checked Then
                _run.SetOffsetAllCurvesZeroStartX()
            End If
            If _yZeroCheckBox.Checked Then
                _run.SetOffsetAllCurvesZeroStartY()
            End If
            ZoomToExtents(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _channel1CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _channel1CheckBox.CheckedChanged, _channel2CheckBox.CheckedChanged, _ch1_ch2CheckBox.CheckedChanged, _ch2_ch1CheckBox.CheckedChanged
        Try
            If _initiating Then
                Exit Sub
            End If
            ' Picks the curves of the checked channels, then rebuilds the list and chart around
            ' them.
            Me.Cursor = Cursors.WaitCursor

            AddSelectedCurves()


            PopulateCurveData()
        Catch ex As Exception
            OnException(ex)
        Finally
            Me.Cursor = Cursors.Default
            Me.Enabled = True
        End Try
    End Sub

    Private Sub _cutCurvesOnCycleEventsCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cutCurvesOnCycleEventsCheckBox.CheckedChanged
        Try
            ' Set before the _initiating check, so programmatic changes still update _ignoreEvents
            ' and the dependent controls. Without cutting there are no per-cycle injections to
            ' choose or group by, so those controls are disabled.
            _ignoreEvents = Not _cutCurvesOnCycleEventsCheckBox.Checked
            _injectionComboBox.Enabled = Not _ignoreEvents
            _groupBySampleNameCheckBox.Enabled = Not _ignoreEvents
            If _initiating Then
                Exit Sub
            End If

            _progressForm = New ProgressForm("Reloading run: " & _filename)
            _progressForm.Show(Me)

            ' Splitting happens in OpenData, so switching the mode reloads the data with the
            ' current parameter.
            _run = OpenData(_filename, _parameterList, _parameterCombo.SelectedIndex)
            Initailize(False)

            _progressForm.Hide()
            _progressForm.Dispose()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _reduceFrequencyCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _reduceFrequencyCheckBox.CheckedChanged

        Try
            If _initiating Then
                Exit Sub
            End If

            Me.Cursor = Cursors.WaitCursor

            ' Rebuilds the list and chart from the current curves.
            PopulateCurveData()
        Catch ex As Exception
            OnException(ex)
        Finally
            Me.Cursor = Cursors.Default
            Me.Enabled = True
        End Try
    End Sub

    Private Sub _injectionComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _injectionComboBox.SelectedIndexChanged
        Try
            If _initiating Then
                Exit Sub
            End If

            Me.Cursor = Cursors.WaitCursor
            ' Renames all curves from the newly chosen injection, replacing earlier list edits,
            ' and then rebuilds the list and chart.
            UpdateCurveProperties()

            PopulateCurveData()
        Catch ex As Exception
            OnException(ex)
        Finally
            Me.Cursor = Cursors.Default
            Me.Enabled = True
        End Try
    End Sub

    Private Sub _helpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        Dim helpFileName As String
        Dim filenameIsAPDF As Boolean

        Try
            ' Tries the PDF first, then .html, then .htm, and opens the first one found with the
            ' program associated with its type.
            helpFileName = Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".pdf")
            If File.Exists(helpFileName) Then
                filenameIsAPDF = True
                OpenDocument(helpFileName)
                Exit Sub
            End If

            helpFileName = Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".html")
            If File.Exists(helpFileName) Then
                filenameIsAPDF = False
                OpenDocument(helpFileName)
                Exit Sub
            End If

            helpFileName = Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".htm")
            If File.Exists(helpFileName) Then
                filenameIsAPDF = False
                OpenDocument(helpFileName)
                Exit Sub
            End If

            MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation, "TraceDrawer")
        Catch ex As System.ComponentModel.Win32Exception
            ' Process.Start throws Win32Exception when no program is associated with the file
            ' type. The message matches the file type that was tried.
            If filenameIsAPDF Then
                MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

#End Region

    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim returnRun As String = Nothing
        Try
            ' Refuses a run that is already in the collection, or a display name already in use.
            ' The name box is selected so the user can rename.
            If _runCollection.ContainsRun(_run, returnRun) Then
                MsgBox("The run has already been added." & Chr(10) & "It can be found by the name """ & returnRun & """", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            ElseIf _runCollection.ContainsRunDisplayName(_nameTextbox.Text) Then
                MsgBox("The name has been used." & Chr(10) & "Please rename the run.", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            End If

            ' Display offsets are removed before CreateRunList writes the alignment into the curve
            ' data with Translation, so it is not applied twice.
            _run.ClearAllCurveOffsets(True, True)

            _runList = CreateRunList()
            If _runList Is Nothing OrElse _runList.Count = 0 Then
                MsgBox("No curves are selected.", MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If


            ' Setting DialogResult closes the modal form. ShowDialog then returns _runList because
            ' _okButtonClicked is True.
            _okButtonClicked = True
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Owner.Focus()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try
            ' Leaves _okButtonClicked False, so ShowDialog returns an empty list.
            _okButtonClicked = False
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
