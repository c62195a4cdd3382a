Imports System.Math
Imports rmathmc


Partial Public Class RMath

#Region " Member variables "

#End Region

    ''' <summary>
    ''' Fits the on, off and Bmax parameters first, then runs up to five rounds of a small state
    ''' machine: big DOE steps, then small DOE steps, then Levenberg-Marquardt, then back to small
    ''' steps. Trace: big steps in rounds 1 to 3 (the switch is forced once m &gt; 2), and small
    ''' steps in rounds 4 and 5. LM is reached only if round 4 changes SSQ by less than 0.2 percent.
    ''' </summary>
    Private Sub PreFitSelfCMPLeap()

        Dim NoChange As Boolean = False
        Dim GoalChi2 As Double

        'remember s0 to find out if Distance to SCMP is to be changed
        Dim oldssqr As Double
        Dim notactive As Boolean = False
        Dim lastDist As Double
        Dim lastMethod As LeapMethod = LeapMethod.DOEbigstep
        ' Starting at MaxValue means the zero-change stop rule below cannot fire in round 1.
        lastDist = Double.MaxValue
        'go to global minimum
        'Prepare proper distance of this model towards SCM
        GoalChi2 = Max(0.01, _estimatedFinalCHI2)

        'Fit ktot to get BestX
        odeDOEonlyOnOffBmax(5, 0.01)
        ' Divided by 5 after each LM round, giving 400, then 80, then 16, so each later LM call
        ' gets a smaller modification factor.
        Dim maxmodfactor As Double = 400
        For m As Integer = 1 To 5
            ' Re-solve at the current parameters so that oldssqr is the SSQ that this round's
            ' steps are measured against.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            odeRaiseProgressEvent("Preparatory fit step A", "prep-selfcmp" & m.ToString, True)
            oldssqr = _bestSsqr
            'Step away from self-complementarity if s0 hasn't improved
            Dim NewChange As Double
            NoChange = False
            Select Case lastMethod
                Case LeapMethod.DOEbigstep
                    'Make one big DOE toward SCM
                    odeMakeDOEstep(False, 2, 0.05, 100)
                    odeMakeDOEstep(True, 2, 0.005, 100)
                    ' Relative change in _bestSsqr over the two DOE steps; a negative value means
                    ' the fit improved. Example: 1000 to 985 gives -0.015, below 0.02 in
                    ' magnitude, so the next round uses small steps.
                    NewChange = (_bestSsqr - oldssqr) / oldssqr
                    If Math.Abs(NewChange) < 0.02 Or m > 2 Then lastMethod = LeapMethod.DOEsmallstep
                Case LeapMethod.DOEsmallstep
                    'Use DOE-NonbiiLeap smallstep
                    odeMakeDOEstep(False, 4, 0.005, 100)
                    NewChange = (_bestSsqr - oldssqr) / oldssqr
                    If Math.Abs(NewChange) < 0.002 Or m > 4 Then
                        lastMethod = LeapMethod.LM
                    Else
                        lastMethod = LeapMethod.DOEsmallstep
                    End If
                Case LeapMethod.LM
                    'Do LMDistLeap
                    solveLM(maxmodfactor, 10)
                    ' Each later LM round in this call gets a factor five times smaller.
                    maxmodfactor /= 5
                    NewChange = (_bestSsqr - oldssqr) / oldssqr
                    lastMethod = LeapMethod.DOEsmallstep
                Case Else
                    Throw New RMathException(RMathException.ExceptionType.InternalMathError)
            End Select
            ' Despite its name, NoChange is True when this round lowered _bestSsqr.
            If oldssqr > _bestSsqr Then NoChange = True
            If GetCHI2 < 2 * GoalChi2 + 0.1 Then notactive = True
            ' Stops when this round did not lower SSQ and the previous round's relative change was
            ' exactly zero.
            If NoChange = False And lastDist = 0 Then notactive = True
            lastDist = NewChange
            If notactive Or _doAbort Then Exit For
        Next m
    End Sub

    ''' <summary>
    ''' Runs the plain 1:1 prefit, then two DOE steps with shrinking step size (0.2, then 0.05) and
    ''' two derivative-following moves; it has no loop and no early exit.
    ''' </summary>
    Private Sub PreFitBVLeap()

        Dim NoChange As Boolean = False
        Dim GoalChi2 As Double

        'remember s0 to find out if Distance to SCMP is to be changed
        Dim notactive As Boolean = True
        Dim lastDist As Double
        Dim lastMethod As LeapMethod = LeapMethod.DOEbigstep
        lastDist = Double.MaxValue
        'go to global minimum
        'Prepare proper distance of this model towards SCM
        GoalChi2 = Max(0.01, _estimatedFinalCHI2)

        PreFitBVWithPlain1to1()

        ' The first step uses False and the larger size, the second True and a quarter of that
        ' size, so the parameters move coarsely first and then finely.
        odeMakeDOEstep(False, 2, 0.2, 10)
        odeMakeDOEstep(True, 2, 0.05, 10)
        odeUpdateDerivative(False)
        odeFollowDerivative(-0.1)
        odeUpdateDerivative(False)
        odeFollowDerivative(-0.1)

    End Sub


    ''' <summary>
    ''' Works like PreFitSelfCMPLeap but allows up to 15 rounds, skips the initial on/off/Bmax fit,
    ''' and adds two derivative-following moves to every small-step round. From round 5 on, a
    ''' small-step round always hands over to LM, and LM always hands back, so the two alternate
    ''' until a stop rule fires.
    ''' </summary>
    Private Sub PreFitOTLeap()

        Dim NoChange As Boolean = False
        Dim GoalChi2 As Double

        'remember s0 to find out if Distance to SCMP is to be changed
        Dim oldssqr As Double
        Dim notactive As Boolean = False
        Dim lastDist As Double
        Dim lastMethod As LeapMethod = LeapMethod.DOEbigstep
        lastDist = Double.MaxValue
        'go to global minimum
        'Prepare proper distance of this model towards SCM
        GoalChi2 = Max(0.01, _estimatedFinalCHI2)

        'Fit ktot to get BestX
        Dim maxmodfactor As Double = 400
        For m As Integer = 1 To 15
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            odeRaiseProgressEvent("Preparatory fit step A", "prep-OT" & m.ToString, True)
            oldssqr = _bestSsqr
            'Step away from self-complementarity if s0 hasn't improved
            Dim NewChange As Double
            NoChange = False
            Select Case lastMethod
                Case LeapMethod.DOEbigstep
                    'Make one big DOE toward SCM
                    odeMakeDOEstep(False, 2, 0.05, 100)
                    odeMakeDOEstep(True, 2, 0.005, 100)
                    NewChange = (_bestSsqr - oldssqr) / oldssqr
                    If Math.Abs(NewChange) < 0.02 Or m > 2 Then lastMethod = LeapMethod.DOEsmallstep
                Case LeapMethod.DOEsmallstep
                    'Use DOE-NonbiiLeap smallstep
                    odeMakeDOEstep(False, 4, 0.005, 100)
                    ' Two derivative moves after the DOE step pull the parameters further downhill
                    ' before the relative change is measured.
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                    NewChange = (_bestSsqr - oldssqr) / oldssqr
                    If Math.Abs(NewChange) < 0.002 Or m > 4 Then
                        lastMethod = LeapMethod.LM
                    Else
                        lastMethod = LeapMethod.DOEsmallstep
                    End If
                Case LeapMethod.LM
                    'Do LMDistLeap
                    solveLM(maxmodfactor, 10)
                    maxmodfactor /= 5
                    NewChange = (_bestSsqr - oldssqr) / oldssqr
                    lastMethod = LeapMethod.DOEsmallstep
                Case Else
                    Throw New RMathException(RMathException.ExceptionType.InternalMathError)
            End Select
            If oldssqr > _bestSsqr Then NoChange = True
            ' The stop rules match PreFitSelfCMPLeap: either GetCHI2 falls within twice the goal
            ' plus 0.1, or a round did not lower SSQ right after a round with exactly zero
            ' relative change.
            If GetCHI2 < 2 * GoalChi2 + 0.1 Then notactive = True
            If NoChange = False And lastDist = 0 Then notactive = True
            lastDist = NewChange
            If notactive Or _doAbort Then Exit For
        Next m


    End Sub

    ''' <summary>
    ''' Same round structure and stop rules as PreFitOTLeap, except that the big-step rounds use DOE
    ''' step sizes ten times smaller (0.005 and 0.0005).
    ''' </summary>
    Private Sub PreFitOOMBLeap()

        Dim NoChange As Boolean = False
        Dim GoalChi2 As Double

        'remember s0 to find out if Distance to SCMP is to be changed
        Dim oldssqr As Double
        Dim notactive As Boolean = False
        Dim lastDist As Double
        Dim lastMethod As LeapMethod = LeapMethod.DOEbigstep
        lastDist = Double.MaxValue
        'go to global minimum
        'Prepare proper distance of this model towards SCM
        GoalChi2 = Max(0.01, _estimatedFinalCHI2)

        'Fit ktot to get BestX
        Dim maxmodfactor As Double = 400
        For m As Integer = 1 To 15
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            odeRaiseProgressEvent("Preparatory fit step A", "prep-OOMB" & m.ToString, True)
            oldssqr = _bestSsqr
            'Step away from self-complementarity if s0 hasn't improved
            Dim NewChange As Double
            NoChange = False
            Select Case lastMethod
                Case LeapMethod.DOEbigstep
                    'Make one big DOE toward SCM
                    odeMakeDOEstep(False, 2, 0.005, 100)
                    odeMakeDOEstep(True, 2, 0.0005, 100)
                    NewChange = (_bestSsqr - oldssqr) / oldssqr
                    If Math.Abs(NewChange) < 0.02 Or m > 2 Then lastMethod = LeapMethod.DOEsmallstep
                Case LeapMethod.DOEsmallstep
                    'Use DOE-NonbiiLeap smallstep
                    odeMakeDOEstep(False, 4, 0.005, 100)
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                    NewChange = (_bestSsqr - oldssqr) / oldssqr
                    If Math.Abs(NewChange) < 0.002 Or m > 4 Then
                        lastMethod = LeapMethod.LM
                    Else
                        lastMethod = LeapMethod.DOEsmallstep
                    End If
                Case LeapMethod.LM
                    'Do LMDistLeap
                    solveLM(maxmodfactor, 10)
                    maxmodfactor /= 5
                    NewChange = (_bestSsqr - oldssqr) / oldssqr
                    lastMethod = LeapMethod.DOEsmallstep
                Case Else
                    Throw New RMathException(RMathException.ExceptionType.InternalMathError)
            End Select
            If oldssqr > _bestSsqr Then NoChange = True
            If GetCHI2 < 2 * GoalChi2 + 0.1 Then notactive = True
            If NoChange = False And lastDist = 0 Then notactive = True
            lastDist = NewChange
            If notactive Or _doAbort Then Exit For
        Next m


    End Sub


    ''' <summary>
    ''' Returns the sum over curves of a trimmed RMS of residuals from block means of five points,
    ''' not a squared CHI2 value.
    ''' </summary>
    Private Function odeEstimateCHI2() As Double
        'estimates the noise level of the fit curves from the deviations of the data
        'points from their local block averages.

        Dim startpt As Integer              'the first index in the remaining errors.
        Dim finpt As Integer                'the last index to be accepted in SSQR .
        Dim totsqr As Double
        Dim avgincr As Integer = 5
        Dim thiscrv As CurveXYC
        totsqr = 0
        For pkk = 0 To _fitCrvs.Count - 1
            thiscrv = _fitCrvs(pkk)
            ' Curves with ten or fewer x values add only a tiny constant, so they barely affect
            ' the total.
            If thiscrv.x.Length > 10 Then
                Dim corrvals(thiscrv.y.Length - 1) As Double
                ' Blocks start every five points while a full block fits. Example: 23 points give
                ' blocks at 0, 5, 10 and 15. Points 20 to 22 keep a residual of 0, and these zeros
                ' still take part in the sort below.
                For ix As Integer = 0 To thiscrv.y.Length - avgincr Step avgincr
                    Dim avg As Double = 0
                    For jx As Integer = 0 To avgincr - 1
                        avg += thiscrv.y(ix + jx)
                    Next
                    avg /= avgincr
                    For jx As Integer = 0 To avgincr - 1
                        corrvals(ix + jx) = thiscrv.y(ix + jx) - avg
                    Next
                Next
                'sort the corrvals to determine the cutoff points.
                Array.Sort(corrvals)
                ' Example with 23 points: startpt = Round(4.6) = 5 and finpt = 18. Indices 5 to 18
                ' are kept, which drops the five lowest and the four highest sorted residuals.
                startpt = CInt(Round(0.2 * thiscrv.y.Length))
                finpt = thiscrv.y.Length - startpt
                Dim sqrsum As Double = 0
                For n As Integer = startpt To finpt
                    sqrsum += corrvals(n) * corrvals(n)
                Next n
                ' The divisor subtracts the number of fitted curves from the kept span. With 23
                ' points and one curve it is 18 - 5 - 1 = 12.
                totsqr += Math.Sqrt(sqrsum / (finpt - startpt - _numberOfDependentVariables))
            Else
                totsqr += 0.000000001
            End If
        Next
        Return (totsqr)
    End Function

    ''' <summary>
    ''' Every exit path leaves _bestX and _bestSsqr either strictly better than on entry or restored
    ''' exactly to the entry values. The return value says which.
    ''' </summary>
    Private Function odeFitWithFixkt(ByVal pVal As Double, ByVal pix As Integer, ByVal returnQuickly As Boolean) As Boolean
        'fits the remaining parametrs to the best value if the parameters[pix] is set to
        'pVal and returns whether the SSQ was improved. Assumptions: bestX and
        'bestssq reflect a good fitting solution, stepscale is set to appropriately to
        'reflect the "vulnerability" of the experimental setup to changes in the data

        Dim rememberparam() As Double
        Dim remembery As Double
        Dim lastdistance As Double = 0
        Dim i As Integer
        Dim lx() As Double
        ReDim lx(_bestX.Length - 1)
        ReDim rememberparam(_bestX.Length - 1)
        ' The entry state is saved so that the final failure branch can restore it.
        remembery = _bestSsqr
        _bestX.CopyTo(rememberparam, 0)
        _bestX(pix) = pVal
        _bestSsqr = _odeS.odeSolveOnce(_bestX)
        ' When returning quickly, the entry SSQ is passed to odeDOEnonBIktstep as its distance
        ' argument; otherwise 0 is passed.
        If returnQuickly Then lastdistance = remembery
        If _bestSsqr < remembery Then
            'do nothing fit already improved'
        Else
            'optimize the biis
            odeDOEonlyOnOffBmax(2, 0.01)
            ' odeBIoptimize writes its optimized parameters into lx, and they are then copied back
            ' into _bestX.
            _bestSsqr = _odeS.odeBIoptimize(_bestX, lx)
            lx.CopyTo(_bestX, 0)
        End If
        If _bestSsqr < remembery Then
            'do nothing fit already improved'
        Else
            'minimize the remaining ssq-differnce by varying the kt
            For i = 2 To 0 Step -1
                odeUpdateDerivative(False)
                odeFollowDerivative(-0.1)

                ' Example with an entry SSQ of 1000: the extra steps run only while SSQ is in
                ' [1000, 1020), and the loop gives up once SSQ reaches 1040 or more.
                If _bestSsqr >= remembery And _bestSsqr < remembery * 1.01 + 10 Then
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                    odeDOEnonBIktstep(False, 2, 0.01 / (1 + i * i), False, lastdistance)
                ElseIf _bestSsqr >= remembery * 1.02 + 20 Then
                    Exit For
                End If
                If _bestSsqr < remembery Then Exit For
            Next i
        End If
        ' A final quasi-Newton pass runs only when SSQ is close to the entry value, in [1000,
        ' 1006) for an entry of 1000, and only in the slow mode.
        If _bestSsqr >= remembery And _bestSsqr < remembery * 1.005 + 1 Then
            If Not returnQuickly Then solveQNxBI(1)
        End If
        ' Only a strict improvement counts; an equal SSQ is treated as failure and rolled back.
        If _bestSsqr < remembery Then
            Return (True)
        Else
            _bestSsqr = remembery
            rememberparam.CopyTo(_bestX, 0)
            Return (False)
        End If
    End Function


    ''' <summary>
    ''' Walks the kt parameter in one direction with an adaptive multiplicative step. At each kt
    ''' value the other parameters are refitted through odeFitWithFixkt, and the walk stops at the
    ''' first step that does not improve SSQ.
    ''' </summary>
    Private Sub odeFitDLdoeEXkt(ByVal myFactor As Double, ByVal returnQuickly As Boolean)
        'fits the model to the data by subsequentely setting the full model to a minimum
        'value for kt and then iteratively
        'scanning through values for kt to minimize SSQ asuming s0 to be scaled appropriately
        'to reflect the "severeity of change" if the respective parameter is changed.

        Dim reftime As DateTime = Now
        odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec) '_errvec is used and possibly set as temporary scaling information, but is not used for its intended propose here.
        'select the appropriate FitArgument.
        Dim ktix() As Integer
        For i As Integer = 0 To _myFitArg.Length - 1
            If _myFitArg(i).name.Equals(FITARG_KIN_ONEONE_MTL_kt) Then
                ReDim ktix(_myFitArg(i).VariableIndices.Length - 1)
                _myFitArg(i).VariableIndices.CopyTo(ktix, 0)
                Exit For
            End If
        Next i
        Dim ilocaltest(_bestX.Length - 1) As Double
        'exit if kt is not found or has more than one index
        If ktix Is Nothing OrElse ktix.Length > 1 Then
            Exit Sub
        End If
        Dim ktindex As Integer = ktix(0)

        ' Factors below one are inverted, so the caller's 0.99 becomes about 1.0101. The direction
        ' is chosen below, not by the factor.
        If myFactor < 1 Then myFactor = 1 / myFactor
        Dim remembery As Double
        'set kt slightly lower and check if fitting improves
        _bestX.CopyTo(ilocaltest, 0)
        ' A probe 0.1 percent below the current kt decides the direction. If it lowers SSQ, kt is
        ' divided by the factor on each step; otherwise it is multiplied.
        ilocaltest(ktindex) = 0.999 * ilocaltest(ktindex)
        Dim oldssq1 As Double = _odeS.odeSolveOnce(ilocaltest)
        Dim KTIsIncreasing As Boolean
        If oldssq1 < _bestSsqr Then
            KTIsIncreasing = True
        Else
            KTIsIncreasing = False
        End If
        'repeatedly scan for rx
        'at this point bestX contains a good fit, where the other parameters have been
        'adjusted accordingly.

        Dim myhits As Integer
        If returnQuickly Then
            myhits = 10
        Else
            myhits = 15
        End If
        ' At most 10 steps in quick mode and 15 otherwise.
        For hits As Integer = 1 To myhits
            odeRaiseProgressEvent("Working with iteration", "doeXkt" & hits.ToString, True)
            Dim x As Double
            Dim JoinKTIsIncreasing As Boolean = KTIsIncreasing
            remembery = _bestSsqr

            If JoinKTIsIncreasing Then
                x = _bestX(ktindex) / myFactor
            Else
                x = _bestX(ktindex) * myFactor
            End If
            If returnQuickly Then
                ' In quick mode the proposed kt, scaled by _scaleX, is clamped to the range 3e6 to
                ' 3e11, and then unscaled again.
                x = Max(3000000.0, x * _scaleX(ktindex)) / _scaleX(ktindex)
                x = Min(300000000000.0, x * _scaleX(ktindex)) / _scaleX(ktindex)
            End If
            Dim imp As Boolean

            imp = odeFitWithFixkt(x, ktindex, returnQuickly)
            If Not imp Then Exit For

            ' Percent improvement of this step. It is always positive here, because
            ' odeFitWithFixkt only returns True on a strict improvement.
            Dim RelSpoilDifference As Double = 100 * (remembery - _bestSsqr) / remembery
            Dim MyFallbackFactor As Double = 1 / myFactor 'remember previous factor in case step has spoiled ssq
            Dim laststepf As Double

            ' Effective adaptation: the factor grows by 1.1 below 2 percent improvement, shrinks
            ' by 0.9 above 25 percent, and stays the same in between. Example: 1.0101 after a 1
            ' percent gain becomes 1.1111.
            If RelSpoilDifference < 2 Then
                laststepf = 4 - RelSpoilDifference
                laststepf = SMALLGROWSTEP
            ElseIf RelSpoilDifference > 25 Then
                laststepf = 0.1 + 22.5 / RelSpoilDifference
                laststepf = (0.9)
            Else
                laststepf = (1)
            End If
            myFactor = myFactor * laststepf

            ' The factor is kept in [0.1, 10]. A factor that drops below 1 makes the next step
            ' move kt in the opposite direction to the chosen one.
            myFactor = Min(10, myFactor)
            myFactor = Max(0.1, myFactor)

        Next

    End Sub

    'step _bestX along the recent direction of change with growing step sizes
    '   and keep each step that improves the fit
    Private Sub odeSlowFox(ByVal last1bx() As Double, ByVal last2bx() As Double)
        Dim s, xc As Integer
        ' Multipliers of the direction vector, tried in increasing order. The scan stops at the
        ' first one that does not improve SSQ, so larger jumps are tried only after smaller ones
        ' have succeeded.
        Dim s0() As Double = {0.003, 0.01, 0.1, 0.3, 0.9, 1, 1.3, 2, 3, 4, 5, 7, 10, 15}

        Dim tempx() As Double
        Dim tempbx() As Double
        Dim tempvec() As Double
        Dim loctempssq As Double
        ReDim tempx(_bestX.Length - 1)
        ReDim tempbx(_bestX.Length - 1)
        ReDim tempvec(_bestX.Length - 1)
        For xc = 0 To tempvec.Length - 1
            tempvec(xc) = 0
        Next
        For xc = 0 To _nonBIIx.Length - 1
            ' The direction is 80 percent of the latest change plus 20 percent of the change over
            ' two iterations, and only for parameters that are not baseline interactions. The
            ' other entries stay zero and are left to odeBIoptimize.
            tempvec(_nonBIIx(xc)) = 0.8 * (_bestX(_nonBIIx(xc)) - last1bx(_nonBIIx(xc))) + 0.2 * (_bestX(_nonBIIx(xc)) - last2bx(_nonBIIx(xc)))
        Next
        For s = 0 To s0.Length - 1
            For xc = 0 To _bestX.Length - 1
                tempx(xc) = _bestX(xc) + tempvec(xc) * s0(s)
            Next
            ' odeBIoptimize writes its result into tempbx, and only an improving result is copied
            ' into _bestX.
            loctempssq = _odeS.odeBIoptimize(tempx, tempbx)
            If loctempssq < _bestSsqr Then
                tempbx.CopyTo(_bestX, 0)
                _bestSsqr = loctempssq
            Else
                Exit For
            End If
        Next

    End Sub


#Region " fitAsyncDL "

    ''' <summary>
    ''' Runs the preparatory fits as phase one, then up to 5000 phase-two iterations of
    ''' extrapolation, DOE, derivative, LM, quasi-Newton and Nelder-Mead steps. It then switches the
    ''' solver to high density once, re-solves, stores the display curves, estimates errors and
    ''' raises Finished. Every step works on the shared _bestX and _bestSsqr.
    ''' </summary>
    Private Function FitAsyncDLKinetics() As Boolean

        Dim reftime As DateTime
        Dim success As Boolean
        Dim finished As Boolean = False
        Dim myNelderLocalSolver As Double = -1
        Dim MLDoneFitOnce As Boolean = True
        Dim maxmodfactor As Double = 400
        Dim olderssq As Double
        Dim bigqnindex As Integer
        Dim qnhitindex As Integer
        Dim MCount As Integer = 0
        Dim doeXkt As Boolean = False
        Dim lastbx() As Double
        ReDim lastbx(_bestX.Length - 1)
        Dim lastlastbx(_bestX.Length - 1) As Double
        Dim leaststepbx(_bestX.Length - 1) As Double
        Dim phaseonemsg As String
        Dim optimizedX(_bestX.Length - 1) As Double
        Dim remembery As Double

        ' Only the KineticsOneOneDL fit function is accepted here.
        If _fitFunction <> targetfcn.KineticsOneOneDL Then
            Throw New RMathException(RMathException.ExceptionType.InternalMathError, "Invalid fitfunction")
        End If
        _isInProgress = True
        _currentIteration = 0
        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), _bestSsqr, _bestX, _scaleX, 0))
        remembery = _bestSsqr

        'global preparatory optimizations
        reftime = Now
        olderssq = _odeS.odeSolveOnce(_bestX)
        odeRaiseProgressEvent("Fit engine started: Phase one", "init", False, True)

        remembery = _bestSsqr
        odeDOEonlyOnOffBmax(3, 0.02)
        odeDOEnonBIstep(False, 2, 0.02, 10)
        odeRaiseProgressEvent("Preparatory fit step A", "prep-DOnBI", True, True)

        'First Fit with fixed k1 = k-1
        remembery = _bestSsqr
        ' The preparatory fits run in a fixed order: plain 1:1 model, then varying kt, then the
        ' leap routine. Each one starts from the parameters the previous one left in _bestX.
        PreFitDLWithPlain1to1()
        odeRaiseProgressEvent("Preparatory fit step B", "prep-plOO", True, True)

        'First Fit with fixed k-1
        remembery = _bestSsqr
        PreFitDLVary_kt()
        odeRaiseProgressEvent("Preparatory fit step C", "prep-vkt", True)

        remembery = _bestSsqr
        PreFitDLLeap()
        odeRaiseProgressEvent("Preparatory fit step D--", "prep-dleapEnd", True)
        remembery = _bestSsqr

        '---------------------------------------------
        If Not _doAbort Then
            phaseonemsg = "Fit engine: Closing phase one"
            odeRaiseProgressEvent("Closing phase one..", "prep-wrap", True, True)
            ' Both history vectors are filled around the closing step, so that phase two starts
            ' with a valid pair for odeSlowFox.
            _bestX.CopyTo(lastlastbx, 0)
            ' When the number of baseline-interaction parameters equals the number of curves, the
            ' non-BI DOE step is used; otherwise the general DOE step is used.
            If _bestX.Length - _nonBIIx.Length = _fitCrvs.Count Then
                odeDOEnonBIstep(False, 2, 0.003, False, 0)
            Else
                odeMakeDOEstep(False, 3, 0.003, 100)
            End If
            _bestX.CopyTo(lastbx, 0)
        End If

        '---------------------------------------------
        'Phase two: iterate descent and local search steps until the fit has converged
        odeRaiseProgressEvent("Preparing phase two..", "p2_hd", False, True)
        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, 0))
        ' An abort skips phase two, but the high-density re-solve and the wrap-up below still run.
        If _doAbort Then GoTo fitaborted
        For i As Integer = 1 To 5000
            _currentIteration = i
            remembery = _bestSsqr
            olderssq = _bestSsqr
            reftime = Now
            ' Extrapolation starts at iteration 3, once lastbx and lastlastbx hold two earlier
            ' phase-two positions.
            If i > 2 Then odeSlowFox(lastbx, lastlastbx)
            remembery = _bestSsqr

            ' The history is shifted after the extrapolation, so the next iteration sees the
            ' change made during this one.
            lastbx.CopyTo(lastlastbx, 0)
            _bestX.CopyTo(lastbx, 0)
            For j As Integer = 0 To _bestX.Length - 1
                ' Example: -1e-16 becomes -1e-14, and 0 becomes +1e-14.
                If Math.Abs(_bestX(j)) < ISZERO Then
                    If _bestX(j) = 0 Then
                        _bestX(j) = ISZERO
                    Else
                        _bestX(j) = Math.Sign(_bestX(j)) * ISZERO
                    End If
                End If
            Next j

            ' bigqnindex starts at 0, so this runs in iteration 1. With _allowNegBI it then runs
            ' every iteration; otherwise it runs every fifth iteration (1, 6, 11, ...).
            If i >= bigqnindex Then
                'allow all parameters to be varied as much as it benefits the descent
                If _allowNegBI Then
                    _bestSsqr = _odeS.odeBIoptimize(_bestX, optimizedX)
                    optimizedX.CopyTo(_bestX, 0)
                    bigqnindex = i
                Else
                    odeMakeDOEstep(True, 1, 0.1, 100)
                    bigqnindex += 5
                End If
            End If

            'include fitting of this standard kinetic model with a fixed kt during fitting.
            If _fitFunction = targetfcn.KineticsOneOneDL And doeXkt Then
                odeFitDLdoeEXkt(0.99, False)
                doeXkt = False
            ElseIf i >= qnhitindex Then
                If _fitFunction = targetfcn.KineticsOneOneDL Then
                    odeDOEnonBIstep(False, 2, 0.001, False, 0)
                Else
                    odeMakeDOEstep(True, 3, 0.001, 100)
                End If
                qnhitindex += 1 + CInt(i / 4)
                doeXkt = True
            End If
            remembery = _bestSsqr

            ' Seven derivative moves per iteration during the first 29 iterations, then one.
            If i < 30 Then
                For k As Integer = 0 To 6
                    'minimize the remaining ssq-differnce by varying the kt
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                Next k
            Else
                odeUpdateDerivative(False)
                odeFollowDerivative(-0.1)
            End If
            remembery = _bestSsqr

            Dim dblRemember As Double = _bestSsqr
            ' Example: olderssq 500 and _df 100 give a threshold of 4.949, so LM runs when GetCHI2
            ' is 4.96. From iteration 11 LM runs regardless. Each LM call divides maxmodfactor by
            ' 5.
            If (olderssq / _df * 0.99 - 0.001 < GetCHI2 Or i > 10) Then
                solveLMxBI(maxmodfactor, 40, False)
                maxmodfactor /= 5
                remembery = _bestSsqr
            End If
            ' The heavier quasi-Newton and on/off/Bmax refinement runs only while the fit is still
            ' stalled and LM lowered SSQ by less than 0.05.
            If olderssq / _df * 0.99 - 0.001 < GetCHI2 AndAlso dblRemember - 0.05 < _bestSsqr Then
                odeUpdateDerivative(False)
                odeFollowDerivative(-0.1)
                remembery = _bestSsqr
                solveQNxBI(3)
                remembery = _bestSsqr
                odeDOEonlyOnOffBmax(5, 0.001)
                _bestSsqr = _odeS.odeBIoptimize(_bestX, optimizedX)
                optimizedX.CopyTo(_bestX, 0)
                odeDOEonlyOnOffBmax(5, 0.001)
                _bestSsqr = _odeS.odeBIoptimize(_bestX, optimizedX)
                optimizedX.CopyTo(_bestX, 0)
                remembery = _bestSsqr
            End If
            Dim thisconverger As Double = -1
            ' A stricter 0.1 percent stall test triggers Nelder-Mead. It uses min(250, 30*(2+n))
            ' evaluations, for example 240 when n = 6. Its step argument is three times the
            ' previous positive return value, or LOCALSTEPMODDIVISOR when there is none.
            If olderssq / _df * 0.999 - 0.0001 < GetCHI2 Then
                thisconverger = _bestSsqr
                MCount += 1
                If myNelderLocalSolver > 0 Then
                    myNelderLocalSolver = odeNMS_iterate( _
                      Min(250, 30 * (2 + _bestX.Length)), 3 * myNelderLocalSolver, False)
                Else
                    myNelderLocalSolver = odeNMS_iterate( _
                        Min(250, 30 * (2 + _bestX.Length)), LOCALSTEPMODDIVISOR, False)
                End If
                ' thisconverger is -1 when Nelder-Mead did not run. For its first two runs it is
                ' the SSQ before the run; from the third run on it is the SSQ gain of the run.
                ' This value is what odeContinueFit receives.
                If MCount > 2 Then thisconverger = thisconverger - _bestSsqr
                remembery = _bestSsqr
            End If


            _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, i))

            Dim differencei As Double = olderssq - _bestSsqr
            Dim thistime As System.TimeSpan = Now.Subtract(reftime)
            Dim diffrate As Double = differencei / thistime.TotalSeconds
            odeRaiseProgressEvent("Finishing iteration", "p2_fiit", True)
            ' The first stop signal switches the solver to high density and continues iterating.
            ' Only a stop signal after that switch ends the loop.
            If Not odeContinueFit(thisconverger) Then
                If MLDoneFitOnce Then
                    _odeS.LowToHighDensity()
                    _bestSsqr = _odeS.odeSolveOnce(_bestX)
                    MLDoneFitOnce = False
                Else
                    finished = True
                End If
            End If
            ' The switch also happens early when GetCHI2 is within 0.01 of the start-of-iteration
            ' SSQ per degree of freedom. MLDoneFitOnce makes sure it happens only once.
            If MLDoneFitOnce And olderssq / _df - GetCHI2 < 0.01 Then
                _odeS.LowToHighDensity()
                _bestSsqr = _odeS.odeSolveOnce(_bestX)
                MLDoneFitOnce = False

            End If

            ' Only the 30 most recent progress records are kept.
            If _fitProgress.Count > 30 Then _fitProgress.RemoveRange(0, _fitProgress.Count - 30)
            olderssq = _bestSsqr
            If finished Or _doAbort Then Exit For
        Next i

fitaborted:

        ' The final curves and error estimates always come from the high-density solver, even
        ' after an abort or after all 5000 iterations.
        If MLDoneFitOnce Then
            _odeS.LowToHighDensity()
        End If

        _bestSsqr = _odeS.odeSolveOnce(_bestX)

        SyncLock _lockObject
            ' The display curves are replaced while holding _lockObject, so other code locking the
            ' same object does not see the assignment half done.
            _displayCrvs = odeTargetFcnCrv(_fitCrvs)
        End SyncLock

        odeRaiseProgressEvent("Wrapping up fitting procedure...", "p2_final", False, True)
        odeErrorEstimate()
        ' Runs after odeErrorEstimate, so the fit arguments receive the freshly computed _errVec
        ' together with _bestX.
        odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)
        _isInProgress = False
        AddUnitToFitarguments()

        ' The newest progress record, whose time is measured from _fitStart, supplies the duration
        ' shown in the message.
        Dim Reslt As FitPerformance = _fitProgress(_fitProgress.Count - 1)
        ' Running out of the 5000 iterations counts as not converged, the same as an abort.
        If finished And Not _doAbort Then
            _hasConverged = True
            RaiseEvent Finished(_hasConverged, "Fitting procedure did converge | TimeForFit: " & Reslt.time.TotalSeconds.ToString("0.000") & " s ")
        Else
            _hasConverged = False
            RaiseEvent Finished(_hasConverged, "Fitting procedure did not converge| TimeForFit: " & Reslt.time.TotalSeconds.ToString("0.000") & " s ")
        End If
        'write all results into a list
        For Each FPX As FitPerformance In _fitProgress
            Reslt = FPX
        Next

        success = _hasConverged
        Return (success)
    End Function

#End Region 'fitAsyncDL


End Class
