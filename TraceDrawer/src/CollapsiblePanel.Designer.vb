Partial Class CollapsiblePanel
    Inherits System.Windows.Forms.ScrollableControl

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Name = "CollapsiblePanel"
        Me.Size = New System.Drawing.Size(120, 100)
        _originalHeight = Me.Height
    End Sub

End Class
