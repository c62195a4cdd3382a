Partial Class PreferencesDialog
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents _addRunNameToCurveCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents _undoStackComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _okButton As System.Windows.Forms.Button
    Friend WithEvents _cancelButton As System.Windows.Forms.Button
    Friend WithEvents _highlightColorPanel As System.Windows.Forms.Panel
    Friend WithEvents _highlightColorBotton As System.Windows.Forms.Button
    Friend WithEvents _selectedColorPanel As System.Windows.Forms.Panel
    Friend WithEvents _selectedColorButton As System.Windows.Forms.Button
    Friend WithEvents _numberFormatTextbox As TextBoxEx
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _advancedLTDataCheck As System.Windows.Forms.CheckBox
    Friend WithEvents _colorDialog As System.Windows.Forms.ColorDialog
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _heightTextBox As TextBoxEx
    Friend WithEvents _widthTextBox As TextBoxEx
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents _logoPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents _logoButton As System.Windows.Forms.Button
    Friend WithEvents _noLogoLable As System.Windows.Forms.Label
    Friend WithEvents _preferencesTabControl As System.Windows.Forms.TabControl
    Friend WithEvents _generalTabPage As System.Windows.Forms.TabPage
    Friend WithEvents _chartTabPage As System.Windows.Forms.TabPage
    Friend WithEvents _titleFontColorSelector As FontColorSelector
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents _xAxisLabelFontColorSelector As FontColorSelector
    Friend WithEvents _xAxisFontColorSelector As FontColorSelector
    Friend WithEvents _yAxisLabelFontColorSelector As FontColorSelector
    Friend WithEvents _yAxisFontColorSelector As FontColorSelector
    Friend WithEvents _legendFontColorSelector As FontColorSelector
    Friend WithEvents _textboxFontColorSelector As FontColorSelector
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents _chartAxisTabPage As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents _xMajorChartTickControl As ChartTickControl
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents _xMinorChartTickControl As ChartTickControl
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents _yMajorChartTickControl As ChartTickControl
    Friend WithEvents _yMinorChartTickControl As ChartTickControl
    Friend WithEvents _yLogCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _xLogCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _maximizeOpenDialogCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _showRightTopAxisCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _generalDefaultButton As System.Windows.Forms.Button
    Friend WithEvents _fontDefaultValuesButton As System.Windows.Forms.Button
    Friend WithEvents _graphDefaultValuesButton As System.Windows.Forms.Button
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents _axisWidthTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _removeLogoButton As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PreferencesDialog))
        Me._okButton = New System.Windows.Forms.Button
        Me._cancelButton = New System.Windows.Forms.Button
        Me._highlightColorPanel = New System.Windows.Forms.Panel
        Me._highlightColorBotton = New System.Windows.Forms.Button
        Me._selectedColorPanel = New System.Windows.Forms.Panel
        Me._selectedColorButton = New System.Windows.Forms.Button
        Me._numberFormatTextbox = New TextBoxEx
        Me.Label2 = New System.Windows.Forms.Label
        Me._advancedLTDataCheck = New System.Windows.Forms.CheckBox
        Me._colorDialog = New System.Windows.Forms.ColorDialog
        Me._generalDefaultButton = New System.Windows.Forms.Button
        Me._heightTextBox = New TextBoxEx
        Me._widthTextBox = New TextBoxEx
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me._logoPictureBox = New System.Windows.Forms.PictureBox
        Me.Label5 = New System.Windows.Forms.Label
        Me._logoButton = New System.Windows.Forms.Button
        Me._noLogoLable = New System.Windows.Forms.Label
        Me._removeLogoButton = New System.Windows.Forms.Button
        Me._preferencesTabControl = New System.Windows.Forms.TabControl
        Me._generalTabPage = New System.Windows.Forms.TabPage
        Me._undoStackComboBox = New System.Windows.Forms.ComboBox
        Me._addRunNameToCurveCheckBox = New System.Windows.Forms.CheckBox
        Me._maximizeOpenDialogCheckBox = New System.Windows.Forms.CheckBox
        Me.Label18 = New System.Windows.Forms.Label
        Me._chartTabPage = New System.Windows.Forms.TabPage
        Me._fontDefaultValuesButton = New System.Windows.Forms.Button
        Me._textboxFontColorSelector = New FontColorSelector
        Me._legendFontColorSelector = New FontColorSelector
        Me._yAxisFontColorSelector = New FontColorSelector
        Me._yAxisLabelFontColorSelector = New FontColorSelector
        Me._xAxisFontColorSelector = New FontColorSelector
        Me._xAxisLabelFontColorSelector = New FontColorSelector
        Me._titleFontColorSelector = New FontColorSelector
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me._chartAxisTabPage = New System.Windows.Forms.TabPage
        Me._graphDefaultValuesButton = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me._yLogCheckBox = New System.Windows.Forms.CheckBox
        Me._yMinorChartTickControl = New ChartTickControl
        Me._yMajorChartTickControl = New ChartTickControl
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label16 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me._xLogCheckBox = New System.Windows.Forms.CheckBox
        Me._xMinorChartTickControl = New ChartTickControl
        Me.Label14 = New System.Windows.Forms.Label
        Me._xMajorChartTickControl = New ChartTickControl
        Me.Label6 = New System.Windows.Forms.Label
        Me._axisWidthTextBox = New System.Windows.Forms.TextBox
        Me.Label17 = New System.Windows.Forms.Label
        Me._showRightTopAxisCheckBox = New System.Windows.Forms.CheckBox
        CType(Me._logoPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me._preferencesTabControl.SuspendLayout()
        Me._generalTabPage.SuspendLayout()
        Me._chartTabPage.SuspendLayout()
        Me._chartAxisTabPage.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        '_okButton
        '
        Me._okButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._okButton.Location = New System.Drawing.Point(264, 480)
        Me._okButton.Name = "_okButton"
        Me._okButton.Size = New System.Drawing.Size(75, 23)
        Me._okButton.TabIndex = 2
        Me._okButton.Text = "OK"
        '
        '_cancelButton
        '
        Me._cancelButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._cancelButton.Location = New System.Drawing.Point(183, 480)
        Me._cancelButton.Name = "_cancelButton"
        Me._cancelButton.Size = New System.Drawing.Size(75, 23)
        Me._cancelButton.TabIndex = 1
        Me._cancelButton.Text = "Cancel"
        '
        '_highlightColorPanel
        '
        Me._highlightColorPanel.Location = New System.Drawing.Point(128, 8)
        Me._highlightColorPanel.Name = "_highlightColorPanel"
        Me._highlightColorPanel.Size = New System.Drawing.Size(20, 20)
        Me._highlightColorPanel.TabIndex = 1
        '
        '_highlightColorBotton
        '
        Me._highlightColorBotton.Location = New System.Drawing.Point(8, 8)
        Me._highlightColorBotton.Name = "_highlightColorBotton"
        Me._highlightColorBotton.Size = New System.Drawing.Size(112, 20)
        Me._highlightColorBotton.TabIndex = 0
        Me._highlightColorBotton.Text = "&Highlight color..."
        '
        '_selectedColorPanel
        '
        Me._selectedColorPanel.Location = New System.Drawing.Point(128, 40)
        Me._selectedColorPanel.Name = "_selectedColorPanel"
        Me._selectedColorPanel.Size = New System.Drawing.Size(20, 20)
        Me._selectedColorPanel.TabIndex = 3
        '
        '_selectedColorButton
        '
        Me._selectedColorButton.Location = New System.Drawing.Point(8, 40)
        Me._selectedColorButton.Name = "_selectedColorButton"
        Me._selectedColorButton.Size = New System.Drawing.Size(112, 20)
        Me._selectedColorButton.TabIndex = 2
        Me._selectedColorButton.Text = "&Selected color..."
        '
        '_numberFormatTextbox
        '
        Me._numberFormatTextbox.Location = New System.Drawing.Point(56, 96)
        Me._numberFormatTextbox.MaxLength = 1
        Me._numberFormatTextbox.Name = "_numberFormatTextbox"
        Me._numberFormatTextbox.Size = New System.Drawing.Size(32, 20)
        Me._numberFormatTextbox.TabIndex = 5
        Me._numberFormatTextbox.Text = "2"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 80)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 23)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Number of decimals:"
        '
        '_advancedLTDataCheck
        '
        Me._advancedLTDataCheck.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._advancedLTDataCheck.Location = New System.Drawing.Point(8, 378)
        Me._advancedLTDataCheck.Name = "_advancedLTDataCheck"
        Me._advancedLTDataCheck.Size = New System.Drawing.Size(184, 24)
        Me._advancedLTDataCheck.TabIndex = 15
        Me._advancedLTDataCheck.Text = "&Advanced LT data open dialog"
        Me._advancedLTDataCheck.Visible = False
        '
        '_generalDefaultButton
        '
        Me._generalDefaultButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._generalDefaultButton.Location = New System.Drawing.Point(8, 408)
        Me._generalDefaultButton.Name = "_generalDefaultButton"
        Me._generalDefaultButton.Size = New System.Drawing.Size(88, 23)
        Me._generalDefaultButton.TabIndex = 20
        Me._generalDefaultButton.Text = "&Default values"
        '
        '_heightTextBox
        '
        Me._heightTextBox.Location = New System.Drawing.Point(56, 160)
        Me._heightTextBox.MaxLength = 3
        Me._heightTextBox.Name = "_heightTextBox"
        Me._heightTextBox.Size = New System.Drawing.Size(32, 20)
        Me._heightTextBox.TabIndex = 8
        Me._heightTextBox.Text = "100"
        '
        '_widthTextBox
        '
        Me._widthTextBox.Location = New System.Drawing.Point(56, 184)
        Me._widthTextBox.MaxLength = 3
        Me._widthTextBox.Name = "_widthTextBox"
        Me._widthTextBox.Size = New System.Drawing.Size(32, 20)
        Me._widthTextBox.TabIndex = 10
        Me._widthTextBox.Text = "150"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 136)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 23)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Thumbnail size:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 160)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 23)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Height:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 184)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(51, 23)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Width:"
        '
        '_logoPictureBox
        '
        Me._logoPictureBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me._logoPictureBox.Location = New System.Drawing.Point(208, 40)
        Me._logoPictureBox.Name = "_logoPictureBox"
        Me._logoPictureBox.Size = New System.Drawing.Size(80, 80)
        Me._logoPictureBox.TabIndex = 41
        Me._logoPictureBox.TabStop = False
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(208, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 32)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "Printout logo (80x80):"
        '
        '_logoButton
        '
        Me._logoButton.Location = New System.Drawing.Point(208, 128)
        Me._logoButton.Name = "_logoButton"
        Me._logoButton.Size = New System.Drawing.Size(80, 23)
        Me._logoButton.TabIndex = 18
        Me._logoButton.Text = "Select &logo"
        '
        '_noLogoLable
        '
        Me._noLogoLable.Location = New System.Drawing.Point(232, 72)
        Me._noLogoLable.Name = "_noLogoLable"
        Me._noLogoLable.Size = New System.Drawing.Size(40, 16)
        Me._noLogoLable.TabIndex = 17
        Me._noLogoLable.Text = "None"
        Me._noLogoLable.Visible = False
        '
        '_removeLogoButton
        '
        Me._removeLogoButton.Location = New System.Drawing.Point(208, 160)
        Me._removeLogoButton.Name = "_removeLogoButton"
        Me._removeLogoButton.Size = New System.Drawing.Size(80, 23)
        Me._removeLogoButton.TabIndex = 19
        Me._removeLogoButton.Text = "Remove l&ogo"
        '
        '_preferencesTabControl
        '
        Me._preferencesTabControl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me._preferencesTabControl.Controls.Add(Me._generalTabPage)
        Me._preferencesTabControl.Controls.Add(Me._chartTabPage)
        Me._preferencesTabControl.Controls.Add(Me._chartAxisTabPage)
        Me._preferencesTabControl.Location = New System.Drawing.Point(8, 8)
        Me._preferencesTabControl.Name = "_preferencesTabControl"
        Me._preferencesTabControl.SelectedIndex = 0
        Me._preferencesTabControl.Size = New System.Drawing.Size(328, 464)
        Me._preferencesTabControl.TabIndex = 0
        '
        '_generalTabPage
        '
        Me._generalTabPage.Controls.Add(Me._undoStackComboBox)
        Me._generalTabPage.Controls.Add(Me._addRunNameToCurveCheckBox)
        Me._generalTabPage.Controls.Add(Me._maximizeOpenDialogCheckBox)
        Me._generalTabPage.Controls.Add(Me._noLogoLable)
        Me._generalTabPage.Controls.Add(Me.Label1)
        Me._generalTabPage.Controls.Add(Me._logoPictureBox)
        Me._generalTabPage.Controls.Add(Me.Label5)
        Me._generalTabPage.Controls.Add(Me._logoButton)
        Me._generalTabPage.Controls.Add(Me._removeLogoButton)
        Me._generalTabPage.Controls.Add(Me._numberFormatTextbox)
        Me._generalTabPage.Controls.Add(Me.Label2)
        Me._generalTabPage.Controls.Add(Me._selectedColorButton)
        Me._generalTabPage.Controls.Add(Me._highlightColorPanel)
        Me._generalTabPage.Controls.Add(Me._highlightColorBotton)
        Me._generalTabPage.Controls.Add(Me._selectedColorPanel)
        Me._generalTabPage.Controls.Add(Me._heightTextBox)
        Me._generalTabPage.Controls.Add(Me._widthTextBox)
        Me._generalTabPage.Controls.Add(Me._advancedLTDataCheck)
        Me._generalTabPage.Controls.Add(Me.Label3)
        Me._generalTabPage.Controls.Add(Me.Label4)
        Me._generalTabPage.Controls.Add(Me._generalDefaultButton)
        Me._generalTabPage.Controls.Add(Me.Label18)
        Me._generalTabPage.Location = New System.Drawing.Point(4, 22)
        Me._generalTabPage.Name = "_generalTabPage"
        Me._generalTabPage.Size = New System.Drawing.Size(320, 438)
        Me._generalTabPage.TabIndex = 0
        Me._generalTabPage.Text = "General"
        '
        '_undoStackComboBox
        '
        Me._undoStackComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._undoStackComboBox.FormattingEnabled = True
        Me._undoStackComboBox.Items.AddRange(New Object() {"No undo", "One step", "Unlimited"})
        Me._undoStackComboBox.Location = New System.Drawing.Point(11, 233)
        Me._undoStackComboBox.Name = "_undoStackComboBox"
        Me._undoStackComboBox.Size = New System.Drawing.Size(77, 21)
        Me._undoStackComboBox.TabIndex = 12
        '
        '_addRunNameToCurveCheckBox
        '
        Me._addRunNameToCurveCheckBox.AutoSize = True
        Me._addRunNameToCurveCheckBox.Location = New System.Drawing.Point(8, 290)
        Me._addRunNameToCurveCheckBox.Name = "_addRunNameToCurveCheckBox"
        Me._addRunNameToCurveCheckBox.Size = New System.Drawing.Size(192, 17)
        Me._addRunNameToCurveCheckBox.TabIndex = 14
        Me._addRunNameToCurveCheckBox.Text = "Add run name to curves in overlays"
        Me._addRunNameToCurveCheckBox.UseVisualStyleBackColor = True
        '
        '_maximizeOpenDialogCheckBox
        '
        Me._maximizeOpenDialogCheckBox.Location = New System.Drawing.Point(8, 260)
        Me._maximizeOpenDialogCheckBox.Name = "_maximizeOpenDialogCheckBox"
        Me._maximizeOpenDialogCheckBox.Size = New System.Drawing.Size(168, 24)
        Me._maximizeOpenDialogCheckBox.TabIndex = 13
        Me._maximizeOpenDialogCheckBox.Text = "&Maximize run open dialog"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(8, 217)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(86, 13)
        Me.Label18.TabIndex = 11
        Me.Label18.Text = "Undo stack size:"
        '
        '_chartTabPage
        '
        Me._chartTabPage.Controls.Add(Me._fontDefaultValuesButton)
        Me._chartTabPage.Controls.Add(Me._textboxFontColorSelector)
        Me._chartTabPage.Controls.Add(Me._legendFontColorSelector)
        Me._chartTabPage.Controls.Add(Me._yAxisFontColorSelector)
        Me._chartTabPage.Controls.Add(Me._yAxisLabelFontColorSelector)
        Me._chartTabPage.Controls.Add(Me._xAxisFontColorSelector)
        Me._chartTabPage.Controls.Add(Me._xAxisLabelFontColorSelector)
        Me._chartTabPage.Controls.Add(Me._titleFontColorSelector)
        Me._chartTabPage.Controls.Add(Me.Label13)
        Me._chartTabPage.Controls.Add(Me.Label12)
        Me._chartTabPage.Controls.Add(Me.Label11)
        Me._chartTabPage.Controls.Add(Me.Label10)
        Me._chartTabPage.Controls.Add(Me.Label9)
        Me._chartTabPage.Controls.Add(Me.Label8)
        Me._chartTabPage.Controls.Add(Me.Label7)
        Me._chartTabPage.Location = New System.Drawing.Point(4, 22)
        Me._chartTabPage.Name = "_chartTabPage"
        Me._chartTabPage.Size = New System.Drawing.Size(320, 438)
        Me._chartTabPage.TabIndex = 1
        Me._chartTabPage.Text = "Fonts"
        '
        '_fontDefaultValuesButton
        '
        Me._fontDefaultValuesButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._fontDefaultValuesButton.Location = New System.Drawing.Point(8, 408)
        Me._fontDefaultValuesButton.Name = "_fontDefaultValuesButton"
        Me._fontDefaultValuesButton.Size = New System.Drawing.Size(88, 23)
        Me._fontDefaultValuesButton.TabIndex = 14
        Me._fontDefaultValuesButton.Text = "&Default values"
        '
        '_textboxFontColorSelector
        '
        Me._textboxFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._textboxFontColorSelector.FontInfo = Nothing
        Me._textboxFontColorSelector.Location = New System.Drawing.Point(80, 344)
        Me._textboxFontColorSelector.Name = "_textboxFontColorSelector"
        Me._textboxFontColorSelector.Size = New System.Drawing.Size(232, 56)
        Me._textboxFontColorSelector.TabIndex = 13
        '
        '_legendFontColorSelector
        '
        Me._legendFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._legendFontColorSelector.FontInfo = Nothing
        Me._legendFontColorSelector.Location = New System.Drawing.Point(80, 288)
        Me._legendFontColorSelector.Name = "_legendFontColorSelector"
        Me._legendFontColorSelector.Size = New System.Drawing.Size(232, 56)
        Me._legendFontColorSelector.TabIndex = 11
        '
        '_yAxisFontColorSelector
        '
        Me._yAxisFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._yAxisFontColorSelector.FontInfo = Nothing
        Me._yAxisFontColorSelector.Location = New System.Drawing.Point(80, 232)
        Me._yAxisFontColorSelector.Name = "_yAxisFontColorSelector"
        Me._yAxisFontColorSelector.Size = New System.Drawing.Size(232, 56)
        Me._yAxisFontColorSelector.TabIndex = 9
        '
        '_yAxisLabelFontColorSelector
        '
        Me._yAxisLabelFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._yAxisLabelFontColorSelector.FontInfo = Nothing
        Me._yAxisLabelFontColorSelector.Location = New System.Drawing.Point(80, 176)
        Me._yAxisLabelFontColorSelector.Name = "_yAxisLabelFontColorSelector"
        Me._yAxisLabelFontColorSelector.Size = New System.Drawing.Size(232, 56)
        Me._yAxisLabelFontColorSelector.TabIndex = 7
        '
        '_xAxisFontColorSelector
        '
        Me._xAxisFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._xAxisFontColorSelector.FontInfo = Nothing
        Me._xAxisFontColorSelector.Location = New System.Drawing.Point(80, 120)
        Me._xAxisFontColorSelector.Name = "_xAxisFontColorSelector"
        Me._xAxisFontColorSelector.Size = New System.Drawing.Size(232, 56)
        Me._xAxisFontColorSelector.TabIndex = 5
        '
        '_xAxisLabelFontColorSelector
        '
        Me._xAxisLabelFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._xAxisLabelFontColorSelector.FontInfo = Nothing
        Me._xAxisLabelFontColorSelector.Location = New System.Drawing.Point(80, 64)
        Me._xAxisLabelFontColorSelector.Name = "_xAxisLabelFontColorSelector"
        Me._xAxisLabelFontColorSelector.Size = New System.Drawing.Size(232, 56)
        Me._xAxisLabelFontColorSelector.TabIndex = 3
        '
        '_titleFontColorSelector
        '
        Me._titleFontColorSelector.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._titleFontColorSelector.FontInfo = Nothing
        Me._titleFontColorSelector.Location = New System.Drawing.Point(80, 8)
        Me._titleFontColorSelector.Name = "_titleFontColorSelector"
        Me._titleFontColorSelector.Size = New System.Drawing.Size(232, 56)
        Me._titleFontColorSelector.TabIndex = 1
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(8, 344)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(72, 23)
        Me.Label13.TabIndex = 12
        Me.Label13.Text = "Textbox text:"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(8, 288)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(72, 23)
        Me.Label12.TabIndex = 10
        Me.Label12.Text = "Legend:"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(8, 232)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(72, 23)
        Me.Label11.TabIndex = 8
        Me.Label11.Text = "Y axis:"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(8, 176)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(72, 23)
        Me.Label10.TabIndex = 6
        Me.Label10.Text = "Y axis label:"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(8, 120)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(72, 23)
        Me.Label9.TabIndex = 4
        Me.Label9.Text = "X axis:"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 64)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(72, 23)
        Me.Label8.TabIndex = 2
        Me.Label8.Text = "X axis label:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(8, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(40, 23)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Title:"
        '
        '_chartAxisTabPage
        '
        Me._chartAxisTabPage.Controls.Add(Me._graphDefaultValuesButton)
        Me._chartAxisTabPage.Controls.Add(Me.GroupBox2)
        Me._chartAxisTabPage.Controls.Add(Me.GroupBox1)
        Me._chartAxisTabPage.Controls.Add(Me._axisWidthTextBox)
        Me._chartAxisTabPage.Controls.Add(Me.Label17)
        Me._chartAxisTabPage.Controls.Add(Me._showRightTopAxisCheckBox)
        Me._chartAxisTabPage.Location = New System.Drawing.Point(4, 22)
        Me._chartAxisTabPage.Name = "_chartAxisTabPage"
        Me._chartAxisTabPage.Size = New System.Drawing.Size(320, 438)
        Me._chartAxisTabPage.TabIndex = 2
        Me._chartAxisTabPage.Text = "Graph"
        '
        '_graphDefaultValuesButton
        '
        Me._graphDefaultValuesButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._graphDefaultValuesButton.Location = New System.Drawing.Point(8, 408)
        Me._graphDefaultValuesButton.Name = "_graphDefaultValuesButton"
        Me._graphDefaultValuesButton.Size = New System.Drawing.Size(88, 23)
        Me._graphDefaultValuesButton.TabIndex = 3
        Me._graphDefaultValuesButton.Text = "&Default values"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me._yLogCheckBox)
        Me.GroupBox2.Controls.Add(Me._yMinorChartTickControl)
        Me.GroupBox2.Controls.Add(Me._yMajorChartTickControl)
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.Label16)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 216)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(304, 184)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Y axis"
        '
        '_yLogCheckBox
        '
        Me._yLogCheckBox.Location = New System.Drawing.Point(8, 16)
        Me._yLogCheckBox.Name = "_yLogCheckBox"
        Me._yLogCheckBox.Size = New System.Drawing.Size(80, 24)
        Me._yLogCheckBox.TabIndex = 0
        Me._yLogCheckBox.Text = "Log scale"
        '
        '_yMinorChartTickControl
        '
        Me._yMinorChartTickControl.Location = New System.Drawing.Point(24, 128)
        Me._yMinorChartTickControl.Name = "_yMinorChartTickControl"
        Me._yMinorChartTickControl.Size = New System.Drawing.Size(240, 45)
        Me._yMinorChartTickControl.TabIndex = 4
        Me._yMinorChartTickControl.TickInfo = CType(resources.GetObject("_yMinorChartTickControl.TickInfo"), TickInfo)
        '
        '_yMajorChartTickControl
        '
        Me._yMajorChartTickControl.Location = New System.Drawing.Point(24, 64)
        Me._yMajorChartTickControl.Name = "_yMajorChartTickControl"
        Me._yMajorChartTickControl.Size = New System.Drawing.Size(240, 48)
        Me._yMajorChartTickControl.TabIndex = 2
        Me._yMajorChartTickControl.TickInfo = CType(resources.GetObject("_yMajorChartTickControl.TickInfo"), TickInfo)
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(8, 112)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(100, 23)
        Me.Label15.TabIndex = 3
        Me.Label15.Text = "Minor ticks:"
        '
        'Label16
        '
        Me.Label16.Location = New System.Drawing.Point(8, 48)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(100, 23)
        Me.Label16.TabIndex = 1
        Me.Label16.Text = "Major ticks:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me._xLogCheckBox)
        Me.GroupBox1.Controls.Add(Me._xMinorChartTickControl)
        Me.GroupBox1.Controls.Add(Me.Label14)
        Me.GroupBox1.Controls.Add(Me._xMajorChartTickControl)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 32)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(304, 184)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "X axis"
        '
        '_xLogCheckBox
        '
        Me._xLogCheckBox.Location = New System.Drawing.Point(8, 16)
        Me._xLogCheckBox.Name = "_xLogCheckBox"
        Me._xLogCheckBox.Size = New System.Drawing.Size(80, 24)
        Me._xLogCheckBox.TabIndex = 0
        Me._xLogCheckBox.Text = "Log scale"
        '
        '_xMinorChartTickControl
        '
        Me._xMinorChartTickControl.Location = New System.Drawing.Point(24, 128)
        Me._xMinorChartTickControl.Name = "_xMinorChartTickControl"
        Me._xMinorChartTickControl.Size = New System.Drawing.Size(240, 46)
        Me._xMinorChartTickControl.TabIndex = 4
        Me._xMinorChartTickControl.TickInfo = CType(resources.GetObject("_xMinorChartTickControl.TickInfo"), TickInfo)
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(8, 112)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(100, 23)
        Me.Label14.TabIndex = 3
        Me.Label14.Text = "Minor ticks:"
        '
        '_xMajorChartTickControl
        '
        Me._xMajorChartTickControl.Location = New System.Drawing.Point(24, 64)
        Me._xMajorChartTickControl.Name = "_xMajorChartTickControl"
        Me._xMajorChartTickControl.Size = New System.Drawing.Size(240, 48)
        Me._xMajorChartTickControl.TabIndex = 2
        Me._xMajorChartTickControl.TickInfo = CType(resources.GetObject("_xMajorChartTickControl.TickInfo"), TickInfo)
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(100, 23)
        Me.Label6.TabIndex = 1
        Me.Label6.Text = "Major ticks:"
        '
        '_axisWidthTextBox
        '
        Me._axisWidthTextBox.Location = New System.Drawing.Point(272, 8)
        Me._axisWidthTextBox.Name = "_axisWidthTextBox"
        Me._axisWidthTextBox.Size = New System.Drawing.Size(32, 20)
        Me._axisWidthTextBox.TabIndex = 5
        Me._axisWidthTextBox.Text = "1"
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(184, 11)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(96, 23)
        Me.Label17.TabIndex = 6
        Me.Label17.Text = "Axis Line width:"
        '
        '_showRightTopAxisCheckBox
        '
        Me._showRightTopAxisCheckBox.Location = New System.Drawing.Point(8, 5)
        Me._showRightTopAxisCheckBox.Name = "_showRightTopAxisCheckBox"
        Me._showRightTopAxisCheckBox.Size = New System.Drawing.Size(144, 24)
        Me._showRightTopAxisCheckBox.TabIndex = 2
        Me._showRightTopAxisCheckBox.Text = "Show right and top axis"
        '
        'PreferencesDialog
        '
        Me.AcceptButton = Me._okButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me._cancelButton
        Me.ClientSize = New System.Drawing.Size(346, 512)
        Me.ControlBox = False
        Me.Controls.Add(Me._preferencesTabControl)
        Me.Controls.Add(Me._cancelButton)
        Me.Controls.Add(Me._okButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "PreferencesDialog"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Preferences"
        CType(Me._logoPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me._preferencesTabControl.ResumeLayout(False)
        Me._generalTabPage.ResumeLayout(False)
        Me._generalTabPage.PerformLayout()
        Me._chartTabPage.ResumeLayout(False)
        Me._chartAxisTabPage.ResumeLayout(False)
        Me._chartAxisTabPage.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
