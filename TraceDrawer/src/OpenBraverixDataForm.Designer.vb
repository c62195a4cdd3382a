Partial Class OpenBraverixDataForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _curvesChecklistContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents _uncheckAllMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _checkAllMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents _chart As ZedGraph.ZedGraphControl
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _nameTextbox As TextBoxEx
    Friend WithEvents _descriptionTextBox As TextBoxEx
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents _runPropertyGrid As System.Windows.Forms.PropertyGrid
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
    Friend WithEvents _selectionGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _reduceFrequencyCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _reloadButton As System.Windows.Forms.Button
    Friend WithEvents _afterRegenCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _injectionPanel As FlowLayoutPanel
    Friend WithEvents _selectAllButton As System.Windows.Forms.Button
    Friend WithEvents _unselectAllButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents _xZeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _yZeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents _channel1CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _channel2CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _ch1_ch2CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _ch2_ch1CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _offsetTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents _invertCheckStateMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _checkSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _uncheckSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents _helpButton As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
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
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me._chartPanel = New System.Windows.Forms.Panel
        Me._chart = New ZedGraph.ZedGraphControl
        Me.Splitter1 = New GartelorSplitter
        Me._listviewPanel = New System.Windows.Forms.Panel
        Me._listViewEditTextbox = New TextBoxEx
        Me._curvesListViewEx = New ListViewEx
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader7 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader8 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader9 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader10 = New System.Windows.Forms.ColumnHeader
        Me._descriptionTextBox = New TextBoxEx
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me._nameTextbox = New TextBoxEx
        Me._runPropertyGrid = New System.Windows.Forms.PropertyGrid
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me._selectionGroupBox = New System.Windows.Forms.GroupBox
        Me._offsetTextBox = New System.Windows.Forms.TextBox
        Me._unselectAllButton = New System.Windows.Forms.Button
        Me._selectAllButton = New System.Windows.Forms.Button
        Me._injectionPanel = New FlowLayoutPanel
        Me._afterRegenCheckBox = New System.Windows.Forms.CheckBox
        Me._reloadButton = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me._reduceFrequencyCheckBox = New System.Windows.Forms.CheckBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me._yZeroCheckBox = New System.Windows.Forms.CheckBox
        Me._xZeroCheckBox = New System.Windows.Forms.CheckBox
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me._ch2_ch1CheckBox = New System.Windows.Forms.CheckBox
        Me._ch1_ch2CheckBox = New System.Windows.Forms.CheckBox
        Me._channel2CheckBox = New System.Windows.Forms.CheckBox
        Me._channel1CheckBox = New System.Windows.Forms.CheckBox
        Me._helpButton = New System.Windows.Forms.Button
        Me.GroupBox2.SuspendLayout()
        Me._chartPanel.SuspendLayout()
        Me._listviewPanel.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me._selectionGroupBox.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(928, 535)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 6
        Me._okButton.Text = "&OK"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(847, 535)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 5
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
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me._chartPanel)
        Me.GroupBox2.Controls.Add(Me.Splitter1)
        Me.GroupBox2.Controls.Add(Me._listviewPanel)
        Me.GroupBox2.Location = New System.Drawing.Point(432, 8)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(568, 519)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Curves"
        '
        '_chartPanel
        '
        Me._chartPanel.Controls.Add(Me._chart)
        Me._chartPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me._chartPanel.Location = New System.Drawing.Point(3, 16)
        Me._chartPanel.Name = "_chartPanel"
        Me._chartPanel.Size = New System.Drawing.Size(562, 351)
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
        Me._chart.Size = New System.Drawing.Size(562, 351)
        Me._chart.TabIndex = 0
        Me._chart.TabStop = False
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter1.Location = New System.Drawing.Point(3, 367)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(562, 5)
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
        Me._listviewPanel.Size = New System.Drawing.Size(562, 144)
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
        Me._curvesListViewEx.Size = New System.Drawing.Size(562, 144)
        Me._curvesListViewEx.TabIndex = 0
        Me._curvesListViewEx.UseCompatibleStateImageBehavior = False
        Me._curvesListViewEx.View = System.Windows.Forms.View.Details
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
        '_descriptionTextBox
        '
        Me._descriptionTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._descriptionTextBox.Location = New System.Drawing.Point(8, 335)
        Me._descriptionTextBox.Multiline = True
        Me._descriptionTextBox.Name = "_descriptionTextBox"
        Me._descriptionTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me._descriptionTextBox.Size = New System.Drawing.Size(216, 176)
        Me._descriptionTextBox.TabIndex = 5
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me._descriptionTextBox)
        Me.GroupBox1.Controls.Add(Me._nameTextbox)
        Me.GroupBox1.Controls.Add(Me._runPropertyGrid)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(232, 519)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Properties"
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
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "&Name:"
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
        '_selectionGroupBox
        '
        Me._selectionGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._selectionGroupBox.Controls.Add(Me._offsetTextBox)
        Me._selectionGroupBox.Controls.Add(Me._unselectAllButton)
        Me._selectionGroupBox.Controls.Add(Me._selectAllButton)
        Me._selectionGroupBox.Controls.Add(Me._injectionPanel)
        Me._selectionGroupBox.Controls.Add(Me._afterRegenCheckBox)
        Me._selectionGroupBox.Controls.Add(Me._reloadButton)
        Me._selectionGroupBox.Controls.Add(Me.Label2)
        Me._selectionGroupBox.Controls.Add(Me.Label3)
        Me._selectionGroupBox.Location = New System.Drawing.Point(248, 168)
        Me._selectionGroupBox.Name = "_selectionGroupBox"
        Me._selectionGroupBox.Size = New System.Drawing.Size(176, 287)
        Me._selectionGroupBox.TabIndex = 2
        Me._selectionGroupBox.TabStop = False
        Me._selectionGroupBox.Text = "2. Curve split"
        '
        '_offsetTextBox
        '
        Me._offsetTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._offsetTextBox.Location = New System.Drawing.Point(104, 223)
        Me._offsetTextBox.Name = "_offsetTextBox"
        Me._offsetTextBox.Size = New System.Drawing.Size(56, 20)
        Me._offsetTextBox.TabIndex = 6
        Me._offsetTextBox.Text = "20"
        '
        '_unselectAllButton
        '
        Me._unselectAllButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._unselectAllButton.Location = New System.Drawing.Point(88, 183)
        Me._unselectAllButton.Name = "_unselectAllButton"
        Me._unselectAllButton.Size = New System.Drawing.Size(75, 23)
        Me._unselectAllButton.TabIndex = 4
        Me._unselectAllButton.Text = "&Deselect all"
        '
        '_selectAllButton
        '
        Me._selectAllButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._selectAllButton.Location = New System.Drawing.Point(8, 183)
        Me._selectAllButton.Name = "_selectAllButton"
        Me._selectAllButton.Size = New System.Drawing.Size(75, 23)
        Me._selectAllButton.TabIndex = 3
        Me._selectAllButton.Text = "&Select all"
        '
        '_injectionPanel
        '
        Me._injectionPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._injectionPanel.AutoScroll = True
        Me._injectionPanel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me._injectionPanel.Cursor = System.Windows.Forms.Cursors.Default
        Me._injectionPanel.FillOrientation = FlowLayoutPanel.Orientation.Row
        Me._injectionPanel.FillPadding = 2
        Me._injectionPanel.Location = New System.Drawing.Point(8, 56)
        Me._injectionPanel.MouseAutoScrollMode = FlowLayoutPanel.AutoScrollMode.OnMouseDragOver
        Me._injectionPanel.Name = "_injectionPanel"
        Me._injectionPanel.Size = New System.Drawing.Size(160, 119)
        Me._injectionPanel.TabIndex = 2
        '
        '_afterRegenCheckBox
        '
        Me._afterRegenCheckBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._afterRegenCheckBox.Location = New System.Drawing.Point(8, 16)
        Me._afterRegenCheckBox.Name = "_afterRegenCheckBox"
        Me._afterRegenCheckBox.Size = New System.Drawing.Size(160, 24)
        Me._afterRegenCheckBox.TabIndex = 0
        Me._afterRegenCheckBox.Text = "After each regeneration"
        '
        '_reloadButton
        '
        Me._reloadButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._reloadButton.Location = New System.Drawing.Point(88, 255)
        Me._reloadButton.Name = "_reloadButton"
        Me._reloadButton.Size = New System.Drawing.Size(75, 23)
        Me._reloadButton.TabIndex = 5
        Me._reloadButton.Text = "C&ut curves"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 23)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "After injection:"
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.Location = New System.Drawing.Point(8, 225)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 23)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Cut offset time (s):"
        '
        '_reduceFrequencyCheckBox
        '
        Me._reduceFrequencyCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._reduceFrequencyCheckBox.Checked = True
        Me._reduceFrequencyCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._reduceFrequencyCheckBox.Location = New System.Drawing.Point(8, 128)
        Me._reduceFrequencyCheckBox.Name = "_reduceFrequencyCheckBox"
        Me._reduceFrequencyCheckBox.Size = New System.Drawing.Size(160, 24)
        Me._reduceFrequencyCheckBox.TabIndex = 4
        Me._reduceFrequencyCheckBox.Text = "Reduce data freq to ~1Hz"
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me._yZeroCheckBox)
        Me.GroupBox3.Controls.Add(Me._xZeroCheckBox)
        Me.GroupBox3.Location = New System.Drawing.Point(248, 455)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(176, 72)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "3. Curve start alignment"
        '
        '_yZeroCheckBox
        '
        Me._yZeroCheckBox.Location = New System.Drawing.Point(8, 40)
        Me._yZeroCheckBox.Name = "_yZeroCheckBox"
        Me._yZeroCheckBox.Size = New System.Drawing.Size(104, 24)
        Me._yZeroCheckBox.TabIndex = 1
        Me._yZeroCheckBox.Text = "Y at zero"
        '
        '_xZeroCheckBox
        '
        Me._xZeroCheckBox.Location = New System.Drawing.Point(8, 16)
        Me._xZeroCheckBox.Name = "_xZeroCheckBox"
        Me._xZeroCheckBox.Size = New System.Drawing.Size(104, 24)
        Me._xZeroCheckBox.TabIndex = 0
        Me._xZeroCheckBox.Text = "X at zero"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me._ch2_ch1CheckBox)
        Me.GroupBox4.Controls.Add(Me._ch1_ch2CheckBox)
        Me.GroupBox4.Controls.Add(Me._channel2CheckBox)
        Me.GroupBox4.Controls.Add(Me._channel1CheckBox)
        Me.GroupBox4.Controls.Add(Me._reduceFrequencyCheckBox)
        Me.GroupBox4.Location = New System.Drawing.Point(248, 8)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(176, 160)
        Me.GroupBox4.TabIndex = 1
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "1. Curves"
        '
        '_ch2_ch1CheckBox
        '
        Me._ch2_ch1CheckBox.Location = New System.Drawing.Point(8, 88)
        Me._ch2_ch1CheckBox.Name = "_ch2_ch1CheckBox"
        Me._ch2_ch1CheckBox.Size = New System.Drawing.Size(152, 24)
        Me._ch2_ch1CheckBox.TabIndex = 3
        Me._ch2_ch1CheckBox.Text = "Ch2 - Ch1"
        '
        '_ch1_ch2CheckBox
        '
        Me._ch1_ch2CheckBox.Location = New System.Drawing.Point(8, 64)
        Me._ch1_ch2CheckBox.Name = "_ch1_ch2CheckBox"
        Me._ch1_ch2CheckBox.Size = New System.Drawing.Size(152, 24)
        Me._ch1_ch2CheckBox.TabIndex = 2
        Me._ch1_ch2CheckBox.Text = "Ch1 - Ch2"
        '
        '_channel2CheckBox
        '
        Me._channel2CheckBox.Checked = True
        Me._channel2CheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._channel2CheckBox.Location = New System.Drawing.Point(8, 40)
        Me._channel2CheckBox.Name = "_channel2CheckBox"
        Me._channel2CheckBox.Size = New System.Drawing.Size(152, 24)
        Me._channel2CheckBox.TabIndex = 1
        Me._channel2CheckBox.Text = "Channel 2"
        '
        '_channel1CheckBox
        '
        Me._channel1CheckBox.Checked = True
        Me._channel1CheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._channel1CheckBox.Location = New System.Drawing.Point(8, 16)
        Me._channel1CheckBox.Name = "_channel1CheckBox"
        Me._channel1CheckBox.Size = New System.Drawing.Size(152, 24)
        Me._channel1CheckBox.TabIndex = 0
        Me._channel1CheckBox.Text = "Channel 1"
        '
        '_helpButton
        '
        Me._helpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._helpButton.Location = New System.Drawing.Point(8, 535)
        Me._helpButton.Name = "_helpButton"
        Me._helpButton.Size = New System.Drawing.Size(75, 23)
        Me._helpButton.TabIndex = 7
        Me._helpButton.Text = "&Help"
        '
        'OpenBraverixDataForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1008, 565)
        Me.Controls.Add(Me._helpButton)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me._selectionGroupBox)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1024, 600)
        Me.Name = "OpenBraverixDataForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "OpenAttanDataForm"
        Me.GroupBox2.ResumeLayout(False)
        Me._chartPanel.ResumeLayout(False)
        Me._listviewPanel.ResumeLayout(False)
        Me._listviewPanel.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me._selectionGroupBox.ResumeLayout(False)
        Me._selectionGroupBox.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
