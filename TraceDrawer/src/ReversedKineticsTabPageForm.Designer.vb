Partial Public Class ReversedKineticsTabPageForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        RemoveHandler _reversedKineticsItem.IMainGUI.CurveSelectionChanged, AddressOf OnCurveSelectionChanged
        RemoveHandler _reversedKineticsItem.IMainGUI.CurveVisibilityChanged, AddressOf OnCurveVisibilityChanged

        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents _residualsButton As System.Windows.Forms.Button
    Friend WithEvents _wizardButton As System.Windows.Forms.Button
    Friend WithEvents _saveParameterContextMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents _removeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents _fitBICheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _evalTabControl As System.Windows.Forms.TabControl
    Friend WithEvents _resultListView As ListViewEx
    Friend WithEvents _resultColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _valueColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _fitButton As System.Windows.Forms.Button
    Friend WithEvents _kineticsTabPage As System.Windows.Forms.TabPage
    Friend WithEvents _modelComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _concentrationListView As ListViewEx
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents _addConcButton As System.Windows.Forms.Button
    Friend WithEvents _cutDataButton As System.Windows.Forms.Button
    Friend WithEvents _clearButton As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents _deleteConcMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _concentrationListviewContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _concentrationsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _cutModelLabel As System.Windows.Forms.Label
    Friend WithEvents _concentrationsLabel As System.Windows.Forms.Label
    Friend WithEvents _nextButton As System.Windows.Forms.Button
    Friend WithEvents _backButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _modelLabel As System.Windows.Forms.Label
    Friend WithEvents _enterCurveConMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _fitArgumentsButton As System.Windows.Forms.Button
    Friend WithEvents _finalizeButton As System.Windows.Forms.Button
    Friend WithEvents _timeTextBox As TextBoxEx
    Friend WithEvents _cutStartTextBox As TextBoxEx
    Friend WithEvents _cutEndTextBox As TextBoxEx
    Friend WithEvents _concentrationTextBox As TextBoxEx
    Friend WithEvents _concentrationListViewEditTextBox As TextBoxEx
    Friend WithEvents _cutCollapsiblePanel As CollapsiblePanel
    Friend WithEvents _fitGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _kineticToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents _showErrorCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents _fitLabel As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents _modelGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents _kdTextBoxEx As TextBoxEx
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents _kaTextBoxEx As TextBoxEx
    Friend WithEvents _back2Button As System.Windows.Forms.Button
    Friend WithEvents _next2Button As System.Windows.Forms.Button
    Friend WithEvents _bMax2TextBoxEx As TextBoxEx
    Friend WithEvents _bmaxLabel As System.Windows.Forms.Label
    Friend WithEvents _bMaxTextBoxEx As TextBoxEx
    Friend WithEvents _kd2TextBoxEx As TextBoxEx
    Friend WithEvents _ka2TextBoxEx As TextBoxEx
    Friend WithEvents _interaction2Label As System.Windows.Forms.Label
    Friend WithEvents _interaction1Label As System.Windows.Forms.Label
    Friend WithEvents _savedParametersComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents _storeButton As System.Windows.Forms.Button
    Friend WithEvents _openButton As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me._evalTabControl = New System.Windows.Forms.TabControl
        Me._kineticsTabPage = New System.Windows.Forms.TabPage
        Me._modelGroupBox = New System.Windows.Forms.GroupBox
        Me._fitBICheckBox = New System.Windows.Forms.CheckBox
        Me._storeButton = New System.Windows.Forms.Button
        Me._openButton = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me._savedParametersComboBox = New System.Windows.Forms.ComboBox
        Me._saveParameterContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me._removeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me._interaction2Label = New System.Windows.Forms.Label
        Me._interaction1Label = New System.Windows.Forms.Label
        Me._bMax2TextBoxEx = New TextBoxEx
        Me._bmaxLabel = New System.Windows.Forms.Label
        Me._bMaxTextBoxEx = New TextBoxEx
        Me._kd2TextBoxEx = New TextBoxEx
        Me._ka2TextBoxEx = New TextBoxEx
        Me._back2Button = New System.Windows.Forms.Button
        Me._next2Button = New System.Windows.Forms.Button
        Me.Label11 = New System.Windows.Forms.Label
        Me._kdTextBoxEx = New TextBoxEx
        Me.Label9 = New System.Windows.Forms.Label
        Me._kaTextBoxEx = New TextBoxEx
        Me._modelComboBox = New System.Windows.Forms.ComboBox
        Me._fitArgumentsButton = New System.Windows.Forms.Button
        Me._modelLabel = New System.Windows.Forms.Label
        Me._fitLabel = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me._finalizeButton = New System.Windows.Forms.Button
        Me._concentrationsGroupBox = New System.Windows.Forms.GroupBox
        Me._wizardButton = New System.Windows.Forms.Button
        Me._nextButton = New System.Windows.Forms.Button
        Me._concentrationListViewEditTextBox = New TextBoxEx
        Me._timeTextBox = New TextBoxEx
        Me._concentrationTextBox = New TextBoxEx
        Me._addConcButton = New System.Windows.Forms.Button
        Me._concentrationListView = New ListViewEx
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me._concentrationListviewContextMenu = New System.Windows.Forms.ContextMenu
        Me._enterCurveConMenuItem = New System.Windows.Forms.MenuItem
        Me._deleteConcMenuItem = New System.Windows.Forms.MenuItem
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me._fitGroupBox = New System.Windows.Forms.GroupBox
        Me._residualsButton = New System.Windows.Forms.Button
        Me._backButton = New System.Windows.Forms.Button
        Me._fitButton = New System.Windows.Forms.Button
        Me._clearButton = New System.Windows.Forms.Button
        Me._resultListView = New ListViewEx
        Me._resultColumnHeader = New System.Windows.Forms.ColumnHeader
        Me._valueColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.Label4 = New System.Windows.Forms.Label
        Me._showErrorCheckBox = New System.Windows.Forms.CheckBox
        Me._cutModelLabel = New System.Windows.Forms.Label
        Me._concentrationsLabel = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me._cutCollapsiblePanel = New CollapsiblePanel
        Me._cutEndTextBox = New TextBoxEx
        Me._cutDataButton = New System.Windows.Forms.Button
        Me._cutStartTextBox = New TextBoxEx
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me._kineticToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me._evalTabControl.SuspendLayout()
        Me._kineticsTabPage.SuspendLayout()
        Me._modelGroupBox.SuspendLayout()
        Me._saveParameterContextMenuStrip.SuspendLayout()
        Me._concentrationsGroupBox.SuspendLayout()
        Me._fitGroupBox.SuspendLayout()
        Me._cutCollapsiblePanel.SuspendLayout()
        Me.SuspendLayout()
        '
        '_evalTabControl
        '
        Me._evalTabControl.Controls.Add(Me._kineticsTabPage)
        Me._evalTabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me._evalTabControl.Location = New System.Drawing.Point(0, 0)
        Me._evalTabControl.Name = "_evalTabControl"
        Me._evalTabControl.SelectedIndex = 0
        Me._evalTabControl.Size = New System.Drawing.Size(976, 206)
        Me._evalTabControl.TabIndex = 0
        '
        '_kineticsTabPage
        '
        Me._kineticsTabPage.Controls.Add(Me._modelGroupBox)
        Me._kineticsTabPage.Controls.Add(Me._fitLabel)
        Me._kineticsTabPage.Controls.Add(Me.Label10)
        Me._kineticsTabPage.Controls.Add(Me._finalizeButton)
        Me._kineticsTabPage.Controls.Add(Me._concentrationsGroupBox)
        Me._kineticsTabPage.Controls.Add(Me._fitGroupBox)
        Me._kineticsTabPage.Controls.Add(Me._cutModelLabel)
        Me._kineticsTabPage.Controls.Add(Me._concentrationsLabel)
        Me._kineticsTabPage.Controls.Add(Me.Label1)
        Me._kineticsTabPage.Controls.Add(Me.Label2)
        Me._kineticsTabPage.Controls.Add(Me._cutCollapsiblePanel)
        Me._kineticsTabPage.Location = New System.Drawing.Point(4, 22)
        Me._kineticsTabPage.Name = "_kineticsTabPage"
        Me._kineticsTabPage.Size = New System.Drawing.Size(968, 180)
        Me._kineticsTabPage.TabIndex = 0
        Me._kineticsTabPage.Text = "Reversed kinetics evaluation"
        '
        '_modelGroupBox
        '
        Me._modelGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._modelGroupBox.Controls.Add(Me._fitBICheckBox)
        Me._modelGroupBox.Controls.Add(Me._storeButton)
        Me._modelGroupBox.Controls.Add(Me._openButton)
        Me._modelGroupBox.Controls.Add(Me.Label3)
        Me._modelGroupBox.Controls.Add(Me._savedParametersComboBox)
        Me._modelGroupBox.Controls.Add(Me._interaction2Label)
        Me._modelGroupBox.Controls.Add(Me._interaction1Label)
        Me._modelGroupBox.Controls.Add(Me._bMax2TextBoxEx)
        Me._modelGroupBox.Controls.Add(Me._bmaxLabel)
        Me._modelGroupBox.Controls.Add(Me._bMaxTextBoxEx)
        Me._modelGroupBox.Controls.Add(Me._kd2TextBoxEx)
        Me._modelGroupBox.Controls.Add(Me._ka2TextBoxEx)
        Me._modelGroupBox.Controls.Add(Me._back2Button)
        Me._modelGroupBox.Controls.Add(Me._next2Button)
        Me._modelGroupBox.Controls.Add(Me.Label11)
        Me._modelGroupBox.Controls.Add(Me._kdTextBoxEx)
        Me._modelGroupBox.Controls.Add(Me.Label9)
        Me._modelGroupBox.Controls.Add(Me._kaTextBoxEx)
        Me._modelGroupBox.Controls.Add(Me._modelComboBox)
        Me._modelGroupBox.Controls.Add(Me._fitArgumentsButton)
        Me._modelGroupBox.Controls.Add(Me._modelLabel)
        Me._modelGroupBox.Location = New System.Drawing.Point(290, 28)
        Me._modelGroupBox.Name = "_modelGroupBox"
        Me._modelGroupBox.Size = New System.Drawing.Size(538, 144)
        Me._modelGroupBox.TabIndex = 7
        Me._modelGroupBox.TabStop = False
        Me._modelGroupBox.Text = "Fit model"
        '
        '_fitBICheckBox
        '
        Me._fitBICheckBox.AutoSize = True
        Me._fitBICheckBox.Location = New System.Drawing.Point(218, 119)
        Me._fitBICheckBox.Name = "_fitBICheckBox"
        Me._fitBICheckBox.Size = New System.Drawing.Size(50, 17)
        Me._fitBICheckBox.TabIndex = 10
        Me._fitBICheckBox.Text = "Fit BI"
        Me._fitBICheckBox.UseVisualStyleBackColor = True
        '
        '_storeButton
        '
        Me._storeButton.Location = New System.Drawing.Point(428, 64)
        Me._storeButton.Name = "_storeButton"
        Me._storeButton.Size = New System.Drawing.Size(63, 23)
        Me._storeButton.TabIndex = 18
        Me._storeButton.Text = "Store"
        Me._storeButton.UseVisualStyleBackColor = True
        '
        '_openButton
        '
        Me._openButton.Location = New System.Drawing.Point(359, 64)
        Me._openButton.Name = "_openButton"
        Me._openButton.Size = New System.Drawing.Size(63, 23)
        Me._openButton.TabIndex = 17
        Me._openButton.Text = "Get"
        Me._openButton.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(356, 22)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 13)
        Me.Label3.TabIndex = 15
        Me.Label3.Text = "Saved parameters:"
        '
        '_savedParametersComboBox
        '
        Me._savedParametersComboBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me._savedParametersComboBox.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me._savedParametersComboBox.ContextMenuStrip = Me._saveParameterContextMenuStrip
        Me._savedParametersComboBox.Location = New System.Drawing.Point(359, 40)
        Me._savedParametersComboBox.Name = "_savedParametersComboBox"
        Me._savedParametersComboBox.Size = New System.Drawing.Size(132, 21)
        Me._savedParametersComboBox.Sorted = True
        Me._savedParametersComboBox.TabIndex = 16
        '
        '_saveParameterContextMenuStrip
        '
        Me._saveParameterContextMenuStrip.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._removeToolStripMenuItem})
        Me._saveParameterContextMenuStrip.Name = "_saveParameterContextMenuStrip"
        Me._saveParameterContextMenuStrip.Size = New System.Drawing.Size(118, 26)
        '
        '_removeToolStripMenuItem
        '
        Me._removeToolStripMenuItem.Name = "_removeToolStripMenuItem"
        Me._removeToolStripMenuItem.Size = New System.Drawing.Size(117, 22)
        Me._removeToolStripMenuItem.Text = "&Remove"
        '
        '_interaction2Label
        '
        Me._interaction2Label.AutoSize = True
        Me._interaction2Label.Location = New System.Drawing.Point(281, 22)
        Me._interaction2Label.Name = "_interaction2Label"
        Me._interaction2Label.Size = New System.Drawing.Size(66, 13)
        Me._interaction2Label.TabIndex = 11
        Me._interaction2Label.Text = "Interaction 2"
        '
        '_interaction1Label
        '
        Me._interaction1Label.AutoSize = True
        Me._interaction1Label.Location = New System.Drawing.Point(215, 22)
        Me._interaction1Label.Name = "_interaction1Label"
        Me._interaction1Label.Size = New System.Drawing.Size(66, 13)
        Me._interaction1Label.TabIndex = 3
        Me._interaction1Label.Text = "Interaction 1"
        '
        '_bMax2TextBoxEx
        '
        Me._bMax2TextBoxEx.Location = New System.Drawing.Point(284, 93)
        Me._bMax2TextBoxEx.Name = "_bMax2TextBoxEx"
        Me._bMax2TextBoxEx.Size = New System.Drawing.Size(60, 20)
        Me._bMax2TextBoxEx.TabIndex = 14
        '
        '_bmaxLabel
        '
        Me._bmaxLabel.AutoSize = True
        Me._bmaxLabel.Location = New System.Drawing.Point(173, 96)
        Me._bmaxLabel.Name = "_bmaxLabel"
        Me._bmaxLabel.Size = New System.Drawing.Size(39, 13)
        Me._bmaxLabel.TabIndex = 8
        Me._bmaxLabel.Text = "B max:"
        '
        '_bMaxTextBoxEx
        '
        Me._bMaxTextBoxEx.Location = New System.Drawing.Point(218, 93)
        Me._bMaxTextBoxEx.Name = "_bMaxTextBoxEx"
        Me._bMaxTextBoxEx.Size = New System.Drawing.Size(60, 20)
        Me._bMaxTextBoxEx.TabIndex = 9
        '
        '_kd2TextBoxEx
        '
        Me._kd2TextBoxEx.Location = New System.Drawing.Point(284, 66)
        Me._kd2TextBoxEx.Name = "_kd2TextBoxEx"
        Me._kd2TextBoxEx.Size = New System.Drawing.Size(60, 20)
        Me._kd2TextBoxEx.TabIndex = 13
        '
        '_ka2TextBoxEx
        '
        Me._ka2TextBoxEx.Location = New System.Drawing.Point(284, 40)
        Me._ka2TextBoxEx.Name = "_ka2TextBoxEx"
        Me._ka2TextBoxEx.Size = New System.Drawing.Size(60, 20)
        Me._ka2TextBoxEx.TabIndex = 12
        '
        '_back2Button
        '
        Me._back2Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._back2Button.Location = New System.Drawing.Point(388, 111)
        Me._back2Button.Name = "_back2Button"
        Me._back2Button.Size = New System.Drawing.Size(72, 23)
        Me._back2Button.TabIndex = 19
        Me._back2Button.Text = "&Back"
        '
        '_next2Button
        '
        Me._next2Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._next2Button.Location = New System.Drawing.Point(459, 111)
        Me._next2Button.Name = "_next2Button"
        Me._next2Button.Size = New System.Drawing.Size(72, 23)
        Me._next2Button.TabIndex = 20
        Me._next2Button.Text = "&Next"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(190, 69)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(22, 13)
        Me.Label11.TabIndex = 6
        Me.Label11.Text = "kd:"
        '
        '_kdTextBoxEx
        '
        Me._kdTextBoxEx.Location = New System.Drawing.Point(218, 66)
        Me._kdTextBoxEx.Name = "_kdTextBoxEx"
        Me._kdTextBoxEx.Size = New System.Drawing.Size(60, 20)
        Me._kdTextBoxEx.TabIndex = 7
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(190, 43)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(22, 13)
        Me.Label9.TabIndex = 4
        Me.Label9.Text = "ka:"
        '
        '_kaTextBoxEx
        '
        Me._kaTextBoxEx.Location = New System.Drawing.Point(218, 40)
        Me._kaTextBoxEx.Name = "_kaTextBoxEx"
        Me._kaTextBoxEx.Size = New System.Drawing.Size(60, 20)
        Me._kaTextBoxEx.TabIndex = 5
        '
        '_modelComboBox
        '
        Me._modelComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._modelComboBox.Location = New System.Drawing.Point(10, 19)
        Me._modelComboBox.Name = "_modelComboBox"
        Me._modelComboBox.Size = New System.Drawing.Size(174, 21)
        Me._modelComboBox.TabIndex = 0
        Me._kineticToolTip.SetToolTip(Me._modelComboBox, "Select fit model")
        '
        '_fitArgumentsButton
        '
        Me._fitArgumentsButton.Location = New System.Drawing.Point(10, 111)
        Me._fitArgumentsButton.Name = "_fitArgumentsButton"
        Me._fitArgumentsButton.Size = New System.Drawing.Size(72, 23)
        Me._fitArgumentsButton.TabIndex = 2
        Me._fitArgumentsButton.Text = "Sett&ings"
        Me._kineticToolTip.SetToolTip(Me._fitArgumentsButton, "Edit the argument for the fit model")
        Me._fitArgumentsButton.Visible = False
        '
        '_modelLabel
        '
        Me._modelLabel.Location = New System.Drawing.Point(10, 43)
        Me._modelLabel.Name = "_modelLabel"
        Me._modelLabel.Size = New System.Drawing.Size(160, 48)
        Me._modelLabel.TabIndex = 1
        Me._modelLabel.Text = "The one to one model...tg rt hrth rh rh rtt hr hrh  rth r h r hrr th rh rt hrt"
        '
        '_fitLabel
        '
        Me._fitLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._fitLabel.Location = New System.Drawing.Point(432, 8)
        Me._fitLabel.Name = "_fitLabel"
        Me._fitLabel.Size = New System.Drawing.Size(45, 23)
        Me._fitLabel.TabIndex = 5
        Me._fitLabel.Text = "Fit"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(419, 8)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(16, 16)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "-"
        '
        '_finalizeButton
        '
        Me._finalizeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._finalizeButton.Location = New System.Drawing.Point(888, 8)
        Me._finalizeButton.Name = "_finalizeButton"
        Me._finalizeButton.Size = New System.Drawing.Size(72, 23)
        Me._finalizeButton.TabIndex = 10
        Me._finalizeButton.Text = "&Finalize"
        Me._kineticToolTip.SetToolTip(Me._finalizeButton, "Make the evaluation read-only and possible to add to a summary")
        '
        '_concentrationsGroupBox
        '
        Me._concentrationsGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._concentrationsGroupBox.Controls.Add(Me._wizardButton)
        Me._concentrationsGroupBox.Controls.Add(Me._nextButton)
        Me._concentrationsGroupBox.Controls.Add(Me._concentrationListViewEditTextBox)
        Me._concentrationsGroupBox.Controls.Add(Me._timeTextBox)
        Me._concentrationsGroupBox.Controls.Add(Me._concentrationTextBox)
        Me._concentrationsGroupBox.Controls.Add(Me._addConcButton)
        Me._concentrationsGroupBox.Controls.Add(Me._concentrationListView)
        Me._concentrationsGroupBox.Controls.Add(Me.Label5)
        Me._concentrationsGroupBox.Controls.Add(Me.Label6)
        Me._concentrationsGroupBox.Location = New System.Drawing.Point(8, 32)
        Me._concentrationsGroupBox.Name = "_concentrationsGroupBox"
        Me._concentrationsGroupBox.Size = New System.Drawing.Size(320, 144)
        Me._concentrationsGroupBox.TabIndex = 6
        Me._concentrationsGroupBox.TabStop = False
        Me._concentrationsGroupBox.Text = "Concentration factors"
        '
        '_wizardButton
        '
        Me._wizardButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._wizardButton.Location = New System.Drawing.Point(237, 24)
        Me._wizardButton.Name = "_wizardButton"
        Me._wizardButton.Size = New System.Drawing.Size(75, 23)
        Me._wizardButton.TabIndex = 7
        Me._wizardButton.Text = "&Wizard"
        Me._wizardButton.UseVisualStyleBackColor = True
        Me._wizardButton.Visible = False
        '
        '_nextButton
        '
        Me._nextButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._nextButton.Location = New System.Drawing.Point(240, 112)
        Me._nextButton.Name = "_nextButton"
        Me._nextButton.Size = New System.Drawing.Size(72, 23)
        Me._nextButton.TabIndex = 8
        Me._nextButton.Text = "&Next"
        '
        '_concentrationListViewEditTextBox
        '
        Me._concentrationListViewEditTextBox.Location = New System.Drawing.Point(104, 48)
        Me._concentrationListViewEditTextBox.Name = "_concentrationListViewEditTextBox"
        Me._concentrationListViewEditTextBox.Size = New System.Drawing.Size(100, 20)
        Me._concentrationListViewEditTextBox.TabIndex = 6
        Me._concentrationListViewEditTextBox.Visible = False
        '
        '_timeTextBox
        '
        Me._timeTextBox.Location = New System.Drawing.Point(8, 40)
        Me._timeTextBox.Name = "_timeTextBox"
        Me._timeTextBox.Size = New System.Drawing.Size(80, 20)
        Me._timeTextBox.TabIndex = 1
        Me._kineticToolTip.SetToolTip(Me._timeTextBox, "Time of concentation change")
        '
        '_concentrationTextBox
        '
        Me._concentrationTextBox.Location = New System.Drawing.Point(8, 80)
        Me._concentrationTextBox.Name = "_concentrationTextBox"
        Me._concentrationTextBox.Size = New System.Drawing.Size(80, 20)
        Me._concentrationTextBox.TabIndex = 3
        Me._kineticToolTip.SetToolTip(Me._concentrationTextBox, "The concentration factor. The first non-zero factor must be 1.")
        '
        '_addConcButton
        '
        Me._addConcButton.Location = New System.Drawing.Point(8, 112)
        Me._addConcButton.Name = "_addConcButton"
        Me._addConcButton.Size = New System.Drawing.Size(80, 23)
        Me._addConcButton.TabIndex = 4
        Me._addConcButton.Text = "&Add change"
        Me._kineticToolTip.SetToolTip(Me._addConcButton, "Add the change to the selected curves")
        '
        '_concentrationListView
        '
        Me._concentrationListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._concentrationListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me._concentrationListView.ContextMenu = Me._concentrationListviewContextMenu
        Me._concentrationListView.DoubleClickActivation = False
        Me._concentrationListView.Editable = True
        Me._concentrationListView.FullRowSelect = True
        Me._concentrationListView.GridLines = True
        Me._concentrationListView.HideSelection = False
        Me._concentrationListView.Location = New System.Drawing.Point(96, 24)
        Me._concentrationListView.MultiSelect = False
        Me._concentrationListView.Name = "_concentrationListView"
        Me._concentrationListView.ShowCopyToClipboardMenu = True
        Me._concentrationListView.Size = New System.Drawing.Size(136, 112)
        Me._concentrationListView.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me._concentrationListView.TabIndex = 5
        Me._concentrationListView.UseCompatibleStateImageBehavior = False
        Me._concentrationListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Time"
        Me.ColumnHeader1.Width = 40
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Curve1 Conc"
        Me.ColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ColumnHeader2.Width = 88
        '
        '_concentrationListviewContextMenu
        '
        Me._concentrationListviewContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._enterCurveConMenuItem, Me._deleteConcMenuItem})
        '
        '_enterCurveConMenuItem
        '
        Me._enterCurveConMenuItem.Index = 0
        Me._enterCurveConMenuItem.Text = "&Use curve concentrations"
        '
        '_deleteConcMenuItem
        '
        Me._deleteConcMenuItem.Index = 1
        Me._deleteConcMenuItem.Text = "&Delete factor change"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 23)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "&Time point:"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 64)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(72, 23)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "&Factor:"
        '
        '_fitGroupBox
        '
        Me._fitGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._fitGroupBox.Controls.Add(Me._residualsButton)
        Me._fitGroupBox.Controls.Add(Me._backButton)
        Me._fitGroupBox.Controls.Add(Me._fitButton)
        Me._fitGroupBox.Controls.Add(Me._clearButton)
        Me._fitGroupBox.Controls.Add(Me._resultListView)
        Me._fitGroupBox.Controls.Add(Me.Label4)
        Me._fitGroupBox.Controls.Add(Me._showErrorCheckBox)
        Me._fitGroupBox.Location = New System.Drawing.Point(657, 32)
        Me._fitGroupBox.Name = "_fitGroupBox"
        Me._fitGroupBox.Size = New System.Drawing.Size(303, 144)
        Me._fitGroupBox.TabIndex = 8
        Me._fitGroupBox.TabStop = False
        Me._fitGroupBox.Text = "Fit"
        Me._fitGroupBox.Visible = False
        '
        '_residualsButton
        '
        Me._residualsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._residualsButton.Location = New System.Drawing.Point(225, 24)
        Me._residualsButton.Name = "_residualsButton"
        Me._residualsButton.Size = New System.Drawing.Size(72, 23)
        Me._residualsButton.TabIndex = 5
        Me._residualsButton.Text = "Residuals"
        Me._kineticToolTip.SetToolTip(Me._residualsButton, "Show the fit residuals.")
        Me._residualsButton.UseVisualStyleBackColor = True
        '
        '_backButton
        '
        Me._backButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._backButton.Location = New System.Drawing.Point(225, 111)
        Me._backButton.Name = "_backButton"
        Me._backButton.Size = New System.Drawing.Size(72, 23)
        Me._backButton.TabIndex = 6
        Me._backButton.Text = "&Back"
        '
        '_fitButton
        '
        Me._fitButton.Location = New System.Drawing.Point(6, 24)
        Me._fitButton.Name = "_fitButton"
        Me._fitButton.Size = New System.Drawing.Size(72, 23)
        Me._fitButton.TabIndex = 0
        Me._fitButton.Text = "&Fit"
        Me._kineticToolTip.SetToolTip(Me._fitButton, "Start the curve fit")
        '
        '_clearButton
        '
        Me._clearButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._clearButton.Location = New System.Drawing.Point(6, 111)
        Me._clearButton.Name = "_clearButton"
        Me._clearButton.Size = New System.Drawing.Size(72, 23)
        Me._clearButton.TabIndex = 1
        Me._clearButton.Text = "C&lear fit"
        Me._kineticToolTip.SetToolTip(Me._clearButton, "Clear the current fit")
        '
        '_resultListView
        '
        Me._resultListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._resultListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me._resultColumnHeader, Me._valueColumnHeader})
        Me._resultListView.DoubleClickActivation = False
        Me._resultListView.Editable = False
        Me._resultListView.FullRowSelect = True
        Me._resultListView.GridLines = True
        Me._resultListView.HideSelection = False
        Me._resultListView.Location = New System.Drawing.Point(84, 24)
        Me._resultListView.MultiSelect = False
        Me._resultListView.Name = "_resultListView"
        Me._resultListView.ShowCopyToClipboardMenu = True
        Me._resultListView.Size = New System.Drawing.Size(135, 112)
        Me._resultListView.TabIndex = 4
        Me._resultListView.UseCompatibleStateImageBehavior = False
        Me._resultListView.View = System.Windows.Forms.View.Details
        '
        '_resultColumnHeader
        '
        Me._resultColumnHeader.Text = "Curve name"
        Me._resultColumnHeader.Width = 70
        '
        '_valueColumnHeader
        '
        Me._valueColumnHeader.Text = "Result"
        Me._valueColumnHeader.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me._valueColumnHeader.Width = 50
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(84, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(45, 13)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Results:"
        '
        '_showErrorCheckBox
        '
        Me._showErrorCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._showErrorCheckBox.AutoSize = True
        Me._showErrorCheckBox.Location = New System.Drawing.Point(137, 7)
        Me._showErrorCheckBox.Name = "_showErrorCheckBox"
        Me._showErrorCheckBox.Size = New System.Drawing.Size(82, 17)
        Me._showErrorCheckBox.TabIndex = 3
        Me._showErrorCheckBox.Text = "Show errors"
        Me._kineticToolTip.SetToolTip(Me._showErrorCheckBox, "Show/hide the estimated errors for the fit parameters")
        '
        '_cutModelLabel
        '
        Me._cutModelLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._cutModelLabel.Location = New System.Drawing.Point(332, 8)
        Me._cutModelLabel.Name = "_cutModelLabel"
        Me._cutModelLabel.Size = New System.Drawing.Size(88, 23)
        Me._cutModelLabel.TabIndex = 3
        Me._cutModelLabel.Text = "Cut and model"
        '
        '_concentrationsLabel
        '
        Me._concentrationsLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._concentrationsLabel.Location = New System.Drawing.Point(185, 8)
        Me._concentrationsLabel.Name = "_concentrationsLabel"
        Me._concentrationsLabel.Size = New System.Drawing.Size(132, 23)
        Me._concentrationsLabel.TabIndex = 1
        Me._concentrationsLabel.Text = "Concentration factors"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(183, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Reversed kinetic evaluation steps:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(319, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(16, 16)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "-"
        '
        '_cutCollapsiblePanel
        '
        Me._cutCollapsiblePanel.AcceptButton = Nothing
        Me._cutCollapsiblePanel.Controls.Add(Me._cutEndTextBox)
        Me._cutCollapsiblePanel.Controls.Add(Me._cutDataButton)
        Me._cutCollapsiblePanel.Controls.Add(Me._cutStartTextBox)
        Me._cutCollapsiblePanel.Controls.Add(Me.Label7)
        Me._cutCollapsiblePanel.Controls.Add(Me.Label8)
        Me._cutCollapsiblePanel.EnabledCollapsibility = True
        Me._cutCollapsiblePanel.isMinimized = False
        Me._cutCollapsiblePanel.Location = New System.Drawing.Point(336, 37)
        Me._cutCollapsiblePanel.Name = "_cutCollapsiblePanel"
        Me._cutCollapsiblePanel.Size = New System.Drawing.Size(88, 139)
        Me._cutCollapsiblePanel.TabIndex = 7
        Me._cutCollapsiblePanel.Text = "Cut spikes"
        Me._kineticToolTip.SetToolTip(Me._cutCollapsiblePanel, "Remove curve spikes and other disturbances")
        '
        '_cutEndTextBox
        '
        Me._cutEndTextBox.Location = New System.Drawing.Point(8, 80)
        Me._cutEndTextBox.Name = "_cutEndTextBox"
        Me._cutEndTextBox.Size = New System.Drawing.Size(72, 20)
        Me._cutEndTextBox.TabIndex = 3
        Me._kineticToolTip.SetToolTip(Me._cutEndTextBox, "End of cut")
        '
        '_cutDataButton
        '
        Me._cutDataButton.Location = New System.Drawing.Point(10, 106)
        Me._cutDataButton.Name = "_cutDataButton"
        Me._cutDataButton.Size = New System.Drawing.Size(72, 23)
        Me._cutDataButton.TabIndex = 4
        Me._cutDataButton.Text = "&Cut data"
        Me._kineticToolTip.SetToolTip(Me._cutDataButton, "Cut the selected curves between the cursors")
        '
        '_cutStartTextBox
        '
        Me._cutStartTextBox.Location = New System.Drawing.Point(8, 40)
        Me._cutStartTextBox.Name = "_cutStartTextBox"
        Me._cutStartTextBox.Size = New System.Drawing.Size(72, 20)
        Me._cutStartTextBox.TabIndex = 1
        Me._kineticToolTip.SetToolTip(Me._cutStartTextBox, "Start of cut")
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(8, 64)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(72, 23)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "&End:"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 24)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(72, 23)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "&Start:"
        '
        'ReversedKineticsTabPageForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(976, 206)
        Me.Controls.Add(Me._evalTabControl)
        Me.Name = "ReversedKineticsTabPageForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "TabPageForm"
        Me._evalTabControl.ResumeLayout(False)
        Me._kineticsTabPage.ResumeLayout(False)
        Me._modelGroupBox.ResumeLayout(False)
        Me._modelGroupBox.PerformLayout()
        Me._saveParameterContextMenuStrip.ResumeLayout(False)
        Me._concentrationsGroupBox.ResumeLayout(False)
        Me._concentrationsGroupBox.PerformLayout()
        Me._fitGroupBox.ResumeLayout(False)
        Me._fitGroupBox.PerformLayout()
        Me._cutCollapsiblePanel.ResumeLayout(False)
        Me._cutCollapsiblePanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
