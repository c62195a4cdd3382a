Partial Class AffinityTabPageForm
    Inherits System.Windows.Forms.Form

    ' Overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        RemoveHandler _affinityItem.IMainGUI.CurveVisibilityChanged, AddressOf OnCurveVisibilityChanged
        RemoveHandler _affinityItem.IMainGUI.CurveSelectionChanged, AddressOf OnCurveSelectionChanged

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

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me._evalTabControl = New System.Windows.Forms.TabControl
        Me._AffinityTabPage = New System.Windows.Forms.TabPage
        Me._finalizeButton = New System.Windows.Forms.Button
        Me._selectFitLabel = New System.Windows.Forms.Label
        Me._concentrationsLabel = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me._selectFitGroupBox = New System.Windows.Forms.GroupBox
        Me._settingsButton = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me._logScaleCheck = New System.Windows.Forms.CheckBox
        Me._modelLabel = New System.Windows.Forms.Label
        Me._backButton = New System.Windows.Forms.Button
        Me._fitButton = New System.Windows.Forms.Button
        Me._modelComboBox = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me._curveIntervalComboBox = New System.Windows.Forms.ComboBox
        Me._showCurvesButton = New System.Windows.Forms.Button
        Me._showPlotButton = New System.Windows.Forms.Button
        Me._curveIntervalValueComboBox = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me._concentrationsGroupBox = New System.Windows.Forms.GroupBox
        Me._nextButton = New System.Windows.Forms.Button
        Me._affinityToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me._resultListView = New ListViewEx
        Me._resultColumnHeader = New System.Windows.Forms.ColumnHeader
        Me._valueColumnHeader = New System.Windows.Forms.ColumnHeader
        Me._errorColumnHeader = New System.Windows.Forms.ColumnHeader
        Me._concentrationListViewEditTextBox = New TextBoxEx
        Me._concentrationListView = New ListViewEx
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me._evalTabControl.SuspendLayout()
        Me._AffinityTabPage.SuspendLayout()
        Me._selectFitGroupBox.SuspendLayout()
        Me._concentrationsGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        '_evalTabControl
        '
        Me._evalTabControl.Controls.Add(Me._AffinityTabPage)
        Me._evalTabControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me._evalTabControl.Location = New System.Drawing.Point(0, 0)
        Me._evalTabControl.Name = "_evalTabControl"
        Me._evalTabControl.SelectedIndex = 0
        Me._evalTabControl.Size = New System.Drawing.Size(976, 206)
        Me._evalTabControl.TabIndex = 0
        '
        '_AffinityTabPage
        '
        Me._AffinityTabPage.Controls.Add(Me._finalizeButton)
        Me._AffinityTabPage.Controls.Add(Me._selectFitLabel)
        Me._AffinityTabPage.Controls.Add(Me._concentrationsLabel)
        Me._AffinityTabPage.Controls.Add(Me.Label4)
        Me._AffinityTabPage.Controls.Add(Me.Label7)
        Me._AffinityTabPage.Controls.Add(Me._selectFitGroupBox)
        Me._AffinityTabPage.Controls.Add(Me._concentrationsGroupBox)
        Me._AffinityTabPage.Location = New System.Drawing.Point(4, 22)
        Me._AffinityTabPage.Name = "_AffinityTabPage"
        Me._AffinityTabPage.Size = New System.Drawing.Size(968, 180)
        Me._AffinityTabPage.TabIndex = 0
        Me._AffinityTabPage.Text = "Affinity/EC50 evaluation"
        '
        '_finalizeButton
        '
        Me._finalizeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._finalizeButton.Location = New System.Drawing.Point(888, 8)
        Me._finalizeButton.Name = "_finalizeButton"
        Me._finalizeButton.Size = New System.Drawing.Size(72, 23)
        Me._finalizeButton.TabIndex = 6
        Me._finalizeButton.Text = "&Finalize"
        Me._affinityToolTip.SetToolTip(Me._finalizeButton, "Make the evaluation read-only and possible to add to a summary")
        '
        '_selectFitLabel
        '
        Me._selectFitLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._selectFitLabel.Location = New System.Drawing.Point(280, 8)
        Me._selectFitLabel.Name = "_selectFitLabel"
        Me._selectFitLabel.Size = New System.Drawing.Size(112, 23)
        Me._selectFitLabel.TabIndex = 3
        Me._selectFitLabel.Text = "Select and fit"
        '
        '_concentrationsLabel
        '
        Me._concentrationsLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._concentrationsLabel.Location = New System.Drawing.Point(168, 8)
        Me._concentrationsLabel.Name = "_concentrationsLabel"
        Me._concentrationsLabel.Size = New System.Drawing.Size(88, 23)
        Me._concentrationsLabel.TabIndex = 1
        Me._concentrationsLabel.Text = "Concentrations"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 8)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(160, 23)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Affinity/EC50 evaluation steps:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(264, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(16, 16)
        Me.Label7.TabIndex = 2
        Me.Label7.Text = "-"
        '
        '_selectFitGroupBox
        '
        Me._selectFitGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._selectFitGroupBox.Controls.Add(Me._settingsButton)
        Me._selectFitGroupBox.Controls.Add(Me.Panel1)
        Me._selectFitGroupBox.Controls.Add(Me._logScaleCheck)
        Me._selectFitGroupBox.Controls.Add(Me._modelLabel)
        Me._selectFitGroupBox.Controls.Add(Me._backButton)
        Me._selectFitGroupBox.Controls.Add(Me._resultListView)
        Me._selectFitGroupBox.Controls.Add(Me._fitButton)
        Me._selectFitGroupBox.Controls.Add(Me._modelComboBox)
        Me._selectFitGroupBox.Controls.Add(Me.Label3)
        Me._selectFitGroupBox.Controls.Add(Me._curveIntervalComboBox)
        Me._selectFitGroupBox.Controls.Add(Me._showCurvesButton)
        Me._selectFitGroupBox.Controls.Add(Me._showPlotButton)
        Me._selectFitGroupBox.Controls.Add(Me._curveIntervalValueComboBox)
        Me._selectFitGroupBox.Controls.Add(Me.Label2)
        Me._selectFitGroupBox.Controls.Add(Me.Label1)
        Me._selectFitGroupBox.Controls.Add(Me.Label5)
        Me._selectFitGroupBox.Location = New System.Drawing.Point(283, 32)
        Me._selectFitGroupBox.Name = "_selectFitGroupBox"
        Me._selectFitGroupBox.Size = New System.Drawing.Size(677, 144)
        Me._selectFitGroupBox.TabIndex = 5
        Me._selectFitGroupBox.TabStop = False
        Me._selectFitGroupBox.Text = "Select and fit"
        '
        '_settingsButton
        '
        Me._settingsButton.Location = New System.Drawing.Point(358, 30)
        Me._settingsButton.Name = "_settingsButton"
        Me._settingsButton.Size = New System.Drawing.Size(75, 23)
        Me._settingsButton.TabIndex = 15
        Me._settingsButton.Text = "Sett&ings"
        Me._affinityToolTip.SetToolTip(Me._settingsButton, "Edit affinity fit start values")
        Me._settingsButton.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Panel1.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Panel1.Location = New System.Drawing.Point(208, 12)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(4, 120)
        Me.Panel1.TabIndex = 7
        '
        '_logScaleCheck
        '
        Me._logScaleCheck.Location = New System.Drawing.Point(165, 112)
        Me._logScaleCheck.Name = "_logScaleCheck"
        Me._logScaleCheck.Size = New System.Drawing.Size(43, 24)
        Me._logScaleCheck.TabIndex = 6
        Me._logScaleCheck.Text = "&Log"
        '
        '_modelLabel
        '
        Me._modelLabel.Location = New System.Drawing.Point(224, 56)
        Me._modelLabel.Name = "_modelLabel"
        Me._modelLabel.Size = New System.Drawing.Size(128, 48)
        Me._modelLabel.TabIndex = 10
        Me._modelLabel.Text = "The one to one model...tg rt hrth rh rh rtt hr hrh  rth r h r hrr th rh rt hrt"
        '
        '_backButton
        '
        Me._backButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._backButton.Location = New System.Drawing.Point(597, 112)
        Me._backButton.Name = "_backButton"
        Me._backButton.Size = New System.Drawing.Size(72, 23)
        Me._backButton.TabIndex = 13
        Me._backButton.Text = "&Back"
        '
        '_fitButton
        '
        Me._fitButton.Location = New System.Drawing.Point(358, 112)
        Me._fitButton.Name = "_fitButton"
        Me._fitButton.Size = New System.Drawing.Size(72, 23)
        Me._fitButton.TabIndex = 11
        Me._fitButton.Text = "&Fit curve"
        Me._affinityToolTip.SetToolTip(Me._fitButton, "Start the curve fit")
        '
        '_modelComboBox
        '
        Me._modelComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._modelComboBox.Location = New System.Drawing.Point(224, 32)
        Me._modelComboBox.Name = "_modelComboBox"
        Me._modelComboBox.Size = New System.Drawing.Size(128, 21)
        Me._modelComboBox.TabIndex = 9
        Me._affinityToolTip.SetToolTip(Me._modelComboBox, "Select the fit model")
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(224, 16)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 23)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "&Fit model:"
        '
        '_curveIntervalComboBox
        '
        Me._curveIntervalComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._curveIntervalComboBox.Location = New System.Drawing.Point(8, 32)
        Me._curveIntervalComboBox.Name = "_curveIntervalComboBox"
        Me._curveIntervalComboBox.Size = New System.Drawing.Size(152, 21)
        Me._curveIntervalComboBox.Sorted = True
        Me._curveIntervalComboBox.TabIndex = 1
        Me._affinityToolTip.SetToolTip(Me._curveIntervalComboBox, "Select the curve interval for the plot")
        '
        '_showCurvesButton
        '
        Me._showCurvesButton.Location = New System.Drawing.Point(8, 112)
        Me._showCurvesButton.Name = "_showCurvesButton"
        Me._showCurvesButton.Size = New System.Drawing.Size(80, 23)
        Me._showCurvesButton.TabIndex = 4
        Me._showCurvesButton.Text = "Show &curves"
        Me._showCurvesButton.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me._affinityToolTip.SetToolTip(Me._showCurvesButton, "Show the base curves")
        '
        '_showPlotButton
        '
        Me._showPlotButton.Location = New System.Drawing.Point(88, 112)
        Me._showPlotButton.Name = "_showPlotButton"
        Me._showPlotButton.Size = New System.Drawing.Size(72, 23)
        Me._showPlotButton.TabIndex = 5
        Me._showPlotButton.Text = "Show &plot"
        Me._affinityToolTip.SetToolTip(Me._showPlotButton, "Show the plot of the selected curve interval")
        '
        '_curveIntervalValueComboBox
        '
        Me._curveIntervalValueComboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me._curveIntervalValueComboBox.Location = New System.Drawing.Point(8, 72)
        Me._curveIntervalValueComboBox.Name = "_curveIntervalValueComboBox"
        Me._curveIntervalValueComboBox.Size = New System.Drawing.Size(152, 21)
        Me._curveIntervalValueComboBox.TabIndex = 3
        Me._affinityToolTip.SetToolTip(Me._curveIntervalValueComboBox, "Select the curve interval value for the plot")
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 23)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "&Value:"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Curve &interval:"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(439, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(100, 23)
        Me.Label5.TabIndex = 14
        Me.Label5.Text = "Results:"
        '
        '_concentrationsGroupBox
        '
        Me._concentrationsGroupBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._concentrationsGroupBox.Controls.Add(Me._nextButton)
        Me._concentrationsGroupBox.Controls.Add(Me._concentrationListViewEditTextBox)
        Me._concentrationsGroupBox.Controls.Add(Me._concentrationListView)
        Me._concentrationsGroupBox.Location = New System.Drawing.Point(8, 32)
        Me._concentrationsGroupBox.Name = "_concentrationsGroupBox"
        Me._concentrationsGroupBox.Size = New System.Drawing.Size(248, 144)
        Me._concentrationsGroupBox.TabIndex = 4
        Me._concentrationsGroupBox.TabStop = False
        Me._concentrationsGroupBox.Text = "Concentrations"
        '
        '_nextButton
        '
        Me._nextButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._nextButton.Location = New System.Drawing.Point(168, 112)
        Me._nextButton.Name = "_nextButton"
        Me._nextButton.Size = New System.Drawing.Size(72, 23)
        Me._nextButton.TabIndex = 1
        Me._nextButton.Text = "&Next"
        '
        '_resultListView
        '
        Me._resultListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._resultListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me._resultColumnHeader, Me._valueColumnHeader, Me._errorColumnHeader})
        Me._resultListView.DoubleClickActivation = False
        Me._resultListView.Editable = False
        Me._resultListView.FullRowSelect = True
        Me._resultListView.GridLines = True
        Me._resultListView.HideSelection = False
        Me._resultListView.Location = New System.Drawing.Point(439, 24)
        Me._resultListView.Name = "_resultListView"
        Me._resultListView.ShowCopyToClipboardMenu = True
        Me._resultListView.Size = New System.Drawing.Size(150, 112)
        Me._resultListView.TabIndex = 12
        Me._resultListView.UseCompatibleStateImageBehavior = False
        Me._resultListView.View = System.Windows.Forms.View.Details
        '
        '_resultColumnHeader
        '
        Me._resultColumnHeader.Text = "Result"
        Me._resultColumnHeader.Width = 50
        '
        '_valueColumnHeader
        '
        Me._valueColumnHeader.Text = "Value"
        Me._valueColumnHeader.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me._valueColumnHeader.Width = 50
        '
        '_errorColumnHeader
        '
        Me._errorColumnHeader.Text = "Est. error"
        Me._errorColumnHeader.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        '_concentrationListViewEditTextBox
        '
        Me._concentrationListViewEditTextBox.AcceptsReturn = True
        Me._concentrationListViewEditTextBox.Location = New System.Drawing.Point(104, 48)
        Me._concentrationListViewEditTextBox.Name = "_concentrationListViewEditTextBox"
        Me._concentrationListViewEditTextBox.Size = New System.Drawing.Size(100, 20)
        Me._concentrationListViewEditTextBox.TabIndex = 2
        Me._affinityToolTip.SetToolTip(Me._concentrationListViewEditTextBox, "Enter curve concentration")
        Me._concentrationListViewEditTextBox.Visible = False
        '
        '_concentrationListView
        '
        Me._concentrationListView.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._concentrationListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me._concentrationListView.DoubleClickActivation = False
        Me._concentrationListView.Editable = True
        Me._concentrationListView.FullRowSelect = True
        Me._concentrationListView.GridLines = True
        Me._concentrationListView.HideSelection = False
        Me._concentrationListView.Location = New System.Drawing.Point(8, 24)
        Me._concentrationListView.MultiSelect = False
        Me._concentrationListView.Name = "_concentrationListView"
        Me._concentrationListView.ShowCopyToClipboardMenu = True
        Me._concentrationListView.Size = New System.Drawing.Size(152, 112)
        Me._concentrationListView.Sorting = System.Windows.Forms.SortOrder.Ascending
        Me._concentrationListView.TabIndex = 0
        Me._concentrationListView.UseCompatibleStateImageBehavior = False
        Me._concentrationListView.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Curve"
        Me.ColumnHeader1.Width = 140
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Conc (M)"
        Me.ColumnHeader2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ColumnHeader2.Width = 55
        '
        'AffinityTabPageForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(976, 206)
        Me.Controls.Add(Me._evalTabControl)
        Me.Name = "AffinityTabPageForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "TabPageForm"
        Me._evalTabControl.ResumeLayout(False)
        Me._AffinityTabPage.ResumeLayout(False)
        Me._selectFitGroupBox.ResumeLayout(False)
        Me._concentrationsGroupBox.ResumeLayout(False)
        Me._concentrationsGroupBox.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

#End Region

    Friend WithEvents _evalTabControl As System.Windows.Forms.TabControl
    Friend WithEvents _curveIntervalComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents _curveIntervalValueComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents _showPlotButton As System.Windows.Forms.Button
    Friend WithEvents _showCurvesButton As System.Windows.Forms.Button
    Friend WithEvents _modelComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents _resultListView As ListViewEx
    Friend WithEvents _resultColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _valueColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents _fitButton As System.Windows.Forms.Button
    Friend WithEvents _logScaleCheck As System.Windows.Forms.CheckBox
    Friend WithEvents _AffinityTabPage As System.Windows.Forms.TabPage
    Friend WithEvents _backButton As System.Windows.Forms.Button
    Friend WithEvents _concentrationsGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _nextButton As System.Windows.Forms.Button
    Friend WithEvents _concentrationListView As ListViewEx
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents _modelLabel As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents _concentrationsLabel As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents _selectFitLabel As System.Windows.Forms.Label
    Friend WithEvents _selectFitGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents _finalizeButton As System.Windows.Forms.Button
    Friend WithEvents _concentrationListViewEditTextBox As TextBoxEx
    Friend WithEvents _affinityToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents _settingsButton As System.Windows.Forms.Button
    Friend WithEvents _errorColumnHeader As System.Windows.Forms.ColumnHeader
    Friend WithEvents Label5 As System.Windows.Forms.Label
End Class
