Option Strict On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ChartTickControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
    Friend WithEvents _visibleCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _gridlineCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _autoDistCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents _sizeTextBox As System.Windows.Forms.TextBox
    Friend WithEvents _distanceTextBox As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me._visibleCheckBox = New System.Windows.Forms.CheckBox()
        Me._gridlineCheckBox = New System.Windows.Forms.CheckBox()
        Me._autoDistCheckBox = New System.Windows.Forms.CheckBox()
        Me._sizeTextBox = New System.Windows.Forms.TextBox()
        Me._distanceTextBox = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        '_visibleCheckBox
        '
        Me._visibleCheckBox.Location = New System.Drawing.Point(0, 0)
        Me._visibleCheckBox.Name = "_visibleCheckBox"
        Me._visibleCheckBox.Size = New System.Drawing.Size(64, 24)
        Me._visibleCheckBox.TabIndex = 0
        Me._visibleCheckBox.Text = "Show"
        '
        '_gridlineCheckBox
        '
        Me._gridlineCheckBox.Location = New System.Drawing.Point(17, 21)
        Me._gridlineCheckBox.Name = "_gridlineCheckBox"
        Me._gridlineCheckBox.Size = New System.Drawing.Size(72, 24)
        Me._gridlineCheckBox.TabIndex = 4
        Me._gridlineCheckBox.Text = "Grid line"
        '
        '_autoDistCheckBox
        '
        Me._autoDistCheckBox.Location = New System.Drawing.Point(168, 0)
        Me._autoDistCheckBox.Name = "_autoDistCheckBox"
        Me._autoDistCheckBox.Size = New System.Drawing.Size(74, 24)
        Me._autoDistCheckBox.TabIndex = 3
        Me._autoDistCheckBox.Text = "Automatic"
        '
        '_sizeTextBox
        '
        Me._sizeTextBox.Location = New System.Drawing.Point(120, 24)
        Me._sizeTextBox.Name = "_sizeTextBox"
        Me._sizeTextBox.Size = New System.Drawing.Size(40, 20)
        Me._sizeTextBox.TabIndex = 6
        Me._sizeTextBox.Text = "5"
        '
        '_distanceTextBox
        '
        Me._distanceTextBox.Location = New System.Drawing.Point(120, 2)
        Me._distanceTextBox.Name = "_distanceTextBox"
        Me._distanceTextBox.Size = New System.Drawing.Size(40, 20)
        Me._distanceTextBox.TabIndex = 2
        Me._distanceTextBox.Text = "10000"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(88, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 23)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Size:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(64, 5)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 23)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Distance:"
        '
        'ChartTickControl
        '
        Me.Controls.Add(Me._sizeTextBox)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me._distanceTextBox)
        Me.Controls.Add(Me._autoDistCheckBox)
        Me.Controls.Add(Me._visibleCheckBox)
        Me.Controls.Add(Me._gridlineCheckBox)
        Me.Name = "ChartTickControl"
        Me.Size = New System.Drawing.Size(248, 48)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
