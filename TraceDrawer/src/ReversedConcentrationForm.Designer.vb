<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ReversedConcentrationForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim ListViewItem1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Curve 1", "0", "3e-8", "0"}, -1)
        Me._cancelButton = New System.Windows.Forms.Button
        Me._chart = New ZedGraph.ZedGraphControl
        Me._nextButton = New System.Windows.Forms.Button
        Me._backButton = New System.Windows.Forms.Button
        Me._toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me._concentrationListView = New ListViewEx
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me._concentrationListviewContextMenu = New System.Windows.Forms.ContextMenu
        Me._enterCurveConMenuItem = New System.Windows.Forms.MenuItem
        Me._addChangeButton = New System.Windows.Forms.Button
        Me._timeTextBox = New TextBoxEx
        Me.Label1 = New System.Windows.Forms.Label
        Me._timeUnitLabel = New System.Windows.Forms.Label
        Me._helpButton = New System.Windows.Forms.Button
        Me._concTextBox = New TextBoxEx
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me._concentrationListViewEditTextBox = New TextBoxEx
        Me.SuspendLayout()
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.Location = New System.Drawing.Point(697, 530)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 13
        Me._cancelButton.Text = "&Close"
        Me._cancelButton.UseVisualStyleBackColor = True
        '
        '_chart
        '
        Me._chart.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._chart.Location = New System.Drawing.Point(12, 12)
        Me._chart.Name = "_chart"
        Me._chart.ScrollGrace = 0
        Me._chart.ScrollMaxX = 0
        Me._chart.ScrollMaxY = 0
        Me._chart.ScrollMaxY2 = 0
        Me._chart.ScrollMinX = 0
        Me._chart.ScrollMinY = 0
        Me._chart.ScrollMinY2 = 0
        Me._chart.Size = New System.Drawing.Size(760, 413)
        Me._chart.TabIndex = 0
        Me._toolTip.SetToolTip(Me._chart, "Use the cursor to add a concentration change at a time point.")
        '
        '_nextButton
        '
        Me._nextButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._nextButton.Location = New System.Drawing.Point(579, 530)
        Me._nextButton.Name = "_nextButton"
        Me._nextButton.Size = New System.Drawing.Size(75, 23)
        Me._nextButton.TabIndex = 12
        Me._nextButton.Text = "&Next"
        Me._nextButton.UseVisualStyleBackColor = True
        '
        '_backButton
        '
        Me._backButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._backButton.Location = New System.Drawing.Point(498, 530)
        Me._backButton.Name = "_backButton"
        Me._backButton.Size = New System.Drawing.Size(75, 23)
        Me._backButton.TabIndex = 11
        Me._backButton.Text = "&Back"
        Me._backButton.UseVisualStyleBackColor = True
        '
        '_concentrationListView
        '
        Me._concentrationListView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._concentrationListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4})
        Me._concentrationListView.ContextMenu = Me._concentrationListviewContextMenu
        Me._concentrationListView.DoubleClickActivation = False
        Me._concentrationListView.Editable = True
        Me._concentrationListView.FullRowSelect = True
        Me._concentrationListView.GridLines = True
        Me._concentrationListView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me._concentrationListView.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem1})
        Me._concentrationListView.Location = New System.Drawing.Point(12, 460)
        Me._concentrationListView.MultiSelect = False
        Me._concentrationListView.Name = "_concentrationListView"
        Me._concentrationListView.ShowCopyToClipboardMenu = False
        Me._concentrationListView.Size = New System.Drawing.Size(760, 64)
        Me._concentrationListView.TabIndex = 8
        Me._toolTip.SetToolTip(Me._concentrationListView, "Click to edit the concentration in the time intervalls")
        Me._concentrationListView.UseCompatibleStateImageBehavior = False
        Me._concentrationListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "CurveName"
        Me.ColumnHeader1.Width = 79
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "0-60s"
        Me.ColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader2.Width = 68
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "60-3400s"
        Me.ColumnHeader3.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader3.Width = 75
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "3400-6600s"
        Me.ColumnHeader4.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader4.Width = 78
        '
        '_concentrationListviewContextMenu
        '
        Me._concentrationListviewContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me._enterCurveConMenuItem})
        '
        '_enterCurveConMenuItem
        '
        Me._enterCurveConMenuItem.Index = 0
        Me._enterCurveConMenuItem.Text = "&Use curve property concentration"
        '
        '_addChangeButton
        '
        Me._addChangeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._addChangeButton.Location = New System.Drawing.Point(268, 431)
        Me._addChangeButton.Name = "_addChangeButton"
        Me._addChangeButton.Size = New System.Drawing.Size(169, 23)
        Me._addChangeButton.TabIndex = 1
        Me._addChangeButton.Text = "Add concentration change"
        Me._addChangeButton.UseVisualStyleBackColor = True
        '
        '_timeTextBox
        '
        Me._timeTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._timeTextBox.Location = New System.Drawing.Point(180, 433)
        Me._timeTextBox.Name = "_timeTextBox"
        Me._timeTextBox.Size = New System.Drawing.Size(64, 20)
        Me._timeTextBox.TabIndex = 6
        '
        'Label1
        '
        Me.Label1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(144, 437)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(33, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Time:"
        '
        '_timeUnitLabel
        '
        Me._timeUnitLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._timeUnitLabel.AutoSize = True
        Me._timeUnitLabel.Location = New System.Drawing.Point(250, 437)
        Me._timeUnitLabel.Name = "_timeUnitLabel"
        Me._timeUnitLabel.Size = New System.Drawing.Size(12, 13)
        Me._timeUnitLabel.TabIndex = 7
        Me._timeUnitLabel.Text = "s"
        '
        '_helpButton
        '
        Me._helpButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._helpButton.Location = New System.Drawing.Point(12, 530)
        Me._helpButton.Name = "_helpButton"
        Me._helpButton.Size = New System.Drawing.Size(75, 23)
        Me._helpButton.TabIndex = 10
        Me._helpButton.Text = "&Help"
        Me._helpButton.UseVisualStyleBackColor = True
        '
        '_concTextBox
        '
        Me._concTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._concTextBox.Location = New System.Drawing.Point(51, 433)
        Me._concTextBox.Name = "_concTextBox"
        Me._concTextBox.Size = New System.Drawing.Size(64, 20)
        Me._concTextBox.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(121, 437)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(16, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "M"
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 436)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Conc:"
        '
        '_concentrationListViewEditTextBox
        '
        Me._concentrationListViewEditTextBox.AcceptsReturn = True
        Me._concentrationListViewEditTextBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._concentrationListViewEditTextBox.Location = New System.Drawing.Point(354, 479)
        Me._concentrationListViewEditTextBox.Name = "_concentrationListViewEditTextBox"
        Me._concentrationListViewEditTextBox.Size = New System.Drawing.Size(100, 20)
        Me._concentrationListViewEditTextBox.TabIndex = 9
        Me._concentrationListViewEditTextBox.Visible = False
        '
        'ConcentrationForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 565)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me._concTextBox)
        Me.Controls.Add(Me._helpButton)
        Me.Controls.Add(Me._timeUnitLabel)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me._timeTextBox)
        Me.Controls.Add(Me._addChangeButton)
        Me.Controls.Add(Me._concentrationListViewEditTextBox)
        Me.Controls.Add(Me._backButton)
        Me.Controls.Add(Me._nextButton)
        Me.Controls.Add(Me._concentrationListView)
        Me.Controls.Add(Me._chart)
        Me.Controls.Add(Me._cancelButton)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(800, 600)
        Me.Name = "ConcentrationForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Concentration changes: 1 (4)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _chart As ZedGraph.ZedGraphControl
    Friend WithEvents _concentrationListView As ListViewEx
    Friend WithEvents _nextButton As System.Windows.Forms.Button
    Friend WithEvents _backButton As System.Windows.Forms.Button
    Friend WithEvents _concentrationListViewEditTextBox As TextBoxEx
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents _toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents _concentrationListviewContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents _enterCurveConMenuItem As System.Windows.Forms.MenuItem
    Friend WithEvents _addChangeButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _timeUnitLabel As System.Windows.Forms.Label
    Friend WithEvents _helpButton As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents _timeTextBox As TextBoxEx
    Friend WithEvents _concTextBox As TextBoxEx

End Class
