Partial Class AddEvaluationForm

  Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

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

  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents _evalItemComboBox As System.Windows.Forms.ComboBox
  Friend WithEvents _evalItemDescriptionLabel As System.Windows.Forms.Label
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents _cancelButton As System.Windows.Forms.Button
  Friend WithEvents _okButton As System.Windows.Forms.Button
  Friend WithEvents _dataTreeView As System.Windows.Forms.TreeView

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Dim TreeNode1 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Node2")
    Dim TreeNode2 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Node4")
    Dim TreeNode3 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Node0", New System.Windows.Forms.TreeNode() {TreeNode1, TreeNode2})
    Dim TreeNode4 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Node5")
    Dim TreeNode5 As System.Windows.Forms.TreeNode = New System.Windows.Forms.TreeNode("Node1", New System.Windows.Forms.TreeNode() {TreeNode4})
    Me.Label1 = New System.Windows.Forms.Label
    Me._evalItemComboBox = New System.Windows.Forms.ComboBox
    Me._evalItemDescriptionLabel = New System.Windows.Forms.Label
    Me.Label2 = New System.Windows.Forms.Label
    Me._cancelButton = New System.Windows.Forms.Button
    Me._okButton = New System.Windows.Forms.Button
    Me._dataTreeView = New System.Windows.Forms.TreeView
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.Location = New System.Drawing.Point(8, 8)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(112, 23)
    Me.Label1.TabIndex = 0
    Me.Label1.Text = "Evaluation type:"
    '
    '_evalItemComboBox
    '
    Me._evalItemComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me._evalItemComboBox.Location = New System.Drawing.Point(8, 24)
    Me._evalItemComboBox.Name = "_evalItemComboBox"
    Me._evalItemComboBox.Size = New System.Drawing.Size(144, 21)
    Me._evalItemComboBox.TabIndex = 1
    '
    '_evalItemDescriptionLabel
    '
    Me._evalItemDescriptionLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me._evalItemDescriptionLabel.Location = New System.Drawing.Point(8, 56)
    Me._evalItemDescriptionLabel.Name = "_evalItemDescriptionLabel"
    Me._evalItemDescriptionLabel.Size = New System.Drawing.Size(144, 208)
    Me._evalItemDescriptionLabel.TabIndex = 2
    Me._evalItemDescriptionLabel.Text = "Description of the eval item"
    '
    'Label2
    '
    Me.Label2.Location = New System.Drawing.Point(168, 8)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(100, 23)
    Me.Label2.TabIndex = 3
    Me.Label2.Text = "Data:"
    '
    '_cancelButton
    '
    Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me._cancelButton.Location = New System.Drawing.Point(255, 280)
    Me._cancelButton.Name = "_cancelButton"
    Me._cancelButton.Size = New System.Drawing.Size(75, 23)
    Me._cancelButton.TabIndex = 6
    Me._cancelButton.Text = "Cancel"
    '
    '_okButton
    '
    Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me._okButton.Location = New System.Drawing.Point(336, 280)
    Me._okButton.Name = "_okButton"
    Me._okButton.Size = New System.Drawing.Size(75, 23)
    Me._okButton.TabIndex = 7
    Me._okButton.Text = "OK"
    '
    '_dataTreeView
    '
    Me._dataTreeView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
    Me._dataTreeView.HideSelection = False
    Me._dataTreeView.Location = New System.Drawing.Point(160, 24)
    Me._dataTreeView.Name = "_dataTreeView"
    TreeNode1.Name = ""
    TreeNode1.Text = "Node2"
    TreeNode2.Name = ""
    TreeNode2.Text = "Node4"
    TreeNode3.Name = ""
    TreeNode3.Text = "Node0"
    TreeNode4.Name = ""
    TreeNode4.Text = "Node5"
    TreeNode5.Name = ""
    TreeNode5.Text = "Node1"
    Me._dataTreeView.Nodes.AddRange(New System.Windows.Forms.TreeNode() {TreeNode3, TreeNode5})
    Me._dataTreeView.ShowRootLines = False
    Me._dataTreeView.Size = New System.Drawing.Size(248, 240)
    Me._dataTreeView.Sorted = True
    Me._dataTreeView.TabIndex = 5
    '
    'AddEvaluationForm
    '
    Me.AcceptButton = Me._okButton
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.CancelButton = Me._cancelButton
    Me.ClientSize = New System.Drawing.Size(418, 312)
    Me.ControlBox = False
    Me.Controls.Add(Me._dataTreeView)
    Me.Controls.Add(Me._okButton)
    Me.Controls.Add(Me._cancelButton)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me._evalItemDescriptionLabel)
    Me.Controls.Add(Me._evalItemComboBox)
    Me.Controls.Add(Me.Label1)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Name = "AddEvaluationForm"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Add evaluation item"
    Me.ResumeLayout(False)

  End Sub

#End Region

End Class
