Partial Class ExportChartForm

	''' <summary>
	''' A left press on a preview larger than the box starts a pan: the scroll bars are enabled only
	''' then (scale to fit off).
	''' </summary>
	Private Sub _previewPictureBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		If e.Button = MouseButtons.Left AndAlso _HScrollBar.Enabled AndAlso _previewPictureBox.Image IsNot Nothing Then
			_panStart = True
			_panStartPos = e.Location
			_previewPictureBox.Cursor = Cursors.Hand
		End If
	End Sub

	''' <summary>
	''' While panning, the image follows the mouse: the scroll bars move by the distance dragged,
	''' held within their range, and the region is drawn as the scroll handlers draw it.
	''' </summary>
	Private Sub _previewPictureBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
		Try
			If Not _panStart Then Return
			_HScrollBar.Value = Math.Max(_HScrollBar.Minimum, Math.Min(_HScrollBar.Maximum, _HScrollBar.Value + _panStartPos.X - e.X))
			_VScrollBar.Value = Math.Max(_VScrollBar.Minimum, Math.Min(_VScrollBar.Maximum, _VScrollBar.Value + _panStartPos.Y - e.Y))
			_panStartPos = e.Location
			_HScrollBar_Scroll(Me, New ScrollEventArgs(ScrollEventType.ThumbPosition, _HScrollBar.Value))
		Catch ex As Exception
			Global.OnException(ex)
		End Try
	End Sub

End Class
