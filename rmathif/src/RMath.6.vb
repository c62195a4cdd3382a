Option Strict On
Option Explicit On
Partial Public Class RMath
#Region " FitAsyncKinetics "
    ''' <summary>
    ''' Runs phase one (a model-specific preparatory step), then up to 5000 phase-two iterations
    ''' that chain several optimizers, then a final high-density solve, error estimate and result
    ''' conversion. State passes between steps only through _bestX, _bestSsqr and the solver, so the
    ''' order of calls matters.
    ''' </summary>
    Private Function FitAsyncKinetics() As Boolean
        Dim UnsuccessfulFlag As Boolean = False
        Dim FastMaxIterations As Integer
        Dim BFGS_InitialGuess As Double = -1.0
        Dim UseLowDensityFit As Boolean = True
        Dim LMMaxIterations As Double = 400.0
        Dim TotalChisqrDist As Double
        Dim RestartIterationCounter As Integer = 0
        Dim NextDOEIterationStep As Integer
        Dim bestX0 As Double()  'best unscaled Free parameters
        Dim bestX1 As Double()  'best unscaled Free parameters
        Dim bestX2 As Double()  'best unscaled Free parameters
        ' bestX1 and bestX2 keep the parameters from one and two iterations back for odeSlowFox;
        ' bestX0 is only sized here.
        ReDim bestX0(_bestX.Length - 1)
        ReDim bestX1(_bestX.Length - 1)
        ReDim bestX2(_bestX.Length - 1)
        Dim previousChisq As Double
        Dim currentChisq As Double
        Dim NMSGain As Double
        Dim NegBIIterationStep As Integer
        Dim i As Integer
        Dim s As String
        Dim retVal As Double
        Dim BestBIvals() As Double
        ' Scratch output for odeBIoptimize, copied over _bestX after each call.
        ReDim BestBIvals(_bestX.Length - 1)
        _isInProgress = True 'Indicate that fit is in progress
        _currentIteration = 0
        ' Iteration 0 record of the starting state, before anything is solved.
        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), _bestSsqr, _bestX, _scaleX, 0))
        previousChisq = _bestSsqr
        Dim firsttime As Date = Now
        ' initial state uses DBL fit
        TotalChisqrDist = _odeS.odeSolveOnce(_bestX)
        odeRaiseProgressEvent("Fit engine started: Phase one", "init", False, True)
        ' initializing stage [2- to be followed by either 3- or 4]
        Select Case _fitFunction
            Case targetfcn.KineticsOneOneCMP
                PreFitCMPLeap()
                odeRaiseProgressEvent("Preparatory fit step A", "prep-cmp", True)
            Case targetfcn.KineticsOneOneSelfCMP
                PreFitSelfCMPLeap()
                odeRaiseProgressEvent("Preparatory fit step A", "prep-selfcmp", True)
            Case targetfcn.KineticsBivalent
                PreFitBVLeap()
                odeRaiseProgressEvent("Preparatory fit step A", "prep-bv", True)
            Case targetfcn.KineticsOneOneDP
                PreFitDPLeap()
                odeRaiseProgressEvent("Preparatory fit step A", "prep-dp", True)
            Case targetfcn.KineticsOneTwo
                PreFitOTLeap()
                odeRaiseProgressEvent("Preparatory fit step A", "prep-ot", True)
            Case targetfcn.KineticsOneOne
                odeMakeDOEstep(False, 2, 0.05, 100)
                odeMakeDOEstep(True, 3, 0.01, 100)
                odeRaiseProgressEvent("Preparatory fit step A", "prep-oo", True)

            Case targetfcn.KineticsOneOneMB
                PreFitOOMBLeap()
                odeRaiseProgressEvent("Preparatory fit step A", "prep-oomb", True)

            ' These affinity, four-parameter and other kinetics targets are rejected just like
            ' unknown ones, so this method fits only the seven targets above.
            Case targetfcn.AffinityWithOffset, targetfcn.AffinityOneToTwo, targetfcn.AffinityWithAggregation, _
                targetfcn.FourParamEqhilo, targetfcn.FourParamEqlohi, targetfcn.KineticsOneOneDL, _
                targetfcn.KineticsOneOneDissociationOnly

                Throw New RMathException(RMathException.ExceptionType.InternalMathError, "Invalid fitfunction")
            Case Else
                Throw New RMathException(RMathException.ExceptionType.InternalMathError, "Invalid fitfunction")
        End Select
        ' On abort the closing step is skipped and bestX1 and bestX2 stay all zero.
        If Not _doAbort Then
            s = "Fit engine: Closing phase one"
            odeRaiseProgressEvent("Closing phase one..", "prep-wrap", True, True)
            ' make wrap up step without B1
            _bestX.CopyTo(bestX2, 0)
            ' Both branches run the same DOE step, so the result does not depend on this
            ' comparison.
            If _bestX.Length - _nonBIIx.Length = _fitCrvs.Count Then
                odeMakeDOEstep(False, 3, 0.003, 100)
            Else
                ' collinear cases are troublesome - could be numerical problems
                odeMakeDOEstep(False, 3, 0.003, 100)
            End If
            _bestX.CopyTo(bestX1, 0)

        End If
        ' initialize for phase two
        odeRaiseProgressEvent("Preparing phase two..", "p2_hd", False, True)
        ' Second iteration 0 record, holding the state after phase one.
        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, 0))
        If Not _doAbort Then
            ' Each pass saves its starting sum in TotalChisqrDist; the optional steps below
            ' compare GetCHI2 against it, so they run only while the iteration has not yet gained
            ' enough.
            For i = 1 To 5000  '5000 = maximum iterations
                _currentIteration = i  ' for bckground processing
                previousChisq = _bestSsqr
                FastMaxIterations = 10
                TotalChisqrDist = _bestSsqr
                firsttime = Now
                ' odeSlowFox needs two earlier parameter sets; from iteration 3 on, bestX1 and
                ' bestX2 both come from completed loop iterations rather than the phase-one seed.
                If i > 2 Then
                    odeSlowFox(bestX1, bestX2)
                    previousChisq = _bestSsqr
                End If
                ' Shift the history: the old one-back set becomes two-back, and the current
                ' parameters become one-back.
                bestX1.CopyTo(bestX2, 0)
                _bestX.CopyTo(bestX1, 0)
                For DOIndex = 0 To _bestX.Length - 1
                    If Math.Abs(_bestX(DOIndex)) < ISZERO Then
                        If _bestX(DOIndex) = 0 Then
                            _bestX(DOIndex) = ISZERO
                        Else
                            _bestX(DOIndex) = ISZERO * Math.Sign(_bestX(DOIndex))
                        End If
                    End If
                Next
                ' NegBIIterationStep starts at 0. With _allowNegBI it is set to i, so the branch
                ' runs every iteration; without it, it runs at i = 1, 5, 10, 15 and so on, because
                ' each run adds 5.
                If i >= NegBIIterationStep Then
                    If _allowNegBI Then
                        _odeS.odeBIoptimize(_bestX, BestBIvals)
                        BestBIvals.CopyTo(_bestX, 0)
                        NegBIIterationStep = i
                    Else
                        odeMakeDOEstep(True, 1, 0.1, 100)
                        NegBIIterationStep = NegBIIterationStep + 5
                    End If
                End If
                ' NextDOEIterationStep starts at 0 and grows by 1 plus i/10 rounded, with
                ' Math.Round rounding 0.5 and 1.5 to even; it runs at i = 1 to 7, then 9, 11, 13,
                ' 15, 18, so this DOE step becomes rarer as the fit goes on.
                If i >= NextDOEIterationStep Then
                    odeMakeDOEstep(True, 3, 0.001, 100)
                    NextDOEIterationStep = NextDOEIterationStep + 1 + CInt(Math.Round(i / 10.0))
                    previousChisq = _bestSsqr
                End If

                ' slight improve
                currentChisq = _bestSsqr
                ' The test passes while GetCHI2 is above 99% of the starting sum per degree, less
                ' 0.001; for a starting sum of 50 with _df 100 that threshold is 0.494.
                If TotalChisqrDist / _df * 0.99 - 0.001 < GetCHI2 Then
                    solveLMxBI(LMMaxIterations, 20, False)
                    ' The LM budget shrinks fivefold each time it runs (400, 80, 16, 3.2 and so
                    ' on), so later iterations rely on the other optimizers.
                    LMMaxIterations /= 5
                    previousChisq = _bestSsqr
                End If
                If TotalChisqrDist / _df * 0.99 - 0.001 < GetCHI2 Then
                    ' The derivative-following and QN steps run only if LM lowered the sum by less
                    ' than 0.05.
                    If currentChisq - 0.05 < _bestSsqr Then
                        odeUpdateDerivative(False)
                        odeFollowDerivative(-0.1)
                        previousChisq = _bestSsqr
                        solveQN()
                        previousChisq = _bestSsqr

                        ' The on/off Bmax DOE step and odeBIoptimize run twice in a row, each time
                        ' copying the optimized vector into _bestX and storing the returned sum.
                        odeDOEonlyOnOffBmax(5, 0.001) ' make an off step for these crvs
                        _bestSsqr = _odeS.odeBIoptimize(_bestX, BestBIvals) ' optimize newly found X2
                        BestBIvals.CopyTo(_bestX, 0)
                        odeDOEonlyOnOffBmax(5, 0.001) ' you need to double optimize for whatever reason
                        _bestSsqr = _odeS.odeBIoptimize(_bestX, BestBIvals) ' optimize newly found X2
                        BestBIvals.CopyTo(_bestX, 0)
                        previousChisq = _bestSsqr
                    End If
                End If
                ' odeContinueFit receives this -1 in iterations where odeNMS_iterate does not run.
                NMSGain = -1.0
                ' Looser threshold than above: 99.9% of the starting sum per degree, less 0.0001.
                If TotalChisqrDist / _df * 0.999 - 0.0001 < GetCHI2 Then
                    NMSGain = _bestSsqr
                    RestartIterationCounter = RestartIterationCounter + 1
                    If BFGS_InitialGuess > 0 Then
                        ' The evaluation budget is 30 per parameter plus 60, capped at 250: 180
                        ' for 4 parameters, 250 for 7 or more. The returned value becomes the next
                        ' call's step base.
                        BFGS_InitialGuess = odeNMS_iterate(Math.Min(250, 30 * (2 + _bestX.Length)), BFGS_InitialGuess * 3.0, False)
                    Else
                        BFGS_InitialGuess = odeNMS_iterate(Math.Min(250, 30 * (2 + _bestX.Length)), LOCALSTEPMODDIVISOR, False)
                    End If
                    ' For the first two runs NMSGain is the sum before odeNMS_iterate; from the
                    ' third run on it is the gain that call achieved, e.g. 12.0 before and 11.7
                    ' after gives 0.3.
                    If RestartIterationCounter > 2 Then
                        NMSGain = NMSGain - _bestSsqr
                    End If
                    previousChisq = _bestSsqr
                End If

                _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, i))

                retVal = (TotalChisqrDist - _bestSsqr) / Now.Subtract(firsttime).TotalSeconds
                odeRaiseProgressEvent("Finishing iteration", "p2_fiit", True)
                ' When odeContinueFit declines while still at low density, the solver switches to
                ' high density and the fit goes on; a second decline, at high density, ends the
                ' loop.
                If Not odeContinueFit(NMSGain) Then
                    If UseLowDensityFit Then
                        _odeS.LowToHighDensity()
                        _bestSsqr = _odeS.odeSolveOnce(_bestX)
                        'look up high density values
                        UseLowDensityFit = False


                    Else
                        UnsuccessfulFlag = True
                    End If
                End If
                ' Also switches to high density early once the starting sum per degree exceeds
                ' GetCHI2 by less than 0.01.
                If UseLowDensityFit And TotalChisqrDist / _df - GetCHI2 < 0.01 Then
                    _odeS.LowToHighDensity()
                    _bestSsqr = _odeS.odeSolveOnce(_bestX)
                    UseLowDensityFit = False
                End If
                'Start trimming fitProgress:
                If _fitProgress.Count > 30 Then
                    ' Keeps only the latest 30 entries, dropping the oldest from the front.
                    _fitProgress.RemoveRange(0, _fitProgress.Count - 30)
                End If
                ' The next iteration's thresholds are measured from the sum reached here.
                TotalChisqrDist = _bestSsqr
                If UnsuccessfulFlag Or _doAbort Then Exit For
            Next i

        End If
        ' A run that ended at low density (abort or 5000 iterations) is switched here so the final
        ' solve, display curves and error estimate use high density.
        If UseLowDensityFit Then
            _odeS.LowToHighDensity()
        End If
        _bestSsqr = _odeS.odeSolveOnce(_bestX)


        SyncLock _lockObject
            ' The new list is built inside the lock and assigned in one step.
            _displayCrvs = odeTargetFcnCrv(_fitCrvs)
        End SyncLock
        odeRaiseProgressEvent("Wrapping up fitting procedure...", "p2_final", False, True)

        ' Error estimation follows the final solve so it works from the final _bestX; its output
        ' is then converted with _bestX into _myFitArg.
        odeErrorEstimate()
        odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)
        _isInProgress = False
        AddUnitToFitarguments()
        Dim fp As FitPerformance
        ' The reported time is the elapsed time of the last progress entry, recorded at the end of
        ' the last iteration.
        fp = CType(_fitProgress.Item(_fitProgress.Count - 1), FitPerformance)

        ' UnsuccessfulFlag is set only when odeContinueFit stops the fit at high density, so that
        ' path reports converged; an abort or reaching 5000 iterations reports not converged.
        If UnsuccessfulFlag And Not _doAbort Then
            _hasConverged = True
            RaiseEvent Finished(_hasConverged, "Fitting procedure did converge | TimeForFit: " & _
                                      fp.time.TotalSeconds.ToString("0.000") & " s ")
        Else
            _hasConverged = False
            RaiseEvent Finished(_hasConverged, "Fitting procedure did not converge| TimeForFit: " & _
                                      fp.time.TotalSeconds.ToString("0.000") & " s ")
        End If
        For Each fp In _fitProgress
        Next

    End Function
#End Region
#Region " Reverse Kinetics FitAsync"
    ''' <summary>
    ''' Same three-part fit as FitAsyncKinetics for the two reverse-kinetics targets; only the
    ''' phase-one steps differ.
    ''' </summary>
    Private Function FitAsyncReverseKinetics() As Boolean
        Dim UnsuccessfulFlag As Boolean = False
        Dim FastMaxIterations As Integer
        Dim BFGS_InitialGuess As Double = -1.0
        Dim UseLowDensityFit As Boolean = True
        Dim LMMaxIterations As Double = 400.0
        Dim TotalChisqrDist As Double
        Dim RestartIterationCounter As Integer = 0
        Dim NextDOEIterationStep As Integer
        Dim bestX0 As Double()  'best unscaled Free parameters
        Dim bestX1 As Double()  'best unscaled Free parameters
        Dim bestX2 As Double()  'best unscaled Free parameters
        ReDim bestX0(_bestX.Length - 1)
        ReDim bestX1(_bestX.Length - 1)
        ReDim bestX2(_bestX.Length - 1)
        Dim previousChisq As Double
        Dim currentChisq As Double
        Dim NMSGain As Double
        Dim NegBIIterationStep As Integer
        Dim i As Integer
        Dim s As String
        Dim retVal As Double
        Dim BestBIvals() As Double
        ReDim BestBIvals(_bestX.Length - 1)
        _isInProgress = True 'Indicate that fit is in progress
        _currentIteration = 0
        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), _bestSsqr, _bestX, _scaleX, 0))
        previousChisq = _bestSsqr
        Dim firsttime As Date = Now
        ' initial state uses DBL fit
        TotalChisqrDist = _odeS.odeSolveOnce(_bestX)
        odeRaiseProgressEvent("Fit engine started: Phase one", "init", False, True)
        ' Phase one is a cascade of DOE steps whose second argument rises from 3 to 12 while the
        ' third falls from 0.03 to 0.001, with the last three repeated; ReverseKineticsOneTwo
        ' instead ends with three steps whose first argument is True.
        Select Case _fitFunction
            Case targetfcn.ReverseKineticsOneOne
                odeMakeDOEstep(False, 3, 0.03, 100)
                odeMakeDOEstep(False, 6, 0.01, 100)
                odeMakeDOEstep(False, 9, 0.003, 100)
                odeMakeDOEstep(False, 12, 0.001, 100)
                odeMakeDOEstep(False, 6, 0.01, 100)
                odeMakeDOEstep(False, 9, 0.003, 100)
                odeMakeDOEstep(False, 12, 0.001, 100)
                odeRaiseProgressEvent("Preparatory fit step A", "prep-cmp", True)

            Case targetfcn.ReverseKineticsOneTwo
                odeMakeDOEstep(False, 3, 0.03, 100)
                odeMakeDOEstep(False, 6, 0.01, 100)
                odeMakeDOEstep(False, 9, 0.003, 100)
                odeMakeDOEstep(False, 12, 0.001, 100)
                odeMakeDOEstep(True, 3, 0.01, 100)
                odeMakeDOEstep(True, 6, 0.003, 100)
                odeMakeDOEstep(True, 9, 0.001, 100)
                odeRaiseProgressEvent("Preparatory fit step A", "prep-cmp", True)
            Case Else
                Throw New RMathException(RMathException.ExceptionType.InternalMathError, "Invalid fitfunction")
        End Select
        ' As in FitAsyncKinetics, seeds bestX2 and bestX1 around a closing DOE step that is the
        ' same on both branches.
        If Not _doAbort Then
            s = "Fit engine: Closing phase one"
            odeRaiseProgressEvent("Closing phase one..", "prep-wrap", True, True)
            ' make wrap up step without B1
            _bestX.CopyTo(bestX2, 0)
            If _bestX.Length - _nonBIIx.Length = _fitCrvs.Count Then
                odeMakeDOEstep(False, 3, 0.003, 100)
            Else
                ' collinear cases are troublesome - could be numerical problems
                odeMakeDOEstep(False, 3, 0.003, 100)
            End If
            _bestX.CopyTo(bestX1, 0)
        End If
        ' initialize for phase two
        odeRaiseProgressEvent("Preparing phase two..", "p2_hd", False, True)
        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, 0))
        If Not _doAbort Then
            ' Same loop as in FitAsyncKinetics: history shift, zero floor, BI or DOE steps on
            ' their schedules, LM, derivative and QN steps, NMS, then the density switch and stop
            ' test.
            For i = 1 To 5000  '5000 = maximum iterations
                _currentIteration = i  ' for bckground processing
                previousChisq = _bestSsqr
                FastMaxIterations = 10
                TotalChisqrDist = _bestSsqr
                firsttime = Now
                If i > 2 Then
                    odeSlowFox(bestX1, bestX2)
                    previousChisq = _bestSsqr
                End If
                bestX1.CopyTo(bestX2, 0)
                _bestX.CopyTo(bestX1, 0)
                For DOIndex = 0 To _bestX.Length - 1
                    If Math.Abs(_bestX(DOIndex)) < ISZERO Then
                        If _bestX(DOIndex) = 0 Then
                            _bestX(DOIndex) = ISZERO
                        Else
                            _bestX(DOIndex) = ISZERO * Math.Sign(_bestX(DOIndex))
                        End If
                    End If
                Next
                If i >= NegBIIterationStep Then
                    If _allowNegBI Then
                        _odeS.odeBIoptimize(_bestX, BestBIvals)
                        BestBIvals.CopyTo(_bestX, 0)
                        NegBIIterationStep = i
                    Else
                        odeMakeDOEstep(True, 1, 0.1, 100)
                        NegBIIterationStep = NegBIIterationStep + 5
                    End If
                End If
                If i >= NextDOEIterationStep Then
                    odeMakeDOEstep(True, 3, 0.001, 100)
                    NextDOEIterationStep = NextDOEIterationStep + 1 + CInt(Math.Round(i / 10.0))
                    previousChisq = _bestSsqr
                End If

                ' slight improve
                currentChisq = _bestSsqr
                ' Same thresholds as the forward fit: 99% of the starting sum per degree less
                ' 0.001 here, 99.9% less 0.0001 for NMS.
                If TotalChisqrDist / _df * 0.99 - 0.001 < GetCHI2 Then
                    solveLMxBI(LMMaxIterations, 20, False)
                    LMMaxIterations /= 5
                    previousChisq = _bestSsqr
                End If
                If TotalChisqrDist / _df * 0.99 - 0.001 < GetCHI2 Then
                    If currentChisq - 0.05 < _bestSsqr Then
                        odeUpdateDerivative(False)
                        odeFollowDerivative(-0.1)
                        previousChisq = _bestSsqr
                        solveQN()
                        previousChisq = _bestSsqr
                        odeDOEonlyOnOffBmax(5, 0.001) ' make an off step for these crvs
                        _bestSsqr = _odeS.odeBIoptimize(_bestX, BestBIvals) ' optimize newly found X2
                        BestBIvals.CopyTo(_bestX, 0)
                        odeDOEonlyOnOffBmax(5, 0.001) ' you need to double optimize for whatever reason
                        _bestSsqr = _odeS.odeBIoptimize(_bestX, BestBIvals) ' optimize newly found X2
                        BestBIvals.CopyTo(_bestX, 0)
                        previousChisq = _bestSsqr
                    End If
                End If
                NMSGain = -1.0
                If TotalChisqrDist / _df * 0.999 - 0.0001 < GetCHI2 Then
                    NMSGain = _bestSsqr
                    RestartIterationCounter = RestartIterationCounter + 1
                    If BFGS_InitialGuess > 0 Then
                        BFGS_InitialGuess = odeNMS_iterate(Math.Min(250, 30 * (2 + _bestX.Length)), BFGS_InitialGuess * 3.0, False)
                    Else
                        BFGS_InitialGuess = odeNMS_iterate(Math.Min(250, 30 * (2 + _bestX.Length)), LOCALSTEPMODDIVISOR, False)
                    End If
                    If RestartIterationCounter > 2 Then
                        NMSGain = NMSGain - _bestSsqr
                    End If
                    previousChisq = _bestSsqr
                End If
                _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, i))
                retVal = (TotalChisqrDist - _bestSsqr) / Now.Subtract(firsttime).TotalSeconds
                odeRaiseProgressEvent("Finishing iteration", "p2_fiit", True)
                ' A first decline switches to high density; a second sets UnsuccessfulFlag and
                ' ends the loop.
                If Not odeContinueFit(NMSGain) Then
                    If UseLowDensityFit Then
                        _odeS.LowToHighDensity()
                        _bestSsqr = _odeS.odeSolveOnce(_bestX)
                        'look up high density values
                        UseLowDensityFit = False
                    Else
                        UnsuccessfulFlag = True
                    End If
                End If
                If UseLowDensityFit And TotalChisqrDist / _df - GetCHI2 < 0.01 Then
                    _odeS.LowToHighDensity()
                    _bestSsqr = _odeS.odeSolveOnce(_bestX)
                    UseLowDensityFit = False
                End If
                'Start trimming fitProgress:
                If _fitProgress.Count > 30 Then
                    _fitProgress.RemoveRange(0, _fitProgress.Count - 30)
                End If
                TotalChisqrDist = _bestSsqr
                If UnsuccessfulFlag Or _doAbort Then Exit For
            Next i
        End If
        ' Ensures the final solve and display curves use high density even after an abort or the
        ' iteration limit.
        If UseLowDensityFit Then
            _odeS.LowToHighDensity()
        End If
        _bestSsqr = _odeS.odeSolveOnce(_bestX)
        SyncLock _lockObject
            _displayCrvs = odeTargetFcnCrv(_fitCrvs)
        End SyncLock
        odeRaiseProgressEvent("Wrapping up fitting procedure...", "p2_final", False, True)
        odeErrorEstimate()
        odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)
        _isInProgress = False
        AddUnitToFitarguments()
        Dim fp As FitPerformance
        fp = CType(_fitProgress.Item(_fitProgress.Count - 1), FitPerformance)
        ' Same reporting rule as the forward fit: only a stop by odeContinueFit at high density
        ' without abort reports converged.
        If UnsuccessfulFlag And Not _doAbort Then
            _hasConverged = True
            RaiseEvent Finished(_hasConverged, "Fitting procedure did converge | TimeForFit: " & _
                                      fp.time.TotalSeconds.ToString("0.000") & " s ")
        Else
            _hasConverged = False
            RaiseEvent Finished(_hasConverged, "Fitting procedure did not converge| TimeForFit: " & _
                                      fp.time.TotalSeconds.ToString("0.000") & " s ")
        End If
        For Each fp In _fitProgress
        Next

    End Function
    ''' <summary>
    ''' With FitStartTime False this just runs the ordinary reverse fit. With True it searches the
    ''' start time of one curve: a coarse scan of up to six candidates, then four rounds of five
    ''' candidates in a shrinking window around the best, refitting at each with
    ''' FitSupportReverseKinetics, so it needs a FlexT target, as that method throws for any other.
    ''' </summary>
    Private Function FitAsyncReverseKinetics(ByVal FitStartTime As Boolean) As Boolean
        If Not FitStartTime Then
            Return FitAsyncReverseKinetics()
        End If

        If _fitCrvs.Count > 1 Then
            Throw New RMathException(RMathException.ExceptionType.InternalMathError, "This function allows only single curve fit")
        End If
        Dim BestStartTime As Double
        Dim LowBoundaryTime As Double
        Dim UpBoundaryTime As Double
        Dim BestSsqr As Double
        Dim TimeStepSize As Double
        ' Arrays are sized by curve count; with one curve allowed, only index 0 is used.
        Dim StartTimeLC(_fitCrvs.Count - 1) As Double
        Dim StartTimeUC(_fitCrvs.Count - 1) As Double
        Dim PrevStartTimeValue(_fitCrvs.Count - 1) As Double
        Dim CurrentStartTime(_fitCrvs.Count - 1) As Double
        Dim currentX(_bestX.Length - 1) As Double
        Dim previousChisq As Double
        _isInProgress = True 'Indicate that fit is in progress
        BestSsqr = Double.MaxValue
        _currentIteration = 0
        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), _bestSsqr, _bestX, _scaleX, 0))
        previousChisq = _bestSsqr
        Dim firsttime As Date = Now
        ' Fills the bounds and previous start time from the solver; StartTimeUC(0) serves as the
        ' lower edge of the search and PrevStartTimeValue(0) as the upper.
        _odeS.getFirstTimeStart(StartTimeUC, StartTimeLC, PrevStartTimeValue)
        ' Starts refit of of StartTimes
        TimeStepSize = 0.1999999 * (PrevStartTimeValue(0) - StartTimeUC(0))
        CurrentStartTime(0) = StartTimeUC(0) + 0.0001
        ' Each candidate is applied to the solver before solving, so _bestSsqr belongs to that
        ' start time.
        _odeS.setFirstTimeStart(CurrentStartTime)
        _bestSsqr = _odeS.odeSolveOnce(_bestX)

        ' The first candidate gets the full preparatory DOE cascade and six support fits of
        ' growing length; later candidates start from the best parameters so far with shorter
        ' fits.
        odeMakeDOEstep(False, 3, 0.03, 100)
        odeRaiseProgressEvent("Preparatory fit step A", "prep-revKinOT_time", True)
        odeMakeDOEstep(False, 6, 0.01, 100)
        odeRaiseProgressEvent("Preparatory fit step A", "prep-revKinOT_time", True)
        odeMakeDOEstep(False, 9, 0.003, 100)
        odeRaiseProgressEvent("Preparatory fit step A", "prep-revKinOT_time", True)
        odeMakeDOEstep(False, 12, 0.001, 100)
        odeRaiseProgressEvent("Preparatory fit step A", "prep-revKinOT_time", True)
        odeMakeDOEstep(False, 6, 0.01, 100)
        odeRaiseProgressEvent("Preparatory fit step A", "prep-revKinOT_time", True)
        odeMakeDOEstep(False, 9, 0.003, 100)
        odeRaiseProgressEvent("Preparatory fit step A", "prep-revKinOT_time", True)
        odeMakeDOEstep(False, 12, 0.001, 100)
        odeRaiseProgressEvent("Preparatory fit step B", "prep-revKinOT_time", True)

        FitSupportReverseKinetics(40)
        FitSupportReverseKinetics(80)
        FitSupportReverseKinetics(160)
        FitSupportReverseKinetics(320)
        FitSupportReverseKinetics(320)
        FitSupportReverseKinetics(320)

        ' BestSsqr begins at Double.MaxValue, so the first candidate is always accepted and
        ' currentX receives its parameters.
        If _bestSsqr < BestSsqr Then
            BestSsqr = _bestSsqr
            BestStartTime = CurrentStartTime(0)
            _bestX.CopyTo(currentX, 0)
        End If
        ' Coarse scan; each candidate restarts from currentX, the best parameters found so far,
        ' not from the previous candidate's result.
        For i As Integer = 1 To 5
            CurrentStartTime(0) = StartTimeUC(0) + i * TimeStepSize
            _odeS.setFirstTimeStart(CurrentStartTime)
            currentX.CopyTo(_bestX, 0)
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            odeMakeDOEstep(False, 5, 0.0001, 100)
            FitSupportReverseKinetics(80)
            odeMakeDOEstep(False, 5, 0.0001, 100)
            FitSupportReverseKinetics(160)
            FitSupportReverseKinetics(320)
            If _bestSsqr < BestSsqr Then
                BestSsqr = _bestSsqr
                BestStartTime = CurrentStartTime(0)
                _bestX.CopyTo(currentX, 0)
            Else
                ' A candidate that does not improve stops the scan only from i = 3 on, so
                ' candidates 1 to 3 are always tried.
                If i > 2 Then
                    Exit For
                End If

            End If

        Next
        ' Each round centres a window of plus or minus 0.8 steps on the best start time, clipped
        ' to the bounds, and takes a fifth of it as the new step; e.g. best 14 with step 2 gives
        ' 12.4 to 15.6, step 0.64 and candidates 12.4, 13.04, 13.68, 14.32, 14.96. Unclipped, each
        ' round shrinks the step to 0.32 of the last.
        For k = 1 To 4
            LowBoundaryTime = Math.Max(BestStartTime - 0.8 * TimeStepSize, StartTimeUC(0))
            UpBoundaryTime = Math.Min(BestStartTime + 0.8 * TimeStepSize, PrevStartTimeValue(0))
            TimeStepSize = 0.2 * (UpBoundaryTime - LowBoundaryTime)
            CurrentStartTime(0) = BestStartTime
            _odeS.setFirstTimeStart(CurrentStartTime)
            currentX.CopyTo(_bestX, 0)
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
            FitSupportReverseKinetics(80)
            ' Same accept and early-stop rule as the coarse scan: a worse candidate ends the round
            ' only from i = 3 on.
            For i As Integer = 0 To 4
                CurrentStartTime(0) = LowBoundaryTime + i * TimeStepSize
                _odeS.setFirstTimeStart(CurrentStartTime)
                currentX.CopyTo(_bestX, 0)
                _bestSsqr = _odeS.odeSolveOnce(_bestX)
                odeMakeDOEstep(False, 5, 0.0001, 100)
                FitSupportReverseKinetics(80)
                odeMakeDOEstep(False, 5, 0.0001, 100)
                FitSupportReverseKinetics(160)
                FitSupportReverseKinetics(320)

                If _bestSsqr < BestSsqr Then
                    BestSsqr = _bestSsqr
                    BestStartTime = CurrentStartTime(0)
                    _bestX.CopyTo(currentX, 0)
                Else
                    If i > 2 Then
                        Exit For
                    End If
                End If
            Next
        Next
        CurrentStartTime(0) = BestStartTime
        _odeS.setFirstTimeStart(CurrentStartTime)
        currentX.CopyTo(_bestX, 0)
        _bestSsqr = _odeS.odeSolveOnce(_bestX)
        SyncLock _lockObject
            _displayCrvs = odeTargetFcnCrv(_fitCrvs)
        End SyncLock
        odeRaiseProgressEvent("Wrapping up fitting procedure...", "p2_final", False, True)
        odeErrorEstimate()
        odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)
        _isInProgress = False
        AddUnitToFitarguments()
        Dim fp As FitPerformance
        fp = CType(_fitProgress.Item(_fitProgress.Count - 1), FitPerformance)
        If Not _doAbort Then
            _hasConverged = True
            RaiseEvent Finished(_hasConverged, "Fitting procedure did converge | TimeForFit: " & _
                                      fp.time.TotalSeconds.ToString("0.000") & " s ")
        Else
            _hasConverged = False
            RaiseEvent Finished(_hasConverged, "Fitting procedure did not converge| TimeForFit: " & _
                                      fp.time.TotalSeconds.ToString("0.000") & " s ")
        End If

    End Function
    ''' <summary>
    ''' A bounded copy of the phase-two loop for the two FlexT reverse targets, run for at most
    ''' Cycles iterations from the current _bestX and solver start time. Unlike the full fits it
    ''' does no density switching, error estimate or result conversion, and it raises no Finished
    ''' event.
    ''' </summary>
    Private Function FitSupportReverseKinetics(ByVal Cycles As Integer) As Boolean
        Dim UnsuccessfulFlag As Boolean = False
        Dim FastMaxIterations As Integer
        Dim BFGS_InitialGuess As Double = -1.0
        Dim UseLowDensityFit As Boolean = True
        Dim LMMaxIterations As Double = 400.0
        Dim TotalChisqrDist As Double
        Dim RestartIterationCounter As Integer = 0
        Dim NextDOEIterationStep As Integer
        Dim bestX0 As Double()  'best unscaled Free parameters
        Dim bestX1 As Double()  'best unscaled Free parameters
        Dim bestX2 As Double()  'best unscaled Free parameters
        ReDim bestX0(_bestX.Length - 1)
        ReDim bestX1(_bestX.Length - 1)
        ReDim bestX2(_bestX.Length - 1)
        Dim previousChisq As Double
        Dim currentChisq As Double
        Dim NMSGain As Double
        Dim NegBIIterationStep As Integer
        Dim i As Integer
        Dim retVal As Double
        Dim BestBIvals() As Double
        ReDim BestBIvals(_bestX.Length - 1)
        _isInProgress = True 'Indicate that fit is in progress
        Dim firsttime As Date = Now
        ' initial state uses DBL fit
        TotalChisqrDist = _odeS.odeSolveOnce(_bestX)
        odeRaiseProgressEvent("Fit engine started: Phase one", "init", False, True)
        ' initializing stage [2- to be followed by either 3- or 4]
        Select Case _fitFunction
            Case targetfcn.ReverseKineticsOneOneFlexT
                odeMakeDOEstep(False, 9, 0.003, 100)
                odeMakeDOEstep(False, 12, 0.001, 100)
            Case targetfcn.ReverseKineticsOneTwoFlexT
                odeMakeDOEstep(False, 9, 0.003, 100)
                odeMakeDOEstep(False, 12, 0.001, 100)

            Case Else
                Throw New RMathException(RMathException.ExceptionType.InternalMathError, "Invalid fitfunction")
        End Select
        ' initialize for phase two
        _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, 0))
        ' Local counters and history restart on every call: bestX1 and bestX2 start all zero, so
        ' odeSlowFox first runs at i = 3, and LMMaxIterations is back to 400.
        For i = 1 To Cycles
            _currentIteration = i  ' for bckground processing
            previousChisq = _bestSsqr
            FastMaxIterations = 10
            TotalChisqrDist = _bestSsqr
            firsttime = Now
            If i > 2 Then
                odeSlowFox(bestX1, bestX2)
                previousChisq = _bestSsqr
            End If
            bestX1.CopyTo(bestX2, 0)
            _bestX.CopyTo(bestX1, 0)
            For DOIndex = 0 To _bestX.Length - 1
                If Math.Abs(_bestX(DOIndex)) < ISZERO Then
                    If _bestX(DOIndex) = 0 Then
                        _bestX(DOIndex) = ISZERO
                    Else
                        _bestX(DOIndex) = ISZERO * Math.Sign(_bestX(DOIndex))
                    End If
                End If
            Next
            If i >= NegBIIterationStep Then
                If _allowNegBI Then
                    _odeS.odeBIoptimize(_bestX, BestBIvals)
                    BestBIvals.CopyTo(_bestX, 0)
                    NegBIIterationStep = i
                Else
                    odeMakeDOEstep(True, 1, 0.1, 100)
                    NegBIIterationStep = NegBIIterationStep + 5
                End If
            End If
            If i >= NextDOEIterationStep Then
                odeMakeDOEstep(True, 3, 0.001, 100)
                NextDOEIterationStep = NextDOEIterationStep + 1 + CInt(Math.Round(i / 10.0))
                previousChisq = _bestSsqr
            End If


            ' slight improve
            currentChisq = _bestSsqr
            If TotalChisqrDist / _df * 0.99 - 0.001 < GetCHI2 Then
                solveLMxBI(LMMaxIterations, 20, False)
                LMMaxIterations /= 5
                previousChisq = _bestSsqr
            End If
            If TotalChisqrDist / _df * 0.99 - 0.001 < GetCHI2 Then
                If currentChisq - 0.05 < _bestSsqr Then
                    odeUpdateDerivative(False)
                    odeFollowDerivative(-0.1)
                    previousChisq = _bestSsqr
                    solveQN()
                    previousChisq = _bestSsqr
                    odeDOEonlyOnOffBmax(5, 0.001) ' make an off step for these crvs
                    _bestSsqr = _odeS.odeBIoptimize(_bestX, BestBIvals) ' optimize newly found X2
                    BestBIvals.CopyTo(_bestX, 0)
                    odeDOEonlyOnOffBmax(5, 0.001) ' you need to double optimize for whatever reason
                    _bestSsqr = _odeS.odeBIoptimize(_bestX, BestBIvals) ' optimize newly found X2
                    BestBIvals.CopyTo(_bestX, 0)
                    previousChisq = _bestSsqr
                End If
            End If
            NMSGain = -1.0
            If TotalChisqrDist / _df * 0.999 - 0.0001 < GetCHI2 Then
                NMSGain = _bestSsqr
                RestartIterationCounter = RestartIterationCounter + 1
                If BFGS_InitialGuess > 0 Then
                    BFGS_InitialGuess = odeNMS_iterate(Math.Min(250, 30 * (2 + _bestX.Length)), BFGS_InitialGuess * 3.0, False)
                Else
                    BFGS_InitialGuess = odeNMS_iterate(Math.Min(250, 30 * (2 + _bestX.Length)), LOCALSTEPMODDIVISOR, False)
                End If
                If RestartIterationCounter > 2 Then
                    NMSGain = NMSGain - _bestSsqr
                End If
                previousChisq = _bestSsqr
            End If
            _fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), GetCHI2, _bestX, _scaleX, i))
            retVal = (TotalChisqrDist - _bestSsqr) / Now.Subtract(firsttime).TotalSeconds
            odeRaiseProgressEvent("Finishing iteration", "p2_fiit", True)
            'Start trimming fitProgress:
            If _fitProgress.Count > 30 Then
                _fitProgress.RemoveRange(0, _fitProgress.Count - 30)
            End If
            ' Stops as soon as an iteration fails to cut the sum by more than 0.001%; from a
            ' starting sum of 100 the next must be below 99.999 for the loop to go on.
            If (TotalChisqrDist * 0.99999 < _bestSsqr) Then
                Exit For
            End If
            TotalChisqrDist = _bestSsqr
            ' Abort is checked only after the improvement test, at the end of a completed
            ' iteration.
            If UnsuccessfulFlag Or _doAbort Then Exit For
        Next i


    End Function
#End Region

End Class
