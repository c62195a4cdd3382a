Partial Class CompetitionFitDialog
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

   'NOTE: The following procedure is required by the Windows Form Designer
   'It can be modified using the Windows Form Designer.  
   'Do not modify it using the code editor.
   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      Me.components = New System.ComponentModel.Container()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CompetitionFitDialog))
      Me._modelLabel = New System.Windows.Forms.Label()
      Me._okButton = New System.Windows.Forms.Button()
      Me._cancelButton = New System.Windows.Forms.Button()
      Me._resetButton = New System.Windows.Forms.Button()
      Me._scopeGrid = New SourceGrid2.Grid()
      Me._globalGrid = New SourceGrid2.Grid()
      Me._localGrid = New SourceGrid2.Grid()
      Me._constantGrid = New SourceGrid2.Grid()
      Me._perSetGrid = New SourceGrid2.Grid()
      Me.Label1 = New System.Windows.Forms.Label()
      Me._globalLabel = New System.Windows.Forms.Label()
      Me._localLabel = New System.Windows.Forms.Label()
      Me._constantLabel = New System.Windows.Forms.Label()
      Me._perSetLabel = New System.Windows.Forms.Label()
      Me._createSetButton = New System.Windows.Forms.Button()
      Me.Label2 = New System.Windows.Forms.Label()
      Me._globalDescLabel = New System.Windows.Forms.Label()
      Me._localDescLabel = New System.Windows.Forms.Label()
      Me._constantDescLabel = New System.Windows.Forms.Label()
      Me._perSetDescLabel = New System.Windows.Forms.Label()
      Me._ToolTip = New System.Windows.Forms.ToolTip(Me.components)
      Me.Label3 = New System.Windows.Forms.Label()
      Me._createSetLabel = New System.Windows.Forms.Label()
      Me._validateTimer = New System.Windows.Forms.Timer(Me.components)
      Me.SuspendLayout()
      '
      '_modelLabel
      '
      Me._modelLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me._modelLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me._modelLabel.Location = New System.Drawing.Point(8, 8)
      Me._modelLabel.Name = "_modelLabel"
      Me._modelLabel.Size = New System.Drawing.Size(712, 23)
      Me._modelLabel.TabIndex = 0
      Me._modelLabel.Text = "Model"
      '
      '_okButton
      '
      Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me._okButton.Location = New System.Drawing.Point(645, 653)
      Me._okButton.Name = "_okButton"
      Me._okButton.Size = New System.Drawing.Size(75, 23)
      Me._okButton.TabIndex = 2
      Me._okButton.Text = "OK"
      '
      '_cancelButton
      '
      Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
      Me._cancelButton.Location = New System.Drawing.Point(564, 653)
      Me._cancelButton.Name = "_cancelButton"
      Me._cancelButton.Size = New System.Drawing.Size(75, 23)
      Me._cancelButton.TabIndex = 3
      Me._cancelButton.Text = "Cancel"
      '
      '_resetButton
      '
      Me._resetButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
      Me._resetButton.Location = New System.Drawing.Point(8, 653)
      Me._resetButton.Name = "_resetButton"
      Me._resetButton.Size = New System.Drawing.Size(75, 23)
      Me._resetButton.TabIndex = 4
      Me._resetButton.Text = "Set &defaults"
      Me._ToolTip.SetToolTip(Me._resetButton, "Restore all values to default.")
      '
      '_scopeGrid
      '
      Me._scopeGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me._scopeGrid.AutoSizeMinHeight = 10
      Me._scopeGrid.AutoSizeMinWidth = 10
      Me._scopeGrid.AutoStretchColumnsToFitWidth = False
      Me._scopeGrid.AutoStretchRowsToFitHeight = False
      Me._scopeGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me._scopeGrid.ContextMenuStyle = SourceGrid2.ContextMenuStyle.None
      Me._scopeGrid.CustomSort = False
      Me._scopeGrid.FocusStyle = CType(1, SourceGrid2.FocusStyle)
      Me._scopeGrid.GridToolTipActive = True
      Me._scopeGrid.Location = New System.Drawing.Point(88, 32)
      Me._scopeGrid.Name = "_scopeGrid"
      Me._scopeGrid.Size = New System.Drawing.Size(472, 112)
      Me._scopeGrid.SpecialKeys = SourceGrid2.GridSpecialKeys.[Default]
      Me._scopeGrid.TabIndex = 5
      Me._ToolTip.SetToolTip(Me._scopeGrid, "Scope defines how the fitted argument is shared between the curves.")
      '
      '_globalGrid
      '
      Me._globalGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me._globalGrid.AutoSizeMinHeight = 10
      Me._globalGrid.AutoSizeMinWidth = 10
      Me._globalGrid.AutoStretchColumnsToFitWidth = False
      Me._globalGrid.AutoStretchRowsToFitHeight = False
      Me._globalGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me._globalGrid.ContextMenuStyle = SourceGrid2.ContextMenuStyle.None
      Me._globalGrid.CustomSort = False
      Me._globalGrid.FocusStyle = CType(1, SourceGrid2.FocusStyle)
      Me._globalGrid.GridToolTipActive = True
      Me._globalGrid.Location = New System.Drawing.Point(88, 152)
      Me._globalGrid.Name = "_globalGrid"
      Me._globalGrid.Size = New System.Drawing.Size(632, 112)
      Me._globalGrid.SpecialKeys = SourceGrid2.GridSpecialKeys.[Default]
      Me._globalGrid.TabIndex = 6
      Me._ToolTip.SetToolTip(Me._globalGrid, "These arguments are fitted globally - the same value for all curves.")
      '
      '_localGrid
      '
      Me._localGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me._localGrid.AutoSizeMinHeight = 10
      Me._localGrid.AutoSizeMinWidth = 10
      Me._localGrid.AutoStretchColumnsToFitWidth = False
      Me._localGrid.AutoStretchRowsToFitHeight = False
      Me._localGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me._localGrid.ContextMenuStyle = SourceGrid2.ContextMenuStyle.None
      Me._localGrid.CustomSort = False
      Me._localGrid.FocusStyle = CType(1, SourceGrid2.FocusStyle)
      Me._localGrid.GridToolTipActive = True
      Me._localGrid.Location = New System.Drawing.Point(88, 272)
      Me._localGrid.Name = "_localGrid"
      Me._localGrid.Size = New System.Drawing.Size(632, 112)
      Me._localGrid.SpecialKeys = SourceGrid2.GridSpecialKeys.[Default]
      Me._localGrid.TabIndex = 7
      Me._ToolTip.SetToolTip(Me._localGrid, "These arguments are fitted locally - one value for each curve.")
      '
      '_constantGrid
      '
      Me._constantGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me._constantGrid.AutoSizeMinHeight = 10
      Me._constantGrid.AutoSizeMinWidth = 10
      Me._constantGrid.AutoStretchColumnsToFitWidth = False
      Me._constantGrid.AutoStretchRowsToFitHeight = False
      Me._constantGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me._constantGrid.ContextMenuStyle = SourceGrid2.ContextMenuStyle.None
      Me._constantGrid.CustomSort = False
      Me._constantGrid.FocusStyle = CType(1, SourceGrid2.FocusStyle)
      Me._constantGrid.GridToolTipActive = True
      Me._constantGrid.Location = New System.Drawing.Point(88, 392)
      Me._constantGrid.Name = "_constantGrid"
      Me._constantGrid.Size = New System.Drawing.Size(632, 112)
      Me._constantGrid.SpecialKeys = SourceGrid2.GridSpecialKeys.[Default]
      Me._constantGrid.TabIndex = 8
      Me._ToolTip.SetToolTip(Me._constantGrid, "These arguments are not fitted - one constant value for each curve.")
      '
      '_perSetGrid
      '
      Me._perSetGrid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me._perSetGrid.AutoSizeMinHeight = 10
      Me._perSetGrid.AutoSizeMinWidth = 10
      Me._perSetGrid.AutoStretchColumnsToFitWidth = False
      Me._perSetGrid.AutoStretchRowsToFitHeight = False
      Me._perSetGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me._perSetGrid.ContextMenuStyle = SourceGrid2.ContextMenuStyle.None
      Me._perSetGrid.CustomSort = False
      Me._perSetGrid.FocusStyle = SourceGrid2.FocusStyle.None
      Me._perSetGrid.GridToolTipActive = True
      Me._perSetGrid.Location = New System.Drawing.Point(88, 512)
      Me._perSetGrid.Name = "_perSetGrid"
      Me._perSetGrid.Size = New System.Drawing.Size(632, 136)
      Me._perSetGrid.SpecialKeys = SourceGrid2.GridSpecialKeys.[Default]
      Me._perSetGrid.TabIndex = 9
      Me._ToolTip.SetToolTip(Me._perSetGrid, "These arguments are fitted globally within each set - one value for each set of c" & _
              "urves.")
      '
      'Label1
      '
      Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label1.Location = New System.Drawing.Point(8, 32)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(64, 24)
      Me.Label1.TabIndex = 10
      Me.Label1.Text = "Scope"
      Me._ToolTip.SetToolTip(Me.Label1, "Scope defines how the fitted argument is shared between the curves.")
      '
      '_globalLabel
      '
      Me._globalLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me._globalLabel.Location = New System.Drawing.Point(8, 152)
      Me._globalLabel.Name = "_globalLabel"
      Me._globalLabel.Size = New System.Drawing.Size(64, 23)
      Me._globalLabel.TabIndex = 11
      Me._globalLabel.Text = "Global"
      Me._ToolTip.SetToolTip(Me._globalLabel, "These arguments are fitted globally - the same value for all curves.")
      '
      '_localLabel
      '
      Me._localLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me._localLabel.Location = New System.Drawing.Point(8, 272)
      Me._localLabel.Name = "_localLabel"
      Me._localLabel.Size = New System.Drawing.Size(64, 23)
      Me._localLabel.TabIndex = 12
      Me._localLabel.Text = "Local"
      Me._ToolTip.SetToolTip(Me._localLabel, "These arguments are fitted locally - one value for each curve.")
      '
      '_constantLabel
      '
      Me._constantLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me._constantLabel.Location = New System.Drawing.Point(8, 392)
      Me._constantLabel.Name = "_constantLabel"
      Me._constantLabel.Size = New System.Drawing.Size(64, 23)
      Me._constantLabel.TabIndex = 13
      Me._constantLabel.Text = "Constant"
      Me._ToolTip.SetToolTip(Me._constantLabel, "These arguments are not fitted - one constant value for each curve.")
      '
      '_perSetLabel
      '
      Me._perSetLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me._perSetLabel.Location = New System.Drawing.Point(8, 512)
      Me._perSetLabel.Name = "_perSetLabel"
      Me._perSetLabel.Size = New System.Drawing.Size(64, 23)
      Me._perSetLabel.TabIndex = 14
      Me._perSetLabel.Text = "Per set"
      Me._ToolTip.SetToolTip(Me._perSetLabel, "These arguments are fitted globally within each set - one value for each set of c" & _
              "urves.")
      '
      '_createSetButton
      '
      Me._createSetButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
      Me._createSetButton.Location = New System.Drawing.Point(7, 624)
      Me._createSetButton.Name = "_createSetButton"
      Me._createSetButton.Size = New System.Drawing.Size(75, 23)
      Me._createSetButton.TabIndex = 15
      Me._createSetButton.Text = "Define &set"
      Me._ToolTip.SetToolTip(Me._createSetButton, "Select a number of columns to define a set.")
      '
      'Label2
      '
      Me.Label2.Location = New System.Drawing.Point(8, 48)
      Me.Label2.Name = "Label2"
      Me.Label2.Size = New System.Drawing.Size(80, 40)
      Me.Label2.TabIndex = 16
      Me.Label2.Text = "The scope of the fitted argument."
      Me._ToolTip.SetToolTip(Me.Label2, "Scope defines how the fitted argument is shared between the curves.")
      '
      '_globalDescLabel
      '
      Me._globalDescLabel.Location = New System.Drawing.Point(8, 168)
      Me._globalDescLabel.Name = "_globalDescLabel"
      Me._globalDescLabel.Size = New System.Drawing.Size(80, 48)
      Me._globalDescLabel.TabIndex = 17
      Me._globalDescLabel.Text = "One start value for all curves."
      Me._ToolTip.SetToolTip(Me._globalDescLabel, "These arguments are fitted globally - the same value for all curves.")
      '
      '_localDescLabel
      '
      Me._localDescLabel.Location = New System.Drawing.Point(8, 288)
      Me._localDescLabel.Name = "_localDescLabel"
      Me._localDescLabel.Size = New System.Drawing.Size(80, 48)
      Me._localDescLabel.TabIndex = 18
      Me._localDescLabel.Text = "One start value for each curve."
      Me._ToolTip.SetToolTip(Me._localDescLabel, "These arguments are fitted locally - one value for each curve.")
      '
      '_constantDescLabel
      '
      Me._constantDescLabel.Location = New System.Drawing.Point(8, 408)
      Me._constantDescLabel.Name = "_constantDescLabel"
      Me._constantDescLabel.Size = New System.Drawing.Size(80, 48)
      Me._constantDescLabel.TabIndex = 19
      Me._constantDescLabel.Text = "One constant value for each curve."
      Me._ToolTip.SetToolTip(Me._constantDescLabel, "These arguments are not fitted - one constant value for each curve.")
      '
      '_perSetDescLabel
      '
      Me._perSetDescLabel.Location = New System.Drawing.Point(8, 528)
      Me._perSetDescLabel.Name = "_perSetDescLabel"
      Me._perSetDescLabel.Size = New System.Drawing.Size(80, 40)
      Me._perSetDescLabel.TabIndex = 20
      Me._perSetDescLabel.Text = "One start value for each set of curves."
      Me._ToolTip.SetToolTip(Me._perSetDescLabel, "These arguments are fitted globally within each set - one value for each set of c" & _
              "urves.")
      '
      'Label3
      '
      Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
      Me.Label3.Location = New System.Drawing.Point(568, 32)
      Me.Label3.Name = "Label3"
      Me.Label3.Size = New System.Drawing.Size(144, 64)
      Me.Label3.TabIndex = 22
      Me.Label3.Text = "NOTE: Select argument with mouse and use arrow keys to change value and Enter key" & _
          " to end edit."
      Me._ToolTip.SetToolTip(Me.Label3, "Click cell to edit, use up/down arrow keys to change value and Enter key to end e" & _
              "dit.")
      '
      '_createSetLabel
      '
      Me._createSetLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
      Me._createSetLabel.Location = New System.Drawing.Point(8, 586)
      Me._createSetLabel.Name = "_createSetLabel"
      Me._createSetLabel.Size = New System.Drawing.Size(88, 32)
      Me._createSetLabel.TabIndex = 21
      Me._createSetLabel.Text = "Select columns for a set."
      Me._ToolTip.SetToolTip(Me._createSetLabel, "Select a number of columns to define a set.")
      '
      '_validateTimer
      '
      Me._validateTimer.Interval = 10
      '
      'CompetitionFitDialog
      '
      Me.AcceptButton = Me._okButton
      Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
      Me.CancelButton = Me._cancelButton
      Me.ClientSize = New System.Drawing.Size(728, 688)
      Me.Controls.Add(Me._perSetDescLabel)
      Me.Controls.Add(Me._constantDescLabel)
      Me.Controls.Add(Me._localDescLabel)
      Me.Controls.Add(Me._globalDescLabel)
      Me.Controls.Add(Me.Label2)
      Me.Controls.Add(Me._createSetButton)
      Me.Controls.Add(Me._perSetGrid)
      Me.Controls.Add(Me._constantGrid)
      Me.Controls.Add(Me._localGrid)
      Me.Controls.Add(Me._globalGrid)
      Me.Controls.Add(Me._scopeGrid)
      Me.Controls.Add(Me._perSetLabel)
      Me.Controls.Add(Me._constantLabel)
      Me.Controls.Add(Me._localLabel)
      Me.Controls.Add(Me._globalLabel)
      Me.Controls.Add(Me.Label1)
      Me.Controls.Add(Me._resetButton)
      Me.Controls.Add(Me._cancelButton)
      Me.Controls.Add(Me._okButton)
      Me.Controls.Add(Me._modelLabel)
      Me.Controls.Add(Me._createSetLabel)
      Me.Controls.Add(Me.Label3)
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.MinimizeBox = False
      Me.MinimumSize = New System.Drawing.Size(736, 500)
      Me.Name = "CompetitionFitDialog"
      Me.ShowIcon = False
      Me.ShowInTaskbar = False
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
      Me.Text = "Fit settings"
      Me.ResumeLayout(False)

   End Sub

   Friend WithEvents _modelLabel As System.Windows.Forms.Label
   Friend WithEvents _okButton As System.Windows.Forms.Button
   Friend WithEvents _cancelButton As System.Windows.Forms.Button
   Friend WithEvents _resetButton As System.Windows.Forms.Button
   Friend WithEvents _globalGrid As SourceGrid2.Grid
   Friend WithEvents _localGrid As SourceGrid2.Grid
   Friend WithEvents _constantGrid As SourceGrid2.Grid
   Friend WithEvents _perSetGrid As SourceGrid2.Grid
   Friend WithEvents Label1 As System.Windows.Forms.Label
   Friend WithEvents _scopeGrid As SourceGrid2.Grid
   Friend WithEvents _globalLabel As System.Windows.Forms.Label
   Friend WithEvents _localLabel As System.Windows.Forms.Label
   Friend WithEvents _constantLabel As System.Windows.Forms.Label
   Friend WithEvents _perSetLabel As System.Windows.Forms.Label
   Friend WithEvents _createSetButton As System.Windows.Forms.Button
   Friend WithEvents Label2 As System.Windows.Forms.Label
   Friend WithEvents _ToolTip As System.Windows.Forms.ToolTip
   Friend WithEvents _globalDescLabel As System.Windows.Forms.Label
   Friend WithEvents _localDescLabel As System.Windows.Forms.Label
   Friend WithEvents _constantDescLabel As System.Windows.Forms.Label
   Friend WithEvents _perSetDescLabel As System.Windows.Forms.Label
   Friend WithEvents Label3 As System.Windows.Forms.Label
   Friend WithEvents _createSetLabel As System.Windows.Forms.Label
   Friend WithEvents _validateTimer As System.Windows.Forms.Timer
End Class
