Partial Class ChartAxisForm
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
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents _yLogCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _yMinorChartTickControl As ChartTickControl
    Friend WithEvents _yMajorChartTickControl As ChartTickControl
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents _xLogCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _xMinorChartTickControl As ChartTickControl
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents _xMajorChartTickControl As ChartTickControl
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _xMaxTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _xMinTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _xLockScaleCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _yLockScaleCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _yMaxTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents _yMinTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents _axisWidthTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents _showRightTopAxisCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _copyToPreferencesButton As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ChartAxisForm))
        Me._okButton = New System.Windows.Forms.Button
        Me._cancelButton = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me._yMaxTextBox = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me._yMinTextBox = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me._yLogCheckBox = New System.Windows.Forms.CheckBox
        Me._yMinorChartTickControl = New ChartTickControl
        Me._yMajorChartTickControl = New ChartTickControl
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me._yLockScaleCheckBox = New System.Windows.Forms.CheckBox
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me._xMaxTextBox = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me._xMinTextBox = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me._xLogCheckBox = New System.Windows.Forms.CheckBox
        Me._xMinorChartTickControl = New ChartTickControl
        Me.Label14 = New System.Windows.Forms.Label
        Me._xMajorChartTickControl = New ChartTickControl
        Me.Label6 = New System.Windows.Forms.Label
        Me._xLockScaleCheckBox = New System.Windows.Forms.CheckBox
        Me._axisWidthTextBox = New System.Windows.Forms.TextBox
        Me.Label17 = New System.Windows.Forms.Label
        Me._showRightTopAxisCheckBox = New System.Windows.Forms.CheckBox
        Me._copyToPreferencesButton = New System.Windows.Forms.Button
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(267, 443)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 3
        Me._okButton.Text = "OK"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(186, 443)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 2
        Me._cancelButton.Text = "Cancel"
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me._yMaxTextBox)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me._yMinTextBox)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me._yLogCheckBox)
        Me.GroupBox2.Controls.Add(Me._yMinorChartTickControl)
        Me.GroupBox2.Controls.Add(Me._yMajorChartTickControl)
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.Label16)
        Me.GroupBox2.Controls.Add(Me._yLockScaleCheckBox)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 238)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(334, 200)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Y axis"
        '
        '_yMaxTextBox
        '
        Me._yMaxTextBox.Location = New System.Drawing.Point(128, 24)
        Me._yMaxTextBox.Name = "_yMaxTextBox"
        Me._yMaxTextBox.Size = New System.Drawing.Size(56, 20)
        Me._yMaxTextBox.TabIndex = 3
        Me._yMaxTextBox.Text = "10000"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(96, 27)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(32, 23)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Max:"
        '
        '_yMinTextBox
        '
        Me._yMinTextBox.Location = New System.Drawing.Point(34, 24)
        Me._yMinTextBox.Name = "_yMinTextBox"
        Me._yMinTextBox.Size = New System.Drawing.Size(56, 20)
        Me._yMinTextBox.TabIndex = 1
        Me._yMinTextBox.Text = "10000"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 27)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(32, 23)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Min:"
        '
        '_yLogCheckBox
        '
        Me._yLogCheckBox.Location = New System.Drawing.Point(248, 24)
        Me._yLogCheckBox.Name = "_yLogCheckBox"
        Me._yLogCheckBox.Size = New System.Drawing.Size(72, 24)
        Me._yLogCheckBox.TabIndex = 5
        Me._yLogCheckBox.Text = "Log scale"
        '
        '_yMinorChartTickControl
        '
        Me._yMinorChartTickControl.Location = New System.Drawing.Point(40, 144)
        Me._yMinorChartTickControl.Name = "_yMinorChartTickControl"
        Me._yMinorChartTickControl.Size = New System.Drawing.Size(240, 45)
        Me._yMinorChartTickControl.TabIndex = 9
        Me._yMinorChartTickControl.TickInfo = CType(resources.GetObject("_yMinorChartTickControl.TickInfo"), TickInfo)
        '
        '_yMajorChartTickControl
        '
        Me._yMajorChartTickControl.Location = New System.Drawing.Point(40, 80)
        Me._yMajorChartTickControl.Name = "_yMajorChartTickControl"
        Me._yMajorChartTickControl.Size = New System.Drawing.Size(240, 48)
        Me._yMajorChartTickControl.TabIndex = 7
        Me._yMajorChartTickControl.TickInfo = CType(resources.GetObject("_yMajorChartTickControl.TickInfo"), TickInfo)
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(24, 128)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(100, 23)
        Me.Label15.TabIndex = 8
        Me.Label15.Text = "Minor ticks:"
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(24, 64)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(100, 23)
        Me.Label16.TabIndex = 6
        Me.Label16.Text = "Major ticks:"
        '
        '_yLockScaleCheckBox
        '
        Me._yLockScaleCheckBox.Location = New System.Drawing.Point(192, 24)
        Me._yLockScaleCheckBox.Name = "_yLockScaleCheckBox"
        Me._yLockScaleCheckBox.Size = New System.Drawing.Size(51, 24)
        Me._yLockScaleCheckBox.TabIndex = 4
        Me._yLockScaleCheckBox.Text = "Lock"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me._xMaxTextBox)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me._xMinTextBox)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me._xLogCheckBox)
        Me.GroupBox1.Controls.Add(Me._xMinorChartTickControl)
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me._xMajorChartTickControl)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me._xLockScaleCheckBox)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 32)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(334, 200)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "X axis"
        '
        '_xMaxTextBox
        '
        Me._xMaxTextBox.Location = New System.Drawing.Point(128, 24)
        Me._xMaxTextBox.Name = "_xMaxTextBox"
        Me._xMaxTextBox.Size = New System.Drawing.Size(56, 20)
        Me._xMaxTextBox.TabIndex = 3
        Me._xMaxTextBox.Text = "10000"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(96, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(32, 23)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Max:"
        '
        '_xMinTextBox
        '
        Me._xMinTextBox.Location = New System.Drawing.Point(34, 24)
        Me._xMinTextBox.Name = "_xMinTextBox"
        Me._xMinTextBox.Size = New System.Drawing.Size(56, 20)
        Me._xMinTextBox.TabIndex = 1
        Me._xMinTextBox.Text = "10000"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(32, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Min:"
        '
        '_xLogCheckBox
        '
        Me._xLogCheckBox.Location = New System.Drawing.Point(248, 24)
        Me._xLogCheckBox.Name = "_xLogCheckBox"
        Me._xLogCheckBox.Size = New System.Drawing.Size(72, 24)
        Me._xLogCheckBox.TabIndex = 5
        Me._xLogCheckBox.Text = "Log scale"
        '
        '_xMinorChartTickControl
        '
        Me._xMinorChartTickControl.Location = New System.Drawing.Point(40, 144)
        Me._xMinorChartTickControl.Name = "_xMinorChartTickControl"
        Me._xMinorChartTickControl.Size = New System.Drawing.Size(240, 46)
        Me._xMinorChartTickControl.TabIndex = 9
        Me._xMinorChartTickControl.TickInfo = CType(resources.GetObject("_xMinorChartTickControl.TickInfo"), TickInfo)
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(24, 128)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(100, 23)
        Me.Label14.TabIndex = 8
        Me.Label14.Text = "Minor ticks:"
        '
        '_xMajorChartTickControl
        '
        Me._xMajorChartTickControl.Location = New System.Drawing.Point(40, 80)
        Me._xMajorChartTickControl.Name = "_xMajorChartTickControl"
        Me._xMajorChartTickControl.Size = New System.Drawing.Size(240, 48)
        Me._xMajorChartTickControl.TabIndex = 7
        Me._xMajorChartTickControl.TickInfo = CType(resources.GetObject("_xMajorChartTickControl.TickInfo"), TickInfo)
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(24, 64)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(100, 23)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Major ticks:"
        '
        '_xLockScaleCheckBox
        '
        Me._xLockScaleCheckBox.Location = New System.Drawing.Point(192, 24)
        Me._xLockScaleCheckBox.Name = "_xLockScaleCheckBox"
        Me._xLockScaleCheckBox.Size = New System.Drawing.Size(51, 24)
        Me._xLockScaleCheckBox.TabIndex = 4
        Me._xLockScaleCheckBox.Text = "Lock"
        '
        '_axisWidthTextBox
        '
        Me._axisWidthTextBox.Location = New System.Drawing.Point(310, 7)
        Me._axisWidthTextBox.Name = "_axisWidthTextBox"
        Me._axisWidthTextBox.Size = New System.Drawing.Size(32, 20)
        Me._axisWidthTextBox.TabIndex = 8
        Me._axisWidthTextBox.Text = "1"
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(221, 10)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(83, 23)
        Me.Label17.TabIndex = 9
        Me.Label17.Text = "Axis Line width:"
        '
        '_showRightTopAxisCheckBox
        '
        Me._showRightTopAxisCheckBox.Location = New System.Drawing.Point(8, 5)
        Me._showRightTopAxisCheckBox.Name = "_showRightTopAxisCheckBox"
        Me._showRightTopAxisCheckBox.Size = New System.Drawing.Size(144, 24)
        Me._showRightTopAxisCheckBox.TabIndex = 7
        Me._showRightTopAxisCheckBox.Text = "Show right and top axis"
        '
        '_copyToPreferencesButton
        '
        Me._copyToPreferencesButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._copyToPreferencesButton.Location = New System.Drawing.Point(8, 443)
        Me._copyToPreferencesButton.Name = "_copyToPreferencesButton"
        Me._copyToPreferencesButton.Size = New System.Drawing.Size(120, 23)
        Me._copyToPreferencesButton.TabIndex = 27
        Me._copyToPreferencesButton.Text = "Copy to preferences"
        '
        'ChartAxisForm
        '
        Me.AcceptButton = Me._okButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me._cancelButton
        Me.ClientSize = New System.Drawing.Size(354, 500)
        Me.ControlBox = False
        Me.Controls.Add(Me._copyToPreferencesButton)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.Controls.Add(Me._axisWidthTextBox)
        Me.Controls.Add(Me._showRightTopAxisCheckBox)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label17)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MinimumSize = New System.Drawing.Size(356, 502)
        Me.Name = "ChartAxisForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Graph axis settings"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
