Partial Public Class CreateArrowForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ' Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _colorPanel As System.Windows.Forms.Panel
    Friend WithEvents _colorButton As System.Windows.Forms.Button
    Friend WithEvents _arrowHeadCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _sizeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents _lineWidthTextBox As System.Windows.Forms.TextBox

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._okButton = New System.Windows.Forms.Button
        Me._cancelButton = New System.Windows.Forms.Button
        Me._colorPanel = New System.Windows.Forms.Panel
        Me._colorButton = New System.Windows.Forms.Button
        Me._arrowHeadCheckBox = New System.Windows.Forms.CheckBox
        Me._sizeTextBox = New System.Windows.Forms.TextBox
        Me._lineWidthTextBox = New System.Windows.Forms.TextBox
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me._horizontalRadioButton = New System.Windows.Forms.RadioButton
        Me._verticalRadioButton = New System.Windows.Forms.RadioButton
        Me.Label1 = New System.Windows.Forms.Label
        Me._axisValueTextBox = New System.Windows.Forms.TextBox
        Me._guideGroupBox = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me._guideCheckBox = New System.Windows.Forms.CheckBox
        Me._guideGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(117, 240)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 11
        Me._okButton.Text = "OK"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(36, 240)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 10
        Me._cancelButton.Text = "Cancel"
        '
        '_colorPanel
        '
        Me._colorPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._colorPanel.Location = New System.Drawing.Point(173, 11)
        Me._colorPanel.Name = "_colorPanel"
        Me._colorPanel.Size = New System.Drawing.Size(16, 16)
        Me._colorPanel.TabIndex = 3
        '
        '_colorButton
        '
        Me._colorButton.Location = New System.Drawing.Point(112, 8)
        Me._colorButton.Name = "_colorButton"
        Me._colorButton.Size = New System.Drawing.Size(56, 23)
        Me._colorButton.TabIndex = 2
        Me._colorButton.Text = "&Color..."
        '
        '_arrowHeadCheckBox
        '
        Me._arrowHeadCheckBox.Location = New System.Drawing.Point(8, 206)
        Me._arrowHeadCheckBox.Name = "_arrowHeadCheckBox"
        Me._arrowHeadCheckBox.Size = New System.Drawing.Size(112, 24)
        Me._arrowHeadCheckBox.TabIndex = 7
        Me._arrowHeadCheckBox.Text = "Add arrow head"
        '
        '_sizeTextBox
        '
        Me._sizeTextBox.Location = New System.Drawing.Point(152, 208)
        Me._sizeTextBox.Name = "_sizeTextBox"
        Me._sizeTextBox.Size = New System.Drawing.Size(40, 20)
        Me._sizeTextBox.TabIndex = 9
        '
        '_lineWidthTextBox
        '
        Me._lineWidthTextBox.Location = New System.Drawing.Point(72, 8)
        Me._lineWidthTextBox.Name = "_lineWidthTextBox"
        Me._lineWidthTextBox.Size = New System.Drawing.Size(32, 20)
        Me._lineWidthTextBox.TabIndex = 1
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(120, 211)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(32, 23)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "Size:"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 11)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(64, 23)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "Line width:"
        '
        '_horizontalRadioButton
        '
        Me._horizontalRadioButton.Location = New System.Drawing.Point(16, 48)
        Me._horizontalRadioButton.Name = "_horizontalRadioButton"
        Me._horizontalRadioButton.Size = New System.Drawing.Size(104, 24)
        Me._horizontalRadioButton.TabIndex = 0
        Me._horizontalRadioButton.Text = "Horizontal"
        '
        '_verticalRadioButton
        '
        Me._verticalRadioButton.Checked = True
        Me._verticalRadioButton.Location = New System.Drawing.Point(16, 24)
        Me._verticalRadioButton.Name = "_verticalRadioButton"
        Me._verticalRadioButton.Size = New System.Drawing.Size(104, 24)
        Me._verticalRadioButton.TabIndex = 1
        Me._verticalRadioButton.TabStop = True
        Me._verticalRadioButton.Text = "Vertical"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 83)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(64, 24)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Axis value:"
        '
        '_axisValueTextBox
        '
        Me._axisValueTextBox.Location = New System.Drawing.Point(80, 80)
        Me._axisValueTextBox.Name = "_axisValueTextBox"
        Me._axisValueTextBox.Size = New System.Drawing.Size(72, 20)
        Me._axisValueTextBox.TabIndex = 3
        '
        '_guideGroupBox
        '
        Me._guideGroupBox.Controls.Add(Me._horizontalRadioButton)
        Me._guideGroupBox.Controls.Add(Me._verticalRadioButton)
        Me._guideGroupBox.Controls.Add(Me.Label1)
        Me._guideGroupBox.Controls.Add(Me._axisValueTextBox)
        Me._guideGroupBox.Enabled = False
        Me._guideGroupBox.Location = New System.Drawing.Point(8, 88)
        Me._guideGroupBox.Name = "_guideGroupBox"
        Me._guideGroupBox.Size = New System.Drawing.Size(184, 112)
        Me._guideGroupBox.TabIndex = 6
        Me._guideGroupBox.TabStop = False
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 40)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(192, 32)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Move the line using Alt+Left click in the graph."
        '
        '_guideCheckBox
        '
        Me._guideCheckBox.Location = New System.Drawing.Point(8, 64)
        Me._guideCheckBox.Name = "_guideCheckBox"
        Me._guideCheckBox.Size = New System.Drawing.Size(104, 24)
        Me._guideCheckBox.TabIndex = 5
        Me._guideCheckBox.Text = "Guide line"
        '
        'CreateArrowForm
        '
        Me.AcceptButton = Me._okButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me._cancelButton
        Me.ClientSize = New System.Drawing.Size(202, 272)
        Me.ControlBox = False
        Me.Controls.Add(Me._guideCheckBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me._guideGroupBox)
        Me.Controls.Add(Me._sizeTextBox)
        Me.Controls.Add(Me._lineWidthTextBox)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me._arrowHeadCheckBox)
        Me.Controls.Add(Me._colorButton)
        Me.Controls.Add(Me._colorPanel)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "CreateArrowForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Create line"
        Me._guideGroupBox.ResumeLayout(False)
        Me._guideGroupBox.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

    Friend WithEvents _horizontalRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _verticalRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _axisValueTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _guideGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _guideCheckBox As System.Windows.Forms.CheckBox

End Class
