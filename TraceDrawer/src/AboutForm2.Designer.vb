Partial Public Class AboutForm2
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'Required for Windows Form Designer support
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        InitializeComponent()
        Initailize()

    End Sub

    'Dispose override required for form to dispose of its components.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents _closeButton As Button
    Friend WithEvents _closeTimer As Timer
    Private WithEvents _applicationNameLabel As Label
    Private WithEvents _versionLabel As Label
    Private WithEvents _companyLabel As Label
    Friend WithEvents _trialLabel As Label
    Friend WithEvents _companyLink As LinkLabel
    Friend WithEvents Label2 As Label
    Private WithEvents _configVersionLabel As Label
    Friend WithEvents _garvolixLinkLabel As LinkLabel

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AboutForm2))
        Me._closeButton = New System.Windows.Forms.Button
        Me._closeTimer = New System.Windows.Forms.Timer(Me.components)
        Me._applicationNameLabel = New System.Windows.Forms.Label
        Me._versionLabel = New System.Windows.Forms.Label
        Me._companyLabel = New System.Windows.Forms.Label
        Me._trialLabel = New System.Windows.Forms.Label
        Me._companyLink = New System.Windows.Forms.LinkLabel
        Me._garvolixLinkLabel = New System.Windows.Forms.LinkLabel
        Me.Label2 = New System.Windows.Forms.Label
        Me._configVersionLabel = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        '_closeButton
        '
        Me._closeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._closeButton.BackColor = System.Drawing.Color.Transparent
        Me._closeButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me._closeButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me._closeButton.Location = New System.Drawing.Point(259, 189)
        Me._closeButton.Name = "_closeButton"
        Me._closeButton.Size = New System.Drawing.Size(75, 23)
        Me._closeButton.TabIndex = 7
        Me._closeButton.Text = "&OK"
        Me._closeButton.UseVisualStyleBackColor = False
        '
        '_applicationNameLabel
        '
        Me._applicationNameLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._applicationNameLabel.AutoSize = True
        Me._applicationNameLabel.BackColor = System.Drawing.Color.Transparent
        Me._applicationNameLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 39.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._applicationNameLabel.Location = New System.Drawing.Point(9, 27)
        Me._applicationNameLabel.Name = "_applicationNameLabel"
        Me._applicationNameLabel.Size = New System.Drawing.Size(332, 61)
        Me._applicationNameLabel.TabIndex = 0
        Me._applicationNameLabel.Text = "TraceDrawer"
        '
        '_versionLabel
        '
        Me._versionLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._versionLabel.BackColor = System.Drawing.Color.Transparent
        Me._versionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._versionLabel.Location = New System.Drawing.Point(38, 83)
        Me._versionLabel.Name = "_versionLabel"
        Me._versionLabel.Size = New System.Drawing.Size(107, 21)
        Me._versionLabel.TabIndex = 1
        Me._versionLabel.Text = "1.22.3 Beta 1"
        '
        '_companyLabel
        '
        Me._companyLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._companyLabel.BackColor = System.Drawing.Color.Transparent
        Me._companyLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._companyLabel.Location = New System.Drawing.Point(16, 136)
        Me._companyLabel.Name = "_companyLabel"
        Me._companyLabel.Size = New System.Drawing.Size(318, 22)
        Me._companyLabel.TabIndex = 3
        Me._companyLabel.Text = "Company"
        Me._companyLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        '_trialLabel
        '
        Me._trialLabel.BackColor = System.Drawing.Color.Transparent
        Me._trialLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._trialLabel.ForeColor = System.Drawing.Color.Red
        Me._trialLabel.Location = New System.Drawing.Point(151, 77)
        Me._trialLabel.Name = "_trialLabel"
        Me._trialLabel.Size = New System.Drawing.Size(183, 23)
        Me._trialLabel.TabIndex = 2
        Me._trialLabel.Text = "90 days left on trial."
        Me._trialLabel.TextAlign = System.Drawing.ContentAlignment.BottomRight
        Me._trialLabel.Visible = False
        '
        '_companyLink
        '
        Me._companyLink.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._companyLink.BackColor = System.Drawing.Color.Transparent
        Me._companyLink.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._companyLink.Location = New System.Drawing.Point(16, 158)
        Me._companyLink.Name = "_companyLink"
        Me._companyLink.Size = New System.Drawing.Size(318, 16)
        Me._companyLink.TabIndex = 4
        Me._companyLink.TabStop = True
        Me._companyLink.Text = "www.company.com"
        Me._companyLink.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        '_garvolixLinkLabel
        '
        Me._garvolixLinkLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._garvolixLinkLabel.BackColor = System.Drawing.Color.Transparent
        Me._garvolixLinkLabel.Location = New System.Drawing.Point(16, 194)
        Me._garvolixLinkLabel.Name = "_garvolixLinkLabel"
        Me._garvolixLinkLabel.Size = New System.Drawing.Size(159, 16)
        Me._garvolixLinkLabel.TabIndex = 9
        Me._garvolixLinkLabel.TabStop = True
        Me._garvolixLinkLabel.Text = "www.product-home.example"
        Me._garvolixLinkLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(16, 179)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(187, 16)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "By Gartelor Instruments AB"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        '_configVersionLabel
        '
        Me._configVersionLabel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me._configVersionLabel.BackColor = System.Drawing.Color.Transparent
        Me._configVersionLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me._configVersionLabel.Location = New System.Drawing.Point(38, 100)
        Me._configVersionLabel.Name = "_configVersionLabel"
        Me._configVersionLabel.Size = New System.Drawing.Size(107, 21)
        Me._configVersionLabel.TabIndex = 10
        Me._configVersionLabel.Text = "config version"
        '
        'AboutForm2
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.CancelButton = Me._closeButton
        Me.ClientSize = New System.Drawing.Size(350, 229)
        Me.ControlBox = False
        Me.Controls.Add(Me._configVersionLabel)
        Me.Controls.Add(Me._versionLabel)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me._trialLabel)
        Me.Controls.Add(Me._companyLabel)
        Me.Controls.Add(Me._applicationNameLabel)
        Me.Controls.Add(Me._closeButton)
        Me.Controls.Add(Me._companyLink)
        Me.Controls.Add(Me._garvolixLinkLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "AboutForm2"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About..."
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
