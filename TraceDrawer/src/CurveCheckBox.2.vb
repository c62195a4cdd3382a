Partial Class CurveCheckBox

    ''' <summary>
    ''' Shows the curve name and works out _hitBox, the square of the check glyph, whose size
    ''' depends on the FlatStyle and which sits left of the text, centred vertically. Runs from the
    ''' constructor and on every resize; the name is only set when it differs, because setting Text
    ''' resizes the control.
    ''' </summary>
    Private Sub Initialize()
        Dim size As Integer
        If _curve IsNot Nothing AndAlso Me.Text <> _curve.Name Then
            Me.Text = _curve.Name
        End If
        Select Case Me.FlatStyle
            Case FlatStyle.Popup
                size = _POPUP_HEIGHT
            Case FlatStyle.Flat
                size = _FLAT_HEIGHT
            Case FlatStyle.System
                size = _SYSTEM_HEIGHT
            Case Else
                size = _STANDARD_HEIGHT
        End Select
        _hitBox = New Rectangle(0, (Me.Height - size) \ 2 - _PADDING, size + 2 * _PADDING, size + 2 * _PADDING)
    End Sub

    ''' <summary>
    ''' Remembers where the press was, from where MouseMove measures a drag, and whether it hit the
    ''' check glyph, which OnClick and MouseMove read.
    ''' </summary>
    Private Sub CurveCheckBox_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        _muoseDownPosition = e.Location
        _checkBoxHit = _hitBox.Contains(e.Location)
    End Sub

End Class
