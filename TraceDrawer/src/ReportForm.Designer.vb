Partial Class ReportForm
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
    Friend WithEvents _copyToClipboardButton As System.Windows.Forms.Button
    Friend WithEvents _printButton As System.Windows.Forms.Button
    Friend WithEvents _closeButton As System.Windows.Forms.Button
    Friend WithEvents _printPreviewButton As System.Windows.Forms.Button
    Friend WithEvents _descriptionCheck As System.Windows.Forms.CheckBox
    Friend WithEvents _propertiesCheck As System.Windows.Forms.CheckBox
    Friend WithEvents _curveTableCheck As System.Windows.Forms.CheckBox
    Friend WithEvents _intervalTableCheck As System.Windows.Forms.CheckBox
    Friend WithEvents _portraitChartRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _landscapeChartRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _chartCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _previewFlowLayoutPanel As FlowLayoutPanel
    Friend WithEvents _evaluationResultCheck As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me._closeButton = New System.Windows.Forms.Button()
        Me._copyToClipboardButton = New System.Windows.Forms.Button()
        Me._printButton = New System.Windows.Forms.Button()
        Me._printPreviewButton = New System.Windows.Forms.Button()
        Me._descriptionCheck = New System.Windows.Forms.CheckBox()
        Me._propertiesCheck = New System.Windows.Forms.CheckBox()
        Me._curveTableCheck = New System.Windows.Forms.CheckBox()
        Me._intervalTableCheck = New System.Windows.Forms.CheckBox()
        Me._portraitChartRadioButton = New System.Windows.Forms.RadioButton()
        Me._landscapeChartRadioButton = New System.Windows.Forms.RadioButton()
        Me._chartCheckBox = New System.Windows.Forms.CheckBox()
        Me._evaluationResultCheck = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me._previewFlowLayoutPanel = New FlowLayoutPanel()
        Me.SuspendLayout()
        '
        '_closeButton
        '
        Me._closeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._closeButton.Location = New System.Drawing.Point(386, 306)
        Me._closeButton.Name = "_closeButton"
        Me._closeButton.Size = New System.Drawing.Size(75, 23)
        Me._closeButton.TabIndex = 11
        Me._closeButton.Text = "&Close"
        '
        '_copyToClipboardButton
        '
        Me._copyToClipboardButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._copyToClipboardButton.Location = New System.Drawing.Point(195, 306)
        Me._copyToClipboardButton.Name = "_copyToClipboardButton"
        Me._copyToClipboardButton.Size = New System.Drawing.Size(104, 23)
        Me._copyToClipboardButton.TabIndex = 9
        Me._copyToClipboardButton.Text = "Cop&y to Clipboard"
        '
        '_printButton
        '
        Me._printButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._printButton.Location = New System.Drawing.Point(305, 306)
        Me._printButton.Name = "_printButton"
        Me._printButton.Size = New System.Drawing.Size(75, 23)
        Me._printButton.TabIndex = 10
        Me._printButton.Text = "&Print"
        '
        '_printPreviewButton
        '
        Me._printPreviewButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._printPreviewButton.Location = New System.Drawing.Point(8, 306)
        Me._printPreviewButton.Name = "_printPreviewButton"
        Me._printPreviewButton.Size = New System.Drawing.Size(88, 23)
        Me._printPreviewButton.TabIndex = 8
        Me._printPreviewButton.Text = "P&rint preview"
        '
        '_descriptionCheck
        '
        Me._descriptionCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._descriptionCheck.Checked = True
        Me._descriptionCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me._descriptionCheck.Location = New System.Drawing.Point(326, 97)
        Me._descriptionCheck.Name = "_descriptionCheck"
        Me._descriptionCheck.Size = New System.Drawing.Size(127, 24)
        Me._descriptionCheck.TabIndex = 4
        Me._descriptionCheck.Text = "&Description"
        '
        '_propertiesCheck
        '
        Me._propertiesCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._propertiesCheck.Checked = True
        Me._propertiesCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me._propertiesCheck.Location = New System.Drawing.Point(326, 121)
        Me._propertiesCheck.Name = "_propertiesCheck"
        Me._propertiesCheck.Size = New System.Drawing.Size(127, 24)
        Me._propertiesCheck.TabIndex = 5
        Me._propertiesCheck.Text = "Properties &table"
        '
        '_curveTableCheck
        '
        Me._curveTableCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._curveTableCheck.Location = New System.Drawing.Point(326, 145)
        Me._curveTableCheck.Name = "_curveTableCheck"
        Me._curveTableCheck.Size = New System.Drawing.Size(127, 24)
        Me._curveTableCheck.TabIndex = 6
        Me._curveTableCheck.Text = "C&urve table"
        '
        '_intervalTableCheck
        '
        Me._intervalTableCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._intervalTableCheck.Location = New System.Drawing.Point(326, 169)
        Me._intervalTableCheck.Name = "_intervalTableCheck"
        Me._intervalTableCheck.Size = New System.Drawing.Size(128, 24)
        Me._intervalTableCheck.TabIndex = 7
        Me._intervalTableCheck.Text = "Curve &interval table"
        '
        '_portraitChartRadioButton
        '
        Me._portraitChartRadioButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._portraitChartRadioButton.Checked = True
        Me._portraitChartRadioButton.Location = New System.Drawing.Point(350, 49)
        Me._portraitChartRadioButton.Name = "_portraitChartRadioButton"
        Me._portraitChartRadioButton.Size = New System.Drawing.Size(80, 24)
        Me._portraitChartRadioButton.TabIndex = 2
        Me._portraitChartRadioButton.TabStop = True
        Me._portraitChartRadioButton.Text = "P&ortrait"
        '
        '_landscapeChartRadioButton
        '
        Me._landscapeChartRadioButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._landscapeChartRadioButton.Location = New System.Drawing.Point(350, 73)
        Me._landscapeChartRadioButton.Name = "_landscapeChartRadioButton"
        Me._landscapeChartRadioButton.Size = New System.Drawing.Size(80, 24)
        Me._landscapeChartRadioButton.TabIndex = 3
        Me._landscapeChartRadioButton.Text = "&Landscape"
        '
        '_chartCheckBox
        '
        Me._chartCheckBox.Checked = True
        Me._chartCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._chartCheckBox.Location = New System.Drawing.Point(326, 25)
        Me._chartCheckBox.Name = "_chartCheckBox"
        Me._chartCheckBox.Size = New System.Drawing.Size(128, 24)
        Me._chartCheckBox.TabIndex = 1
        Me._chartCheckBox.Text = "&Graph"
        '
        '_evaluationResultCheck
        '
        Me._evaluationResultCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._evaluationResultCheck.Checked = True
        Me._evaluationResultCheck.CheckState = System.Windows.Forms.CheckState.Checked
        Me._evaluationResultCheck.Location = New System.Drawing.Point(326, 241)
        Me._evaluationResultCheck.Name = "_evaluationResultCheck"
        Me._evaluationResultCheck.Size = New System.Drawing.Size(128, 24)
        Me._evaluationResultCheck.TabIndex = 12
        Me._evaluationResultCheck.Text = "Evaluation &result"
        Me._evaluationResultCheck.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Layout:"
        '
        '_previewFlowLayoutPanel
        '
        Me._previewFlowLayoutPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._previewFlowLayoutPanel.AutoScroll = True
        Me._previewFlowLayoutPanel.BackColor = System.Drawing.SystemColors.ControlDark
        Me._previewFlowLayoutPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._previewFlowLayoutPanel.Cursor = System.Windows.Forms.Cursors.Default
        Me._previewFlowLayoutPanel.FillOrientation = FlowLayoutPanel.Orientation.Row
        Me._previewFlowLayoutPanel.FillPadding = 3
        Me._previewFlowLayoutPanel.Location = New System.Drawing.Point(8, 25)
        Me._previewFlowLayoutPanel.MouseAutoScrollMode = FlowLayoutPanel.AutoScrollMode.OnMouseDragOver
        Me._previewFlowLayoutPanel.Name = "_previewFlowLayoutPanel"
        Me._previewFlowLayoutPanel.Size = New System.Drawing.Size(312, 271)
        Me._previewFlowLayoutPanel.TabIndex = 0
        '
        'ReportForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(466, 336)
        Me.ControlBox = False
        Me.Controls.Add(Me._evaluationResultCheck)
        Me.Controls.Add(Me._chartCheckBox)
        Me.Controls.Add(Me._portraitChartRadioButton)
        Me.Controls.Add(Me._descriptionCheck)
        Me.Controls.Add(Me._propertiesCheck)
        Me.Controls.Add(Me._landscapeChartRadioButton)
        Me.Controls.Add(Me._previewFlowLayoutPanel)
        Me.Controls.Add(Me._printPreviewButton)
        Me.Controls.Add(Me._printButton)
        Me.Controls.Add(Me._copyToClipboardButton)
        Me.Controls.Add(Me._closeButton)
        Me.Controls.Add(Me._intervalTableCheck)
        Me.Controls.Add(Me._curveTableCheck)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MinimumSize = New System.Drawing.Size(384, 0)
        Me.Name = "ReportForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ReportForm"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
