Imports ZALTEMEX.SourceLibrary.GUI
Imports ZedGraph
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Modal dialog that turns one tab-separated file into a Run the caller can add to the session.
''' showDialog parses the file into _run, Initailize copies _run into the property controls, the
''' curve list and the chart, and the handlers below then edit _run in place. Every list item
''' carries its Curve in Tag, so checking, selecting, renaming and drawing all act on the same Curve
''' objects. On OK, CreateRun builds the returned run from a clone of _run that holds only the
''' checked curves, with the chosen start alignment applied.
''' </summary>
Public Class OpenXPR36Form

#Region "Constants"
    ''' <summary>
    ''' Column captions for the curve list, added by InitializeCurvesListView in this order.
    ''' </summary>
    Private Const _CURVE_INCLUDED As String = "Include"
    Private Const _CURVE_NAME As String = "Curve name"
    Private Const _CURVE_LIGAND As String = "Ligand"
    Private Const _CURVE_LIGAND_CONCENTRATION As String = "Ligand conc.(M)"
    Private Const _CURVE_TARGET As String = "Target"

    ''' <summary>
    ''' Subitem indices of the same columns. They must match the order in which
    ''' InitializeCurvesListView adds columns and PopulateCurvesListView adds subitems. Index 0 is
    ''' the colored check cell, and the editing code never opens an editor on it.
    ''' </summary>
    Private Const _CURVE_INCLUDED_COLUMN As Integer = 0
    Private Const _CURVE_NAME_COLUMN As Integer = 1
    Private Const _CURVE_LIGAND_COLUMN As Integer = 2
    Private Const _CURVE_LIGAND_CONCENTRATION_COLUMN As Integer = 3
    Private Const _CURVE_TARGET_COLUMN As Integer = 4

    Private Const _TEMP_CURVE_NAME As String = "Temperature curve"

    ''' <summary>
    ''' Base name of the help document. _helpButton_Click looks for it in the application's startup
    ''' folder with a .pdf extension, then .html, then .htm.
    ''' </summary>
    Private Const _HELP_FILE_NAME As String = "Open_XPR36"
#End Region

#Region "Member variables"
    ''' <summary>
    ''' Number format shared by every parser in this form. It starts as a copy of the invariant
    ''' format, and SetupDecimalNumberFormat or IsClampFile may switch it to comma decimals. It
    ''' therefore has to be set up for a file before any of that file's numbers are parsed.
    ''' </summary>
    Private _decimalNumberFormat As NumberFormatInfo
    Private _blockGappedData As Boolean
    Private _openedFiles As ArrayList

    ''' <summary>
    ''' The run being edited. The handlers change it directly. The OK handler replaces it with the
    ''' result of CreateRun, which showDialog then returns.
    ''' </summary>
    Private _run As Run

    ''' <summary>
    ''' True while the designer setup and Initailize run. The x-axis unit handler returns early
    ''' while it is set, so filling the combo box does not overwrite _run.XAxisUnit.
    ''' </summary>
    Private _initiating As Boolean
    ''' <summary>
    ''' Set only by the OK handler, after the run has passed its checks. showDialog returns _run
    ''' only when this is True.
    ''' </summary>
    Private _okButtonClicked As Boolean = False
    Private _updatingChart As Boolean
    ''' <summary>
    ''' Guard raised by the check and uncheck menu handlers while they set many check boxes at once.
    ''' ItemCheck returns at once while it is set, and the menu handlers set each curve's Visible
    ''' themselves.
    ''' </summary>
    Private _checkAll As Boolean
    ''' <summary>
    ''' Guard that makes ItemCheck ignore the Checked values PopulateCurvesListView assigns while it
    ''' rebuilds the list.
    ''' </summary>
    Private _populatingListView As Boolean
    ''' <summary>
    ''' Cell text and column under the pointer, captured when the list's context menu opens. The
    ''' fill command reads them later, when the click position is no longer at hand.
    ''' </summary>
    Private _fillColumnText As String
    Private _fillColumnSubItem As Integer
    ''' <summary>
    ''' Column of the cell currently open for editing. The edit box's TextChanged handler checks it
    ''' so that only the ligand concentration column gets numeric input checks.
    ''' </summary>
    Private _editedColumn As Integer
    Private _listViewColumnSorter As New ListViewColumnSorter
    ''' <summary>
    ''' Shown while the file is read. The parsers write ProgressMax and Progress on it, so it must
    ''' exist before OpenData is called.
    ''' </summary>
    Private _progressForm As ProgressForm
    ''' <summary>
    ''' Recreated each time the chart's context menu is built. WithEvents moves the Click handler
    ''' along to the newest item.
    ''' </summary>
    Private WithEvents _zoomToExtentsMenuItem As ToolStripMenuItem
    ''' <summary>
    ''' Text object for the pointer position in chart coordinates. UpdateCoords rewrites its text.
    ''' </summary>
    Private _coords As TextObj
    ''' <summary>
    ''' True from a left mouse press on the chart until the release. While it is set, the mouse-move
    ''' handler shows the offset from the press point held in _startX and _startY instead of the
    ''' absolute position.
    ''' </summary>
    Private _relativeCoords As Boolean
    Private _startX As Double
    Private _startY As Double
#End Region

    ''' <summary>
    ''' Sets _initiating around InitializeComponent so that handlers which test it ignore control
    ''' events raised by the designer setup.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        _initiating = True
        InitializeComponent()
        _initiating = False
        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " ShowDialog"
    ''' <summary>
    ''' Opens filename, shows the dialog and returns the edited run. It returns Nothing when the
    ''' user cancels or the file yields no curves. VB names are case-insensitive, so this is an
    ''' overload of Form.ShowDialog, and the ShowDialog(parent) call below reaches the base form's
    ''' own overload. Errors from reading or parsing are not caught here; they reach the caller
    ''' after the Finally block has closed the progress window.
    ''' </summary>
    Public Overloads Function showDialog(ByVal parent As Form, ByVal filename As String, ByVal maximized As Boolean) As Run
        Try
            Icon = parent.Icon

            Dim extension As String = Path.GetExtension(filename).ToLower

            ' The progress window is shown, owned by this form, before parsing starts, because the
            ' parsers update it row by row.
            _progressForm = New ProgressForm("Opening run: " & filename)
            _progressForm.Show(Me)

            _progressForm.ProgressOperation = "Reading file..."
            _progressForm.ProgressOperation = "Creating data..."
            _run = OpenData(filename)

            ' A file that parses without error but gives no curve with points is refused here,
            ' before the dialog is ever shown.
            If _run.Curves.Count() < 1 Then
                'No data was found in the expected columns.
                _progressForm.Hide()
                _progressForm.Dispose()
                MessageBox.Show(parent, "The file """ & filename & """ do not contain any recognizable curves.", "TraceDrawer", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                Return Nothing
            End If

            ' Must run after _run is set, since every step of the setup reads from it.
            Initailize()
            _progressForm.Hide()
            _progressForm.Dispose()

            If maximized Then
                WindowState = FormWindowState.Maximized
            End If

            ' Blocks until the dialog closes. The OK handler sets DialogResult to OK, and the
            ' Cancel button closes the dialog through its designer DialogResult.
            ShowDialog(parent)

            If _okButtonClicked Then
                Return _run
            Else
                Return Nothing
            End If

        Finally
            ' Runs on every path, including exceptions from OpenData or Initailize, so the
            ' progress window never outlives the call.
            If _progressForm IsNot Nothing Then
                _progressForm.Hide()
                _progressForm.Dispose()
            End If
        End Try
    End Function

#End Region

#Region " Initilizer "

    ''' <summary>
    ''' Fills the controls from _run. PopulateCurvesListView has to run before UpdateChart(True),
    ''' because DrawCurves takes the curves from the list items' Tag values and not from _run. The
    ''' whole body runs with _initiating set, so control events raised by the setup are ignored.
    ''' </summary>
    Private Sub Initailize()
        _initiating = True
        _blockGappedData = False

        Me.Text = "Opening " & _run.FilenameIncludingPath

        ' Binding the enum values raises SelectedIndexChanged, which _initiating blocks.
        ' UpdateProperties then selects the run's own unit.
        _xAxisUnitComboBox.DataSource = [Enum].GetValues(GetType(Run.XAxisUnits))
        _xAxisUnitComboBox.Enabled = True

        ' Set before UpdateProperties copies it into the y-axis text box, so the box shows
        ' "Signal" rather than the designer's default text.
        _run.YAxisLabel = "Signal"
        _yAxisUnitTextBox.Enabled = True
        _helpButton.Visible = True

        'Interface setup
        UpdateProperties()
        PopulateCurvesListView()

        'Chart setup
        InitiateChart()
        UpdateChart(True)
        InitalizeCoords()
        ' AxisChange recomputes the axis ranges from the curve data just added. Without it the
        ' chart keeps the scale it had before any curve was drawn.
        _chart.GraphPane.AxisChange()
        _chart.Refresh()

        _initiating = False
    End Sub

    ''' <summary>
    ''' Clear removes both items and columns, so the list is rebuilt from nothing. A width of -2
    ''' asks the list view to size each column to its header text.
    ''' </summary>
    Private Sub InitializeCurvesListView()
        _curvesListViewEx.Clear()

        'Add columns
        _curvesListViewEx.Columns.Add(_CURVE_INCLUDED, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_NAME, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND, -2, HorizontalAlignment.Left)
        _curvesListViewEx.Columns.Add(_CURVE_LIGAND_CONCENTRATION, -2, HorizontalAlignment.Right)
        _curvesListViewEx.Columns.Add(_CURVE_TARGET, -2, HorizontalAlignment.Left)
    End Sub

    ''' <summary>
    ''' Creates the coordinate text object on the first call and adds it to the chart's object list
    ''' on every call. With left and bottom alignment, the location (0,1) in axis scale units is the
    ''' text's lower-left corner.
    ''' </summary>
    Private Sub InitalizeCoords()
        If _coords Is Nothing Then
            'Initaiate the Coord text object
            _coords = New TextObj()
            _coords.Tag = "Coord"
            _coords.Text = String.Format("({0},{1})", "0", "0")
            _coords.FontSpec.Border.IsVisible = False
            _coords.FontSpec.Fill.IsVisible = False
            _coords.ZOrder = ZOrder.A_InFront
            _coords.Location = New Location(0, 1, CoordType.AxisXYScale)
            _coords.Location.AlignH = AlignH.Left
            _coords.Location.AlignV = AlignV.Bottom
        End If
        ' Placed outside the If so the object can be put back after the list was cleared. Calling
        ' this twice without clearing would list it twice.
        _chart.GraphPane.GraphObjList.Add(_coords)
    End Sub

    ''' <summary>
    ''' A single comma anywhere decides the result. The text "1,5\t2,0" gives True and so switches
    ''' the whole file to comma decimals.
    ''' </summary>
    Private Function ContainsDecimalComma(ByVal inData As String) As Boolean
        Return inData.Contains(",")
    End Function

    ''' <summary>
    ''' Each call starts again from the invariant format, so a comma setting left by an earlier file
    ''' never carries over. The invariant instance is read-only, hence the clone before anything is
    ''' changed.
    ''' </summary>
    Private Sub SetupDecimalNumberFormat(ByVal doubleValues As String)
        _decimalNumberFormat = CType(NumberFormatInfo.InvariantInfo.Clone(), System.Globalization.NumberFormatInfo)
        If ContainsDecimalComma(doubleValues) Then
            SetDecimalCommaNumberFormat()
        End If
    End Sub

    ''' <summary>
    ''' The invariant format uses the comma as its group separator. The group separators are emptied
    ''' so the comma can only be read as the decimal separator, e.g. "0,25" parses to 0.25.
    ''' </summary>
    Private Sub SetDecimalCommaNumberFormat()
        _decimalNumberFormat.CurrencyDecimalSeparator = ","
        _decimalNumberFormat.CurrencyGroupSeparator = ""
        _decimalNumberFormat.NumberDecimalSeparator = ","
        _decimalNumberFormat.NumberGroupSeparator = ""
        _decimalNumberFormat.PercentDecimalSeparator = ","
        _decimalNumberFormat.PercentGroupSeparator = ""
    End Sub

    ''' <summary>
    ''' Rebuilds the curve list from _run.Curves. Each item keeps its Curve in Tag, shows the curve
    ''' color in its first cell and is checked when the curve is visible. Only ItemCheck tests
    ''' _populatingListView, so selection changes during the rebuild still reach the highlight
    ''' handler.
    ''' </summary>
    Private Sub PopulateCurvesListView()
        Dim nullColumn As New ColumnHeader
        Dim curve As Curve
        Dim defaultBackColor As Color
        Dim item As ListViewItem
        Dim subItems(4) As String

        'Add an empty column to record the width of each of it will give 
        'them a width and not only the last.
        'During this method any changes of selected indices will update the
        'highlithted curves, even during population.
        'The _populatingListView will supress the highlighting until
        'the population is finished.
        _populatingListView = True
        _curvesListViewEx.BeginUpdate()
        InitializeCurvesListView()
        defaultBackColor = _curvesListViewEx.BackColor

        'Add curves
        For Each curve In _run.Curves
            'Create the item and specify the backcolor of the first field
            'to be the same as the curve color.
            item = New ListViewItem("", 0)
            ' Without this the item's style covers all subitems, and the color set on the first
            ' cell would not show.
            item.UseItemStyleForSubItems = False
            ' Assigning Checked raises ItemCheck, and _populatingListView keeps that handler from
            ' writing back to the curve.
            item.Checked = curve.Visible
            item.SubItems(_CURVE_INCLUDED_COLUMN).BackColor = curve.ZedGraphColor
            item.SubItems.Add(curve.Name)
            item.SubItems.Add(curve.Ligand)

            ' Zero is written plainly because a scientific format would print it with a mantissa
            ' and exponent. Other values use the preference format plus "E00"; with a preference
            ' format of "0.00", 2.5E-9 is shown as "2.50E-09".
            If curve.LigandConcentration = 0 Then
                item.SubItems.Add(curve.LigandConcentration.ToString())
            Else
                item.SubItems.Add(curve.LigandConcentration.ToString(Global._preferences.NumberFormat & "E00"))
            End If

            item.SubItems.Add(curve.Target)
            ' Every later handler reaches the curve behind a row through this Tag link.
            item.Tag = curve
            _curvesListViewEx.Items.Add(item)
        Next

        'Set the width and lastly remove the column so that the user
        'won't see it.
        nullColumn.Text = ""
        _curvesListViewEx.Columns.Add(nullColumn)
        ' With -2 the last column stretches to fill the remaining width. The temporary column
        ' takes that role, so every real column, the last one included, is sized to its header.
        For Each col As ColumnHeader In _curvesListViewEx.Columns
            col.Width = -2
        Next
        _curvesListViewEx.Columns.Remove(nullColumn)
        _curvesListViewEx.EndUpdate()
        _populatingListView = False

    End Sub

#End Region

#Region " Open data "

    ''' <summary>
    ''' Reads the whole file as text and hands it to ParseGenericTabbedFile. It then forces the x
    ''' unit to seconds and stores the full path as the run's mandatory filename property. The
    ''' reader is closed in Finally even when parsing throws, and the exception goes on to
    ''' showDialog's caller.
    ''' </summary>
    Private Function OpenData(ByVal filename As String) As Run
        Dim stream As StreamReader = Nothing
        Dim fileContent As String
        Dim run As Run
        Try
            stream = New IO.StreamReader(filename)
            fileContent = stream.ReadToEnd()

            'The data is loaded by raw values
            _progressForm.ProgressOperation = "Creating data..."
            ' Any file content reaches the generic tabbed parser. The run it returns may hold no
            ' curves, which showDialog checks.
            run = ParseGenericTabbedFile(filename, fileContent)
            run.XAxisUnit = Run.XAxisUnits.Seconds
            run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Filename), run.FilenameIncludingPath)
            Return run

        Finally
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Splits the text into rows and walks them once. A row with at least one numeric cell is data:
    ''' for every curve of the current block, the cell at the curve's key column is X and the next
    ''' cell is Y. Any other row is a header: the finished block's curves go to the run and
    ''' ParseTabbedHeaderRow starts a new block. Example: the header "A.x\tA.y\tB.x\tB.y" gives
    ''' curve A at column 0 and curve B at column 2, and the row "1\t5\t1\t7" appends (1,5) to A and
    ''' (1,7) to B.
    ''' </summary>
    Private Function ParseGenericTabbedFile(ByVal filename As String, ByVal fileContent As String) As Run
        Dim curve As Curve
        Dim tempHash As New Hashtable
        Dim numberOfDataRows As Integer
        Dim run As Run


        Dim rows() As String
        Dim rowIndex As Integer
        Dim curveIndex As Integer
        Dim xValue As Double
        Dim yValue As Double

        run = New Run(filename, True, Global._preferences.ChartFontInfoClone, Global._preferences.ChartAxisInfoClone)

        'Sanitize the line endings
        fileContent = fileContent.Replace(vbCr & vbLf, Chr(10))
        fileContent = fileContent.Replace(Chr(13), Chr(10))

        ' Trim drops blank lines at both ends. A blank line inside the text has no numeric cell,
        ' so it is taken as a header with no curves. It closes the current block, and data rows
        ' after it are ignored until the next real header.
        rows = fileContent.Trim().Split(Chr(10))
        ' The decimal format is chosen from the whole text, so a comma in any header also switches
        ' all numbers to comma decimals.
        SetupDecimalNumberFormat(fileContent)

        'Create all columns
        numberOfDataRows = rows.Length - 1
        _progressForm.ProgressMax = numberOfDataRows
        For rowIndex = 0 To numberOfDataRows
            _progressForm.Progress = rowIndex
            ' One parsable cell is enough, so a header row that carries a number in any cell is
            ' treated as data.
            If RowContainsNumericValue(rows(rowIndex)) Then
                'This is a tabbed datarow.
                For Each curveIndex In tempHash.Keys()
                    ' A point is skipped when either cell is missing or is not a number under
                    ' _decimalNumberFormat. A ragged row therefore shortens only the curves whose
                    ' cells it lacks.
                    If GetColumnValue(rows(rowIndex), curveIndex, xValue) Then
                        If GetColumnValue(rows(rowIndex), (curveIndex + 1), yValue) Then
                            curve = CType(tempHash(curveIndex), Curve)
                            curve.AppendDataPoint(xValue, yValue)
                        End If
                    End If
                Next
            Else
                'This is a tabbed header row.
                AddCurvesToRun(run, tempHash)
                tempHash = ParseTabbedHeaderRow(rows(rowIndex), run.ID)
            End If
        Next

        'Add the last run if it fulfill the criteria of a valid column
        'group
        AddCurvesToRun(run, tempHash)
        Return run
    End Function

    ''' <summary>
    ''' Searches the whole text for the version marker. Both "1.0" and "1,0" style numbers match,
    ''' and since \d* allows no digits, a lone separator between the words matches too.
    ''' </summary>
    Private Function IsScrubberFile(ByVal fileContent As String) As Boolean
        If fileContent.Length = 0 Then
            Return False
        Else
            If Regex.Match(fileContent, "Vers \d*[.,]\d* Data").Success Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads a column layout in which the first row is skipped and labelled rows drive the parse. A
    ''' "conc1" row creates one curve per cell after the first, named Curve1, Curve2 and so on, with
    ''' the cell as ligand concentration. "conc" rows only refresh the titles, and "start" and
    ''' "stop" rows add injection events per curve at the given times. After a "time" row, each row
    ''' holds X Y pairs, pair k going to curve k. Curves without points are not added.
    ''' </summary>
    Private Function ParseScrubberFile(ByVal filename As String, ByVal fileContent As String) As Run
        Dim eventFound As Boolean = False
        Dim titles(1) As String
        Dim rows() As String
        Dim rowValues() As String
        Dim rowCount As Integer
        Dim rowCol As Integer
        Dim run As Run
        Dim headerRow As String
        Dim curve As Curve
        Dim curveList As New List(Of Curve)
        Dim curveEvent As CurveEvent

        run = New Run(filename, True, Global._preferences.ChartFontInfoClone, Global._preferences.ChartAxisInfoClone)

        'Sanitize line endings to Chr(10)
        fileContent = fileContent.Replace(vbCr & vbLf, Chr(10))
        fileContent = fileContent.Replace(Chr(13), Chr(10))

        rows = fileContent.Trim().Split(Chr(10))
        SetupDecimalNumberFormat(fileContent)

        'Create all columns
        rowCount = rows.Length - 1
        _progressForm.ProgressMax = rowCount

        ' curveList is only filled by the "conc1" row. "start", "stop" and data rows index into
        ' it, so they need that row above them.
        For rowCol = 1 To (rows.Length - 1)
            headerRow = rows(rowCol).TrimEnd()

            'Is the Time row?
            If headerRow.ToLower().StartsWith("time") Then
                eventFound = True
                If rowCol >= rows.Length - 1 Then Exit For
                rowCol += 1
                headerRow = rows(rowCol)
            End If

            rowValues = headerRow.Split(Chr(9))

            'The rowvalues on time point containest X Y X Y ..Xn Yn for each curve
            'but the last curvepoint in each curve of X Y X Y can be empty so Xn can be
            'empty too and has to be handled.
            If eventFound Then
                ' Cells come in X,Y pairs, and the pair starting at cell col belongs to curve
                ' col/2, so cells 4 and 5 go to the third curve.
                For col As Integer = 0 To (rowValues.Length() - 1) Step +2

                    ' An empty X cell skips the pair, which lets curves of different lengths share
                    ' the rows.
                    If rowValues(col) <> "" Then
                        curveList(CInt(col / 2)).AppendDataPoint(Double.Parse(rowValues(col), Globalization.NumberStyles.Any, _decimalNumberFormat), Double.Parse(rowValues(col + 1), Globalization.NumberStyles.Any, _decimalNumberFormat))
                    End If
                Next

            ElseIf rowValues(0).ToLower().StartsWith("conc1") Then
                'Initiate the concentration headers and assign them to the curves.
                'The last coloumn has a trailing tab meaning that the length of the collum 
                'actually is the length -1 
                ReDim titles(rowValues.Length() - 2) 'the first coloumn in the row does not have a collumn headertext.
                Array.ConstrainedCopy(rowValues, 1, titles, 0, rowValues.Length() - 1)


                For col As Integer = 1 To rowValues.Length() - 1
                    curve = New Curve("Curve" & col.ToString(), "", run.ID)
                    If Not rowValues(col).Equals("") Then
                        curve.LigandConcentration = Double.Parse(rowValues(col), Globalization.NumberStyles.Any, _decimalNumberFormat) 'This not a good assignment of ligand since we don't have the code for ligand and the IC50.
                    End If
                    curveList.Add(curve)
                Next


            ElseIf rowValues(0).ToLower().StartsWith("conc") Then
                ' ConstrainedCopy throws if this row has more cells after the first than titles
                ' can hold, so the row must match the "conc1" row in width.
                Array.ConstrainedCopy(rowValues, 1, titles, 0, rowValues.Length() - 1)

            ElseIf rowValues(0).ToLower().StartsWith("start") Then
                For col As Integer = 1 To rowValues.Length() - 1
                    curve = curveList(col - 1)
                    ' The start event name carries the title of the matching column, taken from
                    ' the last "conc" or "conc1" row.
                    curveEvent = New CurveEvent("Injection start, conc=" & titles(col - 1), Double.Parse(rowValues(col), Globalization.NumberStyles.Any, _decimalNumberFormat), curve)
                    curve.AddCurveEvent(curveEvent, True)
                Next


            ElseIf rowValues(0).ToLower().StartsWith("stop") Then
                For col As Integer = 1 To rowValues.Length() - 1
                    curve = curveList(col - 1)
                    curveEvent = New CurveEvent("Injection stop", Double.Parse(rowValues(col), Globalization.NumberStyles.Any, _decimalNumberFormat), curve)
                    curve.AddCurveEvent(curveEvent, True)
                Next

            End If

        Next

        For Each curve In curveList
            If curve.NumberOfPoints > 0 Then
                run.AddCurve(curve)

            End If
        Next

        Return run
    End Function

    ''' <summary>
    ''' Decides from the first cell only: the text before the first tab must parse as a number,
    ''' first with the invariant format and then with comma decimals. "0,5\t..." fails the first
    ''' try, because Float does not allow group separators, and passes the second. As a side effect,
    ''' _decimalNumberFormat is left in whichever format was tried last. Text without a tab gives
    ''' False.
    ''' </summary>
    Private Function IsClampFile(ByVal fileContent As String) As Boolean
        If fileContent.Length = 0 Then
            Return False
        Else
            Dim tab_pos As Integer

            fileContent = fileContent.Replace(vbCr & vbLf, Chr(10))
            fileContent = fileContent.Replace(Chr(13), Chr(10))

            'Read the first cell, if it is numeric, then this an 
            'exported XY file from PheastAR/Pheast.
            tab_pos = fileContent.IndexOf(Chr(9))
            If tab_pos = -1 Then
                Return False
            End If

            Dim cellContent As String = fileContent.Substring(0, tab_pos)

            _decimalNumberFormat = CType(NumberFormatInfo.InvariantInfo.Clone(), System.Globalization.NumberFormatInfo)

            ' The literal 0 is passed as the ByRef result, so VB hands over a temporary and the
            ' parsed value is thrown away; only success matters.
            If Double.TryParse(cellContent, NumberStyles.Float, NumberFormatInfo.InvariantInfo, 0) Then
                Return True
            Else
                SetDecimalCommaNumberFormat()
                Return Double.TryParse(cellContent, NumberStyles.Float, _decimalNumberFormat, 0)
            End If

        End If

    End Function


    ''' <summary>
    ''' Reads a grid whose first row holds concentrations and whose first column holds X. Each
    ''' header cell after the first becomes a curve named "Conc. &lt;cell&gt; (M)", with that
    ''' concentration and the next color and symbol. Each later row gives X from its first cell and
    ''' one Y per further cell. Example: header "t\t1E-9\t2E-9" and row "10\t0.5\t0.7" give (10,0.5)
    ''' to the first curve and (10,0.7) to the second. Curves that get no points are removed at the
    ''' end.
    ''' </summary>
    Private Function ParseCLAMPFile(ByVal filename As String, ByVal fileContent As String) As Run
        Dim colorRotator As New ColorRotator()
        Dim rowValues() As String

        Dim curve As Curve

        Dim rows() As String

        Dim rowIndex As Integer
        Dim columnIndex As Integer

        Dim xValue As Double

        Dim run As Run
        Dim symbolRotator As New ColorSymbolRotator
        Dim excludeCurves As New ArrayList

        ' determine the concentration values in the first row and next columns
        ' e.g. protein concentration...
        run = New Run(filename, True, Global._preferences.ChartFontInfoClone, Global._preferences.ChartAxisInfoClone)

        'Sanitize the line endings
        fileContent = fileContent.Replace(vbCr & vbLf, Chr(10))
        fileContent = fileContent.Replace(Chr(13), Chr(10))

        rows = fileContent.Trim().Split(Chr(10))
        ' The number format comes from the first data row only, so the text needs at least two
        ' rows.
        SetupDecimalNumberFormat(rows(1))

        'Create all columns
        _progressForm.ProgressMax = rows.Length - 1
        rowValues = rows(0).Trim().Split(Chr(9))

        For columnIndex = 1 To rowValues.Length - 1
            curve = New Curve(run.ID)
            curve.ZedGraphColor = colorRotator.GetNextColor()
            curve.ZedGraphSymbol = symbolRotator.NextSymbol()
            curve.Name = run.GetUniqueCurveName("Conc. " & rowValues(columnIndex) & " (M)")
            curve.LigandConcentration = Double.Parse(rowValues(columnIndex), NumberStyles.Float, _decimalNumberFormat)

            ' A curve object is generated and assigned a color and a name.
            ' The curve itself contains several curveevent objects which are generated below.
            run.AddCurve(curve)
        Next

        For rowIndex = 1 To rows.Length - 1
            ' Trim removes leading and trailing tabs too, so empty cells at either end of a row do
            ' not count as columns.
            rowValues = rows(rowIndex).Trim().Split(Chr(9))

            xValue = Double.Parse(rowValues(0), NumberStyles.Float, _decimalNumberFormat)


            ' Cell i goes to run.Curves(i - 1). This relies on the curves being in header order
            ' and on no row having more cells than the header.
            For columnIndex = 1 To rowValues.Length - 1

                'Curve object containing curve events
                CType(run.Curves(columnIndex - 1), Curve).AppendDataPoint(xValue, Double.Parse(rowValues(columnIndex), NumberStyles.Float, _decimalNumberFormat))
            Next

            _progressForm.Progress = rowIndex
        Next

        'Identify curves without data and remove them.
        For Each curve In run.Curves
            If curve.NumberOfPoints = 0 Then
                excludeCurves.Add(curve)
            End If
        Next

        'Remove all curves without data.
        run.RemoveCurves(excludeCurves)
        Return run
    End Function

    ''' <summary>
    ''' Adds only curves that got at least one point. Before adding each one, it lets the run give
    ''' it a name unique within that run, so blocks that reuse a header name can coexist.
    ''' </summary>
    Private Sub AddCurvesToRun(ByVal run As Run, ByVal curves As Hashtable)
        Dim tempCurve As Curve
        Dim curveName As String
        For Each tempCurve In curves.Values()
            If tempCurve.NumberOfPoints > 0 Then
                curveName = tempCurve.Name
                tempCurve.Name = run.GetUniqueCurveName(curveName)
                run.AddCurve(tempCurve)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns True and the number when the cell at index exists and parses with the current
    ''' format. On a failed parse TryParse sets value to 0; when the index is past the last cell,
    ''' value is left untouched.
    ''' </summary>
    Private Function GetColumnValue(ByVal data As String, ByVal index As Integer, ByRef value As Double) As Boolean
        Dim splitted() As String = data.Split(Chr(9))
        If index > splitted.Length - 1 Then
            Return False
        Else
            Return Double.TryParse(splitted(index), NumberStyles.Float, _decimalNumberFormat, value)
        End If

    End Function

    ''' <summary>
    ''' True as soon as one tab-separated cell parses as a number: "Time\t0.5" gives True and "X\tY"
    ''' gives False.
    ''' </summary>
    Private Function RowContainsNumericValue(ByVal data As String) As Boolean
        Dim dataValue As Double
        For Each value As String In data.Split(Chr(9))
            If Double.TryParse(value, NumberStyles.Float, _decimalNumberFormat, dataValue) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Scans each pair of neighbouring cells and returns a table from X column index to a new empty
    ''' Curve. A pair opens a curve when both cells are non-empty, neither is numeric, and one of
    ''' three tests holds. They may be "X" and "Y" in any case, giving the name "curve". They may
    ''' differ only in their last character, "A.x"/"A.y" giving "A". Or they may differ only in
    ''' their first, "x_A"/"y_A" giving "A". Each curve gets the next color of a rotator that
    ''' restarts for every header row.
    ''' </summary>
    Private Function ParseTabbedHeaderRow(ByVal header As String, ByVal runId As String) As Hashtable
        Dim id As String
        Dim colorRotator As New ColorRotator
        Dim currCol As String
        Dim nextCol As String
        Dim curveIndex As Integer
        Dim retVal As New Hashtable
        Dim specialCurveIdentifier As String = Nothing
        Dim columns() As String = header.Split(Chr(9))
        Dim isCurveHeader As Boolean
        Dim curveColumn As Integer
        Dim ids As New ArrayList
        ' A single cell cannot hold both an X and a Y column, so the empty table is returned and
        ' the block contributes nothing.
        If columns.Length < 2 Then
            'One column only, can not contain a valid curve.
            Return retVal

        End If
        For i As Integer = 0 To columns.Length - 2
            currCol = columns(i).Trim()
            nextCol = columns(i + 1).Trim()

            If (currCol.Length < 1) OrElse (nextCol.Length < 1) Then
                ' No column value to process
                isCurveHeader = False

            ElseIf IsNumeric(currCol) OrElse IsNumeric(nextCol) Then
                ' Has the header any numeric value (then its not a new header)
                isCurveHeader = False

            ElseIf currCol.ToUpper().Equals("X") AndAlso nextCol.ToUpper().Equals("Y") Then
                ' Is the first coloumn X and the second Y?
                isCurveHeader = True
                curveColumn = i
                specialCurveIdentifier = "curve"

            ElseIf currCol.Length() >= 3 AndAlso currCol.Substring(0, currCol.Length() - 1).Equals(nextCol.Substring(0, nextCol.Length() - 1)) Then
                ' OK, the custom header has a '.x' and '.y' at the end..
                isCurveHeader = True
                curveColumn = i
                If currCol.ToUpper().EndsWith("_X") Then
                    ' Both branches drop the last two characters, so "A_x" and "A.x" both give
                    ' "A".
                    specialCurveIdentifier = currCol.Substring(0, currCol.Length() - 2)
                Else
                    specialCurveIdentifier = currCol.Substring(0, currCol.Length() - 2)
                End If

            ElseIf currCol.Length() >= 3 AndAlso currCol.Substring(1, currCol.Length() - 1).Equals(nextCol.Substring(1, nextCol.Length() - 1)) Then
                ' OK, the custom header has a 'x_' and 'y_' at the beginning..
                isCurveHeader = True
                curveColumn = i
                If currCol.ToUpper().StartsWith("X_") Then
                    ' Both branches drop the first two characters, so "x_A" and "x.A" both give
                    ' "A".
                    specialCurveIdentifier = currCol.Substring(2, currCol.Length() - 2)
                Else
                    specialCurveIdentifier = currCol.Substring(2, currCol.Length() - 2)
                End If

            Else
                ' if not matched, proceed to the next column pair
                isCurveHeader = False
            End If

            If isCurveHeader Then
                ' Create the new curve name with the heading found 
                'in the specialCurveIdentifier
                id = specialCurveIdentifier
                curveIndex = 2
                While ids.Contains(id)
                    id = specialCurveIdentifier & "(" & curveIndex.ToString() & ")"
                    curveIndex += 1
                End While
                ids.Add(id)
                ' The key is the X column; the data loop reads Y from the column after it.
                retVal.Add(curveColumn, New Curve(id, "", runId, colorRotator.GetNextColor()))
            End If
        Next

        Return retVal
    End Function

#End Region

#Region "Special file formats"

#Region "LTExport"
    ''' <summary>
    ''' Reads an export by first letting CreateLTExportRun read the header lines and classify the
    ''' file. When it reports the curve-section layout, the curves come from CreateLTExportCurves;
    ''' otherwise they come from the row table read by CreateLTRawExportCurves. An instrument type
    ''' is written only when no "Property" rows were found.
    ''' </summary>
    Private Function ParseLTExportFile(ByVal path As String, ByVal fileContent As String) As Run
        Dim run As New Run
        Dim xyExportFile As Boolean, is_TD_Export As Boolean
        'Create the run.
        run = CreateLTExportRun(path, fileContent, xyExportFile, is_TD_Export)
        'Add the curves: if an xy export file, then use specific raw method, otherwise call the standard method:
        If xyExportFile Then
            run.AddCurves(CreateLTExportCurves(fileContent, run.ID))
        Else
            run.AddCurves(CreateLTRawExportCurves(fileContent, run.ID))
        End If

        'Add optional properties
        'Timedrive files contains this header "Analysis program". That property
        'isn't taken care of in the CreateLTExportRun method.
        If Not is_TD_Export Then ' = Is the run an XY export or from other platform.
            run.UpdatePropertyValue(run.GetMandatoryPropertyName(Run.MandatoryRunProperties.Instrument_type), "LigandTracer")
        End If

        Return run
    End Function

    ''' <summary>
    ''' Reads a table in which each data row holds a step label in cell 0, the time in cell 2 and
    ''' one signal per position from cell 3 on. Rows up to the header that starts with "name" are
    ''' skipped. A curve is created the first time a column is seen, named "Position 0", "Position
    ''' 1" and so on. When the label's part before the colon changes, every curve gets an event at
    ''' that row's time, named by the label's text after "|". Example: labels "1:0|Baseline",
    ''' "1:5|Baseline", "2:0|Assoc" give event "Baseline" at the first row and event "Assoc" at the
    ''' third.
    ''' </summary>
    Private Function CreateLTRawExportCurves(ByVal fileContent As String, ByVal runId As String) As ArrayList
        Dim isNewEvent As Boolean
        ' The starting label's key is "0", so a first data row whose key is also "0" starts no
        ' event.
        Dim currEvent As String = "0:0 |Start"
        Dim row() As String
        Dim curveList As New ArrayList
        Dim curve As Curve
        Dim eventName As String
        Dim dataFound As Boolean = False
        Dim rowCounter As Integer = 0

        'Sanitize line endings
        fileContent = fileContent.Replace(vbCr & vbLf, Chr(10))
        fileContent = fileContent.Replace(Chr(13), Chr(10))

        Dim rows() As String = fileContent.Trim().Split(Chr(10))

        Dim currentRow As String
        _progressForm.ProgressMax = rows.Length
        For rowIndex As Integer = 0 To rows.Length - 1
            currentRow = rows(rowIndex)
            _progressForm.Progress = rowCounter

            If currentRow.ToLower().StartsWith("name") Then
                'The data rows start after the header row.
                dataFound = True
            ElseIf dataFound Then
                'Datarows here
                row = currentRow.Trim().Split(Chr(9))
                'Set the new event
                'Using the part before ":" in currEvent, checks for new event.
                If Not currEvent.Substring(0, currEvent.IndexOf(":")).Equals(row(0).Substring(0, row(0).IndexOf(":"))) Then
                    currEvent = row(0)
                    isNewEvent = True
                Else
                    isNewEvent = False
                End If
                Dim timeValue As Double = Double.Parse(row(2), NumberStyles.Float, _decimalNumberFormat)
                'Data columns from index 3 to end in each row contains XPR36 signals
                For i As Integer = 3 To row.Length - 1
                    Dim dataStr_value As String
                    Dim signalValue As Double
                    ' A row with more signal cells than any row before it adds curves for the new
                    ' columns.
                    If (i - 3) > curveList.Count - 1 Then
                        'The number of columns is based on the first row of data.
                        curve = New Curve("Position " & (i - 3).ToString(), "", runId)
                        curveList.Add(curve)
                    Else
                        curve = CType(curveList.Item(i - 3), Curve)
                    End If
                    dataStr_value = row(i)
                    signalValue = Double.Parse(dataStr_value, NumberStyles.Float, _decimalNumberFormat)
                    'Add datapoint
                    curve.AppendDataPoint(timeValue, signalValue)

                    'Add the event to the curve when a new event starts
                    If isNewEvent Then
                        ' GetUniqueEventName keeps names apart when the same step name comes back
                        ' later in the run.
                        eventName = curve.GetUniqueEventName(currEvent.Substring(currEvent.IndexOf("|") + 1))
                        curve.AddCurveEvent(New CurveEvent(eventName, timeValue, curve))
                    End If
                Next
            End If
            rowCounter += 1
        Next
        Return curveList
    End Function


    ''' <summary>
    ''' Cuts the text into sections, one per "Curve\t&lt;number&gt;" marker, and turns each section
    ''' into a curve. Each section runs to the next marker, and the last runs to the end. The loop
    ''' covers all sections but the last, and the leftover loop index then points at the last
    ''' marker. Example: 3 markers give curvSectionCount 1, the loop reads sections 0 and 1, and i
    ''' ends at 2 for the third. A single marker gives 0, and the loop reads its section to the end.
    ''' Sections that are not plain curves return Nothing and use up no color or symbol.
    ''' </summary>
    Private Function CreateLTExportCurves(ByVal fileContent As String, ByVal runId As String) As ArrayList
        Dim curveList As New ArrayList
        Dim colorRotator As New ColorRotator
        Dim curveSection As String
        Dim curvSectionCount As Integer

        'Identify Each section of the file (curve)
        Dim symbolRotator As New ColorSymbolRotator
        'The search is done to find how many curves that is contained in 
        'the file.
        Dim curvMatchColl As MatchCollection = Regex.Matches(fileContent, "Curve\t\d+")

        'Handle files with no curves.
        If curvMatchColl.Count = 0 Then
            Return New ArrayList()
        Else
            ' The last section is left for the block after the loop, so the loop stops one marker
            ' short of it.
            curvSectionCount = curvMatchColl.Count - 2

            'handle Curv-files without a second curvesection.
            If curvSectionCount < 0 Then

                curvSectionCount = 0

            End If
        End If

        'The progress bar counts number of finished curves.
        _progressForm.ProgressMax = curvSectionCount

        'Each iteration works on one curve the last iteration is done temporary in
        'the loop as well, the mechanism uses the index stored in curvMatchColl.
        Dim i As Integer
        For i = 0 To curvSectionCount

            'Update the progress bar the progress is based on curves.
            _progressForm.Progress = i

            'Add the next curve to the list, if the slice contains data.
            If curvMatchColl.Count > 1 Then
                curveSection = fileContent.Substring(curvMatchColl(i).Index, curvMatchColl(i + 1).Index - curvMatchColl(i).Index)
            Else
                curveSection = fileContent.Substring(curvMatchColl(i).Index)
            End If

            Dim curve As Curve

            curve = CreateLTExportCurve(curveSection, runId)

            If curve IsNot Nothing Then

                curve.ZedGraphColor = colorRotator.GetNextColor
                curve.ZedGraphSymbol = symbolRotator.NextSymbol()
                curveList.Add(curve)

            End If

        Next

        'handles the last curvessection if it exists
        If curvMatchColl.Count > 1 Then
            'Add the next curve to the list, if the slice contains data.

            curveSection = fileContent.Substring(curvMatchColl(i).Index)
            Dim curve As Curve
            curve = CreateLTExportCurve(curveSection, runId)

            If curve IsNot Nothing Then
                curve.ZedGraphColor = colorRotator.GetNextColor()

                curve.ZedGraphSymbol = symbolRotator.NextSymbol()
                curveList.Add(curve)

            End If
        End If

        Return curveList

    End Function

    ''' <summary>
    ''' Reads one curve section. Each field is found by a look-behind for its label and a tab, and
    ''' the match runs to the end of the line, so Trim removes any trailing carriage return. Only
    ''' sections whose type is "curve", in any case, give a Curve; other types return Nothing.
    ''' Events listed in the section are added, and when there are none, a "Start" event is put at
    ''' the first data point's X.
    ''' </summary>
    Private Function CreateLTExportCurve(ByVal curveSection As String, ByVal runId As String) As Curve
        ' curveSection is the code between and including: "Curve name" TAB the name followed by a TAB and at the
        ' end of the code just before "Curve name" appears the next curve...

        Dim curveName As String = Nothing
        Dim match As Match
        Dim matchColl As MatchCollection
        Dim regCurveName As String
        Dim curveType As String = "curve"
        Dim isFirstPoint As Boolean = True
        Dim regCurveNumeric As String
        Dim curveProtected As Boolean
        Dim regLigand1 As String
        Dim regLigandConc As String
        Dim regTarget As String
        Dim regDescription As String
        Dim regEvent As String

        Dim xValue As Double
        Dim yValue As Double

        'Read curvename.
        regCurveName = "(?<=Curve name\t).*"
        match = Regex.Match(curveSection, regCurveName)
        If match.Success Then
            curveName = match.Value.Trim()
        End If

        'Identify if the curve is protected
        regCurveName = "(?<=Curve protected\t).*"
        match = Regex.Match(curveSection, regCurveName)
        If match.Success Then
            curveProtected = Boolean.Parse(match.Value.Trim())
        End If

        'Read curvetype. Old files does not have curvetype so use the curvename to find 
        ' the scatterplot.
        regCurveName = "(?<=Curve type\t).*"
        match = Regex.Match(curveSection, regCurveName)
        If match.Success Then
            curveType = match.Value.Trim()
        End If

        'The ending curvename "LevelIndicator" is necessary for the
        'old datafiles.
        If curveName.EndsWith("LevelIndicator") = True Then
            curveType = "scatter"
        End If

        Dim curve As Curve

        'Read Data for Curves and scatterplots
        If curveType.ToUpper().Equals("CURVE") Then
            curve = New Curve(runId)
            curve.Name = curveName
        Else
            'Handling scatter plots, with "Curve type=scatter" are not read 
            'and are represented with null.
            Return Nothing

        End If

        regLigand1 = "(?<=Curve ligand\t).*"
        match = Regex.Match(curveSection, regLigand1)
        If match.Success Then
            curve.Ligand = match.Value.Trim()
        End If

        'Get the ligand concentration
        regLigandConc = "(?<=Curve concentration \(M\)\t).*"
        match = Regex.Match(curveSection, regLigandConc)
        If match.Success Then
            Dim dataString As String
            dataString = match.Value.Trim()
            ' An empty concentration cell means 0 rather than a parse error.
            If dataString.Length = 0 Then
                curve.LigandConcentration = 0
            Else
                curve.LigandConcentration = Double.Parse(dataString, NumberStyles.Any, _decimalNumberFormat)
            End If

        End If


        'Get the Target
        regTarget = "(?<=Curve target\t).*"
        match = Regex.Match(curveSection, regTarget)
        If match.Success Then
            curve.Target = match.Value.Trim()
        End If

        'Get the Description
        regDescription = "(?<=Curve description\t).*"
        match = Regex.Match(curveSection, regDescription)
        If match.Success Then
            curve.Description = match.Value.Trim()
        End If

        'Get the events
        regEvent = "(?<=Curve event\t).*"
        matchColl = Regex.Matches(curveSection, regEvent)
        Dim strings() As String
        For Each match In matchColl
            ' Each event line after its label reads "<time>\t<name>", so cell 0 is parsed as the
            ' time and cell 1 is used as the name.
            strings = match.Value.Split(Chr(9))
            curve.AddCurveEvent(New CurveEvent(strings(1), Double.Parse(strings(0), NumberStyles.Float, _decimalNumberFormat), curve), True)
            ' Any listed event stops the automatic "Start" event below.
            isFirstPoint = False
        Next

        'Get the Data
        ' Gets all x-values and y-values from the current curve code
        regCurveNumeric = "(?<x>-?\d[,.\dE+-]*)\t(?<y>-?\d[,.\dE+-]*)"
        matchColl = Regex.Matches(curveSection, regCurveNumeric, RegexOptions.IgnoreCase)
        For Each match In matchColl

            ' A token the pattern accepts but TryParse rejects, such as "1.2.3", becomes
            ' Double.MaxValue instead of dropping the point.
            If Not Double.TryParse(match.Groups("x").Value, NumberStyles.Float, _decimalNumberFormat, xValue) Then
                xValue = Double.MaxValue
            End If

            If Not Double.TryParse(match.Groups("y").Value, NumberStyles.Float, _decimalNumberFormat, yValue) Then
                yValue = Double.MaxValue
            End If

            curve.AppendDataPoint(xValue, yValue)

            If isFirstPoint = True Then
                curve.AddCurveEvent(New CurveEvent("Start", xValue, curve))
                isFirstPoint = False
            End If
        Next match

        Return curve
    End Function

    ''' <summary>
    ''' Calls CreateLTExportRun only to see whether it returns a run. The run is thrown away, but
    ''' the call still sets _decimalNumberFormat from the file.
    ''' </summary>
    Private Function IsFileLTExport(ByVal path As String, ByVal fileContent As String) As Boolean
        'Make an informative, but less restrictive check.
        If fileContent.Length = 0 Then
            Return False
        End If
        Dim xyExportFile, tdExportFile As Boolean
        If CreateLTExportRun(path, fileContent, xyExportFile, tdExportFile) Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Reads the header lines into a new run and classifies the file through the two ByRef flags.
    ''' The result is Nothing unless one of two conditions holds: "Plot name" and "Plot xlabel"
    ''' lines are both present, or a "TimeFromStart" line is present without a "Plot ylabel" line.
    ''' In the second case xyExportFile comes back False. isTDExport is True when any "Property"
    ''' line was read. Example: Plot name, Plot xlabel "Time (s)" and Plot ylabel "CPS" give a run
    ''' with unit seconds, y label "Signal (CPS)" and xyExportFile True.
    ''' </summary>
    Private Function CreateLTExportRun(ByVal path As String, ByVal fileContent As String, ByRef xyExportFile As Boolean, ByRef isTDExport As Boolean) As Run  ' This part of TraceDrawer reads the header information on top of the LT file
        Dim filenameMatch As Match
        Dim indexOfFirstDataRow As Integer
        Dim indexOfDataRowAfter1Curve As Integer
        Dim retVal As Run = Nothing
        Dim fileContainHeaders As Boolean = False

        'Creates calculates the predefined file properties:
        'Description
        'X-axis unit, (labled and default)
        'Y axis labels
        'All other header properties if any.
        isTDExport = False ' = true for TimeDriveExport file
        'Instantiate the run and use that for validation of this file,
        'use a helper function, remove the run if not valid.
        retVal = New Run(path, True, Global._preferences.ChartFontInfoClone, Global._preferences.ChartAxisInfoClone)
        fileContainHeaders = True
        xyExportFile = True

        'Find the start position of the datarows, the <lf> after the last X Y in a XY-file.
        indexOfFirstDataRow = fileContent.IndexOf("X" & Chr(9) & "Y")
        indexOfFirstDataRow += ("X" & Chr(9) & "Y" & Chr(10)).Length

        Dim curvMatchColl As MatchCollection = Regex.Matches(fileContent, "Curve\t\d+")
        Dim firstData As String

        'Get the number format from the first data row = one x,y-data pair
        If curvMatchColl.Count() > 1 Then
            indexOfDataRowAfter1Curve = curvMatchColl(1).Index
            firstData = fileContent.Substring(indexOfFirstDataRow, indexOfDataRowAfter1Curve - indexOfFirstDataRow)
        Else
            firstData = fileContent.Substring(indexOfFirstDataRow)

        End If

        SetupDecimalNumberFormat(firstData)

        'Look for the general LTExport information if any.
        'Get the filename
        filenameMatch = Regex.Match(fileContent, "(?<=Result filename\t).*")
        'If file has no filename the it is not a valid LTExportFile.
        If filenameMatch.Success Then
            retVal.Description = "Exported from: " & filenameMatch.Value.Trim()
            fileContainHeaders = fileContainHeaders And True
            xyExportFile = xyExportFile And True
        End If

        'Add The displayname. Timedrive contains "plot name", XY-files uses 
        'resultname.
        'The displayname is always available in the header while the filename is not available
        'for XY and TS - exported files.
        filenameMatch = Regex.Match(fileContent, "(?<=Plot name\t).*")
        If filenameMatch.Success Then
            retVal.DisplayName = filenameMatch.Value.Trim()
            fileContainHeaders = False
        Else
            xyExportFile = False
        End If
        ' set original filename
        If Not retVal Is Nothing Then retVal.DisplayName = IO.Path.GetFileName(retVal.Filename)

        'Get the x-axis label. Only Timedrive files contains this info. For Pheast, there is TimeFromStart...
        filenameMatch = Regex.Match(fileContent, "(?<=Plot xlabel\t).*")
        If filenameMatch.Success Then
            retVal.XAxisLabel = filenameMatch.Value.Trim()

            ' The cases are tried in order: a label holding "(h)" is hours, then "(min)", "(s)"
            ' and "(days)" are checked. A label with none of them gives Other.
            Select Case True
                Case (filenameMatch.Value.IndexOf("(h)") <> -1)
                    retVal.XAxisUnit = Run.XAxisUnits.Hours
                Case (filenameMatch.Value.IndexOf("(min)") <> -1)
                    retVal.XAxisUnit = Run.XAxisUnits.Minutes
                Case (filenameMatch.Value.IndexOf("(s)") <> -1)
                    retVal.XAxisUnit = Run.XAxisUnits.Seconds
                Case (filenameMatch.Value.IndexOf("(days)") <> -1)
                    retVal.XAxisUnit = Run.XAxisUnits.Days
                Case Else
                    retVal.XAxisUnit = Run.XAxisUnits.Other
            End Select

            fileContainHeaders = False ' corrected for XY-files from TimeDrive...
            xyExportFile = xyExportFile And True
        Else
            xyExportFile = False
        End If

        'Get the x-axis label and unit. XY-Files and TS - Files from Pheast 232 contains only this info
        filenameMatch = Regex.Match(fileContent, "(TimeFromStart).*")
        If filenameMatch.Success Then
            retVal.XAxisLabel = filenameMatch.Value.Trim()

            Select Case True
                Case (filenameMatch.Value.IndexOf("(h)") <> -1)
                    retVal.XAxisUnit = Run.XAxisUnits.Hours
                Case (filenameMatch.Value.IndexOf("(min)") <> -1)
                    retVal.XAxisUnit = Run.XAxisUnits.Minutes
                Case (filenameMatch.Value.IndexOf("(s)") <> -1)
                    retVal.XAxisUnit = Run.XAxisUnits.Seconds
                Case (filenameMatch.Value.IndexOf("(days)") <> -1)
                    retVal.XAxisUnit = Run.XAxisUnits.Days
                Case Else
                    retVal.XAxisUnit = Run.XAxisUnits.Other
            End Select

            ' Only the TimeFromStart test sets fileContainHeaders to True, and a later "Plot
            ' ylabel" line sets it back to False.
            fileContainHeaders = True
            xyExportFile = xyExportFile And True
        Else
            fileContainHeaders = False
        End If


        'Add the y-axis label.
        filenameMatch = Regex.Match(fileContent, "(?<=Plot ylabel\t).*")
        If filenameMatch.Success Then
            retVal.YAxisLabel = String.Format("Signal ({0})", filenameMatch.Value.Trim())
            fileContainHeaders = False
            xyExportFile = xyExportFile And True
        End If

        'Add the optional properties, the properties starts with Property[tab]
        '                                                       property[<opt>-value]
        Dim properties() As String

        Dim dateTime As DateTime
        ' matchColl Includes all headerrows within the .xpr to be exchanged.
        Dim matchColl As MatchCollection = Regex.Matches(fileContent, "(?<=Property\t).*")
        ' Each "Property" line reads "<name>\t<value>". Names are compared without regard to case,
        ' and every property is added to or updated on the run.
        For Each filenameMatch In matchColl
            properties = filenameMatch.Value.Split(CChar(Chr(9)))

            'Validate the header values for the runDateTime before
            'conveting it to short version of date and time.
            If properties(0).ToLower.Equals("Analysis date".ToLower) Then
                ' A value that parses as a date is rewritten in the current culture's short date
                ' and time; one that does not is stored as it stands.
                If DateTime.TryParse(properties(1).Trim(), dateTime) Then
                    'Assuming that the end date extension was accepted
                    'beforehand it will have the same extension this time.
                    retVal.UpdateOrAddPropertyValue(properties(0), dateTime.ToShortDateString() & " " & dateTime.ToShortTimeString(), True)
                Else
                    retVal.UpdateOrAddPropertyValue(properties(0), properties(1).Trim(), True)
                End If

            ElseIf properties(0).ToLower.Equals("Analysis temp".ToLower) Then
                'Fail safe in case of numeric problem (InvariantCulture) in Windows setup:
                retVal.UpdateOrAddPropertyValue(properties(0), Double.Parse(properties(1), NumberStyles.Any, _decimalNumberFormat).ToString(Global._preferences.NumberFormat), True)
            Else
                retVal.UpdateOrAddPropertyValue(properties(0), properties(1), True)
            End If
            isTDExport = True
        Next

        ' Neither layout was recognised, so the run is dropped and the caller sees Nothing.
        If Not xyExportFile AndAlso Not fileContainHeaders Then
            'Not all properties where valid, the file
            'can not be a valid LTExportFile.
            retVal = Nothing
        Else
            ' When fileContainHeaders is still True, the file is read as a row table even if the
            ' Plot name and Plot xlabel lines were also found.
            If fileContainHeaders Then
                xyExportFile = False
            End If
        End If

        Return retVal
    End Function
#End Region

#Region "Generic tabbed file"


    ''' <summary>
    ''' Returns one string array per line, split on tabs, reading until the first empty line.
    ''' </summary>
    Private Function ReadTabbedFile(ByVal stream As StreamReader) As ArrayList
        Dim fileValues As New ArrayList
        Dim rowData() As String
        Dim line As String

        line = stream.ReadLine()
        While line.Length > 0
            rowData = line.Split(Chr(9))
            fileValues.Add(rowData)

            line = stream.ReadLine()
        End While

        Return fileValues
    End Function

    ''' <summary>
    ''' Sets up the chart once: title, fixed font sizes, no legend and no zero lines. A grace of
    ''' 0.01 adds one percent of the data range on each side of both axes, so points at the extremes
    ''' do not sit on the axis frame. Data from 0 to 100 gets about 1 unit of margin at each end
    ''' before ZedGraph picks its step values.
    ''' </summary>
    Private Sub InitiateChart()
        _chart.GraphPane.Title.Text = _run.Filename
        _chart.GraphPane.IsFontsScaled = False

        _chart.GraphPane.Legend.IsVisible = False

        'Disable all values
        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.XAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.XAxis.Scale.MaxGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MaxGrace = 0.01

    End Sub

#End Region

#End Region

#Region " Run "

    Private Function CheckInstrumentTypeFluo(ByVal id As String) As Boolean
        ' IsMatch finds the pattern anywhere in the id, not only at its start.
        Dim fluoCheck As New Regex("\D{4}04")
        Return fluoCheck.IsMatch(id)
    End Function

    ''' <summary>
    ''' Builds the run that showDialog returns: a clone of _run with the name and description from
    ''' the text boxes and only the checked curves. The curves keep the list's current order, which
    ''' follows any column sort, and they are the Tag objects from the list, not copies from the
    ''' clone. Start alignment is applied with Translation(..., True), so it becomes part of the
    ''' data. For example, a first point (12.5, 0.30) with both boxes checked is shifted by (-12.5,
    ''' -0.30) to start at (0, 0).
    ''' </summary>
    Private Function CreateRun() As Run
        'Commit all changes in the chartcontrols curves back into the run.
        Dim includedCurveList As New ArrayList
        Dim item As ListViewItem
        Dim curve As Curve
        Dim retVal As Run = CType(_run.Clone, Run)

        retVal.DisplayName = _nameTextbox.Text
        retVal.Description = _descriptionTextBox.Text

        'Add the currvies to the verified curve list.
        For Each item In _curvesListViewEx.CheckedItems
            curve = CType(item.Tag, Curve)

            If curve Is Nothing Then
                Throw New System.Exception("Create Run - Curve not found: " & curve.Name)
            End If

            ' Clears the selection flag so no returned curve still carries the selected state.
            curve.ZedGraphSelected = False

            If _xZeroCheckBox.Checked AndAlso _yZeroCheckBox.Checked Then
                ' Apply the alignment to the start values
                '- Must be done before the Y-alignment becomes relative tothe offset
                curve.Translation(-curve.XArray(0), -curve.YArray(0), True)
            ElseIf _xZeroCheckBox.Checked Then
                ' X at zero.
                ' Apply the alignment to the start values
                '- Must be done before the Y-alignment becomes relative tothe offset
                curve.Translation(-curve.XArray(0), 0, True)
            ElseIf _yZeroCheckBox.Checked Then
                ' Y at zero.
                curve.Translation(0, -curve.YArray(0), True)
            End If

            includedCurveList.Add(curve)
        Next

        'Add the currvies to the new run and return it.
        retVal.RemoveAllCurves()
        retVal.AddCurves(includedCurveList)
        retVal.AllowCurveAdd = False

        Return retVal
    End Function

    ''' <summary>
    ''' Copies _run into the property controls, with the name box showing the display name without
    ''' its extension. SelectedItem can take the enum value directly because the combo box is bound
    ''' to the enum's values. Property grid edits come back through PropertyValueChanged.
    ''' </summary>
    Private Sub UpdateProperties()
        Dim postFix As String = ""
        _nameTextbox.Text = System.IO.Path.GetFileNameWithoutExtension(_run.DisplayName) & postFix
        _descriptionTextBox.Text = _run.Description
        _yAxisUnitTextBox.Text = _run.YAxisLabel
        _xAxisUnitComboBox.SelectedItem = _run.XAxisUnit
        _runPropertyGrid.SelectedObject = _run.GetPropertyCollection(False)
        _runPropertyGrid.Refresh()
    End Sub

    ''' <summary>
    ''' Puts the run's display name and axis labels on the chart. Edits of name or units pass False
    ''' and only relabel; True also rebuilds the curve list through DrawCurves.
    ''' </summary>
    Private Sub UpdateChart(ByVal redrawCurves As Boolean)
        _chart.GraphPane.Title.Text = _run.DisplayName
        _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
        _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel

        If redrawCurves Then
            DrawCurves()
        End If

        _chart.Refresh()
    End Sub

    ''' <summary>
    ''' Clears both the curve list and the graph object list, so any text object such as _coords is
    ''' removed too. It then adds the ZedGraph curve of every list item, checked or not, in list
    ''' order. The axis titles are set only when the list had at least one item.
    ''' </summary>
    Private Sub DrawCurves()
        Dim item As ListViewItem
        Dim curve As Curve = Nothing
        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()
        For Each item In _curvesListViewEx.Items
            curve = CType(item.Tag, Curve)
            _chart.GraphPane.CurveList.Add(curve.ZedGraphCurve)
        Next

        If curve IsNot Nothing Then
            _chart.GraphPane.XAxis.Title.Text = _run.XAxisLabel
            _chart.GraphPane.YAxis.Title.Text = _run.YAxisLabel
        End If
    End Sub

    ''' <summary>
    ''' Absolute form, e.g. "(10,2)", with both values in the preference number format.
    ''' </summary>
    Private Sub UpdateCoords(ByVal xCoord As Double, ByVal yCoord As Double)
        _coords.Text = String.Format("({0},{1})", xCoord.ToString(Global._preferences.NumberFormat), yCoord.ToString(Global._preferences.NumberFormat))
    End Sub
    ''' <summary>
    ''' Relative form: the press point, then the offset from it. A press at (10,2) with the pointer
    ''' at (15,2.5) gives "(10,2) : (5,0.5)".
    ''' </summary>
    Private Sub UpdateCoords(ByVal xBase As Double, ByVal yBase As Double, ByVal relativeX As Double, ByVal relativeY As Double)
        _coords.Text = String.Format("({0},{1}) : ({2},{3})", xBase.ToString(Global._preferences.NumberFormat), yBase.ToString(Global._preferences.NumberFormat), relativeX.ToString(Global._preferences.NumberFormat), relativeY.ToString(Global._preferences.NumberFormat))
    End Sub


    ''' <summary>
    ''' Resets the axes to the full data range with ZoomOutAll and RestoreScale, and clears the zoom
    ''' history. With keepZoomStack, the current view is pushed and the stack copied first;
    ''' afterwards the copied states are pushed back and one is popped onto the pane. With False the
    ''' history ends empty, so a later double click has nothing to undo.
    ''' </summary>
    Private Sub ZoomToExtents(ByVal keepZoomStack As Boolean)
        'Clear the current zoom Stack and do a full AxisChange
        Dim tempStack As ZoomStateStack = Nothing
        Dim i As Integer
        If keepZoomStack Then
            _chart.GraphPane.ZoomStack.Push(_chart.GraphPane, ZoomState.StateType.Zoom)
            tempStack = _chart.GraphPane.ZoomStack.Clone()
        End If

        _chart.ZoomOutAll(_chart.GraphPane)
        _chart.RestoreScale(_chart.GraphPane)

        _chart.Invalidate()
        _chart.GraphPane.ZoomStack.Clear()

        If keepZoomStack Then
            For i = 0 To tempStack.Count - 1
                _chart.GraphPane.ZoomStack.Push(tempStack(i))
            Next
            _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
        End If

        _chart.Refresh()
    End Sub

#End Region

#Region " Event handlers "

    ''' <summary>
    ''' Disables the whole form and shows a wait cursor during long operations. Enabling again also
    ''' gives the form focus.
    ''' </summary>
    Private Sub EnableGUI(ByVal enable As Boolean)
        'Handles the enabling and disabling of the GUI.
        If enable Then
            Cursor = Cursors.Default
            Me.Enabled = True
            Me.Focus()
        Else
            Cursor = Cursors.WaitCursor
            Me.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Spreadsheet-like movement while a cell is open. Tab, and Right at the end of the text,
    ''' commit and move to the next column, or to column 1 of the next row. Left at the start of the
    ''' text moves back down to column 1, then to the last column of the previous row. Up, Down and
    ''' Enter keep the column and change the row. Every move happens only when EndEditing(True)
    ''' returns True, and column 0 is never entered.
    ''' </summary>
    Private Sub _editingControl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _listViewEditTextbox.KeyDown
        'Handles key events when editing the cells.
        Dim item As ListViewItem
        Dim subitemIndex As Integer
        Dim textIndex As Integer

        ' Handled keys are kept from the text box. Keys marked as not handled below reach it, so
        ' arrows inside the text still move the caret.
        Dim handled As Boolean = True 'The bulk part of the keys should be handled.

        Try
            Dim multiSelect As Boolean
            Dim itemcount As Integer
            Dim subItemCount As Integer

            ' Compared with equality, so only Shift alone or Control alone counts; both together
            ' do not. With either one held, the new row is added to the selection instead of
            ' replacing it.
            multiSelect = ((e.Modifiers = Keys.Shift) Or (e.Modifiers = Keys.Control))
            item = _curvesListViewEx.LastEditedItem
            subitemIndex = _curvesListViewEx.LastEditedSubItem
            itemcount = _curvesListViewEx.Items.Count
            subItemCount = item.SubItems.Count

            ' Handle moving around with arrow keys when editing value.
            ' Start editing and set value in next cell
            textIndex = _listViewEditTextbox.SelectionStart

            ' Handle keys
            Select Case e.KeyCode
                Case Keys.Tab
                    If _curvesListViewEx.EndEditing(True) Then
                        If subitemIndex < subItemCount - 1 Then
                            ' Inside column move: Edit next column
                            _editedColumn = subitemIndex + 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subitemIndex + 1)
                        ElseIf item.Index + 1 < itemcount Then
                            ' Last column in row: Edit next row, first relevant column
                            If Not multiSelect Then
                                _curvesListViewEx.SelectedItems.Clear()
                            End If
                            _curvesListViewEx.Items(item.Index + 1).Selected = True
                            _editedColumn = 1
                            _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index + 1), 1)
                        End If
                    End If
                Case Keys.Right
                    If _listViewEditTextbox.Text.Length > textIndex Then
                        'Move within text
                        handled = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            If subitemIndex < subItemCount - 1 Then
                                ' Inside column move: Edit next column
                                _editedColumn = subitemIndex + 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subitemIndex + 1)
                            ElseIf item.Index + 1 < itemcount Then
                                ' Last column in row: Edit next row, first relevant column
                                If Not multiSelect Then
                                    _curvesListViewEx.SelectedItems.Clear()
                                End If
                                _curvesListViewEx.Items(item.Index + 1).Selected = True
                                _editedColumn = 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index + 1), 1)
                            End If
                        End If
                    End If
                Case Keys.Left
                    If textIndex <> 0 Then
                        'Move within text
                        handled = False
                    Else
                        If _curvesListViewEx.EndEditing(True) Then
                            If subitemIndex > 1 Then
                                ' Inside column move: Edit previous column
                                _editedColumn = subitemIndex - 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, item, subitemIndex - 1)
                            ElseIf item.Index > 0 Then
                                ' First editable column, edit last column in previous row
                                If Not multiSelect Then
                                    _curvesListViewEx.SelectedItems.Clear()
                                End If
                                _curvesListViewEx.Items(item.Index - 1).Selected = True
                                _editedColumn = subItemCount - 1
                                _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index - 1), subItemCount - 1)
                            End If
                        End If
                    End If
                Case Keys.Up
                    ' AndAlso calls EndEditing first every time. On the top row, or when the
                    ' commit is refused, focus goes back to the list instead.
                    If _curvesListViewEx.EndEditing(True) AndAlso item.Index > 0 Then
                        ' Edit previous row, same column
                        If Not multiSelect Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If
                        _curvesListViewEx.Items(item.Index - 1).Selected = True
                        _editedColumn = subitemIndex
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index - 1), subitemIndex)
                    Else
                        ' Do not allow arrow scrolling when editing item
                        _curvesListViewEx.Focus()
                    End If
                Case Keys.Enter, Keys.Down
                    If _curvesListViewEx.EndEditing(True) AndAlso item.Index < itemcount - 1 Then
                        ' Edit next row, same column
                        If Not multiSelect Then
                            _curvesListViewEx.SelectedItems.Clear()
                        End If
                        _curvesListViewEx.Items(item.Index + 1).Selected = True
                        _editedColumn = subitemIndex
                        _curvesListViewEx.StartEditing(_listViewEditTextbox, _curvesListViewEx.Items(item.Index + 1), subitemIndex)
                    Else
                        ' Do not allow arrow scrolling when editing item
                        _curvesListViewEx.Focus()
                    End If
                Case Else
                    handled = False
            End Select
            e.Handled = handled

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub


    Private Sub _curvesListViewEx_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles _curvesListViewEx.ColumnClick
        Try
            ' BeginUpdate and EndUpdate keep the list from repainting for each item the sort
            ' moves. The new order also becomes the order that DrawCurves and CreateRun use.
            _curvesListViewEx.BeginUpdate()
            _listViewColumnSorter.SortListView(_curvesListViewEx, e.Column)
            _curvesListViewEx.EndUpdate()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _curvesListViewEx_OnSubItemClicked(ByVal sender As Object, ByVal e As SubItemEventArgs) Handles _curvesListViewEx.OnSubItemClicked
        Try
            ' Column 0 holds the check box and the color swatch, so clicks there never open the
            ' editor.
            If e.SubItemIndex <> 0 Then
                _editedColumn = e.SubItemIndex
                _curvesListViewEx.StartEditing(_listViewEditTextbox, e.Item, e.SubItemIndex)
            End If
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _listViewEditTextbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _listViewEditTextbox.TextChanged

        Try
            ' Only the concentration column is numeric; the other editable columns accept any
            ' text.
            If _editedColumn = _CURVE_LIGAND_CONCENTRATION_COLUMN Then
                CheckNumericInput(_listViewEditTextbox)
            End If
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Commits an edited cell to the Curve in the item's Tag, and setting e.Cancel rejects the
    ''' text. A name already used in the run is rejected with a message, and so is a concentration
    ''' that Global.StringToDouble cannot read. A valid concentration is redisplayed in the format
    ''' PopulateCurvesListView uses. Column 0 reaches the Else branch, whose exception goes to
    ''' Global.OnException.
    ''' </summary>
    Private Sub _curvesListViewEx_OnSubItemEndEditing(ByVal sender As Object, ByVal e As SubItemEndEditingEventArgs) Handles _curvesListViewEx.OnSubItemEndEditing
        'Handle the curvename, ligand and target ending editing,
        'The curvename has to be unique and have length >0.
        Dim curve As Curve
        Dim ligandConc As Double

        Try
            ' Unchanged text returns at once, so keeping a curve's own name never fails the
            ' uniqueness test against itself.
            If e.DisplayText.Equals(e.Item.SubItems(e.SubItemIndex).Text) Then
                Return
            End If

            curve = CType(e.Item.Tag, Curve)
            Select Case e.SubItemIndex

                Case _CURVE_NAME_COLUMN
                    If _run.ContainsCurveName(e.DisplayText) Then

                        MsgBox("The curve name must be unique.", MsgBoxStyle.Information, "TraceDrawer")
                        ' Focus is put back on the edit box so the user can correct the name at
                        ' once.
                        _listViewEditTextbox.Focus()
                        e.Cancel = True
                        Return
                    End If
                    curve.Name = e.DisplayText

                Case _CURVE_LIGAND_COLUMN
                    curve.Ligand = e.DisplayText
                Case _CURVE_LIGAND_CONCENTRATION_COLUMN
                    If Global.StringToDouble(e.DisplayText, ligandConc) Then
                        curve.LigandConcentration = ligandConc
                        ' Same formatting rule as the list build: 0 plainly, other values in
                        ' scientific notation.
                        If ligandConc = 0 Then
                            e.DisplayText = ligandConc.ToString
                        Else
                            e.DisplayText = ligandConc.ToString(Global._preferences.NumberFormat & "E00")
                        End If
                    Else
                        MsgBox("The value must be numeric.", MsgBoxStyle.Information, "TraceDrawer")
                        e.Cancel = True
                    End If

                Case _CURVE_TARGET_COLUMN
                    curve.Target = e.DisplayText

                Case Else
                    Throw New Exception("Unknown column")

            End Select
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Highlights the curve of every row whose selection changes. Invalidate asks for a repaint
    ''' without forcing it at once, which is enough when many rows change together.
    ''' </summary>
    Private Sub _curvesListViewEx_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles _curvesListViewEx.ItemSelectionChanged
        'Hightlight the choosen curve to the user.
        Try
            Dim curve As Curve

            'Shows which curve is selected.
            curve = CType(e.Item.Tag, Curve)
            curve.ZedGraphHighlighted = e.IsSelected

            _chart.Invalidate()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors a single check box change into the curve's Visible flag. ItemCheck fires before the
    ''' item's Checked changes, so e.NewValue is read instead. The highlight is set again from the
    ''' row's selection state before the chart is redrawn.
    ''' </summary>
    Private Sub _curvesListViewEx_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles _curvesListViewEx.ItemCheck
        'Updates either on a check all/uncheck all  or individuall 
        'checks/unchecks by the user, also setting the ZedGraphSelected value when 
        'selected or not. 

        Try
            Dim curve As Curve
            If _checkAll OrElse _populatingListView Then
                Return
            End If

            curve = CType(_curvesListViewEx.Items(e.Index).Tag, Curve)

            If e.NewValue = CheckState.Checked Then
                curve.Visible = True
            Else
                curve.Visible = False
            End If

            curve.ZedGraphHighlighted = _curvesListViewEx.SelectedIndices.Contains(e.Index)
            _chart.Refresh()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Decides, from the cell under the last click, whether to offer "Fill column with". The
    ''' command appears only for columns 2 and up (ligand, concentration and target) and shows the
    ''' clicked cell's text. The include column and the name column never get it. A click outside
    ''' any item or column hides the command and its separator.
    ''' </summary>
    Private Sub _curvesChecklistContextMenu_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles _curvesChecklistContextMenu.Popup
        'Find out if the menuitem "Fill column with" should be visible or not.
        Dim item As ListViewItem = Nothing
        Dim point As Point
        Try

            point = _curvesListViewEx.CurrentMouseClickPosition
            ' GetSubItemAt also returns the item through its ByRef argument, and -1 is treated as
            ' no column.
            _fillColumnSubItem = _curvesListViewEx.GetSubItemAt(point.X, point.Y, item)

            If item Is Nothing OrElse _fillColumnSubItem = -1 Then
                'No listviewitem or column at point are selected regardless
                'show context menu without "fill" and separator.
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
                Exit Sub
            End If

            ' value from cell under cursor 
            _fillColumnText = item.SubItems(_fillColumnSubItem).Text()

            If _fillColumnSubItem <> 0 AndAlso _fillColumnSubItem <> 1 Then
                _fillSeparatorMenuItem.Visible = True
                _fillColumnMenuItem.Visible = True
                _fillColumnMenuItem.Text = String.Format("&Fill column with ""{0}""", _fillColumnText)
            Else
                'Selected item is Included or curvename, hide "fill"
                _fillSeparatorMenuItem.Visible = False
                _fillColumnMenuItem.Visible = False
            End If
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the text captured at popup into that column of every item, then passes each item
    ''' through the end-editing handler with the same text.
    ''' </summary>
    Private Sub _fillColumnMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _fillColumnMenuItem.Click
        Dim item As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()

            For Each item In _curvesListViewEx.Items
                Dim args As New SubItemEndEditingEventArgs(item, _fillColumnSubItem, _fillColumnText, False)
                _curvesListViewEx_OnSubItemEndEditing(sender, args)
                If Not args.Cancel Then
                    item.SubItems(_fillColumnSubItem).Text = args.DisplayText
                End If
            Next

            _curvesListViewEx.EndUpdate()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecks every row and hides every curve of the run. _checkAll keeps ItemCheck from handling
    ''' each row, and the Visible flags are set in a second loop over _run.Curves.
    ''' </summary>
    Private Sub _uncheckAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _uncheckAllMenuItem.Click
        Dim curve As Curve
        Dim item As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()

            _checkAll = True
            For Each item In _curvesListViewEx.Items
                item.Checked = False
            Next
            For Each curve In _run.Curves
                curve.Visible = False
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks every row and shows every curve of the run, with ItemCheck held off by _checkAll.
    ''' </summary>
    Private Sub _checkAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _checkAllMenuItem.Click
        Dim curve As Curve
        Dim item As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()

            _checkAll = True
            For Each item In _curvesListViewEx.Items
                item.Checked = True
            Next
            For Each curve In _run.Curves
                curve.Visible = True
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks only the selected rows and shows their curves, with ItemCheck held off by _checkAll.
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
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unchecks only the selected rows and hides their curves, with ItemCheck held off by
    ''' _checkAll.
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
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _invertCheckStateMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _invertCheckStateMenuItem.Click
        'Invert the check state of all listviewitems.
        Dim item As ListViewItem
        Try
            _curvesListViewEx.BeginUpdate()

            _checkAll = True
            For Each item In _curvesListViewEx.Items
                ' Visible is taken from the new check state after the flip, so a checked row
                ' becomes an unchecked, hidden curve.
                item.Checked = Not item.Checked
                CType(item.Tag, Curve).Visible = item.Checked
            Next
            _checkAll = False
            _curvesListViewEx.EndUpdate()
            _chart.Refresh()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A double click undoes one zoom step by popping the zoom stack; an unzoomed chart is only
    ''' refreshed.
    ''' </summary>
    Private Sub _chart_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _chart.DoubleClick
        Try
            If _chart.GraphPane.IsZoomed Then
                _chart.GraphPane.ZoomStack.Pop(_chart.GraphPane)
            End If

            _chart.Refresh()
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Trims ZedGraph's default chart menu by matching item captions, then adds a "Zoom to extents"
    ''' item. The matching relies on the captions being exactly these strings.
    ''' </summary>
    Private Sub _chart_ContextMenuBuilder(ByVal sender As ZedGraph.ZedGraphControl, ByVal menu As ContextMenuStrip, ByVal mousePt As System.Drawing.Point, ByVal objState As ZedGraph.ZedGraphControl.ContextMenuObjectState) Handles _chart.ContextMenuBuilder
        Dim menuItem As ToolStripItem
        Dim itemsToRemove As New ArrayList()
        Try
            For Each menuItem In menu.Items
                If menuItem IsNot Nothing Then
                    Select Case menuItem.Text
                        Case "Copy"
                            ' Items are only collected here and removed after the loop, because
                            ' removing from MenuItems while enumerating it would disturb the
                            ' enumeration.
                            itemsToRemove.Add(menuItem)
                        Case "Page Setup..."
                            itemsToRemove.Add(menuItem)
                        Case "Print..."
                            itemsToRemove.Add(menuItem)
                        Case "Save Image As..."
                            itemsToRemove.Add(menuItem)
                        Case "Set Scale to Default"
                            itemsToRemove.Add(menuItem)
                        Case "Show Point Values"
                            itemsToRemove.Add(menuItem)
                    End Select
                End If

            Next

            'remove selected menuitems.
            For Each menuItem In itemsToRemove
                menu.Items.Remove(menuItem)
            Next

            ' A new item is created for each menu, and assigning it to the WithEvents field hooks
            ' the Click handler to it.
            _zoomToExtentsMenuItem = New ToolStripMenuItem("Zoom to extents")
            menu.Items.Add(_zoomToExtentsMenuItem)

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' On a left press, records the press point in data coordinates and switches the coordinate
    ''' text to relative mode. ReverseTransform returns both X and secondary-axis values, and the
    ''' secondary value is discarded into startY2. The function returns False, so ZedGraph's own
    ''' mouse handling, such as drag zooming, still takes place.
    ''' </summary>
    Private Function _chart_MouseDownEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseDownEvent
        Dim mousePoint As New PointF(e.X, e.Y)
        Dim startY2 As Double
        Try
            If e.Button = Windows.Forms.MouseButtons.Left Then

                sender.GraphPane.ReverseTransform(mousePoint, _startX, startY2, _startY, startY2)
                _relativeCoords = True

            End If
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Converts the pointer to data coordinates on every move. It shows either the absolute
    ''' position or the offset from the press point, and redraws the chart each time.
    ''' </summary>
    Private Function _chart_MouseMoveEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseMoveEvent
        Dim xPos As Double
        Dim xPos2 As Double
        Dim yPos As Double
        Dim yPos2 As Double
        Dim mousePoint As New PointF(e.X, e.Y)

        Try
            sender.GraphPane.ReverseTransform(mousePoint, xPos, xPos2, yPos, yPos2)
            If _relativeCoords Then
                UpdateCoords(_startX, _startY, xPos - _startX, yPos - _startY)
            Else
                UpdateCoords(xPos, yPos)
            End If

            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Function

    Private Function _chart_MouseUpEvent(ByVal sender As ZedGraph.ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean Handles _chart.MouseUpEvent
        Try

            ' Ends relative mode, so later moves show absolute positions again.
            _relativeCoords = False

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Function

#Region " ZoomToExtent Handlers "

    Private Sub _zoomToExtentsMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _zoomToExtentsMenuItem.Click
        ' Passes False, so the zoom history is discarded along with the zoom.
        ZoomToExtents(False)
    End Sub

#End Region

    Private Sub _runPropertyGrid_PropertyValueChanged(ByVal s As Object, ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles _runPropertyGrid.PropertyValueChanged
        Try
            ' The row label is the property name, so an edited value goes back to the run under
            ' that name.
            _run.UpdatePropertyValue(e.ChangedItem.Label, CType(e.ChangedItem.Value, String))
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _xAxisUnitComboBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _xAxisUnitComboBox.SelectedIndexChanged
        Try
            ' Selecting items during setup must not overwrite the run's unit.
            If _initiating Then
                Return
            End If

            ' The combo box holds enum values, so the selected item's text is parsed back to the
            ' enum.
            _run.XAxisUnit = CType([Enum].Parse(GetType(Run.XAxisUnits), _xAxisUnitComboBox.SelectedItem.ToString()), Run.XAxisUnits)
            UpdateChart(False)
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _yAxisUnitTextBox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _yAxisUnitTextBox.Leave
        Try
            ' Committed on Leave rather than on each keystroke, so the chart label follows when
            ' focus moves on.
            _run.YAxisLabel = _yAxisUnitTextBox.Text
            UpdateChart(False)
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _nameTextbox_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles _nameTextbox.Leave
        Try
            ' The chart title follows the name. The OK handler reads the text box directly, so a
            ' name typed just before OK is used even when Leave has not run.
            _run.DisplayName = _nameTextbox.Text
            UpdateChart(False)
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _nameTextbox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles _nameTextbox.KeyPress
        ' Enter commits the name through the Leave handler without moving focus.
        If e.KeyChar = ChrW(13) Then
            _nameTextbox_Leave(sender, New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Opens the first help document found in the startup folder, trying .pdf, then .html, then
    ''' .htm. Process.Start raises a Win32Exception when no program can open the file. That
    ''' exception is answered with a message for the file type tried, which isPdf records.
    ''' </summary>
    Private Sub _helpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _helpButton.Click
        Dim helpFilePath As String
        Dim isPdf As Boolean
        Try
            helpFilePath = IO.Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".pdf")
            If File.Exists(helpFilePath) Then
                isPdf = True
                OpenDocument(helpFilePath)
                Exit Sub
            End If

            helpFilePath = IO.Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".html")
            If File.Exists(helpFilePath) Then
                isPdf = False
                OpenDocument(helpFilePath)
                Exit Sub
            End If

            helpFilePath = IO.Path.Combine(Application.StartupPath, _HELP_FILE_NAME & ".htm")
            If File.Exists(helpFilePath) Then
                isPdf = False
                OpenDocument(helpFilePath)
                Exit Sub
            End If

            MsgBox("Unable to find the help file.", MsgBoxStyle.Exclamation, "TraceDrawer")

        Catch ex As ComponentModel.Win32Exception
            If isPdf Then
                MsgBox("You need a PDF reader to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            Else
                MsgBox("You need a html browser to open the help file.", MsgBoxStyle.Information, "TraceDrawer")
            End If
        Catch exc As Exception
            Global.OnException(exc)
        End Try
    End Sub

    ''' <summary>
    ''' Refuses a run already in the session, naming where it is, and refuses a display name already
    ''' in use; in both cases focus stays on the name box. Otherwise the display offsets are cleared
    ''' and CreateRun builds the returned run with the alignment applied to the data. Setting
    ''' DialogResult closes the modal dialog.
    ''' </summary>
    Private Sub _okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim name As String = Nothing
        Try
            If Global._runCollection.ContainsRun(_run, name) Then
                MsgBox("The run has already been added." & Chr(10) & "It can be found by the name """ & name & """", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            End If

            ' The check uses the text box, not _run.DisplayName, because that text is the name
            ' CreateRun gives the returned run.
            If Global._runCollection.ContainsRunDisplayName(_nameTextbox.Text) Then
                'Another run with the same name has been presented.
                MsgBox("The name has been used." & Chr(10) & "Please rename the run.", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextbox.SelectAll()
                _nameTextbox.Focus()
                Exit Sub
            End If

            'Remove all offsets from the run, when a run is reopened raw values are
            'shown commit all
            _run.ClearAllCurveOffsets(True, True)

            'Apply all offsets that may exist.
            _run = CreateRun()
            _okButtonClicked = True
            DialogResult = Windows.Forms.DialogResult.OK
            Owner.Focus()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

    Private Sub _cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _cancelButton.Click
        Try
            ' The Cancel button's designer DialogResult closes the dialog. The flag stays False,
            ' so showDialog returns Nothing.
            _okButtonClicked = False
            DialogResult = Windows.Forms.DialogResult.Cancel
        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Splits every curve at its events. The events are sorted by time and reversed, so the latest
    ''' comes first. Each event except the earliest is passed to SplitReverse with the name
    ''' "&lt;curve&gt;-&lt;event&gt;", and the original curve takes the earliest event's name.
    ''' Example: curve A with events Start at 0, Assoc at 300 and Dissoc at 900 gives A-Dissoc,
    ''' A-Assoc, A-Start. The final Reverse orders them A-Start, A-Assoc, A-Dissoc, and with several
    ''' curves it also reverses the curves' order. The list, alignment and chart are then rebuilt.
    ''' </summary>
    Private Sub _cutCurveButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim curve As Curve
        Dim curveEvent As CurveEvent = Nothing
        Dim curveEventList As ArrayList
        Dim i As Integer
        Dim allCurves As ArrayList
        Dim newCurve As Curve = Nothing
        allCurves = New ArrayList
        Dim previousEvent As String = Nothing
        curveEventList = New ArrayList
        Try
            EnableGUI(False)
            For Each curve In _run.Curves

                ' Get the curveEvents in time sorted order
                curveEventList = curve.CurveEvents
                curveEventList.Sort(New CurveEventTimeComparer())
                ' After the reverse, index 0 holds the latest event and the last index the
                ' earliest, which the loop leaves for the original curve.
                curveEventList.Reverse()


                'For each event, split the curve
                curve.RemoveGaps()
                curveEvent = Nothing
                For i = 0 To curveEventList.Count - 1
                    curveEvent = CType(curveEventList(i), CurveEvent)
                    If i < curveEventList.Count - 1 Then

                        curve.SplitReverse(curveEvent.EventTime, newCurve, curve.Name & "-" & curveEvent.Name, False)

                        newCurve.RemoveGaps()
                        allCurves.Add(newCurve)
                    End If

                Next i

                If curveEvent IsNot Nothing Then
                    curve.Name = curve.Name & "-" & curveEvent.Name
                End If

                curve.RemoveGaps()
                allCurves.Add(curve)
            Next curve

            allCurves.Reverse()

            _run.RemoveAllCurves()
            _run.AddCurves(allCurves)

            PopulateCurvesListView()

            ' Reapplies the current start alignment to the new pieces.
            _xZeroCheckBox_CheckedChanged(Me, New EventArgs())

            UpdateChart(True)

            _chart.GraphPane.AxisChange()
            _chart.Refresh()

        Catch exc As Exception
            Global.OnException(exc)
        Finally
            EnableGUI(True)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both alignment boxes. Offsets are cleared and then set again for each checked box,
    ''' so unchecking a box removes only its own shift. The OK handler clears these offsets, and
    ''' CreateRun then applies the alignment through Translation.
    ''' </summary>
    Private Sub _xZeroCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles _xZeroCheckBox.CheckedChanged, _yZeroCheckBox.CheckedChanged
        Try
            _run.ClearAllCurveOffsets(True, True)

            If _xZeroCheckBox.Checked Then _run.SetOffsetAllCurvesZeroStartX()
            If _yZeroCheckBox.Checked Then _run.SetOffsetAllCurvesZeroStartY()

            ' AxisChange recomputes the axis ranges from the shifted data.
            _chart.GraphPane.AxisChange()
            _chart.Refresh()

        Catch ex As Exception
            Global.OnException(ex)
        End Try
    End Sub

End Class
