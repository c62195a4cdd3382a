Partial Public Class OpenIxsaNiaDataForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me._descriptionTextBox = New TextBoxEx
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
        Me.Label2 = New System.Windows.Forms.Label
        Me._injectionComboBox = New System.Windows.Forms.ComboBox
        Me._groupBySampleNameCheckBox = New System.Windows.Forms.CheckBox
        Me._reduceFrequencyCheckBox = New System.Windows.Forms.CheckBox
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me._yZeroCheckBox = New System.Windows.Forms.CheckBox
        Me._xZeroCheckBox = New System.Windows.Forms.CheckBox
        Me._curveGruopbox = New System.Windows.Forms.GroupBox
        Me._cutCurvesOnCycleEventsCheckBox = New System.Windows.Forms.CheckBox
        Me._parameterLabel = New System.Windows.Forms.Label
        Me._parameterCombo = New System.Windows.Forms.ComboBox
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
        Me._curveGruopbox.SuspendLayout()
        Me.SuspendLayout()
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(926, 530)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 6
        Me._okButton.Text = "&OK"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(845, 530)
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
        Me.GroupBox2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me._chartPanel)
        Me.GroupBox2.Controls.Add(Me.Splitter1)
        Me.GroupBox2.Controls.Add(Me._listviewPanel)
        Me.GroupBox2.Location = New System.Drawing.Point(432, 8)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(572, 516)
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
        Me._chartPanel.Size = New System.Drawing.Size(566, 348)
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
        Me._chart.Size = New System.Drawing.Size(566, 348)
        Me._chart.TabIndex = 0
        Me._chart.TabStop = False
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter1.Location = New System.Drawing.Point(3, 364)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(566, 5)
        Me.Splitter1.TabIndex = 0
        Me.Splitter1.TabStop = False
        '
        '_listviewPanel
        '
        Me._listviewPanel.Controls.Add(Me._listViewEditTextbox)
        Me._listviewPanel.Controls.Add(Me._curvesListViewEx)
        Me._listviewPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._listviewPanel.Location = New System.Drawing.Point(3, 369)
        Me._listviewPanel.Name = "_listviewPanel"
        Me._listviewPanel.Size = New System.Drawing.Size(566, 144)
        Me._listviewPanel.TabIndex = 3
        '
        '_listViewEditTextbox
        '
        Me._listViewEditTextbox.ContextMenu = Me._curvesChecklistContextMenu
        Me._listViewEditTextbox.Location = New System.Drawing.Point(408, 64)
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
        Me._curvesListViewEx.Size = New System.Drawing.Size(566, 144)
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
        Me.GroupBox1.Size = New System.Drawing.Size(232, 516)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Properties"
        '
        '_descriptionTextBox
        '
        Me._descriptionTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._descriptionTextBox.Location = New System.Drawing.Point(8, 332)
        Me._descriptionTextBox.Multiline = True
        Me._descriptionTextBox.Name = "_descriptionTextBox"
        Me._descriptionTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me._descriptionTextBox.Size = New System.Drawing.Size(216, 176)
        Me._descriptionTextBox.TabIndex = 5
        '
        '_nameTextbox
        '
        Me._nameTextbox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._nameTextbox.Location = New System.Drawing.Point(54, 16)
        Me._nameTextbox.Name = "_nameTextbox"
        Me._nameTextbox.Size = New System.Drawing.Size(170, 20)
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
        Me._runPropertyGrid.Size = New System.Drawing.Size(216, 244)
        Me._runPropertyGrid.TabIndex = 3
        Me._runPropertyGrid.ToolbarVisible = False
        '
        'Label8
        '
        Me.Label8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label8.Location = New System.Drawing.Point(8, 316)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(84, 23)
        Me.Label8.TabIndex = 4
        Me.Label8.Text = "Description:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 18)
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
        Me._selectionGroupBox.Controls.Add(Me.Label2)
        Me._selectionGroupBox.Controls.Add(Me._injectionComboBox)
        Me._selectionGroupBox.Controls.Add(Me._groupBySampleNameCheckBox)
        Me._selectionGroupBox.Location = New System.Drawing.Point(248, 249)
        Me._selectionGroupBox.Name = "_selectionGroupBox"
        Me._selectionGroupBox.Size = New System.Drawing.Size(176, 197)
        Me._selectionGroupBox.TabIndex = 2
        Me._selectionGroupBox.TabStop = False
        Me._selectionGroupBox.Text = "2. Curve properties"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(162, 42)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Get ligand name and concentration from the following injection of the cycle."
        '
        '_injectionComboBox
        '
        Me._injectionComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._injectionComboBox.FormattingEnabled = True
        Me._injectionComboBox.Location = New System.Drawing.Point(8, 61)
        Me._injectionComboBox.Name = "_injectionComboBox"
        Me._injectionComboBox.Size = New System.Drawing.Size(162, 21)
        Me._injectionComboBox.TabIndex = 1
        '
        '_groupBySampleNameCheckBox
        '
        Me._groupBySampleNameCheckBox.AutoSize = True
        Me._groupBySampleNameCheckBox.Location = New System.Drawing.Point(8, 88)
        Me._groupBySampleNameCheckBox.Name = "_groupBySampleNameCheckBox"
        Me._groupBySampleNameCheckBox.Size = New System.Drawing.Size(129, 17)
        Me._groupBySampleNameCheckBox.TabIndex = 0
        Me._groupBySampleNameCheckBox.Text = "Group by ligand name"
        Me._groupBySampleNameCheckBox.UseVisualStyleBackColor = True
        '
        '_reduceFrequencyCheckBox
        '
        Me._reduceFrequencyCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._reduceFrequencyCheckBox.Location = New System.Drawing.Point(8, 205)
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
        Me.GroupBox3.Location = New System.Drawing.Point(246, 452)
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
        Me._xZeroCheckBox.Checked = True
        Me._xZeroCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._xZeroCheckBox.Location = New System.Drawing.Point(8, 16)
        Me._xZeroCheckBox.Name = "_xZeroCheckBox"
        Me._xZeroCheckBox.Size = New System.Drawing.Size(104, 24)
        Me._xZeroCheckBox.TabIndex = 0
        Me._xZeroCheckBox.Text = "X at zero"
        '
        '_curveGruopbox
        '
        Me._curveGruopbox.Controls.Add(Me._cutCurvesOnCycleEventsCheckBox)
        Me._curveGruopbox.Controls.Add(Me._parameterLabel)
        Me._curveGruopbox.Controls.Add(Me._parameterCombo)
        Me._curveGruopbox.Controls.Add(Me._ch2_ch1CheckBox)
        Me._curveGruopbox.Controls.Add(Me._ch1_ch2CheckBox)
        Me._curveGruopbox.Controls.Add(Me._channel2CheckBox)
        Me._curveGruopbox.Controls.Add(Me._channel1CheckBox)
        Me._curveGruopbox.Controls.Add(Me._reduceFrequencyCheckBox)
        Me._curveGruopbox.Location = New System.Drawing.Point(248, 8)
        Me._curveGruopbox.Name = "_curveGruopbox"
        Me._curveGruopbox.Size = New System.Drawing.Size(176, 235)
        Me._curveGruopbox.TabIndex = 1
        Me._curveGruopbox.TabStop = False
        Me._curveGruopbox.Text = "1. Curves"
        '
        '_cutCurvesOnCycleEventsCheckBox
        '
        Me._cutCurvesOnCycleEventsCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._cutCurvesOnCycleEventsCheckBox.AutoSize = True
        Me._cutCurvesOnCycleEventsCheckBox.Checked = True
        Me._cutCurvesOnCycleEventsCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._cutCurvesOnCycleEventsCheckBox.Location = New System.Drawing.Point(8, 182)
        Me._cutCurvesOnCycleEventsCheckBox.Name = "_cutCurvesOnCycleEventsCheckBox"
        Me._cutCurvesOnCycleEventsCheckBox.Size = New System.Drawing.Size(150, 17)
        Me._cutCurvesOnCycleEventsCheckBox.TabIndex = 7
        Me._cutCurvesOnCycleEventsCheckBox.Text = "Cut curve on cycle events"
        Me._cutCurvesOnCycleEventsCheckBox.UseVisualStyleBackColor = True
        '
        '_parameterLabel
        '
        Me._parameterLabel.AutoSize = True
        Me._parameterLabel.Location = New System.Drawing.Point(6, 18)
        Me._parameterLabel.Name = "_parameterLabel"
        Me._parameterLabel.Size = New System.Drawing.Size(89, 13)
        Me._parameterLabel.TabIndex = 6
        Me._parameterLabel.Text = "Signal parameter:"
        '
        '_parameterCombo
        '
        Me._parameterCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._parameterCombo.FormattingEnabled = True
        Me._parameterCombo.Location = New System.Drawing.Point(6, 37)
        Me._parameterCombo.Name = "_parameterCombo"
        Me._parameterCombo.Size = New System.Drawing.Size(160, 21)
        Me._parameterCombo.TabIndex = 5
        '
        '_ch2_ch1CheckBox
        '
        Me._ch2_ch1CheckBox.Location = New System.Drawing.Point(8, 136)
        Me._ch2_ch1CheckBox.Name = "_ch2_ch1CheckBox"
        Me._ch2_ch1CheckBox.Size = New System.Drawing.Size(152, 24)
        Me._ch2_ch1CheckBox.TabIndex = 3
        Me._ch2_ch1CheckBox.Text = "Ch2 - Ch1"
        '
        '_ch1_ch2CheckBox
        '
        Me._ch1_ch2CheckBox.Location = New System.Drawing.Point(8, 112)
        Me._ch1_ch2CheckBox.Name = "_ch1_ch2CheckBox"
        Me._ch1_ch2CheckBox.Size = New System.Drawing.Size(152, 24)
        Me._ch1_ch2CheckBox.TabIndex = 2
        Me._ch1_ch2CheckBox.Text = "Ch1 - Ch2"
        '
        '_channel2CheckBox
        '
        Me._channel2CheckBox.Checked = True
        Me._channel2CheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._channel2CheckBox.Location = New System.Drawing.Point(8, 88)
        Me._channel2CheckBox.Name = "_channel2CheckBox"
        Me._channel2CheckBox.Size = New System.Drawing.Size(152, 24)
        Me._channel2CheckBox.TabIndex = 1
        Me._channel2CheckBox.Text = "Channel 2"
        '
        '_channel1CheckBox
        '
        Me._channel1CheckBox.Checked = True
        Me._channel1CheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._channel1CheckBox.Location = New System.Drawing.Point(8, 64)
        Me._channel1CheckBox.Name = "_channel1CheckBox"
        Me._channel1CheckBox.Size = New System.Drawing.Size(152, 24)
        Me._channel1CheckBox.TabIndex = 0
        Me._channel1CheckBox.Text = "Channel 1"
        '
        '_helpButton
        '
        Me._helpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._helpButton.Location = New System.Drawing.Point(8, 530)
        Me._helpButton.Name = "_helpButton"
        Me._helpButton.Size = New System.Drawing.Size(75, 23)
        Me._helpButton.TabIndex = 7
        Me._helpButton.Text = "&Help"
        '
        'OpenIxsaNiaDataForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1008, 565)
        Me.Controls.Add(Me._helpButton)
        Me.Controls.Add(Me._curveGruopbox)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me._selectionGroupBox)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1024, 600)
        Me.Name = "OpenIxsaNiaDataForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "OpenIxsaNiaDataForm"
        Me.GroupBox2.ResumeLayout(False)
        Me._chartPanel.ResumeLayout(False)
        Me._listviewPanel.ResumeLayout(False)
        Me._listviewPanel.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me._selectionGroupBox.ResumeLayout(False)
        Me._selectionGroupBox.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me._curveGruopbox.ResumeLayout(False)
        Me._curveGruopbox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

    Private components As System.ComponentModel.IContainer
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _injectionComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _groupBySampleNameCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _parameterLabel As System.Windows.Forms.Label
    Friend WithEvents _parameterCombo As System.Windows.Forms.ComboBox
    Friend WithEvents _cutCurvesOnCycleEventsCheckBox As System.Windows.Forms.CheckBox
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
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents _xZeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _yZeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _curveGruopbox As System.Windows.Forms.GroupBox
    Friend WithEvents _channel1CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _channel2CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _ch1_ch2CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _ch2_ch1CheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _invertCheckStateMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _checkSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _uncheckSelectedMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents _helpButton As System.Windows.Forms.Button
End Class
