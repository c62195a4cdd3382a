Partial Class RunPropertyForm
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

    Friend WithEvents _colorComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _colorLabel As System.Windows.Forms.Label
    Friend WithEvents _bottomPanel As System.Windows.Forms.Panel
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _curvesListViewEx As ListViewEx
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader

    Friend WithEvents ColumnHeader6 As System.Windows.Forms.ColumnHeader
    Friend WithEvents _curvesLabel As System.Windows.Forms.Label
    Friend WithEvents _copyButton As System.Windows.Forms.Button
    Friend WithEvents _splitter As GartelorSplitter
    Friend WithEvents _listViewEditTextbox As TextBoxEx
    Friend WithEvents _topPanel As System.Windows.Forms.Panel
    Friend WithEvents _runDescriptionTextBox As TextBoxEx
    Friend WithEvents _descriptionTextbox As TextBoxEx
    Friend WithEvents _descriptionLabel As System.Windows.Forms.Label
    Friend WithEvents _runNameLabel As System.Windows.Forms.Label
    Friend WithEvents _runListLabel As System.Windows.Forms.Label
    Friend WithEvents _runDescriptionLabel As System.Windows.Forms.Label
    Friend WithEvents _runListBox As System.Windows.Forms.ListBox
    Friend WithEvents _runPropertyGrid As System.Windows.Forms.PropertyGrid
    Friend WithEvents _nameLabel As System.Windows.Forms.Label
    Friend WithEvents _overlayDarkPanel As System.Windows.Forms.Panel
    Friend WithEvents _curvesChecklistContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents _fillColumnMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _NoPropertyLabel As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._bottomPanel = New System.Windows.Forms.Panel
        Me._curvesChecklistContextMenu = New System.Windows.Forms.ContextMenu
        Me._fillColumnMenuItem = New System.Windows.Forms.MenuItem
        Me._cancelButton = New System.Windows.Forms.Button
        Me._okButton = New System.Windows.Forms.Button
        Me._copyButton = New System.Windows.Forms.Button
        Me._curvesLabel = New System.Windows.Forms.Label
        Me._topPanel = New System.Windows.Forms.Panel
        Me._colorLabel = New System.Windows.Forms.Label
        Me._colorComboBox = New System.Windows.Forms.ComboBox
        Me._NoPropertyLabel = New System.Windows.Forms.Label
        Me._descriptionLabel = New System.Windows.Forms.Label
        Me._runNameLabel = New System.Windows.Forms.Label
        Me._runListLabel = New System.Windows.Forms.Label
        Me._runDescriptionLabel = New System.Windows.Forms.Label
        Me._runListBox = New System.Windows.Forms.ListBox
        Me._runPropertyGrid = New System.Windows.Forms.PropertyGrid
        Me._nameLabel = New System.Windows.Forms.Label
        Me._overlayDarkPanel = New System.Windows.Forms.Panel
        Me._runDescriptionTextBox = New TextBoxEx
        Me._descriptionTextbox = New TextBoxEx
        Me._splitter = New GartelorSplitter
        Me._listViewEditTextbox = New TextBoxEx
        Me._curvesListViewEx = New ListViewEx
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader6 = New System.Windows.Forms.ColumnHeader
        Me._bottomPanel.SuspendLayout()
        Me._topPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        '_bottomPanel
        '
        Me._bottomPanel.Controls.Add(Me._listViewEditTextbox)
        Me._bottomPanel.Controls.Add(Me._cancelButton)
        Me._bottomPanel.Controls.Add(Me._okButton)
        Me._bottomPanel.Controls.Add(Me._curvesListViewEx)
        Me._bottomPanel.Controls.Add(Me._copyButton)
        Me._bottomPanel.Controls.Add(Me._curvesLabel)
        Me._bottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._bottomPanel.Location = New System.Drawing.Point(0, 381)
        Me._bottomPanel.Name = "_bottomPanel"
        Me._bottomPanel.Size = New System.Drawing.Size(582, 184)
        Me._bottomPanel.TabIndex = 2
        '
        '_curvesChecklistContextMenu
        '
        Me._curvesChecklistContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._fillColumnMenuItem})
        '
        '_fillColumnMenuItem
        '
        Me._fillColumnMenuItem.Index = 0
        Me._fillColumnMenuItem.Text = "&Fill column with"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(420, 152)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 4
        Me._cancelButton.Text = "Cancel"
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(501, 152)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 5
        Me._okButton.Text = "OK"
        '
        '_copyButton
        '
        Me._copyButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._copyButton.Location = New System.Drawing.Point(7, 152)
        Me._copyButton.Name = "_copyButton"
        Me._copyButton.Size = New System.Drawing.Size(104, 23)
        Me._copyButton.TabIndex = 3
        Me._copyButton.Text = "C&opy to clipboard"
        '
        '_curvesLabel
        '
        Me._curvesLabel.Location = New System.Drawing.Point(7, 0)
        Me._curvesLabel.Name = "_curvesLabel"
        Me._curvesLabel.Size = New System.Drawing.Size(100, 16)
        Me._curvesLabel.TabIndex = 0
        Me._curvesLabel.Text = "Curves:"
        '
        '_topPanel
        '
        Me._topPanel.Controls.Add(Me._colorLabel)
        Me._topPanel.Controls.Add(Me._colorComboBox)
        Me._topPanel.Controls.Add(Me._NoPropertyLabel)
        Me._topPanel.Controls.Add(Me._runDescriptionTextBox)
        Me._topPanel.Controls.Add(Me._descriptionTextbox)
        Me._topPanel.Controls.Add(Me._descriptionLabel)
        Me._topPanel.Controls.Add(Me._runNameLabel)
        Me._topPanel.Controls.Add(Me._runListLabel)
        Me._topPanel.Controls.Add(Me._runDescriptionLabel)
        Me._topPanel.Controls.Add(Me._runListBox)
        Me._topPanel.Controls.Add(Me._runPropertyGrid)
        Me._topPanel.Controls.Add(Me._nameLabel)
        Me._topPanel.Controls.Add(Me._overlayDarkPanel)
        Me._topPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me._topPanel.Location = New System.Drawing.Point(0, 0)
        Me._topPanel.Name = "_topPanel"
        Me._topPanel.Size = New System.Drawing.Size(582, 376)
        Me._topPanel.TabIndex = 0
        '
        '_colorLabel
        '
        Me._colorLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._colorLabel.AutoSize = True
        Me._colorLabel.BackColor = System.Drawing.Color.Transparent
        Me._colorLabel.Location = New System.Drawing.Point(382, 8)
        Me._colorLabel.Name = "_colorLabel"
        Me._colorLabel.Size = New System.Drawing.Size(51, 13)
        Me._colorLabel.TabIndex = 2
        Me._colorLabel.Text = "Highlight:"
        '
        '_colorComboBox
        '
        Me._colorComboBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._colorComboBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me._colorComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._colorComboBox.FormattingEnabled = True
        Me._colorComboBox.Location = New System.Drawing.Point(439, 5)
        Me._colorComboBox.Name = "_colorComboBox"
        Me._colorComboBox.Size = New System.Drawing.Size(137, 21)
        Me._colorComboBox.Sorted = True
        Me._colorComboBox.TabIndex = 3
        '
        '_NoPropertyLabel
        '
        Me._NoPropertyLabel.BackColor = System.Drawing.Color.White
        Me._NoPropertyLabel.Location = New System.Drawing.Point(16, 304)
        Me._NoPropertyLabel.Name = "_NoPropertyLabel"
        Me._NoPropertyLabel.Size = New System.Drawing.Size(128, 15)
        Me._NoPropertyLabel.TabIndex = 11
        Me._NoPropertyLabel.Text = "No properties found"
        Me._NoPropertyLabel.Visible = False
        '
        '_descriptionLabel
        '
        Me._descriptionLabel.Location = New System.Drawing.Point(8, 32)
        Me._descriptionLabel.Name = "_descriptionLabel"
        Me._descriptionLabel.Size = New System.Drawing.Size(200, 16)
        Me._descriptionLabel.TabIndex = 4
        Me._descriptionLabel.Text = "Description:"
        '
        '_runNameLabel
        '
        Me._runNameLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._runNameLabel.Location = New System.Drawing.Point(8, 8)
        Me._runNameLabel.Name = "_runNameLabel"
        Me._runNameLabel.Size = New System.Drawing.Size(32, 16)
        Me._runNameLabel.TabIndex = 0
        Me._runNameLabel.Text = "Run:"
        '
        '_runListLabel
        '
        Me._runListLabel.BackColor = System.Drawing.SystemColors.ControlDark
        Me._runListLabel.Location = New System.Drawing.Point(8, 128)
        Me._runListLabel.Name = "_runListLabel"
        Me._runListLabel.Size = New System.Drawing.Size(176, 16)
        Me._runListLabel.TabIndex = 6
        Me._runListLabel.Text = "Contain runs:"
        '
        '_runDescriptionLabel
        '
        Me._runDescriptionLabel.BackColor = System.Drawing.SystemColors.ControlDark
        Me._runDescriptionLabel.Location = New System.Drawing.Point(8, 208)
        Me._runDescriptionLabel.Name = "_runDescriptionLabel"
        Me._runDescriptionLabel.Size = New System.Drawing.Size(168, 16)
        Me._runDescriptionLabel.TabIndex = 8
        Me._runDescriptionLabel.Text = "Run description:"
        '
        '_runListBox
        '
        Me._runListBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._runListBox.Location = New System.Drawing.Point(8, 144)
        Me._runListBox.MultiColumn = True
        Me._runListBox.Name = "_runListBox"
        Me._runListBox.Size = New System.Drawing.Size(566, 56)
        Me._runListBox.Sorted = True
        Me._runListBox.TabIndex = 7
        '
        '_runPropertyGrid
        '
        Me._runPropertyGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._runPropertyGrid.HelpVisible = False
        Me._runPropertyGrid.LineColor = System.Drawing.SystemColors.ScrollBar
        Me._runPropertyGrid.Location = New System.Drawing.Point(8, 296)
        Me._runPropertyGrid.Name = "_runPropertyGrid"
        Me._runPropertyGrid.Size = New System.Drawing.Size(566, 71)
        Me._runPropertyGrid.TabIndex = 10
        Me._runPropertyGrid.ToolbarVisible = False
        '
        '_nameLabel
        '
        Me._nameLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._nameLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._nameLabel.Location = New System.Drawing.Point(40, 8)
        Me._nameLabel.Name = "_nameLabel"
        Me._nameLabel.Size = New System.Drawing.Size(351, 23)
        Me._nameLabel.TabIndex = 1
        Me._nameLabel.Text = "Name"
        '
        '_overlayDarkPanel
        '
        Me._overlayDarkPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._overlayDarkPanel.BackColor = System.Drawing.SystemColors.ControlDark
        Me._overlayDarkPanel.Location = New System.Drawing.Point(0, 120)
        Me._overlayDarkPanel.Name = "_overlayDarkPanel"
        Me._overlayDarkPanel.Size = New System.Drawing.Size(582, 255)
        Me._overlayDarkPanel.TabIndex = 4
        '
        '_runDescriptionTextBox
        '
        Me._runDescriptionTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._runDescriptionTextBox.Location = New System.Drawing.Point(8, 224)
        Me._runDescriptionTextBox.Multiline = True
        Me._runDescriptionTextBox.Name = "_runDescriptionTextBox"
        Me._runDescriptionTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me._runDescriptionTextBox.Size = New System.Drawing.Size(566, 64)
        Me._runDescriptionTextBox.TabIndex = 9
        Me._runDescriptionTextBox.Text = "Description..."
        '
        '_descriptionTextbox
        '
        Me._descriptionTextbox.AcceptsReturn = True
        Me._descriptionTextbox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._descriptionTextbox.Location = New System.Drawing.Point(8, 48)
        Me._descriptionTextbox.MaxLength = 132767
        Me._descriptionTextbox.Multiline = True
        Me._descriptionTextbox.Name = "_descriptionTextbox"
        Me._descriptionTextbox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me._descriptionTextbox.Size = New System.Drawing.Size(566, 64)
        Me._descriptionTextbox.TabIndex = 5
        Me._descriptionTextbox.Text = "Description..."
        '
        '_splitter
        '
        Me._splitter.Cursor = System.Windows.Forms.Cursors.HSplit
        Me._splitter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me._splitter.Location = New System.Drawing.Point(0, 376)
        Me._splitter.MinExtra = 50
        Me._splitter.MinSize = 92
        Me._splitter.Name = "_splitter"
        Me._splitter.Size = New System.Drawing.Size(582, 5)
        Me._splitter.TabIndex = 1
        Me._splitter.TabStop = False
        '
        '_listViewEditTextbox
        '
        Me._listViewEditTextbox.AcceptsReturn = True
        Me._listViewEditTextbox.ContextMenu = Me._curvesChecklistContextMenu
        Me._listViewEditTextbox.Location = New System.Drawing.Point(264, 80)
        Me._listViewEditTextbox.Name = "_listViewEditTextbox"
        Me._listViewEditTextbox.Size = New System.Drawing.Size(112, 20)
        Me._listViewEditTextbox.TabIndex = 2
        Me._listViewEditTextbox.Visible = False
        '
        '_curvesListViewEx
        '
        Me._curvesListViewEx.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._curvesListViewEx.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5, Me.ColumnHeader6})
        Me._curvesListViewEx.ContextMenu = Me._curvesChecklistContextMenu
        Me._curvesListViewEx.DoubleClickActivation = False
        Me._curvesListViewEx.Editable = True
        Me._curvesListViewEx.FullRowSelect = True
        Me._curvesListViewEx.GridLines = True
        Me._curvesListViewEx.HideSelection = False
        Me._curvesListViewEx.Location = New System.Drawing.Point(8, 16)
        Me._curvesListViewEx.Name = "_curvesListViewEx"
        Me._curvesListViewEx.ShowCopyToClipboardMenu = True
        Me._curvesListViewEx.Size = New System.Drawing.Size(566, 128)
        Me._curvesListViewEx.TabIndex = 1
        Me._curvesListViewEx.UseCompatibleStateImageBehavior = False
        Me._curvesListViewEx.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Name"
        Me.ColumnHeader1.Width = 85
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Ligand"
        Me.ColumnHeader2.Width = 81
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Ligand conc.(M)"
        Me.ColumnHeader3.Width = 115
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Target"
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Source"
        Me.ColumnHeader5.Width = 73
        '
        'ColumnHeader6
        '
        Me.ColumnHeader6.Text = "Curve description"
        Me.ColumnHeader6.Width = 136
        '
        'RunPropertyForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(582, 565)
        Me.ControlBox = False
        Me.Controls.Add(Me._topPanel)
        Me.Controls.Add(Me._splitter)
        Me.Controls.Add(Me._bottomPanel)
        Me.MinimumSize = New System.Drawing.Size(300, 340)
        Me.Name = "RunPropertyForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Properties"
        Me._bottomPanel.ResumeLayout(False)
        Me._bottomPanel.PerformLayout()
        Me._topPanel.ResumeLayout(False)
        Me._topPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
