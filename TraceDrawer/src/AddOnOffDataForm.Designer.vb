Partial Class AddOnOffDataForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents _nameLabel As System.Windows.Forms.Label
    Friend WithEvents _kaLabel As System.Windows.Forms.Label
    Friend WithEvents _kdLabel As System.Windows.Forms.Label
    Friend WithEvents _nameTextBox As TextBoxEx
    Friend WithEvents _kaTextBox As TextBoxEx
    Friend WithEvents _kdTextBox As TextBoxEx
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
        Me._nameLabel = New System.Windows.Forms.Label
        Me._kaLabel = New System.Windows.Forms.Label
        Me._kdLabel = New System.Windows.Forms.Label
        Me._nameTextBox = New TextBoxEx
        Me._kaTextBox = New TextBoxEx
        Me._kdTextBox = New TextBoxEx
        Me._okButton = New System.Windows.Forms.Button
        Me._cancelButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        '_nameLabel
        '
        Me._nameLabel.Location = New System.Drawing.Point(8, 11)
        Me._nameLabel.Name = "_nameLabel"
        Me._nameLabel.Size = New System.Drawing.Size(90, 16)
        Me._nameLabel.Text = "Name"
        '
        '_kaLabel
        '
        Me._kaLabel.Location = New System.Drawing.Point(8, 39)
        Me._kaLabel.Name = "_kaLabel"
        Me._kaLabel.Size = New System.Drawing.Size(90, 16)
        Me._kaLabel.Text = "ka (1/(M*s))"
        '
        '_kdLabel
        '
        Me._kdLabel.Location = New System.Drawing.Point(8, 67)
        Me._kdLabel.Name = "_kdLabel"
        Me._kdLabel.Size = New System.Drawing.Size(90, 16)
        Me._kdLabel.Text = "kd (1/s)"
        '
        '_nameTextBox
        '
        Me._nameTextBox.Location = New System.Drawing.Point(104, 8)
        Me._nameTextBox.Name = "_nameTextBox"
        Me._nameTextBox.Size = New System.Drawing.Size(160, 20)
        Me._nameTextBox.TabIndex = 0
        '
        '_kaTextBox
        '
        Me._kaTextBox.Location = New System.Drawing.Point(104, 36)
        Me._kaTextBox.Name = "_kaTextBox"
        Me._kaTextBox.Size = New System.Drawing.Size(160, 20)
        Me._kaTextBox.TabIndex = 1
        '
        '_kdTextBox
        '
        Me._kdTextBox.Location = New System.Drawing.Point(104, 64)
        Me._kdTextBox.Name = "_kdTextBox"
        Me._kdTextBox.Size = New System.Drawing.Size(160, 20)
        Me._kdTextBox.TabIndex = 2
        '
        '_okButton
        '
        Me._okButton.Location = New System.Drawing.Point(108, 96)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 3
        Me._okButton.Text = "OK"
        '
        '_cancelButton
        '
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(189, 96)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 4
        Me._cancelButton.Text = "Cancel"
        '
        'AddOnOffDataForm
        '
        Me.AcceptButton = Me._okButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me._cancelButton
        Me.ClientSize = New System.Drawing.Size(272, 128)
        Me.Controls.Add(Me._nameLabel)
        Me.Controls.Add(Me._kaLabel)
        Me.Controls.Add(Me._kdLabel)
        Me.Controls.Add(Me._nameTextBox)
        Me.Controls.Add(Me._kaTextBox)
        Me.Controls.Add(Me._kdTextBox)
        Me.Controls.Add(Me._okButton)
        Me.Controls.Add(Me._cancelButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AddOnOffDataForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Enter on/off rate data"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
