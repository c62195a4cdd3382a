Partial Class ChartFontsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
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
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _legendFontColorSelector As FontColorSelector
    Friend WithEvents _yAxisFontColorSelector As FontColorSelector
    Friend WithEvents _yAxisLabelFontColorSelector As FontColorSelector
    Friend WithEvents _xAxisFontColorSelector As FontColorSelector
    Friend WithEvents _xAxisLabelFontColorSelector As FontColorSelector
    Friend WithEvents _titleFontColorSelector As FontColorSelector
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents _copyToPreferencesButton As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._cancelButton = New System.Windows.Forms.Button
        Me._okButton = New System.Windows.Forms.Button
        Me._legendFontColorSelector = New FontColorSelector
        Me._yAxisFontColorSelector = New FontColorSelector
        Me._yAxisLabelFontColorSelector = New FontColorSelector
        Me._xAxisFontColorSelector = New FontColorSelector
        Me._xAxisLabelFontColorSelector = New FontColorSelector
        Me._titleFontColorSelector = New FontColorSelector
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me._copyToPreferencesButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(162, 352)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(72, 23)
        Me._cancelButton.TabIndex = 0
        Me._cancelButton.Text = "Cancel"
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(240, 352)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(72, 23)
        Me._okButton.TabIndex = 1
        Me._okButton.Text = "OK"
        '
        '_legendFontColorSelector
        '
        Me._legendFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._legendFontColorSelector.FontInfo = Nothing
        Me._legendFontColorSelector.Location = New System.Drawing.Point(80, 288)
        Me._legendFontColorSelector.Name = "_legendFontColorSelector"
        Me._legendFontColorSelector.Size = New System.Drawing.Size(240, 56)
        Me._legendFontColorSelector.TabIndex = 25
        '
        '_yAxisFontColorSelector
        '
        Me._yAxisFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._yAxisFontColorSelector.FontInfo = Nothing
        Me._yAxisFontColorSelector.Location = New System.Drawing.Point(80, 232)
        Me._yAxisFontColorSelector.Name = "_yAxisFontColorSelector"
        Me._yAxisFontColorSelector.Size = New System.Drawing.Size(240, 56)
        Me._yAxisFontColorSelector.TabIndex = 23
        '
        '_yAxisLabelFontColorSelector
        '
        Me._yAxisLabelFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._yAxisLabelFontColorSelector.FontInfo = Nothing
        Me._yAxisLabelFontColorSelector.Location = New System.Drawing.Point(80, 176)
        Me._yAxisLabelFontColorSelector.Name = "_yAxisLabelFontColorSelector"
        Me._yAxisLabelFontColorSelector.Size = New System.Drawing.Size(240, 56)
        Me._yAxisLabelFontColorSelector.TabIndex = 21
        '
        '_xAxisFontColorSelector
        '
        Me._xAxisFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._xAxisFontColorSelector.FontInfo = Nothing
        Me._xAxisFontColorSelector.Location = New System.Drawing.Point(80, 120)
        Me._xAxisFontColorSelector.Name = "_xAxisFontColorSelector"
        Me._xAxisFontColorSelector.Size = New System.Drawing.Size(240, 56)
        Me._xAxisFontColorSelector.TabIndex = 19
        '
        '_xAxisLabelFontColorSelector
        '
        Me._xAxisLabelFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._xAxisLabelFontColorSelector.FontInfo = Nothing
        Me._xAxisLabelFontColorSelector.Location = New System.Drawing.Point(80, 64)
        Me._xAxisLabelFontColorSelector.Name = "_xAxisLabelFontColorSelector"
        Me._xAxisLabelFontColorSelector.Size = New System.Drawing.Size(240, 56)
        Me._xAxisLabelFontColorSelector.TabIndex = 17
        '
        '_titleFontColorSelector
        '
        Me._titleFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._titleFontColorSelector.FontInfo = Nothing
        Me._titleFontColorSelector.Location = New System.Drawing.Point(80, 8)
        Me._titleFontColorSelector.Name = "_titleFontColorSelector"
        Me._titleFontColorSelector.Size = New System.Drawing.Size(240, 56)
        Me._titleFontColorSelector.TabIndex = 15
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(8, 288)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(72, 23)
        Me.Label12.TabIndex = 24
        Me.Label12.Text = "Legend:"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(8, 232)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(72, 23)
        Me.Label11.TabIndex = 22
        Me.Label11.Text = "Y axis:"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 176)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(72, 23)
        Me.Label10.TabIndex = 20
        Me.Label10.Text = "Y axis label:"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(8, 120)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(72, 23)
        Me.Label9.TabIndex = 18
        Me.Label9.Text = "X axis:"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 64)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(72, 23)
        Me.Label8.TabIndex = 16
        Me.Label8.Text = "X axis label:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(8, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(40, 23)
        Me.Label7.TabIndex = 14
        Me.Label7.Text = "Title:"
        '
        '_copyToPreferencesButton
        '
        Me._copyToPreferencesButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._copyToPreferencesButton.Location = New System.Drawing.Point(8, 352)
        Me._copyToPreferencesButton.Name = "_copyToPreferencesButton"
        Me._copyToPreferencesButton.Size = New System.Drawing.Size(120, 23)
        Me._copyToPreferencesButton.TabIndex = 26
        Me._copyToPreferencesButton.Text = "Copy to preferences"
        '
        'ChartFontsForm
        '
        Me.AcceptButton = Me._okButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me._cancelButton
        Me.ClientSize = New System.Drawing.Size(322, 384)
        Me.Controls.Add(Me._copyToPreferencesButton)
        Me.Controls.Add(Me._legendFontColorSelector)
        Me.Controls.Add(Me._yAxisFontColorSelector)
        Me.Controls.Add(Me._yAxisLabelFontColorSelector)
        Me.Controls.Add(Me._xAxisFontColorSelector)
        Me.Controls.Add(Me._xAxisLabelFontColorSelector)
        Me.Controls.Add(Me._titleFontColorSelector)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me._okButton)
        Me.Controls.Add(Me._cancelButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "ChartFontsForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Graph font settings"
        Me.ResumeLayout(False)

    End Sub

End Class
