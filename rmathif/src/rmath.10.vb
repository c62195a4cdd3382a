Option Strict On
Option Explicit On

Imports System.Math
Imports rmathmc

Partial Public Class RMath

#Region "Variable declarations"
    'A _subSetIDvector is a vector with the same number of elements as _curveArrayList. The values in the _subsetIDvector 
    'represent to which subset a curve belongs.

#End Region

#Region "Initialization functions"

    ''' <summary>
    ''' Builds the parameter table for the bivalent OOMB kinetics model and loads every curve into
    ''' _odeS, with six slot indices per curve. It then evaluates the sum of squares once at the
    ''' start values. The arguments ka1, kd1, ka2, kd2, Bmax and BI must all be found, or an
    ''' RMathException names the first one missing.
    ''' </summary>
    Private Sub odePrepKineticsOOMB(ByVal myFitArg() As FitArgument, _
            ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)

        Const _numArguments As Integer = 6
        Dim k As Integer
        Dim iA() As Double, iAtype() As FitArgument.FitArgumentType
        Dim iAtypeAlone() As Double
        Dim iAvariableCount As Integer
        Dim iAScaleX() As Double
        'For each type of incoming argument
        '    hold local and global variables in a contigous order
        '    Scan for variables of each type in the subset
        '    Add initial values and types to structures that possess values for all subsets 
        Dim nKeySubset As Integer
        Dim nL, nK As Integer
        Dim argExists As Boolean
        Dim iAvariableCounter As Integer
        Dim iAvariableList() As Integer
        Dim curvearray As CurveXYC
        Dim iAallowNeg() As Boolean, myFAType As Integer
        Dim valX() As Double, scaleX As Double
        Dim notX() As Double, notY() As Double, notScaleX() As Double
        Dim idxCrv() As Integer

        ' Each table is sized for the worst case, where all six arguments supply one value per
        ' curve. After the collection loop they are trimmed to the number of slots actually
        ' filled.
        ReDim iA(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAtypeAlone(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAtype(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAvariableList(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAScaleX(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAallowNeg(_numArguments * myCurveArrayList.Count - 1)
        ReDim idxCrv(_numArguments - 1)
        iAvariableCounter = 0
        iAvariableCount = 0
        ' Reset on every preparation, so the flag reflects only the BI argument of this call.
        _allowNegBI = False
        ' The position k is recorded in iAtypeAlone. It is also the position in idxCrv, so the
        ' order ka1, kd1, ka2, kd2, Bmax, BI here fixes the argument order given to
        ' setForLastCrvBivalOOMB.
        For k = 0 To _numArguments - 1  'Finding argument pairs (k= 0,1; k = 2,3; k=4,5)
            If k = 0 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", valX, scaleX, myFAType)
            If k = 1 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", valX, scaleX, myFAType)
            If k = 2 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka2", valX, scaleX, myFAType)
            If k = 3 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", valX, scaleX, myFAType)
            If k = 4 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", valX, scaleX, myFAType)
            If k = 5 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", valX, scaleX, myFAType)
            If Not argExists Then
                Dim iArgName() As String = New String() {"ka1", "kd1", "ka2", "kd2", "Bmax", "BI"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, iArgName(k))
            End If

            ' myFAType is the index of the FitArgument that FindArgument matched. That is why the
            ' type and the allowNegative flag are read through it for every value of that
            ' argument.
            If k = 5 And myFitArg(myFAType).allowNegative Then _allowNegBI = True   'Then BI is allowed to go negative
            ' Each value of one argument goes into consecutive slots of iA, so every argument
            ' occupies one contiguous block. A global argument fills one slot, a per-set argument
            ' one per set, and a local argument one per curve.
            For m = 0 To valX.Length - 1
                iA(iAvariableCounter) = valX(m)
                iAtypeAlone(iAvariableCounter) = k
                iAScaleX(iAvariableCounter) = scaleX
                iAtype(iAvariableCounter) = myFitArg(myFAType).argumentType
                iAallowNeg(iAvariableCounter) = myFitArg(myFAType).allowNegative
                ' Constants still get a slot in iA so the solver can read their value. Only
                ' non-constant slots are recorded in iAvariableList, the index list handed to
                ' setInitParam.
                If myFitArg(myFAType).argumentType <> FitArgument.FitArgumentType.Constant Then  'skip constants
                    iAvariableList(iAvariableCount) = iAvariableCounter
                    iAvariableCount += 1
                End If
                iAvariableCounter += 1
            Next
        Next
        ' Shrinks the tables to the slots filled. When every argument is constant, iAvariableList
        ' becomes an empty array, because ReDim to -1 gives zero elements.
        ReDim Preserve iA(iAvariableCounter - 1)
        ReDim Preserve iAtypeAlone(iAvariableCounter - 1)
        ReDim Preserve iAtype(iAvariableCounter - 1)
        ReDim Preserve iAScaleX(iAvariableCounter - 1)
        ReDim Preserve iAvariableList(iAvariableCount - 1)
        ReDim Preserve iAallowNeg(iAvariableCounter - 1)

        'Initial values get a contigus order
        For nL = 0 To myCurveArrayList.Count - 1
            'Step one find the appropriate set of initial values for this particular subSetID
            curvearray = CType(myCurveArrayList(nL), CurveXYC)
            ' Used as the offset into a per-set block; Array.LastIndexOf returns -1 when the
            ' subset ID is absent.
            nKeySubset = Array.LastIndexOf(_subSetIDvector, curvearray.subSetID)

            For nK = 0 To _numArguments - 1
                'For this variable find index for the appropriate set
                iAvariableCounter = 0
                ' The linear scan stops at the first slot tagged with argument nK, which is the
                ' start of that argument's block. Because blocks are contiguous, an offset added
                ' to it selects the right value.
                For k = 0 To iA.Length - 1
                    If iAtypeAlone(k) = nK Then Exit For
                    iAvariableCounter += 1
                Next k
                'Locate where this variable is stored. There is a local variable, global variable (shared between all curves) 
                'or a per set variable (shared between all curves in one set)
                Select Case iAtype(iAvariableCounter)
                    ' Worked case: conc is local in slots 0..2 for three curves, kd is global in
                    ' slot 3, and Bmax is per set in slots 4..5. Curve 2, whose subset key is 1,
                    ' then gets conc 2, kd 3 and Bmax 5.
                    Case FitArgument.FitArgumentType.Constant, FitArgument.FitArgumentType.Local
                        'The local index is stored in iAvariableCounter
                        idxCrv(nK) = iAvariableCounter + nL
                    Case FitArgument.FitArgumentType.Global
                        'The global index is stored in iAvariableCounter
                        idxCrv(nK) = iAvariableCounter
                    Case FitArgument.FitArgumentType.PerSet
                        'The PerSet index is stored in iAvariableCounter
                        idxCrv(nK) = iAvariableCounter + nKeySubset
                End Select
            Next nK

            'Add the appropriate data to the compressor or odeSolver:
            _odeS.addCrv()
            ' Only curves with more than 100 x points are compressed, and only when the caller
            ' allows it. The full data still goes to the solver through addFDToLastCrv, followed
            ' by the compressed arrays that CurveCompression returned.
            If curvearray.x.Length > 100 And allowCompress Then
                'Curve compression
                Call CurveCompression(curvearray, notX, notY, notScaleX)
                _odeS.addFDToLastCrv(curvearray.x, curvearray.y, curvearray.c, curvearray.c.Length)
                _odeS.addToLastCrv(notX, notY, notScaleX, notX.Length)
            Else
                'No curve compression
                _odeS.addToLastCrv(curvearray.x, curvearray.y, curvearray.c, curvearray.c.Length)
            End If
            ' Passes the six slot indices in the k order of the collection loop.
            _odeS.setForLastCrvBivalOOMB(idxCrv(0), idxCrv(1), idxCrv(2), idxCrv(3), idxCrv(4), idxCrv(5))
        Next nL

        'Extract initial values
        For nK = 0 To iAvariableList.Length - 1
            ' Copies the start value, scale and sign flag of each variable slot into the class
            ' fields. The fields are ordered as iAvariableList, not as iA.
            _bestX(nK) = iA(iAvariableList(nK))
            _scaleX(nK) = iAScaleX(iAvariableList(nK))
            _allowNeg(nK) = iAallowNeg(iAvariableList(nK))
        Next nK
        ' The solver receives the full iA, including constants, with its scales and sign flags. It
        ' also receives the list of positions that are free parameters.
        _odeS.setInitParam(iA, iAScaleX, iA.Length, iAvariableList, iAallowNeg, iAvariableList.Length)

        ' Selects the bivalent OOMB integration type; the numeric settings are passed to the
        ' solver unchanged.
        _odeS.setIntegrationProperties(SimsRkck45_type.Bivalent_OOMB, 0.000000001, 15.0, 0.00001)

        'Solve
        Try
            ' A single evaluation at the start values; its result becomes _bestSsqr. Any solver
            ' failure is rethrown as an RMathException that wraps the original.
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Prepares the reverse kinetics OO model with the arguments conc, kd, Bmax, BI and ka. ka must
    ''' be a constant that is the same for all curves. Its scaled value is used to rescale each
    ''' curve's positive c values, and it takes no parameter slot of its own in the solver.
    ''' </summary>
    Private Sub odePrepRevKineticsOO(ByVal myFitArg() As FitArgument, _
            ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)

        Const _numArguments As Integer = 5 'There are 5 arguments to Rev.Kinetics.
        Dim k As Integer
        Dim iA() As Double, iAtype() As FitArgument.FitArgumentType
        Dim iAtypeAlone() As Double
        Dim iAvariableCount As Integer
        Dim iAScaleX() As Double
        'For each type of incoming argument
        '    hold local and global variables in a contigous order
        '    Scan for variables of each type in the subset
        '    Add initial values and types to structures that possess values for all subsets 
        Dim nKeySubset As Integer
        Dim nL, nK As Integer
        Dim argExists As Boolean
        Dim iAvariableCounter As Integer
        Dim iAvariableList() As Integer
        Dim curvearray As CurveXYC
        Dim iAallowNeg() As Boolean, myFAType As Integer
        Dim valX() As Double, scaleX As Double
        Dim idxCrv() As Integer
        Dim xStar As Double
        Dim mStar As Double

        ReDim iA(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAtypeAlone(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAtype(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAvariableList(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAScaleX(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAallowNeg(_numArguments * myCurveArrayList.Count - 1)
        ReDim idxCrv(_numArguments - 1)
        iAvariableCounter = 0
        iAvariableCount = 0
        _allowNegBI = False
        ' A negative xStar marks that no positive c value has been seen yet. It is set once per
        ' call, so the first positive c of the first curve becomes the reference for all curves.
        xStar = -1.0#
        ' Checks that ka exists, is a constant, and scales to exactly the same value for every
        ' entry. Doubles are compared with <>, so values that differ only by rounding are
        ' rejected.
        If FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", valX, scaleX, myFAType) Then
            If myFitArg(myFAType).argumentType <> FitArgument.FitArgumentType.Constant Then
                Throw New RMathException(RMathException.ExceptionType.ArgumentMustBeConstant, "ka")
            End If
            ' mStar is the scaled ka. It becomes the target value that the reference concentration
            ' maps onto during normalization.
            mStar = scaleX * valX(0)
            For k = 0 To valX.Length - 1
                If mStar <> scaleX * valX(k) Then
                    Throw New RMathException(RMathException.ExceptionType.ArgumentMustBeSameForAllCurves, "ka")
                End If
            Next k
        Else
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, "ka")
        End If

        ' Collection order is conc, kd, Bmax, BI, ka, so ka's slots are written last.
        For k = 0 To _numArguments - 1  'Finding arguments
            If k = 0 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "conc", valX, scaleX, myFAType)
            If k = 1 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", valX, scaleX, myFAType)
            If k = 2 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax", valX, scaleX, myFAType)
            If k = 3 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", valX, scaleX, myFAType)
            If k = 4 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka", valX, scaleX, myFAType)
            If Not argExists Then
                ' Message names, indexed by k, for the argument that could not be found.
                Dim iArgName() As String = New String() {"Conc", "kd", "Bmax", "BI", "ka"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, iArgName(k))
            End If

            ' BI sits at k = 3 in this model.
            If k = 3 And myFitArg(myFAType).allowNegative Then _allowNegBI = True   'Then BI is allowed to go negative
            For m = 0 To valX.Length - 1
                iA(iAvariableCounter) = valX(m)
                iAtypeAlone(iAvariableCounter) = k
                iAScaleX(iAvariableCounter) = scaleX
                iAtype(iAvariableCounter) = myFitArg(myFAType).argumentType
                iAallowNeg(iAvariableCounter) = myFitArg(myFAType).allowNegative
                If myFitArg(myFAType).argumentType <> FitArgument.FitArgumentType.Constant Then  'skip constants
                    iAvariableList(iAvariableCount) = iAvariableCounter
                    iAvariableCount += 1
                End If
                iAvariableCounter += 1
            Next
        Next
        ' Trims to one fewer than the slots written, which drops the final slot. That slot belongs
        ' to ka, the last argument collected. iAvariableList uses the normal count, because ka,
        ' being constant, never entered it.
        ReDim Preserve iA(iAvariableCounter - 2)
        ReDim Preserve iAtypeAlone(iAvariableCounter - 2)
        ReDim Preserve iAtype(iAvariableCounter - 2)
        ReDim Preserve iAScaleX(iAvariableCounter - 2)
        ReDim Preserve iAvariableList(iAvariableCount - 1)
        ReDim Preserve iAallowNeg(iAvariableCounter - 2)

        'Initial values get a contigus order
        For nL = 0 To myCurveArrayList.Count - 1
            'Step one find the appropriate set of initial values for this particular subSetID
            curvearray = CType(myCurveArrayList(nL), CurveXYC)
            nKeySubset = Array.LastIndexOf(_subSetIDvector, curvearray.subSetID)

            ' Stops before ka, whose index is never needed, so only conc, kd, Bmax and BI get slot
            ' indices.
            For nK = 0 To _numArguments - 2
                'For this variable find index for the appropriate set
                iAvariableCounter = 0
                For k = 0 To iA.Length - 1
                    If iAtypeAlone(k) = nK Then Exit For
                    iAvariableCounter += 1
                Next k
                'Locate where this variable is stored. There is a local variable, global variable (shared between all curves) 
                'or a per set variable (shared between all curves in one set)
                Select Case iAtype(iAvariableCounter)
                    Case FitArgument.FitArgumentType.Constant, FitArgument.FitArgumentType.Local
                        'The local index is stored in iAvariableCounter
                        idxCrv(nK) = iAvariableCounter + nL
                    Case FitArgument.FitArgumentType.Global
                        'The global index is stored in iAvariableCounter
                        idxCrv(nK) = iAvariableCounter
                    Case FitArgument.FitArgumentType.PerSet
                        'The PerSet index is stored in iAvariableCounter
                        idxCrv(nK) = iAvariableCounter + nKeySubset
                End Select
            Next nK

            'Normalize c values to see the same mass convervation equation for all curves
            For nK = 0 To curvearray.c.Length - 1
                ' Zero and negative c values are left unchanged. Example: with the reference xStar
                ' = 50 and mStar = 2e5, c = 100 becomes 100 / 50 * 2e5 = 4e5. The write goes into
                ' the curve's own c array, so the curves in myCurveArrayList keep the rescaled
                ' values.
                If curvearray.c(nK) > 0 Then
                    If xStar < 0 Then xStar = curvearray.c(nK)
                    curvearray.c(nK) = curvearray.c(nK) / xStar * mStar
                End If
            Next nK
            'Add the appropriate data to the compressor or odeSolver:
            _odeS.addCrv()
            ' Curves are never compressed in this model, whatever allowCompress is.
            _odeS.addToLastCrv(curvearray.x, curvearray.y, curvearray.c, curvearray.c.Length)
            ' Order: conc, kd, Bmax, BI.
            _odeS.setForLastCrv(idxCrv(0), idxCrv(1), idxCrv(2), idxCrv(3))
        Next nL

        'Extract initial values
        For nK = 0 To iAvariableList.Length - 1
            _bestX(nK) = iA(iAvariableList(nK))
            _scaleX(nK) = iAScaleX(iAvariableList(nK))
            _allowNeg(nK) = iAallowNeg(iAvariableList(nK))
        Next nK
        _odeS.setInitParam(iA, iAScaleX, iA.Length, iAvariableList, iAallowNeg, iAvariableList.Length)

        ' Selects the Divalent_OO integration type; the numeric settings are passed to the solver
        ' unchanged.
        _odeS.setIntegrationProperties(SimsRkck45_type.Divalent_OO, 0.000000001, 3.0, 0.00001)

        'Solve
        Try
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Prepares the reverse kinetics OT model. Its eight collected arguments are conc, kd1, Bmax1,
    ''' kd2, BI, the Bmax ratio, the ka ratio and ka1. ka1 and the ka ratio must both be constants
    ''' that are the same for all curves. The scaled ka1 drives the c normalization, as in the OO
    ''' model.
    ''' </summary>
    Private Sub odePrepRevKineticsOT(ByVal myFitArg() As FitArgument, _
            ByVal myCurveArrayList As ArrayList, Optional ByVal allowCompress As Boolean = True)

        Const _numArguments As Integer = 8 'There are 8 arguments to Rev.Kinetics.
        Dim k As Integer
        Dim iA() As Double, iAtype() As FitArgument.FitArgumentType
        Dim iAtypeAlone() As Double
        Dim iAvariableCount As Integer
        Dim iAScaleX() As Double
        'For each type of incoming argument
        '    hold local and global variables in a contigous order
        '    Scan for variables of each type in the subset
        '    Add initial values and types to structures that possess values for all subsets 
        Dim nKeySubset As Integer
        Dim nL, nK As Integer
        Dim argExists As Boolean
        Dim iAvariableCounter As Integer
        Dim iAvariableList() As Integer
        Dim curvearray As CurveXYC
        Dim iAallowNeg() As Boolean, myFAType As Integer
        Dim valX() As Double, scaleX As Double
        Dim idxCrv() As Integer
        Dim xStar As Double
        Dim mStar As Double
        Dim mStar2 As Double

        ReDim iA(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAtypeAlone(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAtype(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAvariableList(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAScaleX(_numArguments * myCurveArrayList.Count - 1)
        ReDim iAallowNeg(_numArguments * myCurveArrayList.Count - 1)
        ReDim idxCrv(_numArguments - 1)
        iAvariableCounter = 0
        iAvariableCount = 0
        _allowNegBI = False
        xStar = -1.0#
        ' Same check as the ka check in the OO model: it must exist, be constant, and have a
        ' scaled value identical for every entry.
        If FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", valX, scaleX, myFAType) Then
            If myFitArg(myFAType).argumentType <> FitArgument.FitArgumentType.Constant Then
                Throw New RMathException(RMathException.ExceptionType.ArgumentMustBeConstant, "ka1")
            End If
            mStar = scaleX * valX(0)
            For k = 0 To valX.Length - 1
                If mStar <> scaleX * valX(k) Then
                    Throw New RMathException(RMathException.ExceptionType.ArgumentMustBeSameForAllCurves, "ka1")
                End If
            Next k
        Else
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, "ka1")
        End If
        ' The ka ratio passes the same constant-and-identical test before the main collection
        ' loop.
        If FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONETWO_ka1Overka2, valX, scaleX, myFAType) Then
            If myFitArg(myFAType).argumentType <> FitArgument.FitArgumentType.Constant Then
                Throw New RMathException(RMathException.ExceptionType.ArgumentMustBeConstant, "ka1/ka2")
            End If
            mStar2 = scaleX * valX(0)
            For k = 0 To valX.Length - 1
                If mStar2 <> scaleX * valX(k) Then
                    Throw New RMathException(RMathException.ExceptionType.ArgumentMustBeSameForAllCurves, "ka1/ka2")
                End If
            Next k
        Else
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, "ka1/ka2")
        End If

        ' k order: conc, kd1, Bmax1, kd2, BI, Bmax ratio, ka ratio, ka1. ka1 is collected last.
        For k = 0 To _numArguments - 1  'Finding argument pairs
            If k = 0 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "conc", valX, scaleX, myFAType)
            If k = 1 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd1", valX, scaleX, myFAType)
            If k = 2 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "Bmax1", valX, scaleX, myFAType)
            If k = 3 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd2", valX, scaleX, myFAType)
            If k = 4 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "BI", valX, scaleX, myFAType)
            If k = 5 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONETWO_Bmax1OverBmax2, valX, scaleX, myFAType)
            If k = 6 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONETWO_ka1Overka2, valX, scaleX, myFAType)
            If k = 7 Then argExists = FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "ka1", valX, scaleX, myFAType)
            If Not argExists Then
                ' Message names, indexed by k, for the argument that could not be found.
                Dim iArgName() As String = New String() {"Conc", "kd1", "Bmax1", "kd2", "BI", "Bmax1/Bmax2", "ka2/ka1", "ka1"}
                Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, iArgName(k))
            End If

            ' BI sits at k = 4 in this model.
            If k = 4 And myFitArg(myFAType).allowNegative Then _allowNegBI = True   'Then BI is allowed to go negative
            For m = 0 To valX.Length - 1
                iA(iAvariableCounter) = valX(m)
                iAtypeAlone(iAvariableCounter) = k
                iAScaleX(iAvariableCounter) = scaleX
                iAtype(iAvariableCounter) = myFitArg(myFAType).argumentType
                iAallowNeg(iAvariableCounter) = myFitArg(myFAType).allowNegative
                If myFitArg(myFAType).argumentType <> FitArgument.FitArgumentType.Constant Then  'skip constants
                    iAvariableList(iAvariableCount) = iAvariableCounter
                    iAvariableCount += 1
                End If
                iAvariableCounter += 1
            Next
        Next
        ' Trims to one fewer than the slots written, which removes the final slot, belonging to
        ' ka1. Slots for the ka ratio stay in iA.
        ReDim Preserve iA(iAvariableCounter - 2)
        ReDim Preserve iAtypeAlone(iAvariableCounter - 2)
        ReDim Preserve iAtype(iAvariableCounter - 2)
        ReDim Preserve iAScaleX(iAvariableCounter - 2)
        ReDim Preserve iAvariableList(iAvariableCount - 1)
        ReDim Preserve iAallowNeg(iAvariableCounter - 2)

        'Initial values get a contigus order
        For nL = 0 To myCurveArrayList.Count - 1
            'Step one find the appropriate set of initial values for this particular subSetID
            curvearray = CType(myCurveArrayList(nL), CurveXYC)
            nKeySubset = Array.LastIndexOf(_subSetIDvector, curvearray.subSetID)

            ' Covers k = 0..6, so the ka ratio at position 6 receives a slot index but ka1 does
            ' not.
            For nK = 0 To _numArguments - 2
                'For this variable find index for the appropriate set
                iAvariableCounter = 0
                For k = 0 To iA.Length - 1
                    If iAtypeAlone(k) = nK Then Exit For
                    iAvariableCounter += 1
                Next k
                'Locate where this variable is stored. There is a local variable, global variable (shared between all curves) 
                'or a per set variable (shared between all curves in one set)
                Select Case iAtype(iAvariableCounter)
                    Case FitArgument.FitArgumentType.Constant, FitArgument.FitArgumentType.Local
                        'The local index is stored in iAvariableCounter
                        idxCrv(nK) = iAvariableCounter + nL
                    Case FitArgument.FitArgumentType.Global
                        'The global index is stored in iAvariableCounter
                        idxCrv(nK) = iAvariableCounter
                    Case FitArgument.FitArgumentType.PerSet
                        'The PerSet index is stored in iAvariableCounter
                        idxCrv(nK) = iAvariableCounter + nKeySubset
                End Select
            Next nK

            'Normalize c values to see the same mass convervation equation for all curves
            For nK = 0 To curvearray.c.Length - 1
                ' Same rescaling as in the OO model, with mStar taken from ka1. The first positive
                ' c seen becomes the reference for every curve.
                If curvearray.c(nK) > 0 Then
                    If xStar < 0 Then xStar = curvearray.c(nK)
                    curvearray.c(nK) = curvearray.c(nK) / xStar * mStar
                End If
            Next nK

            'Add the appropriate data to the compressor or odeSolver:
            _odeS.addCrv()
            _odeS.addToLastCrv(curvearray.x, curvearray.y, curvearray.c, curvearray.c.Length)
            ' The solver's order differs from the collection order. It is conc, kd1, ka ratio,
            ' kd2, Bmax1, Bmax ratio, BI, which is why idxCrv is passed as 0, 1, 6, 3, 2, 5, 4.
            _odeS.setForLastCrvRevOT(idxCrv(0), idxCrv(1), idxCrv(6), idxCrv(3), idxCrv(2), idxCrv(5), idxCrv(4))
        Next nL

        'Extract initial values
        For nK = 0 To iAvariableList.Length - 1
            _bestX(nK) = iA(iAvariableList(nK))
            _scaleX(nK) = iAScaleX(iAvariableList(nK))
            _allowNeg(nK) = iAallowNeg(iAvariableList(nK))
        Next nK
        _odeS.setInitParam(iA, iAScaleX, iA.Length, iAvariableList, iAallowNeg, iAvariableList.Length)

        ' Selects the Divalent_OT integration type; the numeric settings are passed to the solver
        ' unchanged.
        _odeS.setIntegrationProperties(SimsRkck45_type.Divalent_OT, 0.000000001, 3.0, 0.00001)

        'Solve
        Try
            _bestSsqr = _odeS.odeSolveOnce(_bestX)
        Catch ex As Exception
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try

    End Sub

#End Region

#Region "Fit routines"

    ''' <summary>
    ''' Returns the total sum of squares for the current argument values under the model chosen by
    ''' _fitFunction.
    ''' </summary>
    Private Function TargetFcnSsqr(ByVal myFitArg() As FitArgument, _
            ByVal myCurveArrayList As ArrayList) As Double

        Dim i As Integer
        Dim ssqr As Double

        ' If any argument that disallows negatives has a negative value, the function returns
        ' Double.MaxValue before any model is evaluated. That makes such a point score worse than
        ' any real sum.
        For Each fitArg In myFitArg
            If Not fitArg.allowNegative Then
                For i = 0 To fitArg.fitVariable.Length - 1
                    If fitArg.fitVariable(i) < 0 Then Return System.Double.MaxValue
                Next i
            End If
        Next fitArg
        Try
            Select Case _fitFunction
                Case targetfcn.Linear
                    TargetLinear(myFitArg, myCurveArrayList, ssqr)
                ' The three affinity variants all go through TargetAffinity.
                Case targetfcn.AffinityWithAggregation
                    TargetAffinity(myFitArg, myCurveArrayList, ssqr)
                Case targetfcn.Affinity
                    TargetAffinity(myFitArg, myCurveArrayList, ssqr)
                Case targetfcn.AffinityWithOffset
                    TargetAffinity(myFitArg, myCurveArrayList, ssqr)
                ' Each pair shares an evaluator; the boolean selects the high-to-low or the
                ' low-to-high direction.
                Case targetfcn.EC50hilo, targetfcn.FourParamEqhilo
                    TargetEc50(myFitArg, myCurveArrayList, True, ssqr)
                Case targetfcn.EC50lohi, targetfcn.FourParamEqlohi
                    TargetEc50(myFitArg, myCurveArrayList, False, ssqr)
                Case targetfcn.AffinityOneToTwo
                    TargetAffinity1t2(myFitArg, myCurveArrayList, ssqr)
                Case targetfcn.KineticsOneOneDissociationOnly
                    MsgBox("DEBUG: Should never be called this way", MsgBoxStyle.OkOnly)
                    TargetKinetics_oneoneDiss(myFitArg, myCurveArrayList, ssqr)
                ' An unhandled model shows a message box and returns -1 instead of a sum.
                Case Else
                    MsgBox("DEBUG: Illegal argument in TargetFcnSsqr", MsgBoxStyle.OkOnly)
                    Return -1
            End Select
        Catch ex As Exception
            ' Exceptions from the evaluators are wrapped in an RMathException that keeps the
            ' original as its cause.
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, ex)
        End Try

        Return ssqr
    End Function

    ''' <summary>
    ''' Returns the fitted curves for the current argument values, using the same dispatch as
    ''' TargetFcnSsqr. It has no negativity check and no exception wrapping, and an unhandled model
    ''' yields an empty list.
    ''' </summary>
    Private Function TargetFcnCrv(ByVal myFitArg() As FitArgument, _
            ByVal myCurvearrayList As ArrayList) As ArrayList

        Dim outCurveArraylist As New ArrayList()

        Select Case _fitFunction
            Case targetfcn.Linear
                TargetLinear(myFitArg, myCurvearrayList, outCurveArraylist)
            Case targetfcn.Affinity
                TargetAffinity(myFitArg, myCurvearrayList, outCurveArraylist)
            Case targetfcn.AffinityOneToTwo
                TargetAffinity1t2(myFitArg, myCurvearrayList, outCurveArraylist)
            Case targetfcn.AffinityWithAggregation
                TargetAffinity(myFitArg, myCurvearrayList, outCurveArraylist)
            Case targetfcn.AffinityWithOffset
                TargetAffinity(myFitArg, myCurvearrayList, outCurveArraylist)
            Case targetfcn.EC50hilo, targetfcn.FourParamEqhilo
                TargetEc50(myFitArg, myCurvearrayList, True, outCurveArraylist)
            Case targetfcn.EC50lohi, targetfcn.FourParamEqlohi
                TargetEc50(myFitArg, myCurvearrayList, False, outCurveArraylist)
            Case targetfcn.KineticsOneOneDissociationOnly
                TargetKinetics_oneoneDiss(myFitArg, myCurvearrayList, outCurveArraylist)
            Case Else
                MsgBox("Illegal argument in TargetFcnCurves", MsgBoxStyle.OkOnly)
                Return outCurveArraylist
        End Select

        Return outCurveArraylist
    End Function

#Region "Kinetics of oneone binding with dissociation only"

    ''' <summary>
    ''' Overload for callers that only need the sum. The curves it builds go into a temporary list
    ''' that is cleared afterwards.
    ''' </summary>
    Private Function TargetKinetics_oneoneDiss(ByVal myFitArg() As FitArgument, _
                                               ByVal myCurveArrayList As ArrayList, _
                                               ByRef ssqr As Double) As Boolean

        Dim outCurveArraylist As New ArrayList()
        TargetKinetics_oneoneDiss = TargetKinetics_oneoneDiss(myFitArg, myCurveArrayList, outCurveArraylist, ssqr)
        outCurveArraylist.Clear()
    End Function

    ''' <summary>
    ''' Overload for callers that only need the curves; the sum goes into a throwaway variable.
    ''' </summary>
    Private Function TargetKinetics_oneoneDiss(ByVal myFitArg() As FitArgument, _
                                                   ByVal myCurveArrayList As ArrayList, _
                                                   ByRef outCurveArraylist As ArrayList) As Boolean
         
        Dim sDum As Double
        TargetKinetics_oneoneDiss = TargetKinetics_oneoneDiss(myFitArg, myCurveArrayList, outCurveArraylist, sDum)
    End Function

    ''' <summary>
    ''' Evaluates y = Bzero * exp(-kd * (x - x0)) for each curve, where x0 is that curve's first x.
    ''' It adds the squared residuals of all curves into ssqr and appends one fitted curve per input
    ''' curve to outCurveArraylist.
    ''' </summary>
    Private Function TargetKinetics_oneoneDiss(ByVal myFitArg() As FitArgument, _
                                               ByVal myCurveArrayList As ArrayList, _
                                               ByRef outCurveArraylist As ArrayList, _
                                               ByRef ssqr As Double) As Boolean
        Dim allowNeg() As Boolean = New Boolean() {False, False}
        Dim Bzero As Double
        Dim BzeroScale As Double
        Dim nCurve As Integer
        Dim keySubset As Integer = -1
        Dim BzeroAll() As Double
        Dim kdall() As Double
        Dim kd As Double
        Dim kdScale As Double
        Dim crvI As Integer
        Dim newCurveArray As CurveXYC, curve As CurveXYC

        ' Both arguments are required; a missing one throws an RMathException naming it.
        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, FITARG_KIN_ONEONE_DISSONLY_Bzero, BzeroAll, BzeroScale) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, FITARG_KIN_ONEONE_DISSONLY_Bzero)
        End If
        If Not FindArgument(myFitArg, myCurveArrayList, _subSetIDvector.Length, "kd", kdall, kdScale) Then
            Throw New RMathException(RMathException.ExceptionType.FailedToInterpretArgument, "kd")
        End If

        ' Clearing first means the caller's list ends up holding only this call's curves, in input
        ' order.
        outCurveArraylist.Clear()
        ssqr = 0

        For nCurve = 0 To myCurveArrayList.Count - 1
            'For each curve collect information to find the appropriate initial values
            'Note that this would not be necessary if arguments were organised as a double 
            'array. Then it would be enough to use the curveArray parameters
            curve = DirectCast(myCurveArrayList.Item(nCurve), CurveXYC)

            newCurveArray.CopyFrom(curve)

            ' The array length decides how the value is shared. One value is shared by all curves,
            ' one value per curve is local, and any other length is looked up per set. With a
            ' single curve, the shared and local cases give the same value.
            If BzeroAll.Length = 1 Then
                'Shared argument across all curves
                Bzero = BzeroAll(0)
            ElseIf BzeroAll.Length = myCurveArrayList.Count Then
                'Local argument across all curves
                Bzero = BzeroAll(nCurve)
            Else
                'Shared argument across a set of curves
                keySubset = Array.LastIndexOf(_subSetIDvector, curve.subSetID)
                Bzero = BzeroAll(keySubset)
            End If
            ' Stored values are multiplied by the scale that FindArgument returned before use.
            Bzero *= BzeroScale
            ' The same length rule as for Bzero decides how kd is shared.
            If kdall.Length = 1 Then
                'Shared argument across all curves
                kd = kdall(0)
            ElseIf kdall.Length = myCurveArrayList.Count Then
                'Local argument across all curves
                kd = kdall(nCurve)
            Else
                'Shared argument across a set of curves
                keySubset = Array.LastIndexOf(_subSetIDvector, curve.subSetID)
                kd = kdall(keySubset)
            End If
            ' The scale is applied after the value is chosen, as for Bzero.
            kd *= kdScale

            For crvI = 0 To curve.x.Length - 1
                'Evaluate target function
                newCurveArray.x(crvI) = curve.x(crvI)
                ' Time is measured from each curve's own first point, so every curve starts at
                ' Bzero. Example: Bzero = 100, kd = 0.01 and x - x0 = 100 give 100 * e^-1, about
                ' 36.8.
                newCurveArray.y(crvI) = Bzero * Exp(-kd * (curve.x(crvI) - curve.x(0)))

                ' ssqr is never reset inside the loop, so it sums the residuals over all curves.
                ssqr += (newCurveArray.y(crvI) - curve.y(crvI)) ^ 2
            Next crvI
            outCurveArraylist.Add(newCurveArray)
        Next nCurve

        Return True
    End Function


#End Region

#Region "Linear dependence"

    ''' <summary>
    ''' Sum-only overload of TargetLinear; the fitted curves go into a temporary list that is
    ''' cleared afterwards.
    ''' </summary>
    Private Function TargetLinear(ByVal myFitArg() As FitArgument, _
                                  ByVal myCurveArrayList As ArrayList, _
                                  ByRef ssqr As Double) As Boolean

        Dim outCurveArraylist As New ArrayList()
        TargetLinear = TargetLinear(myFitArg, myCurveArrayList, outCurveArraylist, ssqr)
        outCurveArraylist.Clear()
    End Function

    ''' <summary>
    ''' Curve-only overload of TargetLinear; it delegates to the four-argument TargetLinear and
    ''' discards the sum.
    ''' </summary>
    Private Function TargetLinear(ByVal myFitArg() As FitArgument, _
                         ByVal myCurveArrayList As ArrayList, _
                         ByRef outCurveArraylist As ArrayList) As Boolean

        Dim sDum As Double
        TargetLinear = TargetLinear(myFitArg, myCurveArrayList, outCurveArraylist, sDum)
    End Function

#End Region

#End Region

End Class
