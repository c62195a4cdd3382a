Option Strict Off
Imports System.Math
Partial Public Class RMath

#Region "Class Scoped Variables"
    Private _fitStart As Date
    ''' <summary>
    ''' FitPerformance snapshots in fit order; ContinueFit compares only the last two.
    ''' </summary>
    Private _fitProgress As ArrayList

    Private _displayCrvs As ArrayList

    Private _isInProgress As Boolean
    Private _doAbort As Boolean
    Private _hasConverged As Boolean
    Private _abortMsg As String
#End Region

#Region "Fitting"
    ''' <summary>
    ''' Relative perturbation for forward differences: a parameter x is probed at
    ''' x*(1+0.004*_stepModifyerPw), or at x*1.004 for raw derivatives.
    ''' </summary>
    ' DERFRACSTEP (0.004) is declared once, in RMath.12.vb.

    ''' <summary>
    ''' Share of the previous gradient mixed into each line-search direction: 1.5% old against 98.5%
    ''' new.
    ''' </summary>
    Private Const LM_BLEND As Double = 0.015
    ''' <summary>
    ''' Upper bound for _stepModifyerPw; the same 100 also sets display densification, a ContinueFit
    ''' threshold and the growth exponent in testDOEtable.
    ''' </summary>
    Private Const MAXSTEPMODIFYER As Double = 100
    ''' <summary>
    ''' After a line search stops on a worse point, GrowFactor is divided by this, so the next pass
    ''' starts 20 times smaller.
    ''' </summary>
    Private Const LOCALSTEPMODDIVISOR As Double = 20

    ''' <summary>
    ''' Base of the geometric growth factor used when extending the best design-table step.
    ''' </summary>
    Private Const SMALLGROWSTEP As Double = 1.1

    Private Sub FitAsync()
        Dim converged As Boolean = False
        _lastEventTime = Now

        Dim i, j, numSteps, nextInsertmode, nextProgressIteration As Integer
        Dim statusText As String

        Try
            'handle Kinetic Fitting separate
            If (Me._fitFunction = targetfcn.KineticsOneOne Or Me._fitFunction = targetfcn.KineticsOneOneDissociationOnly) Then
                ' Kinetic models use their own routines and return here without running the loop
                ' below; exceptions from these first two reach the outer Catch and set _abortMsg,
                ' while the later branches show them in a message box and then set it themselves.
                FitAsyncClassicKinetics()
                Return
            ElseIf (Me._fitFunction = targetfcn.KineticsOneOneDL) Then
                FitAsyncDLKinetics()
                Return
            ElseIf (Me._fitFunction = targetfcn.KineticsOneOneDP Or Me._fitFunction = targetfcn.KineticsOneOneCMP Or Me._fitFunction = targetfcn.KineticsBivalent Or Me._fitFunction = targetfcn.KineticsOneOneSelfCMP Or Me._fitFunction = targetfcn.KineticsOneTwo Or Me._fitFunction = targetfcn.KineticsOneOneMB) Then
                Try
                    FitAsyncKinetics()
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    _abortMsg = "Aborted by exception" & vbCrLf & ex.ToString
                End Try
                Return
            ElseIf (Me._fitFunction = targetfcn.ReverseKineticsOneOne Or Me._fitFunction = targetfcn.ReverseKineticsOneTwo) Then
                'handle fitting of reverse kinetics with or without fitting individual steptimes
                Try
                    FitAsyncReverseKinetics(False)
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    _abortMsg = "Aborted by exception" & vbCrLf & ex.ToString
                End Try
                Return
            ElseIf (Me._fitFunction = targetfcn.ReverseKineticsOneOneFlexT Or Me.FitFunction = targetfcn.ReverseKineticsOneTwoFlexT) Then
                Try
                    FitAsyncReverseKinetics(True)
                Catch ex As Exception
                    MsgBox(ex.ToString)
                    _abortMsg = "Aborted by exception" & vbCrLf & ex.ToString
                End Try
                Return
            End If

            _fitStart = Now
            _isInProgress = True

            ' Coarse start: four design-table rounds with steplen 0.1 before any gradient work.
            Me.makeDOEstep(_myFitArg, _fitCrvs, False, 4, 0.1)

            nextProgressIteration = 4
            nextInsertmode = 1

            ' i is still 0 here, so the first snapshot records the state after the initial design
            ' step as iteration 0.
            Me._fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), Me.GetCHI2, Me._bestX, Me._scaleX, i))
            For i = 1 To 5000
                ' All the i < 500 tests catch the same cases, so numSteps is 8 for the first 499
                ' iterations and 30 afterwards.
                If i < 500 Then
                    numSteps = 8
                ElseIf i < 500 Then
                    numSteps = 12
                ElseIf i < 500 Then
                    numSteps = 16
                ElseIf i < 500 Then
                    numSteps = 20
                Else
                    numSteps = 30
                End If
                ' nextInsertmode starts at 1 and is set to i while i < 10, so iterations 1 to 9
                ' each run an eight-round fine design step; from iteration 10 a single-round
                ' coarse step runs every fourth iteration (10, 14, 18, ...). Fewer gradient passes
                ' follow these iterations.
                If (i >= nextInsertmode) Then
                    If i < 10 Then
                        Me.makeDOEstep(_myFitArg, _fitCrvs, False, 8, 0.01)
                        nextInsertmode = i
                        numSteps = numSteps - 4
                    Else
                        Me.makeDOEstep(_myFitArg, _fitCrvs, True, 1, 0.1)
                        nextInsertmode = i + 4
                        numSteps = numSteps - 2
                    End If
                Else
                    ' Otherwise every iteration divisible by 3 adds a three-round fine design
                    ' step, e.g. 12 and 15 but not 13.
                    If CInt(Math.Round(i / 3)) = (i / 3) Then
                        Me.makeDOEstep(_myFitArg, _fitCrvs, False, 3, 0.01)
                        numSteps = numSteps - 2
                    End If
                End If
                ' Runs numSteps+1 gradient passes; each updates _dX, possibly adopting an
                ' improving probe, then line-searches along it.
                For j = 0 To numSteps
                    Me.updateDerivative(_myFitArg, _fitCrvs, False)
                    Me.followDerivative(_myFitArg, _fitCrvs)
                Next
                ' The test is strict, so snapshots fall on iterations 5, 14, 23, ...; convergence
                ' is only checked at these points.
                If i > nextProgressIteration Then
                    Me._fitProgress.Add(New FitPerformance(Now.Subtract(_fitStart), Me.GetCHI2, Me._bestX, Me._scaleX, i))
                    If ContinueFit() = False Then converged = True
                    nextProgressIteration = i + 8


                    ' Events are throttled to one per half second, but a converged iteration
                    ' always reports.
                    If Now.Subtract(_lastEventTime).TotalSeconds > 0.5 Or converged Or i >= 5000 Then
                        _lastEventTime = Now
                        statusText = "Finishing iteration [" & i.ToString & "] chi2=" & Me.GetCHI2.ToString("0.00000") & " | pwf"
                        SyncLock _lockObject
                            ' Rebuilds the fitted curves at the current arguments under the lock
                            ' because other threads read _outCrvs.
                            _outCrvs = TargetFcnCrv(_myFitArg, _fitCrvs)
                        End SyncLock
                        RaiseEvent Progress(i, Me.GetCHI2, statusText)
                    End If
                End If
                If converged Or _doAbort Then Exit For
            Next

            SyncLock _lockObject
                For Each CRV As CurveXYC In _outCrvs
                    Dim newCRV As New CurveXYC
                    ' Short curves get denser copies for plotting: each gap receives
                    ' floor(100/(n+1))+1 evenly spaced x values, so n = 9 gives 11 per gap over 8
                    ' gaps, 88 points without the last x. y and c come from the left point of each
                    ' gap until the TargetFcnCrv result replaces the list.
                    If CRV.x.Length < 100 Then
                        Dim dx As Integer = Math.Floor(MAXSTEPMODIFYER / (CRV.x.Length + 1)) + 1
                        newCRV.subSetID = CRV.subSetID
                        For j = 0 To CRV.x.Length - 2
                            For k = 0 To dx - 1
                                newCRV.Add(CRV.x(j) + k / dx * (CRV.x(j + 1) - CRV.x(j)), CRV.y(j), CRV.c(j))
                            Next
                        Next
                    Else
                        ' Curves with 100 or more points are copied unchanged.
                        newCRV.CopyFrom(CRV)
                    End If
                    _displayCrvs.Add(newCRV)
                Next
                _displayCrvs = Me.TargetFcnCrv(_myFitArg, _displayCrvs)
            End SyncLock

            ' Errors are computed at _bestX, then best values and errors are written back into the
            ' arguments.
            Me.errorEstimate(_myFitArg, _fitCrvs)
            Me.vectorIntoArgument(_myFitArg, _bestX, _errVec)

            ' Cleared before Finished is raised, so handlers see the fit as no longer running.
            _isInProgress = False

            Me.AddUnitToFitarguments()

            ' A fit stopped through _doAbort reports not converged even if ContinueFit had just
            ' returned False.
            If converged And Not _doAbort Then
                _hasConverged = True
                RaiseEvent Finished(_hasConverged, "Fitting procedure did converge")
            Else
                _hasConverged = False
                RaiseEvent Finished(_hasConverged, "Fitting procedure did not converge")
            End If
        Catch ex As Threading.ThreadAbortException
            ' This handler neither clears _isInProgress nor raises Finished; only _abortMsg
            ' records why the fit stopped.
            _abortMsg = "Aborted by user"
            Exit Sub
        Catch ex As Exception
            _abortMsg = "Aborted by exception" & vbCrLf & ex.ToString
            _isInProgress = False
            _hasConverged = False
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Estimates per-parameter errors at _bestX. A raw updateDerivative leaves
    ''' (Ssq(x*1.004)-Ssq(x))/0.004 in _dX, and dividing by DERFRACSTEP again gives the change per
    ''' squared relative step. C is filled from delta paired with itself, its off-diagonal entries
    ''' halved, then inverted.
    ''' </summary>
    Private Sub errorEstimate(ByVal myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList)
        Dim Cinv(,) As Double
        Dim errConst, delta(_bestX.Length - 1) As Double
        Dim C(_bestX.Length - 1, _bestX.Length - 1) As Double
        updateDerivative(myFitArg, myCurveArrayList, True)
        _dX.CopyTo(delta, 0)
        For i = 0 To delta.Length - 1
            delta(i) = delta(i) / DERFRACSTEP
        Next

        ArrayCross(delta, delta, C)

        'mess with the diagonal as to avoid cholesky-decomposition in matrixInverse to fail
        For i = 0 To delta.Length - 1
            For j = 0 To delta.Length - 1
                If i <> j Then
                    C(i, j) = 0.5 * C(i, j)
                End If
            Next
        Next

        MatrixInverse(C, Cinv)

        For i = 0 To _bestX.Length - 1
            ' Error i is sqrt(_bestSsqr/_df*Cinv(i,i)/_df). A zero _df or a failed inverse gives
            ' Infinity or NaN, and then the error falls back to 1024 times the value, e.g. 512 for
            ' 0.5.
            errConst = Sqrt(_bestSsqr / _df * Cinv(i, i) / _df)
            If Double.IsInfinity(errConst) Or Double.IsNaN(errConst) Then errConst = 1024 * _bestX(i)
            _errVec(i) = errConst
        Next

    End Sub
    ''' <summary>
    ''' Decides whether to continue by comparing the two latest snapshots, returning True while
    ''' fewer than two exist. It also lowers _stepModifyerPw as progress slows, so a stall first
    ''' shrinks the steps before the fit stops.
    ''' </summary>
    Private Function ContinueFit() As Boolean
        If Me._fitProgress.Count < 2 Then Return True

        Dim diffX() As Double
        Dim diffY As Double
        Dim test1stop, test2stop, test3stop As Boolean
        Dim lastPerf, currentPerf As FitPerformance

        currentPerf = CType(_fitProgress(_fitProgress.Count - 1), FitPerformance)
        lastPerf = CType(_fitProgress(_fitProgress.Count - 2), FitPerformance)

        ' Relative change in chi2; a negative value means improvement.
        diffY = (currentPerf.chi2 - lastPerf.chi2) / lastPerf.chi2

        ReDim diffX(currentPerf.x.Length - 1)
        test1stop = True
        test2stop = True
        test3stop = True


        For i = 0 To diffX.Length - 1
            ' Relative change per parameter, measured against the older snapshot.
            diffX(i) = (currentPerf.x(i) - lastPerf.x(i)) / lastPerf.x(i)
            ' test2stop survives only if every parameter moved by at most 1e-9 relative, since
            ' 100·|diffX| must stay at or below 1e-7.
            If Abs(MAXSTEPMODIFYER * diffX(i)) > 0.0000001 Then test2stop = False
            ' Cleared for every parameter, so test1stop stays True only when there are no
            ' parameter slots.
            test1stop = False
            ' Signed test: test3stop holds when no parameter grew by more than 1e-6 relative,
            ' decreases included.
            If diffX(i) > 0.000001 Then test3stop = False
        Next

        ' Slow chi2 progress (under 0.01%) or no parameter increasing shrinks the step multiplier
        ' by 20%, floored at 0.00001.
        If Abs(diffY) < 0.0001 Or test3stop Then
            _stepModifyerPw = Math.Max(0.00001, _stepModifyerPw * 0.8)
        End If
        ' A chi2 change under 0.001% stops the fit.
        If Abs(diffY) < 0.00001 Then Return False
        ' With parameters frozen, stopping needs the multiplier already below 0.00002, otherwise
        ' it shrinks again; starting from 1 that takes 49 shrinks (0.8^49 ≈ 1.8e-5).
        If test1stop Or test2stop Then
            If _stepModifyerPw < 0.00002 Then
                If test1stop Then
                End If
                Return False
            Else
                _stepModifyerPw = Math.Max(0.00001, _stepModifyerPw * 0.8)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Forward-difference gradient around _bestX: each slot is scaled by (1+frac) in turn, and
    ''' _dX(i) is the change in sum of squares divided by frac, i.e. per relative change. Example: x
    ''' = 2 with frac 0.004 probes 2.008; if the sum rises from 10 to 10.02, _dX is 5. Arguments are
    ''' left at the last probe.
    ''' </summary>
    Private Function updateDerivative(ByVal myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList, Optional ByVal returnRaw As Boolean = False) As Boolean
        Dim frac As Double

        If returnRaw Then
            frac = DERFRACSTEP
        Else
            frac = DERFRACSTEP * _stepModifyerPw
        End If

        ' Saves the old gradient for the blend in followDerivative before it is overwritten.
        _dX.CopyTo(_lastdX, 0)

        Dim deltaX(_bestX.Length - 1) As Double
        Dim newX(_bestX.Length - 1), newY, baseY, localSsqr As Double
        ' Tracks the best probe, so a probe that beats _bestSsqr can be kept as the new best.
        localSsqr = _bestSsqr

        vectorIntoArgument(myFitArg, _bestX)
        baseY = TargetFcnSsqr(myFitArg, myCurveArrayList)
        Dim deltaSsqr = 0.0

        For i = 0 To _bestX.Length - 1
            ' Each probe starts from a fresh copy of _bestX, so only slot i differs.
            _bestX.CopyTo(deltaX, 0)
            If Abs(deltaX(i)) < ISZERO Then deltaX(i) = If(deltaX(i) < 0, -ISZERO, ISZERO)
            deltaX(i) = deltaX(i) * (1 + frac)
            vectorIntoArgument(myFitArg, deltaX)
            newY = TargetFcnSsqr(myFitArg, myCurveArrayList)
            _dX(i) = (newY - baseY) / frac
            deltaSsqr += _dX(i) ^ 2

            If newY < localSsqr Then
                localSsqr = newY
                deltaX.CopyTo(newX, 0)
            End If
        Next

        ' Raw mode, used by errorEstimate, leaves _dX unnormalized and never changes _bestX.
        If returnRaw Then
        Else
            ' Non-raw mode adopts the best probe and scales _dX to unit length, so step size comes
            ' from followDerivative rather than from the gradient magnitude.
            deltaSsqr = Sqrt(deltaSsqr)
            If localSsqr < _bestSsqr Then
                _bestSsqr = localSsqr
                newX.CopyTo(_bestX, 0)
            End If
            For i = 0 To _bestX.Length - 1
                _dX(i) = _dX(i) / deltaSsqr
            Next
        End If

        Return True
    End Function
    ''' <summary>
    ''' Runs five line searches down the blended gradient from _bestX. Each starts with a per-slot
    ''' step of 1e-5·_stepModifyerPw·GrowFactor·x, proportional to the parameter's own value, and
    ''' multiplies it by 2·GrowFactor after every move, stopping at the first point that does not
    ''' lower the sum of squares.
    ''' </summary>
    Private Function followDerivative(ByRef myFitArg() As FitArgument, ByVal myCurveArrayList As ArrayList) As Boolean
        Dim i, k As Integer
        Dim tempX(_bestX.Length - 1) As Double

        Dim GrowFactor As Double = 1.2
        ' More steps are allowed when the multiplier is small: 1 gives 30+9 = 39, 0.00001 gives
        ' 129, 100 gives 30.
        Dim NumSteps As Integer = 30 + CInt(Math.Floor(10.0 / (0.1 + _stepModifyerPw)))

        Dim newY As Double

        For j = 0 To 4
            For i = 0 To _dX.Length - 1
                _blenddX(i) = _dX(i) * (1 - LM_BLEND) + _lastdX(i) * LM_BLEND
                _blenddX(i) = _blenddX(i) * 0.00001 * _stepModifyerPw * GrowFactor * _bestX(i)
            Next

            _bestX.CopyTo(tempX, 0)

            For i = 0 To NumSteps
                For k = 0 To tempX.Length - 1
                    tempX(k) = tempX(k) - _blenddX(k)
                    ' The first pass grows the step 2.4 times per move; after a failure GrowFactor
                    ' is 0.06, so later passes shrink it to 0.12 per move and refine near the new
                    ' best.
                    _blenddX(k) = _blenddX(k) * 2 * GrowFactor
                Next
                vectorIntoArgument(myFitArg, tempX)
                newY = TargetFcnSsqr(myFitArg, myCurveArrayList)
                ' Only strictly lower sums are accepted; the first worse point ends the pass
                ' without moving _bestX.
                If newY < _bestSsqr Then
                    _bestSsqr = newY
                    tempX.CopyTo(_bestX, 0)
                Else
                    GrowFactor = GrowFactor / LOCALSTEPMODDIVISOR
                    Exit For
                End If
            Next

            ' Only the first pass adapts the multiplier: i > 10 (at least 11 accepted moves, or
            ' NumSteps+1 when none failed) grows it by 1.5, and a failure on move 0 or 1 cuts it
            ' to 0.67.
            If j = 0 Then
                If i > 10 Then
                    _stepModifyerPw = Math.Min(MAXSTEPMODIFYER, _stepModifyerPw * 1.5)
                ElseIf i < 2 Then
                    _stepModifyerPw = Math.Max(0.00001, _stepModifyerPw * 0.67)
                End If
            End If
        Next

        ' Leaves the arguments at _bestX, since the last trial may have been rejected.
        vectorIntoArgument(myFitArg, _bestX)

        Return True
    End Function
    ''' <summary>
    ''' Design-of-experiments search: each of nSteps rounds takes a slot ordering from
    ''' getDOEindexVec and tests it in blocks taken from the end of localindex. Each block gets a
    ''' table built by getDOEaddTable from the block size and steplen, which testDOEtable then
    ''' evaluates.
    ''' </summary>
    Private Function makeDOEstep(ByRef myFitArg() As FitArgument, ByVal myCurvearrayList As ArrayList, ByVal AllowSingle As Boolean, ByVal nSteps As Integer, Optional ByVal steplen As Double = 0.01) As Boolean
        Dim indexVec(), localindex() As Integer
        Dim localStepOK As Boolean = True
        Dim localStep(), localSsqr As Double
        Dim internalDOE As New ArrayList
        Dim k, l, numTests As Integer

        localSsqr = _bestSsqr

        For i = 0 To nSteps - 1
            ReDim localStep(_bestX.Length - 1)
            ReDim localindex(_bestX.Length - 1)
            localStepOK = True
            ' k counts the slots not yet tested in this round and shrinks along with localindex.
            k = localindex.Length

            ' First block size: 1 for an AllowSingle first round, all slots when fewer than 4,
            ' half of them for 4 to 11, and 7 for 12 or more.
            If i = 0 And AllowSingle Then
                Me.getDOEindexVec(localindex, 0) ' only 1 test step in the beginning
                numTests = 1
            ElseIf localindex.Length < 4 Then
                Me.getDOEindexVec(localindex, 0) 'straight test of all one-by-one
                numTests = localindex.Length
            ElseIf localindex.Length < 12 Then
                Me.getDOEindexVec(localindex, i)
                numTests = Math.Floor(localindex.Length * 0.5)
            Else
                Me.getDOEindexVec(localindex, i) 'A subset of arg.Length
                numTests = 7
            End If
            Do While (localStepOK)
                ReDim indexVec(numTests - 1)
                For l = 0 To numTests - 1
                    indexVec(l) = localindex(localindex.Length - 1 - l)
                Next
                ' Drops the block just used, so the next block comes from the new end.
                ReDim Preserve localindex(localindex.Length - numTests - 1)
                Me.getDOEaddTable(numTests, internalDOE, steplen)
                Me.testDOEtable(myFitArg, myCurvearrayList, internalDOE, indexVec)

                k = k - numTests
                ' Later blocks hold single slots in the last round, otherwise 7 while more than 12
                ' remain, 5 while more than 8, then all the rest. With 10 slots in a middle round
                ' that is 5 then 5, and k = 0 ends the round; in the last round the remaining 5 go
                ' one at a time.
                If i = nSteps - 1 Then
                    numTests = 1
                ElseIf k > 12 Then
                    numTests = 7
                ElseIf k > 8 Then
                    numTests = 5
                Else
                    numTests = localindex.Length
                End If

                If k = 0 Then
                    localStepOK = False
                    Exit Do
                End If
            Loop
        Next


        ' testDOEtable leaves the arguments at its last trial, so this restores _bestX.
        Me.vectorIntoArgument(myFitArg, _bestX)
        Return True
    End Function
    ''' <summary>
    ''' Tries each table row on the slots in indexvec: slot indexvec(k) becomes x·(1+growStep(k)). A
    ''' strictly lower sum of squares is adopted at once, so later rows start from the updated
    ''' _bestX.
    ''' </summary>
    Private Sub testDOEtable(ByRef myFitArg() As FitArgument, ByVal myCurvearrayList As ArrayList, ByVal myDOEtable As ArrayList, ByVal indexvec() As Integer)
        Dim newY, newSsqr, worstSsqr As Double
        Dim growStep(), localBestX(_bestX.Length - 1) As Double
        Dim bestDOEentry, worstEntry As Integer
        Dim j, k As Integer

        ' Any sum of squares exceeds -1, so the first row always sets the initial worst.
        worstSsqr = -1
        'store best guess so far 
        For i = 0 To myDOEtable.Count - 1
            _bestX.CopyTo(localBestX, 0)
            growStep = CType(myDOEtable(i), Double())
            'create new X vector

            For k = 0 To indexvec.Length - 1
                newY = _bestX(indexvec(k)) * growStep(k)
                localBestX(indexvec(k)) += newY
            Next
            vectorIntoArgument(myFitArg, localBestX)
            newSsqr = TargetFcnSsqr(myFitArg, myCurvearrayList)
            If newSsqr < _bestSsqr Then
                _bestSsqr = newSsqr
                localBestX.CopyTo(_bestX, 0)
                bestDOEentry = i
            End If
            If newSsqr > worstSsqr Then
                worstSsqr = newSsqr
                worstEntry = i
            End If
        Next

        ' Mirrors the worst row by negating its array in place; the same array is then appended,
        ' so the stored row and the new row both hold the mirrored step.
        growStep = CType(myDOEtable(worstEntry), Double())
        For i = 0 To growStep.Length - 1
            growStep(i) = -growStep(i)
        Next

        myDOEtable.Add(growStep)

        ' localBestX is not reloaded here, so the mirrored step is added to the last row's trial
        ' vector.
        For k = 0 To indexvec.Length - 1
            newY = _bestX(indexvec(k)) * growStep(k)
            localBestX(indexvec(k)) += newY
        Next
        vectorIntoArgument(myFitArg, localBestX)
        newSsqr = TargetFcnSsqr(myFitArg, myCurvearrayList)
        If newSsqr < _bestSsqr Then
            _bestSsqr = newSsqr
            localBestX.CopyTo(_bestX, 0)
            bestDOEentry = myDOEtable.Count - 1
        End If
        ' bestDOEentry starts at 0 and only receives row indices, so the first row is extended
        ' even when no row improved.
        If bestDOEentry < 0 Then Exit Sub

        'Try to continue to grow the best combination found
        _bestX.CopyTo(localBestX, 0)
        growStep = CType(myDOEtable(bestDOEentry), Double())

        ' Keeps moving along the chosen row with multipliers (1.1+j/100)^j, giving 1.11, 1.2544,
        ' about 1.443 and so on. Each increment is based on the updated _bestX, and the loop stops
        ' at the first worse point or after 100 moves.
        For j = 1 To 100
            For k = 0 To indexvec.Length - 1
                newY = _bestX(indexvec(k)) * growStep(k)
                localBestX(indexvec(k)) += newY * (SMALLGROWSTEP + j / MAXSTEPMODIFYER) ^ j
            Next
            vectorIntoArgument(myFitArg, localBestX)
            newSsqr = TargetFcnSsqr(myFitArg, myCurvearrayList)
            If newSsqr < _bestSsqr Then
                _bestSsqr = newSsqr
                localBestX.CopyTo(_bestX, 0)
            Else
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes a flat vector into the arguments in array order: a Global argument takes one slot in
    ''' fitVariable(0), Local and PerSet take one slot per fitVariable element, Constant takes none.
    ''' argument2vector uses the same order, so the two must change together. errorMeasures and
    ''' VariableIndices are resized to match fitVariable, and VariableIndices records each element's
    ''' slot.
    ''' </summary>
    Private Function vectorIntoArgument(ByRef myFitArg() As FitArgument, ByVal x() As Double, ByVal err() As Double) As Boolean
        Dim i As Integer
        Dim index As Integer = 0

        For ARG = 0 To myFitArg.Length - 1
            ReDim Preserve myFitArg(ARG).errorMeasures(myFitArg(ARG).fitVariable.Length - 1)
            ReDim Preserve myFitArg(ARG).VariableIndices(myFitArg(ARG).fitVariable.Length - 1)
            If myFitArg(ARG).argumentType = FitArgument.FitArgumentType.Global Then
                myFitArg(ARG).fitVariable(0) = x(index)
                myFitArg(ARG).errorMeasures(0) = err(index)
                myFitArg(ARG).VariableIndices(0) = index
                index += 1
            ElseIf myFitArg(ARG).argumentType = FitArgument.FitArgumentType.Local Then
                For i = 0 To myFitArg(ARG).fitVariable.Length - 1
                    myFitArg(ARG).fitVariable(i) = x(index)
                    myFitArg(ARG).errorMeasures(i) = err(index)
                    myFitArg(ARG).VariableIndices(i) = index
                    index += 1
                Next
            ElseIf myFitArg(ARG).argumentType = FitArgument.FitArgumentType.PerSet Then
                For i = 0 To myFitArg(ARG).fitVariable.Length - 1
                    myFitArg(ARG).fitVariable(i) = x(index)
                    myFitArg(ARG).errorMeasures(i) = err(index)
                    myFitArg(ARG).VariableIndices(i) = index
                    index += 1
                Next
            ElseIf myFitArg(ARG).argumentType = FitArgument.FitArgumentType.Constant Then
                'do nothing
            Else
                ' Any other argument type aborts the whole transfer.
                Throw New RMathException(RMathException.ExceptionType.InvalidArgumentType)
            End If

        Next
        Return True
    End Function
    Private Function vectorIntoArgument(ByRef myFitArg() As FitArgument, ByVal x() As Double) As Boolean
        ' Used for every trial; it also writes the current _errVec, so errors go with whichever
        ' vector was written last.
        Return vectorIntoArgument(myFitArg, x, _errVec)
    End Function
    ''' <summary>
    ''' Gathers values into a preallocated x in the same slot order as vectorIntoArgument; x is
    ''' filled but never resized.
    ''' </summary>
    Private Function argument2vector(ByVal myFitArg() As FitArgument, ByRef x() As Double) As Boolean
        Dim i As Integer
        Dim index As Integer = 0
        For ARG = 0 To myFitArg.Length - 1
            If myFitArg(ARG).argumentType = FitArgument.FitArgumentType.Global Then
                x(index) = myFitArg(ARG).fitVariable(0)
                index += 1
            ElseIf myFitArg(ARG).argumentType = FitArgument.FitArgumentType.Local Then
                For i = 0 To myFitArg(ARG).fitVariable.Length - 1
                    x(index) = myFitArg(ARG).fitVariable(i)
                    index += 1
                Next
            ElseIf myFitArg(ARG).argumentType = FitArgument.FitArgumentType.PerSet Then
                For i = 0 To myFitArg(ARG).fitVariable.Length - 1
                    x(index) = myFitArg(ARG).fitVariable(i)
                    index += 1
                Next
            ElseIf myFitArg(ARG).argumentType = FitArgument.FitArgumentType.Constant Then
                'do nothing
            Else
                Throw New RMathException(RMathException.ExceptionType.InvalidArgumentType)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Same gathering, plus each argument's scale repeated for every slot it owns.
    ''' </summary>
    Private Function argument2vector(ByVal myFitArg() As FitArgument, ByRef x() As Double, ByRef scale() As Double) As Boolean
        Dim i As Integer
        Dim index As Integer = 0
        For ARG = 0 To myFitArg.Length - 1
            If myFitArg(ARG).argumentType = FitArgument.FitArgumentType.Global Then
                x(index) = myFitArg(ARG).fitVariable(0)
                scale(index) = myFitArg(ARG).scale
                index += 1
            ElseIf myFitArg(ARG).argumentType = FitArgument.FitArgumentType.Local Then
                For i = 0 To myFitArg(ARG).fitVariable.Length - 1
                    x(index) = myFitArg(ARG).fitVariable(i)
                    scale(index) = myFitArg(ARG).scale
                    index += 1
                Next
            ElseIf myFitArg(ARG).argumentType = FitArgument.FitArgumentType.PerSet Then
                For i = 0 To myFitArg(ARG).fitVariable.Length - 1
                    x(index) = myFitArg(ARG).fitVariable(i)
                    scale(index) = myFitArg(ARG).scale
                    index += 1
                Next
            ElseIf myFitArg(ARG).argumentType = FitArgument.FitArgumentType.Constant Then
                'do nothing
            Else
                Throw New RMathException(RMathException.ExceptionType.InvalidArgumentType)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Builds one line of names and scaled values: values above 0.001 use four decimals, while
    ''' smaller ones, zero and negatives use exponent format. Scale 1000 with 0.5 gives 500.0000,
    ''' and -2 gives -2.000000e+000. Constant arguments are included.
    ''' </summary>
    Private Function argumentToString(ByVal myFitArg() As FitArgument) As String
        Dim outstring As String = "> "
        Dim i As Integer
        For Each fA As FitArgument In myFitArg
            outstring = outstring & fA.name & " "
            For i = 0 To fA.fitVariable.Length - 1
                If fA.scale * fA.fitVariable(i) > 0.001 Then
                    outstring = outstring & (fA.scale * fA.fitVariable(i)).ToString("0.0000") & " "
                Else
                    outstring = outstring & (fA.scale * fA.fitVariable(i)).ToString("e") & " "
                End If
            Next
        Next
        Return outstring
    End Function
#End Region

End Class
