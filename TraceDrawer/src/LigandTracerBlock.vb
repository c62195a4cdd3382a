Imports System.Timers
Imports System.Globalization
Imports rmathif.RDotNet

''' <summary>
''' Class holding concentration block informations
''' </summary>
''' <remarks>Contains methods for adding rounds and setting the concentration</remarks>
Public Class LigandTracerBlock
    Public myComment As String
    Public myConc As String = "0"
    Public dConc As Double = 0
    Public iNoOfRounds As Integer = 0
    ''' <summary>
    ''' Both signal arrays start with two placeholder elements; the first addRound call discards
    ''' them through a plain ReDim, so they never mix with measured data.
    ''' </summary>
    Public dSensorSignal(1), dSensorSignalTime(1) As Double
    Public dSensorSignalTimestamp(1) As Date
    Public iDishPosition(1) As Integer
    Public iNss As Integer = 0
    Public IsIncluded As Boolean = True
    'temperature control
    Public myTemperature As Double
    Public myTimeStamp As Date
    Public myName As String
    Public isTempControl As Boolean
    Public mySetTemp As Double

    ''' <summary>
    ''' Appends one measurement round to the four parallel arrays; dsst, dssts and idp need at least
    ''' as many elements as dss, or the copy loop goes out of range. Example: a first round of 3
    ''' samples gives kk = 2 and indices 0..2; a second round of 3 gives l = 3, grows the arrays to
    ''' 0..5 and writes indices 3..5.
    ''' </summary>
    Public Sub addRound(ByRef dss() As Double, _
                        ByRef dsst() As Double, _
                        ByRef dssts() As Date, _
                        ByRef idp() As Integer)


        Dim k As Integer
        Dim l As Integer
        Dim kk As Integer = dss.Length - 1

        ' The branch tests the round count rather than the array length, because before any round
        ' the arrays already hold the placeholder elements.
        If iNoOfRounds = 0 Then
            l = 0
            ReDim dSensorSignal(kk)
            ReDim dSensorSignalTime(kk)
            ReDim dSensorSignalTimestamp(kk)
            ReDim iDishPosition(kk)
        Else
            l = dSensorSignal.Length
            ' ReDim Preserve keeps earlier rounds, so each round's samples stay contiguous and in
            ' arrival order.
            ReDim Preserve dSensorSignal(l + kk)
            ReDim Preserve dSensorSignalTime(l + kk)
            ReDim Preserve dSensorSignalTimestamp(l + kk)
            ReDim Preserve iDishPosition(l + kk)
        End If

        For k = 0 To dss.Length - 1
            dSensorSignal(k + l) = dss(k)
            dSensorSignalTime(k + l) = dsst(k)
            dSensorSignalTimestamp(k + l) = dssts(k)
            iDishPosition(k + l) = idp(k)
        Next k

        iNoOfRounds = iNoOfRounds + 1
        ' iNss ends up as the total number of samples over all rounds, 6 in the example above.
        iNss = dSensorSignal.Length()
    End Sub

    'Concentration block
    Public Function SetConc(ByVal cs As String) As Boolean

        'Validate locale input: no group separators allowed
        Dim oNfo As NumberFormatInfo = NumberFormatInfo.CurrentInfo
        Dim decsep As String = oNfo.NumberDecimalSeparator
        Dim groupsep As String = oNfo.NumberGroupSeparator
        ' The string is rejected when a group-separator character appears after its first
        ' character, with the current culture's decimal separator shown to the user.
        If cs.IndexOfAny(groupsep.ToCharArray) > 0 Then
            MsgBox("Cannot interpret numbers with group separator. Use " + decsep + " as decimal separator and exclude all group separators.", MsgBoxStyle.Exclamation, "LigandTracer IO Functions")
            Return False
        End If

        'Tries to parse the string, according to current locale settings
        Dim t As Double
        Try
            ' A parse failure throws, and the catch turns it into a message and a False result.
            t = Double.Parse(cs, oNfo)
        Catch ex1 As Exception
            MsgBox("Could not interpret concentration entry", MsgBoxStyle.Information, "LigandTracer IO Functions")
            Return False
        End Try

        'run through validation tests
        If t < 0 Then
            MsgBox("Concentrations are nonnegative", MsgBoxStyle.Information, "LigandTracer IO Functions")
            Return False
        End If
        ' Accepted values are 0 through 500 inclusive, and the same bounds apply in the numeric
        ' overload.
        If t > 500 Then
            MsgBox("Concentration too high", MsgBoxStyle.Information, "LigandTracer IO Functions")
            Return False
        End If

        'on valid input
        dConc = t
        ' The entered text is kept alongside the parsed number, so myConc keeps the user's
        ' formatting.
        myConc = cs
        Return True
    End Function

    ''' <summary>
    ''' Applies the same bounds to a number that is already parsed, then stores its text form
    ''' through CStr, which uses the current culture.
    ''' </summary>
    Public Function SetConc(ByVal c As Double) As Boolean

        If c < 0 Then
            MsgBox("Concentrations are nonnegative", MsgBoxStyle.Information, "LigandTracer IO Functions")
            Return False
        End If
        If c > 500 Then
            MsgBox("Concentration too high", MsgBoxStyle.Information, "LigandTracer IO Functions")
            Return False
        End If

        Try
            dConc = c
            myConc = CStr(c)
            Return True
        Catch ex1 As Exception
            MsgBox("Could not interpret concentration entry", MsgBoxStyle.Exclamation, "LigandTracer IO Functions")
            Return False
        End Try

    End Function

End Class
