Partial Class ExportChartForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExportChartForm))
		Me._closeButton = New System.Windows.Forms.Button
		Me.Label1 = New System.Windows.Forms.Label
		Me.Label2 = New System.Windows.Forms.Label
		Me.Label3 = New System.Windows.Forms.Label
		Me._copyToClipBoardButton = New System.Windows.Forms.Button
		Me._saveFileDialog = New System.Windows.Forms.SaveFileDialog
		Me._saveAsButton = New System.Windows.Forms.Button
		Me._pixelWidthTextBox = New System.Windows.Forms.TextBox
		Me._pixelHeightTextBox = New System.Windows.Forms.TextBox
		Me._dpiTextBox = New System.Windows.Forms.TextBox
		Me.Label4 = New System.Windows.Forms.Label
		Me._unitComboBox = New System.Windows.Forms.ComboBox
		Me._previewPictureBox = New System.Windows.Forms.PictureBox
		Me._preViewButton = New System.Windows.Forms.Button
		Me._heightTextBox = New System.Windows.Forms.TextBox
		Me._widthTextBox = New System.Windows.Forms.TextBox
		Me.Label5 = New System.Windows.Forms.Label
		Me.Label6 = New System.Windows.Forms.Label
		Me._antiAliasingCheckBox = New System.Windows.Forms.CheckBox
		Me._scaleCheckBox = New System.Windows.Forms.CheckBox
		Me._keepProportionsCheckBox = New System.Windows.Forms.CheckBox
		Me._keepProportionsPictureBox2 = New System.Windows.Forms.PictureBox
		Me._keepProportionsPictureBox1 = New System.Windows.Forms.PictureBox
		Me._HScrollBar = New System.Windows.Forms.HScrollBar
		Me._VScrollBar = New System.Windows.Forms.VScrollBar
		Me._restoreProportionsButton = New System.Windows.Forms.Button
		Me._showTitleCheckBox = New System.Windows.Forms.CheckBox
		CType(Me._previewPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me._keepProportionsPictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
		CType(Me._keepProportionsPictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'_closeButton
		'
		Me._closeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._closeButton.Location = New System.Drawing.Point(390, 518)
		Me._closeButton.Name = "_closeButton"
		Me._closeButton.Size = New System.Drawing.Size(75, 23)
		Me._closeButton.TabIndex = 19
		Me._closeButton.Text = "&Close"
		'
		'Label1
		'
		Me.Label1.Location = New System.Drawing.Point(152, 32)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(72, 23)
		Me.Label1.TabIndex = 9
		Me.Label1.Text = "Width pixels:"
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(152, 56)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(72, 23)
		Me.Label2.TabIndex = 11
		Me.Label2.Text = "Height pixels:"
		'
		'Label3
		'
		Me.Label3.Location = New System.Drawing.Point(8, 82)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(40, 23)
		Me.Label3.TabIndex = 6
		Me.Label3.Text = "Dpi:"
		'
		'_copyToClipBoardButton
		'
		Me._copyToClipBoardButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me._copyToClipBoardButton.Location = New System.Drawing.Point(8, 518)
		Me._copyToClipBoardButton.Name = "_copyToClipBoardButton"
		Me._copyToClipBoardButton.Size = New System.Drawing.Size(104, 23)
		Me._copyToClipBoardButton.TabIndex = 17
		Me._copyToClipBoardButton.Text = "C&opy to clipboard"
		'
		'_saveFileDialog
		'
		Me._saveFileDialog.Title = "Save image as"
		'
		'_saveAsButton
		'
		Me._saveAsButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me._saveAsButton.Location = New System.Drawing.Point(118, 518)
		Me._saveAsButton.Name = "_saveAsButton"
		Me._saveAsButton.Size = New System.Drawing.Size(75, 23)
		Me._saveAsButton.TabIndex = 18
		Me._saveAsButton.Text = "&Save as..."
		'
		'_pixelWidthTextBox
		'
		Me._pixelWidthTextBox.Location = New System.Drawing.Point(232, 32)
		Me._pixelWidthTextBox.Name = "_pixelWidthTextBox"
		Me._pixelWidthTextBox.Size = New System.Drawing.Size(64, 20)
		Me._pixelWidthTextBox.TabIndex = 10
		Me._pixelWidthTextBox.Text = "300"
		'
		'_pixelHeightTextBox
		'
		Me._pixelHeightTextBox.Location = New System.Drawing.Point(232, 56)
		Me._pixelHeightTextBox.Name = "_pixelHeightTextBox"
		Me._pixelHeightTextBox.Size = New System.Drawing.Size(64, 20)
		Me._pixelHeightTextBox.TabIndex = 12
		Me._pixelHeightTextBox.Text = "300"
		'
		'_dpiTextBox
		'
		Me._dpiTextBox.Location = New System.Drawing.Point(56, 80)
		Me._dpiTextBox.Name = "_dpiTextBox"
		Me._dpiTextBox.Size = New System.Drawing.Size(64, 20)
		Me._dpiTextBox.TabIndex = 7
		Me._dpiTextBox.Text = "72"
		'
		'Label4
		'
		Me.Label4.Location = New System.Drawing.Point(8, 11)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(32, 16)
		Me.Label4.TabIndex = 0
		Me.Label4.Text = "Unit:"
		'
		'_unitComboBox
		'
		Me._unitComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me._unitComboBox.Location = New System.Drawing.Point(56, 8)
		Me._unitComboBox.Name = "_unitComboBox"
		Me._unitComboBox.Size = New System.Drawing.Size(64, 21)
		Me._unitComboBox.TabIndex = 1
		'
		'_previewPictureBox
		'
		Me._previewPictureBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._previewPictureBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me._previewPictureBox.Location = New System.Drawing.Point(8, 136)
		Me._previewPictureBox.Name = "_previewPictureBox"
		Me._previewPictureBox.Size = New System.Drawing.Size(440, 360)
		Me._previewPictureBox.TabIndex = 11
		Me._previewPictureBox.TabStop = False
		'
		'_preViewButton
		'
		Me._preViewButton.Location = New System.Drawing.Point(373, 77)
		Me._preViewButton.Name = "_preViewButton"
		Me._preViewButton.Size = New System.Drawing.Size(75, 23)
		Me._preViewButton.TabIndex = 15
		Me._preViewButton.Text = "&Preview"
		'
		'_heightTextBox
		'
		Me._heightTextBox.Location = New System.Drawing.Point(56, 56)
		Me._heightTextBox.Name = "_heightTextBox"
		Me._heightTextBox.Size = New System.Drawing.Size(64, 20)
		Me._heightTextBox.TabIndex = 5
		'
		'_widthTextBox
		'
		Me._widthTextBox.Location = New System.Drawing.Point(56, 32)
		Me._widthTextBox.Name = "_widthTextBox"
		Me._widthTextBox.Size = New System.Drawing.Size(64, 20)
		Me._widthTextBox.TabIndex = 3
		'
		'Label5
		'
		Me.Label5.Location = New System.Drawing.Point(8, 56)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(40, 23)
		Me.Label5.TabIndex = 4
		Me.Label5.Text = "Height:"
		'
		'Label6
		'
		Me.Label6.Location = New System.Drawing.Point(8, 32)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(40, 23)
		Me.Label6.TabIndex = 2
		Me.Label6.Text = "Width:"
		'
		'_antiAliasingCheckBox
		'
		Me._antiAliasingCheckBox.Location = New System.Drawing.Point(232, 106)
		Me._antiAliasingCheckBox.Name = "_antiAliasingCheckBox"
		Me._antiAliasingCheckBox.Size = New System.Drawing.Size(88, 24)
		Me._antiAliasingCheckBox.TabIndex = 13
		Me._antiAliasingCheckBox.Text = "Antialiasing"
		'
		'_scaleCheckBox
		'
		Me._scaleCheckBox.Location = New System.Drawing.Point(373, 106)
		Me._scaleCheckBox.Name = "_scaleCheckBox"
		Me._scaleCheckBox.Size = New System.Drawing.Size(80, 24)
		Me._scaleCheckBox.TabIndex = 16
		Me._scaleCheckBox.Text = "Scale to fit"
		'
		'_keepProportionsCheckBox
		'
		Me._keepProportionsCheckBox.Location = New System.Drawing.Point(56, 106)
		Me._keepProportionsCheckBox.Name = "_keepProportionsCheckBox"
		Me._keepProportionsCheckBox.Size = New System.Drawing.Size(112, 24)
		Me._keepProportionsCheckBox.TabIndex = 8
		Me._keepProportionsCheckBox.Text = "Keep proportions"
		'
		'_keepProportionsPictureBox2
		'
		Me._keepProportionsPictureBox2.Image = CType(resources.GetObject("_keepProportionsPictureBox2.Image"), System.Drawing.Image)
		Me._keepProportionsPictureBox2.Location = New System.Drawing.Point(296, 30)
		Me._keepProportionsPictureBox2.Name = "_keepProportionsPictureBox2"
		Me._keepProportionsPictureBox2.Size = New System.Drawing.Size(16, 48)
		Me._keepProportionsPictureBox2.TabIndex = 20
		Me._keepProportionsPictureBox2.TabStop = False
		Me._keepProportionsPictureBox2.Visible = False
		'
		'_keepProportionsPictureBox1
		'
		Me._keepProportionsPictureBox1.Image = CType(resources.GetObject("_keepProportionsPictureBox1.Image"), System.Drawing.Image)
		Me._keepProportionsPictureBox1.Location = New System.Drawing.Point(120, 30)
		Me._keepProportionsPictureBox1.Name = "_keepProportionsPictureBox1"
		Me._keepProportionsPictureBox1.Size = New System.Drawing.Size(16, 48)
		Me._keepProportionsPictureBox1.TabIndex = 21
		Me._keepProportionsPictureBox1.TabStop = False
		Me._keepProportionsPictureBox1.Visible = False
		'
		'_HScrollBar
		'
		Me._HScrollBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._HScrollBar.Location = New System.Drawing.Point(8, 496)
		Me._HScrollBar.Name = "_HScrollBar"
		Me._HScrollBar.Size = New System.Drawing.Size(440, 17)
		Me._HScrollBar.TabIndex = 20
		'
		'_VScrollBar
		'
		Me._VScrollBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me._VScrollBar.Location = New System.Drawing.Point(448, 136)
		Me._VScrollBar.Name = "_VScrollBar"
		Me._VScrollBar.Size = New System.Drawing.Size(17, 360)
		Me._VScrollBar.TabIndex = 21
		'
		'_restoreProportionsButton
		'
		Me._restoreProportionsButton.Location = New System.Drawing.Point(333, 30)
		Me._restoreProportionsButton.Name = "_restoreProportionsButton"
		Me._restoreProportionsButton.Size = New System.Drawing.Size(114, 23)
		Me._restoreProportionsButton.TabIndex = 14
		Me._restoreProportionsButton.Text = "Restore proportions"
		Me._restoreProportionsButton.UseVisualStyleBackColor = True
		'
		'_showTitleCheckBox
		'
		Me._showTitleCheckBox.AutoSize = True
		Me._showTitleCheckBox.Checked = True
		Me._showTitleCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
		Me._showTitleCheckBox.Location = New System.Drawing.Point(232, 88)
		Me._showTitleCheckBox.Name = "_showTitleCheckBox"
		Me._showTitleCheckBox.Size = New System.Drawing.Size(72, 17)
		Me._showTitleCheckBox.TabIndex = 22
		Me._showTitleCheckBox.Text = "Show title"
		Me._showTitleCheckBox.UseVisualStyleBackColor = True
		'
		'ExportChartForm
		'
		Me.AcceptButton = Me._preViewButton
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(472, 550)
		Me.Controls.Add(Me._showTitleCheckBox)
		Me.Controls.Add(Me._restoreProportionsButton)
		Me.Controls.Add(Me._VScrollBar)
		Me.Controls.Add(Me._HScrollBar)
		Me.Controls.Add(Me._keepProportionsPictureBox1)
		Me.Controls.Add(Me._keepProportionsPictureBox2)
		Me.Controls.Add(Me._keepProportionsCheckBox)
		Me.Controls.Add(Me._scaleCheckBox)
		Me.Controls.Add(Me._antiAliasingCheckBox)
		Me.Controls.Add(Me._heightTextBox)
		Me.Controls.Add(Me._widthTextBox)
		Me.Controls.Add(Me._dpiTextBox)
		Me.Controls.Add(Me._pixelHeightTextBox)
		Me.Controls.Add(Me._pixelWidthTextBox)
		Me.Controls.Add(Me.Label5)
		Me.Controls.Add(Me.Label6)
		Me.Controls.Add(Me._preViewButton)
		Me.Controls.Add(Me._previewPictureBox)
		Me.Controls.Add(Me._unitComboBox)
		Me.Controls.Add(Me._saveAsButton)
		Me.Controls.Add(Me._copyToClipBoardButton)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me._closeButton)
		Me.Controls.Add(Me.Label4)
		Me.MinimumSize = New System.Drawing.Size(488, 528)
		Me.Name = "ExportChartForm"
		Me.ShowIcon = False
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Export graph image"
		CType(Me._previewPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me._keepProportionsPictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
		CType(Me._keepProportionsPictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

#End Region

	Friend WithEvents _closeButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents _copyToClipBoardButton As System.Windows.Forms.Button
    Friend WithEvents _saveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents _saveAsButton As System.Windows.Forms.Button
    Friend WithEvents _dpiTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents _unitComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _previewPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents _preViewButton As System.Windows.Forms.Button
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents _pixelWidthTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _pixelHeightTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _antiAliasingCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _heightTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _widthTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _scaleCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _keepProportionsCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _keepProportionsPictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents _keepProportionsPictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents _HScrollBar As System.Windows.Forms.HScrollBar
	Friend WithEvents _VScrollBar As System.Windows.Forms.VScrollBar
	Friend WithEvents _restoreProportionsButton As System.Windows.Forms.Button
	Friend WithEvents _showTitleCheckBox As System.Windows.Forms.CheckBox
End Class
