
Public Class LTPlatePositionEditControl

#Region " Public Code "

    ''' <summary>
    ''' Holds the caller's own object, not a copy, so edits read through PlatePosition land in that
    ''' same instance; it must be set before the property is read, because GetInput writes into it.
    ''' </summary>
    Private _position As LTPlatePosition
    ''' <summary>
    ''' Reading first copies the text box and the checked radio button into the stored position, so
    ''' the caller always gets the current edits; setting loads Id, Name and Type into the controls.
    ''' </summary>
    Public Property PlatePosition() As LTPlatePosition
        Get
            GetInput()
            Return _position
        End Get
        Set(ByVal Value As LTPlatePosition)
            _position = Value
            _positionLabel.Text = "Position " + _position.Id.ToString
            _nameTextBox.Text = _position.Name

            ' A Type outside these five leaves the radio buttons as they were, which is Not used
            ' on a fresh control.
            Select Case _position.Type
                Case LTPlateControl.PlatePositionType.Target
                    _targetRadioButton.Checked = True
                Case LTPlateControl.PlatePositionType.Background
                    _backgroundRadioButton.Checked = True
                Case LTPlateControl.PlatePositionType.PositiveControl
                    _posCtrlRadioButton.Checked = True
                Case LTPlateControl.PlatePositionType.NegativeControl
                    _negCtrlRadioButton.Checked = True
                Case LTPlateControl.PlatePositionType.NotUsed
                    _notUsedRadioButton.Checked = True
            End Select
        End Set
    End Property

    Private Sub GetInput()
        ' The name is taken as typed; the designer limits typing to 16 characters.
        _position.Name = _nameTextBox.Text
        ' Select Case True takes the first checked button in this order; if none is checked, Type
        ' is left unchanged.
        Select Case True
            Case _targetRadioButton.Checked
                _position.Type = LTPlateControl.PlatePositionType.Target
            Case _backgroundRadioButton.Checked
                _position.Type = LTPlateControl.PlatePositionType.Background
            Case _posCtrlRadioButton.Checked
                _position.Type = LTPlateControl.PlatePositionType.PositiveControl
            Case _negCtrlRadioButton.Checked
                _position.Type = LTPlateControl.PlatePositionType.NegativeControl
            Case _notUsedRadioButton.Checked
                _position.Type = LTPlateControl.PlatePositionType.NotUsed

        End Select
    End Sub


#End Region

End Class
