Option Strict Off
Option Explicit On

Partial Friend Class MainForm
	Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me._leftPanel = New System.Windows.Forms.Panel
        Me._evaluationCollapsiblePanel = New CollapsiblePanel
        Me._addEvaluationButton = New System.Windows.Forms.Button
        Me._buttonImageList = New System.Windows.Forms.ImageList(Me.components)
        Me._evaluationFlowPanel = New FlowLayoutPanel
        Me._evaluationRVSplitter = New GartelorSplitter
        Me._overlayCollapsiblePanel = New CollapsiblePanel
        Me._newButton = New System.Windows.Forms.Button
        Me._overlayFlowpanel = New FlowLayoutPanel
        Me._runRVSplitter = New GartelorSplitter
        Me._runCollapsiblePanel = New CollapsiblePanel
        Me._runFlowpanel = New FlowLayoutPanel
        Me._addRunButton = New System.Windows.Forms.Button
        Me.Label21 = New System.Windows.Forms.Label
        Me._leftBottomPanel = New System.Windows.Forms.Panel
        Me._moveDownButton = New System.Windows.Forms.Button
        Me._moveUpButton = New System.Windows.Forms.Button
        Me._removeButton = New System.Windows.Forms.Button
        Me._toolbarImageList = New System.Windows.Forms.ImageList(Me.components)
        Me._miniaturContextMenu = New System.Windows.Forms.ContextMenu
        Me._sortByNameMenuItem = New System.Windows.Forms.MenuItem
        Me._sortByTypeMenuItem = New System.Windows.Forms.MenuItem
        Me._sortByColorMenuItem = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me._highlightSelectedMenuItem = New System.Windows.Forms.MenuItem
        Me._duplicateMenuItem = New System.Windows.Forms.MenuItem
        Me._miniPropertiesMenuItem = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me._miniRemoveMenuItem = New System.Windows.Forms.MenuItem
        Me._mainMenu = New System.Windows.Forms.MainMenu(Me.components)
        Me._fileMenuItem = New System.Windows.Forms.MenuItem
        Me._newMenuItem = New System.Windows.Forms.MenuItem
        Me._openMenuItem = New System.Windows.Forms.MenuItem
        Me._openAndMergeMenuItem = New System.Windows.Forms.MenuItem
        Me._saveMenuItem = New System.Windows.Forms.MenuItem
        Me._saveAsMenuItem = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me._exportChartMenuItem = New System.Windows.Forms.MenuItem
        Me._printMenuItem = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me._exitMenuItem = New System.Windows.Forms.MenuItem
        Me._editMenuItem = New System.Windows.Forms.MenuItem
        Me._undoMenuItem = New System.Windows.Forms.MenuItem
        Me._redoMenuItem = New System.Windows.Forms.MenuItem
        Me._addEvaluationSeparatorMenuItem = New System.Windows.Forms.MenuItem
        Me._purgeUndoMenuItem = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me._legendPositionMenuItem = New System.Windows.Forms.MenuItem
        Me._legendTopMenuItem = New System.Windows.Forms.MenuItem
        Me._legendRightMenuItem = New System.Windows.Forms.MenuItem
        Me._legendLeftMenuItem = New System.Windows.Forms.MenuItem
        Me._legendBottomMenuItem = New System.Windows.Forms.MenuItem
        Me._eventsMenuItem = New System.Windows.Forms.MenuItem
        Me._eventNoneMenuItem = New System.Windows.Forms.MenuItem
        Me._eventMarkerMenuItem = New System.Windows.Forms.MenuItem
        Me._eventNameMenuItem = New System.Windows.Forms.MenuItem
        Me._curveIntervalsMenuItem = New System.Windows.Forms.MenuItem
        Me._intervalNoneMenuItem = New System.Windows.Forms.MenuItem
        Me._intervalMarkerMenuItem = New System.Windows.Forms.MenuItem
        Me._intervalNameMenuItem = New System.Windows.Forms.MenuItem
        Me._toolsMenuItem = New System.Windows.Forms.MenuItem
        Me._addEvaluationMenuItem = New System.Windows.Forms.MenuItem
        Me._addSimulatedDataMenuItem = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me._licenseKeyMenuItem = New System.Windows.Forms.MenuItem
        Me._preferencesMenuItem = New System.Windows.Forms.MenuItem
        Me._helpMenuItem = New System.Windows.Forms.MenuItem
        Me._shortCutsMenuItem = New System.Windows.Forms.MenuItem
        Me._helpDocumentMenuItem = New System.Windows.Forms.MenuItem
        Me._regionalHelpMenuItem = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me._aboutMenuItem = New System.Windows.Forms.MenuItem
        Me._factoryMenuItem = New System.Windows.Forms.MenuItem
        Me._imapChecksumMenuItem = New System.Windows.Forms.MenuItem
        Me._viewEventsMenuItem = New System.Windows.Forms.MenuItem
        Me._checkForInvalidCurveDataMenuItem = New System.Windows.Forms.MenuItem
        Me._bottomPanel = New System.Windows.Forms.Panel
        Me._toolsTabControl = New System.Windows.Forms.TabControl
        Me._appearanceTab = New System.Windows.Forms.TabPage
        Me._timeScaleGroupBox = New System.Windows.Forms.GroupBox
        Me._timeHoursRadioButton = New System.Windows.Forms.RadioButton
        Me._timeDaysRadioButton = New System.Windows.Forms.RadioButton
        Me._timeSecondsRadioButton = New System.Windows.Forms.RadioButton
        Me._timeMinutesRadioButton = New System.Windows.Forms.RadioButton
        Me._descriptionPanel = New System.Windows.Forms.GroupBox
        Me._descriptionTextBox = New TextBoxEx
        Me._colorByPanel = New System.Windows.Forms.GroupBox
        Me._colorByAllSameRadiobutton = New System.Windows.Forms.RadioButton
        Me._moreCurvePropertiesButton = New System.Windows.Forms.Button
        Me._colorByConcentrationRadioButton = New System.Windows.Forms.RadioButton
        Me._colorByRunRadioButton = New System.Windows.Forms.RadioButton
        Me._colorBynameRadioButton = New System.Windows.Forms.RadioButton
        Me._colorByCustomRadioButton = New System.Windows.Forms.RadioButton
        Me._chartPropertiesPanel = New System.Windows.Forms.GroupBox
        Me._yAxisTextbox = New TextBoxEx
        Me._xAxisTextbox = New TextBoxEx
        Me._titleTextbox = New TextBoxEx
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me._curvePropertiesPanel = New System.Windows.Forms.GroupBox
        Me._testLineComboBox = New System.Windows.Forms.ComboBox
        Me._testSymbolComboBox = New System.Windows.Forms.ComboBox
        Me._lineWidthComboBox = New System.Windows.Forms.ComboBox
        Me._curveColorPanel = New System.Windows.Forms.Panel
        Me.Label1 = New System.Windows.Forms.Label
        Me._curveColorBotton = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me._lessCurvePropertiesButton = New System.Windows.Forms.Button
        Me._pointSizeComboBox = New System.Windows.Forms.ComboBox
        Me._pointVisibleCheck = New System.Windows.Forms.CheckBox
        Me._pointFillCheck = New System.Windows.Forms.CheckBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me._modificationTab = New System.Windows.Forms.TabPage
        Me._cutSpikesCollapsiblePanel = New CollapsiblePanel
        Me._cutSpikesEndTextBox = New TextBoxEx
        Me._cutSpikesApplyButton = New System.Windows.Forms.Button
        Me._cutSpikesStartTextBox = New TextBoxEx
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label26 = New System.Windows.Forms.Label
        Me._curveConcatPanel = New CollapsiblePanel
        Me.Label20 = New System.Windows.Forms.Label
        Me._curveConcatApplyButton = New System.Windows.Forms.Button
        Me._curveConcatKeepOriginalCheckBox = New System.Windows.Forms.CheckBox
        Me._offsetPanel = New CollapsiblePanel
        Me._offsetXCheckBox = New System.Windows.Forms.CheckBox
        Me._offsetYzeroCheckBox = New System.Windows.Forms.CheckBox
        Me._offsetApplyButton = New System.Windows.Forms.Button
        Me._offsetIntervalCombo = New System.Windows.Forms.ComboBox
        Me._offsetYzeroTextbox = New TextBoxEx
        Me._offsetYZeroLabel = New System.Windows.Forms.Label
        Me._offsetCurveIntervalLabel = New System.Windows.Forms.Label
        Me._curveXAxisExtentsPanel = New CollapsiblePanel
        Me._curveExtentsApplyButton = New System.Windows.Forms.Button
        Me._curveExtentEndTextbox = New TextBoxEx
        Me._curveExtentStartTextbox = New TextBoxEx
        Me.Label19 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me._curveMovePanel = New CollapsiblePanel
        Me._curveMoveApplyButton = New System.Windows.Forms.Button
        Me._moveCurvesDeltaXTextbox = New TextBoxEx
        Me._moveCurvesDeltaYTextbox = New TextBoxEx
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me._curveSubtractionPanel = New CollapsiblePanel
        Me.Label22 = New System.Windows.Forms.Label
        Me._curveSubtractionKeepOriginalCheckbox = New System.Windows.Forms.CheckBox
        Me._curveSubtractionApplyButton = New System.Windows.Forms.Button
        Me._curveSplitPanel = New CollapsiblePanel
        Me._curveSplitXvalueTextbox = New TextBoxEx
        Me._curveSplitApplyButton = New System.Windows.Forms.Button
        Me.Label23 = New System.Windows.Forms.Label
        Me._scalingTab = New System.Windows.Forms.TabPage
        Me._derivativePanel = New CollapsiblePanel
        Me._derivativeNewOverlayCheckBox = New System.Windows.Forms.CheckBox
        Me._derivativeApplyButton = New System.Windows.Forms.Button
        Me._dataReductionPanel = New CollapsiblePanel
        Me._dataReductionButton = New System.Windows.Forms.Button
        Me._dataReductionFactorTextBoxEx = New TextBoxEx
        Me.Label24 = New System.Windows.Forms.Label
        Me._curveScalePanel = New CollapsiblePanel
        Me._curveScaleApplyButton = New System.Windows.Forms.Button
        Me.Label10 = New System.Windows.Forms.Label
        Me._yScaleTextbox = New TextBoxEx
        Me.Label9 = New System.Windows.Forms.Label
        Me._xScaleTextbox = New TextBoxEx
        Me._normalizePanel = New CollapsiblePanel
        Me._normalizeZeroCheckBox = New System.Windows.Forms.CheckBox
        Me._normalizeMaxTextBox = New TextBoxEx
        Me._normalizeMinTextBox = New TextBoxEx
        Me._normalizeButton = New System.Windows.Forms.Button
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me._curveIntervalsTab = New System.Windows.Forms.TabPage
        Me._noCurveIntervalLabel = New System.Windows.Forms.Label
        Me._intervalWidthCheckBox = New System.Windows.Forms.CheckBox
        Me._intervalRelativeToCombo = New System.Windows.Forms.ComboBox
        Me.label17 = New System.Windows.Forms.Label
        Me._intervalRemoveButton = New System.Windows.Forms.Button
        Me._intervalAddButton = New System.Windows.Forms.Button
        Me._intervalWidthTextBox = New TextBoxEx
        Me._intervalNameTextBox = New TextBoxEx
        Me._intervalStartTextBox = New TextBoxEx
        Me._intervalEndTextBox = New TextBoxEx
        Me._intervalListView = New ListViewEx
        Me._nameHeader = New System.Windows.Forms.ColumnHeader
        Me._curveHeader = New System.Windows.Forms.ColumnHeader
        Me._timeHeader = New System.Windows.Forms.ColumnHeader
        Me._widthHeader = New System.Windows.Forms.ColumnHeader
        Me._meanHeader = New System.Windows.Forms.ColumnHeader
        Me._minHeader = New System.Windows.Forms.ColumnHeader
        Me._maxHeader = New System.Windows.Forms.ColumnHeader
        Me._sdHeader = New System.Windows.Forms.ColumnHeader
        Me._slopeHeader = New System.Windows.Forms.ColumnHeader
        Me._relativeHeader = New System.Windows.Forms.ColumnHeader
        Me._relativeMeanHeader = New System.Windows.Forms.ColumnHeader
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me._curveCheckContextMenu = New System.Windows.Forms.ContextMenu
        Me._hideSelectedMenuItem = New System.Windows.Forms.MenuItem
        Me._showSelectedMenuItem = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me._renameCurveMenuItem = New System.Windows.Forms.MenuItem
        Me._removeSelectedCurveMenuItem = New System.Windows.Forms.MenuItem
        Me._mainPanel = New System.Windows.Forms.Panel
        Me._curveListGartelorSplitter = New GartelorSplitter
        Me._chartPanel = New System.Windows.Forms.Panel
        Me._coordsLabel = New System.Windows.Forms.Label
        Me._chart = New ZedGraph.ZedGraphControl
        Me._curveListPanel = New System.Windows.Forms.Panel
        Me._legendCheckBox = New System.Windows.Forms.CheckBox
        Me._curveCheckFlowpanel = New FlowLayoutPanel
        Me._deselectAllCurvesButton = New System.Windows.Forms.Button
        Me._selectAllCurvesButton = New System.Windows.Forms.Button
        Me._openFileDialog = New System.Windows.Forms.OpenFileDialog
        Me._saveFileDialog = New System.Windows.Forms.SaveFileDialog
        Me._colorDialog = New System.Windows.Forms.ColorDialog
        Me._toolBar = New System.Windows.Forms.ToolBar
        Me._newToolBarButton = New System.Windows.Forms.ToolBarButton
        Me._openToolBarButton = New System.Windows.Forms.ToolBarButton
        Me._saveToolBarButton = New System.Windows.Forms.ToolBarButton
        Me._separator1 = New System.Windows.Forms.ToolBarButton
        Me._printToolBarButton = New System.Windows.Forms.ToolBarButton
        Me._separator2 = New System.Windows.Forms.ToolBarButton
        Me._undoToolBarButton = New System.Windows.Forms.ToolBarButton
        Me._redoToolBarButton = New System.Windows.Forms.ToolBarButton
        Me._separator3 = New System.Windows.Forms.ToolBarButton
        Me._propertiesToolBarButton = New System.Windows.Forms.ToolBarButton
        Me._curveCheckToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me._mainToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me._zedgraphSymbolImageList = New System.Windows.Forms.ImageList(Me.components)
        Me._bottomPanelSplitter = New GartelorSplitter
        Me._leftPanelSplitter = New GartelorSplitter
        Me._zedgraphLineImageList = New System.Windows.Forms.ImageList(Me.components)
        Me._leftPanel.SuspendLayout()
        Me._evaluationCollapsiblePanel.SuspendLayout()
        Me._overlayCollapsiblePanel.SuspendLayout()
        Me._runCollapsiblePanel.SuspendLayout()
        Me._leftBottomPanel.SuspendLayout()
        Me._bottomPanel.SuspendLayout()
        Me._toolsTabControl.SuspendLayout()
        Me._appearanceTab.SuspendLayout()
        Me._timeScaleGroupBox.SuspendLayout()
        Me._descriptionPanel.SuspendLayout()
        Me._colorByPanel.SuspendLayout()
        Me._chartPropertiesPanel.SuspendLayout()
        Me._curvePropertiesPanel.SuspendLayout()
        Me._modificationTab.SuspendLayout()
        Me._cutSpikesCollapsiblePanel.SuspendLayout()
        Me._curveConcatPanel.SuspendLayout()
        Me._offsetPanel.SuspendLayout()
        Me._curveXAxisExtentsPanel.SuspendLayout()
        Me._curveMovePanel.SuspendLayout()
        Me._curveSubtractionPanel.SuspendLayout()
        Me._curveSplitPanel.SuspendLayout()
        Me._scalingTab.SuspendLayout()
        Me._derivativePanel.SuspendLayout()
        Me._dataReductionPanel.SuspendLayout()
        Me._curveScalePanel.SuspendLayout()
        Me._normalizePanel.SuspendLayout()
        Me._curveIntervalsTab.SuspendLayout()
        Me._mainPanel.SuspendLayout()
        Me._chartPanel.SuspendLayout()
        Me._curveListPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        '_leftPanel
        '
        Me._leftPanel.Controls.Add(Me._evaluationCollapsiblePanel)
        Me._leftPanel.Controls.Add(Me._evaluationRVSplitter)
        Me._leftPanel.Controls.Add(Me._overlayCollapsiblePanel)
        Me._leftPanel.Controls.Add(Me._runRVSplitter)
        Me._leftPanel.Controls.Add(Me._runCollapsiblePanel)
        Me._leftPanel.Controls.Add(Me._leftBottomPanel)
        Me._leftPanel.Dock = System.Windows.Forms.DockStyle.Left
        Me._leftPanel.Location = New System.Drawing.Point(0, 42)
        Me._leftPanel.Name = "_leftPanel"
        Me._leftPanel.Size = New System.Drawing.Size(179, 549)
        Me._leftPanel.TabIndex = 1
        '
        '_evaluationCollapsiblePanel
        '
        Me._evaluationCollapsiblePanel.AcceptButton = Nothing
        Me._evaluationCollapsiblePanel.Controls.Add(Me._addEvaluationButton)
        Me._evaluationCollapsiblePanel.Controls.Add(Me._evaluationFlowPanel)
        Me._evaluationCollapsiblePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me._evaluationCollapsiblePanel.EnabledCollapsibility = True
        Me._evaluationCollapsiblePanel.isMinimized = False
        Me._evaluationCollapsiblePanel.Location = New System.Drawing.Point(0, 182)
        Me._evaluationCollapsiblePanel.Name = "_evaluationCollapsiblePanel"
        Me._evaluationCollapsiblePanel.Size = New System.Drawing.Size(179, 180)
        Me._evaluationCollapsiblePanel.TabIndex = 1
        Me._evaluationCollapsiblePanel.Text = "Evaluations (0)"
        '
        '_addEvaluationButton
        '
        Me._addEvaluationButton.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me._addEvaluationButton.ImageIndex = 4
        Me._addEvaluationButton.ImageList = Me._buttonImageList
        Me._addEvaluationButton.Location = New System.Drawing.Point(8, 24)
        Me._addEvaluationButton.Name = "_addEvaluationButton"
        Me._addEvaluationButton.Size = New System.Drawing.Size(117, 23)
        Me._addEvaluationButton.TabIndex = 0
        Me._addEvaluationButton.Text = "Ne&w Evaluation..."
        Me._addEvaluationButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me._mainToolTip.SetToolTip(Me._addEvaluationButton, "Add a new Overlay plot to the data set")
        '
        '_buttonImageList
        '
        Me._buttonImageList.ImageStream = CType(resources.GetObject("_buttonImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me._buttonImageList.TransparentColor = System.Drawing.Color.Lime
        Me._buttonImageList.Images.SetKeyName(0, "")
        Me._buttonImageList.Images.SetKeyName(1, "")
        Me._buttonImageList.Images.SetKeyName(2, "")
        Me._buttonImageList.Images.SetKeyName(3, "")
        Me._buttonImageList.Images.SetKeyName(4, "")
        '
        '_evaluationFlowPanel
        '
        Me._evaluationFlowPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._evaluationFlowPanel.AutoScroll = True
        Me._evaluationFlowPanel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._evaluationFlowPanel.Cursor = System.Windows.Forms.Cursors.Default
        Me._evaluationFlowPanel.FillOrientation = FlowLayoutPanel.Orientation.Row
        Me._evaluationFlowPanel.Location = New System.Drawing.Point(3, 53)
        Me._evaluationFlowPanel.MouseAutoScrollEnabled = True
        Me._evaluationFlowPanel.MouseAutoScrollMode = FlowLayoutPanel.AutoScrollMode.OnMouseDragOver
        Me._evaluationFlowPanel.MouseAutoScrollSize = 2
        Me._evaluationFlowPanel.Name = "_evaluationFlowPanel"
        Me._evaluationFlowPanel.Size = New System.Drawing.Size(173, 123)
        Me._evaluationFlowPanel.TabIndex = 1
        '
        '_evaluationRVSplitter
        '
        Me._evaluationRVSplitter.Dock = System.Windows.Forms.DockStyle.Top
        Me._evaluationRVSplitter.Location = New System.Drawing.Point(0, 177)
        Me._evaluationRVSplitter.MinExtra = 52
        Me._evaluationRVSplitter.MinSize = 52
        Me._evaluationRVSplitter.Name = "_evaluationRVSplitter"
        Me._evaluationRVSplitter.Size = New System.Drawing.Size(179, 5)
        Me._evaluationRVSplitter.TabIndex = 5
        Me._evaluationRVSplitter.TabStop = False
        '
        '_overlayCollapsiblePanel
        '
        Me._overlayCollapsiblePanel.AcceptButton = Nothing
        Me._overlayCollapsiblePanel.Controls.Add(Me._newButton)
        Me._overlayCollapsiblePanel.Controls.Add(Me._overlayFlowpanel)
        Me._overlayCollapsiblePanel.Dock = System.Windows.Forms.DockStyle.Top
        Me._overlayCollapsiblePanel.EnabledCollapsibility = True
        Me._overlayCollapsiblePanel.isMinimized = False
        Me._overlayCollapsiblePanel.Location = New System.Drawing.Point(0, 0)
        Me._overlayCollapsiblePanel.Name = "_overlayCollapsiblePanel"
        Me._overlayCollapsiblePanel.Size = New System.Drawing.Size(179, 177)
        Me._overlayCollapsiblePanel.TabIndex = 0
        Me._overlayCollapsiblePanel.Text = "Overlays (0)"
        '
        '_newButton
        '
        Me._newButton.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me._newButton.ImageIndex = 3
        Me._newButton.ImageList = Me._buttonImageList
        Me._newButton.Location = New System.Drawing.Point(8, 24)
        Me._newButton.Name = "_newButton"
        Me._newButton.Size = New System.Drawing.Size(96, 23)
        Me._newButton.TabIndex = 0
        Me._newButton.Text = "&New Overlay"
        Me._newButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me._mainToolTip.SetToolTip(Me._newButton, "Add a new Overlay plot to the data set")
        '
        '_overlayFlowpanel
        '
        Me._overlayFlowpanel.AllowDrop = True
        Me._overlayFlowpanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._overlayFlowpanel.AutoScroll = True
        Me._overlayFlowpanel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._overlayFlowpanel.Cursor = System.Windows.Forms.Cursors.Default
        Me._overlayFlowpanel.FillOrientation = FlowLayoutPanel.Orientation.Row
        Me._overlayFlowpanel.Location = New System.Drawing.Point(3, 56)
        Me._overlayFlowpanel.MouseAutoScrollEnabled = True
        Me._overlayFlowpanel.MouseAutoScrollMode = FlowLayoutPanel.AutoScrollMode.OnMouseDragOver
        Me._overlayFlowpanel.MouseAutoScrollSize = 2
        Me._overlayFlowpanel.Name = "_overlayFlowpanel"
        Me._overlayFlowpanel.Size = New System.Drawing.Size(173, 118)
        Me._overlayFlowpanel.TabIndex = 1
        '
        '_runRVSplitter
        '
        Me._runRVSplitter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._runRVSplitter.Location = New System.Drawing.Point(0, 362)
        Me._runRVSplitter.MinExtra = 52
        Me._runRVSplitter.MinSize = 52
        Me._runRVSplitter.Name = "_runRVSplitter"
        Me._runRVSplitter.Size = New System.Drawing.Size(179, 5)
        Me._runRVSplitter.TabIndex = 3
        Me._runRVSplitter.TabStop = False
        '
        '_runCollapsiblePanel
        '
        Me._runCollapsiblePanel.AcceptButton = Nothing
        Me._runCollapsiblePanel.Controls.Add(Me._runFlowpanel)
        Me._runCollapsiblePanel.Controls.Add(Me._addRunButton)
        Me._runCollapsiblePanel.Controls.Add(Me.Label21)
        Me._runCollapsiblePanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._runCollapsiblePanel.EnabledCollapsibility = True
        Me._runCollapsiblePanel.isMinimized = False
        Me._runCollapsiblePanel.Location = New System.Drawing.Point(0, 367)
        Me._runCollapsiblePanel.Name = "_runCollapsiblePanel"
        Me._runCollapsiblePanel.Size = New System.Drawing.Size(179, 142)
        Me._runCollapsiblePanel.TabIndex = 2
        Me._runCollapsiblePanel.Text = "Runs (0)"
        '
        '_runFlowpanel
        '
        Me._runFlowpanel.AllowDrop = True
        Me._runFlowpanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._runFlowpanel.AutoScroll = True
        Me._runFlowpanel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._runFlowpanel.Cursor = System.Windows.Forms.Cursors.Default
        Me._runFlowpanel.FillOrientation = FlowLayoutPanel.Orientation.Row
        Me._runFlowpanel.Location = New System.Drawing.Point(3, 56)
        Me._runFlowpanel.MouseAutoScrollEnabled = True
        Me._runFlowpanel.MouseAutoScrollMode = FlowLayoutPanel.AutoScrollMode.OnMouseDragOver
        Me._runFlowpanel.MouseAutoScrollSize = 2
        Me._runFlowpanel.Name = "_runFlowpanel"
        Me._runFlowpanel.Size = New System.Drawing.Size(173, 83)
        Me._runFlowpanel.TabIndex = 2
        '
        '_addRunButton
        '
        Me._addRunButton.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me._addRunButton.ImageIndex = 2
        Me._addRunButton.ImageList = Me._buttonImageList
        Me._addRunButton.Location = New System.Drawing.Point(8, 24)
        Me._addRunButton.Name = "_addRunButton"
        Me._addRunButton.Size = New System.Drawing.Size(80, 23)
        Me._addRunButton.TabIndex = 0
        Me._addRunButton.Text = "&Add run..."
        Me._addRunButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me._mainToolTip.SetToolTip(Me._addRunButton, "Add a run to the data set")
        '
        'Label21
        '
        Me.Label21.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label21.Location = New System.Drawing.Point(88, 22)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(88, 27)
        Me.Label21.TabIndex = 1
        Me.Label21.Text = "Drag and drop a run to an overlay"
        '
        '_leftBottomPanel
        '
        Me._leftBottomPanel.Controls.Add(Me._moveDownButton)
        Me._leftBottomPanel.Controls.Add(Me._moveUpButton)
        Me._leftBottomPanel.Controls.Add(Me._removeButton)
        Me._leftBottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._leftBottomPanel.Location = New System.Drawing.Point(0, 509)
        Me._leftBottomPanel.Name = "_leftBottomPanel"
        Me._leftBottomPanel.Size = New System.Drawing.Size(179, 40)
        Me._leftBottomPanel.TabIndex = 3
        '
        '_moveDownButton
        '
        Me._moveDownButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._moveDownButton.ImageIndex = 1
        Me._moveDownButton.ImageList = Me._buttonImageList
        Me._moveDownButton.Location = New System.Drawing.Point(144, 8)
        Me._moveDownButton.Name = "_moveDownButton"
        Me._moveDownButton.Size = New System.Drawing.Size(23, 23)
        Me._moveDownButton.TabIndex = 2
        Me._mainToolTip.SetToolTip(Me._moveDownButton, "Move the selected item downwards")
        '
        '_moveUpButton
        '
        Me._moveUpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._moveUpButton.ImageIndex = 0
        Me._moveUpButton.ImageList = Me._buttonImageList
        Me._moveUpButton.Location = New System.Drawing.Point(120, 8)
        Me._moveUpButton.Name = "_moveUpButton"
        Me._moveUpButton.Size = New System.Drawing.Size(23, 23)
        Me._moveUpButton.TabIndex = 1
        Me._mainToolTip.SetToolTip(Me._moveUpButton, "Move the selected item upwards")
        '
        '_removeButton
        '
        Me._removeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._removeButton.Location = New System.Drawing.Point(8, 8)
        Me._removeButton.Name = "_removeButton"
        Me._removeButton.Size = New System.Drawing.Size(104, 23)
        Me._removeButton.TabIndex = 0
        Me._removeButton.Text = "&Remove selected"
        Me._mainToolTip.SetToolTip(Me._removeButton, "Remove the selected thumbnail from the data set")
        '
        '_toolbarImageList
        '
        Me._toolbarImageList.ImageStream = CType(resources.GetObject("_toolbarImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me._toolbarImageList.TransparentColor = System.Drawing.Color.Lime
        Me._toolbarImageList.Images.SetKeyName(0, "")
        Me._toolbarImageList.Images.SetKeyName(1, "")
        Me._toolbarImageList.Images.SetKeyName(2, "")
        Me._toolbarImageList.Images.SetKeyName(3, "")
        Me._toolbarImageList.Images.SetKeyName(4, "")
        Me._toolbarImageList.Images.SetKeyName(5, "")
        Me._toolbarImageList.Images.SetKeyName(6, "")
        '
        '_miniaturContextMenu
        '
        Me._miniaturContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._sortByNameMenuItem, Me._sortByTypeMenuItem, Me._sortByColorMenuItem, Me.MenuItem7, Me._highlightSelectedMenuItem, Me._duplicateMenuItem, Me._miniPropertiesMenuItem, Me.MenuItem1, Me._miniRemoveMenuItem})
        '
        '_sortByNameMenuItem
        '
        Me._sortByNameMenuItem.Index = 0
        Me._sortByNameMenuItem.Text = "Sort by &name"
        '
        '_sortByTypeMenuItem
        '
        Me._sortByTypeMenuItem.Index = 1
        Me._sortByTypeMenuItem.Text = "Sort by &type"
        '
        '_sortByColorMenuItem
        '
        Me._sortByColorMenuItem.Index = 2
        Me._sortByColorMenuItem.Text = "Sort by &color"
        '
        'MenuItem7
        '
        Me.MenuItem7.Index = 3
        Me.MenuItem7.Text = "-"
        '
        '_highlightSelectedMenuItem
        '
        Me._highlightSelectedMenuItem.Index = 4
        Me._highlightSelectedMenuItem.Text = "&Highlight selected items"
        '
        '_duplicateMenuItem
        '
        Me._duplicateMenuItem.Index = 5
        Me._duplicateMenuItem.Text = "&Duplicate item"
        '
        '_miniPropertiesMenuItem
        '
        Me._miniPropertiesMenuItem.Index = 6
        Me._miniPropertiesMenuItem.Text = "P&roperties"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 7
        Me.MenuItem1.Text = "-"
        '
        '_miniRemoveMenuItem
        '
        Me._miniRemoveMenuItem.Index = 8
        Me._miniRemoveMenuItem.Text = "&Remove selected items"
        '
        '_mainMenu
        '
        Me._mainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._fileMenuItem, Me._editMenuItem, Me.MenuItem5, Me._toolsMenuItem, Me._helpMenuItem, Me._factoryMenuItem})
        '
        '_fileMenuItem
        '
        Me._fileMenuItem.Index = 0
        Me._fileMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._newMenuItem, Me._openMenuItem, Me._openAndMergeMenuItem, Me._saveMenuItem, Me._saveAsMenuItem, Me.MenuItem6, Me._exportChartMenuItem, Me._printMenuItem, Me.MenuItem3, Me._exitMenuItem})
        Me._fileMenuItem.Text = "&File"
        '
        '_newMenuItem
        '
        Me._newMenuItem.Index = 0
        Me._newMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlN
        Me._newMenuItem.Text = "&New"
        '
        '_openMenuItem
        '
        Me._openMenuItem.Index = 1
        Me._openMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlO
        Me._openMenuItem.Text = "&Open..."
        '
        '_openAndMergeMenuItem
        '
        Me._openAndMergeMenuItem.Index = 2
        Me._openAndMergeMenuItem.Text = "Open and &merge..."
        '
        '_saveMenuItem
        '
        Me._saveMenuItem.Index = 3
        Me._saveMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlS
        Me._saveMenuItem.Text = "&Save"
        '
        '_saveAsMenuItem
        '
        Me._saveAsMenuItem.Index = 4
        Me._saveAsMenuItem.Text = "Save &As..."
        '
        'MenuItem6
        '
        Me.MenuItem6.Index = 5
        Me.MenuItem6.Text = "-"
        '
        '_exportChartMenuItem
        '
        Me._exportChartMenuItem.Index = 6
        Me._exportChartMenuItem.Text = "&Export graph..."
        '
        '_printMenuItem
        '
        Me._printMenuItem.Index = 7
        Me._printMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlP
        Me._printMenuItem.Text = "&Print..."
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 8
        Me.MenuItem3.Text = "-"
        '
        '_exitMenuItem
        '
        Me._exitMenuItem.Index = 9
        Me._exitMenuItem.Text = "E&xit"
        '
        '_editMenuItem
        '
        Me._editMenuItem.Index = 1
        Me._editMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._undoMenuItem, Me._redoMenuItem, Me._addEvaluationSeparatorMenuItem, Me._purgeUndoMenuItem})
        Me._editMenuItem.Text = "&Edit"
        '
        '_undoMenuItem
        '
        Me._undoMenuItem.Index = 0
        Me._undoMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlZ
        Me._undoMenuItem.Text = "&Undo"
        '
        '_redoMenuItem
        '
        Me._redoMenuItem.Index = 1
        Me._redoMenuItem.Shortcut = System.Windows.Forms.Shortcut.CtrlY
        Me._redoMenuItem.Text = "&Redo"
        '
        '_addEvaluationSeparatorMenuItem
        '
        Me._addEvaluationSeparatorMenuItem.Index = 2
        Me._addEvaluationSeparatorMenuItem.Text = "-"
        '
        '_purgeUndoMenuItem
        '
        Me._purgeUndoMenuItem.Index = 3
        Me._purgeUndoMenuItem.Text = "&Purge undo"
        '
        'MenuItem5
        '
        Me.MenuItem5.Index = 2
        Me.MenuItem5.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._legendPositionMenuItem, Me._eventsMenuItem, Me._curveIntervalsMenuItem})
        Me.MenuItem5.Text = "&View"
        '
        '_legendPositionMenuItem
        '
        Me._legendPositionMenuItem.Index = 0
        Me._legendPositionMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._legendTopMenuItem, Me._legendRightMenuItem, Me._legendLeftMenuItem, Me._legendBottomMenuItem})
        Me._legendPositionMenuItem.Text = "&Legend position"
        '
        '_legendTopMenuItem
        '
        Me._legendTopMenuItem.Index = 0
        Me._legendTopMenuItem.Text = "&Top"
        '
        '_legendRightMenuItem
        '
        Me._legendRightMenuItem.Index = 1
        Me._legendRightMenuItem.Text = "&Right"
        '
        '_legendLeftMenuItem
        '
        Me._legendLeftMenuItem.Index = 2
        Me._legendLeftMenuItem.Text = "&Left"
        '
        '_legendBottomMenuItem
        '
        Me._legendBottomMenuItem.Index = 3
        Me._legendBottomMenuItem.Text = "&Bottom"
        '
        '_eventsMenuItem
        '
        Me._eventsMenuItem.Index = 1
        Me._eventsMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._eventNoneMenuItem, Me._eventMarkerMenuItem, Me._eventNameMenuItem})
        Me._eventsMenuItem.Text = "Curve &events"
        '
        '_eventNoneMenuItem
        '
        Me._eventNoneMenuItem.Index = 0
        Me._eventNoneMenuItem.Text = "&None"
        '
        '_eventMarkerMenuItem
        '
        Me._eventMarkerMenuItem.Index = 1
        Me._eventMarkerMenuItem.Text = "&Marker"
        '
        '_eventNameMenuItem
        '
        Me._eventNameMenuItem.Index = 2
        Me._eventNameMenuItem.Text = "M&arker && name"
        '
        '_curveIntervalsMenuItem
        '
        Me._curveIntervalsMenuItem.Index = 2
        Me._curveIntervalsMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._intervalNoneMenuItem, Me._intervalMarkerMenuItem, Me._intervalNameMenuItem})
        Me._curveIntervalsMenuItem.Text = "&Curve intervals"
        '
        '_intervalNoneMenuItem
        '
        Me._intervalNoneMenuItem.Index = 0
        Me._intervalNoneMenuItem.Text = "&None"
        '
        '_intervalMarkerMenuItem
        '
        Me._intervalMarkerMenuItem.Index = 1
        Me._intervalMarkerMenuItem.Text = "&Marker"
        '
        '_intervalNameMenuItem
        '
        Me._intervalNameMenuItem.Index = 2
        Me._intervalNameMenuItem.Text = "M&arker && name"
        '
        '_toolsMenuItem
        '
        Me._toolsMenuItem.Index = 3
        Me._toolsMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._addEvaluationMenuItem, Me._addSimulatedDataMenuItem, Me.MenuItem4, Me._licenseKeyMenuItem, Me._preferencesMenuItem})
        Me._toolsMenuItem.Text = "&Tools"
        '
        '_addEvaluationMenuItem
        '
        Me._addEvaluationMenuItem.Index = 0
        Me._addEvaluationMenuItem.Text = "&Add evaluation..."
        '
        '_addSimulatedDataMenuItem
        '
        Me._addSimulatedDataMenuItem.Index = 1
        Me._addSimulatedDataMenuItem.Text = "Add &simulated data..."
        '
        'MenuItem4
        '
        Me.MenuItem4.Index = 2
        Me.MenuItem4.Text = "-"
        '
        '_licenseKeyMenuItem
        '
        Me._licenseKeyMenuItem.Index = 3
        Me._licenseKeyMenuItem.Text = "&License key..."
        '
        '_preferencesMenuItem
        '
        Me._preferencesMenuItem.Index = 4
        Me._preferencesMenuItem.Text = "&Preferences..."
        '
        '_helpMenuItem
        '
        Me._helpMenuItem.Index = 4
        Me._helpMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._shortCutsMenuItem, Me._helpDocumentMenuItem, Me._regionalHelpMenuItem, Me.MenuItem8, Me._aboutMenuItem})
        Me._helpMenuItem.Text = "&Help"
        '
        '_shortCutsMenuItem
        '
        Me._shortCutsMenuItem.Index = 0
        Me._shortCutsMenuItem.Text = "&Short cuts..."
        '
        '_helpDocumentMenuItem
        '
        Me._helpDocumentMenuItem.Index = 1
        Me._helpDocumentMenuItem.Text = "&Help..."
        '
        '_regionalHelpMenuItem
        '
        Me._regionalHelpMenuItem.Index = 2
        Me._regionalHelpMenuItem.Text = "&Regional help..."
        '
        'MenuItem8
        '
        Me.MenuItem8.Index = 3
        Me.MenuItem8.Text = "-"
        '
        '_aboutMenuItem
        '
        Me._aboutMenuItem.Index = 4
        Me._aboutMenuItem.Text = "&About..."
        '
        '_factoryMenuItem
        '
        Me._factoryMenuItem.Index = 5
        Me._factoryMenuItem.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._imapChecksumMenuItem, Me._viewEventsMenuItem, Me._checkForInvalidCurveDataMenuItem})
        Me._factoryMenuItem.Text = "FACTORY TOOLS"
        Me._factoryMenuItem.Visible = False
        '
        '_imapChecksumMenuItem
        '
        Me._imapChecksumMenuItem.Index = 0
        Me._imapChecksumMenuItem.Text = "IMAP checksum..."
        '
        '_viewEventsMenuItem
        '
        Me._viewEventsMenuItem.Index = 1
        Me._viewEventsMenuItem.Text = "View curve events..."
        '
        '_checkForInvalidCurveDataMenuItem
        '
        Me._checkForInvalidCurveDataMenuItem.Index = 2
        Me._checkForInvalidCurveDataMenuItem.Text = "Check for invalid curve data"
        '
        '_bottomPanel
        '
        Me._bottomPanel.Controls.Add(Me._toolsTabControl)
        Me._bottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._bottomPanel.Location = New System.Drawing.Point(184, 381)
        Me._bottomPanel.Name = "_bottomPanel"
        Me._bottomPanel.Size = New System.Drawing.Size(1100, 210)
        Me._bottomPanel.TabIndex = 2
        '
        '_toolsTabControl
        '
        Me._toolsTabControl.Alignment = System.Windows.Forms.TabAlignment.Bottom
        Me._toolsTabControl.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._toolsTabControl.Controls.Add(Me._appearanceTab)
        Me._toolsTabControl.Controls.Add(Me._modificationTab)
        Me._toolsTabControl.Controls.Add(Me._scalingTab)
        Me._toolsTabControl.Controls.Add(Me._curveIntervalsTab)
        Me._toolsTabControl.Location = New System.Drawing.Point(0, 0)
        Me._toolsTabControl.Multiline = True
        Me._toolsTabControl.Name = "_toolsTabControl"
        Me._toolsTabControl.Padding = New System.Drawing.Point(12, 3)
        Me._toolsTabControl.SelectedIndex = 0
        Me._toolsTabControl.Size = New System.Drawing.Size(1100, 206)
        Me._toolsTabControl.TabIndex = 0
        '
        '_appearanceTab
        '
        Me._appearanceTab.AutoScroll = True
        Me._appearanceTab.Controls.Add(Me._timeScaleGroupBox)
        Me._appearanceTab.Controls.Add(Me._descriptionPanel)
        Me._appearanceTab.Controls.Add(Me._colorByPanel)
        Me._appearanceTab.Controls.Add(Me._chartPropertiesPanel)
        Me._appearanceTab.Controls.Add(Me._curvePropertiesPanel)
        Me._appearanceTab.Location = New System.Drawing.Point(4, 4)
        Me._appearanceTab.Name = "_appearanceTab"
        Me._appearanceTab.Size = New System.Drawing.Size(1092, 180)
        Me._appearanceTab.TabIndex = 0
        Me._appearanceTab.Text = "Appearance"
        Me._appearanceTab.ToolTipText = "Change the appearance of the graph"
        '
        '_timeScaleGroupBox
        '
        Me._timeScaleGroupBox.Controls.Add(Me._timeHoursRadioButton)
        Me._timeScaleGroupBox.Controls.Add(Me._timeDaysRadioButton)
        Me._timeScaleGroupBox.Controls.Add(Me._timeSecondsRadioButton)
        Me._timeScaleGroupBox.Controls.Add(Me._timeMinutesRadioButton)
        Me._timeScaleGroupBox.Location = New System.Drawing.Point(462, 0)
        Me._timeScaleGroupBox.Name = "_timeScaleGroupBox"
        Me._timeScaleGroupBox.Size = New System.Drawing.Size(80, 128)
        Me._timeScaleGroupBox.TabIndex = 6
        Me._timeScaleGroupBox.TabStop = False
        Me._timeScaleGroupBox.Text = "Time scale"
        Me._mainToolTip.SetToolTip(Me._timeScaleGroupBox, "Change the automatic color scheme for the plot")
        '
        '_timeHoursRadioButton
        '
        Me._timeHoursRadioButton.Location = New System.Drawing.Point(6, 45)
        Me._timeHoursRadioButton.Name = "_timeHoursRadioButton"
        Me._timeHoursRadioButton.Size = New System.Drawing.Size(64, 16)
        Me._timeHoursRadioButton.TabIndex = 1
        Me._timeHoursRadioButton.Text = "Hours"
        Me._mainToolTip.SetToolTip(Me._timeHoursRadioButton, "Change the time scale for the plot")
        '
        '_timeDaysRadioButton
        '
        Me._timeDaysRadioButton.Location = New System.Drawing.Point(6, 19)
        Me._timeDaysRadioButton.Name = "_timeDaysRadioButton"
        Me._timeDaysRadioButton.Size = New System.Drawing.Size(64, 16)
        Me._timeDaysRadioButton.TabIndex = 0
        Me._timeDaysRadioButton.Text = "Days"
        Me._mainToolTip.SetToolTip(Me._timeDaysRadioButton, "Change the time scale for the plot")
        '
        '_timeSecondsRadioButton
        '
        Me._timeSecondsRadioButton.Location = New System.Drawing.Point(6, 97)
        Me._timeSecondsRadioButton.Name = "_timeSecondsRadioButton"
        Me._timeSecondsRadioButton.Size = New System.Drawing.Size(72, 16)
        Me._timeSecondsRadioButton.TabIndex = 3
        Me._timeSecondsRadioButton.Text = "Seconds"
        Me._mainToolTip.SetToolTip(Me._timeSecondsRadioButton, "Change the time scale for the plot")
        '
        '_timeMinutesRadioButton
        '
        Me._timeMinutesRadioButton.Location = New System.Drawing.Point(6, 71)
        Me._timeMinutesRadioButton.Name = "_timeMinutesRadioButton"
        Me._timeMinutesRadioButton.Size = New System.Drawing.Size(64, 16)
        Me._timeMinutesRadioButton.TabIndex = 2
        Me._timeMinutesRadioButton.Text = "Minutes"
        Me._mainToolTip.SetToolTip(Me._timeMinutesRadioButton, "Change the time scale for the plot")
        '
        '_descriptionPanel
        '
        Me._descriptionPanel.Controls.Add(Me._descriptionTextBox)
        Me._descriptionPanel.Location = New System.Drawing.Point(208, 0)
        Me._descriptionPanel.Name = "_descriptionPanel"
        Me._descriptionPanel.Size = New System.Drawing.Size(248, 128)
        Me._descriptionPanel.TabIndex = 1
        Me._descriptionPanel.TabStop = False
        Me._descriptionPanel.Text = "Description"
        '
        '_descriptionTextBox
        '
        Me._descriptionTextBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._descriptionTextBox.Location = New System.Drawing.Point(8, 16)
        Me._descriptionTextBox.Multiline = True
        Me._descriptionTextBox.Name = "_descriptionTextBox"
        Me._descriptionTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me._descriptionTextBox.Size = New System.Drawing.Size(232, 104)
        Me._descriptionTextBox.TabIndex = 0
        Me._mainToolTip.SetToolTip(Me._descriptionTextBox, "Editable description for the current plot")
        Me._descriptionTextBox.WordWrap = False
        '
        '_colorByPanel
        '
        Me._colorByPanel.Controls.Add(Me._colorByAllSameRadiobutton)
        Me._colorByPanel.Controls.Add(Me._moreCurvePropertiesButton)
        Me._colorByPanel.Controls.Add(Me._colorByConcentrationRadioButton)
        Me._colorByPanel.Controls.Add(Me._colorByRunRadioButton)
        Me._colorByPanel.Controls.Add(Me._colorBynameRadioButton)
        Me._colorByPanel.Controls.Add(Me._colorByCustomRadioButton)
        Me._colorByPanel.Location = New System.Drawing.Point(546, 0)
        Me._colorByPanel.Name = "_colorByPanel"
        Me._colorByPanel.Size = New System.Drawing.Size(150, 128)
        Me._colorByPanel.TabIndex = 2
        Me._colorByPanel.TabStop = False
        Me._colorByPanel.Text = "Curve colors"
        Me._mainToolTip.SetToolTip(Me._colorByPanel, "Change the automatic color scheme for the plot")
        '
        '_colorByAllSameRadiobutton
        '
        Me._colorByAllSameRadiobutton.Location = New System.Drawing.Point(6, 85)
        Me._colorByAllSameRadiobutton.Name = "_colorByAllSameRadiobutton"
        Me._colorByAllSameRadiobutton.Size = New System.Drawing.Size(72, 16)
        Me._colorByAllSameRadiobutton.TabIndex = 3
        Me._colorByAllSameRadiobutton.Text = "All same"
        Me._mainToolTip.SetToolTip(Me._colorByAllSameRadiobutton, "Change the automatic color scheme for the plot")
        '
        '_moreCurvePropertiesButton
        '
        Me._moreCurvePropertiesButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._moreCurvePropertiesButton.Location = New System.Drawing.Point(96, 98)
        Me._moreCurvePropertiesButton.Name = "_moreCurvePropertiesButton"
        Me._moreCurvePropertiesButton.Size = New System.Drawing.Size(48, 24)
        Me._moreCurvePropertiesButton.TabIndex = 5
        Me._moreCurvePropertiesButton.Text = "More"
        Me._mainToolTip.SetToolTip(Me._moreCurvePropertiesButton, "Show more curve properties")
        '
        '_colorByConcentrationRadioButton
        '
        Me._colorByConcentrationRadioButton.Location = New System.Drawing.Point(6, 19)
        Me._colorByConcentrationRadioButton.Name = "_colorByConcentrationRadioButton"
        Me._colorByConcentrationRadioButton.Size = New System.Drawing.Size(112, 16)
        Me._colorByConcentrationRadioButton.TabIndex = 0
        Me._colorByConcentrationRadioButton.Text = "By concentration"
        Me._mainToolTip.SetToolTip(Me._colorByConcentrationRadioButton, "Change the automatic color scheme for the plot")
        '
        '_colorByRunRadioButton
        '
        Me._colorByRunRadioButton.Location = New System.Drawing.Point(6, 41)
        Me._colorByRunRadioButton.Name = "_colorByRunRadioButton"
        Me._colorByRunRadioButton.Size = New System.Drawing.Size(96, 16)
        Me._colorByRunRadioButton.TabIndex = 1
        Me._colorByRunRadioButton.Text = "By run"
        Me._mainToolTip.SetToolTip(Me._colorByRunRadioButton, "Change the automatic color scheme for the plot")
        '
        '_colorBynameRadioButton
        '
        Me._colorBynameRadioButton.Location = New System.Drawing.Point(6, 63)
        Me._colorBynameRadioButton.Name = "_colorBynameRadioButton"
        Me._colorBynameRadioButton.Size = New System.Drawing.Size(80, 16)
        Me._colorBynameRadioButton.TabIndex = 2
        Me._colorBynameRadioButton.Text = "All different"
        Me._mainToolTip.SetToolTip(Me._colorBynameRadioButton, "Change the automatic color scheme for the plot")
        '
        '_colorByCustomRadioButton
        '
        Me._colorByCustomRadioButton.Location = New System.Drawing.Point(6, 107)
        Me._colorByCustomRadioButton.Name = "_colorByCustomRadioButton"
        Me._colorByCustomRadioButton.Size = New System.Drawing.Size(64, 16)
        Me._colorByCustomRadioButton.TabIndex = 4
        Me._colorByCustomRadioButton.Text = "Custom"
        Me._mainToolTip.SetToolTip(Me._colorByCustomRadioButton, "Indicates that a custom color and appearance scheme is used")
        '
        '_chartPropertiesPanel
        '
        Me._chartPropertiesPanel.Controls.Add(Me._yAxisTextbox)
        Me._chartPropertiesPanel.Controls.Add(Me._xAxisTextbox)
        Me._chartPropertiesPanel.Controls.Add(Me._titleTextbox)
        Me._chartPropertiesPanel.Controls.Add(Me.Label6)
        Me._chartPropertiesPanel.Controls.Add(Me.Label5)
        Me._chartPropertiesPanel.Controls.Add(Me.Label4)
        Me._chartPropertiesPanel.Location = New System.Drawing.Point(0, 0)
        Me._chartPropertiesPanel.Name = "_chartPropertiesPanel"
        Me._chartPropertiesPanel.Size = New System.Drawing.Size(200, 128)
        Me._chartPropertiesPanel.TabIndex = 0
        Me._chartPropertiesPanel.TabStop = False
        Me._chartPropertiesPanel.Text = "Graph properties"
        Me._mainToolTip.SetToolTip(Me._chartPropertiesPanel, "Change the name and y axis name in the plot")
        '
        '_yAxisTextbox
        '
        Me._yAxisTextbox.Location = New System.Drawing.Point(52, 88)
        Me._yAxisTextbox.Name = "_yAxisTextbox"
        Me._yAxisTextbox.Size = New System.Drawing.Size(136, 20)
        Me._yAxisTextbox.TabIndex = 5
        Me._yAxisTextbox.Text = "Y Axis"
        '
        '_xAxisTextbox
        '
        Me._xAxisTextbox.Location = New System.Drawing.Point(52, 56)
        Me._xAxisTextbox.Name = "_xAxisTextbox"
        Me._xAxisTextbox.ReadOnly = True
        Me._xAxisTextbox.Size = New System.Drawing.Size(136, 20)
        Me._xAxisTextbox.TabIndex = 3
        Me._xAxisTextbox.Text = "X Axis"
        '
        '_titleTextbox
        '
        Me._titleTextbox.Location = New System.Drawing.Point(52, 24)
        Me._titleTextbox.Name = "_titleTextbox"
        Me._titleTextbox.Size = New System.Drawing.Size(136, 20)
        Me._titleTextbox.TabIndex = 1
        Me._titleTextbox.Text = "New Overlay"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(12, 88)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(48, 16)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "&Y axis"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(12, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(48, 16)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "&X axis"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(12, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 16)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "N&ame"
        '
        '_curvePropertiesPanel
        '
        Me._curvePropertiesPanel.Controls.Add(Me._testLineComboBox)
        Me._curvePropertiesPanel.Controls.Add(Me._testSymbolComboBox)
        Me._curvePropertiesPanel.Controls.Add(Me._lineWidthComboBox)
        Me._curvePropertiesPanel.Controls.Add(Me._curveColorPanel)
        Me._curvePropertiesPanel.Controls.Add(Me.Label1)
        Me._curvePropertiesPanel.Controls.Add(Me._curveColorBotton)
        Me._curvePropertiesPanel.Controls.Add(Me.Label3)
        Me._curvePropertiesPanel.Controls.Add(Me._lessCurvePropertiesButton)
        Me._curvePropertiesPanel.Controls.Add(Me._pointSizeComboBox)
        Me._curvePropertiesPanel.Controls.Add(Me._pointVisibleCheck)
        Me._curvePropertiesPanel.Controls.Add(Me._pointFillCheck)
        Me._curvePropertiesPanel.Controls.Add(Me.Label7)
        Me._curvePropertiesPanel.Controls.Add(Me.Label2)
        Me._curvePropertiesPanel.Location = New System.Drawing.Point(702, 0)
        Me._curvePropertiesPanel.Name = "_curvePropertiesPanel"
        Me._curvePropertiesPanel.Size = New System.Drawing.Size(293, 128)
        Me._curvePropertiesPanel.TabIndex = 1
        Me._curvePropertiesPanel.TabStop = False
        Me._curvePropertiesPanel.Text = "Curve properties"
        Me._mainToolTip.SetToolTip(Me._curvePropertiesPanel, "Customize appearance for the selected curve data")
        '
        '_testLineComboBox
        '
        Me._testLineComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._testLineComboBox.ItemHeight = 13
        Me._testLineComboBox.Location = New System.Drawing.Point(68, 52)
        Me._testLineComboBox.Name = "_testLineComboBox"
        Me._testLineComboBox.Size = New System.Drawing.Size(57, 21)
        Me._testLineComboBox.TabIndex = 3
        Me._mainToolTip.SetToolTip(Me._testLineComboBox, "Change the point marker type for the selected curves")
        '
        '_testSymbolComboBox
        '
        Me._testSymbolComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._testSymbolComboBox.ItemHeight = 13
        Me._testSymbolComboBox.Location = New System.Drawing.Point(187, 52)
        Me._testSymbolComboBox.Name = "_testSymbolComboBox"
        Me._testSymbolComboBox.Size = New System.Drawing.Size(40, 21)
        Me._testSymbolComboBox.TabIndex = 8
        Me._mainToolTip.SetToolTip(Me._testSymbolComboBox, "Change the point marker type for the selected curves")
        '
        '_lineWidthComboBox
        '
        Me._lineWidthComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._lineWidthComboBox.Location = New System.Drawing.Point(68, 85)
        Me._lineWidthComboBox.Name = "_lineWidthComboBox"
        Me._lineWidthComboBox.Size = New System.Drawing.Size(57, 21)
        Me._lineWidthComboBox.TabIndex = 4
        Me._mainToolTip.SetToolTip(Me._lineWidthComboBox, "Change the line width for the selected curves")
        '
        '_curveColorPanel
        '
        Me._curveColorPanel.Location = New System.Drawing.Point(68, 24)
        Me._curveColorPanel.Name = "_curveColorPanel"
        Me._curveColorPanel.Size = New System.Drawing.Size(22, 22)
        Me._curveColorPanel.TabIndex = 1
        Me._mainToolTip.SetToolTip(Me._curveColorPanel, "The current curve color")
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(6, 87)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 16)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Line &width"
        '
        '_curveColorBotton
        '
        Me._curveColorBotton.AutoSize = True
        Me._curveColorBotton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me._curveColorBotton.Location = New System.Drawing.Point(6, 24)
        Me._curveColorBotton.Name = "_curveColorBotton"
        Me._curveColorBotton.Size = New System.Drawing.Size(50, 23)
        Me._curveColorBotton.TabIndex = 0
        Me._curveColorBotton.Text = "&Color..."
        Me._mainToolTip.SetToolTip(Me._curveColorBotton, "Change curve color for the selected curves")
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(6, 55)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 16)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "&Line type"
        '
        '_lessCurvePropertiesButton
        '
        Me._lessCurvePropertiesButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._lessCurvePropertiesButton.Location = New System.Drawing.Point(239, 98)
        Me._lessCurvePropertiesButton.Name = "_lessCurvePropertiesButton"
        Me._lessCurvePropertiesButton.Size = New System.Drawing.Size(48, 24)
        Me._lessCurvePropertiesButton.TabIndex = 11
        Me._lessCurvePropertiesButton.Text = "Less"
        Me._mainToolTip.SetToolTip(Me._lessCurvePropertiesButton, "Show the automatic color scheme")
        '
        '_pointSizeComboBox
        '
        Me._pointSizeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._pointSizeComboBox.Location = New System.Drawing.Point(187, 87)
        Me._pointSizeComboBox.Name = "_pointSizeComboBox"
        Me._pointSizeComboBox.Size = New System.Drawing.Size(40, 21)
        Me._pointSizeComboBox.TabIndex = _SCROLL_MARGIN
        Me._mainToolTip.SetToolTip(Me._pointSizeComboBox, "Change the point marker size for the selected curves")
        '
        '_pointVisibleCheck
        '
        Me._pointVisibleCheck.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me._pointVisibleCheck.Location = New System.Drawing.Point(134, 22)
        Me._pointVisibleCheck.Name = "_pointVisibleCheck"
        Me._pointVisibleCheck.Size = New System.Drawing.Size(56, 24)
        Me._pointVisibleCheck.TabIndex = 5
        Me._pointVisibleCheck.Text = "Show"
        Me._pointVisibleCheck.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me._mainToolTip.SetToolTip(Me._pointVisibleCheck, "Show/hide the curve point markers")
        '
        '_pointFillCheck
        '
        Me._pointFillCheck.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me._pointFillCheck.Location = New System.Drawing.Point(190, 22)
        Me._pointFillCheck.Name = "_pointFillCheck"
        Me._pointFillCheck.Size = New System.Drawing.Size(40, 24)
        Me._pointFillCheck.TabIndex = 6
        Me._pointFillCheck.Text = "F&ill"
        Me._pointFillCheck.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me._mainToolTip.SetToolTip(Me._pointFillCheck, "Fill/outline the curve point markers")
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(131, 87)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(56, 16)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Point si&ze"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(131, 55)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 16)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "&Point type"
        '
        '_modificationTab
        '
        Me._modificationTab.AutoScroll = True
        Me._modificationTab.Controls.Add(Me._cutSpikesCollapsiblePanel)
        Me._modificationTab.Controls.Add(Me._curveConcatPanel)
        Me._modificationTab.Controls.Add(Me._offsetPanel)
        Me._modificationTab.Controls.Add(Me._curveXAxisExtentsPanel)
        Me._modificationTab.Controls.Add(Me._curveMovePanel)
        Me._modificationTab.Controls.Add(Me._curveSubtractionPanel)
        Me._modificationTab.Controls.Add(Me._curveSplitPanel)
        Me._modificationTab.Location = New System.Drawing.Point(4, 4)
        Me._modificationTab.Name = "_modificationTab"
        Me._modificationTab.Size = New System.Drawing.Size(1092, 180)
        Me._modificationTab.TabIndex = 1
        Me._modificationTab.Text = "Modification"
        Me._modificationTab.ToolTipText = "Modify the curves in the graph"
        '
        '_cutSpikesCollapsiblePanel
        '
        Me._cutSpikesCollapsiblePanel.AcceptButton = Nothing
        Me._cutSpikesCollapsiblePanel.Controls.Add(Me._cutSpikesEndTextBox)
        Me._cutSpikesCollapsiblePanel.Controls.Add(Me._cutSpikesApplyButton)
        Me._cutSpikesCollapsiblePanel.Controls.Add(Me._cutSpikesStartTextBox)
        Me._cutSpikesCollapsiblePanel.Controls.Add(Me.Label25)
        Me._cutSpikesCollapsiblePanel.Controls.Add(Me.Label26)
        Me._cutSpikesCollapsiblePanel.EnabledCollapsibility = True
        Me._cutSpikesCollapsiblePanel.isMinimized = False
        Me._cutSpikesCollapsiblePanel.Location = New System.Drawing.Point(779, 0)
        Me._cutSpikesCollapsiblePanel.Name = "_cutSpikesCollapsiblePanel"
        Me._cutSpikesCollapsiblePanel.Size = New System.Drawing.Size(121, 128)
        Me._cutSpikesCollapsiblePanel.TabIndex = 6
        Me._cutSpikesCollapsiblePanel.Text = UNDO_CUT_SPIKES
        '
        '_cutSpikesEndTextBox
        '
        Me._cutSpikesEndTextBox.Location = New System.Drawing.Point(40, 56)
        Me._cutSpikesEndTextBox.Name = "_cutSpikesEndTextBox"
        Me._cutSpikesEndTextBox.Size = New System.Drawing.Size(72, 20)
        Me._cutSpikesEndTextBox.TabIndex = 3
        '
        '_cutSpikesApplyButton
        '
        Me._cutSpikesApplyButton.Location = New System.Drawing.Point(40, 94)
        Me._cutSpikesApplyButton.Name = "_cutSpikesApplyButton"
        Me._cutSpikesApplyButton.Size = New System.Drawing.Size(72, 23)
        Me._cutSpikesApplyButton.TabIndex = 4
        Me._cutSpikesApplyButton.Text = "Apply"
        '
        '_cutSpikesStartTextBox
        '
        Me._cutSpikesStartTextBox.Location = New System.Drawing.Point(40, 32)
        Me._cutSpikesStartTextBox.Name = "_cutSpikesStartTextBox"
        Me._cutSpikesStartTextBox.Size = New System.Drawing.Size(72, 20)
        Me._cutSpikesStartTextBox.TabIndex = 1
        '
        'Label25
        '
        Me.Label25.Location = New System.Drawing.Point(6, 60)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(35, 23)
        Me.Label25.TabIndex = 2
        Me.Label25.Text = "End"
        '
        'Label26
        '
        Me.Label26.Location = New System.Drawing.Point(6, 35)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(34, 23)
        Me.Label26.TabIndex = 0
        Me.Label26.Text = "Start"
        '
        '_curveConcatPanel
        '
        Me._curveConcatPanel.AcceptButton = Nothing
        Me._curveConcatPanel.Controls.Add(Me.Label20)
        Me._curveConcatPanel.Controls.Add(Me._curveConcatApplyButton)
        Me._curveConcatPanel.Controls.Add(Me._curveConcatKeepOriginalCheckBox)
        Me._curveConcatPanel.EnabledCollapsibility = True
        Me._curveConcatPanel.isMinimized = False
        Me._curveConcatPanel.Location = New System.Drawing.Point(643, 0)
        Me._curveConcatPanel.Name = "_curveConcatPanel"
        Me._curveConcatPanel.Size = New System.Drawing.Size(130, 128)
        Me._curveConcatPanel.TabIndex = 5
        Me._curveConcatPanel.Text = "Curve concat"
        Me._mainToolTip.SetToolTip(Me._curveConcatPanel, "Conacatinates all selected curves ")
        '
        'Label20
        '
        Me.Label20.Location = New System.Drawing.Point(8, 24)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(116, 34)
        Me.Label20.TabIndex = 2
        Me.Label20.Text = "Select non-overlapping curves."
        '
        '_curveConcatApplyButton
        '
        Me._curveConcatApplyButton.Location = New System.Drawing.Point(39, 96)
        Me._curveConcatApplyButton.Name = "_curveConcatApplyButton"
        Me._curveConcatApplyButton.Size = New System.Drawing.Size(75, 23)
        Me._curveConcatApplyButton.TabIndex = 1
        Me._curveConcatApplyButton.Text = "Apply"
        Me._mainToolTip.SetToolTip(Me._curveConcatApplyButton, "Conacatinates all selected curves ")
        '
        '_curveConcatKeepOriginalCheckBox
        '
        Me._curveConcatKeepOriginalCheckBox.Location = New System.Drawing.Point(8, 56)
        Me._curveConcatKeepOriginalCheckBox.Name = "_curveConcatKeepOriginalCheckBox"
        Me._curveConcatKeepOriginalCheckBox.Size = New System.Drawing.Size(116, 32)
        Me._curveConcatKeepOriginalCheckBox.TabIndex = 0
        Me._curveConcatKeepOriginalCheckBox.Text = "Keep original curves"
        Me._mainToolTip.SetToolTip(Me._curveConcatKeepOriginalCheckBox, "Keep or delete the original curves")
        '
        '_offsetPanel
        '
        Me._offsetPanel.AcceptButton = Nothing
        Me._offsetPanel.Controls.Add(Me._offsetXCheckBox)
        Me._offsetPanel.Controls.Add(Me._offsetYzeroCheckBox)
        Me._offsetPanel.Controls.Add(Me._offsetApplyButton)
        Me._offsetPanel.Controls.Add(Me._offsetIntervalCombo)
        Me._offsetPanel.Controls.Add(Me._offsetYzeroTextbox)
        Me._offsetPanel.Controls.Add(Me._offsetYZeroLabel)
        Me._offsetPanel.Controls.Add(Me._offsetCurveIntervalLabel)
        Me._offsetPanel.EnabledCollapsibility = True
        Me._offsetPanel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._offsetPanel.isMinimized = False
        Me._offsetPanel.Location = New System.Drawing.Point(120, 0)
        Me._offsetPanel.Name = "_offsetPanel"
        Me._offsetPanel.Size = New System.Drawing.Size(152, 128)
        Me._offsetPanel.TabIndex = 1
        Me._offsetPanel.Text = "Curve offset"
        Me._mainToolTip.SetToolTip(Me._offsetPanel, "Move all the selected curves")
        '
        '_offsetXCheckBox
        '
        Me._offsetXCheckBox.AutoSize = True
        Me._offsetXCheckBox.Location = New System.Drawing.Point(8, 96)
        Me._offsetXCheckBox.Name = "_offsetXCheckBox"
        Me._offsetXCheckBox.Size = New System.Drawing.Size(45, 17)
        Me._offsetXCheckBox.TabIndex = 5
        Me._offsetXCheckBox.Text = "X=0"
        Me._offsetXCheckBox.UseVisualStyleBackColor = True
        '
        '_offsetYzeroCheckBox
        '
        Me._offsetYzeroCheckBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._offsetYzeroCheckBox.Location = New System.Drawing.Point(8, 24)
        Me._offsetYzeroCheckBox.Name = "_offsetYzeroCheckBox"
        Me._offsetYzeroCheckBox.Size = New System.Drawing.Size(136, 24)
        Me._offsetYzeroCheckBox.TabIndex = 0
        Me._offsetYzeroCheckBox.Text = "Use curve interval"
        Me._mainToolTip.SetToolTip(Me._offsetYzeroCheckBox, "Use cursor or curve interval to offset curves")
        '
        '_offsetApplyButton
        '
        Me._offsetApplyButton.Location = New System.Drawing.Point(64, 96)
        Me._offsetApplyButton.Name = "_offsetApplyButton"
        Me._offsetApplyButton.Size = New System.Drawing.Size(75, 23)
        Me._offsetApplyButton.TabIndex = 4
        Me._offsetApplyButton.Text = "Apply"
        Me._mainToolTip.SetToolTip(Me._offsetApplyButton, "Move all the selected curves")
        '
        '_offsetIntervalCombo
        '
        Me._offsetIntervalCombo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._offsetIntervalCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._offsetIntervalCombo.Location = New System.Drawing.Point(16, 96)
        Me._offsetIntervalCombo.Name = "_offsetIntervalCombo"
        Me._offsetIntervalCombo.Size = New System.Drawing.Size(136, 21)
        Me._offsetIntervalCombo.Sorted = True
        Me._offsetIntervalCombo.TabIndex = 3
        Me._mainToolTip.SetToolTip(Me._offsetIntervalCombo, "Set the selected curve interval at (0,0)")
        '
        '_offsetYzeroTextbox
        '
        Me._offsetYzeroTextbox.Location = New System.Drawing.Point(8, 64)
        Me._offsetYzeroTextbox.Name = "_offsetYzeroTextbox"
        Me._offsetYzeroTextbox.Size = New System.Drawing.Size(136, 20)
        Me._offsetYzeroTextbox.TabIndex = 2
        Me._mainToolTip.SetToolTip(Me._offsetYzeroTextbox, "Set all curves to 0 at the x axis value")
        '
        '_offsetYZeroLabel
        '
        Me._offsetYZeroLabel.Location = New System.Drawing.Point(8, 48)
        Me._offsetYZeroLabel.Name = "_offsetYZeroLabel"
        Me._offsetYZeroLabel.Size = New System.Drawing.Size(136, 23)
        Me._offsetYZeroLabel.TabIndex = 0
        Me._offsetYZeroLabel.TabStop = True
        Me._offsetYZeroLabel.Text = "Use X value to set Y=0"
        '
        '_offsetCurveIntervalLabel
        '
        Me._offsetCurveIntervalLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._offsetCurveIntervalLabel.Location = New System.Drawing.Point(8, 48)
        Me._offsetCurveIntervalLabel.Name = "_offsetCurveIntervalLabel"
        Me._offsetCurveIntervalLabel.Size = New System.Drawing.Size(136, 23)
        Me._offsetCurveIntervalLabel.TabIndex = 1
        Me._offsetCurveIntervalLabel.TabStop = True
        Me._offsetCurveIntervalLabel.Text = "Use average to set Y=0"
        '
        '_curveXAxisExtentsPanel
        '
        Me._curveXAxisExtentsPanel.AcceptButton = Nothing
        Me._curveXAxisExtentsPanel.Controls.Add(Me._curveExtentsApplyButton)
        Me._curveXAxisExtentsPanel.Controls.Add(Me._curveExtentEndTextbox)
        Me._curveXAxisExtentsPanel.Controls.Add(Me._curveExtentStartTextbox)
        Me._curveXAxisExtentsPanel.Controls.Add(Me.Label19)
        Me._curveXAxisExtentsPanel.Controls.Add(Me.Label18)
        Me._curveXAxisExtentsPanel.EnabledCollapsibility = True
        Me._curveXAxisExtentsPanel.isMinimized = False
        Me._curveXAxisExtentsPanel.Location = New System.Drawing.Point(280, 0)
        Me._curveXAxisExtentsPanel.Name = "_curveXAxisExtentsPanel"
        Me._curveXAxisExtentsPanel.Size = New System.Drawing.Size(129, 128)
        Me._curveXAxisExtentsPanel.TabIndex = 2
        Me._curveXAxisExtentsPanel.Text = "Curve X axis extents"
        Me._mainToolTip.SetToolTip(Me._curveXAxisExtentsPanel, "Cut all the selected curves at the boundaries")
        '
        '_curveExtentsApplyButton
        '
        Me._curveExtentsApplyButton.Location = New System.Drawing.Point(45, 96)
        Me._curveExtentsApplyButton.Name = "_curveExtentsApplyButton"
        Me._curveExtentsApplyButton.Size = New System.Drawing.Size(75, 23)
        Me._curveExtentsApplyButton.TabIndex = 4
        Me._curveExtentsApplyButton.Text = "Apply"
        Me._mainToolTip.SetToolTip(Me._curveExtentsApplyButton, "Cut all the selected curves at the boundaries")
        '
        '_curveExtentEndTextbox
        '
        Me._curveExtentEndTextbox.Location = New System.Drawing.Point(40, 56)
        Me._curveExtentEndTextbox.Name = "_curveExtentEndTextbox"
        Me._curveExtentEndTextbox.Size = New System.Drawing.Size(80, 20)
        Me._curveExtentEndTextbox.TabIndex = 3
        Me._mainToolTip.SetToolTip(Me._curveExtentEndTextbox, "Enter a value or drag the cursor")
        '
        '_curveExtentStartTextbox
        '
        Me._curveExtentStartTextbox.Location = New System.Drawing.Point(40, 32)
        Me._curveExtentStartTextbox.Name = "_curveExtentStartTextbox"
        Me._curveExtentStartTextbox.Size = New System.Drawing.Size(80, 20)
        Me._curveExtentStartTextbox.TabIndex = 1
        Me._mainToolTip.SetToolTip(Me._curveExtentStartTextbox, "Enter a value or drag the cursor")
        '
        'Label19
        '
        Me.Label19.Location = New System.Drawing.Point(6, 35)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(32, 16)
        Me.Label19.TabIndex = 0
        Me.Label19.TabStop = True
        Me.Label19.Text = "Start"
        '
        'Label18
        '
        Me.Label18.Location = New System.Drawing.Point(8, 60)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(40, 16)
        Me.Label18.TabIndex = 2
        Me.Label18.TabStop = True
        Me.Label18.Text = "End"
        '
        '_curveMovePanel
        '
        Me._curveMovePanel.AcceptButton = Nothing
        Me._curveMovePanel.Controls.Add(Me._curveMoveApplyButton)
        Me._curveMovePanel.Controls.Add(Me._moveCurvesDeltaXTextbox)
        Me._curveMovePanel.Controls.Add(Me._moveCurvesDeltaYTextbox)
        Me._curveMovePanel.Controls.Add(Me.Label12)
        Me._curveMovePanel.Controls.Add(Me.Label13)
        Me._curveMovePanel.EnabledCollapsibility = True
        Me._curveMovePanel.isMinimized = False
        Me._curveMovePanel.Location = New System.Drawing.Point(0, 0)
        Me._curveMovePanel.Name = "_curveMovePanel"
        Me._curveMovePanel.Size = New System.Drawing.Size(112, 128)
        Me._curveMovePanel.TabIndex = 0
        Me._curveMovePanel.Text = "Curve move"
        Me._mainToolTip.SetToolTip(Me._curveMovePanel, "Move the selected curves")
        '
        '_curveMoveApplyButton
        '
        Me._curveMoveApplyButton.Location = New System.Drawing.Point(29, 96)
        Me._curveMoveApplyButton.Name = "_curveMoveApplyButton"
        Me._curveMoveApplyButton.Size = New System.Drawing.Size(75, 23)
        Me._curveMoveApplyButton.TabIndex = 4
        Me._curveMoveApplyButton.Text = "Apply"
        Me._curveMoveApplyButton.UseVisualStyleBackColor = True
        '
        '_moveCurvesDeltaXTextbox
        '
        Me._moveCurvesDeltaXTextbox.Location = New System.Drawing.Point(32, 32)
        Me._moveCurvesDeltaXTextbox.Name = "_moveCurvesDeltaXTextbox"
        Me._moveCurvesDeltaXTextbox.Size = New System.Drawing.Size(72, 20)
        Me._moveCurvesDeltaXTextbox.TabIndex = 1
        Me._mainToolTip.SetToolTip(Me._moveCurvesDeltaXTextbox, "Delta x value")
        '
        '_moveCurvesDeltaYTextbox
        '
        Me._moveCurvesDeltaYTextbox.Location = New System.Drawing.Point(32, 56)
        Me._moveCurvesDeltaYTextbox.Name = "_moveCurvesDeltaYTextbox"
        Me._moveCurvesDeltaYTextbox.Size = New System.Drawing.Size(72, 20)
        Me._moveCurvesDeltaYTextbox.TabIndex = 3
        Me._mainToolTip.SetToolTip(Me._moveCurvesDeltaYTextbox, "Delta y value")
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(8, 60)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(24, 23)
        Me.Label12.TabIndex = 2
        Me.Label12.TabStop = True
        Me.Label12.Text = "dY"
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(8, 35)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(24, 23)
        Me.Label13.TabIndex = 0
        Me.Label13.TabStop = True
        Me.Label13.Text = "dX"
        '
        '_curveSubtractionPanel
        '
        Me._curveSubtractionPanel.AcceptButton = Nothing
        Me._curveSubtractionPanel.Controls.Add(Me.Label22)
        Me._curveSubtractionPanel.Controls.Add(Me._curveSubtractionKeepOriginalCheckbox)
        Me._curveSubtractionPanel.Controls.Add(Me._curveSubtractionApplyButton)
        Me._curveSubtractionPanel.EnabledCollapsibility = True
        Me._curveSubtractionPanel.isMinimized = False
        Me._curveSubtractionPanel.Location = New System.Drawing.Point(415, 0)
        Me._curveSubtractionPanel.Name = "_curveSubtractionPanel"
        Me._curveSubtractionPanel.Size = New System.Drawing.Size(120, 128)
        Me._curveSubtractionPanel.TabIndex = 3
        Me._curveSubtractionPanel.Text = "Curve subtraction"
        Me._mainToolTip.SetToolTip(Me._curveSubtractionPanel, "Subtract the selected curve(s) from all other curves")
        '
        'Label22
        '
        Me.Label22.Location = New System.Drawing.Point(8, 24)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(100, 32)
        Me.Label22.TabIndex = 2
        Me.Label22.Text = "Select reference curve(s)."
        '
        '_curveSubtractionKeepOriginalCheckbox
        '
        Me._curveSubtractionKeepOriginalCheckbox.Location = New System.Drawing.Point(8, 56)
        Me._curveSubtractionKeepOriginalCheckbox.Name = "_curveSubtractionKeepOriginalCheckbox"
        Me._curveSubtractionKeepOriginalCheckbox.Size = New System.Drawing.Size(104, 32)
        Me._curveSubtractionKeepOriginalCheckbox.TabIndex = 0
        Me._curveSubtractionKeepOriginalCheckbox.Text = "Keep original curves"
        Me._mainToolTip.SetToolTip(Me._curveSubtractionKeepOriginalCheckbox, "Keep or delete the original curves")
        '
        '_curveSubtractionApplyButton
        '
        Me._curveSubtractionApplyButton.Location = New System.Drawing.Point(32, 96)
        Me._curveSubtractionApplyButton.Name = "_curveSubtractionApplyButton"
        Me._curveSubtractionApplyButton.Size = New System.Drawing.Size(75, 23)
        Me._curveSubtractionApplyButton.TabIndex = 1
        Me._curveSubtractionApplyButton.Text = "Apply"
        Me._mainToolTip.SetToolTip(Me._curveSubtractionApplyButton, "Subtract the selected curve(s) from all other curves")
        '
        '_curveSplitPanel
        '
        Me._curveSplitPanel.AcceptButton = Nothing
        Me._curveSplitPanel.Controls.Add(Me._curveSplitXvalueTextbox)
        Me._curveSplitPanel.Controls.Add(Me._curveSplitApplyButton)
        Me._curveSplitPanel.Controls.Add(Me.Label23)
        Me._curveSplitPanel.EnabledCollapsibility = True
        Me._curveSplitPanel.isMinimized = False
        Me._curveSplitPanel.Location = New System.Drawing.Point(541, 0)
        Me._curveSplitPanel.Name = "_curveSplitPanel"
        Me._curveSplitPanel.Size = New System.Drawing.Size(96, 128)
        Me._curveSplitPanel.TabIndex = 4
        Me._curveSplitPanel.Text = "Curve split"
        Me._mainToolTip.SetToolTip(Me._curveSplitPanel, "Split all selected curves at the selected x value")
        '
        '_curveSplitXvalueTextbox
        '
        Me._curveSplitXvalueTextbox.Location = New System.Drawing.Point(8, 48)
        Me._curveSplitXvalueTextbox.Name = "_curveSplitXvalueTextbox"
        Me._curveSplitXvalueTextbox.Size = New System.Drawing.Size(80, 20)
        Me._curveSplitXvalueTextbox.TabIndex = 1
        Me._mainToolTip.SetToolTip(Me._curveSplitXvalueTextbox, "Enter a value or drag the cursor")
        '
        '_curveSplitApplyButton
        '
        Me._curveSplitApplyButton.Location = New System.Drawing.Point(13, 96)
        Me._curveSplitApplyButton.Name = "_curveSplitApplyButton"
        Me._curveSplitApplyButton.Size = New System.Drawing.Size(75, 23)
        Me._curveSplitApplyButton.TabIndex = 2
        Me._curveSplitApplyButton.Text = "Apply"
        Me._mainToolTip.SetToolTip(Me._curveSplitApplyButton, "Split all selected curves at the selected x value")
        '
        'Label23
        '
        Me.Label23.Location = New System.Drawing.Point(8, 32)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(80, 23)
        Me.Label23.TabIndex = 3
        Me.Label23.Text = "Split at X:"
        '
        '_scalingTab
        '
        Me._scalingTab.Controls.Add(Me._derivativePanel)
        Me._scalingTab.Controls.Add(Me._dataReductionPanel)
        Me._scalingTab.Controls.Add(Me._curveScalePanel)
        Me._scalingTab.Controls.Add(Me._normalizePanel)
        Me._scalingTab.Location = New System.Drawing.Point(4, 4)
        Me._scalingTab.Name = "_scalingTab"
        Me._scalingTab.Size = New System.Drawing.Size(1092, 180)
        Me._scalingTab.TabIndex = 3
        Me._scalingTab.Text = "Scaling"
        '
        '_derivativePanel
        '
        Me._derivativePanel.AcceptButton = Nothing
        Me._derivativePanel.Controls.Add(Me._derivativeNewOverlayCheckBox)
        Me._derivativePanel.Controls.Add(Me._derivativeApplyButton)
        Me._derivativePanel.EnabledCollapsibility = True
        Me._derivativePanel.isMinimized = False
        Me._derivativePanel.Location = New System.Drawing.Point(340, 0)
        Me._derivativePanel.Name = "_derivativePanel"
        Me._derivativePanel.Size = New System.Drawing.Size(91, 128)
        Me._derivativePanel.TabIndex = 4
        Me._derivativePanel.Text = "Differentiate"
        Me._mainToolTip.SetToolTip(Me._derivativePanel, "Differintiate all curves in the data set")
        '
        '_derivativeNewOverlayCheckBox
        '
        Me._derivativeNewOverlayCheckBox.Location = New System.Drawing.Point(6, 26)
        Me._derivativeNewOverlayCheckBox.Name = "_derivativeNewOverlayCheckBox"
        Me._derivativeNewOverlayCheckBox.Size = New System.Drawing.Size(82, 32)
        Me._derivativeNewOverlayCheckBox.TabIndex = 0
        Me._derivativeNewOverlayCheckBox.Text = "Create new overlay"
        Me._mainToolTip.SetToolTip(Me._derivativeNewOverlayCheckBox, "Create a new overlay with the differentiated data")
        '
        '_derivativeApplyButton
        '
        Me._derivativeApplyButton.Location = New System.Drawing.Point(_SCROLL_MARGIN, 96)
        Me._derivativeApplyButton.Name = "_derivativeApplyButton"
        Me._derivativeApplyButton.Size = New System.Drawing.Size(75, 23)
        Me._derivativeApplyButton.TabIndex = 1
        Me._derivativeApplyButton.Text = "Apply"
        Me._mainToolTip.SetToolTip(Me._derivativeApplyButton, "Differintiate all curves in the data set")
        '
        '_dataReductionPanel
        '
        Me._dataReductionPanel.AcceptButton = Nothing
        Me._dataReductionPanel.Controls.Add(Me._dataReductionButton)
        Me._dataReductionPanel.Controls.Add(Me._dataReductionFactorTextBoxEx)
        Me._dataReductionPanel.Controls.Add(Me.Label24)
        Me._dataReductionPanel.EnabledCollapsibility = True
        Me._dataReductionPanel.isMinimized = False
        Me._dataReductionPanel.Location = New System.Drawing.Point(230, 0)
        Me._dataReductionPanel.Name = "_dataReductionPanel"
        Me._dataReductionPanel.Size = New System.Drawing.Size(104, 128)
        Me._dataReductionPanel.TabIndex = 3
        Me._dataReductionPanel.Text = "Data reduction"
        Me._mainToolTip.SetToolTip(Me._dataReductionPanel, "Reduce the number of data points in the selected curve.")
        '
        '_dataReductionButton
        '
        Me._dataReductionButton.Location = New System.Drawing.Point(16, 96)
        Me._dataReductionButton.Name = "_dataReductionButton"
        Me._dataReductionButton.Size = New System.Drawing.Size(75, 23)
        Me._dataReductionButton.TabIndex = 2
        Me._dataReductionButton.Text = "Apply"
        Me._mainToolTip.SetToolTip(Me._dataReductionButton, "Reduce the number of data points in the selected curve.")
        '
        '_dataReductionFactorTextBoxEx
        '
        Me._dataReductionFactorTextBoxEx.Location = New System.Drawing.Point(16, 64)
        Me._dataReductionFactorTextBoxEx.Name = "_dataReductionFactorTextBoxEx"
        Me._dataReductionFactorTextBoxEx.Size = New System.Drawing.Size(72, 20)
        Me._dataReductionFactorTextBoxEx.TabIndex = 1
        Me._mainToolTip.SetToolTip(Me._dataReductionFactorTextBoxEx, "Data reduction factor")
        '
        'Label24
        '
        Me.Label24.Location = New System.Drawing.Point(8, 32)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(88, 32)
        Me.Label24.TabIndex = 0
        Me.Label24.Text = "Reduce data by factor:"
        '
        '_curveScalePanel
        '
        Me._curveScalePanel.AcceptButton = Nothing
        Me._curveScalePanel.Controls.Add(Me._curveScaleApplyButton)
        Me._curveScalePanel.Controls.Add(Me.Label10)
        Me._curveScalePanel.Controls.Add(Me._yScaleTextbox)
        Me._curveScalePanel.Controls.Add(Me.Label9)
        Me._curveScalePanel.Controls.Add(Me._xScaleTextbox)
        Me._curveScalePanel.EnabledCollapsibility = True
        Me._curveScalePanel.isMinimized = False
        Me._curveScalePanel.Location = New System.Drawing.Point(126, 0)
        Me._curveScalePanel.Name = "_curveScalePanel"
        Me._curveScalePanel.Size = New System.Drawing.Size(96, 128)
        Me._curveScalePanel.TabIndex = 2
        Me._curveScalePanel.Text = "Curve scale"
        Me._mainToolTip.SetToolTip(Me._curveScalePanel, "Scale all the selected curves")
        '
        '_curveScaleApplyButton
        '
        Me._curveScaleApplyButton.Location = New System.Drawing.Point(8, 96)
        Me._curveScaleApplyButton.Name = "_curveScaleApplyButton"
        Me._curveScaleApplyButton.Size = New System.Drawing.Size(75, 23)
        Me._curveScaleApplyButton.TabIndex = 4
        Me._curveScaleApplyButton.Text = "Apply"
        Me._mainToolTip.SetToolTip(Me._curveScaleApplyButton, "Scale all the selected curves")
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 32)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(16, 23)
        Me.Label10.TabIndex = 0
        Me.Label10.TabStop = True
        Me.Label10.Text = "Y"
        '
        '_yScaleTextbox
        '
        Me._yScaleTextbox.Location = New System.Drawing.Point(24, 32)
        Me._yScaleTextbox.Name = "_yScaleTextbox"
        Me._yScaleTextbox.Size = New System.Drawing.Size(64, 20)
        Me._yScaleTextbox.TabIndex = 1
        Me._mainToolTip.SetToolTip(Me._yScaleTextbox, "Y scale factor")
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(8, 56)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(16, 23)
        Me.Label9.TabIndex = 2
        Me.Label9.TabStop = True
        Me.Label9.Text = "X"
        Me.Label9.Visible = False
        '
        '_xScaleTextbox
        '
        Me._xScaleTextbox.Location = New System.Drawing.Point(24, 56)
        Me._xScaleTextbox.Name = "_xScaleTextbox"
        Me._xScaleTextbox.Size = New System.Drawing.Size(64, 20)
        Me._xScaleTextbox.TabIndex = 3
        Me._mainToolTip.SetToolTip(Me._xScaleTextbox, "X scale factor")
        Me._xScaleTextbox.Visible = False
        '
        '_normalizePanel
        '
        Me._normalizePanel.AcceptButton = Nothing
        Me._normalizePanel.Controls.Add(Me._normalizeZeroCheckBox)
        Me._normalizePanel.Controls.Add(Me._normalizeMaxTextBox)
        Me._normalizePanel.Controls.Add(Me._normalizeMinTextBox)
        Me._normalizePanel.Controls.Add(Me._normalizeButton)
        Me._normalizePanel.Controls.Add(Me.Label15)
        Me._normalizePanel.Controls.Add(Me.Label16)
        Me._normalizePanel.EnabledCollapsibility = True
        Me._normalizePanel.isMinimized = False
        Me._normalizePanel.Location = New System.Drawing.Point(0, 0)
        Me._normalizePanel.Name = "_normalizePanel"
        Me._normalizePanel.Size = New System.Drawing.Size(120, 128)
        Me._normalizePanel.TabIndex = 0
        Me._normalizePanel.Text = "Normalize"
        Me._mainToolTip.SetToolTip(Me._normalizePanel, "Normalize all curves to 0% and 100% at the selected x values")
        '
        '_normalizeZeroCheckBox
        '
        Me._normalizeZeroCheckBox.Checked = True
        Me._normalizeZeroCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._normalizeZeroCheckBox.Location = New System.Drawing.Point(4, 32)
        Me._normalizeZeroCheckBox.Name = "_normalizeZeroCheckBox"
        Me._normalizeZeroCheckBox.Size = New System.Drawing.Size(16, 16)
        Me._normalizeZeroCheckBox.TabIndex = 0
        Me._mainToolTip.SetToolTip(Me._normalizeZeroCheckBox, "Use x axis as 0%")
        '
        '_normalizeMaxTextBox
        '
        Me._normalizeMaxTextBox.Location = New System.Drawing.Point(40, 56)
        Me._normalizeMaxTextBox.Name = "_normalizeMaxTextBox"
        Me._normalizeMaxTextBox.Size = New System.Drawing.Size(64, 20)
        Me._normalizeMaxTextBox.TabIndex = 4
        Me._mainToolTip.SetToolTip(Me._normalizeMaxTextBox, "Enter a value or drag the cursor")
        '
        '_normalizeMinTextBox
        '
        Me._normalizeMinTextBox.Location = New System.Drawing.Point(40, 32)
        Me._normalizeMinTextBox.Name = "_normalizeMinTextBox"
        Me._normalizeMinTextBox.Size = New System.Drawing.Size(64, 20)
        Me._normalizeMinTextBox.TabIndex = 2
        Me._mainToolTip.SetToolTip(Me._normalizeMinTextBox, "Enter a value or drag the cursor")
        '
        '_normalizeButton
        '
        Me._normalizeButton.Location = New System.Drawing.Point(32, 96)
        Me._normalizeButton.Name = "_normalizeButton"
        Me._normalizeButton.Size = New System.Drawing.Size(75, 23)
        Me._normalizeButton.TabIndex = 5
        Me._normalizeButton.Text = "Apply"
        Me._mainToolTip.SetToolTip(Me._normalizeButton, "Normalize all curves to 0% and 100% at the selected x values")
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(8, 56)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(40, 16)
        Me.Label15.TabIndex = 3
        Me.Label15.TabStop = True
        Me.Label15.Text = "100%"
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(17, 32)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(32, 16)
        Me.Label16.TabIndex = 1
        Me.Label16.TabStop = True
        Me.Label16.Text = "0%"
        '
        '_curveIntervalsTab
        '
        Me._curveIntervalsTab.Controls.Add(Me._noCurveIntervalLabel)
        Me._curveIntervalsTab.Controls.Add(Me._intervalWidthCheckBox)
        Me._curveIntervalsTab.Controls.Add(Me._intervalRelativeToCombo)
        Me._curveIntervalsTab.Controls.Add(Me.label17)
        Me._curveIntervalsTab.Controls.Add(Me._intervalRemoveButton)
        Me._curveIntervalsTab.Controls.Add(Me._intervalAddButton)
        Me._curveIntervalsTab.Controls.Add(Me._intervalWidthTextBox)
        Me._curveIntervalsTab.Controls.Add(Me._intervalNameTextBox)
        Me._curveIntervalsTab.Controls.Add(Me._intervalStartTextBox)
        Me._curveIntervalsTab.Controls.Add(Me._intervalEndTextBox)
        Me._curveIntervalsTab.Controls.Add(Me._intervalListView)
        Me._curveIntervalsTab.Controls.Add(Me.Label8)
        Me._curveIntervalsTab.Controls.Add(Me.Label11)
        Me._curveIntervalsTab.Controls.Add(Me.Label14)
        Me._curveIntervalsTab.Location = New System.Drawing.Point(4, 4)
        Me._curveIntervalsTab.Name = "_curveIntervalsTab"
        Me._curveIntervalsTab.Size = New System.Drawing.Size(1092, 180)
        Me._curveIntervalsTab.TabIndex = 2
        Me._curveIntervalsTab.Text = "Curve Intervals"
        Me._curveIntervalsTab.ToolTipText = "Handle curve intervals for the curves"
        '
        '_noCurveIntervalLabel
        '
        Me._noCurveIntervalLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._noCurveIntervalLabel.Location = New System.Drawing.Point(8, 24)
        Me._noCurveIntervalLabel.Name = "_noCurveIntervalLabel"
        Me._noCurveIntervalLabel.Size = New System.Drawing.Size(464, 23)
        Me._noCurveIntervalLabel.TabIndex = 1
        Me._noCurveIntervalLabel.Text = "Curve intervals is not allowed. The X axis is not time."
        Me._noCurveIntervalLabel.Visible = False
        '
        '_intervalWidthCheckBox
        '
        Me._intervalWidthCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalWidthCheckBox.Location = New System.Drawing.Point(851, 80)
        Me._intervalWidthCheckBox.Name = "_intervalWidthCheckBox"
        Me._intervalWidthCheckBox.Size = New System.Drawing.Size(80, 24)
        Me._intervalWidthCheckBox.TabIndex = 10
        Me._intervalWidthCheckBox.Text = "Use width:"
        Me._mainToolTip.SetToolTip(Me._intervalWidthCheckBox, "Use a constant interval width")
        '
        '_intervalRelativeToCombo
        '
        Me._intervalRelativeToCombo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalRelativeToCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._intervalRelativeToCombo.Location = New System.Drawing.Point(961, 16)
        Me._intervalRelativeToCombo.Name = "_intervalRelativeToCombo"
        Me._intervalRelativeToCombo.Size = New System.Drawing.Size(120, 21)
        Me._intervalRelativeToCombo.Sorted = True
        Me._intervalRelativeToCombo.TabIndex = 5
        Me._mainToolTip.SetToolTip(Me._intervalRelativeToCombo, "Select a curve interval to get a relative mean value")
        '
        'label17
        '
        Me.label17.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.label17.Location = New System.Drawing.Point(961, 0)
        Me.label17.Name = "label17"
        Me.label17.Size = New System.Drawing.Size(55, 23)
        Me.label17.TabIndex = 4
        Me.label17.Text = "Relative:"
        '
        '_intervalRemoveButton
        '
        Me._intervalRemoveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalRemoveButton.Location = New System.Drawing.Point(1009, 104)
        Me._intervalRemoveButton.Name = "_intervalRemoveButton"
        Me._intervalRemoveButton.Size = New System.Drawing.Size(75, 23)
        Me._intervalRemoveButton.TabIndex = 13
        Me._intervalRemoveButton.Text = "Re&move"
        Me._mainToolTip.SetToolTip(Me._intervalRemoveButton, "Remove the selected curve intervals")
        '
        '_intervalAddButton
        '
        Me._intervalAddButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalAddButton.Location = New System.Drawing.Point(924, 104)
        Me._intervalAddButton.Name = "_intervalAddButton"
        Me._intervalAddButton.Size = New System.Drawing.Size(75, 23)
        Me._intervalAddButton.TabIndex = 12
        Me._intervalAddButton.Text = "&Add"
        Me._mainToolTip.SetToolTip(Me._intervalAddButton, "Add the curve interval to all selected curves")
        '
        '_intervalWidthTextBox
        '
        Me._intervalWidthTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalWidthTextBox.Location = New System.Drawing.Point(851, 104)
        Me._intervalWidthTextBox.Name = "_intervalWidthTextBox"
        Me._intervalWidthTextBox.Size = New System.Drawing.Size(65, 20)
        Me._intervalWidthTextBox.TabIndex = 11
        Me._intervalWidthTextBox.Text = "5"
        '
        '_intervalNameTextBox
        '
        Me._intervalNameTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalNameTextBox.Location = New System.Drawing.Point(851, 16)
        Me._intervalNameTextBox.Name = "_intervalNameTextBox"
        Me._intervalNameTextBox.Size = New System.Drawing.Size(105, 20)
        Me._intervalNameTextBox.TabIndex = 3
        '
        '_intervalStartTextBox
        '
        Me._intervalStartTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalStartTextBox.Location = New System.Drawing.Point(851, 56)
        Me._intervalStartTextBox.Name = "_intervalStartTextBox"
        Me._intervalStartTextBox.Size = New System.Drawing.Size(105, 20)
        Me._intervalStartTextBox.TabIndex = 7
        Me._mainToolTip.SetToolTip(Me._intervalStartTextBox, "Enter a value or drag the cursor")
        '
        '_intervalEndTextBox
        '
        Me._intervalEndTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalEndTextBox.Location = New System.Drawing.Point(961, 56)
        Me._intervalEndTextBox.Name = "_intervalEndTextBox"
        Me._intervalEndTextBox.Size = New System.Drawing.Size(112, 20)
        Me._intervalEndTextBox.TabIndex = 9
        Me._mainToolTip.SetToolTip(Me._intervalEndTextBox, "Enter a value or drag the cursor")
        '
        '_intervalListView
        '
        Me._intervalListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me._nameHeader, Me._curveHeader, Me._timeHeader, Me._widthHeader, Me._meanHeader, Me._minHeader, Me._maxHeader, Me._sdHeader, Me._slopeHeader, Me._relativeHeader, Me._relativeMeanHeader})
        Me._intervalListView.DoubleClickActivation = False
        Me._intervalListView.Editable = False
        Me._intervalListView.FullRowSelect = True
        Me._intervalListView.GridLines = True
        Me._intervalListView.HideSelection = False
        Me._intervalListView.Location = New System.Drawing.Point(0, 0)
        Me._intervalListView.Name = "_intervalListView"
        Me._intervalListView.ShowCopyToClipboardMenu = True
        Me._intervalListView.Size = New System.Drawing.Size(841, 179)
        Me._intervalListView.TabIndex = 0
        Me._intervalListView.UseCompatibleStateImageBehavior = False
        Me._intervalListView.View = System.Windows.Forms.View.Details
        '
        '_nameHeader
        '
        Me._nameHeader.Text = _CURVE_INTERVAL_NAME
        '
        '_curveHeader
        '
        Me._curveHeader.Text = _CURVE_INTERVAL_CURVE
        '
        '_timeHeader
        '
        Me._timeHeader.Text = "Time"
        '
        '_widthHeader
        '
        Me._widthHeader.Text = _CURVE_INTERVAL_WIDTH
        '
        '_meanHeader
        '
        Me._meanHeader.Text = _CURVE_INTERVAL_MEAN
        '
        '_minHeader
        '
        Me._minHeader.Text = _CURVE_INTERVAL_MIN
        '
        '_maxHeader
        '
        Me._maxHeader.Text = _CURVE_INTERVAL_MAX
        '
        '_sdHeader
        '
        Me._sdHeader.Text = _CURVE_INTERVAL_SD
        '
        '_slopeHeader
        '
        Me._slopeHeader.Text = _CURVE_INTERVAL_SLOPE
        '
        '_relativeHeader
        '
        Me._relativeHeader.Text = _CURVE_INTERVAL_RELATIVE_INTERVAL
        '
        '_relativeMeanHeader
        '
        Me._relativeMeanHeader.Text = _CURVE_INTERVAL_RELATIVE_MEAN
        '
        'Label8
        '
        Me.Label8.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label8.Location = New System.Drawing.Point(849, 40)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(47, 23)
        Me.Label8.TabIndex = 6
        Me.Label8.Text = "Start:"
        '
        'Label11
        '
        Me.Label11.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label11.Location = New System.Drawing.Point(961, 40)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(48, 23)
        Me.Label11.TabIndex = 8
        Me.Label11.Text = "End:"
        '
        'Label14
        '
        Me.Label14.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label14.Location = New System.Drawing.Point(851, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(57, 23)
        Me.Label14.TabIndex = 2
        Me.Label14.Text = "Name:"
        '
        '_curveCheckContextMenu
        '
        Me._curveCheckContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._hideSelectedMenuItem, Me._showSelectedMenuItem, Me.MenuItem9, Me._renameCurveMenuItem, Me._removeSelectedCurveMenuItem})
        '
        '_hideSelectedMenuItem
        '
        Me._hideSelectedMenuItem.Index = 0
        Me._hideSelectedMenuItem.Text = "H&ide selected curves"
        '
        '_showSelectedMenuItem
        '
        Me._showSelectedMenuItem.Index = 1
        Me._showSelectedMenuItem.Text = "Sho&w selected curves"
        '
        'MenuItem9
        '
        Me.MenuItem9.Index = 2
        Me.MenuItem9.Text = "-"
        '
        '_renameCurveMenuItem
        '
        Me._renameCurveMenuItem.Index = 3
        Me._renameCurveMenuItem.Text = "&Rename..."
        '
        '_removeSelectedCurveMenuItem
        '
        Me._removeSelectedCurveMenuItem.Index = 4
        Me._removeSelectedCurveMenuItem.Text = "Re&move selected curves"
        '
        '_mainPanel
        '
        Me._mainPanel.Controls.Add(Me._curveListGartelorSplitter)
        Me._mainPanel.Controls.Add(Me._chartPanel)
        Me._mainPanel.Controls.Add(Me._curveListPanel)
        Me._mainPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me._mainPanel.Location = New System.Drawing.Point(184, 42)
        Me._mainPanel.Name = "_mainPanel"
        Me._mainPanel.Size = New System.Drawing.Size(1100, 334)
        Me._mainPanel.TabIndex = 3
        '
        '_curveListGartelorSplitter
        '
        Me._curveListGartelorSplitter.Dock = System.Windows.Forms.DockStyle.Right
        Me._curveListGartelorSplitter.Location = New System.Drawing.Point(931, 0)
        Me._curveListGartelorSplitter.MaximumSize = New System.Drawing.Size(300, 0)
        Me._curveListGartelorSplitter.MinExtra = 300
        Me._curveListGartelorSplitter.MinSize = 163
        Me._curveListGartelorSplitter.Name = "_curveListGartelorSplitter"
        Me._curveListGartelorSplitter.Size = New System.Drawing.Size(5, 334)
        Me._curveListGartelorSplitter.TabIndex = 7
        Me._curveListGartelorSplitter.TabStop = False
        '
        '_chartPanel
        '
        Me._chartPanel.Controls.Add(Me._coordsLabel)
        Me._chartPanel.Controls.Add(Me._chart)
        Me._chartPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me._chartPanel.Location = New System.Drawing.Point(0, 0)
        Me._chartPanel.Name = "_chartPanel"
        Me._chartPanel.Size = New System.Drawing.Size(936, 334)
        Me._chartPanel.TabIndex = 6
        '
        '_coordsLabel
        '
        Me._coordsLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._coordsLabel.AutoSize = True
        Me._coordsLabel.BackColor = System.Drawing.Color.White
        Me._coordsLabel.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._coordsLabel.Location = New System.Drawing.Point(5, 314)
        Me._coordsLabel.Name = "_coordsLabel"
        Me._coordsLabel.Size = New System.Drawing.Size(27, 15)
        Me._coordsLabel.TabIndex = 5
        Me._coordsLabel.Text = "0, 0"
        '
        '_chart
        '
        Me._chart.AllowDrop = True
        Me._chart.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._chart.BackColor = System.Drawing.Color.White
        Me._chart.IsShowCopyMessage = False
        Me._chart.Location = New System.Drawing.Point(1, 0)
        Me._chart.Name = "_chart"
        Me._chart.ScrollGrace = 0
        Me._chart.ScrollMaxX = 0
        Me._chart.ScrollMaxY = 0
        Me._chart.ScrollMaxY2 = 0
        Me._chart.ScrollMinX = 0
        Me._chart.ScrollMinY = 0
        Me._chart.ScrollMinY2 = 0
        Me._chart.Size = New System.Drawing.Size(930, 334)
        Me._chart.TabIndex = 4
        '
        '_curveListPanel
        '
        Me._curveListPanel.Controls.Add(Me._legendCheckBox)
        Me._curveListPanel.Controls.Add(Me._curveCheckFlowpanel)
        Me._curveListPanel.Controls.Add(Me._deselectAllCurvesButton)
        Me._curveListPanel.Controls.Add(Me._selectAllCurvesButton)
        Me._curveListPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me._curveListPanel.Location = New System.Drawing.Point(936, 0)
        Me._curveListPanel.Name = "_curveListPanel"
        Me._curveListPanel.Size = New System.Drawing.Size(164, 334)
        Me._curveListPanel.TabIndex = 5
        '
        '_legendCheckBox
        '
        Me._legendCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._legendCheckBox.AutoSize = True
        Me._legendCheckBox.Location = New System.Drawing.Point(1, 315)
        Me._legendCheckBox.Name = "_legendCheckBox"
        Me._legendCheckBox.Size = New System.Drawing.Size(62, 17)
        Me._legendCheckBox.TabIndex = 3
        Me._legendCheckBox.Text = "&Legend"
        Me._mainToolTip.SetToolTip(Me._legendCheckBox, "Show/hide the curve legend")
        '
        '_curveCheckFlowpanel
        '
        Me._curveCheckFlowpanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._curveCheckFlowpanel.AutoScroll = True
        Me._curveCheckFlowpanel.BackColor = System.Drawing.SystemColors.Control
        Me._curveCheckFlowpanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._curveCheckFlowpanel.ContextMenu = Me._curveCheckContextMenu
        Me._curveCheckFlowpanel.Cursor = System.Windows.Forms.Cursors.Default
        Me._curveCheckFlowpanel.FillOrientation = FlowLayoutPanel.Orientation.Column
        Me._curveCheckFlowpanel.Location = New System.Drawing.Point(1, 0)
        Me._curveCheckFlowpanel.MouseAutoScrollMode = FlowLayoutPanel.AutoScrollMode.OnMouseDragOver
        Me._curveCheckFlowpanel.Name = "_curveCheckFlowpanel"
        Me._curveCheckFlowpanel.Size = New System.Drawing.Size(159, 279)
        Me._curveCheckFlowpanel.TabIndex = 0
        Me._curveCheckFlowpanel.WrapContents = False
        '
        '_deselectAllCurvesButton
        '
        Me._deselectAllCurvesButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._deselectAllCurvesButton.Location = New System.Drawing.Point(82, 285)
        Me._deselectAllCurvesButton.Name = "_deselectAllCurvesButton"
        Me._deselectAllCurvesButton.Size = New System.Drawing.Size(75, 23)
        Me._deselectAllCurvesButton.TabIndex = 2
        Me._deselectAllCurvesButton.Text = "Deselect all"
        Me._mainToolTip.SetToolTip(Me._deselectAllCurvesButton, "Deselect all the curves in the plot")
        '
        '_selectAllCurvesButton
        '
        Me._selectAllCurvesButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._selectAllCurvesButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me._selectAllCurvesButton.Location = New System.Drawing.Point(1, 285)
        Me._selectAllCurvesButton.Name = "_selectAllCurvesButton"
        Me._selectAllCurvesButton.Size = New System.Drawing.Size(75, 23)
        Me._selectAllCurvesButton.TabIndex = 1
        Me._selectAllCurvesButton.Text = "Select all"
        Me._mainToolTip.SetToolTip(Me._selectAllCurvesButton, "Select all the curves in the plot")
        '
        '_toolBar
        '
        Me._toolBar.Appearance = System.Windows.Forms.ToolBarAppearance.Flat
        Me._toolBar.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me._newToolBarButton, Me._openToolBarButton, Me._saveToolBarButton, Me._separator1, Me._printToolBarButton, Me._separator2, Me._undoToolBarButton, Me._redoToolBarButton, Me._separator3, Me._propertiesToolBarButton})
        Me._toolBar.ButtonSize = New System.Drawing.Size(16, 16)
        Me._toolBar.DropDownArrows = True
        Me._toolBar.ImageList = Me._toolbarImageList
        Me._toolBar.Location = New System.Drawing.Point(0, 0)
        Me._toolBar.Name = "_toolBar"
        Me._toolBar.ShowToolTips = True
        Me._toolBar.Size = New System.Drawing.Size(1284, 42)
        Me._toolBar.TabIndex = 0
        Me._toolBar.TabStop = True
        '
        '_newToolBarButton
        '
        Me._newToolBarButton.ImageIndex = 0
        Me._newToolBarButton.Name = "_newToolBarButton"
        Me._newToolBarButton.Text = "New"
        Me._newToolBarButton.ToolTipText = "New file"
        '
        '_openToolBarButton
        '
        Me._openToolBarButton.ImageIndex = 1
        Me._openToolBarButton.Name = "_openToolBarButton"
        Me._openToolBarButton.Text = "Open"
        Me._openToolBarButton.ToolTipText = "Open file"
        '
        '_saveToolBarButton
        '
        Me._saveToolBarButton.ImageIndex = 2
        Me._saveToolBarButton.Name = "_saveToolBarButton"
        Me._saveToolBarButton.Text = "Save"
        Me._saveToolBarButton.ToolTipText = "Save file"
        '
        '_separator1
        '
        Me._separator1.Name = "_separator1"
        Me._separator1.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        '_printToolBarButton
        '
        Me._printToolBarButton.ImageIndex = 3
        Me._printToolBarButton.Name = "_printToolBarButton"
        Me._printToolBarButton.Text = "Print"
        Me._printToolBarButton.ToolTipText = "Open the report dialog"
        '
        '_separator2
        '
        Me._separator2.Name = "_separator2"
        Me._separator2.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        '_undoToolBarButton
        '
        Me._undoToolBarButton.ImageIndex = 4
        Me._undoToolBarButton.Name = "_undoToolBarButton"
        Me._undoToolBarButton.Text = "Undo"
        Me._undoToolBarButton.ToolTipText = "Undo last command"
        '
        '_redoToolBarButton
        '
        Me._redoToolBarButton.ImageIndex = 5
        Me._redoToolBarButton.Name = "_redoToolBarButton"
        Me._redoToolBarButton.Text = "Redo"
        Me._redoToolBarButton.ToolTipText = "Redo last undone command"
        '
        '_separator3
        '
        Me._separator3.Name = "_separator3"
        Me._separator3.Style = System.Windows.Forms.ToolBarButtonStyle.Separator
        '
        '_propertiesToolBarButton
        '
        Me._propertiesToolBarButton.ImageIndex = 6
        Me._propertiesToolBarButton.Name = "_propertiesToolBarButton"
        Me._propertiesToolBarButton.Text = "Properties"
        Me._propertiesToolBarButton.ToolTipText = "Properties for the selected run"
        '
        '_zedgraphSymbolImageList
        '
        Me._zedgraphSymbolImageList.ImageStream = CType(resources.GetObject("_zedgraphSymbolImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me._zedgraphSymbolImageList.TransparentColor = System.Drawing.Color.Transparent
        Me._zedgraphSymbolImageList.Images.SetKeyName(0, "square.png")
        Me._zedgraphSymbolImageList.Images.SetKeyName(1, "diamond.png")
        Me._zedgraphSymbolImageList.Images.SetKeyName(2, "triangle.png")
        Me._zedgraphSymbolImageList.Images.SetKeyName(3, "circle.png")
        Me._zedgraphSymbolImageList.Images.SetKeyName(4, "xcross.png")
        Me._zedgraphSymbolImageList.Images.SetKeyName(5, "plus.png")
        Me._zedgraphSymbolImageList.Images.SetKeyName(6, "star.png")
        Me._zedgraphSymbolImageList.Images.SetKeyName(7, "triangledown.png")
        Me._zedgraphSymbolImageList.Images.SetKeyName(8, "hdash.png")
        Me._zedgraphSymbolImageList.Images.SetKeyName(9, "vdash.png")
        '
        '_bottomPanelSplitter
        '
        Me._bottomPanelSplitter.BackColor = System.Drawing.SystemColors.Control
        Me._bottomPanelSplitter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._bottomPanelSplitter.Location = New System.Drawing.Point(184, 376)
        Me._bottomPanelSplitter.MinExtra = 300
        Me._bottomPanelSplitter.MinSize = 210
        Me._bottomPanelSplitter.Name = "_bottomPanelSplitter"
        Me._bottomPanelSplitter.Size = New System.Drawing.Size(1100, 5)
        Me._bottomPanelSplitter.TabIndex = 1
        Me._bottomPanelSplitter.TabStop = False
        '
        '_leftPanelSplitter
        '
        Me._leftPanelSplitter.BackColor = System.Drawing.SystemColors.Control
        Me._leftPanelSplitter.Location = New System.Drawing.Point(179, 42)
        Me._leftPanelSplitter.MinExtra = 640
        Me._leftPanelSplitter.MinSize = 179
        Me._leftPanelSplitter.Name = "_leftPanelSplitter"
        Me._leftPanelSplitter.Size = New System.Drawing.Size(5, 549)
        Me._leftPanelSplitter.TabIndex = 2
        Me._leftPanelSplitter.TabStop = False
        '
        '_zedgraphLineImageList
        '
        Me._zedgraphLineImageList.ImageStream = CType(resources.GetObject("_zedgraphLineImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me._zedgraphLineImageList.TransparentColor = System.Drawing.Color.Transparent
        Me._zedgraphLineImageList.Images.SetKeyName(0, "solid.png")
        Me._zedgraphLineImageList.Images.SetKeyName(1, "dash.png")
        Me._zedgraphLineImageList.Images.SetKeyName(2, "dot.png")
        Me._zedgraphLineImageList.Images.SetKeyName(3, "dashdot.png")
        Me._zedgraphLineImageList.Images.SetKeyName(4, "dashdotdot.png")
        '
        'MainForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1284, 591)
        Me.Controls.Add(Me._mainPanel)
        Me.Controls.Add(Me._bottomPanelSplitter)
        Me.Controls.Add(Me._bottomPanel)
        Me.Controls.Add(Me._leftPanelSplitter)
        Me.Controls.Add(Me._leftPanel)
        Me.Controls.Add(Me._toolBar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Menu = Me._mainMenu
        Me.MinimumSize = New System.Drawing.Size(1024, 600)
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TraceDrawer"
        Me._leftPanel.ResumeLayout(False)
        Me._evaluationCollapsiblePanel.ResumeLayout(False)
        Me._overlayCollapsiblePanel.ResumeLayout(False)
        Me._runCollapsiblePanel.ResumeLayout(False)
        Me._leftBottomPanel.ResumeLayout(False)
        Me._bottomPanel.ResumeLayout(False)
        Me._toolsTabControl.ResumeLayout(False)
        Me._appearanceTab.ResumeLayout(False)
        Me._timeScaleGroupBox.ResumeLayout(False)
        Me._descriptionPanel.ResumeLayout(False)
        Me._descriptionPanel.PerformLayout()
        Me._colorByPanel.ResumeLayout(False)
        Me._chartPropertiesPanel.ResumeLayout(False)
        Me._chartPropertiesPanel.PerformLayout()
        Me._curvePropertiesPanel.ResumeLayout(False)
        Me._curvePropertiesPanel.PerformLayout()
        Me._modificationTab.ResumeLayout(False)
        Me._cutSpikesCollapsiblePanel.ResumeLayout(False)
        Me._cutSpikesCollapsiblePanel.PerformLayout()
        Me._curveConcatPanel.ResumeLayout(False)
        Me._offsetPanel.ResumeLayout(False)
        Me._offsetPanel.PerformLayout()
        Me._curveXAxisExtentsPanel.ResumeLayout(False)
        Me._curveXAxisExtentsPanel.PerformLayout()
        Me._curveMovePanel.ResumeLayout(False)
        Me._curveMovePanel.PerformLayout()
        Me._curveSubtractionPanel.ResumeLayout(False)
        Me._curveSplitPanel.ResumeLayout(False)
        Me._curveSplitPanel.PerformLayout()
        Me._scalingTab.ResumeLayout(False)
        Me._derivativePanel.ResumeLayout(False)
        Me._dataReductionPanel.ResumeLayout(False)
        Me._dataReductionPanel.PerformLayout()
        Me._curveScalePanel.ResumeLayout(False)
        Me._curveScalePanel.PerformLayout()
        Me._normalizePanel.ResumeLayout(False)
        Me._normalizePanel.PerformLayout()
        Me._curveIntervalsTab.ResumeLayout(False)
        Me._curveIntervalsTab.PerformLayout()
        Me._mainPanel.ResumeLayout(False)
        Me._chartPanel.ResumeLayout(False)
        Me._chartPanel.PerformLayout()
        Me._curveListPanel.ResumeLayout(False)
        Me._curveListPanel.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region 
End Class
