' Opens an encrypted, tab-separated curve export and shows its curves in a modal dialog with a
' chart and an editable list. The user reviews and edits the curves there, and the dialog returns
' one or more new runs built from the checked curves. showDialog drives the flow: OpenData
' decrypts the file with the AES key and IV fields, then the parse chain builds the run header and
' one Curve per "Curve\tN" section. Initailize then fills the property panel, the list view and
' the ZedGraph chart. Each list item carries its Curve in Tag, so list edits, check marks and the
' cursor-based cut and correct buttons all act on the Curve objects the chart draws.
' _decimalNumberFormat must be set up from the file before any number is parsed, and flag fields
' such as _initiating, _checkAll, _populatingListView and _cursorsSetByCode mute event handlers
' while the code itself changes controls.
Imports System.IO
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports ZedGraph

''' <summary>
''' Modal dialog form: construct it, then call showDialog(parent, filename, maximized) rather than
''' the inherited ShowDialog, because only that function loads the data and returns the resulting
''' runs.
''' </summary>
Public Class OpenLFCDataForm
    Inherits System.Windows.Forms.Form

    'Constants used in the curve listview
    Private Const _CURVE_INCLUDED As String = "Include"
    Private Const _CURVE_NAME As String = "Curve name"
    Private Const _CURVE_LIGAND As String = "Ligand"
    Private Const _CURVE_LIGAND_CONCENTRATION As String = "Ligand conc.(M)"
    Private Const _CURVE_TARGET As String = "Target"
    ''' <summary>
    ''' These column indexes must match the order in which InitializeCurvesListView adds columns and
    ''' PopulateCurvesListView adds subitems, because the end-edit handler and the fill menu choose
    ''' which Curve property to change by index.
    ''' </summary>
    Private Const _CURVE_INCLUDED_COLUMN As Integer = 0
    Private Const _CURVE_NAME_COLUMN As Integer = 1
    Private Const _CURVE_LIGAND_COLUMN As Integer = 2
    Private Const _CURVE_LIGAND_CONCENTRATION_COLUMN As Integer = 3
    Private Const _CURVE_TARGET_COLUMN As Integer = 4
    'Constants used in the chart
    Private Const _HELP_FILE_NAME As String = "Open_LFC"
    ''' <summary>
    ''' Tag given to the draggable vertical cursor line so it can be told apart from other objects
    ''' in the chart's GraphObjList.
    ''' </summary>
    Public Const CHART_CURSOR As String = "Cursor"

    'The number format of the current import file
    Private _decimalNumberFormat As System.Globalization.NumberFormatInfo
    'Keys used to decrypt the saved files. 
    Private _cryptoKey(15) As Byte
    ''' <summary>
    ''' Both arrays hold 16 bytes (indexes 0 to 15) and are handed to RijndaelManaged in OpenData as
    ''' key and IV; 16 bytes is a 128-bit key and matches the 128-bit block size the IV must have.
    ''' </summary>
    Private _cryptoIV(15) As Byte

#Region " Member variables "
    'The data run to be opened
    Private _run As Run
    'A list of runs created by the user. If Run by target is not checked this list will contain only one run
    Private _runList As ArrayList
    ''' <summary>
    ''' True while the constructor and Initailize run, so _xAxisUnitComboBox_SelectedIndexChanged
    ''' ignores the changes caused by setting the combo's DataSource and SelectedItem.
    ''' </summary>
    Private _initiating As Boolean
    'Set to true if the user clicks OK, used to prevent closing in case of exceptions
    Private _okButtonClicked As Boolean = False
    Private _updatingChart As Boolean
    ''' <summary>
    ''' Raised by the bulk check and uncheck menu handlers so _curvesListViewEx_ItemCheck skips
    ''' every item; those handlers set Curve.Visible themselves.
    ''' </summary>
    Private _checkAll As Boolean
    ''' <summary>
    ''' Mutes ItemCheck while PopulateCurvesListView sets Checked from curve.Visible, so loading the
    ''' list does not write the values back to the curves.
    ''' </summary>
    Private _populatingListView As Boolean
    ''' <summary>
    ''' _fillColumnText and _fillColumnSubItem record the cell under the mouse when the list's
    ''' context menu opens; _fillColumnMenuItem_Click later copies that text down the whole column.
    ''' </summary>
    Private _fillColumnText As String
    Private _fillColumnSubItem As Integer
    ''' <summary>
    ''' Subitem index of the cell now being edited. It is set before every StartEditing call so the
    ''' shared edit textbox knows when to enforce numeric input.
    ''' </summary>
    Private _editedColumn As Integer
    Private _listViewColumnSorter As New ListViewColumnSorter
    Private _progressForm As ProgressForm
#End Region

    'Puiblic sub New for designer to see
    Sub New()
        MyBase.New()
        ' The flag covers InitializeComponent so values set by the designer do not trigger the
        ' handlers that write to _run.
        _initiating = True
        'Required by the Windows Form Designer
        InitializeComponent()
        'Add any initialization after theInitializeComponent() call
        _initiating = False
    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Handles clause of _zoomToExtentsMenuItem_Click binds to whichever
    ''' new item the context menu builder last assigned here.
    ''' </summary>
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' Text overlay on the chart showing the mouse position, either absolute or, while the left
    ''' button is held, as anchor plus offset.
    ''' </summary>
    Private _coords As TextObj
    ''' <summary>
    ''' True between a left mouse down and the next mouse up; during that time _startX and _startY
    ''' hold the anchor in scale units.
    ''' </summary>
    Private _relativeCoords As Boolean
    Private _startX As Double
    Private _startY As Double

    ''' <summary>
    ''' The one vertical cursor line. It is created once and reused after a reload; its X is the
    ''' time used by the cut and correct buttons through the time textbox.
    ''' </summary>
    Private _cursor1 As LineObj
    ''' <summary>
    ''' True while code writes the cursor's X into the time textbox, so _timeTextBox_TextChanged
    ''' does not move the cursor back.
    ''' </summary>
    Private _cursorsSetByCode As Boolean
    'Flag to indicate if we are dragging the cursor
    Private _isDragCursor As Boolean = False
    'Reference to the cursor object that is selected here
    Private _dragCursor As LineObj

    'Function called from mainform to show dialog
    Public Function showDialog(ByVal parent As Form, ByVal filename As String, ByVal maximized As Boolean) As ArrayList
        Try
            Me.Icon = parent.Icon

            _cryptoKey(2) = 0 ' key byte placeholder
            _cryptoIV(3) = 0 ' IV byte placeholder
            _cryptoKey(15) = 0 ' key byte placeholder
            _cryptoIV(15) = 0 ' IV byte placeholder

            ' The progress form must exist before OpenData runs, because the parsing code writes
            ' to its ProgressOperation, ProgressMax and Progress properties.
            _progressForm = New ProgressForm("Opening run: " & filename)
            _progressForm.Show(Me)
            _progressForm.ProgressOperation = "Creating data..."

            _run = OpenData(filename)
            If _run.Curves.Count < 1 Then
                _progressForm.Hide()
                _progressForm.Dispose()
                MessageBox.Show(parent, "The file """ & filename & """ do not contain any recognizable curves.", "TraceDrawer", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                Return New ArrayList
            End If
            Initailize()
            _progressForm.Hide()
            _progressForm.Dispose()
            If maximized Then
                Me.WindowState = FormWindowState.Maximized
            End If
            ' Blocks until the OK or Cancel handler sets DialogResult; only the OK path sets
            ' _okButtonClicked, so closing the window by other means returns an empty list.
            MyBase.ShowDialog(parent)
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

    'Initializes the properties panel and the chart
    Private Sub Initailize()
        _initiating = True
        Me.Text = "Opening " & _run.FilenameIncludingPath
        _runList = New ArrayList
        ' The combo lists every Run.XAxisUnits value. The user can change the unit only when the
        ' file had no X label; otherwise the unit taken from the label is kept and the combo is
        ' locked. The Y label works the same way, defaulting to "Signal (a.u.)".
        _xAxisUnitComboBox.DataSource = [Enum].GetValues(GetType(Run.XAxisUnits))
        If _run.XAxisLabel = "" Then
            _run.XAxisUnit = Run.XAxisUnits.Minutes
            _xAxisUnitComboBox.Enabled = True
        Else
            _xAxisUnitComboBox.Enabled = False
        End If
        If _run.YAxisLabel = "" Then
            _run.YAxisLabel = "Signal (a.u.)"
            _yAxisUnitTextBox.Enabled = True
        Else
            _yAxisUnitTextBox.Enabled = False
        End If
        UpdateProperties()
        PopulateCurvesListView()
        InitalizeCoords()
        InitiateChart()
        UpdateChart(True)
        'create the initial scaling
        _chart.GraphPane.AxisChange()
        ' This must follow AxisChange, because the cursor is placed at the midpoint of the axis
        ' range that AxisChange has just computed from the curves. For example, an X scale of 0 to
        ' 60 puts the cursor at 30.
        InitializeCursors(True)
        _chart.Invalidate()
        _initiating = False
    End Sub

    'Initializes cursors
    Private Sub InitializeCursors(ByVal resetCursor As Boolean)
        'Set cursorposition to midpoint of x-axis
        Dim cur1pos As Double = (_chart.GraphPane.XAxis.Scale.Max + _
            _chart.GraphPane.XAxis.Scale.Min) / 2
        'create the cursor if it doesn't exist
        If Me._cursor1 Is Nothing Then
            ' Y is given as a chart fraction from 0 to 1 and X in scale units
            ' (XScaleYChartFraction), so the line always spans the full plot height and dragging
            ' changes only Location.X.
            Me._cursor1 = New LineObj(Color.Black, cur1pos, 0, cur1pos, 1)
            Me._cursor1.Tag = CHART_CURSOR
            Me._cursor1.Line.Width = 2
            Me._cursor1.Location.CoordinateFrame = CoordType.XScaleYChartFraction
            Me._cursor1.IsVisible = True
        End If
        ' With resetCursor False an existing cursor keeps its X. The line is added to GraphObjList
        ' on every call, so code that initializes again first removes it, as the reload handler
        ' does.
        If resetCursor Then
            Me._cursor1.Location.X = cur1pos
        End If

        'Add cursor to GraphObj collection
        _chart.GraphPane.GraphObjList.Add(Me._cursor1)
        Me.UpdateCursorFeedbackControl()
    End Sub

    ' Update cursor value feedback controls
    Private Sub UpdateCursorFeedbackControl()
        'set flag so that events won't try to update on text change
        Me._cursorsSetByCode = True
        ' Writes the cursor X using the preference NumberFormat. The surrounding _cursorsSetByCode
        ' flag stops the resulting TextChanged event from moving the cursor again.
        If Me._timeTextBox IsNot Nothing Then
            Me._timeTextBox.Text = _cursor1.Location.X.ToString(_preferences.NumberFormat)
            Me._timeTextBox.ForeColor = Control.DefaultForeColor
            Me._timeTextBox.Refresh()
        End If
        Me._cursorsSetByCode = False
    End Sub

    ' Add columns to listview
    Private Sub InitializeCurvesListView()
        ' Clear removes both items and columns. A width of -2 sizes each column to its header, and
        ' PopulateCurvesListView resizes them after the rows are in.
        Me._curvesListViewEx.Clear()
        Me._curvesListViewEx.Columns.Add(_CURVE_INCLUDED, -2, HorizontalAlignment.Left)
        Me._curvesListViewEx.Columns.Add(_CURVE_NAME, -2, HorizontalAlignment.Left)
        Me._curvesListViewEx.Columns.Add(_CURVE_LIGAND, -2, HorizontalAlignment.Left)
        Me._curvesListViewEx.Columns.Add(_CURVE_LIGAND_CONCENTRATION, -2, HorizontalAlignment.Right)
        Me._curvesListViewEx.Columns.Add(_CURVE_TARGET, -2, HorizontalAlignment.Left)
    End Sub

    Private Sub InitalizeCoords()
        'Create coordinate feedback control
        If Me._coords Is Nothing Then
            ' Created only once; later calls just add it to the pane again. Its location (0,1) is
            ' in axis scale units and anchored at the text's left-bottom corner. ZOrder A_InFront
            ' draws it over the curves.
            Me._coords = New TextObj
            Me._coords.Tag = "Coord"
            Me._coords.Text = String.Format("({0},{1})", "0", "0")
            Me._coords.FontSpec.Border.IsVisible = False
            Me._coords.FontSpec.Fill.IsVisible = False
            Me._coords.ZOrder = ZOrder.A_InFront
            Me._coords.Location = New Location(0, 1, CoordType.AxisXYScale)
            Me._coords.Location.AlignH = AlignH.Left
            Me._coords.Location.AlignV = AlignV.Bottom
        End If
        'Add coordinate feedback to GraphObj collection
        _chart.GraphPane.GraphObjList.Add(Me._coords)
    End Sub

    ''' <summary>
    ''' True when the text holds a digit run containing a comma. For example, "12,5\t3,1" matches on
    ''' "12,5", while "12.5\t3.1" does not match.
    ''' </summary>
    Private Function ContainsDecimalComma(ByVal inData As String) As Boolean
        Return Regex.Match(inData, "(?<x>\d*,+[\dE+-]+)").Success
    End Function

    Private Sub SetupDecimalNumberFormat(ByVal inData As String)
        ' InvariantInfo is read-only, so it is cloned to get an instance whose separators can be
        ' changed. The result is stored in _decimalNumberFormat and used by every number parse in
        ' this class.
        _decimalNumberFormat = DirectCast(Globalization.NumberFormatInfo.InvariantInfo.Clone, Globalization.NumberFormatInfo)
        If ContainsDecimalComma(inData) Then
            SetDecimalCommaNumberFormat()
        End If
    End Sub

    Private Sub SetDecimalCommaNumberFormat()
        ' Making the decimal separator a comma while the invariant group separator is also a comma
        ' would make "1,5" ambiguous. Group separators are therefore emptied, and "1,5" parses as
        ' 1.5.
        _decimalNumberFormat.CurrencyDecimalSeparator = ","
        _decimalNumberFormat.CurrencyGroupSeparator = ""
        _decimalNumberFormat.NumberDecimalSeparator = ","
        _decimalNumberFormat.NumberGroupSeparator = ""
        _decimalNumberFormat.PercentDecimalSeparator = ","
        _decimalNumberFormat.PercentGroupSeparator = ""
    End Sub

    'Updates the listview with the current curves
    Private Sub PopulateCurvesListView()
        Dim curve As Curve
        Dim customSortColumn As ColumnHeader
        Dim rowColor As System.Drawing.Color
        Dim listViewItem As ListViewItem
        Dim items(4) As String

        'Add a dummy column with no text
        customSortColumn = New ColumnHeader
        ' _populatingListView stays True for the whole rebuild so that setting Checked below never
        ' reaches the ItemCheck handler. BeginUpdate and EndUpdate keep the list from repainting
        ' for each row.
        _populatingListView = True
        _curvesListViewEx.BeginUpdate()
        InitializeCurvesListView()
        rowColor = _curvesListViewEx.BackColor
        'Add the curves to the listview
        For Each curve In _run.Curves
            ' Column 0 shows no text; its background is the curve's chart color, and
            ' UseItemStyleForSubItems must be False for that subitem color to be drawn. The check
            ' box mirrors curve.Visible, and Tag holds the Curve for every later handler.
            listViewItem = New ListViewItem("", 0)
            listViewItem.UseItemStyleForSubItems = False
            listViewItem.Checked = curve.Visible
            listViewItem.SubItems(_CURVE_INCLUDED_COLUMN).BackColor = curve.ZedGraphColor
            listViewItem.SubItems.Add(curve.Name)
            listViewItem.SubItems.Add(curve.Ligand)
            ' A zero concentration is shown as "0"; any other value is shown in scientific form.
            ' For example, with a "0.00" preference format the suffix "E00" turns 1.5E-06 into
            ' "1.50E-06". The end-edit handler uses the same rule.
            If curve.LigandConcentration = 0 Then
                listViewItem.SubItems.Add(curve.LigandConcentration.ToString)
            Else
                listViewItem.SubItems.Add(curve.LigandConcentration.ToString(_preferences.NumberFormat & "E00"))
            End If
            listViewItem.SubItems.Add(curve.Target)
            listViewItem.Tag = curve
            _curvesListViewEx.Items.Add(listViewItem)
        Next
        ' A blank column is added while every width is set to -2, then removed again. On the last
        ' column -2 fills the remaining width, so the temporary column takes that role and
        ' "Target" is sized like the others.
        customSortColumn.Text = ""
        _curvesListViewEx.Columns.Add(customSortColumn)
        For Each col As ColumnHeader In _curvesListViewEx.Columns
            col.Width = -2
        Next
        _curvesListViewEx.Columns.Remove(customSortColumn)
        _curvesListViewEx.EndUpdate()
        _populatingListView = False
    End Sub

    'Function to try to open file independent of how it was saved (encrypted or not)
    Private Function OpenData(ByVal filename As String) As Run
        ' Every file is read through the AES decryptor, using RijndaelManaged's defaults (CBC
        ' mode, PKCS7 padding). Input that does not decrypt with this key fails with a
        ' CryptographicException, and the handler below turns it into an empty Run. I/O errors
        ' such as a missing file are not caught here and reach the caller of showDialog.
        Dim aesAlg As New RijndaelManaged()
        Dim dataString As String
        Try
            aesAlg.Key = _cryptoKey
            aesAlg.IV = _cryptoIV

            Using fileStream As System.IO.FileStream = New System.IO.FileStream(filename, FileMode.Open, FileAccess.Read)
                Using csDecrypt As New CryptoStream(fileStream, aesAlg.CreateDecryptor(), CryptoStreamMode.Read)
                    Using swDecrypt As StreamReader = New StreamReader(csDecrypt)
                        dataString = swDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
            _progressForm.ProgressOperation = "Creating data..."
            ' The whole decrypted text is parsed in memory. Afterwards the mandatory Filename
            ' property is set to the full path, which the reload button later uses to open the
            ' file again.
            Dim run As Run = ParseTDExportToolFile(filename, dataString)
            run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), run.FilenameIncludingPath)
            Return run
        Catch Exception As CryptographicException
            'unable to decrypt - must probably is not an OpenLFC file...
            Return New Run
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Curves with no points are dropped. Each remaining curve's name is passed through
    ''' run.GetUniqueCurveName before AddCurve, so its name is adjusted against the names already in
    ''' the run.
    ''' </summary>
    Private Sub AddCurvesToRun(ByVal run As Run, ByVal curves As Hashtable)
        Dim curve As Curve
        Dim curveName As String

        For Each curve In curves.Values()
            If curve.NumberOfPoints > 0 Then
                'make sure no curve with the same name exists
                curveName = curve.Name
                curve.Name = run.GetUniqueCurveName(curveName)
                run.AddCurve(curve)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Splits one tab-separated line and parses the field at index with the file's separators. It
    ''' returns False both for a line with too few fields, e.g. index 2 on "1\t2", and for a field
    ''' that is not a number. A failed parse leaves value at 0, while a short line leaves value
    ''' unchanged.
    ''' </summary>
    Private Function GetColumnValue(ByVal data As String, ByVal index As Integer, ByRef value As Double) As Boolean
        Dim ipValues() As String = data.Split(New Char() {ControlChars.Tab})

        If index > ipValues.Length - 1 Then
            Return False
        Else
            Return Double.TryParse(ipValues(index), Globalization.NumberStyles.Float, _decimalNumberFormat, value)
        End If
    End Function

    ' Export Tool
    Private Function ParseTDExportToolFile(ByVal path As String, ByVal fileContent As String) As Run
        ' The header must be parsed first, because CreateLTDxportToolRun also sets up
        ' _decimalNumberFormat, which every curve value parse depends on.
        Dim run As New Run

        run = CreateLTDxportToolRun(path, fileContent)
        run.AddCurves(CreateTDExportToolCurves(fileContent, run.ID))

        Return run
    End Function

    ' Export Tool
    Private Function CreateTDExportToolCurves(ByVal fileContent As String, ByVal runId As String) As ArrayList

        Dim curves As New ArrayList
        Dim curve As Curve
        Dim curveData As String
        Dim colorrotator As New ColorRotator
        Dim index As Integer
        Dim symbolRotator As New ColorSymbolRotator

        ' Each curve section starts at a "Curve\t<number>" marker and runs to the next marker or
        ' to the end of the text. A file with no marker yields an empty list.
        Dim curvePoints As MatchCollection = Regex.Matches(fileContent, "Curve\t\d+")
        If curvePoints.Count = 0 Then
            Return New ArrayList
        End If

        ' The loop covers sections 0 to n-2, each ending at the next marker, and the section after
        ' the last marker is taken after the loop, where index has become n-1. Example with 3
        ' markers: curveCount is 1, the loop takes 0→1 and 1→2, then index 2 takes marker 2 to the
        ' end. With a single marker curveCount is clamped to 0, the one pass takes everything from
        ' that marker on, and the block after the loop is skipped.
        Dim curveCount As Integer = curvePoints.Count - 2
        If curveCount < 0 Then
            curveCount = 0
        End If

        _progressForm.ProgressMax = curveCount

        For index = 0 To curveCount
            _progressForm.Progress = index
            If curvePoints.Count > 1 Then
                curveData = fileContent.Substring(curvePoints(index).Index, curvePoints(index + 1).Index - curvePoints(index).Index)
            Else
                curveData = fileContent.Substring(curvePoints(index).Index)
            End If
            curve = CreateTDExportToolCurve(curveData, runId)
            ' Sections that are not plain curves come back as Nothing and take no color or symbol,
            ' so the rotators advance only for curves that are kept.
            If curve IsNot Nothing Then
                curve.ZedGraphColor = colorrotator.GetNextColor
                curve.ZedGraphSymbol = symbolRotator.NextSymbol
                curves.Add(curve)
            End If
        Next

        If curvePoints.Count > 1 Then
            curveData = fileContent.Substring(curvePoints(index).Index)
            curve = CreateTDExportToolCurve(curveData, runId)
            If curve IsNot Nothing Then
                curve.ZedGraphColor = colorrotator.GetNextColor
                curve.ZedGraphSymbol = symbolRotator.NextSymbol
                curves.Add(curve)
            End If
        End If

        Return curves

    End Function

    ' Export tool
    Private Function CreateTDExportToolCurve(ByVal curveSection As String, ByVal runId As String) As Curve
        Dim curve As Curve
        Dim name As String = Nothing
        Dim match As Match
        Dim curvePoints As MatchCollection
        Dim xValue, yValue As Double
        Dim [protected] As Boolean
        ' The default "curve" means a section with no "Curve type" line is still kept.
        Dim curveType As String = "curve"
        Dim addCurveStartEvent As Boolean = True

        ' Get curve name
        match = Regex.Match(curveSection, "(?<=Curve name\t).*")
        ' Each field is found by a lookbehind on its "<label>\t" prefix. Because . does not match
        ' a newline, the value is the rest of that line, and Trim removes a trailing carriage
        ' return.
        If match.Success Then
            name = match.Value.Trim
        End If
        'get protected flag i.e. the system has added it, not the user
        match = Regex.Match(curveSection, "(?<=Curve protected\t).*")
        ' Boolean.Parse accepts only "True" or "False" text in any case and throws on anything
        ' else.
        If match.Success Then
            [protected] = Boolean.Parse(match.Value.Trim)
        End If
        ' Get Curve type
        match = Regex.Match(curveSection, "(?<=Curve type\t).*")
        If match.Success Then
            curveType = match.Value.Trim
        End If
        ' Names ending in "LevelIndicator" are forced to "scatter". Only the type "curve", in any
        ' case, creates a Curve, so those sections and all other types return Nothing and are left
        ' out of the run.
        If name.EndsWith("LevelIndicator") Then
            curveType = "scatter"
        End If
        'Only curves of type "curve" are supported
        If curveType.ToUpper.Equals("CURVE") Then
            curve = New Curve(runId)
            curve.Name = name
        Else
            Return Nothing
        End If

        ' Get Ligand name
        match = Regex.Match(curveSection, "(?<=Curve ligand\t).*")
        If match.Success Then
            curve.Ligand = match.Value.Trim
        End If

        ' Get Ligand concentration
        match = Regex.Match(curveSection, "(?<=Curve concentration \(M\)\t).*")
        ' An empty concentration means 0. Otherwise the value is parsed with NumberStyles.Any and
        ' the file's separators, so "1,5E-06" in a decimal-comma file reads as 1.5E-06.
        If match.Success Then
            Dim lig As String = match.Value.Trim
            If lig.Length = 0 Then
                curve.LigandConcentration = 0
            Else
                curve.LigandConcentration = Double.Parse(lig, Globalization.NumberStyles.Any, _decimalNumberFormat)
            End If
        End If

        ' Get target
        match = Regex.Match(curveSection, "(?<=Curve target\t).*")
        If match.Success Then
            curve.Target = match.Value.Trim
        End If

        'Get Description
        match = Regex.Match(curveSection, "(?<=Curve description\t).*")
        If match.Success Then
            curve.Description = match.Value.Trim
        End If

        ' Get events (levels)
        curvePoints = Regex.Matches(curveSection, "(?<=Curve event\t).*")
        ' Each event line holds the x position, a tab, then the label. For example, "Curve
        ' event\t12,5\tInjection" gives CurveEvent("Injection", 12.5) in a decimal-comma file. Any
        ' explicit event turns off the automatic "Start" event added below.
        For Each match In curvePoints
            Dim ev() As String = match.Value.Split(New Char() {ControlChars.Tab})
            curve.AddCurveEvent(New CurveEvent(ev(1), Double.Parse(ev(0), Globalization.NumberStyles.Float, _decimalNumberFormat), curve), True)
            addCurveStartEvent = False
        Next

        ' Get data points
        curvePoints = Regex.Matches(curveSection, "(?<x>[,.\dE+-]+)\t(?<y>[,.\dE+-]+)")
        ' Every pair of numeric-looking tokens separated by a single tab becomes a point, in text
        ' order; tokens may hold digits, "." or ",", E, + and -. When the section has no event
        ' lines, the x of the first point is recorded as a "Start" event.
        For Each pair As Match In curvePoints
            xValue = Double.Parse(pair.Groups("x").Value, Globalization.NumberStyles.Float, _decimalNumberFormat)
            yValue = Double.Parse(pair.Groups("y").Value, Globalization.NumberStyles.Float, _decimalNumberFormat)
            curve.AppendDataPoint(xValue, yValue)
            If addCurveStartEvent Then
                curve.AddCurveEvent(New CurveEvent("Start", xValue, curve))
                addCurveStartEvent = False
            End If
        Next

        Return curve
    End Function

    ' Export Tool
    Private Function CreateLTDxportToolRun(ByVal path As String, ByVal fileContent As String) As Run
        Dim match As Match
        Dim data As String
        Dim startIndex As Integer
        Dim endIndex As Integer
        Dim startfluo As Boolean
        Dim curvePoints As MatchCollection

        Dim run As Run = Nothing

        curvePoints = Regex.Matches(fileContent, "Curve\t\d+")

        ' Only the first curve's data rows are sampled to choose between a decimal point and a
        ' decimal comma: from just after its "X\tY\n" header (4 characters) up to the second curve
        ' marker, or to the end when there is one marker. That choice then applies to the whole
        ' file.
        startIndex = fileContent.IndexOf("X" & ControlChars.Tab & "Y")
        startIndex += ("X" & ControlChars.Tab & "Y" & ControlChars.Lf).Length

        If curvePoints.Count > 1 Then
            endIndex = curvePoints(1).Index
            data = fileContent.Substring(startIndex, endIndex - startIndex)
        Else
            data = fileContent.Substring(startIndex)
        End If

        SetupDecimalNumberFormat(data)

        ' The run is created with clones of the preference chart font and axis settings.
        run = New Run(path, True, _preferences.ChartFontInfoClone, _preferences.ChartAxisInfoClone)

        'Get the source file name
        match = Regex.Match(fileContent, "(?<=Result filename\t).*")
        ' Header fields use the same line-lookbehind pattern as the curve fields. Each one is
        ' optional; when it is absent, the Run keeps its default.
        If match.Success Then
            run.AddProperty(New CustomProperty("Source file", match.Value.Trim, True))
        End If

        'Get Run name
        match = Regex.Match(fileContent, "(?<=Plot name\t).*")
        If match.Success Then
            run.DisplayName = match.Value.Trim
        End If
        'Get X-axis label
        match = Regex.Match(fileContent, "(?<=Plot xlabel\t).*")
        ' The unit comes from the first marker found in the order "(h)", "(min)", "(s)", "(days)",
        ' and is Other when none is found. startfluo is always True here, so each test just checks
        ' whether the label contains the marker. Example: "Time (min)" gives Minutes.
        If match.Success Then
            run.XAxisLabel = match.Value.Trim
            startfluo = True
            If startfluo = (Not (match.Value.IndexOf("(h)") = -1)) Then
                run.XAxisUnit = Run.XAxisUnits.Hours
            Else
                If startfluo = (Not (match.Value.IndexOf("(min)") = -1)) Then
                    run.XAxisUnit = Run.XAxisUnits.Minutes
                Else
                    If startfluo = (Not (match.Value.IndexOf("(s)") = -1)) Then
                        run.XAxisUnit = Run.XAxisUnits.Seconds
                    Else
                        If startfluo = (Not (match.Value.IndexOf("(days)") = -1)) Then
                            run.XAxisUnit = Run.XAxisUnits.Days
                        Else
                            run.XAxisUnit = Run.XAxisUnits.Other
                        End If
                    End If
                End If
            End If
        End If


        'Get X-axis label  
        match = Regex.Match(fileContent, "(TimeFromStart).*")
        ' A "TimeFromStart" text anywhere in the file overrides the label and unit taken from
        ' "Plot xlabel", using the same unit rules. The label becomes the text from TimeFromStart
        ' to the end of its line.
        If match.Success Then
            run.XAxisLabel = match.Value.Trim
            startfluo = True
            If startfluo = (Not (match.Value.IndexOf("(h)") = -1)) Then
                run.XAxisUnit = Run.XAxisUnits.Hours
            Else
                If startfluo = (Not (match.Value.IndexOf("(min)") = -1)) Then
                    run.XAxisUnit = Run.XAxisUnits.Minutes
                Else
                    If startfluo = (Not (match.Value.IndexOf("(s)") = -1)) Then
                        run.XAxisUnit = Run.XAxisUnits.Seconds
                    Else
                        If startfluo = (Not (match.Value.IndexOf("(days)") = -1)) Then
                            run.XAxisUnit = Run.XAxisUnits.Days
                        Else
                            run.XAxisUnit = Run.XAxisUnits.Other
                        End If
                    End If
                End If
            End If
        End If

        'Get Y-axis label
        match = Regex.Match(fileContent, "(?<=Plot ylabel\t).*")
        ' The Y label is wrapped, so "Plot ylabel\tRU" becomes "Signal (RU)".
        If match.Success Then
            run.YAxisLabel = String.Format("Signal ({0})", match.Value.Trim)
        End If

        'Get custom properties
        curvePoints = Regex.Matches(fileContent, "(?<=Property\t).*")
        ' Each "Property\t<name>\t<value>" line is added or updated as a run property; a line
        ' without the second field makes ev(1) throw IndexOutOfRangeException. "Analysis date"
        ' (any case) is rewritten as short date plus short time when DateTime.TryParse accepts it
        ' under the current culture. "Analysis temp" is parsed with the file's separators and
        ' rewritten with the preference NumberFormat.
        For Each match In curvePoints
            Dim ev() As String = match.Value.Split(New Char() {ControlChars.Tab})

            If ev(0).ToLower.Equals("Analysis date".ToLower) Then
                Dim tempDate As DateTime
                If DateTime.TryParse(ev(1).Trim, tempDate) Then
                    run.UpdateOrAddPropertyValue(ev(0), tempDate.ToShortDateString & " " & tempDate.ToShortTimeString, True)
                Else
                    run.UpdateOrAddPropertyValue(ev(0), ev(1).Trim, True)
                End If
            ElseIf ev(0).ToLower.Equals("Analysis temp".ToLower) Then
                run.UpdateOrAddPropertyValue(ev(0), Double.Parse(ev(1), Globalization.NumberStyles.Any, _decimalNumberFormat).ToString(_preferences.NumberFormat), True)
            Else
                run.UpdateOrAddPropertyValue(ev(0), ev(1), True)
            End If
        Next

        Return run
    End Function

    'Initiates the chart
    Private Sub InitiateChart()
        ' A grace of 0.01 adds a 1% margin beyond the data range at both ends of each axis. Fonts
        ' keep their size when the pane is resized.
        _chart.GraphPane.Title.Text = _run.Filename
        _chart.GraphPane.IsFontsScaled = False
        _chart.GraphPane.Legend.IsVisible = False
        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.XAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.XAxis.Scale.MaxGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MaxGrace = 0.01
    End Sub

    ''' <summary>
    ''' True when the id contains four non-digit characters followed by "04" anywhere, as in
    ''' "ABCD04".
    ''' </summary>
    Private Function CheckInstrumentTypeFluo(ByVal id As String) As Boolean
        Dim regularExpression As New Regex("\D{4}04")
        Return regularExpression.IsMatch(id)
    End Function

    ' Creates a list of new runs based on curve target names
    Private Function CreateRunList() As ArrayList
        Dim curve As Curve
        Dim targetCurves As List(Of Curve)
        Dim listViewItem As ListViewItem
        Dim newRun As Run
        Dim runList As New ArrayList
        ' Checked curves are grouped by Target; unchecked ones are left out, and an empty
        ' selection gives an empty list. Example: checked targets A, B, A give two runs, "<name> -
        ' A" with two curves and "<name> - B" with one.
        Dim curveDictionary As New Dictionary(Of String, List(Of Curve))

        'Group all selected curves by target 
        For Each listViewItem In _curvesListViewEx.CheckedItems
            curve = DirectCast(listViewItem.Tag, Curve)
            If curveDictionary.ContainsKey(curve.Target) Then
                targetCurves = curveDictionary.Item(curve.Target)
            Else
                targetCurves = New List(Of Curve)
                curveDictionary.Add(curve.Target, targetCurves)
            End If
            targetCurves.Add(curve)
        Next
        'Create a new run for each group
        For Each targetCurves In curveDictionary.Values
            ' Each group's run is a clone of the opened run with ID "<id>_<target>". Its curves
            ' are cleared and replaced by the group's curves, and AllowCurveAdd is then turned
            ' off.
            newRun = _run.Clone(_run.ID & "_" & targetCurves(0).Target)
            newRun.DisplayName = _nameTextbox.Text & " - " & targetCurves(0).Target
            newRun.Description = _descriptionTextBox.Text
            newRun.RemoveAllCurves()
            runList.Add(newRun)
            For Each curve In targetCurves
                If curve Is Nothing Then
                    Throw New Exception("Create Run - Curve not found: " & curve.Name)
                End If
                ' The selection state used in this dialog's chart is cleared so it does not carry
                ' over into the returned run.
                curve.ZedGraphSelected = False
                newRun.AddCurve(curve)
            Next
            newRun.AllowCurveAdd = False
        Next
        Return runList
    End Function

    ' Create a new run containing the selected curves
    Private Function CreateRun() As Run
        Dim curve As Curve
        Dim newCurves As New ArrayList
        Dim listViewItem As ListViewItem
        ' Works like one group of CreateRunList, but keeps the original ID and takes every checked
        ' curve whatever its target.
        Dim newRun As Run = DirectCast(_run.Clone, Run)
        newRun.DisplayName = _nameTextbox.Text
        newRun.Description = _descriptionTextBox.Text

        For Each listViewItem In _curvesListViewEx.CheckedItems
            curve = DirectCast(listViewItem.Tag, Curve)
            If curve Is Nothing Then
                Throw New Exception("Create Run - Curve not found: " & curve.Name)
            End If
            curve.ZedGraphSelected = False
            newCurves.Add(curve)
        Next

        newRun.RemoveAllCurves()
        newRun.AddCurves(newCurves)
        newRun.AllowCurveAdd = False
        Return newRun
    End Function

    ' The properties panel is updated with curve values
    Private Sub UpdateProperties()
        ' nameSuffix is empty, so the name box shows DisplayName without its extension; for
        ' example, "Plot 1.txt" becomes "Plot 1".
        Dim nameSuffix As String = ""
        'Change the name to correspond with the selected curves
        _nameTextbox.Text = System.IO.Path.GetFileNameWithoutExtension(_run.DisplayName) & nameSuffix
        _descriptionTextBox.Text = _run.Description
        _yAxisUnitTextBox.Text = _run.YAxisLabel
        _xAxisUnitComboBox.SelectedItem = _run.XAxisUnit
        _runPropertyGrid.SelectedObject = _run.GetPropertyCollection(False)
        _runPropertyGrid.Refresh()
    End Sub

    'Updates the chart
    Private Sub UpdateChart(ByVal redrawCurves As Boolean)

        ' Only the titles are refreshed unless redrawCurves is True. Edits to the axis unit, Y
        ' label and name pass False; the initial load passes True.
        _chart.GraphPane.Title.Text = _run.DisplayName

        'Add X-axis label
        _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel

        'Add Y-axis label
        _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel

        If redrawCurves Then
            DrawCurves()
        End If

        _chart.Refresh()
    End Sub
    'Adds the curves to the chart
    Private Sub DrawCurves()
        Dim curve As Curve = Nothing
        Dim item As ListViewItem

        ' The CurveList is rebuilt from every list item, checked or not, in the list's current
        ' order. The axis titles are set only when there is at least one item.
        _chart.GraphPane.CurveList.Clear()
        For Each item In _curvesListViewEx.Items
            curve = DirectCast(item.Tag, Curve)
            _chart.GraphPane.CurveList.Add(curve.ZedGraphCurve)
        Next
        'Add X-axis label
        If curve IsNot Nothing Then
            _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
            'Add Y-axis label
            _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel
        End If

    End Sub

    ''' <summary>
    ''' Absolute readout; for example, with a "0.00" preference format it shows "(12.50,3.10)".
    ''' </summary>
    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        _coords.Text = String.Format("({0},{1})", xCoord.ToString(_preferences.NumberFormat), yCoord.ToString(_preferences.NumberFormat))
    End Sub
    ''' <summary>
    ''' Relative readout used while the left button is held: the mouse-down anchor, then the offset
    ''' from it. For example, an anchor at (10,5) and the mouse at (12,7) give "(10,5) : (2,2)"
    ''' before formatting.
    ''' </summary>
    Private Sub UpdateCoords(ByVal xBase As Double, ByVal yBase As Double, _
                                ByVal relativeX As Double, ByVal relativeY As Double)
        _coords.Text = String.Format("({0},{1}) : ({2},{3})", xBase.ToString(_preferences.NumberFormat), yBase.ToString(_preferences.NumberFormat), relativeX.ToString(_preferences.NumberFormat), relativeY.ToString(_preferences.NumberFormat))
    End Sub


    ''' <summary>
    ''' Only the context menu calls this, and it passes False, which drops the zoom history and
    ''' returns both axes to the automatic full range. With True, the current view is pushed first
    ''' and the saved stack is put back afterwards.
    ''' </summary>
    Private Sub ZoomToExtents(ByVal keepZoomStack As Boolean)
        Dim index As Integer
        Dim zoomStateStack As ZoomStateStack = Nothing

        If keepZoomStack Then
            ' Add to the zoom state stack so that context menu "zoom prev" is
            ' available
            _chart.GraphPane.ZoomStack.Push(_chart.GraphPane, ZoomState.StateType.Zoom)

            ' Save the current zoom stack, so folowing call to RestoreScale()
            ' wont wipe it out.
            zoomStateStack = _chart.GraphPane.ZoomStack.Clone()
        End If

        ' Zoom to original extents
        _chart.ZoomOutAll(_chart.GraphPane)
        _chart.RestoreScale(_chart.GraphPane)
        _chart.Invalidate()
        ' Flush the zoom state stack, which now owns scale ranges that were
        ' invalid, as saved from before _chart.restoreScale()
        _chart.GraphPane.ZoomStack.Clear()

        If keepZoomStack Then
            ' Restore the zoom state stack with our previously saved one,
            ' adding in the before and after original extents to facilitate
            ' zooming back to original extents via prev/next context menu items
            For index = 0 To zoomStateStack.Count - 1
                _chart.GraphPane.ZoomStack.Push(zoomStateStack(index))
            Next
            _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
        End If
        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Disabling the whole form with a wait cursor blocks input during long work; enabling it again
    ''' gives focus back to the form.
    ''' </summary>
    Private Sub EnableGUI(ByVal enable As Boolean)
        If enable Then
            Me.Cursor = Cursors.Default
            Me.Enabled = True
            Me.Focus()
        Else
            Me.Cursor = Cursors.WaitCursor
            Me.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Moves the in-place editor between cells like a grid. Tab and Right step to the next column,
    ''' wrapping to column 1 of the next row; Left steps back, wrapping to the last column of the
    ''' previous row; Up, Down and Return keep the column and change the row. Column 0 is never
    ''' edited.
    ''' </summary>
    Private Sub _editingControl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _listViewEditTextbox.KeyDown
        Dim selectedItem As ListViewItem
        Dim columnIndex As Integer
        Dim selectionStart As Integer
        Dim handled As Boolean = True 'set true if the event is handled here
        Dim itemCount As Integer
        Dim curveCount As Integer

        Try
            Dim selectMultiple As Boolean = _
                ((e.Modifiers = Keys.Shift) Or (e.Modifiers = Keys.Control))

            ' These identify the cell whose editor is open. curveCount is that row's subitem
            ' count, 5, so the last editable column index is 4.
            selectedItem = _curvesListViewEx.LastEditedItem
            columnIndex = _curvesListViewEx.LastEditedSubItem
            itemCount = _curvesListViewEx.Items.Count
            curveCount = selectedItem.SubItems.Count
            selectionStart = _listViewEditTextbox.SelectionStart
            Select Case e.KeyCode
                Case Keys.Tab
                    ' The editor moves only when EndEditing(True) returns True; otherwise it stays
                    ' on the current cell.
                    If _curvesListViewEx.EndEditing(True) Then
                        'editing is ok, continue
                        If columnIndex < curveCount - 1 Then
                            'select the next column/subitem
                            _editedColumn = columnIndex + 1
                            _curvesListViewEx.StartEditing(Me._listViewEditTextbox, selectedItem, columnIndex + 1)
                        Else
                            If selectedItem.Index + 1 < itemCount Then
                                'select subitem 1 subitem in the next row
                                If Not selectMultiple Then
                                    ' Without Shift or Control the previous row selection is
                                    ' cleared, so only the newly edited row stays selected; with
                                    ' either modifier the selection grows.
                                    _curvesListViewEx.SelectedItems.Clear()
                                End If
                                _curvesListViewEx.Items(selectedItem.Index + 1).Selected = True
                                _editedColumn = 1
                                _curvesListViewEx.StartEditing(Me._listViewEditTextbox, _
                                    _curvesListViewEx.Items(selectedItem.Index + 1), 1)
                            End If
                        End If
                    End If
                Case Keys.Down, Keys.Return
                    'editing is ok, continue
                    If _curvesListViewEx.EndEditing(True) AndAlso selectedItem.Index < itemCount - 1 Then
                        If Not selectMultiple Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If
                        _curvesListViewEx.Items(selectedItem.Index + 1).Selected = True
                        _editedColumn = columnIndex
                        _curvesListViewEx.StartEditing(Me._listViewEditTextbox, _
                            _curvesListViewEx.Items(selectedItem.Index + 1), columnIndex)
                    Else
                        ' On the last row, or when EndEditing returns False, focus goes back to
                        ' the list.
                        _curvesListViewEx.Focus()
                    End If

                Case Keys.Up
                    'editing is ok, continue
                    If _curvesListViewEx.EndEditing(True) AndAlso selectedItem.Index > 0 Then
                        If Not selectMultiple Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If
                        _curvesListViewEx.Items(selectedItem.Index - 1).Selected = True
                        _editedColumn = columnIndex
                        _curvesListViewEx.StartEditing(Me._listViewEditTextbox, _
                            _curvesListViewEx.Items(selectedItem.Index - 1), columnIndex)
                    Else
                        _curvesListViewEx.Focus()
                    End If

                Case Keys.Right
                    If _listViewEditTextbox.Text.Length > selectionStart Then
                        handled = False
                    ElseIf _curvesListViewEx.EndEditing(True) Then
                        'editing is ok, continue
                        If columnIndex < curveCount - 1 Then
                            'select the next column/subitem
                            _editedColumn = columnIndex + 1
                            _curvesListViewEx.StartEditing(Me._listViewEditTextbox, selectedItem, columnIndex + 1)
                        Else
                            If selectedItem.Index + 1 < itemCount Then
                                'select subitem 1 subitem in the next row
                                If Not selectMultiple Then
                                    _curvesListViewEx.SelectedItems.Clear()
                                End If
                                _curvesListViewEx.Items(selectedItem.Index + 1).Selected = True
                                _editedColumn = 1
                                _curvesListViewEx.StartEditing(Me._listViewEditTextbox, _
                                    _curvesListViewEx.Items(selectedItem.Index + 1), 1)
                            End If
                        End If
                    End If
                Case Keys.Left
                    If selectionStart <> 0 Then
                        handled = False
                    ElseIf _curvesListViewEx.EndEditing(True) Then
                        'editing is ok, continue
                        If columnIndex > 1 Then
                            'select the previous column/subitem
                            _editedColumn = columnIndex - 1
                            _curvesListViewEx.StartEditing(Me._listViewEditTextbox, selectedItem, columnIndex - 1)
                        Else
                            If selectedItem.Index > 0 Then
                                'select the last subitem in the previous row
                                If Not selectMultiple Then
                                    _curvesListViewEx.SelectedItems.Clear()
                                End If
                                _curvesListViewEx.Items(selectedItem.Index - 1).Selected = True
                                _editedColumn = curveCount - 1
                                _curvesListViewEx.StartEditing(Me._listViewEditTextbox, _
                                    _curvesListViewEx.Items(selectedItem.Index - 1), curveCount - 1)
                            End If
                        End If
                    End If
                Case Else
                    handled = False
            End Select
            ' When handled is False the textbox processes the key itself. Right and Left arrive
            ' here unhandled unless the caret is at the end or the start of the text, so they move
            ' the caret within the text.
            e.Handled = handled
        Catch exp As Exception
            OnException(exp)
        End Try

    End Sub

#Region " Button handlers "

    'Displays the help file
    Private Sub _helpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        ' Looks for the help file next to the executable, trying .pdf, then .html, then .htm.
        ' pdfFile records which kind was being opened, so a Win32Exception, raised when no program
        ' can open the file, shows the matching message.
        Dim filename As String = Nothing
        Dim pdfFile As Boolean = False
        Try
            filename = System.IO.Path.Combine(Application.StartupPath, "Open_LFC.pdf")
            If System.IO.File.Exists(filename) Then
                pdfFile = True
                OpenDocument(filename)
            Else
                filename = System.IO.Path.Combine(Application.StartupPath, "Open_LFC.html")
                If System.IO.File.Exists(filename) Then
                    pdfFile = False
                    OpenDocument(filename)
                Else
                    filename = System.IO.Path.Combine(Application.StartupPath, "Open_LFC.htm")
                    If System.IO.File.Exists(filename) Then
                        pdfFile = False
                        OpenDocument(filename)
                    Else
                        MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "TraceDrawer")
                    End If
                End If
            End If
        Catch win As Win32Exception
            If pdfFile Then
                MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
            End If
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim runName As String = Nothing
        Try
            ' First a run already in the collection is refused (ContainsRun returns its name
            ' through runName), then a display name already in use. In both cases the name box is
            ' selected for editing and the dialog stays open.
            If _runCollection.ContainsRun(_run, runName) Then
                MsgBox("The run has already been added." & ControlChars.Lf _
                                               & "It can be found by the name """ & runName & """", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
            ElseIf _runCollection.ContainsRunDisplayName(_nameTextbox.Text) Then
                MsgBox("The name has been used." & ControlChars.Lf _
                                               & "Please rename the run.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
            Else
                ' Curve offsets are cleared on the loaded run before any returned run is built
                ' from it.
                _run.ClearAllCurveOffsets(True, True)
                ' Create a run list based on current settings and data and save list as property
                _runList = New ArrayList
                If _runByTargetCheckBox.Checked Then
                    _runList = CreateRunList()
                Else
                    _runList.Add(CreateRun())
                End If
                ' _okButtonClicked must be set here because showDialog reads it after
                ' MyBase.ShowDialog returns; setting DialogResult closes the modal dialog.
                _okButtonClicked = True
                DialogResult = DialogResult.OK
                Me.Owner.Focus()
            End If
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try
            _okButtonClicked = False
            DialogResult = DialogResult.Cancel
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

#End Region

#Region " Listview handlers "

    'Set the sort column if header click occurs
    Private Sub _curvesListViewEx_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _curvesListViewEx.ColumnClick

        Try
            _curvesListViewEx.BeginUpdate()
            ' Sorts by the clicked column; BeginUpdate keeps the list from repainting for every
            ' row it moves.
            _listViewColumnSorter.SortListView(_curvesListViewEx, e.Column)
            _curvesListViewEx.EndUpdate()

        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _curvesListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _curvesListViewEx.OnSubItemClicked
        Try
            ' Column 0 holds the check box and color swatch and is not editable.
            If Not e.SubItemIndex = 0 Then
                _editedColumn = e.SubItemIndex
                _curvesListViewEx.StartEditing(_listViewEditTextbox, e.Item, e.SubItemIndex)
            End If
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _listViewEditTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _listViewEditTextbox.TextChanged
        Try
            ' _editedColumn is how the shared editor textbox knows which column it belongs to;
            ' only the concentration column gets the numeric check.
            If _editedColumn = _CURVE_LIGAND_CONCENTRATION_COLUMN Then
                'make sure the ligand concentration is numeric
                CheckNumericInput(_listViewEditTextbox)
            End If
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub


    Private Sub _curvesListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _curvesListViewEx.OnSubItemEndEditing
        Dim ligandConcentration As Double
        Dim curve As Curve


        Try
            ' Unchanged text is ignored, so the uniqueness check and the reformatting run only for
            ' real edits.
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then
                Exit Sub
            End If

            curve = DirectCast(e.Item.Tag, Curve)

            Select Case e.SubItemIndex
                Case _CURVE_NAME_COLUMN
                    'The name must be unique within the run
                    If _run.ContainsCurveName(e.DisplayText) Then
                        MsgBox("The curve name must be unique.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                    Else
                        curve.Name = e.DisplayText
                    End If
                Case _CURVE_LIGAND_COLUMN
                    curve.Ligand = e.DisplayText
                Case _CURVE_LIGAND_CONCENTRATION_COLUMN
                    ' StringToDouble parses the text. A valid value is stored on the curve, and
                    ' the cell is rewritten in the same format PopulateCurvesListView uses; for
                    ' example, with a "0.00" preference format, 0.0000015 shows as "1.50E-06".
                    If StringToDouble(e.DisplayText, ligandConcentration) Then
                        curve.LigandConcentration = ligandConcentration
                        If ligandConcentration = 0 Then
                            e.DisplayText = ligandConcentration.ToString
                        Else
                            e.DisplayText = ligandConcentration.ToString(_preferences.NumberFormat & "E00")
                        End If
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                        e.Cancel = True
                    End If
                Case _CURVE_TARGET_COLUMN
                    curve.Target = e.DisplayText
                Case Else
                    ' Only columns 1 to 4 can be edited, so any other index is reported through
                    ' OnException.
                    Throw New Exception("Unknown column")
            End Select
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _curvesListViewEx_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles _curvesListViewEx.ItemSelectionChanged
        Dim curve As Curve
        Try

            ' Selecting a row highlights the same curve in the chart.
            curve = DirectCast(e.Item.Tag, Curve)
            curve.ZedGraphHighlighted = e.IsSelected
            _chart.Invalidate()
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _curvesListViewEx_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles _curvesListViewEx.ItemCheck
        Dim curve As Curve

        Try
            ' ItemCheck fires before the check mark changes, so e.NewValue is the state being set.
            ' Bulk menu actions and list population are skipped because they handle Curve.Visible
            ' themselves.
            If _checkAll OrElse _populatingListView Then
                Exit Sub
            End If
            curve = DirectCast(_curvesListViewEx.Items(e.Index).Tag, Curve)
            If e.NewValue = CheckState.Checked Then
                curve.Visible = True
            Else
                curve.Visible = False
            End If

            ' After the visibility change, the highlight is set again from the current selection.
            curve.ZedGraphHighlighted = _curvesListViewEx.SelectedIndices.Contains(e.Index)
            _chart.Refresh()
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _curvesChecklistContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curvesChecklistContextMenu.Popup
        Dim item As ListViewItem = Nothing

        Try
            ' GetSubItemAt returns the subitem index under the last click, or -1, and passes back
            ' the row through its ByRef argument. Fill is offered only for columns 2 to 4 (ligand,
            ' concentration, target). The name column is left out because one name on every row
            ' would clash with the uniqueness rule in the end-edit handler.
            _fillColumnSubItem = _curvesListViewEx.GetSubItemAt(_curvesListViewEx.CurrentMouseClickPosition.X, _curvesListViewEx.CurrentMouseClickPosition.Y, item)
            If item Is Nothing OrElse _fillColumnSubItem = -1 Then
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
            Else
                _fillColumnText = item.SubItems(_fillColumnSubItem).Text
                If _fillColumnSubItem <> 0 AndAlso _fillColumnSubItem <> 1 Then
                    _fillSeparatorMenuItem.Visible = True
                    _fillColumnMenuItem.Visible = True
                    _fillColumnMenuItem.Text = String.Format("&Fill column with ""{0}""", _fillColumnText)
                Else
                    _fillSeparatorMenuItem.Visible = False
                    _fillColumnMenuItem.Visible = False
                End If
            End If
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _fillColumnMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _fillColumnMenuItem.Click
        Dim item As ListViewItem
        Dim exp As Exception
        Try
            _curvesListViewEx.BeginUpdate()
            For Each item In _curvesListViewEx.Items
                ' Each row goes through the end-edit handler so the Curve property changes with
                ' the text; rows that already hold the text return early there. The handler gets a
                ' fresh args object, so the cell receives the copied text exactly as it appears in
                ' the source cell.
                Call _curvesListViewEx_OnSubItemEndEditing(sender, New SubItemEndEditingEventArgs(item, _fillColumnSubItem, _fillColumnText, False))
                item.SubItems(_fillColumnSubItem).Text = _fillColumnText
            Next
            _curvesListViewEx.EndUpdate()
        Catch exp
            OnException(exp)
        End Try
    End Sub

    Private Sub _uncheckAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _uncheckAllMenuItem.Click
        Dim item As ListViewItem
        Dim curve As Curve
        Dim exp As Exception
        Try
            _curvesListViewEx.BeginUpdate()
            ' Check marks and Curve.Visible are set in separate loops while _checkAll mutes
            ' ItemCheck, and the chart is refreshed once at the end.
            _checkAll = True
            For Each item In _curvesListViewEx.Items
                item.Checked = False
            Next
            For Each curve In _run.Curves()
                curve.Visible = False
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch exp
            OnException(exp)
        End Try
    End Sub

    Private Sub _checkAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _checkAllMenuItem.Click
        Dim item As ListViewItem
        Dim curve As Curve
        Dim exp As Exception
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item In _curvesListViewEx.Items
                item.Checked = True
            Next
            For Each curve In _run.Curves()
                curve.Visible = True
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch exp
            OnException(exp)
        End Try
    End Sub

    Private Sub _checkSelectedMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _checkSelectedMenuItem.Click
        Dim item As ListViewItem
        Dim exp As Exception
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            ' Only the selected rows change; each row's Curve is made visible directly because
            ' ItemCheck is muted.
            For Each item In _curvesListViewEx.SelectedItems
                item.Checked = True
                DirectCast(item.Tag, Curve).Visible = True
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch exp
            OnException(exp)
        End Try
    End Sub

    Private Sub _uncheckSelectedMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _uncheckSelectedMenuItem.Click
        Dim item As ListViewItem
        Dim exp As Exception
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item In _curvesListViewEx.SelectedItems
                item.Checked = False
                DirectCast(item.Tag, Curve).Visible = False
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch exp

            OnException(exp)

        End Try
    End Sub

    Private Sub _invertCheckStateMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _invertCheckStateMenuItem.Click
        Dim item As ListViewItem
        Dim exp As Exception
        Try
            _curvesListViewEx.BeginUpdate()
            _checkAll = True
            For Each item In _curvesListViewEx.Items
                ' Each row's visibility follows its newly inverted check state.
                item.Checked = Not item.Checked
                DirectCast(item.Tag, Curve).Visible = item.Checked
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch exp
            OnException(exp)
        End Try
    End Sub

#End Region

#Region " Chart Events "

    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.DoubleClick
        ' Revert to the last zoom level when a double click occurs in the chart
        Try
            ' A double click undoes one zoom step; Pop restores the pane's previous scale.
            If _chart.GraphPane.IsZoomed Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If

            _chart.Refresh()
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    ' Handle new "Zoom to Extents" context-menu command and tweak the standard
    ' context menu a little bit.
    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraph.ZedGraphControl, ByVal menu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, ByVal objState As ZedGraph.ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder
        Dim item As ToolStripItem
        Dim removeList As New ArrayList

        Try
            ' Standard ZedGraph menu entries are matched by their English text. Matches are
            ' collected first and removed afterwards, because the Items collection must not change
            ' during For Each.
            For Each item In menu.Items
                If Not item Is Nothing Then
                    Select Case item.Text
                        Case "Copy"
                            removeList.Add(item)
                        Case "Page Setup..."
                            removeList.Add(item)
                        Case "Print..."
                            removeList.Add(item)
                        Case "Save Image As..."
                            removeList.Add(item)
                        Case "Set Scale to Default"
                            removeList.Add(item)
                        Case "Show Point Values"
                            removeList.Add(item)
                    End Select
                End If
            Next

            For Each item In removeList
                menu.Items.Remove(item)
            Next

            ' Add our own zoom-to-extents handler
            _zoomToExtentsMenuItem = New ToolStripMenuItem("Zoom to extents")
            menu.Items.Add(_zoomToExtentsMenuItem)

        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    ''' <summary>
    ''' The cursor's position at the start of a drag.
    ''' </summary>
    Private _startPair As PointPair
    ' Handle mouse down events on chart
    Private Function _chart_MouseDownEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseDownEvent

        Dim mousePt As New PointF(e.X, e.Y)
        Dim thisObj As Object = Nothing
        Dim objIndex As Integer
        Try
            If e.Button = MouseButtons.Left Then

                ' The mouse-down position, in scale units, becomes the anchor for the relative
                ' readout shown until mouse up.
                sender.GraphPane.ReverseTransform(mousePt, _startX, Nothing, _startY, Nothing)
                _relativeCoords = True

                ' Check for objects on our chart under mouse click
                If (_chart.GraphPane.FindNearestObject(New PointF(e.X, e.Y), Me.CreateGraphics, thisObj, objIndex) AndAlso TypeOf thisObj Is LineObj) Then

                    ' FindNearestObject reports the chart object under the pointer. Any LineObj
                    ' found starts a drag, and the only LineObj this form adds is the cursor.
                    ' Returning True tells ZedGraph the event is handled, so its own left-button
                    ' action, such as a zoom box, does not start.
                    _dragCursor = DirectCast(thisObj, LineObj)
                    'Initiate drag if this is a cursor and it's visible
                    If _dragCursor.IsVisible Then
                        ' Save initial position coords so cursor can be dragged relative to this
                        _startPair = New PointPair()
                        _startPair.X = _dragCursor.Location.X
                        _startPair.Y = _dragCursor.Location.Y

                        _isDragCursor = True
                    End If

                    _chart.Refresh()

                    Return True
                End If
            End If
        Catch exp As Exception
            OnException(exp)
        End Try
        ' Returning False lets ZedGraph run its default mouse-down handling.
        Return False
    End Function

    Private Function _chart_MouseMoveEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
        Dim mousePt As New PointF(e.X, e.Y)
        Dim thisObj As Object = Nothing
        Dim objIndex As Integer
        Dim xValue, yValue, x2Value, y2Value As Double

        Try

            ' Convert point coords from screen pixels to chart XY coords.
            sender.GraphPane.ReverseTransform(mousePt, xValue, x2Value, yValue, y2Value)
            ' The readout is updated on every move, either absolute or relative to the mouse-down
            ' anchor.
            If _relativeCoords Then
                UpdateCoords(_startX, _startY, xValue - _startX, yValue - _startY)
            Else
                UpdateCoords(xValue, yValue)

            End If

            'Drag cursor if active
            If _isDragCursor Then
                If _dragCursor IsNot Nothing Then
                    ' make a new pointpair for the new location
                    Dim newPair As New PointPair(_startPair.X + (xValue - _startX), _
                                                 _startPair.Y + (yValue - _startY))
                    ' The cursor's X follows the mouse X directly. The feedback call then writes
                    ' the new X into the time box without triggering that box's handler.
                    _dragCursor.Location.X = xValue
                    _chart.Cursor = Cursors.VSplit
                    UpdateCursorFeedbackControl()
                    _chart.Invalidate()
                    Return True
                End If
            End If

            Using g As Graphics = Me.CreateGraphics
            ' Hovering over the cursor line with no modifier keys shows a split pointer as a hint
            ' that it can be dragged. True is returned only when some object is under the mouse.
            If _chart.GraphPane.FindNearestObject(New PointF(e.X, e.Y), g, thisObj, objIndex) Then
                If thisObj Is _cursor1 AndAlso Control.ModifierKeys = Keys.None Then
                    _chart.Cursor = Cursors.VSplit
                Else
                    _chart.Cursor = Cursors.Default
                End If
                _chart.Invalidate()
                Return True
            Else
                _chart.Cursor = Cursors.Default
                _chart.Refresh()
            End If
            End Using
        Catch exp As Exception
            OnException(exp)
        End Try
        Return False
    End Function


    Private Function _chart_MouseUpEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseUpEvent
        Try
            ' Mouse up ends both the relative readout and any drag. Returning False lets ZedGraph
            ' finish its own handling, such as completing a zoom box.
            _relativeCoords = False
            'End dragging cursor
            If _isDragCursor Then
                _isDragCursor = False
            End If

            _chart.Cursor = Cursors.Default
            Return False
        Catch exp As Exception
            OnException(exp)
        End Try
    End Function

    ' Handle click on "Zoom to Extents" context-menu command
    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _zoomToExtentsMenuItem.Click
        ZoomToExtents(False)
    End Sub

#End Region

#Region " Property grid "
    'Updates the properties if an event occurs in the property grid
    Private Sub _runPropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles _runPropertyGrid.PropertyValueChanged
        Try
            ' The grid row's label is used as the property name, and the value is stored as text.
            _run.UpdatePropertyValue(e.ChangedItem.Label, CStr(e.ChangedItem.Value))
        Catch exp As System.Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _xAxisUnitComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _xAxisUnitComboBox.SelectedIndexChanged
        Try
            ' Skipped while Initailize sets the combo's DataSource and SelectedItem.
            If _initiating Then Exit Sub

            ' The item text is the enum name, so Enum.Parse turns it back into the value; only the
            ' titles are redrawn.
            _run.XAxisUnit = DirectCast([Enum].Parse(GetType(Run.XAxisUnits), _xAxisUnitComboBox.SelectedItem.ToString), Run.XAxisUnits)
            UpdateChart(False)
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _yAxisUnitTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _yAxisUnitTextBox.Leave
        Try
            ' The Y label is applied when the box loses focus, not on each keystroke.
            _run.YAxisLabel = _yAxisUnitTextBox.Text
            UpdateChart(False)
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub
    Private Sub _nameTextbox_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _nameTextbox.Leave
        Try
            _run.DisplayName = _nameTextbox.Text
            UpdateChart(False)
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub
    Private Sub _nameTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _nameTextbox.KeyPress
        ' Enter applies the name at once, the same as leaving the box.
        If e.KeyChar = Chr(13) Then
            _nameTextbox_Leave(sender, New System.EventArgs)
        End If
    End Sub

#End Region


    Private Sub _showPointsCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _showPointsCheckBox.CheckedChanged
        Dim curve As Curve
        Try
            For Each curve In _run.Curves
                ' Symbols are switched on or off for every curve of the run, checked or not.
                curve.ZedGraphSymbolVisible = _showPointsCheckBox.Checked
            Next
            _chart.Invalidate()
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _cutButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cutButton.Click
        Dim curve As Curve
        Dim selectedItem As ListViewItem
        Dim timeDouble As Double
        Try
            ' Cut needs at least one selected row and a numeric time; CheckNumericInput reads the
            ' time box into timeDouble.
            If _curvesListViewEx.SelectedItems.Count = 0 Then
                MsgBox("No selected curves.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                Exit Sub
            End If
            If Not CheckNumericInput(Me._timeTextBox, timeDouble) Then
                MsgBox("Invalid time value.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                _timeTextBox.SelectAll()
                _timeTextBox.Focus()
                Exit Sub
            End If

            For Each selectedItem In _curvesListViewEx.SelectedItems
                curve = DirectCast(selectedItem.Tag, Curve)
                ' Each selected curve is reduced using the cursor time and that curve's own XMax
                ' as the two bounds.
                curve.Reduce(timeDouble, curve.XMax, True, False)
            Next
            _chart.Invalidate()
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub _reloadButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _reloadButton.Click
        Try
            ' The file is read again from its full path, discarding edits made in the dialog. The
            ' cursor and the coordinate overlay are removed from the pane because Initailize adds
            ' them again; both objects are reused, and the cursor goes back to the midpoint.
            _run = OpenData(_run.FilenameIncludingPath)
            _chart.GraphPane.GraphObjList.Remove(_cursor1)
            _chart.GraphPane.GraphObjList.Remove(_coords)
            Initailize()
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    'Moves the cursor when the marker time is edited
    Private Sub _timeTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _timeTextBox.TextChanged
        Dim timeDouble As Double
        Try
            ' Ignored when the text was written by UpdateCursorFeedbackControl. A typed numeric
            ' value moves the cursor; any other text leaves it where it is.
            If _cursorsSetByCode Then
                Exit Sub
            End If
            If CheckNumericInput(_timeTextBox, timeDouble) Then
                _cursor1.Location.X = timeDouble
                _chart.Invalidate()
            End If
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    'Corrects the curves at the marker time
    Private Sub _correctButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _correctButton.Click
        Dim selectedItem As ListViewItem
        Dim timeDouble As Double
        Dim correctionFactors As New Generic.Dictionary(Of String, Double) 'key = curve name
        Dim curve As Curve
        Dim curvesForCorrection As New List(Of Curve)
        Dim dictionary As Dictionary(Of String, List(Of Curve))

        Try
            If _curvesListViewEx.SelectedItems.Count = 0 Then
                MsgBox("No selected curves.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                Exit Sub
            End If

            If Not CheckNumericInput(Me._timeTextBox, timeDouble) Then
                MsgBox("Invalid time value.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "TraceDrawer")
                _timeTextBox.SelectAll()
                _timeTextBox.Focus()
                Exit Sub
            End If

            'correct all curves grouped by target name
            If _correctionByTargetCheckBox.Checked Then
                'Create dictionaries with curves grouped by target
                dictionary = New Dictionary(Of String, List(Of Curve))
                ' With correction by target, every curve of the run is corrected, grouped by
                ' Target, and not only the selected rows; a selection is still required by the
                ' check above. Otherwise the selected curves form one group.
                For Each curve In _run.Curves()
                    If dictionary.ContainsKey(curve.Target) Then
                        curvesForCorrection = dictionary.Item(curve.Target)
                    Else
                        curvesForCorrection = New List(Of Curve)
                        dictionary.Add(curve.Target, curvesForCorrection)
                    End If
                    curvesForCorrection.Add(curve)
                Next
                ' Each target group is scaled toward its own reference level, independently of the
                ' others.
                For Each curvesForCorrection In dictionary.Values
                    CellCorrectCurves(curvesForCorrection, timeDouble)
                Next
            Else
                For Each selectedItem In _curvesListViewEx.SelectedItems
                    curve = DirectCast(selectedItem.Tag, Curve)
                    curvesForCorrection.Add(curve)
                Next
                CellCorrectCurves(curvesForCorrection, timeDouble)

            End If

            _chart.Invalidate()
        Catch exp As Exception
            OnException(exp)
        End Try
    End Sub

    Private Sub CellCorrectCurves(ByVal curves As Generic.List(Of Curve), ByVal time As Double)
        Dim curve As Curve
        Dim differenceList As New Dictionary(Of String, Double)
        Dim differenceFromMedian As Double
        Dim differenceSum As Double
        Dim correctAt As Double
        Dim differenceArray As Double()
        Dim difference As Double

        ' Reads each curve's Y at time into difference. Curve names key differenceList, so two
        ' curves with the same name in one list make Add throw ArgumentException. The list must
        ' not be empty, because the median step indexes into differenceArray.
        For Each curve In curves
            curve.GetYValue(time, True, difference)
            differenceList.Add(curve.Name, difference)
            differenceSum += difference
        Next

        'difference from mean
        differenceFromMedian = differenceSum / differenceList.Count
        differenceArray = New Double(differenceList.Count - 1) {}
        differenceList.Values.CopyTo(differenceArray, 0)
        ' The reference level correctAt is the median value. For an even count it is whichever
        ' middle value lies closer to the mean, with ties going to the lower one. Example: for 1,
        ' 3, 5, 20 the mean is 7.25, so 5 (2.25 away) is chosen over 3 (4.25 away).
        Array.Sort(differenceArray)
        If differenceArray.Length Mod 2 = 0 Then
            'even number of curves
            If Math.Abs(differenceFromMedian - differenceArray(differenceArray.Length \ 2)) < Math.Abs(differenceFromMedian - differenceArray((differenceArray.Length \ 2) - 1)) Then
                correctAt = differenceArray(differenceArray.Length \ 2)
            Else
                correctAt = differenceArray((differenceArray.Length \ 2) - 1)
            End If
        Else
            'odd number, pick center one
            correctAt = differenceArray(differenceArray.Length \ 2)
        End If

        Dim correctionFactor As Double
        For Each curve In curves
            ' Each curve is scaled so its value at time equals correctAt. Example: values 2, 4 and
            ' 9 give correctAt 4 and factors 2, 1 and 0.4444. A value of 0 at time gives an
            ' infinite factor, or NaN when correctAt is also 0. The factor is appended to the
            ' description with four decimals.
            correctionFactor = correctAt / differenceList.Item(curve.Name)
            curve.ScaleY(correctionFactor)
            curve.Description = curve.Description & ", factor=" & correctionFactor.ToString("0.0000")
        Next
    End Sub

End Class
