Imports System.IO
Imports System.Drawing.Drawing2D
Imports ZedGraph

Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI


#Region "GUI Initalisation, generation, drawing, etc."
    ''' <summary>
    ''' Fills the line-width list with 0 to 20 and the point-size list with 1 to 20, so only line
    ''' width offers 0; the symbol and line combos that follow show images, not text.
    ''' </summary>
    Private Sub InitializeTools()

        _lineWidthComboBox.Items.Add(0)
        For i As Integer = 1 To 20
            _pointSizeComboBox.Items.Add(i)
            _lineWidthComboBox.Items.Add(i)
        Next


        ' =================================================
        ' Initalize drawing improvements
        Dim itemList(_zedgraphSymbolImageList.Images.Count - 1) As String
        ' Each entry is just placeholder text; the DrawItem handlers below paint the image whose
        ' index matches the item index, so list position and image position must stay in step.
        For i As Integer = 0 To _zedgraphSymbolImageList.Images.Count - 1
            itemList(i) = "Item " + i.ToString
        Next

        ' Add items to combo box
        _testSymbolComboBox.Items.AddRange(itemList)
        ' Use drop down list mode 
        _testSymbolComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' Set to owner variable mode
        _testSymbolComboBox.DrawMode = DrawMode.OwnerDrawVariable
        ' Set drop down item height
        _testSymbolComboBox.ItemHeight = _zedgraphSymbolImageList.ImageSize.Height
        ' Display all items
        _testSymbolComboBox.MaxDropDownItems = _zedgraphSymbolImageList.Images.Count

        ' Now do the same again with linestyles
        ReDim itemList(_zedgraphLineImageList.Images.Count - 1)
        ' Same setup as the symbol combo, but using the line image list and
        ' _lineTestComboBox_DrawItem.
        For i As Integer = 0 To _zedgraphLineImageList.Images.Count - 1
            itemList(i) = "Item " + i.ToString
        Next

        _testLineComboBox.Items.AddRange(itemList)
        _testLineComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        _testLineComboBox.DrawMode = DrawMode.OwnerDrawVariable
        _testLineComboBox.ItemHeight = _zedgraphLineImageList.ImageSize.Height
        _testLineComboBox.MaxDropDownItems = _zedgraphLineImageList.Images.Count

    End Sub
    ''' <summary>
    ''' Draws only the symbol image for the item, at the top-left of its bounds, with no background
    ''' or focus box; an Index of -1 means there is no item to paint, so nothing is drawn.
    ''' </summary>
    Private Sub _testComboBox_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles _testSymbolComboBox.DrawItem
        If e.Index <> -1 Then
            e.Graphics.DrawImage(_zedgraphSymbolImageList.Images(e.Index), e.Bounds.Left, e.Bounds.Top)

        End If
    End Sub
    ''' <summary>
    ''' Mirror of the symbol handler for the line image list; an Index of -1 is skipped for the same
    ''' reason.
    ''' </summary>
    Private Sub _lineTestComboBox_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles _testLineComboBox.DrawItem
        If e.Index <> -1 Then
            e.Graphics.DrawImage(_zedgraphLineImageList.Images(e.Index), e.Bounds.Left, e.Bounds.Top)

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole view for the current run; the order matters because the checkbox panel
    ''' and interval controls read _selectedCurves, and fonts are applied before UpdateChart(False)
    ''' redraws and resets the zoom to the data extents.
    ''' </summary>
    Friend Sub PopulateOverview()
        PopulateSelectedCurves()
        PopulateCurvesCheckFlowPanel()


        UpdateChartSettings()
        UpdateChart(False)
        UpdateToolGUI()

        PopulateCurveIntervalControls()

        UpdateCursorPositions()

        ' UpdateChart has already cleared GraphObjList, so the hint texts and arrows added here
        ' stay until the next UpdateChart; the chart is then disabled so it cannot be clicked or
        ' zoomed while it shows them.
        If Global._runCollection.CurrentRun Is Nothing Then
            Dim text As New TextObj()
            Dim text2 As New TextObj()

            Dim arrow2 As ArrowObj
            Dim arrow As ArrowObj


            text.Text = "Use 'Open' to continue work on a TraceDrawer file"
            text.Location.AlignH = AlignH.Left
            text.FontSpec.Fill.IsVisible = True
            text.FontSpec.Fill.Color = Color.LightBlue
            text.FontSpec.Size = 20
            ' Location is replaced after AlignH was set, so the new Location is built with its own
            ' coordinates in chart fractions (0 to 1 across the plot area).
            text.Location = New Location(0.15, 0.2, CoordType.ChartFraction)

            ' ArrowObj takes color, head size, then start and end points; this one starts just
            ' left of the first text (x 0.13 against the text at 0.15) and, with y growing
            ' downward in chart fractions, points up and to the left.
            arrow2 = New ArrowObj(Color.LightBlue, 25, 0.13, 0.21, 0.03, 0.15)
            arrow2.Location.CoordinateFrame = CoordType.ChartFraction
            arrow2.Line.Width = 5

            text2.Text = "Click 'Add run...' to add new run data"
            text2.Location.AlignH = AlignH.Left
            text2.FontSpec.Fill.IsVisible = True
            text2.FontSpec.Fill.Color = Color.LightBlue
            text2.FontSpec.Size = 20
            text2.Location = New Location(0.15, 0.35, CoordType.ChartFraction)

            ' Starts just left of the second text and points down and to the left, because its end
            ' y of 0.55 is larger than its start y of 0.37.
            arrow = New ArrowObj(Color.LightBlue, 25, 0.13, 0.37, 0.03, 0.55)
            arrow.Location.CoordinateFrame = CoordType.ChartFraction
            arrow.Line.Width = 5


            _chart.GraphPane.GraphObjList.Add(text)
            _chart.GraphPane.GraphObjList.Add(arrow2)

            _chart.GraphPane.GraphObjList.Add(text2)
            _chart.GraphPane.GraphObjList.Add(arrow)

            _chart.Refresh()
            _chart.Enabled = False
        Else
            ' With a run present, both the pane and plot area get a plain white fill and the chart
            ' accepts input again.
            _chart.GraphPane.Fill = New Fill(Color.White)
            _chart.GraphPane.Chart.Fill = New Fill(Color.White)
            _chart.Enabled = True
        End If


        ' If a evaluation item is selected, disable uncessary stuff
        FinalizeGUIForEvaluationItem()

    End Sub

    ''' <summary>
    ''' Rebuilds the name-keyed table of curves flagged ZedGraphSelected in the current run; with no
    ''' run it stays empty, and selected curve names must be distinct because Hashtable.Add throws
    ''' on a repeated key.
    ''' </summary>
    Private Sub PopulateSelectedCurves()

        _selectedCurves = New Hashtable
        If Global._runCollection.CurrentRun Is Nothing = False Then
            For Each c As Curve In Global._runCollection.CurrentRun.Curves
                If c.ZedGraphSelected Then
                    _selectedCurves.Add(c.Name, c)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Detaches event handlers before disposing each miniature so the form keeps no handlers for
    ''' disposed controls, then starts an empty table.
    ''' </summary>
    Private Sub ClearMiniatures()
        ' Clear all miniature view
        ' Empty all panels  
        _runFlowpanel.Controls.Clear()
        _overlayFlowpanel.Controls.Clear()
        _evaluationFlowPanel.Controls.Clear()

        ' Clear Miniature event handlers
        If _miniatureCollection IsNot Nothing Then
            For Each mini As MiniatureChart In _miniatureCollection.Values
                AddMiniChartHandlers(mini, False)
                mini.Dispose()
            Next
        End If
        _miniatureCollection = New Hashtable
    End Sub
    ''' <summary>
    ''' Re-places existing miniatures into their panels without creating any, so every run ID must
    ''' already be in _miniatureCollection, which PopulateMiniatures guarantees.
    ''' </summary>
    Private Sub UpdateMiniatures()
        ' FlowpanelForm.ControlAdded does not update proprely, when clear() and add() functions are used 
        ' SuspendLayout disable layout logic until ResumeLayout() is called.
        _runFlowpanel.SuspendLayout()
        _overlayFlowpanel.SuspendLayout()
        _evaluationFlowPanel.SuspendLayout()

        ' First clear panels
        _evaluationFlowPanel.Controls.Clear()
        _overlayFlowpanel.Controls.Clear()
        _runFlowpanel.Controls.Clear()

        Dim mini As MiniatureChart

        ' Add regular runs
        For Each run As Run In Global._runCollection
            ' Update miniature
            mini = _miniatureCollection(run.ID)

            ' Eval
            If TypeOf (run) Is IEvaluationTool Then
                _evaluationFlowPanel.Controls.Add(mini)

            ElseIf TypeOf (run) Is Overlay Then
                _overlayFlowpanel.Controls.Add(mini)
            Else
                _runFlowpanel.Controls.Add(mini)
            End If
        Next
        _evaluationFlowPanel.ResumeLayout()
        _overlayFlowpanel.ResumeLayout()
        _runFlowpanel.ResumeLayout()
    End Sub
    ''' <summary>
    ''' Creates miniatures only for run IDs not yet in _miniatureCollection; without
    ''' clearMiniatureData the panels are not emptied, so new miniatures are appended after the ones
    ''' already shown.
    ''' </summary>
    Private Sub PopulateMiniatures(ByVal clearMiniatureData As Boolean)
        ' FlowpanelForm.ControlAdded does not update proprely, when clear() and add() functions are used 
        ' SuspendLayout disable layout logic until ResumeLayout() is called.
        _runFlowpanel.SuspendLayout()
        _overlayFlowpanel.SuspendLayout()
        _evaluationFlowPanel.SuspendLayout()

        ' First clear panels
        If clearMiniatureData Then
            ClearMiniatures()
        End If

        Dim mini As MiniatureChart

        ' Add regular runs
        For Each run As Run In Global._runCollection
            If Not _miniatureCollection.ContainsKey(run.ID) Then
                ' The new miniature starts selected when its ID is in _selectedRuns and uses the
                ' preference selection color.
                _miniChart = New MiniatureChart(run, _miniSizeX, _miniSizeY, _selectedRuns.ContainsKey(run.ID), Global._preferences.SelectedColor)

                ' Add contextmenu handler 
                _miniChart.ContextMenu = _miniaturContextMenu
                _miniatureCollection.Add(run.ID, _miniChart)

                ' Eval
                If TypeOf (run) Is IEvaluationTool Then
                    _evaluationFlowPanel.Controls.Add(_miniChart)

                    ' Add event handlers
                    AddMiniChartHandlers(_miniChart, True)

                ElseIf TypeOf (run) Is Overlay Then
                    _overlayFlowpanel.Controls.Add(_miniChart)

                    ' Add event handlers
                    AddMiniChartHandlers(_miniChart, True)
                Else
                    _runFlowpanel.Controls.Add(_miniChart)

                    ' Add event handlers
                    AddMiniChartHandlers(_miniChart, True)
                End If

                ' Check if this run is the current run
                If Global._runCollection.CurrentRun Is run Then
                    ' Only a newly created miniature is marked current here; the branch below sets
                    ' Current to False on every miniature that already existed.
                    _miniChart.Current = True
                End If
            Else
                ' Update miniature
                ' Ensure that current is off
                CType(_miniatureCollection(run.ID), MiniatureChart).Current = False
            End If

            ' Update value in hashtable
            If _selectedRuns.ContainsKey(run.ID) Then
                ' Remove then Add points the selected-runs entry at the run object now in the
                ' collection, so after the collection is replaced the ID maps to the new object
                ' rather than the old one.
                _selectedRuns.Remove(run.ID)
                _selectedRuns.Add(run.ID, run)
            End If

        Next

        ' Counts are read from the panels after all additions so the headers match what is shown.
        UpdateLeftPanelItemCount()
        ResizeLeftPanel()
        _evaluationFlowPanel.ResumeLayout()
        _overlayFlowpanel.ResumeLayout()
        _runFlowpanel.ResumeLayout()


        ' The current run's miniature sits in only one of the three panels; EnsureVisible is
        ' called on each panel with it.
        If Global._runCollection.CurrentRun Is Nothing = False Then
            mini = _miniatureCollection(Global._runCollection.CurrentRun.ID)

            _runFlowpanel.EnsureVisible(mini)
            _overlayFlowpanel.EnsureVisible(mini)
            _evaluationFlowPanel.EnsureVisible(mini)
        End If
    End Sub
    ''' <summary>
    ''' Titles reflect the number of controls in each panel, e.g. three run miniatures give "Runs
    ''' (3)".
    ''' </summary>
    Private Sub UpdateLeftPanelItemCount()
        _runCollapsiblePanel.Text = String.Format("Runs ({0})", _runFlowpanel.Controls.Count.ToString)
        _overlayCollapsiblePanel.Text = String.Format("Overlays ({0})", _overlayFlowpanel.Controls.Count.ToString)
        _evaluationCollapsiblePanel.Text = String.Format("Evaluations ({0})", _evaluationFlowPanel.Controls.Count.ToString)
    End Sub

    ''' <summary>
    ''' One-time chart setup; fonts keep their set size on resize because IsFontsScaled is off.
    ''' </summary>
    Private Sub InitializeChart()

        ' No X=0 line
        _chart.GraphPane.XAxis.MajorGrid.IsZeroLine = False
        _chart.GraphPane.YAxis.MajorGrid.IsZeroLine = False

        ' Do not scale fonts on resize
        _chart.GraphPane.IsFontsScaled = False


        ' Cleanup
        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()

        ' Intial chart settings
        _chart.GraphPane.XAxis.MajorTic.IsOpposite = Global._preferences.ShowRightTopAxis
        _chart.GraphPane.XAxis.MinorTic.IsOpposite = Global._preferences.ShowRightTopAxis
        _chart.GraphPane.YAxis.MajorTic.IsOpposite = Global._preferences.ShowRightTopAxis
        _chart.GraphPane.YAxis.MinorTic.IsOpposite = Global._preferences.ShowRightTopAxis
        _chart.GraphPane.Chart.Border.IsVisible = Global._preferences.ShowRightTopAxis
        ' Grace pads the auto range by a fraction of the data span: data from 0 to 100 gives about
        ' 1 below and 5 above, so the lowest and highest points do not touch the frame.
        _chart.GraphPane.XAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.XAxis.Scale.MaxGrace = 0.05
        _chart.GraphPane.XAxis.Type = ZedGraph.AxisType.Linear
        _chart.GraphPane.YAxis.Scale.MinGrace = 0.01
        _chart.GraphPane.YAxis.Scale.MaxGrace = 0.05
        _chart.GraphPane.YAxis.Type = ZedGraph.AxisType.Linear


        ' Red filled circle with a hidden legend label, kept in a field rather than added to the
        ' curve list here.
        _markPoint = New ZedGraph.LineItem(_ARROW_MARK_LABEL)
        _markPoint.Label.IsVisible = False
        _markPoint.Symbol.Type = ZedGraph.SymbolType.Circle
        _markPoint.Symbol.Fill.Type = ZedGraph.FillType.Solid
        _markPoint.Color = Drawing.Color.Red

        ' The two points (0,0) and (1,1) only give the hidden dashed gray line initial data; it is
        ' not added to the curve list in this method.
        _dragDistanceCurve = New ZedGraph.LineItem(_TAG_DRAG_DIST_CURVE)
        _dragDistanceCurve.AddPoint(0, 0)
        _dragDistanceCurve.AddPoint(1, 1)
        _dragDistanceCurve.IsVisible = False
        _dragDistanceCurve.Label.IsVisible = False
        _dragDistanceCurve.Symbol.IsVisible = False
        _dragDistanceCurve.Color = Drawing.Color.Gray
        _dragDistanceCurve.Line.Style = Drawing2D.DashStyle.Dash

        InitializeCursors()
        InitalizeCoords()
    End Sub
    Private Sub UpdateChartSettings()
        UpdateChartFonts()
    End Sub
    ''' <summary>
    ''' Uses the current run's axis info when a run is open, otherwise the preference axis info,
    ''' then applies X before Y.
    ''' </summary>
    Private Sub UpdateChartAxises()
        Dim axisinfo As ChartAxisInfo = Nothing

        If Global._runCollection Is Nothing OrElse Global._runCollection.CurrentRun Is Nothing Then
            If axisinfo Is Nothing Then
                axisinfo = Global._preferences.ChartAxisInfoClone
            End If
        Else
            axisinfo = Global._runCollection.CurrentRun.AxisInfo
        End If

        ' Setup X Axis
        SetupChartAxisInfo(_chart.GraphPane.XAxis, axisinfo.XAxisInfo)

        ' Setup Y Axis
        SetupChartAxisInfo(_chart.GraphPane.YAxis, axisinfo.YAxisInfo)

    End Sub
    ''' <summary>
    ''' Applies one axis's settings; because the opposite-tick flags and border are set on both axes
    ''' on every call, the Y call runs last and its ShowTopRightAxises and line width are what
    ''' remain.
    ''' </summary>
    Private Sub SetupChartAxisInfo(ByVal axis As ZedGraph.Axis, ByVal axisInfo As AxisInfo)
        ' Visible axis 
        axis.IsVisible = True

        If axisInfo.LockScale Then
            ' Axis locked use min and max given
            axis.Scale.MaxAuto = False ' Do not use max auto functionality
            axis.Scale.MinAuto = False ' Do not use min auto functionality
            axis.Scale.Min = axisInfo.AxisMin
            axis.Scale.Max = axisInfo.AxisMax
        Else
            ' Axis not locked use min and max auto functionality
            axis.Scale.Min = axisInfo.AxisMin
            axis.Scale.Max = axisInfo.AxisMax
            axis.Scale.MaxAuto = True
            axis.Scale.MinAuto = True
        End If

        ' Setup line size 
        axis.MajorTic.PenWidth = axisInfo.AxisLineWidht
        axis.MinorTic.PenWidth = axisInfo.AxisLineWidht
        ' The plot border shares the axis line width, so the last axis applied sets it.
        _chart.GraphPane.Chart.Border.Width = axisInfo.AxisLineWidht

        ' Should the axis be at opposite side (this applies also to minor axis due to inheritance in zedgraph)
        _chart.GraphPane.XAxis.MajorTic.IsOpposite = axisInfo.ShowTopRightAxises
        _chart.GraphPane.XAxis.MinorTic.IsOpposite = axisInfo.ShowTopRightAxises
        _chart.GraphPane.YAxis.MajorTic.IsOpposite = axisInfo.ShowTopRightAxises
        _chart.GraphPane.YAxis.MinorTic.IsOpposite = axisInfo.ShowTopRightAxises
        _chart.GraphPane.Chart.Border.IsVisible = axisInfo.ShowTopRightAxises

        If axisInfo.LogScale Then
            ' Use log as axis type
            axis.Type = ZedGraph.AxisType.Log

        Else
            ' Use normal linear axis type
            axis.Type = ZedGraph.AxisType.Linear
        End If

        ' Should the original zedgraph scale be overrided by user choice (or should zedgraph autoscale)
        If Global._runCollection.CurrentRun Is Nothing = False Then
            If axis Is _chart.GraphPane.XAxis AndAlso Global._runCollection.CurrentRun.XAxisType = Run.AxisType.Log Then
                axis.Type = ZedGraph.AxisType.Log
            End If
            If axis Is _chart.GraphPane.YAxis AndAlso Global._runCollection.CurrentRun.YAxisType = Run.AxisType.Log Then
                axis.Type = ZedGraph.AxisType.Log
            End If
        End If


        ' Setup major tick info
        If axisInfo.MajorTickInfo.Visible Then
            axis.MajorTic.Size = axisInfo.MajorTickInfo.Size
        Else
            ' A hidden tick is drawn with size 0 rather than switched off, so its grid line
            ' setting still applies separately.
            axis.MajorTic.Size = 0
        End If
        If axisInfo.MajorTickInfo.AutoDistance Then
            axis.Scale.MajorStepAuto = True
        Else
            axis.Scale.MajorStepAuto = False
            ' A fixed major step replaces ZedGraph's automatic spacing, e.g. Distance 10 puts
            ' labels every 10 units.
            axis.Scale.MajorStep = axisInfo.MajorTickInfo.Distance
        End If
        axis.MajorGrid.IsVisible = axisInfo.MajorTickInfo.GridLineVisible


        ' Setup minor tick info
        If axisInfo.MinorTickInfo.Visible Then
            axis.MinorTic.Size = axisInfo.MinorTickInfo.Size
        Else
            axis.MinorTic.Size = 0
        End If
        If axisInfo.MinorTickInfo.AutoDistance Then
            axis.Scale.MinorStepAuto = True
        Else
            axis.Scale.MinorStepAuto = False
            axis.Scale.MinorStep = axisInfo.MinorTickInfo.Distance
        End If
        axis.MinorGrid.IsVisible = axisInfo.MinorTickInfo.GridLineVisible
    End Sub
    ''' <summary>
    ''' Like UpdateChartAxises, reads the run's fonts when a run is open, otherwise the preference
    ''' fonts.
    ''' </summary>
    Private Sub UpdateChartFonts()
        Dim f As System.Drawing.Font
        Dim color As System.Drawing.Color

        ' Get font info from preferences
        Dim chartfontinfo As ChartFontInfo = Nothing

        If Global._runCollection Is Nothing OrElse Global._runCollection.CurrentRun Is Nothing Then
            If chartfontinfo Is Nothing Then
                chartfontinfo = Global._preferences.ChartFontInfoClone
            End If
        Else
            chartfontinfo = Global._runCollection.CurrentRun.ChartFonts
        End If


        ' Setup fonts
        With _chart.GraphPane
            ' Setup title font
            .Title.FontSpec = chartfontinfo.TitleFont.ZedGraphFontSpec


            '' Setup labels
            ' Setup X axis label font
            f = chartfontinfo.XAxisLabelFont.Font
            color = chartfontinfo.XAxisLabelFont.Color
            ' Each FontSpec is created without a visible border, then given the stored angle.
            .XAxis.Title.FontSpec = New FontSpec(f.FontFamily.Name, f.Size, color, f.Bold, f.Italic, f.Underline)
            .XAxis.Title.FontSpec.Border.IsVisible = False
            .XAxis.Title.FontSpec.Angle = chartfontinfo.XAxisLabelFont.Angle

            ' Setup X axis scale font
            f = chartfontinfo.XAxisFont.Font
            color = chartfontinfo.XAxisFont.Color
            .XAxis.Scale.FontSpec = New FontSpec(f.FontFamily.Name, f.Size, color, f.Bold, f.Italic, f.Underline)
            .XAxis.Scale.FontSpec.Border.IsVisible = False
            .XAxis.Scale.FontSpec.Angle = chartfontinfo.XAxisFont.Angle

            ' Setup Y axis label font
            f = chartfontinfo.YAxisLabelFont.Font
            color = chartfontinfo.YAxisLabelFont.Color
            .YAxis.Title.FontSpec = New FontSpec(f.FontFamily.Name, f.Size, color, f.Bold, f.Italic, f.Underline)
            .YAxis.Title.FontSpec.Border.IsVisible = False
            .YAxis.Title.FontSpec.Angle = chartfontinfo.YAxisLabelFont.Angle

            ' Setup Y axis scale font
            f = chartfontinfo.YAxisFont.Font
            color = chartfontinfo.YAxisFont.Color
            .YAxis.Scale.FontSpec = New FontSpec(f.FontFamily.Name, f.Size, color, f.Bold, f.Italic, f.Underline)
            .YAxis.Scale.FontSpec.Border.IsVisible = False
            .YAxis.Scale.FontSpec.Angle = chartfontinfo.YAxisFont.Angle

            ' Setup legend font
            f = chartfontinfo.LegendFont.Font
            color = chartfontinfo.LegendFont.Color
            .Legend.FontSpec = New FontSpec(f.FontFamily.Name, f.Size, color, f.Bold, f.Italic, f.Underline)
            .Legend.FontSpec.Border.IsVisible = False
            .Legend.FontSpec.Angle = chartfontinfo.LegendFont.Angle

        End With

    End Sub
    ''' <summary>
    ''' Opens a work file into the global collection; the format comes from the SOAP preference, and
    ''' the title changes only if Open returns, because an exception skips it and propagates after
    ''' the Finally block.
    ''' </summary>
    Private Sub OpenFileWithProgressForm(ByVal filename As String)
        Try
            Dim format As RunCollection.FileFormat
            If Global._preferences.SOAPFileFormat Then
                format = RunCollection.FileFormat.SOAP
            Else
                format = RunCollection.FileFormat.XML
            End If

            _progressForm = New ProgressForm("Opening file: " & filename)
            _progressForm.Show()
            _progressForm.ProgressOperation = "Reading file..."

            ' The result of Open replaces the global collection, so anything holding the old
            ' collection still refers to the previous data.
            Global._runCollection = Global._runCollection.Open(filename, format, _
                                                             Global._preferences.EncryptedFileFormat, _progressForm)

            Me.Text = "TraceDrawer - " & Global._runCollection.FileName

        Finally
            ' Runs on success or failure, so the progress window never stays open and the main
            ' form gets focus back.
            _progressForm.Hide()
            _progressForm.Dispose()
            Activate()
        End Try
    End Sub
    ''' <summary>
    ''' Same as the other overload, but the opened collection goes to runCol and the global
    ''' collection is left untouched.
    ''' </summary>
    Private Sub OpenFileWithProgressForm(ByVal filename As String, ByRef runCol As RunCollection)
        Try
            Dim format As RunCollection.FileFormat
            If Global._preferences.SOAPFileFormat Then
                format = RunCollection.FileFormat.SOAP
            Else
                format = RunCollection.FileFormat.XML
            End If

            _progressForm = New ProgressForm("Opening file: " & filename)
            _progressForm.Show()
            _progressForm.ProgressOperation = "Reading file..."

            runCol = New RunCollection
            runCol = runCol.Open(filename, format, Global._preferences.EncryptedFileFormat, _progressForm)

        Finally
            _progressForm.Hide()
            _progressForm.Dispose()
            Activate()
        End Try
    End Sub
    ''' <summary>
    ''' Picks the reader by file extension, which Path.GetExtension returns with its dot, e.g.
    ''' "a.dat" gives ".dat"; when the lookup gives Nothing the method returns False before any data
    ''' is read.
    ''' </summary>
    Private Function OpenRunWithProgressForm(ByVal fileName As String) As Boolean
        Dim IOpen As IOpenFormat = _applicationFormats(Path.GetExtension(fileName))
        If IOpen Is Nothing Then
            Return False
        End If
        ' Open data, if no format could be found an exception has been thrown

        Dim runList As ArrayList = OpenData(fileName)

        ' Runs are added only after OpenData returns; an exception from it leaves the collection
        ' unchanged and propagates.
        AddRunListToCollection(runList)

        Return True
    End Function
    ''' <summary>
    ''' Only swaps between the wait cursor and the default cursor; controls stay enabled either way.
    ''' </summary>
    Private Sub EnableGUI(ByVal enable As Boolean)
        If enable Then
            Cursor = Cursors.Default
        Else
            Cursor = Cursors.WaitCursor
        End If
    End Sub

    ''' <summary>
    ''' The checkbox's Text is the key in _curveChecks, so it must still equal the text used when it
    ''' was added; handlers and Tag are cleared before Dispose so nothing holds on to the control.
    ''' </summary>
    Private Sub RemoveCheckbox(ByVal check As CurveCheckBox)
        _curveChecks.Remove(check.Text)
        _curveCheckFlowpanel.Controls.Remove(check)
        AddCheckboxHandlers(check, False)
        check.Tag = Nothing
        check.Dispose()
    End Sub
    ''' <summary>
    ''' Updates only the titles from the current run, without rebuilding curves or objects as
    ''' UpdateChart does.
    ''' </summary>
    Private Sub RefreshChart()
        If Global._runCollection.CurrentRun Is Nothing Then
            _chart.GraphPane.Title.Text = "Graph"
            _chart.GraphPane.XAxis.Title.Text = "X axis"
            _chart.GraphPane.YAxis.Title.Text = "Y axis"
        Else
            _chart.GraphPane.Title.Text = Global._runCollection.CurrentRun.DisplayName
            _chart.GraphPane.XAxis.Title.Text = Global._runCollection.CurrentRun.XAxisLabel
            _chart.GraphPane.YAxis.Title.Text = Global._runCollection.CurrentRun.YAxisLabel
            _chart.Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Full redraw of the current run: clears curves and objects, sets titles, zoom permission and
    ''' axis types, adds each curve's line, then overlays intervals, events, text boxes and arrows,
    ''' and finally zooms.
    ''' </summary>
    Private Sub UpdateChart(Optional ByVal keepZoom As Boolean = True)
        Dim startTime As DateTime = Now

        Dim line As ZedGraph.LineItem
        Dim curve As Curve

        ' Clean up
        _chart.GraphPane.CurveList.Clear()
        _chart.GraphPane.GraphObjList.Clear()

        ' Initalize cursors
        InitalizeCoords()
        InitializeCursors()

        If Global._runCollection.CurrentRun Is Nothing Then
            ' No run selected
            _chart.GraphPane.Title.Text = "Graph"
            _chart.GraphPane.XAxis.Title.Text = "X axis"
            _chart.GraphPane.YAxis.Title.Text = "Y axis"

        Else
            ' Update chart information 
            _chart.GraphPane.Title.Text = Global._runCollection.CurrentRun.DisplayName
            _chart.GraphPane.XAxis.Title.Text = Global._runCollection.CurrentRun.XAxisLabel
            _chart.GraphPane.YAxis.Title.Text = Global._runCollection.CurrentRun.YAxisLabel

            ' Check if zoom is allowed
            _isZoomAllowed = Global._runCollection.CurrentRun.AllowZoom
            _chart.IsEnableZoom = _isZoomAllowed


            ' Update x and y axis type
            If Global._runCollection.CurrentRun.XAxisType = Run.AxisType.Log Then
                _chart.GraphPane.XAxis.Type = ZedGraph.AxisType.Log
            Else
                _chart.GraphPane.XAxis.Type = ZedGraph.AxisType.Linear
            End If

            If Global._runCollection.CurrentRun.YAxisType = Run.AxisType.Log Then
                _chart.GraphPane.YAxis.Type = ZedGraph.AxisType.Log
            Else
                _chart.GraphPane.YAxis.Type = ZedGraph.AxisType.Linear
            End If


            ' Each curve supplies its own LineItem, so curve styling is kept in the Curve objects,
            ' not in this method.
            For Each curve In Global._runCollection.CurrentRun.Curves
                line = curve.ZedGraphCurve
                _chart.GraphPane.CurveList.Add(line)
            Next
            DrawChartCurveIntervals()
            DrawChartCurveEvents()
            DrawChartTextArrows()
        End If

        ' keepZoom True keeps the zoom the user has set; PopulateOverview passes False to fit the
        ' data.
        ZoomToExtents(keepZoom)

        ' Update chart information 
        If Global._runCollection.CurrentRun Is Nothing = False Then
            ' Called after zooming so the run can make final chart changes that zooming would
            ' otherwise override.
            Global._runCollection.CurrentRun.ModifyChartAfterChartUpdate(_chart)
        End If

        ' Refreshes the current run's miniature and raises RunSelectionChanged even when no run is
        ' open, passing Nothing in that case.
        UpdateMiniChartData(Global._runCollection.CurrentRun)

        RaiseEvent RunSelectionChanged(Global._runCollection.CurrentRun)
        CheckChartAndLegendVisibility()

    End Sub
    ''' <summary>
    ''' Adds the current run's text boxes and arrows; CurrentRun must not be Nothing, and the
    ''' IndexOf check stops the same object being added twice.
    ''' </summary>
    Private Sub DrawChartTextArrows()

        Dim arrow As ChartArrow
        Dim textbox As ChartTextBox

        For Each textbox In Global._runCollection.CurrentRun.TextBoxes
            If _chart.GraphPane.GraphObjList.IndexOf(textbox.ZedGraphTextBox) = -1 Then
                _chart.GraphPane.GraphObjList.Add(textbox.ZedGraphTextBox)
            End If
        Next

        For Each arrow In Global._runCollection.CurrentRun.Arrows
            If _chart.GraphPane.GraphObjList.IndexOf(arrow.ZedGraphArrow) = -1 Then
                _chart.GraphPane.GraphObjList.Add(arrow.ZedGraphArrow)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Removing a text box that is not on the chart does nothing.
    ''' </summary>
    Private Sub RemoveChartTextbox(ByVal textbox As ChartTextBox)
        If _chart.GraphPane.GraphObjList.IndexOf(textbox.ZedGraphTextBox) <> -1 Then
            _chart.GraphPane.GraphObjList.Remove(textbox.ZedGraphTextBox)
        End If
    End Sub
    ''' <summary>
    ''' Overload for a raw ZedGraph text object instead of a ChartTextBox.
    ''' </summary>
    Private Sub RemoveChartTextbox(ByVal textbox As TextObj)
        If _chart.GraphPane.GraphObjList.IndexOf(textbox) <> -1 Then
            _chart.GraphPane.GraphObjList.Remove(textbox)
        End If
    End Sub
    ''' <summary>
    ''' Removing an arrow that is not on the chart does nothing.
    ''' </summary>
    Private Sub RemoveChartArrow(ByVal arrow As ChartArrow)
        If _chart.GraphPane.GraphObjList.IndexOf(arrow.ZedGraphArrow) <> -1 Then
            _chart.GraphPane.GraphObjList.Remove(arrow.ZedGraphArrow)
        End If
    End Sub
    ''' <summary>
    ''' Overload for a raw ZedGraph arrow instead of a ChartArrow.
    ''' </summary>
    Private Sub RemoveChartArrow(ByVal arrow As ArrowObj)
        If _chart.GraphPane.GraphObjList.IndexOf(arrow) <> -1 Then
            _chart.GraphPane.GraphObjList.Remove(arrow)
        End If
    End Sub
#End Region

End Class
