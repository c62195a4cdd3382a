Option Strict On

Imports rmathmc
Imports System.Math

Partial Public Class RMath

    ' private variable for ode solver

    ''' <summary>
    ''' Fractional step NMS_start uses to build its initial corners: each parameter in turn is
    ''' scaled by 1.004, so a value of 2.5 becomes 2.51.
    ''' </summary>
    Private Const DERFRACSTEP As Double = 4.0 / 1000
    ''' <summary>
    ''' Simplex corners as NMS_node items, each holding a score (ssqr) and a parameter vector (x).
    ''' It is created on first use and cleared by every start call; each reflect either removes one
    ''' corner and adds one or leaves the list unchanged, so the count set by the start method holds
    ''' for the whole run.
    ''' </summary>
    Private _NMS_corners As ArrayList

    ' built in functions
    Private Function getRawDOEtable(ByVal nc As Integer, _
            ByRef doeTable As ArrayList) As Boolean
        ' make the element to add at the end of routine
        Dim elm1() As Integer
        Dim elm2() As Integer
        Dim elm3() As Integer
        Dim elm4() As Integer
        Dim elm5() As Integer
        Dim elm6() As Integer
        Dim elm7() As Integer
        Dim elm8() As Integer
        Dim elm9() As Integer
        Dim elm10() As Integer
        Dim elm11() As Integer
        Dim elm12() As Integer
        Dim elm13() As Integer
        Dim elm14() As Integer
        Dim elm15() As Integer
        ' get the raw table (constructed by hand may be usless overhead)
        Select Case nc
            ' Rows are appended to the caller's doeTable and it is never cleared, so rows from an
            ' earlier call stay ahead of the new ones. Every row has exactly nc entries of +1 or
            ' -1. Each case returns True and any other nc throws, so the Boolean result is always
            ' True.
            Case 1
                elm1 = New Integer(0) {1}
                doeTable.Add(elm1)
                Return True
            Case 2
                elm1 = New Integer(1) {1, -1}
                elm2 = New Integer(1) {1, 1}
                doeTable.Add(elm1)
                doeTable.Add(elm2)
                Return True
            ' Three and four factors each give four rows, so the row count stops tracking nc from
            ' here on.
            Case 3
                elm1 = New Integer(2) {1, 1, 1}
                doeTable.Add(elm1)
                elm2 = New Integer(2) {-1, -1, 1}
                doeTable.Add(elm2)
                elm3 = New Integer(2) {1, -1, -1}
                doeTable.Add(elm3)
                elm4 = New Integer(2) {-1, 1, -1}
                doeTable.Add(elm4)
                Return True
            Case 4
                elm1 = New Integer(3) {1, 1, 1, 1}
                doeTable.Add(elm1)
                elm2 = New Integer(3) {1, -1, 1, -1}
                doeTable.Add(elm2)
                elm3 = New Integer(3) {-1, 1, 1, 1}
                doeTable.Add(elm3)
                elm4 = New Integer(3) {-1, -1, 1, -1}
                doeTable.Add(elm4)
                Return True
                ' done with the easy part the rest are bunka magick numbers
                ' to get the other tables
            Case 5
                ' Five, six and seven factors each give eight rows; the six- and seven-factor
                ' tables repeat the five-factor columns and add one or two more.
                elm1 = New Integer(4) {-1, -1, -1, 1, 1}
                elm2 = New Integer(4) {1, -1, -1, -1, -1}
                elm3 = New Integer(4) {-1, 1, -1, -1, 1}
                elm4 = New Integer(4) {1, 1, -1, 1, -1}
                elm5 = New Integer(4) {-1, -1, 1, 1, -1}
                elm6 = New Integer(4) {1, -1, 1, -1, 1}
                elm7 = New Integer(4) {-1, 1, 1, -1, -1}
                elm8 = New Integer(4) {1, 1, 1, 1, 1}
                doeTable.Add(elm1)
                doeTable.Add(elm2)
                doeTable.Add(elm3)
                doeTable.Add(elm4)
                doeTable.Add(elm5)
                doeTable.Add(elm6)
                doeTable.Add(elm7)
                doeTable.Add(elm8)
                Return True
            Case 6
                elm1 = New Integer(5) {-1, -1, -1, 1, 1, 1}
                elm2 = New Integer(5) {1, -1, -1, -1, -1, 1}
                elm3 = New Integer(5) {-1, 1, -1, -1, 1, -1}
                elm4 = New Integer(5) {1, 1, -1, 1, -1, -1}
                elm5 = New Integer(5) {-1, -1, 1, 1, -1, -1}
                elm6 = New Integer(5) {1, -1, 1, -1, 1, -1}
                elm7 = New Integer(5) {-1, 1, 1, -1, -1, 1}
                elm8 = New Integer(5) {1, 1, 1, 1, 1, 1}
                doeTable.Add(elm1)
                doeTable.Add(elm2)
                doeTable.Add(elm3)
                doeTable.Add(elm4)
                doeTable.Add(elm5)
                doeTable.Add(elm6)
                doeTable.Add(elm7)
                doeTable.Add(elm8)
                Return True
            Case 7
                elm1 = New Integer(6) {-1, -1, -1, 1, 1, 1, -1}
                elm2 = New Integer(6) {1, -1, -1, -1, -1, 1, 1}
                elm3 = New Integer(6) {-1, 1, -1, -1, 1, -1, 1}
                elm4 = New Integer(6) {1, 1, -1, 1, -1, -1, -1}
                elm5 = New Integer(6) {-1, -1, 1, 1, -1, -1, 1}
                elm6 = New Integer(6) {1, -1, 1, -1, 1, -1, -1}
                elm7 = New Integer(6) {-1, 1, 1, -1, -1, 1, -1}
                elm8 = New Integer(6) {1, 1, 1, 1, 1, 1, 1}
                doeTable.Add(elm1)
                doeTable.Add(elm2)
                doeTable.Add(elm3)
                doeTable.Add(elm4)
                doeTable.Add(elm5)
                doeTable.Add(elm6)
                doeTable.Add(elm7)
                doeTable.Add(elm8)
                Return True
            ' Eight, nine and ten factors each give fifteen rows; the nine- and ten-factor tables
            ' repeat the eight-factor columns and append extra ones.
            Case 8
                elm1 = New Integer(7) {-1, -1, -1, -1, -1, -1, -1, -1}
                elm2 = New Integer(7) {1, -1, -1, -1, 1, -1, 1, 1}
                elm3 = New Integer(7) {-1, 1, -1, -1, 1, 1, -1, 1}
                elm4 = New Integer(7) {1, 1, -1, -1, -1, 1, 1, -1}
                elm5 = New Integer(7) {-1, -1, 1, -1, 1, 1, 1, -1}
                elm6 = New Integer(7) {1, -1, 1, -1, -1, 1, -1, 1}
                elm7 = New Integer(7) {-1, 1, 1, -1, -1, -1, 1, 1}
                elm8 = New Integer(7) {1, 1, 1, -1, 1, -1, -1, -1}
                elm9 = New Integer(7) {-1, -1, -1, 1, -1, 1, 1, 1}
                elm10 = New Integer(7) {1, -1, -1, 1, 1, 1, -1, -1}
                elm11 = New Integer(7) {-1, 1, -1, 1, 1, -1, 1, -1}
                elm12 = New Integer(7) {1, 1, -1, 1, -1, -1, -1, 1}
                elm13 = New Integer(7) {-1, -1, 1, 1, 1, -1, -1, 1}
                elm14 = New Integer(7) {1, -1, 1, 1, -1, -1, 1, -1}
                elm15 = New Integer(7) {-1, 1, 1, 1, -1, 1, -1, -1}
                doeTable.Add(elm1)
                doeTable.Add(elm2)
                doeTable.Add(elm3)
                doeTable.Add(elm4)
                doeTable.Add(elm5)
                doeTable.Add(elm6)
                doeTable.Add(elm7)
                doeTable.Add(elm8)
                doeTable.Add(elm9)
                doeTable.Add(elm10)
                doeTable.Add(elm11)
                doeTable.Add(elm12)
                doeTable.Add(elm13)
                doeTable.Add(elm14)
                doeTable.Add(elm15)
                Return True
            Case 9
                elm1 = New Integer(8) {-1, -1, -1, -1, -1, -1, -1, -1, -1}
                elm2 = New Integer(8) {1, -1, -1, -1, 1, -1, 1, 1, -1}
                elm3 = New Integer(8) {-1, 1, -1, -1, 1, 1, -1, 1, -1}
                elm4 = New Integer(8) {1, 1, -1, -1, -1, 1, 1, -1, 1}
                elm5 = New Integer(8) {-1, -1, 1, -1, 1, 1, 1, -1, -1}
                elm6 = New Integer(8) {1, -1, 1, -1, -1, 1, -1, 1, 1}
                elm7 = New Integer(8) {-1, 1, 1, -1, -1, -1, 1, 1, 1}
                elm8 = New Integer(8) {1, 1, 1, -1, 1, -1, -1, -1, -1}
                elm9 = New Integer(8) {-1, -1, -1, 1, -1, 1, 1, 1, -1}
                elm10 = New Integer(8) {1, -1, -1, 1, 1, 1, -1, -1, 1}
                elm11 = New Integer(8) {-1, 1, -1, 1, 1, -1, 1, -1, 1}
                elm12 = New Integer(8) {1, 1, -1, 1, -1, -1, -1, 1, -1}
                elm13 = New Integer(8) {-1, -1, 1, 1, 1, -1, -1, 1, 1}
                elm14 = New Integer(8) {1, -1, 1, 1, -1, -1, 1, -1, -1}
                elm15 = New Integer(8) {-1, 1, 1, 1, -1, 1, -1, -1, -1}
                doeTable.Add(elm1)
                doeTable.Add(elm2)
                doeTable.Add(elm3)
                doeTable.Add(elm4)
                doeTable.Add(elm5)
                doeTable.Add(elm6)
                doeTable.Add(elm7)
                doeTable.Add(elm8)
                doeTable.Add(elm9)
                doeTable.Add(elm10)
                doeTable.Add(elm11)
                doeTable.Add(elm12)
                doeTable.Add(elm13)
                doeTable.Add(elm14)
                doeTable.Add(elm15)
                Return True
            Case 10
                elm1 = New Integer(9) {-1, -1, -1, -1, -1, -1, -1, -1, -1, -1}
                elm2 = New Integer(9) {1, -1, -1, -1, 1, -1, 1, 1, -1, -1}
                elm3 = New Integer(9) {-1, 1, -1, -1, 1, 1, -1, 1, -1, -1}
                elm4 = New Integer(9) {1, 1, -1, -1, -1, 1, 1, -1, 1, 1}
                elm5 = New Integer(9) {-1, -1, 1, -1, 1, 1, 1, -1, -1, 1}
                elm6 = New Integer(9) {1, -1, 1, -1, -1, 1, -1, 1, 1, -1}
                elm7 = New Integer(9) {-1, 1, 1, -1, -1, -1, 1, 1, 1, -1}
                elm8 = New Integer(9) {1, 1, 1, -1, 1, -1, -1, -1, -1, 1}
                elm9 = New Integer(9) {-1, -1, -1, 1, -1, 1, 1, 1, -1, 1}
                elm10 = New Integer(9) {1, -1, -1, 1, 1, 1, -1, -1, 1, -1}
                elm11 = New Integer(9) {-1, 1, -1, 1, 1, -1, 1, -1, 1, -1}
                elm12 = New Integer(9) {1, 1, -1, 1, -1, -1, -1, 1, -1, 1}
                elm13 = New Integer(9) {-1, -1, 1, 1, 1, -1, -1, 1, 1, 1}
                elm14 = New Integer(9) {1, -1, 1, 1, -1, -1, 1, -1, -1, -1}
                elm15 = New Integer(9) {-1, 1, 1, 1, -1, 1, -1, -1, -1, -1}
                doeTable.Add(elm1)
                doeTable.Add(elm2)
                doeTable.Add(elm3)
                doeTable.Add(elm4)
                doeTable.Add(elm5)
                doeTable.Add(elm6)
                doeTable.Add(elm7)
                doeTable.Add(elm8)
                doeTable.Add(elm9)
                doeTable.Add(elm10)
                doeTable.Add(elm11)
                doeTable.Add(elm12)
                doeTable.Add(elm13)
                doeTable.Add(elm14)
                doeTable.Add(elm15)
                Return True
            ' Any factor count outside 1 to 10, including zero and negatives, ends here.
            Case Else
                Throw New RMathException(RMathException.ExceptionType.InternalMathError, "doeraw failed")
        End Select
    End Function

    ''' <summary>
    ''' Runs the adaptive simplex search for the ODE fit: odeNMS_start builds the corners, then each
    ''' pass calls odeNMS_reflect and retunes the reflection distance from how the trial scored
    ''' against the surviving corners. The result is that final distance; the fitted parameters are
    ''' left in _bestX and _bestSsqr.
    ''' </summary>
    Private Function odeNMS_iterate(ByVal nIter As Integer, _
                                    Optional ByVal extentionDist As Double = 20, _
                                    Optional ByVal doRaiseEvent As Boolean = False) As Double
        Dim extdist As Double = extentionDist
        Dim i As Integer
        Dim thissquare As Double
        Dim testsquare As Double
        Dim minssq As Double
        Dim maxssq As Double
        Dim tmpNODE As NMS_node
        odeNMS_start()

        ' The loop runs nIter + 1 times unless the stall test below ends it early.
        For i = 0 To nIter
            ' Keeps the previous trial score so a repeated score can be detected. On the first
            ' pass testsquare has not been assigned, so it is still 0.
            thissquare = testsquare
            testsquare = odeNMS_reflect(extdist)
            ' Despite their names, minssq ends up holding the largest corner score and maxssq the
            ' smallest.
            minssq = Double.MinValue
            maxssq = Double.MaxValue
            For j As Integer = 0 To _NMS_corners.Count - 1
                tmpNODE = CType(_NMS_corners.Item(j), NMS_node)
                If tmpNODE.ssqr > minssq Then minssq = tmpNODE.ssqr
                If tmpNODE.ssqr < maxssq Then maxssq = tmpNODE.ssqr
            Next
            ' 0.76923... is 1/1.3, so a worse-than-every-corner trial shrinks the distance (20
            ' becomes about 15.38) and a better-than-every-corner trial grows it (20 becomes 26).
            ' If all corners share one score, both lines apply and the distance stays at 20.
            If testsquare >= minssq Then extdist = extdist * 0.7692307692307692
            If testsquare <= maxssq Then extdist = extdist * 1.3
            ' Clamps the distance to the range 0.02 to 50. The equality tests below rely on the
            ' clamp producing exactly these bounds.
            extdist = Max(0.02, extdist)
            extdist = Min(50, extdist)
            ' Stops early only when two trials in a row score the same and the distance has been
            ' driven to one of its bounds.
            If (thissquare = testsquare) Then
                If extdist = 2.0E-02 Then
                    Exit For
                End If
                If extdist = (50) Then
                    Exit For
                End If
            End If
            ' When doRaiseEvent is set, reports progress once for every pass that was not ended by the stall test.
            If doRaiseEvent Then odeRaiseProgressEvent("Working with iteration", "Inms" & i.ToString, True)
        Next
        Return extdist
    End Function


    ''' <summary>
    ''' Builds an n+1-corner simplex around _bestX for n parameters, scoring each corner with one
    ''' ODE solve. The first corner is _bestX itself, and each of the others moves two neighbouring
    ''' parameters apart by 0.1%. Because the moves are proportional, a parameter that is zero is
    ''' never moved.
    ''' </summary>
    Private Function odeNMS_start() As Boolean
        Dim i As Integer
        Dim tstx As Double()
        Dim ssqr As Double
        Dim tmpNODE As NMS_node
        Dim perturbFrac As Double
        ' is _NMS_corners initialized
        If _NMS_corners Is Nothing Then
            _NMS_corners = New ArrayList
        Else
            _NMS_corners.Clear()
        End If

        ' tstx is reused as the scratch vector for every perturbed corner.
        ReDim tstx(_bestX.Length - 1)
        ssqr = _odeS.odeSolveOnce(_bestX)
        tmpNODE = New NMS_node(ssqr, _bestX)
        _NMS_corners.Add(tmpNODE)
        ' Each perturbed corner lowers one parameter by 0.1% and raises its neighbour by 0.1%.
        perturbFrac = 1.000000000000000E-03
        ' perturb methods contrs
        For i = 0 To _bestX.Length - 2
            ' make a test vector
            _bestX.CopyTo(tstx, 0)
            ' Pairs parameter i with i + 1 for i up to n - 2, which gives n - 1 corners here.
            tstx(i) = tstx(i) - tstx(i) * perturbFrac
            tstx(i + 1) = tstx(i + 1) + tstx(i + 1) * perturbFrac
            ssqr = _odeS.odeSolveOnce(tstx)
            tmpNODE = New NMS_node(ssqr, tstx)
            _NMS_corners.Add(tmpNODE)
        Next
        ' The last corner pairs the first and last parameters to make n + 1 corners in all. With
        ' one parameter both lines hit index 0, so x becomes x*0.999*1.001 = 0.999999x.
        _bestX.CopyTo(tstx, 0)
        tstx(0) = tstx(0) - tstx(0) * perturbFrac
        tstx(tstx.Length - 1) = tstx(tstx.Length - 1) + tstx(tstx.Length - 1) * perturbFrac
        ssqr = _odeS.odeSolveOnce(tstx)
        tmpNODE = New NMS_node(ssqr, tstx)
        _NMS_corners.Add(tmpNODE)
        Return True
        ' finished with init
    End Function

    ''' <summary>
    ''' Scores one trial point on the line from the worst corner through the mean of all corners.
    ''' The trial replaces the worst corner only if it scores lower than that corner, and it also
    ''' updates _bestX and _bestSsqr when it beats the best so far. The trial score is returned for
    ''' the caller's step tuning.
    ''' </summary>
    Private Function odeNMS_reflect(ByRef extDist As Double) As Double
        Dim i As Integer
        Dim maxind As Integer
        ' The worst corner is the one with the highest ssqr. On ties the first one found is kept,
        ' because the test is strict.
        Dim maxssqr As Double = Double.MinValue
        Dim minssqr As Double = Double.MaxValue
        Dim avgx() As Double
        Dim tmpNODE As NMS_node
        Dim teststep() As Double

        ReDim avgx(_bestX.Length - 1)

        ReDim teststep(_bestX.Length - 1)

        ' we have the nodes the first thing we do is 
        ' find the maximum (the worst sshiqr) node

        For i = 0 To _NMS_corners.Count - 1
            tmpNODE = CType(_NMS_corners(i), NMS_node)

            ' find the max (the worst sshiqr)
            If tmpNODE.ssqr > maxssqr Then
                maxind = i
                maxssqr = tmpNODE.ssqr
            End If

            ' find the min ssqr for grins
            If tmpNODE.ssqr < minssqr Then
                minssqr = tmpNODE.ssqr
            End If

            ' get the sum of all of the x vectors
            ' in terms of x(i) = x(0) + sum(1 to n) (x(i) -x(0))
            ' or x(i) = x(0) + avgx
            For j As Integer = 0 To tmpNODE.x.Length - 1
                ' Sums every corner, including the worst one, so the mean below is taken over all
                ' n+1 corners.
                avgx(j) = avgx(j) + tmpNODE.x(j)
            Next
        Next

        ' note that we have a vector for each node but there is really a x0 base vector
        ' the total avgx is really the sum for all i = 0 to n nodes
        ' so you have over counted by one node (you didnt dive by n+1 you should have)
        tmpNODE = CType(_NMS_corners.Item(maxind), NMS_node)
        For j As Integer = 0 To tmpNODE.x.Length - 1
            ' Example with corners (0,0), (1,0) and (0,1), where (0,0) is worst: the sums (1,1)
            ' divided by 3 give the mean (1/3, 1/3).
            avgx(j) = avgx(j) / _NMS_corners.Count
        Next

        ' now we have to find the value of the step
        ' to take
        Dim ssqr As Double
        For j As Integer = 0 To tmpNODE.x.Length - 1
            ' The trial is worst + (mean - worst) * extDist. A distance of 1 lands on the mean and
            ' 2 lands on the mirror of the worst corner; with the example above and extDist 20,
            ' the trial is (20/3, 20/3).
            teststep(j) = (avgx(j) - tmpNODE.x(j)) * extDist + tmpNODE.x(j)
        Next
        ssqr = _odeS.odeSolveOnce(teststep)
        tmpNODE = New NMS_node(ssqr, teststep)

        ' teststep is copied into _bestX element by element, so _bestX keeps its own array.
        If ssqr < _bestSsqr Then
            _bestSsqr = ssqr
            teststep.CopyTo(_bestX, 0)
        End If
        ' replace the worst node if its better
        If ssqr < maxssqr Then
            ' The worst corner is removed before the trial is appended, so maxind is still valid
            ' here and the corner count stays the same.
            _NMS_corners.RemoveAt(maxind)
            _NMS_corners.Add(tmpNODE)
        End If

        Return ssqr
    End Function


    ''' <summary>
    ''' Same adaptive simplex loop as odeNMS_iterate, but it scores through TargetFcnSsqr on the
    ''' curve list instead of the ODE solver. It starts at a distance of 20, clamps to the range
    ''' 0.01 to 100, never exits early and always returns True. The result lives in _bestX and
    ''' _bestSsqr.
    ''' </summary>
    Private Function NMS_iterate(ByRef myFitArg() As FitArgument, _
                                 ByVal myCrvArrList As ArrayList, _
                                 ByVal nIter As Integer) As Boolean
        Dim extdist As Double = LOCALSTEPMODDIVISOR
        Dim i As Integer
        Dim testsquare As Double
        Dim minssq As Double
        Dim maxssq As Double
        Dim tmpNODE As NMS_node
        NMS_start(myFitArg, myCrvArrList)

        ' Always makes nIter + 1 reflections.
        For i = 0 To nIter
            testsquare = NMS_reflect(myFitArg, myCrvArrList, extdist)
            minssq = Double.MinValue
            maxssq = Double.MaxValue
            For j As Integer = 0 To _NMS_corners.Count - 1
                tmpNODE = CType(_NMS_corners.Item(j), NMS_node)
                If tmpNODE.ssqr > minssq Then minssq = tmpNODE.ssqr
                If tmpNODE.ssqr < maxssq Then maxssq = tmpNODE.ssqr
            Next
            ' Same update as the ODE loop: minssq holds the highest corner score and maxssq the
            ' lowest, and the distance is divided by 1.3 when the trial is no better than the
            ' worst corner and multiplied by 1.3 when it is at least as good as the best.
            If testsquare >= minssq Then extdist = extdist * 0.7692307692307692
            If testsquare <= maxssq Then extdist = extdist * 1.3
            extdist = Max(0.01, extdist)
            extdist = Min(MAXSTEPMODIFYER, extdist)
        Next
        ' The last vectorIntoArgument call was given the last trial vector, not _bestX, so callers
        ' wanting the best fit must use _bestX.
        Return True
    End Function

    ''' <summary>
    ''' Curve-fit counterpart of odeNMS_reflect. The trial point is built the same way, but it is
    ''' scored by passing it through vectorIntoArgument into myFitArg and calling TargetFcnSsqr.
    ''' </summary>
    Private Function NMS_reflect(ByRef myFitArg() As FitArgument, _
                                 ByVal myCrvArrList As ArrayList, _
                                 ByRef extDist As Double) As Double
        Dim i As Integer
        Dim maxind As Integer
        Dim maxssqr As Double = Double.MinValue
        Dim minssqr As Double = Double.MaxValue
        Dim avgx() As Double
        Dim tmpNODE As NMS_node
        Dim teststep() As Double

        ReDim avgx(_bestX.Length - 1)

        ReDim teststep(_bestX.Length - 1)

        ' this subroutine is called once per step
        '  we have the nodes the first thing we do is 
        ' find the maximum (the worst sshiqr) node

        For i = 0 To _NMS_corners.Count - 1
            tmpNODE = CType(_NMS_corners(i), NMS_node)
            ' find the max (the worst sshiqr)
            If tmpNODE.ssqr > maxssqr Then
                maxind = i
                maxssqr = tmpNODE.ssqr
            End If
            ' find the min ssqr for grins
            If tmpNODE.ssqr < minssqr Then
                minssqr = tmpNODE.ssqr
            End If
            ' get the sum of all of the x vectors
            ' in terms of x(i) = x(0) + sum(1 to n) (x(i) -x(0))
            ' or x(i) = x(0) + avgx
            For j As Integer = 0 To tmpNODE.x.Length - 1
                avgx(j) = avgx(j) + tmpNODE.x(j)
            Next
        Next

        ' note that we have a vector for each node but there is really a x0 base vector
        ' the total avgx is really the sum for all i = 0 to n nodes
        ' so you have over counted by one node (you didnt dive by n+1 you should have)
        tmpNODE = CType(_NMS_corners.Item(maxind), NMS_node)
        For j As Integer = 0 To tmpNODE.x.Length - 1
            ' divide by n to get the avg n of the nodes includes the x0 
            avgx(j) = avgx(j) / _NMS_corners.Count
        Next

        ' now we have to find the value of the step
        ' to take
        Dim ssqr As Double
        ' make the test step
        ' the extdist =1 means the average point 
        ' the extdist =-1 means the mirror around the worst point
        For j As Integer = 0 To tmpNODE.x.Length - 1
            ' The trial is worst + (mean - worst) * extDist, where the mean includes the worst
            ' corner itself.
            teststep(j) = (avgx(j) - tmpNODE.x(j)) * extDist + tmpNODE.x(j)
        Next
        ' The trial vector goes through myFitArg before scoring, so myFitArg reflects this trial
        ' when the method returns.
        vectorIntoArgument(myFitArg, teststep)
        ssqr = TargetFcnSsqr(myFitArg, myCrvArrList)
        tmpNODE = New NMS_node(ssqr, teststep)

        ' A new overall best is recorded even though the corner bookkeeping below does not depend
        ' on it.
        If ssqr < _bestSsqr Then
            _bestSsqr = ssqr
            teststep.CopyTo(_bestX, 0)
        End If

        ' Unlike the ODE variant, the worst corner is replaced whether or not the trial scores
        ' better, so the simplex can move uphill. Only _bestX keeps the best point found.
        _NMS_corners.RemoveAt(maxind)
        _NMS_corners.Add(tmpNODE)


        Return ssqr
    End Function


    ''' <summary>
    ''' Builds an n+1-corner simplex for the curve fit. The first corner is _bestX, and each of the
    ''' others scales one parameter by 1 + DERFRACSTEP. Every corner is scored by loading it into
    ''' myFitArg and calling TargetFcnSsqr.
    ''' </summary>
    Private Function NMS_start(ByRef myFitArg() As FitArgument, ByVal myCrvArrList As ArrayList) As Boolean
        Dim i As Integer
        Dim tstx As Double()
        Dim ssqr As Double
        Dim tmpNODE As NMS_node

        ' is _NMS_corners initialized
        If _NMS_corners Is Nothing Then
            _NMS_corners = New ArrayList
        Else
            _NMS_corners.Clear()
        End If

        ' tstx is the scratch vector that gets refilled from _bestX for each corner.
        ReDim tstx(_bestX.Length - 1)

        vectorIntoArgument(myFitArg, _bestX)
        ssqr = TargetFcnSsqr(myFitArg, myCrvArrList)
        tmpNODE = New NMS_node(ssqr, _bestX)

        _NMS_corners.Add(tmpNODE)

        ' perturb methods contrs
        For i = 0 To _bestX.Length - 1
            ' make a test vector
            _bestX.CopyTo(tstx, 0)
            ' A parameter that is zero is not moved, so its corner repeats the base point.
            tstx(i) = tstx(i) + tstx(i) * DERFRACSTEP
            vectorIntoArgument(myFitArg, tstx)
            ssqr = TargetFcnSsqr(myFitArg, myCrvArrList)
            tmpNODE = New NMS_node(ssqr, tstx)

            _NMS_corners.Add(tmpNODE)

        Next
        ' On return, myFitArg holds the last perturbed vector rather than _bestX.
        Return True
        ' finished with init
    End Function


End Class
