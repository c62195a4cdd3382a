<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LTPlatePositionEditControl
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._positionLabel = New System.Windows.Forms.Label
        Me._nameLabel = New System.Windows.Forms.Label
        Me._nameTextBox = New System.Windows.Forms.TextBox
        Me._notUsedRadioButton = New System.Windows.Forms.RadioButton
        Me._targetRadioButton = New System.Windows.Forms.RadioButton
        Me._backgroundRadioButton = New System.Windows.Forms.RadioButton
        Me._posCtrlRadioButton = New System.Windows.Forms.RadioButton
        Me._negCtrlRadioButton = New System.Windows.Forms.RadioButton
        Me.SuspendLayout()
        '
        '_positionLabel
        '
        Me._positionLabel.AutoSize = True
        Me._positionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._positionLabel.Location = New System.Drawing.Point(3, 0)
        Me._positionLabel.Name = "_positionLabel"
        Me._positionLabel.Size = New System.Drawing.Size(66, 16)
        Me._positionLabel.TabIndex = 0
        Me._positionLabel.Text = "Position 1"
        '
        '_nameLabel
        '
        Me._nameLabel.AutoSize = True
        Me._nameLabel.Location = New System.Drawing.Point(3, 27)
        Me._nameLabel.Name = "_nameLabel"
        Me._nameLabel.Size = New System.Drawing.Size(38, 13)
        Me._nameLabel.TabIndex = 1
        Me._nameLabel.Text = "Name:"
        '
        '_nameTextBox
        '
        Me._nameTextBox.Location = New System.Drawing.Point(47, 24)
        Me._nameTextBox.MaxLength = 16
        Me._nameTextBox.Name = "_nameTextBox"
        Me._nameTextBox.Size = New System.Drawing.Size(169, 20)
        Me._nameTextBox.TabIndex = 2
        '
        '_notUsedRadioButton
        '
        Me._notUsedRadioButton.AutoSize = True
        Me._notUsedRadioButton.Checked = True
        Me._notUsedRadioButton.Location = New System.Drawing.Point(148, 73)
        Me._notUsedRadioButton.Name = "_notUsedRadioButton"
        Me._notUsedRadioButton.Size = New System.Drawing.Size(68, 17)
        Me._notUsedRadioButton.TabIndex = 7
        Me._notUsedRadioButton.TabStop = True
        Me._notUsedRadioButton.Text = "Not used"
        Me._notUsedRadioButton.UseVisualStyleBackColor = True
        '
        '_targetRadioButton
        '
        Me._targetRadioButton.AutoSize = True
        Me._targetRadioButton.Location = New System.Drawing.Point(6, 50)
        Me._targetRadioButton.Name = "_targetRadioButton"
        Me._targetRadioButton.Size = New System.Drawing.Size(56, 17)
        Me._targetRadioButton.TabIndex = 3
        Me._targetRadioButton.Text = "Target"
        Me._targetRadioButton.UseVisualStyleBackColor = True
        '
        '_backgroundRadioButton
        '
        Me._backgroundRadioButton.AutoSize = True
        Me._backgroundRadioButton.Location = New System.Drawing.Point(73, 50)
        Me._backgroundRadioButton.Name = "_backgroundRadioButton"
        Me._backgroundRadioButton.Size = New System.Drawing.Size(83, 17)
        Me._backgroundRadioButton.TabIndex = 4
        Me._backgroundRadioButton.Text = "Background"
        Me._backgroundRadioButton.UseVisualStyleBackColor = True
        '
        '_posCtrlRadioButton
        '
        Me._posCtrlRadioButton.AutoSize = True
        Me._posCtrlRadioButton.Location = New System.Drawing.Point(6, 73)
        Me._posCtrlRadioButton.Name = "_posCtrlRadioButton"
        Me._posCtrlRadioButton.Size = New System.Drawing.Size(61, 17)
        Me._posCtrlRadioButton.TabIndex = 5
        Me._posCtrlRadioButton.TabStop = True
        Me._posCtrlRadioButton.Text = "Pos.Ctrl"
        Me._posCtrlRadioButton.UseVisualStyleBackColor = True
        '
        '_negCtrlRadioButton
        '
        Me._negCtrlRadioButton.AutoSize = True
        Me._negCtrlRadioButton.Location = New System.Drawing.Point(73, 73)
        Me._negCtrlRadioButton.Name = "_negCtrlRadioButton"
        Me._negCtrlRadioButton.Size = New System.Drawing.Size(63, 17)
        Me._negCtrlRadioButton.TabIndex = 6
        Me._negCtrlRadioButton.TabStop = True
        Me._negCtrlRadioButton.Text = "Neg.Ctrl"
        Me._negCtrlRadioButton.UseVisualStyleBackColor = True
        '
        'LTPlatePositionEditControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me._negCtrlRadioButton)
        Me.Controls.Add(Me._posCtrlRadioButton)
        Me.Controls.Add(Me._backgroundRadioButton)
        Me.Controls.Add(Me._targetRadioButton)
        Me.Controls.Add(Me._notUsedRadioButton)
        Me.Controls.Add(Me._nameTextBox)
        Me.Controls.Add(Me._nameLabel)
        Me.Controls.Add(Me._positionLabel)
        Me.Name = "LTPlatePositionEditControl"
        Me.Size = New System.Drawing.Size(227, 100)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents _positionLabel As System.Windows.Forms.Label
    Friend WithEvents _nameLabel As System.Windows.Forms.Label
    Friend WithEvents _nameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _notUsedRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _targetRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _backgroundRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _posCtrlRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _negCtrlRadioButton As System.Windows.Forms.RadioButton

#End Region

End Class
