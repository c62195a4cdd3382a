Imports rmathmc

Partial Public Class RMath

    ''' <summary>
    ''' Only the progress method below locks on this object, around replacing _outCrvs, so any other
    ''' code that locks on it never sees that replacement half done.
    ''' </summary>
    Private _lockObject As Object
    Private _outCrvs As ArrayList
    Private _odeS As odeSolver
    ''' <summary>
    ''' Time of the last raised Progress event; the throttle in odeRaiseProgressEvent measures its
    ''' interval from here.
    ''' </summary>
    Private _lastEventTime As DateTime
    Private _currentIteration As Integer
    ''' <summary>
    ''' Lowest chi2 passed to Progress so far; reported values are clamped to it, so the chi2 seen
    ''' by listeners never goes up between events.
    ''' </summary>
    Private _bestCHI2soFar As Double
    ''' <summary>
    ''' Replaces every "#" placeholder in parameter units, so signal-proportional parameters carry
    ''' the signal's unit.
    ''' </summary>
    Private _signalUnit As String
    Private _xaxisUnit As String
    ''' <summary>
    ''' Tolerance used by CurveCompression to treat two concentrations as equal and so as part of
    ''' one segment.
    ''' </summary>
    Private Const ISZERO As Double = 0.00000000000001

    ''' <summary>
    ''' These names are the parameter names that AddUnitToFitarguments matches; a parameter named
    ''' otherwise in a listed fit function gets no unit from that method.
    ''' </summary>
    Public Const FITARG_AFFINITY_KD As String = "KD"
    Public Const FITARG_AFFINITY_AggC As String = "AggC"
    Public Const FITARG_AFFINITY_Offset As String = "Offset"
    Public Const FITARG_AFFINITY1t2_KD1 As String = "KD1"
    Public Const FITARG_AFFINITY1t2_KD2 As String = "KD2"

    Public Const FITARG_EC50_EC50 As String = "EC50"
    Public Const FITARG_EC50_HillSlope As String = "HillSlope"
    Public Const FITARG_EC50_Top As String = "Top"
    Public Const FITARG_EC50_Bottom As String = "Bottom"

    Public Const FITARG_4P_A1 As String = "A1"
    Public Const FITARG_4P_A2 As String = "A2"
    Public Const FITARG_4P_Rhi As String = "Rhigh"
    Public Const FITARG_4P_Rlo As String = "Rlow"

    Public Const FITARG_KIN_ONEONE_MTL_kt As String = "kt"
    Public Const FITARG_KIN_ONEONE_DEPL_nB As String = "nB"
    Public Const FITARG_KIN_ONEONE_DEPL_vol As String = "vol"
    Public Const FITARG_KIN_ONEONE_DISSONLY_Bzero As String = "Bzero"

    Public Const FITARG_KIN_ONETWO_Bmax1OverBmax2 As String = "Bmax1OverBmax2"
    Public Const FITARG_KIN_ONETWO_ka1Overka2 As String = "ka1Overka2"

    Public Const FITARG_KIN_CMP_s1 As String = "s1"
    Public Const FITARG_KIN_CMP_s2 As String = "s2"

    ''' <summary>
    ''' Raised only through odeRaiseProgressEvent with the iteration count, the best chi2 so far and
    ''' a formatted message.
    ''' </summary>
    Public Event Progress As ProgressEventHandler

    ''' <summary>
    ''' Picks a unit table by the active fit function and assigns units by parameter name, writing
    ''' "#" for signal-proportional units and substituting the signal unit at the end. For example,
    ''' with a signal unit of "RU" and an x-axis unit of "s", a Linear slope "k" becomes "#/s" and
    ''' then "RU/s".
    ''' </summary>
    Private Sub AddUnitToFitarguments()
        Select Case Me._fitFunction
            Case targetfcn.Linear
                For i As Integer = 0 To _myFitArg.Length - 1
                    Select Case _myFitArg(i).name
                        Case "k"
                            ' The x-axis unit is inserted directly here, while "#" is left for the
                            ' final substitution pass.
                            _myFitArg(i).unit = "#/" & _xaxisUnit
                        Case "m"
                            _myFitArg(i).unit = "#"
                    End Select
                Next
            Case targetfcn.Affinity, targetfcn.AffinityWithAggregation, targetfcn.AffinityWithOffset, targetfcn.AffinityOneToTwo
                For i As Integer = 0 To _myFitArg.Length - 1
                    Select Case _myFitArg(i).name
                        Case FITARG_AFFINITY_KD, FITARG_AFFINITY1t2_KD1, FITARG_AFFINITY1t2_KD2
                            _myFitArg(i).unit = "M"
                        Case "Bmax", "Bmax1", "Bmax2"
                            _myFitArg(i).unit = "#"
                        Case FITARG_AFFINITY_AggC
                            _myFitArg(i).unit = "#/M"
                        Case FITARG_AFFINITY_Offset
                            _myFitArg(i).unit = "#"
                    End Select
                Next
            Case targetfcn.EC50hilo, targetfcn.EC50lohi, targetfcn.FourParamEqhilo, targetfcn.FourParamEqlohi
                For i As Integer = 0 To _myFitArg.Length - 1
                    Select Case _myFitArg(i).name
                        Case FITARG_EC50_EC50, FITARG_4P_A1
                            _myFitArg(i).unit = "M"
                        Case FITARG_EC50_Top, FITARG_EC50_Bottom, FITARG_4P_Rhi, FITARG_4P_Rlo
                            _myFitArg(i).unit = "#"
                        Case FITARG_EC50_HillSlope, FITARG_4P_A2
                            ' An empty unit marks a dimensionless parameter; the final "#"
                            ' replacement leaves it empty.
                            _myFitArg(i).unit = ""
                    End Select
                Next
            Case targetfcn.KineticsOneOne, targetfcn.KineticsOneOneDL, targetfcn.KineticsOneOneDP, targetfcn.KineticsOneOneDissociationOnly, targetfcn.ReverseKineticsOneOne, targetfcn.ReverseKineticsOneOneFlexT
                For i As Integer = 0 To _myFitArg.Length - 1
                    Select Case _myFitArg(i).name
                        Case "ka", "ka", "ka"
                            _myFitArg(i).unit = "1/(M*s)"
                        Case "kd", "kd", "kd", "kd"
                            _myFitArg(i).unit = "1/s"
                        Case "BI", "BI", "BI"
                            _myFitArg(i).unit = "#"
                        Case "Bmax", "Bmax", "Bmax", FITARG_KIN_ONEONE_DISSONLY_Bzero
                            _myFitArg(i).unit = "#"
                        Case FITARG_KIN_ONEONE_DEPL_nB
                            _myFitArg(i).unit = ""
                        Case FITARG_KIN_ONEONE_DEPL_vol
                            _myFitArg(i).unit = "L"
                        Case FITARG_KIN_ONEONE_MTL_kt
                            _myFitArg(i).unit = "#/(M*s)"
                        Case "conc"
                            _myFitArg(i).unit = "M"
                    End Select
                Next
            Case targetfcn.KineticsBivalent
                For i As Integer = 0 To _myFitArg.Length - 1
                    Select Case _myFitArg(i).name
                        Case "ka1"
                            _myFitArg(i).unit = "1/(M*s)"
                        Case "ka2"
                            _myFitArg(i).unit = "1/(#*s)"
                        Case "kd1", "kd2"
                            _myFitArg(i).unit = "1/s"
                        Case "BI"
                            _myFitArg(i).unit = "#"
                        Case "Bmax"
                            _myFitArg(i).unit = "#"
                    End Select
                Next
            Case targetfcn.KineticsOneOneCMP, targetfcn.KineticsOneOneSelfCMP, targetfcn.KineticsOneTwo
                For i As Integer = 0 To _myFitArg.Length - 1
                    Select Case _myFitArg(i).name
                        Case "ka1", "ka2", "ka", "ka1", "ka2"
                            _myFitArg(i).unit = "1/(M*s)"
                        Case "kd1", "kd2", "kd", "kd1", "kd2"
                            _myFitArg(i).unit = "1/s"
                        Case "BI", "BI", "BI"
                            _myFitArg(i).unit = "#"
                        Case "Bmax", "Bmax", "Bmax1", "Bmax2"
                            _myFitArg(i).unit = "#"
                        Case FITARG_KIN_CMP_s1, FITARG_KIN_CMP_s2
                            _myFitArg(i).unit = ""
                    End Select
                Next
            Case targetfcn.ReverseKineticsOneTwo
                For i As Integer = 0 To _myFitArg.Length - 1
                    Select Case _myFitArg(i).name
                        Case "ka1"
                            _myFitArg(i).unit = "1/(M*s)"
                        Case "conc"
                            _myFitArg(i).unit = "M"
                        Case "kd1", "kd2"
                            _myFitArg(i).unit = "1/s"
                        Case "BI"
                            _myFitArg(i).unit = "#"
                        Case "Bmax1"
                            _myFitArg(i).unit = "#"
                        Case FITARG_KIN_ONETWO_Bmax1OverBmax2, FITARG_KIN_ONETWO_ka1Overka2
                            _myFitArg(i).unit = ""
                    End Select
                Next
            Case targetfcn.KineticsOneOneMB
                For i As Integer = 0 To _myFitArg.Length - 1
                    Select Case _myFitArg(i).name
                        Case "ka1"
                            _myFitArg(i).unit = "1/(M*s)"
                        Case "kd1", "kd2", "ka2"
                            _myFitArg(i).unit = "1/s"
                        Case "BI"
                            _myFitArg(i).unit = "#"
                        Case "Bmax"
                            _myFitArg(i).unit = "#"
                    End Select
                Next
            ' Fit functions without a unit table raise an error instead of leaving parameters
            ' without units.
            Case Else
                Throw New RMathException(RMathException.ExceptionType.UnknownFitFunction, "No units defined for fitfunction")
        End Select

        ' Runs over every entry, including names that matched no case, so each entry's unit must
        ' already hold a string or Replace fails on it.
        For i As Integer = 0 To _myFitArg.Length - 1
            Me._myFitArg(i).unit = Me._myFitArg(i).unit.Replace("#", _signalUnit)
        Next
    End Sub

    'Check for each Curve if there is a value at c=0
    Private Function OneOneUseAnalytic(ByRef curveAL As ArrayList) As Boolean
        ' Accepts a curve only if its concentrations are non-positive, then one run at a single
        ' positive value, then zero, and never positive again. For example, 0,0,1e-9,1e-9,0,0
        ' passes, while 0,1e-9,2e-9 and 0,1e-9,0,1e-9 fail. A curve whose positive run reaches the
        ' end with no zero after it also fails. Any single failing curve makes the whole result
        ' False.
        Dim dummy As Double
        Dim i As Integer, j As Integer
        Dim useAnalytic(curveAL.Count - 1) As Boolean
        Dim curvecounter As Integer = 0

        For Each o As Object In curveAL
            Dim currentCurve As CurveXYC = CType(o, CurveXYC)
            useAnalytic(curvecounter) = False
            j = 0
            'Find first C Element larger than 0
            For i = 0 To currentCurve.y.Length - 1
                ' Leading zero or negative concentrations are skipped; j becomes the start of the
                ' positive run.
                If currentCurve.c(i) > 0.0# Then
                    j = i
                    Exit For
                End If
            Next
            dummy = currentCurve.c(j)
            'Find first x with same y values
            For i = j To currentCurve.y.Length - 1
                If currentCurve.c(i) = dummy Then
                    'All c >= dummy will have the same y
                    If j = currentCurve.y.Length Then useAnalytic(curvecounter) = True
                Else
                    'if currentCurve.c(i) = 0.0# then we have to use the analytic solution
                    If currentCurve.c(i) = 0.0# Then
                        ' j now marks the start of the zero phase, where the following check
                        ' begins.
                        j = i
                        Exit For
                    End If
                    ' Any value that is neither the run's concentration nor zero, including a
                    ' second positive level, rejects the whole set.
                    Return False
                End If
            Next

            If Not useAnalytic(curvecounter) Then
                ' After the zero phase starts, any positive concentration means a second
                ' association and rejects the set.
                For i = j To currentCurve.y.Length - 1
                    If currentCurve.c(i) > 0.0 Then
                        Return False
                    End If
                Next
            End If

            'If we reached this point everything is quite fine
            useAnalytic(curvecounter) = True
            curvecounter += 1
        Next
        Return True
    End Function

    ''' <summary>
    ''' Thins a curve into the ByRef arrays ldX, ldY and ldC, splitting it into segments of constant
    ''' concentration. Every segment boundary is kept, and points are kept densely right after a
    ''' change and more sparsely as time from it grows. At least two points are needed for the
    ''' spacing median.
    ''' </summary>
    Private Sub CurveCompression(ByRef crv As CurveXYC, ByRef ldX As Double(), ByRef ldY As Double(), ByRef ldC As Double())
        Dim curE As Integer
        Dim ldcounter As Integer
        Dim Scaling As Double = 0.005
        Dim DX As Double()
        Dim DXm As Double
        ReDim DX(crv.x.Length - 2)
        For i As Integer = 0 To DX.Length - 1
            DX(i) = crv.x(i + 1) - crv.x(i)
        Next
        Array.Sort(DX)
        ' DXm is the median x spacing, because DX was sorted. With 5 spacings, 5*0.5=2.5 converts
        ' to index 2 under VB's round-half-to-even rule.
        DXm = DX(DX.Length * 0.5)
        ' The outputs are sized for the worst case of keeping every point, then trimmed after the
        ' loop.
        ReDim ldX(crv.x.Length - 1), ldY(crv.x.Length - 1), ldC(crv.x.Length - 1)
        ldcounter = 0
        ldX(0) = crv.x(0)
        ldY(0) = crv.y(0)
        ldC(0) = crv.c(0)
        Dim lastX As Double = ldX(0)
        Dim currentC As Double = ldC(0)
        Dim currentE1 As Integer = 1
        ldcounter = 1
        Do
            For i As Integer = currentE1 To crv.x.Length - 1
                ' The segment ends at the first point whose concentration differs from currentC by
                ' at least ISZERO.
                If Not Math.Abs(crv.c(i) - currentC) < ISZERO Then
                    curE = i
                    Exit For
                End If
                ' If no change is found, the segment runs to the last point.
                If i = crv.x.Length - 1 Then curE = i
            Next
            ' The first point after a boundary is kept unless it is itself the next boundary.
            If curE > currentE1 Then
                ldX(ldcounter) = crv.x(currentE1)
                ldY(ldcounter) = crv.y(currentE1)
                ldC(ldcounter) = crv.c(currentE1)
                ldcounter += 1
            End If
            currentE1 += 1
            Dim w As Double
            Dim v As Double
            For i As Integer = currentE1 To curE - 1
                ' The weight decays with distance from the segment start lastX, measured at the
                ' last kept point. Near the start w≈1/DXm, so a step of 0.005·DXm suffices. With
                ' DXm=1 and the last kept point at x=10, w≈4.5e-5, so the distance rule would need
                ' about 110, but the 5·DXm rule keeps a point once it is more than 5 past the last
                ' kept one.
                w = Math.Exp(-(ldX(ldcounter - 1) - lastX) / DXm) / DXm
                v = (crv.x(i) - ldX(ldcounter - 1)) * w
                ' The last point before a boundary is always kept, so the step shape at the change
                ' is preserved.
                If v > Scaling Or i = curE - 1 Or crv.x(i) - ldX(ldcounter - 1) > DXm * 5 Then
                    ldX(ldcounter) = crv.x(i)
                    ldY(ldcounter) = crv.y(i)
                    ldC(ldcounter) = crv.c(i)
                    ldcounter += 1
                End If
            Next
            ' The boundary point starts the next segment and sets its concentration and its decay
            ' origin lastX.
            currentE1 = curE
            ldX(ldcounter) = crv.x(currentE1)
            ldY(ldcounter) = crv.y(currentE1)
            ldC(ldcounter) = crv.c(currentE1)
            currentC = ldC(ldcounter)
            lastX = ldX(ldcounter)
            If currentE1 = crv.x.Length - 1 Then Exit Do
            ldcounter += 1
            currentE1 += 1
        Loop
        ' ldcounter is the index of the last written point, so the trimmed arrays hold ldcounter+1
        ' entries.
        ReDim Preserve ldX(ldcounter), ldY(ldcounter), ldC(ldcounter)
        For i As Integer = 0 To ldX.Length - 1
        Next
    End Sub


    ''' <summary>
    ''' Raises progress event if more than 5 seconds elapsed since the last event. 
    ''' </summary>
    ''' <param name="msgStr">The text that will be displayed in the event message box.</param>
    Private Sub odeRaiseProgressEvent(ByVal msgStr As String, ByVal debugStr As String, ByVal updateCrvs As Boolean, ByVal forceRaise As Boolean)
        ' forceRaise bypasses the throttle. Because _lastEventTime is set only after the handlers
        ' return, their own running time does not count toward the next interval.
        If forceRaise Or DateTime.Now.Subtract(_lastEventTime).TotalSeconds > 5 Then
            Dim d As Double
            If updateCrvs Then
                ' When requested, the best parameters are solved again so the rebuilt curves and
                ' _bestSsqr reflect them.
                _bestSsqr = _odeS.odeSolveOnce(_bestX)
            End If
            SyncLock _lockObject
                _outCrvs = odeTargetFcnCrv(_fitCrvs)
            End SyncLock
            d = GetCHI2
            ' A worse chi2 than before is replaced by the best value so far, making the reported
            ' figure monotone.
            If d < _bestCHI2soFar Then
                _bestCHI2soFar = d
            Else
                d = _bestCHI2soFar
            End If

            ' The message reads like "msg [12] chi2=0.01234 | debug", with chi2 fixed to five
            ' decimals.
            RaiseEvent Progress(_currentIteration, d, msgStr & " [" & _currentIteration.ToString & "] chi2=" & d.ToString("0.00000") & " | " & debugStr)
            _lastEventTime = DateTime.Now
        End If
    End Sub

    ''' <summary>
    ''' Raises progress event if more than 5 seconds elapsed since the last event. 
    ''' </summary>
    ''' <param name="msgStr">The text that will be displayed in the event message box.</param>
    Private Sub odeRaiseProgressEvent(ByVal msgStr As String, ByVal debugStr As String, ByVal updateCrvs As Boolean)
        ' Throttled and never forced.
        odeRaiseProgressEvent(msgStr, debugStr, updateCrvs, False)
    End Sub
    ''' <summary>
    ''' Raises progress event if more than 5 seconds elapsed since the last event. 
    ''' </summary>
    ''' <param name="msgStr">The text that will be displayed in the event message box.</param>
    Private Sub odeRaiseProgressEvent(ByVal msgStr As String, ByVal debugStr As String)
        ' Throttled, and the curves are rebuilt from the current solver state without solving with
        ' _bestX again.
        odeRaiseProgressEvent(msgStr, debugStr, False, False)
    End Sub

End Class
