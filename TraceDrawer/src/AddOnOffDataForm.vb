''' <summary>
''' Asks for one named ka/kd pair for the summary's on/off rate map. OK is accepted only with a
''' name and two positive numbers (unit suffixes as in StringToDouble); the pair is then available
''' as OnOffRateData.
''' </summary>
Public Class AddOnOffDataForm

    Private _onOffRateData As OnOffRateData

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Nothing until the dialog was closed with OK.
    ''' </summary>
    Public ReadOnly Property OnOffRateData() As OnOffRateData
        Get
            Return _onOffRateData
        End Get
    End Property

    Private Sub _okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _okButton.Click
        Dim ka, kd As Double
        Try
            If _nameTextBox.Text.Trim.Length = 0 Then
                MsgBox("Enter a name.", MsgBoxStyle.Information, "TraceDrawer")
                _nameTextBox.Focus()
                Return
            End If
            ' The map has logarithmic axes, so both rates must be positive.
            If Not StringToDouble(_kaTextBox.Text, ka) OrElse ka <= 0 Then
                MsgBox("ka must be a positive number.", MsgBoxStyle.Information, "TraceDrawer")
                _kaTextBox.Focus()
                Return
            End If
            If Not StringToDouble(_kdTextBox.Text, kd) OrElse kd <= 0 Then
                MsgBox("kd must be a positive number.", MsgBoxStyle.Information, "TraceDrawer")
                _kdTextBox.Focus()
                Return
            End If
            _onOffRateData = New OnOffRateData(_nameTextBox.Text.Trim, ka, kd)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            OnException(ex)
        End Try
    End Sub

    Private Sub _rateTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles _kaTextBox.TextChanged, _kdTextBox.TextChanged
        CheckNumericInput(CType(sender, TextBox))
    End Sub

End Class
