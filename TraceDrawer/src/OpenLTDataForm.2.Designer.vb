Partial Public Class OpenLTDataForm
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
		Dim resources As New System.ComponentModel.ComponentResourceManager(GetType(OpenLTDataForm))
		Me._okButton = New System.Windows.Forms.Button
		Me._cancelButton = New System.Windows.Forms.Button
		Me._curvesChecklistContextMenu = New System.Windows.Forms.ContextMenu
		Me._checkAllMenuItem = New System.Windows.Forms.MenuItem
		Me._uncheckAllMenuItem = New System.Windows.Forms.MenuItem
		Me.MenuItem1 = New System.Windows.Forms.MenuItem
		Me._checkSelectedMenuItem = New System.Windows.Forms.MenuItem
		Me._uncheckSelectedMenuItem = New System.Windows.Forms.MenuItem
		Me.MenuItem2 = New System.Windows.Forms.MenuItem
		Me._invertCheckStateMenuItem = New System.Windows.Forms.MenuItem
		Me._fillSeparatorMenuItem = New System.Windows.Forms.MenuItem
		Me._fillColumnMenuItem = New System.Windows.Forms.MenuItem
		Me._lt2Separator = New System.Windows.Forms.MenuItem
		Me._lt2RemoveSelectedMenuItem = New System.Windows.Forms.MenuItem
		Me._chartGroupBox = New System.Windows.Forms.GroupBox
		Me._chartPanel = New System.Windows.Forms.Panel
		Me._chart = New ZedGraph.ZedGraphControl
		Me.Splitter1 = New GartelorSplitter
		Me._listviewPanel = New System.Windows.Forms.Panel
		Me._listViewEditTextbox = New TextBoxEx
		Me._curvesListViewEx = New ListViewEx
		Me._lt2CurveGroupBox = New System.Windows.Forms.GroupBox
		Me._noPositionsLabel = New System.Windows.Forms.Label
		Me._lt2ReferenceListView = New System.Windows.Forms.ListView
		Me.ColumnHeader13 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader14 = New System.Windows.Forms.ColumnHeader
		Me._lt2ActiveListView = New System.Windows.Forms.ListView
		Me.ColumnHeader11 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader12 = New System.Windows.Forms.ColumnHeader
		Me._lt2PosPlateControl = New LTPlateControl
		Me.Label11 = New System.Windows.Forms.Label
		Me._lt2NuclideHalfTimeLabel = New System.Windows.Forms.Label
		Me._lt2FluoCorrectonCheckBox = New System.Windows.Forms.CheckBox
		Me._lt2AveragingComboBox = New System.Windows.Forms.ComboBox
		Me.Label2 = New System.Windows.Forms.Label
		Me._lt2AddButton = New System.Windows.Forms.Button
		Me._lt2NuclideCorrComboBox = New System.Windows.Forms.ComboBox
		Me.Panel1 = New System.Windows.Forms.Panel
		Me.Label10 = New System.Windows.Forms.Label
		Me.Label12 = New System.Windows.Forms.Label
		Me.Label13 = New System.Windows.Forms.Label
		Me.Label14 = New System.Windows.Forms.Label
		Me._lt2NuclideCorrLabel = New System.Windows.Forms.Label
		Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader9 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader10 = New System.Windows.Forms.ColumnHeader
		Me._tempCurveButton = New System.Windows.Forms.Button
		Me.GroupBox1 = New System.Windows.Forms.GroupBox
		Me._descriptionTextBox = New TextBoxEx
		Me._nameTextbox = New TextBoxEx
		Me._runPropertyGrid = New System.Windows.Forms.PropertyGrid
		Me.Label8 = New System.Windows.Forms.Label
		Me._axisPropertiesGroupbox = New System.Windows.Forms.GroupBox
		Me._yAxisUnitTextBox = New TextBoxEx
		Me._xAxisUnitComboBox = New System.Windows.Forms.ComboBox
		Me.Label5 = New System.Windows.Forms.Label
		Me.Label4 = New System.Windows.Forms.Label
		Me.Label1 = New System.Windows.Forms.Label
		Me.Label6 = New System.Windows.Forms.Label
		Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
		Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
		Me._continousCheckBox = New System.Windows.Forms.CheckBox
		Me._blockGapCheckBox = New System.Windows.Forms.CheckBox
		Me._reloadLabel = New System.Windows.Forms.Label
		Me._curveGroupBox = New System.Windows.Forms.GroupBox
		Me._xZeroCheckBox = New System.Windows.Forms.CheckBox
		Me._yZeroCheckBox = New System.Windows.Forms.CheckBox
		Me._splitLabel3 = New System.Windows.Forms.Label
		Me._halflifeComboBox = New System.Windows.Forms.ComboBox
		Me._selectCurveDataCheckBox = New System.Windows.Forms.CheckBox
		Me._activeListBox = New System.Windows.Forms.ListBox
		Me._referenceComboBox = New System.Windows.Forms.ComboBox
		Me._separator1Panel = New System.Windows.Forms.Panel
		Me._showCurveEventsCheckBox = New System.Windows.Forms.CheckBox
		Me._separator2Panel = New System.Windows.Forms.Panel
		Me._splitLabel = New System.Windows.Forms.Label
		Me._alignLabel = New System.Windows.Forms.Label
		Me._cutCurveButton = New System.Windows.Forms.Button
		Me.Label3 = New System.Windows.Forms.Label
		Me.Label7 = New System.Windows.Forms.Label
		Me.Label9 = New System.Windows.Forms.Label
		Me._helpButton = New System.Windows.Forms.Button
		Me._chartGroupBox.SuspendLayout()
		Me._chartPanel.SuspendLayout()
		Me._listviewPanel.SuspendLayout()
		Me._lt2CurveGroupBox.SuspendLayout()
		Me.GroupBox1.SuspendLayout()
		Me._axisPropertiesGroupbox.SuspendLayout()
		Me._curveGroupBox.SuspendLayout()
		Me.SuspendLayout()
		'
		'_okButton
		'
		Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._okButton.Location = New System.Drawing.Point(926, 528)
		Me._okButton.Name = "_okButton"
		Me._okButton.Size = New System.Drawing.Size(75, 24)
		Me._okButton.TabIndex = 7
		Me._okButton.Text = "&OK"
		'
		'_cancelButton
		'
		Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me._cancelButton.Location = New System.Drawing.Point(845, 528)
		Me._cancelButton.Name = "_cancelButton"
		Me._cancelButton.Size = New System.Drawing.Size(75, 24)
		Me._cancelButton.TabIndex = 6
		Me._cancelButton.Text = "&Cancel"
		'
		'_curvesChecklistContextMenu
		'
		Me._curvesChecklistContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._checkAllMenuItem, Me._uncheckAllMenuItem, Me.MenuItem1, Me._checkSelectedMenuItem, Me._uncheckSelectedMenuItem, Me.MenuItem2, Me._invertCheckStateMenuItem, Me._fillSeparatorMenuItem, Me._fillColumnMenuItem, Me._lt2Separator, Me._lt2RemoveSelectedMenuItem})
		'
		'_checkAllMenuItem
		'
		Me._checkAllMenuItem.Index = 0
		Me._checkAllMenuItem.Text = "&Check all"
		'
		'_uncheckAllMenuItem
		'
		Me._uncheckAllMenuItem.Index = 1
		Me._uncheckAllMenuItem.Text = "&Uncheck all"
		'
		'MenuItem1
		'
		Me.MenuItem1.Index = 2
		Me.MenuItem1.Text = "-"
		'
		'_checkSelectedMenuItem
		'
		Me._checkSelectedMenuItem.Index = 3
		Me._checkSelectedMenuItem.Text = "Check &Selected"
		'
		'_uncheckSelectedMenuItem
		'
		Me._uncheckSelectedMenuItem.Index = 4
		Me._uncheckSelectedMenuItem.Text = "Uncheck S&elected"
		'
		'MenuItem2
		'
		Me.MenuItem2.Index = 5
		Me.MenuItem2.Text = "-"
		'
		'_invertCheckStateMenuItem
		'
		Me._invertCheckStateMenuItem.Index = 6
		Me._invertCheckStateMenuItem.Text = "&Invert check state"
		'
		'_fillSeparatorMenuItem
		'
		Me._fillSeparatorMenuItem.Index = 7
		Me._fillSeparatorMenuItem.Text = "-"
		'
		'_fillColumnMenuItem
		'
		Me._fillColumnMenuItem.Index = 8
		Me._fillColumnMenuItem.Text = "&Fill column with"
		'
		'_lt2Separator
		'
		Me._lt2Separator.Index = 9
		Me._lt2Separator.Text = "-"
		Me._lt2Separator.Visible = False
		'
		'_lt2RemoveSelectedMenuItem
		'
		Me._lt2RemoveSelectedMenuItem.Index = 10
		Me._lt2RemoveSelectedMenuItem.Text = "&Remove selected"
		Me._lt2RemoveSelectedMenuItem.Visible = False
		'
		'_chartGroupBox
		'
		Me._chartGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._chartGroupBox.Controls.Add(Me._chartPanel)
		Me._chartGroupBox.Controls.Add(Me.Splitter1)
		Me._chartGroupBox.Controls.Add(Me._listviewPanel)
		Me._chartGroupBox.Location = New System.Drawing.Point(432, 8)
		Me._chartGroupBox.Name = "_chartGroupBox"
		Me._chartGroupBox.Size = New System.Drawing.Size(567, 513)
		Me._chartGroupBox.TabIndex = 3
		Me._chartGroupBox.TabStop = False
		Me._chartGroupBox.Text = "Curves"
		'
		'_chartPanel
		'
		Me._chartPanel.Controls.Add(Me._chart)
		Me._chartPanel.Dock = System.Windows.Forms.DockStyle.Fill
		Me._chartPanel.Location = New System.Drawing.Point(3, 16)
		Me._chartPanel.Name = "_chartPanel"
		Me._chartPanel.Size = New System.Drawing.Size(561, 345)
		Me._chartPanel.TabIndex = 5
		'
		'_chart
		'
		Me._chart.Dock = System.Windows.Forms.DockStyle.Fill
		Me._chart.Location = New System.Drawing.Point(0, 0)
		Me._chart.Name = "_chart"
		Me._chart.ScrollGrace = 0
		Me._chart.ScrollMaxX = 0
		Me._chart.ScrollMaxY = 0
		Me._chart.ScrollMaxY2 = 0
		Me._chart.ScrollMinX = 0
		Me._chart.ScrollMinY = 0
		Me._chart.ScrollMinY2 = 0
		Me._chart.Size = New System.Drawing.Size(561, 345)
		Me._chart.TabIndex = 0
		Me._chart.TabStop = False
		'
		'Splitter1
		'
		Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.Splitter1.Location = New System.Drawing.Point(3, 361)
		Me.Splitter1.MinExtra = 50
		Me.Splitter1.MinSize = 42
		Me.Splitter1.Name = "Splitter1"
		Me.Splitter1.Size = New System.Drawing.Size(561, 4)
		Me.Splitter1.TabIndex = 0
		Me.Splitter1.TabStop = False
		'
		'_listviewPanel
		'
		Me._listviewPanel.Controls.Add(Me._listViewEditTextbox)
		Me._listviewPanel.Controls.Add(Me._curvesListViewEx)
		Me._listviewPanel.Dock = System.Windows.Forms.DockStyle.Bottom
		Me._listviewPanel.Location = New System.Drawing.Point(3, 365)
		Me._listviewPanel.Name = "_listviewPanel"
		Me._listviewPanel.Size = New System.Drawing.Size(561, 145)
		Me._listviewPanel.TabIndex = 3
		'
		'_listViewEditTextbox
		'
		Me._listViewEditTextbox.ContextMenu = Me._curvesChecklistContextMenu
		Me._listViewEditTextbox.Location = New System.Drawing.Point(456, 64)
		Me._listViewEditTextbox.Name = "_listViewEditTextbox"
		Me._listViewEditTextbox.Size = New System.Drawing.Size(120, 20)
		Me._listViewEditTextbox.TabIndex = 1
		Me._listViewEditTextbox.TabStop = False
		Me._listViewEditTextbox.Visible = False
		'
		'_curvesListViewEx
		'
		Me._curvesListViewEx.CheckBoxes = True
		Me._curvesListViewEx.ContextMenu = Me._curvesChecklistContextMenu
		Me._curvesListViewEx.Dock = System.Windows.Forms.DockStyle.Fill
		Me._curvesListViewEx.DoubleClickActivation = False
		Me._curvesListViewEx.Editable = True
		Me._curvesListViewEx.FullRowSelect = True
		Me._curvesListViewEx.GridLines = True
		Me._curvesListViewEx.HideSelection = False
		Me._curvesListViewEx.Location = New System.Drawing.Point(0, 0)
		Me._curvesListViewEx.Name = "_curvesListViewEx"
		Me._curvesListViewEx.ShowCopyToClipboardMenu = True
		Me._curvesListViewEx.Size = New System.Drawing.Size(561, 145)
		Me._curvesListViewEx.TabIndex = 2
		Me._curvesListViewEx.UseCompatibleStateImageBehavior = False
		Me._curvesListViewEx.View = System.Windows.Forms.View.Details
		'
		'_lt2CurveGroupBox
		'
		Me._lt2CurveGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me._lt2CurveGroupBox.Controls.Add(Me._noPositionsLabel)
		Me._lt2CurveGroupBox.Controls.Add(Me._lt2ReferenceListView)
		Me._lt2CurveGroupBox.Controls.Add(Me._lt2ActiveListView)
		Me._lt2CurveGroupBox.Controls.Add(Me._lt2PosPlateControl)
		Me._lt2CurveGroupBox.Controls.Add(Me.Label11)
		Me._lt2CurveGroupBox.Controls.Add(Me._lt2NuclideHalfTimeLabel)
		Me._lt2CurveGroupBox.Controls.Add(Me._lt2FluoCorrectonCheckBox)
		Me._lt2CurveGroupBox.Controls.Add(Me._lt2AveragingComboBox)
		Me._lt2CurveGroupBox.Controls.Add(Me.Label2)
		Me._lt2CurveGroupBox.Controls.Add(Me._lt2AddButton)
		Me._lt2CurveGroupBox.Controls.Add(Me._lt2NuclideCorrComboBox)
		Me._lt2CurveGroupBox.Controls.Add(Me.Panel1)
		Me._lt2CurveGroupBox.Controls.Add(Me.Label10)
		Me._lt2CurveGroupBox.Controls.Add(Me.Label12)
		Me._lt2CurveGroupBox.Controls.Add(Me.Label13)
		Me._lt2CurveGroupBox.Controls.Add(Me.Label14)
		Me._lt2CurveGroupBox.Controls.Add(Me._lt2NuclideCorrLabel)
		Me._lt2CurveGroupBox.Location = New System.Drawing.Point(633, 5)
		Me._lt2CurveGroupBox.Name = "_lt2CurveGroupBox"
		Me._lt2CurveGroupBox.Size = New System.Drawing.Size(176, 513)
		Me._lt2CurveGroupBox.TabIndex = 0
		Me._lt2CurveGroupBox.TabStop = False
		Me._lt2CurveGroupBox.Text = "Curves"
		Me._lt2CurveGroupBox.Visible = False
		'
		'_noPositionsLabel
		'
		Me._noPositionsLabel.AutoSize = True
		Me._noPositionsLabel.BackColor = System.Drawing.SystemColors.Control
		Me._noPositionsLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me._noPositionsLabel.Location = New System.Drawing.Point(26, 93)
		Me._noPositionsLabel.Name = "_noPositionsLabel"
		Me._noPositionsLabel.Size = New System.Drawing.Size(95, 13)
		Me._noPositionsLabel.TabIndex = 18
		Me._noPositionsLabel.Text = "No positions found"
		Me._noPositionsLabel.Visible = False
		'
		'_lt2ReferenceListView
		'
		Me._lt2ReferenceListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader13, Me.ColumnHeader14})
		Me._lt2ReferenceListView.FullRowSelect = True
		Me._lt2ReferenceListView.GridLines = True
		Me._lt2ReferenceListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
		Me._lt2ReferenceListView.HideSelection = False
		Me._lt2ReferenceListView.Location = New System.Drawing.Point(17, 267)
		Me._lt2ReferenceListView.MultiSelect = False
		Me._lt2ReferenceListView.Name = "_lt2ReferenceListView"
		Me._lt2ReferenceListView.Size = New System.Drawing.Size(152, 69)
		Me._lt2ReferenceListView.TabIndex = 17
		Me._lt2ReferenceListView.UseCompatibleStateImageBehavior = False
		Me._lt2ReferenceListView.View = System.Windows.Forms.View.Details
		'
		'ColumnHeader13
		'
		Me.ColumnHeader13.Text = "ID"
		'
		'ColumnHeader14
		'
		Me.ColumnHeader14.Text = _LT2_NAME_ATTRIBUTE
		'
		'_lt2ActiveListView
		'
		Me._lt2ActiveListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader11, Me.ColumnHeader12})
		Me._lt2ActiveListView.FullRowSelect = True
		Me._lt2ActiveListView.GridLines = True
		Me._lt2ActiveListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
		Me._lt2ActiveListView.HideSelection = False
		Me._lt2ActiveListView.Location = New System.Drawing.Point(17, 175)
		Me._lt2ActiveListView.Name = "_lt2ActiveListView"
		Me._lt2ActiveListView.Size = New System.Drawing.Size(152, 69)
		Me._lt2ActiveListView.TabIndex = 16
		Me._lt2ActiveListView.UseCompatibleStateImageBehavior = False
		Me._lt2ActiveListView.View = System.Windows.Forms.View.Details
		'
		'ColumnHeader11
		'
		Me.ColumnHeader11.Text = "ID"
		'
		'ColumnHeader12
		'
		Me.ColumnHeader12.Text = _LT2_NAME_ATTRIBUTE
		'
		'_lt2PosPlateControl
		'
		Me._lt2PosPlateControl.ActivePositionId = CType(resources.GetObject("_lt2PosPlateControl.ActivePositionId"), System.Collections.Generic.List(Of Integer))
		Me._lt2PosPlateControl.BackgroundImage = CType(resources.GetObject("_lt2PosPlateControl.BackgroundImage"), System.Drawing.Image)
		Me._lt2PosPlateControl.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
		Me._lt2PosPlateControl.Editable = False
		Me._lt2PosPlateControl.Font = New System.Drawing.Font("Arial Black", 14.0!)
		Me._lt2PosPlateControl.Location = New System.Drawing.Point(16, 43)
		Me._lt2PosPlateControl.MultiplePositions = True
		Me._lt2PosPlateControl.Name = "_lt2PosPlateControl"
		Me._lt2PosPlateControl.ReferencePositionId = CType(resources.GetObject("_lt2PosPlateControl.ReferencePositionId"), System.Collections.Generic.List(Of Integer))
		Me._lt2PosPlateControl.RelativeDetectionDiameter = 0.2
		Me._lt2PosPlateControl.ShowPositionId = True
		Me._lt2PosPlateControl.ShowPositionName = False
		Me._lt2PosPlateControl.Size = New System.Drawing.Size(115, 115)
		Me._lt2PosPlateControl.TabIndex = 15
		Me._lt2PosPlateControl.Text = "LtPlateControl1"
		'
		'Label11
		'
		Me.Label11.AutoSize = True
		Me.Label11.Location = New System.Drawing.Point(93, 422)
		Me.Label11.Name = "Label11"
		Me.Label11.Size = New System.Drawing.Size(59, 13)
		Me.Label11.TabIndex = 14
		Me.Label11.Text = "data points"
		'
		'_lt2NuclideHalfTimeLabel
		'
		Me._lt2NuclideHalfTimeLabel.AutoSize = True
		Me._lt2NuclideHalfTimeLabel.Location = New System.Drawing.Point(17, 494)
		Me._lt2NuclideHalfTimeLabel.Name = "_lt2NuclideHalfTimeLabel"
		Me._lt2NuclideHalfTimeLabel.Size = New System.Drawing.Size(70, 13)
		Me._lt2NuclideHalfTimeLabel.TabIndex = 12
		Me._lt2NuclideHalfTimeLabel.Text = "5437 minutes"
		Me._lt2NuclideHalfTimeLabel.Visible = False
		'
		'_lt2FluoCorrectonCheckBox
		'
		Me._lt2FluoCorrectonCheckBox.AutoSize = True
		Me._lt2FluoCorrectonCheckBox.Location = New System.Drawing.Point(73, 438)
		Me._lt2FluoCorrectonCheckBox.Name = "_lt2FluoCorrectonCheckBox"
		Me._lt2FluoCorrectonCheckBox.Size = New System.Drawing.Size(96, 17)
		Me._lt2FluoCorrectonCheckBox.TabIndex = 13
		Me._lt2FluoCorrectonCheckBox.Text = "Fluo correction"
		Me._lt2FluoCorrectonCheckBox.UseVisualStyleBackColor = True
		'
		'_lt2AveragingComboBox
		'
		Me._lt2AveragingComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me._lt2AveragingComboBox.Location = New System.Drawing.Point(17, 419)
		Me._lt2AveragingComboBox.Name = "_lt2AveragingComboBox"
		Me._lt2AveragingComboBox.Size = New System.Drawing.Size(70, 21)
		Me._lt2AveragingComboBox.TabIndex = 9
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(17, 403)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(152, 23)
		Me.Label2.TabIndex = 8
		Me.Label2.Text = "Show mean value of"
		'
		'_lt2AddButton
		'
		Me._lt2AddButton.Location = New System.Drawing.Point(93, 345)
		Me._lt2AddButton.Name = "_lt2AddButton"
		Me._lt2AddButton.Size = New System.Drawing.Size(75, 23)
		Me._lt2AddButton.TabIndex = 5
		Me._lt2AddButton.Text = "Add"
		Me._lt2AddButton.UseVisualStyleBackColor = True
		'
		'_lt2NuclideCorrComboBox
		'
		Me._lt2NuclideCorrComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me._lt2NuclideCorrComboBox.Location = New System.Drawing.Point(16, 466)
		Me._lt2NuclideCorrComboBox.Name = "_lt2NuclideCorrComboBox"
		Me._lt2NuclideCorrComboBox.Size = New System.Drawing.Size(152, 21)
		Me._lt2NuclideCorrComboBox.TabIndex = 11
		'
		'Panel1
		'
		Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDark
		Me.Panel1.Location = New System.Drawing.Point(10, 374)
		Me.Panel1.Name = "Panel1"
		Me.Panel1.Size = New System.Drawing.Size(160, 4)
		Me.Panel1.TabIndex = 6
		'
		'Label10
		'
		Me.Label10.Location = New System.Drawing.Point(8, 381)
		Me.Label10.Name = "Label10"
		Me.Label10.Size = New System.Drawing.Size(128, 23)
		Me.Label10.TabIndex = 7
		Me.Label10.Text = "2. Display properties"
		'
		'Label12
		'
		Me.Label12.Location = New System.Drawing.Point(16, 253)
		Me.Label12.Name = "Label12"
		Me.Label12.Size = New System.Drawing.Size(152, 23)
		Me.Label12.TabIndex = 3
		Me.Label12.Text = "Reference curve:"
		'
		'Label13
		'
		Me.Label13.Location = New System.Drawing.Point(16, 161)
		Me.Label13.Name = "Label13"
		Me.Label13.Size = New System.Drawing.Size(144, 23)
		Me.Label13.TabIndex = 1
		Me.Label13.Text = "Active curve:"
		'
		'Label14
		'
		Me.Label14.Location = New System.Drawing.Point(8, 24)
		Me.Label14.Name = "Label14"
		Me.Label14.Size = New System.Drawing.Size(128, 24)
		Me.Label14.TabIndex = 0
		Me.Label14.Text = "1. Add curves:"
		'
		'_lt2NuclideCorrLabel
		'
		Me._lt2NuclideCorrLabel.Location = New System.Drawing.Point(16, 450)
		Me._lt2NuclideCorrLabel.Name = "_lt2NuclideCorrLabel"
		Me._lt2NuclideCorrLabel.Size = New System.Drawing.Size(152, 23)
		Me._lt2NuclideCorrLabel.TabIndex = 10
		Me._lt2NuclideCorrLabel.Text = "Nuclide decay correction:"
		'
		'ColumnHeader6
		'
		Me.ColumnHeader6.Text = "Included"
		'
		'ColumnHeader7
		'
		Me.ColumnHeader7.Text = _CURVE_NAME
		Me.ColumnHeader7.Width = 78
		'
		'ColumnHeader8
		'
		Me.ColumnHeader8.Text = _CURVE_LIGAND
		'
		'ColumnHeader9
		'
		Me.ColumnHeader9.Text = "Ligand conc. (M)"
		Me.ColumnHeader9.Width = 93
		'
		'ColumnHeader10
		'
		Me.ColumnHeader10.Text = _CURVE_TARGET
		'
		'_tempCurveButton
		'
		Me._tempCurveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me._tempCurveButton.Location = New System.Drawing.Point(448, 528)
		Me._tempCurveButton.Name = "_tempCurveButton"
		Me._tempCurveButton.Size = New System.Drawing.Size(80, 24)
		Me._tempCurveButton.TabIndex = 5
		Me._tempCurveButton.Text = "Add &temp"
		'
		'GroupBox1
		'
		Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.GroupBox1.Controls.Add(Me._descriptionTextBox)
		Me.GroupBox1.Controls.Add(Me._nameTextbox)
		Me.GroupBox1.Controls.Add(Me._runPropertyGrid)
		Me.GroupBox1.Controls.Add(Me.Label8)
		Me.GroupBox1.Controls.Add(Me._axisPropertiesGroupbox)
		Me.GroupBox1.Controls.Add(Me.Label1)
		Me.GroupBox1.Controls.Add(Me.Label6)
		Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(232, 513)
		Me.GroupBox1.TabIndex = 0
		Me.GroupBox1.TabStop = False
		Me.GroupBox1.Text = "Properties"
		'
		'_descriptionTextBox
		'
		Me._descriptionTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._descriptionTextBox.Location = New System.Drawing.Point(8, 329)
		Me._descriptionTextBox.Multiline = True
		Me._descriptionTextBox.Name = "_descriptionTextBox"
		Me._descriptionTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me._descriptionTextBox.Size = New System.Drawing.Size(216, 112)
		Me._descriptionTextBox.TabIndex = 5
		'
		'_nameTextbox
		'
		Me._nameTextbox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._nameTextbox.Location = New System.Drawing.Point(56, 16)
		Me._nameTextbox.Name = "_nameTextbox"
		Me._nameTextbox.Size = New System.Drawing.Size(168, 20)
		Me._nameTextbox.TabIndex = 1
		'
		'_runPropertyGrid
		'
		Me._runPropertyGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._runPropertyGrid.HelpVisible = False
		Me._runPropertyGrid.LineColor = System.Drawing.SystemColors.ScrollBar
		Me._runPropertyGrid.Location = New System.Drawing.Point(8, 64)
		Me._runPropertyGrid.Name = "_runPropertyGrid"
		Me._runPropertyGrid.Size = New System.Drawing.Size(216, 241)
		Me._runPropertyGrid.TabIndex = 3
		Me._runPropertyGrid.ToolbarVisible = False
		'
		'Label8
		'
		Me.Label8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Label8.Location = New System.Drawing.Point(8, 313)
		Me.Label8.Name = "Label8"
		Me.Label8.Size = New System.Drawing.Size(84, 23)
		Me.Label8.TabIndex = 4
		Me.Label8.Text = "Description:"
		'
		'_axisPropertiesGroupbox
		'
		Me._axisPropertiesGroupbox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._axisPropertiesGroupbox.Controls.Add(Me._yAxisUnitTextBox)
		Me._axisPropertiesGroupbox.Controls.Add(Me._xAxisUnitComboBox)
		Me._axisPropertiesGroupbox.Controls.Add(Me.Label5)
		Me._axisPropertiesGroupbox.Controls.Add(Me.Label4)
		Me._axisPropertiesGroupbox.Location = New System.Drawing.Point(8, 441)
		Me._axisPropertiesGroupbox.Name = "_axisPropertiesGroupbox"
		Me._axisPropertiesGroupbox.Size = New System.Drawing.Size(216, 64)
		Me._axisPropertiesGroupbox.TabIndex = 6
		Me._axisPropertiesGroupbox.TabStop = False
		Me._axisPropertiesGroupbox.Text = "Axis properties"
		'
		'_yAxisUnitTextBox
		'
		Me._yAxisUnitTextBox.Location = New System.Drawing.Point(104, 32)
		Me._yAxisUnitTextBox.Name = "_yAxisUnitTextBox"
		Me._yAxisUnitTextBox.Size = New System.Drawing.Size(104, 20)
		Me._yAxisUnitTextBox.TabIndex = 3
		Me._yAxisUnitTextBox.Text = "CPS"
		'
		'_xAxisUnitComboBox
		'
		Me._xAxisUnitComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me._xAxisUnitComboBox.Location = New System.Drawing.Point(8, 32)
		Me._xAxisUnitComboBox.Name = "_xAxisUnitComboBox"
		Me._xAxisUnitComboBox.Size = New System.Drawing.Size(88, 21)
		Me._xAxisUnitComboBox.TabIndex = 1
		'
		'Label5
		'
		Me.Label5.Location = New System.Drawing.Point(104, 16)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(100, 23)
		Me.Label5.TabIndex = 2
		Me.Label5.Text = "Y Axis"
		'
		'Label4
		'
		Me.Label4.Location = New System.Drawing.Point(8, 16)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(80, 23)
		Me.Label4.TabIndex = 0
		Me.Label4.Text = "X Axis"
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(8, 16)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(40, 16)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Name:"
		'
		'Label6
		'
		Me.Label6.Location = New System.Drawing.Point(8, 48)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(100, 23)
		Me.Label6.TabIndex = 2
		Me.Label6.Text = "Properties:"
		'
		'ColumnHeader1
		'
		Me.ColumnHeader1.Text = "Included"
		'
		'ColumnHeader2
		'
		Me.ColumnHeader2.Text = _CURVE_NAME
		'
		'ColumnHeader3
		'
		Me.ColumnHeader3.Text = _CURVE_LIGAND
		'
		'ColumnHeader4
		'
		Me.ColumnHeader4.Text = "Ligan conc."
		'
		'ColumnHeader5
		'
		Me.ColumnHeader5.Text = _CURVE_TARGET
		'
		'_continousCheckBox
		'
		Me._continousCheckBox.Location = New System.Drawing.Point(16, 264)
		Me._continousCheckBox.Name = "_continousCheckBox"
		Me._continousCheckBox.Size = New System.Drawing.Size(88, 24)
		Me._continousCheckBox.TabIndex = 7
		Me._continousCheckBox.Text = "Continuous"
		'
		'_blockGapCheckBox
		'
		Me._blockGapCheckBox.Location = New System.Drawing.Point(16, 240)
		Me._blockGapCheckBox.Name = "_blockGapCheckBox"
		Me._blockGapCheckBox.Size = New System.Drawing.Size(80, 24)
		Me._blockGapCheckBox.TabIndex = 6
		Me._blockGapCheckBox.Text = "Block gaps"
		'
		'_reloadLabel
		'
		Me._reloadLabel.Location = New System.Drawing.Point(8, 24)
		Me._reloadLabel.Name = "_reloadLabel"
		Me._reloadLabel.Size = New System.Drawing.Size(128, 24)
		Me._reloadLabel.TabIndex = 0
		Me._reloadLabel.Text = "1. Reload data with:"
		'
		'_curveGroupBox
		'
		Me._curveGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me._curveGroupBox.Controls.Add(Me._xZeroCheckBox)
		Me._curveGroupBox.Controls.Add(Me._yZeroCheckBox)
		Me._curveGroupBox.Controls.Add(Me._splitLabel3)
		Me._curveGroupBox.Controls.Add(Me._halflifeComboBox)
		Me._curveGroupBox.Controls.Add(Me._selectCurveDataCheckBox)
		Me._curveGroupBox.Controls.Add(Me._activeListBox)
		Me._curveGroupBox.Controls.Add(Me._referenceComboBox)
		Me._curveGroupBox.Controls.Add(Me._separator1Panel)
		Me._curveGroupBox.Controls.Add(Me._showCurveEventsCheckBox)
		Me._curveGroupBox.Controls.Add(Me._separator2Panel)
		Me._curveGroupBox.Controls.Add(Me._splitLabel)
		Me._curveGroupBox.Controls.Add(Me._alignLabel)
		Me._curveGroupBox.Controls.Add(Me._blockGapCheckBox)
		Me._curveGroupBox.Controls.Add(Me._continousCheckBox)
		Me._curveGroupBox.Controls.Add(Me._cutCurveButton)
		Me._curveGroupBox.Controls.Add(Me.Label3)
		Me._curveGroupBox.Controls.Add(Me.Label7)
		Me._curveGroupBox.Controls.Add(Me._reloadLabel)
		Me._curveGroupBox.Controls.Add(Me.Label9)
		Me._curveGroupBox.Location = New System.Drawing.Point(248, 8)
		Me._curveGroupBox.Name = "_curveGroupBox"
		Me._curveGroupBox.Size = New System.Drawing.Size(176, 513)
		Me._curveGroupBox.TabIndex = 1
		Me._curveGroupBox.TabStop = False
		Me._curveGroupBox.Text = "Curves"
		'
		'_xZeroCheckBox
		'
		Me._xZeroCheckBox.Location = New System.Drawing.Point(16, 456)
		Me._xZeroCheckBox.Name = "_xZeroCheckBox"
		Me._xZeroCheckBox.Size = New System.Drawing.Size(104, 24)
		Me._xZeroCheckBox.TabIndex = 18
		Me._xZeroCheckBox.Text = "X at zero"
		'
		'_yZeroCheckBox
		'
		Me._yZeroCheckBox.Location = New System.Drawing.Point(16, 480)
		Me._yZeroCheckBox.Name = "_yZeroCheckBox"
		Me._yZeroCheckBox.Size = New System.Drawing.Size(104, 24)
		Me._yZeroCheckBox.TabIndex = 19
		Me._yZeroCheckBox.Text = "Y at zero"
		'
		'_splitLabel3
		'
		Me._splitLabel3.Location = New System.Drawing.Point(16, 336)
		Me._splitLabel3.Name = "_splitLabel3"
		Me._splitLabel3.Size = New System.Drawing.Size(152, 32)
		Me._splitLabel3.TabIndex = 12
		Me._splitLabel3.Text = "Use to simplify affinity estimation."
		'
		'_halflifeComboBox
		'
		Me._halflifeComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me._halflifeComboBox.Enabled = False
		Me._halflifeComboBox.Location = New System.Drawing.Point(16, 216)
		Me._halflifeComboBox.Name = "_halflifeComboBox"
		Me._halflifeComboBox.Size = New System.Drawing.Size(152, 21)
		Me._halflifeComboBox.TabIndex = 21
		'
		'_selectCurveDataCheckBox
		'
		Me._selectCurveDataCheckBox.Location = New System.Drawing.Point(16, 40)
		Me._selectCurveDataCheckBox.Name = "_selectCurveDataCheckBox"
		Me._selectCurveDataCheckBox.Size = New System.Drawing.Size(128, 24)
		Me._selectCurveDataCheckBox.TabIndex = 20
		Me._selectCurveDataCheckBox.Text = "Select curve data"
		'
		'_activeListBox
		'
		Me._activeListBox.Enabled = False
		Me._activeListBox.Location = New System.Drawing.Point(16, 80)
		Me._activeListBox.Name = "_activeListBox"
		Me._activeListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
		Me._activeListBox.Size = New System.Drawing.Size(152, 69)
		Me._activeListBox.TabIndex = 2
		'
		'_referenceComboBox
		'
		Me._referenceComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me._referenceComboBox.Enabled = False
		Me._referenceComboBox.Location = New System.Drawing.Point(16, 168)
		Me._referenceComboBox.Name = "_referenceComboBox"
		Me._referenceComboBox.Size = New System.Drawing.Size(152, 21)
		Me._referenceComboBox.TabIndex = 4
		'
		'_separator1Panel
		'
		Me._separator1Panel.BackColor = System.Drawing.SystemColors.ControlDark
		Me._separator1Panel.Location = New System.Drawing.Point(8, 296)
		Me._separator1Panel.Name = "_separator1Panel"
		Me._separator1Panel.Size = New System.Drawing.Size(160, 4)
		Me._separator1Panel.TabIndex = 9
		'
		'_showCurveEventsCheckBox
		'
		Me._showCurveEventsCheckBox.Location = New System.Drawing.Point(16, 368)
		Me._showCurveEventsCheckBox.Name = "_showCurveEventsCheckBox"
		Me._showCurveEventsCheckBox.Size = New System.Drawing.Size(128, 24)
		Me._showCurveEventsCheckBox.TabIndex = 13
		Me._showCurveEventsCheckBox.Text = "Show restart points"
		'
		'_separator2Panel
		'
		Me._separator2Panel.BackColor = System.Drawing.SystemColors.ControlDark
		Me._separator2Panel.Location = New System.Drawing.Point(8, 424)
		Me._separator2Panel.Name = "_separator2Panel"
		Me._separator2Panel.Size = New System.Drawing.Size(160, 4)
		Me._separator2Panel.TabIndex = 15
		'
		'_splitLabel
		'
		Me._splitLabel.Location = New System.Drawing.Point(8, 312)
		Me._splitLabel.Name = "_splitLabel"
		Me._splitLabel.Size = New System.Drawing.Size(128, 23)
		Me._splitLabel.TabIndex = 10
		Me._splitLabel.Text = "2. Split at restart"
		'
		'_alignLabel
		'
		Me._alignLabel.Location = New System.Drawing.Point(8, 440)
		Me._alignLabel.Name = "_alignLabel"
		Me._alignLabel.Size = New System.Drawing.Size(136, 23)
		Me._alignLabel.TabIndex = 16
		Me._alignLabel.Text = "3. Curve start alignment"
		'
		'_cutCurveButton
		'
		Me._cutCurveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._cutCurveButton.Location = New System.Drawing.Point(88, 392)
		Me._cutCurveButton.Name = "_cutCurveButton"
		Me._cutCurveButton.Size = New System.Drawing.Size(75, 23)
		Me._cutCurveButton.TabIndex = 14
		Me._cutCurveButton.Text = "C&ut curves"
		'
		'Label3
		'
		Me.Label3.Location = New System.Drawing.Point(16, 152)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(152, 23)
		Me.Label3.TabIndex = 3
		Me.Label3.Text = "Reference position:"
		'
		'Label7
		'
		Me.Label7.Location = New System.Drawing.Point(16, 64)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(144, 23)
		Me.Label7.TabIndex = 1
		Me.Label7.Text = "Active positions:"
		'
		'Label9
		'
		Me.Label9.Location = New System.Drawing.Point(16, 200)
		Me.Label9.Name = "Label9"
		Me.Label9.Size = New System.Drawing.Size(152, 23)
		Me.Label9.TabIndex = 22
		Me.Label9.Text = "Nuclide decay correction:"
		'
		'_helpButton
		'
		Me._helpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me._helpButton.Location = New System.Drawing.Point(8, 528)
		Me._helpButton.Name = "_helpButton"
		Me._helpButton.Size = New System.Drawing.Size(75, 24)
		Me._helpButton.TabIndex = 4
		Me._helpButton.Text = "&Help"
		'
		'OpenLTDataForm
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(1008, 565)
		Me.Controls.Add(Me._lt2CurveGroupBox)
		Me.Controls.Add(Me._helpButton)
		Me.Controls.Add(Me._curveGroupBox)
		Me.Controls.Add(Me._chartGroupBox)
		Me.Controls.Add(Me.GroupBox1)
		Me.Controls.Add(Me._cancelButton)
		Me.Controls.Add(Me._okButton)
		Me.Controls.Add(Me._tempCurveButton)
		Me.MinimizeBox = False
		Me.MinimumSize = New System.Drawing.Size(1024, 600)
		Me.Name = "OpenLTDataForm"
		Me.ShowIcon = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "OpenLTDataForm"
		Me._chartGroupBox.ResumeLayout(False)
		Me._chartPanel.ResumeLayout(False)
		Me._listviewPanel.ResumeLayout(False)
		Me._listviewPanel.PerformLayout()
		Me._lt2CurveGroupBox.ResumeLayout(False)
		Me._lt2CurveGroupBox.PerformLayout()
		Me.GroupBox1.ResumeLayout(False)
		Me.GroupBox1.PerformLayout()
		Me._axisPropertiesGroupbox.ResumeLayout(False)
		Me._axisPropertiesGroupbox.PerformLayout()
		Me._curveGroupBox.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub
End Class
