Partial Class CustomHalflifeFormEx
    Inherits System.Windows.Forms.Form

    Friend WithEvents _halflifeLabel As System.Windows.Forms.Label
    Friend WithEvents _halflifeTextBox As TextBoxEx
    Friend WithEvents _unitComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._halflifeLabel = New System.Windows.Forms.Label
        Me._halflifeTextBox = New TextBoxEx
        Me._unitComboBox = New System.Windows.Forms.ComboBox
        Me._okButton = New System.Windows.Forms.Button
        Me._cancelButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        '_halflifeLabel
        '
        Me._halflifeLabel.Location = New System.Drawing.Point(8, 11)
        Me._halflifeLabel.Name = "_halflifeLabel"
        Me._halflifeLabel.Size = New System.Drawing.Size(60, 16)
        Me._halflifeLabel.Text = "Half-life"
        '
        '_halflifeTextBox
        '
        Me._halflifeTextBox.Location = New System.Drawing.Point(72, 8)
        Me._halflifeTextBox.Name = "_halflifeTextBox"
        Me._halflifeTextBox.Size = New System.Drawing.Size(100, 20)
        Me._halflifeTextBox.TabIndex = 0
        '
        '_unitComboBox
        '
        Me._unitComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._unitComboBox.Items.AddRange(New Object() {"seconds", "minutes", "hours", "days"})
        Me._unitComboBox.Location = New System.Drawing.Point(178, 8)
        Me._unitComboBox.Name = "_unitComboBox"
        Me._unitComboBox.Size = New System.Drawing.Size(86, 21)
        Me._unitComboBox.TabIndex = 1
        '
        '_okButton
        '
        Me._okButton.Location = New System.Drawing.Point(108, 40)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 2
        Me._okButton.Text = "OK"
        '
        '_cancelButton
        '
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(189, 40)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 3
        Me._cancelButton.Text = "Cancel"
        '
        'CustomHalflifeFormEx
        '
        Me.AcceptButton = Me._okButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me._cancelButton
        Me.ClientSize = New System.Drawing.Size(272, 72)
        Me.Controls.Add(Me._halflifeLabel)
        Me.Controls.Add(Me._halflifeTextBox)
        Me.Controls.Add(Me._unitComboBox)
        Me.Controls.Add(Me._okButton)
        Me.Controls.Add(Me._cancelButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CustomHalflifeFormEx"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Custom half-life"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
