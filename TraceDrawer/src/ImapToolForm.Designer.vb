Partial Public Class ImapToolForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents _radiusLabel As System.Windows.Forms.Label
    Friend WithEvents _peakManualRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _peakAutoRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _radiusNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _peakGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _removeFromRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _addToPeakRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _solidSelectionCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _hideLowConcCurvesCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _finalizeButton As System.Windows.Forms.Button
    Friend WithEvents _controlsPanel As System.Windows.Forms.Panel
    Friend WithEvents _imapToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents _autoScaleButton As System.Windows.Forms.Button
    Friend WithEvents _peakGroupListviewContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents _deletePeakGroupMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _pastePeakGroupsButton As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents _logValuesCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _clearGroupsButton As System.Windows.Forms.Button
    Friend WithEvents _groupListViewEx As ListViewEx
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents _chart As ZedGraph.ZedGraphControl
    Friend WithEvents _toleranceLabel As System.Windows.Forms.Label
    Friend WithEvents _toleranceNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents _percentLabel As System.Windows.Forms.Label
    Friend WithEvents _colorScaleTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _grayScaleCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _imapTabPage As System.Windows.Forms.TabPage
    Friend WithEvents _copyPeakGroupsButton As System.Windows.Forms.Button
    Friend WithEvents _colorScaleTrackBar As System.Windows.Forms.TrackBar
    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not _imapItem.IMAinGUI Is Nothing Then
            RemoveHandler _imapItem.IMAinGUI.CurveVisibilityChanged, AddressOf OnCurveVisibilityChanged
            RemoveHandler _imapItem.IMAinGUI.CurveUpdated, AddressOf OnCurvePropertyChanged
        End If
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Windows Form Designer generated code "

    Friend WithEvents _tabControl As System.Windows.Forms.TabControl
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me._tabControl = New System.Windows.Forms.TabControl
        Me._imapTabPage = New System.Windows.Forms.TabPage
        Me._solidSelectionCheckBox = New System.Windows.Forms.CheckBox
        Me._controlsPanel = New System.Windows.Forms.Panel
        Me._colorScaleTextBox = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me._peakGroupBox = New System.Windows.Forms.GroupBox
        Me._removeFromRadioButton = New System.Windows.Forms.RadioButton
        Me._addToPeakRadioButton = New System.Windows.Forms.RadioButton
        Me._peakAutoRadioButton = New System.Windows.Forms.RadioButton
        Me._peakManualRadioButton = New System.Windows.Forms.RadioButton
        Me._toleranceLabel = New System.Windows.Forms.Label
        Me._toleranceNumericUpDown = New System.Windows.Forms.NumericUpDown
        Me._radiusNumericUpDown = New System.Windows.Forms.NumericUpDown
        Me._radiusLabel = New System.Windows.Forms.Label
        Me._autoScaleButton = New System.Windows.Forms.Button
        Me._finalizeButton = New System.Windows.Forms.Button
        Me._percentLabel = New System.Windows.Forms.Label
        Me._groupListViewEx = New ListViewEx
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
        Me._peakGroupListviewContextMenu = New System.Windows.Forms.ContextMenu
        Me._deletePeakGroupMenuItem = New System.Windows.Forms.MenuItem
        Me._logValuesCheckBox = New System.Windows.Forms.CheckBox
        Me._pastePeakGroupsButton = New System.Windows.Forms.Button
        Me._clearGroupsButton = New System.Windows.Forms.Button
        Me._colorScaleTrackBar = New System.Windows.Forms.TrackBar
        Me._copyPeakGroupsButton = New System.Windows.Forms.Button
        Me._hideLowConcCurvesCheckBox = New System.Windows.Forms.CheckBox
        Me._grayScaleCheckBox = New System.Windows.Forms.CheckBox
        Me._chart = New ZedGraph.ZedGraphControl
        Me._imapToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me._tabControl.SuspendLayout()
        Me._imapTabPage.SuspendLayout()
        Me._controlsPanel.SuspendLayout()
        Me._peakGroupBox.SuspendLayout()
        CType(Me._toleranceNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._radiusNumericUpDown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me._colorScaleTrackBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        '_tabControl
        '
        Me._tabControl.Controls.Add(Me._imapTabPage)
        Me._tabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me._tabControl.Location = New System.Drawing.Point(0, 0)
        Me._tabControl.Name = "_tabControl"
        Me._tabControl.SelectedIndex = 0
        Me._tabControl.Size = New System.Drawing.Size(984, 332)
        Me._tabControl.TabIndex = 0
        '
        '_imapTabPage
        '
        Me._imapTabPage.AutoScroll = True
        Me._imapTabPage.BackColor = System.Drawing.SystemColors.Control
        Me._imapTabPage.Controls.Add(Me._solidSelectionCheckBox)
        Me._imapTabPage.Controls.Add(Me._controlsPanel)
        Me._imapTabPage.Controls.Add(Me._grayScaleCheckBox)
        ' Set while the chart has no parent: Mono's ToolTip asks the parent of a control that already
        ' has a window (ZedGraph makes its own at once) for screen points, which gives the page a
        ' window before it is shown, and such a page never takes in the chart's window.
        Me._imapToolTip.SetToolTip(Me._chart, "Click to add a peak group.")
        Me._imapTabPage.Controls.Add(Me._chart)
        Me._imapTabPage.Location = New System.Drawing.Point(4, 22)
        Me._imapTabPage.Name = "_imapTabPage"
        Me._imapTabPage.Size = New System.Drawing.Size(976, 306)
        Me._imapTabPage.TabIndex = 1
        Me._imapTabPage.Text = "Interaction Map"
        '
        '_solidSelectionCheckBox
        '
        Me._solidSelectionCheckBox.AutoSize = True
        Me._solidSelectionCheckBox.BackColor = System.Drawing.Color.White
        Me._solidSelectionCheckBox.Location = New System.Drawing.Point(85, 279)
        Me._solidSelectionCheckBox.Name = "_solidSelectionCheckBox"
        Me._solidSelectionCheckBox.Size = New System.Drawing.Size(111, 17)
        Me._solidSelectionCheckBox.TabIndex = 2
        Me._solidSelectionCheckBox.Text = "Solid peak marker"
        Me._imapToolTip.SetToolTip(Me._solidSelectionCheckBox, "Show peak marker in solid color")
        Me._solidSelectionCheckBox.UseVisualStyleBackColor = False
        '
        '_controlsPanel
        '
        Me._controlsPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._controlsPanel.AutoScroll = True
        Me._controlsPanel.Controls.Add(Me._colorScaleTextBox)
        Me._controlsPanel.Controls.Add(Me.Label2)
        Me._controlsPanel.Controls.Add(Me._peakGroupBox)
        Me._controlsPanel.Controls.Add(Me._autoScaleButton)
        Me._controlsPanel.Controls.Add(Me._finalizeButton)
        Me._controlsPanel.Controls.Add(Me._percentLabel)
        Me._controlsPanel.Controls.Add(Me._groupListViewEx)
        Me._controlsPanel.Controls.Add(Me._logValuesCheckBox)
        Me._controlsPanel.Controls.Add(Me._pastePeakGroupsButton)
        Me._controlsPanel.Controls.Add(Me._clearGroupsButton)
        Me._controlsPanel.Controls.Add(Me._colorScaleTrackBar)
        Me._controlsPanel.Controls.Add(Me._copyPeakGroupsButton)
        Me._controlsPanel.Controls.Add(Me._hideLowConcCurvesCheckBox)
        Me._controlsPanel.Location = New System.Drawing.Point(538, 0)
        Me._controlsPanel.MinimumSize = New System.Drawing.Size(200, 100)
        Me._controlsPanel.Name = "_controlsPanel"
        Me._controlsPanel.Size = New System.Drawing.Size(438, 305)
        Me._controlsPanel.TabIndex = 3
        '
        '_colorScaleTextBox
        '
        Me._colorScaleTextBox.Location = New System.Drawing.Point(6, 24)
        Me._colorScaleTextBox.Name = "_colorScaleTextBox"
        Me._colorScaleTextBox.Size = New System.Drawing.Size(30, 20)
        Me._colorScaleTextBox.TabIndex = 2
        Me._colorScaleTextBox.Text = "100"
        Me._imapToolTip.SetToolTip(Me._colorScaleTextBox, "Enter scale in percent")
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(3, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(59, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Color scale"
        '
        '_peakGroupBox
        '
        Me._peakGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._peakGroupBox.Controls.Add(Me._removeFromRadioButton)
        Me._peakGroupBox.Controls.Add(Me._addToPeakRadioButton)
        Me._peakGroupBox.Controls.Add(Me._peakAutoRadioButton)
        Me._peakGroupBox.Controls.Add(Me._peakManualRadioButton)
        Me._peakGroupBox.Controls.Add(Me._toleranceLabel)
        Me._peakGroupBox.Controls.Add(Me._toleranceNumericUpDown)
        Me._peakGroupBox.Controls.Add(Me._radiusNumericUpDown)
        Me._peakGroupBox.Controls.Add(Me._radiusLabel)
        Me._peakGroupBox.Location = New System.Drawing.Point(6, 204)
        Me._peakGroupBox.Name = "_peakGroupBox"
        Me._peakGroupBox.Size = New System.Drawing.Size(429, 94)
        Me._peakGroupBox.TabIndex = 0
        Me._peakGroupBox.TabStop = False
        Me._peakGroupBox.Text = "Peak definition"
        '
        '_removeFromRadioButton
        '
        Me._removeFromRadioButton.AutoSize = True
        Me._removeFromRadioButton.Location = New System.Drawing.Point(146, 65)
        Me._removeFromRadioButton.Name = "_removeFromRadioButton"
        Me._removeFromRadioButton.Size = New System.Drawing.Size(106, 17)
        Me._removeFromRadioButton.TabIndex = 5
        Me._removeFromRadioButton.TabStop = True
        Me._removeFromRadioButton.Text = "Reduce selected"
        Me._removeFromRadioButton.UseVisualStyleBackColor = True
        '
        '_addToPeakRadioButton
        '
        Me._addToPeakRadioButton.AutoSize = True
        Me._addToPeakRadioButton.Location = New System.Drawing.Point(146, 42)
        Me._addToPeakRadioButton.Name = "_addToPeakRadioButton"
        Me._addToPeakRadioButton.Size = New System.Drawing.Size(104, 17)
        Me._addToPeakRadioButton.TabIndex = 4
        Me._addToPeakRadioButton.TabStop = True
        Me._addToPeakRadioButton.Text = "Enlarge selected"
        Me._addToPeakRadioButton.UseVisualStyleBackColor = True
        '
        '_peakAutoRadioButton
        '
        Me._peakAutoRadioButton.AutoSize = True
        Me._peakAutoRadioButton.Location = New System.Drawing.Point(6, 19)
        Me._peakAutoRadioButton.Name = "_peakAutoRadioButton"
        Me._peakAutoRadioButton.Size = New System.Drawing.Size(96, 17)
        Me._peakAutoRadioButton.TabIndex = 0
        Me._peakAutoRadioButton.Text = "New automatic"
        Me._peakAutoRadioButton.UseVisualStyleBackColor = True
        '
        '_peakManualRadioButton
        '
        Me._peakManualRadioButton.AutoSize = True
        Me._peakManualRadioButton.Location = New System.Drawing.Point(146, 19)
        Me._peakManualRadioButton.Name = "_peakManualRadioButton"
        Me._peakManualRadioButton.Size = New System.Drawing.Size(84, 17)
        Me._peakManualRadioButton.TabIndex = 3
        Me._peakManualRadioButton.Text = "New manual"
        Me._peakManualRadioButton.UseVisualStyleBackColor = True
        '
        '_toleranceLabel
        '
        Me._toleranceLabel.AutoSize = True
        Me._toleranceLabel.Location = New System.Drawing.Point(3, 49)
        Me._toleranceLabel.Name = "_toleranceLabel"
        Me._toleranceLabel.Size = New System.Drawing.Size(75, 13)
        Me._toleranceLabel.TabIndex = 1
        Me._toleranceLabel.Text = "Tolerance (%):"
        '
        '_toleranceNumericUpDown
        '
        Me._toleranceNumericUpDown.Location = New System.Drawing.Point(6, 65)
        Me._toleranceNumericUpDown.Maximum = New Decimal(New Integer() {99, 0, 0, 0})
        Me._toleranceNumericUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me._toleranceNumericUpDown.Name = "_toleranceNumericUpDown"
        Me._toleranceNumericUpDown.Size = New System.Drawing.Size(42, 20)
        Me._toleranceNumericUpDown.TabIndex = 2
        Me._imapToolTip.SetToolTip(Me._toleranceNumericUpDown, "Enter tolerance for neighboring pixels to be grouped")
        Me._toleranceNumericUpDown.Value = New Decimal(New Integer() {70, 0, 0, 0})
        '
        '_radiusNumericUpDown
        '
        Me._radiusNumericUpDown.Location = New System.Drawing.Point(258, 65)
        Me._radiusNumericUpDown.Maximum = New Decimal(New Integer() {9, 0, 0, 0})
        Me._radiusNumericUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me._radiusNumericUpDown.Name = "_radiusNumericUpDown"
        Me._radiusNumericUpDown.Size = New System.Drawing.Size(42, 20)
        Me._radiusNumericUpDown.TabIndex = 7
        Me._imapToolTip.SetToolTip(Me._radiusNumericUpDown, "Enter tolerance for neighboring pixels to be grouped")
        Me._radiusNumericUpDown.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        '_radiusLabel
        '
        Me._radiusLabel.AutoSize = True
        Me._radiusLabel.Location = New System.Drawing.Point(255, 49)
        Me._radiusLabel.Name = "_radiusLabel"
        Me._radiusLabel.Size = New System.Drawing.Size(43, 13)
        Me._radiusLabel.TabIndex = 6
        Me._radiusLabel.Text = "Radius:"
        '
        '_autoScaleButton
        '
        Me._autoScaleButton.AutoSize = True
        Me._autoScaleButton.Location = New System.Drawing.Point(4, 46)
        Me._autoScaleButton.Name = "_autoScaleButton"
        Me._autoScaleButton.Size = New System.Drawing.Size(39, 25)
        Me._autoScaleButton.TabIndex = 6
        Me._autoScaleButton.Text = "Auto"
        Me._imapToolTip.SetToolTip(Me._autoScaleButton, "Set cale for the maximum map value automatically")
        Me._autoScaleButton.UseVisualStyleBackColor = True
        '
        '_finalizeButton
        '
        Me._finalizeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._finalizeButton.Location = New System.Drawing.Point(363, 3)
        Me._finalizeButton.Name = "_finalizeButton"
        Me._finalizeButton.Size = New System.Drawing.Size(72, 23)
        Me._finalizeButton.TabIndex = 5
        Me._finalizeButton.Text = "&Finalize"
        Me._imapToolTip.SetToolTip(Me._finalizeButton, "Make the evaluation read-only and possible to add to a summary")
        '
        '_percentLabel
        '
        Me._percentLabel.AutoSize = True
        Me._percentLabel.Location = New System.Drawing.Point(36, 27)
        Me._percentLabel.Name = "_percentLabel"
        Me._percentLabel.Size = New System.Drawing.Size(15, 13)
        Me._percentLabel.TabIndex = 3
        Me._percentLabel.Text = "%"
        '
        '_groupListViewEx
        '
        Me._groupListViewEx.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._groupListViewEx.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader8, Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader7, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6})
        Me._groupListViewEx.ContextMenu = Me._peakGroupListviewContextMenu
        Me._groupListViewEx.DoubleClickActivation = False
        Me._groupListViewEx.Editable = False
        Me._groupListViewEx.FullRowSelect = True
        Me._groupListViewEx.GridLines = True
        Me._groupListViewEx.HideSelection = False
        Me._groupListViewEx.Location = New System.Drawing.Point(71, 32)
        Me._groupListViewEx.Name = "_groupListViewEx"
        Me._groupListViewEx.ShowCopyToClipboardMenu = True
        Me._groupListViewEx.ShowGroups = False
        Me._groupListViewEx.Size = New System.Drawing.Size(364, 138)
        Me._groupListViewEx.TabIndex = 8
        Me._groupListViewEx.UseCompatibleStateImageBehavior = False
        Me._groupListViewEx.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "Color"
        Me.ColumnHeader8.Width = 45
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Id"
        Me.ColumnHeader1.Width = 30
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Pos. log ka"
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Pos. log kd"
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.DisplayIndex = 7
        Me.ColumnHeader7.Text = "KD"
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.DisplayIndex = 4
        Me.ColumnHeader4.Text = "Weight (%)"
        Me.ColumnHeader4.Width = 70
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.DisplayIndex = 5
        Me.ColumnHeader5.Text = "Width, log ka"
        Me.ColumnHeader5.Width = 66
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.DisplayIndex = 6
        Me.ColumnHeader6.Text = "Width, log kd"
        Me.ColumnHeader6.Width = 71
        '
        '_peakGroupListviewContextMenu
        '
        Me._peakGroupListviewContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._deletePeakGroupMenuItem})
        '
        '_deletePeakGroupMenuItem
        '
        Me._deletePeakGroupMenuItem.Index = 0
        Me._deletePeakGroupMenuItem.Text = "&Delete peak group"
        '
        '_logValuesCheckBox
        '
        Me._logValuesCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._logValuesCheckBox.AutoSize = True
        Me._logValuesCheckBox.Checked = True
        Me._logValuesCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._logValuesCheckBox.Location = New System.Drawing.Point(239, 180)
        Me._logValuesCheckBox.Name = "_logValuesCheckBox"
        Me._logValuesCheckBox.Size = New System.Drawing.Size(108, 17)
        Me._logValuesCheckBox.TabIndex = 12
        Me._logValuesCheckBox.Text = "Show Log values"
        Me._imapToolTip.SetToolTip(Me._logValuesCheckBox, "Show peak group values using Log")
        Me._logValuesCheckBox.UseVisualStyleBackColor = True
        '
        '_pastePeakGroupsButton
        '
        Me._pastePeakGroupsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._pastePeakGroupsButton.Location = New System.Drawing.Point(127, 176)
        Me._pastePeakGroupsButton.Name = "_pastePeakGroupsButton"
        Me._pastePeakGroupsButton.Size = New System.Drawing.Size(50, 23)
        Me._pastePeakGroupsButton.TabIndex = 10
        Me._pastePeakGroupsButton.Text = "&Paste"
        Me._imapToolTip.SetToolTip(Me._pastePeakGroupsButton, "Paste peak groups")
        Me._pastePeakGroupsButton.UseVisualStyleBackColor = True
        '
        '_clearGroupsButton
        '
        Me._clearGroupsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._clearGroupsButton.Location = New System.Drawing.Point(183, 176)
        Me._clearGroupsButton.Name = "_clearGroupsButton"
        Me._clearGroupsButton.Size = New System.Drawing.Size(50, 23)
        Me._clearGroupsButton.TabIndex = 11
        Me._clearGroupsButton.Text = "C&lear"
        Me._imapToolTip.SetToolTip(Me._clearGroupsButton, "Clear all peak groups")
        Me._clearGroupsButton.UseVisualStyleBackColor = True
        '
        '_colorScaleTrackBar
        '
        Me._colorScaleTrackBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._colorScaleTrackBar.LargeChange = 10
        Me._colorScaleTrackBar.Location = New System.Drawing.Point(3, 69)
        Me._colorScaleTrackBar.Maximum = 200
        Me._colorScaleTrackBar.Minimum = 2
        Me._colorScaleTrackBar.Name = "_colorScaleTrackBar"
        Me._colorScaleTrackBar.Orientation = System.Windows.Forms.Orientation.Vertical
        Me._colorScaleTrackBar.Size = New System.Drawing.Size(45, 130)
        Me._colorScaleTrackBar.TabIndex = 7
        Me._colorScaleTrackBar.TickFrequency = 20
        Me._imapToolTip.SetToolTip(Me._colorScaleTrackBar, "Drag to change scale")
        Me._colorScaleTrackBar.Value = 100
        '
        '_copyPeakGroupsButton
        '
        Me._copyPeakGroupsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._copyPeakGroupsButton.Location = New System.Drawing.Point(71, 176)
        Me._copyPeakGroupsButton.Name = "_copyPeakGroupsButton"
        Me._copyPeakGroupsButton.Size = New System.Drawing.Size(50, 23)
        Me._copyPeakGroupsButton.TabIndex = 9
        Me._copyPeakGroupsButton.Text = "C&opy"
        Me._imapToolTip.SetToolTip(Me._copyPeakGroupsButton, "Copy the peak groups")
        Me._copyPeakGroupsButton.UseVisualStyleBackColor = True
        '
        '_hideLowConcCurvesCheckBox
        '
        Me._hideLowConcCurvesCheckBox.AutoSize = True
        Me._hideLowConcCurvesCheckBox.Location = New System.Drawing.Point(71, 9)
        Me._hideLowConcCurvesCheckBox.Name = "_hideLowConcCurvesCheckBox"
        Me._hideLowConcCurvesCheckBox.Size = New System.Drawing.Size(142, 17)
        Me._hideLowConcCurvesCheckBox.TabIndex = 4
        Me._hideLowConcCurvesCheckBox.Text = "Show highest conc. only"
        Me._hideLowConcCurvesCheckBox.UseVisualStyleBackColor = True
        '
        '_grayScaleCheckBox
        '
        Me._grayScaleCheckBox.AutoSize = True
        Me._grayScaleCheckBox.BackColor = System.Drawing.Color.White
        Me._grayScaleCheckBox.Location = New System.Drawing.Point(6, 279)
        Me._grayScaleCheckBox.Name = "_grayScaleCheckBox"
        Me._grayScaleCheckBox.Size = New System.Drawing.Size(73, 17)
        Me._grayScaleCheckBox.TabIndex = 1
        Me._grayScaleCheckBox.Text = "Grayscale"
        Me._imapToolTip.SetToolTip(Me._grayScaleCheckBox, "Show the map in a gray color scheme")
        Me._grayScaleCheckBox.UseVisualStyleBackColor = False
        '
        '_chart
        '
        Me._chart.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._chart.IsEnableHPan = False
        Me._chart.IsEnableHZoom = False
        Me._chart.IsEnableVPan = False
        Me._chart.IsEnableVZoom = False
        Me._chart.IsEnableWheelZoom = False
        Me._chart.IsShowCopyMessage = False
        Me._chart.Location = New System.Drawing.Point(0, 0)
        Me._chart.Name = "_chart"
        Me._chart.ScrollGrace = 0
        Me._chart.ScrollMaxX = 0
        Me._chart.ScrollMaxY = 0
        Me._chart.ScrollMaxY2 = 0
        Me._chart.ScrollMinX = 0
        Me._chart.ScrollMinY = 0
        Me._chart.ScrollMinY2 = 0
        Me._chart.Size = New System.Drawing.Size(492, 305)
        Me._chart.TabIndex = 0
        '
        'ImapToolForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(984, 332)
        Me.Controls.Add(Me._tabControl)
        Me.Name = "ImapToolForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "SummaryForm"
        Me._tabControl.ResumeLayout(False)
        Me._imapTabPage.ResumeLayout(False)
        Me._imapTabPage.PerformLayout()
        Me._controlsPanel.ResumeLayout(False)
        Me._controlsPanel.PerformLayout()
        Me._peakGroupBox.ResumeLayout(False)
        Me._peakGroupBox.PerformLayout()
        CType(Me._toleranceNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._radiusNumericUpDown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me._colorScaleTrackBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
