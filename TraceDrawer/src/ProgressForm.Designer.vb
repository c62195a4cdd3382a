Partial Public Class ProgressForm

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

	' Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Private WithEvents _progressBar As System.Windows.Forms.ProgressBar
	Private WithEvents _operationLabel As System.Windows.Forms.Label
	Friend WithEvents _abortButton As System.Windows.Forms.Button
	Friend WithEvents _timeNameLabel As System.Windows.Forms.Label
	Friend WithEvents _timeLabel As System.Windows.Forms.Label
	Friend WithEvents _progressPictureBox As System.Windows.Forms.PictureBox
	Friend WithEvents _durationTimer As System.Windows.Forms.Timer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me._progressBar = New System.Windows.Forms.ProgressBar
        Me._operationLabel = New System.Windows.Forms.Label
        Me._abortButton = New System.Windows.Forms.Button
        Me._timeNameLabel = New System.Windows.Forms.Label
        Me._timeLabel = New System.Windows.Forms.Label
        Me._durationTimer = New System.Windows.Forms.Timer(Me.components)
        Me._progressPictureBox = New System.Windows.Forms.PictureBox
        CType(Me._progressPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        '_progressBar
        '
        Me._progressBar.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._progressBar.Location = New System.Drawing.Point(8, 32)
        Me._progressBar.Name = "_progressBar"
        Me._progressBar.Size = New System.Drawing.Size(546, 16)
        Me._progressBar.Step = 1
        Me._progressBar.TabIndex = 1
        Me._progressBar.Value = 34
        '
        '_operationLabel
        '
        Me._operationLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._operationLabel.Location = New System.Drawing.Point(8, 8)
        Me._operationLabel.Name = "_operationLabel"
        Me._operationLabel.Size = New System.Drawing.Size(544, 16)
        Me._operationLabel.TabIndex = 0
        Me._operationLabel.Text = "Working..."
        '
        '_abortButton
        '
        Me._abortButton.Location = New System.Drawing.Point(479, 59)
        Me._abortButton.Name = "_abortButton"
        Me._abortButton.Size = New System.Drawing.Size(75, 23)
        Me._abortButton.TabIndex = 2
        Me._abortButton.Text = "Stop"
        '
        '_timeNameLabel
        '
        Me._timeNameLabel.Location = New System.Drawing.Point(8, 64)
        Me._timeNameLabel.Name = "_timeNameLabel"
        Me._timeNameLabel.Size = New System.Drawing.Size(80, 23)
        Me._timeNameLabel.TabIndex = 3
        Me._timeNameLabel.Text = "Elapsed time:"
        '
        '_timeLabel
        '
        Me._timeLabel.Location = New System.Drawing.Point(80, 64)
        Me._timeLabel.Name = "_timeLabel"
        Me._timeLabel.Size = New System.Drawing.Size(64, 23)
        Me._timeLabel.TabIndex = 4
        Me._timeLabel.Text = "0:00:00"
        '
        '_durationTimer
        '
        Me._durationTimer.Interval = 1000
        '
        '_progressPictureBox
        '
        Me._progressPictureBox.Image = Global.TraceDrawer.My.Resources.Resources.progressbar
        Me._progressPictureBox.Location = New System.Drawing.Point(8, 45)
        Me._progressPictureBox.Name = "_progressPictureBox"
        Me._progressPictureBox.Size = New System.Drawing.Size(546, 16)
        Me._progressPictureBox.TabIndex = 5
        Me._progressPictureBox.TabStop = False
        Me._progressPictureBox.Visible = False
        '
        'ProgressForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(562, 88)
        Me.ControlBox = False
        Me.Controls.Add(Me._progressPictureBox)
        Me.Controls.Add(Me._timeLabel)
        Me.Controls.Add(Me._timeNameLabel)
        Me.Controls.Add(Me._abortButton)
        Me.Controls.Add(Me._operationLabel)
        Me.Controls.Add(Me._progressBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ProgressForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ProgressForm"
        CType(Me._progressPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

	End Sub

End Class
