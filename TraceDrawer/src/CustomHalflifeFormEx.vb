''' <summary>
''' Asks for a custom nuclide half-life as a number and a time unit. ShowDialog shows the given
''' half-life (in seconds) in the largest unit it fills at least once, or an empty box for the
''' "no decay" value 1E+20. OK is accepted only for a positive number; HalflifeValue then holds it in
''' seconds.
''' </summary>
Public Class CustomHalflifeFormEx

    Private Const _NO_HALFLIFE As Double = 1.0E+20
    ''' <summary>
    ''' Seconds per unit, in the order of the unit combo box items.
    ''' </summary>
    Private ReadOnly _unitSeconds As Double() = {1, 60, 3600, 86400}

    Private _halflifeValue As Double

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public ReadOnly Property HalflifeValue() As Double
        Get
            Return _halflifeValue
        End Get
    End Property

    Public Overloads Function ShowDialog(ByVal halfLife As Double) As DialogResult
        _halflifeValue = halfLife
        _unitComboBox.SelectedIndex = 0
        If halfLife <> _NO_HALFLIFE AndAlso halfLife > 0 Then
            For i As Integer = _unitSeconds.Length - 1 To 0 Step -1
                If halfLife >= _unitSeconds(i) OrElse i = 0 Then
                    _unitComboBox.SelectedIndex = i
                    _halflifeTextBox.Text = (halfLife / _unitSeconds(i)).ToString()
                    Exit For
                End If
            Next
        End If
        Return MyBase.ShowDialog()
    End Function

    Private Sub _okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim value As Double
        Try
            If Not StringToDouble(_halflifeTextBox.Text, value) OrElse value <= 0 Then
                MsgBox("The half-life must be a positive number.", MsgBoxStyle.Information, "TraceDrawer")
                _halflifeTextBox.Focus()
                Return
            End If
            _halflifeValue = value * _unitSeconds(_unitComboBox.SelectedIndex)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _halflifeTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _halflifeTextBox.TextChanged
        CheckNumericInput(_halflifeTextBox)
    End Sub

End Class
