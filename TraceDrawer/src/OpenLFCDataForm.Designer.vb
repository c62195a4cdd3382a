Partial Class OpenLFCDataForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me._okButton = New System.Windows.Forms.Button()
        Me._cancelButton = New System.Windows.Forms.Button()
        Me._curvesChecklistContextMenu = New System.Windows.Forms.ContextMenu()
        Me._checkAllMenuItem = New System.Windows.Forms.MenuItem()
        Me._uncheckAllMenuItem = New System.Windows.Forms.MenuItem()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me._checkSelectedMenuItem = New System.Windows.Forms.MenuItem()
        Me._uncheckSelectedMenuItem = New System.Windows.Forms.MenuItem()
        Me.MenuItem2 = New System.Windows.Forms.MenuItem()
        Me._invertCheckStateMenuItem = New System.Windows.Forms.MenuItem()
        Me._fillSeparatorMenuItem = New System.Windows.Forms.MenuItem()
        Me._fillColumnMenuItem = New System.Windows.Forms.MenuItem()
        Me._chartGroupBox = New System.Windows.Forms.GroupBox()
        Me._chartPanel = New System.Windows.Forms.Panel()
        Me._showPointsCheckBox = New System.Windows.Forms.CheckBox()
        Me._chart = New ZedGraph.ZedGraphControl()
        Me.Splitter1 = New GartelorSplitter()
        Me._listviewPanel = New System.Windows.Forms.Panel()
        Me._listViewEditTextbox = New TextBoxEx()
        Me._curvesListViewEx = New ListViewEx()
        Me._reloadButton = New System.Windows.Forms.Button()
        Me._cutButton = New System.Windows.Forms.Button()
        Me._correctButton = New System.Windows.Forms.Button()
        Me._timeTextBox = New System.Windows.Forms.TextBox()
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader9 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader10 = New System.Windows.Forms.ColumnHeader()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me._descriptionTextBox = New TextBoxEx()
        Me._nameTextbox = New TextBoxEx()
        Me._runPropertyGrid = New System.Windows.Forms.PropertyGrid()
        Me.Label8 = New System.Windows.Forms.Label()
        Me._axisPropertiesGroupbox = New System.Windows.Forms.GroupBox()
        Me._yAxisUnitTextBox = New TextBoxEx()
        Me._xAxisUnitComboBox = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader()
        Me._helpButton = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me._correctionByTargetCheckBox = New System.Windows.Forms.CheckBox()
        Me._runByTargetCheckBox = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me._separator1Panel = New System.Windows.Forms.Panel()
        Me._splitLabel = New System.Windows.Forms.Label()
        Me._chartGroupBox.SuspendLayout()
        Me._chartPanel.SuspendLayout()
        Me._listviewPanel.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me._axisPropertiesGroupbox.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(928, 535)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 5
        Me._okButton.Text = "&OK"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(847, 535)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 4
        Me._cancelButton.Text = "&Cancel"
        '
        '_curvesChecklistContextMenu
        '
        Me._curvesChecklistContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._checkAllMenuItem, Me._uncheckAllMenuItem, Me.MenuItem1, Me._checkSelectedMenuItem, Me._uncheckSelectedMenuItem, Me.MenuItem2, Me._invertCheckStateMenuItem, Me._fillSeparatorMenuItem, Me._fillColumnMenuItem})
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
        '_chartGroupBox
        '
        Me._chartGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._chartGroupBox.Controls.Add(Me._chartPanel)
        Me._chartGroupBox.Controls.Add(Me.Splitter1)
        Me._chartGroupBox.Controls.Add(Me._listviewPanel)
        Me._chartGroupBox.Location = New System.Drawing.Point(391, 8)
        Me._chartGroupBox.Name = "_chartGroupBox"
        Me._chartGroupBox.Size = New System.Drawing.Size(609, 519)
        Me._chartGroupBox.TabIndex = 2
        Me._chartGroupBox.TabStop = False
        Me._chartGroupBox.Text = "Curves"
        '
        '_chartPanel
        '
        Me._chartPanel.Controls.Add(Me._showPointsCheckBox)
        Me._chartPanel.Controls.Add(Me._chart)
        Me._chartPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me._chartPanel.Location = New System.Drawing.Point(3, 16)
        Me._chartPanel.Name = "_chartPanel"
        Me._chartPanel.Size = New System.Drawing.Size(603, 351)
        Me._chartPanel.TabIndex = 5
        '
        '_showPointsCheckBox
        '
        Me._showPointsCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._showPointsCheckBox.AutoSize = True
        Me._showPointsCheckBox.BackColor = System.Drawing.Color.White
        Me._showPointsCheckBox.Location = New System.Drawing.Point(481, 328)
        Me._showPointsCheckBox.Name = "_showPointsCheckBox"
        Me._showPointsCheckBox.Size = New System.Drawing.Size(119, 17)
        Me._showPointsCheckBox.TabIndex = 6
        Me._showPointsCheckBox.Text = "Show point markers"
        Me.ToolTip1.SetToolTip(Me._showPointsCheckBox, "Show the data point markers")
        Me._showPointsCheckBox.UseVisualStyleBackColor = False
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
        Me._chart.Size = New System.Drawing.Size(603, 351)
        Me._chart.TabIndex = 0
        Me._chart.TabStop = False
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter1.Location = New System.Drawing.Point(3, 367)
        Me.Splitter1.MinExtra = 50
        Me.Splitter1.MinSize = 42
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(603, 5)
        Me.Splitter1.TabIndex = 0
        Me.Splitter1.TabStop = False
        '
        '_listviewPanel
        '
        Me._listviewPanel.Controls.Add(Me._listViewEditTextbox)
        Me._listviewPanel.Controls.Add(Me._curvesListViewEx)
        Me._listviewPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._listviewPanel.Location = New System.Drawing.Point(3, 372)
        Me._listviewPanel.Name = "_listviewPanel"
        Me._listviewPanel.Size = New System.Drawing.Size(603, 144)
        Me._listviewPanel.TabIndex = 3
        '
        '_listViewEditTextbox
        '
        Me._listViewEditTextbox.ContextMenu = Me._curvesChecklistContextMenu
        Me._listViewEditTextbox.Location = New System.Drawing.Point(102, 27)
        Me._listViewEditTextbox.Name = "_listViewEditTextbox"
        Me._listViewEditTextbox.Size = New System.Drawing.Size(120, 20)
        Me._listViewEditTextbox.TabIndex = 1
        Me._listViewEditTextbox.TabStop = False
        Me._listViewEditTextbox.Visible = False
        '
        '_curvesListViewEx
        '
        Me._curvesListViewEx.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._curvesListViewEx.CheckBoxes = True
        Me._curvesListViewEx.ContextMenu = Me._curvesChecklistContextMenu
        Me._curvesListViewEx.DoubleClickActivation = False
        Me._curvesListViewEx.Editable = True
        Me._curvesListViewEx.FullRowSelect = True
        Me._curvesListViewEx.GridLines = True
        Me._curvesListViewEx.HideSelection = False
        Me._curvesListViewEx.Location = New System.Drawing.Point(0, 0)
        Me._curvesListViewEx.Name = "_curvesListViewEx"
        Me._curvesListViewEx.ShowCopyToClipboardMenu = True
        Me._curvesListViewEx.Size = New System.Drawing.Size(603, 144)
        Me._curvesListViewEx.TabIndex = 0
        Me._curvesListViewEx.UseCompatibleStateImageBehavior = False
        Me._curvesListViewEx.View = System.Windows.Forms.View.Details
        '
        '_reloadButton
        '
        Me._reloadButton.Location = New System.Drawing.Point(17, 39)
        Me._reloadButton.Name = "_reloadButton"
        Me._reloadButton.Size = New System.Drawing.Size(93, 23)
        Me._reloadButton.TabIndex = 7
        Me._reloadButton.Text = "Reload"
        Me.ToolTip1.SetToolTip(Me._reloadButton, "Reload the current data. All changes will be discarded")
        Me._reloadButton.UseVisualStyleBackColor = True
        '
        '_cutButton
        '
        Me._cutButton.Location = New System.Drawing.Point(16, 190)
        Me._cutButton.Name = "_cutButton"
        Me._cutButton.Size = New System.Drawing.Size(94, 23)
        Me._cutButton.TabIndex = 5
        Me._cutButton.Text = "Remove data"
        Me.ToolTip1.SetToolTip(Me._cutButton, "Remove all points prior to marker time point")
        Me._cutButton.UseVisualStyleBackColor = True
        '
        '_correctButton
        '
        Me._correctButton.Location = New System.Drawing.Point(16, 242)
        Me._correctButton.Name = "_correctButton"
        Me._correctButton.Size = New System.Drawing.Size(94, 23)
        Me._correctButton.TabIndex = 4
        Me._correctButton.Text = "Cell correction"
        Me.ToolTip1.SetToolTip(Me._correctButton, "Apply cell correction at the marker time point. The selected curves will be scale" & _
                "d to the median curve value at the marker.")
        Me._correctButton.UseVisualStyleBackColor = True
        '
        '_timeTextBox
        '
        Me._timeTextBox.Location = New System.Drawing.Point(17, 124)
        Me._timeTextBox.Name = "_timeTextBox"
        Me._timeTextBox.Size = New System.Drawing.Size(93, 20)
        Me._timeTextBox.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me._timeTextBox, "The position of the marker in x axis units")
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "Included"
        '
        'ColumnHeader7
        '
        Me.ColumnHeader7.Text = "Curve name"
        Me.ColumnHeader7.Width = 78
        '
        'ColumnHeader8
        '
        Me.ColumnHeader8.Text = "Ligand"
        '
        'ColumnHeader9
        '
        Me.ColumnHeader9.Text = "Ligand conc. (M)"
        Me.ColumnHeader9.Width = 93
        '
        'ColumnHeader10
        '
        Me.ColumnHeader10.Text = "Target"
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
        Me.GroupBox1.Size = New System.Drawing.Size(232, 519)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Properties"
        '
        '_descriptionTextBox
        '
        Me._descriptionTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._descriptionTextBox.Location = New System.Drawing.Point(8, 335)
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
        Me._runPropertyGrid.Size = New System.Drawing.Size(216, 247)
        Me._runPropertyGrid.TabIndex = 3
        Me._runPropertyGrid.ToolbarVisible = False
        '
        'Label8
        '
        Me.Label8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label8.Location = New System.Drawing.Point(8, 319)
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
        Me._axisPropertiesGroupbox.Location = New System.Drawing.Point(8, 447)
        Me._axisPropertiesGroupbox.Name = "_axisPropertiesGroupbox"
        Me._axisPropertiesGroupbox.Size = New System.Drawing.Size(216, 64)
        Me._axisPropertiesGroupbox.TabIndex = 6
        Me._axisPropertiesGroupbox.TabStop = False
        Me._axisPropertiesGroupbox.Text = "Axis properties"
        '
        '_yAxisUnitTextBox
        '
        Me._yAxisUnitTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._yAxisUnitTextBox.Location = New System.Drawing.Point(104, 32)
        Me._yAxisUnitTextBox.Name = "_yAxisUnitTextBox"
        Me._yAxisUnitTextBox.Size = New System.Drawing.Size(104, 20)
        Me._yAxisUnitTextBox.TabIndex = 3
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
        Me.ColumnHeader2.Text = "Curve name"
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Ligand"
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Ligan conc."
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Target"
        '
        '_helpButton
        '
        Me._helpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._helpButton.Location = New System.Drawing.Point(8, 535)
        Me._helpButton.Name = "_helpButton"
        Me._helpButton.Size = New System.Drawing.Size(75, 23)
        Me._helpButton.TabIndex = 3
        Me._helpButton.Text = "&Help"
        '
        '_correctionByTargetCheckBox
        '
        Me._correctionByTargetCheckBox.AutoSize = True
        Me._correctionByTargetCheckBox.Checked = True
        Me._correctionByTargetCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._correctionByTargetCheckBox.Location = New System.Drawing.Point(17, 271)
        Me._correctionByTargetCheckBox.Name = "_correctionByTargetCheckBox"
        Me._correctionByTargetCheckBox.Size = New System.Drawing.Size(104, 17)
        Me._correctionByTargetCheckBox.TabIndex = 15
        Me._correctionByTargetCheckBox.Text = "Correct by target"
        Me.ToolTip1.SetToolTip(Me._correctionByTargetCheckBox, "Automatically correct all curves grouped by target name. Ignores curve selection." & _
                "")
        Me._correctionByTargetCheckBox.UseVisualStyleBackColor = True
        '
        '_runByTargetCheckBox
        '
        Me._runByTargetCheckBox.AutoSize = True
        Me._runByTargetCheckBox.Checked = True
        Me._runByTargetCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._runByTargetCheckBox.Location = New System.Drawing.Point(17, 332)
        Me._runByTargetCheckBox.Name = "_runByTargetCheckBox"
        Me._runByTargetCheckBox.Size = New System.Drawing.Size(112, 17)
        Me._runByTargetCheckBox.TabIndex = 18
        Me._runByTargetCheckBox.Text = "One run per target"
        Me.ToolTip1.SetToolTip(Me._runByTargetCheckBox, "Create one run per target name when imported in TraceDrawer")
        Me._runByTargetCheckBox.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me._timeTextBox)
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.Label9)
        Me.GroupBox2.Controls.Add(Me._runByTargetCheckBox)
        Me.GroupBox2.Controls.Add(Me.Panel1)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me._correctionByTargetCheckBox)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me._separator1Panel)
        Me.GroupBox2.Controls.Add(Me._splitLabel)
        Me.GroupBox2.Controls.Add(Me._cutButton)
        Me.GroupBox2.Controls.Add(Me._reloadButton)
        Me.GroupBox2.Controls.Add(Me._correctButton)
        Me.GroupBox2.Location = New System.Drawing.Point(246, 12)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(139, 515)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Data"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(14, 108)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(65, 13)
        Me.Label10.TabIndex = 20
        Me.Label10.Text = "Marker time:"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(6, 13)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(128, 23)
        Me.Label9.TabIndex = 19
        Me.Label9.Text = "1. Reload current data"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Panel1.Location = New System.Drawing.Point(6, 305)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(122, 4)
        Me.Panel1.TabIndex = 16
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(4, 312)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(128, 23)
        Me.Label7.TabIndex = 17
        Me.Label7.Text = "3. Import layout"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(14, 155)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(100, 32)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Delete data points before the marker:"
        '
        '_separator1Panel
        '
        Me._separator1Panel.BackColor = System.Drawing.SystemColors.ControlDark
        Me._separator1Panel.Location = New System.Drawing.Point(6, 78)
        Me._separator1Panel.Name = "_separator1Panel"
        Me._separator1Panel.Size = New System.Drawing.Size(122, 4)
        Me._separator1Panel.TabIndex = 11
        '
        '_splitLabel
        '
        Me._splitLabel.Location = New System.Drawing.Point(4, 85)
        Me._splitLabel.Name = "_splitLabel"
        Me._splitLabel.Size = New System.Drawing.Size(128, 23)
        Me._splitLabel.TabIndex = 12
        Me._splitLabel.Text = "2. Corrections"
        '
        'OpenLFCDataForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1008, 565)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me._helpButton)
        Me.Controls.Add(Me._chartGroupBox)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1024, 600)
        Me.Name = "OpenLFCDataForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "OpenLFCDataForm"
        Me._chartGroupBox.ResumeLayout(False)
        Me._chartPanel.ResumeLayout(False)
        Me._chartPanel.PerformLayout()
        Me._listviewPanel.ResumeLayout(False)
        Me._listviewPanel.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me._axisPropertiesGroupbox.ResumeLayout(False)
        Me._axisPropertiesGroupbox.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

#End Region

#Region " Form Designer members "

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents _helpButton As System.Windows.Forms.Button
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _curvesChecklistContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents _uncheckAllMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _checkAllMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _chart As ZedGraph.ZedGraphControl
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _nameTextbox As TextBoxEx
    Friend WithEvents _axisPropertiesGroupbox As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents _yAxisUnitTextBox As TextBoxEx
    Friend WithEvents _descriptionTextBox As TextBoxEx
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents _runPropertyGrid As System.Windows.Forms.PropertyGrid
    Friend WithEvents _xAxisUnitComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader7 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader9 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader10 As System.Windows.Forms.ColumnHeader
    Friend WithEvents _listViewEditTextbox As TextBoxEx
    Friend WithEvents _fillColumnMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _fillSeparatorMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _listviewPanel As System.Windows.Forms.Panel
    Friend WithEvents Splitter1 As GartelorSplitter
    Friend WithEvents _chartPanel As System.Windows.Forms.Panel
    Friend WithEvents _curvesListViewEx As ListViewEx
    Friend WithEvents _invertCheckStateMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _checkSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _uncheckSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents _chartGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _timeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _correctButton As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents _showPointsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _cutButton As System.Windows.Forms.Button
    Friend WithEvents _reloadButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _separator1Panel As System.Windows.Forms.Panel
    Friend WithEvents _splitLabel As System.Windows.Forms.Label
    Friend WithEvents _correctionByTargetCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents _runByTargetCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
#End Region

End Class
