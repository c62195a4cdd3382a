Partial Class CreateTextForm
    Inherits System.Windows.Forms.Form

    ' Attenzione: è richiesta la seguente dichiarazione per il Progettazione Windows Form
    ' Può essere modificata in Progettazione Windows Form. 
    ' Non modificarla utilizzando l'editor del codice.
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _borderCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _fillCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _colorPanel As System.Windows.Forms.Panel
    Friend WithEvents _colorButton As System.Windows.Forms.Button
    Friend WithEvents _FontColorSelector As FontColorSelector
    Friend WithEvents _leftRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _centerRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _rightRadioButton As System.Windows.Forms.RadioButton
    Friend WithEvents _textTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _xAxisRB As System.Windows.Forms.RadioButton
    Friend WithEvents _yAxisRB As System.Windows.Forms.RadioButton
    Friend WithEvents _outsideRB As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _axisValueTextbox As System.Windows.Forms.TextBox
    Friend WithEvents _axisCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _setOnAxisGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents _onAxisRB As System.Windows.Forms.RadioButton
    Friend WithEvents _insideRB As System.Windows.Forms.RadioButton

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    ' NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    ' Può essere modificata in Progettazione Windows Form.  
    ' Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._okButton = New System.Windows.Forms.Button
        Me._cancelButton = New System.Windows.Forms.Button
        Me._textTextBox = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me._borderCheckBox = New System.Windows.Forms.CheckBox
        Me._fillCheckBox = New System.Windows.Forms.CheckBox
        Me._colorPanel = New System.Windows.Forms.Panel
        Me._colorButton = New System.Windows.Forms.Button
        Me._FontColorSelector = New FontColorSelector
        Me._leftRadioButton = New System.Windows.Forms.RadioButton
        Me._centerRadioButton = New System.Windows.Forms.RadioButton
        Me._rightRadioButton = New System.Windows.Forms.RadioButton
        Me._setOnAxisGroupBox = New System.Windows.Forms.GroupBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me._onAxisRB = New System.Windows.Forms.RadioButton
        Me._outsideRB = New System.Windows.Forms.RadioButton
        Me._insideRB = New System.Windows.Forms.RadioButton
        Me._axisValueTextbox = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me._yAxisRB = New System.Windows.Forms.RadioButton
        Me._xAxisRB = New System.Windows.Forms.RadioButton
        Me._axisCheckBox = New System.Windows.Forms.CheckBox
        Me._setOnAxisGroupBox.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(174, 446)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 13
        Me._okButton.Text = "OK"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(93, 446)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 12
        Me._cancelButton.Text = "Cancel"
        '
        '_textTextBox
        '
        Me._textTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._textTextBox.Location = New System.Drawing.Point(8, 24)
        Me._textTextBox.Multiline = True
        Me._textTextBox.Name = "_textTextBox"
        Me._textTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me._textTextBox.Size = New System.Drawing.Size(238, 118)
        Me._textTextBox.TabIndex = 1
        Me._textTextBox.Text = "Write here..."
        Me._textTextBox.WordWrap = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Text:"
        '
        '_borderCheckBox
        '
        Me._borderCheckBox.Location = New System.Drawing.Point(8, 240)
        Me._borderCheckBox.Name = "_borderCheckBox"
        Me._borderCheckBox.Size = New System.Drawing.Size(104, 24)
        Me._borderCheckBox.TabIndex = 6
        Me._borderCheckBox.Text = "Textbox border"
        '
        '_fillCheckBox
        '
        Me._fillCheckBox.Location = New System.Drawing.Point(8, 264)
        Me._fillCheckBox.Name = "_fillCheckBox"
        Me._fillCheckBox.Size = New System.Drawing.Size(96, 24)
        Me._fillCheckBox.TabIndex = 7
        Me._fillCheckBox.Text = "Textbox fill"
        '
        '_colorPanel
        '
        Me._colorPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._colorPanel.Location = New System.Drawing.Point(160, 264)
        Me._colorPanel.Name = "_colorPanel"
        Me._colorPanel.Size = New System.Drawing.Size(16, 16)
        Me._colorPanel.TabIndex = 9
        '
        '_colorButton
        '
        Me._colorButton.Location = New System.Drawing.Point(96, 264)
        Me._colorButton.Name = "_colorButton"
        Me._colorButton.Size = New System.Drawing.Size(56, 23)
        Me._colorButton.TabIndex = 8
        Me._colorButton.Text = "&Color..."
        '
        '_FontColorSelector
        '
        Me._FontColorSelector.FontInfo = Nothing
        Me._FontColorSelector.Location = New System.Drawing.Point(8, 176)
        Me._FontColorSelector.Name = "_FontColorSelector"
        Me._FontColorSelector.Size = New System.Drawing.Size(200, 56)
        Me._FontColorSelector.TabIndex = 5
        '
        '_leftRadioButton
        '
        Me._leftRadioButton.Location = New System.Drawing.Point(8, 144)
        Me._leftRadioButton.Name = "_leftRadioButton"
        Me._leftRadioButton.Size = New System.Drawing.Size(48, 24)
        Me._leftRadioButton.TabIndex = 2
        Me._leftRadioButton.Text = "Left"
        '
        '_centerRadioButton
        '
        Me._centerRadioButton.Location = New System.Drawing.Point(80, 144)
        Me._centerRadioButton.Name = "_centerRadioButton"
        Me._centerRadioButton.Size = New System.Drawing.Size(56, 24)
        Me._centerRadioButton.TabIndex = 3
        Me._centerRadioButton.Text = "Center"
        '
        '_rightRadioButton
        '
        Me._rightRadioButton.Location = New System.Drawing.Point(152, 144)
        Me._rightRadioButton.Name = "_rightRadioButton"
        Me._rightRadioButton.Size = New System.Drawing.Size(56, 24)
        Me._rightRadioButton.TabIndex = 4
        Me._rightRadioButton.Text = "Right"
        '
        '_setOnAxisGroupBox
        '
        Me._setOnAxisGroupBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._setOnAxisGroupBox.Controls.Add(Me.Panel1)
        Me._setOnAxisGroupBox.Controls.Add(Me._axisValueTextbox)
        Me._setOnAxisGroupBox.Controls.Add(Me.Label2)
        Me._setOnAxisGroupBox.Controls.Add(Me._yAxisRB)
        Me._setOnAxisGroupBox.Controls.Add(Me._xAxisRB)
        Me._setOnAxisGroupBox.Enabled = False
        Me._setOnAxisGroupBox.Location = New System.Drawing.Point(8, 304)
        Me._setOnAxisGroupBox.Name = "_setOnAxisGroupBox"
        Me._setOnAxisGroupBox.Size = New System.Drawing.Size(240, 136)
        Me._setOnAxisGroupBox.TabIndex = 11
        Me._setOnAxisGroupBox.TabStop = False
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me._onAxisRB)
        Me.Panel1.Controls.Add(Me._outsideRB)
        Me.Panel1.Controls.Add(Me._insideRB)
        Me.Panel1.Location = New System.Drawing.Point(112, 24)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(104, 72)
        Me.Panel1.TabIndex = 2
        '
        '_onAxisRB
        '
        Me._onAxisRB.Location = New System.Drawing.Point(8, 48)
        Me._onAxisRB.Name = "_onAxisRB"
        Me._onAxisRB.Size = New System.Drawing.Size(104, 24)
        Me._onAxisRB.TabIndex = 2
        Me._onAxisRB.Text = "On Axis"
        '
        '_outsideRB
        '
        Me._outsideRB.Location = New System.Drawing.Point(8, 24)
        Me._outsideRB.Name = "_outsideRB"
        Me._outsideRB.Size = New System.Drawing.Size(96, 24)
        Me._outsideRB.TabIndex = 1
        Me._outsideRB.Text = "Outside graph"
        '
        '_insideRB
        '
        Me._insideRB.Checked = True
        Me._insideRB.Location = New System.Drawing.Point(8, 0)
        Me._insideRB.Name = "_insideRB"
        Me._insideRB.Size = New System.Drawing.Size(96, 24)
        Me._insideRB.TabIndex = 0
        Me._insideRB.TabStop = True
        Me._insideRB.Text = "Inside graph"
        '
        '_axisValueTextbox
        '
        Me._axisValueTextbox.Location = New System.Drawing.Point(80, 104)
        Me._axisValueTextbox.Name = "_axisValueTextbox"
        Me._axisValueTextbox.Size = New System.Drawing.Size(72, 20)
        Me._axisValueTextbox.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 107)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 23)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Axis value:"
        '
        '_yAxisRB
        '
        Me._yAxisRB.Location = New System.Drawing.Point(16, 56)
        Me._yAxisRB.Name = "_yAxisRB"
        Me._yAxisRB.Size = New System.Drawing.Size(104, 24)
        Me._yAxisRB.TabIndex = 1
        Me._yAxisRB.Text = "On Y axis"
        '
        '_xAxisRB
        '
        Me._xAxisRB.Checked = True
        Me._xAxisRB.Location = New System.Drawing.Point(16, 32)
        Me._xAxisRB.Name = "_xAxisRB"
        Me._xAxisRB.Size = New System.Drawing.Size(104, 24)
        Me._xAxisRB.TabIndex = 0
        Me._xAxisRB.TabStop = True
        Me._xAxisRB.Text = "On X axis"
        '
        '_axisCheckBox
        '
        Me._axisCheckBox.Location = New System.Drawing.Point(16, 299)
        Me._axisCheckBox.Name = "_axisCheckBox"
        Me._axisCheckBox.Size = New System.Drawing.Size(80, 24)
        Me._axisCheckBox.TabIndex = 10
        Me._axisCheckBox.Text = "Set on axis"
        '
        'CreateTextForm
        '
        Me.AcceptButton = Me._okButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me._cancelButton
        Me.ClientSize = New System.Drawing.Size(256, 478)
        Me.ControlBox = False
        Me.Controls.Add(Me._axisCheckBox)
        Me.Controls.Add(Me._setOnAxisGroupBox)
        Me.Controls.Add(Me._rightRadioButton)
        Me.Controls.Add(Me._centerRadioButton)
        Me.Controls.Add(Me._leftRadioButton)
        Me.Controls.Add(Me._colorButton)
        Me.Controls.Add(Me._colorPanel)
        Me.Controls.Add(Me._fillCheckBox)
        Me.Controls.Add(Me._borderCheckBox)
        Me.Controls.Add(Me._textTextBox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.Controls.Add(Me._FontColorSelector)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "CreateTextForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Create text box"
        Me._setOnAxisGroupBox.ResumeLayout(False)
        Me._setOnAxisGroupBox.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
