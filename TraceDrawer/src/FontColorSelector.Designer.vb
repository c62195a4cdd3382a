Partial Class FontColorSelector
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    Private WithEvents _fontButton As System.Windows.Forms.Button
    Private WithEvents _colorPanel As System.Windows.Forms.Panel
    Private WithEvents _fontDescriptionLabel As System.Windows.Forms.Label
    Private WithEvents _angleTextBox As System.Windows.Forms.TextBox
    Private WithEvents Label1 As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._fontButton = New System.Windows.Forms.Button
        Me._colorPanel = New System.Windows.Forms.Panel
        Me._fontDescriptionLabel = New System.Windows.Forms.Label
        Me._angleTextBox = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        '_fontButton
        '
        Me._fontButton.Location = New System.Drawing.Point(0, 0)
        Me._fontButton.Name = "_fontButton"
        Me._fontButton.Size = New System.Drawing.Size(48, 23)
        Me._fontButton.TabIndex = 0
        Me._fontButton.Text = "Font..."
        '
        '_colorPanel
        '
        Me._colorPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._colorPanel.Location = New System.Drawing.Point(53, 4)
        Me._colorPanel.Name = "_colorPanel"
        Me._colorPanel.Size = New System.Drawing.Size(16, 16)
        Me._colorPanel.TabIndex = 1
        '
        '_fontDescriptionLabel
        '
        Me._fontDescriptionLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._fontDescriptionLabel.Location = New System.Drawing.Point(80, 4)
        Me._fontDescriptionLabel.Name = "_fontDescriptionLabel"
        Me._fontDescriptionLabel.Size = New System.Drawing.Size(104, 28)
        Me._fontDescriptionLabel.TabIndex = 2
        Me._fontDescriptionLabel.Text = "Arial, 16 pt"
        '
        '_angleTextBox
        '
        Me._angleTextBox.Location = New System.Drawing.Point(80, 32)
        Me._angleTextBox.Name = "_angleTextBox"
        Me._angleTextBox.Size = New System.Drawing.Size(32, 20)
        Me._angleTextBox.TabIndex = 4
        Me._angleTextBox.Text = "-360"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(40, 34)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 24)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Angle"
        '
        'FontColorSelector
        '
        Me.Controls.Add(Me._angleTextBox)
        Me.Controls.Add(Me._fontDescriptionLabel)
        Me.Controls.Add(Me._colorPanel)
        Me.Controls.Add(Me._fontButton)
        Me.Controls.Add(Me.Label1)
        Me.Name = "FontColorSelector"
        Me.Size = New System.Drawing.Size(184, 56)
        Me.ResumeLayout(False)

    End Sub

End Class
