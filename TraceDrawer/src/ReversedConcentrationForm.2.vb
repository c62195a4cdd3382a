Imports ZedGraph

Partial Class ReversedConcentrationForm

    ''' <summary>
    ''' A plain left press on the time cursor starts dragging it: the press point and the cursor
    ''' position are kept for _chart_MouseMoveEvent, which moves the cursor until the mouse-up
    ''' handler ends the drag. Returning True keeps ZedGraph from starting a zoom or pan as well;
    ''' any other press is left to ZedGraph.
    ''' </summary>
    Private Function _chart_MouseDownEvent(ByVal sender As ZedGraphControl, ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        Try
            Dim mousePt As New PointF(e.X, e.Y)
            Dim obj As Object = Nothing
            Dim index As Integer
            If e.Button = MouseButtons.Left AndAlso Control.ModifierKeys = Keys.None _
                    AndAlso sender.GraphPane.FindNearestObject(mousePt, Me.CreateGraphics(), obj, index) _
                    AndAlso obj Is _cursor1 Then
                sender.GraphPane.ReverseTransform(mousePt, _startX, _startY)
                _startPair = New PointPair(_cursor1.Location.X, _cursor1.Location.Y)
                _mouseStartClick = e.Location
                _dragCursor = _cursor1
                _isDragCursor = True
                _chart.Cursor = Cursors.VSplit
                Return True
            End If
            Return False
        Catch ex As Exception
            OnException(ex)
        End Try
    End Function

End Class
