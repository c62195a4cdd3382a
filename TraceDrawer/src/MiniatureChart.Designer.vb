Partial Class MiniatureChart
    Inherits System.Windows.Forms.UserControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'MiniatureChart
        '
        Me.AllowDrop = True
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Name = "MiniatureChart"
        Me.Size = New System.Drawing.Size(312, 200)
        Me.ResumeLayout(False)

    End Sub

End Class
