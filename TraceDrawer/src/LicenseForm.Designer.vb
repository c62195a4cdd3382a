Partial Class LicenseForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents _infoLabel As System.Windows.Forms.Label
    Friend WithEvents _licenseTextBox As System.Windows.Forms.TextBox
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
        Me._infoLabel = New System.Windows.Forms.Label
        Me._licenseTextBox = New System.Windows.Forms.TextBox
        Me._okButton = New System.Windows.Forms.Button
        Me._cancelButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        '_infoLabel
        '
        Me._infoLabel.Location = New System.Drawing.Point(8, 8)
        Me._infoLabel.Name = "_infoLabel"
        Me._infoLabel.Size = New System.Drawing.Size(376, 32)
        Me._infoLabel.Text = "Enter your license key(s), for example <LTV-XXXXXXXX>. Several keys may be entered, one per line."
        '
        '_licenseTextBox
        '
        Me._licenseTextBox.Location = New System.Drawing.Point(8, 44)
        Me._licenseTextBox.Multiline = True
        Me._licenseTextBox.Name = "_licenseTextBox"
        Me._licenseTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me._licenseTextBox.Size = New System.Drawing.Size(376, 80)
        Me._licenseTextBox.TabIndex = 0
        '
        '_okButton
        '
        Me._okButton.Location = New System.Drawing.Point(228, 132)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 1
        Me._okButton.Text = "OK"
        '
        '_cancelButton
        '
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(309, 132)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 2
        Me._cancelButton.Text = "Cancel"
        '
        'LicenseForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me._cancelButton
        Me.ClientSize = New System.Drawing.Size(392, 164)
        Me.Controls.Add(Me._infoLabel)
        Me.Controls.Add(Me._licenseTextBox)
        Me.Controls.Add(Me._okButton)
        Me.Controls.Add(Me._cancelButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "LicenseForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "TraceDrawer license key"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
