Imports rmathif

''' <summary>
''' Arguments for simulating curveCount curves with one of the kinetic models. The values come from
''' the constants entered on the form; each argument is local, with the same value for every curve,
''' since the simulator needs at least one argument that is not constant. The names are those the
''' fitter's models read. For the dissociation model Bzero follows the curve concentrations: the
''' start Bmax for the first curve, multiplied by the multiplicator for each next curve, and zero
''' for the extra zero-concentration curve.
''' </summary>
Partial Class OpenSimulatedDataForm

    Private Function FitArgumentsOneToOne(ByVal curveCount As Integer) As FitArgument()
        Return New FitArgument() {SimulationArgument("ka", _kaTextBox, curveCount), _
                                  SimulationArgument("kd", _kdTextBox, curveCount), _
                                  SimulationArgument("Bmax", _bMaxTextBox, curveCount), _
                                  SimulationArgument("BI", _biTextBox, curveCount)}
    End Function

    Private Function FitArgumentsOneToOneDiffusion(ByVal curveCount As Integer) As FitArgument()
        Return New FitArgument() {SimulationArgument("ka", _kaTextBox, curveCount), _
                                  SimulationArgument("kd", _kdTextBox, curveCount), _
                                  SimulationArgument(RMath.FITARG_KIN_ONEONE_MTL_kt, _ktTextBox, curveCount), _
                                  SimulationArgument("Bmax", _bMaxTextBox, curveCount), _
                                  SimulationArgument("BI", _biTextBox, curveCount)}
    End Function

    Private Function FitArgumentsOneToOneDepletion(ByVal curveCount As Integer) As FitArgument()
        Return New FitArgument() {SimulationArgument("ka", _kaTextBox, curveCount), _
                                  SimulationArgument("kd", _kdTextBox, curveCount), _
                                  SimulationArgument("Bmax", _bMaxTextBox, curveCount), _
                                  SimulationArgument("BI", _biTextBox, curveCount), _
                                  SimulationArgument(RMath.FITARG_KIN_ONEONE_DEPL_nB, _nBTextBox, curveCount), _
                                  SimulationArgument(RMath.FITARG_KIN_ONEONE_DEPL_vol, _volTextBox, curveCount)}
    End Function

    Private Function FitArgumentsDissociation(ByVal curveCount As Integer) As FitArgument()
        Dim bZero(curveCount - 1) As Double
        Dim startBmax As Double = StringToDouble(_startBmaxTextBox.Text)
        Dim factor As Double = StringToDouble(_multiplicatorTextBox.Text)
        For i As Integer = 0 To curveCount - 1
            If _zeroConcCurveCheckBox.Checked Then
                If i > 0 Then bZero(i) = startBmax * factor ^ (i - 1)
            Else
                bZero(i) = startBmax * factor ^ i
            End If
        Next
        Return New FitArgument() {New FitArgument(RMath.FITARG_KIN_ONEONE_DISSONLY_Bzero, FitArgument.FitArgumentType.Local, bZero, False), _
                                  SimulationArgument("kd", _kdTextBox, curveCount)}
    End Function

    ''' <summary>
    ''' BI may be negative; the other constants were checked to be non-negative by VerifyInput.
    ''' </summary>
    Private Function SimulationArgument(ByVal name As String, ByVal textBox As TextBox, ByVal curveCount As Integer) As FitArgument
        Dim values(curveCount - 1) As Double
        Dim value As Double = StringToDouble(textBox.Text)
        For i As Integer = 0 To curveCount - 1
            values(i) = value
        Next
        Return New FitArgument(name, FitArgument.FitArgumentType.Local, values, name.Equals("BI"))
    End Function

End Class
