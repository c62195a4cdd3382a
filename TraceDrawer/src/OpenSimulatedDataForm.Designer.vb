Partial Class OpenSimulatedDataForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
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
    Friend WithEvents _separator1Panel As System.Windows.Forms.Panel
    Friend WithEvents _separator2Panel As System.Windows.Forms.Panel
    Friend WithEvents _splitLabel As System.Windows.Forms.Label
    Friend WithEvents _curveGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _alignLabel As System.Windows.Forms.Label
    Friend WithEvents _chartGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _helpButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents _uptakeTextBox As TextBoxEx
    Friend WithEvents _retentionTextBox As TextBoxEx
    Friend WithEvents _uptakeUnitLabel As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents _bMaxTextBox As TextBoxEx
    Friend WithEvents _kaTextBox As TextBoxEx
    Friend WithEvents _kdTextBox As TextBoxEx
    Friend WithEvents _biTextBox As TextBoxEx
    Friend WithEvents _volTextBox As TextBoxEx
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents _ktTextBox As TextBoxEx
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents _simulationLabel As System.Windows.Forms.Label
    Friend WithEvents _modelComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _retentionUnitLabel As System.Windows.Forms.Label
    Friend WithEvents _startConcTextBox As TextBoxEx
    Friend WithEvents _multiplicatorTextBox As TextBoxEx
    Friend WithEvents _curveCountTextBox As TextBoxEx
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents _generateButton As System.Windows.Forms.Button
    Friend WithEvents _shortNoiseCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _signalToNoiseRationTextBox As TextBoxEx
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents _nBTextBox As TextBoxEx
    Friend WithEvents _startBmaxTextBox As TextBoxEx
    Friend WithEvents _startConcLabel As System.Windows.Forms.Label
    Friend WithEvents _startBmaxLabel As System.Windows.Forms.Label
    Friend WithEvents _startConcUnitLabel As System.Windows.Forms.Label
    Friend WithEvents _frequencyComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _removeSelectedButton As System.Windows.Forms.Button
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents _bMaxUnitLabel As System.Windows.Forms.Label
    Friend WithEvents _kaUnitLabel As System.Windows.Forms.Label
    Friend WithEvents _kdUnitLabel As System.Windows.Forms.Label
    Friend WithEvents _biUnitLabel As System.Windows.Forms.Label
    Friend WithEvents _ktUnitLabel As System.Windows.Forms.Label
    Friend WithEvents _zeroConcCurveCheckBox As System.Windows.Forms.CheckBox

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
        Me._removeSelectedButton = New System.Windows.Forms.Button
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
        Me._simulationLabel = New System.Windows.Forms.Label
        Me._curveGroupBox = New System.Windows.Forms.GroupBox
        Me._modelComboBox = New System.Windows.Forms.ComboBox
        Me._zeroConcCurveCheckBox = New System.Windows.Forms.CheckBox
        Me._ktUnitLabel = New System.Windows.Forms.Label
        Me._biUnitLabel = New System.Windows.Forms.Label
        Me._kdUnitLabel = New System.Windows.Forms.Label
        Me._kaUnitLabel = New System.Windows.Forms.Label
        Me._bMaxUnitLabel = New System.Windows.Forms.Label
        Me.Label15 = New System.Windows.Forms.Label
        Me._frequencyComboBox = New System.Windows.Forms.ComboBox
        Me._startBmaxTextBox = New TextBoxEx
        Me._signalToNoiseRationTextBox = New TextBoxEx
        Me._shortNoiseCheckBox = New System.Windows.Forms.CheckBox
        Me._generateButton = New System.Windows.Forms.Button
        Me._startConcUnitLabel = New System.Windows.Forms.Label
        Me._curveCountTextBox = New TextBoxEx
        Me._multiplicatorTextBox = New TextBoxEx
        Me._startConcTextBox = New TextBoxEx
        Me._ktTextBox = New TextBoxEx
        Me.Label14 = New System.Windows.Forms.Label
        Me._volTextBox = New TextBoxEx
        Me._nBTextBox = New TextBoxEx
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me._biTextBox = New TextBoxEx
        Me._kdTextBox = New TextBoxEx
        Me._kaTextBox = New TextBoxEx
        Me._bMaxTextBox = New TextBoxEx
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me._retentionUnitLabel = New System.Windows.Forms.Label
        Me._uptakeUnitLabel = New System.Windows.Forms.Label
        Me._retentionTextBox = New TextBoxEx
        Me._uptakeTextBox = New TextBoxEx
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me._separator2Panel = New System.Windows.Forms.Panel
        Me.Label16 = New System.Windows.Forms.Label
        Me.Label17 = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me._startBmaxLabel = New System.Windows.Forms.Label
        Me._separator1Panel = New System.Windows.Forms.Panel
        Me._alignLabel = New System.Windows.Forms.Label
        Me._startConcLabel = New System.Windows.Forms.Label
        Me._splitLabel = New System.Windows.Forms.Label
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
        Me._okButton.Location = New System.Drawing.Point(928, 494)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 4
        Me._okButton.Text = "&OK"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(847, 494)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 3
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
        Me._chartGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me._chartGroupBox.Controls.Add(Me._chartPanel)
        Me._chartGroupBox.Controls.Add(Me.Splitter1)
        Me._chartGroupBox.Controls.Add(Me._listviewPanel)
        Me._chartGroupBox.Location = New System.Drawing.Point(432, 8)
        Me._chartGroupBox.Name = "_chartGroupBox"
        Me._chartGroupBox.Size = New System.Drawing.Size(568, 478)
        Me._chartGroupBox.TabIndex = 2
        Me._chartGroupBox.TabStop = False
        Me._chartGroupBox.Text = "Curves"
        '
        '_chartPanel
        '
        Me._chartPanel.Controls.Add(Me._chart)
        Me._chartPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me._chartPanel.Location = New System.Drawing.Point(3, 16)
        Me._chartPanel.Name = "_chartPanel"
        Me._chartPanel.Size = New System.Drawing.Size(562, 310)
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
        Me._chart.Size = New System.Drawing.Size(562, 310)
        Me._chart.TabIndex = 0
        Me._chart.TabStop = False
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter1.Location = New System.Drawing.Point(3, 326)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(562, 5)
        Me.Splitter1.TabIndex = 0
        Me.Splitter1.TabStop = False
        '
        '_listviewPanel
        '
        Me._listviewPanel.Controls.Add(Me._removeSelectedButton)
        Me._listviewPanel.Controls.Add(Me._listViewEditTextbox)
        Me._listviewPanel.Controls.Add(Me._curvesListViewEx)
        Me._listviewPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._listviewPanel.Location = New System.Drawing.Point(3, 331)
        Me._listviewPanel.Name = "_listviewPanel"
        Me._listviewPanel.Size = New System.Drawing.Size(562, 144)
        Me._listviewPanel.TabIndex = 0
        '
        '_removeSelectedButton
        '
        Me._removeSelectedButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._removeSelectedButton.Location = New System.Drawing.Point(472, 8)
        Me._removeSelectedButton.Name = "_removeSelectedButton"
        Me._removeSelectedButton.Size = New System.Drawing.Size(80, 40)
        Me._removeSelectedButton.TabIndex = 2
        Me._removeSelectedButton.Text = "&Remove selected"
        '
        '_listViewEditTextbox
        '
        Me._listViewEditTextbox.ContextMenu = Me._curvesChecklistContextMenu
        Me._listViewEditTextbox.Location = New System.Drawing.Point(40, 88)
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
        Me._curvesListViewEx.Size = New System.Drawing.Size(464, 144)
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
        Me.GroupBox1.Controls.Add(Me._axisPropertiesGroupbox)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(232, 478)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Properties"
        '
        '_descriptionTextBox
        '
        Me._descriptionTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._descriptionTextBox.Location = New System.Drawing.Point(8, 294)
        Me._descriptionTextBox.Multiline = True
        Me._descriptionTextBox.Name = "_descriptionTextBox"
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
        Me._runPropertyGrid.Size = New System.Drawing.Size(216, 206)
        Me._runPropertyGrid.TabIndex = 3
        Me._runPropertyGrid.ToolbarVisible = False
        '
        'Label8
        '
        Me.Label8.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label8.Location = New System.Drawing.Point(8, 278)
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
        Me._axisPropertiesGroupbox.Location = New System.Drawing.Point(8, 406)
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
        '_simulationLabel
        '
        Me._simulationLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._simulationLabel.Location = New System.Drawing.Point(8, 16)
        Me._simulationLabel.Name = "_simulationLabel"
        Me._simulationLabel.Size = New System.Drawing.Size(128, 24)
        Me._simulationLabel.TabIndex = 0
        Me._simulationLabel.Text = "1. Data model"
        '
        '_curveGroupBox
        '
        Me._curveGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._curveGroupBox.Controls.Add(Me._modelComboBox)
        Me._curveGroupBox.Controls.Add(Me._zeroConcCurveCheckBox)
        Me._curveGroupBox.Controls.Add(Me._ktUnitLabel)
        Me._curveGroupBox.Controls.Add(Me._biUnitLabel)
        Me._curveGroupBox.Controls.Add(Me._kdUnitLabel)
        Me._curveGroupBox.Controls.Add(Me._kaUnitLabel)
        Me._curveGroupBox.Controls.Add(Me._bMaxUnitLabel)
        Me._curveGroupBox.Controls.Add(Me.Label15)
        Me._curveGroupBox.Controls.Add(Me._frequencyComboBox)
        Me._curveGroupBox.Controls.Add(Me._startBmaxTextBox)
        Me._curveGroupBox.Controls.Add(Me._signalToNoiseRationTextBox)
        Me._curveGroupBox.Controls.Add(Me._shortNoiseCheckBox)
        Me._curveGroupBox.Controls.Add(Me._generateButton)
        Me._curveGroupBox.Controls.Add(Me._startConcUnitLabel)
        Me._curveGroupBox.Controls.Add(Me._curveCountTextBox)
        Me._curveGroupBox.Controls.Add(Me._multiplicatorTextBox)
        Me._curveGroupBox.Controls.Add(Me._startConcTextBox)
        Me._curveGroupBox.Controls.Add(Me._ktTextBox)
        Me._curveGroupBox.Controls.Add(Me.Label14)
        Me._curveGroupBox.Controls.Add(Me._volTextBox)
        Me._curveGroupBox.Controls.Add(Me._nBTextBox)
        Me._curveGroupBox.Controls.Add(Me.Label12)
        Me._curveGroupBox.Controls.Add(Me.Label13)
        Me._curveGroupBox.Controls.Add(Me._biTextBox)
        Me._curveGroupBox.Controls.Add(Me._kdTextBox)
        Me._curveGroupBox.Controls.Add(Me._kaTextBox)
        Me._curveGroupBox.Controls.Add(Me._bMaxTextBox)
        Me._curveGroupBox.Controls.Add(Me.Label11)
        Me._curveGroupBox.Controls.Add(Me.Label10)
        Me._curveGroupBox.Controls.Add(Me.Label9)
        Me._curveGroupBox.Controls.Add(Me.Label7)
        Me._curveGroupBox.Controls.Add(Me._retentionUnitLabel)
        Me._curveGroupBox.Controls.Add(Me._uptakeUnitLabel)
        Me._curveGroupBox.Controls.Add(Me._retentionTextBox)
        Me._curveGroupBox.Controls.Add(Me._uptakeTextBox)
        Me._curveGroupBox.Controls.Add(Me.Label3)
        Me._curveGroupBox.Controls.Add(Me.Label2)
        Me._curveGroupBox.Controls.Add(Me._separator2Panel)
        Me._curveGroupBox.Controls.Add(Me._simulationLabel)
        Me._curveGroupBox.Controls.Add(Me.Label16)
        Me._curveGroupBox.Controls.Add(Me.Label17)
        Me._curveGroupBox.Controls.Add(Me.Label19)
        Me._curveGroupBox.Controls.Add(Me._startBmaxLabel)
        Me._curveGroupBox.Controls.Add(Me._separator1Panel)
        Me._curveGroupBox.Controls.Add(Me._alignLabel)
        Me._curveGroupBox.Controls.Add(Me._startConcLabel)
        Me._curveGroupBox.Controls.Add(Me._splitLabel)
        Me._curveGroupBox.Location = New System.Drawing.Point(248, 8)
        Me._curveGroupBox.Name = "_curveGroupBox"
        Me._curveGroupBox.Size = New System.Drawing.Size(176, 478)
        Me._curveGroupBox.TabIndex = 1
        Me._curveGroupBox.TabStop = False
        Me._curveGroupBox.Text = "Simulation"
        '
        '_modelComboBox
        '
        Me._modelComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._modelComboBox.Location = New System.Drawing.Point(8, 108)
        Me._modelComboBox.Name = "_modelComboBox"
        Me._modelComboBox.Size = New System.Drawing.Size(160, 21)
        Me._modelComboBox.TabIndex = 8
        '
        '_zeroConcCurveCheckBox
        '
        Me._zeroConcCurveCheckBox.Location = New System.Drawing.Point(112, 349)
        Me._zeroConcCurveCheckBox.Name = "_zeroConcCurveCheckBox"
        Me._zeroConcCurveCheckBox.Size = New System.Drawing.Size(56, 32)
        Me._zeroConcCurveCheckBox.TabIndex = 46
        Me._zeroConcCurveCheckBox.Text = "Zero conc."
        '
        '_ktUnitLabel
        '
        Me._ktUnitLabel.Location = New System.Drawing.Point(112, 234)
        Me._ktUnitLabel.Name = "_ktUnitLabel"
        Me._ktUnitLabel.Size = New System.Drawing.Size(62, 23)
        Me._ktUnitLabel.TabIndex = 45
        Me._ktUnitLabel.Text = "CPS"
        '
        '_biUnitLabel
        '
        Me._biUnitLabel.Location = New System.Drawing.Point(112, 210)
        Me._biUnitLabel.Name = "_biUnitLabel"
        Me._biUnitLabel.Size = New System.Drawing.Size(62, 23)
        Me._biUnitLabel.TabIndex = 44
        Me._biUnitLabel.Text = "CPS"
        '
        '_kdUnitLabel
        '
        Me._kdUnitLabel.Location = New System.Drawing.Point(112, 186)
        Me._kdUnitLabel.Name = "_kdUnitLabel"
        Me._kdUnitLabel.Size = New System.Drawing.Size(62, 23)
        Me._kdUnitLabel.TabIndex = 43
        Me._kdUnitLabel.Text = "CPS"
        '
        '_kaUnitLabel
        '
        Me._kaUnitLabel.Location = New System.Drawing.Point(112, 162)
        Me._kaUnitLabel.Name = "_kaUnitLabel"
        Me._kaUnitLabel.Size = New System.Drawing.Size(62, 23)
        Me._kaUnitLabel.TabIndex = 42
        Me._kaUnitLabel.Text = "CPS"
        '
        '_bMaxUnitLabel
        '
        Me._bMaxUnitLabel.Location = New System.Drawing.Point(112, 138)
        Me._bMaxUnitLabel.Name = "_bMaxUnitLabel"
        Me._bMaxUnitLabel.Size = New System.Drawing.Size(62, 23)
        Me._bMaxUnitLabel.TabIndex = 41
        Me._bMaxUnitLabel.Text = "CPS"
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(112, 282)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(48, 23)
        Me.Label15.TabIndex = 40
        Me.Label15.Text = "Litre"
        '
        '_frequencyComboBox
        '
        Me._frequencyComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._frequencyComboBox.Items.AddRange(New Object() {"0.1 Hz (LigandTracer)", "1    Hz (SPR/QCM std)", "10  Hz (SPR/QCM)"})
        Me._frequencyComboBox.Location = New System.Drawing.Point(8, 32)
        Me._frequencyComboBox.Name = "_frequencyComboBox"
        Me._frequencyComboBox.Size = New System.Drawing.Size(160, 21)
        Me._frequencyComboBox.TabIndex = 1
        '
        '_startBmaxTextBox
        '
        Me._startBmaxTextBox.Location = New System.Drawing.Point(120, 298)
        Me._startBmaxTextBox.Name = "_startBmaxTextBox"
        Me._startBmaxTextBox.Size = New System.Drawing.Size(40, 20)
        Me._startBmaxTextBox.TabIndex = 25
        Me._startBmaxTextBox.Text = "100"
        '
        '_signalToNoiseRationTextBox
        '
        Me._signalToNoiseRationTextBox.Enabled = False
        Me._signalToNoiseRationTextBox.Location = New System.Drawing.Point(128, 425)
        Me._signalToNoiseRationTextBox.Name = "_signalToNoiseRationTextBox"
        Me._signalToNoiseRationTextBox.Size = New System.Drawing.Size(32, 20)
        Me._signalToNoiseRationTextBox.TabIndex = 36
        Me._signalToNoiseRationTextBox.Text = "5"
        '
        '_shortNoiseCheckBox
        '
        Me._shortNoiseCheckBox.Location = New System.Drawing.Point(16, 425)
        Me._shortNoiseCheckBox.Name = "_shortNoiseCheckBox"
        Me._shortNoiseCheckBox.Size = New System.Drawing.Size(56, 24)
        Me._shortNoiseCheckBox.TabIndex = 34
        Me._shortNoiseCheckBox.Text = "Noise"
        '
        '_generateButton
        '
        Me._generateButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._generateButton.Location = New System.Drawing.Point(88, 449)
        Me._generateButton.Name = "_generateButton"
        Me._generateButton.Size = New System.Drawing.Size(80, 23)
        Me._generateButton.TabIndex = 37
        Me._generateButton.Text = "&Add curves"
        '
        '_startConcUnitLabel
        '
        Me._startConcUnitLabel.Location = New System.Drawing.Point(106, 333)
        Me._startConcUnitLabel.Name = "_startConcUnitLabel"
        Me._startConcUnitLabel.Size = New System.Drawing.Size(16, 23)
        Me._startConcUnitLabel.TabIndex = 28
        Me._startConcUnitLabel.Text = "M"
        '
        '_curveCountTextBox
        '
        Me._curveCountTextBox.Location = New System.Drawing.Point(64, 378)
        Me._curveCountTextBox.Name = "_curveCountTextBox"
        Me._curveCountTextBox.Size = New System.Drawing.Size(40, 20)
        Me._curveCountTextBox.TabIndex = 32
        Me._curveCountTextBox.Text = "5"
        '
        '_multiplicatorTextBox
        '
        Me._multiplicatorTextBox.Location = New System.Drawing.Point(64, 354)
        Me._multiplicatorTextBox.Name = "_multiplicatorTextBox"
        Me._multiplicatorTextBox.Size = New System.Drawing.Size(40, 20)
        Me._multiplicatorTextBox.TabIndex = 30
        Me._multiplicatorTextBox.Text = "3"
        '
        '_startConcTextBox
        '
        Me._startConcTextBox.Location = New System.Drawing.Point(64, 330)
        Me._startConcTextBox.Name = "_startConcTextBox"
        Me._startConcTextBox.Size = New System.Drawing.Size(40, 20)
        Me._startConcTextBox.TabIndex = 27
        Me._startConcTextBox.Text = "10n"
        '
        '_ktTextBox
        '
        Me._ktTextBox.Location = New System.Drawing.Point(64, 231)
        Me._ktTextBox.Name = "_ktTextBox"
        Me._ktTextBox.Size = New System.Drawing.Size(40, 20)
        Me._ktTextBox.TabIndex = 18
        Me._ktTextBox.Text = "1e7"
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(16, 234)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(40, 23)
        Me.Label14.TabIndex = 17
        Me.Label14.Text = "kt:"
        '
        '_volTextBox
        '
        Me._volTextBox.Location = New System.Drawing.Point(64, 279)
        Me._volTextBox.Name = "_volTextBox"
        Me._volTextBox.Size = New System.Drawing.Size(40, 20)
        Me._volTextBox.TabIndex = 22
        Me._volTextBox.Text = "3m"
        '
        '_nBTextBox
        '
        Me._nBTextBox.Location = New System.Drawing.Point(64, 255)
        Me._nBTextBox.Name = "_nBTextBox"
        Me._nBTextBox.Size = New System.Drawing.Size(40, 20)
        Me._nBTextBox.TabIndex = 20
        Me._nBTextBox.Text = "1e10"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(16, 282)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(40, 23)
        Me.Label12.TabIndex = 21
        Me.Label12.Text = "Vol:"
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(16, 258)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(40, 23)
        Me.Label13.TabIndex = 19
        Me.Label13.Text = "nB:"
        '
        '_biTextBox
        '
        Me._biTextBox.Location = New System.Drawing.Point(64, 207)
        Me._biTextBox.Name = "_biTextBox"
        Me._biTextBox.Size = New System.Drawing.Size(40, 20)
        Me._biTextBox.TabIndex = 16
        Me._biTextBox.Text = "0.1"
        '
        '_kdTextBox
        '
        Me._kdTextBox.Location = New System.Drawing.Point(64, 183)
        Me._kdTextBox.Name = "_kdTextBox"
        Me._kdTextBox.Size = New System.Drawing.Size(40, 20)
        Me._kdTextBox.TabIndex = 14
        Me._kdTextBox.Text = "1e-3"
        '
        '_kaTextBox
        '
        Me._kaTextBox.Location = New System.Drawing.Point(64, 159)
        Me._kaTextBox.Name = "_kaTextBox"
        Me._kaTextBox.Size = New System.Drawing.Size(40, 20)
        Me._kaTextBox.TabIndex = 12
        Me._kaTextBox.Text = "1e5"
        '
        '_bMaxTextBox
        '
        Me._bMaxTextBox.Location = New System.Drawing.Point(64, 135)
        Me._bMaxTextBox.Name = "_bMaxTextBox"
        Me._bMaxTextBox.Size = New System.Drawing.Size(40, 20)
        Me._bMaxTextBox.TabIndex = 10
        Me._bMaxTextBox.Text = "100"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(16, 210)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(40, 23)
        Me.Label11.TabIndex = 15
        Me.Label11.Text = "BI:"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(16, 186)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(40, 23)
        Me.Label10.TabIndex = 13
        Me.Label10.Text = "kd:"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(16, 162)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(40, 23)
        Me.Label9.TabIndex = 11
        Me.Label9.Text = "ka:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(16, 138)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(40, 23)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Bmax:"
        '
        '_retentionUnitLabel
        '
        Me._retentionUnitLabel.Location = New System.Drawing.Point(112, 86)
        Me._retentionUnitLabel.Name = "_retentionUnitLabel"
        Me._retentionUnitLabel.Size = New System.Drawing.Size(56, 23)
        Me._retentionUnitLabel.TabIndex = 7
        Me._retentionUnitLabel.Text = "seconds"
        '
        '_uptakeUnitLabel
        '
        Me._uptakeUnitLabel.Location = New System.Drawing.Point(112, 62)
        Me._uptakeUnitLabel.Name = "_uptakeUnitLabel"
        Me._uptakeUnitLabel.Size = New System.Drawing.Size(56, 23)
        Me._uptakeUnitLabel.TabIndex = 4
        Me._uptakeUnitLabel.Text = "seconds"
        '
        '_retentionTextBox
        '
        Me._retentionTextBox.Location = New System.Drawing.Point(64, 83)
        Me._retentionTextBox.Name = "_retentionTextBox"
        Me._retentionTextBox.Size = New System.Drawing.Size(40, 20)
        Me._retentionTextBox.TabIndex = 6
        Me._retentionTextBox.Text = "600"
        '
        '_uptakeTextBox
        '
        Me._uptakeTextBox.Location = New System.Drawing.Point(64, 59)
        Me._uptakeTextBox.Name = "_uptakeTextBox"
        Me._uptakeTextBox.Size = New System.Drawing.Size(40, 20)
        Me._uptakeTextBox.TabIndex = 3
        Me._uptakeTextBox.Text = "120"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 86)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 23)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Retention:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 23)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Uptake:"
        '
        '_separator2Panel
        '
        Me._separator2Panel.BackColor = System.Drawing.SystemColors.ControlDark
        Me._separator2Panel.Location = New System.Drawing.Point(8, 404)
        Me._separator2Panel.Name = "_separator2Panel"
        Me._separator2Panel.Size = New System.Drawing.Size(160, 4)
        Me._separator2Panel.TabIndex = 39
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(8, 357)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(64, 23)
        Me.Label16.TabIndex = 29
        Me.Label16.Text = "Factor:"
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(8, 381)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(56, 23)
        Me.Label17.TabIndex = 31
        Me.Label17.Text = "# curves:"
        '
        'Label19
        '
        Me.Label19.Location = New System.Drawing.Point(80, 428)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(48, 23)
        Me.Label19.TabIndex = 35
        Me.Label19.Text = "%Bmax"
        '
        '_startBmaxLabel
        '
        Me._startBmaxLabel.Location = New System.Drawing.Point(64, 301)
        Me._startBmaxLabel.Name = "_startBmaxLabel"
        Me._startBmaxLabel.Size = New System.Drawing.Size(64, 23)
        Me._startBmaxLabel.TabIndex = 24
        Me._startBmaxLabel.Text = "1:st Bmax:"
        '
        '_separator1Panel
        '
        Me._separator1Panel.BackColor = System.Drawing.SystemColors.ControlDark
        Me._separator1Panel.Location = New System.Drawing.Point(8, 306)
        Me._separator1Panel.Name = "_separator1Panel"
        Me._separator1Panel.Size = New System.Drawing.Size(160, 4)
        Me._separator1Panel.TabIndex = 38
        '
        '_alignLabel
        '
        Me._alignLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._alignLabel.Location = New System.Drawing.Point(8, 412)
        Me._alignLabel.Name = "_alignLabel"
        Me._alignLabel.Size = New System.Drawing.Size(112, 23)
        Me._alignLabel.TabIndex = 33
        Me._alignLabel.Text = "3. Noise"
        '
        '_startConcLabel
        '
        Me._startConcLabel.Location = New System.Drawing.Point(8, 333)
        Me._startConcLabel.Name = "_startConcLabel"
        Me._startConcLabel.Size = New System.Drawing.Size(64, 23)
        Me._startConcLabel.TabIndex = 26
        Me._startConcLabel.Text = "1:st conc:"
        '
        '_splitLabel
        '
        Me._splitLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._splitLabel.Location = New System.Drawing.Point(8, 314)
        Me._splitLabel.Name = "_splitLabel"
        Me._splitLabel.Size = New System.Drawing.Size(100, 23)
        Me._splitLabel.TabIndex = 23
        Me._splitLabel.Text = "2. Concentrations"
        '
        '_helpButton
        '
        Me._helpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._helpButton.Location = New System.Drawing.Point(8, 494)
        Me._helpButton.Name = "_helpButton"
        Me._helpButton.Size = New System.Drawing.Size(75, 23)
        Me._helpButton.TabIndex = 5
        Me._helpButton.Text = "&Help"
        '
        'OpenSimulatedDataForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1008, 527)
        Me.Controls.Add(Me._helpButton)
        Me.Controls.Add(Me._curveGroupBox)
        Me.Controls.Add(Me._chartGroupBox)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1024, 562)
        Me.Name = "OpenSimulatedDataForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Data simulation"
        Me._chartGroupBox.ResumeLayout(False)
        Me._chartPanel.ResumeLayout(False)
        Me._listviewPanel.ResumeLayout(False)
        Me._listviewPanel.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me._axisPropertiesGroupbox.ResumeLayout(False)
        Me._axisPropertiesGroupbox.PerformLayout()
        Me._curveGroupBox.ResumeLayout(False)
        Me._curveGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
