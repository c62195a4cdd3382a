Partial Public Class RMath

    ''' <summary>
    ''' Selects the model branch in initiateFit and CalculateCurves; a value not listed in either
    ''' Select Case throws UnknownFitFunction.
    ''' </summary>
    Private _fitFunction As targetfcn '  function target
    ''' <summary>
    ''' Per-parameter working arrays. They are sized to the free-parameter count (countG) in
    ''' initiateFit and CalculateCurves, and every ReDim discards their previous contents.
    ''' </summary>
    Private _dX() As Double 'std scaled differences
    Private _lastdX() As Double '  previous scaled differences
    Private _blenddX() As Double '  bisection search scaled differences
    Private _bestX() As Double '  best values so far
    ''' <summary>
    ''' Positions of on-rate and off-rate parameters (names ka/ka1/ka2 and kd/kd1/kd2), taken from
    ''' FitArgument.VariableIndices. They are trimmed to their exact count at the end of
    ''' initiateFit.
    ''' </summary>
    Private _onrateIx() As Integer '  indices for onrates
    Private _offrateIx() As Integer '  indices for offrates
    ''' <summary>
    ''' Positions of every non-constant parameter except those named "BI".
    ''' </summary>
    Private _nonBIIx() As Integer '  indices for non-BI parameters
    Private _allowNeg() As Boolean '  flag for negative values
    Private _scaleX() As Double '  initial scale of X
    Private _errVec() As Double '  errvector
    Private _bestSsqr As Double '  best function value so far
    ''' <summary>
    ''' Defined data points minus free parameters; initiateFit and CalculateCurves both require it
    ''' to be at least 1.
    ''' </summary>
    Private _df As Integer '  degrees of freedom
    Private _stepModifyerPw As Double '  Half the current step modyfier
    ''' <summary>
    ''' Free-parameter count: Global adds 1, Local adds one per curve, PerSet adds one per subset,
    ''' Constant adds nothing.
    ''' </summary>
    Private _numberOfDependentVariables As Integer
    ''' <summary>
    ''' Filled by findSubsetIDs from the curve list; its length is the number of values each PerSet
    ''' argument contributes.
    ''' </summary>
    Private _subSetIDvector() As Integer
    Private _myFitArg() As FitArgument
    ''' <summary>
    ''' Shallow clone of the caller's curve list made in initiateFit; the curve objects themselves
    ''' are shared with the caller.
    ''' </summary>
    Private _fitCrvs As ArrayList
    ''' <summary>
    ''' Sentinel y value; points equal to it are left out of the degrees-of-freedom count.
    ''' </summary>
    Private _isUndefined As Double
    ''' <summary>
    ''' True when the one-to-one model must be integrated, the inverse of OneOneUseAnalytic for the
    ''' current curves.
    ''' </summary>
    Private _oneoneDoIntegrate As Boolean
    Private _estimatedFinalCHI2 As Double

    ''' <summary>
    ''' Validates the arguments and curves, sizes the parameter arrays, prepares the selected model
    ''' and builds the rate index tables. It returns True on success and reports every failure by
    ''' throwing rMathException.
    ''' </summary>
    Private Function initiateFit(ByVal myFitArg() As FitArgument, ByVal myCurvearrayList As ArrayList) As Boolean
        Dim i, j, countG, onrt, offrt, nonBI, modCount As Integer
        Dim myCurve As CurveXYC
        Dim parameters() As Double

        countG = 0
        onrt = 0
        offrt = 0
        nonBI = 0
        modCount = 0
        ' Keeps a private copy of the argument array, so later reordering of the caller's array
        ' does not affect the fit.
        ReDim _myFitArg(myFitArg.Length - 1)
        myFitArg.CopyTo(_myFitArg, 0)
        _fitCrvs = myCurvearrayList.Clone
        ' Upper bound is arguments times curves (VB ReDim gives one extra slot); the surplus is
        ' cut by the ReDim Preserve calls after the index loop.
        ReDim _nonBIIx(myFitArg.Length * _fitCrvs.Count)
        ReDim _onrateIx(myFitArg.Length * _fitCrvs.Count)
        ReDim _offrateIx(myFitArg.Length * _fitCrvs.Count)
        Me._stepModifyerPw = 1

        _estimatedFinalCHI2 = odeEstimateCHI2()

        findSubsetIDs(_fitCrvs, Me._subSetIDvector)
        'added
        modCount = 0
        ' Example: two Global arguments, one Local, one Constant and three curves give countG = 2
        ' + 3 = 5. Any argument type other than the four known ones is rejected.
        For i = 0 To Me._myFitArg.Length - 1
            If Me._myFitArg(i).argumentType = FitArgument.FitArgumentType.Global Then
                countG = countG + 1
            ElseIf Me._myFitArg(i).argumentType = FitArgument.FitArgumentType.Local Then
                countG = countG + myCurvearrayList.Count
            ElseIf Me._myFitArg(i).argumentType = FitArgument.FitArgumentType.PerSet Then
                countG = countG + Me._subSetIDvector.Length
            ElseIf Me._myFitArg(i).argumentType <> FitArgument.FitArgumentType.Constant Then
                Throw New rMathException(rMathException.ExceptionType.InvalidArgumentType)
            End If

            ' A NaN scale or any NaN starting value aborts the fit before anything is allocated.
            If Double.IsNaN(Me._myFitArg(i).scale) = True Then
                Throw New rMathException(rMathException.ExceptionType.FailedToInterpretArgument)
            End If

            For j = 0 To Me._myFitArg(i).fitVariable.Length - 1
                If Double.IsNaN(Me._myFitArg(i).fitVariable(j)) = True Then
                    Throw New rMathException(rMathException.ExceptionType.FailedToInterpretArgument)
                End If
            Next
        Next

        Me._numberOfDependentVariables = countG

        For Each myCurve In _fitCrvs
            ' Every curve needs at least five y entries; undefined points still count toward this
            ' length test.
            If myCurve.y.Length < 5 Then
                Throw New rMathException(rMathException.ExceptionType.TooShortCurve, "Increase the number of datapoints in curve")
            End If

            For i = 0 To myCurve.y.Length - 1
                If myCurve.y(i) <> _isUndefined Then
                    modCount += 1
                End If
            Next
        Next
        ' Example: three curves with 10 defined points each and five free parameters give df = 30
        ' - 5 = 25. With 5 parameters and only 5 defined points, df is 0 and the fit is refused.
        _df = modCount - Me._numberOfDependentVariables
        If _df < 1 Then
            Throw New rMathException(rMathException.ExceptionType.TooFewDegreesOfFreedom, "Increase the number of datapoints")
        End If

        'allocate data arrays
        If countG > 0 Then
            ' All arrays share length countG. When every argument is Constant, countG is 0 and
            ' TooFewParameters is thrown instead.
            ReDim Me._dX(countG - 1)
            ReDim Me._lastdX(countG - 1)
            ReDim Me._bestX(countG - 1)
            ReDim Me._scaleX(countG - 1)
            ReDim Me._blenddX(countG - 1)
            ReDim Me._errVec(countG - 1)
            ReDim Me._allowNeg(countG - 1)
        Else
            Throw New rMathException(rMathException.ExceptionType.TooFewParameters)
        End If

        ' Differential-equation models call their odePrep routine with True, then their odeGetFA
        ' routine to fill _bestX, using a scratch parameters array of the same length. Algebraic
        ' models instead compute the starting sum of squares and pack the arguments into _bestX
        ' and _scaleX with argument2vector.
        Select Case _fitFunction

            'KINETICS
            Case targetfcn.KineticsOneOneDL
                odePrepKineticsDL(myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_OneOneDL(_myFitArg, myCurvearrayList, Me._bestX, parameters)
            Case targetfcn.KineticsOneOneDP
                odePrepKineticsDP(myFitArg, myCurvearrayList)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_OneOneDP(_myFitArg, myCurvearrayList, Me._bestX, parameters)
            Case targetfcn.KineticsOneOne
                ' The integrate-or-analytic choice is made on the cloned curves before the model
                ' is prepared.
                Me._oneoneDoIntegrate = Not OneOneUseAnalytic(_fitCrvs)
                odePrepKineticsOneOne(myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_OneOne(_myFitArg, myCurvearrayList, Me._bestX, parameters)
            Case targetfcn.KineticsOneOneDissociationOnly
                odePrepKineticsOneOneDiss(myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_OneOneDiss(_myFitArg, myCurvearrayList, Me._bestX, parameters)
            Case targetfcn.Linear, targetfcn.Affinity, targetfcn.EC50hilo, targetfcn.EC50lohi, targetfcn.AffinityWithAggregation, _
                 targetfcn.FourParamEqhilo, targetfcn.FourParamEqlohi, targetfcn.AffinityWithOffset, targetfcn.AffinityOneToTwo
                Me._bestSsqr = Me.TargetFcnSsqr(myFitArg, myCurvearrayList)
                argument2vector(_myFitArg, Me._bestX, Me._scaleX)
            Case targetfcn.KineticsOneOneCMP
                odePrepKineticsCMP(myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_CMP(_myFitArg, myCurvearrayList, Me._bestX, parameters)
            Case targetfcn.KineticsOneOneSelfCMP
                odePrepKineticsSelfCMP(myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_SelfCMP(_myFitArg, myCurvearrayList, Me._bestX, parameters)
            Case targetfcn.KineticsBivalent
                odePrepKineticsBiVal(myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_BiVal(_myFitArg, myCurvearrayList, _bestX, parameters)
            Case targetfcn.KineticsOneTwo
                odePrepKineticsOT(myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_OT(_myFitArg, myCurvearrayList, Me._bestX, parameters)
            Case targetfcn.KineticsOneOneMB
                odePrepKineticsOOMB(myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_OOMB(_myFitArg, myCurvearrayList, Me._bestX, parameters)
            Case targetfcn.ReverseKineticsOneOne, targetfcn.ReverseKineticsOneOneFlexT
                odePrepRevKineticsOO(Me._myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_RKOO(_myFitArg, myCurvearrayList, _bestX, parameters)
            Case targetfcn.ReverseKineticsOneTwo, targetfcn.ReverseKineticsOneTwoFlexT
                odePrepRevKineticsOT(Me._myFitArg, myCurvearrayList, True)
                ReDim parameters(Me._bestX.Length - 1)
                odeGetFA_RKOT(_myFitArg, myCurvearrayList, _bestX, parameters)
            Case Else
                Throw New rMathException(rMathException.ExceptionType.UnknownFitFunction)
        End Select

        'create indices
        For i = 0 To _myFitArg.Length - 1
            For j = 0 To _myFitArg(i).fitVariable.Length - 1
                If _myFitArg(i).argumentType <> FitArgument.FitArgumentType.Constant Then 'only create non constants for the fit!
                    ' A name can land in both an on/off-rate table and _nonBIIx; only "BI" is kept
                    ' out of _nonBIIx.
                    Select Case _myFitArg(i).name
                        Case "ka", "ka1", "ka2"
                            _onrateIx(onrt) = _myFitArg(i).VariableIndices(j)
                            onrt += 1
                        Case "kd", "kd1", "kd2"
                            _offrateIx(offrt) = _myFitArg(i).VariableIndices(j)
                            offrt += 1
                    End Select
                    Select Case _myFitArg(i).name
                        Case "BI"
                        Case Else
                            Me._nonBIIx(nonBI) = _myFitArg(i).VariableIndices(j)
                            nonBI += 1
                    End Select
                    modCount += 1
                End If
            Next j
        Next i

        ' Shrinks each table to the entries actually filled; with a count of 0, the bound -1
        ' leaves an empty array.
        ReDim Preserve _onrateIx(onrt - 1)
        ReDim Preserve _offrateIx(offrt - 1)
        ReDim Preserve _nonBIIx(nonBI - 1)

        Return True

    End Function

    ''' <summary>
    ''' Recomputes model curves for the given arguments without fitting, and swaps them into
    ''' myCurveAL in place of the input curves. It repeats the argument validation and
    ''' degrees-of-freedom check of initiateFit and returns True or throws.
    ''' </summary>
    Private Function CalculateCurves(ByVal myFitArg() As FitArgument, ByRef myCurveAL As ArrayList) As Boolean
        Dim myCurve As CurveXYC
        Dim i, j, countG, modCount As Integer
        Dim b2Crv_b As Boolean

        countG = 0
        modCount = 0
        Dim tmpNewCrvs As New ArrayList
        ' Defaults to generating curves through odeTargetFcnCrv; only the algebraic models switch
        ' this to TargetFcnCrv.
        b2Crv_b = True

        ' Subset IDs come from the caller's list directly, because no clone is made here.
        findSubsetIDs(myCurveAL, Me._subSetIDvector)

        'added
        modCount = 0
        For i = 0 To myFitArg.Length - 1
            If myFitArg(i).argumentType = FitArgument.FitArgumentType.Global Then
                countG = countG + 1
            ElseIf myFitArg(i).argumentType = FitArgument.FitArgumentType.Local Then
                countG = countG + myCurveAL.Count()
            ElseIf myFitArg(i).argumentType = FitArgument.FitArgumentType.PerSet Then
                countG = countG + Me._subSetIDvector.Length
            ElseIf myFitArg(i).argumentType <> FitArgument.FitArgumentType.Constant Then
                Throw New rMathException(rMathException.ExceptionType.InvalidArgumentType)
            End If

            If Double.IsNaN(myFitArg(i).scale) = True Then
                Throw New rMathException(rMathException.ExceptionType.FailedToInterpretArgument)
            End If

            For j = 0 To myFitArg(i).fitVariable.Length - 1
                If Double.IsNaN(myFitArg(i).fitVariable(j)) = True Then
                    Throw New rMathException(rMathException.ExceptionType.FailedToInterpretArgument)
                End If
            Next
        Next
        Me._numberOfDependentVariables = countG

        ' Unlike initiateFit, curves shorter than five points are not rejected here; only the
        ' degrees-of-freedom test applies.
        For Each myCurve In myCurveAL
            For i = 0 To myCurve.y.Length - 1
                If myCurve.y(i) <> _isUndefined Then
                    modCount += 1
                End If
            Next
        Next

        _df = modCount - Me._numberOfDependentVariables
        If _df < 1 Then
            Throw New rMathException(rMathException.ExceptionType.TooFewDegreesOfFreedom, "Increase the number of datapoints")
        End If

        'allocate data arrays

        If countG > 0 Then
            ReDim Me._dX(countG - 1)
            ReDim Me._lastdX(countG - 1)
            ReDim Me._bestX(countG - 1)
            ReDim Me._scaleX(countG - 1)
            ReDim Me._blenddX(countG - 1)
            ReDim Me._errVec(countG - 1)
            ReDim Me._allowNeg(countG - 1)
        Else
            Throw New rMathException(rMathException.ExceptionType.TooFewParameters)
        End If

        ' Models are prepared with False here. FourParamEqhilo/lohi, AffinityOneToTwo,
        ' KineticsOneOneSelfCMP and the reverse-kinetics models, which initiateFit accepts, are
        ' not listed and reach Case Else.
        Select Case _fitFunction

            'KINETICS
            Case targetfcn.KineticsOneOneDL
                odePrepKineticsDL(myFitArg, myCurveAL, False)
            Case targetfcn.KineticsOneOneDP
                odePrepKineticsDP(myFitArg, myCurveAL)
            Case targetfcn.KineticsOneOne
                Me._oneoneDoIntegrate = Not OneOneUseAnalytic(myCurveAL)
                odePrepKineticsOneOne(myFitArg, myCurveAL, False)
            Case targetfcn.KineticsOneOneDissociationOnly
                odePrepKineticsOneOneDiss(myFitArg, myCurveAL, False)
            Case targetfcn.Linear, targetfcn.Affinity, targetfcn.EC50hilo, targetfcn.EC50lohi, targetfcn.AffinityWithAggregation, _
                 targetfcn.AffinityWithOffset
                Me._bestSsqr = Me.TargetFcnSsqr(myFitArg, myCurveAL)
                argument2vector(myFitArg, Me._bestX, Me._scaleX)
                b2Crv_b = False
            Case targetfcn.KineticsOneOneCMP
                odePrepKineticsCMP(myFitArg, myCurveAL, False)
            Case targetfcn.KineticsBivalent
                odePrepKineticsBiVal(myFitArg, myCurveAL, False)
            Case targetfcn.KineticsOneTwo
                odePrepKineticsOT(myFitArg, myCurveAL, False)
            Case targetfcn.KineticsOneOneMB
                odePrepKineticsOOMB(myFitArg, myCurveAL, False)
            Case Else
                Throw New rMathException(rMathException.ExceptionType.UnknownFitFunction)
        End Select
        ' create curves

        If b2Crv_b Then
            tmpNewCrvs = odeTargetFcnCrv(myCurveAL)
        Else
            tmpNewCrvs = TargetFcnCrv(myFitArg, myCurveAL)
        End If

        ' Each new curve is appended and the oldest entry removed. Example: [A,B] becomes [B,A']
        ' and then [A',B']. When the counts match, the list ends holding only the generated
        ' curves, in order.
        For i = 0 To tmpNewCrvs.Count - 1

            myCurve = Nothing
            myCurve = tmpNewCrvs(i)

            myCurveAL.Add(myCurve)
            myCurveAL.RemoveAt(0)

        Next

        Return True

    End Function

End Class
