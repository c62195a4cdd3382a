Public Class PleaseWait

    Public Sub UpdateLabel(ByVal str As String)
        Label1.Text = str
        Me.Visible = True
        ' This repaints at once, so the new text shows even while the calling thread stays busy
        ' afterwards.
        Me.Refresh()
    End Sub

End Class
