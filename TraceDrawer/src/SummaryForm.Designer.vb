Partial Class SummaryForm
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If _summaryItem IsNot Nothing AndAlso _summaryItem.IMAinGUI IsNot Nothing Then
            RemoveHandler _summaryItem.IMAinGUI.CurveVisibilityChanged, AddressOf OnCurveVisibilityChanged
            RemoveHandler _summaryItem.IMAinGUI.CurveSelectionChanged, AddressOf OnCurveSelectionChanged
        End If
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub 'Dispose 

    'Required by the Windows Form Designer 
    Private components As System.ComponentModel.IContainer

    Friend WithEvents _onOffRatePanel As System.Windows.Forms.Panel
    Friend WithEvents _imagePanel As System.Windows.Forms.Panel
    Friend WithEvents _showMapButton As System.Windows.Forms.Button
    Friend WithEvents _summaryToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents _logValuesCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _tabControl As System.Windows.Forms.TabControl
    Friend WithEvents _summaryTabPage As System.Windows.Forms.TabPage
    Friend WithEvents _resultListView As ListViewEx
    Friend WithEvents _onOffRateMapButton As System.Windows.Forms.Button
    Friend WithEvents _kaMinComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _kaMaxComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _kdMinComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _kdMaxComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents _kaMinLabel As System.Windows.Forms.Label
    Friend WithEvents _kaMaxLabel As System.Windows.Forms.Label
    Friend WithEvents _kdMinLabel As System.Windows.Forms.Label
    Friend WithEvents _kdMaxLabel As System.Windows.Forms.Label
    Friend WithEvents _zoomLabel As System.Windows.Forms.Label
    Friend WithEvents _addRowButton As System.Windows.Forms.Button
    Friend WithEvents _removeRowButton As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer 
    'It can be modified using the Windows Form Designer.   
    'Do not modify it using the code editor. 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me._tabControl = New System.Windows.Forms.TabControl()
        Me._summaryTabPage = New System.Windows.Forms.TabPage()
        Me._imagePanel = New System.Windows.Forms.Panel()
        Me._showMapButton = New System.Windows.Forms.Button()
        Me._onOffRatePanel = New System.Windows.Forms.Panel()
        Me._onOffRateMapButton = New System.Windows.Forms.Button()
        Me._removeRowButton = New System.Windows.Forms.Button()
        Me._addRowButton = New System.Windows.Forms.Button()
        Me._kdMinComboBox = New System.Windows.Forms.ComboBox()
        Me._zoomLabel = New System.Windows.Forms.Label()
        Me._kdMaxComboBox = New System.Windows.Forms.ComboBox()
        Me._kaMinComboBox = New System.Windows.Forms.ComboBox()
        Me._kaMaxComboBox = New System.Windows.Forms.ComboBox()
        Me._kdMaxLabel = New System.Windows.Forms.Label()
        Me._kdMinLabel = New System.Windows.Forms.Label()
        Me._kaMinLabel = New System.Windows.Forms.Label()
        Me._kaMaxLabel = New System.Windows.Forms.Label()
        Me._resultListView = New ListViewEx()
        Me._summaryToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me._logValuesCheckBox = New System.Windows.Forms.CheckBox()
        Me._tabControl.SuspendLayout()
        Me._summaryTabPage.SuspendLayout()
        Me._imagePanel.SuspendLayout()
        Me._onOffRatePanel.SuspendLayout()
        Me.SuspendLayout()
        '
        '_tabControl
        '
        Me._tabControl.Controls.Add(Me._summaryTabPage)
        Me._tabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me._tabControl.Location = New System.Drawing.Point(0, 0)
        Me._tabControl.Name = "_tabControl"
        Me._tabControl.SelectedIndex = 0
        Me._tabControl.Size = New System.Drawing.Size(984, 222)
        Me._tabControl.TabIndex = 0
        '
        '_summaryTabPage
        '
        Me._summaryTabPage.Controls.Add(Me._imagePanel)
        Me._summaryTabPage.Controls.Add(Me._onOffRatePanel)
        Me._summaryTabPage.Controls.Add(Me._resultListView)
        Me._summaryTabPage.Location = New System.Drawing.Point(4, 22)
        Me._summaryTabPage.Name = "_summaryTabPage"
        Me._summaryTabPage.Size = New System.Drawing.Size(976, 196)
        Me._summaryTabPage.TabIndex = 0
        Me._summaryTabPage.Text = "Summary"
        '
        '_imagePanel
        '
        Me._imagePanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._imagePanel.Controls.Add(Me._logValuesCheckBox)
        Me._imagePanel.Controls.Add(Me._showMapButton)
        Me._imagePanel.Location = New System.Drawing.Point(640, 0)
        Me._imagePanel.Name = "_imagePanel"
        Me._imagePanel.Size = New System.Drawing.Size(90, 196)
        Me._imagePanel.TabIndex = 13
        '
        '_showMapButton
        '
        Me._showMapButton.Location = New System.Drawing.Point(3, 3)
        Me._showMapButton.Name = "_showMapButton"
        Me._showMapButton.Size = New System.Drawing.Size(75, 23)
        Me._showMapButton.TabIndex = 0
        Me._showMapButton.Text = "Map data"
        Me._summaryToolTip.SetToolTip(Me._showMapButton, "Toggle between Interaction Maps and curves")
        Me._showMapButton.UseVisualStyleBackColor = True
        '
        '_onOffRatePanel
        '
        Me._onOffRatePanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._onOffRatePanel.Controls.Add(Me._onOffRateMapButton)
        Me._onOffRatePanel.Controls.Add(Me._removeRowButton)
        Me._onOffRatePanel.Controls.Add(Me._addRowButton)
        Me._onOffRatePanel.Controls.Add(Me._kdMinComboBox)
        Me._onOffRatePanel.Controls.Add(Me._zoomLabel)
        Me._onOffRatePanel.Controls.Add(Me._kdMaxComboBox)
        Me._onOffRatePanel.Controls.Add(Me._kaMinComboBox)
        Me._onOffRatePanel.Controls.Add(Me._kaMaxComboBox)
        Me._onOffRatePanel.Controls.Add(Me._kdMaxLabel)
        Me._onOffRatePanel.Controls.Add(Me._kdMinLabel)
        Me._onOffRatePanel.Controls.Add(Me._kaMinLabel)
        Me._onOffRatePanel.Controls.Add(Me._kaMaxLabel)
        Me._onOffRatePanel.Location = New System.Drawing.Point(776, 0)
        Me._onOffRatePanel.Name = "_onOffRatePanel"
        Me._onOffRatePanel.Size = New System.Drawing.Size(200, 196)
        Me._onOffRatePanel.TabIndex = 12
        Me._onOffRatePanel.Visible = False
        '
        '_onOffRateMapButton
        '
        Me._onOffRateMapButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._onOffRateMapButton.Location = New System.Drawing.Point(3, 3)
        Me._onOffRateMapButton.Name = "_onOffRateMapButton"
        Me._onOffRateMapButton.Size = New System.Drawing.Size(96, 23)
        Me._onOffRateMapButton.TabIndex = 0
        Me._onOffRateMapButton.Text = "On/off rate map"
        Me._summaryToolTip.SetToolTip(Me._onOffRateMapButton, "Toggle between On/Off rate map and curves")
        Me._onOffRateMapButton.Visible = False
        '
        '_removeRowButton
        '
        Me._removeRowButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._removeRowButton.Location = New System.Drawing.Point(117, 27)
        Me._removeRowButton.Name = "_removeRowButton"
        Me._removeRowButton.Size = New System.Drawing.Size(80, 23)
        Me._removeRowButton.TabIndex = 2
        Me._removeRowButton.Text = "Remove data"
        Me._summaryToolTip.SetToolTip(Me._removeRowButton, "Remove selected manual On/Off rate data")
        Me._removeRowButton.Visible = False
        '
        '_addRowButton
        '
        Me._addRowButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._addRowButton.Location = New System.Drawing.Point(117, 3)
        Me._addRowButton.Name = "_addRowButton"
        Me._addRowButton.Size = New System.Drawing.Size(80, 23)
        Me._addRowButton.TabIndex = 1
        Me._addRowButton.Text = "Enter data"
        Me._summaryToolTip.SetToolTip(Me._addRowButton, "Enter manual On/Off rate data")
        Me._addRowButton.Visible = False
        '
        '_kdMinComboBox
        '
        Me._kdMinComboBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._kdMinComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._kdMinComboBox.Items.AddRange(New Object() {"1e-7", "1e-6", "1e-5", "1e-4", "1e-3", "1e-2", "1e-1", "1e0"})
        Me._kdMinComboBox.Location = New System.Drawing.Point(79, 141)
        Me._kdMinComboBox.Name = "_kdMinComboBox"
        Me._kdMinComboBox.Size = New System.Drawing.Size(56, 21)
        Me._kdMinComboBox.TabIndex = 9
        Me._summaryToolTip.SetToolTip(Me._kdMinComboBox, "Change min kd value")
        Me._kdMinComboBox.Visible = False
        '
        '_zoomLabel
        '
        Me._zoomLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._zoomLabel.Location = New System.Drawing.Point(3, 32)
        Me._zoomLabel.Name = "_zoomLabel"
        Me._zoomLabel.Size = New System.Drawing.Size(40, 16)
        Me._zoomLabel.TabIndex = 3
        Me._zoomLabel.Text = "Zoom:"
        Me._zoomLabel.Visible = False
        '
        '_kdMaxComboBox
        '
        Me._kdMaxComboBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._kdMaxComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._kdMaxComboBox.Items.AddRange(New Object() {"1e-7", "1e-6", "1e-5", "1e-4", "1e-3", "1e-2", "1e-1", "1e0"})
        Me._kdMaxComboBox.Location = New System.Drawing.Point(141, 141)
        Me._kdMaxComboBox.Name = "_kdMaxComboBox"
        Me._kdMaxComboBox.Size = New System.Drawing.Size(56, 21)
        Me._kdMaxComboBox.TabIndex = 11
        Me._summaryToolTip.SetToolTip(Me._kdMaxComboBox, "Change max kd value")
        Me._kdMaxComboBox.Visible = False
        '
        '_kaMinComboBox
        '
        Me._kaMinComboBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._kaMinComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._kaMinComboBox.Items.AddRange(New Object() {"1e1", "1e2", "1e3", "1e4", "1e5", "1e6", "1e7", "1e8", "1e9"})
        Me._kaMinComboBox.Location = New System.Drawing.Point(47, 87)
        Me._kaMinComboBox.Name = "_kaMinComboBox"
        Me._kaMinComboBox.Size = New System.Drawing.Size(56, 21)
        Me._kaMinComboBox.TabIndex = 7
        Me._summaryToolTip.SetToolTip(Me._kaMinComboBox, "Change min ka value")
        Me._kaMinComboBox.Visible = False
        '
        '_kaMaxComboBox
        '
        Me._kaMaxComboBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._kaMaxComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._kaMaxComboBox.Items.AddRange(New Object() {"1e1", "1e2", "1e3", "1e4", "1e5", "1e6", "1e7", "1e8", "1e9"})
        Me._kaMaxComboBox.Location = New System.Drawing.Point(47, 58)
        Me._kaMaxComboBox.Name = "_kaMaxComboBox"
        Me._kaMaxComboBox.Size = New System.Drawing.Size(56, 21)
        Me._kaMaxComboBox.TabIndex = 5
        Me._summaryToolTip.SetToolTip(Me._kaMaxComboBox, "Change max ka value")
        Me._kaMaxComboBox.Visible = False
        '
        '_kdMaxLabel
        '
        Me._kdMaxLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._kdMaxLabel.Location = New System.Drawing.Point(138, 119)
        Me._kdMaxLabel.Name = "_kdMaxLabel"
        Me._kdMaxLabel.Size = New System.Drawing.Size(41, 23)
        Me._kdMaxLabel.TabIndex = 10
        Me._kdMaxLabel.Text = "kd max"
        Me._kdMaxLabel.Visible = False
        '
        '_kdMinLabel
        '
        Me._kdMinLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._kdMinLabel.Location = New System.Drawing.Point(76, 119)
        Me._kdMinLabel.Name = "_kdMinLabel"
        Me._kdMinLabel.Size = New System.Drawing.Size(41, 23)
        Me._kdMinLabel.TabIndex = 8
        Me._kdMinLabel.Text = "kd min"
        Me._kdMinLabel.Visible = False
        '
        '_kaMinLabel
        '
        Me._kaMinLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._kaMinLabel.Location = New System.Drawing.Point(3, 90)
        Me._kaMinLabel.Name = "_kaMinLabel"
        Me._kaMinLabel.Size = New System.Drawing.Size(41, 23)
        Me._kaMinLabel.TabIndex = 6
        Me._kaMinLabel.Text = "ka min"
        Me._kaMinLabel.Visible = False
        '
        '_kaMaxLabel
        '
        Me._kaMaxLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._kaMaxLabel.Location = New System.Drawing.Point(3, 61)
        Me._kaMaxLabel.Name = "_kaMaxLabel"
        Me._kaMaxLabel.Size = New System.Drawing.Size(41, 23)
        Me._kaMaxLabel.TabIndex = 4
        Me._kaMaxLabel.Text = "ka max"
        Me._kaMaxLabel.Visible = False
        '
        '_resultListView
        '
        Me._resultListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._resultListView.DoubleClickActivation = False
        Me._resultListView.Editable = False
        Me._resultListView.FullRowSelect = True
        Me._resultListView.GridLines = True
        Me._resultListView.HideSelection = False
        Me._resultListView.Location = New System.Drawing.Point(0, 0)
        Me._resultListView.Name = "_resultListView"
        Me._resultListView.ShowCopyToClipboardMenu = True
        Me._resultListView.Size = New System.Drawing.Size(976, 196)
        Me._resultListView.TabIndex = 0
        Me._summaryToolTip.SetToolTip(Me._resultListView, "Click to highlight result curves")
        Me._resultListView.UseCompatibleStateImageBehavior = False
        Me._resultListView.View = System.Windows.Forms.View.Details
        '
        '_logValuesCheckBox
        '
        Me._logValuesCheckBox.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me._logValuesCheckBox.AutoSize = True
        Me._logValuesCheckBox.Checked = True
        Me._logValuesCheckBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me._logValuesCheckBox.Location = New System.Drawing.Point(3, 32)
        Me._logValuesCheckBox.Name = "_logValuesCheckBox"
        Me._logValuesCheckBox.Size = New System.Drawing.Size(78, 17)
        Me._logValuesCheckBox.TabIndex = 13
        Me._logValuesCheckBox.Text = "Log values"
        Me._logValuesCheckBox.UseVisualStyleBackColor = True
        '
        'SummaryForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(984, 222)
        Me.Controls.Add(Me._tabControl)
        Me.Name = "SummaryForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "SummaryForm"
        Me._tabControl.ResumeLayout(False)
        Me._summaryTabPage.ResumeLayout(False)
        Me._imagePanel.ResumeLayout(False)
        Me._imagePanel.PerformLayout()
        Me._onOffRatePanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
