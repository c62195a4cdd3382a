Imports ZedGraph
Imports System.Globalization
Imports System.Text.RegularExpressions


''' <summary>
''' Loads a biosensor export file into a Run, lets the user shape its curves, and ShowDialog returns
''' the shaped Run on OK or Nothing otherwise. OpenData reads the file, splits it at the
''' "[Comments]" and "[Begin Data]" markers and picks header, curve and injection parsers by file
''' version; these fill _originalCurves and _injections, which every later step rebuilds from.
''' AddSelectedCurves copies the chosen channels into _run, Cut curves splits those copies at
''' injections, and PopulateCurveData reapplies alignment and refreshes list and chart. List rows
''' carry their Curve in Tag, and the _initiating, _populatingListView and _checkAll flags stop
''' handlers reacting to changes made by code.
''' </summary>
Public Class OpenBraverixDataForm

#Region " Variables ... "
#Region " Constant variables... "
    ''' <summary>
    ''' Header text for the first list view column; unlike its neighbours it is a plain field, not a
    ''' constant.
    ''' </summary>
    Private _CURVE_INCLUDED As String = "Include"
    Private Const _CURVE_NAME As String = "Curve name"
    Private Const _CURVE_LIGAND As String = "Ligand"
    Private Const _CURVE_LIGAND_CONCENTRATION As String = "Ligand conc.(M)"
    Private Const _CURVE_TARGET As String = "Target"

    ''' <summary>
    ''' Column positions used both as indexes into the row text array in PopulateCurvesListView and
    ''' as SubItemIndex values in the edit handlers, so they must follow the order in which
    ''' InitializeCurvesListView adds the columns.
    ''' </summary>
    Private Const _CURVE_INCLUDED_COLUMN As Integer = 0
    Private Const _CURVE_NAME_COLUMN As Integer = 1
    Private Const _CURVE_LIGAND_COLUMN As Integer = 2
    Private Const _CURVE_LIGAND_CONCENTRATION_COLUMN As Integer = 3
    Private Const _CURVE_TARGET_COLUMN As Integer = 4

    ''' <summary>
    ''' Keys into _originalCurves and the names given to the parsed channel curves; the cut logic in
    ''' _reloadButton_Click also matches curves to injection channels by whether their name starts
    ''' with "Ch1" or "Ch2".
    ''' </summary>
    Private Const _CURVE_NAME_CHANNEL1 As String = "Ch1"
    Private Const _CURVE_NAME_CHANNEL2 As String = "Ch2"
    Private Const _CURVE_NAME_CHANNEL1_CHANNEL2 As String = "Ch1-Ch2"
    Private Const _CURVE_NAME_CHANNEL2_CHANNEL1 As String = "Ch2-Ch1"
    Private Const _CURVE_NAME_TEMP As String = "Temperature"

    ''' <summary>
    ''' Base name of the help document, looked up next to the executable with .pdf, .html and .htm
    ''' extensions in that order.
    ''' </summary>
    Private Const _HELP_FILE_NAME As String = "Open_Braverix"
#End Region

    ''' <summary>
    ''' Set by SetupDecimalNumberFormat from a sample of the data section and used for every
    ''' Double.Parse of file values, so files written with a decimal point or a decimal comma are
    ''' read the same way.
    ''' </summary>
    Private _decimalNumberFormat As NumberFormatInfo

    Private _openedFiles As ArrayList

    ''' <summary>
    ''' The run being built; replaced by the result of CreateRun when OK is accepted and then
    ''' returned from ShowDialog.
    ''' </summary>
    Private _run As Run
    ''' <summary>
    ''' True while the constructor and Initailize run, so the channel CheckedChanged handlers ignore
    ''' the Checked changes made by code.
    ''' </summary>
    Private _initiating As Boolean
    ''' <summary>
    ''' Read by ShowDialog after the modal loop ends to choose between returning _run and Nothing.
    ''' </summary>
    Private _okButtonClicked As Boolean = False
    Private _updatingChart As Boolean 'Avoids updating the chart twice after selecting a run in Run list
    ''' <summary>
    ''' Set around bulk check changes so _curvesListViewEx_ItemCheck does not act once per row; the
    ''' bulk handlers set Curve.Visible themselves instead.
    ''' </summary>
    Private _checkAll As Boolean
    ''' <summary>
    ''' Set while PopulateCurvesListView adds rows, because setting Checked on new items raises
    ''' ItemCheck.
    ''' </summary>
    Private _populatingListView As Boolean
    ''' <summary>
    ''' Cell text captured when the list context menu opens, used later by _fillColumnMenuItem_Click
    ''' together with _fillColumnSubItem.
    ''' </summary>
    Private _fillColumnText As String
    Private _fillColumnSubItem As Integer
    ''' <summary>
    ''' Column of the cell being edited; the edit text box only validates numbers while this is the
    ''' concentration column.
    ''' </summary>
    Private _editedColumn As Integer
    Private _listViewColumnSorter As New ListViewColumnSorter
    Private _progressForm As ProgressForm

    ''' <summary>
    ''' Recreated each time the chart context menu is built; because these are WithEvents fields,
    ''' assigning a new item rewires the Handles clauses of their Click handlers to it.
    ''' </summary>
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    Private WithEvents _hideShowCurveEventsMenuItem As ToolStripMenuItem

    ''' <summary>
    ''' Read from the header's "A100 Mode" line; when True the non-2.3 injection parser treats every
    ''' valve line as naming channel A.
    ''' </summary>
    Private _A100Mode As Boolean
    Private _addTempCurve As Boolean = False
    Private _tempCurve As Curve
    ''' <summary>
    ''' Channel name to Curve for the curves as parsed, before any reduction, cut or offset;
    ''' AddSelectedCurves always starts from clones of these, so the dialog never changes the stored
    ''' curves.
    ''' </summary>
    Private _originalCurves As Hashtable
    Private _reduceFrequency As Boolean
    ''' <summary>
    ''' Passed to Curve.ReduceFrequency for every selected curve when reduction is on.
    ''' </summary>
    Private _reductionFactor As Integer = 3
    ''' <summary>
    ''' Injections in the order their end lines appear in the event text, each tagged with channel 1
    ''' or 2.
    ''' </summary>
    Private _injections As ArrayList
    ''' <summary>
    ''' Solution name to the CheckBox shown for it; several injections of the same solution share
    ''' one box.
    ''' </summary>
    Private _checkHash As Hashtable
    ''' <summary>
    ''' When False, DrawCurves leaves the injection markers and their labels off the chart.
    ''' </summary>
    Private _showChartInjections As Boolean
    ''' <summary>
    ''' Coordinate read-out text placed in the lower left corner of the chart pane.
    ''' </summary>
    Private _coords As TextObj
    ''' <summary>
    ''' True between a left mouse press and release on the chart, while the read-out shows the start
    ''' point and the distance from it.
    ''' </summary>
    Private _relativeCoords As Boolean
    ''' <summary>
    ''' Chart coordinates of the last left mouse press, the base for the relative read-out.
    ''' </summary>
    Private _startX As Double
    Private _startY As Double
#End Region

    ''' <summary>
    ''' Holds _initiating True through InitializeComponent, since the designer sets Checked on the
    ''' channel boxes and that raises CheckedChanged before any run is loaded.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _initiating = True

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        _initiating = False
    End Sub

#Region " Public functions... "
    ''' <summary>
    ''' Hides the usual ShowDialog behind a version that loads filename, shows the dialog modally
    ''' and returns the run built from the user's choices, or Nothing when the file has no usable
    ''' curves or the dialog is not closed with OK.
    ''' </summary>
    Public Function ShowDialog(ByVal parent As Form, ByVal filename As String, ByVal maximizeDialog As Boolean) As Run
        Try
            Icon = parent.Icon

            'Open file
            Dim extension As String = IO.Path.GetExtension(filename).ToLower

            ' The progress window stays up while the file is parsed; the curve parsers advance it
            ' once per data row.
            _progressForm = New ProgressForm("Opening run: " & filename)
            _progressForm.Show()

            'Open the data
            _progressForm.ProgressOperation = "Reading file..."
            ' Besides returning the run, OpenData fills _originalCurves, _injections and
            ' _A100Mode, which Initailize relies on.
            _run = OpenData(filename)

            ' No curve left means both channel curves failed the range test in the curve parser.
            If _run.Curves.Count < 1 Then
                _progressForm.Hide()
                _progressForm.Dispose()

                MessageBox.Show(parent, "The file """ & filename & """ do not contain any recognizable curves.", "TraceDrawer", _
                    MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)

                ' Nothing tells the caller no run was opened; the Finally block still runs.
                Return Nothing
            End If

            'Initailize
            Initailize()

            _progressForm.Hide()

            'Show dialog
            _progressForm.Dispose()

            ' Maximizing is decided by the caller before the window is shown.
            If maximizeDialog Then
                WindowState = FormWindowState.Maximized
            End If
            ' Blocks until OK or Cancel sets DialogResult or the window is closed; closing from
            ' the title bar leaves _okButtonClicked False, so Nothing is returned.
            MyBase.ShowDialog(parent)
            If _okButtonClicked Then
                Return _run
            Else
                Return Nothing
            End If
        Finally
            ' Runs on every exit, including exceptions thrown by OpenData, so the progress window
            ' does not stay on screen.
            If _progressForm Is Nothing = False Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sets up the dialog for a freshly parsed run in the order later steps depend on: properties,
    ''' channel boxes, curves in _run, injection boxes, coordinate text, chart styling and finally
    ''' list view and chart content.
    ''' </summary>
    Private Sub Initailize()
        _initiating = True

        ' Injection markers and frequency reduction start on for each newly opened file.
        _showChartInjections = True
        _reduceFrequency = True

        Me.Text = "Opening " & _run.FilenameIncludingPath
        UpdateProperties()

        ' A channel box is enabled only when that curve survived parsing; the plain channels start
        ' ticked when available, the difference curves keep the unticked state the designer gave
        ' them.
        _channel1CheckBox.Enabled = _originalCurves.ContainsKey(_CURVE_NAME_CHANNEL1)

        _channel1CheckBox.Checked = _channel1CheckBox.Enabled
        _channel2CheckBox.Enabled = _originalCurves.ContainsKey(_CURVE_NAME_CHANNEL2)
        _channel2CheckBox.Checked = _channel2CheckBox.Enabled
        _ch1_ch2CheckBox.Enabled = _originalCurves.ContainsKey(_CURVE_NAME_CHANNEL1_CHANNEL2)
        _ch2_ch1CheckBox.Enabled = _originalCurves.ContainsKey(_CURVE_NAME_CHANNEL2_CHANNEL1)

        ' Must follow the channel box setup, because it reads their Checked state to choose which
        ' stored curves to copy into _run.
        AddSelectedCurves()
        PopulateInjections()
        InitalizeCoords()

        InitiateChart()
        PopulateCurveData()

        _initiating = False
    End Sub

    ''' <summary>
    ''' Common refresh after the curves in _run have been replaced: the new clones carry no offsets,
    ''' so the start alignment is reapplied before the list is rebuilt, the chart redrawn and the
    ''' view fitted to the data.
    ''' </summary>
    Private Sub PopulateCurveData()
        If _xZeroCheckBox.Checked Then
            _run.SetOffsetAllCurvesZeroStartX()
        End If
        If _yZeroCheckBox.Checked Then
            _run.SetOffsetAllCurvesZeroStartY()
        End If

        PopulateCurvesListView()
        UpdateChart(True)
        ZoomToExtents(False)
    End Sub
#End Region

#Region " Private functions... "
    ''' <summary>
    ''' Builds one CheckBox per distinct solution name in _injections; a repeated solution reuses
    ''' its box and only updates the repeat count shown in brackets.
    ''' </summary>
    Private Sub PopulateInjections()
        _checkHash = New Hashtable

        _injectionPanel.SuspendLayout()
        _injectionPanel.Controls.Clear()

        For Each currentInjection As Injection In _injections
            Dim injectionCheckBox As CheckBox = _checkHash.Item(currentInjection.Solution)
            If injectionCheckBox Is Nothing = True Then
                injectionCheckBox = New CheckBox
                injectionCheckBox.Text = String.Format("{0}", currentInjection.Solution)
                injectionCheckBox.Width = _injectionPanel.ClientSize.Width - 2

                ' Maintain list of created CheckBox objects
                _checkHash.Add(currentInjection.Solution, injectionCheckBox)

                _injectionPanel.Controls.Add(injectionCheckBox)
            Else
                ' Count trace: on the second "BSA" the text has no "(" so number becomes 0, then
                ' 1, and the text becomes "BSA (2)"; on the third, the digits between "(" and the
                ' last character give 2 and the text becomes "BSA (3)".
                Dim number As Integer = 0
                Dim index As Integer = injectionCheckBox.Text.LastIndexOf("(")

                If index = -1 Then
                    number = 0
                Else
                    ' Takes the characters after the last "(" up to but not including the final
                    ' character, which is the closing bracket.
                    StringToInteger(injectionCheckBox.Text.Substring(index + 1, injectionCheckBox.Text.Length - index - 2), number)
                End If

                If number = 0 Then
                    number = 1
                End If

                injectionCheckBox.Text = String.Format("{0} ({1})", currentInjection.Solution, number + 1)
            End If

            'Resize for two lines of text...
            Dim textSize As SizeF
            Using measureGraphics As Graphics = injectionCheckBox.CreateGraphics
                textSize = measureGraphics.MeasureString(injectionCheckBox.Text, injectionCheckBox.Font)
            End Using
            ' Heights for one, two or more lines of text, leaving 20 pixels of the box width
            ' aside; with a width of 100, text wider than 80 gets 32 pixels and text wider than
            ' 160 gets 48.
            If textSize.Width > 2 * (injectionCheckBox.Width - 20) Then
                injectionCheckBox.Height = 48
            ElseIf textSize.Width > injectionCheckBox.Width - 20 Then
                injectionCheckBox.Height = 32
            Else
                injectionCheckBox.Height = 24
            End If
        Next

        _injectionPanel.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Rebuilds the columns from scratch; ListView.Clear removes items and columns alike, and width
    ''' -2 asks the ListView to size each column automatically.
    ''' </summary>
    Private Sub InitializeCurvesListView()
        _curvesListViewEx.Clear()

        _curvesListViewEx.Columns.Add(_CURVE_INCLUDED, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_NAME, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND_CONCENTRATION, -2, HorizontalAlignment.Right)
        _curvesListViewEx.Columns.Add(_CURVE_TARGET, -2, HorizontalAlignment.Left)
    End Sub

    ''' <summary>
    ''' Creates the coordinate text once and adds it to the chart's object list on each call;
    ''' location (0, 1) in pane fraction with left and bottom alignment puts it in the lower left
    ''' corner.
    ''' </summary>
    Private Sub InitalizeCoords()
        If _coords Is Nothing Then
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

        _chart.GraphPane.GraphObjList.Add(_coords)
    End Sub

    ''' <summary>
    ''' Fills the list view with one row per curve in _run, each row tagged with its Curve so later
    ''' handlers reach the curve directly from the row.
    ''' </summary>
    Private Sub PopulateCurvesListView()
        Dim currentCurve As Curve
        Dim defaultColor As Color
        Dim newItem As ListViewItem
        ' The first slot is left empty so the Included column shows no text, only the curve colour
        ' as background.
        Dim objects(4) As String

        Dim include As New ColumnHeader
        Dim subItems(4) As String

        _populatingListView = True
        _curvesListViewEx.BeginUpdate()

        InitializeCurvesListView()

        'Get the default control color for always drawing the curve names with the default background (except for the first column).
        defaultColor = _curvesListViewEx.BackColor

        For Each currentCurve In _run.Curves
            objects(_CURVE_NAME_COLUMN) = currentCurve.Name
            objects(_CURVE_LIGAND_COLUMN) = currentCurve.Ligand
            ' Zero is written with the default format so it reads "0" rather than a scientific
            ' zero; other values use the preference format, the same rule the end-editing handler
            ' applies.
            If currentCurve.LigandConcentration = 0 Then
                objects(_CURVE_LIGAND_CONCENTRATION_COLUMN) = currentCurve.LigandConcentration.ToString
            Else
                objects(_CURVE_LIGAND_CONCENTRATION_COLUMN) = currentCurve.LigandConcentration.ToString(_preferences.NumberFormatScientific)
            End If
            objects(_CURVE_TARGET_COLUMN) = currentCurve.Target

            newItem = New ListViewItem(objects)
            ' Needed so the Included cell can take its own back colour while the other cells keep
            ' the list's default.
            newItem.UseItemStyleForSubItems = False
            newItem.SubItems(_CURVE_INCLUDED_COLUMN).BackColor = currentCurve.ZedGraphColor
            newItem.Tag = currentCurve
            ' Reads Curve.Visible so the check marks follow the curves each time the list is
            ' rebuilt.
            newItem.Checked = currentCurve.Visible
            _curvesListViewEx.Items.Add(newItem)
        Next

        'Insert at the end an extra column for resizing the entire column... AutoSize overflows
        include.Text = ""
        ' In a ListView, width -2 on the last column stretches it over the remaining space, so a
        ' dummy last column lets every real column size to its content; the dummy is removed
        ' straight after.
        _curvesListViewEx.Columns.Add(include)

        For Each col As ColumnHeader In _curvesListViewEx.Columns()
            col.Width = -2
        Next

        _curvesListViewEx.Columns.Remove(include)

        _curvesListViewEx.EndUpdate()
        _populatingListView = False
    End Sub

    ''' <summary>
    ''' Reads the whole file and splits it at two markers: text before "[Comments]" is the header,
    ''' text between "[Comments]" and "[Begin Data]" holds the events, and text after "[Begin Data]"
    ''' holds the data rows. Both markers must be present for the Substring calls to succeed.
    ''' </summary>
    Private Function OpenData(ByVal filename As String) As Run
        Dim reader As IO.StreamReader = Nothing
        Dim allText As String
        Dim fileContents As String
        Dim fileVersion As String

        Try
            'Read entire file
            _progressForm.ProgressOperation = "Reading file..."
            reader = New IO.StreamReader(filename)
            allText = reader.ReadToEnd

            _progressForm.ProgressOperation = "Creating data..."
            'Create data
            Dim newRun As Run = New Run(filename, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)
            newRun.XAxisUnit = Run.XAxisUnits.Seconds
            newRun.XAxisLabel = "Time (s)"
            newRun.YAxisLabel = "f (Hz)"

            ' Records the full path as the run's Filename property.
            newRun.UpdatePropertyValue(newRun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), newRun.FilenameIncludingPath)

            'Parse header and curves
            fileContents = allText.Substring(0, allText.IndexOf("[Comments]"))
            ' Only the exact version "2.3" uses the Inject/Load event parser; every other version
            ' string goes to the Valve-based parsers.
            fileVersion = GetFileVersion(fileContents)

            If "2.3".Equals(fileVersion) Then
                'Setup locale
                SetupDecimalNumberFormat(allText.Substring(allText.IndexOf("[Begin Data]") + 12, 200))
                fileContents = allText.Substring(0, allText.IndexOf("[Comments]"))
                ParseBraverixHeader(fileContents, newRun)

                ' Curves must be parsed before injections, because the injection parsers attach
                ' events to the curves held in _originalCurves.
                fileContents = allText.Substring(allText.IndexOf("[Begin Data]") + 12)
                ParseBraverixCurves2_3(fileContents, newRun)

                fileContents = allText.Substring(0, allText.IndexOf("[Begin Data]"))
                ' The offset 10 is the length of "[Comments]"; an index taken from allText stays
                ' valid here because fileContents was cut from the start of allText.
                fileContents = fileContents.Substring(allText.IndexOf("[Comments]") + 10)
                ParseRunEvents(fileContents, newRun)
                ParseRunInjections2_3(fileContents, newRun)
            Else
                'Setup locale
                SetupDecimalNumberFormat(allText.Substring(allText.IndexOf("[Begin Data]") + 12, 200))
                fileContents = allText.Substring(0, allText.IndexOf("[Comments]"))
                ParseBraverixHeader(fileContents, newRun)

                fileContents = allText.Substring(allText.IndexOf("[Begin Data]") + 12)
                ParseBraverixCurves(fileContents, newRun)

                fileContents = allText.Substring(0, allText.IndexOf("[Begin Data]"))
                fileContents = fileContents.Substring(allText.IndexOf("[Comments]") + 10)
                ParseRunEvents(fileContents, newRun)
                ParseRunInjections(fileContents, newRun)
            End If

            OpenData = newRun
        Finally
            ' Closes the reader even when parsing throws; the exception then passes on to
            ' ShowDialog's caller.
            If reader Is Nothing = False Then
                reader.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the last space-separated token on the first line starting with "ATT Data Version",
    ''' e.g. "ATT Data Version 2.3" gives "2.3", or Nothing when no such line exists.
    ''' </summary>
    Private Function GetFileVersion(ByVal data As String) As String
        ' Line endings are turned into LF so CRLF, CR and LF files split the same way; every
        ' parser in this form does the same.
        data = data.Replace(vbCrLf, Chr(10))
        data = data.Replace(vbCr, Chr(10))
        data = data.Trim
        Dim lines() As String = data.Split(Chr(10))

        Dim line As String
        Dim values As String()

        For Each line In lines
            If line.StartsWith("ATT Data Version") Then
                values = line.Trim.Split(" ")
                Return values(values.Length - 1)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Stores the analysis temperature: a single "Temp =" entry gives one value, otherwise the
    ''' "TempA=" and "TempB=" entries are joined as "A/B".
    ''' </summary>
    Private Sub ParseRunEvents(ByVal eventText As String, ByRef targetRun As Run)
        Dim index As Integer
        Dim temp As String = ""
        Dim tempA As String = ""
        Dim tempB As String = ""

        index = eventText.IndexOf("Temp =")
        If index <> -1 Then
            If eventText.IndexOf("TempCon = ON") <> -1 Then
                ' Takes three characters starting one position past the end of the marker; when
                ' temperature control is not reported as on, "-" is stored instead.
                temp = eventText.Substring(index + 7, 3).Trim
            Else
                temp = "-"
            End If
        Else
            index = eventText.IndexOf("TempA=")
            If index <> -1 Then
                If eventText.IndexOf("TempConA= ON") <> -1 Then
                    tempA = eventText.Substring(index + 7, 3).Trim
                Else
                    tempA = "-"
                End If
            End If

            index = eventText.IndexOf("TempB=")
            If index <> -1 Then
                If eventText.IndexOf("TempConB= ON") <> -1 Then
                    tempB = eventText.Substring(index + 7, 3).Trim
                Else
                    tempB = "-"
                End If
            End If

            ' Missing entries stay empty, so TempA present with control off and no TempB gives
            ' "-/".
            temp = tempA & "/" & tempB
        End If

        targetRun.UpdatePropertyValue(targetRun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_temp), temp, True)
    End Sub

    ''' <summary>
    ''' Walks the event lines of a non-2.3 file as a small state machine per channel, pairing each
    ''' injection start with the next end line and turning each pair into an Injection plus markers
    ''' on the matching channel curves.
    ''' </summary>
    Private Sub ParseRunInjections(ByVal eventText As String, ByRef targetRun As Run)
        Dim regenA As Boolean, regenB As Boolean
        Dim newInjection As Injection
        Dim channelCurve As Curve
        Dim addInjectionA As Boolean
        Dim addInjectionB As Boolean
        Dim time As Double

        Dim carryOverConcentrationA As Double
        Dim carryOverConcentrationB As Double
        Dim concentration As Double
        Dim regeneration As Boolean
        Dim regenerationA As Boolean
        Dim regenerationB As Boolean
        Dim sampleA As String = ""
        Dim sampleB As String = ""
        Dim solution As String = ""
        _injections = New ArrayList

        eventText = eventText.Replace(vbCrLf, Chr(10))
        eventText = eventText.Replace(vbCr, Chr(10))
        eventText = eventText.Trim

        Dim line As String
        Dim lines() As String
        Dim injectionStartedA As Boolean, injectionStartedB As Boolean
        Dim regenTime As Double, regenTimeA As Double, regenTimeB As Double

        For Each line In eventText.Split(Chr(10))

            'Injection start
            If line.IndexOf("Valve") <> -1 AndAlso line.IndexOf("= 4") <> -1 Then
                ' Fields are tab separated: 0 is the time, 2 the solution, 3 the concentration;
                ' field 1 is not read here.
                lines = line.Split(ControlChars.Tab)
                ' The start time is kept in regenTime and copied to the channels the line names;
                ' Remote lines later reuse this same value rather than their own time.
                regenTime = Double.Parse(lines(0), _decimalNumberFormat)

                'Ligand name
                solution = "Unknown"
                ' Without a third field the solution stays "Unknown", and without a fourth field
                ' the concentration is 0.
                If lines.Length > 2 Then solution = lines(2)

                'Ligand conc
                If lines.Length > 3 Then
                    concentration = ConvertToDouble(lines(3), _decimalNumberFormat)
                Else
                    concentration = 0
                End If

                'Regeneration
                regeneration = False

                ' A channel is named by an upper case A or B in the valve field; in A100 mode
                ' every start line also counts for channel A.
                If lines(1).IndexOf("A") <> -1 OrElse _A100Mode Then
                    addInjectionA = True
                    regenTimeA = regenTime
                    sampleA = solution
                    carryOverConcentrationA = concentration
                    regenerationA = regeneration
                End If
                If lines(1).IndexOf("B") <> -1 Then
                    addInjectionB = True
                    regenTimeB = regenTime
                    sampleB = solution
                    carryOverConcentrationB = concentration
                    regenerationB = regeneration
                End If
            End If

            ' A Remote line overrides solution, concentration and regeneration for each channel
            ' with an open injection, but only the first Remote line after that channel's start,
            ' which injectionStarted tracks.
            If line.IndexOf("Remote") <> -1 Then
                lines = line.Split(ControlChars.Tab)
                solution = lines(2)
                If lines.Length > 3 Then
                    concentration = ConvertToDouble(lines(3), _decimalNumberFormat)
                Else
                    concentration = 0
                End If
                If lines.Length > 4 Then
                    ' Regeneration is flagged when the fifth field is "N" in either case.
                    regeneration = (lines(4).ToUpper.Equals("N"))
                Else
                    regeneration = False
                End If

                If addInjectionA AndAlso Not injectionStartedA Then
                    injectionStartedA = True
                    regenTimeA = regenTime
                    sampleA = solution
                    carryOverConcentrationA = concentration
                    regenerationA = regeneration
                End If
                If addInjectionB AndAlso Not injectionStartedB Then
                    injectionStartedB = True
                    regenTimeB = regenTime
                    sampleB = solution
                    carryOverConcentrationB = concentration
                    regenerationB = regeneration
                End If
            End If

            'Injection end
            If line.IndexOf("Valve") <> -1 AndAlso line.IndexOf("= 3") <> -1 Then
                ' An end line closes every channel it names; both channels then share the end time
                ' parsed from its first field.
                If line.IndexOf("A") <> -1 OrElse _A100Mode Then
                    addInjectionA = False
                    regenA = True
                End If
                If line.IndexOf("B") <> -1 Then
                    addInjectionB = False
                    regenB = True
                End If

                time = Double.Parse(line.Split(ControlChars.Tab)(0), _decimalNumberFormat)

                ' Trace: "100<tab>Valve A = 4<tab>BSA<tab>1E-6" opens channel A at 100 with BSA at
                ' 1E-6, and a later "400<tab>Valve A = 3" creates Injection(100, 400, "BSA", 1E-6,
                ' 1, False).
                If (regenA = True) Then
                    regenA = False
                    injectionStartedA = False

                    newInjection = New Injection(regenTimeA, time, sampleA, carryOverConcentrationA, 1, regenerationA)
                    _injections.Add(newInjection)

                    ' Channel 1 injections mark Ch1 and Ch1-Ch2, channel 2 injections mark Ch2 and
                    ' Ch2-Ch1; a Hashtable returns Nothing for a missing key, so curves dropped
                    ' during parsing are skipped.
                    channelCurve = _originalCurves(_CURVE_NAME_CHANNEL1)
                    If channelCurve Is Nothing = False Then
                        ' The marker sits at the injection start time and is named after the
                        ' solution.
                        channelCurve.AddCurveEvent(New CurveEvent(newInjection.Solution, newInjection.StartTime, channelCurve), True)
                    End If
                    channelCurve = _originalCurves(_CURVE_NAME_CHANNEL1_CHANNEL2)
                    If channelCurve Is Nothing = False Then
                        channelCurve.AddCurveEvent(New CurveEvent(newInjection.Solution, newInjection.StartTime, channelCurve), True)
                    End If
                End If

                If (regenB = True) Then
                    regenB = False
                    injectionStartedB = False

                    newInjection = New Injection(regenTimeB, time, sampleB, carryOverConcentrationB, 2, regenerationB)
                    _injections.Add(newInjection)

                    channelCurve = _originalCurves(_CURVE_NAME_CHANNEL2)
                    If channelCurve Is Nothing = False Then
                        channelCurve.AddCurveEvent(New CurveEvent(newInjection.Solution, newInjection.StartTime, channelCurve), True)
                    End If
                    channelCurve = _originalCurves(_CURVE_NAME_CHANNEL2_CHANNEL1)
                    If channelCurve Is Nothing = False Then
                        channelCurve.AddCurveEvent(New CurveEvent(newInjection.Solution, newInjection.StartTime, channelCurve), True)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same per-channel state machine as ParseRunInjections for version 2.3 files, except that
    ''' starts are lines containing "Inject", ends are lines containing "Load", and A100 mode is not
    ''' consulted.
    ''' </summary>
    Private Sub ParseRunInjections2_3(ByVal eventText As String, ByRef targetRun As Run)
        Dim regenA As Boolean, regenB As Boolean
        Dim newInjection As Injection
        Dim channelCurve As Curve
        Dim addInjectionA As Boolean
        Dim addInjectionB As Boolean
        Dim time As Double

        Dim carryOverConcentrationA As Double
        Dim carryOverConcentrationB As Double
        Dim concentration As Double
        Dim regeneration As Boolean
        Dim regenerationA As Boolean
        Dim regenerationB As Boolean
        Dim sampleA As String = ""
        Dim sampleB As String = ""
        Dim solution As String = ""
        _injections = New ArrayList

        eventText = eventText.Replace(vbCrLf, Chr(10))
        eventText = eventText.Replace(vbCr, Chr(10))
        eventText = eventText.Trim

        Dim line As String
        Dim lines() As String
        Dim injectionStartedA As Boolean, injectionStartedB As Boolean
        Dim regenTime As Double, regenTimeA As Double, regenTimeB As Double

        For Each line In eventText.Split(Chr(10))

            'Injection start
            If line.IndexOf("Inject") <> -1 Then
                lines = line.Split(ControlChars.Tab)
                regenTime = Double.Parse(lines(0), _decimalNumberFormat)

                'Ligand name
                solution = "Unknown"
                If lines.Length > 2 Then solution = lines(2)

                'Ligand conc
                If lines.Length > 3 Then
                    concentration = ConvertToDouble(lines(3), _decimalNumberFormat)
                Else
                    concentration = 0
                End If

                'Regeneration
                regeneration = False

                ' Channels come only from the letters in the inject field; there is no A100
                ' override in this format.
                If lines(1).IndexOf("A") <> -1 Then
                    addInjectionA = True
                    regenTimeA = regenTime
                    sampleA = solution
                    carryOverConcentrationA = concentration
                    regenerationA = regeneration
                End If
                If lines(1).IndexOf("B") <> -1 Then
                    addInjectionB = True
                    regenTimeB = regenTime
                    sampleB = solution
                    carryOverConcentrationB = concentration
                    regenerationB = regeneration
                End If
            End If

            If line.IndexOf("Remote") <> -1 Then
                lines = line.Split(ControlChars.Tab)
                solution = lines(2)
                If lines.Length > 3 Then
                    concentration = ConvertToDouble(lines(3), _decimalNumberFormat)
                Else
                    concentration = 0
                End If
                If lines.Length > 4 Then
                    regeneration = (lines(4).ToUpper.Equals("N"))
                Else
                    regeneration = False
                End If

                If addInjectionA AndAlso Not injectionStartedA Then
                    injectionStartedA = True
                    regenTimeA = regenTime
                    sampleA = solution
                    carryOverConcentrationA = concentration
                    regenerationA = regeneration
                End If
                If addInjectionB AndAlso Not injectionStartedB Then
                    injectionStartedB = True
                    regenTimeB = regenTime
                    sampleB = solution
                    carryOverConcentrationB = concentration
                    regenerationB = regeneration
                End If
            End If

            'Injection end
            If line.IndexOf("Load") <> -1 Then
                If line.IndexOf("A") <> -1 Then
                    addInjectionA = False
                    regenA = True
                End If
                If line.IndexOf("B") <> -1 Then
                    addInjectionB = False
                    regenB = True
                End If

                time = Double.Parse(line.Split(ControlChars.Tab)(0), _decimalNumberFormat)

                ' Channel A is closed before B, so one end line naming both adds the channel 1
                ' injection to _injections first.
                If (regenA = True) Then
                    regenA = False
                    injectionStartedA = False

                    newInjection = New Injection(regenTimeA, time, sampleA, carryOverConcentrationA, 1, regenerationA)
                    _injections.Add(newInjection)

                    channelCurve = _originalCurves(_CURVE_NAME_CHANNEL1)
                    If channelCurve Is Nothing = False Then
                        channelCurve.AddCurveEvent(New CurveEvent(newInjection.Solution, newInjection.StartTime, channelCurve), True)
                    End If
                    channelCurve = _originalCurves(_CURVE_NAME_CHANNEL1_CHANNEL2)
                    If channelCurve Is Nothing = False Then
                        channelCurve.AddCurveEvent(New CurveEvent(newInjection.Solution, newInjection.StartTime, channelCurve), True)
                    End If
                End If

                If (regenB = True) Then
                    regenB = False
                    injectionStartedB = False

                    newInjection = New Injection(regenTimeB, time, sampleB, carryOverConcentrationB, 2, regenerationB)
                    _injections.Add(newInjection)

                    channelCurve = _originalCurves(_CURVE_NAME_CHANNEL2)
                    If channelCurve Is Nothing = False Then
                        channelCurve.AddCurveEvent(New CurveEvent(newInjection.Solution, newInjection.StartTime, channelCurve), True)
                    End If
                    channelCurve = _originalCurves(_CURVE_NAME_CHANNEL2_CHANNEL1)
                    If channelCurve Is Nothing = False Then
                        channelCurve.AddCurveEvent(New CurveEvent(newInjection.Solution, newInjection.StartTime, channelCurve), True)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills run properties from the header lines: the first line always becomes the Software
    ''' value, and lines starting with known labels give time, description, operator, location and
    ''' A100 mode.
    ''' </summary>
    Private Sub ParseBraverixHeader(ByVal header As String, ByRef targetRun As Run)
        header = header.Replace(vbCrLf, Chr(10))
        header = header.Replace(vbCr, Chr(10))
        header = header.Trim

        '" Date & Time : 2004-09-15 15:32:18"
        Dim line As String
        Dim dateString As String
        Dim metaDataLines() As String

        metaDataLines = header.Split(Chr(10))
        targetRun.UpdatePropertyValue(targetRun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type), "Braverix", True)

        targetRun.UpdatePropertyValue(targetRun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Software), metaDataLines(0), True)
        For Each line In metaDataLines
            'Analysis Time
            If line.StartsWith("Date & Time") Then
                ' The value is everything after the first colon, so a time such as "15:32:18"
                ' stays whole.
                dateString = line.Substring(line.IndexOf(":") + 1).Trim
                targetRun.UpdatePropertyValue(targetRun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Analysis_time), dateString, True)
            End If

            'Description
            If line.StartsWith("Notes") Then
                targetRun.Description = line.Substring(line.IndexOf(":") + 1).Trim
            End If

            'Operator
            If line.StartsWith("Operator") Then
                dateString = line.Substring(line.IndexOf(":") + 1).Trim
                targetRun.AddProperty(New CustomProperty("Operator", dateString, True))
            End If

            'Location
            If line.StartsWith("Location") Then
                dateString = line.Substring(line.IndexOf(":") + 1).Trim
                targetRun.AddProperty(New CustomProperty("Location", dateString, True))
            End If

            'A100 mode
            If line.StartsWith("A100 Mode") Then
                ' Skips the nine characters of "A100 Mode"; Boolean.Parse then accepts "True" or
                ' "False" in any case and throws FormatException for anything else.
                dateString = line.Substring(9).Trim
                targetRun.AddProperty(New CustomProperty("A100 mode", dateString, True))
                _A100Mode = Boolean.Parse(dateString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses the tab-separated data rows of a 2.3 file into channel 1, channel 2, temperature and
    ''' a fifth column, keeps each channel only if it shows a positive, non-constant signal, and
    ''' derives both difference curves when both channels are kept.
    ''' </summary>
    Private Sub ParseBraverixCurves2_3(ByVal fileContent As String, ByRef targetRun As Run)
        Dim channel1 As New Curve(_CURVE_NAME_CHANNEL1, "", targetRun.ID, Color.Blue)
        Dim channel2 As New Curve(_CURVE_NAME_CHANNEL2, "", targetRun.ID, Color.Red)
        Dim channel1_channel2 As Curve
        Dim temp As New Curve(_CURVE_NAME_TEMP, "", targetRun.ID, Color.Black)
        Dim underfined As New Curve("What is this?", "Do not know what this is!", targetRun.ID, Color.Black)

        Dim lines() As String, index As Integer, elements() As String
        Dim time As Double
        Dim lineCount As Integer
        fileContent = fileContent.Replace(vbCrLf, Chr(10))
        fileContent = fileContent.Replace(vbCr, Chr(10))
        fileContent = fileContent.Trim
        lines = fileContent.Split(Chr(10))
        ' Upper bound of the inclusive loop and the progress maximum, so progress ends exactly at
        ' the last row.
        lineCount = lines.Length - 1
        _progressForm.ProgressMax = lineCount

        For index = 0 To lineCount
            _progressForm.Progress = index
            elements = lines(index).Split(Chr(9))

            ' Every row needs five numeric fields; Trim only removes blank lines at the ends, so a
            ' blank or short row inside the data makes this parsing throw.
            time = Double.Parse(elements(0), _decimalNumberFormat)
            channel1.AppendDataPoint(time, Double.Parse(elements(1), _decimalNumberFormat))
            channel2.AppendDataPoint(time, Double.Parse(elements(2), _decimalNumberFormat))
            temp.AppendDataPoint(time, Double.Parse(elements(3), _decimalNumberFormat))
            ' The fifth column is parsed for every row, but its curve is not stored anywhere.
            underfined.AppendDataPoint(time, Double.Parse(elements(4), _decimalNumberFormat))
        Next

        _originalCurves = New Hashtable

        Dim add As Boolean
        ' A channel is kept when its maximum is above zero and above its minimum, so an all-zero
        ' or constant channel is dropped.
        If channel1.YMax > 0 AndAlso channel1.YMax > channel1.YMin Then
            ' The run gets a clone, while the hashtable keeps the parsed curve as the master copy
            ' for later rebuilds.
            targetRun.AddCurve(channel1.Clone)
            _originalCurves.Add(channel1.Name, channel1)
            add = True
        Else
            add = False
        End If

        If channel2.YMax > 0 AndAlso channel2.YMax > channel2.YMin Then
            targetRun.AddCurve(channel2.Clone)
            _originalCurves.Add(channel2.Name, channel2)
            ' add ends True only when both channels passed, since each failed channel sets it
            ' False.
            add = add And True
        Else
            add = False
        End If

        If add = True Then
            ' Both differences are built from the master curves and only stored in
            ' _originalCurves; they reach _run only when their check boxes are ticked.
            channel1_channel2 = channel1.Subtract(_CURVE_NAME_CHANNEL1_CHANNEL2, channel2)
            channel1_channel2.ZedGraphColor = Color.Black
            _originalCurves.Add(channel1_channel2.Name, channel1_channel2)

            channel1_channel2 = channel2.Subtract(_CURVE_NAME_CHANNEL2_CHANNEL1, channel1)
            channel1_channel2.ZedGraphColor = Color.DarkOrange
            _originalCurves.Add(channel1_channel2.Name, channel1_channel2)
        End If
        ' The temperature curve is kept aside and not added to the run here.
        _tempCurve = temp
    End Sub

    ''' <summary>
    ''' Same parsing as ParseBraverixCurves2_3, used for every other file version; the row layout is
    ''' read identically.
    ''' </summary>
    Private Sub ParseBraverixCurves(ByVal fileContent As String, ByRef targetRun As Run)
        Dim channel1 As New Curve(_CURVE_NAME_CHANNEL1, "", targetRun.ID, Color.Blue)
        Dim channel2 As New Curve(_CURVE_NAME_CHANNEL2, "", targetRun.ID, Color.Red)
        Dim channel1_channel2 As Curve
        Dim temp As New Curve(_CURVE_NAME_TEMP, "", targetRun.ID, Color.Black)
        Dim underfined As New Curve("What is this?", "Do not know what this is!", targetRun.ID, Color.Black)

        Dim lines() As String, index As Integer, elements() As String
        Dim time As Double
        Dim lineCount As Integer
        fileContent = fileContent.Replace(vbCrLf, Chr(10))
        fileContent = fileContent.Replace(vbCr, Chr(10))
        fileContent = fileContent.Trim
        lines = fileContent.Split(Chr(10))
        lineCount = lines.Length - 1
        _progressForm.ProgressMax = lineCount

        For index = 0 To lineCount
            _progressForm.Progress = index
            elements = lines(index).Split(Chr(9))

            time = Double.Parse(elements(0), _decimalNumberFormat)
            channel1.AppendDataPoint(time, Double.Parse(elements(1), _decimalNumberFormat))
            channel2.AppendDataPoint(time, Double.Parse(elements(2), _decimalNumberFormat))
            temp.AppendDataPoint(time, Double.Parse(elements(3), _decimalNumberFormat))
            underfined.AppendDataPoint(time, Double.Parse(elements(4), _decimalNumberFormat))
        Next

        _originalCurves = New Hashtable

        Dim add As Boolean
        If channel1.YMax > 0 AndAlso channel1.YMax > channel1.YMin Then
            targetRun.AddCurve(channel1.Clone)
            _originalCurves.Add(channel1.Name, channel1)
            add = True
        Else
            add = False
        End If

        If channel2.YMax > 0 AndAlso channel2.YMax > channel2.YMin Then
            targetRun.AddCurve(channel2.Clone)
            _originalCurves.Add(channel2.Name, channel2)
            add = add And True
        Else
            add = False
        End If

        If add = True Then
            channel1_channel2 = channel1.Subtract(_CURVE_NAME_CHANNEL1_CHANNEL2, channel2)
            channel1_channel2.ZedGraphColor = Color.Black
            _originalCurves.Add(channel1_channel2.Name, channel1_channel2)

            channel1_channel2 = channel2.Subtract(_CURVE_NAME_CHANNEL2_CHANNEL1, channel1)
            channel1_channel2.ZedGraphColor = Color.DarkOrange
            _originalCurves.Add(channel1_channel2.Name, channel1_channel2)
        End If
        _tempCurve = temp
    End Sub

    ''' <summary>
    ''' One-time chart styling: no legend, no zero lines, and fonts that keep their size when the
    ''' chart is resized.
    ''' </summary>
    Private Sub InitiateChart()
        _chart.GraphPane.Title.Text = _run.Filename
        _chart.GraphPane.IsFontsScaled = False

        'Remove legend
        _chart.GraphPane.Legend.IsVisible = False

        'No zero lines in normal
        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False

        'Set margin gap
        _chart.GraphPane.XAxis.Scale.MinGrace = 0.01
        ' A grace of 0.01 adds 1% of the data range as margin on each side of both axes.
        _chart.GraphPane.XAxis.Scale.MaxGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MaxGrace = 0.01
    End Sub

    ''' <summary>
    ''' Builds the returned run: a clone of _run carries its properties, the name and description
    ''' come from the text boxes, and its curves are replaced by the checked rows' curves, each
    ''' moved by a permanent translation when start alignment is chosen.
    ''' </summary>
    Private Function CreateRun() As Run
        Dim newRun As Run
        Dim checkedCurve As Curve
        Dim curves As New ArrayList
        Dim selectedItem As ListViewItem

        'Get new Curve
        newRun = _run.Clone
        newRun.DisplayName = _nameTextbox.Text
        newRun.Description = _descriptionTextBox.Text

        For Each selectedItem In _curvesListViewEx.CheckedItems
            ' Curves come from the row tags, so they are the curves of _run itself, not of the
            ' clone; names and ligand details edited in the list are therefore kept.
            checkedCurve = selectedItem.Tag

            If checkedCurve Is Nothing Then
                Throw New Exception("Create Run - Curve not found: " & checkedCurve.Name)
            End If

            checkedCurve.ZedGraphSelected = False

            If _xZeroCheckBox.Checked AndAlso _yZeroCheckBox.Checked Then
                ' With both boxes ticked a curve starting at (120, 35.5) is shifted by (-120,
                ' -35.5) so it starts at (0, 0); this relies on offsets having been cleared first,
                ' which the OK handler does.
                checkedCurve.Translation(-checkedCurve.XArray(0), -checkedCurve.YArray(0), True)
            ElseIf _xZeroCheckBox.Checked Then
                checkedCurve.Translation(-checkedCurve.XArray(0), 0, True)
            ElseIf _yZeroCheckBox.Checked Then
                checkedCurve.Translation(0, -checkedCurve.YArray(0), True)
            End If

            curves.Add(checkedCurve)
        Next

        newRun.RemoveAllCurves()
        newRun.AddCurves(curves)
        ' The returned run does not accept further curves.
        newRun.AllowCurveAdd = False

        Return newRun
    End Function

    ''' <summary>
    ''' Shows the run's name without extension, its description and its property collection in the
    ''' left panel.
    ''' </summary>
    Private Sub UpdateProperties()
        Dim num As String = ""
        ' num is empty, so only the base name is shown.
        _nameTextbox.Text = String.Concat(IO.Path.GetFileNameWithoutExtension(_run.DisplayName), num)
        _descriptionTextBox.Text = _run.Description
        _runPropertyGrid.SelectedObject = _run.GetPropertyCollection(False)
        _runPropertyGrid.Refresh()
    End Sub

    ''' <summary>
    ''' Refreshes titles from _run and, when asked, rebuilds the chart's curve list; the name box
    ''' handler passes False because only the title changes.
    ''' </summary>
    Private Sub UpdateChart(ByVal redrawCurves As Boolean)
        _chart.GraphPane.Title.Text = _run.DisplayName
        _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
        _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel

        If redrawCurves Then DrawCurves()

        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Rebuilds the chart content from the list view rows, so the chart follows the list order and
    ''' holds every listed curve whether checked or not; hiding is left to the Curve's own Visible
    ''' setting.
    ''' </summary>
    Private Sub DrawCurves()
        Dim item As ListViewItem = Nothing
        Dim drawnCurve As Curve = Nothing

        _chart.GraphPane.CurveList.Clear()
        ' Clearing the object list also removes earlier injection labels, so switching
        ' _showChartInjections off leaves none behind.
        _chart.GraphPane.GraphObjList.Clear()
        _chart.GraphPane.GraphObjList.Add(_coords)

        For Each item In _curvesListViewEx.Items
            ' Tag holds the Curve set by PopulateCurvesListView.
            drawnCurve = item.Tag
            _chart.GraphPane.CurveList.Add(drawnCurve.ZedGraphCurve)

            If _showChartInjections Then
                Dim injectionEvent As CurveEvent
                For Each injectionEvent In drawnCurve.CurveEvents
                    ' Injection items go to the front of the curve list, their labels to the
                    ' object list.
                    _chart.GraphPane.CurveList.Insert(0, injectionEvent.ZedgraphItem)
                    _chart.GraphPane.GraphObjList.Add(injectionEvent.ZedgraphItemName)
                Next
            End If
        Next

        ' Axis titles are set only when at least one curve was drawn.
        If drawnCurve Is Nothing = False Then
            _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
            _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel
        End If
    End Sub

    ''' <summary>
    ''' Absolute read-out, formatted with the preference number format.
    ''' </summary>
    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        _coords.Text = String.Format("({0},{1})", xCoord.ToString(_preferences.NumberFormat), yCoord.ToString(_preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Read-out while dragging: the start point, then the distance moved from it.
    ''' </summary>
    Private Sub UpdateCoords(ByVal xBase As Double, ByVal yBase As Double, ByVal relativeX As Double, ByVal relativeY As Double)
        _coords.Text = String.Format("({0},{1}) : ({2},{3})", xBase.ToString(_preferences.NumberFormat), yBase.ToString(_preferences.NumberFormat), relativeX.ToString(_preferences.NumberFormat), relativeY.ToString(_preferences.NumberFormat))
    End Sub

    ''' <summary>
    ''' Resets the axes to fit all data; with keepZoomStack True the current view is pushed and the
    ''' stack saved, then after zooming out the saved stack is restored and its top entry popped
    ''' back onto the pane.
    ''' </summary>
    Private Sub ZoomToExtents(ByVal keepZoomStack As Boolean)
        Dim zoomStack As ZoomStateStack = Nothing
        Dim index As Integer
        If keepZoomStack Then
            _chart.GraphPane.ZoomStack.Push(_chart.GraphPane, ZoomState.StateType.Zoom)
            zoomStack = _chart.GraphPane.ZoomStack.Clone
        End If

        'Zoom to extents
        _chart.ZoomOutAll(_chart.GraphPane)
        _chart.RestoreScale(_chart.GraphPane)
        _chart.Invalidate()

        If keepZoomStack Then
            'Reinsert zoom stack
            _chart.GraphPane.ZoomStack.Clear()
            For index = 0 To zoomStack.Count - 1
                _chart.GraphPane.ZoomStack.Push(zoomStack(index))
            Next
            _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
        End If

        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Replaces the curves of _run with fresh clones of the ticked master curves, which discards
    ''' any earlier cuts, renames and edits, then reduces the data frequency of those clones when
    ''' _reduceFrequency is set.
    ''' </summary>
    Private Sub AddSelectedCurves()
        _run.RemoveAllCurves()

        ' Each box can only be ticked when its curve exists, since Initailize disables the others,
        ' so these lookups find a curve.
        If _channel1CheckBox.Checked Then _run.AddCurve(CType(_originalCurves(_CURVE_NAME_CHANNEL1), Curve).Clone)
        If _channel2CheckBox.Checked Then _run.AddCurve(CType(_originalCurves(_CURVE_NAME_CHANNEL2), Curve).Clone)
        If _ch1_ch2CheckBox.Checked Then _run.AddCurve(CType(_originalCurves(_CURVE_NAME_CHANNEL1_CHANNEL2), Curve).Clone)
        If _ch2_ch1CheckBox.Checked Then _run.AddCurve(CType(_originalCurves(_CURVE_NAME_CHANNEL2_CHANNEL1), Curve).Clone)

        If _reduceFrequency Then
            For Each selectedCurve As Curve In _run.Curves
                selectedCurve.ReduceFrequency(_reductionFactor)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the first injection in list order whose start is later than the curve's first X
    ''' value, on either channel, or Nothing; e.g. a curve starting at 500 with injections starting
    ''' at 100, 600 and 900 gives the one at 600.
    ''' </summary>
    Private Function GetFirstInjection(ByVal targetCurve As Curve) As Injection
        For Each currentInjection As Injection In _injections
            If currentInjection.StartTime > targetCurve.XMin Then
                Return currentInjection
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts from invariant formatting and switches the decimal separators to comma, with no group
    ''' separator, when the sample shows a decimal comma, so "12,5" parses as 12.5 rather than as a
    ''' grouped 125.
    ''' </summary>
    Private Sub SetupDecimalNumberFormat(ByVal inData As String)
        _decimalNumberFormat = CType(NumberFormatInfo.InvariantInfo.Clone(), NumberFormatInfo)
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
        'Returns True if the data uses comma as the decimal separator.
        Dim regEx As String
        ' Matches digits, one or more commas, then digits, E, + or -, e.g. "0,123" or "1,5E-3";
        ' text using points, such as "0.123", has no such run and does not match.
        regEx = "(?<x>\d*,+[\dE+-]+)"
        Return (System.Text.RegularExpressions.Regex.Match(inData, regEx).Success)
    End Function
#End Region

    ''' <summary>
    ''' Keyboard navigation for the in-place editor: Tab and arrow keys end the current edit and
    ''' start editing the neighbouring cell, wrapping between rows; keys not handled are left to the
    ''' text box.
    ''' </summary>
    Private Sub _editingControl_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles _listViewEditTextbox.KeyDown
        Try
            Dim processed As Boolean = True
            ' True when exactly Shift or exactly Control is held; moving to another row then adds
            ' it to the selection instead of replacing it.
            Dim shiftDown As Boolean = (e.Modifiers = Keys.Shift Or e.Modifiers = Keys.Control)

            Dim item As ListViewItem = _curvesListViewEx.LastEditedItem
            Dim subItem As Integer = _curvesListViewEx.LastEditedSubItem
            Dim itemCount As Integer = _curvesListViewEx.Items.Count
            Dim subItemCount As Integer = item.SubItems.Count

            Dim selectionStart As Integer = _listViewEditTextbox.SelectionStart

            Select Case e.KeyCode
                Case Keys.Tab
                    If _curvesListViewEx.EndEditing(True) Then
                        ' Tab moves right in the row and wraps to the name column of the next row;
                        ' at the last cell of the last row nothing follows.
                        If subItem < subItemCount - 1 Then
                            _editedColumn = subItem + 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subItem + 1)
                        Else
                            If item.Index + 1 < itemCount Then
                                If Not shiftDown Then _curvesListViewEx.SelectedItems.Clear()
                                _curvesListViewEx.Items(item.Index + 1).Selected = True
                                _editedColumn = _CURVE_NAME_COLUMN
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index + 1), _CURVE_NAME_COLUMN)
                            End If
                        End If
                    End If

                Case Keys.Right
                    ' Right only leaves the cell when the caret is at the end of the text,
                    ' otherwise it moves the caret as usual.
                    If _listViewEditTextbox.Text.Length > selectionStart Then
                        processed = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            If subItem < subItemCount - 1 Then
                                _editedColumn = subItem + 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subItem + 1)
                            Else
                                If item.Index + 1 < itemCount Then
                                    If Not shiftDown Then _curvesListViewEx.SelectedItems.Clear()
                                    _curvesListViewEx.Items(item.Index + 1).Selected = True
                                    _editedColumn = _CURVE_NAME_COLUMN
                                    _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index + 1), _CURVE_NAME_COLUMN)
                                End If
                            End If
                        End If
                    End If

                Case Keys.Left
                    ' Left only leaves the cell with the caret at the start; it stops at column 1
                    ' because the Included column is not edited, and wraps to the last column of
                    ' the previous row.
                    If selectionStart <> 0 Then
                        processed = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            If subItem > 1 Then
                                _editedColumn = subItem - 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subItem - 1)
                            Else
                                If item.Index > 0 Then
                                    If Not shiftDown Then _curvesListViewEx.SelectedItems.Clear()
                                    _curvesListViewEx.Items(item.Index - 1).Selected = True
                                    _editedColumn = subItemCount - 1
                                    _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index - 1), subItemCount - 1)
                                End If
                            End If
                        End If
                    End If

                Case Keys.Up
                    ' If EndEditing refuses the value or the row is the first, focus returns to
                    ' the list.
                    If _curvesListViewEx.EndEditing(True) AndAlso item.Index > 0 Then
                        If Not shiftDown Then _curvesListViewEx.SelectedItems.Clear()
                        _curvesListViewEx.Items(item.Index - 1).Selected = True
                        _editedColumn = subItem
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index - 1), subItem)
                    Else
                        _curvesListViewEx.Focus()
                    End If

                Case Keys.Down, Keys.Enter
                    ' Enter behaves like Down, committing the value and moving to the same column
                    ' of the next row.
                    If _curvesListViewEx.EndEditing(True) AndAlso item.Index < itemCount - 1 Then
                        If Not shiftDown Then _curvesListViewEx.SelectedItems.Clear()
                        _curvesListViewEx.Items(item.Index + 1).Selected = True
                        _editedColumn = subItem
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index + 1), subItem)
                    Else
                        _curvesListViewEx.Focus()
                    End If

                Case Else
                    processed = False

            End Select

            ' Keys marked as not processed reach the text box, which moves the caret.
            e.Handled = processed
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curvesListViewEx_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _curvesListViewEx.ColumnClick
        Try
            _curvesListViewEx.BeginUpdate()
            'Sorts the listview
            _listViewColumnSorter.SortListView(_curvesListViewEx, e.Column)
            _curvesListViewEx.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _curvesListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _curvesListViewEx.OnSubItemClicked
        Try
            ' Clicks on the Included column do not start editing; that cell only shows the colour
            ' and check box.
            If e.SubItemIndex <> 0 Then
                ' Remembered so the TextChanged handler knows whether to check for a number.
                _editedColumn = e.SubItemIndex
                _curvesListViewEx.StartEditing(_listViewEditTextbox, e.Item, e.SubItemIndex)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _listViewEditTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _listViewEditTextbox.TextChanged
        Try
            ' Only the concentration column gets numeric checking while typing.
            If _editedColumn = _CURVE_LIGAND_CONCENTRATION_COLUMN Then
                CheckNumericInput(_listViewEditTextbox)
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies a finished cell edit to the row's curve; setting e.Cancel rejects the value and
    ''' keeps the editor on the cell.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _curvesListViewEx.OnSubItemEndEditing
        Dim editedCurve As Curve
        Dim concentration As Double

        Try
            ' Unchanged text needs no work.
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then Exit Sub

            editedCurve = CType(e.Item.Tag, Curve)
            Select Case e.SubItemIndex
                Case _CURVE_NAME_COLUMN
                    ' Names must be unique within the run, so a name already used by any curve is
                    ' refused.
                    If _run.ContainsCurveName(e.DisplayText) Then
                        MsgBox("The curve name must be unique.", MsgBoxStyle.Information, "TraceDrawer")
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                    Else
                        editedCurve.Name = e.DisplayText
                    End If

                Case _CURVE_LIGAND_COLUMN
                    editedCurve.Ligand = e.DisplayText

                Case _CURVE_LIGAND_CONCENTRATION_COLUMN
                    If StringToDouble(e.DisplayText, concentration) Then
                        editedCurve.LigandConcentration = concentration
                        ' The shown text is rewritten in the same format PopulateCurvesListView
                        ' uses: "0" stays "0", other numbers are redisplayed in the scientific
                        ' preference format.
                        If concentration = 0 Then
                            e.DisplayText = concentration.ToString
                        Else
                            e.DisplayText = concentration.ToString(_preferences.NumberFormatScientific)
                        End If
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                    End If

                Case _CURVE_TARGET_COLUMN
                    editedCurve.Target = e.DisplayText

                Case Else
                    'Not handled in any way
                    Throw New Exception("Unknown column")
            End Select
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Highlights each row's chart curve as it is selected or deselected.
    ''' </summary>
    Private Sub _curvesListViewEx_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles _curvesListViewEx.ItemSelectionChanged
        Try
            Dim selectedCurve As Curve
            selectedCurve = CType(e.Item.Tag, Curve)
            selectedCurve.ZedGraphHighlighted = e.IsSelected
            _chart.Invalidate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the check changes, so the new state is read from e.NewValue; bulk
    ''' changes and list rebuilding are skipped through the flags.
    ''' </summary>
    Private Sub _curvesListViewEx_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles _curvesListViewEx.ItemCheck
        Try
            If _checkAll OrElse _populatingListView Then Exit Sub
            Dim checkedCurve As Curve
            checkedCurve = CType(_curvesListViewEx.Items(e.Index).Tag, Curve)
            If e.NewValue = CheckState.Checked Then
                checkedCurve.Visible = True
            Else
                checkedCurve.Visible = False
            End If
            ' The highlight is reapplied from whether the row is currently selected.
            checkedCurve.ZedGraphHighlighted = _curvesListViewEx.SelectedIndices.Contains(e.Index)
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the cell under the mouse when the menu opens and offers Fill column only for Ligand,
    ''' concentration and Target; names are excluded because each must be unique, and Included has
    ''' no text to copy.
    ''' </summary>
    Private Sub _curvesChecklistContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curvesChecklistContextMenu.Popup
        Dim item As ListViewItem = Nothing
        Try

            Dim clickPosition As Point
            clickPosition = _curvesListViewEx.CurrentMouseClickPosition
            _fillColumnSubItem = _curvesListViewEx.GetSubItemAt(clickPosition.X, clickPosition.Y, item)

            ' Outside any cell both fill entries are hidden.
            If item Is Nothing OrElse _fillColumnSubItem = -1 Then
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
                Exit Sub
            End If

            _fillColumnText = item.SubItems(_fillColumnSubItem).Text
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

    ''' <summary>
    ''' Writes the captured text into the same column of every row and sends each row through the
    ''' end-editing handler with the captured column index.
    ''' </summary>
    Private Sub _fillColumnMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fillColumnMenuItem.Click
        Dim item As ListViewItem

        Try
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

    ''' <summary>
    ''' Each bulk handler sets _checkAll around its loop so ItemCheck does nothing, sets
    ''' Curve.Visible itself and refreshes the chart once at the end.
    ''' </summary>
    Private Sub _uncheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckAllMenuItem.Click
        Dim item As ListViewItem

        Try
            _curvesListViewEx.BeginUpdate()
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

    ''' <summary>
    ''' Ticks every row and shows every curve.
    ''' </summary>
    Private Sub _checkAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkAllMenuItem.Click
        Dim item As ListViewItem

        Try
            _curvesListViewEx.BeginUpdate()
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

    ''' <summary>
    ''' Acts only on selected rows; other rows keep their state.
    ''' </summary>
    Private Sub _checkSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkSelectedMenuItem.Click
        Dim item As ListViewItem

        Try
            _curvesListViewEx.BeginUpdate()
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

    ''' <summary>
    ''' Acts only on selected rows, hiding their curves.
    ''' </summary>
    Private Sub _uncheckSelectedMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckSelectedMenuItem.Click
        Dim item As ListViewItem

        Try
            _curvesListViewEx.BeginUpdate()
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

    ''' <summary>
    ''' Flips every row, so checked rows become hidden curves and unchecked rows become shown ones.
    ''' </summary>
    Private Sub _invertCheckStateMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _invertCheckStateMenuItem.Click
        Dim item As ListViewItem

        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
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

    ''' <summary>
    ''' A double click steps back one zoom level when the chart is zoomed.
    ''' </summary>
    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.DoubleClick
        Try
            If _chart.GraphPane.IsZoomed Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the built-in menu entries whose text matches the listed captions and appends Zoom to
    ''' extents and the injection toggle; entries are collected first because a menu collection
    ''' cannot be changed while it is being enumerated.
    ''' </summary>
    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraphControl, ByVal chartMenu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, ByVal objState As ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder
        Dim chartMenuItem As ToolStripItem
        Dim removeMenuItems As New ArrayList
        Try
            For Each chartMenuItem In chartMenu.Items
                If Not chartMenuItem Is Nothing Then
                    Select Case chartMenuItem.Text
                        Case "Copy"
                            removeMenuItems.Add(chartMenuItem)

                        Case "Page Setup..."
                            removeMenuItems.Add(chartMenuItem)

                        Case "Print..."
                            removeMenuItems.Add(chartMenuItem)

                        Case "Save Image As..."
                            removeMenuItems.Add(chartMenuItem)

                        Case "Set Scale to Default"
                            removeMenuItems.Add(chartMenuItem)

                        Case "Show Point Values"
                            removeMenuItems.Add(chartMenuItem)

                    End Select
                End If
            Next
            For Each chartMenuItem In removeMenuItems
                chartMenu.Items.Remove(chartMenuItem)
            Next

            _zoomToExtentsMenuItem = New ToolStripMenuItem("Zoom to extents")
            chartMenu.Items.Add(_zoomToExtentsMenuItem)

            chartMenu.Items.Add("-")
            _hideShowCurveEventsMenuItem = New ToolStripMenuItem("Hide/show injections")
            chartMenu.Items.Add(_hideShowCurveEventsMenuItem)
        Catch ex As Exception
            OnException(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A left press stores the start point in chart coordinates and switches the read-out to
    ''' relative; returning False lets ZedGraph carry on with its own handling such as zoom
    ''' dragging.
    ''' </summary>
    Private Function _chart_MouseDownEvent(ByVal sender As ZedGraphControl, ByVal e As MouseEventArgs) As Boolean Handles _chart.MouseDownEvent
        Dim pt As New PointF(e.X, e.Y)
        Dim x, y As Double

        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then
                ' ReverseTransform yields both primary and secondary axis values; only the primary
                ' X and Y go to _startX and _startY.
                sender.GraphPane.ReverseTransform(pt, _startX, x, _startY, y)
                _relativeCoords = True
            End If
        Catch ex As Exception
            OnException(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Updates the read-out on every move: pressed at (100, 50) and now at (130, 45), it shows
    ''' (100,50) : (30,-5) in the preference format.
    ''' </summary>
    Private Function _chart_MouseMoveEvent(ByVal sender As ZedGraphControl, ByVal e As MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
        Dim x, x2, y, y2 As Double
        Dim pt As New PointF(e.X, e.Y)

        Try
            sender.GraphPane.ReverseTransform(pt, x, x2, y, y2)
            If _relativeCoords Then
                UpdateCoords(_startX, _startY, x - _startX, y - _startY)
            Else
                UpdateCoords(x, y)
            End If
            _chart.Refresh()
        Catch ex As Exception
            OnException(ex)
        End Try

        Return False
    End Function

    Private Function _chart_MouseUpEvent(ByVal sender As ZedGraphControl, ByVal e As MouseEventArgs) As Boolean Handles _chart.MouseUpEvent
        Try
            ' Releasing any button returns the read-out to absolute coordinates.
            _relativeCoords = False
        Catch ex As Exception
            OnException(ex)
        End Try

        Return False
    End Function

    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _zoomToExtentsMenuItem.Click
        ' Fits the view without keeping the zoom history.
        ZoomToExtents(False)
    End Sub

    Private Sub _hideShowCurveEventsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _hideShowCurveEventsMenuItem.Click
        Try
            ' Toggles the markers and rebuilds the chart so they appear or vanish.
            _showChartInjections = Not _showChartInjections
            UpdateChart(True)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _runPropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles _runPropertyGrid.PropertyValueChanged
        Try
            ' Passes the property label and value as text to the run; every property value is
            ' handled as a string.
            _run.UpdatePropertyValue(e.ChangedItem.Label, CStr(e.ChangedItem.Value))
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _nameTextbox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nameTextbox.Leave
        Try
            ' The name is applied when leaving the box or pressing Enter; only the chart title
            ' needs updating.
            _run.DisplayName = _nameTextbox.Text
            UpdateChart(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _nameTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _nameTextbox.KeyPress
        ' Enter commits the name straight away.
        If e.KeyChar = Chr(Keys.Enter) Then
            _nameTextbox_Leave(sender, New System.EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Shared by both alignment boxes: clears all X and Y offsets, reapplies those still ticked,
    ''' then refits; the OK handler clears them again before CreateRun translates the curves.
    ''' </summary>
    Private Sub _xZeroCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _xZeroCheckBox.CheckedChanged, _yZeroCheckBox.CheckedChanged
        Try
            _run.ClearAllCurveOffsets(True, True)
            If _xZeroCheckBox.Checked Then
                _run.SetOffsetAllCurvesZeroStartX()
            End If
            If _yZeroCheckBox.Checked Then
                _run.SetOffsetAllCurvesZeroStartY()
            End If
            _chart.Refresh()

            ZoomToExtents(False)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _selectAllButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _selectAllButton.Click
        Try
            ' There is one box per distinct solution, so this ticks every solution at once.
            For Each injectionCheckBox As CheckBox In _checkHash.Values
                injectionCheckBox.Checked = True
            Next
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _unselectAllButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _unselectAllButton.Click
        Try
            ' Clears every solution box.
            For Each injectionCheckBox As CheckBox In _checkHash.Values
                injectionCheckBox.Checked = False
            Next
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the selected curves at injections: rebuilds them from the master curves, splits each at
    ''' the end time plus offset of every matching injection, names the pieces after the injection
    ''' that follows their start, then recolours them and adds all of them to the run.
    ''' </summary>
    Private Sub _reloadButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _reloadButton.Click
        Dim injectionCheckBox As CheckBox
        Dim curveColorRotator As New ColorRotator
        Dim currentCurve As Curve
        Dim currentInjection As Injection
        Dim offset As Double
        Dim curveCut As Curve = Nothing
        Dim failed As Boolean
        Dim faliedString As String = ""
        Dim solutionPrefix As String
        Dim newCurves As New ArrayList
        Dim symbolRotator As New ZedGraph.ColorSymbolRotator

        Try

            ' The offset is in seconds; with 20 and an injection ending at 300 the cut falls at
            ' 320.
            If StringToDouble(_offsetTextBox.Text, offset) Then
                Me.Enabled = False
                Me.Cursor = Cursors.WaitCursor
                _progressForm = New ProgressForm("Processing data")
                _progressForm.ProgressOperation = "Reloading data..."
                _progressForm.Show(Me)

                ' Starting again from the master curves means a second cut discards the first one
                ' instead of cutting the pieces again.
                AddSelectedCurves()

                _progressForm.ProgressOperation = "Cutting curves..."
                ' Every curve and injection pair advances progress once, skipped pairs included,
                ' so it reaches exactly the maximum.
                _progressForm.ProgressMax = _injections.Count * _run.Curves.Count

                For Each currentCurve In _run.Curves
                    For Each currentInjection In _injections
                        ' A curve belongs to channel 1 when its name starts with "Ch1", which
                        ' includes Ch1-Ch2, and to channel 2 likewise; a pair from the other
                        ' channel jumps to the progress step. Names are still the parsed ones
                        ' because AddSelectedCurves just reloaded them.
                        If Not (currentCurve.Name.StartsWith(_CURVE_NAME_CHANNEL1) AndAlso currentInjection.Channel = 1 OrElse _
                            currentCurve.Name.StartsWith(_CURVE_NAME_CHANNEL2) AndAlso currentInjection.Channel = 2) Then
                            GoTo NextCurve
                        End If

                        injectionCheckBox = CType(_checkHash(currentInjection.Solution), CheckBox)
                        ' With After each regeneration ticked, only injections flagged as
                        ' regeneration cut; otherwise only injections whose solution box is
                        ' ticked.
                        If (_afterRegenCheckBox.Checked AndAlso currentInjection.IsRegeneration) OrElse _
                            Not _afterRegenCheckBox.Checked AndAlso Not injectionCheckBox Is Nothing AndAlso injectionCheckBox.Checked Then
                            'Do cut
                            Dim preInjection As Injection
                            ' The prefix comes from the first injection after the start of
                            ' currentCurve as it stands after any earlier split in this loop.
                            preInjection = GetFirstInjection(currentCurve)
                            If preInjection Is Nothing Then
                                solutionPrefix = "Curve"
                            Else
                                solutionPrefix = preInjection.Solution
                            End If
                            ' Split receives the cut time, the out curve and a name made unique
                            ' against the pieces in newCurves; a True result means curveCut holds
                            ' the new piece.
                            If currentCurve.Split(currentInjection.EndTime + offset, curveCut, _
                                    Run.GetUniqueCurveName(solutionPrefix & "_" & currentCurve.Name, newCurves), True) Then
                                If Not preInjection Is Nothing Then
                                    curveCut.Ligand = preInjection.Solution
                                    curveCut.LigandConcentration = preInjection.Concentration
                                End If
                                ' The new piece records the name of the curve it was cut from as
                                ' Target.
                                curveCut.Target = currentCurve.Name
                                newCurves.Add(curveCut)
                            Else
                                ' Failed cuts are collected and reported together after the dialog
                                ' is refreshed.
                                failed = True
                                faliedString = faliedString & vbLf & String.Format("{0} at end time {1}", currentInjection.Solution, currentInjection.EndTime)
                            End If
                        End If
NextCurve:
                        _progressForm.Progress += 1
                    Next

                    ' The remaining curve is named after the first injection following its start;
                    ' without one it gets a "Curve_" name checked against the pieces gathered.
                    currentInjection = GetFirstInjection(currentCurve)
                    If currentInjection Is Nothing Then
                        currentCurve.Name = Run.GetUniqueCurveName("Curve_" & currentCurve.Name, newCurves)
                    Else
                        currentCurve.Name = currentInjection.Solution & "_" & currentCurve.Name
                    End If
                    newCurves.Add(currentCurve)
                Next
                ' Clearing _run before re-adding lets each name be made unique against the curves
                ' added so far.
                _run.Curves.Clear()

                For Each currentCurve In newCurves
                    currentCurve.Name = _run.GetUniqueCurveName(currentCurve.Name)
                    ' Colours and symbols restart from the rotators' first entries on every cut.
                    currentCurve.ZedGraphColor = curveColorRotator.GetNextColor
                    currentCurve.ZedGraphSymbol = symbolRotator.NextSymbol
                    _run.AddCurve(currentCurve)
                Next

                _progressForm.ProgressOperation = "Populating dialog..."
                PopulateCurveData()

                _progressForm.Hide()
                _progressForm.Dispose()

                If failed Then
                    MsgBox("Failed to cut the curve at injection of:" & faliedString, MsgBoxStyle.Information, "TraceDrawer")
                End If
                ' Brings the dialog back to the front after the progress window closes.
                Me.Activate()
            Else
                MsgBox("Invalid offset value.", MsgBoxStyle.Information, "TraceDrawer")
                _offsetTextBox.SelectAll()
                _offsetTextBox.Focus()
            End If
        Catch ex As Exception
            OnException(ex)
        Finally
            ' Runs on every exit, so the dialog is always re-enabled and the wait cursor removed.
            If Not _progressForm Is Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If
            Me.Cursor = Cursors.Default
            Me.Enabled = True
        End Try
    End Sub

    Private Sub _offsetTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _offsetTextBox.TextChanged
        Try
            ' Checks the offset as it is typed.
            CheckNumericInput(_offsetTextBox)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The panel is disabled in regeneration mode because the cut then ignores the solution boxes.
    ''' </summary>
    Private Sub _afterRegenCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _afterRegenCheckBox.CheckedChanged
        If _afterRegenCheckBox.Checked Then
            _injectionPanel.Enabled = False
        Else
            _injectionPanel.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Shared by all four channel boxes: rebuilds _run from the master curves with the new
    ''' selection, discarding any cuts, then refreshes the list and chart.
    ''' </summary>
    Private Sub _channel1CheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _channel1CheckBox.CheckedChanged, _channel2CheckBox.CheckedChanged, _ch1_ch2CheckBox.CheckedChanged, _ch2_ch1CheckBox.CheckedChanged
        Try
            If _initiating Then Exit Sub

            Me.Enabled = False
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

    ''' <summary>
    ''' Rebuilds the curves the same way as a channel change.
    ''' </summary>
    Private Sub _reduceFrequencyCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _reduceFrequencyCheckBox.CheckedChanged
        Try
            If _initiating Then Exit Sub
            Me.Enabled = False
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

    ''' <summary>
    ''' Opens the first help file found next to the executable, PDF before HTML; pdf records which
    ''' kind was tried so the error message matches.
    ''' </summary>
    Private Sub _helpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        Dim filename As String
        Dim pdf As Boolean
        Try
            'Pdf
            filename = IO.Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".pdf")
            If IO.File.Exists(filename) Then
                pdf = True
                OpenDocument(filename)
                Exit Try
            End If

            'Html
            filename = IO.Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".html")
            If IO.File.Exists(filename) Then
                pdf = False
                OpenDocument(filename)
                Exit Try
            End If

            filename = IO.Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".htm")
            If IO.File.Exists(filename) Then
                pdf = False
                OpenDocument(filename)
                Exit Try
            End If

            'No file found
            MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation, "TraceDrawer")

        Catch ex As System.ComponentModel.Win32Exception
            ' Process.Start raises Win32Exception when no program is associated with the file
            ' type.
            If pdf Then
                MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refuses a run already in the workspace or a name already in use; otherwise removes alignment
    ''' offsets, builds the final run and closes the dialog with OK.
    ''' </summary>
    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim prevDisplayName As String = ""

        Try
            If _runCollection.ContainsRun(_run, prevDisplayName) Then 'Check both ID and display name
                MsgBox("The run has already been added." + vbLf + "It can be found by the name """ + prevDisplayName & """", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            End If

            If _runCollection.ContainsRunDisplayName(_nameTextbox.Text) Then
                MsgBox("The name has been used." + vbLf + "Please rename the run.", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            End If

            ' Offsets are cleared so CreateRun translates from the curves' own first points.
            _run.ClearAllCurveOffsets(True, True)
            _run = CreateRun()

            ' Set before DialogResult, which ends the modal loop in ShowDialog.
            _okButtonClicked = True
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            ' Returns focus to the window that opened the dialog.
            Me.Owner.Focus()

        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try
            ' With the flag False, ShowDialog returns Nothing.
            _okButtonClicked = False
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
