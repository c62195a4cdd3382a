Option Explicit On 

Imports System.IO
Imports System.Globalization
Imports System.Windows.Forms
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing.Imaging
Imports System.Text.RegularExpressions
Imports ZedGraph
Imports Stor.Tools

Partial Public Class OpenLTDataForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the file, builds a Run from it and shows this dialog modally. It returns the Run only
    ''' if the user closed the dialog with OK, and returns Nothing if the user cancelled or the file
    ''' held no curves. The extension picks the reader. Other extensions raise a RunException.
    ''' Exceptions from the readers propagate to the caller after the progress window is closed.
    ''' </summary>
    Public Overloads Function showDialog(ByVal parent As Form, ByVal filename As String, ByVal maximized As Boolean) As Run
        Try
            Icon = parent.Icon

            ' The advanced flag is read before Initailize runs, because Initailize uses it to show
            ' or hide the temp curve button.
            _advancedMode = [Global]._preferences.AdvancedLTOpenDialog
            Dim fileExtension As String = Path.GetExtension(filename).ToLower

            ' The progress window stays up while the file is parsed. The parsers update its
            ' operation text and progress bar, so it must exist before they are called.
            _progressForm = New ProgressForm("Opening run: " & filename)
            _progressForm.Show(Me)

            _progressForm.ProgressOperation = "Reading file..."

            Select Case fileExtension
                Case ".rml", ".ltr"
                    _fileType = FileType.LigandTracer

                    _progressForm.ProgressOperation = "Creating data..."

                    ' A .rml or .ltr file is first tried as the newer XML format. Any exception is
                    ' swallowed, so _lt2xml stays Nothing and the older binary reader below is
                    ' used instead.
                    Try
                        _lt2xml = OpenLT2Xml(filename)
                    Catch ex As Exception
                        ' Open old file...
                    End Try

                    ' _fileType is changed to LigandTracer2 only when the XML parse succeeded, so
                    ' Initailize later sets up the LT2 group box rather than the older curve
                    ' controls.
                    If Not _lt2xml Is Nothing Then
                        _fileType = FileType.LigandTracer2
                        _run = ParseLT2Xml(_lt2xml, filename)
                    Else
                        ' _ltData must be set before OpenRun and Initailize run, because
                        ' PopulateCurveSelectionControls reads its peak, background, stop and
                        ' nuclide fields.
                        _ltData = LigandTracerData.Open(filename)
                        _run = OpenRun()
                    End If
                Case ".txt"
                    _fileType = FileType.Tabbed
                    _progressForm.ProgressOperation = "Creating data..."

                    ' OpenData overwrites _fileType once it has sniffed the text, so Tabbed here
                    ' is only the starting value.
                    _run = OpenData(filename)
                Case Else
                    Throw New RunException(RunException.RunExceptionType.FailedToCreateRun, filename)
            End Select

            ' An empty run never reaches the dialog. The progress window is closed first so the
            ' message box is not hidden behind it.
            If _run.Curves.Count < 1 Then
                _progressForm.Hide()
                _progressForm.Dispose()
                MessageBox.Show(parent, "The file """ & filename & """ do not contain any recognizable curves.", "TraceDrawer", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Return Nothing
            End If

            ' Initailize needs _run and _fileType to be final, which is why it runs only after
            ' parsing.
            Initailize()

            _progressForm.Hide()
            _progressForm.Dispose()

            If maximized Then Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
            ' The call blocks until the dialog closes. _okButtonClicked is read afterwards to
            ' decide between the Run and Nothing.
            Me.ShowDialog(parent)

            If _okButtonClicked Then
                Return _run
            Else
                Return Nothing
            End If
        Finally
            ' The Finally block runs on every exit path, so the progress window is also closed
            ' when a parser throws.
            If Not _progressForm Is Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If
        End Try
    End Function

    Private Sub Initailize()
        ' _initiating stays True during all control setup and chart drawing, and is cleared only
        ' as the last step.
        _initiating = True

        _tempCurveButton.Visible = _advancedMode

        ' These three flags are reset each time the dialog is initialised, so no earlier choice
        ' carries into a new file.
        _selectedPositionData = False
        _blockGappedData = False
        _continuosData = False

        Text = "Opening " & _run.FilenameIncludingPath

        ' The combo box lists every value of Run.XAxisUnits, in enum order.
        _xAxisUnitComboBox.DataSource = System.Enum.GetValues(GetType(Run.XAxisUnits))

        ' Each file type decides which unit controls can be edited, and which label defaults are
        ' filled in when the file gave none. Only the two instrument formats keep the
        ' curve-modification controls and the help button.
        Select Case _fileType
            Case OpenLTDataForm.FileType.LigandTracer
                _xAxisUnitComboBox.Enabled = False
                _yAxisUnitTextBox.Enabled = False
                _helpButton.Visible = True
                ' The old-format selection lists are built only when binary data was loaded.
                If Not _ltData Is Nothing Then
                    PopulateCurveSelectionControls(CheckInstrumentTypeFluo(_ltData.myInstrumentId))
                End If

            Case OpenLTDataForm.FileType.LigandTracerExport
                ' An empty X label means the export gave no unit. In that case minutes is assumed
                ' and the user may change it; otherwise the file's unit is locked.
                If _run.XAxisLabel = "" Then
                    _run.XAxisUnit = Run.XAxisUnits.Minutes
                    _xAxisUnitComboBox.Enabled = True
                Else
                    _xAxisUnitComboBox.Enabled = False
                End If

                If _run.YAxisLabel = "" Then
                    _run.YAxisLabel = "Signal (CPS)"
                    _yAxisUnitTextBox.Enabled = True
                Else
                    _yAxisUnitTextBox.Enabled = False
                End If
                HideModificationControls()
                _helpButton.Visible = False
            Case OpenLTDataForm.FileType.Tabbed
                _xAxisUnitComboBox.Enabled = True
                ' Generic tabbed, scrubber and clamp files always get the label "Signal", with the
                ' unit left editable.
                _run.YAxisLabel = "Signal"
                _yAxisUnitTextBox.Enabled = True
                HideModificationControls()
                _helpButton.Visible = False

            Case OpenLTDataForm.FileType.IMAPExport
                _run.XAxisUnit = Run.XAxisUnits.Seconds
                _xAxisUnitComboBox.Enabled = False
                _run.YAxisLabel = "Signal"
                _yAxisUnitTextBox.Enabled = True
                HideModificationControls()
                _helpButton.Visible = False
            Case OpenLTDataForm.FileType.LigandTracer2
                _xAxisUnitComboBox.Enabled = False
                _yAxisUnitTextBox.Enabled = False
                _helpButton.Visible = True

                ' The LT2 group box takes the place of the older curve group box, at the same
                ' position, and the older box is hidden.
                _lt2CurveGroupBox.Location = _curveGroupBox.Location
                _lt2CurveGroupBox.Visible = True
                _curveGroupBox.Visible = False
                _lt2Separator.Visible = True
                _lt2RemoveSelectedMenuItem.Visible = True

                ' The base-curve lists are filled before the averaging and nuclide controls are
                ' set up. The display step then needs the nuclide combo box, which has already
                ' been bound.
                PopulateLT2BaseCurveSubtraction()

                InitiateLT2CurveSelectionControls()
                PopulateLT2CurveDisplay()
            Case Else
                ' Any FileType value not handled above stops initialisation with an exception.
                Throw New Exception("Unknown file type")
        End Select


        ' The properties, the curve list and the chart are built in this order. InitalizeCoords
        ' must add the coordinate label before InitiateChart and UpdateChart draw, and AxisChange
        ' rescales the axes to the new data before the refresh.
        UpdateProperties()
        PopulateCurvesListView()

        InitalizeCoords()
        InitiateChart()
        UpdateChart(True)

        _chart.GraphPane.AxisChange()
        _chart.Refresh()


        _initiating = False
    End Sub

    ''' <summary>
    ''' Fills the active list and the reference combo box from the binary data, and preselects the
    ''' entries that match the stored peak and background strings. Reference indices are "None"=0,
    ''' "Min"=1 and stop i at i+2. Active indices are "Max"=0 and stop i at i+1. For example, with
    ''' four stops per round a stored background "2" selects reference index 4.
    ''' </summary>
    Private Sub PopulateCurveSelectionControls(ByVal fluoInstrument As Boolean)

        _referenceComboBox.Items.Add("None")
        ' "None" is the default. It is replaced only if a later entry equals myBgstr.
        _referenceComboBox.SelectedIndex = 0

        Dim tempIndex As Integer
        tempIndex = _activeListBox.Items.Add("Max")
        If _ltData.myPeakstr.Equals("Max") Then
            _activeListBox.SelectedIndex = tempIndex
        End If

        tempIndex = _referenceComboBox.Items.Add("Min")
        If _ltData.myBgstr.Equals("Min") Then
            _referenceComboBox.SelectedIndex = tempIndex
            ' _selectedRefIndex mirrors the selection, and is set only when a match is found.
            _selectedRefIndex = tempIndex
        End If


        Dim i As Integer
        For i = 0 To _ltData.myStopsPerRound - 1
            tempIndex = _activeListBox.Items.Add(i.ToString)
            If i.ToString.Equals(_ltData.myPeakstr) Then
                _activeListBox.SelectedIndex = tempIndex
            End If

            tempIndex = _referenceComboBox.Items.Add(i.ToString)
            If i.ToString.Equals(_ltData.myBgstr) Then
                _referenceComboBox.SelectedIndex = tempIndex
                _selectedRefIndex = tempIndex
            End If
        Next

        ' The nuclide list starts at index 0. The custom half-life starts at 1.0E+20, the same
        ' value NuclideToHalflife returns for None, so a custom selection without a stored value
        ' gives no decay.
        _halflifeComboBox.DataSource = GetNuclideNames()
        _halflifeComboBox.SelectedIndex = 0
        _customHalflifeTime = 1.0E+20

        Dim j As Integer
        For j = 0 To _halflifeComboBox.Items.Count - 1
            ' Names are compared case-insensitively with the stored nuclide string. If nothing
            ' matches, index 0 stays selected and _selectedNuclideIndex is left unchanged.
            If _ltData.myNuclide.ToLower.Equals(_halflifeComboBox.Items(j).ToString.ToLower) Then
                _halflifeComboBox.SelectedIndex = j
                _selectedNuclideIndex = j
                ' The stored half-life is used only when the stored nuclide is Custom. Named
                ' nuclides take their half-life from NuclideToHalflife.
                If _ltData.myNuclide.ToLower.Equals([Enum].GetName(GetType(Nuclide), Nuclide.Custom).ToString.ToLower) Then
                    _customHalflifeTime = _ltData.myHalflife
                End If
                Exit For
            End If
        Next
    End Sub

    Private Sub InitiateLT2CurveSelectionControls()
        ' The averaging choices are fixed to 1, 3 and 10. PopulateLT2CurveDisplay then selects
        ' whichever of them equals _lt2Averaging.
        _lt2AveragingComboBox.Items.Add(1)
        _lt2AveragingComboBox.Items.Add(3)
        _lt2AveragingComboBox.Items.Add(10)

        ' The combo box lists the nuclides in enum value order, the same order GetNuclideNames
        ' gives everywhere else.
        _lt2NuclideCorrComboBox.DataSource = GetNuclideNames()
    End Sub

    Private Sub PopulateLT2CurveDisplay()
        ' Fluorescence runs show a correction checkbox, moved to the position of the nuclide
        ' label. Radioactive runs show the nuclide combo box instead.
        _lt2AveragingComboBox.SelectedItem = _lt2Averaging

        If _lt2FluoInstrument Then
            _lt2NuclideCorrLabel.Visible = False
            _lt2NuclideCorrComboBox.Visible = False
            _lt2NuclideHalfTimeLabel.Visible = False
            _lt2FluoCorrectonCheckBox.Location = _lt2NuclideCorrLabel.Location
            _lt2FluoCorrectonCheckBox.Visible = True

            _lt2FluoCorrectonCheckBox.Checked = _lt2FluoCorr
        Else
            _lt2NuclideCorrLabel.Visible = True
            _lt2NuclideCorrComboBox.Visible = True
            _lt2FluoCorrectonCheckBox.Visible = False

            ' Index 0 is the fallback. The loop maps each listed name back through GetNuclide and
            ' selects the first one equal to _lt2NuclideCorr.
            _lt2NuclideCorrComboBox.SelectedIndex = 0
            Dim tempIndex As Integer
            For tempIndex = 0 To _lt2NuclideCorrComboBox.Items.Count - 1
                If _lt2NuclideCorr = GetNuclide(_lt2NuclideCorrComboBox.Items(tempIndex).ToString) Then
                    _lt2NuclideCorrComboBox.SelectedIndex = tempIndex
                    _selectedNuclideIndex = tempIndex
                    ' The half-life label is filled and shown only when a matching nuclide was
                    ' found. Otherwise it stays hidden, as set by the caller's earlier state.
                    _lt2NuclideHalfTimeLabel.Text = NuclideDecayCorrectionHalfTimeStringWithUnit()
                    _lt2NuclideHalfTimeLabel.Visible = True
                    Exit For
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Fills the active and reference LT2 lists with the same rows, one per base curve: an id
    ''' column followed by the curve name.
    ''' </summary>
    Private Sub PopulateLT2BaseCurveSubtraction()
        Dim nextId As Integer = 1

        ' BeginUpdate is paired with the EndUpdate calls at the end, so the lists are not redrawn
        ' once for each added row.
        _lt2ActiveListView.BeginUpdate()
        _lt2ActiveListView.Items.Clear()

        _lt2ReferenceListView.BeginUpdate()
        _lt2ReferenceListView.Items.Clear()

        Dim baseCurve As Curve
        Dim curveId As Integer
        For Each baseCurve In _lt2BaseCurves
            ' A curve that has a plate position uses that position id. One that returns -1 gets
            ' the next sequential number starting at 1. For example, curves "A" (position 5), "B"
            ' (none) and "C" (none) get ids 5, 1 and 2.
            curveId = _lt2PosPlateControl.GetPositionId(baseCurve.Name)
            If curveId = -1 Then
                curveId = nextId
                nextId = nextId + 1
            End If
            _lt2ActiveListView.Items.Add(New ListViewItem(New String() {curveId.ToString, baseCurve.Name}))
            _lt2ReferenceListView.Items.Add(New ListViewItem(New String() {curveId.ToString, baseCurve.Name}))
        Next

        ' Sorting happens after all rows are added, and the columns are then fitted to the longest
        ' entry.
        _lt2ActiveListView.Sort()
        _lt2ActiveListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

        _lt2ReferenceListView.Sort()
        _lt2ReferenceListView.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent)

        _lt2ReferenceListView.EndUpdate()
        _lt2ActiveListView.EndUpdate()

    End Sub

    ''' <summary>
    ''' Turns _lt2NuclideHalfLife, in seconds, into a short readable text. The 1.0E+20 value means
    ''' no decay and gives an empty string. Units step up at 100 seconds, 100 minutes, 50 hours and
    ''' 365 days. For example, 150 s gives "2.5 minutes", 7200 s (120 minutes) gives "2.0 hours" and
    ''' 180 hours gives "7.5 days".
    ''' </summary>
    Private Function NuclideDecayCorrectionHalfTimeStringWithUnit() As String
        If _lt2NuclideHalfLife = 1.0E+20 Then
            Return ""
        End If

        Dim timeSpan As TimeSpan
        timeSpan = TimeSpan.FromSeconds(_lt2NuclideHalfLife)

        If timeSpan.TotalDays >= 365 Then
            Return (timeSpan.TotalDays / 365).ToString("0") & " years"
        ElseIf timeSpan.TotalHours >= 50 Then
            Return (timeSpan.TotalHours / 24).ToString("0.0") & " days"
        ElseIf timeSpan.TotalMinutes >= 100 Then
            Return timeSpan.TotalHours.ToString("0.0") & " hours"
        ElseIf timeSpan.TotalSeconds >= 100 Then
            Return timeSpan.TotalMinutes.ToString("0.0") & " minutes"
        Else
            Return timeSpan.TotalSeconds.ToString("0.0") & " seconds"
        End If
    End Function


    ''' <summary>
    ''' Builds the display names by walking the Nuclide values in enum value order. Combo box
    ''' indices filled from this list therefore follow that same order.
    ''' </summary>
    Private Function GetNuclideNames() As String()
        Dim nuclideList As New ArrayList
        Dim currentNuclide As Nuclide
        For Each currentNuclide In GetType(Nuclide).GetEnumValues
            nuclideList.Add(GetNuclideName(currentNuclide))
        Next
        Return CType(nuclideList.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Maps each Nuclide to its display text. None and Custom keep their enum names. An enum value
    ''' not listed here throws, which would also make GetNuclideNames throw.
    ''' </summary>
    Private Function GetNuclideName(ByVal nuclideValue As Nuclide) As String
        Select Case nuclideValue
            Case Nuclide.None, Nuclide.Custom
                Return nuclideValue.ToString
            Case Nuclide.C11
                Return "11C"
            Case Nuclide.C14
                Return "14C"
            Case Nuclide.Cr51
                Return "51Cr"
            Case Nuclide.F18
                Return "18F"
            Case Nuclide.I125
                Return "125I"
            Case Nuclide.In111
                Return "111In"
            Case Nuclide.Lu177
                Return "177Lu"
            Case Nuclide.P32
                Return "32P"
            Case Nuclide.S35
                Return "35S"
            Case Else
                Throw New Exception("Unknown nuclide: " & nuclideValue.ToString)
        End Select
    End Function

    ''' <summary>
    ''' Reverses GetNuclideName, ignoring case, so that a name taken from a combo box or a file maps
    ''' back to a Nuclide. An unknown name throws rather than falling back to None.
    ''' </summary>
    Private Function GetNuclide(ByVal nuclideName As String) As OpenLTDataForm.Nuclide
        Select Case nuclideName.ToLower
            Case "none"
                Return Nuclide.None
            Case "custom"
                Return Nuclide.Custom
            Case "11c"
                Return Nuclide.C11
            Case "14c"
                Return Nuclide.C14
            Case "51cr"
                Return Nuclide.Cr51
            Case "18f"
                Return Nuclide.F18
            Case "125i"
                Return Nuclide.I125
            Case "111in"
                Return Nuclide.In111
            Case "177lu"
                Return Nuclide.Lu177
            Case "32p"
                Return Nuclide.P32
            Case "35s"
                Return Nuclide.S35
            Case Else
                Throw New Exception("Unknown nuclide: " & nuclideName)
        End Select

    End Function

    ''' <summary>
    ''' Returns a half-life in seconds for decay correction. Custom returns _customHalflifeTime,
    ''' which stays 1.0E+20 unless a stored value was loaded. None returns the 1.0E+20 value treated
    ''' elsewhere as no correction.
    ''' </summary>
    Private Function NuclideToHalflife(ByRef nuclideValue As Nuclide) As Double
        Select Case nuclideValue
            Case Nuclide.I125
                Return 5196096.0#
            Case Nuclide.P32
                Return 1235520.0000000002
            Case Nuclide.Cr51
                Return 2393280.0#
            Case Nuclide.F18
                Return 6582.0#
            Case Nuclide.C11
                Return 1222.8
            Case Nuclide.In111
                Return 242783.99999999997
            Case Nuclide.Lu177
                Return 579744.0#
            Case Nuclide.C14
                Return 180701280000.0#
            Case Nuclide.S35
                Return 7560000.0#
            Case Nuclide.Custom
                Return _customHalflifeTime
            Case Nuclide.None
                Return 1.0E+20
            Case Else
                ' An unmatched value warns the user and then falls back to the no-correction value
                ' instead of throwing.
                MsgBox("Cannot interpret selected nuclide.", MsgBoxStyle.Exclamation, "TraceDrawer")
                Return 1.0E+20
        End Select
    End Function

    ''' <summary>
    ''' Rescales a half-life in seconds through minutes, hours, days and years, and returns the
    ''' value (one decimal) and the unit as a pair. Each step applies only when the value is
    ''' strictly above the next unit. For example, 7200 s gives 120 minutes, then 2 hours, which is
    ''' not above 24, so the result is {"2.0","hours"}. Exactly 60 s stays {"60.0","s"}.
    ''' </summary>
    Private Function NuclideHalflifeToString(ByVal halflifeInSeconds As Double) As String()
        Dim unit As String = "s"
        Dim value As Double = halflifeInSeconds

        If value / 60 > 1 Then
            value = value / 60
            unit = "minutes"
            If value / 60 > 1 Then
                value = value / 60
                unit = "hours"
                If value / 24 > 1 Then
                    value = value / 24
                    unit = "days"
                    If value / 365 > 1 Then
                        value = value / 365
                        unit = "years"
                    End If
                End If
            End If
        End If
        Return New String() {value.ToString("0.0"), unit}
    End Function

    Private Sub HideModificationControls()
        _curveGroupBox.Visible = False
        ' The chart group box is widened by the curve box width plus the gap between that box's
        ' right edge and the chart box's left edge, and then moved to the curve box position, so
        ' its right edge stays where it was. For example, with the curve box at Left 10 and Width
        ' 200 and the chart at Left 220, the chart width grows by 210.
        _chartGroupBox.Width += _curveGroupBox.Width + _chartGroupBox.Left - (_curveGroupBox.Left + _curveGroupBox.Width)
        _chartGroupBox.Location = _curveGroupBox.Location

        _reloadLabel.Visible = False
        _tempCurveButton.Visible = False

        _continousCheckBox.Visible = False
        _blockGapCheckBox.Visible = False
    End Sub

    Private Sub InitializeCurvesListView()
        ' Clear removes both the items and the columns. The five columns are added in the same
        ' order as the sub-items that PopulateCurvesListView creates.
        _curvesListViewEx.Clear()
        _curvesListViewEx.Columns.Add(_CURVE_INCLUDED, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_NAME, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND_CONCENTRATION, -2, HorizontalAlignment.Right)
        _curvesListViewEx.Columns.Add(_CURVE_TARGET, -2, HorizontalAlignment.Left)
    End Sub

    ''' <summary>
    ''' The coordinate label object is created only once and reused. It is added to the pane's
    ''' object list on every call, at x 0, y 1 in axis scale coordinates and anchored bottom-left.
    ''' </summary>
    Private Sub InitalizeCoords()
        If _coords Is Nothing Then
            _coords = New TextObj()
            _coords.Tag = "Coord"
            _coords.Text = String.Format("({0},{1})", "0", "0")
            _coords.FontSpec.Border.IsVisible = False
            _coords.FontSpec.Fill.IsVisible = False
            _coords.ZOrder = ZOrder.A_InFront
            _coords.Location = New ZedGraph.Location(0, 1, CoordType.AxisXYScale)
            _coords.Location.AlignH = AlignH.Left
            _coords.Location.AlignV = AlignV.Bottom
        End If
        _chart.GraphPane.GraphObjList.Add(_coords)
    End Sub

    ''' <summary>
    ''' Any comma at all counts as a decimal comma, so a comma anywhere in the sampled text switches
    ''' the whole file to comma decimals.
    ''' </summary>
    Private Function ContainsDecimalComma(ByVal inData As String) As Boolean
        Return inData.Contains(",")
    End Function

    Private Sub SetupDecimalNumberFormat(ByVal doubleValues As String)
        ' The invariant format, with a point decimal separator, is the default. It is cloned so
        ' that SetDecimalCommaNumberFormat can change it without touching the shared invariant
        ' instance.
        _decimalNumberFormat = NumberFormatInfo.InvariantInfo.Clone

        ' Check for decimal comma values
        If Me.ContainsDecimalComma(doubleValues) Then
            Me.SetDecimalCommaNumberFormat()
        End If

    End Sub

    ''' <summary>
    ''' The group separators are cleared so that a comma is read only as a decimal separator. For
    ''' example, "12,5" parses as 12.5, not 125.
    ''' </summary>
    Private Sub SetDecimalCommaNumberFormat()
        _decimalNumberFormat.CurrencyDecimalSeparator = ","
        _decimalNumberFormat.CurrencyGroupSeparator = ""
        _decimalNumberFormat.NumberDecimalSeparator = ","
        _decimalNumberFormat.NumberGroupSeparator = ""
        _decimalNumberFormat.PercentDecimalSeparator = ","
        _decimalNumberFormat.PercentGroupSeparator = ""
    End Sub

    Private Sub PopulateCurvesListView()
        Dim tempArray As String() = New String(4) {}
        Dim tempListViewColumnHeader As ColumnHeader = New ColumnHeader()
        ' _populatingListView is True while the items are rebuilt, and is cleared after EndUpdate.
        _populatingListView = True

        _curvesListViewEx.BeginUpdate()

        InitializeCurvesListView()

        Dim defaultBackgroundColor As System.Drawing.Color = _curvesListViewEx.BackColor
        Dim curve As Curve
        For Each curve In _run.Curves
            Dim curveItem As ListViewItem = New ListViewItem("", 0)
            ' Sub-item styles must be independent, or the curve color set on the first cell would
            ' be overridden by the item style. That first cell acts as a color swatch.
            curveItem.UseItemStyleForSubItems = False
            curveItem.Checked = curve.Visible
            curveItem.SubItems(0).BackColor = curve.ZedGraphColor
            curveItem.SubItems.Add(curve.Name)
            curveItem.SubItems.Add(curve.Ligand)
            ' Zero is shown as it is. Other concentrations use the preference format with "E00"
            ' added. For example, a format "0.00" applied to 1.5E-9 gives "1.50E-09".
            If curve.LigandConcentration = 0 Then
                curveItem.SubItems.Add(curve.LigandConcentration.ToString)
            Else
                curveItem.SubItems.Add(curve.LigandConcentration.ToString([Global]._preferences.NumberFormat & "E00"))
            End If
            curveItem.SubItems.Add(curve.Target)
            ' The Tag keeps the Curve, linking each row back to its curve in _run.
            curveItem.Tag = curve
            _curvesListViewEx.Items.Add(curveItem)

        Next

        ' A spare empty column is added while all widths are set to -2 (auto-size to the header),
        ' so the last real column is sized like the others instead of filling the remaining space.
        ' The spare column is then removed.
        tempListViewColumnHeader.Text = ""
        _curvesListViewEx.Columns.Add(tempListViewColumnHeader)

        Dim columnHeader As ColumnHeader
        For Each columnHeader In _curvesListViewEx.Columns
            columnHeader.Width = -2
        Next

        _curvesListViewEx.Columns.Remove(tempListViewColumnHeader)
        _curvesListViewEx.EndUpdate()
        _populatingListView = False

    End Sub

    ''' <summary>
    ''' Reads the whole text file, then picks a parser by testing the content in a fixed order: IMAP
    ''' markers, LigandTracer export, scrubber version line, clamp, and finally the generic tabbed
    ''' layout. The first match wins, so the stricter formats are tested before the generic
    ''' fallback.
    ''' </summary>
    Private Function OpenData(ByVal filename As String) As Run
        Dim tempText As String
        Dim tempRun As Run
        Dim tempStreamReader As StreamReader = Nothing

        Try
            tempStreamReader = New StreamReader(filename)
            tempText = tempStreamReader.ReadToEnd

            _progressForm.ProgressOperation = "Creating data..."

            If IsFileIMAPExport(tempText) Then
                _fileType = OpenLTDataForm.FileType.IMAPExport
                tempRun = ParseIMAPExportFile(filename, tempText)
            ElseIf IsFileLTExport(filename, tempText) Then
                _fileType = OpenLTDataForm.FileType.LigandTracerExport
                tempRun = ParseLTExportFile(filename, tempText)
            ElseIf IsScrubberFile(tempText) Then
                _fileType = OpenLTDataForm.FileType.Tabbed
                tempRun = ParseScrubberFile(filename, tempText)

                ' The scrubber, clamp and generic readers always set seconds as the X unit, while
                ' Initailize leaves the unit editable for Tabbed files.
                tempRun.XAxisUnit = Run.XAxisUnits.Seconds
            ElseIf IsClampFile(tempText) Then
                _fileType = OpenLTDataForm.FileType.Tabbed
                tempRun = ParseCLAMPFile(filename, tempText)

                tempRun.XAxisUnit = Run.XAxisUnits.Seconds
            Else
                _fileType = OpenLTDataForm.FileType.Tabbed
                tempRun = ParseGenericTabbedFile(filename, tempText)

                tempRun.XAxisUnit = Run.XAxisUnits.Seconds
            End If

            ' The full path is stored as the mandatory Filename property of every run this method
            ' returns.
            tempRun.UpdatePropertyValue(tempRun.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), tempRun.FilenameIncludingPath)
            Return tempRun

        Finally
            ' The reader is closed even when a parser throws.
            If Not tempStreamReader Is Nothing Then
                tempStreamReader.Close()
            End If
        End Try

    End Function

    '------------------------------------------------------------------------------------------------------------
    'Read generic files from Excel with tabs in between the columns
    '------------------------------------------------------------------------------------------------------------
    Private Function ParseGenericTabbedFile(ByVal filename As String, ByVal fileContent As String) As Run
        Dim tempCurve As Curve
        Dim curveHash As New Hashtable()
        Dim i As Integer

        Dim columnCurveCount As Integer
        Dim curvePointTime, curvePointValue As Double

        ' Line endings are normalised to LF before splitting, so CRLF, CR and LF files all give
        ' the same rows.
        Dim tempRun As Run = New Run(filename, True, [Global]._preferences.ChartFontInfoClone, [Global]._preferences.ChartAxisInfoClone)
        fileContent = fileContent.Replace(ControlChars.CrLf, ControlChars.Lf)
        fileContent = fileContent.Replace(ControlChars.Cr, ControlChars.Lf)
        Dim fileContentArray() As String = fileContent.Trim.Split(ControlChars.Lf)

        Dim i_first_data_row As Integer = -1

        ' Finds the first row holding a number. Only that row decides between comma and point
        ' decimals. A file with no numeric row returns an empty run.
        For i = 0 To fileContentArray.Length - 1
            Dim oneRow As String = fileContentArray(i)
            If RowContainsNumericValue(oneRow) Then
                i_first_data_row = i
                Exit For
            End If
        Next
        If i_first_data_row < 0 Then
            Return tempRun
        End If

        SetupDecimalNumberFormat(fileContentArray(i_first_data_row))

        ' columnCurveCount is the index of the last row, not a count of curves, and it is used
        ' both as the loop bound and as the progress maximum.
        columnCurveCount = fileContentArray.Length - 1
        _progressForm.ProgressMax = columnCurveCount

        For i = 0 To columnCurveCount
            _progressForm.Progress = i
            ' Numeric rows add one point to every curve of the current block. The time comes from
            ' the curve's key column and the value from the column after it, and a pair is skipped
            ' if either cell is not a number. Numeric rows before the first header meet an empty
            ' table and are dropped.
            If RowContainsNumericValue(fileContentArray(i)) Then
                For Each curveIndex As Integer In curveHash.Keys
                    If GetColumnValue(fileContentArray(i), curveIndex, curvePointTime) Then
                        If GetColumnValue(fileContentArray(i), curveIndex + 1, curvePointValue) Then
                            tempCurve = CType(curveHash(curveIndex), Curve)
                            tempCurve.AppendDataPoint(curvePointTime, curvePointValue)
                        End If
                    End If
                Next curveIndex
            Else
                ' A non-numeric row ends the current block. Its curves are added to the run before
                ' the row is read as the next header, which replaces the column-to-curve table.
                AddCurvesToRun(tempRun, curveHash)
                curveHash = ParseTabbedHeaderRow(fileContentArray(i), tempRun.ID)
            End If
        Next i

        ' The last block has no header after it, so its curves are added here.
        AddCurvesToRun(tempRun, curveHash)

        Return tempRun
    End Function

    '------------------------------------------------------------------------------------------------------------
    'Read Scrubber files from Excel with tabs in between the rows
    '------------------------------------------------------------------------------------------------------------
    Private Function IsScrubberFile(ByVal fileContent As String) As Boolean
        ' An empty file is rejected before the regex runs.
        If fileContent.Length = 0 Then
            Return False
        End If

        ' Vers 1.3 Data
        If Regex.Match(fileContent, "Vers \d*[.,]\d* Data").Success Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads the scrubber layout. The first row is skipped. The header rows come next: "conc1"
    ''' creates one curve per column with its concentration, "conc" stores the concentration labels,
    ''' and "start" and "stop" add injection events to the matching curve. A row starting with
    ''' "time" switches to data rows, which hold (time, value) pairs per curve. Curves that got no
    ''' points are dropped.
    ''' </summary>
    Private Function ParseScrubberFile(ByVal filename As String, ByVal fileContent As String) As Run
        Dim scrubberCurveColumns(1) As String

        Dim curveList As New List(Of Curve)
        Dim liganConcentration As Curve
        Dim injectionEvent, injectionStopEvent As CurveEvent

        Dim fileContentArray() As String
        Dim rowCount As Integer

        Dim numRows, numColumns As Integer
        Dim hasFoundTimeRow As Boolean = False

        ' Verion 1.3

        Dim row As String
        Dim columns() As String

        Dim scrubberRun As Run = New Run(filename, True, [Global]._preferences.ChartFontInfoClone, [Global]._preferences.ChartAxisInfoClone)
        fileContent = fileContent.Replace(ControlChars.CrLf, ControlChars.Lf)
        fileContent = fileContent.Replace(ControlChars.Cr, ControlChars.Lf)
        fileContentArray = fileContent.Trim.Split(ControlChars.Lf)

        ' Unlike the generic reader, the decimal style is judged from the whole file text.
        SetupDecimalNumberFormat(fileContent)

        rowCount = fileContentArray.Length - 1

        ' Skip first row, that states the version
        _progressForm.ProgressMax = rowCount
        For numRows = 1 To fileContentArray.Length - 1
            row = fileContentArray(numRows).TrimEnd()
            ' The "time" header row itself is not parsed. The loop index is advanced so that the
            ' following row is read as the first data row.
            If row.ToLower.StartsWith("time") Then
                hasFoundTimeRow = True
                If numRows >= fileContentArray.Length - 1 Then Exit For
                numRows += 1
                row = fileContentArray(numRows)
            End If

            columns = row.Split(ControlChars.Tab)

            If hasFoundTimeRow Then
                ' Read data rows
                For numColumns = 0 To columns.Length - 1 Step 2
                    If Not columns(numColumns) = "" Then
                        curveList(CType(numColumns / 2, Integer)).AppendDataPoint(Double.Parse(columns(numColumns), NumberStyles.Any, _decimalNumberFormat), Double.Parse(columns(numColumns + 1), NumberStyles.Any, _decimalNumberFormat))
                    End If
                Next
            Else
                ' Read header rows
                If columns(0).ToLower.StartsWith("conc1") Then
                    ' The conc1 row resizes the label array to one slot per curve column, and
                    ' copies the row's values after the first cell as the labels used by the
                    ' injection start events.
                    ReDim scrubberCurveColumns(columns.Length - 2)
                    Array.ConstrainedCopy(columns, 1, scrubberCurveColumns, 0, columns.Length - 1)
                    For numColumns = 1 To columns.Length - 1
                        ' Curves are named Curve1, Curve2 and so on by column position. An empty
                        ' concentration cell leaves the curve's concentration unset.
                        liganConcentration = New Curve("Curve" & numColumns.ToString, "", scrubberRun.ID)
                        If Not columns(numColumns).Equals("") Then
                            liganConcentration.LigandConcentration = Double.Parse(columns(numColumns), NumberStyles.Any, _decimalNumberFormat)
                        End If
                        curveList.Add(liganConcentration)
                    Next
                ElseIf columns(0).ToLower.StartsWith("conc") Then
                    Array.ConstrainedCopy(columns, 1, scrubberCurveColumns, 0, columns.Length - 1)

                ElseIf columns(0).ToLower.StartsWith("start") Then
                    For numColumns = 1 To columns.Length - 1
                        liganConcentration = curveList(numColumns - 1)
                        ' The start event text includes the stored concentration label of the same
                        ' column. Start and stop events take their times from the row's cells, one
                        ' per curve, in column order.
                        injectionEvent = New CurveEvent("Injection start, conc=" & scrubberCurveColumns(numColumns - 1), Double.Parse(columns(numColumns), NumberStyles.Any, _decimalNumberFormat), liganConcentration)
                        liganConcentration.AddCurveEvent(injectionEvent, True)
                    Next

                ElseIf columns(0).ToLower.StartsWith("stop") Then
                    For numColumns = 1 To columns.Length - 1
                        liganConcentration = curveList(numColumns - 1)
                        injectionStopEvent = New CurveEvent("Injection stop", Double.Parse(columns(numColumns), NumberStyles.Any, _decimalNumberFormat), liganConcentration)
                        liganConcentration.AddCurveEvent(injectionStopEvent, True)
                    Next
                End If
            End If

        Next

        ' Only curves that received data points are added to the run.
        For Each liganConcentration In curveList
            If liganConcentration.NumberOfPoints > 0 Then
                scrubberRun.AddCurve(liganConcentration)
            End If
        Next

        Return scrubberRun
    End Function

    Private Function IsFileIMAPExport(ByVal fileContent As String) As Boolean
        ' A file counts as an IMAP export only when its trimmed text both starts with the start
        ' marker and ends with the end marker.
        If fileContent.Trim.StartsWith(_IMAP_FILE_START) AndAlso fileContent.Trim.EndsWith(_IMAP_FILE_END) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
