Option Explicit On 
Imports ZedGraph
Imports System.Text.RegularExpressions

''' <summary>
''' Table and chart controller for one SummaryTool. The result table is rebuilt from the tool's
''' ResultTable and UserOnOffRateData on every change. Row clicks are turned into curve selections
''' in the main GUI, and the reverse comes in through its events. Chart decoration depends on which
''' mode is active: curves, interaction-map images, or the ka/kd rate map.
''' </summary>
Public Class SummaryForm

    ''' <summary>
    ''' Undo labels passed to AddUndo before an on/off rate data point is added or removed.
    ''' </summary>
    Private Const _UNDO_ADD_ON_OFF_RATE_DATA As String = "Add on/off rate data point"
    Private Const _UNDO_REMOVE_ON_OFF_RATE_DATA As String = "Remove on/off rate data point"

    Private Const _COLUMN_ALIAS As String = "On/off rate alias"

    Private _summaryItem As SummaryTool
    ''' <summary>
    ''' Sorter used by the column-click handler; it keeps its own sort column and order between
    ''' clicks.
    ''' </summary>
    Private _listViewColumnSorter As New ListViewColumnSorter
    ''' <summary>
    ''' KD label TextObjs that ZoomOnOffRateMap put on the main GUI's current chart, kept so the
    ''' next zoom can remove them before drawing new ones.
    ''' </summary>
    Private _kdTexts As ArrayList
    ''' <summary>
    ''' True while the form sets up controls, so the checkbox and zoom combo handlers exit early.
    ''' The combo handlers also set it themselves to stop each other from re-entering while they
    ''' refill one another.
    ''' </summary>
    Private _initiating As Boolean = True

    ''' <summary>
    ''' Column indexes found by caption in InitaiateResultTable. Initalize sets them to -1, meaning
    ''' no such column.
    ''' </summary>
    Private _columnName As Integer
    Private _columnKa As Integer
    Private _columnKd As Integer

    ''' <summary>
    ''' Indexes of the other columns whose captions contain ka, kd or KD. Their stored values are
    ''' log10 numbers, which PopulateResultTable shows as logs or converts back with 10^x.
    ''' </summary>
    Private _kaOrkdCol As ArrayList
    ''' <summary>
    ''' Index of the column whose cell text is a color name. The cell is shown as that background
    ''' color with its text cleared.
    ''' </summary>
    Private _columnColor As Integer

    Public Sub New(ByVal summary As SummaryTool, ByVal tabPageSize As Size)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        _summaryItem = summary
        _summaryTabPage.Size = tabPageSize
        'Add any initialization after the InitializeComponent() call

        Initalize()

    End Sub 'New 

    Public Sub PopulateResultTable()

        Dim nbrOfColumns As Integer
        Dim columnCount As Integer
        Dim columnNr As Integer
        Dim columnList As New ColumnHeader
        Dim onOffRateData As OnOffRateData
        Dim row As DataRow
        Dim listViewItem As ListViewItem
        Dim selectedItems As ListView.SelectedListViewItemCollection

        ' Index of the last column, not the count. VB array bounds are inclusive, so the next line
        ' makes one slot per column.
        nbrOfColumns = _summaryItem.ResultTable.Columns.Count - 1
        Dim listItemTempArray(nbrOfColumns) As String

        _resultListView.BeginUpdate()

        selectedItems = _resultListView.SelectedItems
        Dim selectedNames As New ArrayList
        For Each listViewItem In selectedItems
            selectedNames.Add(listViewItem.Text)
        Next

        ' Clears the whole list, headers included, and rebuilds the column indexes and captions.
        ' The log or linear caption state therefore always matches the values written below.
        InitaiateResultTable()

        ' Add the data from the result table
        Dim startValue As Double
        Dim stopValue As Double
        ' One list row per result row. Value cells are reformatted only for interaction-map data;
        ' all other cells are copied as they are.
        For Each row In _summaryItem.ResultTable.Rows
            columnCount = nbrOfColumns

            For columnNr = 0 To columnCount
                If _summaryItem.HasIMapData Then
                    If _kaOrkdCol.Contains(columnNr) = True Then
                        Dim value As Double
                        If Double.TryParse(row.ItemArray(columnNr), value) = True Then
                            If _summaryItem.IMapLogValues = True Then
                                listItemTempArray(columnNr) = value.ToString(_preferences.NumberFormat)
                            Else
                                ' Values are stored as log10. With log display off, 5.3 is shown
                                ' as 10^5.3, about 1.995e5, in the scientific format.
                                listItemTempArray(columnNr) = (10 ^ value).ToString(_preferences.NumberFormatScientific)
                            End If
                        ElseIf ConvertRangeToDoubles(row.ItemArray(columnNr), startValue, stopValue) Then
                            If _summaryItem.IMapLogValues = True Then
                                listItemTempArray(columnNr) = startValue.ToString(_preferences.NumberFormat) & " - " & stopValue.ToString(_preferences.NumberFormat)
                            Else
                                listItemTempArray(columnNr) = (10 ^ startValue).ToString(_preferences.NumberFormatScientific) & " - " & (10 ^ stopValue).ToString(_preferences.NumberFormatScientific)
                            End If
                        Else
                            listItemTempArray(columnNr) = row.ItemArray(columnNr)
                        End If
                    Else
                        listItemTempArray(columnNr) = row.ItemArray(columnNr)
                    End If
                Else
                    listItemTempArray(columnNr) = row.ItemArray(columnNr)
                End If

            Next

            listViewItem = New ListViewItem(listItemTempArray)
            ' Per-subitem back colors only show when UseItemStyleForSubItems is False. Otherwise
            ' the item's own style paints every cell.
            If _columnColor <> -1 Then
                listViewItem.UseItemStyleForSubItems = False
                listViewItem.SubItems(_columnColor).BackColor = Color.FromName(listViewItem.SubItems(_columnColor).Text)
                listViewItem.SubItems(_columnColor).Text = ""
            End If
            _resultListView.Items.Add(listViewItem)
        Next

        ' Add the manual entered on/off rate data
        For Each onOffRateData In _summaryItem.UserOnOffRateData
            For columnNr = 0 To nbrOfColumns
                listItemTempArray(columnNr) = "-"
            Next
            listItemTempArray(_columnName) = onOffRateData.Name
            listItemTempArray(_columnKa) = onOffRateData.ka.ToString(_preferences.NumberFormatScientific)
            listItemTempArray(_columnKd) = onOffRateData.kd.ToString(_preferences.NumberFormatScientific)
            listViewItem = New ListViewItem(listItemTempArray)
            _resultListView.Items.Add(listViewItem)
        Next

        For Each listViewItem In _resultListView.Items
            If selectedNames.Contains(listViewItem.Text) Then
                listViewItem.Selected = True
            End If
        Next

        ' A temporary empty column is added so that every real column, including the last, gets
        ' width -2. With -2 the real last column fits its header and content, and only the dummy
        ' column would stretch to the remaining width. The dummy column is then removed.
        columnList.Text = ""
        _resultListView.Columns.Add(columnList)
        For i As Integer = 0 To _resultListView.Columns.Count - 1
            _resultListView.Columns(i).Width = -2
        Next
        _resultListView.Columns.Remove(columnList)

        _resultListView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Returns True only when exactly two number-like tokens are found and both parse with the
    ''' current culture. "2.1 - 3.4" gives the tokens 2.1 and 3.4. "2.1-3.4" gives one token because
    ''' '-' is allowed inside a token, so it returns False.
    ''' </summary>
    Private Function ConvertRangeToDoubles(ByVal range As String, ByRef startValue As Double, ByRef stopValue As Double) As Boolean
        Dim regexMatchCollection As MatchCollection
        regexMatchCollection = Regex.Matches(range, "-?\d[,.\de+-]*")
        If regexMatchCollection.Count = 2 AndAlso _
            Double.TryParse(regexMatchCollection(0).Value, startValue) AndAlso _
            Double.TryParse(regexMatchCollection(1).Value, stopValue) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs once from the constructor. It subscribes to the main GUI's curve events, shows the
    ''' panels for the data the summary has, fills the table and zoom lists, and only then clears
    ''' _initiating.
    ''' </summary>
    Private Sub Initalize()
        _columnName = -1
        _columnKa = -1
        _columnKd = -1
        _columnColor = -1

        ' Subscribing keeps the list selection in step with curves picked on the chart. The
        ' handlers are removed again in Dispose.
        AddHandler _summaryItem.IMAinGUI.CurveVisibilityChanged, New IMainGUI.CurveVisibilityChangedEventHandler(AddressOf OnCurveVisibilityChanged)
        AddHandler _summaryItem.IMAinGUI.CurveSelectionChanged, New IMainGUI.CurveSelectionChangedEventHandler(AddressOf OnCurveSelectionChanged)

        _onOffRatePanel.Visible = False
        _imagePanel.Visible = False
        ' Without ka/kd data, the rate-map mode is forced off. Later chart updates then never take
        ' that branch for this summary.
        If _summaryItem.HasKaKdData Then
            _onOffRatePanel.Visible = True

            _onOffRateMapButton.Visible = True

            _resultListView.Width = _onOffRatePanel.Left - _resultListView.Left
            _addRowButton.Visible = True
            _removeRowButton.Visible = True
        Else
            _summaryItem.ShowOnOffRateMap = False
        End If

        If _summaryItem.HasIMapData Then
            ' Setting Checked here raises CheckedChanged. The handler does nothing because
            ' _initiating is still True.
            _logValuesCheckBox.Checked = _summaryItem.IMapLogValues
            _imagePanel.Top = _onOffRatePanel.Top
            _imagePanel.Left = _onOffRatePanel.Left + _onOffRatePanel.Width - _imagePanel.Width
            _imagePanel.Visible = True
            _showMapButton.Visible = True
            _showMapButton.Top = 3
            _showMapButton.Left = 3
            _resultListView.Width = _imagePanel.Left - _resultListView.Left
        Else
            _summaryItem.ShowIMapData = False
        End If

        _kdTexts = New ArrayList

        InitaiateResultTable()
        PopulateResultTable()

        PopulateZoomCombos()

        _initiating = False

        ' The click handler toggles the flag. It is cleared first so the click turns it back on
        ' and also sets the button text and zoom control visibility.
        If _summaryItem.ShowOnOffRateMap Then
            _summaryItem.ShowOnOffRateMap = False
            _onOffRateMapButton_Click(Me, New System.EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Fills the zoom lists with powers of ten as "1eN" strings and selects the summary's stored
    ''' scale limits. ka is the Y axis and kd the X axis.
    ''' </summary>
    Private Sub PopulateZoomCombos()
        _kaMaxComboBox.Items.Clear()
        _kaMinComboBox.Items.Clear()
        _kdMaxComboBox.Items.Clear()
        _kdMinComboBox.Items.Clear()

        ' Log10(10)=1 and Log10(1e9)=9, so the ka lists hold 1e1 to 1e9.
        For i As Integer = Math.Log10(10) To Math.Log10(1000000000)
            _kaMaxComboBox.Items.Add("1e" & i.ToString)
            _kaMinComboBox.Items.Add("1e" & i.ToString)
        Next
        ' From -7 to 1, the kd lists hold 1e-7 to 1e1. These strings replace the designer's items.
        For i As Integer = Math.Log10(0.0000001) To Math.Log10(10)
            _kdMaxComboBox.Items.Add("1e" & i.ToString)
            _kdMinComboBox.Items.Add("1e" & i.ToString)
        Next

        ' Selection works by matching the stored string exactly against a list item. A stored
        ' value not in the list leaves nothing selected.
        _kaMaxComboBox.SelectedItem = _summaryItem.ScaleYMax
        _kaMinComboBox.SelectedItem = _summaryItem.ScaleYMin
        _kdMaxComboBox.SelectedItem = _summaryItem.ScaleXMax
        _kdMinComboBox.SelectedItem = _summaryItem.ScaleXMin
    End Sub

    ''' <summary>
    ''' Maps captions to column indexes. A caption starting with "ka" or "kd" becomes the plain
    ''' ka/kd column. Other captions that contain ka, kd or KD go to _kaOrkdCol.
    ''' </summary>
    Private Sub InitaiateResultTable()
        Dim dataColumn As DataColumn
        Dim colCount As Integer

        _resultListView.Clear()

        _kaOrkdCol = New ArrayList
        colCount = 0
        For Each dataColumn In _summaryItem.ResultTable.Columns
            ' In log mode the caption of the DataColumn itself is rewritten, not only the list
            ' header. A rewritten "log ka" no longer starts with "ka", so it falls through to the
            ' Contains case.
            If _summaryItem.HasIMapData AndAlso _summaryItem.IMapLogValues Then
                dataColumn.Caption = dataColumn.Caption.Replace("ka", "log ka")
                dataColumn.Caption = dataColumn.Caption.Replace("kd", "log kd")
                dataColumn.Caption = dataColumn.Caption.Replace("KD", "log KD")
            End If
            _resultListView.Columns.Add(dataColumn.Caption, -2, HorizontalAlignment.Left)
            ' Select Case True takes the first matching case only. A column found as the name, ka,
            ' kd or color column is never added to _kaOrkdCol.
            Select Case True
                Case dataColumn.Caption.StartsWith("Evaluation")
                    _columnName = colCount
                Case dataColumn.Caption.StartsWith("ka")
                    _columnKa = colCount
                Case dataColumn.Caption.StartsWith("kd")
                    _columnKd = colCount
                Case dataColumn.Caption.StartsWith("Color")
                    _columnColor = colCount
                Case dataColumn.Caption.Contains("ka"), _
                    dataColumn.Caption.Contains("kd"), _
                    dataColumn.Caption.Contains("KD")
                    _kaOrkdCol.Add(colCount)
            End Select
            colCount += 1
        Next
    End Sub

    ''' <summary>
    ''' Shows or hides the labels and combos of the rate-map zoom, which only matter while the rate
    ''' map is shown.
    ''' </summary>
    Private Sub ShowOnOffZoomControls(ByVal visible As Boolean)
        _zoomLabel.Visible = visible
        _kaMinComboBox.Visible = visible
        _kaMinLabel.Visible = visible
        _kaMaxComboBox.Visible = visible
        _kaMaxLabel.Visible = visible
        _kdMinComboBox.Visible = visible
        _kdMinLabel.Visible = visible
        _kdMaxComboBox.Visible = visible
        _kdMaxLabel.Visible = visible
    End Sub

    ''' <summary>
    ''' Applies the decoration for the summary's current mode to a chart: log axes with optional
    ''' constant-KD lines, image tiles with white frames, or the summary's own axis types. It always
    ''' ends by invalidating the chart.
    ''' </summary>
    Public Sub UpdateChartProperties(ByVal chart As ZedGraph.ZedGraphControl, ByVal drawKDlines As Boolean)
        If _summaryItem.ShowOnOffRateMap Then

            chart.GraphPane.XAxis.Type = AxisType.Log
            chart.GraphPane.YAxis.Type = AxisType.Log

            'Draw iso kd lines
            If drawKDlines Then
                ' Exponents of the fixed full range: ka from 1 to 9 and kd from -7 to 1.
                Dim kaMinPow, kaMaxPow As Integer
                Dim kdMinPow, kdMaxPow As Integer
                Dim kd As Double
                Dim line As LineItem

                kaMinPow = Math.Log10(10)
                kaMaxPow = Math.Log10(1000000000)
                kdMinPow = Math.Log10(0.0000001)
                kdMaxPow = Math.Log10(10)
                ' Each line joins two points with the same ka/kd ratio, so on log-log axes it is a
                ' diagonal of constant KD = kd/ka. For i=0 it runs from (1e-7, 1e1) to (1e1, 1e9),
                ' where KD is 1e-8. For i=7 it runs from (1e-7, 1e8) to (1e-6, 1e9), where KD is
                ' 1e-15.
                For i As Integer = kaMaxPow - kaMinPow - 1 To 0 Step -1
                    line = New LineItem(kd.ToString & "M")
                    line.AddPoint(10 ^ kdMinPow, 10 ^ (kaMinPow + i))
                    line.AddPoint(10 ^ (kdMaxPow - i), 10 ^ kaMaxPow)
                    line.Color = Color.Gray
                    line.Symbol.IsVisible = False
                    line.Label.IsVisible = False
                    chart.GraphPane.CurveList.Add(line)
                Next

                ' Lines starting on the bottom edge continue the series. For i=1 the line runs
                ' from (1e-6, 1e1) to (1e1, 1e8), where KD is 1e-7. For i=7, KD is 1e-1. Together
                ' with the loop above this gives one line per decade from 1e-15 to 1e-1.
                For i As Integer = 1 To kdMaxPow - kdMinPow - 1
                    line = New LineItem(kd.ToString & " M")
                    line.AddPoint(10 ^ (kdMinPow + i), 10 ^ kaMinPow)
                    line.AddPoint(10 ^ kdMaxPow, 10 ^ (kaMaxPow - i))
                    line.Color = Color.Gray
                    line.Symbol.IsVisible = False
                    line.Label.IsVisible = False
                    chart.GraphPane.CurveList.Add(line)
                Next
            End If

            chart.GraphPane.XAxis.MajorGrid.IsVisible = True
            chart.GraphPane.YAxis.MajorGrid.IsVisible = True

            ' Axis layout must be current before ZoomOnOffRateMap converts scale values to screen
            ' points for its label angle.
            chart.AxisChange()

            ZoomOnOffRateMap(chart)
        ElseIf _summaryItem.ShowIMapData Then
            Dim line As LineItem
            ' Each image gets a closed five-point white outline. It starts at the top-left
            ' Location, goes down by Height in scale units, across by Width, and back up.
            For Each item As ImageObj In _summaryItem.ImageChartItems
                chart.GraphPane.GraphObjList.Add(item)
                line = New LineItem("")
                line.Color = Color.White
                line.Symbol.Type = SymbolType.None
                ' Add points to have a white square
                line.AddPoint(item.Location.X, item.Location.Y)
                line.AddPoint(item.Location.X, item.Location.Y - item.Location.Height)
                line.AddPoint(item.Location.X + item.Location.Width, item.Location.Y - item.Location.Height)
                line.AddPoint(item.Location.X + item.Location.Width, item.Location.Y)
                line.AddPoint(item.Location.X, item.Location.Y)
                chart.GraphPane.CurveList.Add(line)
            Next
            ' Axes are hidden and grace is zero so the scale fits the image tiles exactly. Any
            ' object named "Coord" is taken off the pane.
            chart.GraphPane.XAxis.IsVisible = False
            chart.GraphPane.YAxis.IsVisible = False
            chart.GraphPane.XAxis.Scale.MaxGrace = 0
            chart.GraphPane.XAxis.Scale.MinGrace = 0
            chart.GraphPane.YAxis.Scale.MaxGrace = 0
            chart.GraphPane.YAxis.Scale.MinGrace = 0

            Dim obj As GraphObj = chart.GraphPane.GraphObjList("Coord")
            If obj IsNot Nothing Then
                chart.GraphPane.GraphObjList.Remove(obj)
            End If
            chart.AxisChange()
        Else
            chart.GraphPane.XAxis.Type = Run.ZedgraphAxisType(_summaryItem.XAxisType)
            chart.GraphPane.YAxis.Type = Run.ZedgraphAxisType(_summaryItem.YAxisType)
            chart.AxisChange()
        End If

        chart.Invalidate()
    End Sub

    ''' <summary>
    ''' Sets the axis ranges to the summary's stored zoom strings and places KD labels where the
    ''' constant-KD lines meet the top and right edges. The labels are tilted at the screen angle of
    ''' those lines.
    ''' </summary>
    Friend Sub ZoomOnOffRateMap(ByVal chart As ZedGraph.ZedGraphControl)
        Dim top, angle As Double
        Dim text As String
        Dim yDivisionFactor, yValue, xDivisionFactor, xValue As Double
        Dim textObj As TextObj
        Dim currentChart As Boolean
        Dim firstPoint, secondPoint As PointF

        ' Only labels on the main GUI's current chart are tracked for removal. Other charts passed
        ' in get new labels without the old ones being removed.
        If _summaryItem.IMAinGUI.GetChart Is chart Then
            currentChart = True
        End If

        chart.GraphPane.YAxis.Scale.Min = StringToDouble(_summaryItem.ScaleYMin)
        chart.GraphPane.YAxis.Scale.Max = StringToDouble(_summaryItem.ScaleYMax)
        chart.GraphPane.XAxis.Scale.Min = StringToDouble(_summaryItem.ScaleXMin)
        chart.GraphPane.XAxis.Scale.Max = StringToDouble(_summaryItem.ScaleXMax)

        ' Remove the KD texts
        If currentChart Then
            For Each textObj In _kdTexts
                If chart.GraphPane.GraphObjList.IndexOf(textObj) <> -1 Then
                    chart.GraphPane.GraphObjList.Remove(textObj)
                End If
            Next

            _kdTexts = New ArrayList
        End If

        ' Two points on the same constant-ratio line, two decades apart. Their pixel slope gives
        ' the label angle in degrees. The sign is flipped because screen Y grows downward.
        firstPoint = chart.GraphPane.GeneralTransform(chart.GraphPane.XAxis.Scale.Max, chart.GraphPane.YAxis.Scale.Max, CoordType.AxisXYScale)
        secondPoint = chart.GraphPane.GeneralTransform(chart.GraphPane.XAxis.Scale.Max / 100.0, chart.GraphPane.YAxis.Scale.Max / 100.0, CoordType.AxisXYScale)

        angle = Math.Atan(-(firstPoint.Y - secondPoint.Y) / (firstPoint.X - secondPoint.X)) * 360.0 / (Math.PI * 2.0)

        ' Top-edge labels at kd = 10×min, 100×min, … up to and including the max. Each shows kd/ka
        ' at ka = Y max. With X min 1e-7 and Y max 1e9, the first label is at kd 1e-6 and reads
        ' 1e-15 M.
        yDivisionFactor = 10
        xValue = chart.GraphPane.XAxis.Scale.Min * yDivisionFactor
        While xValue <= chart.GraphPane.XAxis.Scale.Max
            yValue = chart.GraphPane.YAxis.Scale.Max
            top = xValue / yValue
            text = top.ToString & " " & "M"
            textObj = New TextObj(text, xValue, 0, CoordType.XScaleYChartFraction)
            textObj.FontSpec.Border.IsVisible = False
            textObj.FontSpec.Fill.IsVisible = False
            textObj.FontSpec.Angle = angle
            textObj.FontSpec.FontColor = Color.Gray
            textObj.Location.AlignH = AlignH.Right
            textObj.Location.AlignV = AlignV.Top
            textObj.ZOrder = ZOrder.C_BehindChartBorder
            If currentChart Then
                _kdTexts.Add(textObj)
            End If
            chart.GraphPane.GraphObjList.Add(textObj)
            yDivisionFactor *= 10
            xValue = chart.GraphPane.XAxis.Scale.Min * yDivisionFactor
        End While

        ' Right-edge labels at ka = 10×min, … strictly below the max, so the top-right corner is
        ' labelled only once, by the loop above. With Y min 1e1 and X max 1e1, the first label is
        ' at ka 1e2 and reads 0.1 M.
        xDivisionFactor = 10
        yValue = chart.GraphPane.YAxis.Scale.Min * xDivisionFactor
        While yValue < chart.GraphPane.YAxis.Scale.Max
            xValue = chart.GraphPane.XAxis.Scale.Max
            top = xValue / yValue
            text = top.ToString & " " & "M"
            textObj = New TextObj(text, 1, yValue, CoordType.XChartFractionYScale)
            textObj.FontSpec.Border.IsVisible = False
            textObj.FontSpec.Fill.IsVisible = False
            textObj.FontSpec.Angle = angle
            textObj.FontSpec.FontColor = Color.Gray
            textObj.Location.AlignH = AlignH.Right
            textObj.Location.AlignV = AlignV.Bottom
            textObj.ZOrder = ZOrder.C_BehindChartBorder
            If currentChart Then
                _kdTexts.Add(textObj)
            End If
            chart.GraphPane.GraphObjList.Add(textObj)
            xDivisionFactor *= 10
            yValue = chart.GraphPane.YAxis.Scale.Min * xDivisionFactor
        End While
        chart.Invalidate()
    End Sub

    ''' <summary>
    ''' Mirrors chart selection into the list. The list selection is cleared, then the row of each
    ''' selected curve is found and selected. Rows that cannot be found are skipped.
    ''' </summary>
    Private Sub OnCurveSelectionChanged(ByVal run As Run)
        Dim curve As Curve
        Dim listViewItem As ListViewItem
        If run Is _summaryItem Then
            _resultListView.SelectedIndices.Clear()
            For Each curve In run.Curves
                If curve.ZedGraphSelected Then
                    ' Manually entered points are matched by curve name. Other curves in curve
                    ' mode are matched by the display name of their run in _runCollection.
                    If curve.RunID = "User input" Then
                        listViewItem = _resultListView.FindItemWithText(curve.Name)
                    ElseIf _summaryItem.ShowOnOffRateMap Then
                        ' Curve runID contains on/off rate curve name
                        listViewItem = _resultListView.FindItemWithText(curve.RunID)
                    Else
                        listViewItem = _resultListView.FindItemWithText(_runCollection(curve.RunID).DisplayName)
                    End If
                    If listViewItem IsNot Nothing Then
                        listViewItem.Selected = True
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only events for this form's summary are handled. Errors go to OnException instead of
    ''' escaping the event.
    ''' </summary>
    Private Sub OnCurveVisibilityChanged(ByVal run As Run)
        Try
            If Not run Is _summaryItem Then Exit Sub

            _summaryItem.UpdateOnOffLabelVisibity()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns list rows into curve selection. Every currently selected curve is deselected first, so
    ''' the chart ends up with only the curves of the selected rows. The first column is treated as
    ''' the row's name in both modes.
    ''' </summary>
    Private Sub _resultListView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _resultListView.Click
        Dim selectedCurves As ArrayList
        Dim sCurve As Curve
        Dim sRun As Run = Nothing
        Dim runIsSelected As Boolean
        Try
            selectedCurves = _summaryItem.IMAinGUI.GetSelectedCurves
            For Each sCurve In selectedCurves
                sCurve.ZedGraphSelected = False
            Next

            For Each listViewItem As ListViewItem In _resultListView.SelectedItems
                runIsSelected = False
                ' After Exit For, sRun holds the source run whose display name matches the row.
                ' runIsSelected stays False when no run matches, so sRun is not used then.
                For Each sRun In _summaryItem.SourceRuns
                    If sRun.DisplayName.Equals(listViewItem.SubItems(0).Text) Then
                        runIsSelected = True
                        Exit For
                    End If
                Next
                For Each sCurve In _summaryItem.Curves
                    ' In the rate map, curves are matched by RunID or, for user input, by name. In
                    ' curve mode, every curve of the matched source run is selected.
                    If _summaryItem.ShowOnOffRateMap Then
                        If sCurve.RunID.Equals(listViewItem.SubItems(0).Text) Then
                            sCurve.ZedGraphSelected = True
                        ElseIf sCurve.RunID.Equals("User input") AndAlso sCurve.Name.Equals(listViewItem.SubItems(0).Text) Then
                            sCurve.ZedGraphSelected = True
                        End If
                    Else
                        If runIsSelected Then
                            If sCurve.RunID.Equals(sRun.ID) Then
                                sCurve.ZedGraphSelected = True
                            End If
                        End If
                    End If
                Next
            Next
            _summaryItem.IMAinGUI.RefreshSelectionState()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _resultListView_ColumnClick(ByVal sender As Object, _
       ByVal e As System.Windows.Forms.ColumnClickEventArgs) _
       Handles _resultListView.ColumnClick
        Try
            ' Columns with an empty header are ignored for sorting.
            If _resultListView.Columns(e.Column).Text.Equals("") Then Exit Sub

            _resultListView.BeginUpdate()

            ' Call the SortListView method in the ListViewItemSorter object. This 
            ' sorts the items in the listview control.
            _listViewColumnSorter.SortListView(_resultListView, e.Column)

            _resultListView.EndUpdate()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _resultListView_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles _resultListView.KeyUp
        ' Arrow keys change the selection without raising Click, so the click logic is run again
        ' to keep curve selection in step.
        If e.KeyCode = Keys.Down OrElse e.KeyCode = Keys.Up Then
            _resultListView_Click(sender, New System.EventArgs)
        End If
    End Sub

    Private Sub _showMapButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _showMapButton.Click
        Try
            ' The button text names the mode a click switches to, not the mode now shown.
            _summaryItem.ShowIMapData = Not _summaryItem.ShowIMapData
            If _summaryItem.ShowIMapData Then
                _showMapButton.Text = "Curve data"
            Else
                _showMapButton.Text = "Map data"
            End If
            _summaryItem.IMAinGUI.PopulateOverviewGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _logValuesCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _logValuesCheckBox.CheckedChanged
        ' Writes the setting back to the summary and rebuilds the table, which also rewrites the
        ' captions for log mode.
        If _initiating Then Exit Sub
        _summaryItem.IMapLogValues = _logValuesCheckBox.Checked
        PopulateResultTable()
    End Sub

    Private Sub _onOffRateMapButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _onOffRateMapButton.Click
        Try
            ' The rate map can only be opened for a summary whose SummaryClass is "Kinetics".
            ' Otherwise a message is shown and nothing changes.
            If Not _summaryItem.SummaryClass.Equals("Kinetics") Then
                MsgBox("The summary does not contain kinetic data.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, "TraceDrawer")
                Exit Sub
            End If


            _summaryItem.ShowOnOffRateMap = Not _summaryItem.ShowOnOffRateMap
            If _summaryItem.ShowOnOffRateMap Then
                _onOffRateMapButton.Text = "Curve data"
            Else
                _onOffRateMapButton.Text = "On/off rate map"
            End If
            ShowOnOffZoomControls(_summaryItem.ShowOnOffRateMap)

            ' Curve matching differs between the rate map and curve mode, so row selections are
            ' mapped to curves again before the overview is refreshed.
            _resultListView_Click(Me, New System.EventArgs)

            _summaryItem.IMAinGUI.PopulateOverviewGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changing ka max limits ka min to the decades strictly below it. With max 1e5, the min list
    ''' becomes 1e1 to 1e4. A previous min that is still listed stays selected; otherwise the lowest
    ''' listed decade is selected and stored as the min.
    ''' </summary>
    Private Sub _kaMaxComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _kaMaxComboBox.SelectedIndexChanged
        Dim currentMinItem As String = ""
        Dim itemIndex As Integer = -1
        Dim newItemIndex As Integer = 0
        Try
            If _initiating Then Exit Sub
            ' Setting the other combo's SelectedIndex raises its handler. The flag makes that
            ' handler exit early instead of refilling this list.
            _initiating = True

            currentMinItem = _kaMinComboBox.SelectedItem

            _kaMinComboBox.Items.Clear()

            ' CInt rounds to the nearest integer, so a Log10 result a little off an exact power of
            ' ten still gives the right exponent.
            For i As Integer = Math.Log10(10) To CInt(Math.Log10(StringToDouble(_kaMaxComboBox.SelectedItem))) - 1
                _kaMinComboBox.Items.Add("1e" & i.ToString)
                If String.Equals(currentMinItem, "1e" & i.ToString) Then
                    itemIndex = newItemIndex
                End If
                newItemIndex += 1
            Next

            If itemIndex = -1 AndAlso newItemIndex > 0 Then
                itemIndex = 0
                _summaryItem.ScaleYMin = _kaMinComboBox.Items(0)
            End If
            _kaMinComboBox.SelectedIndex = itemIndex

            _initiating = False

            ' The stored limit is the "1eN" string itself, which ZoomOnOffRateMap parses.
            _summaryItem.ScaleYMax = _kaMaxComboBox.SelectedItem
            ZoomOnOffRateMap(_summaryItem.IMAinGUI.GetChart)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changing ka min limits ka max to the decades above it up to 1e9. With min 1e3, the max list
    ''' becomes 1e4 to 1e9.
    ''' </summary>
    Private Sub _kaMinComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _kaMinComboBox.SelectedIndexChanged
        Dim currentMaxItem As String = ""
        Dim itemIndex As Integer = -1
        Dim newItemIndex As Integer = 0
        Try
            If _initiating Then Exit Sub
            _initiating = True

            currentMaxItem = _kaMaxComboBox.SelectedItem

            _kaMaxComboBox.Items.Clear()

            For i As Integer = CInt(Math.Log10(StringToDouble(_kaMinComboBox.SelectedItem))) + 1 To Math.Log10(1000000000)
                _kaMaxComboBox.Items.Add("1e" & i.ToString)
                If String.Equals(currentMaxItem, "1e" & i.ToString) Then
                    itemIndex = newItemIndex
                End If
                newItemIndex += 1
            Next

            _kaMaxComboBox.SelectedIndex = itemIndex

            _initiating = False

            _summaryItem.ScaleYMin = _kaMinComboBox.SelectedItem
            ZoomOnOffRateMap(_summaryItem.IMAinGUI.GetChart)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changing kd max limits kd min to the decades from 1e-7 up to one below the max. kd is the X
    ''' axis, so this sets ScaleXMax.
    ''' </summary>
    Private Sub _kdMaxComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _kdMaxComboBox.SelectedIndexChanged
        Dim currentMinItem As String = ""
        Dim itemIndex As Integer = -1
        Dim newItemIndex As Integer = 0
        Try
            If _initiating Then Exit Sub
            _initiating = True

            currentMinItem = _kdMinComboBox.SelectedItem

            _kdMinComboBox.Items.Clear()

            For i As Integer = Math.Log10(0.0000001) To CInt(Math.Log10(StringToDouble(_kdMaxComboBox.SelectedItem))) - 1
                _kdMinComboBox.Items.Add("1e" & i.ToString)
                If String.Equals(currentMinItem, "1e" & i.ToString) Then
                    itemIndex = newItemIndex
                End If
                newItemIndex += 1
            Next

            If itemIndex = -1 AndAlso newItemIndex > 0 Then
                itemIndex = 0
                _summaryItem.ScaleXMin = _kdMinComboBox.Items(0)
            End If
            _kdMinComboBox.SelectedIndex = itemIndex

            _initiating = False

            _summaryItem.ScaleXMax = _kdMaxComboBox.SelectedItem
            ZoomOnOffRateMap(_summaryItem.IMAinGUI.GetChart)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Changing kd min limits kd max to the decades above it up to 1e1. With min 1e-3, the max list
    ''' becomes 1e-2 to 1e1.
    ''' </summary>
    Private Sub _kdMinComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _kdMinComboBox.SelectedIndexChanged
        Dim currentMaxItem As String = ""
        Dim itemIndex As Integer = -1
        Dim newItemIndex As Integer = 0
        Try
            If _initiating Then Exit Sub
            _initiating = True

            currentMaxItem = _kdMaxComboBox.SelectedItem

            _kdMaxComboBox.Items.Clear()

            For i As Integer = CInt(Math.Log10(StringToDouble(_kdMinComboBox.SelectedItem))) + 1 To Math.Log10(10)
                _kdMaxComboBox.Items.Add("1e" & i.ToString)
                If String.Equals(currentMaxItem, "1e" & i.ToString) Then
                    itemIndex = newItemIndex
                End If
                newItemIndex += 1
            Next

            _kdMaxComboBox.SelectedIndex = itemIndex

            _initiating = False

            _summaryItem.ScaleXMin = _kdMinComboBox.SelectedItem
            ZoomOnOffRateMap(_summaryItem.IMAinGUI.GetChart)
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _addRowButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _addRowButton.Click
    'Add a row to the on/off rate data table
        Try
            ' The undo point is recorded only when the dialog returns OK, before the data changes.
            ' The summary update and table refresh run even after a cancel.
            Dim addOnOffDataForm As AddOnOffDataForm
            addOnOffDataForm = New AddOnOffDataForm

            If addOnOffDataForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                _summaryItem.IMAinGUI.AddUndo(_UNDO_ADD_ON_OFF_RATE_DATA)
                _summaryItem.AddOnOffRateData(addOnOffDataForm.OnOffRateData)
            End If
            addOnOffDataForm.Dispose()
            _summaryItem.Update()
            PopulateResultTable()
            _summaryItem.IMAinGUI.PopulateOverviewGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _removeRowButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _removeRowButton.Click
    'Remove selected rows from the on/off rate data table
        Try
            ' Rows are removed by the text in their name column. The undo point is recorded first
            ' so it holds the state before any removal.
            Dim listViewItem As ListViewItem
            Dim notUserAdded As Boolean
            Dim originalCount As Integer

            _summaryItem.IMAinGUI.AddUndo(_UNDO_REMOVE_ON_OFF_RATE_DATA)

            originalCount = _summaryItem.UserOnOffRateData.Count

            For Each listViewItem In _resultListView.SelectedItems
                ' A False result marks a row that could not be removed. The message is shown once
                ' after the loop, however many such rows there were.
                If Not (_summaryItem.RemoveOnOffRateData(listViewItem.SubItems(_columnName).Text)) Then
                    notUserAdded = True
                End If
            Next
            If notUserAdded Then
                MsgBox("It is only possible to remove user added rows.", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "TraceDrawer")
            End If

            ' If nothing was removed, the undo point just added is dropped again so no empty undo
            ' step remains.
            If _summaryItem.UserOnOffRateData.Count = originalCount Then
                _summaryItem.IMAinGUI.RemoveLastAddUndoPoint()
            End If

            _summaryItem.Update()
            PopulateResultTable()
            _summaryItem.IMAinGUI.PopulateOverviewGUI()
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

End Class
