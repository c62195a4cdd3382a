Imports ZALTEMEX.SourceLibrary.GUI

Partial Class OpenXPR36Form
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
    Friend WithEvents _chart As ZedGraph.ZedGraphControl
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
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
    Friend WithEvents _tempCurveButton As System.Windows.Forms.Button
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
    Friend WithEvents _yZeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _xZeroCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _curveGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _alignLabel As System.Windows.Forms.Label
    Friend WithEvents _chartGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _helpButton As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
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
        Me._chartGroupBox = New System.Windows.Forms.GroupBox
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
        Me._tempCurveButton = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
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
        Me._curveGroupBox = New System.Windows.Forms.GroupBox
        Me._xZeroCheckBox = New System.Windows.Forms.CheckBox
        Me._yZeroCheckBox = New System.Windows.Forms.CheckBox
        Me._alignLabel = New System.Windows.Forms.Label
        Me._helpButton = New System.Windows.Forms.Button
        Me._chartGroupBox.SuspendLayout()
        Me._chartPanel.SuspendLayout()
        Me._listviewPanel.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me._axisPropertiesGroupbox.SuspendLayout()
        Me._curveGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(928, 535)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 3
        Me._okButton.Text = "&OK"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(847, 535)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 2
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
        Me._chartGroupBox.Location = New System.Drawing.Point(432, 8)
        Me._chartGroupBox.Name = "_chartGroupBox"
        Me._chartGroupBox.Size = New System.Drawing.Size(568, 519)
        Me._chartGroupBox.TabIndex = 1
        Me._chartGroupBox.TabStop = False
        Me._chartGroupBox.Text = "Curves"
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
        Me.Splitter1.MinExtra = 50
        Me.Splitter1.MinSize = 42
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
        Me._curvesListViewEx.TabIndex = 2
        Me._curvesListViewEx.UseCompatibleStateImageBehavior = False
        Me._curvesListViewEx.View = System.Windows.Forms.View.Details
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
        '_tempCurveButton
        '
        Me._tempCurveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._tempCurveButton.Location = New System.Drawing.Point(448, 535)
        Me._tempCurveButton.Name = "_tempCurveButton"
        Me._tempCurveButton.Size = New System.Drawing.Size(80, 23)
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
        '_curveGroupBox
        '
        Me._curveGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._curveGroupBox.Controls.Add(Me._xZeroCheckBox)
        Me._curveGroupBox.Controls.Add(Me._yZeroCheckBox)
        Me._curveGroupBox.Controls.Add(Me._alignLabel)
        Me._curveGroupBox.Location = New System.Drawing.Point(248, 8)
        Me._curveGroupBox.Name = "_curveGroupBox"
        Me._curveGroupBox.Size = New System.Drawing.Size(176, 519)
        Me._curveGroupBox.TabIndex = 12
        Me._curveGroupBox.TabStop = False
        Me._curveGroupBox.Text = "Curves"
        '
        '_xZeroCheckBox
        '
        Me._xZeroCheckBox.Location = New System.Drawing.Point(14, 32)
        Me._xZeroCheckBox.Name = "_xZeroCheckBox"
        Me._xZeroCheckBox.Size = New System.Drawing.Size(104, 24)
        Me._xZeroCheckBox.TabIndex = 18
        Me._xZeroCheckBox.Text = "X at zero"
        '
        '_yZeroCheckBox
        '
        Me._yZeroCheckBox.Location = New System.Drawing.Point(14, 56)
        Me._yZeroCheckBox.Name = "_yZeroCheckBox"
        Me._yZeroCheckBox.Size = New System.Drawing.Size(104, 24)
        Me._yZeroCheckBox.TabIndex = 19
        Me._yZeroCheckBox.Text = "Y at zero"
        '
        '_alignLabel
        '
        Me._alignLabel.Location = New System.Drawing.Point(6, 16)
        Me._alignLabel.Name = "_alignLabel"
        Me._alignLabel.Size = New System.Drawing.Size(136, 23)
        Me._alignLabel.TabIndex = 16
        Me._alignLabel.Text = "1. Curve start alignment"
        '
        '_helpButton
        '
        Me._helpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._helpButton.Location = New System.Drawing.Point(8, 535)
        Me._helpButton.Name = "_helpButton"
        Me._helpButton.Size = New System.Drawing.Size(75, 23)
        Me._helpButton.TabIndex = 13
        Me._helpButton.Text = "&Help"
        '
        'OpenXPR36Form
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1008, 565)
        Me.Controls.Add(Me._helpButton)
        Me.Controls.Add(Me._curveGroupBox)
        Me.Controls.Add(Me._chartGroupBox)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.Controls.Add(Me._tempCurveButton)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1024, 600)
        Me.Name = "OpenXPR36Form"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "OpenLTDataForm"
        Me._chartGroupBox.ResumeLayout(False)
        Me._chartPanel.ResumeLayout(False)
        Me._listviewPanel.ResumeLayout(False)
        Me._listviewPanel.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me._axisPropertiesGroupbox.ResumeLayout(False)
        Me._axisPropertiesGroupbox.PerformLayout()
        Me._curveGroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
