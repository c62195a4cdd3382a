<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AffinitySettingsForm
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
        Me._okButton = New System.Windows.Forms.Button
        Me._cancelButton = New System.Windows.Forms.Button
        Me._modelLabel = New System.Windows.Forms.Label
        Me._defaultButton = New System.Windows.Forms.Button
        Me._editTextBox = New TextBoxEx
        Me._settingsListViewEx = New ListViewEx
        Me._fitColumnHeader = New System.Windows.Forms.ColumnHeader
        Me._parameterColumnHeader = New System.Windows.Forms.ColumnHeader
        Me._valueColumnHeader = New System.Windows.Forms.ColumnHeader
        Me.SuspendLayout()
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me._okButton.Location = New System.Drawing.Point(229, 132)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 0
        Me._okButton.Text = "OK"
        Me._okButton.UseVisualStyleBackColor = True
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(148, 132)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 1
        Me._cancelButton.Text = "Cancel"
        Me._cancelButton.UseVisualStyleBackColor = True
        '
        '_modelLabel
        '
        Me._modelLabel.AutoSize = True
        Me._modelLabel.Location = New System.Drawing.Point(12, 9)
        Me._modelLabel.Name = "_modelLabel"
        Me._modelLabel.Size = New System.Drawing.Size(120, 13)
        Me._modelLabel.TabIndex = 4
        Me._modelLabel.Text = "Start values for fit model"
        '
        '_defaultButton
        '
        Me._defaultButton.Location = New System.Drawing.Point(12, 132)
        Me._defaultButton.Name = "_defaultButton"
        Me._defaultButton.Size = New System.Drawing.Size(89, 23)
        Me._defaultButton.TabIndex = 5
        Me._defaultButton.Text = "Default values"
        Me._defaultButton.UseVisualStyleBackColor = True
        '
        '_editTextBox
        '
        Me._editTextBox.AcceptsReturn = True
        Me._editTextBox.Location = New System.Drawing.Point(74, 82)
        Me._editTextBox.Name = "_editTextBox"
        Me._editTextBox.Size = New System.Drawing.Size(100, 20)
        Me._editTextBox.TabIndex = 3
        Me._editTextBox.Visible = False
        '
        '_settingsListViewEx
        '
        Me._settingsListViewEx.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._settingsListViewEx.CheckBoxes = True
        Me._settingsListViewEx.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me._fitColumnHeader, Me._parameterColumnHeader, Me._valueColumnHeader})
        Me._settingsListViewEx.DoubleClickActivation = False
        Me._settingsListViewEx.Editable = True
        Me._settingsListViewEx.FullRowSelect = True
        Me._settingsListViewEx.GridLines = True
        Me._settingsListViewEx.Location = New System.Drawing.Point(12, 25)
        Me._settingsListViewEx.MultiSelect = False
        Me._settingsListViewEx.Name = "_settingsListViewEx"
        Me._settingsListViewEx.ShowCopyToClipboardMenu = False
        Me._settingsListViewEx.Size = New System.Drawing.Size(292, 101)
        Me._settingsListViewEx.TabIndex = 2
        Me._settingsListViewEx.UseCompatibleStateImageBehavior = False
        Me._settingsListViewEx.View = System.Windows.Forms.View.Details
        '
        '_fitColumnHeader
        '
        Me._fitColumnHeader.Text = "Fit"
        Me._fitColumnHeader.Width = 28
        '
        '_parameterColumnHeader
        '
        Me._parameterColumnHeader.Text = "Argument name"
        Me._parameterColumnHeader.Width = 100
        '
        '_valueColumnHeader
        '
        Me._valueColumnHeader.Text = "Start value"
        Me._valueColumnHeader.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me._valueColumnHeader.Width = 87
        '
        'AffinitySettingsForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(316, 167)
        Me.ControlBox = False
        Me.Controls.Add(Me._defaultButton)
        Me.Controls.Add(Me._editTextBox)
        Me.Controls.Add(Me._settingsListViewEx)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.Controls.Add(Me._modelLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AffinitySettingsForm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Fit settings"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _settingsListViewEx As ListViewEx
    Friend WithEvents _parameterColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _valueColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _modelLabel As System.Windows.Forms.Label
    Friend WithEvents _editTextBox As TextBoxEx
    Friend WithEvents _defaultButton As System.Windows.Forms.Button
    Friend WithEvents _fitColumnHeader As System.Windows.Forms.ColumnHeader
End Class
