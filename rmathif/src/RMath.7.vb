Imports rmathmc.rmath
Imports rmathmc.interpret
Imports rmathmc

Partial Public Class RMath
  ''' <summary>
  ''' Floor for tiny jacobian entries, so a parameter with no measurable effect still gives a
  ''' non-zero row before inversion.
  ''' </summary>
  ' ISZERO (1.0E-14) is declared once, in RMath.2.vb.
  ''' <summary>
  ''' Stop threshold on the absolute change of chi2 between the last two progress entries.
  ''' </summary>
  Private Const STOPATdCHI2ABS As Double = 0.0000005
  Private Const STOPATNMSdCHI2ABS As Double = 0.000005
  ''' <summary>
  ''' Together with SMALLGROWSTEP this gives the follow-step growth (1.1 + k/100)^k, capped at 3:
  ''' k=1 gives 1.11, k=6 about 2.44, and from k=7 (1.17^7 ≈ 3.001) the cap applies.
  ''' </summary>
  ' MAXSTEPMODIFYER (100.0) is declared once, in RMath.3.vb.
  ''' <summary>
  ''' After a failed follow step in odeFollowDerivative the step multiplier is divided by this, so
  ''' later rounds start twenty times smaller.
  ''' </summary>
  ' LOCALSTEPMODDIVISOR (20.0) is declared once, in RMath.3.vb.

  ''' <summary>
  ''' Gets the jacobian at the best point, builds a square matrix from it with ArrayCross, halves
  ''' the off-diagonal entries, inverts it, and uses only the inverse's diagonal. Example:
  ''' _bestSsqr=2, _df=10 and an inverse diagonal of 5 give sqrt(2/10*5/10) ≈ 0.316.
  ''' </summary>
  Private Sub odeErrorEstimate()
    Dim myInvers(,) As Double
    Dim myjacob(_bestX.Length - 1) As Double
    Dim myArrayCross(_bestX.Length - 1, _bestX.Length - 1) As Double
    Dim i, j As Integer
    LMjacobianDP(myjacob, True)
    For i = 0 To myjacob.Length - 1
      ' Any magnitude below ISZERO becomes +ISZERO, whatever its sign.
      If Math.Abs(myjacob(i)) < ISZERO Then myjacob(i) = ISZERO
    Next
    ArrayCross(myjacob, myjacob, myArrayCross)
    For i = 0 To myjacob.Length - 1
      For j = 0 To myjacob.Length - 1
        ' Diagonal entries keep their full value; only the cross terms are halved before
        ' inversion.
        If i <> j Then myArrayCross(i, j) = 0.5 * myArrayCross(i, j)
      Next
    Next
    MatrixInverse(myArrayCross, myInvers)
    For i = 0 To _bestX.Length - 1
      _errVec(i) = Math.Sqrt(_bestSsqr / _df * Math.Abs(myInvers(i, i)) / _df)
    Next
  End Sub
  ''' <summary>
  ''' Result i pairs input curve i with solver curve i, so the order of myFitCrvs must match the
  ''' solver's curve order; b starts as a CopyFrom of a, and getCrvY then fills its y values.
  ''' </summary>
  Private Function odeTargetFcnCrv(ByVal myFitCrvs As ArrayList) As ArrayList
    Dim myresults As New ArrayList
    Dim a As CurveXYC
    Dim b As CurveXYC
    Dim i As Integer
    For i = 0 To myFitCrvs.Count - 1
      a = CType(myFitCrvs(i), CurveXYC)
      b = New CurveXYC
      b.CopyFrom(a)
      _odeS.getCrvY(b.y, i)
      myresults.Add(b)
    Next
    odeTargetFcnCrv = myresults
  End Function
  Private Sub odeUpdateDerivative(Optional ByVal returnRaw As Boolean = False)
    Dim dt As DateTime
    dt = Now
    ' Must run before _dX is overwritten, otherwise odeFollowDerivative would blend the new
    ' direction with itself.
    _dX.CopyTo(_lastdX, 0)
    Dim myL As Double = _bestSsqr
    Dim i As Integer
    Dim tempF1 As Double
    Dim bi() As Integer
    Dim myStep As Double
    Dim tempL() As Double
    Dim dLdXRaw() As Double
    ReDim tempL(_bestX.Length - 1)
    dt = Now
    ' The code treats tempL(i) as the loss after perturbing parameter i alone.
    _odeS.odeSolveDerivative(_bestX, tempL, DERFRACSTEP, 0.0000001)
    '********* Invariant to solveralgorithm test start *******
    Dim dLsqr As Double
    Dim dxsqr As Double
    dLsqr = 0
    For i = 0 To _bestX.Length - 1
      ' Denominator matching the solver's perturbation: for x = 0.5 it is 0.004 + 2e-7 =
      ' 0.0040002.
      dxsqr = DERFRACSTEP + 0.0000001 / _bestX(i)

      ' Slope of the square root of the loss: with L = 4 and tempL = 4.41, (2.1 - 2) / 0.004 ≈ 25.
      _dX(i) = (Math.Sqrt(tempL(i)) - Math.Sqrt(myL)) / dxsqr
      ' This norm is summed before the kt entries are replaced below, so it never includes the kt
      ' slopes.
      dLsqr += _dX(i) ^ 2

    Next

    '*******ends   invariant to solveralgorithm test ******
    If _fitFunction = targetfcn.KineticsOneOneDL Then
      ReDim dLdXRaw(_bestX.Length - 1)
      ' Refreshes _myFitArg so the kt VariableIndices refer to positions in the current _bestX.
      odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)
      For i = 0 To _myFitArg.Length
        If _myFitArg(i).name.Equals(FITARG_KIN_ONEONE_MTL_kt) Then
          ReDim bi(_myFitArg(i).VariableIndices.Length - 1)
          _myFitArg(i).VariableIndices.CopyTo(bi, 0)
          Exit For
        End If
      Next
      ' The kt entries use a 12 % relative step instead of the solver's DERFRACSTEP, e.g. x = 2 is
      ' tried at 2.24.
      myStep = 0.12
      For i = 0 To bi.Length - 1
        ' A fresh copy for each index keeps every kt entry perturbed on its own, without steps
        ' accumulating.
        _bestX.CopyTo(dLdXRaw, 0)
        dLdXRaw(bi(i)) *= (1 + myStep)
        tempF1 = _odeS.odeSolveOnce(dLdXRaw)
        ' Divided by the relative step 0.12, not by the absolute change, so this is a slope per
        ' relative change.
        _dX(bi(i)) = (Math.Sqrt(tempF1) - Math.Sqrt(myL)) / myStep
      Next
    End If
    If returnRaw Then
      For i = 0 To _bestX.Length - 1
        ' Raw mode divides each slope by its parameter value instead of normalising the vector.
        _dX(i) = _dX(i) / _bestX(i)
      Next
    Else
      dLsqr = Math.Sqrt(dLsqr)
      For i = 0 To _bestX.Length - 1
        ' Normalised mode divides by the Euclidean norm from the first loop, so the non-kt part of
        ' _dX has unit length.
        _dX(i) = _dX(i) / dLsqr
      Next
    End If
  End Sub
  ''' <summary>
  ''' With blendValue &lt;= 0, three blends of new and old direction are tried first and the one
  ''' with the lowest loss is kept; then five rounds each walk downhill with doubling steps until
  ''' the loss rises. Steps are subtracted, so the walk goes against _dX.
  ''' </summary>
  Private Sub odeFollowDerivative(Optional ByVal blendValue As Double = -0.1)
    Dim i, j, k As Integer
    Dim maxFollow As Integer = 35 ' Steps to follow derivative
    Dim myL As Double
    Dim tempBestL As Double
    Dim tempBestblend As Double
    Dim tempX() As Double
    Dim myMult As Double = 1
    ' Weights given to _lastdX in the trial blends: 1 %, 3 % and 10 %.
    Dim derivmult(2) As Double
    derivmult(0) = 0.01
    derivmult(1) = 0.03
    derivmult(2) = 0.1
    ReDim tempX(_bestX.Length - 1)
    tempBestL = Double.MaxValue
    If blendValue <= 0 Then
      For j = 0 To derivmult.Length - 1
        _bestX.CopyTo(tempX, 0)
        For i = 0 To _dX.Length - 1
          _blenddX(i) = _dX(i) * (1 - derivmult(j)) + _lastdX(i) * derivmult(j)
          ' Step proportional to the parameter: dX = 0.3, x = 2 and myMult = 1 give 0.3 * 1e-5 * 2
          ' * 10 = 6e-5.
          _blenddX(i) = _blenddX(i) * 0.00001 * myMult * _bestX(i) * 10 ' 10 is the number of nonBI parameters
          tempX(i) = tempX(i) - _blenddX(i)
        Next
        myL = _odeS.odeSolveOnce(tempX)
        ' tempBestL tracks the lowest trial even when no trial beats _bestSsqr, so a blend is
        ' always chosen.
        If myL < tempBestL Then
          tempBestL = myL
          tempBestblend = derivmult(j)
        End If
        ' An improving trial moves _bestX at once, and the next trial restarts from the moved
        ' point.
        If myL < _bestSsqr Then
          _bestSsqr = myL
          tempX.CopyTo(_bestX, 0)
        End If
      Next
    Else
      tempBestblend = blendValue
    End If

    For j = 0 To 4
      For i = 0 To _dX.Length - 1
        _blenddX(i) = _dX(i) * (1 - tempBestblend) + _lastdX(i) * tempBestblend
        ' The walking step lacks the trial factor 10, so it starts ten times smaller than the
        ' trials.
        _blenddX(i) = _blenddX(i) * 0.00001 * myMult * _bestX(i)
      Next
      _bestX.CopyTo(tempX, 0)
      ' Up to 36 steps per round; with myMult = 1 the step doubles each time, so after n accepted
      ' steps the total move is (2^n - 1) times the first step.
      For i = 0 To maxFollow
        For k = 0 To tempX.Length - 1
          tempX(k) = tempX(k) - _blenddX(k)
          ' Once myMult has dropped to 1/20 the factor is 0.1, so later rounds shrink their steps
          ' instead of growing them.
          _blenddX(k) = _blenddX(k) * 2 * myMult
        Next
        myL = _odeS.odeSolveOnce(tempX)
        If myL < _bestSsqr Then
          _bestSsqr = myL
          tempX.CopyTo(_bestX, 0)
        Else
          ' myMult is never reset in this call, so each failure makes all remaining rounds twenty
          ' times smaller again.
          myMult = myMult / LOCALSTEPMODDIVISOR
          Exit For
        End If
      Next
    Next
  End Sub
  ''' <summary>
  ''' Collects the indices in _nonBIIx that aren't kt indices, then in each of nSteps passes splits
  ''' them into blocks taken from the end of the list and searches each block with a DOE table of
  ''' step steplen, following a success for up to 30 steps.
  ''' </summary>
  Private Sub odeDOEnonBIktstep(ByVal AllowSingle As Boolean, ByVal nSteps As Integer, ByVal steplen As Double, ByVal freezeBI As Boolean, ByVal stopWhenBetterThan As Double)
    Dim step2ndorder As Integer
    Dim tempTestIndex() As Integer
    Dim bi() As Integer
    Dim b As Boolean = True
    Dim onlyNonBI() As Integer
    Dim i, j, k, m As Integer
    Dim DOE2nd As New ArrayList
    Dim myTestIndex() As Integer
    Dim newLeng As Integer
    odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)
    For i = 0 To _myFitArg.Length
      If _myFitArg(i).name.Equals(FITARG_KIN_ONEONE_MTL_kt) Then
        ReDim bi(_myFitArg(i).VariableIndices.Length - 1)
        _myFitArg(i).VariableIndices.CopyTo(bi, 0)
        Exit For
      End If
    Next
    ' Indices are gathered in ascending order of i.
    ReDim onlyNonBI(_bestX.Length - 1)
    j = 0
    For i = 0 To _bestX.Length - 1
      For k = 0 To _nonBIIx.Length - 1
        If i = _nonBIIx(k) Then
          b = True
          For m = 0 To bi.Length - 1
            If i = bi(m) Then b = False
          Next
          If b Then
            onlyNonBI(j) = i
            j += 1
          End If
        End If
      Next
    Next
    ReDim Preserve onlyNonBI(j - 1)
    ReDim tempTestIndex(j - 1)
    onlyNonBI.CopyTo(tempTestIndex, 0)
    For i = 0 To nSteps - 1
      ' Restored at each pass because the block loop below shrinks onlyNonBI.
      ReDim onlyNonBI(j - 1)
      tempTestIndex.CopyTo(onlyNonBI, 0)
      ' True only for even i; odd multiples of 3 (3, 9, 15, …) instead reverse the inner part and
      ' keep the first and last entries.
      If i / 2 = Math.Round(i / 2) Then
        Array.Reverse(onlyNonBI)
      ElseIf i / 3 = Math.Round(i / 3) And onlyNonBI.Length > 3 Then
        Array.Reverse(onlyNonBI, 1, onlyNonBI.Length - 2)
      End If
      b = True
      newLeng = onlyNonBI.Length
      If i = 0 And AllowSingle Then
        step2ndorder = 1
      Else
        ' Example with 15 indices and i >= 1: a first block of 7 leaves 8, and since 8 <= 10 the
        ' second block takes all 8.
        step2ndorder = Math.Min(7, onlyNonBI.Length)
      End If
      Do Until Not b
        ReDim myTestIndex(step2ndorder - 1)
        For k = 0 To step2ndorder - 1
          myTestIndex(k) = onlyNonBI(onlyNonBI.Length - 1 - k)
        Next
        ' Drops the block just taken from the tail.
        ReDim Preserve onlyNonBI(onlyNonBI.Length - step2ndorder - 1)
        getDOEaddTable(step2ndorder, DOE2nd, steplen)
        odeTestDOEnonBItable(DOE2nd, myTestIndex, 30, True, freezeBI, stopWhenBetterThan)
        newLeng -= step2ndorder
        If AllowSingle And i = 0 Then
          step2ndorder = 1
        ElseIf newLeng > 10 Then
          step2ndorder = 7
        Else
          step2ndorder = onlyNonBI.Length
        End If
        ' The loop ends once every index has been used in exactly one block of this pass.
        If newLeng = 0 Then b = False
      Loop
    Next
  End Sub
  ''' <summary>
  ''' Same block partitioning as odeDOEnonBIktstep, but kt indices stay in the list, and
  ''' odeTestDOEnonBItable is called with the DOE2nd list and a follow count of tempSteps.
  ''' </summary>
  Private Sub odeDOEnonBIstep(ByVal AllowSingle As Boolean, ByVal nSteps As Integer, ByVal steplen As Double _
          , ByVal StepsInDOE As Integer, ByVal freezeBI As Boolean, ByVal stopWhenBetterThan As Double)
    Dim step2ndorder As Integer
    Dim tempTestIndex() As Integer
    Dim b As Boolean = True
    Dim onlyNonBI() As Integer
    Dim i, j, k As Integer
    Dim DOE2nd As New ArrayList
    Dim myTestIndex() As Integer
    Dim newLeng As Integer
    Dim tempSteps As Integer
    Dim hibound As Integer = 10
    ReDim onlyNonBI(_bestX.Length - 1)
    j = 0
    For i = 0 To _bestX.Length - 1
      For k = 0 To _nonBIIx.Length - 1
        If i = _nonBIIx(k) Then
          onlyNonBI(j) = i
          j += 1
        End If
      Next
    Next
    ReDim Preserve onlyNonBI(j - 1)
    ReDim tempTestIndex(j - 1)
    onlyNonBI.CopyTo(tempTestIndex, 0)
    For i = 0 To nSteps - 1
      ReDim onlyNonBI(j - 1)
      tempTestIndex.CopyTo(onlyNonBI, 0)
      If i / 2 = Math.Round(i / 2) Then
        Array.Reverse(onlyNonBI)
      ElseIf i / 3 = Math.Round(i / 3) And onlyNonBI.Length > 3 Then
        Array.Reverse(onlyNonBI, 1, onlyNonBI.Length - 2)
      End If
      tempSteps = StepsInDOE
      b = True
      newLeng = onlyNonBI.Length
      If i = 0 And AllowSingle Then
        step2ndorder = 1
        ' A single-index first pass uses 10 fewer follow steps, e.g. 30 becomes 20.
        tempSteps = StepsInDOE - hibound
      Else
        step2ndorder = Math.Min(7, onlyNonBI.Length)
      End If
      Do Until Not b
        ReDim myTestIndex(step2ndorder - 1)
        For k = 0 To step2ndorder - 1
          myTestIndex(k) = onlyNonBI(onlyNonBI.Length - 1 - k)
        Next
        ReDim Preserve onlyNonBI(onlyNonBI.Length - step2ndorder - 1)
        getDOEaddTable(step2ndorder, DOE2nd, steplen)
        odeTestDOEnonBItable(DOE2nd, myTestIndex, tempSteps, True, freezeBI, stopWhenBetterThan)
        newLeng -= step2ndorder
        If AllowSingle And i = 0 Then
          step2ndorder = 1
        ElseIf newLeng > 10 Then
          step2ndorder = 7
        Else
          step2ndorder = onlyNonBI.Length
        End If
        If newLeng = 0 Then b = False
      Loop
    Next
  End Sub
  ''' <summary>
  ''' Fills in 30 follow steps per DOE search.
  ''' </summary>
  Private Sub odeDOEnonBIstep(ByVal AllowSingle As Boolean, ByVal nSteps As Integer _
      , Optional ByVal steplen As Double = 0.01 _
      , Optional ByVal freezeBI As Boolean = False _
      , Optional ByVal stopWhenBetterThan As Double = 0.0)
    Dim stepL As Integer = 30
    odeDOEnonBIstep(AllowSingle, nSteps, steplen, stepL, freezeBI, stopWhenBetterThan)
  End Sub
  ''' <summary>
  ''' Leaves optimisation of the other parameters enabled and uses a stop threshold of 0.0, so the
  ''' early exit needs a loss below zero.
  ''' </summary>
  Private Sub odeDOEnonBIstep(ByVal AllowSingle As Boolean, ByVal nSteps As Integer, ByVal steplen As Double _
     , ByVal stepsInDOE As Integer)
    odeDOEnonBIstep(AllowSingle, nSteps, steplen, stepsInDOE, False, 0.0)
  End Sub
  ''' <summary>
  ''' Searches only the variables of non-Constant fit arguments named kd, Bmax or ka, in blocks of
  ''' up to 5 with 20 follow steps each.
  ''' </summary>
  Private Sub odeDOEonlyOnOffBmax(ByVal nSteps As Integer, ByVal stepLen As Double)
    Dim step2ndorder As Integer
    Dim tempTestIndex() As Integer
    Dim b As Boolean = True
    Dim onlyOnOffBmax() As Integer
    Dim i, j, k, m As Integer
    Dim DOE2nd As New ArrayList
    Dim newLeng As Integer
    Dim updateBi As Boolean
    Dim hibound As Integer
    Dim myTestIndex() As Integer

    ' Sized as an upper bound and trimmed to k entries once the wanted indices are known.
    ReDim onlyOnOffBmax(_bestX.Length * _fitCrvs.Count)
    odeConvertXtoFA(_myFitArg, _fitCrvs, _bestX, _errVec)
    k = 0
    m = 0
    For i = 0 To _myFitArg.Length - 1
      updateBi = False
      Select Case _myFitArg(i).name
        Case "kd"
          updateBi = True
        Case ("kd")
          updateBi = True
        Case "Bmax"
          updateBi = True
        Case ("Bmax")
          updateBi = True
        Case "ka"
          updateBi = True
        Case ("ka")
          updateBi = True
      End Select
      If updateBi And _myFitArg(i).argumentType <> FitArgument.FitArgumentType.Constant Then
        For j = 0 To _myFitArg(i).fitVariable.Length - 1
          onlyOnOffBmax(k) = _myFitArg(i).VariableIndices(j)
          k += 1
        Next
      Else
        m += _myFitArg(i).fitVariable.Length
      End If
    Next
    ' Nothing to search when no matching non-Constant argument exists.
    If k = 0 Then Exit Sub
    ReDim Preserve onlyOnOffBmax(k - 1)
    ReDim tempTestIndex(k - 1)
    onlyOnOffBmax.CopyTo(tempTestIndex, 0)
    hibound = 5
    For i = 0 To nSteps - 1
      ReDim onlyOnOffBmax(tempTestIndex.Length - 1)
      tempTestIndex.CopyTo(onlyOnOffBmax, 0)
      b = True
      newLeng = onlyOnOffBmax.Length
      ' Fewer than 9 indices form one block; e.g. 12 indices give a block of 5, then 7 remain (<=
      ' 9) and form the second block.
      If onlyOnOffBmax.Length < 9 Then
        step2ndorder = onlyOnOffBmax.Length
      Else
        step2ndorder = hibound
      End If
      ' Integer and real division agree only for even i, so even passes take blocks from the
      ' reversed order.
      If i \ 2 = i / 2 Then
        Array.Reverse(onlyOnOffBmax)
      End If
      Do Until Not b
        ReDim myTestIndex(step2ndorder - 1)
        For k = 0 To step2ndorder - 1
          myTestIndex(k) = onlyOnOffBmax(onlyOnOffBmax.Length - 1 - k)
        Next
        ReDim Preserve onlyOnOffBmax(onlyOnOffBmax.Length - step2ndorder - 1)
        getDOEaddTable(step2ndorder, DOE2nd, stepLen)
        odeTestDOEtable(DOE2nd, myTestIndex, 20, True)
        newLeng -= step2ndorder
        If newLeng > 9 Then
          step2ndorder = hibound
        Else
          step2ndorder = onlyOnOffBmax.Length
        End If
        If newLeng = 0 Then b = False
      Loop
    Next
  End Sub
  ''' <summary>
  ''' For each DOE row it tries a step of x * factor * row added to the chosen indices, then the
  ''' same step subtracted, and accepts whichever lowers the loss first; an accepted direction is
  ''' then followed with growing steps until the loss rises.
  ''' </summary>
  Private Sub odeTestDOEnonBItable(ByVal myDOEtable As ArrayList _
                                   , ByVal indexvec() As Integer _
                                   , ByVal FollowBestSteps As Integer _
                                   , Optional ByVal scaleDerivative As Boolean = False _
                                   , Optional ByVal freezeBI As Boolean = False _
                                   , Optional ByVal stopWbt As Double = 0.0)
    Dim mydiff As Double
    Dim myDOEarray() As Double
    Dim usingDerivative As Boolean = False
    Dim i, j, k As Integer
    Dim bestmult As Double
    Dim bestL As Double = 0.0
    Dim compStep As Double
    Dim factor(), tempX(), tempX2(), derivbiL() As Double
    Dim l As Double
    ReDim tempX(_bestX.Length - 1)
    ReDim tempX2(_bestX.Length - 1)
    ReDim derivbiL(_bestX.Length - 1)
    ReDim factor(_bestX.Length - 1)
#Region "Scale factor kalkulation"
    If scaleDerivative Then
      ' Overwrites the shared _dX with the solver's per-parameter losses, converted just below
      ' into slopes.
      _odeS.odeSolveDerivative(_bestX, _dX, DERFRACSTEP, 0.0000001)
      ' legger normert usikkerhet over i en array .Standard error relativ (se) scaler dX med denne
      l = 0.0
      For i = 0 To _dX.Length - 1
        compStep = DERFRACSTEP + 0.0000001 / _bestX(i)
        _dX(i) = (_dX(i) - _bestSsqr) / compStep
        ' Larger slopes give smaller factors, e.g. a slope of 3 gives 0.25.
        factor(i) = 1.0 / Math.Abs(_dX(i) + 1.0)
        l += factor(i) * factor(i)
      Next
      l = Math.Sqrt(l)
      For i = 0 To _dX.Length - 1
        ' Each factor(i) / l is at most 1, so the final factors lie in (1, 4]; two entries of 1
        ' give 3 / 1.414 + 1 ≈ 3.12.
        factor(i) = 3 * factor(i) / l + 1.0
      Next
    Else
      For i = 0 To _dX.Length - 1
        factor(i) = 1.0
      Next
    End If
#End Region 'Scale factor kalkulation ********************************************************************************
    For i = 0 To myDOEtable.Count - 1
#Region "Selecting best step and follow random generated step"
      usingDerivative = False
      _bestX.CopyTo(tempX, 0)
      _bestX.CopyTo(tempX2, 0)
      myDOEarray = CType(myDOEtable.Item(i), Double())
      For j = 0 To indexvec.Length - 1
        ' Relative step: x = 2, factor 2 and table entry 0.01 give a change of 0.04.
        mydiff = _bestX(indexvec(j)) * factor(indexvec(j)) * myDOEarray(j)
        tempX(indexvec(j)) = tempX(indexvec(j)) + mydiff
        tempX2(indexvec(j)) = tempX2(indexvec(j)) - mydiff
      Next
      If freezeBI Then
        l = _odeS.odeSolveOnce(tempX)
      Else
        ' odeBIoptimize returns a loss and writes adjusted parameters into derivbiL; copying them
        ' back keeps the accepted point consistent with that loss.
        l = _odeS.odeBIoptimize(tempX, derivbiL)
        derivbiL.CopyTo(tempX, 0)
      End If
      bestL = Math.Max(Math.Abs(l - _bestSsqr), bestL)
      If l < _bestSsqr Then
        _bestSsqr = l
        tempX.CopyTo(_bestX, 0)
        usingDerivative = True
        bestmult = 1.0
      Else
        ' The subtracted step is only tried when the added step failed.
        If freezeBI Then
          l = _odeS.odeSolveOnce(tempX2)
        Else
          l = _odeS.odeBIoptimize(tempX2, derivbiL)
          derivbiL.CopyTo(tempX2, 0)
        End If
        If l < _bestSsqr Then
          _bestSsqr = l
          tempX2.CopyTo(_bestX, 0)
          usingDerivative = True
          bestmult = -1.0
        End If
      End If
      ' Checked after each row, so the search can end before the table is finished.
      If _bestSsqr < stopWbt Then Exit For
      If usingDerivative = True Then
#End Region 'kalkuler +/- skritt i doe tabell og vlg det som gir best teth.
        '*************** now following the best random step ********
        _bestX.CopyTo(tempX, 0)
        myDOEarray = CType(myDOEtable.Item(i), Double())
        For k = 1 To FollowBestSteps
          For j = 0 To indexvec.Length - 1
            mydiff = _bestX(indexvec(j)) * factor(indexvec(j)) * myDOEarray(j) * bestmult
            ' Steps accumulate on tempX with growth capped at 3 per step (see MAXSTEPMODIFYER).
            tempX(indexvec(j)) = tempX(indexvec(j)) + mydiff * Math.Min(3, (SMALLGROWSTEP + k / MAXSTEPMODIFYER) ^ k)
          Next
          If freezeBI Then
            l = _odeS.odeSolveOnce(tempX)
          Else
            l = _odeS.odeBIoptimize(tempX, derivbiL)
            derivbiL.CopyTo(tempX, 0)
          End If
          If l < _bestSsqr Then
            _bestSsqr = l
            tempX.CopyTo(_bestX, 0)
            ' Leaves the whole method, not just the follow loop, once the loss is below stopWbt.
            If _bestSsqr < stopWbt Then Exit Sub
          Else
            Exit For
          End If
        Next
      End If
    Next
  End Sub
  ''' <summary>
  ''' For each of nSteps passes, gets an index order from getDOEindexVec (seed 0 or i) and runs
  ''' odeTestDOEtable on blocks from its tail. Block sizes: all indices if fewer than 4, half
  ''' (floored) if fewer than 12, else 7, then 7 while more than 12 remain, 5 while more than 8
  ''' remain, and finally the rest. Always returns True.
  ''' </summary>
  Private Function odeMakeDOEstep(ByVal AllowSingle As Boolean, ByVal nSteps As Integer, Optional ByVal steplen As Double = 0.01, Optional ByVal FollowBestSteps As Integer = 100) As Boolean
    Dim step2ndorder As Integer
    Dim tempTestIndex() As Integer
    Dim b As Boolean = True
    Dim onlyNonBI() As Double
    Dim i, k As Integer
    Dim DOE2nd As New ArrayList
    Dim myTestIndex() As Integer
    Dim newLeng As Integer
    Dim tempSsqr As Double = _bestSsqr
    For i = 0 To nSteps - 1
      ReDim onlyNonBI(_bestX.Length - 1)
      ReDim tempTestIndex(_bestX.Length - 1)
      b = True
      newLeng = tempTestIndex.Length
      If i = 0 And AllowSingle Then
        getDOEindexVec(tempTestIndex, 0)
        step2ndorder = 1
      Else
        If tempTestIndex.Length < 4 Then
          getDOEindexVec(tempTestIndex, 0)
          step2ndorder = tempTestIndex.Length
        ElseIf tempTestIndex.Length < 12 Then
          getDOEindexVec(tempTestIndex, i)
          ' Example with 10 indices: a block of 5, then the remaining 5 as the last block.
          step2ndorder = CInt(Math.Floor(tempTestIndex.Length * 0.5))
        Else
          getDOEindexVec(tempTestIndex, i)
          ' Example with 20 indices: blocks of 7, 7 and 6.
          step2ndorder = 7
        End If
      End If
      Do Until Not b
        ReDim myTestIndex(step2ndorder - 1)
        For k = 0 To step2ndorder - 1
          myTestIndex(k) = tempTestIndex(tempTestIndex.Length - 1 - k)
        Next
        ReDim Preserve tempTestIndex(tempTestIndex.Length - step2ndorder - 1)
        getDOEaddTable(step2ndorder, DOE2nd, steplen)
        odeTestDOEtable(DOE2nd, myTestIndex, FollowBestSteps, True)
        newLeng -= step2ndorder
        If i = 0 And AllowSingle Then
          step2ndorder = 1
        ElseIf newLeng > 12 Then
          step2ndorder = 7
        ElseIf newLeng > 8 Then
          step2ndorder = 5
        Else
          step2ndorder = tempTestIndex.Length
        End If
        If newLeng = 0 Then b = False
        ' Raised after every block, so a pass reports once per block.
        odeRaiseProgressEvent("Working with iteration", "IdoeS" & i.ToString, True)

      Loop
    Next
    Return True
  End Function

  ''' <summary>
  ''' Computes per-parameter scale factors from the current _dX as 1/(|dX|+1), normalised into (1,
  ''' 4], then runs the same plus/minus trial and follow search as odeTestDOEnonBItable, with plain
  ''' solves and no early stop.
  ''' </summary>
  Private Sub odeTestDOEtable(ByVal myDOEtable As ArrayList, ByVal indexvec() As Integer, ByVal FollowBestSteps As Integer, ByVal usederivative As Boolean)
    Dim mydiff As Double
    Dim myDOEarray() As Double
    Dim usingDerivative As Boolean = False
    Dim i, j, k As Integer
    Dim bestmult As Double = 1.0
    Dim bestL As Double = Double.MaxValue
    Dim factor(), tempX(), tempX2() As Double
    Dim l As Double
    Dim myfactor As Double = -1.0
    Dim firstsq As Double
    ReDim factor(_bestX.Length - 1)
    ReDim tempX(_bestX.Length - 1)
    ReDim tempX2(_bestX.Length - 1)
    firstsq = 0.0
    For j = 0 To _bestX.Length - 1
      factor(j) = 1.0 / (Math.Abs(_dX(j)) + 1.0)
      firstsq += factor(j) * factor(j)
    Next
    firstsq = Math.Sqrt(firstsq)
    For j = 0 To _bestX.Length - 1
      ' Example: dX = (0, 3) gives raw factors (1, 0.25), norm 1.031, and final factors about 3.91
      ' and 1.73, so steeper parameters take smaller steps.
      factor(j) = 3 * factor(j) / firstsq + 1.0
    Next
    For i = 0 To myDOEtable.Count - 1
#Region "Selecting best step and follow random generated step"
      usingDerivative = False
      _bestX.CopyTo(tempX, 0)
      _bestX.CopyTo(tempX2, 0)
      myDOEarray = CType(myDOEtable.Item(i), Double())
      For j = 0 To indexvec.Length - 1
        mydiff = _bestX(indexvec(j)) * factor(indexvec(j)) * myDOEarray(j)
        tempX(indexvec(j)) = tempX(indexvec(j)) + mydiff
        tempX2(indexvec(j)) = tempX2(indexvec(j)) - mydiff
      Next
      l = _odeS.odeSolveOnce(tempX)
      If l < _bestSsqr Then
        _bestSsqr = l
        tempX.CopyTo(_bestX, 0)
        usingDerivative = True
        bestmult = 1.0
      Else
        l = _odeS.odeSolveOnce(tempX2)
        If l < _bestSsqr Then
          _bestSsqr = l
          tempX2.CopyTo(_bestX, 0)
          usingDerivative = True
          bestmult = -1.0
        End If
      End If

      If usingDerivative = True Then
#End Region 'kalkuler +/- skritt i doe tabell og vlg det som gir best teth.
        '*************** now following the best random step ********
        _bestX.CopyTo(tempX, 0)
        myDOEarray = CType(myDOEtable.Item(i), Double())
        For k = 1 To FollowBestSteps
          For j = 0 To indexvec.Length - 1
            mydiff = _bestX(indexvec(j)) * factor(indexvec(j)) * myDOEarray(j) * bestmult
            tempX(indexvec(j)) = tempX(indexvec(j)) + mydiff * Math.Min(3, (SMALLGROWSTEP + k / MAXSTEPMODIFYER) ^ k)
          Next
          l = _odeS.odeSolveOnce(tempX)
          If l < _bestSsqr Then
            _bestSsqr = l
            tempX.CopyTo(_bestX, 0)
          Else
            Exit For
          End If
        Next
      End If

    Next
  End Sub
  ''' <summary>
  ''' Returns True while fewer than two progress entries exist; otherwise it compares the last two
  ''' and returns False on a small relative or absolute chi2 change, or when no parameter moved by
  ''' more than 1e-7 relative.
  ''' </summary>
  Private Function odeContinueFit(ByVal nmsLoss As Double) As Boolean
    If _fitProgress.Count < 2 Then Return True
    Dim mydChi2 As Double
    Dim mydChi2abs As Double
    Dim dxvec As Boolean
    Dim i As Integer
    Dim curr As FitPerformance = CType(_fitProgress(_fitProgress.Count - 1), FitPerformance)
    Dim last As FitPerformance = CType(_fitProgress(_fitProgress.Count - 2), FitPerformance)
    ' Example: last = 2.0 and curr = 1.99999 give a relative change of 5e-6 < 1e-5, so the fit
    ' stops.
    mydChi2 = Math.Abs(curr.chi2 - last.chi2) / last.chi2
    mydChi2abs = Math.Abs(curr.chi2 - last.chi2)
    dxvec = True
    For i = 0 To curr.x.Length - 1
      If Math.Abs((curr.x(i) - last.x(i)) / last.x(i)) > 0.0000001 Then dxvec = False
    Next
    If mydChi2 < 0.00001 Then Return False
    If mydChi2abs < STOPATdCHI2ABS Then Return False
    Dim tempL As Double
    If nmsLoss >= 0 Then
      tempL = nmsLoss / _df
      If tempL < STOPATNMSdCHI2ABS Then
        ' not to return false just now...
      End If
      If tempL / (_bestSsqr / _df + ISZERO) < 0.00001 Then
      End If
    End If
    If dxvec Then Return False
    Return True
  End Function
  ''' <summary>
  ''' Passes -1 as nmsLoss, so the nmsLoss branch is skipped.
  ''' </summary>
  Private Function odeContinueFit() As Boolean
    Return odeContinueFit(-1)
  End Function

End Class
