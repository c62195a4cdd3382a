Option Explicit On
Option Strict On


Imports rmathmc

Partial Public Class RMath


#Region " INIT & Allocation "

#End Region

#Region " DEFINES "

#End Region

#Region " NMS Debug tools "

    ''' <summary>
    ''' Large or tiny values switch to exponent notation: 2500 and 0.0005 are written with "e",
    ''' while 2.5 gets six fixed decimals.
    ''' </summary>
    Private Sub nms_printNode(ByVal myNode As NMS_node, ByVal extD As Double, Optional ByVal prestr As String = "SSQR")
        Dim pstr As String = prestr & " " & myNode.ssqr.ToString("0.00000") & " X "
        For jj As Integer = 0 To myNode.x.Length - 1
            If (myNode.x(jj) > 1000 Or myNode.x(jj) < 0.001) Then
                pstr = pstr & myNode.x(jj).ToString("e") & " "
            Else
                pstr = pstr & myNode.x(jj).ToString("0.000000") & " "
            End If
        Next
        pstr = pstr & " EXTDIST " & extD.ToString("0.0000")
    End Sub

#End Region

    ''' <summary>
    ''' Levenberg-Marquardt loop: builds a Gauss-Newton model from the jacobian of the square root
    ''' of the cost, solves the damped system, searches along multiples of that step, keeps any
    ''' improvement and adapts lambda from actual versus predicted reduction. Lambda is ByRef so the
    ''' caller gets the adapted value, and the loop runs up to maxiter+1 times because the test is
    ''' &lt;=.
    ''' </summary>
    Private Sub solveLM(ByRef lambda As Double, Optional ByVal maxiter As Integer = 20)
        Dim gotit As Boolean

        gotit = True
        'jac H is about 1
        Dim minH As Double = 0.25
        Dim hG As Double = 0.75
        Dim h, fOld, fNew As Double
        Dim jj, outIter, dimX, kk As Integer

        ' Multiples of the solved step, tried in order until one fails to lower the cost.
        Dim lmSteps() As Double = New Double() {0.5, 1.0, 1.5, 2.0, 4.0, 8.0}
        Dim h0 As Double

        dimX = _bestX.Length
        Dim myHESSian(,) As Double = New Double(dimX - 1, dimX - 1) {}
        Dim invHessian(,) As Double = New Double(dimX - 1, dimX - 1) {}
        Dim xFit(dimX - 1) As Double
        Dim invHessXfit(dimX - 1) As Double
        Dim bj(dimX - 1) As Double
        Dim jacobian(dimX - 1) As Double

        Dim myH_LM(dimX - 1, dimX - 1) As Double
        Dim myAmBj(dimX - 1, dimX - 1) As Double
        Dim invAMinv(dimX - 1, dimX - 1) As Double
        Dim xBest() As Double = New Double(_bestX.Length - 1) {}
        Dim xTest() As Double = New Double(_bestX.Length - 1) {}

        outIter = 0
        Do
            ' The model is rebuilt only after an accepted step; after a rejection the same
            ' matrices are reused with the larger lambda.
            If (gotit) Then
                With Me
                    LMjacobianDP(jacobian, True)
                    ArrayCross(jacobian, jacobian, myHESSian)
                    jacobian.CopyTo(xFit, 0)
                    ' Since d(cost)/dx = 2·sqrt(cost)·d(sqrt(cost))/dx, scaling the square-root
                    ' jacobian by sqrt(_bestSsqr) makes xFit half the cost gradient.
                    For jj = 0 To xFit.Length - 1
                        xFit(jj) = xFit(jj) * Math.Sqrt(_bestSsqr)
                    Next
                    ' Marquardt scaling uses only the diagonal of myHESSian; the off-diagonal
                    ' cells of myH_LM stay zero because only the diagonal is ever written.
                    For jj = 0 To myH_LM.GetLength(0) - 1
                        myH_LM(jj, jj) = myHESSian(jj, jj)
                        If (myH_LM(jj, jj) <= ISZERO) Then
                            myH_LM(jj, jj) = 1
                        End If
                    Next
                End With
            End If

            For jj = 0 To dimX - 1
                For kk = 0 To dimX - 1
                    myAmBj(jj, kk) = myHESSian(jj, kk) + lambda * myH_LM(jj, kk)
                Next
            Next

            ' bj is the damped step, so trial points are _bestX − h·bj.
            Solve_Ax_b(myAmBj, xFit, bj)

            ' Starting at MaxValue makes the first multiple always count. Example: costs 5, 4 and
            ' 4.5 at 0.5, 1 and 1.5 stop the search at 1.5, leaving fOld = 4 and xBest at the
            ' multiple 1.
            fOld = Double.MaxValue
            For jj = 0 To lmSteps.Length - 1
                h = lmSteps(jj)
                For kk = 0 To dimX - 1
                    xTest(kk) = _bestX(kk) - h * bj(kk)
                Next
                fNew = _odeS.odeSolveOnce(xTest)
                If Not (fNew < fOld) Then Exit For
                fOld = fNew
                xTest.CopyTo(xBest, 0)
            Next
            'first derivate
            MatrixTimesVector(myHESSian, bj, invHessXfit)
            h = 0
            For kk = 0 To dimX - 1
                ' Predicted reduction for a unit step under the quadratic model: cost(x − bj) ≈
                ' cost − 2·xFit·bj + bj·H·bj, giving bj·(2·xFit − H·bj).
                h = h + bj(kk) * (2 * xFit(kk) - invHessXfit(kk))
            Next
            ' h = bj-transposed (xFit-0.5(dX))= bj_trans*(0.5xFit+0.5xFit-dX)
            'fold = G(0) ; h = dG/dx(0) fnew = G(bj)
            h0 = (_bestSsqr - fOld) / h
            If (fOld < _bestSsqr) Then
                xBest.CopyTo(_bestX, 0)
                _bestSsqr = fOld
                gotit = True
            Else
                gotit = False
            End If
            ' Example: predicted 2 and actual 1.8 give h0 = 0.9, so lambda halves; actual 0.2
            ' gives 0.1, so lambda grows by 1.25. A NaN ratio fails the test and falls into the
            ' growth branch.
            If (h0 > 0) Then
                If (h0 > hG) Then
                    lambda = lambda * 0.5
                Else
                    If (h0 < minH) Then
                        lambda = lambda * 1.25
                    End If
                End If
            Else
                ' With no gain, the loop ends once lambda passes 10000; otherwise a ratio below
                ' −0.5 multiplies lambda by 10 and any other by 3.
                If (lambda > 10000) Then
                    Exit Do
                End If
                If (h0 < -0.5) Then
                    lambda = lambda * 10
                Else
                    lambda = lambda * 3
                End If
            End If
            odeRaiseProgressEvent("Working with iteration", "Ilm" & outIter.ToString, True)
            If (_doAbort) Then
                Exit Do
            End If

            outIter = outIter + 1
        Loop While outIter <= maxiter


    End Sub

    ''' <summary>
    ''' Same iteration as solveLM, with two differences: parameters absent from _nonBIIx get 100000
    ''' added to their damping entry, which strongly shrinks their step components, and the line
    ''' search reaches multiples up to 64.
    ''' </summary>
    Private Sub solveLMxBI(ByRef lambda As Double, Optional ByVal maxiter As Integer = 20, Optional ByVal RaiseEvents As Boolean = False)

        Dim gotit As Boolean

        gotit = True
        'jac H is about 1
        Dim minH As Double = 0.25
        Dim hG As Double = 0.75
        Dim h, fOld, fNew As Double
        Dim tlastprint As DateTime
        Dim jj, outIter, dimX, kk As Integer

        Dim lmSteps() As Double = New Double() {0.5, 1.0, 1.5, 2.0, 4.0, 8.0, 16, 32, 64}
        Dim h0 As Double

        tlastprint = Now

        dimX = _bestX.Length
        Dim myHESSian(,) As Double = New Double(dimX - 1, dimX - 1) {}
        Dim invHessian(,) As Double = New Double(dimX - 1, dimX - 1) {}
        Dim xFit(dimX - 1) As Double
        Dim invHessXfit(dimX - 1) As Double
        Dim bj(dimX - 1) As Double
        Dim jacobian(dimX - 1) As Double

        Dim myH_LM(dimX - 1, dimX - 1) As Double
        Dim myAmBj(dimX - 1, dimX - 1) As Double
        Dim invAMinv(dimX - 1, dimX - 1) As Double
        Dim xBest() As Double = New Double(_bestX.Length - 1) {}
        Dim xTest() As Double = New Double(_bestX.Length - 1) {}

        outIter = 0
        Do
            If (gotit) Then
                With Me

                    LMjacobianDP(jacobian, True)
                    ArrayCross(jacobian, jacobian, myHESSian)
                    jacobian.CopyTo(xFit, 0)
                    For jj = 0 To xFit.Length - 1
                        xFit(jj) = xFit(jj) * Math.Sqrt(_bestSsqr)
                    Next
                    For jj = 0 To myH_LM.GetLength(0) - 1
                        myH_LM(jj, jj) = myHESSian(jj, jj)
                        ' The addition is made before the ISZERO test, so only parameters listed
                        ' in _nonBIIx can fall back to a damping of 1.
                        If (Array.IndexOf(_nonBIIx, jj) < 0) Then
                            myH_LM(jj, jj) = myH_LM(jj, jj) + 100000
                        End If
                        If (myH_LM(jj, jj) <= ISZERO) Then
                            myH_LM(jj, jj) = 1
                        End If
                    Next

                End With
            End If

            For jj = 0 To dimX - 1
                For kk = 0 To dimX - 1
                    myAmBj(jj, kk) = myHESSian(jj, kk) + lambda * myH_LM(jj, kk)
                Next
            Next


            Solve_Ax_b(myAmBj, xFit, bj)

            fOld = Double.MaxValue
            For jj = 0 To lmSteps.Length - 1
                h = lmSteps(jj)
                For kk = 0 To dimX - 1
                    xTest(kk) = _bestX(kk) - h * bj(kk)
                Next
                fNew = _odeS.odeSolveOnce(xTest)
                If Not (fNew < fOld) Then Exit For
                fOld = fNew
                xTest.CopyTo(xBest, 0)
            Next
            'first derivate
            MatrixTimesVector(myHESSian, bj, invHessXfit)
            h = 0
            For kk = 0 To dimX - 1
                h = h + bj(kk) * (2 * xFit(kk) - invHessXfit(kk))
            Next
            ' h = bj-transposed (xFit-0.5(dX))= bj_trans*(0.5xFit+0.5xFit-dX)
            'fold = G(0) ; h = dG/dx(0) fnew = G(bj)
            h0 = (_bestSsqr - fOld) / h
            If (fOld < _bestSsqr) Then
                xBest.CopyTo(_bestX, 0)
                _bestSsqr = fOld
                gotit = True
            Else
                gotit = False
            End If
            If (h0 > 0) Then
                If (h0 > hG) Then
                    lambda = lambda * 0.5
                Else
                    If (h0 < minH) Then
                        lambda = lambda * 1.25
                    End If
                End If
            Else
                If (lambda > 10000) Then
                    Exit Do
                End If
                If (h0 < -0.5) Then
                    lambda = lambda * 10
                Else
                    lambda = lambda * 3
                End If
            End If
            odeRaiseProgressEvent("Working with iteration", "IlmXbi" & outIter.ToString, True)
            If (_doAbort) Then
                Exit Do
            End If

            outIter = outIter + 1
        Loop While outIter <= maxiter


    End Sub
    ''' <summary>
    ''' Calculates the jacobian for a point solve from the derivative of the solver object.
    ''' 
    ''' </summary>
    ''' <param name="jacobian">The vector of the jacobian</param>
    ''' <remarks>The rationale for calculating the jacobian is as follows. The likelihood is calculated
    ''' using the generated standard deviation for each data point as the variance for that data point:
    ''' (y-y(x))^2/sigma(x) -log(sigma(x)). Finally, this yields the standard chi2-minimum search with
    ''' the jacobians calculated as
    ''' 
    ''' H(a) a(u,v) = -2* Sum 1/sigma(x)^2 (y(xi)-y(xi))/[du][dv] )[dF(a)/da(du) dF(a)/da(dv)]
    ''' 
    ''' since a sigma ~ Sum(...) constant, the part with (y-yhat) can be ignored. It merely then approaches
    ''' 0 ~ in the case of very good descriptions (best) yhat = y.
    ''' </remarks>
    Private Sub LMjacobianDP(ByRef jacobian() As Double, Optional ByVal useSqrt As Boolean = False)
        ' The KineticsOneOneDL target has its own routine, and its result replaces the generic
        ' estimate.
        If (_fitFunction = targetfcn.KineticsOneOneDL) Then
            LMjacobianDP_DL(jacobian, useSqrt)
            Exit Sub
        End If

        Dim dh As Double
        Dim deriv_fh, deriv_f2h, second_deriv As Double
        Dim f1vect() As Double = New Double(_bestX.Length - 1) {}
        Dim f2vect() As Double = New Double(_bestX.Length - 1) {}
        Dim h As Double
        Dim jj As Integer

        ' h is the cost at _bestX; f1vect and f2vect receive one cost per parameter index, sampled
        ' at steps of DERFRACSTEP and 2·DERFRACSTEP.
        h = _odeS.odeSolveOnce(_bestX)
        _odeS.odeSolveDerivative(_bestX, f1vect, DERFRACSTEP, 0.0000001)
        _odeS.odeSolveDerivative(_bestX, f2vect, 2 * DERFRACSTEP, 0.0000001)

        ' The square-root form feeds the Gauss-Newton model in the LM solvers. The step adds
        ' 1e-7/x to the fraction; for x = 0.001, dh = 0.004 + 0.0001 = 0.0041.
        If (useSqrt) Then
            For jj = 0 To _bestX.Length - 1
                dh = DERFRACSTEP + 0.0000001 / _bestX(jj)
                deriv_fh = (Math.Sqrt(f1vect(jj)) - Math.Sqrt(h)) / dh
                deriv_f2h = (Math.Sqrt(f2vect(jj)) - Math.Sqrt(h)) / (2 * dh)
                second_deriv = (Math.Sqrt(f2vect(jj)) - Math.Sqrt(f1vect(jj))) / dh
                ' Three estimates are averaged. Example with dh = 0.1: sqrt costs 2.0, 2.1 and 2.2
                ' give 1, 1 and 1, so the average is 1.
                _dX(jj) = (deriv_fh + deriv_f2h + second_deriv) / 3
            Next
        Else
            For jj = 0 To _bestX.Length - 1
                deriv_fh = (f1vect(jj) - h) / DERFRACSTEP
                deriv_f2h = (f2vect(jj) - h) / (2 * DERFRACSTEP)
                second_deriv = (f2vect(jj) - f1vect(jj)) / DERFRACSTEP
                _dX(jj) = (deriv_fh + deriv_f2h + second_deriv) / 3
            Next
        End If
        ' The result also stays in _dX.
        _dX.CopyTo(jacobian, 0)

    End Sub

    ''' <summary>
    ''' Like LMjacobianDP, but for parameters listed by the fit argument named
    ''' FITARG_KIN_ONEONE_MTL_kt, the samples are replaced by costs at 12% and 24% relative
    ''' increases.
    ''' </summary>
    Private Sub LMjacobianDP_DL(ByRef jacobian() As Double, Optional ByVal useSqrt As Boolean = False)

        If (_fitFunction <> targetfcn.KineticsOneOneDL) Then Exit Sub

        Dim dh As Double
        Dim deriv_fh, deriv_f2h, second_deriv As Double
        Dim f1vect() As Double = New Double(_bestX.Length - 1) {}
        Dim f2vect() As Double = New Double(_bestX.Length - 1) {}
        Dim h As Double
        Dim jj As Integer
        Dim indexOfKon() As Integer
        Dim perc_step As Double
        Dim xtmp() As Double = New Double(_bestX.Length - 1) {}

        odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)

        ' An argument with this name must exist, since indexOfKon is used unconditionally below.
        For jj = 0 To _myFitArg.Length
            If (_myFitArg(jj).name.Equals(FITARG_KIN_ONEONE_MTL_kt)) Then
                ReDim indexOfKon(_myFitArg(jj).VariableIndices.Length - 1)
                _myFitArg(jj).VariableIndices.CopyTo(indexOfKon, 0)
                Exit For
            End If
        Next

        h = _odeS.odeSolveOnce(_bestX)
        _odeS.odeSolveDerivative(_bestX, f1vect, DERFRACSTEP, 0.0000001)
        _odeS.odeSolveDerivative(_bestX, f2vect, 2 * DERFRACSTEP, 0.0000001)

        perc_step = 0.12

        ' Only the listed indices are resampled; all other entries keep the values from
        ' odeSolveDerivative. Example: x = 0.5 is probed at 0.56 and 0.62.
        For jj = 0 To indexOfKon.Length - 1
            _bestX.CopyTo(xtmp, 0)
            xtmp(indexOfKon(jj)) = xtmp(indexOfKon(jj)) * (1 + perc_step)
            f1vect(indexOfKon(jj)) = _odeS.odeSolveOnce(xtmp)

            _bestX.CopyTo(xtmp, 0)
            xtmp(indexOfKon(jj)) = xtmp(indexOfKon(jj)) * (1 + 2 * perc_step)
            f2vect(indexOfKon(jj)) = _odeS.odeSolveOnce(xtmp)

        Next

        If (useSqrt) Then
            For jj = 0 To _bestX.Length - 1
                ' Listed parameters divide by perc_step, giving a change per relative change of x.
                ' Example: sqrt cost 2.0 at x and 2.06 at 1.12·x give 0.06/0.12 = 0.5.
                If (Array.IndexOf(indexOfKon, jj) >= 0) Then
                    dh = perc_step
                Else
                    dh = DERFRACSTEP + 0.0000001 / _bestX(jj)
                End If

                deriv_fh = (Math.Sqrt(f1vect(jj)) - Math.Sqrt(h)) / dh
                deriv_f2h = (Math.Sqrt(f2vect(jj)) - Math.Sqrt(h)) / (2 * dh)
                second_deriv = (Math.Sqrt(f2vect(jj)) - Math.Sqrt(f1vect(jj))) / dh
                _dX(jj) = (deriv_fh + deriv_f2h + second_deriv) / 3
            Next
        Else
            For jj = 0 To _bestX.Length - 1
                If (Array.IndexOf(indexOfKon, jj) >= 0) Then
                    dh = perc_step
                Else
                    dh = DERFRACSTEP
                End If
                deriv_fh = (f1vect(jj) - h) / dh
                deriv_f2h = (f2vect(jj) - h) / (2 * dh)
                second_deriv = (f2vect(jj) - f1vect(jj)) / dh
                _dX(jj) = (deriv_fh + deriv_f2h + second_deriv) / 3
            Next
        End If
        _dX.CopyTo(jacobian, 0)

    End Sub

    ''' <summary>
    ''' Quasi-Newton refinement for at least three parameters. Each pass probes the cost with joint
    ''' 0.4% increases of every triple and pair and keeps any improvement. It then builds a
    ''' curvature matrix from the averaged probes, mixes it with the Gauss-Newton matrix, inverts
    ''' the result and tries multiples of the step. At most four passes run, ending early when a
    ''' pass gains less than 0.1%.
    ''' </summary>
    Private Sub solveQN()

        Dim gotit As Boolean

        gotit = True
        Dim minH As Double = 0.25
        Dim hG As Double = 0.75

        Dim df1, s0 As Double
        Dim tlastprint As DateTime
        Dim strinf As String
        Dim jj, iOut, dimX, kk, linIter, jj1, kk1 As Integer

        Dim lmSteps() As Double = New Double() {1, 10, 100, 300, 1000, 3000, 10000, 30000}
        ' Step multiples tried along the quasi-Newton direction, from 0.01 to 960.
        Dim qnSteps() As Double = New Double() {0.01, 0.1, 0.3, 0.9, 1, 1.3, 2, 3, 5, 10, 30, 60, 120, 240, 480, 960}

        tlastprint = Now

        dimX = _bestX.Length
        If (dimX < 3) Then Exit Sub

        Dim myHESS(,) As Double = New Double(dimX - 1, dimX - 1) {}
        Dim invHess(,) As Double = New Double(dimX - 1, dimX - 1) {}
        Dim diffChess(,) As Double = New Double(dimX - 1, dimX - 1) {}

        ' One row per probe: columns 0–2 hold the varied indices (−1 when unused) and column 3
        ' holds the cost. For n = 3, one triple and three pairs fill 4 of the 17 rows; unused rows
        ' keep index 0 in all three columns, so they never match a pair (jj, kk) with kk > jj.
        Dim chessExper(10 + dimX * (dimX - 1) + dimX * (dimX - 1) * (dimX - 2), 3) As Double

        Dim xFit(dimX - 1) As Double
        Dim invHessXfit(dimX - 1) As Double
        Dim bj(dimX - 1) As Double
        Dim jacobian(dimX - 1) As Double

        Dim myH_LM(dimX - 1, dimX - 1) As Double
        Dim myAmBj(dimX - 1, dimX - 1) As Double
        Dim invAMinv(dimX - 1, dimX - 1) As Double
        Dim xBest() As Double = New Double(_bestX.Length - 1) {}
        Dim xx() As Double = New Double(_bestX.Length - 1) {}

        Dim nxChess As Integer
        Dim chessD As Double

        'create chessExper
        For jj = 0 To chessExper.GetLength(0) - 1
            ' Only upper cells of the first three rows become −1; every row used by a probe is
            ' overwritten below.
            For kk = jj + 1 To chessExper.GetLength(1) - 1
                chessExper(jj, kk) = -1
            Next
        Next

        ' The plain-cost jacobian; its squared entries form the diagonal of diffChess on the first
        ' pass.
        LMjacobianDP(jacobian)
        linIter = 1

        Do
            ' Cost at the start of the pass, for the 0.1% stopping test.
            s0 = _bestSsqr
            'check central jacobian for all  dF/dx(i)(j) to determine sense of next da direction
            nxChess = 0
            ' Each improving probe is adopted at once, so later probes start from the updated
            ' point. For n = 4 the triples are (0,1,2), (0,1,3), (0,2,3) and (1,2,3).
            For jj = 0 To _bestX.Length - 3
                For kk = jj + 1 To _bestX.Length - 2
                    For kk1 = kk + 1 To _bestX.Length - 1
                        _bestX.CopyTo(xx, 0)
                        xx(jj) = xx(jj) * 1.004  '0.4% increase in X[jj]
                        xx(kk) = xx(kk) * 1.004
                        xx(kk1) = xx(kk1) * 1.004
                        chessExper(nxChess, 0) = jj
                        chessExper(nxChess, 1) = kk
                        chessExper(nxChess, 2) = kk1
                        chessExper(nxChess, 3) = _odeS.odeSolveOnce(xx)
                        If (chessExper(nxChess, 3) < _bestSsqr) Then
                            _bestSsqr = chessExper(nxChess, 3)
                            xx.CopyTo(_bestX, 0)
                        End If
                        nxChess = nxChess + 1 'examining the 3x3 matrix of G(a1,a1) G(a1,a2) G(a2,a1) G(a2,a2) - matrix
                    Next
                Next
            Next
            odeRaiseProgressEvent("Working with iteration", "IqnChesA" & linIter.ToString, True)

            ' Pair probes store −1 in column 2, so the match test below uses only their two
            ' indices.
            For jj = 0 To _bestX.Length - 1
                For kk = jj + 1 To _bestX.Length - 1
                    _bestX.CopyTo(xx, 0)
                    xx(jj) = xx(jj) * 1.004  '0.4% increase in X[jj]
                    xx(kk) = xx(kk) * 1.004
                    chessExper(nxChess, 0) = jj
                    chessExper(nxChess, 1) = kk
                    chessExper(nxChess, 2) = -1
                    chessExper(nxChess, 3) = _odeS.odeSolveOnce(xx)
                    If (chessExper(nxChess, 3) < _bestSsqr) Then
                        _bestSsqr = chessExper(nxChess, 3)
                        xx.CopyTo(_bestX, 0)
                    End If
                    nxChess = nxChess + 1 'examining the 3x3 matrix of G(a1,a1) G(a1,a2) G(a2,a1) G(a2,a2) - matrix
                Next
            Next
            odeRaiseProgressEvent("Working with iteration", "IqnChesB" & linIter.ToString, True)

            'do a matrix analysis
            For jj = 0 To _bestX.Length - 1
                For kk = jj + 1 To _bestX.Length - 1
                    chessD = 0
                    nxChess = 0
                    For jj1 = 0 To chessExper.GetLength(0) - 1
                        If ((Math.Abs(chessExper(jj1, 0) - jj) < 0.0001 Or Math.Abs(chessExper(jj1, 1) - jj) < 0.0001 Or Math.Abs(chessExper(jj1, 2) - jj) < 0.0001) _
                            AndAlso (Math.Abs(chessExper(jj1, 0) - kk) < 0.0001 Or Math.Abs(chessExper(jj1, 1) - kk) < 0.0001 Or Math.Abs(chessExper(jj1, 2) - kk) < 0.0001)) Then
                            chessD = chessD + chessExper(jj1, 3)
                            nxChess = nxChess + 1
                        End If
                    Next
                    diffChess(jj, kk) = (chessD / nxChess - _bestSsqr) / DERFRACSTEP / 1.414
                    diffChess(kk, jj) = diffChess(jj, kk)
                Next
                diffChess(jj, jj) = jacobian(jj) * jacobian(jj)
            Next jj

            'best jacobian is now given for the quasi newton method
            For iOut = 0 To 1
                LMjacobianDP(jacobian, True)
                ArrayCross(jacobian, jacobian, myHESS)
                For jj = 0 To dimX - 1
                    For kk = 0 To dimX - 1
                        myHESS(jj, kk) = 0.5 * (myHESS(jj, kk) + diffChess(jj, kk))
                    Next
                Next

                MatrixInverse(myHESS, invHess)
                MatrixTimesVector(invHess, jacobian, bj)

                _bestX.CopyTo(xBest, 0)
                'v(i+1)=v(i)-Hchess(inv)*jacobian d(cost)/da(jj)
                For kk1 = 0 To qnSteps.Length - 1
                    df1 = qnSteps(kk1)
                    strinf = "Search direction "
                    For jj = 0 To dimX - 1
                        xx(jj) = xBest(jj) - df1 * bj(jj)
                        strinf = strinf & (-df1 * bj(jj)).ToString("0.0000000") & " "
                    Next
                    If (chessD < _bestSsqr) Then
                        _bestSsqr = chessD
                        xx.CopyTo(_bestX, 0)
                    End If
                    odeRaiseProgressEvent("Working with iteration", "IqnLS" & linIter.ToString & ":" & iOut.ToString & ":" & kk1.ToString, True, False)
                Next
            Next


            ' Example: with s0 = 10, a best cost of 9.995 is above 9.99, so refinement stops.
            If (_bestSsqr > 0.999 * s0) Then
                Exit Do
            End If
            linIter = linIter + 1
        Loop Until linIter > 4

    End Sub


End Class
