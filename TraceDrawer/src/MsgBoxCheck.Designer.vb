Partial Class MsgBoxCheck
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

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer


    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _iconPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents _textLabel As System.Windows.Forms.Label
    Friend WithEvents _doNotCheckBox As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._textLabel = New System.Windows.Forms.Label()
        Me._okButton = New System.Windows.Forms.Button()
        Me._doNotCheckBox = New System.Windows.Forms.CheckBox()
        Me._iconPictureBox = New System.Windows.Forms.PictureBox()
        CType(Me._iconPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        '_textLabel
        '
        Me._textLabel.Anchor = ((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me._textLabel.Location = New System.Drawing.Point(56, 16)
        Me._textLabel.Name = "_textLabel"
        Me._textLabel.Size = New System.Drawing.Size(136, 23)
        Me._textLabel.TabIndex = 0
        Me._textLabel.Text = "The fit arguments are set to default values."
        '
        '_okButton
        '
        Me._okButton.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me._okButton.Location = New System.Drawing.Point(64, 80)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 1
        Me._okButton.Text = "OK"
        '
        '_doNotCheckBox
        '
        Me._doNotCheckBox.Anchor = (System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left)
        Me._doNotCheckBox.Location = New System.Drawing.Point(8, 56)
        Me._doNotCheckBox.Name = "_doNotCheckBox"
        Me._doNotCheckBox.Size = New System.Drawing.Size(200, 24)
        Me._doNotCheckBox.TabIndex = 2
        Me._doNotCheckBox.Text = "&Do not show this message again."
        '
        '_iconPictureBox
        '
        Me._iconPictureBox.Location = New System.Drawing.Point(16, 16)
        Me._iconPictureBox.Name = "_iconPictureBox"
        Me._iconPictureBox.Size = New System.Drawing.Size(34, 34)
        Me._iconPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me._iconPictureBox.TabIndex = 3
        Me._iconPictureBox.TabStop = False
        '
        'MsgBoxCheck
        '
        Me.AcceptButton = Me._okButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(202, 112)
        Me.Controls.Add(Me._iconPictureBox)
        Me.Controls.Add(Me._doNotCheckBox)
        Me.Controls.Add(Me._okButton)
        Me.Controls.Add(Me._textLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "MsgBoxCheck"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "ResetFitSettingsMsgBox"
        CType(Me._iconPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
