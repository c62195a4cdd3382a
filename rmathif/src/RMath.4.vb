Imports System.Math
Imports rmathmc.matrixMath

Partial Public Class RMath

    ''' <summary>
    ''' When True, the BI update in the loops is an odeBIoptimize call; otherwise it is a single
    ''' odeMakeDOEstep call.
    ''' </summary>
    Private _allowNegBI As Boolean
    ''' <summary>
    ''' Smallest magnitude a parameter may keep before each iteration; smaller values are pushed out
    ''' to plus or minus this value with their sign kept, and exact zeros become positive.
    ''' </summary>
    ' ISZERO (1.0E-14) is declared once, in RMath.2.vb.
    ''' <summary>
    ''' Passed to every odeMakeDOEstep call; PreFitDLLeap also multiplies relative changes by it, so
    ''' its stop test of below 2 means a change under 2 percent.
    ''' </summary>
    ' MAXSTEPMODIFYER (100.0) is declared once, in RMath.3.vb.

    Public Event Finished As FinishedEventHandler

    'ASYNC 
#Region "Fitting ( worker functions) "

#Region "FitAsync Algorithms"
    ''' <summary>
    ''' Drives the whole fit: three warm-up derivative steps and one DOE step, then up to 5000
    ''' iterations whose mix of steps depends on the iteration number, then error estimation and the
    ''' Finished event. Iterations 1 to 19 take four derivative-following steps and a DOE step of
    ''' size 0.001 + 0.1/count (0.101 at 1, 0.011 at 10). From 20 on, a DOE step runs only on even
    ''' iterations, followed by solveQN through iteration 25 and solveLM after that.
    ''' </summary>
    Private Function FitAsyncClassicKinetics() As Boolean
        Dim retval As Boolean = False
        Dim i, count As Integer
        Dim bestX_current(), bestX_foxBest(), bestX_foxPrevious() As Double
        Dim stepScaleFactor As Double = -1.0
        Dim justStarted As Boolean = True
        Dim stepp As Double = 3
        Dim pastSplit As Boolean = True
        _currentIteration = 0
        Dim currIterStart As System.DateTime
        Dim oldSsqr, stepCHI2 As Double
        ReDim bestX_current(_bestX.Length - 1)
        ReDim bestX_foxBest(_bestX.Length - 1)
        ReDim bestX_foxPrevious(_bestX.Length - 1)
        _isInProgress = True
        ' First snapshot records the starting CHI2 before any step, tagged as iteration 0.
        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, 0))
        stepCHI2 = _odeS.odeSolveOnce(_bestX)
        odeRaiseProgressEvent("Fit engine started", "pre1", False, True)
        ' Three derivative steps come before the first DOE step, so that step starts from an
        ' already improved point.
        For count = 1 To 3
            odeUpdateDerivative(False)
            odeFollowDerivative(-0.1)
        Next
        odeRaiseProgressEvent("Preparing for iterations..", "pre2", False, True)
        ' bestX_foxPrevious and bestX_foxBest hold the vectors of two successive iterations; they
        ' shift forward at the start of every iteration and are handed to odeSlowFox from the
        ' third iteration on.
        _bestX.CopyTo(bestX_foxPrevious, 0)

        odeMakeDOEstep(False, 3, 0.25, MAXSTEPMODIFYER)
        odeRaiseProgressEvent("Preparing for iterations....", "pre3", False, True)

        _bestX.CopyTo(bestX_foxBest, 0)
        Dim lastMSWDOE As Integer = 3
        Dim lastDOEWMSW As Integer = 3
        Dim lastDOEWSTEPP As Integer = 15
        ' Iteration where the per-iteration derivative steps stop and the solveQN/solveLM phase
        ' begins; IT_NOMOLINREG, five iterations later, is where solveLM replaces solveQN.
        Dim IT_BACKTOPURE As Integer = 20
        Dim IT_NOMOLINREG As Integer = IT_BACKTOPURE + 5

        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, 0))

        For count = 1 To 5000
            _currentIteration = count
            stepCHI2 = _bestSsqr
            oldSsqr = _bestSsqr
            ' Before the third iteration the two saved vectors do not yet hold two distinct
            ' iterations, so odeSlowFox is skipped.
            If count > 2 Then
                odeSlowFox(bestX_foxBest, bestX_foxPrevious)
                oldSsqr = _bestSsqr
            End If
            bestX_foxBest.CopyTo(bestX_foxPrevious, 0)
            _bestX.CopyTo(bestX_foxBest, 0)
            currIterStart = Now

            'REMOVE zeros
            For i = 0 To _bestX.Length - 1 ' REMOVE zeros
                ' Keeps every parameter at least ISZERO in magnitude: -3E-16 becomes -1E-14 and 0
                ' becomes 1E-14.
                If Abs(_bestX(i)) < ISZERO Then
                    If _bestX(i) = 0.0 Then
                        _bestX(i) = ISZERO
                    Else
                        _bestX(i) = Sign(_bestX(i)) * ISZERO
                    End If
                End If
            Next
            ' From iteration 3, the BI update runs every second iteration when negative BI is
            ' allowed and every fifth otherwise.
            If count >= lastMSWDOE Then
                If _allowNegBI Then
                    Dim newSsqr As Double
                    ' The odeBIoptimize candidate is scored again with odeSolveOnce and kept only
                    ' if it lowers _bestSsqr, so this step never worsens the fit.
                    newSsqr = _odeS.odeBIoptimize(_bestX, bestX_current)
                    newSsqr = _odeS.odeSolveOnce(bestX_current)
                    If newSsqr < _bestSsqr Then
                        bestX_current.CopyTo(_bestX, 0)
                        _bestSsqr = newSsqr
                    End If
                    lastMSWDOE += 2
                Else
                    odeMakeDOEstep(True, 1, 0.1, MAXSTEPMODIFYER)
                    lastMSWDOE += 5
                End If
                oldSsqr = _bestSsqr
            End If
            If count < IT_BACKTOPURE Then
                For i = 1 To 4
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                Next
                oldSsqr = _bestSsqr
            End If
            If count < IT_BACKTOPURE Then
                odeMakeDOEstep(False, 3, 0.001 + 0.1 / count, MAXSTEPMODIFYER)
            Else
                ' True exactly for even counts, where count/2 is a whole number; odd counts leave
                ' a difference of 0.5.
                If Abs(count / 2.0 - Round(count / 2.0)) < 0.1 Then
                    odeMakeDOEstep(False, 3, 0.001, MAXSTEPMODIFYER)
                End If
            End If
            oldSsqr = _bestSsqr

            If count >= IT_BACKTOPURE Then
                If count > IT_NOMOLINREG Then
                    ' stepp stays at 3 for the whole loop, with 10 passed as the second argument.
                    Call solveLM(stepp, 10)
                Else
                    Call solveQN()
                End If
                oldSsqr = _bestSsqr
            End If

            _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, count))

            ' The last progress argument is True on the first iteration, since pastSplit starts
            ' True, and on iteration 5000.
            If retval Or count = 5000 Then
                pastSplit = True
            End If
            odeRaiseProgressEvent("Iterating ", "OOend", False, pastSplit)
            pastSplit = False
            ' Because lastDOEWMSW moves up to count, the convergence test runs every iteration
            ' from the fourth on, except that the first stop signal pushes the next test two
            ' iterations further out.
            If count > lastDOEWMSW Then
                lastDOEWMSW = count
                If Not odeContinueFit() Then
                    ' The first time odeContinueFit says stop, the solver switches with
                    ' LowToHighDensity and the loop carries on; only a second stop signal counts
                    ' as convergence.
                    If justStarted Then
                        _odeS.LowToHighDensity()
                        justStarted = False
                        lastDOEWMSW += 2
                        lastDOEWSTEPP = count
                    Else
                        retval = True
                    End If
                End If
                ' Keeps only the 30 newest snapshots, so the list stays bounded over thousands of
                ' iterations.
                If _fitProgress.Count > 30 Then _fitProgress.RemoveRange(0, _fitProgress.Count - 30)
            End If
            If retval Or _doAbort Then Exit For
        Next
        ' If the loop ended before any density switch, through abort or the 5000 limit, the switch
        ' happens here, so the final solve uses the same setting as a converged fit.
        If justStarted Then _odeS.LowToHighDensity()
        _bestSsqr = _odeS.odeSolveOnce(_bestX)
        ' Both curve lists are rebuilt inside one lock, so code that locks the same object never
        ' sees one list updated and the other not.
        SyncLock _lockObject
            _outCrvs = odeTargetFcnCrv(_fitCrvs)
            _displayCrvs = odeTargetFcnCrv(_fitCrvs)
        End SyncLock
        odeRaiseProgressEvent("Wrapping up fitting procedure... ", "OOfinal", False, True)
        ' Error estimation and conversion into _myFitArg finish before _isInProgress is cleared.
        odeErrorEstimate()
        odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)
        _isInProgress = False
        ' Time from the newest snapshot, which is the elapsed time at the last iteration, not at
        ' this moment.
        Dim allProgress As FitPerformance = CType(_fitProgress(_fitProgress.Count - 1), FitPerformance)
        AddUnitToFitarguments()
        ' Converged only when the second odeContinueFit stop ended the loop and no abort was
        ' requested; reaching 5000 iterations reports not converged.
        If retval And Not _doAbort Then
            _hasConverged = True
            RaiseEvent Finished(_hasConverged, "Fitting procedure did converge | TimeForFit: " & allProgress.time.TotalSeconds.ToString("0.000") & " s ")
        Else
            _hasConverged = False
            RaiseEvent Finished(_hasConverged, "Fitting procedure did not converge| TimeForFit: " & allProgress.time.TotalSeconds.ToString("0.000") & " s ")
        End If
    End Function

    ''' <summary>
    ''' Tunes each kt parameter by a multiplicative line search. After three rounds of on/off/Bmax
    ''' steps and BI optimization, each kt position is nudged up 1 percent. If that does not worsen
    ''' the sum of squares the search grows the value, otherwise it shrinks it, re-optimizing BI
    ''' after every accepted step and stopping at the first step that fails to improve.
    ''' </summary>
    Private Sub PreFitDLVary_kt()
        Dim var(), i, count, R2 As Integer
        Dim stepp, stepsign As Double
        Dim BIoptimize(_bestX.Length - 1), niets As Double
        odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)
        ' The positions come from the first fit argument named FITARG_KIN_ONEONE_MTL_kt.
        For i = 0 To _myFitArg.Length - 1
            If _myFitArg(i).name.Equals(FITARG_KIN_ONEONE_MTL_kt) Then
                ReDim var(_myFitArg(i).VariableIndices.Length - 1)
                _myFitArg(i).VariableIndices.CopyTo(var, 0)
                Exit For
            End If
        Next
        If var Is Nothing Then var = New Integer() {}
        'optimize BI
        For count = 1 To 3
            Call odeDOEonlyOnOffBmax(5, 0.01)
            _bestSsqr = _odeS.odeBIoptimize(_bestX, BIoptimize)
            BIoptimize.CopyTo(_bestX, 0)
        Next
        For count = 0 To var.Length - 1
            i = var(count)

            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            ' The 1 percent trial stays in the working copy, so the search below continues from
            ' 1.01 times the current value.
            _bestX.CopyTo(BIoptimize, 0)                 ' do a step in kon
            BIoptimize(i) = BIoptimize(i) * 1.01
            niets = _odeS.odeSolveOnce(BIoptimize)
            ' Growing uses factors 1.2, 1.3, 1.4 and so on, shrinking uses 0.8, 0.7, 0.6,
            ' compounded: from 1.0, two accepted grow steps give 1.01 * 1.2 * 1.3, about 1.58.
            If niets <= _bestSsqr Then
                stepp = 1.2
                stepsign = 1 / 10.0
            Else
                stepp = 0.8
                stepsign = -1 / 10.0
            End If

            For R2 = 0 To 12
                BIoptimize(i) = BIoptimize(i) * (stepp + stepsign * R2)
                ' Ends the search once the physical kt value leaves 1E6..1E11, before that
                ' candidate is solved.
                If (BIoptimize(i) * _scaleX(i) > 1.0E+11 Or BIoptimize(i) * _scaleX(i) < 1.0E+6) Then Exit For
                niets = _odeS.odeSolveOnce(BIoptimize)
                ' A candidate that ties or worsens the sum of squares ends the search for this
                ' position, leaving _bestX at the last accepted value.
                If Not (niets < _bestSsqr) Then
                    Exit For
                End If
                _bestSsqr = niets
                BIoptimize.CopyTo(_bestX, 0)
                Call odeDOEonlyOnOffBmax(2, 0.01)
                ' BIoptimize now holds the re-optimized vector, so the next factor multiplies the
                ' re-optimized value.
                _bestSsqr = _odeS.odeBIoptimize(_bestX, BIoptimize)
                BIoptimize.CopyTo(_bestX, 0)
                odeRaiseProgressEvent("Preparatory fit step C", "prep-vkt", True)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Preparatory fit for the DL model that cycles through LeapMethod states for up to 10 passes,
    ''' each starting with three derivative steps. DOEbigstep and DOEsmallstep both lead to VktWdoe.
    ''' VktWdoe leads to DOEsmallstep when the sum of squares moved more than 0.1 percent and to LM
    ''' otherwise, and LM leads to DOEsmallstep.
    ''' </summary>
    Private Sub PreFitDLLeap()
        Dim reason As Boolean = False
        Dim estimatedError As Double
        Dim regulateStep As Boolean = True
        Dim drcStep As Double = Double.MaxValue
        Dim leapMeth As LeapMethod = LeapMethod.DOEbigstep
        Dim oldCHI2 As Double
        Dim count As Integer
        Dim changeRatio As Double
        ' Step parameter for solveLM; divided by 5 after each LM state, so 400, then 80, then 16.
        Dim stepp As Double = 400

        Dim SEMIBIGSTEP As Double = SMALLGROWSTEP
        Dim BIGSTEP As Boolean = True
        Dim validBI As Boolean = True
        Dim bestX_current(_bestX.Length - 1) As Double
        ' The floor of 0.01 keeps the stop threshold of 2 * estimatedError above zero.
        estimatedError = Math.Max(0.01, odeEstimateCHI2())
        ' BIGSTEP selects odeDOEnonBIstep over odeMakeDOEstep; it stays on only when the number of
        ' positions outside _nonBIIx equals the number of curves.
        If _bestX.Length - _nonBIIx.Length <> _fitCrvs.Count Then BIGSTEP = False
        For count = 1 To 10
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            odeRaiseProgressEvent("Preparatory fit step D" & count.ToString, "prep-dleapMeth" & CInt(leapMeth).ToString, True)
            oldCHI2 = _bestSsqr
            regulateStep = False

            odeUpdateDerivative(False)
            odeFollowDerivative(-0.1)
            odeUpdateDerivative(False)
            odeFollowDerivative(-0.1)
            odeUpdateDerivative(False)
            odeFollowDerivative(-0.1)

            'Imposing difference in error estimated in order to relex the demind of big changes
            Select Case leapMeth
                Case LeapMethod.DOEbigstep
                    If BIGSTEP Then
                        odeDOEnonBIstep(True, 2, 0.01, False, 0)
                    Else
                        odeMakeDOEstep(True, 2, 0.01, MAXSTEPMODIFYER)
                    End If
                    ' Relative change of the sum of squares over this pass; 10 down to 9.5 gives
                    ' -0.05, and a negative value means an improvement.
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    leapMeth = LeapMethod.VktWdoe
                Case LeapMethod.DOEsmallstep
                    If BIGSTEP Then
                        odeDOEnonBIstep(True, 3, 0.005, False, 0)
                    Else
                        odeMakeDOEstep(True, 3, 0.005, MAXSTEPMODIFYER)
                    End If
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    ' The next state is VktWdoe either way; this branch only restores validBI
                    ' after a detour through LM.
                    If validBI Then
                        leapMeth = LeapMethod.VktWdoe
                    Else
                        validBI = True
                    End If
                    leapMeth = LeapMethod.VktWdoe
                Case LeapMethod.LM
                    If BIGSTEP Then
                        odeDOEnonBIstep(True, 1, 0.01, False, 0)                'use normal DOE
                    Else
                        odeMakeDOEstep(True, 1, 0.01, MAXSTEPMODIFYER)   'use normal DOE
                    End If
                    solveLM(stepp, 5)                                    'gradient descent
                    stepp = stepp / 5.0
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    leapMeth = LeapMethod.DOEsmallstep
                Case LeapMethod.VktWdoe
                    odeFitDLdoeEXkt(SEMIBIGSTEP, True)                   'change Bmax and kon
                    ' SEMIBIGSTEP moves a quarter of the way toward 1.02 on each use: 1.1, then
                    ' 1.08, then 1.065.
                    SEMIBIGSTEP = (1.02 + 3 * SEMIBIGSTEP) / 4
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    ' A change under 0.1 percent from the kt step sends the next pass to LM
                    ' instead of DOEsmallstep.
                    If Abs(changeRatio) > 0.001 Then
                        validBI = True
                        leapMeth = LeapMethod.DOEsmallstep
                    Else
                        validBI = False
                        leapMeth = LeapMethod.LM
                    End If
                Case Else
                    Throw New RMathException(RMathException.ExceptionType.InternalMathError)
            End Select
            ' A pass that did not lower the sum of squares gets an extra solveLM call with the
            ' current stepp.
            If oldCHI2 > _bestSsqr Then
                regulateStep = True
            Else
                Call solveLM(stepp, 5)
            End If

            If GetCHI2 < 2 * estimatedError Then reason = True
            If (Not regulateStep) And (drcStep = 0) Then reason = True 'else there will be Infinity
            ' From the fourth pass, stop once this and the previous relative change are both under
            ' 2 percent in magnitude.
            If count > 3 AndAlso (Abs(MAXSTEPMODIFYER * changeRatio) < 2 And Abs(MAXSTEPMODIFYER * drcStep) < 2) Then reason = True
            ' drcStep keeps this pass's ratio for the next pass's tests; its start value of
            ' Double.MaxValue fails both tests on the first pass.
            drcStep = changeRatio
            If reason Or _doAbort Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Tries a plain one-to-one binding fit as a starting point for the DL model. It saves _bestX
    ''' and _bestSsqr, switches the solver to a one-to-one equation type, fits from generic start
    ''' values, then copies only ka, kd, Bmax and BI from that fit into the saved vector. The
    ''' Finally block always restores equation type 5, the saved vector and its sum of squares,
    ''' refines them with two odeDOEnonBIstep calls, and takes the one-to-one candidate only if its
    ''' recorded sum of squares is lower.
    ''' </summary>
    Private Sub PreFitDLWithPlain1to1()
        Dim reason As Boolean = False
        Dim count, count2, type As Integer
        Dim ssqr1toDL, oldSsqr As Double
        Dim stepCHI2 As Double = Double.MaxValue
        Dim bestX_current(_bestX.Length - 1) As Double
        Dim bestX_loop(_bestX.Length - 1) As Double
        Dim bestX_1to1(_bestX.Length - 1) As Double
        Dim bestX_real(_bestX.Length - 1) As Double
        Dim starttime As DateTime = Now

        'Preparatory fit
        'determine 1 to 1 binding
        '1. Save _bestX, 
        _bestX.CopyTo(bestX_real, 0)
        oldSsqr = _bestSsqr
        Select Case _fitFunction
            Case targetfcn.KineticsOneOneDL
                ' Equation type restored in the Finally block; any other fit function throws
                ' before the solver is touched.
                type = 5
            Case Else
                Throw New RMathException(RMathException.ExceptionType.InternalMathError, "PreFit not allowed for fitfunction " & _fitFunction.ToString)
        End Select
        Try
            '2. fit _bestX <- algorithm classic 1 to 1 binding 
            _bestX.CopyTo(bestX_loop, 0)
            ' Equation type 4 when the curves need integration, 8 when OneOneUseAnalytic accepts
            ' them.
            _oneoneDoIntegrate = Not OneOneUseAnalytic(_fitCrvs)
            If _oneoneDoIntegrate Then _odeS.setEqType(4) Else _odeS.setEqType(8)
            _isInProgress = True
            For count = 0 To _bestX.Length - 1
                ' Order matters: positions outside _nonBIIx are set to 0.1 first, and rate
                ' positions are then averaged with fixed values, so an on rate outside _nonBIIx
                ' with scale 1 becomes 0.5 * (0.1 + 100000), about 50000.
                If Array.LastIndexOf(_nonBIIx, count) < 0 Then _bestX(count) = 0.1 / _scaleX(count)
                If Array.LastIndexOf(_onrateIx, count) >= 0 Then _bestX(count) = 0.5 * (_bestX(count) + 100000 / _scaleX(count))
                If Array.LastIndexOf(_offrateIx, count) >= 0 Then _bestX(count) = 0.5 * (_bestX(count) + 0.001 / _scaleX(count))
            Next
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            Call odeDOEonlyOnOffBmax(5, 0.01)
            If _allowNegBI Then
                _bestSsqr = _odeS.odeBIoptimize(_bestX, bestX_current)
                bestX_current.CopyTo(_bestX, 0)
            Else
                odeMakeDOEstep(True, 1, 0.1, MAXSTEPMODIFYER)
            End If
            For count2 = 1 To 5
                odeUpdateDerivative(False)
                odeFollowDerivative(-0.1)
            Next
            ' Reference sum of squares for the stop test in the loop below.
            ssqr1toDL = _bestSsqr

            'preparatory fit of BvsX
            For count = 1 To 40
                For count2 = 0 To _bestX.Length - 1 ' REMOVE zeros
                    If Abs(_bestX(count2)) < ISZERO Then
                        If _bestX(count2) = 0.0 Then
                            _bestX(count2) = ISZERO
                        Else
                            _bestX(count2) = Sign(_bestX(count2)) * ISZERO
                        End If
                    End If
                Next
                ' The first seven passes take larger DOE steps (3 repeats at 0.02), later passes
                ' smaller ones (2 at 0.002).
                If count > 7 Then
                    odeMakeDOEstep(False, 2, 0.002, MAXSTEPMODIFYER)
                Else
                    odeMakeDOEstep(False, 3, 0.02, MAXSTEPMODIFYER)
                End If

                ' Clamps rates after each DOE step so the one-to-one fit stays within physical
                ' bounds.
                For count2 = 0 To _bestX.Length - 1 ' max
                    If Array.LastIndexOf(_onrateIx, count2) >= 0 Then
                        If _bestX(count2) * _scaleX(count2) > 10000000 Then _bestX(count2) = 10000000 / _scaleX(count2)
                        If _bestX(count2) * _scaleX(count2) < 10000 Then _bestX(count2) = 10000 / _scaleX(count2)
                    End If
                    If Array.LastIndexOf(_offrateIx, count2) >= 0 Then
                        If _bestX(count2) * _scaleX(count2) > 0.1 Then _bestX(count2) = 0.1 / _scaleX(count2)
                        If _bestX(count2) * _scaleX(count2) < 0.00001 Then _bestX(count2) = 0.00001 / _scaleX(count2)
                    End If
                Next
                If _allowNegBI Then
                    _bestSsqr = _odeS.odeBIoptimize(_bestX, bestX_current)
                    bestX_current.CopyTo(_bestX, 0)
                Else
                    odeMakeDOEstep(True, 1, 0.1, MAXSTEPMODIFYER)
                End If
                For count2 = 1 To 4
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                Next
                odeRaiseProgressEvent("Preparatory fit step B", "prep-plOO")
                ' After the fifth pass, stops once a pass gains less than 0.5 percent: with a
                ' reference of 100, a new value of 99.6 stops (99.5 < 99.6), while 99.4 becomes
                ' the new reference.
                If count > 5 And ssqr1toDL * 0.995 < _bestSsqr Then
                    reason = True
                Else
                    ssqr1toDL = _bestSsqr
                End If
                If reason Or _doAbort Then Exit For
                ' Also stops after 15 seconds, but never before the second pass finishes.
                If count > 1 And Now.Subtract(starttime).TotalSeconds > 15 Then Exit For
            Next
            odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)

            ' The candidate starts from the vector saved on entry, so only the one-to-one
            ' parameters come from this trial fit.
            bestX_loop.CopyTo(bestX_current, 0)
            'only get best kaOO and kdOO and BmaxOO from _bestX
            If _fitFunction = targetfcn.KineticsOneOneDL Then
                For count = 0 To _myFitArg.Length - 1
                    If _myFitArg(count).name.Equals("ka") Or _myFitArg(count).name.Equals("kd") Or _myFitArg(count).name.Equals("Bmax") Or _myFitArg(count).name.Equals("BI") Then
                        For count2 = 0 To _myFitArg(count).VariableIndices.Length - 1
                            bestX_current(_myFitArg(count).VariableIndices(count2)) = _bestX(_myFitArg(count).VariableIndices(count2))
                        Next
                    End If
                Next
            ElseIf _fitFunction = targetfcn.KineticsBivalent Then
                For count = 0 To _myFitArg.Length - 1
                    If _myFitArg(count).name.Equals("ka1") Or _myFitArg(count).name.Equals("kd1") Or _myFitArg(count).name.Equals("Bmax") Or _myFitArg(count).name.Equals("BI") Then
                        For count2 = 0 To _myFitArg(count).VariableIndices.Length - 1
                            bestX_current(_myFitArg(count).VariableIndices(count2)) = _bestX(_myFitArg(count).VariableIndices(count2))
                        Next
                    End If
                Next
            Else
                Throw New RMathException(RMathException.ExceptionType.InternalMathError, "unknown fitfunction")
            End If

            'here I have _bestX & BestSsqr    <- prepPurekD
            bestX_current.CopyTo(bestX_1to1, 0)
            stepCHI2 = _bestSsqr
        Catch ex As Exception
        Finally
            ' Runs even if the trial threw, since Catch swallows the exception; the solver is back
            ' on the model's own equation type before the saved vector is refined.
            _odeS.setEqType(type)
            _bestSsqr = oldSsqr
            bestX_real.CopyTo(_bestX, 0)
            odeDOEnonBIstep(False, 1, 0.03, True, 0)
            odeDOEnonBIstep(True, 3, 0.01, True, 0)
            ' stepCHI2 holds the trial's last sum of squares; the candidate replaces the refined
            ' vector only when it is lower.
            If stepCHI2 < _bestSsqr Then
                _bestSsqr = stepCHI2
                bestX_1to1.CopyTo(_bestX, 0)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Same one-to-one trial as PreFitDLWithPlain1to1 but for the bivalent model: it restores
    ''' equation type 10, copies ka1, kd1, Bmax and BI into the candidate, and passes 10 as the last
    ''' argument of odeDOEnonBIstep.
    ''' </summary>
    Private Sub PreFitBVWithPlain1to1()
        Dim reason As Boolean = False
        Dim count, count2 As Integer
        Dim ssqr1toBIV, oldSsqr As Double
        Dim type As Integer
        Dim bestX_current(_bestX.Length - 1) As Double
        Dim bestX_loop(_bestX.Length - 1) As Double
        Dim bestX_1to1(_bestX.Length - 1) As Double
        Dim stepCHI2 As Double = Double.MaxValue
        Dim bestX_real(_bestX.Length - 1) As Double
        Dim starttime As DateTime = Now

        'Preparatory fit
        'determine 1 to 1 binding
        '1. Save _bestX, 
        _bestX.CopyTo(bestX_real, 0)
        oldSsqr = _bestSsqr
        If _fitFunction = targetfcn.KineticsBivalent Then
            type = 10
        Else
            Throw New RMathException(RMathException.ExceptionType.InternalMathError, "PreFit not allowed for fitfunction " & _fitFunction.ToString)
        End If

        Try
            '2. fit _bestX <- algorithm classic 1 to 1 binding 
            _bestX.CopyTo(bestX_loop, 0)
            _oneoneDoIntegrate = Not OneOneUseAnalytic(_fitCrvs)
            If _oneoneDoIntegrate Then _odeS.setEqType(4) Else _odeS.setEqType(8)
            _isInProgress = True
            For count = 0 To _bestX.Length - 1
                If Array.LastIndexOf(_nonBIIx, count) < 0 Then _bestX(count) = 0.1 / _scaleX(count)
                If Array.LastIndexOf(_onrateIx, count) >= 0 Then _bestX(count) = 0.5 * (_bestX(count) + 100000 / _scaleX(count))
                If Array.LastIndexOf(_offrateIx, count) >= 0 Then _bestX(count) = 0.5 * (_bestX(count) + 0.001 / _scaleX(count))
            Next
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            Call odeDOEonlyOnOffBmax(5, 0.01)
            If _allowNegBI Then
                _bestSsqr = _odeS.odeBIoptimize(_bestX, bestX_current)
                bestX_current.CopyTo(_bestX, 0)
            Else
                odeMakeDOEstep(True, 1, 0.1, MAXSTEPMODIFYER)
            End If
            For count2 = 1 To 5
                odeUpdateDerivative(False)
                odeFollowDerivative(-0.1)
            Next
            ssqr1toBIV = _bestSsqr

            'preparatory fit of BvsX
            For count = 1 To 40
                For count2 = 0 To _bestX.Length - 1 ' REMOVE zeros
                    If Abs(_bestX(count2)) < ISZERO Then
                        If _bestX(count2) = 0.0 Then
                            _bestX(count2) = ISZERO
                        Else
                            _bestX(count2) = Sign(_bestX(count2)) * ISZERO
                        End If
                    End If
                Next
                If count > 7 Then
                    odeMakeDOEstep(False, 2, 0.002, MAXSTEPMODIFYER)
                Else
                    odeMakeDOEstep(False, 3, 0.02, MAXSTEPMODIFYER)
                End If

                For count2 = 0 To _bestX.Length - 1 ' max
                    If Array.LastIndexOf(_onrateIx, count2) >= 0 Then
                        If _bestX(count2) * _scaleX(count2) > 10000000 Then _bestX(count2) = 10000000 / _scaleX(count2)
                        If _bestX(count2) * _scaleX(count2) < 10000 Then _bestX(count2) = 10000 / _scaleX(count2)
                    End If
                    If Array.LastIndexOf(_offrateIx, count2) >= 0 Then
                        If _bestX(count2) * _scaleX(count2) > 0.1 Then _bestX(count2) = 0.1 / _scaleX(count2)
                        If _bestX(count2) * _scaleX(count2) < 0.00001 Then _bestX(count2) = 0.00001 / _scaleX(count2)
                    End If
                Next
                If _allowNegBI Then
                    _bestSsqr = _odeS.odeBIoptimize(_bestX, bestX_current)
                    bestX_current.CopyTo(_bestX, 0)
                Else
                    odeMakeDOEstep(True, 1, 0.1, MAXSTEPMODIFYER)
                End If
                For count2 = 1 To 4
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                Next
                odeRaiseProgressEvent("Preparatory fit step B", "prep-plOO")
                ' Same 0.5 percent stop test as the DL version, against the ssqr1toBIV reference.
                If count > 5 And ssqr1toBIV * 0.995 < _bestSsqr Then
                    reason = True
                Else
                    ssqr1toBIV = _bestSsqr
                End If
                If reason Or _doAbort Then Exit For
                If count > 1 And Now.Subtract(starttime).TotalSeconds > 15 Then Exit For
            Next
            odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)

            bestX_loop.CopyTo(bestX_current, 0)
            'only get best kaOO and kdOO and BmaxOO from _bestX
            If _fitFunction = targetfcn.KineticsOneOneDL Then
                For count = 0 To _myFitArg.Length - 1
                    If _myFitArg(count).name.Equals("ka") Or _myFitArg(count).name.Equals("kd") Or _myFitArg(count).name.Equals("Bmax") Or _myFitArg(count).name.Equals("BI") Then
                        For count2 = 0 To _myFitArg(count).VariableIndices.Length - 1
                            bestX_current(_myFitArg(count).VariableIndices(count2)) = _bestX(_myFitArg(count).VariableIndices(count2))
                        Next
                    End If
                Next
            ElseIf _fitFunction = targetfcn.KineticsBivalent Then
                For count = 0 To _myFitArg.Length - 1
                    ' Only ka1 and kd1 among the rates come from the one-to-one fit; every other
                    ' rate keeps its value from entry.
                    If _myFitArg(count).name.Equals("ka1") Or _myFitArg(count).name.Equals("kd1") Or _myFitArg(count).name.Equals("Bmax") Or _myFitArg(count).name.Equals("BI") Then
                        For count2 = 0 To _myFitArg(count).VariableIndices.Length - 1
                            bestX_current(_myFitArg(count).VariableIndices(count2)) = _bestX(_myFitArg(count).VariableIndices(count2))
                        Next
                    End If
                Next
            Else
                Throw New RMathException(RMathException.ExceptionType.InternalMathError, "unknown fitfunction")
            End If

            'here I have _bestX & BestSsqr    <- prepPurekD
            bestX_current.CopyTo(bestX_1to1, 0)
            stepCHI2 = _bestSsqr
        Catch ex As Exception

        Finally
            _odeS.setEqType(type)
            _bestSsqr = oldSsqr
            bestX_real.CopyTo(_bestX, 0)
            ' Refines the restored vector before it is compared with the one-to-one candidate.
            odeDOEnonBIstep(False, 1, 0.03, True, 10)
            odeDOEnonBIstep(True, 3, 0.01, True, 10)
            If stepCHI2 < _bestSsqr Then
                _bestSsqr = stepCHI2
                bestX_1to1.CopyTo(_bestX, 0)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Preparatory fit over up to 15 passes, starting with on/off/Bmax steps. DOEbigstep switches
    ''' to DOEsmallstep once the relative change is under 2 percent or after the third pass.
    ''' DOEsmallstep switches to LM once the change is under 0.2 percent or after the seventh pass,
    ''' and LM always returns to DOEsmallstep.
    ''' </summary>
    Private Sub PreFitDPLeap()
        Dim reason As Boolean = False
        Dim estimatedError1to1DL As Double
        Dim regulateStep As Boolean = True
        Dim drcStep As Double = Double.MaxValue
        Dim leapMeth As LeapMethod = LeapMethod.DOEbigstep
        Dim oldCHI2 As Double
        Dim count As Integer
        Dim changeRatio As Double
        estimatedError1to1DL = Math.Max(0.01, _estimatedFinalCHI2)
        Call odeDOEonlyOnOffBmax(5, 0.01)
        Dim stepp As Double = 400
        For count = 1 To 15
            ' Each pass re-solves the current vector, so oldCHI2 reflects any change made since
            ' the last pass.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            odeRaiseProgressEvent("Preparatory fit step A", "prep-dp" & count.ToString, True)
            oldCHI2 = _bestSsqr
            regulateStep = False
            Select Case leapMeth
                Case LeapMethod.DOEbigstep
                    odeMakeDOEstep(False, 2, 0.05, MAXSTEPMODIFYER)
                    odeMakeDOEstep(True, 2, 0.005, MAXSTEPMODIFYER)
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    If Abs(changeRatio) < 0.02 Or count > 3 Then leapMeth = LeapMethod.DOEsmallstep
                Case LeapMethod.DOEsmallstep
                    odeMakeDOEstep(False, 4, 0.005, MAXSTEPMODIFYER)
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    If Abs(changeRatio) < 0.002 Or count > 7 Then leapMeth = LeapMethod.LM Else leapMeth = LeapMethod.DOEsmallstep
                Case LeapMethod.LM
                    solveLM(stepp, 10)
                    ' Each LM pass shrinks stepp fivefold, from 400 to 80 to 16.
                    stepp = stepp / 5.0
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    leapMeth = LeapMethod.DOEsmallstep
                Case Else
                    Throw New RMathException(RMathException.ExceptionType.InternalMathError)
            End Select
            If oldCHI2 > _bestSsqr Then
                regulateStep = True
            End If
            ' Stop threshold is twice the estimate plus 0.1; with the 0.01 floor that is 0.12.
            If GetCHI2 < 2.0 * estimatedError1to1DL + 0.1 Then reason = True
            If (Not regulateStep) And (drcStep = 0) Then reason = True 'else there will be Infinity
            drcStep = changeRatio
            If reason Or _doAbort Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Same state cycle as PreFitDPLeap, limited to 5 passes with earlier forced switches:
    ''' DOEbigstep ends after the second pass and DOEsmallstep after the fourth.
    ''' </summary>
    Private Sub PreFitCMPLeap()
        Dim reason As Boolean = False
        Dim estimatedError As Double
        Dim regulateStep As Boolean = True
        Dim drcStep As Double = Double.MaxValue
        Dim leapMeth As LeapMethod = LeapMethod.DOEbigstep
        Dim oldCHI2 As Double
        Dim count As Integer
        Dim changeRatio As Double
        estimatedError = Math.Max(0.01, _estimatedFinalCHI2)
        Call odeDOEonlyOnOffBmax(5, 0.01)
        Dim stepp As Double = 400
        For count = 1 To 5
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            odeRaiseProgressEvent("Preparatory fit step A", "prep-cmp" & count.ToString, True)
            oldCHI2 = _bestSsqr
            regulateStep = False
            Select Case leapMeth
                Case LeapMethod.DOEbigstep
                    odeMakeDOEstep(False, 2, 0.05, MAXSTEPMODIFYER)
                    odeMakeDOEstep(True, 2, 0.005, MAXSTEPMODIFYER)
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    If Abs(changeRatio) < 0.02 Or count > 2 Then leapMeth = LeapMethod.DOEsmallstep
                Case LeapMethod.DOEsmallstep
                    odeMakeDOEstep(False, 4, 0.005, MAXSTEPMODIFYER)
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    If Abs(changeRatio) < 0.002 Or count > 4 Then leapMeth = LeapMethod.LM Else leapMeth = LeapMethod.DOEsmallstep
                Case LeapMethod.LM
                    solveLM(stepp, 10)
                    stepp = stepp / 5.0
                    changeRatio = (_bestSsqr - oldCHI2) / oldCHI2
                    leapMeth = LeapMethod.DOEsmallstep
                Case Else
                    Throw New RMathException(RMathException.ExceptionType.InternalMathError)
            End Select
            If oldCHI2 > _bestSsqr Then
                regulateStep = True
            End If
            ' With _estimatedFinalCHI2 at 0.5 the loop stops once CHI2 falls below 1.1.
            If GetCHI2 < 2.0 * estimatedError + 0.1 Then reason = True
            If (Not regulateStep) And (drcStep = 0) Then reason = True 'else there will be Infinity
            drcStep = changeRatio
            If reason Or _doAbort Then Exit For
        Next
    End Sub

#End Region

#End Region

End Class
