Option Explicit On 

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D

Imports Microsoft.Win32
Imports ZedGraph

Imports VB = Microsoft.VisualBasic


Partial Friend Class MainForm
    Inherits System.Windows.Forms.Form
    Implements IMainGUI


    ''' <summary>
    ''' Loads a run collection file or a single run file
    ''' </summary>
    ''' <param name="filename">The file to load</param>
    Friend Sub LoadFile(ByVal filename As String)
        ' The extension test ignores case because it is upper-cased first, so both "run.ltv" and
        ' "RUN.LTV" open as a run collection. Any other extension is tried as a single run, and
        ' the message box appears only when that attempt reports failure.
        If IO.Path.GetExtension(filename).ToUpper.Equals(".LTV") Then
            OpenFileWithProgressForm(filename)
        ElseIf Not OpenRunWithProgressForm(filename) Then
            MessageBox.Show(Me, "Unknown file format for file: " & IO.Path.GetFileName(filename), "TraceDrawer", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If

        ' This runs whether or not loading succeeded, so the GUI is always rebuilt from whatever
        ' run collection is current afterwards. It rebuilds with clearGUI set, which resets the
        ' GUI first.
        Initialize(True)
    End Sub


    ''' <summary>
    ''' adds start up tools to menubar, like regional help files and factory
    ''' </summary>
    Private Sub AddFactoryTools()
        ' The factory menu item is shown only when the global factory flag is set and is hidden
        ' otherwise. Because Initialize calls this every time, a change to the flag is picked up
        ' on each re-initialization.
        If [Global]._factoryMode = True Then
            _factoryMenuItem.Visible = True
        Else
            _factoryMenuItem.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Add regional help files if any
    ''' </summary>
    Private Sub AddRegionalHelpFiles()
        Dim helpFiles() As String
        Dim newItem As MenuItem
        Dim extension As String

        'check regional help directory has some files
        If Not Directory.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "Regional Help")) Then
            _regionalHelpMenuItem.Visible = False
            Return
        End If

        helpFiles = IO.Directory.GetFiles(IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "Regional Help"))

        ' Old entries and their Click handlers are removed before new ones are added. Initialize
        ' calls this on every load, so without this step each call would append duplicate menu
        ' items.
        RemoveRegionalHelpItems()

        'check regional help directory has some files
        For Each file As String In helpFiles
            extension = IO.Path.GetExtension(file).ToLower
            ' Only .pdf, .htm and .html files get menu entries. The extension is lower-cased
            ' first, so "Guide.PDF" is accepted and "notes.txt" is skipped.
            If extension <> ".pdf" AndAlso extension <> ".htm" AndAlso extension <> ".html" Then
                Continue For
            End If

            ' The submenu becomes visible only once at least one accepted file is found. A folder
            ' that holds only other file types leaves it hidden, because RemoveRegionalHelpItems
            ' hid it.
            _regionalHelpMenuItem.Visible = True

            newItem = New MenuItem(IO.Path.GetFileName(file))
            ' The full path is kept in Tag while the menu text shows only the file name.
            ' OnRegionalHelpFileClick can therefore get the path back from the clicked item.
            newItem.Tag = file
            _regionalHelpMenuItem.MenuItems.Add(newItem)
            AddHandler newItem.Click, AddressOf OnRegionalHelpFileClick

        Next

    End Sub

    Private Sub RemoveRegionalHelpItems()
        For Each item As MenuItem In _regionalHelpMenuItem.MenuItems
            ' Handlers are detached before Clear so that the dropped MenuItem objects no longer
            ' reference this form's handler.
            RemoveHandler item.Click, AddressOf OnRegionalHelpFileClick
        Next
        _regionalHelpMenuItem.MenuItems.Clear()
        _regionalHelpMenuItem.Visible = False
    End Sub

    ''' <summary>
    ''' Minimize all tool panels that should be minimized.
    ''' This is happening in the initation on Main form StartUp.
    ''' </summary>
    Private Sub MinimizeAllToolPanels()

        ' Every tool panel starts collapsed. ApplicationStartupInitation calls this before the
        ' session state is restored.
        _curveXAxisExtentsPanel.isMinimized = True

        _curveMovePanel.isMinimized = True

        _curveScalePanel.isMinimized = True
        'minimize normalize panel
        _normalizePanel.isMinimized = True

        'minimize split panel
        _curveSplitPanel.isMinimized = True

        'minimize concatenation panel
        _curveConcatPanel.isMinimized = True

        'minimize subtraction panel
        _curveSubtractionPanel.isMinimized = True


        'minimize offset panel
        _offsetPanel.isMinimized = True

        'minimize data reduction panel
        _dataReductionPanel.isMinimized = True

        'minimize derivative panel
        _derivativePanel.isMinimized = True

        'minimize spike cutter
        _cutSpikesCollapsiblePanel.isMinimized = True

    End Sub

    ''' <summary>
    ''' Serialize and store the current session state
    ''' </summary>
    Private Sub ApplicationShutown()
        Dim item As MenuItem

        ' Only the left panel width and the working directory are added here. Save comes after
        ' both AddState calls, so both values are in what gets written.
        [Global]._sessionState.AddState(_STATE_LEFT_PANEL_WIDTH, _leftPanel.Width)
        [Global]._sessionState.AddState(_STATE_WORKING_DIRECTORY, [Global]._workingDirectory)
        [Global]._sessionState.Save()

        ' The evaluation tool menu items keep their Click handlers until shutdown, when these
        ' handlers are detached.
        For Each item In [Global]._applicationEvalTools.MenuItems
            RemoveHandler item.Click, AddressOf OnMiniEvalItemMenuItem_Click
        Next
    End Sub

#Region "CHART CURSORS"

    Private Sub InitializeCursors()

        Dim xPos As Double

        ' Each cursor and its label are built only once, on the first call. Later calls reuse the
        ' same objects and keep their positions and visibility.
        If (_cursor1 Is Nothing) Then

            ' The first cursor starts at one third of the chart's x range and the second at two
            ' thirds. With an x range of 0 to 90, for example, they would sit at 30 and 60.
            xPos = Me.GetChartThirdXValue

            ' The y values 0 and 1 are chart fractions, set by the coordinate frame below. The
            ' line therefore always spans the full plot height, whatever the y scale is.
            _cursor1 = New LineObj(Color.Black, xPos, 0, xPos, 1)
            ' Tagging both the line and its label with CHART_CURSOR marks them as cursor objects
            ' within the pane's graph object list.
            _cursor1.Tag = CHART_CURSOR
            _cursor1.Line.Width = 2.0F
            _cursor1.Location.CoordinateFrame = CoordType.XScaleYChartFraction
            _cursor1.IsVisible = False

            _cursor1Name = New TextObj("Cursor 1", xPos, 1, CoordType.XScaleYChartFraction, AlignH.Left, AlignV.Bottom)
            _cursor1Name.Tag = CHART_CURSOR
            _cursor1Name.ZOrder = ZOrder.E_BehindCurves
            _cursor1Name.FontSpec.Size = 10.0F
            ' A 90 degree angle turns the label so it runs vertically along the cursor line,
            ' anchored at the top of the chart.
            _cursor1Name.FontSpec.Angle = 90
            _cursor1Name.FontSpec.Border.IsVisible = False
            _cursor1Name.FontSpec.StringAlignment = StringAlignment.Near
            _cursor1Name.IsVisible = False
        End If


        If (_cursor2 Is Nothing) Then
            xPos = Me.GetChartTwoThirdXValue

            _cursor2 = New LineObj(Color.Black, xPos, 0, xPos, 1)
            _cursor2.Tag = CHART_CURSOR
            _cursor2.Line.Width = 2.0F
            _cursor2.Location.CoordinateFrame = CoordType.XScaleYChartFraction
            _cursor2.IsVisible = False

            _cursor2Name = New TextObj("Cursor 1", xPos, 1, CoordType.XScaleYChartFraction, AlignH.Left, AlignV.Bottom)
            _cursor2Name.Tag = CHART_CURSOR
            _cursor2Name.ZOrder = ZOrder.E_BehindCurves
            _cursor2Name.FontSpec.Size = 10.0F
            _cursor2Name.FontSpec.Angle = 90
            _cursor2Name.FontSpec.Border.IsVisible = False
            _cursor2Name.FontSpec.StringAlignment = StringAlignment.Near
            _cursor2Name.IsVisible = False
        End If

        ' A cursor goes into the pane's object list only while it is visible. New cursors are
        ' created hidden, so on the very first call neither one is added.
        If _cursor1.IsVisible Then
            _chart.GraphPane.GraphObjList.Add(_cursor1)
            _chart.GraphPane.GraphObjList.Add(_cursor1Name)
        End If

        If _cursor2.IsVisible Then
            _chart.GraphPane.GraphObjList.Add(_cursor2)
            _chart.GraphPane.GraphObjList.Add(_cursor2Name)
        End If

    End Sub

    ''' <summary>
    ''' Initialize the coords indicator
    ''' </summary>
    Private Sub InitalizeCoords()
        _coordsLabel.Visible = False

    End Sub

#End Region


    ''' <summary>
    ''' Restore the settings stored in the session state
    ''' </summary>
    Private Sub InitializeSessionStates()
        Dim boolValue As Boolean
        Dim doubleValue As Double
        Dim intValue As Integer
        Dim stringValue As String = Nothing

        ' Each setting falls back to a fixed default when its key is missing: working directory
        ' "C:\", legend hidden at the top, event and interval display as markers, interval width
        ' 10 and the width checkbox unchecked.
        If [Global]._sessionState.TryGetState(_STATE_LEFT_PANEL_WIDTH, intValue) Then
            _leftPanel.Width = intValue
        End If

        If [Global]._sessionState.TryGetState(_STATE_WORKING_DIRECTORY, stringValue) Then
            [Global]._workingDirectory = stringValue
        Else
            [Global]._workingDirectory = "C:\"
        End If

        If [Global]._sessionState.TryGetState(_STATE_LEGEND_VISIBLE, boolValue) Then
            ' The chart and the checkbox are set together so that the checkbox state always
            ' matches the legend that is actually shown.
            _chart.GraphPane.Legend.IsVisible = boolValue
            _legendCheckBox.Checked = boolValue
        Else
            _chart.GraphPane.Legend.IsVisible = False
            _legendCheckBox.Checked = False
        End If

        If [Global]._sessionState.TryGetState(_STATE_LEGEND_POSITION, stringValue) Then
            ' The stored text must be a LegendPos member name, because Enum.Parse converts it back
            ' to the value. Calling the menu click handlers directly reuses their logic for
            ' positioning the legend and updating the menu.
            Select Case CType([Enum].Parse(GetType(LegendPos), stringValue), LegendPos)
                Case LegendPos.Top
                    _legendTopMenuItem_Click(Me, New EventArgs())
                Case LegendPos.Right
                    _legendRightMenuItem_Click(Me, New EventArgs())
                Case LegendPos.Left
                    _legendLeftMenuItem_Click(Me, New EventArgs())
                Case LegendPos.Bottom
                    _legendBottomMenuItem_Click(Me, New EventArgs())
            End Select
        Else
            _legendTopMenuItem_Click(Me, New EventArgs())
        End If

        If [Global]._sessionState.TryGetState(_STATE_SHOW_EVENT_TYPE, stringValue) Then
            Select Case CType([Enum].Parse(GetType(EventDisplayType), stringValue), EventDisplayType)
                Case EventDisplayType.None
                    _eventNoneMenuItem_Click(Me, New EventArgs())
                Case EventDisplayType.Marker
                    _eventMarkerMenuItem_Click(Me, New EventArgs())
                Case EventDisplayType.MarkerAndName
                    _eventNameMenuItem_Click(Me, New EventArgs())
            End Select
        Else
            _eventMarkerMenuItem_Click(Me, New EventArgs())
        End If

        If [Global]._sessionState.TryGetState(_STATE_SHOW_INTERVAL_TYPE, stringValue) Then
            ' The interval display type is stored and parsed with the same EventDisplayType enum
            ' that the event display uses.
            Select Case CType([Enum].Parse(GetType(EventDisplayType), stringValue), EventDisplayType)
                Case EventDisplayType.None
                    _intervalNoneMenuItem_Click(Me, New EventArgs())
                Case EventDisplayType.Marker
                    _intervalMarkerMenuItem_Click(Me, New EventArgs())
                Case EventDisplayType.MarkerAndName
                    _intervalNameMenuItem_Click(Me, New EventArgs())
            End Select
        Else
            _intervalMarkerMenuItem_Click(Me, New EventArgs())
        End If

        ' When the key is absent, the interval width ends up as 10 through both the default value
        ' and the Else branch.
        Me._intervalWidth = [Global]._sessionState.GetState(_STATE_INTERVAL_WIDTH, 10.0R)
        If [Global]._sessionState.TryGetState(_STATE_INTERVAL_WIDTH, doubleValue) Then
            _intervalWidth = doubleValue
        Else
            _intervalWidth = 10
        End If

        _intervalWidthCheckBox.Checked = [Global]._sessionState.GetState(_STATE_INTERVAL_USE_WIDTH, False)
        If [Global]._sessionState.TryGetState(_STATE_INTERVAL_USE_WIDTH, boolValue) Then
            _intervalWidthCheckBox.Checked = boolValue
        Else
            _intervalWidthCheckBox.Checked = False
        End If
    End Sub


    ''' <summary>
    ''' Initialize the application by setting everythin to some useful state
    ''' </summary>
    Private Sub Initialize(Optional ByVal clearGUI As Boolean = True)

        ' _isInitiating stays True through the whole rebuild and is reset just before the title is
        ' set.
        _isInitiating = True

        AddFactoryTools()

        AddRegionalHelpFiles()

        _miniSizeX = [Global]._preferences.MiniatureWidth
        _miniSizeY = [Global]._preferences.MiniatureHeight
        ' The chart is initialized before ApplicationStartupInitation. Restoring the session state
        ' there sets the legend through _chart.GraphPane, so the chart must already be in place.
        InitializeChart()

        ' This block runs only once, on the first Initialize, because _isStarting is cleared right
        ' after. _selectedRuns is created here, before SetRunAsCurrentRun reads it further down.
        If (_isStarting) Then
            _selectedRuns = New Hashtable
            ApplicationStartupInitation()
            _isStarting = False
        End If

        If _curveChecks Is Nothing Then
            _curveChecks = New Hashtable
        End If

        'Initialize variables
        If ([Global]._runCollection Is Nothing) Then
            ' An empty collection named "New" is created when none is loaded. This ensures that
            ' CurrentRun and FileName can be read below.
            [Global]._runCollection = New RunCollection("New", "")
        End If

        If clearGUI Then
            'clean guy to start fresh
            ResetGUI()
        End If

        InitializeCurveIntervalControls()

        ' The miniatures must be populated before a current run is chosen, because
        ' SetRunAsCurrentRun looks the run's miniature up in _miniatureCollection by run ID.
        PopulateMiniatures(True)

        ' A loaded collection's own current run takes priority. If there is none, the first
        ' miniature shown is used. With no miniatures at all, the GUI is only refreshed for the
        ' current run state.
        If _miniatureCollection.Count > 0 Then
            If ([Global]._runCollection.CurrentRun Is Nothing = False) Then
                SetRunAsCurrentRun([Global]._runCollection.CurrentRun, True)
            Else
                SetFirstMiniatureAsCurrentRun()
            End If
        Else
            UpdateGUIForCurrentRunChange()
        End If

        PopulateOverview()

        UpdateMainMenu()

        'disable saving
        If [Global]._trialVersion Then
            ' In trial mode, all three save entry points are disabled after UpdateMainMenu has
            ' run, so the menu update cannot enable them again.
            _saveMenuItem.Enabled = False
            _saveToolBarButton.Enabled = False
            _saveAsMenuItem.Enabled = False
        End If

        _isInitiating = False

        'set main form text
        Me.Text = "TraceDrawer - " & [Global]._runCollection.FileName

        EnableGUI(True)


    End Sub


    ''' <summary>
    ''' contains all needed initations when the application starts up
    ''' </summary>
    Private Sub ApplicationStartupInitation()

        'init left tabs collapsible panels with tools


        _generalTabPages = New ArrayList
        ' These four tabs are grouped into _generalTabPages. The list is built only once, at
        ' start-up.
        _generalTabPages.Add(_appearanceTab)
        _generalTabPages.Add(_modificationTab)
        _generalTabPages.Add(_scalingTab)
        _generalTabPages.Add(_curveIntervalsTab)

        'set up available tools
        InitializeTools()

        ' This sets an initial interval width. InitializeSessionStates, called at the end of this
        ' method, then overwrites it.
        _intervalWidth = 10


        'hide background panels of curve panels
        _curvePropertiesPanel.Visible = False
        ' The curve properties background panel starts both hidden and disabled.
        _curvePropertiesPanel.Enabled = False

        'minimize left tabs. This is doing by default, only set to expanded if stated inside session states 
        MinimizeAllToolPanels()

        'set sizer panel height for run and evaluation panel
        _runRVSplitter.SplitPosition = (_leftPanel.Height - _leftBottomPanel.Height) / 3
        ' Each splitter starts at one third of the left panel height left over above the bottom
        ' panel. For example, 900 minus 300 gives 600, and 600 / 3 puts both splitters at 200.
        _evaluationRVSplitter.SplitPosition = (_leftPanel.Height - _leftBottomPanel.Height) / 3

        'load last program state if any
        [Global]._sessionState = New SessionState
        ' Load returns the state to use, and that result replaces the fresh instance.
        ' InitializeSessionStates then reads the restored values from it.
        [Global]._sessionState = [Global]._sessionState.Load()
        InitializeSessionStates()

    End Sub

#Region "RUNS/CURVES SELECTION RELATED CODE"
#Region "RUN SELECTION AND MOVE RELATED CODE"

    Private Sub AddUndo(ByVal operation As String)

        ' Every undo point change is followed by UpdateMainMenu, so the menu always reflects the
        ' current undo history.
        [Global]._runCollection.AddUndoPoint(operation)

        UpdateMainMenu()

    End Sub

    Private Sub RemoveLastUndoPoint()

        [Global]._runCollection.RemoveLastUndoPoint()

        UpdateMainMenu()

    End Sub


    Private Sub SetRunAsCurrentRun(ByVal run As Run, ByVal updateGuiTabs As Boolean)
        Dim miniChart As MiniatureChart

        'set miniatures current state
        For Each miniChart In _miniatureCollection.Values
            ' Every miniature first loses its Current flag, and its Selected flag is made to match
            ' _selectedRuns, looked up by run ID. Afterwards at most the one miniature set below
            ' is current.
            miniChart.Current = False

            If _selectedRuns.ContainsKey(miniChart.Run.ID) Then
                miniChart.Selected = True
            Else
                miniChart.Selected = False
            End If
        Next

        If run IsNot Nothing Then
            ' The run must have a miniature in _miniatureCollection under its ID. Both the current
            ' miniature and the collection's current run come from the looked-up miniature.
            _miniChart = _miniatureCollection(run.ID)
            _miniChart.Current = True
            [Global]._runCollection.SetCurrentRun = _miniChart.Run
        Else
            ' Passing Nothing clears the collection's current run. All miniatures are left not
            ' current.
            [Global]._runCollection.SetCurrentRun = Nothing
        End If
        If updateGuiTabs Then
            UpdateGUIForCurrentRunChange()
        End If

    End Sub

    Private Sub SetFirstMiniatureAsCurrentRun()
        Dim miniChart As MiniatureChart

        ' The panels are searched in a fixed order: overlay, evaluation, then runs. The first
        ' control of the first non-empty panel becomes current. If all three are empty, the
        ' current run is cleared.
        If _overlayFlowpanel.Controls.Count > 0 Then
            miniChart = _overlayFlowpanel.Controls(0)
            If miniChart IsNot Nothing Then
                SetRunAsCurrentRun(miniChart.Run, True)
                Return
            End If
        End If


        If _evaluationFlowPanel.Controls.Count > 0 Then
            miniChart = _evaluationFlowPanel.Controls(0)
            If miniChart IsNot Nothing Then
                SetRunAsCurrentRun(miniChart.Run, True)
                Return
            End If
        End If

        If _runFlowpanel.Controls.Count > 0 Then
            miniChart = _runFlowpanel.Controls(0)
            If miniChart IsNot Nothing Then
                SetRunAsCurrentRun(miniChart.Run, True)
                Return
            End If
        End If

        SetRunAsCurrentRun(Nothing, True)
    End Sub

#End Region


    Private Sub InitializeCurveIntervalControls()

        ' The relative-to combo is emptied both before and after the list view setup. After that,
        ' UpdateCurveIntervalControls refills the controls with True.
        _intervalRelativeToCombo.Items.Clear()

        InitializeCurveIntervalListView()


        _intervalRelativeToCombo.Items.Clear()

        UpdateCurveIntervalControls(True)

    End Sub

    Private Sub InitializeCurveIntervalListView()
        'sets up the list view with the column headers

        _curveIntervalListviewSorter = New ListViewColumnSorter
        ' The column sorter is attached before the columns are added, so sorting is ready as soon
        ' as the columns exist.
        _intervalListView.ListViewItemSorter = _curveIntervalListviewSorter
        _intervalListView.OwnerDraw = False

        ' ListView.Clear removes both the items and the columns. Without it, each
        ' re-initialization would add a second set of twelve columns.
        _intervalListView.Clear()

        ' The column widths are in pixels. Text columns are left-aligned and the numeric
        ' statistics columns are right-aligned.
        _intervalListView.Columns.Add(_CURVE_INTERVAL_NAME, 44, HorizontalAlignment.Left)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_CURVE, 44, HorizontalAlignment.Left)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_CONC, 44, HorizontalAlignment.Left)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_TIME, 61, HorizontalAlignment.Right)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_WIDTH, 44, HorizontalAlignment.Right)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_MEAN, 56, HorizontalAlignment.Right)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_MIN, 32, HorizontalAlignment.Right)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_MAX, 36, HorizontalAlignment.Right)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_SD, 31, HorizontalAlignment.Right)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_SLOPE, 43, HorizontalAlignment.Right)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_RELATIVE_INTERVAL, 66, HorizontalAlignment.Left)
        _intervalListView.Columns.Add(_CURVE_INTERVAL_RELATIVE_MEAN, 76, HorizontalAlignment.Right)


    End Sub

    Private Sub ClearCurveIntervalControls()

        ' Because Clear also removes the columns, the list view shows no headers again until
        ' InitializeCurveIntervalListView is run.
        _intervalListView.Clear()
        _intervalEndTextBox.Text = ""
        _intervalStartTextBox.Text = ""
        _intervalNameTextBox.Text = ""

    End Sub




#End Region


#Region "IMainGUI Interface methods"
    ''' <summary>
    ''' The IMainGUI members are thin wrappers that route to the form's private methods. Tool code
    ''' can therefore use undo, the chart and the selection through the interface alone.
    ''' </summary>
    Public Sub RemoveLastAddUndoPoint() Implements IMainGUI.RemoveLastAddUndoPoint
        RemoveLastUndoPoint()
    End Sub


    Public Sub AddUndoPoint(ByVal operation As String) Implements IMainGUI.AddUndo
        AddUndo(operation)
    End Sub


    Public Function GetChart() As ZedGraph.ZedGraphControl Implements IMainGUI.GetChart
        Return _chart
    End Function

    Public Function GetSelectedCurves() As System.Collections.ArrayList Implements IMainGUI.GetSelectedCurves
        ' The curves returned are those that GetCurvesToOperateOn chooses. They are not read
        ' directly from _selectedCurves.
        Return GetCurvesToOperateOn()
    End Function

    Public Sub RefreshSelectionState() Implements IMainGUI.RefreshSelectionState

        ' The selection data is rebuilt first, then the curve check panel is brought in line with
        ' it, and only then is the chart redrawn.
        PopulateSelectedCurves()
        UpdateCurvesCheckFlowPanelSelection()
        _chart.Refresh()
    End Sub

    Public Sub PopulateOverviewGUI() Implements IMainGUI.PopulateOverviewGUI
        PopulateOverview()
    End Sub

    Public Sub UpdateMiniature() Implements IMainGUI.UpdateMiniature
        ' Only the current run's miniature is refreshed.
        UpdateMiniChartData([Global]._runCollection.CurrentRun)
    End Sub

    Public Sub EnableMainGUI(ByVal enable As Boolean) Implements IMainGUI.EnableGUI
        ' EnableGUI handles the form's controls. The whole form's Enabled flag is then also set,
        ' so disabling blocks all input to the form.
        EnableGUI(enable)
        Me.Enabled = enable
    End Sub

    Public Sub ShowChartCursors(ByVal firstVisible As Boolean, ByVal firstXPosition As Double, ByVal firstName As String, ByVal firstFeedbackControl As Control, ByVal secondVisible As Boolean, ByVal secondXPosition As Double, ByVal secondName As String, ByVal secondFeedbackControl As Control, ByVal defaultPosition As Boolean) Implements IMainGUI.ShowChartCursors
        ' The overload that takes feedback controls is called first, with defaultPosition forced
        ' to False. The overload that takes x positions is called second and receives the caller's
        ' defaultPosition.
        ShowCursors(firstVisible, firstFeedbackControl, firstName, secondVisible, secondFeedbackControl, secondName, False)
        ShowCursors(firstVisible, firstXPosition, firstName, secondVisible, secondXPosition, secondName, defaultPosition)
    End Sub


    ' Define an event


    Public Event RunSelectionChanged As IMainGUI.RunSelectionChangedEventHandler Implements IMainGUI.RunSelectionChanged

    Public Event CurveSelectionChanged As IMainGUI.CurveSelectionChangedEventHandler Implements IMainGUI.CurveSelectionChanged

    Public Event CurveVisibilityChanged As IMainGUI.CurveVisibilityChangedEventHandler Implements IMainGUI.CurveVisibilityChanged

    Public Event CurveUpdated As IMainGUI.CurveUpdatedEventHandler Implements IMainGUI.CurveUpdated

#End Region

#Region "PROPERTIES"

    Public ReadOnly Property SelectedRuns() As Hashtable
        Get
            ' The form's own Hashtable is returned, not a copy. Callers therefore see later
            ' selection changes, and any change they make alters the form's selection.
            Return _selectedRuns
        End Get
    End Property

    Public ReadOnly Property SelectedCurves() As Hashtable
        Get
            Return _selectedCurves
        End Get
    End Property

    ''' <summary>
    ''' Copies a Graphics Object to the clipboard in Enhanced Metafile format
    ''' </summary>
    ''' <param name="form">a reference to the form to which to copy the graph</param>
    ''' <param name="thePane">
    ''' The graph in the form of a <see cref="MasterPane"/> object
    ''' </param>
    ''' <remarks>This method exports an Enhanced Metafile version of the graph to the clipboard.
    ''' If the displayed <see cref="MasterPane"/> contains more than one <see cref="GraphPane"/>, then
    ''' the exported image will include all <see cref="GraphPane"/> items.
    ''' </remarks>
    ''' <example>
    ''' <code>
    '''   Private Sub MenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuItem1.Click
    '''       CopyMetafileToClipboard(Me, zedGraphControl1.MasterPane)
    '''   End Sub
    ''' </code>
    ''' </example>
    Public Shared Sub CopyMetafileToClipboard(ByVal form As Form, ByVal thePane As MasterPane)
        Dim grFrom As Graphics
        Dim hDCFrom As IntPtr

        grFrom = form.CreateGraphics()
        ' The form's device context is the reference device that the metafile constructor uses. It
        ' must be released before grFrom is disposed, and that order is kept below.
        hDCFrom = grFrom.GetHdc()

        'The reference metafile will be of the same size as the GraphPane.Rect and GraphPane.TitleRect

        Dim rect As RectangleF = thePane.Rect

        'Estatic magic numbers for cropping of Metafiles
        rect.Height = rect.Height + 3
        ' Only the left and top edges actually grow. For example, a rect at X 10, width 300
        ' becomes X 7, width 303, so its right edge stays at 310. The same happens vertically.
        rect.Width = rect.Width + 3
        rect.X = rect.X - 3
        rect.Y = rect.Y - 3

        'Create and initialize an enhanced metafile
        Dim theMetafile As Metafile = New Metafile(hDCFrom, rect, MetafileFrameUnit.Pixel, EmfType.EmfPlusDual)

        ' The whole MasterPane is drawn, so every GraphPane it holds ends up in the metafile.
        Dim grTo As Graphics = Graphics.FromImage(theMetafile)

        'Draw the GraphObj into the metafile
        thePane.Draw(grTo)

        'Release the device context
        grFrom.ReleaseHdc(hDCFrom)

        'Clean up the graphics
        grFrom.Dispose()
        ' ClipboardMetafileHelper receives the form's window handle and the finished metafile once
        ' both Graphics objects are disposed.
        grTo.Dispose()

        'Put the metafile on the clipboard
        ClipboardMetafileHelper.PutEnhMetafileOnClipboard(form.Handle, theMetafile)

    End Sub

#End Region


#Region "Cursor creation methods"
    ''' <summary>
    ''' MakeMoveCursor, MakeNoDropCursor and MakeCopyCursor all paint a system cursor image onto the
    ''' caller's bitmap, turn the bitmap into a cursor and then dispose the bitmap. Callers must not
    ''' use the bitmap they passed in after the call.
    ''' </summary>
    Public Function MakeMoveCursor(ByVal baseImage As Bitmap) As Cursor

        Dim myCursor As Cursor

        Dim myBMPCursor As Bitmap

        Dim g As Graphics
        Dim cursorHotX, cursorHotY As Integer

        'first set resolution of image
        baseImage.SetResolution(96, 96)

        'Determine the hotspot coordinates
        cursorHotX = baseImage.Width / 2
        ' The hot spot is the bitmap's centre. The "/" gives a Double that is rounded into an
        ' Integer, so a width of 64 gives 32.
        cursorHotY = baseImage.Height / 2

        ' GetCursorImage returns only the non-background part of the system cursor, so centring it
        ' below uses the visible glyph size rather than the full cursor size.
        myBMPCursor = GetCursorImage(Cursors.SizeAll)


        g = Graphics.FromImage(baseImage)

        'Draw in unscaled mode so it matches the correct cursor size. The 48x48 bitmap will be mapped to a 32x32 cursor
        g.DrawImageUnscaled(myBMPCursor, cursorHotX - CInt(myBMPCursor.Width / 2), cursorHotY - CInt(myBMPCursor.Height / 2))

        'All done, so release the little bastard
        myCursor = New Cursor(baseImage.GetHicon())

        g.Dispose()
        myBMPCursor.Dispose()
        ' GetHicon has already produced the icon, so the source bitmap is disposed and the Cursor
        ' keeps only the icon handle.
        baseImage.Dispose()

        Return myCursor

    End Function

    Public Function MakeNoDropCursor(ByVal baseImage As Bitmap) As Cursor

        Dim myCursor As Cursor

        Dim myBMPCursor As Bitmap

        Dim g As Graphics
        Dim cursorHotX, cursorHotY As Integer

        'first set resolution of image
        baseImage.SetResolution(96, 96)

        'Determine the hotspot coordinates
        cursorHotX = baseImage.Width / 2
        cursorHotY = baseImage.Height / 2

        ' This is the same centring as in MakeMoveCursor, but with the "No" system cursor drawn
        ' over the base image.
        myBMPCursor = GetCursorImage(Cursors.No)
        g = Graphics.FromImage(baseImage)

        'Draw in unscaled mode so it matches the correct cursor size. The 48x48 bitmap will be mapped to a 32x32 cursor
        g.DrawImageUnscaled(myBMPCursor, cursorHotX - CInt(myBMPCursor.Width / 2), cursorHotY - CInt(myBMPCursor.Height / 2))

        'All done, so release the little bastard
        myCursor = New Cursor(baseImage.GetHicon())

        g.Dispose()
        myBMPCursor.Dispose()
        baseImage.Dispose()

        Return myCursor

    End Function

    Public Function MakeCopyCursor(ByVal baseImage As Bitmap) As Cursor

        Dim myCursor As Cursor

        Dim myBMPCursor As Bitmap

        Dim g As Graphics

        Dim addPen As Pen
        Dim addImage As Bitmap
        Dim addRect As Rectangle
        Dim addG As Graphics

        'first set resolution of image
        baseImage.SetResolution(96, 96)

        ' Unlike the move cursor, the arrow's top-left corner is placed at the bitmap centre
        ' rather than centred on it. On a 64 by 64 image, for example, the arrow starts at 32, 32.
        myBMPCursor = GetCursorImage(Cursors.Arrow)

        g = Graphics.FromImage(baseImage)

        'Draw in unscaled mode so it matches the correct cursor size. The 48x48 bitmap will be mapped to a 32x32 cursor
        g.DrawImageUnscaled(myBMPCursor, (baseImage.Width / 2), baseImage.Height / 2)

        ' A 9 by 9 white square with a border and a plus sign is drawn. Its lines cross at pixel
        ' 4, 4. The square is then pasted flush into the bottom-right corner of the base image.
        addImage = New Bitmap(9, 9)

        addG = Graphics.FromImage(addImage)

        addPen = New Pen(Color.Black, -1)
        addRect = New Rectangle(0, 0, 8, 8)

        addG.Clear(Color.White)
        addG.DrawRectangle(addPen, addRect)
        addG.DrawLine(addPen, 4, 2, 4, 6)
        addG.DrawLine(addPen, 2, 4, 6, 4)
        g.DrawImageUnscaled(addImage, New Point(baseImage.Width - addImage.Width, baseImage.Height - addImage.Height))


        'All done, so release the little bastard

        myCursor = New Cursor(baseImage.GetHicon())


        ' Every GDI object made here is disposed, including the caller's base image, once the
        ' cursor exists.
        addPen.Dispose()
        addG.Dispose()
        addImage.Dispose()
        g.Dispose()
        baseImage.Dispose()

        Return myCursor

    End Function


    Private Function GetCursorImage(ByVal baseCursor As Cursor) As Bitmap

        Dim cursorBackground As Color
        Dim cursorHeight, cursorTop, cursorWidth, cursorLeft As Integer
        Dim realWidth As Integer
        Dim cursorRect As Rectangle

        Dim srcImage As Bitmap
        Dim g As Graphics
        Dim myBMPCursor As Bitmap

        Dim cursorSize As Size

        cursorSize = New Size()

        'Define the cursor size
        cursorSize = baseCursor.Size
        ' Mono reports 0 x 0 for the standard cursors; Windows gives them the system cursor size.
        If cursorSize.IsEmpty Then cursorSize = SystemInformation.CursorSize

        'First create a bitmap exactly the size of your cursor
        srcImage = New Bitmap(cursorSize.Width, cursorSize.Height)

        g = Graphics.FromImage(srcImage)

        'Now draw the cursor on it, this will give you a cursor on your bitmap with its own transparent background
        Dim targetRect As New Rectangle(0, 0, cursorSize.Width, cursorSize.Height)
        baseCursor.Draw(g, targetRect)

        'Now grab the background colour of the cursor. This will be a corner pixel
        cursorBackground = srcImage.GetPixel(0, 0)

        'This for loops search the bitmap you have created for anything that is not the background colour (eg the cursor image)
        cursorTop = srcImage.Height
        cursorLeft = 0
        cursorWidth = srcImage.Width
        cursorHeight = 0

        For y As Integer = 0 To (cursorSize.Height - 1)
            For x As Integer = 0 To (cursorSize.Width - 1)
                If srcImage.GetPixel(x, y).Equals(cursorBackground) = False Then

                    If x < cursorWidth Then
                        cursorWidth = x
                    End If

                    If x > cursorLeft Then
                        cursorLeft = x
                    End If

                    If y < cursorTop Then
                        cursorTop = y
                    End If

                    If y > cursorHeight Then
                        cursorHeight = y
                    End If
                End If

            Next
        Next

        'Make the rectangle the real dimensions of the cursor
        realWidth = cursorLeft - cursorWidth + 1
        ' Each extent is turned into a size as max minus min plus 1. For example, glyph columns 3
        ' to 14 give a width of 12.
        cursorHeight = cursorHeight - cursorTop + 1

        'These routines just create a new bitmap using rectangles
        cursorRect = New Rectangle(0, 0, realWidth, cursorHeight)

        myBMPCursor = New Bitmap(realWidth, cursorHeight)
        Dim targetG As Graphics
        targetG = Graphics.FromImage(myBMPCursor)

        ' Only the bounding box is copied, starting at its smallest x and y, into a bitmap of
        ' exactly that size. The caller owns the returned bitmap.
        targetG.DrawImage(srcImage, cursorRect, cursorWidth, cursorTop, realWidth, cursorHeight, GraphicsUnit.Pixel)

        targetG.Dispose()
        g.Dispose()
        srcImage.Dispose()

        Return myBMPCursor

    End Function

#End Region


    Public Function GetBitmapGdi(ByVal Ctrl As Control) As Drawing.Bitmap
        Dim FormGraphics As Drawing.Graphics
        ' The copy is made from the window's screen device context with BitBlt, so the bitmap gets
        ' the pixels currently shown on screen.
        FormGraphics = Drawing.Graphics.FromHwnd(Ctrl.Handle)
        Dim Bmp As Drawing.Bitmap
        Bmp = New Drawing.Bitmap(Ctrl.Width, Ctrl.Height, FormGraphics)
        Dim Hdc1 As IntPtr = FormGraphics.GetHdc()
        Dim bmpgraphics As Graphics = Graphics.FromImage(Bmp)
        Dim Hdc2 As IntPtr = bmpgraphics.GetHdc()

        Dim xsrc As Integer
        Dim ysrc As Integer

        If TypeOf Ctrl Is Form Then
            ' For a form, the source offset is the client size minus the window size, plus 4. A
            ' window 816 wide with an 800-wide client area, for example, gives x = -12.
            xsrc = Ctrl.ClientSize.Width - Ctrl.Width + 4
            ysrc = Ctrl.ClientSize.Height - Ctrl.Height + 4
        Else
            xsrc = 0
            ysrc = 0
        End If

        ' The full control size is copied from the window context into the bitmap's context. Both
        ' device contexts are released afterwards, and the caller owns the returned bitmap.
        BitBlt(Hdc2, 0, 0, Ctrl.Width, Ctrl.Height, Hdc1, xsrc, ysrc, _SRC_COPY)
        FormGraphics.ReleaseHdc(Hdc1)
        bmpgraphics.ReleaseHdc(Hdc2)
        bmpgraphics.Dispose()
        FormGraphics.Dispose()

        GetBitmapGdi = Bmp
    End Function

End Class
