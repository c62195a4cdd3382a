Imports System.Math
Imports Microsoft.VisualBasic.ControlChars

Imports Microsoft.Win32


Partial Public Class RMath

    ' MAXSTEPMODIFYER (100.0) is declared once, in RMath.3.vb.
    ' DERFRACSTEP_INCFAC (30.0) is declared once, in RMath.8.vb.

    ''' <summary>
    ''' Runs up to N outer iterations. Each one probes the sum of squares with every triple and pair
    ''' of varied parameters raised together, turns the probes into an estimated Hessian, inverts
    ''' it, and line-searches along the inverse times the gradient. It needs _bestX, _nonBIIx and
    ''' _odeS set beforehand. It stops early when a whole iteration lowers _bestSsqr by less than
    ''' 0.1%.
    ''' </summary>
    Private Sub solveQNxBI(ByVal N As Integer)

        Dim inrc, jnrc As Integer


        Dim upperLimit As Double = 0.75
        Dim lowerlimit As Double = 0.25



        Dim ssqr, bestSsqr As Double

        Dim bestIt As Integer = 0

        Dim logStr As String

        Dim iTarget As Integer

        Dim CGstepSeries() As Double = {1.0, 10.0, 100.0, 300.0, _
        1000.0, 3000.0, 10000.0, 30000.0}
        ' Multipliers of the Newton direction, tried in this order. Failures at the first three
        ' are tolerated; from index 3 on, the first multiplier that does not improve ends the
        ' search.
        Dim LSstepSeries() As Double = {0.3, 0.9, 1.0, 1.1, 1.3, 2.0, _
        3.0, 5.0, 10.0, 30.0, 60.0}


        Dim SSQRaverage As Double

        Dim StepListX(), ssqrList(,), ssqrListDiagonalExcluded(,), CGStepList(,), bestCGstepList() As Double

        Dim phaseFirst As Boolean = True

        Dim StartTime As Date

        Dim NFnc As Integer

        Dim DerivativeList() As Double


        Dim GSdirection() As Double
        Dim lastGSdirection() As Double
        Dim pDirection() As Double
        Dim Vdirection() As Double
        Dim dX(,) As Double
        Dim nextX() As Double
        Dim lastM(,) As Double
        Dim vt() As Double
        Dim gradient As Double

        Dim Hessian(,) As Double
        Dim Hinvers(,) As Double
        Dim refInd As Integer

        StartTime = Now


        ' Work arrays are sized either by the full parameter count (_bestX.Length) or by the
        ' varied count P (_nonBIIx.Length); mixing the two sizes changes which entries a loop
        ' reaches.
        ReDim DerivativeList(_bestX.Length - 1)
        ReDim Hessian(_nonBIIx.Length - 1, _nonBIIx.Length - 1), Hinvers(_nonBIIx.Length - 1, _nonBIIx.Length - 1)
        ReDim GSdirection(_nonBIIx.Length - 1), pDirection(_bestX.Length - 1)
        ReDim Vdirection(_nonBIIx.Length - 1), lastGSdirection(_nonBIIx.Length - 1)
        ReDim StepListX(_nonBIIx.Length - 1)
        ReDim vt(_bestX.Length - 1)
        ReDim nextX(_bestX.Length - 1)
        ReDim bestCGstepList(_bestX.Length - 1)
        ReDim ssqrListDiagonalExcluded(_nonBIIx.Length - 1, _nonBIIx.Length - 1)
        ReDim CGStepList(_nonBIIx.Length - 1, _nonBIIx.Length - 1)
        ReDim lastM(_nonBIIx.Length - 1, _nonBIIx.Length - 1)
        ReDim dX(_nonBIIx.Length - 1, _nonBIIx.Length - 1)

        ' One row per probe. Columns 0-2 hold positions in _nonBIIx, with -1 in column 2 for pair
        ' probes, and column 3 holds the sum of squares. With P=4 the array has 11+12+24=47 rows,
        ' but only 4 triples plus 6 pairs are filled.
        ReDim ssqrList(10 + _nonBIIx.Length * (_nonBIIx.Length - 1) + _nonBIIx.Length * (_nonBIIx.Length - 1) * (_nonBIIx.Length - 2), 3)
        For inrc = 0 To ssqrList.GetLength(0) - 1
            For jnrc = inrc + 1 To ssqrList.GetLength(1) - 1
                ssqrList(inrc, jnrc) = -1.0
            Next jnrc
        Next inrc


        ' Fills DerivativeList with one value per full parameter. The next loop copies into
        ' StepListX only the varied entries, placed at their position in _nonBIIx.
        LMjacobianDP(DerivativeList, True)

        logStr = "Steepest descent: "
        For iTarget = 0 To DerivativeList.Length - 1
            refInd = Array.LastIndexOf(_nonBIIx, iTarget)
            If refInd >= 0 Then StepListX(refInd) = DerivativeList(iTarget)
            logStr &= (-DerivativeList(iTarget)).ToString("0.0000000") & " "
        Next iTarget


        ' bestSsqr snapshots _bestSsqr at the start of the iteration so the exit test can measure
        ' the iteration's total improvement.
        For iSolveNrc As Integer = 1 To N

            bestSsqr = _bestSsqr
            NFnc = 0

            ' Triple probes cover every combination i<j<k of varied positions; P=4 gives (0,1,2),
            ' (0,1,3), (0,2,3) and (1,2,3). A probe that beats the best is adopted at once, so
            ' later probes start from the moved _bestX.
            For indexI As Integer = 0 To _nonBIIx.Length - 3
                For indexJ As Integer = indexI + 1 To _nonBIIx.Length - 2
                    For indexK As Integer = indexJ + 1 To _nonBIIx.Length - 1
                        _bestX.CopyTo(nextX, 0)
                        nextX(_nonBIIx(indexI)) *= (1.0 + DERFRACSTEP)
                        nextX(_nonBIIx(indexJ)) *= (1.0 + DERFRACSTEP)
                        nextX(_nonBIIx(indexK)) *= (1.0 + DERFRACSTEP)
                        If NFnc > ssqrList.GetLength(0) - 1 Then NFnc += 0
                        ssqrList(NFnc, 0) = indexI
                        ssqrList(NFnc, 1) = indexJ
                        ssqrList(NFnc, 2) = indexK
                        ' odeSolveOnce returns the sum of squares for the given full parameter
                        ' vector.
                        ssqrList(NFnc, 3) = _odeS.odeSolveOnce(nextX)
                        If ssqrList(NFnc, 3) < _bestSsqr Then
                            _bestSsqr = ssqrList(NFnc, 3)
                            nextX.CopyTo(_bestX, 0)
                            logStr = indexI.ToString & ":" & indexJ.ToString & ":" & indexK.ToString
                        End If
                        NFnc += 1
                    Next indexK
                Next indexJ
            Next indexI

            odeRaiseProgressEvent("Working with iteration", "IqnXbiChesA" & iSolveNrc.ToString, True)
            ' Pair probes continue filling rows from where the triples stopped. Column 2 is -1, so
            ' in the averaging pass a pair row matches only its own two positions.
            For indexI As Integer = 0 To _nonBIIx.Length - 1
                For indexJ As Integer = indexI + 1 To _nonBIIx.Length - 1
                    _bestX.CopyTo(nextX, 0)
                    nextX(_nonBIIx(indexI)) *= (1.0 + DERFRACSTEP)
                    nextX(_nonBIIx(indexJ)) *= (1.0 + DERFRACSTEP)
                    ssqrList(NFnc, 0) = indexI
                    ssqrList(NFnc, 1) = indexJ
                    ssqrList(NFnc, 2) = -1.0
                    ssqrList(NFnc, 3) = _odeS.odeSolveOnce(nextX)
                    If ssqrList(NFnc, 3) < _bestSsqr Then
                        _bestSsqr = ssqrList(NFnc, 3)
                        nextX.CopyTo(_bestX, 0)
                        logStr = indexI.ToString & ":" & indexJ.ToString
                    End If
                    NFnc += 1
                Next indexJ
            Next indexI

            odeRaiseProgressEvent("Working with iteration", "IqnXbiChesB" & iSolveNrc.ToString, True)

            ' For each pair (i,j), the sum of squares is averaged over every filled row that
            ' contains both positions in any column. With P=4, pair (0,1) matches (0,1,2), (0,1,3)
            ' and the pair row itself, three rows. Unfilled rows hold only zeros and never contain
            ' j≥1.
            For indexI As Integer = 0 To _nonBIIx.Length - 1
                For indexJ As Integer = indexI + 1 To _nonBIIx.Length - 1
                    SSQRaverage = 0.0
                    ' NFnc is reused here as the match count. It is at least 1 for every pair,
                    ' because the pair's own probe row always matches.
                    NFnc = 0
                    For iStep As Integer = 0 To ssqrList.GetLength(0) - 1
                        ' Positions are stored as Double, so they are compared with a 0.0001
                        ' tolerance instead of equality.
                        If Abs(ssqrList(iStep, 0) - indexI) < 0.0001 Or
                            Abs(ssqrList(iStep, 1) - indexI) < 0.0001 Or
                            Abs(ssqrList(iStep, 2) - indexI) < 0.0001 Then
                            If Abs(ssqrList(iStep, 0) - indexJ) < 0.0001 Or
                                Abs(ssqrList(iStep, 1) - indexJ) < 0.0001 Or
                                Abs(ssqrList(iStep, 2) - indexJ) < 0.0001 Then
                                SSQRaverage += ssqrList(iStep, 3)
                                NFnc += 1
                            End If
                        End If
                    Next iStep
                    ' Off-diagonal estimate: the averaged sum of squares minus the current
                    ' _bestSsqr, divided by DERFRACSTEP and by 1.414. Average 10.2 and best 10.0
                    ' give 0.2/0.004/1.414 ≈ 35.36. _bestSsqr may already have been lowered by the
                    ' probes themselves.
                    ssqrListDiagonalExcluded(indexI, indexJ) = ((SSQRaverage / NFnc - _bestSsqr) / _
                        DERFRACSTEP / 1.414)
                    ' Mirrored so the matrix passed to MatrixInverse is symmetric.
                    ssqrListDiagonalExcluded(indexJ, indexI) = ssqrListDiagonalExcluded(indexI, indexJ)
                Next indexJ
                ' The diagonal uses products of DerivativeList entries from the most recent
                ' LMjacobianDP call, not probe data.
                ssqrListDiagonalExcluded(indexI, indexI) = DerivativeList(_nonBIIx(indexI)) * DerivativeList(_nonBIIx(indexI))
            Next indexI

            ' Pass 0 uses the probe matrix alone. Passes 1 and 2 recompute the gradient at the
            ' current _bestX and average the probe matrix with the gradient outer product,
            ' 0.5*(g·gᵀ + S).
            For IqnRuter As Integer = 0 To 2

                If IqnRuter = 0 Then
                    For indexI As Integer = 0 To _nonBIIx.Length - 1
                        For indexJ As Integer = 0 To _nonBIIx.Length - 1
                            Hessian(indexI, indexJ) = ssqrListDiagonalExcluded(indexI, indexJ)
                        Next indexJ
                    Next indexI

                Else
                    LMjacobianDP(DerivativeList, True)
                    For iTarget = 0 To DerivativeList.Length - 1
                        refInd = Array.LastIndexOf(_nonBIIx, iTarget)
                        If refInd >= 0 Then StepListX(refInd) = DerivativeList(iTarget)
                    Next iTarget
                    ' ArrayCross reallocates Hessian to P×P and fills entry (i,j) with
                    ' StepListX(i)*StepListX(j).
                    ArrayCross(StepListX, StepListX, Hessian)
                    For indexI As Integer = 0 To _nonBIIx.Length - 1
                        For indexJ As Integer = 0 To _nonBIIx.Length - 1
                            Hessian(indexI, indexJ) = 0.5 * (Hessian(indexI, indexJ) + ssqrListDiagonalExcluded(indexI, indexJ))
                        Next indexJ
                    Next indexI
                End If


                ' Inverts through QR. The Boolean result, which is False when a column
                ' degenerates, is not checked here, so a near-singular Hessian still yields a
                ' direction built from the ISZERO substitutions.
                MatrixInverse(Hessian, Hinvers)

                ' GSdirection is reallocated to StepListX's length, the varied count P, and holds
                ' one product per varied position.
                MatrixTimesVector(Hinvers, StepListX, GSdirection)


                ' Anchor of the line search: every step is measured from this copy of _bestX, even
                ' after _bestX improves during the search.
                _bestX.CopyTo(bestCGstepList, 0)

                For StepRuter As Integer = 0 To LSstepSeries.Length - 1

                    gradient = LSstepSeries(StepRuter)
                    logStr = "Search direction "

                    ' moves X then does line optimization along search direction

                    For indexI As Integer = 0 To pDirection.Length - 1
                        ' Spreads the P-long direction over the full parameter vector, with zero
                        ' for parameters that are not varied.
                        refInd = Array.LastIndexOf(_nonBIIx, indexI)
                        If refInd >= 0 Then pDirection(indexI) = GSdirection(refInd) Else pDirection(indexI) = 0.0
                    Next indexI


                    For indexI As Integer = 0 To pDirection.Length - 1
                        ' Candidate = anchor − multiplier × direction. An anchor of 2.0, a
                        ' direction of 0.5 and a multiplier of 1.3 give 1.35.
                        nextX(indexI) = bestCGstepList(indexI) - gradient * pDirection(indexI)

                        logStr &= (-gradient * pDirection(indexI)).ToString("0.0000000") & " "


                    Next indexI

                    ' odeBIoptimize returns the sum of squares for the candidate and writes an
                    ' adjusted vector into vt. Copying vt back means an adopted point includes
                    ' those adjustments.
                    ssqr = _odeS.odeBIoptimize(nextX, vt)
                    vt.CopyTo(nextX, 0)

                    If ssqr < _bestSsqr Then
                        _bestSsqr = ssqr
                        nextX.CopyTo(_bestX, 0)
                    Else
                        ' Steps 0-2 (0.3, 0.9, 1.0) may fail without ending the search. From 1.1
                        ' upward, the first non-improving multiplier leaves the loop.
                        If StepRuter > 2 Then Exit For
                    End If

                    ' The progress tag encodes the iteration, the pass and the step index.
                    odeRaiseProgressEvent("Working with iteration", "IqnXbiLS" & iSolveNrc.ToString & ":" & IqnRuter.ToString & ":" & StepRuter.ToString, True, False)
                Next StepRuter

            Next IqnRuter

            ' Exit when the iteration's relative gain is below 0.1%: starting at 100 and ending at
            ' 99.95 gives 99.95 > 99.9, so the loop stops.
            If _bestSsqr > bestSsqr * 0.999 Then
                Exit For
            End If

        Next iSolveNrc
    End Sub


    ''' <summary>
    ''' Shorthand for four outer iterations.
    ''' </summary>
    Private Sub solveQNxBI()

        solveQNxBI(4)

    End Sub

    ''' <summary>
    ''' Loops over x's length, so y must be at least as long as x.
    ''' </summary>
    Private Function ArrayDot(ByVal x() As Double, ByVal y() As Double) As Double

        Dim i As Integer
        Dim z As Double = 0.0
        For i = 0 To x.Length - 1
            z += x(i) * y(i)
        Next i

        ArrayDot = z

    End Function

    ''' <summary>
    ''' XY is reallocated to x.Length × y.Length and filled with x(i)*y(j); any matrix passed in is
    ''' replaced.
    ''' </summary>
    Private Sub ArrayCross(ByVal x() As Double, ByVal y() As Double, ByRef XY(,) As Double)
        Dim i, j As Integer
        ReDim XY(x.Length - 1, y.Length - 1)
        For i = 0 To x.Length - 1
            For j = 0 To y.Length - 1
                XY(i, j) = x(i) * y(j)
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Euclidean length: the square root of the sum of squared entries.
    ''' </summary>
    Private Function ArrayNorm(ByVal x() As Double) As Double
        Dim i As Integer
        Dim z As Double = 0.0
        For i = 0 To x.Length - 1
            z += x(i) * x(i)
        Next i

        ArrayNorm = Math.Sqrt(z)

    End Function

    ''' <summary>
    ''' Factors M = QR with GramSchmidtQR, inverts R by reducing the augmented matrix [R | I], then
    ''' returns R⁻¹·Qᵀ, using Qᵀ as Q's inverse for orthonormal Q. A non-square M throws. The return
    ''' value is GramSchmidtQR's flag.
    ''' </summary>
    Private Function MatrixInverse(ByVal M(,) As Double, ByRef Minverse(,) As Double) As Boolean
        Dim NQsquared, j, k, indexi As Integer
        Dim factor As Double

        Dim Dim2 As Integer

        Dim R23big(,), Q23big(,), Q23bigT(,) As Double
        Dim converged As Boolean


        Dim Minvtimes(,), MinvInit(,) As Double

        NQsquared = M.GetLength(0)
        Dim2 = M.GetLength(1)

        If NQsquared <> Dim2 Then
            Throw New RMathException(RMathException.ExceptionType.InternalMathError, _
                "Inverse of non-sqare matrix does not exist")
        End If

        ReDim R23big(NQsquared - 1, Dim2 - 1)
        ReDim Q23big(NQsquared - 1, Dim2 - 1)
        ReDim Q23bigT(NQsquared - 1, Dim2 - 1)
        ReDim MinvInit(NQsquared - 1, Dim2 - 1)
        ReDim Minverse(NQsquared - 1, Dim2 - 1)

        converged = GramSchmidtQR(M, Q23big, R23big)

        MatrixTranspose(Q23big, Q23bigT)

        Dim nColsTxT As Integer = 2 * Dim2

        ' Augmented N×2N matrix: R on the left, the identity placed on the right in the loop
        ' below.
        ReDim Minvtimes(NQsquared - 1, nColsTxT - 1)


        For j = 0 To NQsquared - 1
            For k = 0 To Dim2 - 1
                Minvtimes(j, k) = R23big(j, k)
            Next k
            Minvtimes(j, j + Dim2) = 1.0
        Next j


        ' solve R * Minv = 1 by back substitution
        For j = NQsquared - 1 To 0 Step -1
            ' R is upper triangular, so rows are processed bottom-up. Each row is divided by its
            ' pivot, then column j is cleared from the rows above it, leaving the identity on the
            ' left.
            factor = Minvtimes(j, j)
            For k = 0 To Dim2 + Dim2 - 1
                Minvtimes(j, k) /= factor
            Next k

            For indexi = j - 1 To 0 Step -1
                factor = -Minvtimes(indexi, j)
                For k = 0 To Dim2 + Dim2 - 1
                    Minvtimes(indexi, k) += factor * Minvtimes(j, k)
                Next k
            Next indexi
        Next j
        ' now the unity matrix is on the left and the inverse on the right

        For j = 0 To NQsquared - 1
            For k = 0 To Dim2 - 1
                MinvInit(j, k) = Minvtimes(j, k + Dim2)
            Next k
        Next j

        ' The right half now holds R⁻¹; multiplying it by Qᵀ gives the inverse of M.
        MatrixTimesMatrix(MinvInit, Q23bigT, Minverse)

        Return converged

    End Function

    ''' <summary>
    ''' p is reallocated to v's length and accumulated with +=, relying on ReDim zero-filling. Rows
    ''' beyond M's row count stay zero. v must be at least as long as M has rows and columns.
    ''' </summary>
    Private Sub MatrixTimesVector(ByVal M(,) As Double, ByVal v() As Double, ByRef p() As Double)
        Dim indexI, indexJ As Integer

        Dim Dim1, Dim2 As Integer

        Dim1 = M.GetLength(0)
        Dim2 = M.GetLength(1)

        ReDim p(v.Length - 1)

        For indexI = 0 To Dim1 - 1
            For indexJ = 0 To Dim2 - 1
                p(indexI) += M(indexI, indexJ) * v(indexJ)
            Next indexJ
        Next indexI

    End Sub

    ''' <summary>
    ''' P is reallocated to zeros as Dim1i×Dim2k. The inner sum runs over M1's column count, so M2
    ''' needs at least that many rows.
    ''' </summary>
    Private Sub MatrixTimesMatrix(ByVal M1(,) As Double, ByVal M2(,) As Double, ByRef P(,) As Double)

        Dim indexI, indexK, j As Integer
        Dim Dim1i, Dim2i, Dim1k, Dim2k As Integer

        Dim1i = M1.GetLength(0)
        Dim2i = M1.GetLength(1)

        Dim1k = M2.GetLength(0)
        Dim2k = M2.GetLength(1)


        ReDim P(Dim1i - 1, Dim2k - 1)

        For indexI = 0 To Dim1i - 1
            For indexK = 0 To Dim2k - 1
                For j = 0 To Dim2i - 1
                    P(indexI, indexK) += M1(indexI, j) * M2(j, indexK)
                Next j
            Next indexK
        Next indexI

    End Sub

    ''' <summary>
    ''' MT is allocated with M's own shape, which equals the transposed shape when M is square.
    ''' </summary>
    Private Sub MatrixTranspose(ByVal M(,) As Double, ByRef MT(,) As Double)


        Dim indexI, indexJ As Integer
        Dim Dim1, Dim2 As Integer

        Dim1 = M.GetLength(0)
        Dim2 = M.GetLength(1)

        ReDim MT(Dim1 - 1, Dim2 - 1)

        For indexI = 0 To Dim1 - 1
            For indexJ = 0 To Dim2 - 1
                MT(indexJ, indexI) = M(indexI, indexJ)
            Next indexJ
        Next indexI

    End Sub


    ''' <summary>
    ''' A must be square and match b's length. After factoring A = QR, R·x = Qᵀ·b is solved from the
    ''' last row upward. The returned flag is GramSchmidtQR's result, not a check of the solution.
    ''' </summary>
    Private Function Solve_Ax_b(ByVal A(,) As Double, ByVal b() As Double, ByRef x() As Double) As Boolean


        ' this sub solve the problem A * x = b by doing a QR factorization
        ' on A the solution x is then Q R * x = b ==> x = R_inverse Q_transpose * b

        ' for now just assume x is dimension b

        Dim RxSum As Double

        ' first of all we do a QR factorization

        Dim N As Integer
        Dim Qbig(,), Rbig(,), QbigT(,) As Double
        Dim Qb() As Double
        Dim j, k As Integer
        Dim converged As Boolean

        Dim ARows, AColumns As Integer

        ARows = A.GetLength(0)
        AColumns = A.GetLength(1)

        ReDim Rbig(ARows - 1, AColumns - 1)
        ReDim Qbig(ARows - 1, AColumns - 1)
        ReDim QbigT(ARows - 1, AColumns - 1)

        ReDim Qb(ARows - 1)


        converged = GramSchmidtQR(A, Qbig, Rbig)

        ' then we solve by back substition R * x = qT * b

        MatrixTranspose(Qbig, QbigT)

        MatrixTimesVector(QbigT, b, Qb)

        ReDim x(b.Length - 1)

        N = b.Length

        ' The last unknown depends only on the last row: x(N−1) = Qb(N−1)/R(N−1,N−1).
        x(N - 1) = Qb(N - 1) / Rbig(N - 1, N - 1)
        For j = N - 2 To 0 Step -1
            RxSum = 0.0
            For k = j + 1 To N - 1
                RxSum += Rbig(j, k) * x(k)
            Next k
            ' Each earlier unknown subtracts the already-solved terms to its right before dividing
            ' by its diagonal entry.
            x(j) = (Qb(j) - RxSum) / Rbig(j, j)
        Next j

        Solve_Ax_b = converged

    End Function

    ''' <summary>
    ''' Orthogonalizes A's columns in scratch. Each column i has its projections onto the
    ''' already-processed columns j&lt;i removed, using its updated values each time. The columns
    ''' are then normalized into Q, and R = QᵀA. Q must be preallocated by the caller. Returns False
    ''' when any column's norm falls below ISZERO.
    ''' </summary>
    Private Function GramSchmidtQR(ByVal A(,) As Double, ByRef Q(,) As Double, ByRef R(,) As Double) As Boolean

        ' we now need to generate a Q23 matrix, assume alle elements of R23 are known

        ' the A matrix is N * N

        Dim W() As Double, RestY As Double
        Dim Wdotji As Double
        Dim Wdotj As Double

        Dim i, j, k As Integer
        Dim Dim1 As Integer
        Dim Dim2 As Integer

        Dim scratch(,), q0(,) As Double

        GramSchmidtQR = True

        Dim1 = A.GetLength(0)
        Dim2 = A.GetLength(1)

        ReDim W(Dim1 - 1)
        ReDim scratch(Dim1 - 1, Dim2 - 1)
        ReDim q0(Dim1 - 1, Dim2 - 1)

        ' just copy the values from A to scratch
        For i = 0 To Dim1 - 1
            For j = 0 To Dim2 - 1
                scratch(i, j) = A(i, j) + 0.0
            Next j
        Next i

        ' scratch(i,j) refers to column j
        For i = 0 To Dim1 - 1
            ' we start with scratch(i,0) = W(i) and then work our way up
            For j = 0 To i - 1
                ' to no j we start subtracting off the components in the other direction
                Wdotji = 0.0
                Wdotj = 0.0
                For k = 0 To Dim1 - 1
                    Wdotji += scratch(k, i) * scratch(k, j)
                    Wdotj += scratch(k, j) * scratch(k, j)
                Next k
                RestY = Wdotji / Wdotj
                ' subtract off the components
                For k = 0 To Dim1 - 1
                    scratch(k, i) -= RestY * scratch(k, j)
                Next k
                ' Keeps the column's diagonal entry away from zero, so its squared norm, used as a
                ' divisor when later columns are projected onto it, does not become zero.
                If Math.Abs(scratch(i, i)) < ISZERO Then scratch(i, i) = ISZERO
            Next j
        Next i

        For j = 0 To Dim1 - 1
            ' put the orthogonal vector in W
            For i = 0 To Dim1 - 1
                W(i) = scratch(i, j)
            Next i
            ' A degenerate column clears the return flag, and ISZERO is placed on its diagonal so
            ' normalization still gives a nonzero column.
            If ArrayNorm(W) < ISZERO Then
                GramSchmidtQR = False
                W(j) = ISZERO
                scratch(j, j) = ISZERO
            End If
            ' then put then in Q.. 
            For i = 0 To Dim1 - 1
                ' ISZERO is added to the denominator, so each column comes out with length just
                ' under 1, and a zero norm cannot divide.
                Q(i, j) = scratch(i, j) / (ISZERO + ArrayNorm(W))
            Next i
        Next j
        'end of renormalzed Gram-Schmidt

        'now we want to compute R = Q_transpose * A
        MatrixTranspose(Q, q0)
        ' R is computed from the original A rather than built during orthogonalization, so it is
        ' upper triangular only up to rounding.
        MatrixTimesMatrix(q0, A, R)

    End Function

    ''' <summary>
    ''' Builds a status line: elapsed seconds, then the fit measure formatted by magnitude, then the
    ''' unscaled parameters. With fewer than two progress entries it reports _bestSsqr. Otherwise it
    ''' reports GetCHI2 and computes relative changes between the last two entries.
    ''' </summary>
    Private Function improvementRate() As String
        Dim relChi2 As Double
        Dim dX() As Double
        Dim i As Integer
        Dim lastPerf, prevPerf As FitPerformance
        Dim debugStr, resultStr As String

        If _fitProgress.Count < 2 Then
            resultStr = Now.Subtract(_fitStart).TotalSeconds.ToString() & " "
            If _bestSsqr > 10000.0 Then
                ' The trailing space is removed before the label is appended, so 12.5 seconds and
                ' 25000 give "12.5 SSQR 2.5E4 X ".
                resultStr = resultStr.Remove(resultStr.Length - 1, 1) & " SSQR " & _bestSsqr.ToString("0.###E0") & " X "
            ElseIf _bestSsqr > 1000.0 Then
                resultStr = resultStr.Remove(resultStr.Length - 1, 1) & " SSQR " & _bestSsqr.ToString("0.####E0") & " X "
            Else
                resultStr = resultStr.Remove(resultStr.Length - 1, 1) & " SSQR " & _bestSsqr.ToString("0.0000") & " X "
            End If
            For i = 0 To _bestX.Length - 1
                ' Multiplying by _scaleX gives unscaled values, and the format always shows the
                ' exponent sign: 0.00012 prints as 1.2E-4 and 120 as 1.2E+2.
                resultStr &= (_bestX(i) * _scaleX(i)).ToString("0.#####E+0") & " "
            Next i
            Return resultStr
        End If

        lastPerf = CType(_fitProgress(_fitProgress.Count - 1), FitPerformance)
        prevPerf = CType(_fitProgress(_fitProgress.Count - 2), FitPerformance)
        ' Relative change in chi2 between the last two entries. Because this is Double division, a
        ' previous chi2 of 0 gives infinity or NaN instead of an exception.
        relChi2 = (lastPerf.chi2 - prevPerf.chi2) / prevPerf.chi2

        debugStr = Now.ToLongTimeString() & " " & Now.Millisecond.ToString() & " CHI2 " & _
            GetCHI2.ToString("0.###e") & " dChi2 " & relChi2.ToString("e") & " dX "

        resultStr = Now.Subtract(_fitStart).TotalSeconds.ToString() & " "
        If GetCHI2 > 1000.0 Then
            resultStr = resultStr.Remove(resultStr.Length - 1, 1) & " chi2 " & GetCHI2.ToString("0.#####E0") & " X "
        ElseIf GetCHI2 > 100.0 Then
            resultStr = resultStr.Remove(resultStr.Length - 1, 1) & " chi2 " & GetCHI2.ToString("0.00000") & " X "
        Else
            resultStr = resultStr.Remove(resultStr.Length - 1, 1) & " chi2 " & GetCHI2.ToString("0.00000000") & " X "
        End If

        ' Sized from the last entry's x, so _bestX and _scaleX must be at least that long.
        ReDim dX(lastPerf.x.Length - 1)
        For i = 0 To dX.Length - 1
            dX(i) = (lastPerf.x(i) - prevPerf.x(i)) / prevPerf.x(i)
            debugStr &= dX(i).ToString("e") & " "
            resultStr &= (_bestX(i) * _scaleX(i)).ToString("0.#####E+0") & " "
        Next i

        Return resultStr

    End Function

    ''' <summary>
    ''' Runs every matrix helper on two fixed 3×3 matrices. outM and outV are shared by several
    ''' calls, so only the last result of each remains.
    ''' </summary>
    Private Sub debugAlgebra()
        Dim vec(2) As Double
        Dim testM(2, 2) As Double
        Dim outM(2, 2) As Double
        Dim outR(2, 2) As Double
        Dim outV(2) As Double

        testM(0, 0) = 3.0
        testM(1, 0) = 2.0
        testM(2, 0) = 0.0
        testM(0, 1) = 1.0
        testM(1, 1) = 4.0
        testM(2, 1) = 1.0
        testM(0, 2) = 2.0
        testM(1, 2) = 2.0
        testM(2, 2) = 2.0
        vec(0) = 1.0
        vec(1) = 2.0
        vec(2) = 3.0
        MatrixInverse(testM, outM)
        MatrixTimesVector(testM, vec, outV)
        MatrixTimesMatrix(testM, testM, outM)
        GramSchmidtQR(testM, outM, outR)
        Solve_Ax_b(testM, vec, outV)

        testM(0, 0) = 7.0
        testM(1, 0) = 5.0
        testM(2, 0) = 3.0
        testM(0, 1) = 3.0
        testM(1, 1) = 4.0
        testM(2, 1) = 4.0
        testM(0, 2) = 1.0
        testM(1, 2) = 5.0
        testM(2, 2) = 9.0
        vec(0) = 12.0
        vec(1) = 2.0
        vec(2) = 3.0
        MatrixInverse(testM, outM)
        MatrixTimesVector(testM, vec, outV)
        MatrixTimesMatrix(testM, testM, outM)
        GramSchmidtQR(testM, outM, outR)
        Solve_Ax_b(testM, vec, outV)
    End Sub


    ''' <summary>
    ''' Snapshot of one progress point. The constructor copies the parameters and multiplies them by
    ''' scale, so x is stored in unscaled units and later changes to the caller's array do not reach
    ''' it.
    ''' </summary>
    Private Structure FitPerformance
        Dim time As TimeSpan
        Dim chi2 As Double
        Dim x() As Double
        Dim iter As Integer
        Public Sub New(ByVal myTime As TimeSpan, ByVal myChi2 As Double, ByVal myX() As Double, _
            ByVal scale() As Double, ByVal myIter As Integer)
            time = myTime
            chi2 = myChi2
            ReDim x(myX.Length - 1)
            myX.CopyTo(x, 0)
            For i As Integer = 0 To myX.Length - 1
                x(i) *= scale(i)
            Next
            iter = myIter
        End Sub
        ''' <summary>
        ''' Emits text that appends a row of elapsed seconds and chi2 to a matrix named matr; x and
        ''' iter are not included.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return ("matr(end+1,:) = [ " & time.TotalSeconds.ToString("0.00000") & " " & _
                chi2.ToString("0.00000000000") & " ] % t,ssqr ")
        End Function
    End Structure

    ''' <summary>
    ''' A sum of squares paired with its own copy of the parameter vector.
    ''' </summary>
    Private Structure NMS_node
        Dim ssqr As Double
        Dim x() As Double
        Public Sub New(ByVal mySsqr As Double, ByVal myX() As Double)
            ssqr = mySsqr
            ReDim x(myX.Length - 1)
            myX.CopyTo(x, 0)
            For i As Integer = 0 To myX.Length - 1
                x(i) = x(i)
            Next
        End Sub
    End Structure

    Private Enum LeapMethod
        DOEbigstep
        DOEsmallstep
        LM
        VktWdoe
    End Enum

    ''' <summary>
    ''' Explicit values start at 1, so no member equals an enum variable's default of 0.
    ''' </summary>
    Public Enum targetfcn
        Linear = 1
        Affinity = 2
        EC50hilo = 3
        KineticsOneOne = 4
        KineticsOneOneDL = 5
        KineticsOneOneDP = 6
        KineticsOneOneCMP = 7
        KineticsOneOneDissociationOnly = 8
        EC50lohi = 9
        AffinityWithAggregation = 10
        KineticsBivalent = 11
        FourParamEqhilo = 12
        FourParamEqlohi = 13
        KineticsOneOneSelfCMP = 14
        KineticsOneTwo = 15
        AffinityWithOffset = 16
        AffinityOneToTwo = 17
        KineticsOneOneMB = 18
        ReverseKineticsOneOne = 19
        ReverseKineticsOneTwo = 20
        ReverseKineticsOneOneFlexT = 21
        ReverseKineticsOneTwoFlexT = 22
    End Enum

    Public Delegate Sub FinishedEventHandler(ByVal converged As Boolean, ByVal debugMsg As String)

    Public Delegate Sub ProgressEventHandler(ByVal iteration As Integer, ByVal currentChi2 As Double, ByVal debugMsg As String)

    Public Delegate Sub AbortedEventHandler(ByVal msg As String)


End Class

''' <summary>
''' Serializable record describing one fit parameter group. Both constructors copy fitVariablein,
''' allocate a zero-filled VariableIndices of the same length and stamp the creation time; the first
''' constructor sets scale to 1.0.
''' </summary>
<Serializable()> Public Structure FitArgument
    Dim name As String
    Dim argumentType As FitArgumentType
    Dim allowNegative As Boolean
    Dim fitVariable() As Double
    Dim VariableIndices() As Integer
    Dim errorMeasures() As Double
    Dim scale As Double
    Dim time As Date
    Dim unit As String
    ''' <summary>
    ''' Values start at 1, so an unset field (0) matches no member.
    ''' </summary>
    Public Enum FitArgumentType
        Local = 1
        PerSet = 2
        [Global] = 3
        Constant = 4
    End Enum

    Public Sub New(ByVal name As String, ByVal ArgType As FitArgumentType, _
        ByVal fitVariablein As Double(), ByVal allowNegValue As Boolean)
        Me.name = name
        argumentType = ArgType
        ReDim fitVariable(fitVariablein.Length - 1)
        ReDim VariableIndices(fitVariablein.Length - 1)
        fitVariablein.CopyTo(fitVariable, 0)
        allowNegative = allowNegValue
        scale = 1.0
        time = Now()
    End Sub
    Public Sub New(ByVal name As String, ByVal ArgType As FitArgumentType, _
        ByVal fitVariablein As Double(), ByVal allowNegValue As Boolean, ByVal myScale As Double)
        Me.name = name
        argumentType = ArgType
        ReDim fitVariable(fitVariablein.Length - 1)
        ReDim VariableIndices(fitVariablein.Length - 1)
        fitVariablein.CopyTo(fitVariable, 0)
        allowNegative = allowNegValue
        scale = myScale
        time = Now()
    End Sub

End Structure
