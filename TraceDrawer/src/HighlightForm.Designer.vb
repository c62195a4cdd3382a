Partial Class HighlightForm
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _colorComboBox As System.Windows.Forms.ComboBox

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me._cancelButton = New System.Windows.Forms.Button()
        Me._okButton = New System.Windows.Forms.Button()
        Me._colorComboBox = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        '_cancelButton
        '
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(12, 39)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 1
        Me._cancelButton.Text = "Cancel"
        '
        '_okButton
        '
        Me._okButton.Location = New System.Drawing.Point(93, 39)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 2
        Me._okButton.Text = "OK"
        '
        '_colorComboBox
        '
        Me._colorComboBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me._colorComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._colorComboBox.FormattingEnabled = True
        Me._colorComboBox.Location = New System.Drawing.Point(12, 12)
        Me._colorComboBox.Name = "_colorComboBox"
        Me._colorComboBox.Size = New System.Drawing.Size(153, 21)
        Me._colorComboBox.Sorted = False
        Me._colorComboBox.TabIndex = 0
        '
        'HighlightForm
        '
        Me.AcceptButton = Me._okButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me._cancelButton
        Me.ClientSize = New System.Drawing.Size(177, 72)
        Me.ControlBox = False
        Me.Controls.Add(Me._colorComboBox)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "HighlightForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select highlight color"
        Me.ResumeLayout(False)

    End Sub

End Class
